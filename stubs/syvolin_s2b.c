/*
 * Stand-in for SyvoLinMsgPro.dll, the SECS-II message library: S2F41..S2F50 encoders and decoders
 * (bodies per SEMI E5), built on the item writer and reader of syvolin.c.
 */
#include <stdlib.h>
#include "syvolin.h"

#define MAX_DEPTH	16	/* nesting of S2F49 CEPVAL lists */

/* ---- S2F42 / S2F50: L,2 <HCACK B> L,n <L,2 <CPNAME A> <CPACK|CEPACK B>> ---- */

static int enc_cmd_ack(void *buffer, int buff_size, int32_t hcack, int count, char **names,
	const int32_t *acks, int *msg_len)
{
	SECS_W w;
	int i;

	if (count < 0 || (count > 0 && (!names || !acks)))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_num(&w, ICODE_B, hcack);
	sw_list(&w, count);
	for (i = 0; i < count; i++) {
		sw_list(&w, 2);
		sw_ascii(&w, names[i]);
		sw_num(&w, ICODE_B, acks[i]);
	}
	return sw_end(&w, msg_len);
}

/* names and acks: blocks of count (at least one slot) */
static int dec_cmd_ack(const void *buffer, int msg_len, int32_t *hcack, int32_t *count, char ***names,
	int32_t **acks)
{
	SECS_R r;
	char **nl = NULL;
	int32_t *al = NULL, hc;
	int i, n, e;

	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	hc = sr_i32(&r);
	n = sr_list(&r);
	if (!r.err && (!(nl = sx_block_new(n, sizeof(char *))) || !(al = sx_block_new(n, sizeof(int32_t)))))
		r.err = DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++) {
		sr_list_n(&r, 2);
		nl[i] = sr_ascii(&r);
		al[i] = sr_i32(&r);
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		sx_list_free((void **)nl, n);
		free(al);
		return e;
	}
	*hcack = hc;
	*count = n;
	*names = nl;
	*acks = al;
	return DSH_OK;
}

/* ---- S2F41 Host Command Send: L,2 <RCMD A> L,n <L,2 <CPNAME A> <CPVAL>> ---- */

int DSH_EncodeS2F41(void *buffer, int buff_size, const TRCMD_INFO *info, int *msg_len)
{
	SECS_W w;
	TRCMD_PARA *p;
	int i;

	if (!info || info->cp_count < 0 || (info->cp_count > 0 && !info->cp_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_ascii(&w, info->rcmd);
	sw_list(&w, info->cp_count);
	for (i = 0; i < info->cp_count; i++) {
		if (!(p = info->cp_list[i]) || p->cpval_fmt == ICODE_L)
			return DSH_ERR_PARAM;
		sw_list(&w, 2);
		sw_ascii(&w, p->cpname);
		sw_item(&w, p->cpval_fmt, p->cpval_size, p->cpval);
	}
	return sw_end(&w, msg_len);
}

int DSH_DecodeS2F41(const void *buffer, int msg_len, TRCMD_INFO *info)
{
	SECS_R r;
	TRCMD_PARA *p;
	char *rcmd;
	void **list = NULL;
	int i, n, e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	rcmd = sr_ascii(&r);
	n = sr_list(&r);
	if (!r.err && !(list = sx_list_new(n, sizeof(TRCMD_PARA))))
		r.err = DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++) {
		p = list[i];
		sr_list_n(&r, 2);
		p->cpname = sr_ascii(&r);
		p->cpval = sr_item(&r, &p->cpval_fmt, &p->cpval_size);
		if (p->cpval_fmt == ICODE_L && !r.err)
			r.err = DSH_ERR_DECODE;
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		free(rcmd);
		sx_paras_free(list, n);
		return e;
	}
	info->rcmd = rcmd;
	info->cp_count = n;
	info->cp_list = list;
	return DSH_OK;
}

int DSH_EncodeS2F42(void *buffer, int buff_size, const TRCMD_HERR_INFO *erinfo, int *msg_len)
{
	if (!erinfo)
		return DSH_ERR_PARAM;
	return enc_cmd_ack(buffer, buff_size, erinfo->hcack, erinfo->err_count, erinfo->cpname_list,
		erinfo->cpack_list, msg_len);
}

int DSH_DecodeS2F42(const void *buffer, int msg_len, TRCMD_HERR_INFO *info)
{
	if (!info)
		return DSH_ERR_PARAM;
	return dec_cmd_ack(buffer, msg_len, &info->hcack, &info->err_count, &info->cpname_list,
		&info->cpack_list);
}

/* ---- S2F43 Reset Spooling Streams and Functions: L,m <L,2 <STRID U1> L,n <FCNID U1>> ---- */

int DSH_EncodeS2F43(void *buffer, int buff_size, const TSPOOL_INFO *info, int *msg_len)
{
	SECS_W w;
	TSTRE_INFO *s;
	int i;

	if (!info || info->s_count < 0 || (info->s_count > 0 && !info->stre_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, info->s_count);
	for (i = 0; i < info->s_count; i++) {
		s = info->stre_list[i];
		if (!s || s->f_count < 0 || (s->f_count > 0 && !s->func_list))
			return DSH_ERR_PARAM;
		sw_list(&w, 2);
		sw_num(&w, ICODE_U1, s->stream);
		sw_ints(&w, ICODE_U1, s->f_count, s->func_list);
	}
	return sw_end(&w, msg_len);
}

static void free_stre_infos(void **list, int n)
{
	int i;

	for (i = 0; list && i < n; i++)
		free(((TSTRE_INFO *)list[i])->func_list);
	sx_list_free(list, n);
}

int DSH_DecodeS2F43(const void *buffer, int msg_len, TSPOOL_INFO *info)
{
	SECS_R r;
	TSTRE_INFO *s;
	void **list = NULL;
	int i, n, e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	n = sr_list(&r);
	if (!r.err && !(list = sx_list_new(n, sizeof(TSTRE_INFO))))
		r.err = DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++) {
		s = list[i];
		sr_list_n(&r, 2);
		s->stream = sr_i32(&r);
		s->func_list = sr_ints(&r, &s->f_count);
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		free_stre_infos(list, n);
		return e;
	}
	info->s_count = n;
	info->stre_list = list;
	return DSH_OK;
}

/* ---- S2F44 Reset Spooling Acknowledge: L,2 <RSPACK B> L,m <L,3 <STRID U1> <STRACK B> L,n <FCNID U1>> ----
   func_err has no place in the body: the decoder gives zeros */

int DSH_EncodeS2F44(void *buffer, int buff_size, const TSPOOL_ERR_INFO *erinfo, int *msg_len)
{
	SECS_W w;
	TSTRE_ERR_INFO *s;
	int i;

	if (!erinfo || erinfo->err_count < 0 || (erinfo->err_count > 0 && !erinfo->stre_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_num(&w, ICODE_B, erinfo->rsack);
	sw_list(&w, erinfo->err_count);
	for (i = 0; i < erinfo->err_count; i++) {
		s = erinfo->stre_list[i];
		if (!s || s->f_count < 0 || (s->f_count > 0 && !s->func_list))
			return DSH_ERR_PARAM;
		sw_list(&w, 3);
		sw_num(&w, ICODE_U1, s->stream);
		sw_num(&w, ICODE_B, s->strack);
		sw_ints(&w, ICODE_U1, s->f_count, s->func_list);
	}
	return sw_end(&w, msg_len);
}

static void free_stre_errs(void **list, int n)
{
	int i;

	for (i = 0; list && i < n; i++) {
		free(((TSTRE_ERR_INFO *)list[i])->func_list);
		free(((TSTRE_ERR_INFO *)list[i])->func_err);
	}
	sx_list_free(list, n);
}

int DSH_DecodeS2F44(const void *buffer, int msg_len, TSPOOL_ERR_INFO *info)
{
	SECS_R r;
	TSTRE_ERR_INFO *s;
	void **list = NULL;
	int32_t rsack;
	int i, n, e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	rsack = sr_i32(&r);
	n = sr_list(&r);
	if (!r.err && !(list = sx_list_new(n, sizeof(TSTRE_ERR_INFO))))
		r.err = DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++) {
		s = list[i];
		sr_list_n(&r, 3);
		s->stream = sr_i32(&r);
		s->strack = sr_i32(&r);
		s->func_list = sr_ints(&r, &s->f_count);
		if (!r.err && !(s->func_err = sx_block_new(s->f_count, sizeof(int32_t))))
			r.err = DSH_ERR_PARAM;
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		free_stre_errs(list, n);
		return e;
	}
	info->rsack = rsack;
	info->err_count = n;
	info->stre_list = list;
	return DSH_OK;
}

/* ---- S2F45 Define Variable Limit Attributes:
   L,2 <DATAID> L,m <L,2 <VID U4> L,n <L,2 <LIMITID B> <L,2 <UPPERDB> <LOWERDB> | L,0>>>
   TLIMIT_LIST has no DATAID: 0 is sent and a received one is dropped; a limit id without values
   goes as L,0 ---- */

int DSH_EncodeS2F45(void *buffer, int buff_size, const TLIMIT_LIST *list, int *msg_len)
{
	SECS_W w;
	TLIMIT_INFO *v;
	TLIMIT_ID_INFO *l;
	int i, j;

	if (!list || list->vid_count < 0 || (list->vid_count > 0 && !list->limit_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_num(&w, ICODE_U4, 0);
	sw_list(&w, list->vid_count);
	for (i = 0; i < list->vid_count; i++) {
		v = list->limit_list[i];
		if (!v || v->limit_count < 0 || (v->limit_count > 0 && !v->limitid_list))
			return DSH_ERR_PARAM;
		sw_list(&w, 2);
		sw_num(&w, ICODE_U4, v->vid);
		sw_list(&w, v->limit_count);
		for (j = 0; j < v->limit_count; j++) {
			if (!(l = v->limitid_list[j]))
				return DSH_ERR_PARAM;
			sw_list(&w, 2);
			sw_num(&w, ICODE_B, l->limit_id);
			if (!l->upperdb && !l->lowerdb) {
				sw_list(&w, 0);
				continue;
			}
			if (v->format == ICODE_L)
				return DSH_ERR_PARAM;
			sw_list(&w, 2);
			sw_item(&w, v->format, v->asize, l->upperdb);
			sw_item(&w, v->format, v->asize, l->lowerdb);
		}
	}
	return sw_end(&w, msg_len);
}

static void free_limit_ids(void **list, int n)
{
	int i;

	for (i = 0; list && i < n; i++) {
		free(((TLIMIT_ID_INFO *)list[i])->upperdb);
		free(((TLIMIT_ID_INFO *)list[i])->lowerdb);
	}
	sx_list_free(list, n);
}

static void free_limit_infos(void **list, int n)
{
	int i;

	for (i = 0; list && i < n; i++)
		free_limit_ids(((TLIMIT_INFO *)list[i])->limitid_list, ((TLIMIT_INFO *)list[i])->limit_count);
	sx_list_free(list, n);
}

/* reads one value item; the first sets fmt and asize (fmt -1: none yet), the others must match */
static void *sr_limit_val(SECS_R *r, int32_t *fmt, int32_t *asize)
{
	int f, n;
	void *v = sr_item(r, &f, &n);

	if (r->err)
		return v;
	if (*fmt < 0) {
		*fmt = f;
		*asize = n;
	}
	if (f == ICODE_L || f != *fmt || n != *asize)
		r->err = DSH_ERR_DECODE;
	return v;
}

int DSH_DecodeS2F45(const void *buffer, int msg_len, TLIMIT_LIST *list)
{
	SECS_R r;
	TLIMIT_INFO *v;
	TLIMIT_ID_INFO *l;
	void **vl = NULL;
	int i, j, n, k, f, c, e;

	if (!list)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	free(sr_item(&r, &f, &c));	/* DATAID */
	if (f == ICODE_L && !r.err)
		r.err = DSH_ERR_DECODE;
	n = sr_list(&r);
	if (!r.err && !(vl = sx_list_new(n, sizeof(TLIMIT_INFO))))
		r.err = DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++) {
		v = vl[i];
		sr_list_n(&r, 2);
		v->vid = sr_u32(&r);
		v->format = -1;
		k = sr_list(&r);
		if (!r.err && !(v->limitid_list = sx_list_new(k, sizeof(TLIMIT_ID_INFO))))
			r.err = DSH_ERR_PARAM;
		else
			v->limit_count = k;
		for (j = 0; j < k && !r.err; j++) {
			l = v->limitid_list[j];
			sr_list_n(&r, 2);
			l->limit_id = sr_i32(&r);
			c = sr_list(&r);
			if (c == 2) {
				l->upperdb = sr_limit_val(&r, &v->format, &v->asize);
				l->lowerdb = sr_limit_val(&r, &v->format, &v->asize);
			} else if (c != 0 && !r.err)
				r.err = DSH_ERR_DECODE;
		}
		if (v->format < 0)
			v->format = 0;
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		free_limit_infos(vl, n);
		return e;
	}
	list->vid_count = n;
	list->limit_list = vl;
	return DSH_OK;
}

/* ---- S2F46 Variable Limit Attribute Acknowledge:
   L,2 <VLAACK B> L,m <L,3 <VID U4> <LVACK B> <L,2 <LIMITID B> <LIMITACK B> | L,0>>
   (one limit id per VID: lmt_count 0 or 1) ---- */

int DSH_EncodeS2F46(void *buffer, int buff_size, const TLIMIT_ERR_LIST *erlist, int *msg_len)
{
	SECS_W w;
	TLIMIT_ERR_INFO *v;
	int i;

	if (!erlist || erlist->err_count < 0 || (erlist->err_count > 0 && !erlist->limit_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_num(&w, ICODE_B, erlist->vlaack);
	sw_list(&w, erlist->err_count);
	for (i = 0; i < erlist->err_count; i++) {
		v = erlist->limit_list[i];
		if (!v || v->lmt_count < 0 || v->lmt_count > 1 || (v->lmt_count && (!v->limit_id || !v->limitack)))
			return DSH_ERR_PARAM;
		sw_list(&w, 3);
		sw_num(&w, ICODE_U4, v->vid);
		sw_num(&w, ICODE_B, v->lvack);
		sw_list(&w, v->lmt_count ? 2 : 0);
		if (v->lmt_count) {
			sw_num(&w, ICODE_B, v->limit_id[0]);
			sw_num(&w, ICODE_B, v->limitack[0]);
		}
	}
	return sw_end(&w, msg_len);
}

static void free_limit_errs(void **list, int n)
{
	int i;

	for (i = 0; list && i < n; i++) {
		free(((TLIMIT_ERR_INFO *)list[i])->limit_id);
		free(((TLIMIT_ERR_INFO *)list[i])->limitack);
	}
	sx_list_free(list, n);
}

int DSH_DecodeS2F46(const void *buffer, int msg_len, TLIMIT_ERR_LIST *info)
{
	SECS_R r;
	TLIMIT_ERR_INFO *v;
	void **list = NULL;
	int32_t vlaack;
	int i, n, k, e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	vlaack = sr_i32(&r);
	n = sr_list(&r);
	if (!r.err && !(list = sx_list_new(n, sizeof(TLIMIT_ERR_INFO))))
		r.err = DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++) {
		v = list[i];
		sr_list_n(&r, 3);
		v->vid = sr_u32(&r);
		v->lvack = sr_i32(&r);
		k = sr_list(&r);
		if (k != 0 && k != 2 && !r.err)
			r.err = DSH_ERR_DECODE;
		if (!r.err && (!(v->limit_id = sx_block_new(1, sizeof(int32_t))) || !(v->limitack = sx_block_new(1, sizeof(int32_t)))))
			r.err = DSH_ERR_PARAM;
		if (k == 2 && !r.err) {
			v->lmt_count = 1;
			v->limit_id[0] = sr_i32(&r);
			v->limitack[0] = sr_i32(&r);
		}
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		free_limit_errs(list, n);
		return e;
	}
	info->vlaack = vlaack;
	info->err_count = n;
	info->limit_list = list;
	return DSH_OK;
}

/* ---- S2F47 Variable Limit Attribute Request: L,m <VID U4>, the body of S1F3 ---- */

int DSH_EncodeS2F47(void *buffer, int buff_size, const uint32_t *vid_list, int count, int *msg_len)
{
	return DSH_EncodeS1F3(buffer, buff_size, vid_list, count, msg_len);
}

int DSH_DecodeS2F47(const void *buffer, int msg_len, uint32_t *vid_list, int max_count, int *vid_count)
{
	return DSH_DecodeS1F3(buffer, msg_len, vid_list, max_count, vid_count);
}

/* ---- S2F48 Variable Limit Attribute Send:
   L,m <L,2 <VID U4> <L,4 <UNITS A> <LIMITMIN> <LIMITMAX> L,n <L,3 <LIMITID B> <UPPERDB> <LOWERDB>> | L,0>>
   a TLIMIT_RSP_INFO of format L (no limits for the VID) goes as L,0 ---- */

int DSH_EncodeS2F48(void *buffer, int buff_size, const TLIMIT_RSP_LIST *list, int *msg_len)
{
	SECS_W w;
	TLIMIT_RSP_INFO *v;
	TLIMIT_ID_INFO *l;
	int i, j;

	if (!list || list->vid_count < 0 || (list->vid_count > 0 && !list->limit_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, list->vid_count);
	for (i = 0; i < list->vid_count; i++) {
		v = list->limit_list[i];
		if (!v || v->limit_count < 0 || (v->limit_count > 0 && !v->limitid_list))
			return DSH_ERR_PARAM;
		sw_list(&w, 2);
		sw_num(&w, ICODE_U4, v->vid);
		if (v->format == ICODE_L) {
			sw_list(&w, 0);
			continue;
		}
		sw_list(&w, 4);
		sw_ascii(&w, v->units);
		sw_item(&w, v->format, v->asize, v->limit_min);
		sw_item(&w, v->format, v->asize, v->limit_max);
		sw_list(&w, v->limit_count);
		for (j = 0; j < v->limit_count; j++) {
			if (!(l = v->limitid_list[j]))
				return DSH_ERR_PARAM;
			sw_list(&w, 3);
			sw_num(&w, ICODE_B, l->limit_id);
			sw_item(&w, v->format, v->asize, l->upperdb);
			sw_item(&w, v->format, v->asize, l->lowerdb);
		}
	}
	return sw_end(&w, msg_len);
}

static void free_limit_rsps(void **list, int n)
{
	TLIMIT_RSP_INFO *v;
	int i;

	for (i = 0; list && i < n; i++) {
		v = list[i];
		free(v->units);
		free(v->limit_min);
		free(v->limit_max);
		free_limit_ids(v->limitid_list, v->limit_count);
	}
	sx_list_free(list, n);
}

int DSH_DecodeS2F48(const void *buffer, int msg_len, TLIMIT_RSP_LIST *list)
{
	SECS_R r;
	TLIMIT_RSP_INFO *v;
	TLIMIT_ID_INFO *l;
	void **vl = NULL;
	int i, j, n, k, e;

	if (!list)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	n = sr_list(&r);
	if (!r.err && !(vl = sx_list_new(n, sizeof(TLIMIT_RSP_INFO))))
		r.err = DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++) {
		v = vl[i];
		sr_list_n(&r, 2);
		v->vid = sr_u32(&r);
		if (!(k = sr_list(&r)))
			continue;	/* L,0: format L, nothing else */
		if (k != 4 && !r.err)
			r.err = DSH_ERR_DECODE;
		v->units = sr_ascii(&r);
		v->format = -1;
		v->limit_min = sr_limit_val(&r, &v->format, &v->asize);
		v->limit_max = sr_limit_val(&r, &v->format, &v->asize);
		k = sr_list(&r);
		if (!r.err && !(v->limitid_list = sx_list_new(k, sizeof(TLIMIT_ID_INFO))))
			r.err = DSH_ERR_PARAM;
		else
			v->limit_count = k;
		for (j = 0; j < k && !r.err; j++) {
			l = v->limitid_list[j];
			sr_list_n(&r, 3);
			l->limit_id = sr_i32(&r);
			l->upperdb = sr_limit_val(&r, &v->format, &v->asize);
			l->lowerdb = sr_limit_val(&r, &v->format, &v->asize);
		}
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		free_limit_rsps(vl, n);
		return e;
	}
	list->vid_count = n;
	list->limit_list = vl;
	return DSH_OK;
}

/* ---- S2F49 Enhanced Remote Command:
   L,4 <DATAID> <OBJSPEC A> <RCMD A> L,n <L,2 <CPNAME A> <CEPVAL>>
   CEPVAL: one item (cpx_count 1, no cpx_list), L,k of items (cpx_count k, no cpx_list) or
   L,k of <L,2 <CPNAME> <CEPVAL>> (cpx_list of k TERCMD_PARA). TERCMD_INFO has no DATAID: 0 is
   sent and a received one is dropped ---- */

static void put_tercmd_para(SECS_W *w, const TERCMD_PARA *p, int depth)
{
	int i;

	if (!p || p->cpx_count < 0 || depth > MAX_DEPTH) {
		sw_bad(w);
		return;
	}
	sw_list(w, 2);
	sw_ascii(w, p->cpname);
	if (p->cpx_list) {
		sw_list(w, p->cpx_count);
		for (i = 0; i < p->cpx_count; i++)
			put_tercmd_para(w, p->cpx_list[i], depth + 1);
		return;
	}
	if (p->cpx_count > 0 && (!p->cpval_fmt || !p->cpval_size || !p->cpval)) {
		sw_bad(w);
		return;
	}
	if (p->cpx_count != 1)
		sw_list(w, p->cpx_count);
	for (i = 0; i < p->cpx_count; i++) {
		if (p->cpval_fmt[i] == ICODE_L)
			sw_bad(w);
		sw_item(w, p->cpval_fmt[i], p->cpval_size[i], p->cpval[i]);
	}
}

int DSH_EncodeS2F49(void *buffer, int buff_size, const TERCMD_INFO *info, int *msg_len)
{
	SECS_W w;
	int i;

	if (!info || info->cp_count < 0 || (info->cp_count > 0 && !info->cp_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 4);
	sw_num(&w, ICODE_U4, 0);
	sw_ascii(&w, info->objspec);
	sw_ascii(&w, info->rcmd);
	sw_list(&w, info->cp_count);
	for (i = 0; i < info->cp_count; i++)
		put_tercmd_para(&w, info->cp_list[i], 0);
	return sw_end(&w, msg_len);
}

/* frees what p holds (not p) */
static void free_tercmd_para(TERCMD_PARA *p)
{
	int i;

	free(p->cpname);
	for (i = 0; p->cpval && i < p->cpx_count; i++)
		free(p->cpval[i]);
	free(p->cpval);
	free(p->cpval_fmt);
	free(p->cpval_size);
	for (i = 0; p->cpx_list && i < p->cpx_count; i++)
		free_tercmd_para(p->cpx_list[i]);
	sx_list_free(p->cpx_list, p->cpx_count);
}

static void free_tercmd_paras(void **list, int n)
{
	int i;

	for (i = 0; list && i < n; i++)
		free_tercmd_para(list[i]);
	sx_list_free(list, n);
}

/* reads <L,2 <CPNAME> <CEPVAL>> into the zeroed p */
static void get_tercmd_para(SECS_R *r, TERCMD_PARA *p, int depth)
{
	int i, k = 1;

	sr_list_n(r, 2);
	p->cpname = sr_ascii(r);
	if (sr_peek(r) == ICODE_L) {
		k = sr_list(r);
		if (k > 0 && sr_peek(r) == ICODE_L) {	/* nested parameters */
			if (depth >= MAX_DEPTH)
				r->err = DSH_ERR_DECODE;
			else if (!(p->cpx_list = sx_list_new(k, sizeof(TERCMD_PARA))))
				r->err = DSH_ERR_PARAM;
			else
				p->cpx_count = k;
			for (i = 0; i < p->cpx_count && !r->err; i++)
				get_tercmd_para(r, p->cpx_list[i], depth + 1);
			return;
		}
	}
	if (r->err)
		return;
	p->cpx_count = k;
	if (!(p->cpval_fmt = sx_block_new(k, sizeof(int32_t))) || !(p->cpval_size = sx_block_new(k, sizeof(int32_t)))
	    || !(p->cpval = sx_block_new(k, sizeof(void *)))) {
		r->err = DSH_ERR_PARAM;
		return;
	}
	for (i = 0; i < k && !r->err; i++) {
		p->cpval[i] = sr_item(r, &p->cpval_fmt[i], &p->cpval_size[i]);
		if (p->cpval_fmt[i] == ICODE_L && !r->err)
			r->err = DSH_ERR_DECODE;
	}
}

int DSH_DecodeS2F49(const void *buffer, int msg_len, TERCMD_INFO *info)
{
	SECS_R r;
	char *objspec, *rcmd;
	void **list = NULL;
	int i, n, f, c, e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 4);
	free(sr_item(&r, &f, &c));	/* DATAID */
	if (f == ICODE_L && !r.err)
		r.err = DSH_ERR_DECODE;
	objspec = sr_ascii(&r);
	rcmd = sr_ascii(&r);
	n = sr_list(&r);
	if (!r.err && !(list = sx_list_new(n, sizeof(TERCMD_PARA))))
		r.err = DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++)
		get_tercmd_para(&r, list[i], 0);
	if ((e = sr_end(&r)) != DSH_OK) {
		free(objspec);
		free(rcmd);
		free_tercmd_paras(list, n);
		return e;
	}
	info->objspec = objspec;
	info->rcmd = rcmd;
	info->cp_count = n;
	info->cp_list = list;
	return DSH_OK;
}

int DSH_EncodeS2F50(void *buffer, int buff_size, const TERCMD_ERR_INFO *erinfo, int *msg_len)
{
	if (!erinfo)
		return DSH_ERR_PARAM;
	return enc_cmd_ack(buffer, buff_size, erinfo->hcack, erinfo->err_count, erinfo->cpname_list,
		erinfo->cepack_list, msg_len);
}

int DSH_DecodeS2F50(const void *buffer, int msg_len, TERCMD_ERR_INFO *info)
{
	if (!info)
		return DSH_ERR_PARAM;
	return dec_cmd_ack(buffer, msg_len, &info->hcack, &info->err_count, &info->cpname_list,
		&info->cepack_list);
}
