/*
 * Holds integer constants and struct layouts shared across FendeVex: status and error codes,
 * numbered command and attribute groups, state values, and many plain structs built only from int,
 * uint, byte and IntPtr fields. The constants are compile-time values grouped by prefix. Several
 * groups reuse the same small numbers, so a value means something only together with the field or
 * argument it travels in. Every struct uses C#'s default sequential layout, and many pair a count
 * with a pointer, or a format and size with an untyped value pointer. Nothing here allocates,
 * frees or reads the memory those pointers address; the structs only describe it.
 */
namespace FendeVex
{
    using System;

    /// <summary>
    /// Contains only const fields and nested struct types, so it serves as a naming scope: code
    /// reaches members as INFO.ERC_OK or INFO.TCAR_INFO, and there is no instance state.
    /// </summary>
    public class INFO
    {
        /// <summary>
        /// C# copies const values into every assembly that uses them at compile time, so a changed
        /// number here takes effect in other assemblies only after they are rebuilt.
        /// </summary>
        public const int TLBASE = 0;
        /// <summary>
        /// 0x40000 is 262,144, which is 4 × 65,536.
        /// </summary>
        public const int MAX_MSG = 0x40000;
        /// <summary>
        /// NUL shares the value 0 with TLBASE, EI_OK and ERC_OK, and NIL shares -1 with EI_NG; a
        /// comparison cannot tell these apart, only the context of the value can.
        /// </summary>
        public const int NUL = 0;
        public const int NIL = -1;
        public const int EI_OK = 0;
        public const int EI_NG = -1;
        /// <summary>
        /// ERC_ codes run from 0 to 11 without gaps, and 0 means success. The type is plain int and
        /// nothing restricts it, so a switch over these codes needs a default branch for any other
        /// value.
        /// </summary>
        public const int ERC_OK = 0;
        public const int ERC_OBJ_ERROR = 1;
        public const int ERC_TARGET_OBJ_ERROR = 2;
        public const int ERC_OBJ_INSTANCE_ERROR = 3;
        public const int ERC_OBJ_ATTR_ERROR = 4;
        public const int ERC_OBJ_RO_ERROR = 5;
        public const int ERC_OBJ_TYPE_ERROR = 6;
        public const int ERC_OBJ_ATTRVAL_ERROR = 7;
        public const int ERC_SYNTAX_ERROR = 8;
        public const int ERC_OBJ_CHECK_ERROR = 9;
        public const int ERC_INVALID = 10;
        public const int ERC_OBJ_BUSY_ERROR = 11;
        /// <summary>
        /// Two CA_ groups both start at 0. CA_Bind through CA_ProceedWithCarrier number actions 0
        /// to 11, and CA_ObjType through CA_Usage number attributes 0 to 10. CA_Bind therefore
        /// equals CA_ObjType, and the group must be known from where the value is used.
        /// </summary>
        public const int CA_Bind = 0;
        public const int CA_CancelBind = 1;
        public const int CA_CancelCarrier = 2;
        public const int CA_CancelCarrierAtPort = 3;
        public const int CA_CancelCarrierNotification = 4;
        public const int CA_CancelCarrierOut = 5;
        public const int CA_CarrierIn = 6;
        public const int CA_CarrierNotification = 7;
        public const int CA_CarrierOut = 8;
        public const int CA_CarrierReCreate = 9;
        public const int CA_CarrierRelease = 10;
        public const int CA_ProceedWithCarrier = 11;
        public const int CA_ObjType = 0;
        public const int CA_ObjId = 1;
        public const int CA_Capacity = 2;
        public const int CA_CarrierAccessingStatus = 3;
        public const int CA_CarrierIDStatus = 4;
        public const int CA_ContentMap = 5;
        public const int CA_LocationID = 6;
        public const int CA_SlotMap = 7;
        public const int CA_SlotMapStatus = 8;
        public const int CA_SubStrateCount = 9;
        public const int CA_Usage = 10;
        /// <summary>
        /// The four CAR_ groups each restart at 0 and run to 3. The number 2, for example, is
        /// CAR_DUMMY, CAR_ID_VER_OK, CAR_COMPLETE or CAR_SMAP_VER_OK depending on which field holds
        /// it.
        /// </summary>
        public const int CAR_PRODUCT = 0;
        public const int CAR_TEST = 1;
        public const int CAR_DUMMY = 2;
        public const int CAR_FILLER = 3;
        public const int CAR_ID_NOT_READ = 0;
        public const int CAR_ID_READ = 1;
        public const int CAR_ID_VER_OK = 2;
        public const int CAR_ID_VER_FAIL = 3;
        public const int CAR_NOT_ACCESSED = 0;
        public const int CAR_IN_ACCESS = 1;
        public const int CAR_COMPLETE = 2;
        public const int CAR_STOPPED = 3;
        public const int CAR_SMAP_NOTREAD = 0;
        public const int CAR_SMAP_READ = 1;
        public const int CAR_SMAP_VER_OK = 2;
        public const int CAR_SMAP_VER_FAILED = 3;
        /// <summary>
        /// EN_ also has two overlapping groups: the first runs from 0 to 2 and the second from 0 to
        /// 11. So EN_ControlJob and EN_ObjID share 0, EN_Substrate and EN_CarrierInputSpec share 1,
        /// and EN_xxx2 and EN_CurrentPRJob share 2.
        /// </summary>
        public const int EN_ControlJob = 0;
        public const int EN_Substrate = 1;
        public const int EN_xxx2 = 2;
        public const int EN_ObjID = 0;
        public const int EN_CarrierInputSpec = 1;
        public const int EN_CurrentPRJob = 2;
        public const int EN_DataCollectionPlan = 3;
        public const int EN_MtrlOutByStatus = 4;
        public const int EN_MtrlOutSpec = 5;
        public const int EN_PauseEvent = 6;
        public const int EN_ProcessingCtrlSpec = 7;
        public const int EN_ProcessingOrderMgmt = 8;
        public const int EN_PRJobStatusList = 9;
        public const int EN_StartMethod = 10;
        public const int EN_State = 11;
        /// <summary>
        /// SO_ values run without gaps from 0x10 (16) to 0x1d (29), a range that overlaps none of
        /// the 0-based groups above.
        /// </summary>
        public const int SO_ObjID = 0x10;
        public const int SO_AcquiredID = 0x11;
        public const int SO_BatchLocID = 0x12;
        public const int SO_LotID = 0x13;
        /// <summary>
        /// 20 is written in decimal but equals 0x14. It fills the gap between SO_LotID (0x13) and
        /// SO_SubstDestination (0x15) and keeps the run unbroken.
        /// </summary>
        public const int SO_MaterialStatus = 20;
        public const int SO_SubstDestination = 0x15;
        public const int SO_SubstHistory = 0x16;
        public const int SO_SubstIDStatus = 0x17;
        public const int SO_SubstLocID = 0x18;
        public const int SO_SubstProcState = 0x19;
        public const int SO_SubstSource = 0x1a;
        public const int SO_SubstState = 0x1b;
        public const int SO_SubstType = 0x1c;
        public const int SO_SubstUsage = 0x1d;
        /// <summary>
        /// SC_ and CJ_ start at 1 rather than 0, so a zero-initialized int field holds none of
        /// their values. SC_ covers 1 to 4 and CJ_ covers 1 to 8.
        /// </summary>
        public const int SC_CancelSubstrate = 1;
        public const int SC_ChangeSubstrateState = 2;
        public const int SC_ProceedWithSubstrate = 3;
        public const int SC_UpdateSubstrateObject = 4;
        public const int CJ_Start = 1;
        public const int CJ_Pause = 2;
        public const int CJ_Resume = 3;
        public const int CJ_Cancel = 4;
        public const int CJ_Deselect = 5;
        public const int CJ_Stop = 6;
        public const int CJ_Abort = 7;
        public const int CJ_CJHOQ = 8;
        /// <summary>
        /// PRST_ values run from 0 to 9 in order; because PRST_QUEUED is 0, a zeroed state field
        /// reads as queued.
        /// </summary>
        public const int PRST_QUEUED = 0;
        public const int PRST_SETTING_UP = 1;
        public const int PRST_WAITING_FOR_START = 2;
        public const int PRST_PROCESSING = 3;
        public const int PRST_PROCESS_COMPLETE = 4;
        public const int PRST_RESERVED = 5;
        public const int PRST_PAUSING = 6;
        public const int PRST_PAUSED = 7;
        public const int PRST_STOPPING = 8;
        public const int PRST_ABORTING = 9;

        /// <summary>
        /// Like every struct below, its fields sit in declaration order with natural alignment, so
        /// reordering fields or switching one between int and IntPtr changes offsets and size.
        /// err_count sits beside err_list, but nothing here keeps the two in step.
        /// </summary>
        public struct TACCESS_ERR_INFO
        {
            public int caack;
            public int err_count;
            public IntPtr err_list;
        }

        /// <summary>
        /// IntPtr fields such as errtext hold addresses only; a default instance has every pointer
        /// equal to IntPtr.Zero and every int equal to 0.
        /// </summary>
        public struct TACCESS_ERR_PORT
        {
            public int port;
            public int errcode;
            public IntPtr errtext;
        }

        public struct TACCESS_INFO
        {
            public int accessmode;
            public int port_count;
            public IntPtr port_list;
        }

        /// <summary>
        /// In a 64-bit process, alid is at offset 0 and 4 padding bytes align name to 8. alcd sits
        /// at 16 with 7 padding bytes before altx at 24, and ceid_off ends at 68, rounded up to a
        /// size of 72. The same struct takes 36 bytes in a 32-bit process.
        /// </summary>
        public struct TAL_INFO
        {
            /// <summary>
            /// uint and int are the same size, so ids declared uint keep the same layout as int
            /// fields, while values above 2,147,483,647 still read as positive.
            /// </summary>
            public uint alid;
            public IntPtr name;
            public byte alcd;
            public IntPtr altx;
            public int aled;
            public IntPtr ceon_name;
            public uint ceid_on;
            public IntPtr ceoff_name;
            public uint ceid_off;
        }

        /// <summary>
        /// 64-bit layout: on_off at 0, alid at 4, alcd at 8, seven padding bytes, then altx at 16,
        /// for 24 bytes in total. In a 32-bit process altx moves to 12 and the total is 16.
        /// </summary>
        public struct TAL_S5F1_INFO
        {
            public int on_off;
            public uint alid;
            public byte alcd;
            public IntPtr altx;
        }

        public struct TAL_S5F6_LIST
        {
            public int count;
            public IntPtr al_list;
        }

        /// <summary>
        /// A single count precedes two pointers, lotid and substid; the struct carries no separate
        /// count for either.
        /// </summary>
        public struct TCACT_CONTENT
        {
            public int count;
            public IntPtr lotid;
            public IntPtr substid;
        }

        public struct TCACT_ERR_INFO
        {
            public int caack;
            public int err_count;
            public IntPtr err_list;
        }

        /// <summary>
        /// Carries the action both as the caction pointer and as the int action_index; nothing here
        /// keeps them consistent.
        /// </summary>
        public struct TCACT_INFO
        {
            public uint dataid;
            public IntPtr caction;
            public int action_index;
            public IntPtr carspec;
            public int ptn;
            public int cp_count;
            public IntPtr cp_list;
        }

        public struct TCACT_PARA
        {
            public IntPtr cattrid;
            public int attr_index;
            public IntPtr cattrdata;
        }

        public struct TCACT_SLOT_INFO
        {
            public int count;
            public IntPtr slot_list;
        }

        /// <summary>
        /// slot_count and slot_list follow the count-plus-pointer pattern. No code here checks
        /// either, so a value with slot_count 0 can still carry a non-zero slot_list.
        /// </summary>
        public struct TCAR_INFO
        {
            public int capacity;
            public IntPtr usage;
            public IntPtr carid;
            public int map_status;
            public int id_status;
            public int acc_status;
            public IntPtr location;
            public int slot_count;
            public IntPtr slot_list;
        }

        /// <summary>
        /// Besides the rp_count/rp_list pair, next_rp and next_v are plain ints after the pointer.
        /// On 64-bit the offsets are ceid 0, rp_count 4, rp_list 8, next_rp 16 and next_v 20, for
        /// 24 bytes.
        /// </summary>
        public struct TCE_CONTENT
        {
            public uint ceid;
            public int rp_count;
            public IntPtr rp_list;
            public int next_rp;
            public int next_v;
        }

        /// <summary>
        /// One rp_count precedes two pointers, rpname and rpid, so a single count describes both.
        /// </summary>
        public struct TCE_INFO
        {
            public uint ceid;
            public IntPtr name;
            public int ceed;
            public int rp_count;
            public IntPtr rpname;
            public IntPtr rpid;
        }

        public struct TCE_LINK
        {
            public uint ceid;
            public int count;
            public IntPtr rpid_list;
        }

        public struct TCE_LIST
        {
            public int count;
            public IntPtr ce_list;
        }

        public struct TCJ_CMD_ERR_INFO
        {
            public int acka;
            public IntPtr err_info;
        }

        public struct TCJ_CMD_INFO
        {
            public IntPtr ctljobid;
            public int cmd;
            public IntPtr cp_info;
        }

        /// <summary>
        /// objspec_flag and objtype_flag are ints placed before their pointers, and each forces 4
        /// padding bytes on 64-bit, as attr_count does before attr_list. The struct is 56 bytes
        /// there and 28 on 32-bit.
        /// </summary>
        public struct TCJ_INFO
        {
            public int objspec_flag;
            public IntPtr objspec;
            public int objtype_flag;
            public IntPtr objtype;
            public IntPtr objid;
            public int attr_count;
            public IntPtr attr_list;
        }

        public struct TCJ_TEXT_INFO
        {
            public int text_count;
            public IntPtr text_list;
        }

        /// <summary>
        /// Format, size, then an untyped value pointer: the two ints are the only description here
        /// of what cpval addresses. TCMD_PARA, TCTRL_RULE, TPORTG_PARA, TPORT_PARA, TRCMD_PARA,
        /// TRCP_ATTR and TRCP_PARA all share this shape of two ints between two pointers, so their
        /// layouts match field for field.
        /// </summary>
        public struct TCMD_PARA
        {
            public IntPtr cpname;
            public int cpval_fmt;
            public int cpval_size;
            public IntPtr cpval;
        }

        public struct TCTRL_RULE
        {
            public IntPtr name;
            public int fmt;
            public int asize;
            public IntPtr value;
        }

        /// <summary>
        /// Two independent count/list pairs follow prjobid, one for control rules and one for
        /// output rules; each count belongs to the pointer right after it.
        /// </summary>
        public struct TCTRL_SPEC
        {
            public IntPtr prjobid;
            public int ctrl_rule_count;
            public IntPtr ctrl_rule_list;
            public int out_rule_count;
            public IntPtr out_rule_list;
        }

        /// <summary>
        /// ecmin, ecmax and ecdef are three untyped pointers that share the single format and asize
        /// pair above them.
        /// </summary>
        public struct TEC_NAME
        {
            public uint ecid;
            public IntPtr name;
            public int format;
            public int asize;
            public IntPtr ecmin;
            public IntPtr ecmax;
            public IntPtr ecdef;
            public IntPtr units;
        }

        public struct TEC_NAME_LIST
        {
            public int count;
            public IntPtr name_list;
        }

        public struct TERCMD_ERR_INFO
        {
            public int hcack;
            public int err_count;
            public IntPtr cpname_list;
            public IntPtr cepack_list;
        }

        public struct TERCMD_INFO
        {
            public IntPtr objspec;
            public IntPtr rcmd;
            public int cp_count;
            public IntPtr cp_list;
        }

        /// <summary>
        /// Unlike TRCMD_PARA, this struct declares cpval_fmt and cpval_size as IntPtr rather than
        /// int. The field names match, but the layouts are not compatible, and cpx_count sits
        /// before cpx_list.
        /// </summary>
        public struct TERCMD_PARA
        {
            public IntPtr cpname;
            public int cpx_count;
            public IntPtr cpx_list;
            public IntPtr cpval_fmt;
            public IntPtr cpval_size;
            public IntPtr cpval;
        }

        public struct TERR_INFO
        {
            public int errcode;
            public IntPtr errtext;
        }

        /// <summary>
        /// ccode_size and max_ccode_size are two separate ints; no code here keeps the first at or
        /// below the second.
        /// </summary>
        public struct TFPP_CCODE
        {
            public int ccode_fmt;
            public int ccode_size;
            public int max_ccode_size;
            public IntPtr ccode;
            public int ppara_count;
            public IntPtr ppara_list;
        }

        public struct TFPP_INFO
        {
            public int index;
            public int state;
            public IntPtr ppid;
            public IntPtr mdln;
            public IntPtr softrev;
            public int ccode_count;
            public IntPtr ccode_list;
        }

        /// <summary>
        /// Has the same size and maximum-size pair as TFPP_CCODE, here describing ppara.
        /// </summary>
        public struct TFPP_PARA
        {
            public int ppara_fmt;
            public int ppara_size;
            public int max_ppara_size;
            public IntPtr ppara;
        }

        /// <summary>
        /// lmt_count is the only count for both the limit_id and limitack pointers.
        /// </summary>
        public struct TLIMIT_ERR_INFO
        {
            public uint vid;
            public int lvack;
            public int lmt_count;
            public IntPtr limit_id;
            public IntPtr limitack;
        }

        public struct TLIMIT_ERR_LIST
        {
            public int vlaack;
            public int err_count;
            public IntPtr limit_list;
        }

        /// <summary>
        /// limit_id is an int here, while TLIMIT_INFO and TLIMIT_RSP_INFO refer to limit ids
        /// through their limitid_list pointers.
        /// </summary>
        public struct TLIMIT_ID_INFO
        {
            public int limit_id;
            public IntPtr upperdb;
            public IntPtr lowerdb;
        }

        public struct TLIMIT_INFO
        {
            public uint vid;
            public int limit_count;
            public IntPtr limitid_list;
            public int format;
            public int asize;
        }

        public struct TLIMIT_LIST
        {
            public int vid_count;
            public IntPtr limit_list;
        }

        /// <summary>
        /// limit_min and limit_max are untyped pointers described by the format and asize fields
        /// before them.
        /// </summary>
        public struct TLIMIT_RSP_INFO
        {
            public uint vid;
            public IntPtr units;
            public int format;
            public int asize;
            public IntPtr limit_min;
            public IntPtr limit_max;
            public int limit_count;
            public IntPtr limitid_list;
        }

        public struct TLIMIT_RSP_LIST
        {
            public int vid_count;
            public IntPtr limit_list;
        }

        /// <summary>
        /// Source and destination each have their own slot count and slot list; the two counts are
        /// independent and nothing here requires them to be equal.
        /// </summary>
        public struct TMTRL_OUT_SPEC
        {
            public IntPtr src_carid;
            public int src_slot_count;
            public IntPtr src_slotid_list;
            public IntPtr dst_carid;
            public int dst_slot_count;
            public IntPtr dst_slotid_list;
        }

        public struct TMTRL_OUT_STAT
        {
            public int mtrl_status;
            public IntPtr carid;
            public int slot_count;
            public IntPtr slotid_list;
        }

        public struct TOBJ_ATTR_INFO
        {
            public IntPtr attrid;
            public int attrid_index;
            public IntPtr attrdata;
        }

        public struct TOBJ_ERR_INFO
        {
            public int objack;
            public int err_count;
            public IntPtr err_list;
        }

        /// <summary>
        /// Places objspec with an attribute count and list first, followed by the same objack,
        /// err_count, err_list trio that TOBJ_ERR_INFO holds.
        /// </summary>
        public struct TOBJ_S14_ERR_INFO
        {
            public IntPtr objspec;
            public int attr_count;
            public IntPtr attr_list;
            public int objack;
            public int err_count;
            public IntPtr err_list;
        }

        public struct TOUT_RULE
        {
            public int status;
            public int fmt;
            public int asize;
            public IntPtr value;
        }

        public struct TPAUSE_EVENT
        {
            public int ce_count;
            public IntPtr ceid_list;
        }

        public struct TPORTG_INFO
        {
            public IntPtr portgrpaction;
            public IntPtr portgrpname;
            public int pn_count;
            public IntPtr pn_list;
        }

        public struct TPORTG_PARA
        {
            public IntPtr paramname;
            public int pval_fmt;
            public int pval_size;
            public IntPtr paramval;
        }

        public struct TPORT_INFO
        {
            public IntPtr portaction;
            public int ptn;
            public int pn_count;
            public IntPtr pn_list;
        }

        public struct TPORT_PARA
        {
            public IntPtr paramname;
            public int pval_fmt;
            public int pval_size;
            public IntPtr paramval;
        }

        public struct TPPID_LIST
        {
            public int count;
            public IntPtr ppid_list;
        }

        public struct TPPINQ_INFO
        {
            public IntPtr ppid;
            public int length;
        }

        public struct TPP_INFO
        {
            public IntPtr ppid;
            public IntPtr ppbody;
        }

        public struct TPP_PVS_INFO
        {
            public int ackc7a;
            public int seqnum;
            public IntPtr errw7;
        }

        public struct TPP_PVS_LIST
        {
            public IntPtr ppid;
            public int err_count;
            public IntPtr err_list;
        }

        public struct TPRJ_CMD_ERR_INFO
        {
            public IntPtr prjobid;
            public int acka;
            public int err_count;
            public IntPtr err_list;
        }

        public struct TPRJ_CMD_INFO
        {
            public IntPtr prjobid;
            public IntPtr cmd;
            public int cmd_index;
            public int cp_count;
            public IntPtr cp_list;
        }

        public struct TPRJ_DEQ_ERR_INFO
        {
            public int prj_count;
            public IntPtr prj_list;
            public int acka;
            public int err_count;
            public IntPtr err_list;
        }

        public struct TPRJ_DEQ_INFO
        {
            public int prj_count;
            public IntPtr prj_list;
        }

        public struct TPRJ_ERR_INFO
        {
            public int prj_count;
            public IntPtr prj_list;
            public int acka;
            public int err_count;
            public IntPtr err_list;
        }

        /// <summary>
        /// Three count/pointer pairs (car, mid and pause ceid) alternate with single ints, and
        /// ceid_count is the count for pause_ceid_list. On 64-bit the fields take 72 bytes,
        /// including 4 padding bytes before mid_list and 4 before rcp_info.
        /// </summary>
        public struct TPRJ_INFO
        {
            public IntPtr prjobid;
            public int mf;
            public int car_count;
            public IntPtr car_list;
            public int mid_count;
            public IntPtr mid_list;
            public int prrecipemethod;
            public IntPtr rcp_info;
            public int prprocessstart;
            public int ceid_count;
            public IntPtr pause_ceid_list;
        }

        public struct TPRJ_LIST
        {
            public int prj_count;
            public IntPtr prj_list;
        }

        /// <summary>
        /// On 64-bit, prjobid sits at 0 and state at 8, padded to 16 bytes; on 32-bit the struct is
        /// 8 bytes.
        /// </summary>
        public struct TPRJ_STATE
        {
            public IntPtr prjobid;
            public int state;
        }

        /// <summary>
        /// prj_count is the single count for both prj_list and state_list.
        /// </summary>
        public struct TPRJ_STATE_LIST
        {
            public int prj_count;
            public IntPtr prj_list;
            public IntPtr state_list;
        }

        public struct TPRJ_STATE_TAB
        {
            public int count;
            public IntPtr prj_state_list;
        }

        /// <summary>
        /// err_count is the only count for two pointers. TRCMD_HERR_INFO and TERCMD_ERR_INFO have
        /// the same int, int, IntPtr, IntPtr shape with differently named lists, so all three share
        /// one layout.
        /// </summary>
        public struct TRCMD_ERR_INFO
        {
            public int hcack;
            public int err_count;
            public IntPtr err_list;
            public IntPtr cpack_list;
        }

        public struct TRCMD_HERR_INFO
        {
            public int hcack;
            public int err_count;
            public IntPtr cpname_list;
            public IntPtr cpack_list;
        }

        public struct TRCMD_INFO
        {
            public IntPtr rcmd;
            public int cp_count;
            public IntPtr cp_list;
        }

        public struct TRCMD_PARA
        {
            public IntPtr cpname;
            public int cpval_fmt;
            public int cpval_size;
            public IntPtr cpval;
        }

        public struct TRCP_ACT_INFO
        {
            public IntPtr rmnsspec;
            public int rmnscmd;
        }

        public struct TRCP_ATTR
        {
            public IntPtr attrid;
            public int format;
            public int asize;
            public IntPtr attrdata;
        }

        public struct TRCP_ERR_INFO
        {
            public int rmack;
            public int err_count;
            public IntPtr err_list;
        }

        public struct TRCP_INFO
        {
            public IntPtr rcpspec;
            public int para_count;
            public IntPtr para_list;
            public IntPtr rcpbody;
        }

        public struct TRCP_PARA
        {
            public IntPtr rcpparnm;
            public int par_fmt;
            public int par_size;
            public IntPtr rcpparval;
        }

        public struct TRCP_RENAME_INFO
        {
            public IntPtr rmnsspec;
            public IntPtr rmnewns;
        }

        public struct TRCP_RETRIEVE_INFO
        {
            public IntPtr rcpspec;
            public int seccode;
        }

        public struct TRCP_S15F10_INFO
        {
            public int rcpstat;
            public IntPtr rcpver;
            public int rmack;
            public int err_count;
            public IntPtr err_list;
        }

        /// <summary>
        /// Holds three counts, q_count, r_count and m_count. Only m_count sits directly before a
        /// list pointer (secnm_list), and q_count and r_count have no pointer beside them.
        /// </summary>
        public struct TRCP_S15F18_INFO
        {
            public int q_count;
            public int r_count;
            public IntPtr m_secnm;
            public IntPtr rcpbody;
            public int m_count;
            public IntPtr secnm_list;
            public int rmack;
            public int err_count;
            public IntPtr err_list;
        }

        public struct TRCP_S15F8_INFO
        {
            public int rmspace;
            public int rmack;
            public int err_count;
            public IntPtr err_list;
        }

        public struct TRCP_SECNM
        {
            public IntPtr rcpsecnm;
            public int attr_count;
            public IntPtr attr_list;
        }

        public struct TRP_CONTENT
        {
            public uint rpid;
            public int v_count;
            public IntPtr v_list;
        }

        public struct TRP_LINK
        {
            public uint rpid;
            public int count;
            public IntPtr vid_list;
        }

        public struct TRP_LIST
        {
            public int count;
            public IntPtr rp_list;
        }

        /// <summary>
        /// TS6F11_CE_INFO, TS6F11_RP_INFO and TS6F11_V_INFO repeat an id, a count and a list
        /// pointer at three levels. The last of them carries format, asize, value and link in place
        /// of a list.
        /// </summary>
        public struct TS6F11_CE_INFO
        {
            public uint ceid;
            public int rp_count;
            public IntPtr rp_list;
        }

        public struct TS6F11_RP_INFO
        {
            public uint rpid;
            public int v_count;
            public IntPtr v_list;
        }

        /// <summary>
        /// 64-bit layout: vid at 0, format at 4, asize at 8, 4 padding bytes, value at 16 and link
        /// at 24, for 32 bytes in total; on 32-bit it is 20 bytes.
        /// </summary>
        public struct TS6F11_V_INFO
        {
            public uint vid;
            public int format;
            public int asize;
            public IntPtr value;
            public IntPtr link;
        }

        public struct TS7F23_INFO
        {
            public IntPtr ppid;
            public IntPtr mdln;
            public IntPtr softrev;
            public int ccode_count;
            public IntPtr ccode_list;
        }

        /// <summary>
        /// Two ints followed by three pointers give 32 bytes on 64-bit, with no padding because the
        /// ints fill the first 8 bytes; on 32-bit the struct is 20 bytes.
        /// </summary>
        public struct TSLOT_INFO
        {
            public int status;
            public int slotid;
            public IntPtr mid;
            public IntPtr substid;
            public IntPtr substloc;
        }

        public struct TSPOOL_ERR_INFO
        {
            public int rsack;
            public int err_count;
            public IntPtr stre_list;
        }

        public struct TSPOOL_INFO
        {
            public int s_count;
            public IntPtr stre_list;
        }

        /// <summary>
        /// f_count covers both func_list and func_err.
        /// </summary>
        public struct TSTRE_ERR_INFO
        {
            public int strack;
            public int stream;
            public int f_count;
            public IntPtr func_list;
            public IntPtr func_err;
        }

        public struct TSTRE_INFO
        {
            public int stream;
            public int f_count;
            public IntPtr func_list;
        }

        /// <summary>
        /// 64-bit layout: state at 0 and 4 padding bytes, eight pointers from 8 to 72, seven ints
        /// from 72 to 100, 4 more padding bytes, then hist at 104, for 112 bytes. On 32-bit the
        /// same fields take 68 bytes with no padding.
        /// </summary>
        public struct TSUBST_INFO
        {
            public int state;
            public IntPtr substid;
            public IntPtr acquiredID;
            public IntPtr lotID;
            public IntPtr subst_locID;
            public IntPtr subst_source;
            public IntPtr subst_destination;
            public IntPtr batch_locID;
            public IntPtr subst_pos_in_batch;
            public int substIDstatus;
            public int material_status;
            public int subst_proc_state;
            public int subst_state;
            public int subst_loc_state;
            public int subst_usage;
            public int subst_type;
            public IntPtr hist;
        }

        /// <summary>
        /// hist_count is followed by three pointers, subst_locID, TimeIn and TimeOut, all described
        /// by that one count.
        /// </summary>
        public struct TSUBST_LOC_HIST
        {
            public int hist_count;
            public IntPtr subst_locID;
            public IntPtr TimeIn;
            public IntPtr TimeOut;
        }

        public struct TSV_NAME
        {
            public uint svid;
            public IntPtr name;
            public IntPtr units;
        }

        public struct TSV_NAME_LIST
        {
            public int count;
            public IntPtr name_list;
        }

        public struct TTERMTEXT_INFO
        {
            public int tid;
            public int text_count;
            public IntPtr text_list;
        }

        public struct TTRACE_DATA
        {
            public IntPtr trid;
            public int format;
            public int asize;
            public int smpln;
            public IntPtr stime;
            public int count;
            public IntPtr sv_list;
        }

        /// <summary>
        /// The value has format, asize and max_asize. totsmp and repgsz each carry their own format
        /// and size ints (tot_fmt/tot_asize and gsz_fmt/gsz_asize), and svid_count applies to
        /// svid_list.
        /// </summary>
        public struct TTRACE_INFO
        {
            public IntPtr name;
            public IntPtr trid;
            public int format;
            public int asize;
            public int max_asize;
            public IntPtr dsper;
            public int dsper_time;
            public int totsmp;
            public int tot_fmt;
            public int tot_asize;
            public int repgsz;
            public int gsz_fmt;
            public int gsz_asize;
            public int svid_count;
            public IntPtr svid_list;
        }

        public struct TTRACE_SV
        {
            public int format;
            public int asize;
            public IntPtr sv;
        }

        /// <summary>
        /// count and max_count are separate ints ahead of list; nothing here relates them or checks
        /// count against max_count.
        /// </summary>
        public struct TVID_LIST
        {
            public int count;
            public int max_count;
            public IntPtr list;
        }

        /// <summary>
        /// Unlike TV_VALUE, value is a pointer with no format or size fields beside it; limitid and
        /// dir are plain ints.
        /// </summary>
        public struct TVLIMIT_EVENT_INFO
        {
            public uint vid;
            public IntPtr value;
            public int limitid;
            public int dir;
        }

        public struct TVOID_LIST
        {
            public int count;
            public IntPtr void_list;
        }

        /// <summary>
        /// TV_CONTENT and TV_VALUE have the same layout (uint, int, int, IntPtr) and differ only in
        /// the last field's name. Both are 24 bytes on 64-bit, with 4 padding bytes after asize,
        /// and 16 bytes on 32-bit.
        /// </summary>
        public struct TV_CONTENT
        {
            public uint vid;
            public int format;
            public int asize;
            public IntPtr dptr;
        }

        public struct TV_VALUE
        {
            public uint vid;
            public int format;
            public int asize;
            public IntPtr value;
        }

        /// <summary>
        /// count is the single count for vv_list.
        /// </summary>
        public struct TV_VALUE_LIST
        {
            public int count;
            public IntPtr vv_list;
        }
    }
}
