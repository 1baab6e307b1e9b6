/*
 * Handles S6F23 and its S6F24 reply. send_req encodes the static RSDC value 1 and sends it as a
 * waiting request. recv_req decodes an incoming rsdc, sets RSDA to 0 on success or 1 on a decode
 * error, and answers with S6F24. recv_rsp decodes the rsda in a reply and logs it. RSDA is a
 * static field, so it keeps the value from the last request handled.
 */
using System;
using FendeVex;
using System.Runtime.InteropServices;

namespace FendeVex
{
    public class s6f23_class
    {
        private const int BUFF_SIZE = 128;

        private static int trid_send = 0;

        private const int ACK = 0;

        private static int RSDC = 1;
        private static int RSDA = 0;

        public static int send_req()
        {
            int i;

            int len = 0;
            DSHMSG smsg = new DSHMSG();
            IntPtr out_buff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref smsg, 6, 23, 1, out_buff, BUFF_SIZE);

            // The encoder's return value is not stored. i takes its value only from D_SendRequest,
            // and len is used as the encoder left it.
            API.DSH_EncodeS6F23(out_buff, BUFF_SIZE, RSDC, ref len);

            smsg.length = len;
            i = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
            // The buffer is released once the send call returns. The logging below uses only i and
            // RSDC.
            Marshal.FreeCoTaskMem(out_buff);

            formMain.OutLog("----- S6F23 sent ei = " + i.ToString());
            if (i == 0)
            {
                formMain.OutLog("      rsdc  = " + RSDC.ToString());
            }

            return i;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int i;

            int len = 0;

            formMain.OutLog("----- S6F23 rcvd");

            int rsdc = 0;
            i = API.DSH_DecodeS6F23(smsg.buffer, smsg.length, ref rsdc);
            if (i == 0)
            {
                formMain.OutLog("      rsdc  = " + rsdc.ToString());
                RSDA = ACK;
            }
            else
            {
                formMain.OutLog("      S6F23 decode error");
                // ACK + 1 evaluates to 1, the nonzero RSDA sent back when decoding fails.
                RSDA = ACK + 1;
            }

            DSHMSG outMsg = new DSHMSG();

            IntPtr out_buff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref outMsg, 6, 24, 0, out_buff, BUFF_SIZE);
            // This encode status is replaced by D_SendResponse two lines later, so the method
            // returns the send status.
            i = API.DSH_EncodeS6F24(out_buff, BUFF_SIZE, RSDA, ref len);

            outMsg.buffer = out_buff;
            outMsg.length = len;

            i = HSMS.D_SendResponse(ref outMsg, trid);
            Marshal.FreeCoTaskMem(out_buff);
            formMain.OutLog("----- S6F24 sent ei = " + i.ToString());
            formMain.OutLog("      RSDA  = " + RSDA.ToString());

            return i;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int i;
            int rsda = 0;

            i = API.DSH_DecodeS6F24(smsg.buffer, smsg.length, ref rsda);
            formMain.OutLog("----- S6F24 rcvd ei = " + i.ToString());
            if (i == 0)
            {
                formMain.OutLog("      rsda  = " + rsda.ToString());
            }
            return i;
        }

    }
}
