/*
 * Stand-in for SyvoLinMsgPro.dll, the SECS-II message library: S14F9/F10, S14F11/F12 (control job
 * objects, E94 attributes) and S15F3..F10, S15F13/F14, S15F17/F18 (recipe management) encoders
 * and decoders (bodies per SEMI E5), built on the item writer and reader of syvolin.c.
 */
#include <stdlib.h>
#include <string.h>
#include "syvolin.h"

#define SPEC_MAX	128	/* bytes (NUL included) of a string a decoder copies into the caller's buffer */

/* ---- E94 control job attributes (TOBJ_ATTR_INFO, attrdata by attrid_index as in LIB) ---- */

static const char *const cj_attr_names[] = {
	"ObjID", "CarrierInputSpec", "CurrentPRJob", "DataCollectionPlan",
	"MtrlOutByStatus", "MtrlOutSpec", "PauseEvent", "ProcessingCtrlSpec",
	"ProcessingOrderMgmt", "PRJobStatusList", "StartMethod", "State" };
#define CJ_ATTRS	12

static void free_out_stat(TMTRL_OUT_STAT *s)
{
	free(s->carid);
	free(s->slotid_list);
}

static void free_out_spec(TMTRL_OUT_SPEC *s)
{
	free(s->src_carid);
	free(s->src_slotid_list);
	free(s->dst_carid);
	free(s->dst_slotid_list);
}

static void free_ctrl_spec(TCTRL_SPEC *s)
{
	int i;

	free(s->prjobid);
	sx_paras_free(s->ctrl_rule_list, s->ctrl_rule_count);
	for (i = 0; s->out_rule_list && i < s->out_rule_count; i++)
		if (s->out_rule_list[i])
			free(((TOUT_RULE *)s->out_rule_list[i])->value);
	sx_list_free(s->out_rule_list, s->out_rule_count);
}

/* frees the attrdata of attribute index (and the block itself, where it is one) */
static void free_attr_data(int index, void *p)
{
	TVOID_LIST *v = p;
	int i;

	if (!p)
		return;
	switch (index) {
	case 1: case 2:
		sx_list_free((void **)((TCJ_TEXT_INFO *)p)->text_list, ((TCJ_TEXT_INFO *)p)->text_count);
		break;
	case 4: case 5: case 7:
		for (i = 0; v->void_list && i < v->count; i++)
			if (v->void_list[i]) {
				if (index == 4)
					free_out_stat(v->void_list[i]);
				else if (index == 5)
					free_out_spec(v->void_list[i]);
				else
					free_ctrl_spec(v->void_list[i]);
			}
		sx_list_free(v->void_list, v->count);
		break;
	case 6:
		free(((TPAUSE_EVENT *)p)->ceid_list);
		break;
	case 9:
		sx_list_free((void **)((TPRJ_STATE_LIST *)p)->prj_list, ((TPRJ_STATE_LIST *)p)->prj_count);
		free(((TPRJ_STATE_LIST *)p)->state_list);
		break;
	case 8: case 10: case 11:
		return;		/* the value itself, not a block */
	}
	free(p);
}

static void free_attrs(void **list, int n)
{
	TOBJ_ATTR_INFO *a;
	int i;

	for (i = 0; list && i < n; i++)
		if ((a = list[i])) {
			free(a->attrid);
			free_attr_data(a->attrid_index, a->attrdata);
		}
	sx_list_free(list, n);
}

/* a TVOID_LIST's elements (an empty list when p or its list is missing) */
static int void_count(const TVOID_LIST *v)
{
	return v && v->void_list && v->count > 0 ? v->count : 0;
}

/* ATTRDATA of attribute index from its attrdata */
static int put_attr_data(SECS_W *w, int index, void *p)
{
	TVOID_LIST *v = p;
	int i, j, n;

	switch (index) {
	case 0: case 3:		/* A */
		sw_ascii(w, p);
		break;
	case 1: case 2:		/* L,n <A CARRIERID / PRJOBID> */
		sw_strs(w, p ? ((TCJ_TEXT_INFO *)p)->text_count : 0, p ? ((TCJ_TEXT_INFO *)p)->text_list : NULL);
		break;
	case 4:			/* L,n {L,3 <U1 status> <A CARRIERID> L,m <U1 SLOTID>} */
		sw_list(w, n = void_count(v));
		for (i = 0; i < n; i++) {
			TMTRL_OUT_STAT *s = v->void_list[i];
			if (!s)
				return DSH_ERR_PARAM;
			sw_list(w, 3);
			sw_num(w, ICODE_U1, s->mtrl_status);
			sw_ascii(w, s->carid);
			sw_ints(w, ICODE_U1, s->slot_count, s->slotid_list);
		}
		break;
	case 5:			/* L,n {L,2 {L,2 <A src> L,m <U1>} {L,2 <A dst> L,k <U1>}} */
		sw_list(w, n = void_count(v));
		for (i = 0; i < n; i++) {
			TMTRL_OUT_SPEC *s = v->void_list[i];
			if (!s)
				return DSH_ERR_PARAM;
			sw_list(w, 2);
			sw_list(w, 2);
			sw_ascii(w, s->src_carid);
			sw_ints(w, ICODE_U1, s->src_slot_count, s->src_slotid_list);
			sw_list(w, 2);
			sw_ascii(w, s->dst_carid);
			sw_ints(w, ICODE_U1, s->dst_slot_count, s->dst_slotid_list);
		}
		break;
	case 6:			/* L,n <U4 CEID> */
		sw_ints(w, ICODE_U4, p ? ((TPAUSE_EVENT *)p)->ce_count : 0, p ? (int32_t *)((TPAUSE_EVENT *)p)->ceid_list : NULL);
		break;
	case 7:			/* L,n {L,3 <A PRJOBID> L,m {L,2 <A name> <value>} L,k {L,2 <U1 status> <value>}} */
		sw_list(w, n = void_count(v));
		for (i = 0; i < n; i++) {
			TCTRL_SPEC *s = v->void_list[i];
			if (!s || s->ctrl_rule_count < 0 || (s->ctrl_rule_count > 0 && !s->ctrl_rule_list)
			    || s->out_rule_count < 0 || (s->out_rule_count > 0 && !s->out_rule_list))
				return DSH_ERR_PARAM;
			sw_list(w, 3);
			sw_ascii(w, s->prjobid);
			if (sw_paras(w, s->ctrl_rule_count, s->ctrl_rule_list) != DSH_OK)
				return DSH_ERR_PARAM;
			sw_list(w, s->out_rule_count);
			for (j = 0; j < s->out_rule_count; j++) {
				TOUT_RULE *o = s->out_rule_list[j];
				if (!o)
					return DSH_ERR_PARAM;
				sw_list(w, 2);
				sw_num(w, ICODE_U1, o->status);
				sw_value(w, o->fmt, o->asize, o->value);
			}
		}
		break;
	case 9:			/* L,n {L,2 <A PRJOBID> <U1 state>} */
		{
			TPRJ_STATE_LIST *s = p;
			n = s && s->prj_count > 0 && s->prj_list && s->state_list ? s->prj_count : 0;
			sw_list(w, n);
			for (i = 0; i < n; i++) {
				sw_list(w, 2);
				sw_ascii(w, s->prj_list[i]);
				sw_num(w, ICODE_U1, s->state_list[i]);
			}
		}
		break;
	case 8: case 11:	/* U1, the value itself */
		sw_num(w, ICODE_U1, (int32_t)(intptr_t)p);
		break;
	case 10:		/* BOOLEAN */
		sw_num(w, ICODE_BOOLEAN, p != NULL);
		break;
	default:
		return DSH_ERR_PARAM;
	}
	return DSH_OK;
}

/* L,k {L,2 <A ATTRID> ATTRDATA} of the attributes put (empty slots are left out) */
static int put_attrs(SECS_W *w, int n, void **list)
{
	TOBJ_ATTR_INFO *a;
	int i, k = 0;

	if (n < 0 || (n > 0 && !list))
		return DSH_ERR_PARAM;
	for (i = 0; i < n; i++)
		k += list[i] != NULL;
	sw_list(w, k);
	for (i = 0; i < n; i++) {
		if (!(a = list[i]))
			continue;
		if (a->attrid_index < 0 || a->attrid_index >= CJ_ATTRS)
			return DSH_ERR_PARAM;
		sw_list(w, 2);
		sw_ascii(w, a->attrid ? a->attrid : cj_attr_names[a->attrid_index]);
		if (put_attr_data(w, a->attrid_index, a->attrdata) != DSH_OK)
			return DSH_ERR_PARAM;
	}
	return DSH_OK;
}

/* reads ATTRDATA of attribute index; the result as attrdata wants it */
static void *get_attr_data(SECS_R *r, int index)
{
	TVOID_LIST *v;
	void *p = NULL;
	int i, j, n, m;

	switch (index) {
	case 0: case 3:
		return sr_ascii(r);
	case 8: case 11:
		return (void *)(intptr_t)sr_i32(r);
	case 10:
		return (void *)(intptr_t)(sr_i32(r) != 0);
	case 1: case 2:
		if (!(p = calloc(1, sizeof(TCJ_TEXT_INFO))))
			break;
		((TCJ_TEXT_INFO *)p)->text_list = sr_strs(r, &((TCJ_TEXT_INFO *)p)->text_count);
		return p;
	case 6:
		if (!(p = calloc(1, sizeof(TPAUSE_EVENT))))
			break;
		((TPAUSE_EVENT *)p)->ceid_list = (uint32_t *)sr_ints(r, &((TPAUSE_EVENT *)p)->ce_count);
		return p;
	case 9:
		{
			TPRJ_STATE_LIST *s;
			if (!(p = s = calloc(1, sizeof(TPRJ_STATE_LIST))))
				break;
			n = sr_list(r);
			if (r->err)
				return p;
			s->prj_list = sx_block_new(n, sizeof(char *));
			s->state_list = sx_block_new(n, sizeof(int32_t));
			if (!s->prj_list || !s->state_list) {
				r->err = DSH_ERR_PARAM;
				return p;
			}
			s->prj_count = n;
			for (i = 0; i < n && !r->err; i++) {
				sr_list_n(r, 2);
				s->prj_list[i] = sr_ascii(r);
				s->state_list[i] = sr_i32(r);
			}
			return p;
		}
	case 4: case 5: case 7:
		if (!(p = v = calloc(1, sizeof(TVOID_LIST))))
			break;
		n = sr_list(r);
		if (r->err)
			return p;
		if (!(v->void_list = sx_list_new(n, index == 4 ? sizeof(TMTRL_OUT_STAT)
		    : index == 5 ? sizeof(TMTRL_OUT_SPEC) : sizeof(TCTRL_SPEC)))) {
			r->err = DSH_ERR_PARAM;
			return p;
		}
		v->count = n;
		for (i = 0; i < n && !r->err; i++) {
			if (index == 4) {
				TMTRL_OUT_STAT *s = v->void_list[i];
				sr_list_n(r, 3);
				s->mtrl_status = sr_i32(r);
				s->carid = sr_ascii(r);
				s->slotid_list = sr_ints(r, &s->slot_count);
			} else if (index == 5) {
				TMTRL_OUT_SPEC *s = v->void_list[i];
				sr_list_n(r, 2);
				sr_list_n(r, 2);
				s->src_carid = sr_ascii(r);
				s->src_slotid_list = sr_ints(r, &s->src_slot_count);
				sr_list_n(r, 2);
				s->dst_carid = sr_ascii(r);
				s->dst_slotid_list = sr_ints(r, &s->dst_slot_count);
			} else {
				TCTRL_SPEC *s = v->void_list[i];
				sr_list_n(r, 3);
				s->prjobid = sr_ascii(r);
				s->ctrl_rule_list = sr_paras(r, &s->ctrl_rule_count);
				m = sr_list(r);
				if (!r->err && !(s->out_rule_list = sx_list_new(m, sizeof(TOUT_RULE))))
					r->err = DSH_ERR_PARAM;
				if (!r->err)
					s->out_rule_count = m;
				for (j = 0; j < s->out_rule_count && !r->err; j++) {
					TOUT_RULE *o = s->out_rule_list[j];
					sr_list_n(r, 2);
					o->status = sr_i32(r);
					o->value = sr_value(r, &o->fmt, &o->asize);
				}
			}
		}
		return p;
	}
	r->err = DSH_ERR_PARAM;	/* out of memory */
	return p;
}

/* L,a {L,2 <A ATTRID> ATTRDATA}; an ATTRID not among the control job's attributes doesn't fit */
static void **get_attrs(SECS_R *r, int32_t *count)
{
	TOBJ_ATTR_INFO *a;
	void **list;
	int i, k, n = sr_list(r);

	*count = 0;
	if (r->err)
		return NULL;
	if (!(list = sx_list_new(n, sizeof(TOBJ_ATTR_INFO)))) {
		r->err = DSH_ERR_PARAM;
		return NULL;
	}
	for (i = 0; i < n && !r->err; i++) {
		a = list[i];
		sr_list_n(r, 2);
		a->attrid = sr_ascii(r);
		if (r->err)
			break;
		for (k = 0; k < CJ_ATTRS && strcmp(a->attrid, cj_attr_names[k]); k++)
			;
		if (k == CJ_ATTRS) {
			r->err = DSH_ERR_DECODE;
			break;
		}
		a->attrid_index = k;
		a->attrdata = get_attr_data(r, k);
	}
	if (r->err) {
		free_attrs(list, n);
		return NULL;
	}
	*count = n;
	return list;
}

static int enc_cj(void *buffer, int buff_size, const TCJ_INFO *info, int with_type, int *msg_len)
{
	SECS_W w;

	if (!info)
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, with_type ? 3 : 2);
	sw_ascii(&w, info->objspec);
	if (with_type)
		sw_ascii(&w, info->objtype);
	if (put_attrs(&w, info->attr_count, info->attr_list) != DSH_OK)
		return DSH_ERR_PARAM;
	return sw_end(&w, msg_len);
}

static int dec_cj(const void *buffer, int msg_len, TCJ_INFO *info, int with_type)
{
	SECS_R r;
	char *spec, *type = NULL;
	void **attrs;
	int32_t n;
	int e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, with_type ? 3 : 2);
	spec = sr_ascii(&r);
	if (with_type)
		type = sr_ascii(&r);
	attrs = get_attrs(&r, &n);
	if ((e = sr_end(&r)) != DSH_OK) {
		free(spec);
		free(type);
		free_attrs(attrs, n);
		return e;
	}
	memset(info, 0, sizeof(*info));
	info->objspec_flag = spec && *spec;
	info->objspec = spec;
	info->objtype_flag = type && *type;
	info->objtype = type;
	info->attr_count = n;
	info->attr_list = attrs;
	return DSH_OK;
}

/* S14F10 / S14F12: [<A OBJSPEC>] L,b {L,2 ATTRID ATTRDATA} L,2 <OBJACK> L,p {...} */
static int enc_obj_ack(void *buffer, int buff_size, const TCJ_INFO *info, const TOBJ_ERR_INFO *erinfo,
		       int with_spec, int *msg_len)
{
	SECS_W w;

	if (!info || !erinfo)
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, with_spec ? 3 : 2);
	if (with_spec)
		sw_ascii(&w, info->objspec);
	if (put_attrs(&w, info->attr_count, info->attr_list) != DSH_OK
	    || sw_ack_errs(&w, ICODE_U1, erinfo->objack, erinfo->err_count, erinfo->err_list) != DSH_OK)
		return DSH_ERR_PARAM;
	return sw_end(&w, msg_len);
}

static int dec_obj_ack(const void *buffer, int msg_len, TOBJ_S14_ERR_INFO *erinfo, int with_spec)
{
	SECS_R r;
	char *spec = NULL;
	void **attrs, **errs = NULL;
	int32_t na, ne = 0, ack = 0;
	int e;

	if (!erinfo)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, with_spec ? 3 : 2);
	if (with_spec)
		spec = sr_ascii(&r);
	attrs = get_attrs(&r, &na);
	errs = sr_ack_errs(&r, &ack, &ne);
	if ((e = sr_end(&r)) != DSH_OK) {
		free(spec);
		free_attrs(attrs, na);
		sx_errs_free(errs, ne);
		return e;
	}
	erinfo->objspec = spec;
	erinfo->attr_count = na;
	erinfo->attr_list = attrs;
	erinfo->objack = ack;
	erinfo->err_count = ne;
	erinfo->err_list = errs;
	return DSH_OK;
}

/* S14F9 Create Object Request: L,3 <A OBJSPEC> <A OBJTYPE> L,a {L,2 <A ATTRID> ATTRDATA} */
int DSH_EncodeS14F9(void *buffer, int buff_size, const TCJ_INFO *info, int *msg_len)
{
	return enc_cj(buffer, buff_size, info, 1, msg_len);
}

int DSH_DecodeS14F9(const void *buffer, int msg_len, TCJ_INFO *info)
{
	return dec_cj(buffer, msg_len, info, 1);
}

/* S14F10 Create Object Acknowledge: L,3 <A OBJSPEC> L,b {attributes of info} L,2 <U1 OBJACK> L,p errors */
int DSH_EncodeS14F10(void *buffer, int buff_size, const TCJ_INFO *info, const TOBJ_ERR_INFO *erinfo, int *msg_len)
{
	return enc_obj_ack(buffer, buff_size, info, erinfo, 1, msg_len);
}

int DSH_DecodeS14F10(const void *buffer, int msg_len, TOBJ_S14_ERR_INFO *erinfo)
{
	return dec_obj_ack(buffer, msg_len, erinfo, 1);
}

/* S14F11 Delete Object Request: L,2 <A OBJSPEC> L,a {L,2 <A ATTRID> ATTRDATA} */
int DSH_EncodeS14F11(void *buffer, int buff_size, const TCJ_INFO *info, int *msg_len)
{
	return enc_cj(buffer, buff_size, info, 0, msg_len);
}

int DSH_DecodeS14F11(const void *buffer, int msg_len, TCJ_INFO *info)
{
	return dec_cj(buffer, msg_len, info, 0);
}

/* S14F12 Delete Object Acknowledge: L,2 L,b {attributes of info} L,2 <U1 OBJACK> L,p errors */
int DSH_EncodeS14F12(void *buffer, int buff_size, const TCJ_INFO *info, const TOBJ_ERR_INFO *erinfo, int *msg_len)
{
	return enc_obj_ack(buffer, buff_size, info, erinfo, 0, msg_len);
}

int DSH_DecodeS14F12(const void *buffer, int msg_len, TOBJ_S14_ERR_INFO *erinfo)
{
	return dec_obj_ack(buffer, msg_len, erinfo, 0);
}

/* ---- stream 15 ---- */

/* RMACK replies (S15F4, S15F6, S15F14): L,2 <U1 RMACK> L,p {L,2 <U4 ERRCODE> <A ERRTEXT>} */

/* S15F3 Recipe Namespace Action Request: L,2 <A RMNSSPEC> <U1 RMNSCMD> */
int DSH_EncodeS15F3(void *buffer, int buff_size, const TRCP_ACT_INFO *info, int *msg_len)
{
	if (!info)
		return DSH_ERR_PARAM;
	return sx_enc_str_num(buffer, buff_size, info->rmnsspec, ICODE_U1, info->rmnscmd, msg_len);
}

int DSH_DecodeS15F3(const void *buffer, int msg_len, TRCP_ACT_INFO *info)
{
	if (!info)
		return DSH_ERR_PARAM;
	return sx_dec_str_num(buffer, msg_len, &info->rmnsspec, &info->rmnscmd);
}

/* S15F4 Recipe Namespace Action Acknowledge */
int DSH_EncodeS15F4(void *buffer, int buff_size, const TRCP_ERR_INFO *erinfo, int *msg_len)
{
	return sx_enc_ack_errs(buffer, buff_size, (const TCACT_ERR_INFO *)erinfo, msg_len);
}

int DSH_DecodeS15F4(const void *buffer, int msg_len, TRCP_ERR_INFO *erinfo)
{
	return sx_dec_ack_errs(buffer, msg_len, (TCACT_ERR_INFO *)erinfo);
}

/* S15F5 Recipe Namespace Rename Request: L,2 <A RMNSSPEC> <A RMNEWNS> */
int DSH_EncodeS15F5(void *buffer, int buff_size, const TRCP_RENAME_INFO *info, int *msg_len)
{
	if (!info)
		return DSH_ERR_PARAM;
	return sx_enc_str2(buffer, buff_size, info->rmnsspec, info->rmnewns, msg_len);
}

/* into the caller's buffers of SPEC_MAX bytes each */
int DSH_DecodeS15F5Ext(const void *buffer, int msg_len, char *rmnsspec, char *rmnewns)
{
	SECS_R r;
	char *spec, *newns;
	int e;

	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	spec = sr_ascii(&r);
	newns = sr_ascii(&r);
	sr_end(&r);
	sr_copy(&r, rmnsspec, spec, SPEC_MAX);
	sr_copy(&r, rmnewns, newns, SPEC_MAX);
	e = r.err;
	free(spec);
	free(newns);
	return e;
}

/* S15F6 Recipe Namespace Rename Acknowledge */
int DSH_EncodeS15F6(void *buffer, int buff_size, const TRCP_ERR_INFO *erinfo, int *msg_len)
{
	return sx_enc_ack_errs(buffer, buff_size, (const TCACT_ERR_INFO *)erinfo, msg_len);
}

int DSH_DecodeS15F6(const void *buffer, int msg_len, TRCP_ERR_INFO *erinfo)
{
	return sx_dec_ack_errs(buffer, msg_len, (TCACT_ERR_INFO *)erinfo);
}

/* S15F7 Recipe Space Request: <A OBJSPEC> */
int DSH_EncodeS15F7(void *buffer, int buff_size, const char *objspec, int *msg_len)
{
	return sx_enc_str(buffer, buff_size, objspec, msg_len);
}

/* into the caller's buffer of SPEC_MAX bytes */
int DSH_DecodeS15F7(const void *buffer, int msg_len, char *objspec)
{
	return sx_dec_str(buffer, msg_len, objspec, SPEC_MAX);
}

/* S15F8 Recipe Space Data: L,2 <U4 RMSPACE> L,2 <U1 RMACK> L,p errors */
int DSH_EncodeS15F8(void *buffer, int buff_size, const TRCP_S15F8_INFO *erinfo, int *msg_len)
{
	SECS_W w;

	if (!erinfo)
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	sw_num(&w, ICODE_U4, erinfo->rmspace);
	if (sw_ack_errs(&w, ICODE_U1, erinfo->rmack, erinfo->err_count, erinfo->err_list) != DSH_OK)
		return DSH_ERR_PARAM;
	return sw_end(&w, msg_len);
}

int DSH_DecodeS15F8(const void *buffer, int msg_len, TRCP_S15F8_INFO *erinfo)
{
	SECS_R r;
	void **errs = NULL;
	int32_t space, ack = 0, n = 0;
	int e;

	if (!erinfo)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	space = sr_i32(&r);
	errs = sr_ack_errs(&r, &ack, &n);
	if ((e = sr_end(&r)) != DSH_OK) {
		sx_errs_free(errs, n);
		return e;
	}
	erinfo->rmspace = space;
	erinfo->rmack = ack;
	erinfo->err_count = n;
	erinfo->err_list = errs;
	return DSH_OK;
}

/* S15F9 Recipe Status Request: <A RCPSPEC> */
int DSH_EncodeS15F9(void *buffer, int buff_size, const char *rcpspec, int *msg_len)
{
	return sx_enc_str(buffer, buff_size, rcpspec, msg_len);
}

/* into the caller's buffer of SPEC_MAX bytes at least */
int DSH_DecodeS15F9(const void *buffer, int msg_len, char *rcpspec)
{
	return sx_dec_str(buffer, msg_len, rcpspec, SPEC_MAX);
}

/* S15F10 Recipe Status Data: L,3 <U1 RCPSTAT> <A RCPVERS> L,2 <U1 RMACK> L,p errors */
int DSH_EncodeS15F10(void *buffer, int buff_size, const TRCP_S15F10_INFO *erinfo, int *msg_len)
{
	SECS_W w;

	if (!erinfo)
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 3);
	sw_num(&w, ICODE_U1, erinfo->rcpstat);
	sw_ascii(&w, erinfo->rcpver);
	if (sw_ack_errs(&w, ICODE_U1, erinfo->rmack, erinfo->err_count, erinfo->err_list) != DSH_OK)
		return DSH_ERR_PARAM;
	return sw_end(&w, msg_len);
}

int DSH_DecodeS15F10(const void *buffer, int msg_len, TRCP_S15F10_INFO *erinfo)
{
	SECS_R r;
	char *ver;
	void **errs = NULL;
	int32_t stat, ack = 0, n = 0;
	int e;

	if (!erinfo)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 3);
	stat = sr_i32(&r);
	ver = sr_ascii(&r);
	errs = sr_ack_errs(&r, &ack, &n);
	if ((e = sr_end(&r)) != DSH_OK) {
		free(ver);
		sx_errs_free(errs, n);
		return e;
	}
	erinfo->rcpstat = stat;
	erinfo->rcpver = ver;
	erinfo->rmack = ack;
	erinfo->err_count = n;
	erinfo->err_list = errs;
	return DSH_OK;
}

/* S15F13 Recipe Create Request: L,5 <U4 DATAID> <BOOLEAN RCPUPDT> <A RCPSPEC>
   L,m {L,2 <A RCPATTRID> <RCPATTRDATA>} <A RCPBODY>; DATAID goes as 0 and is not returned */
int DSH_EncodeS15F13(void *buffer, int buff_size, const TRCP_INFO *info, int updt_flag, int *msg_len)
{
	SECS_W w;

	if (!info)
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 5);
	sw_num(&w, ICODE_U4, 0);
	sw_num(&w, ICODE_BOOLEAN, updt_flag != 0);
	sw_ascii(&w, info->rcpspec);
	if (sw_paras(&w, info->para_count, info->para_list) != DSH_OK)
		return DSH_ERR_PARAM;
	sw_ascii(&w, info->rcpbody);
	return sw_end(&w, msg_len);
}

int DSH_DecodeS15F13(const void *buffer, int msg_len, TRCP_INFO *info, int *updt_flag)
{
	SECS_R r;
	char *spec, *body = NULL;
	void **list = NULL;
	int32_t updt;
	int n, e;

	if (!info)
		return DSH_ERR_PARAM;
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 5);
	sr_i32(&r);
	updt = sr_i32(&r);
	spec = sr_ascii(&r);
	list = sr_paras(&r, &n);
	body = sr_ascii(&r);
	if ((e = sr_end(&r)) != DSH_OK) {
		free(spec);
		free(body);
		sx_paras_free(list, n);
		return e;
	}
	info->rcpspec = spec;
	info->para_count = n;
	info->para_list = list;
	info->rcpbody = body;
	if (updt_flag)
		*updt_flag = updt;
	return DSH_OK;
}

/* S15F14 Recipe Create Acknowledge */
int DSH_EncodeS15F14(void *buffer, int buff_size, const TRCP_ERR_INFO *erinfo, int *msg_len)
{
	return sx_enc_ack_errs(buffer, buff_size, (const TCACT_ERR_INFO *)erinfo, msg_len);
}

int DSH_DecodeS15F14(const void *buffer, int msg_len, TRCP_ERR_INFO *erinfo)
{
	return sx_dec_ack_errs(buffer, msg_len, (TCACT_ERR_INFO *)erinfo);
}

/* S15F17 Recipe Retrieve Request: L,2 <A RCPSPEC> <B RCPSECCODE> */
int DSH_EncodeS15F17(void *buffer, int buff_size, const TRCP_RETRIEVE_INFO *info, int *msg_len)
{
	if (!info)
		return DSH_ERR_PARAM;
	return sx_enc_str_num(buffer, buff_size, info->rcpspec, ICODE_B, info->seccode, msg_len);
}

int DSH_DecodeS15F17(const void *buffer, int msg_len, TRCP_RETRIEVE_INFO *info)
{
	if (!info)
		return DSH_ERR_PARAM;
	return sx_dec_str_num(buffer, msg_len, &info->rcpspec, &info->seccode);
}

/* TRCP_SECNM: L,2 <A RCPSECNM> L,g {L,2 <A RCPATTRID> <RCPATTRDATA>} */
static int put_secnm(SECS_W *w, const TRCP_SECNM *s)
{
	TRCP_ATTR *a;
	int i;

	if (!s || s->attr_count < 0 || (s->attr_count > 0 && !s->attr_list))
		return DSH_ERR_PARAM;
	sw_list(w, 2);
	sw_ascii(w, s->rcpsecnm);
	sw_list(w, s->attr_count);
	for (i = 0; i < s->attr_count; i++) {
		if (!(a = s->attr_list[i]))
			return DSH_ERR_PARAM;
		sw_list(w, 2);
		sw_ascii(w, a->attrid);
		sw_value(w, a->format, a->asize, a->attrdata);
	}
	return DSH_OK;
}

/* frees what s holds (not s) */
static void free_secnm(TRCP_SECNM *s)
{
	int i;

	free(s->rcpsecnm);
	for (i = 0; s->attr_list && i < s->attr_count; i++)
		if (s->attr_list[i]) {
			free(((TRCP_ATTR *)s->attr_list[i])->attrid);
			free(((TRCP_ATTR *)s->attr_list[i])->attrdata);
		}
	sx_list_free(s->attr_list, s->attr_count);
}

/* RCPSECNM L,g {...}, the rest of a section whose L,2 was read */
static void get_secnm_body(SECS_R *r, TRCP_SECNM *s)
{
	int i, n;

	s->rcpsecnm = sr_ascii(r);
	n = sr_list(r);
	if (r->err)
		return;
	if (!(s->attr_list = sx_list_new(n, sizeof(TRCP_ATTR)))) {
		r->err = DSH_ERR_PARAM;
		return;
	}
	s->attr_count = n;
	for (i = 0; i < n && !r->err; i++) {
		TRCP_ATTR *a = s->attr_list[i];
		sr_list_n(r, 2);
		a->attrid = sr_ascii(r);
		a->attrdata = sr_value(r, &a->format, &a->asize);
	}
}

/* frees what the TRCP_S15F18_INFO holds */
static void free_s15f18(TRCP_S15F18_INFO *x)
{
	int i;

	if (x->m_secnm)
		free_secnm(x->m_secnm);
	free(x->m_secnm);
	free(x->rcpbody);
	for (i = 0; x->secnm_list && i < x->m_count; i++)
		if (x->secnm_list[i])
			free_secnm(x->secnm_list[i]);
	sx_list_free(x->secnm_list, x->m_count);
	sx_errs_free(x->err_list, x->err_count);
}

/* S15F18 Recipe Retrieve Data: L,2 L,q {L,r {RCPSECNM L,g attrs} <A RCPBODY> L,m {L,2 RCPSECNM L,a attrs}}
   L,2 <U1 RMACK> L,p errors. q_count and r_count tell whether those lists are there (0: L,0;
   else L,3 and L,2, the generic section from m_secnm); the decoder returns them as 0 or 1. */
int DSH_EncodeS15F18(void *buffer, int buff_size, const TRCP_S15F18_INFO *erinfo, int *msg_len)
{
	SECS_W w;
	int i;

	if (!erinfo || erinfo->m_count < 0 || (erinfo->m_count > 0 && !erinfo->secnm_list))
		return DSH_ERR_PARAM;
	sw_init(&w, buffer, buff_size);
	sw_list(&w, 2);
	if (erinfo->q_count) {
		sw_list(&w, 3);
		if (erinfo->r_count) {
			if (!erinfo->m_secnm)
				return DSH_ERR_PARAM;
			/* the generic section's L,2 is the L,r itself */
			if (put_secnm(&w, erinfo->m_secnm) != DSH_OK)
				return DSH_ERR_PARAM;
		} else
			sw_list(&w, 0);
		sw_ascii(&w, erinfo->rcpbody);
		sw_list(&w, erinfo->m_count);
		for (i = 0; i < erinfo->m_count; i++)
			if (put_secnm(&w, erinfo->secnm_list[i]) != DSH_OK)
				return DSH_ERR_PARAM;
	} else
		sw_list(&w, 0);
	if (sw_ack_errs(&w, ICODE_U1, erinfo->rmack, erinfo->err_count, erinfo->err_list) != DSH_OK)
		return DSH_ERR_PARAM;
	return sw_end(&w, msg_len);
}

int DSH_DecodeS15F18(const void *buffer, int msg_len, TRCP_S15F18_INFO *erinfo)
{
	SECS_R r;
	TRCP_S15F18_INFO x;
	int i, n, e;

	if (!erinfo)
		return DSH_ERR_PARAM;
	memset(&x, 0, sizeof(x));
	sr_init(&r, buffer, msg_len);
	sr_list_n(&r, 2);
	n = sr_list(&r);
	if (n != 0 && n != 3 && !r.err)
		r.err = DSH_ERR_DECODE;
	if (n == 3 && !r.err) {
		x.q_count = 1;
		n = sr_list(&r);	/* L,r: 0, or 2 for the generic section */
		if (n == 2 && !r.err) {
			if (!(x.m_secnm = calloc(1, sizeof(TRCP_SECNM))))
				r.err = DSH_ERR_PARAM;
			else {
				x.r_count = 1;
				get_secnm_body(&r, x.m_secnm);
			}
		} else if (n != 0 && !r.err)
			r.err = DSH_ERR_DECODE;
		x.rcpbody = sr_ascii(&r);
		n = sr_list(&r);
		if (!r.err && !(x.secnm_list = sx_list_new(n, sizeof(TRCP_SECNM))))
			r.err = DSH_ERR_PARAM;
		if (!r.err)
			x.m_count = n;
		for (i = 0; i < x.m_count && !r.err; i++) {
			sr_list_n(&r, 2);
			get_secnm_body(&r, x.secnm_list[i]);
		}
	}
	x.err_list = sr_ack_errs(&r, &x.rmack, &x.err_count);
	if ((e = sr_end(&r)) != DSH_OK) {
		free_s15f18(&x);
		return e;
	}
	*erinfo = x;
	return DSH_OK;
}
