/*
 * Exchanges S15F3 and its S15F4 reply, whose payloads are built and read through native structures
 * managed by LIB helpers. send_req fills a TRCP_ACT_INFO with a fixed spec name and command, then
 * encodes and sends it. recv_req decodes an incoming S15F3 and answers with a TRCP_ERR_INFO
 * holding an ack and two fixed error entries, and recv_rsp decodes such a reply. Each structure is
 * set up by a DshInit call, filled, used, and then released with the matching DshFree call.
 * Results are logged through disp_S15F3 and disp_TRCP_ERR.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s15f3_class
    {
        private const int BUFF_SIZE = 4096;

        private static int trid_send = 0;
        private static string RMNSSPEC = "RCP100";
        private static int RMNSCMD = 2;
        private static int RMACK = 0;
        private static int RMNAK = 1;
        private static int ERR1_CODE = 3;
        private static string ERR1_TEXT = "ERROR-100";
        private static int ERR2_CODE = 3;
        private static string ERR2_TEXT = "ERROR-200";

        public static int send_req()
        {
            int ei;
            int size = 0;
            INFO.TRCP_ACT_INFO info = new INFO.TRCP_ACT_INFO();
            DSHMSG sm = new DSHMSG();

            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            comm_lib.set_dshmsg(ref sm, 15, 3, 1, buff, BUFF_SIZE);

            // Init loads the spec string and command into info; the matching DshFreeTRCP_ACT_INFO
            // runs after the send whatever the outcome.
            LIB.DshInitTRCP_ACT_INFO(ref info, RMNSSPEC, RMNSCMD);

            ei = API.DSH_EncodeS15F3(buff, BUFF_SIZE, ref info, ref size);
            if (ei == INFO.EI_OK)
            {
                sm.length = size;
                ei = HSMS.D_SendRequest(comm_lib.dvno, ref sm, ref trid_send);
                if (ei == INFO.EI_OK)
                {
                    disp_S15F3("S15F3 sent", RMNSSPEC, RMNSCMD);
                }
                else
                {
                    formMain.OutLog("      S15F3 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S15F3 Send - Encode Error");
            }

            LIB.DshFreeTRCP_ACT_INFO(ref info);
            Marshal.FreeCoTaskMem(buff);

            return ei;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ei;
            int size = 0;
            int rmack = RMACK;

            INFO.TRCP_ACT_INFO info = new INFO.TRCP_ACT_INFO();

            ei = API.DSH_DecodeS15F3(smsg.buffer, smsg.length, ref info);
            if (ei == INFO.EI_OK)
            {
                // rmnsspec is a native pointer, so it is turned into a string here, before the
                // structure is released on the next line.
                disp_S15F3("S15F3 rcvd", Marshal.PtrToStringAnsi(info.rmnsspec), info.rmnscmd);
                LIB.DshFreeTRCP_ACT_INFO(ref info);

                rmack = RMACK;
            }
            else
            {
                formMain.OutLog("----- S15F3 rcvd");
                formMain.OutLog("      DSH_DecodeS15F3() error");

                // RMNAK (1) replaces RMACK (0) only when decoding fails; the S15F4 below is sent
                // in both cases.
                rmack = RMNAK;
            }

            //set S15F4 info.
            INFO.TRCP_ERR_INFO erinfo = new INFO.TRCP_ERR_INFO();
            DSHMSG rm = new DSHMSG();
            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref rm, 15, 4, 0, buff, BUFF_SIZE);
            // The last argument, 2, matches the two DshPutTRCP_ERR_INFO calls that follow. Both
            // entries use code 3 with different texts, whatever was decoded.
            LIB.DshInitTRCP_ERR_INFO(ref erinfo, rmack, 2);
            LIB.DshPutTRCP_ERR_INFO(ref erinfo, ERR1_CODE, ERR1_TEXT);
            LIB.DshPutTRCP_ERR_INFO(ref erinfo, ERR2_CODE, ERR2_TEXT);
            // The encode result is not checked; the ei returned is that of D_SendResponse.
            API.DSH_EncodeS15F4(buff, BUFF_SIZE, ref erinfo, ref size);

            rm.length = size;
            ei = HSMS.D_SendResponse(ref rm, trid);
            // The display reads the native error list, so it runs before DshFreeTRCP_ERR_INFO
            // releases it.
            disp_TRCP_ERR("S15F4 sent", ref erinfo);

            Marshal.FreeCoTaskMem(buff);
            LIB.DshFreeTRCP_ERR_INFO(ref erinfo);

            return ei;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int ei;
            INFO.TRCP_ERR_INFO errlist = new INFO.TRCP_ERR_INFO();

            ei = API.DSH_DecodeS15F4(smsg.buffer, smsg.length, ref errlist);
            if (ei == INFO.EI_OK)
            {
                disp_TRCP_ERR("S15F4 rcvd", ref errlist);
                // The decoded list is released only on the successful-decode branch, after it has
                // been displayed.
                LIB.DshFreeTRCP_ERR_INFO(ref errlist);
            }
            else
            {
                formMain.OutLog("----- S15F4 rcvd");
                formMain.OutLog("      DSH_DecodeS15F4()");
            }

            return ei;
        }

        //display info.
        private static void disp_S15F3(string title, string rmnsspec, int rmnscmd)
        {
            IntPtr vale = Marshal.AllocCoTaskMem(256);

            formMain.OutLog("----- " + title);
            formMain.OutLog("    rmnsspec     = " + rmnsspec);
            formMain.OutLog("    rmnscmd      = " + rmnscmd.ToString());

            Marshal.FreeCoTaskMem(vale);
        }

        /// <summary>
        /// err_list is a native array of err_count pointers. They are copied into a managed IntPtr
        /// array, and each is marshalled into a TERR_INFO whose errtext is a native ANSI string.
        /// With err_count 0 only the three header lines are printed.
        /// </summary>
        private static void disp_TRCP_ERR(string title, ref INFO.TRCP_ERR_INFO erinfo)
        {
            formMain.OutLog("----- " + title);
            formMain.OutLog("    rmack     = " + erinfo.rmack.ToString());
            formMain.OutLog("    err_count = " + erinfo.err_count.ToString());
            if (erinfo.err_count > 0)
            {
                IntPtr[] list = new IntPtr[erinfo.err_count];
                Marshal.Copy(erinfo.err_list, list, 0, erinfo.err_count);

                INFO.TERR_INFO info = new INFO.TERR_INFO();

                for (int i = 0; i < erinfo.err_count; i++)
                {
                    info = (INFO.TERR_INFO)Marshal.PtrToStructure(list[i], typeof(INFO.TERR_INFO));
                    formMain.OutLog("      " + (i + 1).ToString() + ". errcode  = " + info.errcode.ToString());
                    formMain.OutLog("         errtext  = " + Marshal.PtrToStringAnsi(info.errtext));
                }
            }

        }
    }
}
