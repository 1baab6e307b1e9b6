/*
 * Sends and answers SECS-II S2F47 variable limit requests and their S2F48 replies over HSMS,
 * logging each message. send_req encodes the two VIDs in vid_list and sends them. recv_req decodes
 * an incoming S2F47 into a 256-entry array and replies with S2F48 carrying fixed limit data for
 * VIDs 8303 and 8305, whatever VIDs were asked for. recv_rsp decodes and logs an S2F48. Limit
 * values reach the native structures through the small unmanaged buffers bufa and bufb filled by
 * comm_lib.copy_int_to_ptr, and dsh_edit_vdval turns them back into text for the log.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex {

    internal class s2f47_class {
        /// <summary>
        /// Receives the transaction id from HSMS.D_SendRequest in send_req; every send from this
        /// class shares it.
        /// </summary>
        private static int trid_send = 0;

        private const int BUFF_SIZE = 4096;
        /// <summary>
        /// Limit table for VID 8303: three limit IDs, each with a lower and an upper value, e.g. ID
        /// 11 spans 10 to 50, ID 22 spans 51 to 70 and ID 33 spans 71 to 100, inside the variable's
        /// overall 15 to 100.
        /// </summary>
        private static int LIMIT_1_ID_COUNT = 3;
        private static int LIMIT_1_ID_1 = 11;
        private static ushort LMTID_1_1_LOWER = 10;
        private static ushort LMTID_1_1_UPPER = 50;
        private static int LIMIT_1_ID_2 = 22;
        private static ushort LMTID_1_2_LOWER = 51;
        private static ushort LMTID_1_2_UPPER = 70;
        private static int LIMIT_1_ID_3 = 33;
        private static ushort LMTID_1_3_LOWER = 71;
        private static ushort LMTID_1_3_UPPER = 100;

        /// <summary>
        /// Limit table for VID 8305: one limit ID, 55, spanning 40 to 300 inside the overall 25 to
        /// 300.
        /// </summary>
        private static int LIMIT_2_ID_COUNT = 1;
        private static int LIMIT_2_ID_1 = 55;
        private static int LMTID_2_1_LOWER = 40;
        private static int LMTID_2_1_UPPER = 300;

        private static int LIMIT_1_MIN = 15;
        private static int LIMIT_1_MAX = 100;
        private static int LIMIT_2_MIN = 25;
        private static int LIMIT_2_MAX = 300;
        /// <summary>
        /// VID_COUNT is passed to the encoder and to disp_vid_list as the number of entries to read
        /// from vid_list, so it has to stay within that array's length.
        /// </summary>
        private static int VID_COUNT = 2;
        private static uint[] vid_list = {8303, 8305};

// **************************************************************************
        public static int send_req()
        {
            int rc;
            int wlen = 0;
            DSHMSG  smsg = new DSHMSG();

            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            comm_lib.set_dshmsg(ref smsg, 2, 47, 1, buff, BUFF_SIZE);

            // On success wlen is the encoded length used for the message; a nonzero rc skips the
            // send and is returned.
            rc = API.DSH_EncodeS2F47(buff, BUFF_SIZE, vid_list, VID_COUNT, ref wlen);
            if(rc == 0) {
                smsg.length = wlen;
                rc = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if(rc == 0) {
                    disp_vid_list("S2F47 sent", vid_list, VID_COUNT);
                }
                else {
                    formMain.OutLog("      S2F47 send request error");
                }
            }
            else {
                formMain.OutLog("    S2F47 Send - Encode Error");
            }
            
            Marshal.FreeCoTaskMem(buff);
            return(rc);
        }

// ***************************************************************************
        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int rc, wlen = 0;
            // The decoder is given 256 as the capacity of rvid_list and reports through rvid_count
            // how many VIDs it filled, which bounds the display loop.
            uint[] rvid_list = new uint[256];
            int rvid_count = 0;

            rc = API.DSH_DecodeS2F47(smsg.buffer, smsg.length, rvid_list, 256, ref rvid_count);
            if(rc == 0) {
                disp_vid_list("S2F47 rcvd", rvid_list, rvid_count);
            }
            else {
                formMain.OutLog("----- S2F47 rcvd");
                formMain.OutLog("      DSH_DecodeS2F47() error");
            }

            DSHMSG ssmsg = new DSHMSG();
            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            // Stream 2, function 48, flag 0 for a reply; the identical call after the buffer
            // allocations sets the same values again.
            comm_lib.set_dshmsg(ref ssmsg, 2, 48, 0, buff, BUFF_SIZE);

            INFO.TLIMIT_RSP_LIST info = new INFO.TLIMIT_RSP_LIST();
            INFO.TLIMIT_RSP_INFO  rinfo = new INFO.TLIMIT_RSP_INFO();
            
            // 16-byte scratch areas that copy_int_to_ptr writes each limit value into; bufa
            // carries minimum and lower values, bufb maximum and upper ones, and both are
            // rewritten for every call below.
            IntPtr bufa = Marshal.AllocCoTaskMem(16);
            IntPtr bufb = Marshal.AllocCoTaskMem(16);

            comm_lib.set_dshmsg(ref ssmsg, 2, 48, 0, buff, BUFF_SIZE);
            // The list count 2 matches the two TLIMIT_RSP_INFO entries put into it.
            LIB.DshInitTLIMIT_RSP_LIST(ref info, 2);
            // VID 8303 in "℃" with format ICODE_U2, overall min 15 and max 100, and a limit count
            // of 3 for the three limit IDs put next.
            LIB.DshInitTLIMIT_RSP_INFO(ref rinfo, 8303, "℃", HSMS.ICODE_U2, comm_lib.copy_int_to_ptr(bufa, LIMIT_1_MIN),
                    comm_lib.copy_int_to_ptr(bufb, LIMIT_1_MAX), LIMIT_1_ID_COUNT);
            
            // The argument order here is upper value then lower value, the reverse of the Init
            // call's min then max.
            LIB.DshPutTLIMIT_RSP_INFO(ref rinfo, LIMIT_1_ID_1, comm_lib.copy_int_to_ptr(bufb, LMTID_1_1_UPPER), comm_lib.copy_int_to_ptr(bufa, LMTID_1_1_LOWER));
            LIB.DshPutTLIMIT_RSP_INFO(ref rinfo, LIMIT_1_ID_2, comm_lib.copy_int_to_ptr(bufb, LMTID_1_2_UPPER), comm_lib.copy_int_to_ptr(bufa, LMTID_1_2_LOWER));
            LIB.DshPutTLIMIT_RSP_INFO(ref rinfo, LIMIT_1_ID_3, comm_lib.copy_int_to_ptr(bufb, LMTID_1_3_UPPER), comm_lib.copy_int_to_ptr(bufa, LMTID_1_3_LOWER));
            LIB.DshPutTLIMIT_RSP_LIST(ref info, ref rinfo);
            // rinfo is freed after each put so the same struct can be initialised again for the
            // second VID.
            LIB.DshFreeTLIMIT_RSP_INFO(ref rinfo);

            LIB.DshInitTLIMIT_RSP_INFO(ref rinfo, 8305, "℃", HSMS.ICODE_U2, comm_lib.copy_int_to_ptr(bufa, LIMIT_2_MIN),
                         comm_lib.copy_int_to_ptr(bufb, LIMIT_2_MAX), LIMIT_2_ID_COUNT);
            LIB.DshPutTLIMIT_RSP_INFO(ref rinfo, LIMIT_2_ID_1, comm_lib.copy_int_to_ptr(bufb, LMTID_2_1_UPPER),
                        comm_lib.copy_int_to_ptr(bufa, LMTID_2_1_LOWER));
            LIB.DshPutTLIMIT_RSP_LIST(ref info, ref rinfo);
            LIB.DshFreeTLIMIT_RSP_INFO(ref rinfo);

            API.DSH_EncodeS2F48(buff, BUFF_SIZE, ref info, ref wlen);
            ssmsg.length = wlen;
            // rc returns the result of sending the reply; the decode result only affects what is
            // logged.
            rc = HSMS.D_SendResponse(ref ssmsg, trid);
            disp_TLIMIT_RSP_LIST("S2F48 sent", ref info);

            Marshal.FreeCoTaskMem(buff);
            Marshal.FreeCoTaskMem(bufa);
            Marshal.FreeCoTaskMem(bufb);
            LIB.DshFreeTLIMIT_RSP_LIST(ref info);

            return(rc);

        }

// ***************************************************************************
        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int rc;

            INFO.TLIMIT_RSP_LIST info = new INFO.TLIMIT_RSP_LIST();

            rc = API.DSH_DecodeS2F48(smsg.buffer, smsg.length, ref info);
            if(rc == 0) {
                disp_TLIMIT_RSP_LIST("S2F48 rcvd", ref info);
                // The decoded list is freed only after a successful decode, once logging has read
                // it.
                LIB.DshFreeTLIMIT_RSP_LIST(ref info);
            }
            else {
                formMain.OutLog("----- S2F48 rcvd");
                formMain.OutLog("      DSH_DecodeS2F48()");
            }

            return(rc);
        }

// ************************************************************************
        private static void disp_vid_list(string title, uint[] vid_list, int count)
        {
            formMain.OutLog("----- " + title + "-----");
            for(int i = 0; i < count; i++) {
                formMain.OutLog("      " + (i+1).ToString() + ". " + (vid_list[i]).ToString());
            }
        }

// *************************************************************************
        private static void disp_TLIMIT_RSP_LIST(string title, ref INFO.TLIMIT_RSP_LIST list)
        {
            int i, j;
            // 256-byte scratch buffer reused for every value formatted by dsh_edit_vdval; each
            // result is read back with PtrToStringAnsi before the next call overwrites it.
            IntPtr dispVal = Marshal.AllocCoTaskMem(128 * 2);
            formMain.OutLog("----- " + title);

            INFO.TLIMIT_RSP_INFO info = new INFO.TLIMIT_RSP_INFO();

            formMain.OutLog("    vid_count= " + list.vid_count.ToString());
            // limit_list is a native array of pointers to TLIMIT_RSP_INFO, and each of those holds
            // its own pointer array of TLIMIT_ID_INFO entries, so both levels are copied out with
            // Marshal.Copy before marshalling.
            if(list.vid_count > 0) {
                IntPtr[] limit_list = new IntPtr[list.vid_count];
                Marshal.Copy(list.limit_list, limit_list, 0, list.vid_count);
                for(i = 0; i < list.vid_count; i++) {
                    info = (INFO.TLIMIT_RSP_INFO)Marshal.PtrToStructure(limit_list[i], typeof(INFO.TLIMIT_RSP_INFO));
                    formMain.OutLog("      " + (i+1).ToString() + ". vid    = " + info.vid.ToString());
                    formMain.OutLog("        units   = " + Marshal.PtrToStringAnsi(info.units));
                    // The format code shown here also drives how min, max and each lower and upper
                    // value are turned into text below.
                    formMain.OutLog("        format  = " + LIB.DshGetItemSymbol(info.format));
                    LIB.dsh_edit_vdval(dispVal, info.format, info.limit_min, 0);
                    formMain.OutLog("        min val = " + Marshal.PtrToStringAnsi(dispVal));
                    LIB.dsh_edit_vdval(dispVal, info.format, info.limit_max, 0);
                    formMain.OutLog("        max val = " + Marshal.PtrToStringAnsi(dispVal));
                    formMain.OutLog(" ");
                    formMain.OutLog("        limit_count = " + info.limit_count.ToString());

                    if(info.limit_count > 0) {
                        IntPtr[] limitid_list = new IntPtr[info.limit_count];
                        Marshal.Copy(info.limitid_list, limitid_list, 0, info.limit_count);
                        INFO.TLIMIT_ID_INFO id_info;
                        for(j = 0; j < info.limit_count; j++) {
                            id_info = new INFO.TLIMIT_ID_INFO();
                            id_info = (INFO.TLIMIT_ID_INFO)Marshal.PtrToStructure(limitid_list[j], typeof(INFO.TLIMIT_ID_INFO));
                            formMain.OutLog("         limitid  = " + id_info.limit_id.ToString());
                            LIB.dsh_edit_vdval(dispVal, info.format, id_info.lowerdb, 0);
                            formMain.OutLog("          lowerdb = " + Marshal.PtrToStringAnsi(dispVal));
                            LIB.dsh_edit_vdval(dispVal, info.format, id_info.upperdb, 0);
                            formMain.OutLog("          upperdb = " + Marshal.PtrToStringAnsi(dispVal));
                        }
                    }
                }
            }
            Marshal.FreeCoTaskMem(dispVal);
        }
    }
}
