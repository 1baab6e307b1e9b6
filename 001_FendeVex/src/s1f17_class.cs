/*
 * Handles the S1F17/S1F18 exchange. send_req sends S1F17 as a waiting request with no body (zero
 * pointer, zero length). recv_req answers an incoming S1F17 with an S1F18 encoded with 0. recv_rsp
 * decodes the S1F18 reply and logs its ack only when decoding returns 0. Each method returns the
 * status of its last library call.
 */
using System;
using FendeVex;
using System.Runtime.InteropServices;

namespace FendeVex
{
    public class s1f17_class
    {
        private const int BUFF_SIZE = 128;

        /// <summary>
        /// D_SendRequest fills this through ref; it is one static slot shared by every send_req
        /// call.
        /// </summary>
        private static int trid_send = 0;

        private const int ACK = 0;

        // ON LINE REQUEST (H->E)
        public static int send_req()
        {
            int i;
            DSHMSG smsg = new DSHMSG();

            comm_lib.set_dshmsg(ref smsg, 1, 17, 1, IntPtr.Zero, 0);

            i = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);

            formMain.OutLog("----- S1F17 sent ei = " + i.ToString());

            return i;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int i;

            int len = 0;

            formMain.OutLog("----- S1F17 rcvd");

            DSHMSG outMsg = new DSHMSG();
            IntPtr outBuff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref outMsg, 1, 18, 0, outBuff, BUFF_SIZE);

            // The literal 0 passed here is the same value that ACK logs below.
            i = API.DSH_EncodeS1F18(outBuff, BUFF_SIZE, 0, ref len);

            outMsg.buffer = outBuff;
            outMsg.length = len;

            // The encode status in i is replaced here, so the caller gets only the D_SendResponse
            // status.
            i = HSMS.D_SendResponse(ref outMsg, trid);
            Marshal.FreeCoTaskMem(outBuff);
            formMain.OutLog("----- S1F18 sent ei = " + i.ToString());
            formMain.OutLog("      ACK  = " + ACK.ToString());

            return i;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int i;
            int ack = 0;

            i = API.DSH_DecodeS1F18(smsg.buffer, smsg.length, ref ack);
            formMain.OutLog("----- S1F18 rcvd ei = " + i.ToString());
            if (i == 0)
            {
                formMain.OutLog("      ack = " + ack.ToString());
            }
            return i;
        }

    }
}
