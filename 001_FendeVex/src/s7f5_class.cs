/*
 * Handles S7F5 and its S7F6 reply. send_req sends the static PPID as a waiting request. recv_req
 * decodes the requested ppid and answers with S7F6, which carries that ppid and the fixed PPBODY
 * string. recv_rsp decodes ppid and body from an S7F6 and logs them on success. Each method frees
 * its AllocCoTaskMem buffers before it returns.
 */
using System;
using FendeVex;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s7f5_class
    {
        private const int BUFF_SIZE = 4096;

        private static int trid_send = 0;

        private static string PPID = "PPID100";
        private static string PPBODY = "PPBODY-10000000";


        // S7F5
        // PROCESS PROGRAM REQUEST (H <-> E)
        public static int send_req()
        {
            int i;
            int len = 0;
            DSHMSG smsg = new DSHMSG();
            IntPtr inBuff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref smsg, 7, 5, 1, inBuff, BUFF_SIZE);

            i = API.DSH_EncodeS7F5(inBuff, BUFF_SIZE, PPID, ref len);
            if (i == 0)
            {
                smsg.length = len;
                i = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (i == 0)
                {
                    formMain.OutLog("----- S7F5 sent");
                    formMain.OutLog("      ppid    = " + PPID);
                }
                else
                {
                    formMain.OutLog("      S7F5 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S7F5 Send - Encode Error");
            }

            Marshal.FreeCoTaskMem(inBuff);

            return i;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int i;
            int len = 0;
            // The size is max(66, length + 1). A 20-byte message gives 66 bytes and a 100-byte
            // message gives 101, so the decoded string and its null fit even if the string spans
            // the whole message.
            IntPtr ppid = Marshal.AllocCoTaskMem(Math.Max(66, smsg.length + 1));
            // If decoding fails, this stays "" and S7F6 still goes out with an empty ppid.
            string ppid_str = "";

            i = API.DSH_DecodeS7F5(smsg.buffer, smsg.length, ppid);
            if (i == 0)
            {
                ppid_str = Marshal.PtrToStringAnsi(ppid);
                formMain.OutLog("----- S7F5 rcvd");
                formMain.OutLog("      ppid    = " + ppid_str);
            }
            else
            {
                formMain.OutLog("----- S7F5 rcvd");
                formMain.OutLog("      DSH_DecodeS7F5() error");
            }

            DSHMSG outMsg = new DSHMSG();
            IntPtr outBuff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref outMsg, 7, 6, 0, outBuff, BUFF_SIZE);
            // The managed strings are passed directly to the encoder. Its status is not kept, and
            // the method returns the D_SendResponse result.
            API.DSH_EncodeS7F6(outBuff, BUFF_SIZE, ppid_str, PPBODY, ref len);
            outMsg.length = len;
            i = HSMS.D_SendResponse(ref outMsg, trid);
            formMain.OutLog("----- S7F6 sent");
            formMain.OutLog("      ppid    = " + ppid_str);
            formMain.OutLog("      ppbody  = " + PPBODY);

            Marshal.FreeCoTaskMem(ppid);
            Marshal.FreeCoTaskMem(outBuff);

            return i;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int i;
            // Both output buffers are sized from the full message length plus one, with minimums
            // of 64 and 256 bytes, because each decoded string is part of the message.
            IntPtr ppid = Marshal.AllocCoTaskMem(Math.Max(64, smsg.length + 1));
            IntPtr ppbody = Marshal.AllocCoTaskMem(Math.Max(256, smsg.length + 1));
            i = API.DSH_DecodeS7F6(smsg.buffer, smsg.length, ppid, ppbody);
            if (i == 0)
            {
                formMain.OutLog("----- S7F6 rcvd");
                formMain.OutLog("      ppid    = " + Marshal.PtrToStringAnsi(ppid));
                formMain.OutLog("      ppbody  = " + Marshal.PtrToStringAnsi(ppbody));
            }
            // Both buffers are freed whether decoding succeeded or not.
            Marshal.FreeCoTaskMem(ppid);
            Marshal.FreeCoTaskMem(ppbody);
            return i;
        }
    }
}
