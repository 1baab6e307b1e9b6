/*
 * Sends and answers the SECS-II S10F1/S10F2 pair over HSMS, logging each step through
 * formMain.OutLog. send_req encodes a fixed terminal id and text into a native buffer and sends it
 * as a request. recv_req decodes an incoming S10F1 and always replies with S10F2. recv_rsp decodes
 * the S10F2 that answers a request sent here. Every method returns the library result code, where
 * INFO.EI_OK means success.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s10f1_class
    {
        private const int BUFF_SIZE = 4096;

        /// <summary>
        /// Passed by ref to D_SendRequest so the call can set it; it is kept for the whole class,
        /// so each send overwrites the previous value.
        /// </summary>
        private static int trid_send=0;
        private static int TID=2;
        private static string TERM_TEXT="This is a sample text.";
        private static int ACK = 0;
        private static int NAK = 1;

        public static int send_req()
        {
            int ei;
            int size = 0;
            DSHMSG sm = new DSHMSG();

            // Native buffer owned by this method: it is encoded into, sent, then freed on every
            // path before returning.
            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            // Stream 10, function 1; the third argument is 1 here and 0 on the reply built in
            // recv_req.
            comm_lib.set_dshmsg(ref sm, 10, 1, 1, buff, BUFF_SIZE);

            //set S10F1 sample data
            ei = API.DSH_EncodeS10F1(buff, BUFF_SIZE, TID, TERM_TEXT, ref size);
            if (ei == INFO.EI_OK)
            {
                sm.length = size;
                ei = HSMS.D_SendRequest(comm_lib.dvno, ref sm, ref trid_send);
                if (ei == INFO.EI_OK)
                {
                    formMain.OutLog("----- S10F1 sent");
                    formMain.OutLog("      tid       = " + TID.ToString());
                    formMain.OutLog("      term text = " + TERM_TEXT);
                }
                else
                {
                    formMain.OutLog("      S10F1 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S10F1 Send - Encode Error");
            }

            Marshal.FreeCoTaskMem(buff);

            return ei;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ei;
            int size=0, tid=0;
            int ack;

            IntPtr temp_int = Marshal.AllocCoTaskMem(256);
            // The decoded text lands in a 256-byte native block and is read back as an ANSI
            // string; the block is freed only after the reply has been sent.
            ei = API.DSH_DecodeS10F1(smsg.buffer, smsg.length, ref tid, temp_int, 256);
            
            if(ei==INFO.EI_OK)
            {
                formMain.OutLog("----- S10F1 rcvd");
                formMain.OutLog("      tid       = " + tid.ToString());
                formMain.OutLog("      term text = " + Marshal.PtrToStringAnsi(temp_int));

                ack = ACK;
            }
            else
            {
                formMain.OutLog("----- S10F1 rcvd");
                formMain.OutLog("      DSH_DecodeS10F1() error");

                ack = NAK;
            }


            //response
            DSHMSG sm = new DSHMSG();
            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            comm_lib.set_dshmsg(ref sm, 10, 2, 0, buff, BUFF_SIZE);

            // The reply is sent even when decoding failed, carrying NAK (1) instead of ACK (0).
            // The returned ei comes from D_SendResponse, so a decode failure shows only in the ack
            // and the log.
            API.DSH_EncodeS10F2(buff, BUFF_SIZE, ack, ref size);
            sm.length = size;
            ei = HSMS.D_SendResponse(ref sm, trid);

            formMain.OutLog("----- S10F2 sent");
            formMain.OutLog("      ack = "+ack.ToString());

            Marshal.FreeCoTaskMem(temp_int);
            Marshal.FreeCoTaskMem(buff);

            return ei;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int ei;
            int ack=0;

            ei = API.DSH_DecodeS10F2(smsg.buffer, smsg.length, ref ack);
            if (ei == INFO.EI_OK)
            {
                formMain.OutLog("----- S10F2 rcvd");
                formMain.OutLog("      ack  = " + ack.ToString());
            }
            return ei;
        }

    }
}
