/*
 * Stand-in for SyvoLinMsgPro.dll, the SECS-II message library: C mirrors of the INFO structures
 * (001_FendeVex/src/INFO.cs) and the SECS-II item writer and reader, list helpers and whole bodies the
 * encoders/decoders share.
 * Memory rules: every pointer of a structure is zero or its own malloc'd block; lists are blocks of
 * pointers to malloc'd elements; values are host-order element blocks (A/J with a trailing NUL).
 */
#ifndef SYVOLIN_H
#define SYVOLIN_H

#include <stddef.h>
#include <stdint.h>

/* return codes (0 is INFO.EI_OK) */
#define DSH_OK			0
#define DSH_ERR_PARAM		-1	/* bad argument, unknown format code, out of memory (INFO.EI_NG) */
#define DSH_ERR_BUFF		-2	/* encode buffer or caller's output array too small */
#define DSH_ERR_DECODE		-3	/* body doesn't fit the message (format, count, truncated, trailing bytes) */

/* SECS-II format codes (HSMS.ICODE_*) */
#define ICODE_L		0
#define ICODE_B		8
#define ICODE_BOOLEAN	9
#define ICODE_A		16
#define ICODE_J		17
#define ICODE_I8	24
#define ICODE_I1	25
#define ICODE_I2	26
#define ICODE_I4	28
#define ICODE_F8	32
#define ICODE_F4	36
#define ICODE_U8	40
#define ICODE_U1	41
#define ICODE_U2	42
#define ICODE_U4	44

/* INFO.cs structures: char * strings, void * values or one structure, void ** lists of structure
   pointers, char ** lists of strings, int32_t * / uint32_t * lists of numbers */
typedef struct {
	int32_t caack;
	int32_t err_count;
	void **err_list;
} TACCESS_ERR_INFO;

typedef struct {
	int32_t port;
	int32_t errcode;
	char *errtext;
} TACCESS_ERR_PORT;

typedef struct {
	int32_t accessmode;
	int32_t port_count;
	int32_t *port_list;
} TACCESS_INFO;

typedef struct {
	uint32_t alid;
	char *name;
	uint8_t alcd;
	char *altx;
	int32_t aled;
	char *ceon_name;
	uint32_t ceid_on;
	char *ceoff_name;
	uint32_t ceid_off;
} TAL_INFO;

typedef struct {
	int32_t on_off;
	uint32_t alid;
	uint8_t alcd;
	char *altx;
} TAL_S5F1_INFO;

typedef struct {
	int32_t count;
	void **al_list;
} TAL_S5F6_LIST;

typedef struct {
	int32_t count;
	char **lotid;
	char **substid;
} TCACT_CONTENT;

typedef struct {
	int32_t caack;
	int32_t err_count;
	void **err_list;
} TCACT_ERR_INFO;

typedef struct {
	uint32_t dataid;
	char *caction;
	int32_t action_index;
	char *carspec;
	int32_t ptn;
	int32_t cp_count;
	void **cp_list;
} TCACT_INFO;

typedef struct {
	char *cattrid;
	int32_t attr_index;
	void *cattrdata;
} TCACT_PARA;

typedef struct {
	int32_t count;
	void **slot_list;
} TCACT_SLOT_INFO;

typedef struct {
	int32_t capacity;
	char *usage;
	char *carid;
	int32_t map_status;
	int32_t id_status;
	int32_t acc_status;
	char *location;
	int32_t slot_count;
	void **slot_list;
} TCAR_INFO;

typedef struct {
	uint32_t ceid;
	int32_t rp_count;
	void **rp_list;
	int32_t next_rp;
	int32_t next_v;
} TCE_CONTENT;

typedef struct {
	uint32_t ceid;
	char *name;
	int32_t ceed;
	int32_t rp_count;
	char **rpname;
	uint32_t *rpid;
} TCE_INFO;

typedef struct {
	uint32_t ceid;
	int32_t count;
	uint32_t *rpid_list;
} TCE_LINK;

typedef struct {
	int32_t count;
	void **ce_list;
} TCE_LIST;

typedef struct {
	int32_t acka;
	void *err_info;
} TCJ_CMD_ERR_INFO;

typedef struct {
	char *ctljobid;
	int32_t cmd;
	void *cp_info;
} TCJ_CMD_INFO;

typedef struct {
	int32_t objspec_flag;
	char *objspec;
	int32_t objtype_flag;
	char *objtype;
	char *objid;
	int32_t attr_count;
	void **attr_list;
} TCJ_INFO;

typedef struct {
	int32_t text_count;
	char **text_list;
} TCJ_TEXT_INFO;

typedef struct {
	char *cpname;
	int32_t cpval_fmt;
	int32_t cpval_size;
	void *cpval;
} TCMD_PARA;

typedef struct {
	char *name;
	int32_t fmt;
	int32_t asize;
	void *value;
} TCTRL_RULE;

typedef struct {
	char *prjobid;
	int32_t ctrl_rule_count;
	void **ctrl_rule_list;
	int32_t out_rule_count;
	void **out_rule_list;
} TCTRL_SPEC;

typedef struct {
	uint32_t ecid;
	char *name;
	int32_t format;
	int32_t asize;
	void *ecmin;
	void *ecmax;
	void *ecdef;
	char *units;
} TEC_NAME;

typedef struct {
	int32_t count;
	void **name_list;
} TEC_NAME_LIST;

typedef struct {
	int32_t hcack;
	int32_t err_count;
	char **cpname_list;
	int32_t *cepack_list;
} TERCMD_ERR_INFO;

typedef struct {
	char *objspec;
	char *rcmd;
	int32_t cp_count;
	void **cp_list;
} TERCMD_INFO;

typedef struct {
	char *cpname;
	int32_t cpx_count;
	void **cpx_list;
	int32_t *cpval_fmt;
	int32_t *cpval_size;
	void **cpval;
} TERCMD_PARA;

typedef struct {
	int32_t errcode;
	char *errtext;
} TERR_INFO;

typedef struct {
	int32_t ccode_fmt;
	int32_t ccode_size;
	int32_t max_ccode_size;
	void *ccode;
	int32_t ppara_count;
	void **ppara_list;
} TFPP_CCODE;

typedef struct {
	int32_t index;
	int32_t state;
	char *ppid;
	char *mdln;
	char *softrev;
	int32_t ccode_count;
	void **ccode_list;
} TFPP_INFO;

typedef struct {
	int32_t ppara_fmt;
	int32_t ppara_size;
	int32_t max_ppara_size;
	void *ppara;
} TFPP_PARA;

typedef struct {
	uint32_t vid;
	int32_t lvack;
	int32_t lmt_count;
	int32_t *limit_id;
	int32_t *limitack;
} TLIMIT_ERR_INFO;

typedef struct {
	int32_t vlaack;
	int32_t err_count;
	void **limit_list;
} TLIMIT_ERR_LIST;

typedef struct {
	int32_t limit_id;
	void *upperdb;
	void *lowerdb;
} TLIMIT_ID_INFO;

typedef struct {
	uint32_t vid;
	int32_t limit_count;
	void **limitid_list;
	int32_t format;
	int32_t asize;
} TLIMIT_INFO;

typedef struct {
	int32_t vid_count;
	void **limit_list;
} TLIMIT_LIST;

typedef struct {
	uint32_t vid;
	char *units;
	int32_t format;
	int32_t asize;
	void *limit_min;
	void *limit_max;
	int32_t limit_count;
	void **limitid_list;
} TLIMIT_RSP_INFO;

typedef struct {
	int32_t vid_count;
	void **limit_list;
} TLIMIT_RSP_LIST;

typedef struct {
	char *src_carid;
	int32_t src_slot_count;
	int32_t *src_slotid_list;
	char *dst_carid;
	int32_t dst_slot_count;
	int32_t *dst_slotid_list;
} TMTRL_OUT_SPEC;

typedef struct {
	int32_t mtrl_status;
	char *carid;
	int32_t slot_count;
	int32_t *slotid_list;
} TMTRL_OUT_STAT;

typedef struct {
	char *attrid;
	int32_t attrid_index;
	void *attrdata;
} TOBJ_ATTR_INFO;

typedef struct {
	int32_t objack;
	int32_t err_count;
	void **err_list;
} TOBJ_ERR_INFO;

typedef struct {
	char *objspec;
	int32_t attr_count;
	void **attr_list;
	int32_t objack;
	int32_t err_count;
	void **err_list;
} TOBJ_S14_ERR_INFO;

typedef struct {
	int32_t status;
	int32_t fmt;
	int32_t asize;
	void *value;
} TOUT_RULE;

typedef struct {
	int32_t ce_count;
	uint32_t *ceid_list;
} TPAUSE_EVENT;

typedef struct {
	char *portgrpaction;
	char *portgrpname;
	int32_t pn_count;
	void **pn_list;
} TPORTG_INFO;

typedef struct {
	char *paramname;
	int32_t pval_fmt;
	int32_t pval_size;
	void *paramval;
} TPORTG_PARA;

typedef struct {
	char *portaction;
	int32_t ptn;
	int32_t pn_count;
	void **pn_list;
} TPORT_INFO;

typedef struct {
	char *paramname;
	int32_t pval_fmt;
	int32_t pval_size;
	void *paramval;
} TPORT_PARA;

typedef struct {
	int32_t count;
	char **ppid_list;
} TPPID_LIST;

typedef struct {
	char *ppid;
	int32_t length;
} TPPINQ_INFO;

typedef struct {
	char *ppid;
	char *ppbody;
} TPP_INFO;

typedef struct {
	int32_t ackc7a;
	int32_t seqnum;
	char *errw7;
} TPP_PVS_INFO;

typedef struct {
	char *ppid;
	int32_t err_count;
	void **err_list;
} TPP_PVS_LIST;

typedef struct {
	char *prjobid;
	int32_t acka;
	int32_t err_count;
	void **err_list;
} TPRJ_CMD_ERR_INFO;

typedef struct {
	char *prjobid;
	char *cmd;
	int32_t cmd_index;
	int32_t cp_count;
	void **cp_list;
} TPRJ_CMD_INFO;

typedef struct {
	int32_t prj_count;
	char **prj_list;
	int32_t acka;
	int32_t err_count;
	void **err_list;
} TPRJ_DEQ_ERR_INFO;

typedef struct {
	int32_t prj_count;
	char **prj_list;
} TPRJ_DEQ_INFO;

typedef struct {
	int32_t prj_count;
	char **prj_list;
	int32_t acka;
	int32_t err_count;
	void **err_list;
} TPRJ_ERR_INFO;

typedef struct {
	char *prjobid;
	int32_t mf;
	int32_t car_count;
	void **car_list;
	int32_t mid_count;
	char **mid_list;
	int32_t prrecipemethod;
	void *rcp_info;
	int32_t prprocessstart;
	int32_t ceid_count;
	uint32_t *pause_ceid_list;
} TPRJ_INFO;

typedef struct {
	int32_t prj_count;
	void **prj_list;
} TPRJ_LIST;

typedef struct {
	char *prjobid;
	int32_t state;
} TPRJ_STATE;

typedef struct {
	int32_t prj_count;
	char **prj_list;
	int32_t *state_list;
} TPRJ_STATE_LIST;

typedef struct {
	int32_t count;
	void **prj_state_list;
} TPRJ_STATE_TAB;

typedef struct {
	int32_t hcack;
	int32_t err_count;
	void **err_list;
	int32_t *cpack_list;
} TRCMD_ERR_INFO;

typedef struct {
	int32_t hcack;
	int32_t err_count;
	char **cpname_list;
	int32_t *cpack_list;
} TRCMD_HERR_INFO;

typedef struct {
	char *rcmd;
	int32_t cp_count;
	void **cp_list;
} TRCMD_INFO;

typedef struct {
	char *cpname;
	int32_t cpval_fmt;
	int32_t cpval_size;
	void *cpval;
} TRCMD_PARA;

typedef struct {
	char *rmnsspec;
	int32_t rmnscmd;
} TRCP_ACT_INFO;

typedef struct {
	char *attrid;
	int32_t format;
	int32_t asize;
	void *attrdata;
} TRCP_ATTR;

typedef struct {
	int32_t rmack;
	int32_t err_count;
	void **err_list;
} TRCP_ERR_INFO;

typedef struct {
	char *rcpspec;
	int32_t para_count;
	void **para_list;
	char *rcpbody;
} TRCP_INFO;

typedef struct {
	char *rcpparnm;
	int32_t par_fmt;
	int32_t par_size;
	void *rcpparval;
} TRCP_PARA;

typedef struct {
	char *rmnsspec;
	char *rmnewns;
} TRCP_RENAME_INFO;

typedef struct {
	char *rcpspec;
	int32_t seccode;
} TRCP_RETRIEVE_INFO;

typedef struct {
	int32_t rcpstat;
	char *rcpver;
	int32_t rmack;
	int32_t err_count;
	void **err_list;
} TRCP_S15F10_INFO;

typedef struct {
	int32_t q_count;
	int32_t r_count;
	void *m_secnm;
	char *rcpbody;
	int32_t m_count;
	void **secnm_list;
	int32_t rmack;
	int32_t err_count;
	void **err_list;
} TRCP_S15F18_INFO;

typedef struct {
	int32_t rmspace;
	int32_t rmack;
	int32_t err_count;
	void **err_list;
} TRCP_S15F8_INFO;

typedef struct {
	char *rcpsecnm;
	int32_t attr_count;
	void **attr_list;
} TRCP_SECNM;

typedef struct {
	uint32_t rpid;
	int32_t v_count;
	void **v_list;
} TRP_CONTENT;

typedef struct {
	uint32_t rpid;
	int32_t count;
	uint32_t *vid_list;
} TRP_LINK;

typedef struct {
	int32_t count;
	void **rp_list;
} TRP_LIST;

typedef struct {
	uint32_t ceid;
	int32_t rp_count;
	void **rp_list;
} TS6F11_CE_INFO;

typedef struct {
	uint32_t rpid;
	int32_t v_count;
	void **v_list;
} TS6F11_RP_INFO;

typedef struct {
	uint32_t vid;
	int32_t format;
	int32_t asize;
	void *value;
	void **link;
} TS6F11_V_INFO;

typedef struct {
	char *ppid;
	char *mdln;
	char *softrev;
	int32_t ccode_count;
	void **ccode_list;
} TS7F23_INFO;

typedef struct {
	int32_t status;
	int32_t slotid;
	char *mid;
	char *substid;
	char *substloc;
} TSLOT_INFO;

typedef struct {
	int32_t rsack;
	int32_t err_count;
	void **stre_list;
} TSPOOL_ERR_INFO;

typedef struct {
	int32_t s_count;
	void **stre_list;
} TSPOOL_INFO;

typedef struct {
	int32_t strack;
	int32_t stream;
	int32_t f_count;
	int32_t *func_list;
	int32_t *func_err;
} TSTRE_ERR_INFO;

typedef struct {
	int32_t stream;
	int32_t f_count;
	int32_t *func_list;
} TSTRE_INFO;

typedef struct {
	int32_t state;
	char *substid;
	char *acquiredID;
	char *lotID;
	char *subst_locID;
	char *subst_source;
	char *subst_destination;
	char *batch_locID;
	char *subst_pos_in_batch;
	int32_t substIDstatus;
	int32_t material_status;
	int32_t subst_proc_state;
	int32_t subst_state;
	int32_t subst_loc_state;
	int32_t subst_usage;
	int32_t subst_type;
	void *hist;
} TSUBST_INFO;

typedef struct {
	int32_t hist_count;
	char **subst_locID;
	char **TimeIn;
	char **TimeOut;
} TSUBST_LOC_HIST;

typedef struct {
	uint32_t svid;
	char *name;
	char *units;
} TSV_NAME;

typedef struct {
	int32_t count;
	void **name_list;
} TSV_NAME_LIST;

typedef struct {
	int32_t tid;
	int32_t text_count;
	char **text_list;
} TTERMTEXT_INFO;

typedef struct {
	char *trid;
	int32_t format;
	int32_t asize;
	int32_t smpln;
	char *stime;
	int32_t count;
	void **sv_list;
} TTRACE_DATA;

typedef struct {
	char *name;
	char *trid;
	int32_t format;
	int32_t asize;
	int32_t max_asize;
	char *dsper;
	int32_t dsper_time;
	int32_t totsmp;
	int32_t tot_fmt;
	int32_t tot_asize;
	int32_t repgsz;
	int32_t gsz_fmt;
	int32_t gsz_asize;
	int32_t svid_count;
	uint32_t *svid_list;
} TTRACE_INFO;

typedef struct {
	int32_t format;
	int32_t asize;
	void *sv;
} TTRACE_SV;

typedef struct {
	int32_t count;
	int32_t max_count;
	uint32_t *list;
} TVID_LIST;

typedef struct {
	uint32_t vid;
	void *value;
	int32_t limitid;
	int32_t dir;
} TVLIMIT_EVENT_INFO;

typedef struct {
	int32_t count;
	void **void_list;
} TVOID_LIST;

typedef struct {
	uint32_t vid;
	int32_t format;
	int32_t asize;
	void *dptr;
} TV_CONTENT;

typedef struct {
	uint32_t vid;
	int32_t format;
	int32_t asize;
	void *value;
} TV_VALUE;

typedef struct {
	int32_t count;
	void **vv_list;
} TV_VALUE_LIST;

/* Writer: items go to buf[pos..size); on overflow err is set and later puts do nothing. */
typedef struct {
	uint8_t *buf;
	int size, pos, err;
} SECS_W;

void sw_init(SECS_W *w, void *buf, int size);
void sw_list(SECS_W *w, int count);				/* L header; the caller writes the count items */
void sw_ascii(SECS_W *w, const char *s);			/* A item of strlen(s) bytes (NULL: empty) */
void sw_item(SECS_W *w, int fmt, int count, const void *data);	/* count host-order elements (A/J: bytes; L: header only) */
void sw_num(SECS_W *w, int fmt, int64_t v);			/* one element of a numeric format, v converted to it */
int sw_end(SECS_W *w, int *msg_len);				/* sets *msg_len, returns DSH_OK or the error */
void sw_bad(SECS_W *w);						/* a bad argument: err DSH_ERR_PARAM if none yet */
void sw_value(SECS_W *w, int fmt, int asize, const void *v);	/* a value item; format L goes as L,0 */
void sw_strs(SECS_W *w, int n, char **list);			/* L,n <A> (a bad list: sw_bad) */
void sw_ints(SECS_W *w, int fmt, int n, const int32_t *list);	/* L,n <fmt> of host ints (a bad list: sw_bad) */
int sw_paras(SECS_W *w, int n, void **list);			/* L,n {L,2 <A name> <value>} of TRCP_PARA (or TPORT_PARA, TRCMD_PARA,
								   TCTRL_RULE: its layout); a bad list or an L value with items:
								   sw_bad and DSH_ERR_PARAM */
int sw_ack_errs(SECS_W *w, int fmt, int ack, int n, void **list); /* L,2 <fmt ack> L,n {L,2 <U4 ERRCODE> <A ERRTEXT>} of TERR_INFO;
								   a bad list: sw_bad and DSH_ERR_PARAM */

/* Reader: items from buf[pos..len); after an error every call returns 0/NULL/-1. */
typedef struct {
	const uint8_t *buf;
	int len, pos, err;
} SECS_R;

void sr_init(SECS_R *r, const void *buf, int len);
int sr_list(SECS_R *r);						/* L item's count (error if not L) */
char *sr_ascii(SECS_R *r);					/* A or J item as a malloc'd string */
uint32_t sr_u32(SECS_R *r);					/* one element of B, BOOLEAN, U*, I* */
int32_t sr_i32(SECS_R *r);
int64_t sr_num(SECS_R *r, int *fmt);				/* the same, sign-extended for I*, its format in *fmt */
void sr_list_n(SECS_R *r, int n);				/* an L header that must hold n items */
void *sr_value(SECS_R *r, int *fmt, int *asize);		/* a value item as sr_item; a non-empty L doesn't fit */
char **sr_strs(SECS_R *r, int32_t *count);			/* L,n <A> as a block of n malloc'd strings; NULL (count 0) on error */
int32_t *sr_ints(SECS_R *r, int32_t *count);			/* L,n of integer items as an int block; NULL (count 0) on error */
void **sr_paras(SECS_R *r, int32_t *count);			/* sw_paras' list (count set where the list is, also on error) */
void **sr_ack_errs(SECS_R *r, int32_t *ack, int32_t *count);	/* sw_ack_errs' body; NULL (count 0) on error */
void sr_copy(SECS_R *r, char *dst, const char *s, int max);	/* unless r failed, s into dst (NULL: not copied) of max bytes
								   (0: sized by the caller); too long: DSH_ERR_BUFF */
void *sr_item(SECS_R *r, int *fmt, int *count);			/* any item: malloc'd value block (rule 4); L: header only, NULL */
int sr_peek(SECS_R *r);						/* next item's format (reads nothing), -1 at the end or after an error */
int sr_end(SECS_R *r);						/* DSH_OK if no error and all read, else the error */

int sx_elem_size(int fmt);					/* bytes per element, 0 for L or unknown */
void **sx_list_new(int n, size_t elem_size);			/* max(n,1) slots, the first n each a zeroed malloc'd element; NULL if out of memory */
void sx_list_free(void **list, int n);				/* frees the elements and the block */
void *sx_block_new(int n, size_t elem_size);			/* a zeroed block of max(n,1) elements */
void sx_values_free(void **list, int n);			/* a TV_VALUE list with its values */
void sx_paras_free(void **list, int n);				/* a TRCP_PARA list with its names and values */
void sx_errs_free(void **list, int n);				/* a TERR_INFO list with its texts */

/* Whole bodies shared by several messages */
int sx_enc_empty(int *msg_len);					/* header only */
int sx_dec_empty(int msg_len);
int sx_enc_num(void *buffer, int buff_size, int fmt, int64_t v, int *msg_len);	/* <fmt v> */
int sx_dec_num(const void *buffer, int msg_len, int fmt, int32_t *v);	/* one integer item; fmt -1: any of B, BOOLEAN, I*, U* */
int sx_enc_str(void *buffer, int buff_size, const char *s, int *msg_len);	/* <A s> */
int sx_dec_str(const void *buffer, int msg_len, char *dst, int max);	/* <A> or <J> into dst as sr_copy */
int sx_enc_strs(void *buffer, int buff_size, const TPPID_LIST *list, int *msg_len);	/* L,n <A> (TPRJ_DEQ_INFO: the same layout) */
int sx_dec_strs(const void *buffer, int msg_len, TPPID_LIST *list);
int sx_enc_str2(void *buffer, int buff_size, const char *a, const char *b, int *msg_len);	/* L,2 <A a> <A b> */
int sx_enc_str_num(void *buffer, int buff_size, const char *s, int fmt, int64_t v, int *msg_len);	/* L,2 <A s> <fmt v> */
int sx_dec_str_num(const void *buffer, int msg_len, char **s, int32_t *v);	/* *s malloc'd */
int sx_enc_ack_errs(void *buffer, int buff_size, const TCACT_ERR_INFO *erinfo, int *msg_len);	/* sw_ack_errs with U1 (TRCP_ERR_INFO:
								   the same layout) */
int sx_dec_ack_errs(const void *buffer, int msg_len, TCACT_ERR_INFO *erinfo);

/* bodies of stream 1 that other messages reuse (syvolin_s1.c) */
int DSH_EncodeS1F3(void *buffer, int buff_size, const uint32_t *vid_list, int count, int *msg_len);
int DSH_DecodeS1F3(const void *buffer, int msg_len, uint32_t *vid_list, int max_count, int *vid_count);
int DSH_EncodeS1F4(void *buffer, int buff_size, const TV_VALUE_LIST *val_list, int *msg_len);
int DSH_DecodeS1F4(const void *buffer, int msg_len, TV_VALUE_LIST *val_list);

#endif
