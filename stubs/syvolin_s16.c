/*
 * Stand-in for SyvoLinMsgPro.dll, the SECS-II message library: stream 16 (process and control
 * jobs) encoders and decoders (bodies per SEMI E5), built on the item writer and reader of syvolin.c.
 * DATAID is not in the INFO structures: it goes out as 0 and is skipped when read.
 */
#include <stdlib.h>
#include "syvolin.h"

/* ---- freeing what the decoders allocate (as LIB's DshFree members do) ---- */

static void free_strs(char **list, int n)
{
	int i;

	for (i = 0; list && i < n; i++)
		free(list[i]);
	free(list);
}

static void free_errs(void **list, int n)
{
	int i;

	for (i = 0; list && i < n; i++)
		if (list[i])
			free(((TERR_INFO *)list[i])->errtext);
	sx_list_free(list, n);
}

static void free_paras(void **list, int n)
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

static void free_car(TCAR_INFO *c)
{
	TSLOT_INFO *s;
	int i;

	free(c->usage);
	free(c->carid);
	free(c->location);
	for (i = 0; c->slot_list && i < c->slot_count; i++)
		if ((s = c->slot_list[i])) {
			free(s->mid);
			free(s->substid);
			free(s->substloc);
		}
	sx_list_free(c->slot_list, c->slot_count);
}

static void free_prj(TPRJ_INFO *p)
{
	TRCP_INFO *rcp = p->rcp_info;
	int i;

	free(p->prjobid);
	for (i = 0; p->car_list && i < p->car_count; i++)
		if (p->car_list[i])
			free_car(p->car_list[i]);
	sx_list_free(p->car_list, p->car_count);
	free_strs(p->mid_list, p->mid_count);
	if (rcp) {
		free(rcp->rcpspec);
		free(rcp->rcpbody);
		free_paras(rcp->para_list, rcp->para_count);
		free(rcp);
	}
	free(p->pause_ceid_list);
}

static void free_prjs(void **list, int n)
{
	int i;

	for (i = 0; list && i < n; i++)
		if (list[i])
			free_prj(list[i]);
	sx_list_free(list, n);
}

/* ---- shared parts ---- */

/* a new zeroed block for n elements of size es (one at least) */
static void *new_block(SECS_R *r, int n, size_t es)
{
	void *p = calloc(n > 0 ? n : 1, es);

	if (!p && !r->err)
		r->err = DSH_ERR_PARAM;
	return p;
}

/* a list of n zeroed elements, or NULL with r->err set */
static void **new_list(SECS_R *r, int n, size_t es)
{
	void **list;

	if (r->err)
		return NULL;
	if (!(list = sx_list_new(n, es)))
		r->err = DSH_ERR_PARAM;
	return list;
}

/* a value of fmt with size elements; L goes as L,0 (a parameter holds no nested items) */
static void w_value(SECS_W *w, int fmt, int size, const void *val)
{
	sw_item(w, fmt, fmt == ICODE_L ? 0 : size, val);
}

static void *r_value(SECS_R *r, int *fmt, int *size)
{
	void *v = sr_item(r, fmt, size);

	if (*fmt == ICODE_L && *size > 0 && !r->err)
		r->err = DSH_ERR_DECODE;
	if (*fmt == ICODE_L)
		*size = 0;
	return v;
}

/* L,2 <name> <value> */
static void w_para(SECS_W *w, const char *name, int fmt, int size, const void *val)
{
	sw_list(w, 2);
	sw_ascii(w, name);
	w_value(w, fmt, size, val);
}

/* L,n of TRCP_PARA */
static void w_paras(SECS_W *w, int n, void **list)
{
	TRCP_PARA *p;
	int i;

	if (n < 0 || (n > 0 && !list)) {
		w->err = w->err ? w->err : DSH_ERR_PARAM;
		return;
	}
	sw_list(w, n);
	for (i = 0; i < n; i++) {
		if (!(p = list[i])) {
			w->err = w->err ? w->err : DSH_ERR_PARAM;
			return;
		}
		w_para(w, p->rcpparnm, p->par_fmt, p->par_size, p->rcpparval);
	}
}

static void r_paras(SECS_R *r, int *count, void ***list)
{
	TRCP_PARA *p;
	int i, n = sr_list(r);

	if (!(*list = new_list(r, n, sizeof(TRCP_PARA))))
		return;
	*count = n;
	for (i = 0; i < n && !r->err; i++) {
		p = (*list)[i];
		if (sr_list(r) != 2 && !r->err)
			r->err = DSH_ERR_DECODE;
		p->rcpparnm = sr_ascii(r);
		p->rcpparval = r_value(r, &p->par_fmt, &p->par_size);
	}
}

/* L,n of L,2 <ERRCODE> <ERRTEXT> */
static void w_errs(SECS_W *w, int n, void **list)
{
	TERR_INFO *e;
	int i;

	if (n < 0 || (n > 0 && !list)) {
		w->err = w->err ? w->err : DSH_ERR_PARAM;
		return;
	}
	sw_list(w, n);
	for (i = 0; i < n; i++) {
		if (!(e = list[i])) {
			w->err = w->err ? w->err : DSH_ERR_PARAM;
			return;
		}
		sw_list(w, 2);
		sw_num(w, ICODE_U4, (uint32_t)e->errcode);
		sw_ascii(w, e->errtext);
	}
}

static void r_err(SECS_R *r, TERR_INFO *e)
{
	if (sr_list(r) != 2 && !r->err)
		r->err = DSH_ERR_DECODE;
	e->errcode = sr_i32(r);
	e->errtext = sr_ascii(r);
}

static void r_errs(SECS_R *r, int *count, void ***list)
{
	int i, n = sr_list(r);

	if (!(*list = new_list(r, n, sizeof(TERR_INFO))))
		return;
	*count = n;
	for (i = 0; i < n && !r->err; i++)
		r_err(r, (*list)[i]);
}

/* L,2 <ACKA> L,n <errors> */
static void w_status(SECS_W *w, int acka, int n, void **list)
{
	sw_list(w, 2);
	sw_num(w, ICODE_BOOLEAN, acka != 0);
	w_errs(w, n, list);
}

static void r_status(SECS_R *r, int32_t *acka, int *count, void ***list)
{
	if (sr_list(r) != 2 && !r->err)
		r->err = DSH_ERR_DECODE;
	*acka = sr_i32(r);
	r_errs(r, count, list);
}

/* L,n <PRJOBID> */
static void w_strs(SECS_W *w, int n, char **list)
{
	int i;

	if (n < 0 || (n > 0 && !list)) {
		w->err = w->err ? w->err : DSH_ERR_PARAM;
		return;
	}
	sw_list(w, n);
	for (i = 0; i < n; i++)
		sw_ascii(w, list[i]);
}

static void r_strs(SECS_R *r, int *count, char ***list)
{
	int i, n = sr_list(r);

	if (r->err || !(*list = new_block(r, n, sizeof(char *))))
		return;
	*count = n;
	for (i = 0; i < n && !r->err; i++)
		(*list)[i] = sr_ascii(r);
}

/* a process job: L,6 (L,7 with DATAID first, as in S16F11)
   <PRJOBID> <MF> L,n <material> L,3 <PRRECIPEMETHOD> <RCPSPEC> L,m <params> <PRPROCESSSTART> L,q <PRPAUSEEVENT>
   material: carriers L,2 <CARRIERID> L,j <SLOTID>, or MIDs <MID> */
static void w_prj(SECS_W *w, const TPRJ_INFO *p, int dataid)
{
	const TRCP_INFO *rcp = p->rcp_info;
	TCAR_INFO *c;
	TSLOT_INFO *s;
	int i, k;

	if (p->car_count < 0 || p->mid_count < 0 || p->ceid_count < 0 || (p->car_count > 0 && (!p->car_list || p->mid_count > 0))
	    || (p->mid_count > 0 && !p->mid_list) || (p->ceid_count > 0 && !p->pause_ceid_list)) {
		w->err = w->err ? w->err : DSH_ERR_PARAM;
		return;
	}
	sw_list(w, dataid ? 7 : 6);
	if (dataid)
		sw_num(w, ICODE_U4, 0);
	sw_ascii(w, p->prjobid);
	sw_num(w, ICODE_B, p->mf);
	if (p->car_count > 0) {
		sw_list(w, p->car_count);
		for (i = 0; i < p->car_count; i++) {
			if (!(c = p->car_list[i]) || c->slot_count < 0 || (c->slot_count > 0 && !c->slot_list)) {
				w->err = w->err ? w->err : DSH_ERR_PARAM;
				return;
			}
			sw_list(w, 2);
			sw_ascii(w, c->carid);
			sw_list(w, c->slot_count);
			for (k = 0; k < c->slot_count; k++) {
				if (!(s = c->slot_list[k])) {
					w->err = w->err ? w->err : DSH_ERR_PARAM;
					return;
				}
				sw_num(w, ICODE_U1, s->slotid);
			}
		}
	} else
		w_strs(w, p->mid_count, p->mid_list);
	sw_list(w, 3);
	sw_num(w, ICODE_U1, p->prrecipemethod);
	sw_ascii(w, rcp ? rcp->rcpspec : NULL);
	if (rcp)
		w_paras(w, rcp->para_count, rcp->para_list);
	else
		sw_list(w, 0);
	sw_num(w, ICODE_BOOLEAN, p->prprocessstart != 0);
	sw_list(w, p->ceid_count);
	for (i = 0; i < p->ceid_count; i++)
		sw_num(w, ICODE_U4, p->pause_ceid_list[i]);
}

static void r_prj(SECS_R *r, TPRJ_INFO *p, int dataid)
{
	TRCP_INFO *rcp;
	TCAR_INFO *c;
	TSLOT_INFO *s;
	int i, k, n;

	if (sr_list(r) != (dataid ? 7 : 6) && !r->err)
		r->err = DSH_ERR_DECODE;
	if (dataid)
		sr_u32(r);
	p->prjobid = sr_ascii(r);
	p->mf = sr_i32(r);
	n = sr_list(r);
	if (n > 0 && sr_peek(r) != ICODE_L) {	/* MIDs */
		if (!(p->mid_list = new_block(r, n, sizeof(char *))))
			return;
		p->mid_count = n;
		for (i = 0; i < n && !r->err; i++)
			p->mid_list[i] = sr_ascii(r);
	} else {
		if (!(p->car_list = new_list(r, n, sizeof(TCAR_INFO))))
			return;
		p->car_count = n;
		for (i = 0; i < n && !r->err; i++) {
			c = p->car_list[i];
			if (sr_list(r) != 2 && !r->err)
				r->err = DSH_ERR_DECODE;
			c->carid = sr_ascii(r);
			k = sr_list(r);
			if (!(c->slot_list = new_list(r, k, sizeof(TSLOT_INFO))))
				return;
			c->slot_count = c->capacity = k;
			for (k = 0; k < c->slot_count && !r->err; k++) {
				s = c->slot_list[k];
				s->slotid = sr_i32(r);
			}
		}
	}
	if (sr_list(r) != 3 && !r->err)
		r->err = DSH_ERR_DECODE;
	p->prrecipemethod = sr_i32(r);
	if (!(rcp = p->rcp_info = new_block(r, 1, sizeof(TRCP_INFO))))
		return;
	rcp->rcpspec = sr_ascii(r);
	r_paras(r, &rcp->para_count, &rcp->para_list);
	p->prprocessstart = sr_i32(r);
	n = sr_list(r);
	if (r->err || !(p->pause_ceid_list = new_block(r, n, sizeof(uint32_t))))
		return;
	p->ceid_count = n;
	for (i = 0; i < n; i++)
		p->pause_ceid_list[i] = sr_u32(r);
}

/* ---- S16F5 / S16F6 process job command ---- */

/* S16F5: L,4 <DATAID> <PRJOBID> <PRCMDNAME> L,n L,2 <CPNAME> <CPVAL> */
int DSH_EncodeS16F5(void *buffer, int buff_size, const TPRJ_CMD_INFO *info, int *msg_len)
{
	SECS_W w;

	if (!info)
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 4);
	sw_num(&w, ICODE_U4, 0);
	sw_ascii(&w, info->prjobid);
	sw_ascii(&w, info->cmd);
	w_paras(&w, info->cp_count, info->cp_list);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS16F5(const void *buffer, int msg_len, TPRJ_CMD_INFO *info)
{
	SECS_R r;
	TPRJ_CMD_INFO x = { 0 };
	int e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	if (sr_list(&r) != 4 && !r.err)
		r.err = DSH_ERR_DECODE;
	sr_u32(&r);
	x.prjobid = sr_ascii(&r);
	x.cmd = sr_ascii(&r);
	r_paras(&r, &x.cp_count, &x.cp_list);
	if ((e = sr_end(&r)) != DSH_OK) {
		free(x.prjobid);
		free(x.cmd);
		free_paras(x.cp_list, x.cp_count);
		return e;
	}
	*info = x;
	return DSH_OK;
}

/* S16F6: L,2 <PRJOBID> L,2 <ACKA> L,n <errors> */
int DSH_EncodeS16F6(void *buffer, int buff_size, const TPRJ_CMD_ERR_INFO *erinfo, int *msg_len)
{
	SECS_W w;

	if (!erinfo)
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_ascii(&w, erinfo->prjobid);
	w_status(&w, erinfo->acka, erinfo->err_count, erinfo->err_list);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS16F6(const void *buffer, int msg_len, TPRJ_CMD_ERR_INFO *erinfo)
{
	SECS_R r;
	TPRJ_CMD_ERR_INFO x = { 0 };
	int e;

	if (!erinfo)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	if (sr_list(&r) != 2 && !r.err)
		r.err = DSH_ERR_DECODE;
	x.prjobid = sr_ascii(&r);
	r_status(&r, &x.acka, &x.err_count, &x.err_list);
	if ((e = sr_end(&r)) != DSH_OK) {
		free(x.prjobid);
		free_errs(x.err_list, x.err_count);
		return e;
	}
	*erinfo = x;
	return DSH_OK;
}

/* ---- S16F11 / S16F12 process job create ---- */

/* S16F11: L,7 <DATAID> <PRJOBID> <MF> L,n <material> L,3 <recipe> <PRPROCESSSTART> L,q <PRPAUSEEVENT> */
int DSH_EncodeS16F11(void *buffer, int buff_size, const TPRJ_INFO *info, int *msg_len)
{
	SECS_W w;

	if (!info)
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	w_prj(&w, info, 1);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS16F11(const void *buffer, int msg_len, TPRJ_INFO *info)
{
	SECS_R r;
	TPRJ_INFO x = { 0 };
	int e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	r_prj(&r, &x, 1);
	if ((e = sr_end(&r)) != DSH_OK) {
		free_prj(&x);
		return e;
	}
	*info = x;
	return DSH_OK;
}

/* S16F12: L,2 <PRJOBID> L,2 <ACKA> L,n <errors>; one job id (prj_count 0 sends an empty one) */
int DSH_EncodeS16F12(void *buffer, int buff_size, const TPRJ_ERR_INFO *erinfo, int *msg_len)
{
	SECS_W w;

	if (!erinfo || erinfo->prj_count > 1 || (erinfo->prj_count == 1 && !erinfo->prj_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_ascii(&w, erinfo->prj_count == 1 ? erinfo->prj_list[0] : NULL);
	w_status(&w, erinfo->acka, erinfo->err_count, erinfo->err_list);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS16F12(const void *buffer, int msg_len, TPRJ_ERR_INFO *erinfo)
{
	SECS_R r;
	TPRJ_ERR_INFO x = { 0 };
	int e;

	if (!erinfo)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	if (sr_list(&r) != 2 && !r.err)
		r.err = DSH_ERR_DECODE;
	if ((x.prj_list = new_block(&r, 1, sizeof(char *)))) {
		x.prj_count = 1;
		x.prj_list[0] = sr_ascii(&r);
	}
	r_status(&r, &x.acka, &x.err_count, &x.err_list);
	if ((e = sr_end(&r)) != DSH_OK) {
		free_strs(x.prj_list, x.prj_count);
		free_errs(x.err_list, x.err_count);
		return e;
	}
	*erinfo = x;
	return DSH_OK;
}

/* ---- S16F15 / S16F16 multiple process job create ---- */

/* S16F15: L,2 <DATAID> L,n <process job (L,6)> */
int DSH_EncodeS16F15(void *buffer, int buff_size, const TPRJ_LIST *list, int *msg_len)
{
	SECS_W w;
	int i;

	if (!list || list->prj_count < 0 || (list->prj_count > 0 && !list->prj_list))
		return DSH_ERR_PARAM;
	for (i = 0; i < list->prj_count; i++)
		if (!list->prj_list[i])
			return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_num(&w, ICODE_U4, 0);
	sw_list(&w, list->prj_count);
	for (i = 0; i < list->prj_count; i++)
		w_prj(&w, list->prj_list[i], 0);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS16F15(const void *buffer, int msg_len, TPRJ_LIST *list)
{
	SECS_R r;
	TPRJ_LIST x = { 0 };
	int i, n, e;

	if (!list)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	if (sr_list(&r) != 2 && !r.err)
		r.err = DSH_ERR_DECODE;
	sr_u32(&r);
	n = sr_list(&r);
	if ((x.prj_list = new_list(&r, n, sizeof(TPRJ_INFO))))
		x.prj_count = n;
	for (i = 0; i < x.prj_count && !r.err; i++)
		r_prj(&r, x.prj_list[i], 0);
	if ((e = sr_end(&r)) != DSH_OK) {
		free_prjs(x.prj_list, x.prj_count);
		return e;
	}
	*list = x;
	return DSH_OK;
}

/* S16F16, S16F18: L,2 L,m <PRJOBID> L,2 <ACKA> L,n <errors> */
static int encode_prj_err(void *buffer, int buff_size, const TPRJ_ERR_INFO *erinfo, int *msg_len)
{
	SECS_W w;

	if (!erinfo)
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	w_strs(&w, erinfo->prj_count, erinfo->prj_list);
	w_status(&w, erinfo->acka, erinfo->err_count, erinfo->err_list);
	return sw_end(&w, msg_len);
}

static int decode_prj_err(const void *buffer, int msg_len, TPRJ_ERR_INFO *erinfo)
{
	SECS_R r;
	TPRJ_ERR_INFO x = { 0 };
	int e;

	if (!erinfo)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	if (sr_list(&r) != 2 && !r.err)
		r.err = DSH_ERR_DECODE;
	r_strs(&r, &x.prj_count, &x.prj_list);
	r_status(&r, &x.acka, &x.err_count, &x.err_list);
	if ((e = sr_end(&r)) != DSH_OK) {
		free_strs(x.prj_list, x.prj_count);
		free_errs(x.err_list, x.err_count);
		return e;
	}
	*erinfo = x;
	return DSH_OK;
}

int DSH_EncodeS16F16(void *buffer, int buff_size, const TPRJ_ERR_INFO *erinfo, int *msg_len)
{
	return encode_prj_err(buffer, buff_size, erinfo, msg_len);
}

int DSH_DecodeS16F16(const void *buffer, int msg_len, TPRJ_ERR_INFO *erinfo)
{
	return decode_prj_err(buffer, msg_len, erinfo);
}

/* ---- S16F17 / S16F18 process job dequeue ---- */

/* S16F17: L,n <PRJOBID> */
int DSH_EncodeS16F17(void *buffer, int buff_size, const TPRJ_DEQ_INFO *info, int *msg_len)
{
	SECS_W w;

	if (!info)
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	w_strs(&w, info->prj_count, info->prj_list);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS16F17(const void *buffer, int msg_len, TPRJ_DEQ_INFO *info)
{
	SECS_R r;
	TPRJ_DEQ_INFO x = { 0 };
	int e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	r_strs(&r, &x.prj_count, &x.prj_list);
	if ((e = sr_end(&r)) != DSH_OK) {
		free_strs(x.prj_list, x.prj_count);
		return e;
	}
	*info = x;
	return DSH_OK;
}

int DSH_EncodeS16F18(void *buffer, int buff_size, const TPRJ_ERR_INFO *erinfo, int *msg_len)
{
	return encode_prj_err(buffer, buff_size, erinfo, msg_len);
}

int DSH_DecodeS16F18(const void *buffer, int msg_len, TPRJ_ERR_INFO *erinfo)
{
	return decode_prj_err(buffer, msg_len, erinfo);
}

/* ---- S16F19 / S16F20 get all process jobs ---- */

/* S16F19: header only */
int DSH_EncodeS16F19(void *buffer, int buff_size, int *msg_len)
{
	SECS_W w;

	sw_init(&w, buffer, buff_size);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS16F19(const void *buffer, int msg_len)
{
	(void)buffer;
	return msg_len == 0 ? DSH_OK : DSH_ERR_DECODE;
}

/* S16F20: L,m L,2 <PRJOBID> <PRSTATE> */
int DSH_EncodeS16F20(void *buffer, int buff_size, const TPRJ_STATE_LIST *erinfo, int *msg_len)
{
	SECS_W w;
	int i;

	if (!erinfo || erinfo->prj_count < 0 || (erinfo->prj_count > 0 && (!erinfo->prj_list || !erinfo->state_list)))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, erinfo->prj_count);
	for (i = 0; i < erinfo->prj_count; i++) {
		sw_list(&w, 2);
		sw_ascii(&w, erinfo->prj_list[i]);
		sw_num(&w, ICODE_U1, erinfo->state_list[i]);
	}
	return sw_end(&w, msg_len);
}

int DSH_DecodeS16F20(const void *buffer, int msg_len, TPRJ_STATE_LIST *erinfo)
{
	SECS_R r;
	TPRJ_STATE_LIST x = { 0 };
	int i, n, e;

	if (!erinfo)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	n = sr_list(&r);
	if (!r.err && (x.prj_list = new_block(&r, n, sizeof(char *))) && (x.state_list = new_block(&r, n, sizeof(int32_t))))
		x.prj_count = n;
	for (i = 0; i < x.prj_count && !r.err; i++) {
		if (sr_list(&r) != 2 && !r.err)
			r.err = DSH_ERR_DECODE;
		x.prj_list[i] = sr_ascii(&r);
		x.state_list[i] = sr_i32(&r);
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		free_strs(x.prj_list, x.prj_count);
		free(x.state_list);
		return e;
	}
	*erinfo = x;
	return DSH_OK;
}

/* ---- S16F21 / S16F22 process job space ---- */

/* S16F21: header only */
int DSH_EncodeS16F21(void *buffer, int buff_size, int *msg_len)
{
	SECS_W w;

	sw_init(&w, buffer, buff_size);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS16F21(const void *buffer, int msg_len)
{
	(void)buffer;
	return msg_len == 0 ? DSH_OK : DSH_ERR_DECODE;
}

/* S16F22: <PRJOBSPACE U2> */
int DSH_EncodeS16F22(void *buffer, int buff_size, int prjobspace, int *msg_len)
{
	SECS_W w;

	sw_init(&w, buffer, buff_size);
	sw_num(&w, ICODE_U2, prjobspace);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS16F22(const void *buffer, int msg_len, int *prjobspace)
{
	SECS_R r;
	int v, e;

	sr_init(&r, buffer, msg_len);
	v = sr_i32(&r);
	if ((e = sr_end(&r)) != DSH_OK)
		return e;
	if (prjobspace)
		*prjobspace = v;
	return DSH_OK;
}

/* ---- S16F27 / S16F28 control job command ---- */

/* S16F27: L,3 <CTLJOBID> <CTLJOBCMD> L,2 <CPNAME> <CPVAL> (L,0 without a parameter) */
int DSH_EncodeS16F27(void *buffer, int buff_size, const TCJ_CMD_INFO *info, int *msg_len)
{
	SECS_W w;
	const TCMD_PARA *p;

	if (!info)
		return DSH_ERR_PARAM;
	p = info->cp_info;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 3);
	sw_ascii(&w, info->ctljobid);
	sw_num(&w, ICODE_U1, info->cmd);
	if (p)
		w_para(&w, p->cpname, p->cpval_fmt, p->cpval_size, p->cpval);
	else
		sw_list(&w, 0);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS16F27(const void *buffer, int msg_len, TCJ_CMD_INFO *info)
{
	SECS_R r;
	TCJ_CMD_INFO x = { 0 };
	TCMD_PARA *p = NULL;
	int n, e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	if (sr_list(&r) != 3 && !r.err)
		r.err = DSH_ERR_DECODE;
	x.ctljobid = sr_ascii(&r);
	x.cmd = sr_i32(&r);
	n = sr_list(&r);
	if (n != 0 && n != 2 && !r.err)
		r.err = DSH_ERR_DECODE;
	if (n == 2 && !r.err && (p = x.cp_info = new_block(&r, 1, sizeof(TCMD_PARA)))) {
		p->cpname = sr_ascii(&r);
		p->cpval = r_value(&r, &p->cpval_fmt, &p->cpval_size);
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		free(x.ctljobid);
		if (p) {
			free(p->cpname);
			free(p->cpval);
			free(p);
		}
		return e;
	}
	*info = x;
	return DSH_OK;
}

/* S16F28: L,2 <ACKA> L,2 <ERRCODE> <ERRTEXT> (L,0 without an error) */
int DSH_EncodeS16F28(void *buffer, int buff_size, const TCJ_CMD_ERR_INFO *erinfo, int *msg_len)
{
	SECS_W w;
	const TERR_INFO *err;

	if (!erinfo)
		return DSH_ERR_PARAM;
	err = erinfo->err_info;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_num(&w, ICODE_BOOLEAN, erinfo->acka != 0);
	sw_list(&w, err ? 2 : 0);
	if (err) {
		sw_num(&w, ICODE_U4, (uint32_t)err->errcode);
		sw_ascii(&w, err->errtext);
	}
	return sw_end(&w, msg_len);
}

int DSH_DecodeS16F28(const void *buffer, int msg_len, TCJ_CMD_ERR_INFO *erinfo)
{
	SECS_R r;
	TCJ_CMD_ERR_INFO x = { 0 };
	TERR_INFO *err = NULL;
	int n, e;

	if (!erinfo)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	if (sr_list(&r) != 2 && !r.err)
		r.err = DSH_ERR_DECODE;
	x.acka = sr_i32(&r);
	n = sr_list(&r);
	if (n != 0 && n != 2 && !r.err)
		r.err = DSH_ERR_DECODE;
	if (n == 2 && !r.err && (err = x.err_info = new_block(&r, 1, sizeof(TERR_INFO)))) {
		err->errcode = sr_i32(&r);
		err->errtext = sr_ascii(&r);
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		if (err) {
			free(err->errtext);
			free(err);
		}
		return e;
	}
	*erinfo = x;
	return DSH_OK;
}
