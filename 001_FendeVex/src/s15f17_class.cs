/*
 * Handles the S15F17 / S15F18 exchange in both directions. send_req encodes an S15F17 from RCPSPEC
 * and RCPSECCODE and sends it as a request. recv_req decodes an incoming S15F17 and always answers
 * with an S15F18 built from the fixed section, attribute and error values. recv_rsp decodes an
 * S15F18 reply. Each path fills an INFO structure through LIB calls, encodes or decodes it with
 * API against a BUFF_SIZE unmanaged buffer, and hands the DSHMSG to HSMS, while disp_S15F17 and
 * disp_TRCP_ERR log the results by walking the native pointer lists inside the structures.
 */
using System;
using System.Runtime.InteropServices;


namespace FendeVex
{
    class s15f17_class
    {
        /// <summary>
        /// Transaction id passed by ref to HSMS.D_SendRequest, so the call can write a value back;
        /// being static, it carries over from one send_req call to the next.
        /// </summary>
        private static int trid_send = 0;

        //========================================
        // S15F17 - define
        //
        // * S15F18 응답 송신시 변경하여 사용 한다
        //
        //========================================

        // S15F17 Header
        private static string RCPSPEC = "RCP100";	        // RCP Specifier        
        /// <summary>
        /// Sent with RCPSPEC as the S15F17 header values by send_req; recv_req does not use them,
        /// since it logs the values decoded from the incoming message instead.
        /// </summary>
        private static int RCPSECCODE = 1;		            // RCP Sec Code        

        // S15F18 Header
        private static string RCPBODY = "RCPBODY100020003000";

        // RCP Attribute
        // RCP_1 Count = 2
        private static string RCPSECNAME_1 = "RCPSEC_100";	// RCP Sec Name        
        //
        // RCP_1\RCPPARA_1 Count = 1
        private static string PARA_ATTR_11 = "RCPPARA_1";	// RCP attr ID
        private static string PARA_DATA_11 = "PARAVAL-10000";	// RCP attr data        
        //
        // RCP_1\RCPPARA_2 Count = 1
        private static string PARA_ATTR_12 = "RCPPARA_2";	// RCP attr ID
        private static string PARA_DATA_12 = "PARAVAL-20000";	// RCP attr data
        // *******
        // RCP_2 Count = 2
        private static string RCPSECNAME_2 = "RCPSEC_200";	// RCP Sec Name
        //
        // RCP_2\RCPPARA_3 Count = 1
        private static string PARA_ATTR_21 = "RCPPARA_3";	// RCP attr ID
        private static string PARA_DATA_21 = "PARAVAL-20000";	// RCP attr data  
        //
        // RCP_2\RCPPARA_4 Count = 1
        private static string PARA_ATTR_22 = "RCPPARA_4";	// RCP attr ID
        private static string PARA_DATA_22 = "PARAVAL-40000";	// RCP attr data                      
        // *********


        // on-received S15F17 ***********************
        private static int RMACK = 0;
        /// <summary>
        /// recv_req uses RMACK when the incoming S15F17 decodes with result 0 and RMNAK otherwise,
        /// then passes it to DshInitTRCP_S15F18_INFO, so a reply is still sent after a decode
        /// error.
        /// </summary>
        private static int RMNAK = 1;

        /// <summary>
        /// Returns 0 only when both the encode and the send succeed; otherwise it returns the
        /// nonzero code of the step that failed first, because a failed encode skips the send.
        /// </summary>
        public static int send_req()
        {
            int r;
            int dlen = 0;

            INFO.TRCP_RETRIEVE_INFO info;
            info = new INFO.TRCP_RETRIEVE_INFO();

            DSHMSG smsg;
            smsg = new DSHMSG();

            // Unmanaged buffer that set_dshmsg attaches to smsg and the encoder writes into; it
            // has to stay allocated until D_SendRequest returns and is released at the end on
            // every path.
            IntPtr buffp = Marshal.AllocCoTaskMem(BUFF_SIZE);
            // Stream 15, function 17; the S15F18 reply built in recv_req passes 0 where this
            // passes 1.
            comm_lib.set_dshmsg(ref smsg, 15, 17, 1, buffp, BUFF_SIZE);

            //============================
            //
            // S15F17 Message Encode
            //
            //============================

            // === S15F17 Header ===     
            LIB.DshInitTRCP_RETRIEVE_INFO(ref info, RCPSPEC, RCPSECCODE);

            // On success dlen holds the encoded byte count, which becomes smsg.length so only the
            // encoded part of the 4096-byte buffer is sent.
            r = API.DSH_EncodeS15F17(buffp, BUFF_SIZE, ref info, ref dlen);
            if (r == 0)
            {
                smsg.length = dlen;
                // Uses the device number kept in comm_lib and the shared trid_send.
                r = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (r == 0)
                {
                    disp_S15F17("S15F17 sent", RCPSPEC, RCPSECCODE);
                }
                else
                {
                    formMain.OutLog("      S15F17 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S15F17 Send - Encode Error");
            }

            Marshal.FreeCoTaskMem(buffp);

            return r;
        }


        /// <summary>
        /// Answers an incoming S15F17 identified by trid; the reply is sent whether or not the
        /// decode succeeds, and only the ack value differs. The return value is the D_SendResponse
        /// result, not the decode result.
        /// </summary>
        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int r;
            int dlen = 0;

            IntPtr recpbody = Marshal.AllocCoTaskMem(1210);

            int rm;

            //============================
            //
            // S15F17 Message Decode
            //
            //============================

            INFO.TRCP_RETRIEVE_INFO info;
            info = new INFO.TRCP_RETRIEVE_INFO();

            // === S15F17 Header ===
            r = API.DSH_DecodeS15F17(smsg.buffer, smsg.length, ref info);
            if (r == 0)
            {
                // info.rcpspec is a native string pointer filled by the decoder, read back as ANSI
                // text.
                disp_S15F17("S15F17 rcvd", Marshal.PtrToStringAnsi(info.rcpspec), info.seccode);
                rm = RMACK;
            }
            else
            {
                formMain.OutLog("----- S15F17 rcvd");
                formMain.OutLog("      DSH_DecodeS15F17() error");

                rm = RMNAK;
            }


            INFO.TRCP_S15F18_INFO erinfo;
            erinfo = new INFO.TRCP_S15F18_INFO();

            DSHMSG rmsg;
            rmsg = new DSHMSG();

            IntPtr buffp = Marshal.AllocCoTaskMem(BUFF_SIZE);
            // Stream 15, function 18, with 0 in the argument where send_req passes 1.
            comm_lib.set_dshmsg(ref rmsg, 15, 18, 0, buffp, BUFF_SIZE);

            // Besides RCPBODY and rm, the calls below add two sections and then two error entries
            // to erinfo, in that order.
            LIB.DshInitTRCP_S15F18_INFO(ref erinfo, 1, 2, RCPBODY, 0, rm, 2);

            // Each section is added with an attribute count of 2 and is followed by its two
            // attribute calls, so RCPSECNAME_1 carries PARA_ATTR_11/12 and RCPSECNAME_2 carries
            // PARA_ATTR_21/22, each value given with HSMS.ICODE_A and a length from LIB.DshStrLen.
            LIB.DshPutTRCP_S15F18_M_SECNM_INFO(ref erinfo, RCPSECNAME_1, 2);
            LIB.DshPutTRCP_M_SECNM_ATTR(ref erinfo, PARA_ATTR_11, HSMS.ICODE_A, LIB.DshStrLen(PARA_DATA_11), PARA_DATA_11);
            LIB.DshPutTRCP_M_SECNM_ATTR(ref erinfo, PARA_ATTR_12, HSMS.ICODE_A, LIB.DshStrLen(PARA_DATA_12), PARA_DATA_12);

            LIB.DshPutTRCP_S15F18_M_SECNM_INFO(ref erinfo, RCPSECNAME_2, 2);
            LIB.DshPutTRCP_M_SECNM_ATTR(ref erinfo, PARA_ATTR_21, HSMS.ICODE_A, LIB.DshStrLen(PARA_DATA_21), PARA_DATA_21);
            LIB.DshPutTRCP_M_SECNM_ATTR(ref erinfo, PARA_ATTR_22, HSMS.ICODE_A, LIB.DshStrLen(PARA_DATA_22), PARA_DATA_22);

            // Both error entries, codes 6 and 7, go into every reply, including one carrying
            // RMACK.
            LIB.DshPutTRCP_S15F18_ERR(ref erinfo, 6, "ERR_TEXT6");
            LIB.DshPutTRCP_S15F18_ERR(ref erinfo, 7, "ERR_TEXT9");

            // dlen receives the encoded length that becomes rmsg.length.
            API.DSH_EncodeS15F18(buffp, BUFF_SIZE, ref erinfo, ref dlen);

            rmsg.length = dlen;
            // Sent as the reply to the incoming transaction trid rather than as a new request.
            r = HSMS.D_SendResponse(ref rmsg, trid);

            // Logged after sending but before the LIB free calls, because disp_TRCP_ERR reads the
            // native lists that erinfo points to.
            disp_TRCP_ERR("S15F18 sent", ref erinfo);


            Marshal.FreeCoTaskMem(buffp);
            Marshal.FreeCoTaskMem(recpbody);

            // Releases the native data held by erinfo and info; neither structure's pointers may
            // be read after this.
            LIB.DshFreeTRCP_S15F18_INFO(ref erinfo);
            LIB.DshFreeTRCP_RETRIEVE_INFO(ref info);

            return r;
        }

        /// <summary>
        /// Decodes an S15F18 reply into erinfo, logs it on result 0 or logs a decode error
        /// otherwise, and returns the decode result.
        /// </summary>
        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int r;

            INFO.TRCP_S15F18_INFO erinfo;
            erinfo = new INFO.TRCP_S15F18_INFO();

            r = API.DSH_DecodeS15F18(smsg.buffer, smsg.length, ref erinfo);
            if (r == 0)
            {
                disp_TRCP_ERR("S15F18 rcvd", ref erinfo);
            }
            else
            {
                formMain.OutLog("----- S15F18 rcvd");
                formMain.OutLog("      DSH_DecodeS15F18() error");
            }


            return r;
        }


        // =====================================
        // for display
        //
        private static void disp_S15F17(String title, String objspec, int rcpseccode)
        {
            IntPtr outp = Marshal.AllocCoTaskMem(256);

            formMain.OutLog("----- " + title);
            formMain.OutLog("    objspec     = " + objspec);
            formMain.OutLog("    rcpseccode  = " + rcpseccode.ToString());

            Marshal.FreeCoTaskMem(outp);
        }

        // =====================================
        // for display
        //
        private static void disp_TRCP_ERR(String title, ref INFO.TRCP_S15F18_INFO erinfo)
        {
            // 512-byte scratch buffer that LIB.dsh_edit_vdval fills with each attribute value as
            // text before PtrToStringAnsi reads it back; it is reused for every attribute and
            // freed at the end.
            IntPtr outp = Marshal.AllocCoTaskMem(512);

            formMain.OutLog("----- " + title);

            // rcp report
            formMain.OutLog("    q_count   = " + erinfo.q_count.ToString());
            formMain.OutLog("    rcpbody   = " + Marshal.PtrToStringAnsi(erinfo.rcpbody));

            formMain.OutLog("    r_count   = " + erinfo.r_count.ToString());
            // When r_count is positive, only the single TRCP_SECNM at m_secnm is read, not a list.
            if (erinfo.r_count > 0)
            {
                INFO.TRCP_SECNM secnm;
                secnm = new INFO.TRCP_SECNM();

                secnm = (INFO.TRCP_SECNM)Marshal.PtrToStructure(erinfo.m_secnm, typeof(INFO.TRCP_SECNM));

                formMain.OutLog("         rcpseqnum  = " + Marshal.PtrToStringAnsi(secnm.rcpsecnm));

                formMain.OutLog("         attr_count = " + secnm.attr_count.ToString());
                if (secnm.attr_count > 0)
                {
                    IntPtr[] attrlist = new IntPtr[secnm.attr_count];
                    // attr_list points to a native array of attr_count pointers. Marshal.Copy
                    // brings them into attrlist so each one can be read as a TRCP_ATTR; for
                    // example, attr_count 2 yields lines numbered 1. and 2.
                    Marshal.Copy(secnm.attr_list, attrlist, 0, secnm.attr_count);

                    INFO.TRCP_ATTR attr;

                    for (int i = 0; i < secnm.attr_count; i++)
                    {
                        attr = new INFO.TRCP_ATTR();
                        attr = (INFO.TRCP_ATTR)Marshal.PtrToStructure(attrlist[i], typeof(INFO.TRCP_ATTR));

                        formMain.OutLog("          " + (i + 1).ToString() + ". atrid    = " + Marshal.PtrToStringAnsi(attr.attrid));
                        LIB.dsh_edit_vdval(outp, attr.format, attr.attrdata, 0);
                        formMain.OutLog("             attrdata = " + Marshal.PtrToStringAnsi(outp));
                    }
                }
            }

            formMain.OutLog("    m_count   = " + erinfo.m_count.ToString());
            // For m_count sections (two in the reply built by recv_req), secnm_list is read as an
            // array of pointers, one TRCP_SECNM per entry, and each section's attributes are
            // listed the same way as above.
            if (erinfo.m_count > 0)
            {
                IntPtr[] seclist = new IntPtr[erinfo.m_count];
                Marshal.Copy(erinfo.secnm_list, seclist, 0, erinfo.m_count);

                INFO.TRCP_SECNM secnm;

                for (int i = 0; i < erinfo.m_count; i++)
                {
                    secnm = new INFO.TRCP_SECNM();
                    secnm = (INFO.TRCP_SECNM)Marshal.PtrToStructure(seclist[i], typeof(INFO.TRCP_SECNM));

                    formMain.OutLog("         rcpseqnum  = " + Marshal.PtrToStringAnsi(secnm.rcpsecnm));

                    formMain.OutLog("         attr_count = " + secnm.attr_count.ToString());
                    if (secnm.attr_count > 0)
                    {
                        IntPtr[] attrlist = new IntPtr[secnm.attr_count];
                        Marshal.Copy(secnm.attr_list, attrlist, 0, secnm.attr_count);

                        INFO.TRCP_ATTR attr;

                        for (int j = 0; j < secnm.attr_count; j++)
                        {
                            attr = new INFO.TRCP_ATTR();
                            attr = (INFO.TRCP_ATTR)Marshal.PtrToStructure(attrlist[j], typeof(INFO.TRCP_ATTR));

                            formMain.OutLog("          " + (j + 1).ToString() + ". atrid    = " + Marshal.PtrToStringAnsi(attr.attrid));
                            LIB.dsh_edit_vdval(outp, attr.format, attr.attrdata, 0);
                            formMain.OutLog("             attrdata = " + Marshal.PtrToStringAnsi(outp));
                        }
                    }
                }
            }


            formMain.OutLog("    rmack     = " + erinfo.rmack.ToString());
            formMain.OutLog("    err_count = " + erinfo.err_count.ToString());
            // err_list is read the same way, as a pointer array with one TERR_INFO per entry; a
            // count of 0 skips the copy, so an empty list is never touched.
            if (erinfo.err_count > 0)
            {
                IntPtr[] errlist = new IntPtr[erinfo.err_count];
                Marshal.Copy(erinfo.err_list, errlist, 0, erinfo.err_count);

                INFO.TERR_INFO errinfo;
                errinfo = new INFO.TERR_INFO();

                for (int i = 0; i < erinfo.err_count; i++)
                {
                    errinfo = (INFO.TERR_INFO)Marshal.PtrToStructure(errlist[i], typeof(INFO.TERR_INFO));

                    formMain.OutLog("      " + (i + 1).ToString() + ". errcode  = " + errinfo.errcode.ToString());
                    formMain.OutLog("         errtext  = " + Marshal.PtrToStringAnsi(errinfo.errtext));
                }
            }

            Marshal.FreeCoTaskMem(outp);
        }

        // ==========================================================
        //
        // For Windows
        //
        private const int BUFF_SIZE = 4096;
    }
}
