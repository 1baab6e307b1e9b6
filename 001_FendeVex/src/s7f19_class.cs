/*
 * Sends a stream 7 function 19 request, answers an incoming one with a function 20 list of three
 * fixed PPID strings, and logs a received function 20 list. Each path encodes or decodes through
 * the API class using a 4096-byte unmanaged buffer, sends through HSMS, and frees its buffer and
 * list before returning the last status code.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s7f19_class
    {
        private const int BUFF_SIZE = 4096;
        /// <summary>
        /// Written through the reference passed to D_SendRequest and shared by all sends of this
        /// class.
        /// </summary>
        private static int trid_send = 0;

        /// <summary>
        /// PP_COUNT must not exceed the length of ppid_list, because recv_req indexes the array
        /// from 0 to PP_COUNT - 1.
        /// </summary>
        private static int PP_COUNT = 3;
        private static string[] ppid_list = new string[] { "PPID100", "PPID200", "PPID300" };

        /* Send S7F19 */
        public static int send_req()
        {
            int ret;
            int mlen = 0;

            DSHMSG dmsg = new DSHMSG();
            IntPtr smsg = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref dmsg, 7, 19, 1, smsg, BUFF_SIZE);

            // The encoder takes no data arguments; on success mlen becomes dmsg.length.
            ret = API.DSH_EncodeS7F19(smsg, BUFF_SIZE, ref mlen);
            if (ret == 0)
            {
                dmsg.length = mlen;

                ret = HSMS.D_SendRequest(comm_lib.dvno, ref dmsg, ref trid_send);
                if (ret == 0)
                    formMain.OutLog("----- S7F19 sent");
                else
                    formMain.OutLog("      S7F19 send request error");
            }
            else
                formMain.OutLog("    S7F19 Send - Encode Error");

            Marshal.FreeCoTaskMem(smsg);

            return ret;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ret;
            int mlen = 0;

            // This decode result is replaced by the send result below, and the reply is built
            // whatever the decode returns.
            ret = API.DSH_DecodeS7F19(smsg.buffer, smsg.length);
            formMain.OutLog("----- S7F19 rcvd");

            DSHMSG dmsg = new DSHMSG();
            IntPtr rmsg = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref dmsg, 7, 20, 0, rmsg, BUFF_SIZE);

            INFO.TPPID_LIST ppidlist = new INFO.TPPID_LIST();

            // Sized for PP_COUNT entries, then filled with the names in array order.
            LIB.DshInitTPPID_LIST(ref ppidlist, PP_COUNT);
            for (int i = 0; i < PP_COUNT; i++)
                LIB.DshPutTPPID_LIST(ref ppidlist, ppid_list[i]);

            API.DSH_EncodeS7F20(rmsg, BUFF_SIZE, ref ppidlist, ref mlen);
            dmsg.length = mlen;

            // The reply goes back on the request's trid, and the list is logged only if the send
            // succeeded.
            ret = HSMS.D_SendResponse(ref dmsg, trid);
            if (ret == 0)
                disp_TPPID_LIST("S7F20 sent", ref ppidlist);
            else
                formMain.OutLog("      S7F20 send error");

            LIB.DshFreeTPPID_LIST(ref ppidlist);
            Marshal.FreeCoTaskMem(rmsg);

            return ret;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int ret;

            INFO.TPPID_LIST ppidlist = new INFO.TPPID_LIST();

            ret = API.DSH_DecodeS7F20(smsg.buffer, smsg.length, ref ppidlist);
            if (ret == 0)
            {
                disp_TPPID_LIST("S7F20 rcvd", ref ppidlist);
                // The decoded list is freed only after a successful decode, once it has been
                // logged.
                LIB.DshFreeTPPID_LIST(ref ppidlist);
            }
            else
            {
                formMain.OutLog("----- S7F20 rcvd");
                formMain.OutLog("      S7F20 decode error");
            }

            return ret;
        }

        private static void disp_TPPID_LIST(string title, ref INFO.TPPID_LIST list)
        {
            formMain.OutLog("----- " + title);
            formMain.OutLog("      pp count = " + list.count.ToString());
            if (list.count > 0)
            {
                // ppid_list points to a native array of count pointers, one per ANSI string.
                IntPtr[] pdata = new IntPtr[list.count];
                Marshal.Copy(list.ppid_list, pdata, 0, list.count);

                for (int i = 0; i < list.count; i++)
                    formMain.OutLog("       " + (i + 1).ToString() + ". " + Marshal.PtrToStringAnsi(pdata[i]));
            }
        }
    }
}
