/*
 * Builds, sends, decodes and logs a stream 10 function 5 message that carries a numeric id and a
 * list of text lines, along with its one-value stream 10 function 6 reply. send_req fills a
 * TTERMTEXT_INFO with three fixed texts, encodes it into an unmanaged buffer and passes it to
 * HSMS.D_SendRequest. recv_req decodes an incoming message and answers on every path with an S10F6
 * whose ack reflects whether decoding succeeded. recv_rsp decodes that reply. disp_S10F5 serves
 * both the sent and the received paths to print the structure to formMain's log.
 */
namespace FendeVex
{
    using System;
    using System.Runtime.InteropServices;

    class s10f5_class
    {
        /*--- buffer size defined for sample ---*/
        private const Int32 BUFF_SIZE = 4096;

        /*--- transaction id -------------------*/
        static Int32 trid_send = 0;

        /// <summary>
        /// Becomes the tid of the outgoing structure; the three texts below become its lines, in
        /// the order they are put.
        /// </summary>
        private static Int32 TID = 2;
        private static string TERM_TEXT1 = "Check TERM_TEXT100-1000";
        private static string TERM_TEXT2 = "Check TERM_TEXT100-2000";
        private static string TERM_TEXT3 = "Check TERM_TEXT100-3000";

        /// <summary>
        /// Ack values for the S10F6 reply: recv_req sends 0 when the received S10F5 decodes and 1
        /// when it does not.
        /// </summary>
        private static Int32 ACK = 0;
        private static Int32 NAK = 1;

        /**************************************************************************
         * S10F5 Send Request
         *************************************************************************/
        public static Int32 send_req()
        {
            Int32 ret = 0;          /**< variable for returned code */
            Int32 buffsz = 0;       /**< variable for buffer size   */
            DSHMSG smsg = new DSHMSG();
            // Unmanaged buffer that the encoder writes into. No branch returns early, so the free
            // at the end is reached on both the success and the error path.
            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);

            // The arguments are stream 10 and function 5, with 1 as the third argument. Each
            // send_req in these files passes 1 there, and each response builder passes 0.
            comm_lib.set_dshmsg(ref smsg, 10, 5, 1, buffer, BUFF_SIZE);

            INFO.TTERMTEXT_INFO info = new INFO.TTERMTEXT_INFO();

            // The count of 3 matches the three Put calls that follow; keep the two in step when
            // adding or removing texts.
            LIB.DshInitTTERMTEXT_INFO(ref info,
                    TID,
                    3);

            LIB.DshPutTTERMTEXT_INFO(ref info, TERM_TEXT1);
            LIB.DshPutTTERMTEXT_INFO(ref info, TERM_TEXT2);
            LIB.DshPutTTERMTEXT_INFO(ref info, TERM_TEXT3);

            // Encodes into at most BUFF_SIZE bytes and reports the bytes used in buffsz. A
            // non-zero result skips the send and is returned to the caller.
            ret = API.DSH_EncodeS10F5(buffer, BUFF_SIZE, ref info, ref buffsz);
            if (ret == 0)
            {
                // Narrows the message length from the 4096-byte capacity that set_dshmsg recorded
                // to the size actually encoded.
                smsg.length = buffsz;
                ret = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (ret == 0)
                {
                    disp_S10F5("S10F5 sent", ref info);
                }
                else
                {
                    formMain.OutLog("      S10F5 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S10F5 Send - Encode Error");
            }

            Marshal.FreeCoTaskMem(buffer);

            // Returns 0 only when both encoding and sending returned 0; otherwise it returns the
            // code of the step that failed.
            return ret;
        }

        /**************************************************************************
         * S10F5 Received
         *************************************************************************/
        public static Int32 recv_req(ref DSHMSG smsg, Int32 trid)
        {
            Int32 ret;
            Int32 ack;

            IntPtr page = Marshal.AllocCoTaskMem(256);

            /*--- decoding received primary message ---*/
            Int32 decrtn;

            INFO.TTERMTEXT_INFO info = new INFO.TTERMTEXT_INFO();

            // The decode status is kept in decrtn so that ret can carry the result of sending the
            // reply.
            decrtn = API.DSH_DecodeS10F5(smsg.buffer, smsg.length, ref info);
            if (decrtn == 0)
            {
                disp_S10F5("S10F5 rcvd", ref info);

                // The decode result picks the ack: a result of 0 gives ack 0, and any other value
                // gives ack 1.
                ack = ACK;
            }
            else
            {
                formMain.OutLog("----- S10F5 rcvd");
                formMain.OutLog("      DSH_DecodeS10F5() error");

                ack = NAK;
            }

            /*--- send S10F6 response message ---*/
            Int32 buffsz = 0;       /**< variable for buffer size   */
            DSHMSG rmsg = new DSHMSG();
            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);

            // The reply is stream 10 function 6, with 0 as the third argument. It goes back under
            // the caller's trid, so it pairs with the request that was received.
            comm_lib.set_dshmsg(ref rmsg, 10, 6, 0, buffer, BUFF_SIZE);

            API.DSH_EncodeS10F6(buffer, BUFF_SIZE, ack, ref buffsz);
            rmsg.length = buffsz;

            ret = HSMS.D_SendResponse(ref rmsg, trid);

            formMain.OutLog("----- S10F6 sent");
            formMain.OutLog("      ack = " + ack.ToString());

            Marshal.FreeCoTaskMem(page);
            Marshal.FreeCoTaskMem(buffer);

            // Returns the status of sending the response, not the ack that was sent.
            return ret;
        }

        /**************************************************************************
         * S10F6 Recieved
         *************************************************************************/
        public static Int32 recv_rsp(ref DSHMSG smsg, Int32 trid)
        {
            Int32 ret;
            Int32 ack = 0;

            // Decodes the single ack value. The ack is logged only when decoding succeeds; on
            // failure nothing is logged, and the decode status is returned.
            ret = API.DSH_DecodeS10F6(smsg.buffer, smsg.length, ref ack);
            if (ret == 0)
            {
                formMain.OutLog("----- S10F6 rcvd");
                formMain.OutLog("      ack  = " + ack.ToString());
            }

            return ret;
        }

        /**************************************************************************
         * 
         * display S10F5 message
         * 
         *************************************************************************/
        private static void disp_S10F5(string title, ref INFO.TTERMTEXT_INFO info)
        {

            formMain.OutLog("----- " + title);
            formMain.OutLog("      tid        = " + info.tid.ToString());
            formMain.OutLog("      text count = " + info.text_count.ToString());

            // The check skips the copy when the count is zero or negative; Marshal.Copy would
            // reject a negative length.
            if (info.text_count > 0)
            {
                IntPtr[] txtlist = new IntPtr[info.text_count];

                // text_list points to an unmanaged array of text_count string pointers. The
                // pointers are copied into a managed array first, and each one is then read as an
                // ANSI string.
                Marshal.Copy(info.text_list, txtlist, 0, info.text_count);

                for (int i = 0; i < info.text_count; i++)
                {
                    formMain.OutLog("        " + (i + 1).ToString() +". text = " + Marshal.PtrToStringAnsi(txtlist[i]));
                }
            }
        }
    }
}
