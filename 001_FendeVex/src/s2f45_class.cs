/*
 * Sends S2F45, which defines limit attributes for variables, and produces or reads the S2F46
 * acknowledge. send_req builds a TLIMIT_LIST of two TLIMIT_INFO groups, each holding limit ids
 * with upper and lower bounds, then encodes and sends it. recv_req decodes and logs an incoming
 * list and answers with a fixed TLIMIT_ERR_LIST, and recv_rsp decodes and logs such an answer.
 * Nested native structures are built bottom-up: an inner structure is set up, filled, put into its
 * list, then freed and set up again for the next group. disp_S2F45 and disp_TLIMIT_ERR walk the
 * nested pointer arrays to print them.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s2f45_class
    {
        private const int BUFF_SIZE = 4096;

        private static int trid_send = 0;
        /// <summary>
        /// Number of groups in the list; it must match the two DshPutTLIMIT_LIST calls in send_req.
        /// </summary>
        private static int LIMIT_COUNT = 2;
        /// <summary>
        /// Group 1 holds three limits: id 11 with bounds 10 to 50, id 22 with 51 to 70, and id 33
        /// with 71 to 100.
        /// </summary>
        private static int LIMIT_1_ID_COUNT = 3;
        private static int LIMIT_1_ID_1 = 11;
        private static UInt16 LMTID_1_1_LOWER = 10;
        private static UInt16 LMTID_1_1_UPPER = 50;
        private static int LIMIT_1_ID_2 = 22;
        private static UInt16 LMTID_1_2_LOWER = 51;
        private static UInt16 LMTID_1_2_UPPER = 70;
        private static int LIMIT_1_ID_3 = 33;
        private static UInt16 LMTID_1_3_LOWER = 71;
        private static UInt16 LMTID_1_3_UPPER = 100;
        /// <summary>
        /// Group 2 holds one limit: id 55 with bounds 40 to 300. These bounds are int rather than
        /// UInt16, and the group is encoded as U4.
        /// </summary>
        private static int LIMIT_2_ID_COUNT = 1;
        private static int LIMIT_2_ID_1 = 55;
        private static int LMTID_2_1_LOWER = 40;
        private static int LMTID_2_1_UPPER = 300;

        /// <summary>
        /// Reply codes for S2F46: VLAACK goes in the list header, while LVACK1 and LVACK2 go in the
        /// two per-group entries.
        /// </summary>
        private static int VLAACK = 0;
        private static int LVACK1 = 1;
        private static int LVACK2 = 3;

        public static int send_req()
        {
            int ei;
            int size = 0;
            // Upper and lower bounds get separate 16-byte scratch blocks because both pointers are
            // passed in one DshPutTLIMIT_INFO call, so a single block would hold only the last
            // value copied.
            IntPtr tmp_int_lower = Marshal.AllocCoTaskMem(sizeof(int)*4);
            IntPtr tmp_int_upper = Marshal.AllocCoTaskMem(sizeof(int)*4);
            INFO.TLIMIT_LIST list = new INFO.TLIMIT_LIST();
            INFO.TLIMIT_INFO info = new INFO.TLIMIT_INFO();
            DSHMSG sm = new DSHMSG();

            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            
            comm_lib.set_dshmsg(ref sm, 2, 45, 1, buff, BUFF_SIZE);

            //set S2F45 data
            LIB.DshInitTLIMIT_LIST(ref list, LIMIT_COUNT);

            // The last argument, LIMIT_1_ID_COUNT (3), sizes the group for the three Put calls
            // that follow; each value is U2 with one element.
            LIB.DshInitTLIMIT_INFO(ref info, 8303, HSMS.ICODE_U2, 1, LIMIT_1_ID_COUNT);
            LIB.DshPutTLIMIT_INFO(ref info, LIMIT_1_ID_1, comm_lib.copy_int_to_ptr(tmp_int_upper, LMTID_1_1_UPPER), comm_lib.copy_int_to_ptr(tmp_int_lower, LMTID_1_1_LOWER));
            LIB.DshPutTLIMIT_INFO(ref info, LIMIT_1_ID_2, comm_lib.copy_int_to_ptr(tmp_int_upper, LMTID_1_2_UPPER), comm_lib.copy_int_to_ptr(tmp_int_lower, LMTID_1_2_LOWER));
            LIB.DshPutTLIMIT_INFO(ref info, LIMIT_1_ID_3, comm_lib.copy_int_to_ptr(tmp_int_upper, LMTID_1_3_UPPER), comm_lib.copy_int_to_ptr(tmp_int_lower, LMTID_1_3_LOWER));
            // The group is put into the list first and only then freed, after which info is set up
            // again for group 2, so one info variable serves both groups.
            LIB.DshPutTLIMIT_LIST(ref list, ref info);
            LIB.DshFreeTLIMIT_INFO(ref info);

            // Group 2 uses ICODE_U4 and a single limit id.
            LIB.DshInitTLIMIT_INFO(ref info, 8305, HSMS.ICODE_U4, 1, LIMIT_2_ID_COUNT);
            LIB.DshPutTLIMIT_INFO(ref info, LIMIT_2_ID_1, comm_lib.copy_int_to_ptr(tmp_int_upper, LMTID_2_1_UPPER), comm_lib.copy_int_to_ptr(tmp_int_lower, LMTID_2_1_LOWER));
            LIB.DshPutTLIMIT_LIST(ref list, ref info);
            LIB.DshFreeTLIMIT_INFO(ref info);
            
            // The list is displayed only after a successful send; it is released on every path,
            // together with the three native blocks.
            ei = API.DSH_EncodeS2F45(buff, BUFF_SIZE, ref list, ref size);
            if (ei == INFO.EI_OK)
            {
                sm.length = size;
                ei = HSMS.D_SendRequest(comm_lib.dvno, ref sm, ref trid_send);
                if (ei == INFO.EI_OK)
                {
                    disp_S2F45("S2F45 sent", ref list);
                }
                else
                {
                    formMain.OutLog("      S2F45 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S2F45 Send - Encode Error");
            }

            Marshal.FreeCoTaskMem(buff);
            Marshal.FreeCoTaskMem(tmp_int_lower);
            Marshal.FreeCoTaskMem(tmp_int_upper);
            LIB.DshFreeTLIMIT_LIST(ref list);

            return ei;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ei;
            
            int size = 0;
            INFO.TLIMIT_LIST list = new INFO.TLIMIT_LIST();

            // The received list is freed only after a successful decode, once it has been
            // displayed.
            ei = API.DSH_DecodeS2F45(smsg.buffer, smsg.length, ref list);
            if (ei == INFO.EI_OK)
            {
                disp_S2F45("S2F45 rcvd", ref list);
                LIB.DshFreeTLIMIT_LIST(ref list);
            }
            else
            {
                formMain.OutLog("----- S2F45 rcvd");
                formMain.OutLog("      DSH_DecodeS2F45() error");
            }

            //set S2F46 info.
            INFO.TLIMIT_ERR_LIST l = new INFO.TLIMIT_ERR_LIST();
            INFO.TLIMIT_ERR_INFO i = new INFO.TLIMIT_ERR_INFO();

            DSHMSG sm = new DSHMSG();
            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            comm_lib.set_dshmsg(ref sm, 2, 46, 0, buff, BUFF_SIZE);

            // Header ack VLAACK (0), with a count of 2 matching the two DshPutTLIMIT_ERR_LIST
            // calls.
            LIB.DshInitTLIMIT_ERR_LIST(ref l, VLAACK, 2);

            // Entry 1 reports LVACK1 (1) for limit id 11 with a single id; its first argument is
            // the same one used for the first group in send_req.
            LIB.DshInitTLIMIT_ERR_INFO(ref i, 8303, LVACK1, 1);
            LIB.DshPutTLIMIT_ERR_ID(ref i, LIMIT_1_ID_1, LVACK1);
            LIB.DshPutTLIMIT_ERR_LIST(ref l, ref i);
            LIB.DshFreeTLIMIT_ERR_INFO(ref i);

            // Entry 2 reports LVACK2 (3) for limit id 55, again with a single id.
            LIB.DshInitTLIMIT_ERR_INFO(ref i, 8305, LVACK2, 1);
            LIB.DshPutTLIMIT_ERR_ID(ref i, LIMIT_2_ID_1, LVACK2);
            LIB.DshPutTLIMIT_ERR_LIST(ref l, ref i);
            LIB.DshFreeTLIMIT_ERR_INFO(ref i);

            // The encode result is unchecked; ei is the send result.
            API.DSH_EncodeS2F46(buff, BUFF_SIZE, ref l, ref size);

            sm.length = size;
            ei = HSMS.D_SendResponse(ref sm, trid);

            // The display reads the native error list, so it runs before DshFreeTLIMIT_ERR_LIST.
            disp_TLIMIT_ERR("S2F46 sent", ref l);

            Marshal.FreeCoTaskMem(buff);
            LIB.DshFreeTLIMIT_ERR_LIST(ref l);

            return ei;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int ei;
            INFO.TLIMIT_ERR_LIST err_list = new INFO.TLIMIT_ERR_LIST();

            // The decoded reply is released only when decoding succeeded; on failure only an error
            // is logged.
            ei = API.DSH_DecodeS2F46(smsg.buffer, smsg.length, ref err_list);
            if (ei == INFO.EI_OK)
            {
                disp_TLIMIT_ERR("S2F46 rcvd", ref err_list);
                LIB.DshFreeTLIMIT_ERR_LIST(ref err_list);
            }
            else
            {
                formMain.OutLog("----- S2F46 rcvd");
                formMain.OutLog("      DSH_DecodeS2F46()");
            }

            return ei;
        }

        /// <summary>
        /// Walks two levels: limit_list holds vid_count pointers to TLIMIT_INFO, and each of those
        /// has a limitid_list of limit_count pointers to TLIMIT_ID_INFO. Bounds are native values
        /// rendered by dsh_edit_vdval with the group's format into the 256-byte vale block. For the
        /// list from send_req this prints 2 groups, the first with 3 limits and the second with 1.
        /// </summary>
        private static void disp_S2F45(string title, ref INFO.TLIMIT_LIST list)
        {
            int i;
            IntPtr vale = Marshal.AllocCoTaskMem(256);

            formMain.OutLog("----- " + title);
            
            INFO.TLIMIT_INFO info=new INFO.TLIMIT_INFO();
            formMain.OutLog("    vid_count= " + list.vid_count.ToString());
            // The pointer arrays are copied only when the count is above zero, so an empty list
            // prints just its header lines.
            if (list.vid_count > 0)
            {
                IntPtr[] info_list = new IntPtr[list.vid_count];
                Marshal.Copy(list.limit_list, info_list, 0, list.vid_count);

                for (i = 0; i < list.vid_count; i++)
                {
                    info = (INFO.TLIMIT_INFO)Marshal.PtrToStructure(info_list[i], typeof(INFO.TLIMIT_INFO));
                    formMain.OutLog("      " + (i + 1).ToString() + ". vid    = " + info.vid.ToString());
                    formMain.OutLog("       limitid_count = " + info.limit_count.ToString());

                    if (info.limit_count > 0)
                    {
                        IntPtr[] id_list = new IntPtr[info.limit_count];
                        Marshal.Copy(info.limitid_list, id_list, 0, info.limit_count);

                        for (int j = 0; j < info.limit_count; j++)
                        {
                            INFO.TLIMIT_ID_INFO id_info = new INFO.TLIMIT_ID_INFO();
                            id_info = (INFO.TLIMIT_ID_INFO)Marshal.PtrToStructure(id_list[j], typeof(INFO.TLIMIT_ID_INFO));
                            formMain.OutLog("        limitid = " + id_info.limit_id.ToString());
                            LIB.dsh_edit_vdval(vale, info.format, id_info.lowerdb, 0);
                            formMain.OutLog("        lowerdb = " + Marshal.PtrToStringAnsi(vale));
                            LIB.dsh_edit_vdval(vale, info.format, id_info.upperdb, 0);
                            formMain.OutLog("        upperdb = " + Marshal.PtrToStringAnsi(vale));
                        }
                    }
                }
            }

            

            Marshal.FreeCoTaskMem(vale);
        }

        /// <summary>
        /// Unlike limit_list, each entry's limit_id and limitack are native int arrays, copied
        /// straight into int arrays of length lmt_count and printed pairwise. For the reply built
        /// in recv_req this shows vlaack 0 and two entries, with lvack 1 and 3 and limit ids 11 and
        /// 55.
        /// </summary>
        private static void disp_TLIMIT_ERR(string title, ref INFO.TLIMIT_ERR_LIST erlist)
        {
            int i;
            INFO.TLIMIT_ERR_INFO info = new INFO.TLIMIT_ERR_INFO();

            formMain.OutLog("----- " + title);
            formMain.OutLog("    vlaack    = " + erlist.vlaack.ToString());
            formMain.OutLog("    err_count = " + erlist.err_count.ToString());
            if (erlist.err_count > 0)
            {
                IntPtr[] erinfo = new IntPtr[erlist.err_count];
                Marshal.Copy(erlist.limit_list, erinfo, 0, erlist.err_count);

                for (i = 0; i < erlist.err_count; i++)
                {
                    info = (INFO.TLIMIT_ERR_INFO)Marshal.PtrToStructure(erinfo[i], typeof(INFO.TLIMIT_ERR_INFO));
                    formMain.OutLog("      " + (i + 1).ToString() + ". vid    = " + info.vid.ToString());
                    formMain.OutLog("         lvack   = " + info.lvack.ToString());
                    formMain.OutLog("         id count= " + info.lmt_count.ToString());
                    if (info.lmt_count > 0)
                    {
                        int[] lmt_id = new int[info.lmt_count];
                        int[] lmtack = new int[info.lmt_count];
                        Marshal.Copy(info.limit_id, lmt_id, 0, info.lmt_count);
                        Marshal.Copy(info.limitack, lmtack, 0, info.lmt_count);

                        for (int j = 0; j < info.lmt_count; j++)
                        {
                            formMain.OutLog("           limit_id  = " + lmt_id[j].ToString());
                            formMain.OutLog("           limit_ack = " + lmtack[j].ToString());
                        }
                    }
                }
            }

        }



    }
}
