/*
 * Stand-in for SyvoLinMsgPro.dll, the SECS-II message library: start call and the SECS-II (SEMI E5)
 * item writer and reader, list helpers and whole bodies shared by the message encoders/decoders
 * (syvolin_s*.c).
 * Item: format byte (code << 2 | number of length bytes 1..3), byte length big-endian, data big-endian.
 */
#include <stdlib.h>
#include <string.h>
#include "syvolin.h"

/* buff_mode: API.MSG_HEADER_AND_TEXT or MSG_TEXT_ONLY; the programs pass MSG_TEXT_ONLY, and the
   encoders write the SECS-II text only */
int DSH_StartGemMsgPro(int buff_mode)
{
	(void)buff_mode;
	return DSH_OK;
}

int sx_elem_size(int fmt)
{
	switch (fmt) {
	case ICODE_B: case ICODE_BOOLEAN: case ICODE_A: case ICODE_J: case ICODE_I1: case ICODE_U1:
		return 1;
	case ICODE_I2: case ICODE_U2:
		return 2;
	case ICODE_I4: case ICODE_U4: case ICODE_F4:
		return 4;
	case ICODE_I8: case ICODE_U8: case ICODE_F8:
		return 8;
	}
	return 0;
}

/* ---- writer ---- */

void sw_init(SECS_W *w, void *buf, int size)
{
	w->buf = buf;
	w->size = buf ? size : 0;
	w->pos = 0;
	w->err = DSH_OK;
}

/* item header for fmt with n (bytes, or items for L) */
static void sw_head(SECS_W *w, int fmt, int n)
{
	int nl = n > 0xffff ? 3 : n > 0xff ? 2 : 1, i;

	if (w->err)
		return;
	if (n < 0 || n > 0xffffff || (fmt != ICODE_L && !sx_elem_size(fmt))) {
		w->err = DSH_ERR_PARAM;
		return;
	}
	if (w->pos + 1 + nl + (fmt == ICODE_L ? 0 : n) > w->size) {
		w->err = DSH_ERR_BUFF;
		return;
	}
	w->buf[w->pos++] = (uint8_t)(fmt << 2 | nl);
	for (i = nl - 1; i >= 0; i--)
		w->buf[w->pos++] = (uint8_t)(n >> (8 * i));
}

void sw_list(SECS_W *w, int count)
{
	sw_head(w, ICODE_L, count);
}

void sw_ascii(SECS_W *w, const char *s)
{
	sw_item(w, ICODE_A, s ? (int)strlen(s) : 0, s);
}

void sw_item(SECS_W *w, int fmt, int count, const void *data)
{
	int es = sx_elem_size(fmt), i, k;
	const uint8_t *p = data;
	uint64_t v;

	if (fmt == ICODE_L) {
		sw_head(w, fmt, count);
		return;
	}
	if (!data || count < 0)
		count = 0;
	sw_head(w, fmt, count * es);
	if (w->err)
		return;
	for (i = 0; i < count; i++, p += es) {
		v = 0;
		switch (es) {	/* host order in, big-endian out */
		case 1: v = *p; break;
		case 2: { uint16_t x; memcpy(&x, p, 2); v = x; break; }
		case 4: { uint32_t x; memcpy(&x, p, 4); v = x; break; }
		case 8: memcpy(&v, p, 8); break;
		}
		for (k = es - 1; k >= 0; k--)
			w->buf[w->pos++] = (uint8_t)(v >> (8 * k));
	}
}

void sw_num(SECS_W *w, int fmt, int64_t v)
{
	union { uint8_t u1; uint16_t u2; uint32_t u4; uint64_t u8; float f4; double f8; } x;

	switch (fmt) {
	case ICODE_L:
		sw_bad(w);
		return;
	case ICODE_F4: x.f4 = (float)v; break;
	case ICODE_F8: x.f8 = (double)v; break;
	default:
		switch (sx_elem_size(fmt)) {
		case 1: x.u1 = (uint8_t)v; break;
		case 2: x.u2 = (uint16_t)v; break;
		case 4: x.u4 = (uint32_t)v; break;
		default: x.u8 = (uint64_t)v; break;
		}
	}
	sw_item(w, fmt, 1, &x);
}

int sw_end(SECS_W *w, int *msg_len)
{
	if (!w->err && msg_len)
		*msg_len = w->pos;
	return w->err;
}

void sw_bad(SECS_W *w)
{
	if (!w->err)
		w->err = DSH_ERR_PARAM;
}

void sw_value(SECS_W *w, int fmt, int asize, const void *v)
{
	sw_item(w, fmt, fmt == ICODE_L ? 0 : asize, v);
}

/* the L,n header of a list of n elements in the block list; a bad list: sw_bad and 0 */
static int sw_list_of(SECS_W *w, int n, const void *list)
{
	if (n < 0 || (n > 0 && !list)) {
		sw_bad(w);
		return 0;
	}
	sw_list(w, n);
	return 1;
}

void sw_strs(SECS_W *w, int n, char **list)
{
	int i;

	if (sw_list_of(w, n, list))
		for (i = 0; i < n; i++)
			sw_ascii(w, list[i]);
}

void sw_ints(SECS_W *w, int fmt, int n, const int32_t *list)
{
	int i;

	if (sw_list_of(w, n, list))
		for (i = 0; i < n; i++)
			sw_num(w, fmt, list[i]);
}

int sw_paras(SECS_W *w, int n, void **list)
{
	TRCP_PARA *p;
	int i;

	if (!sw_list_of(w, n, list))
		return DSH_ERR_PARAM;
	for (i = 0; i < n; i++) {
		if (!(p = list[i]) || (p->par_fmt == ICODE_L && p->par_size))
			goto bad;
		sw_list(w, 2);
		sw_ascii(w, p->rcpparnm);
		sw_item(w, p->par_fmt, p->par_size, p->rcpparval);
	}
	return DSH_OK;
bad:
	sw_bad(w);
	return DSH_ERR_PARAM;
}

int sw_ack_errs(SECS_W *w, int fmt, int ack, int n, void **list)
{
	TERR_INFO *e;
	int i;

	sw_list(w, 2);
	sw_num(w, fmt, ack);
	if (!sw_list_of(w, n, list))
		return DSH_ERR_PARAM;
	for (i = 0; i < n; i++) {
		if (!(e = list[i]))
			goto bad;
		sw_list(w, 2);
		sw_num(w, ICODE_U4, e->errcode);
		sw_ascii(w, e->errtext);
	}
	return DSH_OK;
bad:
	sw_bad(w);
	return DSH_ERR_PARAM;
}

/* ---- reader ---- */

void sr_init(SECS_R *r, const void *buf, int len)
{
	r->buf = buf;
	r->len = buf && len > 0 ? len : 0;
	r->pos = 0;
	r->err = DSH_OK;
}

/* reads an item header: format, and the byte length (item count for L); -1 on error */
static int sr_head(SECS_R *r, int *n)
{
	int fmt, nl, i;

	if (r->err)
		return -1;
	if (r->pos >= r->len)
		goto bad;
	fmt = r->buf[r->pos] >> 2;
	nl = r->buf[r->pos] & 3;
	if (nl == 0 || r->pos + 1 + nl > r->len || (fmt != ICODE_L && !sx_elem_size(fmt)))
		goto bad;
	r->pos++;
	for (*n = 0, i = 0; i < nl; i++)
		*n = *n << 8 | r->buf[r->pos++];
	/* each list item takes 2 bytes at least; data must fit and be whole elements */
	if (fmt == ICODE_L ? *n > (r->len - r->pos) / 2
	    : *n > r->len - r->pos || *n % sx_elem_size(fmt))
		goto bad;
	return fmt;
bad:
	r->err = DSH_ERR_DECODE;
	return -1;
}

int sr_list(SECS_R *r)
{
	int n, fmt = sr_head(r, &n);

	if (fmt == ICODE_L)
		return n;
	if (fmt >= 0)
		r->err = DSH_ERR_DECODE;
	return 0;
}

void *sr_item(SECS_R *r, int *fmt, int *count)
{
	int n, f = sr_head(r, &n), es, i, k;
	uint8_t *v, *p;

	*fmt = 0;
	*count = 0;
	if (f < 0)
		return NULL;
	*fmt = f;
	if (f == ICODE_L) {
		*count = n;
		return NULL;
	}
	if (!(v = calloc(1, n + 1))) {
		r->err = DSH_ERR_PARAM;
		return NULL;
	}
	es = sx_elem_size(f);
	for (p = v, i = 0; i < n / es; i++, p += es) {	/* big-endian in, host order out */
		uint64_t x = 0;
		for (k = 0; k < es; k++)
			x = x << 8 | r->buf[r->pos++];
		switch (es) {
		case 1: *p = (uint8_t)x; break;
		case 2: { uint16_t y = (uint16_t)x; memcpy(p, &y, 2); break; }
		case 4: { uint32_t y = (uint32_t)x; memcpy(p, &y, 4); break; }
		case 8: memcpy(p, &x, 8); break;
		}
	}
	*count = n / es;
	return v;
}

char *sr_ascii(SECS_R *r)
{
	int fmt, n;
	char *s = sr_item(r, &fmt, &n);

	if (!r->err && fmt != ICODE_A && fmt != ICODE_J) {
		free(s);
		r->err = DSH_ERR_DECODE;
		return NULL;
	}
	return s;
}

/* one element of an integer format, sign-extended for I*; its format in *fmt */
int64_t sr_num(SECS_R *r, int *fmt)
{
	int n;
	void *v = sr_item(r, fmt, &n);
	int64_t x = 0;

	if (r->err)
		return 0;
	if (n != 1 || *fmt == ICODE_L || *fmt == ICODE_A || *fmt == ICODE_J || *fmt == ICODE_F4 || *fmt == ICODE_F8)
		r->err = DSH_ERR_DECODE;
	else
		switch (*fmt) {
		case ICODE_I1: x = *(int8_t *)v; break;
		case ICODE_I2: x = *(int16_t *)v; break;
		case ICODE_I4: x = *(int32_t *)v; break;
		case ICODE_I8: case ICODE_U8: x = *(int64_t *)v; break;
		case ICODE_U2: x = *(uint16_t *)v; break;
		case ICODE_U4: x = *(uint32_t *)v; break;
		default: x = *(uint8_t *)v; break;
		}
	free(v);
	return x;
}

uint32_t sr_u32(SECS_R *r)
{
	int fmt;

	return (uint32_t)sr_num(r, &fmt);
}

int32_t sr_i32(SECS_R *r)
{
	int fmt;

	return (int32_t)sr_num(r, &fmt);
}

void sr_list_n(SECS_R *r, int n)
{
	if (sr_list(r) != n && !r->err)
		r->err = DSH_ERR_DECODE;
}

void *sr_value(SECS_R *r, int *fmt, int *asize)
{
	void *v = sr_item(r, fmt, asize);

	if (*fmt == ICODE_L && *asize > 0 && !r->err)
		r->err = DSH_ERR_DECODE;
	return v;
}

char **sr_strs(SECS_R *r, int32_t *count)
{
	int n = sr_list(r), i;
	char **list;

	*count = 0;
	if (r->err)
		return NULL;
	if (!(list = sx_block_new(n, sizeof(char *)))) {
		r->err = DSH_ERR_PARAM;
		return NULL;
	}
	for (i = 0; i < n && !r->err; i++)
		list[i] = sr_ascii(r);
	if (r->err) {
		sx_list_free((void **)list, n);
		return NULL;
	}
	*count = n;
	return list;
}

int32_t *sr_ints(SECS_R *r, int32_t *count)
{
	int n = sr_list(r), i;
	int32_t *list;

	*count = 0;
	if (r->err)
		return NULL;
	if (!(list = sx_block_new(n, sizeof(int32_t)))) {
		r->err = DSH_ERR_PARAM;
		return NULL;
	}
	for (i = 0; i < n; i++)
		list[i] = sr_i32(r);
	if (r->err) {
		free(list);
		return NULL;
	}
	*count = n;
	return list;
}

void **sr_paras(SECS_R *r, int32_t *count)
{
	TRCP_PARA *p;
	void **list = NULL;
	int i, n = sr_list(r);

	if (!r->err && !(list = sx_list_new(n, sizeof(TRCP_PARA))))
		r->err = DSH_ERR_PARAM;
	if (!list)
		n = 0;
	for (i = 0; i < n && !r->err; i++) {
		p = list[i];
		sr_list_n(r, 2);
		p->rcpparnm = sr_ascii(r);
		p->rcpparval = sr_value(r, &p->par_fmt, &p->par_size);
	}
	*count = n;
	return list;
}

void **sr_ack_errs(SECS_R *r, int32_t *ack, int32_t *count)
{
	void **list;
	TERR_INFO *e;
	int i, n;

	*count = 0;
	sr_list_n(r, 2);
	*ack = sr_i32(r);
	n = sr_list(r);
	if (r->err)
		return NULL;
	if (!(list = sx_list_new(n, sizeof(TERR_INFO)))) {
		r->err = DSH_ERR_PARAM;
		return NULL;
	}
	for (i = 0; i < n && !r->err; i++) {
		e = list[i];
		sr_list_n(r, 2);
		e->errcode = sr_i32(r);
		e->errtext = sr_ascii(r);
	}
	if (r->err) {
		sx_errs_free(list, n);
		return NULL;
	}
	*count = n;
	return list;
}

void sr_copy(SECS_R *r, char *dst, const char *s, int max)
{
	if (r->err)
		return;
	if (max && strlen(s) >= (size_t)max)
		r->err = DSH_ERR_BUFF;
	else if (dst)
		strcpy(dst, s);
}

int sr_peek(SECS_R *r)
{
	if (r->err || r->pos >= r->len)
		return -1;
	return r->buf[r->pos] >> 2;
}

int sr_end(SECS_R *r)
{
	if (!r->err && r->pos != r->len)
		r->err = DSH_ERR_DECODE;
	return r->err;
}

/* ---- lists (count + block of pointers to malloc'd elements) ---- */

void **sx_list_new(int n, size_t elem_size)
{
	void **list = sx_block_new(n, sizeof(void *));
	int i;

	for (i = 0; list && i < n; i++)
		if (!(list[i] = calloc(1, elem_size))) {
			sx_list_free(list, i);
			return NULL;
		}
	return list;
}

void sx_list_free(void **list, int n)
{
	int i;

	for (i = 0; list && i < n; i++)
		free(list[i]);
	free(list);
}

void *sx_block_new(int n, size_t elem_size)
{
	return calloc(n > 0 ? n : 1, elem_size);
}

void sx_values_free(void **list, int n)
{
	int i;

	for (i = 0; list && i < n; i++)
		if (list[i])
			free(((TV_VALUE *)list[i])->value);
	sx_list_free(list, n);
}

void sx_paras_free(void **list, int n)
{
	TRCP_PARA *p;
	int i;

	for (i = 0; list && i < n; i++)
		if ((p = list[i])) {
			free(p->rcpparnm);
			free(p->rcpparval);
		}
	sx_list_free(list, n);
}

void sx_errs_free(void **list, int n)
{
	int i;

	for (i = 0; list && i < n; i++)
		if (list[i])
			free(((TERR_INFO *)list[i])->errtext);
	sx_list_free(list, n);
}

/* ---- whole bodies ---- */

int sx_enc_empty(int *msg_len)
{
	if (msg_len)
		*msg_len = 0;
	return DSH_OK;
}

int sx_dec_empty(int msg_len)
{
	return msg_len == 0 ? DSH_OK : DSH_ERR_DECODE;
}

int sx_enc_num(void *buffer, int buff_size, int fmt, int64_t v, int *msg_len)
{
	SECS_W w;

	sw_init(&w, buffer, buff_size);
	sw_num(&w, fmt, v);
	return sw_end(&w, msg_len);
}

int sx_dec_num(const void *buffer, int msg_len, int fmt, int32_t *v)
{
	SECS_R r;
	int32_t x;
	int f;

	if (!v)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	x = (int32_t)sr_num(&r, &f);
	if (fmt >= 0 && f != fmt && !r.err)
		r.err = DSH_ERR_DECODE;
	if (sr_end(&r) == DSH_OK)
		*v = x;
	return r.err;
}

int sx_enc_str(void *buffer, int buff_size, const char *s, int *msg_len)
{
	SECS_W w;

	sw_init(&w, buffer, buff_size);
	sw_ascii(&w, s);
	return sw_end(&w, msg_len);
}

int sx_dec_str(const void *buffer, int msg_len, char *dst, int max)
{
	SECS_R r;
	char *s;

	if (!dst)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	s = sr_ascii(&r);
	sr_end(&r);
	sr_copy(&r, dst, s, max);
	free(s);
	return r.err;
}

int sx_enc_strs(void *buffer, int buff_size, const TPPID_LIST *list, int *msg_len)
{
	SECS_W w;

	if (!list)
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_strs(&w, list->count, list->ppid_list);
	return sw_end(&w, msg_len);
}

int sx_dec_strs(const void *buffer, int msg_len, TPPID_LIST *list)
{
	SECS_R r;
	char **strs;
	int32_t n;

	if (!list)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	strs = sr_strs(&r, &n);
	if (sr_end(&r) != DSH_OK) {
		sx_list_free((void **)strs, n);
		return r.err;
	}
	list->count = n;
	list->ppid_list = strs;
	return DSH_OK;
}

int sx_enc_str2(void *buffer, int buff_size, const char *a, const char *b, int *msg_len)
{
	SECS_W w;

	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_ascii(&w, a);
	sw_ascii(&w, b);
	return sw_end(&w, msg_len);
}

int sx_enc_str_num(void *buffer, int buff_size, const char *s, int fmt, int64_t v, int *msg_len)
{
	SECS_W w;

	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_ascii(&w, s);
	sw_num(&w, fmt, v);
	return sw_end(&w, msg_len);
}

int sx_dec_str_num(const void *buffer, int msg_len, char **s, int32_t *v)
{
	SECS_R r;
	char *a;
	int32_t x;

	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	a = sr_ascii(&r);
	x = sr_i32(&r);
	if (sr_end(&r) != DSH_OK) {
		free(a);
		return r.err;
	}
	*s = a;
	*v = x;
	return DSH_OK;
}

int sx_enc_ack_errs(void *buffer, int buff_size, const TCACT_ERR_INFO *erinfo, int *msg_len)
{
	SECS_W w;

	if (!erinfo)
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	if (sw_ack_errs(&w, ICODE_U1, erinfo->caack, erinfo->err_count, erinfo->err_list) != DSH_OK)
		return DSH_ERR_PARAM;
	return sw_end(&w, msg_len);
}

int sx_dec_ack_errs(const void *buffer, int msg_len, TCACT_ERR_INFO *erinfo)
{
	SECS_R r;
	void **errs;
	int32_t ack = 0, n = 0;

	if (!erinfo)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	errs = sr_ack_errs(&r, &ack, &n);
	if (sr_end(&r) != DSH_OK) {
		sx_errs_free(errs, n);
		return r.err;
	}
	erinfo->caack = ack;
	erinfo->err_count = n;
	erinfo->err_list = errs;
	return DSH_OK;
}
