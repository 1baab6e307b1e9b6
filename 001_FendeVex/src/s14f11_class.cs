/*
 * Builds, sends, receives and logs stream 14 function 11 messages and their function 12 replies
 * through the API, LIB and HSMS calls. For an outgoing request, send_req has setup_cj_info fill a
 * TCJ_INFO with fixed constants, encodes it into a 4096-byte unmanaged buffer, sends it, logs it
 * through disp_S14F11, then frees the buffer and the structure. For an incoming request, recv_req
 * decodes and logs it, then always sends a function 12 reply whose objack is ACK or NAK depending
 * on the decode result. recv_rsp decodes a function 12 reply and logs its ack and error list. The
 * only state shared between calls is trid_send.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s14f11_class
    {
        /// <summary>
        /// Size in bytes of each unmanaged message buffer allocated here; the encoders get it as
        /// their limit, and the length they report through mlen is what goes into the message.
        /// </summary>
        private const int BUFF_SIZE = 4096;
        /// <summary>
        /// Shared by every send_req call and passed by reference to D_SendRequest, so that call can
        /// write back into it.
        /// </summary>
        private static int trid_send = 0;
        /// <summary>
        /// Fixed values used by setup_cj_info: OBJID and OBJSPEC go to the init call, and the
        /// others become attribute values or nested entries.
        /// </summary>
        private static string OBJSPEC = "ABCDEF";
        private static string OBJID = "ObjID";
        private static string CJID = "CJ-001";
        private static string CARID = "CARD-01";
        private static string CARID2 = "CARD-02";
        private static string PJID = "PJ-001";
        private static string DC_PLAN = "PLAN1";
        /// <summary>
        /// The single event id put into attribute 6; the cast to int when it is stored keeps 15829
        /// unchanged.
        /// </summary>
        private static UInt32 PEVENT = 15829;

        /// <summary>
        /// objack values for the function 12 reply: ACK (0) after a successful decode, NAK (1)
        /// after a failed one.
        /// </summary>
        private static int ACK = 0;
        private static int NAK = 1;

        /* Send S14F11 */
        public static int send_req()
        {
            // Returns 0 on success, or else the nonzero code of whichever step failed first, the
            // encoder or D_SendRequest.
            int ret;
            int mlen = 0;
            INFO.TCJ_INFO tcjinfo = new INFO.TCJ_INFO();

            DSHMSG dmsg = new DSHMSG();
            // The encoder writes into this unmanaged buffer. It is freed at the end on every path,
            // so any new early return would have to free it too.
            IntPtr smsg = Marshal.AllocCoTaskMem(BUFF_SIZE);

            // Binds the buffer and its capacity to dmsg with 14, 11 and the flag 1; the reply path
            // in recv_req passes 0 in that position instead.
            comm_lib.set_dshmsg(ref dmsg, 14, 11, 1, smsg, BUFF_SIZE);

            // Must run before encoding, because the encoder reads the attributes it stores in
            // tcjinfo.
            setup_cj_info(ref tcjinfo);

            // On success mlen receives the number of bytes written, which then becomes
            // dmsg.length. A nonzero result skips the send and is returned as it is.
            ret = API.DSH_EncodeS14F11(smsg, BUFF_SIZE, ref tcjinfo, ref mlen);
            if (ret == 0)
            {
                dmsg.length = mlen;

                // ret is overwritten by the send result, so a failed send returns the HSMS code
                // rather than the encoder's 0.
                ret = HSMS.D_SendRequest(comm_lib.dvno, ref dmsg, ref trid_send);
                // The structure is logged only after a successful send, and it is the same data
                // that was encoded.
                if (ret == 0)
                    disp_S14F11("S14F11 sent", ref tcjinfo);
                else
                    formMain.OutLog("      S14F11 send request error");
            }
            else
                formMain.OutLog("    S14F11 Send - Encode Error");

            // Both releases run whether encoding or sending failed. tcjinfo is released last,
            // after disp_S14F11 has finished reading its native data.
            Marshal.FreeCoTaskMem(smsg);
            LIB.DshFreeTCJ_INFO(ref tcjinfo);

            return ret;
        }

        /// <summary>
        /// Handles an incoming function 11 message identified by trid and always answers with
        /// function 12; returns the result of D_SendResponse.
        /// </summary>
        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ret;
            int mlen = 0;
            int ack;

            INFO.TCJ_INFO tcjinfo = new INFO.TCJ_INFO();

            // On success, the decoder fills tcjinfo with native data that is released by
            // DshFreeTCJ_INFO at the end of this method.
            ret = API.DSH_DecodeS14F11(smsg.buffer, smsg.length, ref tcjinfo);
            if (ret == 0)
            {
                disp_S14F11("S14F11 rcvd", ref tcjinfo);
                // A successful decode is acknowledged with 0; any decoder error leads to NAK (1)
                // below, and the reply is still sent.
                ack = ACK;
            }
            else
            {
                formMain.OutLog("----- S14F11 rcvd");
                formMain.OutLog("      DSH_DecodeS14F11() error");
                ack = NAK;
            }

            // Only objack is set explicitly before the reply is encoded.
            INFO.TOBJ_ERR_INFO erinfo = new INFO.TOBJ_ERR_INFO();
            erinfo.objack = ack;
            DSHMSG dmsg = new DSHMSG();
            IntPtr rmsg = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref dmsg, 14, 12, 0, rmsg, BUFF_SIZE);

            // Both the decoded tcjinfo and the erinfo ack go to the encoder; mlen becomes the
            // reply length.
            API.DSH_EncodeS14F12(rmsg, BUFF_SIZE, ref tcjinfo, ref erinfo, ref mlen);
            dmsg.length = mlen;

            // Answers on the transaction id of the received request; ret now holds the send
            // result, not the decode result.
            ret = HSMS.D_SendResponse(ref dmsg, trid);
            // Logged whether or not the send succeeded.
            disp_TOBJ_ERR_INFO("S14F12 sent", ref tcjinfo, ref erinfo);

            // The buffer and both structures are released on every path through this method.
            Marshal.FreeCoTaskMem(rmsg);
            LIB.DshFreeTOBJ_ERR_INFO(ref erinfo);
            LIB.DshFreeTCJ_INFO(ref tcjinfo);

            return ret;
        }

        /// <summary>
        /// Decodes a function 12 reply into erinfo, logs its ack and errors on success or two error
        /// lines on failure, and returns the decoder's code.
        /// </summary>
        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int ret;

            INFO.TOBJ_S14_ERR_INFO erinfo = new INFO.TOBJ_S14_ERR_INFO();

            ret = API.DSH_DecodeS14F12(smsg.buffer, smsg.length, ref erinfo);
            if (ret == 0)
                disp_TOBJ_S14_ERR_INFO("S14F12 rcvd", ref erinfo);
            else
            {
                formMain.OutLog("----- S14F12 rcvd");
                formMain.OutLog("      DSH_DecodeS14F12() eror");
            }

            return ret;
        }

        /// <summary>
        /// Logs each attribute of info by its attrid_index. Each index from 0 to 11 has its own
        /// data layout, matching what setup_cj_info stores under the same index, and any other
        /// index logs only its attrid.
        /// </summary>
        private static void disp_S14F11(string title, ref INFO.TCJ_INFO info)
        {
            int i, j, k;

            INFO.TOBJ_ATTR_INFO attr = new INFO.TOBJ_ATTR_INFO();
            INFO.TVOID_LIST vlist = new INFO.TVOID_LIST();

            // 256-byte scratch area that dsh_edit_vdval fills with the text form of rule values in
            // case 7; it is freed once after all attributes.
            IntPtr dval = Marshal.AllocCoTaskMem(256);

            formMain.OutLog("----- " + title);
            formMain.OutLog("     objspec    = " + Marshal.PtrToStringAnsi(info.objspec));
            formMain.OutLog("     objtype    = " + Marshal.PtrToStringAnsi(info.objtype));
            formMain.OutLog("     attr count = " + info.attr_count.ToString());
            if (info.attr_count > 0)
            {
                // attr_list points to a native array of attr_count pointers, one per attribute
                // structure; Marshal.Copy brings the pointers into managed memory so each can be
                // unmarshalled.
                IntPtr[] pdata = new IntPtr[info.attr_count];
                Marshal.Copy(info.attr_list, pdata, 0, info.attr_count);

                for (i = 0; i < info.attr_count; i++)
                {
                    // PtrToStructure copies the native structure into a managed value, but its
                    // pointer fields still refer to memory owned by the library.
                    attr = (INFO.TOBJ_ATTR_INFO)Marshal.PtrToStructure(pdata[i], typeof(INFO.TOBJ_ATTR_INFO));
                    formMain.OutLog("      " + (i + 1).ToString() + ". attrid    = " + Marshal.PtrToStringAnsi(attr.attrid));

                    INFO.TCJ_TEXT_INFO text;
                    IntPtr[] ppd;
                    INFO.TMTRL_OUT_STAT mtrlstat;
                    IntPtr[] pdt;
                    int[] pi;
                    INFO.TMTRL_OUT_SPEC outspec;
                    IntPtr[] pdts;
                    INFO.TPAUSE_EVENT pe;
                    INFO.TCTRL_SPEC cs;
                    INFO.TCTRL_RULE cr;
                    INFO.TOUT_RULE or;
                    IntPtr[] prd, pod;
                    INFO.TPRJ_STATE_LIST ps;
                    IntPtr[] pdp;
                    int[] pip;
                    int iboolval;
                    int istate;

                    switch (attr.attrid_index)
                    {
                        // Indexes 0 and 3 keep a pointer to an ANSI string directly in attrdata.
                        case 0:
                            formMain.OutLog("          objid    = " + Marshal.PtrToStringAnsi(attr.attrdata));
                            break;
                        // attrdata points to a text list of text_count string pointers at
                        // text_list. With the single CARID from setup_cj_info this logs count 1
                        // and one line.
                        case 1:
                            text = new INFO.TCJ_TEXT_INFO();
                            text = (INFO.TCJ_TEXT_INFO)Marshal.PtrToStructure(attr.attrdata, typeof(INFO.TCJ_TEXT_INFO));
                            formMain.OutLog("          carid count = " + text.text_count.ToString());
                            if (text.text_count > 0)
                            {
                                ppd = new IntPtr[text.text_count];
                                Marshal.Copy(text.text_list, ppd, 0, text.text_count);
                                for (j = 0; j < text.text_count; j++)
                                    formMain.OutLog("            " + (j + 1).ToString() + ". " + Marshal.PtrToStringAnsi(ppd[j]));
                            }
                            break;
                        // Same text-list layout as index 1; setup_cj_info puts the single PJID
                        // here.
                        case 2:
                            text = (INFO.TCJ_TEXT_INFO)Marshal.PtrToStructure(attr.attrdata, typeof(INFO.TCJ_TEXT_INFO));
                            formMain.OutLog("          pjid  count = " + text.text_count.ToString());
                            if (text.text_count > 0)
                            {
                                ppd = new IntPtr[text.text_count];
                                Marshal.Copy(text.text_list, ppd, 0, text.text_count);
                                for (j = 0; j < text.text_count; j++)
                                    formMain.OutLog("            " + (j + 1).ToString() + ". " + Marshal.PtrToStringAnsi(ppd[j]));
                            }
                            break;
                        case 3:
                            formMain.OutLog("          plan     = " + Marshal.PtrToStringAnsi(attr.attrdata));
                            break;
                        // attrdata points to a TVOID_LIST whose entries point to
                        // material-out-status structures, each with its own int slot array. For
                        // setup_cj_info's values this logs one entry with 25 slots numbered 1 to
                        // 25.
                        case 4:         // TMTRL_OUT_STAT
                            mtrlstat = new INFO.TMTRL_OUT_STAT();
                            vlist = (INFO.TVOID_LIST)Marshal.PtrToStructure(attr.attrdata, typeof(INFO.TVOID_LIST));
                            formMain.OutLog("          count = " + vlist.count.ToString());
                            if (vlist.count > 0)
                            {
                                pdt = new IntPtr[vlist.count];
                                Marshal.Copy(vlist.void_list, pdt, 0, vlist.count);
                                for (j = 0; j < vlist.count; j++)
                                {
                                    // Each element of pdt is a separate native structure, so each
                                    // one is unmarshalled on its own.
                                    mtrlstat = (INFO.TMTRL_OUT_STAT)Marshal.PtrToStructure(pdt[j], typeof(INFO.TMTRL_OUT_STAT));
                                    formMain.OutLog("          " + (j + 1).ToString() + ". status    = " + mtrlstat.mtrl_status.ToString());
                                    formMain.OutLog("             carid     = " + Marshal.PtrToStringAnsi(mtrlstat.carid));
                                    formMain.OutLog("             slot count= " + mtrlstat.slot_count.ToString());
                                    if (mtrlstat.slot_count > 0)
                                    {
                                        pi = new int[mtrlstat.slot_count];
                                        // slotid_list is a native array of 32-bit ints, so copying
                                        // into int[] reads exactly slot_count values.
                                        Marshal.Copy(mtrlstat.slotid_list, pi, 0, mtrlstat.slot_count);
                                        for (k = 0; k < mtrlstat.slot_count; k++)
                                            formMain.OutLog("             " + (k + 1).ToString() + ". " + pi[k].ToString());
                                    }
                                }
                            }
                            break;
                        // Each entry holds a source carrier and a destination carrier, each with
                        // its own slot array. From setup_cj_info the source slots are 1 to 25 and
                        // the destination slots 50 to 74.
                        case 5:             // TMTRL_OUT_SPEC
                            outspec = new INFO.TMTRL_OUT_SPEC();
                            vlist = (INFO.TVOID_LIST)Marshal.PtrToStructure(attr.attrdata, typeof(INFO.TVOID_LIST));
                            formMain.OutLog("          count = " + vlist.count.ToString());
                            if (vlist.count > 0)
                            {
                                pdts = new IntPtr[vlist.count];
                                Marshal.Copy(vlist.void_list, pdts, 0, vlist.count);

                                for (j = 0; j < vlist.count; j++)
                                {
                                    outspec = (INFO.TMTRL_OUT_SPEC)Marshal.PtrToStructure(pdts[j], typeof(INFO.TMTRL_OUT_SPEC));
                                    formMain.OutLog("          " + (j + 1).ToString() + ". src carid = " + Marshal.PtrToStringAnsi(outspec.src_carid));
                                    formMain.OutLog("             slot count= " + outspec.src_slot_count.ToString());
                                    if (outspec.src_slot_count > 0)
                                    {
                                        pi = new int[outspec.src_slot_count];
                                        Marshal.Copy(outspec.src_slotid_list, pi, 0, outspec.src_slot_count);
                                        for (k = 0; k < outspec.src_slot_count; k++)
                                            formMain.OutLog("             " + (k + 1).ToString() + ". " + pi[k].ToString());
                                    }

                                    formMain.OutLog("             dst carid = " + Marshal.PtrToStringAnsi(outspec.dst_carid));
                                    formMain.OutLog("             slot count= " + outspec.dst_slot_count.ToString());
                                    // The destination array is checked separately; an entry may
                                    // have source slots but no destination slots, or the reverse.
                                    if (outspec.dst_slot_count > 0)
                                    {
                                        pi = new int[outspec.dst_slot_count];
                                        Marshal.Copy(outspec.dst_slotid_list, pi, 0, outspec.dst_slot_count);
                                        for (k = 0; k < outspec.dst_slot_count; k++)
                                            formMain.OutLog("             " + (k + 1).ToString() + ". " + pi[k].ToString());
                                    }
                                }
                            }
                            break;
                        // Here attrdata points straight to one pause-event structure, not to a
                        // TVOID_LIST. Its ceid_list is an int array of ce_count entries, which is
                        // one entry holding 15829 when built by setup_cj_info.
                        case 6:             // TPAUSE_EVENT
                            pe = new INFO.TPAUSE_EVENT();
                            pe = (INFO.TPAUSE_EVENT)Marshal.PtrToStructure(attr.attrdata, typeof(INFO.TPAUSE_EVENT));
                            formMain.OutLog("        count = " + pe.ce_count.ToString());
                            if (pe.ce_count > 0)
                            {
                                pi = new int[pe.ce_count];
                                Marshal.Copy(pe.ceid_list, pi, 0, pe.ce_count);
                                for (j = 0; j < pe.ce_count; j++)
                                    formMain.OutLog("        " + (j + 1).ToString() + ". ceid  = " + pi[j].ToString());
                            }
                            break;
                        // Each control spec entry holds two nested pointer arrays, control rules
                        // and output rules. Rule values carry a format code, so dsh_edit_vdval
                        // renders them as text into dval before they are logged.
                        case 7:             // TCTRL_SPEC
                            cs = new INFO.TCTRL_SPEC();
                            cr = new INFO.TCTRL_RULE();
                            or = new INFO.TOUT_RULE();

                            vlist = (INFO.TVOID_LIST)Marshal.PtrToStructure(attr.attrdata, typeof(INFO.TVOID_LIST));
                            formMain.OutLog("          count = " + vlist.count.ToString());
                            if (vlist.count > 0)
                            {
                                pdt = new IntPtr[vlist.count];
                                Marshal.Copy(vlist.void_list, pdt, 0, vlist.count);
                                for (j = 0; j < vlist.count; j++)
                                {
                                    cs = (INFO.TCTRL_SPEC)Marshal.PtrToStructure(pdt[j], typeof(INFO.TCTRL_SPEC));
                                    formMain.OutLog("        " + (j + 1).ToString() + ". prjob = "
                                                    + Marshal.PtrToStringAnsi(cs.prjobid));

                                    formMain.OutLog("          ctrl rule count= " + cs.ctrl_rule_count.ToString());
                                    // Allocated before the count check; a count of 0 yields an
                                    // empty array and skips the copy.
                                    prd = new IntPtr[cs.ctrl_rule_count];
                                    if (cs.ctrl_rule_count > 0)
                                    {
                                        Marshal.Copy(cs.ctrl_rule_list, prd, 0, cs.ctrl_rule_count);
                                        for (k = 0; k < cs.ctrl_rule_count; k++)
                                        {
                                            cr = (INFO.TCTRL_RULE)Marshal.PtrToStructure(prd[k], typeof(INFO.TCTRL_RULE));
                                            formMain.OutLog("            " + (k + 1).ToString() + ". name   = "
                                                            + Marshal.PtrToStringAnsi(cr.name));

                                            // dval is reused for every value, so each rendering
                                            // replaces the previous text, which is why it is read
                                            // right after.
                                            LIB.dsh_edit_vdval(dval, cr.fmt, cr.value, 0);
                                            formMain.OutLog("               value  = " + Marshal.PtrToStringAnsi(dval));
                                        }
                                    }

                                    formMain.OutLog("          out rule count = " + cs.out_rule_count.ToString());
                                    if (cs.out_rule_count > 0)
                                    {
                                        pod = new IntPtr[cs.out_rule_count];
                                        Marshal.Copy(cs.out_rule_list, pod, 0, cs.out_rule_count);

                                        for (k = 0; k < cs.out_rule_count; k++)
                                        {
                                            // Output rules log a numeric status instead of a name,
                                            // then their value is rendered through the same dval
                                            // area.
                                            or = (INFO.TOUT_RULE)Marshal.PtrToStructure(pod[k], typeof(INFO.TOUT_RULE));
                                            formMain.OutLog("            " + (k + 1).ToString() + ". status = "
                                                            + or.status.ToString());
                                            LIB.dsh_edit_vdval(dval, or.fmt, or.value, 0);
                                            formMain.OutLog("               value  = " + Marshal.PtrToStringAnsi(dval));
                                        }
                                    }
                                }
                            }
                            break;
                        // Cases 8, 10 and 11 keep the value in the attrdata pointer field itself,
                        // not in memory it points to. In a 64-bit process, the explicit
                        // IntPtr-to-int conversion throws OverflowException if the value falls
                        // outside the int range.
                        case 8:     // TCTRL_ORDER_MGMT
                            formMain.OutLog("        order mgmt   = " + (int)attr.attrdata);
                            break;
                        // prj_list and state_list are parallel native arrays of prj_count entries,
                        // a string pointer and an int state per project job, paired by position;
                        // setup_cj_info's values give PJID with state 4.
                        case 9:     // TPRJ_STATE_LIST
                            ps = new INFO.TPRJ_STATE_LIST();
                            ps = (INFO.TPRJ_STATE_LIST)Marshal.PtrToStructure(attr.attrdata, typeof(INFO.TPRJ_STATE_LIST));
                            formMain.OutLog("        prj count =" + ps.prj_count);
                            if (ps.prj_count > 0)
                            {
                                pdp = new IntPtr[ps.prj_count];
                                Marshal.Copy(ps.prj_list, pdp, 0, ps.prj_count);
                                pip = new int[ps.prj_count];
                                Marshal.Copy(ps.state_list, pip, 0, ps.prj_count);
                                for (j = 0; j < ps.prj_count; j++)
                                {
                                    formMain.OutLog("        " + (j + 1).ToString() + ". prjobid = " + Marshal.PtrToStringAnsi(pdp[j]));
                                    formMain.OutLog("           state    = " + pip[j].ToString());
                                }
                            }
                            break;
                        case 10:    // True/False
                            iboolval = (int)attr.attrdata;
                            formMain.OutLog("        true/false = " + iboolval.ToString());
                            break;
                        case 11:    // STATE
                            istate = (int)attr.attrdata;
                            formMain.OutLog("        state      = " + istate.ToString());
                            break;
                    }
                }
            }

            // Released once after all attributes are shown; nothing reads dval after this point.
            Marshal.FreeCoTaskMem(dval);
        }

        /// <summary>
        /// Logs objack and each error entry of a decoded reply; err_list is a native array of
        /// err_count pointers to structures, each with a code and an ANSI text pointer.
        /// </summary>
        private static void disp_TOBJ_S14_ERR_INFO(string title, ref INFO.TOBJ_S14_ERR_INFO info)
        {
            int i;
            INFO.TERR_INFO err = new INFO.TERR_INFO();

            formMain.OutLog("----- " + title);
            formMain.OutLog("      objack    = " + info.objack.ToString());
            formMain.OutLog("      err_count = " + info.err_count.ToString());
            if (info.err_count > 0)
            {
                IntPtr[] pinf = new IntPtr[info.err_count];
                Marshal.Copy(info.err_list, pinf, 0, info.err_count);

                for (i = 0; i < info.err_count; i++)
                {
                    err = (INFO.TERR_INFO)Marshal.PtrToStructure(pinf[i], typeof(INFO.TERR_INFO));
                    formMain.OutLog("        " + (i + 1).ToString() + ". err code  = " + err.errcode.ToString());
                    formMain.OutLog("           err_text  = " + Marshal.PtrToStringAnsi(err.errtext));
                }
            }
        }

        /// <summary>
        /// Logs the objack and error entries of erinfo, the reply structure built in recv_req, so
        /// the ack shown is the 0 or 1 from ACK or NAK.
        /// </summary>
        private static void disp_TOBJ_ERR_INFO(string title, ref INFO.TCJ_INFO info, ref INFO.TOBJ_ERR_INFO erinfo)
        {
            int i;
            INFO.TERR_INFO err = new INFO.TERR_INFO();

            formMain.OutLog("----- " + title);
            formMain.OutLog("      objack = " + erinfo.objack.ToString());
            formMain.OutLog("      err_count = " + erinfo.err_count.ToString());
            if (erinfo.err_count > 0)
            {
                IntPtr[] pinf = new IntPtr[erinfo.err_count];
                Marshal.Copy(erinfo.err_list, pinf, 0, erinfo.err_count);

                for (i = 0; i < erinfo.err_count; i++)
                {
                    err = (INFO.TERR_INFO)Marshal.PtrToStructure(pinf[i], typeof(INFO.TERR_INFO));
                    formMain.OutLog("        " + (i + 1).ToString() + ". err code  = " + err.errcode.ToString());
                    formMain.OutLog("           err_text  = " + Marshal.PtrToStringAnsi(err.errtext));
                }
            }
        }

        /// <summary>
        /// Fills info with 12 attributes, indexes 0 through 11, in order. For nested values the
        /// steps are: initialize a temporary, put entries, attach it with DshPutTCJ_ATTR_INFO, then
        /// free it with the matching call before the same variable is initialized again.
        /// </summary>
        private static void setup_cj_info(ref INFO.TCJ_INFO info)
        {
            int i;

            INFO.TCJ_TEXT_INFO text = new INFO.TCJ_TEXT_INFO();
            INFO.TVOID_LIST vlist = new INFO.TVOID_LIST();
            INFO.TMTRL_OUT_STAT mtrlstat = new INFO.TMTRL_OUT_STAT();
            INFO.TMTRL_OUT_SPEC outspec = new INFO.TMTRL_OUT_SPEC();
            INFO.TPAUSE_EVENT pe = new INFO.TPAUSE_EVENT();
            INFO.TCTRL_SPEC cs = new INFO.TCTRL_SPEC();
            INFO.TPRJ_STATE_LIST ps = new INFO.TPRJ_STATE_LIST();

            // 12 equals the number of attribute indexes filled below, 0 through 11.
            LIB.DshInitTCJ_INFO(ref info, OBJID, OBJSPEC, "", 12);

            LIB.DshPutTCJ_ATTR_INFO(ref info, 0, CJID);

            LIB.DshInitTCJ_TEXT_INFO(ref text, 1);
            LIB.DshPutTCJ_TEXT_INFO(ref text, CARID);
            LIB.DshPutTCJ_ATTR_INFO(ref info, 1, ref text);
            LIB.DshFreeTCJ_TEXT_INFO(ref text);

            LIB.DshInitTCJ_TEXT_INFO(ref text, 1);
            LIB.DshPutTCJ_TEXT_INFO(ref text, PJID);
            LIB.DshPutTCJ_ATTR_INFO(ref info, 2, ref text);
            LIB.DshFreeTCJ_TEXT_INFO(ref text);

            LIB.DshPutTCJ_ATTR_INFO(ref info, 3, DC_PLAN);

            // One-entry list for attribute 4; its single material-out-status item is built next.
            LIB.DshInitTVOID_LIST(ref vlist, 1);

            mtrlstat = new INFO.TMTRL_OUT_STAT();
            // The 25 here matches the 25 slot ids the loop puts, 1 through 25 (i + 1 for i from 0
            // to 24).
            LIB.DshInitTMTRL_OUT_STAT(ref mtrlstat, 3, CARID, 25);
            for (i = 0; i < 25; i++)
                LIB.DshPutTMTRL_OUT_STAT(ref mtrlstat, i + 1);

            LIB.DshPutTVOID_LIST_TMTRL_OUT_STAT(ref vlist, ref mtrlstat);
            LIB.DshPutTCJ_ATTR_INFO(ref info, 4, ref vlist);
            // The list is freed with the variant that matches the type of entry it holds; the
            // TMTRL_OUT_SPEC and TCTRL_SPEC lists below do the same.
            LIB.DshFreeTVOID_LIST_TMTRL_OUT_STAT(ref vlist);

            LIB.DshInitTVOID_LIST(ref vlist, 1);

            outspec = new INFO.TMTRL_OUT_SPEC();
            // Source and destination are each sized for 25 slots; the loops put source ids 1 to 25
            // and destination ids 50 to 74 (i + 50 for i from 0 to 24).
            LIB.DshInitTMTRL_OUT_SPEC(ref outspec, CARID, 25, CARID2, 25);
            for (i = 0; i < 25; i++)
                LIB.DshPutTMTRL_OUT_SPECSrc(ref outspec, i + 1);
            for (i = 0; i < 25; i++)
                LIB.DshPutTMTRL_OUT_SPECDst(ref outspec, i + 50);

            LIB.DshPutTVOID_LIST_TMTRL_OUT_SPEC(ref vlist, ref outspec);
            LIB.DshPutTCJ_ATTR_INFO(ref info, 5, ref vlist);
            LIB.DshFreeTVOID_LIST_TMTRL_OUT_SPEC(ref vlist);

            // One event slot, filled with PEVENT.
            LIB.DshInitTPAUSE_EVENT(ref pe, 1);
            LIB.DshPutTPAUSE_EVENT(ref pe, (int)PEVENT);
            LIB.DshPutTCJ_ATTR_INFO(ref info, 6, ref pe);
            LIB.DshFreeTPAUSE_EVENT(ref pe);

            LIB.DshInitTVOID_LIST(ref vlist, 1);

            cs = new INFO.TCTRL_SPEC();
            // The two 1 arguments match the single control-rule put and the single output-rule put
            // that follow.
            LIB.DshInitTCTRL_SPEC(ref cs, PJID, 1, 1);

            LIB.DshPutTCTRL_RULE(ref cs, "RULE_NAME", HSMS.ICODE_A, 10, "CTRL VALUE");
            LIB.DshPutTOUT_RULE(ref cs, 5, HSMS.ICODE_A, 11, "OUT_VALUE");

            LIB.DshPutTVOID_LIST_TCTRL_SPEC(ref vlist, ref cs);
            LIB.DshPutTCJ_ATTR_INFO(ref info, 7, ref vlist);
            LIB.DshFreeTVOID_LIST_TCTRL_SPEC(ref vlist);

            // Indexes 8, 10 and 11 take plain values (1, true, 3), which disp_S14F11 later reads
            // straight out of attrdata.
            LIB.DshPutTCJ_ATTR_INFO(ref info, 8, 1);

            // One project-job entry pairs PJID with state 4.
            LIB.DshInitTPRJ_STATE_LIST(ref ps, 1);
            LIB.DshPutTPRJ_STATE_LIST(ref ps, PJID, 4);
            LIB.DshPutTCJ_ATTR_INFO(ref info, 9, ref ps);
            LIB.DshFreeTPRJ_STATE_LIST(ref ps);

            LIB.DshPutTCJ_ATTR_INFO(ref info, 10, true);
            LIB.DshPutTCJ_ATTR_INFO(ref info, 11, 3);
        }
    }
}
