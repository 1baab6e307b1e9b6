/*
 * Builds, sends, receives and logs an S14F9 control-job message and its S14F10 reply, using native
 * encode/decode calls and an HSMS transport. send_req fills a TCJ_INFO with twelve fixed
 * attributes through setup_cj_info, encodes it into a 4096-byte unmanaged buffer, sends it as a
 * request, logs it, and then frees the buffer and the info. recv_req decodes an incoming S14F9 and
 * picks ACK or NAK from the decode result. Whatever the outcome, it encodes an S14F10 and sends it
 * back under the caller's transaction id. recv_rsp decodes an S14F10 reply and logs its error
 * list. The disp_ helpers follow the unmanaged pointer arrays inside the decoded structures and
 * write each field to formMain's log.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
        /// <summary>
        /// Only static members and fixed test values, so every call shares the same identifiers and
        /// the same trid_send.
        /// </summary>
        class s14f9_class
        {
                /// <summary>
                /// Passed by ref to D_SendRequest, so the transport may write back into it; because
                /// it is static, whatever value the last send left carries over to the next
                /// send_req call.
                /// </summary>
                static int trid_send = 0;
                /// <summary>
                /// Fixed identifiers that setup_cj_info places into the outgoing control job. OBJID
                /// goes into the info header and CJID becomes attribute 0. CARID is used in the
                /// carrier list, in the material-out status and as the source carrier. CARID2 is
                /// used only as the destination carrier. PJID appears in the process job list, the
                /// control spec and the state list.
                /// </summary>
                static string OBJSPEC = "equipment";
                static string OBJTYPE = "ControlJob";
                static string OBJID = "ObjID";
                static string CJID = "CJ-001";
                static string CARID = "CARD-01";
                static string CARID2 = "CARD-02";
                static string PJID = "PJ-001";
                static string DC_PLAN = "PLAN1";
                /// <summary>
                /// Cast to int and stored as the single pause-event ceid of attribute 6; the value
                /// fits in an int, so the cast keeps it unchanged.
                /// </summary>
                static uint PEVENT = 0x3DCD;
                /// <summary>
                /// Used both for each AllocCoTaskMem call and for the size handed to set_dshmsg and
                /// to the encoder, so the buffer and the limits given to the library always agree.
                /// </summary>
                const int BUFF_SIZE = 4096;
                /// <summary>
                /// Written into objack of the S14F10 reply: ACK (0) when the S14F9 decoded, NAK (1)
                /// when it did not.
                /// </summary>
                static int ACK = 0;
                static int NAK = 1;

                //----------------------------------------------------
                // send S14F9
                //----------------------------------------------------
                public static int send_req()
                {
                        int i;
                        int length = 0;
                        // Filled by setup_cj_info through library Init/Put calls and released with
                        // DshFreeTCJ_INFO at the end; the method has a single return, so that
                        // release is reached on every outcome.
                        INFO.TCJ_INFO info = new INFO.TCJ_INFO();
                        DSHMSG smsg = new DSHMSG();
                        // Unmanaged buffer that receives the encoded message; it is attached to
                        // smsg by set_dshmsg and freed after the send, whether or not encoding or
                        // sending succeeded.
                        IntPtr ptmsg = Marshal.AllocCoTaskMem(BUFF_SIZE);

                        // set header
                        comm_lib.set_dshmsg(ref smsg, 14, 9, 1, ptmsg, BUFF_SIZE);

                        // set control job data
                        setup_cj_info(ref info);

                        // encode S14F9
                        i = API.DSH_EncodeS14F9(ptmsg,
                                                BUFF_SIZE,
                                                ref info,
                                                ref length);
                        // Zero from the encoder means success; on any other code the send is
                        // skipped, and that code becomes the method's return value.
                        if (i == 0) {
                                // send S14F9
                                smsg.length = length;
                                // smsg.length, set just before, tells the transport how many of
                                // the 4096 bytes hold the message. comm_lib.dvno is the shared
                                // device number used for every request.
                                i = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                                if (i == 0) {
                                        // Logging happens only after a successful send and before
                                        // info is freed, since disp_S14F9 reads its strings
                                        // through info's pointers.
                                        disp_S14F9("S14F9 sent", ref info);  
                                } else {
                                	// The non-zero code from D_SendRequest is kept in i and
                                	// returned unchanged.
                                	formMain.OutLog("      S14F9 send request error");
                                }
                        } else {
                                formMain.OutLog("    S14F9 Send - Encode Error");
                        }

                        // free mem
                        Marshal.FreeCoTaskMem(ptmsg);
                        // Must come after disp_S14F9, which still dereferences pointers held by
                        // info.
                        LIB.DshFreeTCJ_INFO(ref info);

                        // Returns 0 only when both the encode and the send succeeded; otherwise it
                        // returns the code of whichever call failed first.
                        return i;
                }

                //----------------------------------------------------
                // receve S14F9
                //----------------------------------------------------
                public static int recv_req(ref DSHMSG smsg, int trid)
                {
                        int i;
                        int length = 0;
                        int ack;
                        // Filled by the decoder and freed at the end even when decoding failed,
                        // because the reply encoder and the reply log both read it.
                        INFO.TCJ_INFO info = new INFO.TCJ_INFO();

                        // decode S14F9
                        i = API.DSH_DecodeS14F9(smsg.buffer,
                                                smsg.length,
                                                ref info);
                        // Only a successful decode is logged in full; the ack code chosen here is
                        // the only thing that depends on the decode result, since the reply below
                        // is sent either way.
                        if (i == 0) {
                                disp_S14F9("S14F9 rcvd", ref info);
                                ack = ACK;
                        } else {
                        	 	// A failed decode still produces an S14F10, carrying NAK.
                        	 	formMain.OutLog("----- S14F9 rcvd");
                        	 	formMain.OutLog("      DSH_DecodeS14F9() error");
                                ack = NAK;
                        }

                        // encode S14F10
                        INFO.TOBJ_ERR_INFO erinfo = new INFO.TOBJ_ERR_INFO();
                        // Only objack is set; the other fields of erinfo keep their zero defaults,
                        // so the reply is built with no error entries unless the encoder adds
                        // some.
                        erinfo.objack = ack;
                        DSHMSG rsmsg = new DSHMSG();
                        // A second, separate buffer for the reply, freed below; the incoming smsg
                        // buffer is only read here.
                        IntPtr ptmsg = Marshal.AllocCoTaskMem(BUFF_SIZE);

                        // set header
                        comm_lib.set_dshmsg(ref rsmsg, 14, 10, 0, ptmsg, BUFF_SIZE);

                        // encode S14F10
                        API.DSH_EncodeS14F10(ptmsg,
                                             BUFF_SIZE,
                                             ref info,
                                             ref erinfo,
                                             ref length);

                        // send ack
                        rsmsg.length = length;
                        // The response reuses the trid of the incoming request so the transport
                        // can pair the two. It also overwrites the decode result, so the return
                        // value reports only the send outcome; the return value of the S14F10
                        // encode call above is not checked.
                        i = HSMS.D_SendResponse(ref rsmsg, trid);
                        // Logs the ack and the error list as encoded, with objspec taken from the
                        // request info rather than from erinfo.
                        disp_TOBJ_ERR_INFO("S14F10 sent", ref info, ref erinfo);

                        // free mem
                        Marshal.FreeCoTaskMem(ptmsg);
                        // Both structures are released after the send and the log, since each
                        // still reads them.
                        LIB.DshFreeTOBJ_ERR_INFO(ref erinfo);
                        LIB.DshFreeTCJ_INFO(ref info);
                        
						// 0 means the reply was sent, even if the incoming S14F9 failed to decode
						// and was NAKed.
						return i;
                }

                //---------------------------------------------------
                // recv S14F10
                //---------------------------------------------------
                public static int recv_rsp(ref DSHMSG smsg, int trid)
                {        
                        int i;
                        // Receives the decoded reply: objspec, objack and a list of err_count
                        // error entries.
                        INFO.TOBJ_S14_ERR_INFO serr_info = new INFO.TOBJ_S14_ERR_INFO();

                        // decode S14F10 - error information
                        i = API.DSH_DecodeS14F10(smsg.buffer,
                                                 smsg.length,
                                                 ref serr_info);
                        // On a decode failure only the title and an error line are logged, and the
                        // structure's contents are not read.
                        if (i == 0) {
                                disp_TOBJ_S14_ERR_INFO("S14F10 rcvd", ref serr_info);
                        } else {
                      			formMain.OutLog("----- S14F10 rcvd");
                      			formMain.OutLog("      DSH_DecodeS14F10() eror");
                        }
                        // Returns the decoder's code; trid is not used on this path.
                        return i;
                }

                //---------------------------------------------------
                // common
                //---------------------------------------------------
                private static void disp_S14F9(string title,
                                               ref INFO.TCJ_INFO info)
                {
                        // i walks attributes, j walks entries within an attribute, and k walks
                        // slot ids inside an entry.
                        int i, j, k;
                        INFO.TOBJ_ATTR_INFO oinfo = new INFO.TOBJ_ATTR_INFO();
                        INFO.TVOID_LIST vinfo = new INFO.TVOID_LIST();
                        // A 256-byte scratch buffer that dsh_edit_vdval fills with text for each
                        // rule value in case 7; it is overwritten for every rule and freed after
                        // the loop.
                        IntPtr ptvalue = Marshal.AllocCoTaskMem(256);
                        
                        formMain.OutLog("----- " + title);
                        formMain.OutLog("     objspec    = " + Marshal.PtrToStringAnsi(info.objspec));
                        formMain.OutLog("     objtype    = " + Marshal.PtrToStringAnsi(info.objtype));
                        // attr_count is the number of pointers in attr_list; for a message built
                        // by setup_cj_info it is 12.
                        formMain.OutLog("     attr count = " + info.attr_count.ToString());

                        // When attr_count is 0, the block is skipped so attr_list is never read.
                        if (info.attr_count > 0) {
                                IntPtr [] ptinfo = new IntPtr[info.attr_count];
                                // attr_list is an unmanaged array of attr_count pointers; it is
                                // copied into managed memory first, and each pointer is then
                                // marshalled to a TOBJ_ATTR_INFO.
                                Marshal.Copy(info.attr_list, ptinfo, 0, info.attr_count);
                                for (i = 0; i < info.attr_count; i++) {
                                        oinfo = (INFO.TOBJ_ATTR_INFO)Marshal.PtrToStructure(
                                                ptinfo [i], typeof(INFO.TOBJ_ATTR_INFO));
                                        
                                        // Entries are numbered from 1 in the log, so index 0 shows
                                        // as "1.".
                                        formMain.OutLog("      " + (i + 1).ToString()
                                                    + ". attrid    = " + Marshal.PtrToStringAnsi(oinfo.attrid));

                                        // Working structures for the nested data; each case uses
                                        // only the ones matching its attribute layout.
                                        INFO.TCJ_TEXT_INFO txinfo = new INFO.TCJ_TEXT_INFO();
                                        IntPtr [] ptext;
                                        INFO.TMTRL_OUT_STAT mos_info = new INFO.TMTRL_OUT_STAT();
                                        IntPtr [] ptmos;
                                        int [] inos;
                                        INFO.TMTRL_OUT_SPEC mos_spec = new INFO.TMTRL_OUT_SPEC();
                                        IntPtr [] ptms;
                                        INFO.TPAUSE_EVENT pev = new INFO.TPAUSE_EVENT();
                                        INFO.TCTRL_SPEC ctrl_spec = new INFO.TCTRL_SPEC();
                                        INFO.TCTRL_RULE ctrl_rule = new INFO.TCTRL_RULE();
                                        INFO.TOUT_RULE out_rule = new INFO.TOUT_RULE();
                                        IntPtr [] ptcrule, ptorule;
                                        INFO.TPRJ_STATE_LIST pst_list = new INFO.TPRJ_STATE_LIST();
                                        IntPtr [] ptpst;
                                        int [] ipst;
                                        int i1, i2;
                                        
                                        // Chooses how to read attrdata from attrid_index, matching
                                        // indices 0 to 11 set by setup_cj_info. An index outside
                                        // that range logs only the attrid line.
                                        switch (oinfo.attrid_index) {
                                        //----- object id -----
                                        case 0:
                                                // For index 0, attrdata points straight to an ANSI
                                                // string.
                                                formMain.OutLog("          objid    = " + Marshal.PtrToStringAnsi(oinfo.attrdata));
                                                break;
                                        //----- carrier id list -----
                                        case 1: 
                                                txinfo = new INFO.TCJ_TEXT_INFO();                                              
                                                // For the carrier list, attrdata points to a
                                                // TCJ_TEXT_INFO whose text_list holds text_count
                                                // string pointers.
                                                txinfo = (INFO.TCJ_TEXT_INFO)Marshal.PtrToStructure(
                                                         oinfo.attrdata, typeof(INFO.TCJ_TEXT_INFO));

                                                formMain.OutLog("          carid count = " + txinfo.text_count.ToString());

                                                // Skipped when text_count is 0, so text_list is
                                                // never read. For the values set in setup_cj_info
                                                // this prints one line with CARD-01.
                                                if (txinfo.text_count > 0) {
                                                        ptext = new IntPtr[txinfo.text_count];
                                                        Marshal.Copy(txinfo.text_list, ptext, 0, txinfo.text_count);
                                                        for (j = 0; j < txinfo.text_count; j++) {
                                                                formMain.OutLog("            " + (j + 1).ToString() + ". "
                                                                            + Marshal.PtrToStringAnsi(ptext [j]));
                                                        }
                                                }
                                                break;
                                        //----- process job id list -----
                                        case 2:
                                                // Same layout as the carrier list, this time holding
                                                // process job ids.
                                                txinfo = (INFO.TCJ_TEXT_INFO)Marshal.PtrToStructure(
                                                         oinfo.attrdata, typeof(INFO.TCJ_TEXT_INFO));

                                                formMain.OutLog("          pjid  count = " + txinfo.text_count.ToString());

                                                // With setup_cj_info's data this prints the single
                                                // entry PJ-001.
                                                if (txinfo.text_count > 0) {
                                                        ptext = new IntPtr[txinfo.text_count];
                                                        Marshal.Copy(txinfo.text_list, ptext, 0, txinfo.text_count);  
                                                        for (j = 0; j < txinfo.text_count; j++) {
                                                                formMain.OutLog("            " + (j + 1).ToString() + ". "
                                                                            + Marshal.PtrToStringAnsi(ptext [j]));
                                                        }                       
                                                }
                                                break;
                                        //----- dc plan -----
                                        case 3:
                                                // Like index 0, attrdata is a pointer to an ANSI
                                                // string.
                                                formMain.OutLog("          plan     = " + Marshal.PtrToStringAnsi(oinfo.attrdata));
                                                break;
                                        //----- material out status -----
                                        case 4:
                                                mos_info = new INFO.TMTRL_OUT_STAT();

                                                // attrdata points to a TVOID_LIST whose void_list
                                                // has count pointers, each to a TMTRL_OUT_STAT.
                                                vinfo = (INFO.TVOID_LIST)Marshal.PtrToStructure(
                                                         oinfo.attrdata, typeof(INFO.TVOID_LIST));
                                                formMain.OutLog("          count = " + vinfo.count.ToString());

                                                // Example: setup_cj_info stores one entry with
                                                // status 3, carid CARD-01 and 25 slots, so this logs
                                                // count = 1 followed by slot ids 1 to 25.
                                                if (vinfo.count > 0) {
                                                        // copy to pointer
                                                        ptmos = new IntPtr[vinfo.count];
                                                        Marshal.Copy(vinfo.void_list,
                                                                     ptmos,
                                                                     0,
                                                                     vinfo.count);

                                                        for (j = 0; j < vinfo.count; j++) {
                                                                // copy to struct
                                                                mos_info = (INFO.TMTRL_OUT_STAT)Marshal.PtrToStructure(
                                                                         ptmos [j], typeof(INFO.TMTRL_OUT_STAT));
                                                                
                                                                formMain.OutLog("          " + (j + 1).ToString()
                                                                            + ". status    = " + mos_info.mtrl_status.ToString());
                                                                formMain.OutLog("             carid     = " + Marshal.PtrToStringAnsi(
                                                                                mos_info.carid));
                                                                formMain.OutLog("             slot count= " + mos_info.slot_count.ToString());

                                                                // slotid_list is a plain int array of slot_count
                                                                // elements, so it is copied directly into ints
                                                                // without a second pointer step.
                                                                if (mos_info.slot_count > 0) {
                                                                        inos = new int[mos_info.slot_count];
                                                                        Marshal.Copy(mos_info.slotid_list, inos, 0, mos_info.slot_count);
                                                                        for (k = 0; k < mos_info.slot_count; k++) {
                                                                                formMain.OutLog("             " + (k + 1).ToString()
                                                                                            + ". " + inos[k].ToString());
                                                                        }
                                                                }
                                                        }//for
                                                }
                                                break;
                                        //----- material out specification -----
                                        case 5:
                                                mos_spec = new INFO.TMTRL_OUT_SPEC();

                                                // Same TVOID_LIST wrapper as index 4, but each
                                                // pointer leads to a TMTRL_OUT_SPEC with separate
                                                // source and destination slot lists.
                                                vinfo = (INFO.TVOID_LIST)Marshal.PtrToStructure(
                                                         oinfo.attrdata, typeof(INFO.TVOID_LIST));
                                                formMain.OutLog("          count = " + vinfo.count.ToString());

                                                if (vinfo.count > 0) {
                                                        ptms = new IntPtr[vinfo.count];
                                                        Marshal.Copy(vinfo.void_list,
                                                                     ptms,
                                                                     0,
                                                                     vinfo.count);
                                                        for (j = 0; j < vinfo.count; j++) {
                                                                mos_spec = (INFO.TMTRL_OUT_SPEC)Marshal.PtrToStructure(
                                                                         ptms [j], typeof(INFO.TMTRL_OUT_SPEC));
                                                                
                                                                formMain.OutLog("          " + (j + 1).ToString()
                                                                            + ". src carid = " + Marshal.PtrToStringAnsi(
                                                                                mos_spec.src_carid));
                                                                formMain.OutLog("             slot count= " + mos_spec.src_slot_count.ToString());

                                                                // Each slot list is guarded by its own count, so an
                                                                // empty list prints only its "slot count" line.
                                                                if (mos_spec.src_slot_count > 0) {
                                                                        inos = new int[mos_spec.src_slot_count];
                                                                        Marshal.Copy(mos_spec.src_slotid_list, inos, 0, mos_spec.src_slot_count);
                                                                        for (k = 0; k < mos_spec.src_slot_count; k++) {
                                                                                formMain.OutLog("             " + (k + 1).ToString()
                                                                                            + ". " + inos[k].ToString());
                                                                        }
                                                                }

                                                                formMain.OutLog("             dst carid = " + Marshal.PtrToStringAnsi(
                                                                                mos_spec.dst_carid));
                                                                formMain.OutLog("             slot count= " + mos_spec.dst_slot_count.ToString());
                                                                // With setup_cj_info's data the destination list
                                                                // shows 25 ids from 50 to 74, while the source list
                                                                // shows 1 to 25.
                                                                if (mos_spec.dst_slot_count > 0) {
                                                                        inos = new int[mos_spec.dst_slot_count];
                                                                        Marshal.Copy(mos_spec.dst_slotid_list, inos, 0, mos_spec.dst_slot_count);
                                                                        for (k = 0; k < mos_spec.dst_slot_count; k++) {
                                                                                formMain.OutLog("             " + (k + 1).ToString()
                                                                                            + ". " + inos[k].ToString());
                                                                        }
                                                                }
                                                        }
                                                        
                                                }
                                                break;
                                        //----- pause event -----
                                        case 6: 
                                                pev = new INFO.TPAUSE_EVENT();
                                                // attrdata points to a TPAUSE_EVENT whose ceid_list
                                                // is an int array of ce_count elements.
                                                pev = (INFO.TPAUSE_EVENT)Marshal.PtrToStructure(
                                                       oinfo.attrdata, typeof(INFO.TPAUSE_EVENT));
                                                formMain.OutLog("        count = " + pev.ce_count.ToString());

                                                // For setup_cj_info's data this prints one ceid, the
                                                // value of PEVENT.
                                                if (pev.ce_count > 0) {                                         
                                                        inos = new int[pev.ce_count];
                                                        Marshal.Copy(pev.ceid_list, inos, 0, pev.ce_count);
                                                        for (j = 0; j < pev.ce_count; j++) {
                                                                formMain.OutLog("        " + (j + 1).ToString()
                                                                            + ". ceid  = " + inos[j].ToString());
                                                        }
                                                }
                                                break;
                                        //----- control specification -----
                                        case 7:
                                                ctrl_spec = new INFO.TCTRL_SPEC();
                                                ctrl_rule = new INFO.TCTRL_RULE();
                                                out_rule = new INFO.TOUT_RULE();
                                                // Three levels of nesting: a TVOID_LIST of
                                                // TCTRL_SPEC pointers. Each spec has its own
                                                // ctrl_rule_list and out_rule_list, which are arrays
                                                // of pointers to rule structures.
                                                vinfo = (INFO.TVOID_LIST)Marshal.PtrToStructure(
                                                         oinfo.attrdata, typeof(INFO.TVOID_LIST));
                                                formMain.OutLog("          count = " + vinfo.count.ToString());

                                                if (vinfo.count > 0) {
                                                        // copy to pointer
                                                        ptmos = new IntPtr[vinfo.count];
                                                        Marshal.Copy(vinfo.void_list,
                                                                     ptmos,
                                                                     0,
                                                                     vinfo.count);
                                                        for (i1 = 0; i1 < vinfo.count; i1++) {
                                                                ctrl_spec = (INFO.TCTRL_SPEC)Marshal.PtrToStructure(
                                                                            ptmos [i1], typeof(INFO.TCTRL_SPEC));
                                                                formMain.OutLog("        " + (i1 + 1).ToString()
                                                                            + ". prjob = " + Marshal.PtrToStringAnsi(
                                                                        ctrl_spec.prjobid));
                                                                formMain.OutLog("          ctrl rule count= " + ctrl_spec.ctrl_rule_count.ToString());

                                                                // copy to pointer
                                                                ptcrule = new IntPtr[ctrl_spec.ctrl_rule_count];
                                                                // The pointer array is allocated before this check,
                                                                // but it is filled and walked only when
                                                                // ctrl_rule_count is above 0.
                                                                if (ctrl_spec.ctrl_rule_count > 0) {
                                                                        Marshal.Copy(ctrl_spec.ctrl_rule_list,
                                                                                     ptcrule,
                                                                                     0,
                                                                                     ctrl_spec.ctrl_rule_count);
                                                                        for (i2 = 0; i2 < ctrl_spec.ctrl_rule_count; i2++) {
                                                                                // copy to struct
                                                                                ctrl_rule = (INFO.TCTRL_RULE)Marshal.PtrToStructure(
                                                                                            ptcrule [i2], typeof(INFO.TCTRL_RULE));
                                                                                formMain.OutLog("            " + (i2 + 1).ToString()
                                                                                            + ". name   = " + Marshal.PtrToStringAnsi(
                                                                                                ctrl_rule.name));
                                                                                // Renders the rule's value as text into ptvalue
                                                                                // according to fmt, and the text is then read back
                                                                                // as an ANSI string. The same buffer serves every
                                                                                // rule, so each result must be logged before the
                                                                                // next call.
                                                                                LIB.dsh_edit_vdval(ptvalue, ctrl_rule.fmt, ctrl_rule.value, 0);
                                                                                formMain.OutLog("               value  = " + Marshal.PtrToStringAnsi(
                                                                                                        ptvalue));
                                                                        }
                                                                }

                                                                formMain.OutLog("          out rule count = " + ctrl_spec.out_rule_count.ToString());

                                                                // Out rules follow the same pointer-array pattern,
                                                                // each holding a numeric status plus a formatted
                                                                // value.
                                                                if (ctrl_spec.out_rule_count > 0) {
                                                                        // copy to pointer
                                                                        ptorule = new IntPtr[ctrl_spec.out_rule_count];
                                                                        Marshal.Copy(ctrl_spec.out_rule_list,
                                                                                     ptorule,
                                                                                     0,
                                                                                     ctrl_spec.out_rule_count);
                                                                        for (i2 = 0; i2 < ctrl_spec.out_rule_count; i2++) {
                                                                                // copy to struct
                                                                                out_rule = (INFO.TOUT_RULE)Marshal.PtrToStructure(
                                                                                            ptorule [i2], typeof(INFO.TOUT_RULE));
                                                                                formMain.OutLog("            " + (i2 + 1).ToString()
                                                                                            + ". status = " + out_rule.status.ToString());
                                                                                // Reuses ptvalue exactly as the control rules do.
                                                                                LIB.dsh_edit_vdval(ptvalue, out_rule.fmt, out_rule.value, 0);
                                                                                formMain.OutLog("               value  = " + Marshal.PtrToStringAnsi(
                                                                                                        ptvalue));
                                                                        }
                                                                }
                                                        }//for
                                                }
                                                break;
                                        //----- net order management -----
                                        case 8:
                                                // Here attrdata holds the value itself, not a
                                                // pointer; setup_cj_info stores 1. The explicit
                                                // IntPtr-to-int cast throws OverflowException if the
                                                // value falls outside the int range.
                                                formMain.OutLog("        order mgmt   = " + ((int)oinfo.attrdata).ToString());
                                                break;
                                        //----- process job state list -----
                                        case 9: 
                                                pst_list = new INFO.TPRJ_STATE_LIST();

                                                // TPRJ_STATE_LIST carries two parallel arrays of
                                                // prj_count elements: prj_list holds string pointers
                                                // and state_list holds ints, paired by index.
                                                pst_list = (INFO.TPRJ_STATE_LIST)
                                                        Marshal.PtrToStructure(
                                                        oinfo.attrdata, typeof(INFO.TPRJ_STATE_LIST));
                                                formMain.OutLog("        prj count =" +
                                                pst_list.prj_count);

                                                // Both arrays are copied with the same count, so
                                                // entry j of ipst is the state of the job named by
                                                // ptpst[j]. For setup_cj_info's data this gives
                                                // PJ-001 with state 4.
                                                if (pst_list.prj_count > 0) {
                                                        ptpst = new IntPtr[pst_list.prj_count];
                                                        Marshal.Copy(pst_list.prj_list,
                                                                     ptpst, 0, pst_list.prj_count);
                                                        ipst = new int[pst_list.prj_count];
                                                        Marshal.Copy(pst_list.state_list,
                                                                     ipst, 0, pst_list.prj_count);

                                                        for (j = 0; j < pst_list.prj_count; j++) {
                                                                // The "d" format gives the same plain decimal number
                                                                // as the other counters.
                                                                formMain.OutLog("        " + (j + 1).ToString("d")
                                                                            + ". prjobid = " +
                                                                            Marshal.PtrToStringAnsi(ptpst[j]));
                                                                formMain.OutLog("           state    = " +
                                                                            ipst[j].ToString());
                                                        }

                                                }
                                                break;
                                        //----- control job cancelable -----
                                        case 10:
                                                // The flag is held directly in attrdata and logged
                                                // as an integer rather than as true/false.
                                                int bval = (int)oinfo.attrdata;
                                                formMain.OutLog("        true/false = " + bval.ToString());
                                                break;
                                        //----- control job state -----
                                        case 11:
                                                // Also held directly in attrdata; setup_cj_info
                                                // stores 3.
                                                int state = (int)oinfo.attrdata;
                                                formMain.OutLog("        state      = " + state.ToString());
                                                break;
                                        }
                                }
                        }

                        // free mem
                        Marshal.FreeCoTaskMem(ptvalue);
                }

                /// <summary>
                /// Logs a decoded S14F10. err_list holds err_count pointers, each to a TERR_INFO
                /// with a numeric code and an ANSI text.
                /// </summary>
                private static void disp_TOBJ_S14_ERR_INFO(string title,
                                                           ref INFO.TOBJ_S14_ERR_INFO info)
                {
                        formMain.OutLog("----- " + title);
                        formMain.OutLog("      objspec   = " + Marshal.PtrToStringAnsi(info.objspec));
                        formMain.OutLog("      objack    = " + info.objack.ToString());
                        formMain.OutLog("      err_count = " + info.err_count.ToString());

                        // When there are no errors, only the header lines are logged and err_list
                        // is not read.
                        if (info.err_count > 0) {
                                IntPtr [] ptinfo = new IntPtr[info.err_count];
                                Marshal.Copy(info.err_list, ptinfo, 0, info.err_count);
                                for (int i = 0; i < info.err_count; i++) {
                                        INFO.TERR_INFO err_info = new INFO.TERR_INFO();
                                        err_info = (INFO.TERR_INFO)Marshal.PtrToStructure(
                                                    ptinfo [i], typeof(INFO.TERR_INFO));
                                        formMain.OutLog("        " + (i + 1).ToString()
                                                    + ". err code  = " + err_info.errcode.ToString());
                                        formMain.OutLog("           err_text  = " + Marshal.PtrToStringAnsi(
                                                        err_info.errtext));
                                }
                        }
                }

                /// <summary>
                /// Logs the S14F10 that recv_req built. objspec comes from the request's info,
                /// while objack and the error list come from erinfo.
                /// </summary>
                private static void disp_TOBJ_ERR_INFO(string title,
                                                       ref INFO.TCJ_INFO info,
                                                       ref INFO.TOBJ_ERR_INFO erinfo)
                {
                        formMain.OutLog("----- " + title);
                        formMain.OutLog("      objspec   = " + Marshal.PtrToStringAnsi(info.objspec));
                        formMain.OutLog("      objack = " + erinfo.objack.ToString());
                        formMain.OutLog("      err_count = " + erinfo.err_count.ToString());

                        // recv_req leaves err_count at its zero default, so this loop normally
                        // does not run unless the encoder filled the list.
                        if (erinfo.err_count > 0) {
                                IntPtr [] ptinfo = new IntPtr[erinfo.err_count];

                                Marshal.Copy(erinfo.err_list, ptinfo, 0, erinfo.err_count);
                                for (int i = 0; i < erinfo.err_count; i++) {
                                        INFO.TERR_INFO err_info = new INFO.TERR_INFO();
                                        err_info = (INFO.TERR_INFO)Marshal.PtrToStructure(
                                                    ptinfo [i], typeof(INFO.TERR_INFO));
                                        formMain.OutLog("        " + (i + 1).ToString()
                                                    + ". err code  = " + err_info.errcode.ToString());
                                        formMain.OutLog("           err_text  = " + Marshal.PtrToStringAnsi(err_info.errtext));
                                }
                        }
                }
                
                // TCJ_INFO
                private static void setup_cj_info(ref INFO.TCJ_INFO info)
                {
                        // Fills info with twelve attributes, indices 0 to 11 in order, matching
                        // the count passed to DshInitTCJ_INFO and the cases in disp_S14F9. Each
                        // nested structure is initialized with a count, given that many Put calls,
                        // attached to info by index, and then freed with its matching Free call
                        // before the local is reused.
                        int i;
                        // Reused for attributes 1 and 2, and freed after each attachment.
                        INFO.TCJ_TEXT_INFO idinfo = new INFO.TCJ_TEXT_INFO();
                        // Reused for attributes 4, 5 and 7; each time it is freed with the Free
                        // variant that matches the element type put into it.
                        INFO.TVOID_LIST list = new INFO.TVOID_LIST();
                        INFO.TMTRL_OUT_STAT mtrl_stat = new INFO.TMTRL_OUT_STAT();
                        INFO.TMTRL_OUT_SPEC mtrl_spec = new INFO.TMTRL_OUT_SPEC();
                        INFO.TPAUSE_EVENT pse_event = new INFO.TPAUSE_EVENT();
                        INFO.TCTRL_SPEC ctrl_spec = new INFO.TCTRL_SPEC();
                        INFO.TPRJ_STATE_LIST pst_event = new INFO.TPRJ_STATE_LIST();

                        // INFO
                        LIB.DshInitTCJ_INFO(ref info,       // dsh_CJ_INFO
                                            OBJID,          // objid
                                            OBJSPEC,        // objspec
                                            OBJTYPE,        // objtype  
                                            12);            // attr count

                        // data 0
                        LIB.DshPutTCJ_ATTR_INFO(ref info,
                                                0,          // index
                                                CJID);

                        // data 1
                        LIB.DshInitTCJ_TEXT_INFO(ref idinfo, 1);        // count
                        // Init set the count to 1, so exactly one id is put.
                        LIB.DshPutTCJ_TEXT_INFO(ref idinfo, CARID);     // carrierid
                        LIB.DshPutTCJ_ATTR_INFO(ref info,
                                                1,                      // index
                                                ref idinfo);
                        // Released right after being attached, before the next attribute
                        // initializes it again.
                        LIB.DshFreeTCJ_TEXT_INFO(ref idinfo);

                        // data 2
                        LIB.DshInitTCJ_TEXT_INFO(ref idinfo, 1);        // count
                        // Same single-entry pattern as the carrier list, this time with the
                        // process job id.
                        LIB.DshPutTCJ_TEXT_INFO(ref idinfo, PJID);     // prjobid
                        LIB.DshPutTCJ_ATTR_INFO(ref info,
                                                2,                      // index
                                                ref idinfo);
                        LIB.DshFreeTCJ_TEXT_INFO(ref idinfo);

                        // data 3
                        LIB.DshPutTCJ_ATTR_INFO(ref info,
                                                3,                      // index
                                                DC_PLAN);               // plan 

                        // data 4
                        LIB.DshInitTVOID_LIST(ref list, 1);      // count

                        // A fresh struct so that no earlier contents remain before Init.
                        mtrl_stat = new INFO.TMTRL_OUT_STAT();
                        // Status 3, carrier CARID and a slot count of 25, which the loop below
                        // fills with exactly 25 ids.
                        LIB.DshInitTMTRL_OUT_STAT(
                                                ref mtrl_stat,
                                                3,              // ack material_out_status
                                                CARID,
                                                25);            // count
                        // Slot ids run from 1 to 25 (i + 1 for i = 0 to 24).
                        for (i = 0; i < 25; i++) {
                                LIB.DshPutTMTRL_OUT_STAT(ref mtrl_stat, (i + 1));
                        }

                        // Becomes the single element of list, whose count was set to 1 above.
                        LIB.DshPutTVOID_LIST_TMTRL_OUT_STAT(ref list, ref mtrl_stat);
                        LIB.DshPutTCJ_ATTR_INFO(ref info,
                                                4,                      // index
                                                ref list);              // material out info
                        // Frees list with the TMTRL_OUT_STAT variant, matching what was put into
                        // it.
                        LIB.DshFreeTVOID_LIST_TMTRL_OUT_STAT(ref list);


                        // data 5
                        LIB.DshInitTVOID_LIST(ref list, 1);      // count

                        mtrl_spec = new INFO.TMTRL_OUT_SPEC();
                        // Source CARID and destination CARID2, each with a slot count of 25 that
                        // the two loops below fill.
                        LIB.DshInitTMTRL_OUT_SPEC(ref mtrl_spec,
                                                  CARID,        // source carier id
                                                  25,           // source slot number
                                                  CARID2,       // destnation carier id
                                                  25);          // destnation slot number
                        // Source slots 1 to 25.
                        for (i = 0; i < 25; i++) {
                                LIB.DshPutTMTRL_OUT_SPECSrc(ref mtrl_spec, (i + 1));
                        }
                        // Destination slots i + 50, which gives 50 to 74 for i = 0 to 24.
                        for (i = 0; i < 25; i++) {
                                LIB.DshPutTMTRL_OUT_SPECDst(ref mtrl_spec, (i + 50));
                        }
                        // Single element of the reinitialized one-entry list.
                        LIB.DshPutTVOID_LIST_TMTRL_OUT_SPEC(ref list, ref mtrl_spec);
                        LIB.DshPutTCJ_ATTR_INFO(ref info,
                                                5,                      // index
                                                ref list);              // metrial out spec
                        // The TMTRL_OUT_SPEC variant, matching this list's contents.
                        LIB.DshFreeTVOID_LIST_TMTRL_OUT_SPEC(ref list);

                        // data 6
                        LIB.DshInitTPAUSE_EVENT(ref pse_event, 1);       // count
                        // The single ceid matches the count of 1 passed to DshInitTPAUSE_EVENT.
                        LIB.DshPutTPAUSE_EVENT(ref pse_event, (int)PEVENT);   // ceid
                        LIB.DshPutTCJ_ATTR_INFO(ref info,
                                                6,                      // index
                                                ref pse_event);         // pause event
                        LIB.DshFreeTPAUSE_EVENT(ref pse_event);

                        // data 7
                        LIB.DshInitTVOID_LIST(ref list, 1);      // count

                        // Reset before Init, like the other structures that are rebuilt here.
                        ctrl_spec = new INFO.TCTRL_SPEC();
                        // Declares one control rule and one out rule, and exactly one
                        // DshPutTCTRL_RULE and one DshPutTOUT_RULE follow.
                        LIB.DshInitTCTRL_SPEC(ref ctrl_spec,
                                              PJID,             // process job id
                                              1,                // ctrl rule count
                                              1);               // out rule count
                        // Uses format ICODE_A; the number 10 equals the length of "CTRL VALUE".
                        LIB.DshPutTCTRL_RULE(ref ctrl_spec, 
                                              "RULE_NAME",      // name
                                              HSMS.ICODE_A,     // fmt
                                              10,               // value
                                              "CTRL VALUE");

                        // Status 5 with format ICODE_A; the number 9 equals the length of
                        // "OUT_VALUE".
                        LIB.DshPutTOUT_RULE(ref ctrl_spec, 
                                              5,                // status
                                              HSMS.ICODE_A,     // fmt
                                              9,                // value
                                              "OUT_VALUE");

                        // Wraps the spec as the only element of list.
                        LIB.DshPutTVOID_LIST_TCTRL_SPEC(ref list, ref ctrl_spec);

                        LIB.DshPutTCJ_ATTR_INFO(ref info,
                                                7,              // index
                                                ref list);      // control spec

                        // The TCTRL_SPEC variant, matching this list's contents.
                        LIB.DshFreeTVOID_LIST_TCTRL_SPEC(ref list);

                        // data 8
                        LIB.DshPutTCJ_ATTR_INFO(ref info,
                                                8,              // index
                                                1);             // order mgmt

                        // data 9
                        LIB.DshInitTPRJ_STATE_LIST(ref pst_event, 1);        // count
                        // The only entry: process job PJID with state 4, which disp_S14F9 reads
                        // back through the parallel id and state arrays.
                        LIB.DshPutTPRJ_STATE_LIST(
                                              ref pst_event,
                                              PJID,             // process job id
                                              4);               // state

                        LIB.DshPutTCJ_ATTR_INFO(ref info,
                                                9,              // index
                                                ref pst_event); // process job state
                        // Freed after attachment. Attributes 8, 10 and 11 that follow take scalar
                        // values and need no local structure or Free.
                        LIB.DshFreeTPRJ_STATE_LIST(ref pst_event);
                        

                        // data 10
                        LIB.DshPutTCJ_ATTR_INFO(ref info,
                                                10,             // index
                                                true);          // control job cancelable

                        // data 11
                        LIB.DshPutTCJ_ATTR_INFO(ref info,
                                                11,             // index
                                                3);             // control job state
                }
        }
}
