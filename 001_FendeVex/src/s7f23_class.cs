/*
 * Runs both sides of S7F23/S7F24. send_req builds a structure with PPID, MDLN and SOFTREV plus two
 * command codes, each carrying one ASCII and one U4 parameter, encodes it and sends it as a
 * request. recv_req decodes an incoming S7F23, logs it, frees it, and always replies with an S7F24
 * ack, which is 0 on success and 1 on failure. recv_rsp decodes the S7F24 ack. disp_TS7F23_INFO
 * walks the decoded or built structure (command codes, then their parameters) and uses
 * dsh_edit_vdval to turn each typed value into text.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s7f23_class
    {
        const int BUFF_SIZE = 4096;

        // common data ---------------------------------------------------------------------
        static int trid_send = 0;

        // S7F23 data ----------------------------------------------------------------------
        static String PPID = "PPID100";
        static String MDLN = "MDLN100";
        static String SOFTREV = "SOFT100";

        static String CCODE1 = "CCODE_1";
        static String PARA11 = "PARA_1";
        /// <summary>
        /// Passed as an int through copy_int_to_ptr and tagged ICODE_U4. 1234 and 2345 fit in int,
        /// so the cast keeps the value.
        /// </summary>
        static uint PARA12 = 1234;

        static String CCODE2 = "CCODE_2";
        static String PARA21 = "PARA_2";
        static uint PARA22 = 2345;

        // S7F24 data ----------------------------------------------------------------------
        static int ACK = 0;
        static int NAK = 1;

        public static int send_req()
        {
            int rc;
            int outlen = 0;
            DSHMSG smsg = new DSHMSG();

            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);
            INFO.TS7F23_INFO t7f23_send = new INFO.TS7F23_INFO();
            INFO.TFPP_CCODE ccode = new INFO.TFPP_CCODE();

            comm_lib.set_dshmsg(ref smsg, 7, 23, 1, buffer, BUFF_SIZE);

            // A 64-byte scratch area that holds the numeric parameter in native memory; both
            // command codes reuse it.
            IntPtr ptr = Marshal.AllocCoTaskMem(64);

            // The last argument, 2, matches the two DshPutTS7F23_INFO calls below.
            LIB.DshInitTS7F23_INFO(ref t7f23_send, PPID, MDLN, SOFTREV, 2);

            // A command code of format ICODE_A with value CCODE1 and room for 2 parameters: PARA11
            // as text, then PARA12 as U4.
            LIB.DshInitTFPP_CCODE(ref ccode, HSMS.ICODE_A, CCODE1, 2);
            LIB.DshPutTFPP_CCODE(ref ccode, HSMS.ICODE_A, PARA11);
            comm_lib.copy_int_to_ptr(ptr, (int)PARA12);
            LIB.DshPutTFPP_CCODE(ref ccode, HSMS.ICODE_U4, ptr);

            LIB.DshPutTS7F23_INFO(ref t7f23_send, ref ccode);
            // ccode is freed right after it is added, so the same local can be initialised again
            // for CCODE2.
            LIB.DshFreeTFPP_CCODE(ref ccode);

            LIB.DshInitTFPP_CCODE(ref ccode, HSMS.ICODE_A, CCODE2, 2);
            LIB.DshPutTFPP_CCODE(ref ccode, HSMS.ICODE_A, PARA21);
            comm_lib.copy_int_to_ptr(ptr, (int)PARA22);
            LIB.DshPutTFPP_CCODE(ref ccode, HSMS.ICODE_U4, ptr);

            LIB.DshPutTS7F23_INFO(ref t7f23_send, ref ccode);
            LIB.DshFreeTFPP_CCODE(ref ccode);

            // encode
            rc = API.DSH_EncodeS7F23(buffer, BUFF_SIZE, ref t7f23_send, ref outlen);
            if (rc == 0)
            {
                smsg.length = outlen;
                rc = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (rc == 0)
                {
                    disp_TS7F23_INFO("S7F23 sent", ref t7f23_send);
                }
                else
                {
                    formMain.OutLog("      S7F23 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S7F23 Send - Encode Error");
            }


            // Freed on every path, after the display has read the structure on success.
            LIB.DshFreeTS7F23_INFO(ref t7f23_send);
            Marshal.FreeCoTaskMem(buffer);

            return rc;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int rc;
            int outlen = 0;
            int ack;

            INFO.TS7F23_INFO t7f23_recv = new INFO.TS7F23_INFO();
            // Whatever the outcome, the S7F24 reply below is sent to the same trid.
            rc = API.DSH_DecodeS7F23(smsg.buffer, smsg.length, ref t7f23_recv);
            if (rc == 0)
            {
                disp_TS7F23_INFO("S7F23 rcvd", ref t7f23_recv);
                ack = ACK;  // 0: ack
            }
            else
            {
                formMain.OutLog("----- S7F23 rcvd");
                formMain.OutLog("      DSH_DecodeS7F23() error");
                ack = NAK;  // 1: nak
            }
            // Freed before the reply is built, since S7F24 needs only the ack value.
            LIB.DshFreeTS7F23_INFO(ref t7f23_recv);
            DSHMSG smsg_send = new DSHMSG();
            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);
            comm_lib.set_dshmsg(ref smsg_send, 7, 24, 0, buffer, BUFF_SIZE);

            API.DSH_EncodeS7F24(buffer, BUFF_SIZE, ack, ref outlen);

            smsg_send.length = outlen;
            // Replaces the decode result, so the caller sees only whether the response was sent.
            rc = HSMS.D_SendResponse(ref smsg_send, trid);

            formMain.OutLog("----- S7F24 sent");
            formMain.OutLog("      ack = " + ack.ToString());

            Marshal.FreeCoTaskMem(buffer);

            return rc;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int rc;
            int ack = 0;
            // On decode failure nothing is logged and rc is returned as is.
            rc = API.DSH_DecodeS7F24(smsg.buffer, smsg.length, ref ack);
            if (rc == 0)
            {
                formMain.OutLog("----- S7F24 rcvd");
                formMain.OutLog("      ack  = " + ack.ToString());
            }

            return rc;
        }


        // ---------------------------------------------------------------------------------
        static void disp_TS7F23_INFO(string title, ref INFO.TS7F23_INFO info)
        {
            // S7F23 info
            formMain.OutLog("----- " + title);
            formMain.OutLog("      ppid        = " + Marshal.PtrToStringAnsi(info.ppid));
            formMain.OutLog("      mdln        = " + Marshal.PtrToStringAnsi(info.mdln));
            formMain.OutLog("      softrev     = " + Marshal.PtrToStringAnsi(info.softrev));
            formMain.OutLog("      ccode_count = " + info.ccode_count.ToString());

            if (info.ccode_count > 0)
            {
                IntPtr[] ccode_list = new IntPtr[info.ccode_count];
                Marshal.Copy(info.ccode_list, ccode_list, 0, info.ccode_count);

                INFO.TFPP_CCODE ccode = new INFO.TFPP_CCODE();
                // A 256-byte text buffer that dsh_edit_vdval overwrites for each command code and
                // each parameter; it is read right after each call, before the next overwrite.
                IntPtr buffer = Marshal.AllocCoTaskMem(256);

                for (int i = 0; i < info.ccode_count; i++)
                {
                    ccode = (INFO.TFPP_CCODE)Marshal.PtrToStructure(ccode_list[i], typeof(INFO.TFPP_CCODE));

                    // Formats the command code's value according to its format code, ccode_fmt, so
                    // both ASCII and numeric codes print as text.
                    LIB.dsh_edit_vdval(buffer, ccode.ccode_fmt, ccode.ccode, 0);
                    formMain.OutLog("        " + (i + 1).ToString() + ". ccode     = " + Marshal.PtrToStringAnsi(buffer));
                    formMain.OutLog("          para count = " + ccode.ppara_count.ToString());

                    if (ccode.ppara_count > 0)
                    {
                        INFO.TFPP_PARA ppara = new INFO.TFPP_PARA();
                        // ppara_list is a native array of ppara_count pointers; each one is
                        // marshalled into TFPP_PARA, whose ppara_fmt tells dsh_edit_vdval how to
                        // render its value.
                        IntPtr[] para_list = new IntPtr[ccode.ppara_count];
                        Marshal.Copy(ccode.ppara_list, para_list, 0, ccode.ppara_count);

                        for (int kk = 0; kk < ccode.ppara_count; kk++)
                        {
                            ppara = (INFO.TFPP_PARA)Marshal.PtrToStructure(para_list[kk], typeof(INFO.TFPP_PARA));
                            LIB.dsh_edit_vdval(buffer, ppara.ppara_fmt, ppara.ppara, 0);
                            formMain.OutLog("          " + (kk + 1).ToString() + ". para    = " + Marshal.PtrToStringAnsi(buffer));
                        }
                    }
                }
            }
        }
    }
}
