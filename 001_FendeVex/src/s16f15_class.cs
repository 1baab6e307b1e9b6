/*
 * Sends and answers SECS-II S16F15 project-job requests and their S16F16 replies over HSMS, and
 * logs each message's contents. send_req builds one project job from the fixed constants through
 * setup_prj_info, encodes it into a 4096-byte unmanaged buffer, sends it and stores the
 * transaction id in trid_send. recv_req decodes an incoming S16F15 and picks ACK or NAK from
 * whether decoding worked. It then always answers with an S16F16 that echoes the received job IDs
 * plus two fixed error entries. recv_rsp only decodes and logs an S16F16. Native structures are
 * initialised, filled and freed through LIB calls, and each encode buffer is freed before
 * returning.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex {

    internal class s16f15_class {
        /// <summary>
        /// Filled by HSMS.D_SendRequest through its ref argument with the transaction id of the
        /// latest request sent from this class; every call to send_req shares it.
        /// </summary>
        private static int trid_send = 0;

        /// <summary>
        /// Size in bytes of every unmanaged encode buffer here; it is also passed to each encoder
        /// as the buffer limit together with the pointer.
        /// </summary>
        private const int BUFF_SIZE = 4096;

        /// <summary>
        /// Fixed values placed into the one project job that setup_prj_info builds for sending.
        /// </summary>
        private static string PRJID = "PJ1000";
        private static int MF = 13;
        private static string CARID = "CARID001";

        private static int PRRECIPEMETHOD = 1;
        private static int PRPROCSSSTART = 1;
        private static uint PRPAUSEEVENT = 100;

        /// <summary>
        /// Recipe specification, body and the two name/value parameter pairs attached to the job's
        /// recipe; each value is put in with format ICODE_A.
        /// </summary>
        private static string RCPSPEC = "RCP100";
        private static string RCPBODY = "RCPBODY100020003000";
        private static string PARA_ATTR_1 = "RCPPARA_1";
        private static string PARA_DATA_1 = "PARAVAL-10000";
        private static string PARA_ATTR_2 = "RCPPARA_2";
        private static string PARA_DATA_2 = "PARAVAL-20000";

        /// <summary>
        /// ACK or NAK becomes the acknowledge value of the S16F16 reply; the two error entries
        /// below are added to every reply whichever one is chosen.
        /// </summary>
        private static int ACK = 0;
        private static int NAK = 1;
        private static int ERR1_CODE = 3;
        private static string ERR1_TEXT = "ERROR-100";
        private static int ERR2_CODE = 3;
        private static string ERR2_TEXT = "ERROR-200";

// **************************************************************************
        public static int send_req()
        {
            int rc;
            int wlen = 0;
            DSHMSG smsg = new DSHMSG();
            
            // Allocated from the COM task allocator, so it is released with FreeCoTaskMem at the
            // end; smsg holds this pointer, so the buffer has to stay alive until the send is
            // done.
            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            // Stream 16, function 15; the flag is 1 here for a request and 0 in the reply built by
            // recv_req.
            comm_lib.set_dshmsg(ref smsg, 16, 15, 1, buff, BUFF_SIZE);

            INFO.TPRJ_LIST info = new INFO.TPRJ_LIST();
            INFO.TPRJ_INFO prj_info = new INFO.TPRJ_INFO();

            // The list is initialised with a count of 1, matching the single project job built and
            // put next.
            LIB.DshInitTPRJ_LIST(ref info, 1);
            setup_prj_info(ref prj_info);
            LIB.DshPutTPRJ_LIST(ref info, ref prj_info);
            // prj_info is released once it has been put into the list; from here only info is left
            // to free, which happens after sending and logging.
            LIB.DshFreeTPRJ_INFO(ref prj_info);

            // On success wlen holds the encoded byte count, which becomes the message length; a
            // nonzero rc skips the send and is returned as is.
            rc = API.DSH_EncodeS16F15(buff, BUFF_SIZE, ref info, ref wlen);
            if(rc == 0) {
                smsg.length = wlen;
                rc = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if(rc == 0) {
                    // Logging reads from info, so it has to run before DshFreeTPRJ_LIST below.
                    disp_S16F15("S16F15 sent", ref info);
                }
                else {
                    formMain.OutLog("      S16F15 send request error");
                }
            }
            else {
                formMain.OutLog("    S16F15 Send - Encode Error");
            }
            
            // Reached on every path, so the list and buffer are released whether encoding or
            // sending failed.
            LIB.DshFreeTPRJ_LIST(ref info);
            Marshal.FreeCoTaskMem(buff);
            return(rc);
        }

// ***************************************************************************
        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int rc, wlen = 0;
            int acka;

            INFO.TPRJ_LIST info = new INFO.TPRJ_LIST();

            // The decode result decides only the acknowledge value; the reply is built and sent in
            // both cases.
            rc = API.DSH_DecodeS16F15(smsg.buffer, smsg.length, ref info);
            if(rc == 0) {
                disp_S16F15("S16F15 rcvd", ref info);
                acka = ACK;
            }
            else {
                formMain.OutLog("----- S16F15 rcvd");
                formMain.OutLog("      DSH_DecodeS16F15() error");
                acka = NAK;
            }

            INFO.TPRJ_ERR_INFO erinfo = new INFO.TPRJ_ERR_INFO();
            DSHMSG ssmsg = new DSHMSG();
            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            // Reply is S16F16; it is later sent with the trid of the request, so it pairs with the
            // message being answered.
            comm_lib.set_dshmsg(ref ssmsg, 16, 16, 0, buff, BUFF_SIZE);

            // Initialised with acka and an error count of 2, matching the two DshPutTPRJ_ERR_INFO
            // calls that follow.
            LIB.DshInitTPRJ_ERR_INFO(ref erinfo, 1, acka, 2);
            LIB.DshPutTPRJ_ERR_INFO(ref erinfo, ERR1_CODE, ERR1_TEXT);
            LIB.DshPutTPRJ_ERR_INFO(ref erinfo, ERR2_CODE, ERR2_TEXT);
            // Echoes each received project job ID into the reply: prj_list in the decoded list is
            // a native array of pointers, so it is copied into a managed IntPtr array and each
            // entry is marshalled to a TPRJ_INFO to read its prjobid.
            if(info.prj_count > 0) {
                IntPtr[] prj_list = new IntPtr[info.prj_count];
                Marshal.Copy(info.prj_list, prj_list, 0, info.prj_count);
                for(int k = 0; k < info.prj_count; k++) {
                    LIB.DshPutTPRJ_ERR_PRJID(ref erinfo, ((INFO.TPRJ_INFO)Marshal.PtrToStructure(prj_list[k], typeof(INFO.TPRJ_INFO))).prjobid);
                }
            }

            API.DSH_EncodeS16F16(buff, BUFF_SIZE, ref erinfo, ref wlen);
            ssmsg.length = wlen;
            // rc now carries the send result, so the method returns the outcome of sending the
            // reply rather than of decoding the request.
            rc = HSMS.D_SendResponse(ref ssmsg, trid);
            disp_TPRJ_ERR_INFO("S16F16 sent", ref erinfo);

            // All three releases come after logging, which still reads erinfo.
            LIB.DshFreeTPRJ_LIST(ref info);
            Marshal.FreeCoTaskMem(buff);
            LIB.DshFreeTPRJ_ERR_INFO(ref erinfo);

            return(rc);
        }

// ***************************************************************************
        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int rc;

            INFO.TPRJ_ERR_INFO info = new INFO.TPRJ_ERR_INFO();

            rc = API.DSH_DecodeS16F16(smsg.buffer, smsg.length, ref info);
            if(rc == 0) {
                disp_TPRJ_ERR_INFO("S16F16 rcvd", ref info);
            }
            else {
                formMain.OutLog("----- S16F16 rcvd");
                formMain.OutLog("      DSH_DecodeS16F16()");
            }

            // rc is the decode result: 0 when the S16F16 was decoded and logged.
            return(rc);
        }

// ***************************************************************************
        private static void disp_S16F15(string title, ref INFO.TPRJ_LIST list)
        {
            int i, j, k;

            // Scratch buffer that dsh_edit_vdval writes each recipe parameter value into as text
            // before it is read back with PtrToStringAnsi; it is reused for every parameter and
            // freed at the end.
            IntPtr buf = Marshal.AllocCoTaskMem(2156);
            
            formMain.OutLog("----- " + title);
            // The managed array is created even for a count of zero, but Marshal.Copy is only
            // called when there is something to copy.
            IntPtr[] prj_list = new IntPtr[list.prj_count];
            if(list.prj_count > 0) Marshal.Copy(list.prj_list, prj_list, 0, list.prj_count);

            // Walks the nested native lists: each project job holds a carrier list, each carrier a
            // slot list, and the optional recipe a parameter list; every level is a pointer array
            // copied out with Marshal.Copy and then marshalled entry by entry.
            for(i = 0; i < list.prj_count; i++) {
                INFO.TPRJ_INFO prj_info =(INFO.TPRJ_INFO)Marshal.PtrToStructure(prj_list[i], typeof(INFO.TPRJ_INFO));
                formMain.OutLog("     prjobid      = " + Marshal.PtrToStringAnsi(prj_info.prjobid));
                formMain.OutLog("     mf           = " + prj_info.mf.ToString());
                formMain.OutLog("     car_count    = " + prj_info.car_count.ToString());
                if(prj_info.car_count > 0) {
                    IntPtr[] car_list = new IntPtr[prj_info.car_count];
                    Marshal.Copy(prj_info.car_list, car_list, 0, prj_info.car_count);
                    for(j = 0; j < prj_info.car_count; j++) {
                        INFO.TCAR_INFO car_info =(INFO.TCAR_INFO)Marshal.PtrToStructure(car_list[j], typeof(INFO.TCAR_INFO));
                        // The numbers printed before carrier, slot and parameter lines are 1-based
                        // positions, e.g. the third slot prints as "3.".
                        formMain.OutLog("        " + (j + 1).ToString() + ". carid      = " + Marshal.PtrToStringAnsi(car_info.carid));
                        formMain.OutLog("           slot_count = " + car_info.slot_count.ToString());
                        if(car_info.slot_count > 0) {
                            IntPtr[] slot_list = new IntPtr[car_info.slot_count];
                            Marshal.Copy(car_info.slot_list, slot_list, 0, car_info.slot_count);
                            for(k = 0; k < car_info.slot_count; k++) {
                                INFO.TSLOT_INFO slot_info =(INFO.TSLOT_INFO)Marshal.PtrToStructure(slot_list[k], typeof(INFO.TSLOT_INFO));
                                formMain.OutLog("             " + (k+1).ToString() + ". slot_id = " + slot_info.slotid.ToString());
                            }
                        }
                    }
                }

                formMain.OutLog("      prrecipemethod = " + prj_info.prrecipemethod.ToString());
                // A zero recipe pointer means no recipe was attached, so the recipe block is
                // skipped.
                if(prj_info.rcp_info != System.IntPtr.Zero) {
                    INFO.TRCP_INFO rcp_info =(INFO.TRCP_INFO)Marshal.PtrToStructure(prj_info.rcp_info, typeof(INFO.TRCP_INFO));
                    formMain.OutLog("      rcpspec        = " + Marshal.PtrToStringAnsi(rcp_info.rcpspec));
                    formMain.OutLog("      rcp para count = " + rcp_info.para_count.ToString());
                    if(rcp_info.para_count > 0) {
                        IntPtr[] para_list = new IntPtr[rcp_info.para_count];
                        Marshal.Copy(rcp_info.para_list, para_list, 0, rcp_info.para_count);
                        for(k = 0; k < rcp_info.para_count; k++) {
                            INFO.TRCP_PARA para_info =(INFO.TRCP_PARA)Marshal.PtrToStructure(para_list[k], typeof(INFO.TRCP_PARA));
                            formMain.OutLog("        " + (k+1).ToString() + ". rcpparnm  = " + Marshal.PtrToStringAnsi(para_info.rcpparnm));
                            // Converts the raw value at rcpparval to text using the parameter's
                            // own format code par_fmt.
                            LIB.dsh_edit_vdval(buf, para_info.par_fmt, para_info.rcpparval, 0);
                            formMain.OutLog("           cpval     = " + Marshal.PtrToStringAnsi(buf));
                        }
                    }
                }
                formMain.OutLog("      prprocessstart   = " + prj_info.prprocessstart.ToString());
                // pause_ceid_list is a native int array rather than a pointer array, so it is
                // copied straight into int values.
                formMain.OutLog("      pauseevent count = " + prj_info.ceid_count);
                if(prj_info.ceid_count > 0) {
                    int[] pause_ceid_list = new int[prj_info.ceid_count];
                    Marshal.Copy(prj_info.pause_ceid_list, pause_ceid_list, 0, prj_info.ceid_count);
                    for(j = 0; j < prj_info.ceid_count; j++) {
                        formMain.OutLog("        " + (j + 1).ToString() + ". ceid   = " + pause_ceid_list[j].ToString());
                    }
                }
            }

            Marshal.FreeCoTaskMem(buf);
        }


// ******************************************************************************
        private static void disp_TPRJ_ERR_INFO(string title, ref INFO.TPRJ_ERR_INFO erinfo)
        {
            int i;

            formMain.OutLog("----- " + title);
            // In this structure prj_list points to an array of string pointers, so each entry is
            // read directly as an ANSI string with no struct marshalling.
            if(erinfo.prj_count > 0) {
                IntPtr[] prj_list = new IntPtr[erinfo.prj_count];
                Marshal.Copy(erinfo.prj_list, prj_list, 0, erinfo.prj_count);
                for(i = 0; i < erinfo.prj_count; i++) {
                    formMain.OutLog("    prjobid   = " + Marshal.PtrToStringAnsi(prj_list[i]));
                }
            }

            formMain.OutLog("    acka      = " + erinfo.acka.ToString());
            formMain.OutLog("    err_count = " + erinfo.err_count.ToString());
            // Each error entry is a pointer to a TERR_INFO holding a code and a pointer to its
            // text.
            if(erinfo.err_count > 0) {
                IntPtr[] err_list = new IntPtr[erinfo.err_count];
                Marshal.Copy(erinfo.err_list, err_list, 0, erinfo.err_count);
                INFO.TERR_INFO err_info = new INFO.TERR_INFO();
                for(i = 0; i < erinfo.err_count; i++) {
                    err_info = (INFO.TERR_INFO)Marshal.PtrToStructure(err_list[i], typeof(INFO.TERR_INFO));
                    formMain.OutLog("      " + (i + 1).ToString() + ". errcode  = " + err_info.errcode.ToString());
                    formMain.OutLog("         errtext  = " + Marshal.PtrToStringAnsi(err_info.errtext));
                }
            }
        }

// *******************************************************************************
        private static void setup_prj_info(ref INFO.TPRJ_INFO info)
        {
            int i;

            INFO.TRCP_INFO rcp_info = new INFO.TRCP_INFO();
            INFO.TCAR_INFO car_info = new INFO.TCAR_INFO();
            INFO.TSLOT_INFO  slot_info = new INFO.TSLOT_INFO();

            // Starts the one project job with PRJID, MF, the recipe method and process-start
            // values; recipe, carrier and pause event are attached below in that order.
            LIB.DshInitTPRJ_INFO(ref info, PRJID, MF, 1, PRRECIPEMETHOD, PRPROCSSSTART ,1);
            // The count 2 passed here matches the two parameters put next; each parameter's length
            // comes from DshStrLen of its value.
            LIB.DshInitTRCP_INFO(ref rcp_info, RCPSPEC, RCPBODY, 2);
            LIB.DshPutTRCP_PARA(ref rcp_info, PARA_ATTR_1, HSMS.ICODE_A, LIB.DshStrLen(PARA_DATA_1), PARA_DATA_1);
            LIB.DshPutTRCP_PARA(ref rcp_info, PARA_ATTR_2, HSMS.ICODE_A, LIB.DshStrLen(PARA_DATA_2), PARA_DATA_2);
            LIB.DshPutPrjRcpInfo(ref info, ref rcp_info);
            // The recipe is freed right after being attached, in the same way as the project job
            // is handled in send_req.
            LIB.DshFreeTRCP_INFO(ref rcp_info);
            
            // The carrier is set up with CARID and 25, the same number the loop below uses for its
            // slots.
            LIB.DshInitTCAR_INFO(ref car_info, CARID, "", 0, 0 , 0, "", 25);
            for(i = 0; i < 25; i++) {
                // Slots are numbered 1 to 25; slot_info is reinitialised and freed on each pass,
                // so one struct serves every slot.
                LIB.DshInitTCAR_SLOT_INFO(ref slot_info, (i+1), "", "", "");
                LIB.DshPutTCAR_SLOT_INFO(ref car_info, ref slot_info);
                LIB.DshFreeTSLOT_INFO(ref slot_info);
            }
            LIB.DshPutPrjCarInfo(ref info, ref car_info);
            LIB.DshFreeTCAR_INFO(ref car_info);

            // PRPAUSEEVENT is declared uint and cast to int for this call; its value 100 fits
            // either type.
            LIB.DshPutPrjPauseCeid(ref info, (int)PRPAUSEEVENT);
        }

    }
}
