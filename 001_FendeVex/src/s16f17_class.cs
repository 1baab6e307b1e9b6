/*
 * Sends, decodes, answers and logs a stream 16 function 17 message that carries a list of project
 * id strings, along with its stream 16 function 18 reply. send_req puts two fixed ids into a
 * TPRJ_DEQ_INFO, encodes it and sends it. recv_req decodes an incoming list and builds a reply
 * that echoes the decoded ids back, together with an ack and two fixed error entries. It then
 * sends that reply under the caller's trid. recv_rsp decodes such a reply. The two display methods
 * print the request list and the reply, which holds both an id list and an error list.
 */
namespace FendeVex
{
    using System;
    using System.Runtime.InteropServices;

    class s16f17_class
    {
        /*--- buffer size defined for sample ---*/
        private const Int32 BUFF_SIZE = 4096;

        /*--- transaction id -------------------*/
        static Int32 trid_send = 0;

        /********************************************
         * 
         *  Data for S16F17
         * 
         ********************************************/
        private static string PRJID1 = "PJ1000";
        /// <summary>
        /// PRJID1 and PRJID2 are the two ids put into each outgoing S16F17.
        /// </summary>
        private static string PRJID2 = "PJ2000";

        /********************************************
         * 
         *  Data for S16F18
         * 
         ********************************************/
        private static Int32 PJACK = 0;
        /// <summary>
        /// Ack value for the reply when the received S16F17 fails to decode; PJACK, 0, is used on
        /// success.
        /// </summary>
        private static Int32 PJNAK = 1;
        /// <summary>
        /// Both error pairs are added to every S16F18 that recv_req builds, whatever the ack.
        /// </summary>
        private static Int32 ERR1_CODE = 2;
        private static string ERR1_TEXT = "ERROR-100";
        private static Int32 ERR2_CODE = 3;
        private static string ERR2_TEXT = "ERROR-200";

        /**************************************************************************
         * S16F17 Send Request
         *************************************************************************/
        public static Int32 send_req()
        {
            Int32 ret = 0;          /**< variable for returned code */
            Int32 buffsz = 0;       /**< variable for buffer size   */
            DSHMSG smsg = new DSHMSG();
            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);

            // The message is stream 16 function 17, with 1 as the third argument for a primary
            // send.
            comm_lib.set_dshmsg(ref smsg, 16, 17, 1, buffer, BUFF_SIZE);

            INFO.TPRJ_DEQ_INFO info = new INFO.TPRJ_DEQ_INFO();

            // The count of 2 matches the two Put calls that follow.
            LIB.DshInitTPRJ_DEQ_INFO(ref info, 2);

            LIB.DshPutTPRJ_DEQ_INFO(ref info, PRJID1);
            LIB.DshPutTPRJ_DEQ_INFO(ref info, PRJID2);

            // Encodes into the 4096-byte buffer and reports the used length in buffsz; a non-zero
            // result skips the send.
            ret = API.DSH_EncodeS16F17(buffer, BUFF_SIZE, ref info, ref buffsz);
            if (ret == 0)
            {
                smsg.length = buffsz;
                ret = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (ret == 0)
                {
                    disp_S16F17("S16F17 sent", ref info);
                }
                else
                {
                    formMain.OutLog("      S16F17 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S16F17 Send - Encode Error");
            }

            Marshal.FreeCoTaskMem(buffer);

            // Returns 0 only when both encoding and sending succeeded; otherwise it returns the
            // code of the step that failed.
            return ret;
        }

        /**************************************************************************
         * S16F17 Received
         *************************************************************************/
        public static Int32 recv_req(ref DSHMSG smsg, Int32 trid)
        {
            Int32 ret;

            /*--- decoding received primary message ---*/
            Int32 decrtn;
            // The decoded info serves twice: it is displayed here, and later its prj_count and
            // prj_list become the id list echoed in the reply.
            INFO.TPRJ_DEQ_INFO info = new INFO.TPRJ_DEQ_INFO();

            decrtn = API.DSH_DecodeS16F17(smsg.buffer, smsg.length, ref info);
            if (decrtn == 0)
            {
                disp_S16F17("S16F17 rcvd", ref info);

                // ret temporarily holds the ack (0 on a good decode, 1 on a failed one). It is
                // passed to the Init call below and then overwritten by the send status.
                ret = PJACK;
            }
            else
            {
                formMain.OutLog("----- S16F17 rcvd");
                formMain.OutLog("      DSH_DecodeS16F17() error");

                ret = PJNAK;
            }

            /*--- send S16F18 response message ---*/
            Int32 buffsz = 0;       /**< variable for buffer size   */
            INFO.TPRJ_ERR_INFO erinfo = new INFO.TPRJ_ERR_INFO();
            DSHMSG rmsg = new DSHMSG();
            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref rmsg, 16, 18, 0, buffer, BUFF_SIZE);

            // Initialises the reply with the number of received ids, the ack held in ret, and an
            // error count of 2 for the two Put calls that follow.
            LIB.DshInitTPRJ_ERR_INFO(ref erinfo, info.prj_count, ret, 2);

            LIB.DshPutTPRJ_ERR_INFO(ref erinfo,
                    ERR1_CODE,
                    ERR1_TEXT);
            
            LIB.DshPutTPRJ_ERR_INFO(ref erinfo,
                    ERR2_CODE,
                    ERR2_TEXT);

            // Each received id pointer is handed straight to DshPutTPRJ_ERR_PRJID without
            // conversion to a managed string. For example, two decoded ids give prj_count 2, which
            // gives two Put calls in decode order.
            if (info.prj_count > 0)
            {
                IntPtr[] prjlist = new IntPtr[info.prj_count];

                Marshal.Copy(info.prj_list, prjlist, 0, info.prj_count);

                for (int i = 0; i < info.prj_count; i++)
                {
                    LIB.DshPutTPRJ_ERR_PRJID(ref erinfo, prjlist[i]);
                }
            }

            API.DSH_EncodeS16F18(buffer, BUFF_SIZE, ref erinfo, ref buffsz);
            rmsg.length = buffsz;

            ret = HSMS.D_SendResponse(ref rmsg, trid);

            // Logs the reply after the send, whether or not D_SendResponse succeeded.
            disp_TPRJ_ERR_INFO("S16F18 sent", ref erinfo);

            Marshal.FreeCoTaskMem(buffer);
            // Frees the reply structure after disp_TPRJ_ERR_INFO, because the display reads its id
            // and error lists.
            LIB.DshFreeTPRJ_ERR_INFO(ref erinfo);

            // Returns the status of sending the response, not the ack value.
            return ret;
        }

        /**************************************************************************
         * S16F18 Recieved
         *************************************************************************/
        public static Int32 recv_rsp(ref DSHMSG smsg, Int32 trid)
        {
            Int32 ret;

            INFO.TPRJ_ERR_INFO erinfo = new INFO.TPRJ_ERR_INFO();

            // Decodes the reply. The full structure is printed on success and only an error line
            // on failure; the decode status is returned.
            ret = API.DSH_DecodeS16F18(smsg.buffer, smsg.length, ref erinfo);
            if (ret == 0)
            {
                disp_TPRJ_ERR_INFO("S16F18 rcvd", ref erinfo);
            }
            else
            {
                formMain.OutLog("----- S16F18 rcvd");
                formMain.OutLog("      DSH_DecodeS16F17()");
            }

            return ret;
        }

        /**************************************************************************
         * 
         * display S16F17 message
         * 
         *************************************************************************/
        private static void disp_S16F17(string title, ref INFO.TPRJ_DEQ_INFO info)
        {

            formMain.OutLog("----- " + title);
            formMain.OutLog("     prjid count  = " + info.prj_count.ToString());

            // prj_list points to prj_count pointers to ANSI strings. The copy is skipped for a
            // zero or negative count, which Marshal.Copy could not take as a negative length.
            if (info.prj_count > 0)
            {
                IntPtr[] prjlist = new IntPtr[info.prj_count];

                Marshal.Copy(info.prj_list, prjlist, 0, info.prj_count);

                for (int i = 0; i < info.prj_count; i++)
                {
                    formMain.OutLog("       " + (i + 1).ToString() + ". prjobid  = " + Marshal.PtrToStringAnsi(prjlist[i]));
                }
            }
        }

        /**************************************************************************
         * 
         * display S16F18 message
         * 
         *************************************************************************/
        private static void disp_TPRJ_ERR_INFO(string title, ref INFO.TPRJ_ERR_INFO erinfo)
        {

            formMain.OutLog("----- " + title);
            formMain.OutLog("     prjid count  = " + erinfo.prj_count.ToString());

            // The reply holds two independent lists, ids and then error entries. Each list is
            // guarded by its own count, so either can be empty while the other prints.
            if (erinfo.prj_count > 0)
            {
                IntPtr[] prjlist = new IntPtr[erinfo.prj_count];

                Marshal.Copy(erinfo.prj_list, prjlist, 0, erinfo.prj_count);

                for (int i = 0; i < erinfo.prj_count; i++)
                {
                    formMain.OutLog("       " + (i + 1).ToString() + ". prjobid  = " + Marshal.PtrToStringAnsi(prjlist[i]));

                }
            }

            formMain.OutLog("    acka      = " + erinfo.acka.ToString());
            formMain.OutLog("    err_count = " + erinfo.err_count.ToString());

            // Each err_list entry points to a TERR_INFO, which is read with PtrToStructure; its
            // errtext is a pointer to an ANSI string.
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
