/*
 * Carries the S16F5 / S16F6 exchange. send_req builds an S16F5 from PRJID, CMDNAME and two
 * name/value pairs and sends it as a request. recv_req decodes an incoming S16F5 and replies with
 * an S16F6 holding the decoded job id, an ack and two fixed error entries, and recv_rsp decodes an
 * S16F6 reply. Messages are built in LIB-initialised INFO structures, encoded or decoded by API in
 * a BUFF_SIZE unmanaged buffer, and passed to HSMS, while disp_S16F5 and disp_TPRJ_CMD_ERR log
 * them by walking their native pointer lists.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;


namespace FendeVex
{
    class s16f5_class
    {
        /// <summary>
        /// Transaction id passed by ref to HSMS.D_SendRequest; being static, it keeps whatever the
        /// call writes back between send_req calls.
        /// </summary>
        private static int trid_send = 0;

        // ==========================================
        //
        // S16F5 : Process Job Command
        //
        // ==========================================

        private static string PRJID = "PJ1000";		// Process Job Id
        private static string CMDNAME = "ABORT";	// Command Name : ABORT, PAUSE, RESUME

        private static string CPNAME_1 = "CPNAME_1";// CP Name0
        private static string CPVAL_1 = "CPVAL-10000";	// CP value0

        private static string CPNAME_2 = "CPNAMEA_2";	// CP Name1
        private static string CPVAL_2 = "CPVAL-20000";	// CP value1

        // on-received S16F5 ***********************
        private static int PJACK = 0;
        /// <summary>
        /// recv_req uses PJACK when the S16F5 decodes with result 0 and PJNAK otherwise; either way
        /// it sends the S16F6.
        /// </summary>
        private static int PJNAK = 1;


        // S16F6 response ***********************
        // ERROR
        private static int ERR1_CODE = 3;
        private static string ERR1_TEXT = "ERROR-100";

        /// <summary>
        /// Both error entries use code 3 and are put into every S16F6 reply, whatever the ack.
        /// </summary>
        private static int ERR2_CODE = 3;
        private static string ERR2_TEXT = "ERROR-200";

        /// <summary>
        /// Returns 0 only when encode and send both succeed; a failed encode skips the send and
        /// returns the encode code.
        /// </summary>
        public static int send_req()
        {
            int r;
            int dlen = 0;

            DSHMSG smsg;
            smsg = new DSHMSG();

            IntPtr buffp = Marshal.AllocCoTaskMem(BUFF_SIZE);
            // Stream 16, function 5; the reply in recv_req passes 0 where this passes 1.
            comm_lib.set_dshmsg(ref smsg, 16, 5, 1, buffp, BUFF_SIZE);

            //============================
            //
            // S16F5
            //
            //============================

            INFO.TPRJ_CMD_INFO info;
            info = new INFO.TPRJ_CMD_INFO();

            // The job id, command and a count of 2 come first, followed by the two
            // DshPutTPRJ_CMD_INFO calls that add CPNAME_1/CPVAL_1 and CPNAME_2/CPVAL_2 in that
            // order.
            LIB.DshInitTPRJ_CMD_INFO(ref info, PRJID, CMDNAME, 2);

            LIB.DshPutTPRJ_CMD_INFO(ref info, CPNAME_1, HSMS.ICODE_A, LIB.DshStrLen(CPVAL_1), CPVAL_1);
            LIB.DshPutTPRJ_CMD_INFO(ref info, CPNAME_2, HSMS.ICODE_A, LIB.DshStrLen(CPVAL_2), CPVAL_2);

            r = API.DSH_EncodeS16F5(buffp, BUFF_SIZE, ref info, ref dlen);
            if (r == 0)
            {
                smsg.length = dlen;
                r = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (r == 0)
                {
                    // Logged before DshFreeTPRJ_CMD_INFO, since disp_S16F5 reads info's native
                    // lists.
                    disp_S16F5("S16F5 sent", ref info);
                }
                else
                {
                    formMain.OutLog("      S16F5 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S16F5 Send - Encode Error");
            }

            Marshal.FreeCoTaskMem(buffp);
            // Runs on every path, including encode and send failures.
            LIB.DshFreeTPRJ_CMD_INFO(ref info);

            return r;
        }


        /// <summary>
        /// Always sends an S16F6 for trid and returns the D_SendResponse result, not the decode
        /// result.
        /// </summary>
        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int r;
            int dlen = 0;

            INFO.TPRJ_CMD_INFO info;
            info = new INFO.TPRJ_CMD_INFO();

            r = API.DSH_DecodeS16F5(smsg.buffer, smsg.length, ref info);
            int ack;
            if (r == 0)
            {
                disp_S16F5("S16F5 rcvd", ref info);
                ack = PJACK;
            }
            else
            {
                formMain.OutLog("----- S16F5 rcvd");
                formMain.OutLog("      DSH_DecodeS16F5() error");

                ack = PJNAK;
            }


            INFO.TPRJ_CMD_ERR_INFO erinfo;
            erinfo = new INFO.TPRJ_CMD_ERR_INFO();

            DSHMSG rmsg;
            rmsg = new DSHMSG();

            IntPtr buffp = Marshal.AllocCoTaskMem(BUFF_SIZE);
            comm_lib.set_dshmsg(ref rmsg, 16, 6, 0, buffp, BUFF_SIZE);

            // The reply's job id is the prjobid pointer that the decode wrote into info, so the
            // S16F6 echoes the job it answers.
            LIB.DshInitTPRJ_CMD_ERR_INFO(ref erinfo, info.prjobid, ack, 2);

            LIB.DshPutTPRJ_CMD_ERR_INFO(ref erinfo, ERR1_CODE, ERR1_TEXT);
            LIB.DshPutTPRJ_CMD_ERR_INFO(ref erinfo, ERR2_CODE, ERR2_TEXT);

            API.DSH_EncodeS16F6(buffp, BUFF_SIZE, ref erinfo, ref dlen);

            // dlen from the encoder sets how many bytes of the buffer are sent.
            rmsg.length = dlen;
            r = HSMS.D_SendResponse(ref rmsg, trid);

            // Logged before DshFreeTPRJ_CMD_ERR_INFO releases the lists that disp_TPRJ_CMD_ERR
            // walks.
            disp_TPRJ_CMD_ERR("S16F6 sent", ref erinfo);

            Marshal.FreeCoTaskMem(buffp);

            LIB.DshFreeTPRJ_CMD_ERR_INFO(ref erinfo);

            return r;

        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int r;

            INFO.TPRJ_CMD_ERR_INFO erinfo;
            erinfo = new INFO.TPRJ_CMD_ERR_INFO();

            r = API.DSH_DecodeS16F6(smsg.buffer, smsg.length, ref erinfo);
            if (r == 0)
            {
                disp_TPRJ_CMD_ERR("S16F6 rcvd", ref erinfo);
            }
            else
            {
                formMain.OutLog("----- S16F6 rcvd");
                formMain.OutLog("      DSH_DecodeS16F6() error");
            }

            return r;
        }


        // =====================================
        // for display 
        //
        private static void disp_S16F5(String title, ref INFO.TPRJ_CMD_INFO info)
        {

            // 256-byte scratch buffer, reused for each parameter value that LIB.dsh_edit_vdval
            // formats as text.
            IntPtr outp = Marshal.AllocCoTaskMem(256);

            formMain.OutLog("----- " + title);
            // dspl prjobid
            formMain.OutLog("     prjobid      = " + Marshal.PtrToStringAnsi(info.prjobid));

            // dspl cmd
            formMain.OutLog("     prcmdname    = " + Marshal.PtrToStringAnsi(info.cmd));

            // dspl cp info >>>>> <<<<<<
            formMain.OutLog("     cp_count     = " + info.cp_count.ToString());
            if (info.cp_count > 0)
            {
                IntPtr[] cplist = new IntPtr[info.cp_count];
                // cp_list is a native array of cp_count pointers, each to a TRCP_PARA; with the
                // two pairs from send_req, this logs entries 1. and 2.
                Marshal.Copy(info.cp_list, cplist, 0, info.cp_count);

                INFO.TRCP_PARA cpinfo;

                for (int i = 0; i < info.cp_count; i++)
                {
                    cpinfo = new INFO.TRCP_PARA();
                    cpinfo = (INFO.TRCP_PARA)Marshal.PtrToStructure(cplist[i], typeof(INFO.TRCP_PARA));

                    formMain.OutLog("        " + (i + 1).ToString() + ". attr_id  = " + Marshal.PtrToStringAnsi(cpinfo.rcpparnm));
                    LIB.dsh_edit_vdval(outp, cpinfo.par_fmt, cpinfo.rcpparval, 0);
                    formMain.OutLog("           attr_val = " + Marshal.PtrToStringAnsi(outp));
                }
            }

            Marshal.FreeCoTaskMem(outp);
        }

        // =====================================
        // for display bare
        //
        private static void disp_TPRJ_CMD_ERR(String title, ref INFO.TPRJ_CMD_ERR_INFO erinfo)
        {
            formMain.OutLog("----- " + title);

            formMain.OutLog("    prjobid   = " + Marshal.PtrToStringAnsi(erinfo.prjobid));
            formMain.OutLog("    acka      = " + erinfo.acka.ToString());
            formMain.OutLog("    err_count = " + erinfo.err_count.ToString());
            // Skips the copy when err_count is 0; otherwise each of the err_count pointers in
            // err_list is read as a TERR_INFO.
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
        }

        //******************************************************************/
        //
        // For Windows
        //
        private const int BUFF_SIZE = 4096;

    }
}
