/*
 * Builds and releases unmanaged message structures for terminal text, control jobs, process jobs
 * and recipes, whose strings, lists and nested structures sit in blocks reached through IntPtr
 * fields. An Init copies the strings and zeroes the counts and lists. Most Puts grow a list by
 * allocating a larger block, copying the old entries over and freeing the old block; the
 * control-job attribute Puts instead write into slots sized at Init. Each Free releases the
 * members of a nested structure before the block that holds it, descending the same nesting the
 * Puts built. The private S10S16 class holds the growth, move, value-formatting and per-element
 * release helpers that the public members share.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
    // DshInit/DshPut/DshFree members of the S10, S14, S15 and S16 structures.
    // Init with a count: for TCJ_INFO the count is the number of attribute slots, Put writes slot
    // `index`; elsewhere the count is only the number the caller will put and each Put appends.
    // A Put of a structure moves it: the target takes over its blocks and the caller's copy is
    // zeroed, so freeing the caller's copy afterwards frees nothing twice.
    // TCJ_INFO attrdata by attrid_index (EN_*): ObjID, DataCollectionPlan: a string;
    // CarrierInputSpec, CurrentPRJob: a TCJ_TEXT_INFO; MtrlOutByStatus: a TVOID_LIST of
    // TMTRL_OUT_STAT; MtrlOutSpec: a TVOID_LIST of TMTRL_OUT_SPEC; PauseEvent: a TPAUSE_EVENT;
    // ProcessingCtrlSpec: a TVOID_LIST of TCTRL_SPEC; PRJobStatusList: a TPRJ_STATE_LIST;
    // ProcessingOrderMgmt, StartMethod (0/1), State: the integer itself, not a block.
    public partial class LIB
    {
        //----- S10F5 ---------------------------------------------------------

        public static void DshInitTTERMTEXT_INFO(ref TTERMTEXT_INFO info, int tid, int count)
        {
            info.tid = tid;
            info.text_count = 0;
            info.text_list = IntPtr.Zero;
        }

        public static void DshPutTTERMTEXT_INFO(ref TTERMTEXT_INFO info, string text)
        {
            // The postfix increment passes the old count as the insert position and bumps the
            // field before AddPtr returns; with two texts already put, AddPtr gets 2, builds a
            // three-pointer block and places the new copy at index 2.
            info.text_list = S10S16.AddPtr(info.text_list, info.text_count++, DshCopyStr(text));
        }

        //----- S14F9, S14F11: control job --------------------------------------

        public static void DshInitTCJ_INFO(ref TCJ_INFO info, string objid, string objspec, string objtype, int count)
        {
            // A flag is 0 for null or empty input and 1 otherwise, but DshCopyStr is called either
            // way, and Free releases objspec and objtype whatever their flags say.
            info.objspec_flag = string.IsNullOrEmpty(objspec) ? 0 : 1;
            info.objspec = DshCopyStr(objspec);
            info.objtype_flag = string.IsNullOrEmpty(objtype) ? 0 : 1;
            info.objtype = DshCopyStr(objtype);
            info.objid = DshCopyStr(objid);
            info.attr_count = count;
            // Unlike the other Inits, this one sizes the list to count slots up front, because the
            // TCJ attribute Puts write into slot index instead of appending; attr_count is fixed
            // here rather than grown by the Puts.
            info.attr_list = DshNewList(count);
        }

        public static void DshPutTCJ_ATTR_INFO(ref TCJ_INFO info, int index, string data)
        {
            S10S16.PutAttr(ref info, index, DshCopyStr(data));
        }

        public static void DshPutTCJ_ATTR_INFO(ref TCJ_INFO info, int index, int data)
        {
            // The integer rides in the pointer field itself. FreeAttr skips the release only for
            // ProcessingOrderMgmt, StartMethod and State, so this overload and the bool one belong
            // to those indexes; at any other index the number would be handed to DshFreePtr as an
            // address.
            S10S16.PutAttr(ref info, index, (IntPtr)data);
        }

        public static void DshPutTCJ_ATTR_INFO(ref TCJ_INFO info, int index, bool data)
        {
            // True is stored as the value 1 and false as 0, the same encoding the int overload
            // gives for StartMethod.
            S10S16.PutAttr(ref info, index, (IntPtr)(data ? 1 : 0));
        }

        public static void DshPutTCJ_ATTR_INFO(ref TCJ_INFO info, int index, ref TCJ_TEXT_INFO data)
        {
            // For CarrierInputSpec and CurrentPRJob, FreeAttr later reads this block back and
            // releases the text list through DshFreeTCJ_TEXT_INFO, then frees the block.
            S10S16.PutAttr(ref info, index, S10S16.Move(ref data));
        }

        public static void DshPutTCJ_ATTR_INFO(ref TCJ_INFO info, int index, ref TVOID_LIST data)
        {
            // A TVOID_LIST records no element type, so the index chosen here decides how FreeAttr
            // releases it: MtrlOutByStatus, MtrlOutSpec and ProcessingCtrlSpec each use a
            // different list Free, and the list must have been filled with the Put of the matching
            // suffix.
            S10S16.PutAttr(ref info, index, S10S16.Move(ref data));
        }

        public static void DshPutTCJ_ATTR_INFO(ref TCJ_INFO info, int index, ref TPAUSE_EVENT data)
        {
            S10S16.PutAttr(ref info, index, S10S16.Move(ref data));
        }

        public static void DshPutTCJ_ATTR_INFO(ref TCJ_INFO info, int index, ref TPRJ_STATE_LIST data)
        {
            S10S16.PutAttr(ref info, index, S10S16.Move(ref data));
        }

        public static void DshFreeTCJ_INFO(ref TCJ_INFO info)
        {
            DshFreePtr(ref info.objspec);
            DshFreePtr(ref info.objtype);
            DshFreePtr(ref info.objid);
            info.objspec_flag = 0;
            info.objtype_flag = 0;
            // FreeAttr is the per-element release given to DshFreeList; it frees each attribute's
            // name and then, according to its index, the data it holds.
            DshFreeList<TOBJ_ATTR_INFO>(ref info.attr_count, ref info.attr_list, S10S16.FreeAttr);
        }

        public static void DshInitTCJ_TEXT_INFO(ref TCJ_TEXT_INFO info, int count)
        {
            info.text_count = 0;
            info.text_list = IntPtr.Zero;
        }

        public static void DshPutTCJ_TEXT_INFO(ref TCJ_TEXT_INFO info, string text)
        {
            info.text_list = S10S16.AddPtr(info.text_list, info.text_count++, DshCopyStr(text));
        }

        public static void DshFreeTCJ_TEXT_INFO(ref TCJ_TEXT_INFO info)
        {
            S10S16.FreeStrs(ref info.text_count, ref info.text_list);
        }

        public static void DshInitTMTRL_OUT_STAT(ref TMTRL_OUT_STAT info, int status, string carid, int count)
        {
            info.mtrl_status = status;
            info.carid = DshCopyStr(carid);
            info.slot_count = 0;
            info.slotid_list = IntPtr.Zero;
        }

        public static void DshPutTMTRL_OUT_STAT(ref TMTRL_OUT_STAT info, int slotid)
        {
            // Slot ids form a packed array of 4-byte ints, so each Put copies the whole array: the
            // fourth Put allocates 16 bytes, copies 12 and frees the old 12-byte block.
            info.slotid_list = S10S16.AddInt(info.slotid_list, info.slot_count++, slotid);
        }

        /// <summary>
        /// The source and destination lists grow independently through their own Puts; src_count
        /// and dst_count are not stored.
        /// </summary>
        public static void DshInitTMTRL_OUT_SPEC(ref TMTRL_OUT_SPEC info, string src_carid, int src_count, string dst_carid, int dst_count)
        {
            info.src_carid = DshCopyStr(src_carid);
            info.src_slot_count = 0;
            info.src_slotid_list = IntPtr.Zero;
            info.dst_carid = DshCopyStr(dst_carid);
            info.dst_slot_count = 0;
            info.dst_slotid_list = IntPtr.Zero;
        }

        public static void DshPutTMTRL_OUT_SPECSrc(ref TMTRL_OUT_SPEC info, int slotid)
        {
            info.src_slotid_list = S10S16.AddInt(info.src_slotid_list, info.src_slot_count++, slotid);
        }

        public static void DshPutTMTRL_OUT_SPECDst(ref TMTRL_OUT_SPEC info, int slotid)
        {
            info.dst_slotid_list = S10S16.AddInt(info.dst_slotid_list, info.dst_slot_count++, slotid);
        }

        public static void DshInitTCTRL_SPEC(ref TCTRL_SPEC info, string prjobid, int ctrl_rule_count, int out_rule_count)
        {
            info.prjobid = DshCopyStr(prjobid);
            info.ctrl_rule_count = 0;
            info.ctrl_rule_list = IntPtr.Zero;
            info.out_rule_count = 0;
            info.out_rule_list = IntPtr.Zero;
        }

        /// <summary>
        /// The value is formatted by S10S16.Value into a block of asize items of fmt. The rule's
        /// name and value blocks then belong to ctrl_rule_list, and FreeCtrlSpec releases both.
        /// </summary>
        public static void DshPutTCTRL_RULE(ref TCTRL_SPEC info, string name, int fmt, int asize, string value)
        {
            TCTRL_RULE rule = new TCTRL_RULE();
            rule.name = DshCopyStr(name);
            rule.fmt = fmt;
            rule.asize = asize;
            rule.value = S10S16.Value(fmt, asize, value);
            DshAddListItem(ref info.ctrl_rule_count, ref info.ctrl_rule_list, rule);
        }

        /// <summary>
        /// Out rules carry an integer status instead of a name, so only their value block is
        /// allocated and FreeCtrlSpec frees only that.
        /// </summary>
        public static void DshPutTOUT_RULE(ref TCTRL_SPEC info, int status, int fmt, int asize, string value)
        {
            TOUT_RULE rule = new TOUT_RULE();
            rule.status = status;
            rule.fmt = fmt;
            rule.asize = asize;
            rule.value = S10S16.Value(fmt, asize, value);
            DshAddListItem(ref info.out_rule_count, ref info.out_rule_list, rule);
        }

        public static void DshInitTPAUSE_EVENT(ref TPAUSE_EVENT info, int count)
        {
            info.ce_count = 0;
            info.ceid_list = IntPtr.Zero;
        }

        public static void DshPutTPAUSE_EVENT(ref TPAUSE_EVENT info, int ceid)
        {
            info.ceid_list = S10S16.AddInt(info.ceid_list, info.ce_count++, ceid);
        }

        public static void DshFreeTPAUSE_EVENT(ref TPAUSE_EVENT info)
        {
            DshFreePtr(ref info.ceid_list);
            // Resetting ce_count along with the list keeps the pair consistent, so a later Put
            // starts a new one-element array instead of copying entries out of the released block.
            info.ce_count = 0;
        }

        /// TVOID_LIST: void_list holds count elements of the type the Put/Free suffix names
        public static void DshInitTVOID_LIST(ref TVOID_LIST list, int count)
        {
            list.count = 0;
            list.void_list = IntPtr.Zero;
        }

        public static void DshPutTVOID_LIST_TCTRL_SPEC(ref TVOID_LIST list, ref TCTRL_SPEC item)
        {
            DshAddListItem(ref list.count, ref list.void_list, item);
            item = new TCTRL_SPEC();
        }

        public static void DshPutTVOID_LIST_TMTRL_OUT_SPEC(ref TVOID_LIST list, ref TMTRL_OUT_SPEC item)
        {
            DshAddListItem(ref list.count, ref list.void_list, item);
            item = new TMTRL_OUT_SPEC();
        }

        public static void DshPutTVOID_LIST_TMTRL_OUT_STAT(ref TVOID_LIST list, ref TMTRL_OUT_STAT item)
        {
            DshAddListItem(ref list.count, ref list.void_list, item);
            item = new TMTRL_OUT_STAT();
        }

        /// <summary>
        /// The element layout is known only from the type argument given to DshFreeList, so each
        /// list must be freed with the Free whose suffix matches the Put that filled it.
        /// </summary>
        public static void DshFreeTVOID_LIST_TCTRL_SPEC(ref TVOID_LIST list)
        {
            DshFreeList<TCTRL_SPEC>(ref list.count, ref list.void_list, S10S16.FreeCtrlSpec);
        }

        public static void DshFreeTVOID_LIST_TMTRL_OUT_SPEC(ref TVOID_LIST list)
        {
            DshFreeList<TMTRL_OUT_SPEC>(ref list.count, ref list.void_list, S10S16.FreeOutSpec);
        }

        public static void DshFreeTVOID_LIST_TMTRL_OUT_STAT(ref TVOID_LIST list)
        {
            DshFreeList<TMTRL_OUT_STAT>(ref list.count, ref list.void_list, S10S16.FreeOutStat);
        }

        /// prj_list: prj_count strings; state_list: prj_count ints
        public static void DshInitTPRJ_STATE_LIST(ref TPRJ_STATE_LIST info, int count)
        {
            info.prj_count = 0;
            info.prj_list = IntPtr.Zero;
            info.state_list = IntPtr.Zero;
        }

        public static void DshPutTPRJ_STATE_LIST(ref TPRJ_STATE_LIST info, string prjobid, int state)
        {
            // Both arrays grow at the same position prj_count, and the count is bumped once
            // afterwards, so prj_list[i] and state_list[i] describe the same job; a postfix
            // increment in the first call would put each state one slot past its id.
            info.prj_list = S10S16.AddPtr(info.prj_list, info.prj_count, DshCopyStr(prjobid));
            info.state_list = S10S16.AddInt(info.state_list, info.prj_count, state);
            info.prj_count++;
        }

        public static void DshFreeTPRJ_STATE_LIST(ref TPRJ_STATE_LIST info)
        {
            S10S16.FreeStrs(ref info.prj_count, ref info.prj_list);
            // state_list holds plain ints and is freed as one block; FreeStrs has already zeroed
            // prj_count, which counts both arrays.
            DshFreePtr(ref info.state_list);
        }

        public static void DshFreeTOBJ_ERR_INFO(ref TOBJ_ERR_INFO info)
        {
            S10S16.FreeErrs(ref info.err_count, ref info.err_list);
        }

        //----- S16F27: control job command -------------------------------------

        public static void DshInitTCJ_CMD_INFO(ref TCJ_CMD_INFO info, string ctljobid, int cmd)
        {
            info.ctljobid = DshCopyStr(ctljobid);
            info.cmd = cmd;
            info.cp_info = IntPtr.Zero;
        }

        /// cp_info: one TCMD_PARA
        public static void DshPutTCJ_CMD_INFO(ref TCJ_CMD_INFO info, string cpname, int fmt, int size, string value)
        {
            TCMD_PARA para = new TCMD_PARA();
            para.cpname = DshCopyStr(cpname);
            para.cpval_fmt = fmt;
            para.cpval_size = size;
            para.cpval = S10S16.Value(fmt, size, value);
            info.cp_info = S10S16.Move(ref para);
        }

        public static void DshFreeTCJ_CMD_INFO(ref TCJ_CMD_INFO info)
        {
            DshFreePtr(ref info.ctljobid);
            if (info.cp_info != IntPtr.Zero)
            {
                // The parameter is copied out of its block so that its name and value blocks can
                // be freed first; the block itself is released last.
                TCMD_PARA para = (TCMD_PARA)Marshal.PtrToStructure(info.cp_info, typeof(TCMD_PARA));
                DshFreePtr(ref para.cpname);
                DshFreePtr(ref para.cpval);
            }
            DshFreePtr(ref info.cp_info);
        }

        /// err_info: one TERR_INFO when count > 0, else zero
        public static void DshInitTCJ_CMD_ERR_INFO(ref TCJ_CMD_ERR_INFO info, int acka, int count, int errcode, string errtext)
        {
            info.acka = acka;
            info.err_info = IntPtr.Zero;
            // Only the sign of count matters: a positive value builds exactly one error from
            // errcode and errtext, while zero or a negative value leaves err_info zero and ignores
            // both.
            if (count > 0)
            {
                TERR_INFO err = new TERR_INFO();
                err.errcode = errcode;
                err.errtext = DshCopyStr(errtext);
                info.err_info = S10S16.Move(ref err);
            }
        }

        public static void DshFreeTCJ_CMD_ERR_INFO(ref TCJ_CMD_ERR_INFO info)
        {
            // err_info is zero when Init got no error, and this test keeps the code from reading a
            // structure at address zero.
            if (info.err_info != IntPtr.Zero)
            {
                TERR_INFO err = (TERR_INFO)Marshal.PtrToStructure(info.err_info, typeof(TERR_INFO));
                DshFreePtr(ref err.errtext);
            }
            DshFreePtr(ref info.err_info);
        }

        //----- S16F5: process job command --------------------------------------

        /// cp_list: TRCP_PARA elements
        public static void DshInitTPRJ_CMD_INFO(ref TPRJ_CMD_INFO info, string prjobid, string cmd, int count)
        {
            info.prjobid = DshCopyStr(prjobid);
            info.cmd = DshCopyStr(cmd);
            info.cmd_index = 0;
            info.cp_count = 0;
            info.cp_list = IntPtr.Zero;
        }

        public static void DshPutTPRJ_CMD_INFO(ref TPRJ_CMD_INFO info, string cpname, int fmt, int size, string value)
        {
            // S10S16.Para builds a TRCP_PARA with its own name and value blocks, and
            // DshFreeTPRJ_CMD_INFO releases both per element through FreePara.
            DshAddListItem(ref info.cp_count, ref info.cp_list, S10S16.Para(cpname, fmt, size, value));
        }

        public static void DshFreeTPRJ_CMD_INFO(ref TPRJ_CMD_INFO info)
        {
            DshFreePtr(ref info.prjobid);
            DshFreePtr(ref info.cmd);
            DshFreeList<TRCP_PARA>(ref info.cp_count, ref info.cp_list, S10S16.FreePara);
        }

        /// prjobid: a string the caller holds (copied)
        public static void DshInitTPRJ_CMD_ERR_INFO(ref TPRJ_CMD_ERR_INFO info, IntPtr prjobid, int acka, int count)
        {
            // PtrToStringAnsi reads the caller's ANSI text up to its NUL and DshCopyStr makes a
            // separate block, so the caller keeps its own pointer; a zero pointer gives null.
            info.prjobid = DshCopyStr(Marshal.PtrToStringAnsi(prjobid));
            info.acka = acka;
            info.err_count = 0;
            info.err_list = IntPtr.Zero;
        }

        public static void DshPutTPRJ_CMD_ERR_INFO(ref TPRJ_CMD_ERR_INFO info, int errcode, string errtext)
        {
            S10S16.AddErr(ref info.err_count, ref info.err_list, errcode, errtext);
        }

        public static void DshFreeTPRJ_CMD_ERR_INFO(ref TPRJ_CMD_ERR_INFO info)
        {
            DshFreePtr(ref info.prjobid);
            S10S16.FreeErrs(ref info.err_count, ref info.err_list);
        }

        //----- S16F11, S16F15: process job -------------------------------------

        public static void DshInitTPRJ_INFO(ref TPRJ_INFO info, string prjobid, int mf, int car_count, int prrecipemethod, int prprocessstart, int ceid_count)
        {
            // The counts passed in are not stored: car_list, mid_list and pause_ceid_list start
            // empty, and rcp_info stays zero until DshPutPrjRcpInfo.
            info.prjobid = DshCopyStr(prjobid);
            info.mf = mf;
            info.car_count = 0;
            info.car_list = IntPtr.Zero;
            info.mid_count = 0;
            info.mid_list = IntPtr.Zero;
            info.prrecipemethod = prrecipemethod;
            info.rcp_info = IntPtr.Zero;
            info.prprocessstart = prprocessstart;
            info.ceid_count = 0;
            info.pause_ceid_list = IntPtr.Zero;
        }

        /// rcp_info: one TRCP_INFO (moved from rcpinfo)
        public static void DshPutPrjRcpInfo(ref TPRJ_INFO info, ref TRCP_INFO rcpinfo)
        {
            info.rcp_info = S10S16.Move(ref rcpinfo);
        }

        public static void DshPutPrjCarInfo(ref TPRJ_INFO info, ref TCAR_INFO carinfo)
        {
            DshAddListItem(ref info.car_count, ref info.car_list, carinfo);
            carinfo = new TCAR_INFO();
        }

        public static void DshPutPrjPauseCeid(ref TPRJ_INFO info, int ceid)
        {
            // Pause event ids form a packed int array; the postfix hands AddInt the old count as
            // the write position.
            info.pause_ceid_list = S10S16.AddInt(info.pause_ceid_list, info.ceid_count++, ceid);
        }

        /// mid_list: mid_count strings
        public static void DshFreeTPRJ_INFO(ref TPRJ_INFO info)
        {
            DshFreePtr(ref info.prjobid);
            // Each car is released by DshFreeTCAR_INFO, which also frees that car's slots, so
            // freeing a job frees its cars, their slots and all their strings.
            DshFreeList<TCAR_INFO>(ref info.car_count, ref info.car_list, DshFreeTCAR_INFO);
            S10S16.FreeStrs(ref info.mid_count, ref info.mid_list);
            // The recipe block is read back into a TRCP_INFO so that its spec, body and parameter
            // list are freed before the block that held them.
            if (info.rcp_info != IntPtr.Zero)
            {
                TRCP_INFO rcp = (TRCP_INFO)Marshal.PtrToStructure(info.rcp_info, typeof(TRCP_INFO));
                DshFreeTRCP_INFO(ref rcp);
            }
            DshFreePtr(ref info.rcp_info);
            DshFreePtr(ref info.pause_ceid_list);
            // pause_ceid_list holds ints, so only its block is freed and the count is reset.
            info.ceid_count = 0;
        }

        public static void DshInitTPRJ_LIST(ref TPRJ_LIST info, int count)
        {
            info.prj_count = 0;
            info.prj_list = IntPtr.Zero;
        }

        public static void DshPutTPRJ_LIST(ref TPRJ_LIST info, ref TPRJ_INFO prjinfo)
        {
            DshAddListItem(ref info.prj_count, ref info.prj_list, prjinfo);
            prjinfo = new TPRJ_INFO();
        }

        public static void DshFreeTPRJ_LIST(ref TPRJ_LIST info)
        {
            DshFreeList<TPRJ_INFO>(ref info.prj_count, ref info.prj_list, DshFreeTPRJ_INFO);
        }

        /// capacity is set to the slot count
        public static void DshInitTCAR_INFO(ref TCAR_INFO info, string carid, string usage, int map_status, int id_status, int acc_status, string location, int slot_count)
        {
            // capacity keeps the slot count given here, while slot_count starts at 0 and grows
            // with each DshPutTCAR_SLOT_INFO; passing 25 and putting 3 slots leaves capacity 25
            // and slot_count 3.
            info.capacity = slot_count;
            info.usage = DshCopyStr(usage);
            info.carid = DshCopyStr(carid);
            info.map_status = map_status;
            info.id_status = id_status;
            info.acc_status = acc_status;
            info.location = DshCopyStr(location);
            info.slot_count = 0;
            info.slot_list = IntPtr.Zero;
        }

        public static void DshPutTCAR_SLOT_INFO(ref TCAR_INFO info, ref TSLOT_INFO slotinfo)
        {
            DshAddListItem(ref info.slot_count, ref info.slot_list, slotinfo);
            slotinfo = new TSLOT_INFO();
        }

        public static void DshFreeTCAR_INFO(ref TCAR_INFO info)
        {
            DshFreePtr(ref info.usage);
            DshFreePtr(ref info.carid);
            DshFreePtr(ref info.location);
            DshFreeList<TSLOT_INFO>(ref info.slot_count, ref info.slot_list, DshFreeTSLOT_INFO);
        }

        public static void DshInitTCAR_SLOT_INFO(ref TSLOT_INFO info, int slotid, string mid, string substid, string substloc)
        {
            // status starts at 0, and no parameter of this Init sets it.
            info.status = 0;
            info.slotid = slotid;
            info.mid = DshCopyStr(mid);
            info.substid = DshCopyStr(substid);
            info.substloc = DshCopyStr(substloc);
        }

        public static void DshFreeTSLOT_INFO(ref TSLOT_INFO info)
        {
            DshFreePtr(ref info.mid);
            DshFreePtr(ref info.substid);
            DshFreePtr(ref info.substloc);
        }

        //----- S16F11..S16F18: process job errors, dequeue -------------------------

        /// prj_list: prj_count strings
        public static void DshInitTPRJ_DEQ_INFO(ref TPRJ_DEQ_INFO info, int count)
        {
            info.prj_count = 0;
            info.prj_list = IntPtr.Zero;
        }

        public static void DshPutTPRJ_DEQ_INFO(ref TPRJ_DEQ_INFO info, string prjobid)
        {
            info.prj_list = S10S16.AddPtr(info.prj_list, info.prj_count++, DshCopyStr(prjobid));
        }

        /// prj_list: prj_count strings; err_list: TERR_INFO elements
        public static void DshInitTPRJ_ERR_INFO(ref TPRJ_ERR_INFO info, int prj_count, int acka, int err_count)
        {
            // prj_count and err_count are not stored; both lists start empty and grow
            // independently through DshPutTPRJ_ERR_PRJID and DshPutTPRJ_ERR_INFO.
            info.prj_count = 0;
            info.prj_list = IntPtr.Zero;
            info.acka = acka;
            info.err_count = 0;
            info.err_list = IntPtr.Zero;
        }

        public static void DshPutTPRJ_ERR_INFO(ref TPRJ_ERR_INFO info, int errcode, string errtext)
        {
            S10S16.AddErr(ref info.err_count, ref info.err_list, errcode, errtext);
        }

        /// prjobid: a string the caller holds (copied)
        public static void DshPutTPRJ_ERR_PRJID(ref TPRJ_ERR_INFO info, IntPtr prjobid)
        {
            info.prj_list = S10S16.AddPtr(info.prj_list, info.prj_count++, DshCopyStr(Marshal.PtrToStringAnsi(prjobid)));
        }

        public static void DshFreeTPRJ_ERR_INFO(ref TPRJ_ERR_INFO info)
        {
            S10S16.FreeStrs(ref info.prj_count, ref info.prj_list);
            S10S16.FreeErrs(ref info.err_count, ref info.err_list);
        }

        //----- S15, S16F11: recipes ----------------------------------------------

        /// para_list: TRCP_PARA elements
        public static void DshInitTRCP_INFO(ref TRCP_INFO info, string rcpspec, string rcpbody, int count)
        {
            info.rcpspec = DshCopyStr(rcpspec);
            info.para_count = 0;
            info.para_list = IntPtr.Zero;
            info.rcpbody = DshCopyStr(rcpbody);
        }

        public static void DshPutTRCP_PARA(ref TRCP_INFO info, string rcpparnm, int fmt, int size, string value)
        {
            DshAddListItem(ref info.para_count, ref info.para_list, S10S16.Para(rcpparnm, fmt, size, value));
        }

        public static void DshFreeTRCP_INFO(ref TRCP_INFO info)
        {
            DshFreePtr(ref info.rcpspec);
            DshFreePtr(ref info.rcpbody);
            DshFreeList<TRCP_PARA>(ref info.para_count, ref info.para_list, S10S16.FreePara);
        }

        public static void DshInitTRCP_ACT_INFO(ref TRCP_ACT_INFO info, string rmnsspec, int rmnscmd)
        {
            info.rmnsspec = DshCopyStr(rmnsspec);
            info.rmnscmd = rmnscmd;
        }

        public static void DshFreeTRCP_ACT_INFO(ref TRCP_ACT_INFO info)
        {
            DshFreePtr(ref info.rmnsspec);
        }

        public static void DshInitTRCP_RENAME_INFO(ref TRCP_RENAME_INFO info, string rmnsspec, string rmnewns)
        {
            info.rmnsspec = DshCopyStr(rmnsspec);
            info.rmnewns = DshCopyStr(rmnewns);
        }

        public static void DshInitTRCP_RETRIEVE_INFO(ref TRCP_RETRIEVE_INFO info, string rcpspec, int seccode)
        {
            info.rcpspec = DshCopyStr(rcpspec);
            info.seccode = seccode;
        }

        public static void DshFreeTRCP_RETRIEVE_INFO(ref TRCP_RETRIEVE_INFO info)
        {
            DshFreePtr(ref info.rcpspec);
        }

        public static void DshInitTRCP_ERR_INFO(ref TRCP_ERR_INFO info, int rmack, int count)
        {
            info.rmack = rmack;
            info.err_count = 0;
            info.err_list = IntPtr.Zero;
        }

        public static void DshPutTRCP_ERR_INFO(ref TRCP_ERR_INFO info, int errcode, string errtext)
        {
            S10S16.AddErr(ref info.err_count, ref info.err_list, errcode, errtext);
        }

        public static void DshFreeTRCP_ERR_INFO(ref TRCP_ERR_INFO info)
        {
            S10S16.FreeErrs(ref info.err_count, ref info.err_list);
        }

        public static void DshInitTRCP_S15F8_INFO(ref TRCP_S15F8_INFO info, int rmspace, int rmack, int count)
        {
            info.rmspace = rmspace;
            info.rmack = rmack;
            info.err_count = 0;
            info.err_list = IntPtr.Zero;
        }

        public static void DshPutTRCP_S15F8_INFO(ref TRCP_S15F8_INFO info, int errcode, string errtext)
        {
            S10S16.AddErr(ref info.err_count, ref info.err_list, errcode, errtext);
        }

        public static void DshFreeTRCP_S15F8_INFO(ref TRCP_S15F8_INFO info)
        {
            S10S16.FreeErrs(ref info.err_count, ref info.err_list);
        }

        public static void DshInitTRCP_S15F10_INFO(ref TRCP_S15F10_INFO info, int rcpstat, string rcpver, int rmack, int count)
        {
            info.rcpstat = rcpstat;
            info.rcpver = DshCopyStr(rcpver);
            info.rmack = rmack;
            info.err_count = 0;
            info.err_list = IntPtr.Zero;
        }

        public static void DshPutTRCP_S15F10_INFO(ref TRCP_S15F10_INFO info, int errcode, string errtext)
        {
            S10S16.AddErr(ref info.err_count, ref info.err_list, errcode, errtext);
        }

        public static void DshFreeTRCP_S15F10_INFO(ref TRCP_S15F10_INFO info)
        {
            DshFreePtr(ref info.rcpver);
            S10S16.FreeErrs(ref info.err_count, ref info.err_list);
        }

        /// m_secnm: one TRCP_SECNM when r_count > 0 (no Put fills it); secnm_list: m_count
        /// TRCP_SECNM elements, each with TRCP_ATTR elements; err_list: TERR_INFO elements
        public static void DshInitTRCP_S15F18_INFO(ref TRCP_S15F18_INFO info, int q_count, int m_count, string rcpbody, int r_count, int rmack, int err_count)
        {
            // q_count and r_count are stored as given, but m_count starts at 0 and counts only the
            // sections put afterwards.
            info.q_count = q_count;
            info.r_count = r_count;
            info.m_secnm = IntPtr.Zero;
            info.rcpbody = DshCopyStr(rcpbody);
            info.m_count = 0;
            info.secnm_list = IntPtr.Zero;
            info.rmack = rmack;
            info.err_count = 0;
            info.err_list = IntPtr.Zero;
        }

        public static void DshPutTRCP_S15F18_M_SECNM_INFO(ref TRCP_S15F18_INFO info, string rcpsecnm, int attr_count)
        {
            TRCP_SECNM secnm = new TRCP_SECNM();
            secnm.rcpsecnm = DshCopyStr(rcpsecnm);
            // attr_count is not used: the section enters the list with no attributes, and
            // DshPutTRCP_M_SECNM_ATTR appends them later.
            DshAddListItem(ref info.m_count, ref info.secnm_list, secnm);
        }

        /// appends to the section put last
        public static void DshPutTRCP_M_SECNM_ATTR(ref TRCP_S15F18_INFO info, string attrid, int format, int asize, string attrdata)
        {
            // Reads the last entry of secnm_list as the address of the most recent section's
            // block, so at least one section must have been put; with m_count 0 the offset would
            // be -IntPtr.Size.
            IntPtr p = Marshal.ReadIntPtr(info.secnm_list, (info.m_count - 1) * IntPtr.Size);
            TRCP_SECNM secnm = (TRCP_SECNM)Marshal.PtrToStructure(p, typeof(TRCP_SECNM));
            TRCP_ATTR attr = new TRCP_ATTR();
            attr.attrid = DshCopyStr(attrid);
            attr.format = format;
            attr.asize = asize;
            attr.attrdata = S10S16.Value(format, asize, attrdata);
            // The append changes only the count and list pointer of this local copy of the
            // section.
            DshAddListItem(ref secnm.attr_count, ref secnm.attr_list, attr);
            // Writing the copy back into the section's block is what makes the new attribute
            // visible in the list; without it the block would keep its old count and list pointer.
            Marshal.StructureToPtr(secnm, p, false);
        }

        public static void DshPutTRCP_S15F18_ERR(ref TRCP_S15F18_INFO info, int errcode, string errtext)
        {
            S10S16.AddErr(ref info.err_count, ref info.err_list, errcode, errtext);
        }

        public static void DshFreeTRCP_S15F18_INFO(ref TRCP_S15F18_INFO info)
        {
            // The single section in m_secnm is read back, and its name and attributes are freed
            // before its block is released.
            if (info.m_secnm != IntPtr.Zero)
            {
                TRCP_SECNM secnm = (TRCP_SECNM)Marshal.PtrToStructure(info.m_secnm, typeof(TRCP_SECNM));
                S10S16.FreeSecnm(ref secnm);
            }
            DshFreePtr(ref info.m_secnm);
            // The two counts describe no block, so no Free call touches them and they are zeroed
            // here directly.
            info.q_count = 0;
            info.r_count = 0;
            DshFreePtr(ref info.rcpbody);
            DshFreeList<TRCP_SECNM>(ref info.m_count, ref info.secnm_list, S10S16.FreeSecnm);
            S10S16.FreeErrs(ref info.err_count, ref info.err_list);
        }

        /// helpers of this file
        private static class S10S16
        {
            /// E94 control job attribute names by attrid_index (EN_ObjID .. EN_State)
            static readonly string[] cj_attr_names = {
                "ObjID", "CarrierInputSpec", "CurrentPRJob", "DataCollectionPlan",
                "MtrlOutByStatus", "MtrlOutSpec", "PauseEvent", "ProcessingCtrlSpec",
                "ProcessingOrderMgmt", "PRJobStatusList", "StartMethod", "State" };

            /// <summary>
            /// Writes into slot index of the pre-sized attr_list, so attributes can be put in any
            /// order. index must lie within the Init count and within the 12-name table, and the
            /// attribute name comes from that table, not from the caller.
            /// </summary>
            public static void PutAttr(ref TCJ_INFO info, int index, IntPtr data)
            {
                TOBJ_ATTR_INFO attr = new TOBJ_ATTR_INFO();
                attr.attrid = DshCopyStr(cj_attr_names[index]);
                attr.attrid_index = index;
                attr.attrdata = data;
                DshSetListItem(info.attr_list, index, attr);
            }

            public static void FreeAttr(ref TOBJ_ATTR_INFO attr)
            {
                DshFreePtr(ref attr.attrid);
                IntPtr p = attr.attrdata;
                // attrid_index, set by PutAttr, selects the release: structured kinds free their
                // contents through FreeIn, then fall through to DshFreePtr for the block; ObjID
                // and DataCollectionPlan are missing from the switch and are freed directly as
                // string blocks.
                switch (attr.attrid_index)
                {
                    case EN_CarrierInputSpec:
                    case EN_CurrentPRJob:
                        FreeIn<TCJ_TEXT_INFO>(p, DshFreeTCJ_TEXT_INFO);
                        break;
                    case EN_MtrlOutByStatus:
                        FreeIn<TVOID_LIST>(p, DshFreeTVOID_LIST_TMTRL_OUT_STAT);
                        break;
                    case EN_MtrlOutSpec:
                        FreeIn<TVOID_LIST>(p, DshFreeTVOID_LIST_TMTRL_OUT_SPEC);
                        break;
                    case EN_PauseEvent:
                        FreeIn<TPAUSE_EVENT>(p, DshFreeTPAUSE_EVENT);
                        break;
                    case EN_ProcessingCtrlSpec:
                        FreeIn<TVOID_LIST>(p, DshFreeTVOID_LIST_TCTRL_SPEC);
                        break;
                    case EN_PRJobStatusList:
                        FreeIn<TPRJ_STATE_LIST>(p, DshFreeTPRJ_STATE_LIST);
                        break;
                    case EN_ProcessingOrderMgmt:
                    case EN_StartMethod:
                    case EN_State:
                        p = IntPtr.Zero;    // a value, not a block
                        break;
                }
                // For the value kinds p is zero by this point, so no stored integer reaches
                // DshFreePtr as an address; StartMethod 1 would otherwise be passed as address 1.
                DshFreePtr(ref p);
                attr.attrdata = IntPtr.Zero;
            }

            /// frees what the structure in block p holds (not the block)
            static void FreeIn<T>(IntPtr p, FreeItem<T> free_item) where T : struct
            {
                // A zero pointer means no data was put for this attribute, so there is no
                // structure to read.
                if (p == IntPtr.Zero) return;
                // The structure is copied out of its block and free_item zeroes only that copy,
                // which is enough because the caller releases the block right afterwards.
                T item = (T)Marshal.PtrToStructure(p, typeof(T));
                free_item(ref item);
            }

            public static void FreeCtrlSpec(ref TCTRL_SPEC spec)
            {
                DshFreePtr(ref spec.prjobid);
                // Each control rule owns a name block and a value block; each out rule owns only a
                // value, since its status is an int.
                DshFreeList<TCTRL_RULE>(ref spec.ctrl_rule_count, ref spec.ctrl_rule_list,
                    (ref TCTRL_RULE r) => { DshFreePtr(ref r.name); DshFreePtr(ref r.value); });
                DshFreeList<TOUT_RULE>(ref spec.out_rule_count, ref spec.out_rule_list,
                    (ref TOUT_RULE r) => DshFreePtr(ref r.value));
            }

            public static void FreeOutSpec(ref TMTRL_OUT_SPEC spec)
            {
                DshFreePtr(ref spec.src_carid);
                // Slot id lists are int arrays freed as single blocks, and each count is reset to
                // match its list.
                DshFreePtr(ref spec.src_slotid_list);
                spec.src_slot_count = 0;
                DshFreePtr(ref spec.dst_carid);
                DshFreePtr(ref spec.dst_slotid_list);
                spec.dst_slot_count = 0;
            }

            public static void FreeOutStat(ref TMTRL_OUT_STAT stat)
            {
                DshFreePtr(ref stat.carid);
                DshFreePtr(ref stat.slotid_list);
                stat.slot_count = 0;
            }

            public static void FreePara(ref TRCP_PARA para)
            {
                DshFreePtr(ref para.rcpparnm);
                DshFreePtr(ref para.rcpparval);
            }

            public static void FreeSecnm(ref TRCP_SECNM secnm)
            {
                DshFreePtr(ref secnm.rcpsecnm);
                DshFreeList<TRCP_ATTR>(ref secnm.attr_count, ref secnm.attr_list,
                    (ref TRCP_ATTR a) => { DshFreePtr(ref a.attrid); DshFreePtr(ref a.attrdata); });
            }

            /// <summary>
            /// Returns the parameter by value; its name and value blocks then belong to the list it
            /// is appended to, and FreePara releases them.
            /// </summary>
            public static TRCP_PARA Para(string name, int fmt, int size, string value)
            {
                TRCP_PARA para = new TRCP_PARA();
                para.rcpparnm = DshCopyStr(name);
                para.par_fmt = fmt;
                para.par_size = size;
                para.rcpparval = Value(fmt, size, value);
                return para;
            }

            /// <summary>
            /// All the error Puts use this helper; each error owns one text block, which FreeErrs
            /// releases.
            /// </summary>
            public static void AddErr(ref int count, ref IntPtr list, int errcode, string errtext)
            {
                TERR_INFO err = new TERR_INFO();
                err.errcode = errcode;
                err.errtext = DshCopyStr(errtext);
                DshAddListItem(ref count, ref list, err);
            }

            public static void FreeErrs(ref int count, ref IntPtr list)
            {
                DshFreeList<TERR_INFO>(ref count, ref list, (ref TERR_INFO e) => DshFreePtr(ref e.errtext));
            }

            /// a new block holding item; item is zeroed (the block owns what it held)
            public static IntPtr Move<T>(ref T item) where T : struct
            {
                // The block is sized by the marshalled layout of T, and StructureToPtr with false
                // writes into the fresh memory without treating it as an old structure to destroy.
                IntPtr p = Marshal.AllocCoTaskMem(Marshal.SizeOf(typeof(T)));
                Marshal.StructureToPtr(item, p, false);
                // new T() is all zero, so every pointer field of the caller's copy becomes
                // IntPtr.Zero and every count becomes 0.
                item = new T();
                return p;
            }

            /// a new block of count + 1 pointers: the count of list, then item; list is freed
            public static IntPtr AddPtr(IntPtr list, int count, IntPtr item)
            {
                // Every append allocates and copies again, so n Puts perform about n*n/2 pointer
                // copies; on the first Put count is 0 and only item is written.
                IntPtr grown = DshNewList(count + 1);
                for (int i = 0; i < count; i++)
                    Marshal.WriteIntPtr(grown, i * IntPtr.Size, Marshal.ReadIntPtr(list, i * IntPtr.Size));
                Marshal.WriteIntPtr(grown, count * IntPtr.Size, item);
                // Only the old block is freed here; its entries have been copied into grown and
                // stay live.
                DshFreePtr(ref list);
                return grown;
            }

            /// a new block of count + 1 ints: the count of list, then value; list is freed
            public static IntPtr AddInt(IntPtr list, int count, int value)
            {
                // Ints are 4 bytes wide: with count 3 this allocates 16 bytes, copies offsets 0, 4
                // and 8, and writes value at offset 12.
                IntPtr grown = Marshal.AllocCoTaskMem((count + 1) * 4);
                for (int i = 0; i < count; i++)
                    Marshal.WriteInt32(grown, i * 4, Marshal.ReadInt32(list, i * 4));
                Marshal.WriteInt32(grown, count * 4, value);
                DshFreePtr(ref list);
                return grown;
            }

            /// frees count strings of list and the list
            public static void FreeStrs(ref int count, ref IntPtr list)
            {
                // The loop tests list as well as count, so a nonzero count with a zero list reads
                // nothing before the count is reset.
                for (int i = 0; list != IntPtr.Zero && i < count; i++)
                {
                    IntPtr p = Marshal.ReadIntPtr(list, i * IntPtr.Size);
                    DshFreePtr(ref p);
                }
                DshFreePtr(ref list);
                // The count is reset along with the list so the structure reads as empty, and a
                // second free finds nothing to walk.
                count = 0;
            }

            /// a value block of asize elements of format from text (cut or NUL-padded), plus a NUL
            public static IntPtr Value(int format, int asize, string text)
            {
                // DshItemSize gives the bytes per element of format, so asize 3 of a 2-byte format
                // makes size 6 and allocates a 7-byte block.
                int size = asize * DshItemSize(format);
                IntPtr p = Marshal.AllocCoTaskMem(size + 1);
                // Null text is treated as empty; the copy is only a temporary byte source and is
                // freed after the loop.
                IntPtr s = DshCopyStr(text ?? "");
                bool end = false;
                // Bytes come from the copy until its first zero byte; after that, and always at
                // index size, zeros are written, so the copy is never read past its end. Text ABC
                // into size 6 gives A, B, C and then four zeros; text longer than size is cut
                // after size bytes.
                for (int i = 0; i <= size; i++)
                {
                    byte b = end || i == size ? (byte)0 : Marshal.ReadByte(s, i);
                    end = b == 0;
                    Marshal.WriteByte(p, i, b);
                }
                DshFreePtr(ref s);
                return p;
            }
        }
    }
}
