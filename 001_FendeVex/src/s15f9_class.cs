/*
 * Runs both sides of the S15F9/S15F10 exchange over HSMS and logs every step. send_req encodes
 * OBJSPEC into a 4096-byte native buffer and sends it as a request. recv_req decodes an incoming
 * S15F9 and always answers with an S15F10 built from the fixed RCPSTAT/RCPVER and two error
 * entries, using the request's trid. recv_rsp decodes the S15F10 reply to our request. Native
 * buffers and library structures are freed by whichever method allocated them, after the display
 * helpers have read them.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s15f9_class
    {
        const int BUFF_SIZE = 4096;

        // common data ---------------------------------------------------------------------
        static int trid_send = 0;

        // S15F9 data ----------------------------------------------------------------------
        static String OBJSPEC = "RCP100";

        // S15F10 data ---------------------------------------------------------------------
        static int RMACK = 0;
        static int RMNAK = 1;
        static int RCPSTAT = 1;
        static String RCPVER = "VER100";
        static int ERR1_CODE = 3;
        static String ERR1_TEXT = "ERROR-100";
        static int ERR2_CODE = 3;
        static String ERR2_TEXT = "ERROR-200";

        public static int send_req()
        {
            int rc;
            int outlen = 0;
            DSHMSG smsg = new DSHMSG();

            // Encoding writes into this native buffer, and smsg points at it; it is freed once,
            // after both branches.
            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);

            // Sets stream 15, function 9 and the buffer; requests in these classes pass 1 here and
            // replies pass 0.
            comm_lib.set_dshmsg(ref smsg, 15, 9, 1, buffer, BUFF_SIZE);

            // encode
            rc = API.DSH_EncodeS15F9(buffer, BUFF_SIZE, OBJSPEC, ref outlen);
            if (rc == 0)
            {
                // The encoder reports the bytes it actually wrote, so the message carries outlen
                // and not BUFF_SIZE.
                smsg.length = outlen;
                rc = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (rc == 0)
                {
                    disp_S15F9("S15F9 sent", OBJSPEC);
                }
                else
                {
                    formMain.OutLog("      S15F9 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S15F9 Send - Encode Error");
            }

            Marshal.FreeCoTaskMem(buffer);

            // Holds the encode error if encoding failed, otherwise the send result.
            return rc;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int rc;
            int outlen = 0;
            int ack;

            // pe DSH_DecodeS15F9 에서 사용하는 문자열 버퍼에는 compile time 에 string 
            // length 가 계산되어 1210 bytes 가 할당 되어야 한다.
            IntPtr objspec = Marshal.AllocCoTaskMem(1210);

            // RX
            rc = API.DSH_DecodeS15F9(smsg.buffer, smsg.length, objspec);
            if (rc == 0)
            {
                disp_S15F9("S15F9 rcvd", Marshal.PtrToStringAnsi(objspec));
                // The decode outcome reaches the peer only through this ack value, since the
                // S15F10 reply below is sent either way.
                ack = RMACK;  // 0: ack
            }
            else
            {
                formMain.OutLog("----- S15F9 rcvd");
                formMain.OutLog("      DSH_DecodeS15F9() error");
                ack = RMNAK;  // 1: nak
            }

            // TX
            INFO.TRCP_S15F10_INFO rcpinfo = new INFO.TRCP_S15F10_INFO();
            DSHMSG smsg_send = new DSHMSG();

            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);
            comm_lib.set_dshmsg(ref smsg_send, 15, 10, 0, buffer, BUFF_SIZE);

            // The last argument, 2, matches the two DshPutTRCP_S15F10_INFO calls that follow.
            LIB.DshInitTRCP_S15F10_INFO(ref rcpinfo, RCPSTAT, RCPVER, ack, 2);
            LIB.DshPutTRCP_S15F10_INFO(ref rcpinfo, ERR1_CODE, ERR1_TEXT);
            LIB.DshPutTRCP_S15F10_INFO(ref rcpinfo, ERR2_CODE, ERR2_TEXT);

            API.DSH_EncodeS15F10(buffer, BUFF_SIZE, ref rcpinfo, ref outlen);

            smsg_send.length = outlen;
            // This result replaces the decode result, so recv_req returns the send status even
            // when decoding failed.
            rc = HSMS.D_SendResponse(ref smsg_send, trid);
            // Must run before DshFreeTRCP_S15F10_INFO, because the display reads rcpver and
            // err_list through native pointers inside rcpinfo.
            disp_TRCP_ERR("S15F10 sent", ref rcpinfo);

            Marshal.FreeCoTaskMem(buffer);
            Marshal.FreeCoTaskMem(objspec);
            LIB.DshFreeTRCP_S15F10_INFO(ref rcpinfo);

            return rc;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int rc;
            INFO.TRCP_S15F10_INFO rcpinfo = new INFO.TRCP_S15F10_INFO();

            // RX
            rc = API.DSH_DecodeS15F10(smsg.buffer, smsg.length, ref rcpinfo);
            if (rc == 0)
            {
                disp_TRCP_ERR("S15F10 rcvd", ref rcpinfo);
                // Freed only on success; the failure branch leaves rcpinfo untouched.
                LIB.DshFreeTRCP_S15F10_INFO(ref rcpinfo);
            }
            else
            {
                formMain.OutLog("----- S15F10 rcvd");
                formMain.OutLog("      DSH_DecodeS15F10() error");
            }

            return rc;
        }

        static void disp_S15F9(String title, String objspec)
        {
            IntPtr msg1 = Marshal.AllocCoTaskMem(256);    // not necessary

            formMain.OutLog("----- " + title);
            formMain.OutLog("    objspec     = " + objspec);
        }

        static void disp_TRCP_ERR(String title, ref INFO.TRCP_S15F10_INFO erinfo)
        {
            formMain.OutLog("----- " + title);
            formMain.OutLog("    rcptate   = " + erinfo.rcpstat.ToString());
            formMain.OutLog("    rcpvers   = " + Marshal.PtrToStringAnsi(erinfo.rcpver));
            formMain.OutLog("    rmack     = " + erinfo.rmack.ToString());
            formMain.OutLog("    err_count = " + erinfo.err_count.ToString());
            if (erinfo.err_count > 0)
            {
                INFO.TERR_INFO err_info = new INFO.TERR_INFO();
                // err_list is a native array of err_count pointers; it is copied into managed
                // IntPtrs, then each one is marshalled into a TERR_INFO.
                IntPtr[] err_list = new IntPtr[erinfo.err_count];
                Marshal.Copy(erinfo.err_list, err_list, 0, erinfo.err_count);
                for (int i = 0; i < erinfo.err_count; i++)
                {
                    err_info = (INFO.TERR_INFO)Marshal.PtrToStructure(err_list[i], typeof(INFO.TERR_INFO));
                    formMain.OutLog("      " + (i + 1).ToString() + ". errcode  = " + err_info.errcode.ToString());
                    formMain.OutLog("         errtext  = " + Marshal.PtrToStringAnsi(err_info.errtext));
                }
            }
        }
    }
}
