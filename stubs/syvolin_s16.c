/*
 * Stand-in for SyvoLinMsgPro.dll, the SECS-II message library: stream 16 (process and control
 * jobs) encoders and decoders (bodies per SEMI E5), built on the item writer and reader of syvolin.c.
 * DATAID is not in the INFO structures: it goes out as 0 and is skipped when read.
 */
#include <stdlib.h>
#include "syvolin.h"

/* ---- freeing what the decoders allocate (as LIB's DshFree members do) ---- */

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
	sx_list_free((void **)p->mid_list, p->mid_count);
	if (rcp) {
		free(rcp->rcpspec);
		free(rcp->rcpbody);
		sx_paras_free(rcp->para_list, rcp->para_count);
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
	void *p = sx_block_new(n, es);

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
		sw_bad(w);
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
				sw_bad(w);
				return;
			}
			sw_list(w, 2);
			sw_ascii(w, c->carid);
			sw_list(w, c->slot_count);
			for (k = 0; k < c->slot_count; k++) {
				if (!(s = c->slot_list[k])) {
					sw_bad(w);
					return;
				}
				sw_num(w, ICODE_U1, s->slotid);
			}
		}
	} else
		sw_strs(w, p->mid_count, p->mid_list);
	sw_list(w, 3);
	sw_num(w, ICODE_U1, p->prrecipemethod);
	sw_ascii(w, rcp ? rcp->rcpspec : NULL);
	if (rcp)
		sw_paras(w, rcp->para_count, rcp->para_list);
	else
		sw_list(w, 0);
	sw_num(w, ICODE_BOOLEAN, p->prprocessstart != 0);
	sw_ints(w, ICODE_U4, p->ceid_count, (const int32_t *)p->pause_ceid_list);
}

static void r_prj(SECS_R *r, TPRJ_INFO *p, int dataid)
{
	TRCP_INFO *rcp;
	TCAR_INFO *c;
	TSLOT_INFO *s;
	int i, k, n;

	sr_list_n(r, dataid ? 7 : 6);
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
			sr_list_n(r, 2);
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
	sr_list_n(r, 3);
	p->prrecipemethod = sr_i32(r);
	if (!(rcp = p->rcp_info = new_block(r, 1, sizeof(TRCP_INFO))))
		return;
	rcp->rcpspec = sr_ascii(r);
	rcp->para_list = sr_paras(r, &rcp->para_count);
	p->prprocessstart = sr_i32(r);
	p->pause_ceid_list = (uint32_t *)sr_ints(r, &p->ceid_count);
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
	sw_paras(&w, info->cp_count, info->cp_list);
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
	sr_list_n(&r, 4);
	sr_u32(&r);
	x.prjobid = sr_ascii(&r);
	x.cmd = sr_ascii(&r);
	x.cp_list = sr_paras(&r, &x.cp_count);
	if ((e = sr_end(&r)) != DSH_OK) {
		free(x.prjobid);
		free(x.cmd);
		sx_paras_free(x.cp_list, x.cp_count);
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
	sw_ack_errs(&w, ICODE_BOOLEAN, erinfo->acka != 0, erinfo->err_count, erinfo->err_list);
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
	sr_list_n(&r, 2);
	x.prjobid = sr_ascii(&r);
	x.err_list = sr_ack_errs(&r, &x.acka, &x.err_count);
	if ((e = sr_end(&r)) != DSH_OK) {
		free(x.prjobid);
		sx_errs_free(x.err_list, x.err_count);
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
	sw_ack_errs(&w, ICODE_BOOLEAN, erinfo->acka != 0, erinfo->err_count, erinfo->err_list);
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
	sr_list_n(&r, 2);
	if ((x.prj_list = new_block(&r, 1, sizeof(char *)))) {
		x.prj_count = 1;
		x.prj_list[0] = sr_ascii(&r);
	}
	x.err_list = sr_ack_errs(&r, &x.acka, &x.err_count);
	if ((e = sr_end(&r)) != DSH_OK) {
		sx_list_free((void **)x.prj_list, x.prj_count);
		sx_errs_free(x.err_list, x.err_count);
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
	sr_list_n(&r, 2);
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
	sw_strs(&w, erinfo->prj_count, erinfo->prj_list);
	sw_ack_errs(&w, ICODE_BOOLEAN, erinfo->acka != 0, erinfo->err_count, erinfo->err_list);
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
	sr_list_n(&r, 2);
	x.prj_list = sr_strs(&r, &x.prj_count);
	x.err_list = sr_ack_errs(&r, &x.acka, &x.err_count);
	if ((e = sr_end(&r)) != DSH_OK) {
		sx_list_free((void **)x.prj_list, x.prj_count);
		sx_errs_free(x.err_list, x.err_count);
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
	return sx_enc_strs(buffer, buff_size, (const TPPID_LIST *)info, msg_len);
}

int DSH_DecodeS16F17(const void *buffer, int msg_len, TPRJ_DEQ_INFO *info)
{
	return sx_dec_strs(buffer, msg_len, (TPPID_LIST *)info);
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
	return sx_enc_empty(msg_len);
}

int DSH_DecodeS16F19(const void *buffer, int msg_len)
{
	return sx_dec_empty(msg_len);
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
		sr_list_n(&r, 2);
		x.prj_list[i] = sr_ascii(&r);
		x.state_list[i] = sr_i32(&r);
	}
	if ((e = sr_end(&r)) != DSH_OK) {
		sx_list_free((void **)x.prj_list, x.prj_count);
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
	return sx_enc_empty(msg_len);
}

int DSH_DecodeS16F21(const void *buffer, int msg_len)
{
	return sx_dec_empty(msg_len);
}

/* S16F22: <PRJOBSPACE U2> */
int DSH_EncodeS16F22(void *buffer, int buff_size, int prjobspace, int *msg_len)
{
	return sx_enc_num(buffer, buff_size, ICODE_U2, prjobspace, msg_len);
}

int DSH_DecodeS16F22(const void *buffer, int msg_len, int *prjobspace)
{
	return sx_dec_num(buffer, msg_len, -1, prjobspace);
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
	if (p) {
		sw_list(&w, 2);
		sw_ascii(&w, p->cpname);
		sw_value(&w, p->cpval_fmt, p->cpval_size, p->cpval);
	} else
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
	sr_list_n(&r, 3);
	x.ctljobid = sr_ascii(&r);
	x.cmd = sr_i32(&r);
	n = sr_list(&r);
	if (n != 0 && n != 2 && !r.err)
		r.err = DSH_ERR_DECODE;
	if (n == 2 && !r.err && (p = x.cp_info = new_block(&r, 1, sizeof(TCMD_PARA)))) {
		p->cpname = sr_ascii(&r);
		p->cpval = sr_value(&r, &p->cpval_fmt, &p->cpval_size);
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
	sr_list_n(&r, 2);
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
