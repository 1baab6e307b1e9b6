/*
 * Stand-in for SyvoLinMsgPro.dll, the SECS-II message library: S3F17/F18, S3F23/F24, S3F25/F26,
 * S3F27/F28 (carrier, port group, port and access mode actions) and S5F1/F2, S5F3/F4, S5F5/F6
 * (alarms) encoders and decoders, bodies per SEMI E5, built on the item writer and reader of
 * syvolin.c.
 */
#include <stdlib.h>
#include <string.h>
#include "syvolin.h"

#define CA_CONTENTMAP	5	/* INFO.CA_ContentMap: the one attribute whose data is a TCACT_CONTENT */

/* carrier action and attribute names as LIB.S3_S7.cs sets them from action_index / attr_index */
static const char *const cact_actions[] = {
	"Bind", "CancelBind", "CancelCarrier", "CancelCarrierAtPort", "CancelCarrierNotification",
	"CancelCarrierOut", "CarrierIn", "CarrierNotification", "CarrierOut", "CarrierReCreate",
	"CarrierRelease", "ProceedWithCarrier"
};
static const char *const cact_attrs[] = {
	"ObjType", "ObjID", "Capacity", "CarrierAccessingStatus", "CarrierIDStatus", "ContentMap",
	"LocationID", "SlotMap", "SlotMapStatus", "SubstrateCount", "Usage"
};

/* index of s in tab, -1 if not there */
static int name_index(const char *const *tab, int n, const char *s)
{
	int i;

	for (i = 0; s && i < n; i++)
		if (!strcmp(tab[i], s))
			return i;
	return -1;
}

/* one element of format B (ALCD, ALED, ACKC5) */
static int32_t get_b(SECS_R *r)
{
	if (sr_peek(r) != ICODE_B && !r->err)
		r->err = DSH_ERR_DECODE;
	return sr_i32(r);
}

static int is_int(int fmt)
{
	switch (fmt) {
	case ICODE_I1: case ICODE_I2: case ICODE_I4: case ICODE_I8:
	case ICODE_U1: case ICODE_U2: case ICODE_U4: case ICODE_U8:
		return 1;
	}
	return 0;
}

/* element i of a value block of an integer format, as U4 */
static uint32_t elem_u32(const void *v, int fmt, int i)
{
	switch (fmt) {
	case ICODE_I1: return (uint32_t)((const int8_t *)v)[i];
	case ICODE_U1: return ((const uint8_t *)v)[i];
	case ICODE_I2: return (uint32_t)((const int16_t *)v)[i];
	case ICODE_U2: return ((const uint16_t *)v)[i];
	case ICODE_I4: return (uint32_t)((const int32_t *)v)[i];
	case ICODE_U4: return ((const uint32_t *)v)[i];
	default: return (uint32_t)((const uint64_t *)v)[i];	/* I8, U8 */
	}
}

/* reads any item, lists with what they hold */
static void skip_item(SECS_R *r)
{
	int fmt, n, i;

	free(sr_item(r, &fmt, &n));
	if (fmt == ICODE_L)
		for (i = 0; i < n && !r->err; i++)
			skip_item(r);
}

/* S3F18, S3F24, S3F26: L,2 <U1 CAACK> L,n {L,2 <U4 ERRCODE> <A ERRTEXT>};
   S3F23, S3F25 parameters: L,n {L,2 <A PARAMNAME> <PARAMVAL>} (sw_paras, sr_paras) */

/* ---- S3F17 Carrier Action Request:
   L,5 <U4 DATAID> <A CARRIERACTION> <A CARRIERSPEC> <U1 PTN> L,n {L,2 <A CATTRID> <CATTRDATA>};
   ContentMap data: L,m {L,2 <A LOTID> <A SUBSTID>}; other attributes carry no data here: L,0 ---- */

static void free_cact_paras(void **list, int n)
{
	TCACT_PARA *p;
	TCACT_CONTENT *c;
	int i;

	for (i = 0; list && i < n; i++) {
		if (!(p = list[i]))
			continue;
		free(p->cattrid);
		if ((c = p->cattrdata) && p->attr_index == CA_CONTENTMAP) {
			sx_list_free((void **)c->lotid, c->count);
			sx_list_free((void **)c->substid, c->count);
		}
		free(p->cattrdata);
	}
	sx_list_free(list, n);
}

static TCACT_CONTENT *get_content(SECS_R *r)
{
	TCACT_CONTENT *c;
	int i, n = sr_list(r);

	if (r->err)
		return NULL;
	if (!(c = calloc(1, sizeof(*c))) || !(c->lotid = sx_block_new(n, sizeof(char *)))
	    || !(c->substid = sx_block_new(n, sizeof(char *)))) {
		if (c)
			free(c->lotid);
		free(c);
		r->err = DSH_ERR_PARAM;
		return NULL;
	}
	c->count = n;
	for (i = 0; i < n && !r->err; i++) {
		sr_list_n(r, 2);
		c->lotid[i] = sr_ascii(r);
		c->substid[i] = sr_ascii(r);
	}
	return c;
}

int DSH_EncodeS3F17(void *buffer, int buff_size, const TCACT_INFO *info, int *msg_len)
{
	SECS_W w;
	TCACT_PARA *p;
	TCACT_CONTENT *c;
	int i, j;

	if (!info || info->cp_count < 0 || (info->cp_count > 0 && !info->cp_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 5);
	sw_num(&w, ICODE_U4, info->dataid);
	sw_ascii(&w, info->caction);
	sw_ascii(&w, info->carspec);
	sw_num(&w, ICODE_U1, info->ptn);
	sw_list(&w, info->cp_count);
	for (i = 0; i < info->cp_count; i++) {
		if (!(p = info->cp_list[i]))
			return DSH_ERR_PARAM;
		sw_list(&w, 2);
		sw_ascii(&w, p->cattrid);
		c = p->attr_index == CA_CONTENTMAP ? p->cattrdata : NULL;
		if (!c) {
			sw_list(&w, 0);
			continue;
		}
		if (c->count < 0 || (c->count > 0 && (!c->lotid || !c->substid)))
			return DSH_ERR_PARAM;
		sw_list(&w, c->count);
		for (j = 0; j < c->count; j++) {
			sw_list(&w, 2);
			sw_ascii(&w, c->lotid[j]);
			sw_ascii(&w, c->substid[j]);
		}
	}
	return sw_end(&w, msg_len);
}

/* action_index and attr_index from the names (-1 for a name LIB doesn't know) */
int DSH_DecodeS3F17(const void *buffer, int msg_len, TCACT_INFO *info)
{
	SECS_R r;
	TCACT_INFO t;
	TCACT_PARA *p;
	int i, e;

	if (!info)
		return DSH_ERR_PARAM;
	memset(&t, 0, sizeof(t));
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 5);
	t.dataid = sr_u32(&r);
	t.caction = sr_ascii(&r);
	t.carspec = sr_ascii(&r);
	t.ptn = sr_i32(&r);
	t.cp_count = sr_list(&r);
	if (!r.err && !(t.cp_list = sx_list_new(t.cp_count, sizeof(TCACT_PARA))))
		r.err = DSH_ERR_PARAM;
	if (!t.cp_list)
		t.cp_count = 0;
	for (i = 0; i < t.cp_count && !r.err; i++) {
		p = t.cp_list[i];
		sr_list_n(&r, 2);
		p->cattrid = sr_ascii(&r);
		p->attr_index = name_index(cact_attrs, sizeof(cact_attrs) / sizeof(*cact_attrs), p->cattrid);
		if (p->attr_index == CA_CONTENTMAP)
			p->cattrdata = get_content(&r);
		else
			skip_item(&r);
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		free(t.caction);
		free(t.carspec);
		free_cact_paras(t.cp_list, t.cp_count);
		return e;
	}
	t.action_index = name_index(cact_actions, sizeof(cact_actions) / sizeof(*cact_actions), t.caction);
	*info = t;
	return DSH_OK;
}

int DSH_EncodeS3F18(void *buffer, int buff_size, const TCACT_ERR_INFO *erinfo, int *msg_len)
{
	return sx_enc_ack_errs(buffer, buff_size, erinfo, msg_len);
}

int DSH_DecodeS3F18(const void *buffer, int msg_len, TCACT_ERR_INFO *info)
{
	return sx_dec_ack_errs(buffer, msg_len, info);
}

/* ---- S3F23 Port Group Action Request: L,3 <A PGRPACTION> <A PORTGRPNAME> L,n {params} ---- */

int DSH_EncodeS3F23(void *buffer, int buff_size, const TPORTG_INFO *info, int *msg_len)
{
	SECS_W w;
	int e;

	if (!info)
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 3);
	sw_ascii(&w, info->portgrpaction);
	sw_ascii(&w, info->portgrpname);
	if ((e = sw_paras(&w, info->pn_count, info->pn_list)) != DSH_OK)
		return e;
	return sw_end(&w, msg_len);
}

int DSH_DecodeS3F23(const void *buffer, int msg_len, TPORTG_INFO *info)
{
	SECS_R r;
	TPORTG_INFO t;
	int e;

	if (!info)
		return DSH_ERR_PARAM;
	memset(&t, 0, sizeof(t));
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 3);
	t.portgrpaction = sr_ascii(&r);
	t.portgrpname = sr_ascii(&r);
	t.pn_list = sr_paras(&r, &t.pn_count);
	if ((e = sr_end(&r)) != DSH_OK) {
		free(t.portgrpaction);
		free(t.portgrpname);
		sx_paras_free(t.pn_list, t.pn_count);
		return e;
	}
	*info = t;
	return DSH_OK;
}

int DSH_EncodeS3F24(void *buffer, int buff_size, const TCACT_ERR_INFO *erinfo, int *msg_len)
{
	return sx_enc_ack_errs(buffer, buff_size, erinfo, msg_len);
}

int DSH_DecodeS3F24(const void *buffer, int msg_len, TCACT_ERR_INFO *info)
{
	return sx_dec_ack_errs(buffer, msg_len, info);
}

/* ---- S3F25 Port Action Request: L,3 <A PORTACTION> <U1 PTN> L,n {params} ---- */

int DSH_EncodeS3F25(void *buffer, int buff_size, const TPORT_INFO *info, int *msg_len)
{
	SECS_W w;
	int e;

	if (!info)
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 3);
	sw_ascii(&w, info->portaction);
	sw_num(&w, ICODE_U1, info->ptn);
	if ((e = sw_paras(&w, info->pn_count, info->pn_list)) != DSH_OK)
		return e;
	return sw_end(&w, msg_len);
}

int DSH_DecodeS3F25(const void *buffer, int msg_len, TPORT_INFO *info)
{
	SECS_R r;
	TPORT_INFO t;
	int e;

	if (!info)
		return DSH_ERR_PARAM;
	memset(&t, 0, sizeof(t));
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 3);
	t.portaction = sr_ascii(&r);
	t.ptn = sr_i32(&r);
	t.pn_list = sr_paras(&r, &t.pn_count);
	if ((e = sr_end(&r)) != DSH_OK) {
		free(t.portaction);
		sx_paras_free(t.pn_list, t.pn_count);
		return e;
	}
	*info = t;
	return DSH_OK;
}

int DSH_EncodeS3F26(void *buffer, int buff_size, const TCACT_ERR_INFO *erinfo, int *msg_len)
{
	return sx_enc_ack_errs(buffer, buff_size, erinfo, msg_len);
}

int DSH_DecodeS3F26(const void *buffer, int msg_len, TCACT_ERR_INFO *info)
{
	return sx_dec_ack_errs(buffer, msg_len, info);
}

/* ---- S3F27 Change Access: L,2 <U1 ACCESSMODE> L,n <U1 PTN>; port_list is a flat int block ---- */

int DSH_EncodeS3F27(void *buffer, int buff_size, const TACCESS_INFO *info, int *msg_len)
{
	SECS_W w;

	if (!info || info->port_count < 0 || (info->port_count > 0 && !info->port_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_num(&w, ICODE_U1, info->accessmode);
	sw_ints(&w, ICODE_U1, info->port_count, info->port_list);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS3F27(const void *buffer, int msg_len, TACCESS_INFO *info)
{
	SECS_R r;
	int32_t mode, *ports = NULL;
	int n, e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	mode = sr_i32(&r);
	ports = sr_ints(&r, &n);
	if ((e = sr_end(&r)) != DSH_OK) {
		free(ports);
		return e;
	}
	info->accessmode = mode;
	info->port_count = n;
	info->port_list = ports;
	return DSH_OK;
}

/* S3F28: L,2 <U1 CAACK> L,n {L,3 <U1 PTN> <U4 ERRCODE> <A ERRTEXT>} */
int DSH_EncodeS3F28(void *buffer, int buff_size, const TACCESS_ERR_INFO *erinfo, int *msg_len)
{
	SECS_W w;
	TACCESS_ERR_PORT *e;
	int i;

	if (!erinfo || erinfo->err_count < 0 || (erinfo->err_count > 0 && !erinfo->err_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_num(&w, ICODE_U1, erinfo->caack);
	sw_list(&w, erinfo->err_count);
	for (i = 0; i < erinfo->err_count; i++) {
		if (!(e = erinfo->err_list[i]))
			return DSH_ERR_PARAM;
		sw_list(&w, 3);
		sw_num(&w, ICODE_U1, e->port);
		sw_num(&w, ICODE_U4, e->errcode);
		sw_ascii(&w, e->errtext);
	}
	return sw_end(&w, msg_len);
}

int DSH_DecodeS3F28(const void *buffer, int msg_len, TACCESS_ERR_INFO *info)
{
	SECS_R r;
	TACCESS_ERR_PORT *p;
	void **list = NULL;
	int32_t caack;
	int i, n, e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	caack = sr_i32(&r);
	n = sr_list(&r);
	if (!r.err && !(list = sx_list_new(n, sizeof(TACCESS_ERR_PORT))))
		return DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++) {
		p = list[i];
		sr_list_n(&r, 3);
		p->port = sr_i32(&r);
		p->errcode = sr_i32(&r);
		p->errtext = sr_ascii(&r);
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		for (i = 0; list && i < n; i++)
			free(((TACCESS_ERR_PORT *)list[i])->errtext);
		sx_list_free(list, n);
		return e;
	}
	info->caack = caack;
	info->err_count = n;
	info->err_list = list;
	return DSH_OK;
}

/* ---- stream 5 ---- */

/* alarm: L,3 <B ALCD> <U4 ALID> <A ALTX>; ALCD bit 8 is on_off (alarm set), bits 1-7 alcd */
static void put_alarm(SECS_W *w, const TAL_S5F1_INFO *a)
{
	sw_list(w, 3);
	sw_num(w, ICODE_B, (a->alcd & 0x7f) | (a->on_off ? 0x80 : 0));
	sw_num(w, ICODE_U4, a->alid);
	sw_ascii(w, a->altx);
}

static void get_alarm(SECS_R *r, TAL_S5F1_INFO *a)
{
	int32_t alcd;

	sr_list_n(r, 3);
	alcd = get_b(r);
	a->alcd = (uint8_t)(alcd & 0x7f);
	a->on_off = (alcd >> 7) & 1;
	a->alid = sr_u32(r);
	a->altx = sr_ascii(r);
}

/* S5F1 Alarm Report Send */
int DSH_EncodeS5F1(void *buffer, int buff_size, const TAL_S5F1_INFO *info, int *msg_len)
{
	SECS_W w;

	if (!info)
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	put_alarm(&w, info);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS5F1(const void *buffer, int msg_len, TAL_S5F1_INFO *info)
{
	SECS_R r;
	TAL_S5F1_INFO t;
	int e;

	if (!info)
		return DSH_ERR_PARAM;
	memset(&t, 0, sizeof(t));
	sr_init(&r, buffer, msg_len);
	get_alarm(&r, &t);
	if ((e = sr_end(&r)) != DSH_OK) {
		free(t.altx);
		return e;
	}
	*info = t;
	return DSH_OK;
}

/* S5F2 Alarm Report Acknowledge: <B ACKC5> */
int DSH_EncodeS5F2(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS5F2(const void *buffer, int msg_len, int *ack)
{
	return sx_dec_num(buffer, msg_len, ICODE_B, ack);
}

/* S5F3 Enable/Disable Alarm Send: L,2 <B ALED> <U4 ALID>; all_flag: a zero-length ALID (all alarms) */
int DSH_EncodeS5F3(void *buffer, int buff_size, uint32_t alid, int aled, int all_flag, int *msg_len)
{
	SECS_W w;

	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_num(&w, ICODE_B, aled);
	if (all_flag)
		sw_item(&w, ICODE_U4, 0, NULL);
	else
		sw_num(&w, ICODE_U4, alid);
	return sw_end(&w, msg_len);
}

/* all_flag 1 and alid 0 for a zero-length ALID */
int DSH_DecodeS5F3(const void *buffer, int msg_len, uint32_t *alid, int *aled, int *all_flag)
{
	SECS_R r;
	uint32_t id = 0;
	int32_t ed;
	void *v;
	int fmt, n, e;

	if (!alid || !aled || !all_flag)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	ed = get_b(&r);
	v = sr_item(&r, &fmt, &n);
	if (!r.err && (!is_int(fmt) || n > 1))
		r.err = DSH_ERR_DECODE;
	if (!r.err && n == 1)
		id = elem_u32(v, fmt, 0);
	free(v);
	if ((e = sr_end(&r)) != DSH_OK)
		return e;
	*alid = id;
	*aled = ed;
	*all_flag = n == 0;
	return DSH_OK;
}

/* S5F4 Enable/Disable Alarm Acknowledge: <B ACKC5> */
int DSH_EncodeS5F4(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS5F4(const void *buffer, int msg_len, int *ack)
{
	return sx_dec_num(buffer, msg_len, ICODE_B, ack);
}

/* S5F5 List Alarms Request: <U4[n] ALID> (n 0: all alarms) */
int DSH_EncodeS5F5(void *buffer, int buff_size, const uint32_t *list, int count, int *msg_len)
{
	SECS_W w;

	if (count < 0 || (count > 0 && !list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_item(&w, ICODE_U4, count, list);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS5F5(const void *buffer, int msg_len, uint32_t *list, int max_count, int *count)
{
	SECS_R r;
	void *v;
	int fmt, n, i, e;

	sr_init(&r, buffer, msg_len);
	v = sr_item(&r, &fmt, &n);
	if (!r.err && !is_int(fmt))
		r.err = DSH_ERR_DECODE;
	if ((e = sr_end(&r)) == DSH_OK && (n > max_count || (n > 0 && !list)))
		e = DSH_ERR_BUFF;
	for (i = 0; e == DSH_OK && i < n; i++)
		list[i] = elem_u32(v, fmt, i);
	free(v);
	if (e != DSH_OK)
		return e;
	if (count)
		*count = n;
	return DSH_OK;
}

/* S5F6 List Alarm Data: L,n {L,3 <B ALCD> <U4 ALID> <A ALTX>} */
int DSH_EncodeS5F6(void *buffer, int buff_size, const TAL_S5F6_LIST *list, int *msg_len)
{
	SECS_W w;
	int i;

	if (!list || list->count < 0 || (list->count > 0 && !list->al_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, list->count);
	for (i = 0; i < list->count; i++) {
		if (!list->al_list[i])
			return DSH_ERR_PARAM;
		put_alarm(&w, list->al_list[i]);
	}
	return sw_end(&w, msg_len);
}

int DSH_DecodeS5F6(const void *buffer, int msg_len, TAL_S5F6_LIST *list)
{
	SECS_R r;
	void **al = NULL;
	int i, n, e;

	if (!list)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	n = sr_list(&r);
	if (!r.err && !(al = sx_list_new(n, sizeof(TAL_S5F1_INFO))))
		return DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++)
		get_alarm(&r, al[i]);
	if ((e = sr_end(&r)) != DSH_OK) {
		for (i = 0; al && i < n; i++)
			free(((TAL_S5F1_INFO *)al[i])->altx);
		sx_list_free(al, n);
		return e;
	}
	list->count = n;
	list->al_list = al;
	return DSH_OK;
}
