/*
 * Sends and answers S7F17 messages carrying a list of PPID strings, with S7F18 as the acknowledge.
 * send_req fills a TPPID_LIST from the static ppid_list entries, encodes it, and sends it only
 * after encoding returns 0. recv_req decodes an incoming list and answers S7F18 with ACK 0 or NAK
 * 1, depending on the decode status. recv_rsp decodes the S7F18 ack and logs it on success.
 * disp_TPPID_LIST prints a list by reading its unmanaged array of string pointers.
 */
using System;
using FendeVex;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s7f17_class
    {
        private const int BUFF_SIZE = 4096;

        private static int trid_send = 0;

        /// <summary>
        /// send_req indexes ppid_list from 0 to PP_COUNT - 1, so this count must not exceed the
        /// array length of 3. A larger value would throw IndexOutOfRangeException.
        /// </summary>
        private static int PP_COUNT = 3;
        private static string[] ppid_list = new string[] { "PPID100", "PPID200", "PPID300" };

        private static int ACK = 0;
        private static int NAK = 1;

        public static int send_req()
        {
            int i;
            int len = 0;
            DSHMSG smsg = new DSHMSG();
            IntPtr inBuff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            INFO.TPPID_LIST list = new INFO.TPPID_LIST();

            comm_lib.set_dshmsg(ref smsg, 7, 17, 1, inBuff, BUFF_SIZE);

            LIB.DshInitTPPID_LIST(ref list, PP_COUNT);
            // One put per string, in array order, with no index passed. The loop variable i is
            // then reused for the encode status.
            for (i = 0; i < PP_COUNT; ++i)
                LIB.DshPutTPPID_LIST(ref list, ppid_list[i]);

            i = API.DSH_EncodeS7F17(inBuff, BUFF_SIZE, ref list, ref len);
            if (i == 0)
            {
                smsg.length = len;
                i = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (i == 0)
                {
                    disp_TPPID_LIST("S7F17 sent", ref list);
                }
                else
                {
                    formMain.OutLog("      S7F17 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S7F17 Send - Encode Error");
            }

            // The list and the buffer are released on every path, whether encoding and sending
            // succeeded or not.
            LIB.DshFreeTPPID_LIST(ref list);
            Marshal.FreeCoTaskMem(inBuff);

            return i;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int i;
            int len = 0;
            INFO.TPPID_LIST list = new INFO.TPPID_LIST();

            // The decoder fills the list, and the list is freed at the end even after a decode
            // error.
            i = API.DSH_DecodeS7F17(smsg.buffer, smsg.length, ref list);
            int ack;
            if (i == 0)
            {
                disp_TPPID_LIST("S7F17 rcvd", ref list);
                ack = ACK;
            }
            else
            {
                formMain.OutLog("----- S7F17 rcvd");
                formMain.OutLog("      DSH_DecodeS7F17() error");
                ack = NAK;
            }

            DSHMSG outMsg = new DSHMSG();
            IntPtr outBuff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            comm_lib.set_dshmsg(ref outMsg, 7, 18, 0, outBuff, BUFF_SIZE);
            // The ack is chosen from the decode status alone. The encode result is not kept, and
            // the method returns the D_SendResponse status.
            API.DSH_EncodeS7F18(outBuff, BUFF_SIZE, ack, ref len);
            outMsg.length = len;
            i = HSMS.D_SendResponse(ref outMsg, trid);
            formMain.OutLog("----- S7F18 sent");
            formMain.OutLog("      ack = " + ack.ToString());

            LIB.DshFreeTPPID_LIST(ref list);
            Marshal.FreeCoTaskMem(outBuff);

            return i;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int i;
            int ack = 0;

            i = API.DSH_DecodeS7F18(smsg.buffer, smsg.length, ref ack);
            if (i == 0)
            {
                formMain.OutLog("----- S7F18 rcvd");
                formMain.OutLog("      ack  = " + ack.ToString());
            }
            return i;
        }

        /// <summary>
        /// list.ppid_list points to count pointers to null-terminated ANSI strings, each printed
        /// with a 1-based number. A count of 3 yields lines numbered 1 to 3, and a count of 0 or
        /// less prints only the count.
        /// </summary>
        private static void disp_TPPID_LIST(string title, ref INFO.TPPID_LIST list)
        {
            int i;

            formMain.OutLog("----- " + title);
            formMain.OutLog("      pp count = " + list.count.ToString());

            if (list.count > 0)
            {
                IntPtr[] ppid_list = new IntPtr[list.count];

                Marshal.Copy(list.ppid_list, ppid_list, 0, list.count);
                for (i = 0; i < list.count; ++i)
                {
                    formMain.OutLog("       " + (i + 1).ToString() + ". " + Marshal.PtrToStringAnsi(ppid_list[i]));
                }
            }
        }
    }
}
