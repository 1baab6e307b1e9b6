/*
 * Stand-in for SyvoLinMsgPro.dll, the SECS-II message library: stream 1 encoders and decoders
 * (bodies per SEMI E5), built on the item writer and reader of syvolin.c.
 */
#include <stdlib.h>
#include <string.h>
#include "syvolin.h"

#define MDLN_MAX	20	/* MDLN and SOFTREV: A[20] at most (SEMI E5) */

/* frees a TSV_NAME list of n elements and their strings */
static void free_sv_names(void **list, int n)
{
	int i;

	for (i = 0; list && i < n; i++)
		if (list[i]) {
			free(((TSV_NAME *)list[i])->name);
			free(((TSV_NAME *)list[i])->units);
		}
	sx_list_free(list, n);
}

/* reads L,2 <A MDLN> <A SOFTREV> as the rest of the body; on success copies them into the
   caller's buffers (MDLN_MAX + 1 bytes each; NULL: not copied) */
static int get_mdln_end(SECS_R *r, char *mdln, char *softrev)
{
	char *s[2];
	int i, e;

	sr_list_n(r, 2);
	for (i = 0; i < 2; i++) {
		s[i] = sr_ascii(r);
		if (!r->err && strlen(s[i]) > MDLN_MAX)
			r->err = DSH_ERR_DECODE;
	}
	if ((e = sr_end(r)) == DSH_OK) {
		if (mdln)
			strcpy(mdln, s[0]);
		if (softrev)
			strcpy(softrev, s[1]);
	}
	free(s[0]);
	free(s[1]);
	return e;
}

/* S1F2 On Line Data from the equipment: L,2 <A MDLN> <A SOFTREV> */
int DSH_EncodeS1F2_ToHost(void *buffer, int buff_size, const char *mdln, const char *softrev, int *msg_len)
{
	return sx_enc_str2(buffer, buff_size, mdln, softrev, msg_len);
}

/* S1F2 from the host: L,0 */
int DSH_EncodeS1F2_ToEQ(void *buffer, int buff_size, int *msg_len)
{
	SECS_W w;

	sw_init(&w, buffer, buff_size);
	sw_list(&w, 0);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS1F2_FromHost(const void *buffer, int msg_len)
{
	SECS_R r;

	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 0);
	return sr_end(&r);
}

int DSH_DecodeS1F2_FromEQ(const void *buffer, int msg_len, char *mdln, char *softrev)
{
	SECS_R r;

	sr_init(&r, buffer, msg_len);
	return get_mdln_end(&r, mdln, softrev);
}

/* S1F3 Selected Equipment Status Request: L,n <U4 SVID> */
int DSH_EncodeS1F3(void *buffer, int buff_size, const uint32_t *vid_list, int count, int *msg_len)
{
	SECS_W w;

	if (count < 0 || (count > 0 && !vid_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_ints(&w, ICODE_U4, count, (const int32_t *)vid_list);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS1F3(const void *buffer, int msg_len, uint32_t *vid_list, int max_count, int *vid_count)
{
	SECS_R r;
	uint32_t v;
	int i, n, e;

	sr_init(&r, buffer, msg_len);
	n = sr_list(&r);
	for (i = 0; i < n; i++) {
		v = sr_u32(&r);
		if (i < max_count && vid_list)
			vid_list[i] = v;
	}
	if ((e = sr_end(&r)) != DSH_OK)
		return e;
	if (n > max_count || (n > 0 && !vid_list))
		return DSH_ERR_BUFF;
	if (vid_count)
		*vid_count = n;
	return DSH_OK;
}

/* S1F4 Selected Equipment Status Data: L,n <SV>; a TV_VALUE of format L (no link) goes as L,0 */
int DSH_EncodeS1F4(void *buffer, int buff_size, const TV_VALUE_LIST *val_list, int *msg_len)
{
	SECS_W w;
	TV_VALUE *v;
	int i;

	if (!val_list || val_list->count < 0 || (val_list->count > 0 && !val_list->vv_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, val_list->count);
	for (i = 0; i < val_list->count; i++) {
		if (!(v = val_list->vv_list[i]))
			return DSH_ERR_PARAM;
		sw_value(&w, v->format, v->asize, v->value);
	}
	return sw_end(&w, msg_len);
}

/* fills val_list (vid 0: S1F4 carries no ids); a non-empty L value doesn't fit a TV_VALUE */
int DSH_DecodeS1F4(const void *buffer, int msg_len, TV_VALUE_LIST *val_list)
{
	SECS_R r;
	TV_VALUE *v;
	void **list = NULL;
	int i, n, e;

	if (!val_list)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	n = sr_list(&r);
	if (!r.err && !(list = sx_list_new(n, sizeof(TV_VALUE))))
		return DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++) {
		v = list[i];
		v->value = sr_value(&r, &v->format, &v->asize);
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		sx_values_free(list, n);
		return e;
	}
	val_list->count = n;
	val_list->vv_list = list;
	return DSH_OK;
}

/* S1F11 Status Variable Namelist Request: L,n <U4 SVID>, the body of S1F3 */
int DSH_EncodeS1F11(void *buffer, int buff_size, const uint32_t *vid_list, int count, int *msg_len)
{
	return DSH_EncodeS1F3(buffer, buff_size, vid_list, count, msg_len);
}

int DSH_DecodeS1F11(const void *buffer, int msg_len, uint32_t *vid_list, int max_count, int *vid_count)
{
	return DSH_DecodeS1F3(buffer, msg_len, vid_list, max_count, vid_count);
}

/* S1F12 Status Variable Namelist Reply: L,n { L,3 <U4 SVID> <A SVNAME> <A UNITS> } */
int DSH_EncodeS1F12(void *buffer, int buff_size, const TSV_NAME_LIST *list, int *msg_len)
{
	SECS_W w;
	TSV_NAME *v;
	int i;

	if (!list || list->count < 0 || (list->count > 0 && !list->name_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, list->count);
	for (i = 0; i < list->count; i++) {
		if (!(v = list->name_list[i]))
			return DSH_ERR_PARAM;
		sw_list(&w, 3);
		sw_item(&w, ICODE_U4, 1, &v->svid);
		sw_ascii(&w, v->name);
		sw_ascii(&w, v->units);
	}
	return sw_end(&w, msg_len);
}

int DSH_DecodeS1F12(const void *buffer, int msg_len, TSV_NAME_LIST *list)
{
	SECS_R r;
	TSV_NAME *v;
	void **names = NULL;
	int i, n, e;

	if (!list)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	n = sr_list(&r);
	if (!r.err && !(names = sx_list_new(n, sizeof(TSV_NAME))))
		return DSH_ERR_PARAM;
	for (i = 0; i < n && !r.err; i++) {
		v = names[i];
		sr_list_n(&r, 3);
		v->svid = sr_u32(&r);
		v->name = sr_ascii(&r);
		v->units = sr_ascii(&r);
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		free_sv_names(names, n);
		return e;
	}
	list->count = n;
	list->name_list = names;
	return DSH_OK;
}

/* S1F13 Establish Communications Request: the bodies of S1F2 (equipment L,2 <MDLN> <SOFTREV>, host L,0) */
int DSH_EncodeS1F13_ToHost(void *buffer, int buff_size, const char *mdln, const char *softrev, int *msg_len)
{
	return DSH_EncodeS1F2_ToHost(buffer, buff_size, mdln, softrev, msg_len);
}

int DSH_EncodeS1F13_ToEQ(void *buffer, int buff_size, int *msg_len)
{
	return DSH_EncodeS1F2_ToEQ(buffer, buff_size, msg_len);
}

int DSH_DecodeS1F13_FromHost(const void *buffer, int msg_len)
{
	return DSH_DecodeS1F2_FromHost(buffer, msg_len);
}

/* S1F14 Establish Communications Request Acknowledge: L,2 <B COMMACK> L,2 <A MDLN> <A SOFTREV>
   from the equipment, L,2 <B COMMACK> L,0 from the host */
int DSH_EncodeS1F14_ToHost(void *buffer, int buff_size, int ack, const char *mdln, const char *softrev, int *msg_len)
{
	SECS_W w;

	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_num(&w, ICODE_B, ack);
	sw_list(&w, 2);
	sw_ascii(&w, mdln);
	sw_ascii(&w, softrev);
	return sw_end(&w, msg_len);
}

int DSH_EncodeS1F14_ToEQ(void *buffer, int buff_size, int ack, int *msg_len)
{
	SECS_W w;

	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_num(&w, ICODE_B, ack);
	sw_list(&w, 0);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS1F14_FromHost(const void *buffer, int msg_len, int *ack)
{
	SECS_R r;
	int a, e;

	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	a = sr_i32(&r);
	sr_list_n(&r, 0);
	if ((e = sr_end(&r)) == DSH_OK && ack)
		*ack = a;
	return e;
}

int DSH_DecodeS1F14_FromEQ(const void *buffer, int msg_len, int *ack, char *mdln, char *softrev)
{
	SECS_R r;
	int a, e;

	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	a = sr_i32(&r);
	if ((e = get_mdln_end(&r, mdln, softrev)) == DSH_OK && ack)
		*ack = a;
	return e;
}

/* S1F16 OFF-LINE Acknowledge: <B OFLACK> */
int DSH_EncodeS1F16(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS1F16(const void *buffer, int msg_len, int *ack)
{
	return sx_dec_num(buffer, msg_len, -1, ack);
}

/* S1F18 ON-LINE Acknowledge: <B ONLACK> */
int DSH_EncodeS1F18(void *buffer, int buff_size, int ack, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_B, ack, msg_len);
}

int DSH_DecodeS1F18(const void *buffer, int msg_len, int *ack)
{
	return sx_dec_num(buffer, msg_len, -1, ack);
}
