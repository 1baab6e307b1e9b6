/*
 * Stand-in for SyvoLinMsgPro.dll, the SECS-II message library: stream 2 encoders and decoders of
 * S2F13/F14, S2F15/F16, S2F23/F24, S2F29/F30, S2F31/F32, S2F33/F34, S2F35/F36, S2F37/F38
 * (bodies per SEMI E5), built on the item writer and reader of syvolin.c.
 */
#include <stdlib.h>
#include <string.h>
#include "syvolin.h"

/* S2F13 Equipment Constant Request: L,n <U4 ECID> */
int DSH_EncodeS2F13Ext(void *buffer, int buff_size, const uint32_t *vid_list, int count, int *msg_len)
{
	return DSH_EncodeS1F3(buffer, buff_size, vid_list, count, msg_len);
}

int DSH_DecodeS2F13Ext(const void *buffer, int msg_len, uint32_t *vid_list, int max_count, int *vid_count)
{
	return DSH_DecodeS1F3(buffer, msg_len, vid_list, max_count, vid_count);
}

/* S2F14 Equipment Constant Data: L,n <ECV> */
int DSH_EncodeS2F14(void *buffer, int buff_size, const TV_VALUE_LIST *val_list, int *msg_len)
{
	return DSH_EncodeS1F4(buffer, buff_size, val_list, msg_len);
}

int DSH_DecodeS2F14(const void *buffer, int msg_len, TV_VALUE_LIST *val_list)
{
	return DSH_DecodeS1F4(buffer, msg_len, val_list);
}

/* S2F15 New Equipment Constant Send: L,n L,2 <U4 ECID> <ECV>; an ECV of format L goes as L,0 */
int DSH_EncodeS2F15(void *buffer, int buff_size, const TV_VALUE_LIST *list, int *msg_len)
{
	SECS_W w;
	TV_VALUE *v;
	int i;

	if (!list || list->count < 0 || (list->count > 0 && !list->vv_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, list->count);
	for (i = 0; i < list->count; i++) {
		if (!(v = list->vv_list[i]))
			return DSH_ERR_PARAM;
		sw_list(&w, 2);
		sw_num(&w, ICODE_U4, v->vid);
		sw_value(&w, v->format, v->asize, v->value);
	}
	return sw_end(&w, msg_len);
}

int DSH_DecodeS2F15(const void *buffer, int msg_len, TV_VALUE_LIST *list)
{
	SECS_R r;
	TV_VALUE *v;
	void **vl = NULL;
	int i, n, e;

	if (!list)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	n = sr_list(&r);
	if (!r.err && !(vl = sx_list_new(n, sizeof(TV_VALUE))))
		return DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++) {
		v = vl[i];
		sr_list_n(&r, 2);
		v->vid = sr_u32(&r);
		v->value = sr_value(&r, &v->format, &v->asize);
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		sx_values_free(vl, n);
		return e;
	}
	list->count = n;
	list->vv_list = vl;
	return DSH_OK;
}

/* S2F16 New Equipment Constant Acknowledge: <B EAC> */
int DSH_EncodeS2F16(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS2F16(const void *buffer, int msg_len, int *ack)
{
	return sx_dec_num(buffer, msg_len, -1, ack);
}

/* S2F23 Trace Initialize Send: L,5 <TRID> <A DSPER> <TOTSMP> <REPGSZ> L,n <U4 SVID>;
   TRID is the value field trid/format/asize, TOTSMP and REPGSZ one element of tot_fmt/gsz_fmt */
int DSH_EncodeS2F23(void *buffer, int buff_size, const TTRACE_INFO *info, int *msg_len)
{
	SECS_W w;

	if (!info || info->format == ICODE_L || info->svid_count < 0 || (info->svid_count > 0 && !info->svid_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 5);
	sw_item(&w, info->format, info->asize, info->trid);
	sw_ascii(&w, info->dsper);
	sw_num(&w, info->tot_fmt, info->totsmp);
	sw_num(&w, info->gsz_fmt, info->repgsz);
	sw_ints(&w, ICODE_U4, info->svid_count, (const int32_t *)info->svid_list);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS2F23(const void *buffer, int msg_len, TTRACE_INFO *info)
{
	SECS_R r;
	void *trid = NULL;
	char *dsper = NULL;
	uint32_t *svid = NULL;
	int fmt = 0, asize = 0, tot_fmt = 0, gsz_fmt = 0, totsmp, repgsz, n = 0, e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 5);
	trid = sr_item(&r, &fmt, &asize);
	if (!r.err && fmt == ICODE_L)
		r.err = DSH_ERR_DECODE;
	dsper = sr_ascii(&r);
	totsmp = (int)sr_num(&r, &tot_fmt);
	repgsz = (int)sr_num(&r, &gsz_fmt);
	svid = (uint32_t *)sr_ints(&r, &n);
	if ((e = sr_end(&r)) != DSH_OK) {
		free(trid);
		free(dsper);
		free(svid);
		return e;
	}
	info->trid = trid;
	info->format = fmt;
	info->asize = asize;
	info->dsper = dsper;
	info->totsmp = totsmp;
	info->tot_fmt = tot_fmt;
	info->tot_asize = 1;
	info->repgsz = repgsz;
	info->gsz_fmt = gsz_fmt;
	info->gsz_asize = 1;
	info->svid_count = n;
	info->svid_list = svid;
	return DSH_OK;
}

/* S2F24 Trace Initialize Acknowledge: <B TIAACK> */
int DSH_EncodeS2F24(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS2F24(const void *buffer, int msg_len, int *ack)
{
	return sx_dec_num(buffer, msg_len, -1, ack);
}

/* S2F29 Equipment Constant Namelist Request: L,n <U4 ECID> */
int DSH_EncodeS2F29(void *buffer, int buff_size, const uint32_t *vid_list, int count, int *msg_len)
{
	return DSH_EncodeS1F3(buffer, buff_size, vid_list, count, msg_len);
}

int DSH_DecodeS2F29(const void *buffer, int msg_len, uint32_t *vid_list, int max_count, int *vid_count)
{
	return DSH_DecodeS1F3(buffer, msg_len, vid_list, max_count, vid_count);
}

/* S2F30 Equipment Constant Namelist: L,n L,6 <U4 ECID> <A ECNAME> <ECMIN> <ECMAX> <ECDEF> <A UNITS>;
   ECMIN/ECMAX/ECDEF in format; A and J each its own string, other formats asize elements each */
int DSH_EncodeS2F30(void *buffer, int buff_size, const TEC_NAME_LIST *list, int *msg_len)
{
	SECS_W w;
	TEC_NAME *t;
	void *val[3];
	int i, k, str;

	if (!list || list->count < 0 || (list->count > 0 && !list->name_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, list->count);
	for (i = 0; i < list->count; i++) {
		if (!(t = list->name_list[i]) || t->format == ICODE_L)
			return DSH_ERR_PARAM;
		str = t->format == ICODE_A || t->format == ICODE_J;
		val[0] = t->ecmin;
		val[1] = t->ecmax;
		val[2] = t->ecdef;
		sw_list(&w, 6);
		sw_num(&w, ICODE_U4, t->ecid);
		sw_ascii(&w, t->name);
		for (k = 0; k < 3; k++)
			sw_item(&w, t->format, str ? (val[k] ? (int)strlen(val[k]) : 0) : t->asize, val[k]);
		sw_ascii(&w, t->units);
	}
	return sw_end(&w, msg_len);
}

static void free_tec_names(void **list, int n)
{
	TEC_NAME *t;
	int i;

	for (i = 0; list && i < n; i++)
		if ((t = list[i])) {
			free(t->name);
			free(t->ecmin);
			free(t->ecmax);
			free(t->ecdef);
			free(t->units);
		}
	sx_list_free(list, n);
}

/* the three values must share one format (not L); other than A and J, one count too */
int DSH_DecodeS2F30(const void *buffer, int msg_len, TEC_NAME_LIST *list)
{
	SECS_R r;
	TEC_NAME *t;
	void **tl = NULL;
	int i, n, e, f[3], c[3];

	if (!list)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	n = sr_list(&r);
	if (!r.err && !(tl = sx_list_new(n, sizeof(TEC_NAME))))
		return DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++) {
		t = tl[i];
		sr_list_n(&r, 6);
		t->ecid = sr_u32(&r);
		t->name = sr_ascii(&r);
		t->ecmin = sr_item(&r, &f[0], &c[0]);
		t->ecmax = sr_item(&r, &f[1], &c[1]);
		t->ecdef = sr_item(&r, &f[2], &c[2]);
		t->units = sr_ascii(&r);
		if (!r.err && (f[2] == ICODE_L || f[0] != f[2] || f[1] != f[2]
		    || (f[2] != ICODE_A && f[2] != ICODE_J && (c[0] != c[2] || c[1] != c[2]))))
			r.err = DSH_ERR_DECODE;
		t->format = f[2];
		t->asize = c[2];
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		free_tec_names(tl, n);
		return e;
	}
	list->count = n;
	list->name_list = tl;
	return DSH_OK;
}

/* S2F31 Date and Time Set Request: <A TIME>, 12 (YYMMDDhhmmss) or 16 (YYYYMMDDhhmmsscc) characters;
   the decoder copies it with its NUL into datime */
int DSH_EncodeS2F31(void *buffer, int buff_size, const char *datime, int *msg_len)
{
	if (!datime)
		return DSH_ERR_PARAM;
	return sx_enc_str(buffer, buff_size, datime, msg_len);
}

int DSH_DecodeS2F31(const void *buffer, int msg_len, char *datime)
{
	SECS_R r;
	char *s;
	int e;

	if (!datime)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	s = sr_ascii(&r);
	if (!r.err && strlen(s) != 12 && strlen(s) != 16)
		r.err = DSH_ERR_DECODE;
	if ((e = sr_end(&r)) == DSH_OK)
		strcpy(datime, s);
	free(s);
	return e;
}

/* S2F32 Date and Time Set Acknowledge: <B TIACK> */
int DSH_EncodeS2F32(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS2F32(const void *buffer, int msg_len, int *ack)
{
	return sx_dec_num(buffer, msg_len, -1, ack);
}

/* S2F33 and S2F35: L,2 <U4 DATAID> L,a L,2 <U4 id> L,b <U4 linked id>, a list of TRP_LINK
   (TCE_LINK has its layout: ceid, count, rpid_list); the structures carry no DATAID: 0 is sent,
   the one received is read and dropped */
static int enc_links(void *buffer, int buff_size, int count, void **links, int *msg_len)
{
	SECS_W w;
	TRP_LINK *l;
	int i;

	if (count < 0 || (count > 0 && !links))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_num(&w, ICODE_U4, 0);
	sw_list(&w, count);
	for (i = 0; i < count; i++) {
		if (!(l = links[i]) || l->count < 0 || (l->count > 0 && !l->vid_list))
			return DSH_ERR_PARAM;
		sw_list(&w, 2);
		sw_num(&w, ICODE_U4, l->rpid);
		sw_ints(&w, ICODE_U4, l->count, (const int32_t *)l->vid_list);
	}
	return sw_end(&w, msg_len);
}

static void free_links(void **list, int n)
{
	int i;

	for (i = 0; list && i < n; i++)
		if (list[i])
			free(((TRP_LINK *)list[i])->vid_list);
	sx_list_free(list, n);
}

static int dec_links(const void *buffer, int msg_len, int *count, void ***links)
{
	SECS_R r;
	TRP_LINK *l;
	void **ll = NULL;
	int i, k, n = 0, fmt, e;

	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	free(sr_item(&r, &fmt, &k));	/* DATAID */
	if (!r.err && fmt == ICODE_L)
		r.err = DSH_ERR_DECODE;
	n = sr_list(&r);
	if (!r.err && !(ll = sx_list_new(n, sizeof(TRP_LINK))))
		return DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++) {
		l = ll[i];
		sr_list_n(&r, 2);
		l->rpid = sr_u32(&r);
		l->vid_list = (uint32_t *)sr_ints(&r, &l->count);
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		free_links(ll, n);
		return e;
	}
	*count = n;
	*links = ll;
	return DSH_OK;
}

/* S2F33 Define Report: RPID and its VIDs */
int DSH_EncodeS2F33(void *buffer, int buff_size, const TRP_LIST *list, int *msg_len)
{
	if (!list)
		return DSH_ERR_PARAM;
	return enc_links(buffer, buff_size, list->count, list->rp_list, msg_len);
}

int DSH_DecodeS2F33(const void *buffer, int msg_len, TRP_LIST *list)
{
	if (!list)
		return DSH_ERR_PARAM;
	return dec_links(buffer, msg_len, &list->count, &list->rp_list);
}

/* S2F34 Define Report Acknowledge: <B DRACK> */
int DSH_EncodeS2F34(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS2F34(const void *buffer, int msg_len, int *ack)
{
	return sx_dec_num(buffer, msg_len, -1, ack);
}

/* S2F35 Link Event Report: CEID and its RPIDs */
int DSH_EncodeS2F35(void *buffer, int buff_size, const TCE_LIST *list, int *msg_len)
{
	if (!list)
		return DSH_ERR_PARAM;
	return enc_links(buffer, buff_size, list->count, list->ce_list, msg_len);
}

int DSH_DecodeS2F35(const void *buffer, int msg_len, TCE_LIST *list)
{
	if (!list)
		return DSH_ERR_PARAM;
	return dec_links(buffer, msg_len, &list->count, &list->ce_list);
}

/* S2F36 Link Event Report Acknowledge: <B LRACK> */
int DSH_EncodeS2F36(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS2F36(const void *buffer, int msg_len, int *ack)
{
	return sx_dec_num(buffer, msg_len, -1, ack);
}

/* S2F37 Enable/Disable Event Report: L,2 <BOOLEAN CEED> L,n <U4 CEID> */
int DSH_EncodeS2F37(void *buffer, int buff_size, const uint32_t *list, int count, int ceed, int *msg_len)
{
	SECS_W w;

	if (count < 0 || (count > 0 && !list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_num(&w, ICODE_BOOLEAN, ceed != 0);
	sw_ints(&w, ICODE_U4, count, (const int32_t *)list);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS2F37(const void *buffer, int msg_len, uint32_t *list, int max_count, int *count, int *ceed)
{
	SECS_R r;
	uint32_t v;
	int i, n, e, fmt, c;

	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	c = (int)sr_num(&r, &fmt);
	if (!r.err && fmt != ICODE_BOOLEAN)
		r.err = DSH_ERR_DECODE;
	n = sr_list(&r);
	for (i = 0; i < n; i++) {
		v = sr_u32(&r);
		if (i < max_count && list)
			list[i] = v;
	}
	if ((e = sr_end(&r)) != DSH_OK)
		return e;
	if (n > max_count || (n > 0 && !list))
		return DSH_ERR_BUFF;
	if (count)
		*count = n;
	if (ceed)
		*ceed = c != 0;
	return DSH_OK;
}

/* S2F38 Enable/Disable Event Report Acknowledge: <B ERACK> */
int DSH_EncodeS2F38(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS2F38(const void *buffer, int msg_len, int *ack)
{
	return sx_dec_num(buffer, msg_len, -1, ack);
}
