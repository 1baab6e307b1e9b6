/*
 * Sends, decodes, answers and logs a stream 15 function 7 message that carries one object
 * specifier string, along with its stream 15 function 8 reply. The reply holds an ack value plus a
 * list of error code and text pairs. send_req encodes the fixed OBJSPEC directly, without building
 * an info structure. recv_req decodes an incoming S15F7 into a 128-byte block and answers on every
 * path with an S15F8. That reply always carries both fixed error entries, whatever the decode
 * result. recv_rsp decodes such a reply. disp_TRCP_ERR prints the reply structure both when it is
 * sent and when it is received.
 */
namespace FendeVex
{
    using System;
    using System.Runtime.InteropServices;

    class s15f7_class
    {
        /*--- buffer size defined for sample ---*/
        private const Int32 BUFF_SIZE = 4096;

        /*--- transaction id -------------------*/
        static Int32 trid_send = 0;

        /********************************************
         * 
         *  Data for S15F7
         * 
         ********************************************/
        private static string OBJSPEC = "RCP100";


        /********************************************
         * 
         *  Data for S15F8
         * 
         ********************************************/
        private static Int32 RMACK = 0;
        /// <summary>
        /// Ack value for the reply when the received S15F7 fails to decode; RMACK, 0, is used when
        /// it decodes.
        /// </summary>
        private static Int32 RMNAK = 1;
        /// <summary>
        /// Both error entries are added to every S15F8 that recv_req builds, including one that
        /// acknowledges with RMACK.
        /// </summary>
        private static Int32 ERR1_CODE = 3;
        private static string ERR1_TEXT = "ERROR-100";
        private static Int32 ERR2_CODE = 3;
        private static string ERR2_TEXT = "ERROR-200";

        /**************************************************************************
         * S15F7 Send Request
         *************************************************************************/
        public static Int32 send_req()
        {
            Int32 ret = 0;          /**< variable for returned code */
            Int32 buffsz = 0;       /**< variable for buffer size   */
            DSHMSG smsg = new DSHMSG();
            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);

            // The message is stream 15 function 7, with 1 as the third argument, as in the other
            // send_req methods.
            comm_lib.set_dshmsg(ref smsg, 15, 7, 1, buffer, BUFF_SIZE);

            // The object specifier is passed as a managed string, so the unmanaged buffer is the
            // only thing to free afterwards.
            ret = API.DSH_EncodeS15F7(buffer, BUFF_SIZE, OBJSPEC, ref buffsz);
            if (ret == 0)
            {
                smsg.length = buffsz;
                ret = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (ret == 0)
                {
                    // The log is written only after a successful send and shows OBJSPEC itself,
                    // not the encoded bytes.
                    disp_S15F7("S15F7 sent", OBJSPEC);
                }
                else
                {
                    formMain.OutLog("      S15F7 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S15F7 Send - Encode Error");
            }

            Marshal.FreeCoTaskMem(buffer);

            // Returns 0 only when both encoding and sending succeeded; otherwise it returns the
            // code of the step that failed.
            return ret;
        }

        /**************************************************************************
         * S15F7 Received
         *************************************************************************/
        public static Int32 recv_req(ref DSHMSG smsg, Int32 trid)
        {
            Int32 ret;

            // The decoder receives this 128-byte block to write the object specifier into;
            // PtrToStringAnsi reads it back later. It is freed near the end, after the reply is
            // sent.
            IntPtr rcpname = Marshal.AllocCoTaskMem(128);

            /*--- decoding received primary message ---*/
            Int32 decrtn;
            decrtn = API.DSH_DecodeS15F7(smsg.buffer, smsg.length, rcpname);
            if (decrtn == 0)
            {
                disp_S15F7("S15F7 rcvd", Marshal.PtrToStringAnsi(rcpname));

                // ret temporarily holds the ack (0 on a good decode, 1 on a failed one). It is
                // passed to the Init call below and then overwritten by the send status.
                ret = RMACK;
            }
            else
            {
                formMain.OutLog("----- S15F7 rcvd");
                formMain.OutLog("      DSH_DecodeS15F7() error");

                ret = RMNAK;
            }

            /*--- send S15F8 response message ---*/
            Int32 buffsz = 0;       /**< variable for buffer size   */
            INFO.TRCP_S15F8_INFO erinfo = new INFO.TRCP_S15F8_INFO();
            DSHMSG rmsg = new DSHMSG();
            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref rmsg, 15, 8, 0, buffer, BUFF_SIZE);

            // Initialises the reply with 0x400, the ack held in ret, and an error count of 2. The
            // count matches the two Put calls that follow.
            LIB.DshInitTRCP_S15F8_INFO(ref erinfo, 0x400, ret, 2);

            LIB.DshPutTRCP_S15F8_INFO(ref erinfo,
                    ERR1_CODE,         /* error code                */
                    ERR1_TEXT);        /* error text                */

            LIB.DshPutTRCP_S15F8_INFO(ref erinfo,
                    ERR2_CODE,          /* error code                */
                    ERR2_TEXT);         /* error text                */

            API.DSH_EncodeS15F8(buffer, BUFF_SIZE, ref erinfo, ref buffsz);
            rmsg.length = buffsz;

            ret = HSMS.D_SendResponse(ref rmsg, trid);

            // Logs the reply after the send, whether or not D_SendResponse succeeded.
            disp_TRCP_ERR("S15F8 sent", ref erinfo);

            Marshal.FreeCoTaskMem(buffer);
            Marshal.FreeCoTaskMem(rcpname);
            // Frees the reply structure last, because disp_TRCP_ERR above still reads its error
            // list.
            LIB.DshFreeTRCP_S15F8_INFO(ref erinfo);

            // Returns the status of sending the response, not the ack value.
            return ret;
        }

        /**************************************************************************
         * S15F8 Recieved
         *************************************************************************/
        public static Int32 recv_rsp(ref DSHMSG smsg, Int32 trid)
        {
            Int32 ret;

            INFO.TRCP_S15F8_INFO erinfo = new INFO.TRCP_S15F8_INFO();

            // Decodes the reply into erinfo. The full structure is printed on success and only an
            // error line on failure; the decode status is returned.
            ret = API.DSH_DecodeS15F8(smsg.buffer, smsg.length, ref erinfo);
            if (ret == 0)
            {
                disp_TRCP_ERR("S15F8 rcvd", ref erinfo);
            }
            else
            {
                formMain.OutLog("----- S15F8 rcvd");
                formMain.OutLog("      DSH_DecodeS15F8() error");
            }

            return ret;
        }

        /**************************************************************************
         * 
         * display S15F7 message
         * 
         *************************************************************************/
        private static void disp_S15F7(
            string title, 
            string objspec)
        {
            IntPtr buff = Marshal.AllocCoTaskMem(256);

            formMain.OutLog("----- " + title);
            formMain.OutLog("    objspec     = " + objspec);

            Marshal.FreeCoTaskMem(buff);
        }

        /**************************************************************************
         * 
         * display S15F8 message
         * 
         *************************************************************************/
        private static void disp_TRCP_ERR(string title, ref INFO.TRCP_S15F8_INFO erinfo)
        {
            formMain.OutLog("----- " + title);
            formMain.OutLog("    rmspace   = " + erinfo.rmspace.ToString());
            formMain.OutLog("    rmack     = " + erinfo.rmack.ToString());
            formMain.OutLog("    err_count = " + erinfo.err_count.ToString());

            // err_list points to err_count unmanaged pointers. Each pointer is read into a
            // TERR_INFO, whose errtext is itself a pointer to an ANSI string.
            if (erinfo.err_count > 0)
            {
                IntPtr[] erlist = new IntPtr[erinfo.err_count];

                Marshal.Copy(erinfo.err_list, erlist, 0, erinfo.err_count);

                INFO.TERR_INFO err = new INFO.TERR_INFO();
                for (int i = 0; i < erinfo.err_count; i++)
                {
                    err = (INFO.TERR_INFO)Marshal.PtrToStructure(erlist[i], typeof(INFO.TERR_INFO));

                    formMain.OutLog("      " + (i + 1).ToString() + ". errcode  = " + err.errcode.ToString());
                    formMain.OutLog("         errtext  = " + Marshal.PtrToStringAnsi(err.errtext));
                }
            }
        }
    }
}
