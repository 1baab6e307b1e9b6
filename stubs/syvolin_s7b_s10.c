/*
 * Stand-in for SyvoLinMsgPro.dll, the SECS-II message library: S7F17-S7F29 and S10F1-S10F6
 * encoders and decoders (bodies per SEMI E5), built on the item writer and reader of syvolin.c.
 */
#include <stdlib.h>
#include <string.h>
#include "syvolin.h"

/* ---- shared by several messages; ACKC7 and ACKC10 replies: <B1> ---- */

/* frees what a TS7F23_INFO holds (as LIB.DshFreeTS7F23_INFO) */
static void free_s7f23(TS7F23_INFO *info)
{
	TFPP_CCODE *c;
	int i, k;

	free(info->ppid);
	free(info->mdln);
	free(info->softrev);
	for (i = 0; info->ccode_list && i < info->ccode_count; i++) {
		if (!(c = info->ccode_list[i]))
			continue;
		free(c->ccode);
		for (k = 0; c->ppara_list && k < c->ppara_count; k++)
			if (c->ppara_list[k])
				free(((TFPP_PARA *)c->ppara_list[k])->ppara);
		sx_list_free(c->ppara_list, c->ppara_count);
	}
	sx_list_free(info->ccode_list, info->ccode_count);
	memset(info, 0, sizeof(*info));
}

/* L,4 <PPID> <MDLN> <SOFTREV> L,c {L,2 <CCODE> L,p <PPARM>} */
static int enc_s7f23(void *buffer, int buff_size, const TS7F23_INFO *info, int *msg_len)
{
	SECS_W w;
	TFPP_CCODE *c;
	TFPP_PARA *p;
	int i, k;

	if (!info || info->ccode_count < 0 || (info->ccode_count > 0 && !info->ccode_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 4);
	sw_ascii(&w, info->ppid);
	sw_ascii(&w, info->mdln);
	sw_ascii(&w, info->softrev);
	sw_list(&w, info->ccode_count);
	for (i = 0; i < info->ccode_count; i++) {
		c = info->ccode_list[i];
		if (!c || c->ccode_fmt == ICODE_L || c->ppara_count < 0 || (c->ppara_count > 0 && !c->ppara_list))
			return DSH_ERR_PARAM;
		sw_list(&w, 2);
		sw_item(&w, c->ccode_fmt, c->ccode_size, c->ccode);
		sw_list(&w, c->ppara_count);
		for (k = 0; k < c->ppara_count; k++) {
			if (!(p = c->ppara_list[k]) || p->ppara_fmt == ICODE_L)
				return DSH_ERR_PARAM;
			sw_item(&w, p->ppara_fmt, p->ppara_size, p->ppara);
		}
	}
	return sw_end(&w, msg_len);
}

/* allow_empty: L,0 (S7F26 for a PPID not found) gives an all-zero info */
static int dec_s7f23(const void *buffer, int msg_len, TS7F23_INFO *info, int allow_empty)
{
	SECS_R r;
	TS7F23_INFO t;
	TFPP_CCODE *c;
	TFPP_PARA *p;
	int i, k, n, e;

	if (!info)
		return DSH_ERR_PARAM;
	memset(&t, 0, sizeof(t));
	sr_init(&r, buffer, msg_len);
	n = sr_list(&r);
	if (n != 4 && !(allow_empty && n == 0 && !r.err))
		r.err = DSH_ERR_DECODE;
	if (n == 4 && !r.err) {
		t.ppid = sr_ascii(&r);
		t.mdln = sr_ascii(&r);
		t.softrev = sr_ascii(&r);
		n = sr_list(&r);
		if (!r.err && !(t.ccode_list = sx_list_new(n, sizeof(TFPP_CCODE))))
			r.err = DSH_ERR_PARAM;
		else if (!r.err)
			t.ccode_count = n;
		for (i = 0; i < t.ccode_count && !r.err; i++) {
			c = t.ccode_list[i];
			sr_list_n(&r, 2);
			c->ccode = sr_item(&r, &c->ccode_fmt, &c->ccode_size);
			c->max_ccode_size = c->ccode_size;
			if (!r.err && c->ccode_fmt == ICODE_L)
				r.err = DSH_ERR_DECODE;
			n = sr_list(&r);
			if (!r.err && !(c->ppara_list = sx_list_new(n, sizeof(TFPP_PARA))))
				r.err = DSH_ERR_PARAM;
			else if (!r.err)
				c->ppara_count = n;
			for (k = 0; k < c->ppara_count && !r.err; k++) {
				p = c->ppara_list[k];
				p->ppara = sr_item(&r, &p->ppara_fmt, &p->ppara_size);
				p->max_ppara_size = p->ppara_size;
				if (!r.err && p->ppara_fmt == ICODE_L)
					r.err = DSH_ERR_DECODE;
			}
		}
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		free_s7f23(&t);
		return e;
	}
	*info = t;
	return DSH_OK;
}

/* L,2 <TID B1> <TEXT A> */
static int enc_tid_text(void *buffer, int buff_size, int tid, const char *text, int *msg_len)
{
	SECS_W w;

	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_num(&w, ICODE_B, tid);
	sw_ascii(&w, text);
	return sw_end(&w, msg_len);
}

/* the text goes to the caller's text_len bytes, NUL included */
static int dec_tid_text(const void *buffer, int msg_len, int *tid, char *text, int text_len)
{
	SECS_R r;
	char *s = NULL;
	int t = 0, e;

	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	t = sr_i32(&r);
	s = sr_ascii(&r);
	if ((e = sr_end(&r)) != DSH_OK) {
		free(s);
		return e;
	}
	if (!text || (int)strlen(s) >= text_len) {
		free(s);
		return DSH_ERR_BUFF;
	}
	strcpy(text, s);
	free(s);
	if (tid)
		*tid = t;
	return DSH_OK;
}

/* ---- S7F17 Delete Process Program Send: L,n <PPID>; S7F18 <ACKC7> ---- */

int DSH_EncodeS7F17(void *buffer, int buff_size, const TPPID_LIST *list, int *msg_len)
{
	return sx_enc_strs(buffer, buff_size, list, msg_len);
}

int DSH_DecodeS7F17(const void *buffer, int msg_len, TPPID_LIST *list)
{
	return sx_dec_strs(buffer, msg_len, list);
}

int DSH_EncodeS7F18(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS7F18(const void *buffer, int msg_len, int *ack)
{
	return sx_dec_num(buffer, msg_len, -1, ack);
}

/* ---- S7F19 Current EPPD Request: header only; S7F20 Current EPPD Data: L,n <PPID> ---- */

int DSH_EncodeS7F19(void *buffer, int buff_size, int *msg_len)
{
	return sx_enc_empty(msg_len);
}

int DSH_DecodeS7F19(const void *buffer, int msg_len)
{
	return sx_dec_empty(msg_len);
}

int DSH_EncodeS7F20(void *buffer, int buff_size, const TPPID_LIST *list, int *msg_len)
{
	return sx_enc_strs(buffer, buff_size, list, msg_len);
}

int DSH_DecodeS7F20(const void *buffer, int msg_len, TPPID_LIST *list)
{
	return sx_dec_strs(buffer, msg_len, list);
}

/* ---- S7F23 Formatted Process Program Send; S7F24 <ACKC7> ---- */

int DSH_EncodeS7F23(void *buffer, int buff_size, const TS7F23_INFO *info, int *msg_len)
{
	return enc_s7f23(buffer, buff_size, info, msg_len);
}

int DSH_DecodeS7F23(const void *buffer, int msg_len, TS7F23_INFO *info)
{
	return dec_s7f23(buffer, msg_len, info, 0);
}

int DSH_EncodeS7F24(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS7F24(const void *buffer, int msg_len, int *ack)
{
	return sx_dec_num(buffer, msg_len, -1, ack);
}

/* ---- S7F25 Formatted Process Program Request: <PPID>; S7F26 Data: as S7F23, or L,0 ---- */

int DSH_EncodeS7F25(void *buffer, int buff_size, const char *ppid, int *msg_len)
{
	return sx_enc_str(buffer, buff_size, ppid, msg_len);
}

/* ppid: the caller's block, at least msg_len + 1 bytes */
int DSH_DecodeS7F25(const void *buffer, int msg_len, char *ppid)
{
	return sx_dec_str(buffer, msg_len, ppid, 0);
}

int DSH_EncodeS7F26(void *buffer, int buff_size, const TS7F23_INFO *info, int *msg_len)
{
	return enc_s7f23(buffer, buff_size, info, msg_len);
}

int DSH_DecodeS7F26(const void *buffer, int msg_len, TS7F23_INFO *info)
{
	return dec_s7f23(buffer, msg_len, info, 1);
}

/* ---- S7F27 Process Program Verification Send: L,2 <PPID> L,n {L,3 <ACKC7A U1> <SEQNUM U2>
   <ERRW7 A>}; S7F28: header only ---- */

int DSH_EncodeS7F27(void *buffer, int buff_size, const TPP_PVS_LIST *list, int *msg_len)
{
	SECS_W w;
	TPP_PVS_INFO *p;
	int i;

	if (!list || list->err_count < 0 || (list->err_count > 0 && !list->err_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_ascii(&w, list->ppid);
	sw_list(&w, list->err_count);
	for (i = 0; i < list->err_count; i++) {
		if (!(p = list->err_list[i]))
			return DSH_ERR_PARAM;
		sw_list(&w, 3);
		sw_num(&w, ICODE_U1, p->ackc7a);
		sw_num(&w, ICODE_U2, p->seqnum);
		sw_ascii(&w, p->errw7);
	}
	return sw_end(&w, msg_len);
}

int DSH_DecodeS7F27(const void *buffer, int msg_len, TPP_PVS_LIST *list)
{
	SECS_R r;
	char *ppid = NULL;
	void **errs = NULL;
	TPP_PVS_INFO *p;
	int i, n = 0, e;

	if (!list)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	ppid = sr_ascii(&r);
	n = sr_list(&r);
	if (!r.err && !(errs = sx_list_new(n, sizeof(TPP_PVS_INFO))))
		r.err = DSH_ERR_PARAM;
	for (i = 0; errs && i < n && !r.err; i++) {
		p = errs[i];
		sr_list_n(&r, 3);
		p->ackc7a = sr_i32(&r);
		p->seqnum = sr_i32(&r);
		p->errw7 = sr_ascii(&r);
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		for (i = 0; errs && i < n; i++)
			free(((TPP_PVS_INFO *)errs[i])->errw7);
		sx_list_free(errs, errs ? n : 0);
		free(ppid);
		return e;
	}
	list->ppid = ppid;
	list->err_count = n;
	list->err_list = errs;
	return DSH_OK;
}

int DSH_EncodeS7F28(void *buffer, int buff_size, int *msg_len)
{
	return sx_enc_empty(msg_len);
}

int DSH_DecodeS7F28(const void *buffer, int msg_len)
{
	return sx_dec_empty(msg_len);
}

/* ---- S7F29 Process Program Verification Inquire: <LENGTH U4> (reply S7F30 <PPGNT>) ---- */

int DSH_EncodeS7F29(void *buffer, int buff_size, uint32_t length, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_U4, length, msg_len);
}

int DSH_DecodeS7F29(const void *buffer, int msg_len, uint32_t *length)
{
	return sx_dec_num(buffer, msg_len, -1, (int32_t *)length);
}

/* ---- S10F1 Terminal Request, S10F3 Terminal Display Single: L,2 <TID> <TEXT>;
   S10F2/S10F4/S10F6: <ACKC10> ---- */

int DSH_EncodeS10F1(void *buffer, int buff_size, int tid, const char *text, int *msg_len)
{
	return enc_tid_text(buffer, buff_size, tid, text, msg_len);
}

int DSH_DecodeS10F1(const void *buffer, int msg_len, int *tid, char *text, int text_len)
{
	return dec_tid_text(buffer, msg_len, tid, text, text_len);
}

int DSH_EncodeS10F2(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS10F2(const void *buffer, int msg_len, int *ack)
{
	return sx_dec_num(buffer, msg_len, -1, ack);
}

int DSH_EncodeS10F3(void *buffer, int buff_size, int tid, const char *text, int *msg_len)
{
	return enc_tid_text(buffer, buff_size, tid, text, msg_len);
}

int DSH_DecodeS10F3(const void *buffer, int msg_len, int *tid, char *text, int text_len)
{
	return dec_tid_text(buffer, msg_len, tid, text, text_len);
}

int DSH_EncodeS10F4(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS10F4(const void *buffer, int msg_len, int *ack)
{
	return sx_dec_num(buffer, msg_len, -1, ack);
}

/* ---- S10F5 Terminal Display Multi-Block: L,2 <TID> L,n <TEXT> ---- */

int DSH_EncodeS10F5(void *buffer, int buff_size, const TTERMTEXT_INFO *info, int *msg_len)
{
	SECS_W w;

	if (!info || info->text_count < 0 || (info->text_count > 0 && !info->text_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_num(&w, ICODE_B, info->tid);
	sw_strs(&w, info->text_count, info->text_list);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS10F5(const void *buffer, int msg_len, TTERMTEXT_INFO *info)
{
	SECS_R r;
	char **texts;
	int n, tid, e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	tid = sr_i32(&r);
	texts = sr_strs(&r, &n);
	if ((e = sr_end(&r)) != DSH_OK) {
		sx_list_free((void **)texts, n);
		return e;
	}
	info->tid = tid;
	info->text_count = n;
	info->text_list = texts;
	return DSH_OK;
}

int DSH_EncodeS10F6(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS10F6(const void *buffer, int msg_len, int *ack)
{
	return sx_dec_num(buffer, msg_len, -1, ack);
}
