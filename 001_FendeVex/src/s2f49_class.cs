/*
 * Sends, decodes, answers and logs a stream 2 function 49 message, along with its stream 2
 * function 50 reply. The S2F49 message carries an object specifier, a command name and a list of
 * named parameters with values. The reply carries an overall ack plus a per-parameter name and ack
 * list. send_req builds a TERCMD_INFO from fixed strings, encodes it and sends it. recv_req
 * decodes an incoming S2F49, shows it and frees it, then builds a TERCMD_ERR_INFO with the overall
 * ack and two fixed parameter entries and sends it under the caller's trid. recv_rsp decodes that
 * reply. Each structure the library fills is released with its Dsh free call after the last read.
 */
namespace FendeVex
{
    using System;
    using System.Runtime.InteropServices;

    class s2f49_class
    {
        /*--- buffer size defined for sample ---*/
        private const Int32 BUFF_SIZE = 4096;

        /*--- transaction id -------------------*/
        static Int32 trid_send = 0;

        /// <summary>
        /// OBJ_SPEC and RCMD form the header of each outgoing S2F49, and the CP_NAME/CP_VAL pairs
        /// become its two parameters. The two CP_NAME values are also reused as names in the S2F50
        /// reply.
        /// </summary>
        private static string OBJ_SPEC = "PP-OBJECT";
        private static string RCMD = "PP-SELECT";
        private static string CP_NAME_1 = "PP-CC011";
        private static string CP_VAL_1 = "RCP111";
        private static string CP_NAME_2 = "PP-CC022";
        private static string CP_VAL_2 = "RCP222";

        /// <summary>
        /// Overall ack for the reply: 0 when the received S2F49 decodes and 1 when it does not.
        /// </summary>
        private static Int32 ACK = 0;
        private static Int32 NAK = 1;
        /// <summary>
        /// Per-parameter ack values that recv_req puts against the first and second parameter names
        /// in each reply.
        /// </summary>
        private static Int32 ACK1 = 1;
        private static Int32 ACK2 = 2;

        /**************************************************************************
         * S2F49 Send Request
         *************************************************************************/
        public static Int32 send_req()
        {
            Int32 ret = 0;          /**< variable for returned code */
            Int32 buffsz = 0;       /**< variable for buffer size   */

            INFO.TERCMD_INFO info = new INFO.TERCMD_INFO();
            DSHMSG smsg = new DSHMSG();

            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);

            // The message is stream 2 function 49, with 1 as the third argument for a primary
            // send.
            comm_lib.set_dshmsg(ref smsg, 2, 49, 1, buffer, BUFF_SIZE);

            // The count of 2 matches the two parameter Put calls that follow.
            LIB.DshInitTERCMD_INFO(ref info,
                    OBJ_SPEC,       /* Null terminated string          */
                    RCMD,           /* Null terminated string          */
                    2);             /* Number of Check parameters      */

            // Each value's length comes from DshStrLen on that same value, so the length and the
            // string stay consistent.
            LIB.DshPutTERCMD_INFO_PARA(ref info,
                    CP_NAME_1,          /* Null terminated string    */
                    16,                 /* string max length         */
                    LIB.DshStrLen(CP_VAL_1),  /* string value length       */
                    CP_VAL_1);          /* string value              */

            LIB.DshPutTERCMD_INFO_PARA(ref info,
                    CP_NAME_2,          /* Null terminated string    */
                    16,                 /* string max length         */
                    LIB.DshStrLen(CP_VAL_2),  /* string value length       */
                    CP_VAL_2);          /* string value              */

            // Encodes into the 4096-byte buffer and reports the used length in buffsz; a non-zero
            // result skips the send.
            ret = API.DSH_EncodeS2F49(buffer, BUFF_SIZE, ref info, ref buffsz);
            if (ret == 0)
            {
                smsg.length = buffsz;
                ret = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (ret == 0)
                {
                    disp_S2F49("S2F49 sent", ref info);
                }
                else
                {
                    formMain.OutLog("      S2F49 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S2F49 Send - Encode Error");
            }

            Marshal.FreeCoTaskMem(buffer);
            // Frees info after the display, which reads its strings and parameter list. No branch
            // returns early, so the free runs on both the success and the error path.
            LIB.DshFreeTERCMD_INFO(ref info);

            return ret;
        }

        /**************************************************************************
         * S2F49 Received
         *************************************************************************/
        public static Int32 recv_req(ref DSHMSG smsg, Int32 trid)
        {
            Int32 ret;

            /*--- decoding received primary message ---*/
            Int32 decrtn;
            INFO.TERCMD_INFO info = new INFO.TERCMD_INFO();

            // The decode status is kept in decrtn so that ret can hold the ack and, later, the
            // send status.
            decrtn = API.DSH_DecodeS2F49(smsg.buffer, smsg.length, ref info);
            if (decrtn == 0)
            {
                disp_S2F49("S2F49 rcvd", ref info);

                ret = ACK;
            }
            else
            {
                formMain.OutLog("----- S2F49 rcvd");
                formMain.OutLog("      DSH_DecodeS2F49() error");

                ret = NAK;
            }

            // Freed here because nothing after this point reads info; it must stay after
            // disp_S2F49.
            LIB.DshFreeTERCMD_INFO(ref info);

            /*--- send S2F50 response message ---*/
            Int32 buffsz = 0;       /**< variable for buffer size   */
            INFO.TERCMD_ERR_INFO erinfo = new INFO.TERCMD_ERR_INFO();
            DSHMSG rmsg = new DSHMSG();
            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref rmsg, 2, 50, 0, buffer, BUFF_SIZE);

            // Initialises the reply with the ack held in ret (0 or 1) and a parameter count of 2,
            // matching the two calls that follow.
            LIB.DshInitTERCMD_ERR_INFO(ref erinfo, ret, 2);

            // Slots 0 and 1 receive the fixed CP_NAME_1 and CP_NAME_2 names with acks 1 and 2,
            // independent of the parameters that were actually received.
            LIB.DshPutTERCMD_ERR_PARA(ref erinfo,
                    0,                 /* Parameter index           */
                    CP_NAME_1,         /* Null terminated string    */
                    ACK1);
            LIB.DshPutTERCMD_ERR_PARA(ref erinfo,
                    1,                 /* Parameter index           */
                    CP_NAME_2,         /* Null terminated string    */
                    ACK2);

            API.DSH_EncodeS2F50(buffer, BUFF_SIZE, ref erinfo, ref buffsz);
            rmsg.length = buffsz;

            ret = HSMS.D_SendResponse(ref rmsg, trid);

            // Logs the reply after the send, whether or not D_SendResponse succeeded; erinfo is
            // freed only after this read.
            disp_TERCMD_ERR("S2F50 sent", ref erinfo);

            Marshal.FreeCoTaskMem(buffer);
            LIB.DshFreeTERCMD_ERR_INFO(ref erinfo);

            // Returns the status of sending the response, not the ack value.
            return ret;
        }

        /**************************************************************************
         * S2F50 Recieved
         *************************************************************************/
        public static Int32 recv_rsp(ref DSHMSG smsg, Int32 trid)
        {
            Int32 ret;

            INFO.TERCMD_ERR_INFO erinfo = new INFO.TERCMD_ERR_INFO();

            // Decodes the reply; the free below runs on both the success and the failure branch,
            // after any display.
            ret = API.DSH_DecodeS2F50(smsg.buffer, smsg.length, ref erinfo);
            if (ret == 0)
            {
                disp_TERCMD_ERR("S2F50 rcvd", ref erinfo);
            }
            else
            {
                formMain.OutLog("----- S2F50 rcvd");
                formMain.OutLog("      DSH_DecodeS2F50()");
            }

            LIB.DshFreeTERCMD_ERR_INFO(ref erinfo);

            return ret;
        }

        /**************************************************************************
         * 
         * display S2F49 message
         * 
         *************************************************************************/
        private static void disp_S2F49(string title, ref INFO.TERCMD_INFO info)
        {

            Int32 i;

            // A 256-byte scratch block that dsh_edit_vdval formats each value into before it is
            // read as an ANSI string. It is freed at the end of the method.
            IntPtr buff = Marshal.AllocCoTaskMem(256);

            INFO.TERCMD_PARA para = new INFO.TERCMD_PARA();

            formMain.OutLog("----- " + title);
            formMain.OutLog("    objspec   = " + Marshal.PtrToStringAnsi(info.objspec));
            formMain.OutLog("    rcmd      = " + Marshal.PtrToStringAnsi(info.rcmd));
            formMain.OutLog("    cp_count  = " + info.cp_count.ToString());

            if (info.cp_count > 0)
            {
                IntPtr[] cplist = new IntPtr[info.cp_count];

                Marshal.Copy(info.cp_list, cplist, 0, info.cp_count);

                for (i = 0; i < info.cp_count; i++)
                {
                    // cp_list points to cp_count pointers, and each one is read into a
                    // TERCMD_PARA.
                    para = (INFO.TERCMD_PARA)Marshal.PtrToStructure(cplist[i], typeof(INFO.TERCMD_PARA));

                    formMain.OutLog("      " + (i + 1).ToString() + ". cpname = " + Marshal.PtrToStringAnsi(para.cpname));

                    int j;
                    int count;
                    int[] fmt;
                    int[] size;
                    IntPtr[] val;

                    count = para.cpx_count;
                    // Values are printed only when cpx_count is positive and cpx_list is null. In
                    // that case cpval_fmt, cpval_size and cpval are parallel arrays of cpx_count
                    // entries; otherwise only the parameter name is printed.
                    if ((count > 0) && (para.cpx_list == IntPtr.Zero))
                    {
                        fmt = new Int32[count];
                        Marshal.Copy(para.cpval_fmt, fmt, 0, count);

                        size = new Int32[count];
                        Marshal.Copy(para.cpval_size, size, 0, count);

                        val = new IntPtr[count];
                        Marshal.Copy(para.cpval, val, 0, count);

                        // One value is printed on the same level as the name. Several values go
                        // under a "<list>" line; for example, a count of 3 prints that line and
                        // then three val lines, each using the matching format entry.
                        if (count == 1)
                        {
                            LIB.dsh_edit_vdval(buff, fmt[0], val[0], 0);
                            formMain.OutLog("        val  =  " + Marshal.PtrToStringAnsi(buff));
                        }
                        else
                        {
                            formMain.OutLog("       <list>");
                            for (j = 0; j < count; j++)
                            {
                                LIB.dsh_edit_vdval(buff, fmt[j], val[j], 0);
                                formMain.OutLog("          val  =  " + Marshal.PtrToStringAnsi(buff));
                            }
                        }
                    }
                }
            }

            Marshal.FreeCoTaskMem(buff);
        }

        /**************************************************************************
         * 
         * display TERCMD_ERR message
         * 
         *************************************************************************/
        private static void disp_TERCMD_ERR(string title, ref INFO.TERCMD_ERR_INFO erinfo)
        {

            formMain.OutLog("----- " + title);
            formMain.OutLog("    hack      = " + erinfo.hcack.ToString());
            formMain.OutLog("    err_count = " + erinfo.err_count.ToString());

            if (erinfo.err_count > 0)
            {
                // cpname_list and cepack_list are parallel unmanaged arrays of err_count entries,
                // holding name string pointers and integer acks. Entry i of each list is printed
                // together.
                IntPtr[] namelist = new IntPtr[erinfo.err_count];
                Marshal.Copy(erinfo.cpname_list, namelist, 0, erinfo.err_count);

                int[] acklist = new Int32[erinfo.err_count];
                Marshal.Copy(erinfo.cepack_list, acklist, 0, erinfo.err_count);

                Int32 i;

                for (i = 0; i < erinfo.err_count; i++)
                {
                    formMain.OutLog("      " + (i + 1).ToString() + ". cpname  = " + Marshal.PtrToStringAnsi(namelist[i]));
                    formMain.OutLog("         cpack   = " + acklist[i].ToString());
                }
            }
        }

    }
}
