/*
 * Stand-in for SyvoLinMsgPro.dll, the SECS-II message library: S6F1/F2, S6F11/F12, S6F15/F16,
 * S6F19/F20, S6F23/F24, S7F1/F2, S7F3/F4, S7F5/F6 encoders and decoders (bodies per SEMI E5),
 * built on the item writer and reader of syvolin.c.
 */
#include <stdlib.h>
#include <string.h>
#include "syvolin.h"

#define V_MAX_DEPTH	32	/* nesting of L values a decoder accepts */

/* ---- TS6F11_V_INFO values (format L: asize items in link) ---- */

static int enc_v(SECS_W *w, const TS6F11_V_INFO *v, int depth)
{
	int i;

	if (!v || depth > V_MAX_DEPTH)
		return DSH_ERR_PARAM;
	if (v->format != ICODE_L) {
		sw_item(w, v->format, v->asize, v->value);
		return DSH_OK;
	}
	if (v->asize < 0 || (v->asize > 0 && !v->link))
		return DSH_ERR_PARAM;
	sw_list(w, v->asize);
	for (i = 0; i < v->asize; i++)
		if (enc_v(w, v->link[i], depth + 1) != DSH_OK)
			return DSH_ERR_PARAM;
	return DSH_OK;
}

/* writes a list of n values */
static int enc_v_list(SECS_W *w, int n, void **list)
{
	int i;

	if (n < 0 || (n > 0 && !list))
		return DSH_ERR_PARAM;
	sw_list(w, n);
	for (i = 0; i < n; i++)
		if (enc_v(w, list[i], 0) != DSH_OK)
			return DSH_ERR_PARAM;
	return DSH_OK;
}

static void free_v_list(void **list, int n);

static void free_v(TS6F11_V_INFO *v)
{
	free(v->value);
	if (v->format == ICODE_L)
		free_v_list(v->link, v->asize);
	else
		free(v->link);
}

static void free_v_list(void **list, int n)
{
	int i;

	for (i = 0; list && i < n; i++)
		if (list[i])
			free_v(list[i]);
	sx_list_free(list, n);
}

/* reads one value into v (vid 0: the messages carry no ids) */
static void dec_v(SECS_R *r, TS6F11_V_INFO *v, int depth)
{
	int i;

	v->value = sr_item(r, &v->format, &v->asize);
	if (r->err || v->format != ICODE_L)
		return;
	if (depth >= V_MAX_DEPTH) {
		r->err = DSH_ERR_DECODE;
		v->asize = 0;
		return;
	}
	if (!(v->link = sx_list_new(v->asize, sizeof(TS6F11_V_INFO)))) {
		r->err = DSH_ERR_PARAM;
		v->asize = 0;
		return;
	}
	for (i = 0; i < v->asize; i++)
		dec_v(r, v->link[i], depth + 1);
}

/* reads L,n values into a new list; NULL (r->err set) on error, *count then 0 */
static void **dec_v_list(SECS_R *r, int *count)
{
	void **list = NULL;
	int i, n;

	*count = 0;
	n = sr_list(r);
	if (r->err)
		return NULL;
	if (!(list = sx_list_new(n, sizeof(TS6F11_V_INFO)))) {
		r->err = DSH_ERR_PARAM;
		return NULL;
	}
	for (i = 0; i < n; i++)
		dec_v(r, list[i], 0);
	if (r->err) {
		free_v_list(list, n);
		return NULL;
	}
	*count = n;
	return list;
}

/* ---- S6F1 Trace Data Send: L,4 <TRID> <SMPLN U4> <STIME A> L,n <SV> ---- */

int DSH_EncodeS6F1(void *buffer, int buff_size, const TTRACE_DATA *info, int *msg_len)
{
	SECS_W w;
	TTRACE_SV *sv;
	int i;

	if (!info || info->count < 0 || (info->count > 0 && !info->sv_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 4);
	sw_value(&w, info->format, info->asize, info->trid);
	sw_num(&w, ICODE_U4, (uint32_t)info->smpln);
	sw_ascii(&w, info->stime);
	sw_list(&w, info->count);
	for (i = 0; i < info->count; i++) {
		if (!(sv = info->sv_list[i]))
			return DSH_ERR_PARAM;
		sw_value(&w, sv->format, sv->asize, sv->sv);
	}
	return sw_end(&w, msg_len);
}

/* an SV of format L must be L,0 (TTRACE_SV holds no list) */
int DSH_DecodeS6F1(const void *buffer, int msg_len, TTRACE_DATA *info)
{
	SECS_R r;
	TTRACE_SV *sv;
	void *trid, **list = NULL;
	char *stime;
	int tfmt, tsize, smpln, i, n = 0, e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 4);
	trid = sr_item(&r, &tfmt, &tsize);
	if (!r.err && tfmt == ICODE_L)
		r.err = DSH_ERR_DECODE;
	smpln = sr_i32(&r);
	stime = sr_ascii(&r);
	n = sr_list(&r);
	if (!r.err && !(list = sx_list_new(n, sizeof(TTRACE_SV))))
		r.err = DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++) {
		sv = list[i];
		sv->sv = sr_value(&r, &sv->format, &sv->asize);
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		for (i = 0; list && i < n; i++)
			free(((TTRACE_SV *)list[i])->sv);
		sx_list_free(list, n);
		free(trid);
		free(stime);
		return e;
	}
	info->trid = trid;
	info->format = tfmt;
	info->asize = tsize;
	info->smpln = smpln;
	info->stime = stime;
	info->count = n;
	info->sv_list = list;
	return DSH_OK;
}

/* S6F2 Trace Data Acknowledge: <ACKC6 B> */
int DSH_EncodeS6F2(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS6F2(const void *buffer, int msg_len, int32_t *ack)
{
	return sx_dec_num(buffer, msg_len, -1, ack);
}

/* ---- S6F11 Event Report Send / S6F16 Event Report Data:
   L,3 <DATAID U4> <CEID U4> L,a (L,2 <RPID U4> L,b <V>); TS6F11_CE_INFO has no DATAID: sent as 0 ---- */

static int enc_ce(void *buffer, int buff_size, const TS6F11_CE_INFO *info, int *msg_len)
{
	SECS_W w;
	TS6F11_RP_INFO *rp;
	int i;

	if (!info || info->rp_count < 0 || (info->rp_count > 0 && !info->rp_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 3);
	sw_num(&w, ICODE_U4, 0);
	sw_num(&w, ICODE_U4, info->ceid);
	sw_list(&w, info->rp_count);
	for (i = 0; i < info->rp_count; i++) {
		if (!(rp = info->rp_list[i]))
			return DSH_ERR_PARAM;
		sw_list(&w, 2);
		sw_num(&w, ICODE_U4, rp->rpid);
		if (enc_v_list(&w, rp->v_count, rp->v_list) != DSH_OK)
			return DSH_ERR_PARAM;
	}
	return sw_end(&w, msg_len);
}

static int dec_ce(const void *buffer, int msg_len, TS6F11_CE_INFO *info)
{
	SECS_R r;
	TS6F11_RP_INFO *rp;
	void **list = NULL;
	uint32_t ceid;
	int i, n, e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 3);
	sr_u32(&r);	/* DATAID */
	ceid = sr_u32(&r);
	n = sr_list(&r);
	if (!r.err && !(list = sx_list_new(n, sizeof(TS6F11_RP_INFO))))
		r.err = DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++) {
		rp = list[i];
		sr_list_n(&r, 2);
		rp->rpid = sr_u32(&r);
		rp->v_list = dec_v_list(&r, &rp->v_count);
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		for (i = 0; list && i < n; i++)
			free_v_list(((TS6F11_RP_INFO *)list[i])->v_list, ((TS6F11_RP_INFO *)list[i])->v_count);
		sx_list_free(list, n);
		return e;
	}
	info->ceid = ceid;
	info->rp_count = n;
	info->rp_list = list;
	return DSH_OK;
}

int DSH_EncodeS6F11(void *buffer, int buff_size, const TS6F11_CE_INFO *info, int *msg_len)
{
	return enc_ce(buffer, buff_size, info, msg_len);
}

int DSH_DecodeS6F11(const void *buffer, int msg_len, TS6F11_CE_INFO *info)
{
	return dec_ce(buffer, msg_len, info);
}

/* S6F12 Event Report Acknowledge: <ACKC6 B> */
int DSH_EncodeS6F12(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS6F12(const void *buffer, int msg_len, int32_t *ack)
{
	return sx_dec_num(buffer, msg_len, -1, ack);
}

/* S6F15 Event Report Request: <CEID U4> */
int DSH_EncodeS6F15(void *buffer, int buff_size, uint32_t ceid, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_U4, ceid, msg_len);
}

int DSH_DecodeS6F15(const void *buffer, int msg_len, uint32_t *ceid)
{
	return sx_dec_num(buffer, msg_len, -1, (int32_t *)ceid);
}

int DSH_EncodeS6F16(void *buffer, int buff_size, const TS6F11_CE_INFO *info, int *msg_len)
{
	return enc_ce(buffer, buff_size, info, msg_len);
}

int DSH_DecodeS6F16(const void *buffer, int msg_len, TS6F11_CE_INFO *info)
{
	return dec_ce(buffer, msg_len, info);
}

/* S6F19 Individual Report Request: <RPID U4> */
int DSH_EncodeS6F19(void *buffer, int buff_size, uint32_t rpid, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_U4, rpid, msg_len);
}

int DSH_DecodeS6F19(const void *buffer, int msg_len, uint32_t *rpid)
{
	return sx_dec_num(buffer, msg_len, -1, (int32_t *)rpid);
}

/* S6F20 Individual Report Data: L,n <V> (no RPID: decoded rpid 0) */
int DSH_EncodeS6F20(void *buffer, int buff_size, const TS6F11_RP_INFO *info, int *msg_len)
{
	SECS_W w;

	if (!info)
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	if (enc_v_list(&w, info->v_count, info->v_list) != DSH_OK)
		return DSH_ERR_PARAM;
	return sw_end(&w, msg_len);
}

int DSH_DecodeS6F20(const void *buffer, int msg_len, TS6F11_RP_INFO *info)
{
	SECS_R r;
	void **list;
	int n, e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	list = dec_v_list(&r, &n);
	if ((e = sr_end(&r)) != DSH_OK) {
		free_v_list(list, n);
		return e;
	}
	info->rpid = 0;
	info->v_count = n;
	info->v_list = list;
	return DSH_OK;
}

/* S6F23 Request Spooled Data: <RSDC U1> */
int DSH_EncodeS6F23(void *buffer, int buff_size, int rsdc, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_U1, rsdc, msg_len);
}

int DSH_DecodeS6F23(const void *buffer, int msg_len, int32_t *rsdc)
{
	return sx_dec_num(buffer, msg_len, -1, rsdc);
}

/* S6F24 Request Spooled Data Acknowledgement Send: <RSDA B> */
int DSH_EncodeS6F24(void *buffer, int buff_size, int rsda, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, rsda, msg_len);
}

int DSH_DecodeS6F24(const void *buffer, int msg_len, int32_t *rsda)
{
	return sx_dec_num(buffer, msg_len, -1, rsda);
}

/* ---- stream 7 ---- */

/* reads a PPBODY (A, J or B) as a malloc'd NUL-terminated block */
static char *dec_ppbody(SECS_R *r)
{
	int fmt, n;
	char *s = sr_item(r, &fmt, &n);

	if (!r->err && fmt != ICODE_A && fmt != ICODE_J && fmt != ICODE_B) {
		free(s);
		r->err = DSH_ERR_DECODE;
		return NULL;
	}
	return s;
}

/* copies s into the caller's buffer dst (sized by the caller for the body) and frees s */
static void put_str(char *dst, char *s)
{
	strcpy(dst, s ? s : "");
	free(s);
}

/* S7F1 Process Program Load Inquire: L,2 <PPID A> <LENGTH U4> */
int DSH_EncodeS7F1(void *buffer, int buff_size, const char *ppid, int length, int *msg_len)
{
	return sx_enc_str_num(buffer, buff_size, ppid, ICODE_U4, (uint32_t)length, msg_len);
}

int DSH_DecodeS7F1(const void *buffer, int msg_len, char *ppid, uint32_t *length)
{
	char *s;
	int e;

	if (!ppid || !length)
		return DSH_ERR_PARAM;
	if ((e = sx_dec_str_num(buffer, msg_len, &s, (int32_t *)length)) == DSH_OK)
		put_str(ppid, s);
	return e;
}

/* S7F2 Process Program Load Grant: <PPGNT B> (also the body of S7F30) */
int DSH_EncodeS7F2(void *buffer, int buff_size, int ppgnt, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ppgnt, msg_len);
}

int DSH_DecodeS7F2(const void *buffer, int msg_len, int32_t *ppgnt)
{
	return sx_dec_num(buffer, msg_len, -1, ppgnt);
}

/* S7F3 Process Program Send / S7F6 Process Program Data: L,2 <PPID A> <PPBODY A>;
   empty_ok: L,0 (S7F6, request denied) gives two empty strings */
static int dec_pp(const void *buffer, int msg_len, char *ppid, char *ppbody, int empty_ok)
{
	SECS_R r;
	char *s = NULL, *b = NULL;
	int n, e;

	if (!ppid || !ppbody)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	n = sr_list(&r);
	if (!r.err && n != 2 && !(n == 0 && empty_ok))
		r.err = DSH_ERR_DECODE;
	if (n == 2) {
		s = sr_ascii(&r);
		b = dec_ppbody(&r);
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		free(s);
		free(b);
		return e;
	}
	put_str(ppid, s);
	put_str(ppbody, b);
	return DSH_OK;
}

int DSH_EncodeS7F3(void *buffer, int buff_size, const char *ppid, const char *ppbody, int *msg_len)
{
	return sx_enc_str2(buffer, buff_size, ppid, ppbody, msg_len);
}

int DSH_DecodeS7F3(const void *buffer, int msg_len, char *ppid, char *ppbody)
{
	return dec_pp(buffer, msg_len, ppid, ppbody, 0);
}

/* S7F4 Process Program Acknowledge: <ACKC7 B> */
int DSH_EncodeS7F4(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS7F4(const void *buffer, int msg_len, int32_t *ack)
{
	return sx_dec_num(buffer, msg_len, -1, ack);
}

/* S7F5 Process Program Request: <PPID A> */
int DSH_EncodeS7F5(void *buffer, int buff_size, const char *ppid, int *msg_len)
{
	return sx_enc_str(buffer, buff_size, ppid, msg_len);
}

int DSH_DecodeS7F5(const void *buffer, int msg_len, char *ppid)
{
	return sx_dec_str(buffer, msg_len, ppid, 0);
}

int DSH_EncodeS7F6(void *buffer, int buff_size, const char *ppid, const char *ppbody, int *msg_len)
{
	return sx_enc_str2(buffer, buff_size, ppid, ppbody, msg_len);
}

int DSH_DecodeS7F6(const void *buffer, int msg_len, char *ppid, char *ppbody)
{
	return dec_pp(buffer, msg_len, ppid, ppbody, 1);
}
