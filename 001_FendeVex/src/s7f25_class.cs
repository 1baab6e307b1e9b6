/*
 * Exchanges S7F25 and S7F26. send_req sends the static PPID as a waiting request. recv_req decodes
 * the requested ppid and answers with an S7F26 built from the static fields. recv_rsp decodes an
 * S7F26 and prints it through disp_S7F26. The reply is a TS7F23_INFO holding ppid, mdln and
 * softrev strings and two ccode entries; each entry is an ASCII ccode with one ASCII parameter and
 * one U4 parameter. recv_req frees its AllocCoTaskMem buffers before returning, and the LIB
 * structures are released through their own Dsh free calls.
 */
using System;
using FendeVex;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s7f25_class
    {
        private const int BUFF_SIZE = 4096;

        private static int trid_send = 0;

        /// <summary>
        /// This value is sent by send_req and is also placed in each S7F26 that recv_req builds.
        /// </summary>
        private static string PPID = "PPID100";

        // S7F23-26
        private static string MDLN = "MDLN100";
        private static string SOFTREV = "SOFT100";
        private static string CCODE1 = "CCODE_1";
        private static string PARA11 = "PARA_1";
        /// <summary>
        /// PARA12 and PARA22 are uint but pass through copy_int_to_ptr with an int cast. Values
        /// below 2^31, such as 1234 and 2345, keep their bits unchanged.
        /// </summary>
        private static uint PARA12 = 1234;
        private static string CCODE2 = "CCODE_2";
        private static string PARA21 = "PARA_2";
        private static uint PARA22 = 2345;

        public static int send_req()
        {
            int i;
            int len = 0;
            DSHMSG smsg = new DSHMSG();
            IntPtr inBuff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            comm_lib.set_dshmsg(ref smsg, 7, 25, 1, inBuff, BUFF_SIZE);
            i = API.DSH_EncodeS7F25(inBuff, BUFF_SIZE, PPID, ref len);
            if (i == 0)
            {
                smsg.length = len;
                i = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (i == 0)
                {
                    formMain.OutLog("----- S7F25 sent");
                    formMain.OutLog("      ppid    = " + PPID);
                }
                else
                {
                    formMain.OutLog("      S7F25 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S7F25 Send - Encode Error");
            }
            Marshal.FreeCoTaskMem(inBuff);

            return i;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int i;
            int len = 0;
            // The buffer is at least 256 bytes and one byte longer than the whole message. A
            // decoded string no longer than the message still fits with its terminating null; for
            // example, a 300-byte message gets 301 bytes.
            IntPtr ppid = Marshal.AllocCoTaskMem(Math.Max(256, smsg.length + 1));
            IntPtr mdln = Marshal.AllocCoTaskMem(256);
            string ppid_str = "";

            i = API.DSH_DecodeS7F25(smsg.buffer, smsg.length, ppid);
            if (i == 0)
            {
                // ppid_str stays empty when decoding fails, and the S7F26 reply is still sent.
                ppid_str = Marshal.PtrToStringAnsi(ppid);
                formMain.OutLog("----- S7F25 rcvd");
                formMain.OutLog("      ppid    = " + ppid_str);
            }
            else
            {
                formMain.OutLog("----- S7F25 rcvd");
                formMain.OutLog("      DSH_DecodeS7F25() error");
            }

            DSHMSG outMsg = new DSHMSG();
            IntPtr outBuff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref outMsg, 7, 26, 0, outBuff, BUFF_SIZE);

            INFO.TS7F23_INFO s7f23 = new INFO.TS7F23_INFO();
            INFO.TFPP_CCODE ccode = new INFO.TFPP_CCODE();
            comm_lib.set_dshmsg(ref outMsg, 7, 26, 0, outBuff, BUFF_SIZE);

            // One 64-byte block carries each U4 parameter in turn. It is rewritten for the second
            // ccode only after the first ccode has been put and freed.
            IntPtr int_ptr = Marshal.AllocCoTaskMem(64);

            // The trailing 2 here and in each DshInitTFPP_CCODE call matches the number of put
            // calls that follow for that structure: two ccodes, and two parameters per ccode.
            LIB.DshInitTS7F23_INFO(ref s7f23, PPID, MDLN, SOFTREV, 2);
            LIB.DshInitTFPP_CCODE(ref ccode, HSMS.ICODE_A, CCODE1, 2); // CCODE 16 A
            LIB.DshPutTFPP_CCODE(ref ccode, HSMS.ICODE_A, PARA11); // PARA  16 A
            comm_lib.copy_int_to_ptr(int_ptr, (int)PARA12);       // PARA  44 U4 = 1234u
            LIB.DshPutTFPP_CCODE(ref ccode, HSMS.ICODE_U4, int_ptr);
            LIB.DshPutTS7F23_INFO(ref s7f23, ref ccode);
            LIB.DshFreeTFPP_CCODE(ref ccode);

            LIB.DshInitTFPP_CCODE(ref ccode, HSMS.ICODE_A, CCODE2, 2); // CCODE 16 A
            LIB.DshPutTFPP_CCODE(ref ccode, HSMS.ICODE_A, PARA21); // PARA  16 A
            comm_lib.copy_int_to_ptr(int_ptr, (int)PARA22);       // PARA  44 U4 = 2345u
            LIB.DshPutTFPP_CCODE(ref ccode, HSMS.ICODE_U4, int_ptr);
            LIB.DshPutTS7F23_INFO(ref s7f23, ref ccode);
            LIB.DshFreeTFPP_CCODE(ref ccode);

            // The encode result is not checked. i receives only the D_SendResponse status, which
            // the method returns.
            API.DSH_EncodeS7F26(outBuff, BUFF_SIZE, ref s7f23, ref len);

            outMsg.length = len;
            i = HSMS.D_SendResponse(ref outMsg, trid);
            // The structure is displayed before it is freed, since disp_S7F26 dereferences its
            // string and list pointers.
            disp_S7F26("S7F26 sent", ref s7f23);
            LIB.DshFreeTS7F23_INFO(ref s7f23);

            Marshal.FreeCoTaskMem(ppid);
            Marshal.FreeCoTaskMem(mdln);
            Marshal.FreeCoTaskMem(outBuff);
            Marshal.FreeCoTaskMem(int_ptr);

            return i;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int i;
            INFO.TS7F23_INFO s7f23 = new INFO.TS7F23_INFO();

            i = API.DSH_DecodeS7F26(smsg.buffer, smsg.length, ref s7f23);
            if (i == 0)
            {
                disp_S7F26("S7F26 rcvd", ref s7f23);
                LIB.DshFreeTS7F23_INFO(ref s7f23);
            }
            else
            {
                formMain.OutLog("----- S7F26 rcvd");
                formMain.OutLog("      S7F26 decode error");
            }
            return i;
        }

        /// <summary>
        /// Prints the three strings, then each ccode and its parameters. Ccodes and parameters are
        /// formatted by dsh_edit_vdval using their own format codes, into one 256-byte vs buffer
        /// shared by both loops. vs is allocated and freed only when ccode_count is above 0. For
        /// the reply built in recv_req, this prints 2 ccodes with a para count of 2 each.
        /// </summary>
        private static void disp_S7F26(string title, ref INFO.TS7F23_INFO info)
        {
            int i, j;

            formMain.OutLog("----- " + title);
            formMain.OutLog("      ppid        = " + Marshal.PtrToStringAnsi(info.ppid));
            formMain.OutLog("      mdln        = " + Marshal.PtrToStringAnsi(info.mdln));
            formMain.OutLog("      softrev     = " + Marshal.PtrToStringAnsi(info.softrev));
            formMain.OutLog("      ccode_count = " + info.ccode_count.ToString());

            if (info.ccode_count > 0)
            {
                IntPtr[] ccode_list = new IntPtr[info.ccode_count];
                Marshal.Copy(info.ccode_list, ccode_list, 0, info.ccode_count);

                INFO.TFPP_CCODE ccode_info = new INFO.TFPP_CCODE();
                IntPtr vs = Marshal.AllocCoTaskMem(256);
                for (i = 0; i < info.ccode_count; ++i)
                {
                    ccode_info = (INFO.TFPP_CCODE)Marshal.PtrToStructure(ccode_list[i], typeof(INFO.TFPP_CCODE));
                    LIB.dsh_edit_vdval(vs, ccode_info.ccode_fmt, ccode_info.ccode, 0);
                    formMain.OutLog("        " + (i + 1).ToString() + ". ccode     = " + Marshal.PtrToStringAnsi(vs));
                    formMain.OutLog("          para count = " + ccode_info.ppara_count.ToString());
                    if (ccode_info.ppara_count > 0)
                    {
                        INFO.TFPP_PARA ppara_info = new INFO.TFPP_PARA();

                        IntPtr[] ppara_list = new IntPtr[ccode_info.ppara_count];
                        Marshal.Copy(ccode_info.ppara_list, ppara_list, 0, ccode_info.ppara_count);

                        for (j = 0; j < ccode_info.ppara_count; ++j)
                        {
                            ppara_info = (INFO.TFPP_PARA)Marshal.PtrToStructure(ppara_list[j], typeof(INFO.TFPP_PARA));
                            LIB.dsh_edit_vdval(vs, ppara_info.ppara_fmt, ppara_info.ppara, 0);
                            formMain.OutLog("          " + (j + 1).ToString() + ". para    = " + Marshal.PtrToStringAnsi(vs));
                        }
                    }
                }
                Marshal.FreeCoTaskMem(vs);
            }
        }
    }
}
