/*
 * Sends, decodes, answers and logs a stream 2 function 31 message that carries a time string,
 * along with its one-value stream 2 function 32 reply. send_req formats the local clock into a
 * 16-character string, encodes it and sends it. recv_req decodes the time into a 64-byte block,
 * logs it, and answers on every path with an ack that reflects the decode result. recv_rsp decodes
 * and logs that ack.
 */
namespace FendeVex
{
    using System;
    using System.Runtime.InteropServices;

    class s2f31_class
    {
        /*--- buffer size defined for sample ---*/
        private const Int32 BUFF_SIZE = 4096;

        /*--- transaction id -------------------*/
        static Int32 trid_send = 0;

        /// <summary>
        /// Ack values for the S2F32 reply: 0 when the received time decodes and 1 when it does not.
        /// </summary>
        private static Int32 ACK = 0;
        private static Int32 NAK = 1;

        /**************************************************************************
         * S2F31 Send Request
         *************************************************************************/
        public static Int32 send_req()
        {
            Int32 ret = 0;          /**< variable for returned code */
            Int32 buffsz = 0;       /**< variable for buffer size   */
            DSHMSG smsg = new DSHMSG();
            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);

            // The message is stream 2 function 31, with 1 as the third argument for a primary
            // send.
            comm_lib.set_dshmsg(ref smsg, 2, 31, 1, buffer, BUFF_SIZE);

            DateTime dt = DateTime.Now;
            // The format gives 16 digits: a four-digit year, then two digits each for month, day,
            // 24-hour hour, minute, second and hundredths of a second, all from local time.
            string now = dt.ToString("yyyyMMddHHmmssff");

            ret = API.DSH_EncodeS2F31(buffer, BUFF_SIZE, now, ref buffsz);
            if (ret == 0)
            {
                smsg.length = buffsz;
                ret = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (ret == 0)
                {
                    // This branch is reached only when ret is 0, so the logged ei value is 0.
                    formMain.OutLog("----- S2F31 sent ei = " + ret.ToString());
                    formMain.OutLog("      DateTime = " + now);
                }
                else
                    formMain.OutLog("      S2F31 send request error");
            }
            else
            {
                formMain.OutLog("    S2F31 Encode Error");
            }

            Marshal.FreeCoTaskMem(buffer);

            return ret;
        }

        /**************************************************************************
         * S2F31 Received
         *************************************************************************/
        public static Int32 recv_req(ref DSHMSG smsg, Int32 trid)
        {
            Int32 ret;
            Int32 ack;

            // The decoder writes the received time string into this 64-byte block. It is freed
            // after the reply is sent.
            IntPtr tvtime = Marshal.AllocCoTaskMem(64);

            formMain.OutLog("----- S2F31 rcvd");

            /*--- decoding received primary message ---*/
            Int32 decrtn;
            // The decode status is kept apart from ret so that ret can carry the result of sending
            // the reply.
            decrtn = API.DSH_DecodeS2F31(smsg.buffer, smsg.length, tvtime);
            if (decrtn == 0)
            {
                string val = Marshal.PtrToStringAnsi(tvtime);
                formMain.OutLog("      Date/Time = " + val);

                ack = ACK;
            }
            else
            {
                formMain.OutLog("      DSH_DecodeS2F32() error");

                ack = NAK;
            }

            /*--- send S2F32 response message ---*/
            Int32 buffsz = 0;       /**< variable for buffer size   */
            DSHMSG rmsg = new DSHMSG();
            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);

            // The reply is stream 2 function 32, with 0 as the third argument, and it is sent
            // under the caller's trid.
            comm_lib.set_dshmsg(ref rmsg, 2, 32, 0, buffer, BUFF_SIZE);

            API.DSH_EncodeS2F32(buffer, BUFF_SIZE, ack, ref buffsz);
            rmsg.length = buffsz;

            ret = HSMS.D_SendResponse(ref rmsg, trid);

            formMain.OutLog("----- S2F32 sent");
            formMain.OutLog("      ack = " + ack.ToString());

            Marshal.FreeCoTaskMem(buffer);
            Marshal.FreeCoTaskMem(tvtime);

            // Returns the status of sending the response, not the ack.
            return ret;
        }

        /**************************************************************************
         * S2F32 Recieved
         *************************************************************************/
        public static Int32 recv_rsp(ref DSHMSG smsg, Int32 trid)
        {
            formMain.OutLog("----- S2F32 rcvd");
            
            Int32 ret;
            Int32 ack = 0;

            // On success the header line is logged a second time, followed by the ack; the decode
            // status is returned.
            ret = API.DSH_DecodeS2F32(smsg.buffer, smsg.length, ref ack);
            if (ret == 0)
            {
                formMain.OutLog("----- S2F32 rcvd");
                formMain.OutLog("      ack  = " + ack.ToString());
            }

            return ret;
        }
    }
}
