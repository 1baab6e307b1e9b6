/*
 * Stand-in for SyvoLinMsgPro.dll, the SECS-II message library: stream 1 encoders and decoders
 * (bodies per SEMI E5), built on the item writer and reader of syvolin.c.
 */
#include <stdlib.h>
#include "syvolin.h"

/* frees a TV_VALUE list of n elements and what they hold */
static void free_tv_values(void **list, int n)
{
	int i;

	for (i = 0; list && i < n; i++)
		if (list[i])
			free(((TV_VALUE *)list[i])->value);
	sx_list_free(list, n);
}

/* S1F3 Selected Equipment Status Request: L,n <U4 SVID> */
int DSH_EncodeS1F3(void *buffer, int buff_size, const uint32_t *vid_list, int count, int *msg_len)
{
	SECS_W w;
	int i;

	if (count < 0 || (count > 0 && !vid_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, count);
	for (i = 0; i < count; i++)
		sw_item(&w, ICODE_U4, 1, &vid_list[i]);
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
		sw_item(&w, v->format, v->format == ICODE_L ? 0 : v->asize, v->value);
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
		v->value = sr_item(&r, &v->format, &v->asize);
		if (v->format == ICODE_L && v->asize > 0)
			r.err = DSH_ERR_DECODE;
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		free_tv_values(list, n);
		return e;
	}
	val_list->count = n;
	val_list->vv_list = list;
	return DSH_OK;
}
