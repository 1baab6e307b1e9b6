/*
 * Encodes, sends, decodes and logs the SECS-II stream 16 function 11 process job creation request
 * and its function 12 acknowledge through the HSMS send calls and the DSH encode, decode and
 * structure helpers. send_req fills a TPRJ_INFO from this class's static settings via
 * setup_prj_info, encodes it into an unmanaged buffer and sends it as a request. recv_req decodes
 * an incoming request and then always sends back an S16F12 whose acknowledge code depends on
 * whether decoding succeeded. recv_rsp decodes and logs that acknowledge. Unmanaged buffers and
 * DSH structures are released in the method that created them, after their last use by encoding or
 * logging.
 */
using System;

namespace FendeVex {
    // 
    // 【S16/F11, F12 送受信】
    //  S16F11  機器情報送信（Process Job Creation)
    //  S16F12  機器情報受信（Process Job Create Acknowledge)
    // 

    class s16f11_class {
        /// <summary>
        /// The same value is used to allocate each buffer and is passed to set_dshmsg and to the
        /// encoder, so all three work with one buffer size.
        /// </summary>
        private const  int  BUFF_SIZE =  4096;
        /// <summary>
        /// Shared by every send_req call and passed by ref, so D_SendRequest can write into it.
        /// </summary>
        private static int  trid_send =  0;

        /// <summary>
        /// Fixed process job settings that are read only by setup_prj_info, so every request sent
        /// carries the same job.
        /// </summary>
        private static string   PRJID     = "PJ1000";       // プロセスジョブID
        private static int      MF        =  13;            // MF
        private static string   CARID     = "CARID001";     // キャリアID
        private static int      PRRECIPEMETHOD = 1;         // レシピメソッド
        private static int      PRPROCSSSTART  = 1;         // プロセススタート
        private static uint     PRPAUSEEVENT   =  100;      // ポーズイベント

        // ### レシピ情報 ###
        private static string   RCPSPEC    = "RCP100";      // レシピID

        /// <summary>
        /// The recipe body is passed together with RCPSPEC when the recipe structure is
        /// initialised.
        /// </summary>
        private static string   RCPBODY   = "RCPBODY100020003000";
        /// <summary>
        /// Name and value pairs for the two recipe parameters. Each value is sent as an ASCII item,
        /// with its length taken from DshStrLen.
        /// </summary>
        private static string   PARA_ATTR_1 = "RCPPARA_1";
        private static string   PARA_DATA_1 = "PARAVAL-10000";
        private static string   PARA_ATTR_2 = "RCPPARA_2";
        private static string   PARA_DATA_2 = "PARAVAL-20000";
        /// <summary>
        /// recv_req chooses ACK when decoding succeeds and NAK when it fails, and passes the choice
        /// as the acknowledge code of the S16F12.
        /// </summary>
        private static int ACK              = 0;
        private static int NAK              = 1;
        /// <summary>
        /// Both error entries are added to the S16F12 that recv_req builds, and both use code 3.
        /// </summary>
        private static int ERR1_CODE        = 3;
        private static string ERR1_TEXT     = "ERROR-100";
        private static int ERR2_CODE        = 3;
        private static string ERR2_TEXT     = "ERROR-200";

        //
        //  Process Job Creation
        //

        public static int send_req()
        {
            int ei;
            int size = 0;
            DSHMSG smsg;
            smsg = new DSHMSG();

            // No early return follows, so both error branches still reach the frees at the end of
            // the method.
            IntPtr buff = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE);

            // Sets stream 16, function 11 and this buffer. Requests here pass 1 in the third
            // argument, while the responses built in recv_req pass 0.
            comm_lib.set_dshmsg(ref smsg, 16, 11, 1, buff, BUFF_SIZE);

            INFO.TPRJ_INFO  info;
            info = new INFO.TPRJ_INFO();
            // Allocates the native parts of info, which is why info is freed below even if
            // encoding fails.
            setup_prj_info(ref info);

            // The encoder writes into buff and reports the number of bytes used through size.
            ei = API.DSH_EncodeS16F11(buff, BUFF_SIZE, ref info, ref size);
            if (ei == 0) {
                // The message length becomes the encoded size rather than BUFF_SIZE, so only the
                // encoded bytes are sent.
                smsg.length = size;
                ei = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (ei == 0) {
                    // The request is logged only when both encoding and sending returned 0.
                    disp_S16F11("S16F11 sent", ref info);
                } else {
                    formMain.OutLog("      S16F11 send request error");
                }
            } else {
                formMain.OutLog("    S16F11 Send - Encode Error");
            }
            LIB.DshFreeTPRJ_INFO(ref info);
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(buff);
            // Returns 0 on success, otherwise the code from the encode or send step that failed.
            return ei;
        }

        // 
        //  S16F11 受信
        //  S16F12 送信（正常／異常）
        // 
        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ei;
            int size = 0;
            INFO.TPRJ_INFO  info;
            info = new INFO.TPRJ_INFO();

            // Reads exactly smsg.length bytes of the received buffer into info.
            ei = API.DSH_DecodeS16F11(smsg.buffer, smsg.length, ref info);

            int ack;
            // A decode result of 0 gives ack = ACK (0); any nonzero result gives ack = NAK (1).
            // Either way a response is still built and sent.
            if (ei == 0) {
                disp_S16F11("S16F11 rcvd", ref info);
                ack = ACK;
            } else {
                formMain.OutLog("----- S16F11 rcvd");
                formMain.OutLog("      DSH_DecodeS16F11() error");
                ack = NAK;
            }

            //
            //  送信
            // 
            INFO.TPRJ_ERR_INFO  erinfo;
            erinfo = new INFO.TPRJ_ERR_INFO();

            DSHMSG smsg_;
            smsg_ = new DSHMSG();

            IntPtr buff_ = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE);
            // Stream 16, function 12, with 0 in the third argument because this is a response to
            // the request identified by trid.
            comm_lib.set_dshmsg(ref smsg_, 16, 12, 0, buff_, BUFF_SIZE);

            // The last count passed here is 2, and two DshPutTPRJ_ERR_INFO calls follow.
            LIB.DshInitTPRJ_ERR_INFO(ref erinfo, 1, ack, 2);
            LIB.DshPutTPRJ_ERR_INFO(ref erinfo, ERR1_CODE, ERR1_TEXT);
            LIB.DshPutTPRJ_ERR_INFO(ref erinfo, ERR2_CODE, ERR2_TEXT);
            // The job ID is taken from the decoded request, so info must stay allocated until this
            // call has run.
            LIB.DshPutTPRJ_ERR_PRJID(ref erinfo, info.prjobid);

            // size receives the encoded length, which becomes the response length.
            API.DSH_EncodeS16F12(buff_, BUFF_SIZE, ref erinfo, ref size);
            smsg_.length = size;
            // ei now holds the send result, so the method reports whether the response was sent,
            // not whether the request decoded.
            ei = HSMS.D_SendResponse(ref smsg_, trid);
            // Logged before the frees below, because the display reads erinfo's native lists.
            disp_TPRJ_ERR_INFO("S16F12 sent", ref erinfo);

            LIB.DshFreeTPRJ_INFO(ref info);                 // 受信した構造体解放
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(buff_);        // バッファー解放
            LIB.DshFreeTPRJ_ERR_INFO(ref erinfo);           // 送信した構造体解放
            return ei;
        }

        //
        // 【S16/F12受信】
        //  引数     smsg   --> S16F12 受信メッセージ
        //           trid   --> Transaction ID
        //  戻り値   0    　 --> 正常
        //           1以上  --> エラー
        // 

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int ei;
            INFO.TPRJ_ERR_INFO  info;
            info = new INFO.TPRJ_ERR_INFO();
            // Decodes the acknowledge, with its job IDs and error list, into info.
            ei = API.DSH_DecodeS16F12(smsg.buffer, smsg.length, ref info);
            if (ei == 0) {
                disp_TPRJ_ERR_INFO("S16F12 rcvd", ref info);
            } else {
                formMain.OutLog("----- S16F12 rcvd");
                formMain.OutLog("      DSH_DecodeS16F11()");
            }
            // info is freed on both the success and the failure path.
            LIB.DshFreeTPRJ_ERR_INFO(ref info);

            return ei;
        }

        // 
        //  S16 F11/F12（ProcessJobCreation) 情報の表示
        // 
        private static void disp_S16F11(string title, ref INFO.TPRJ_INFO info)
        {
            int i,k;

            // One scratch buffer is reused for every recipe parameter value and freed when the
            // method ends.
            IntPtr pVal = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(2116);   // dsh_edit_vdval()引数値バッファー

            formMain.OutLog("----- " + title);
            formMain.OutLog("     prjobid      = " +  System.Runtime.InteropServices.Marshal.PtrToStringAnsi(info.prjobid));
            formMain.OutLog("     mf           = " +  info.mf.ToString());
            formMain.OutLog("     car_count    = " +  info.car_count.ToString());
            // Skipping the list when the count is zero means the list pointer is never read.
            if (info.car_count > 0) {
                IntPtr[] car_list = new IntPtr[info.car_count];
                // Copies car_count pointers from the native array into a managed array, and each
                // pointer is then marshalled into a TCAR_INFO.
                System.Runtime.InteropServices.Marshal.Copy(info.car_list, car_list, 0, info.car_count);
                for (i = 0; i < info.car_count; i++) {
                    INFO.TCAR_INFO carinfo;
                    carinfo = (INFO.TCAR_INFO)System.Runtime.InteropServices.Marshal.PtrToStructure(car_list[i], typeof(INFO.TCAR_INFO));
                    // Entries are numbered from 1 in the log, so the first carrier is shown as
                    // "1.".
                    formMain.OutLog("        " + (i+1).ToString() + ". carid      = " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(carinfo.carid));
                    formMain.OutLog("           slot_count = " + carinfo.slot_count.ToString());
                    if (carinfo.slot_count > 0) {
                        IntPtr[] slot_list = new IntPtr[carinfo.slot_count];
                        System.Runtime.InteropServices.Marshal.Copy(carinfo.slot_list, slot_list, 0, carinfo.slot_count);
                        for (k = 0; k < carinfo.slot_count; k++) {
                            INFO.TSLOT_INFO slotinfo;
                            slotinfo = (INFO.TSLOT_INFO)System.Runtime.InteropServices.Marshal.PtrToStructure(slot_list[k], typeof(INFO.TSLOT_INFO));
                            formMain.OutLog("             " + (k+1).ToString() + ". slot_id = " + slotinfo.slotid.ToString());
                        }
                    }
                }
            }

            formMain.OutLog("      prrecipemethod = " +  info.prrecipemethod.ToString());
            // The recipe block is shown only when its pointer is non-null, because PtrToStructure
            // needs a valid address.
            if (info.rcp_info != IntPtr.Zero) {
                INFO.TRCP_INFO rcpinfo;
                rcpinfo = new INFO.TRCP_INFO();
                rcpinfo = (INFO.TRCP_INFO)System.Runtime.InteropServices.Marshal.PtrToStructure(info.rcp_info, typeof(INFO.TRCP_INFO));
                formMain.OutLog("      rcpspec        = " +  System.Runtime.InteropServices.Marshal.PtrToStringAnsi(rcpinfo.rcpspec));
                formMain.OutLog("      rcp para count = " +  rcpinfo.para_count.ToString());
                if (rcpinfo.para_count > 0) {
                    IntPtr[] para_list = new IntPtr[rcpinfo.para_count];
                    System.Runtime.InteropServices.Marshal.Copy(rcpinfo.para_list, para_list, 0, rcpinfo.para_count);
                    for (k = 0; k < rcpinfo.para_count; k++) {
                        INFO.TRCP_PARA parinfo;
                        parinfo = (INFO.TRCP_PARA)System.Runtime.InteropServices.Marshal.PtrToStructure(para_list[k], typeof(INFO.TRCP_PARA));
                        formMain.OutLog("        " + (k+1).ToString() + ". rcpparnm  = " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(parinfo.rcpparnm));
                        // Converts the raw parameter value to text according to its format code,
                        // writing into pVal, which is then read as an ANSI string.
                        LIB.dsh_edit_vdval(pVal, parinfo.par_fmt, parinfo.rcpparval, 0);
                        formMain.OutLog("           cpval     = " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(pVal));
                    }
                }
            }

            formMain.OutLog("      prprocessstart   = " +  info.prprocessstart.ToString());
            formMain.OutLog("      pauseevent count = " +  info.ceid_count);
            if (info.ceid_count > 0) {
                int[] ceids = new int[info.ceid_count];
                // Pause event IDs are stored as plain ints rather than as pointers, so they are
                // copied straight into an int array.
                System.Runtime.InteropServices.Marshal.Copy(info.pause_ceid_list, ceids, 0, info.ceid_count);
                for (i = 0; i < info.ceid_count; i++) {
                    formMain.OutLog("        " + (i+1).ToString() + ". ceid   = " + ceids[i].ToString());
                }
            }
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(pVal);
        }

        // 
        //  TPRJ_ERR_INFO の表示
        //  
        private static void disp_TPRJ_ERR_INFO(string title, ref INFO.TPRJ_ERR_INFO erinfo)
        {
            int i;
            formMain.OutLog("----- " + title);
            if (erinfo.prj_count > 0) {
                IntPtr[] prj_list = new IntPtr[erinfo.prj_count];
                // Each entry of prj_list is itself a pointer to an ANSI string, so no structure
                // marshalling is needed.
                System.Runtime.InteropServices.Marshal.Copy(erinfo.prj_list, prj_list, 0, erinfo.prj_count);
                for (i = 0; i < erinfo.prj_count; i++) {
                    formMain.OutLog("    prjobid   = " +  System.Runtime.InteropServices.Marshal.PtrToStringAnsi(prj_list[i]));
                }
            }

            formMain.OutLog("    acka      = " +  erinfo.acka.ToString());
            formMain.OutLog("    err_count = " +  erinfo.err_count.ToString());
            if (erinfo.err_count > 0) {
                IntPtr[] err_list = new IntPtr[erinfo.err_count];
                System.Runtime.InteropServices.Marshal.Copy(erinfo.err_list, err_list, 0, erinfo.err_count);
                INFO.TERR_INFO errinfo;
                errinfo = new INFO.TERR_INFO();
                for (i = 0; i < erinfo.err_count; i++) {
                    // The same errinfo variable is overwritten for each error entry.
                    errinfo = (INFO.TERR_INFO)System.Runtime.InteropServices.Marshal.PtrToStructure(err_list[i], typeof(INFO.TERR_INFO));
                    formMain.OutLog("      " + (i+1).ToString() + ". errcode  = " +  errinfo.errcode.ToString());
                    formMain.OutLog("         errtext  = " +  System.Runtime.InteropServices.Marshal.PtrToStringAnsi(errinfo.errtext));
                }
            }
        }

        // 
        //  送信プロセスジョブ情報のセットアップ
        // 
        private static void setup_prj_info(ref INFO.TPRJ_INFO info)
        {
            int i;
            // ### レシピ情報 ###
            INFO.TRCP_INFO rcpinfo;
            rcpinfo = new INFO.TRCP_INFO();

            // ### キャリア情報 ###
            INFO.TCAR_INFO carinfo;
            carinfo = new INFO.TCAR_INFO();

            // ###　スロット情報 ###
            INFO.TSLOT_INFO slotinfo;
            slotinfo = new INFO.TSLOT_INFO();

            // ### プロセスジョブ情報 ###
            LIB.DshInitTPRJ_INFO(ref info, PRJID, MF, 1, PRRECIPEMETHOD, PRPROCSSSTART, 1);

            // The count 2 matches the two DshPutTRCP_PARA calls that follow.
            LIB.DshInitTRCP_INFO(ref rcpinfo, RCPSPEC, RCPBODY, 2);

            LIB.DshPutTRCP_PARA(ref rcpinfo, PARA_ATTR_1, HSMS.ICODE_A, LIB.DshStrLen(PARA_DATA_1), PARA_DATA_1);
            LIB.DshPutTRCP_PARA(ref rcpinfo, PARA_ATTR_2, HSMS.ICODE_A, LIB.DshStrLen(PARA_DATA_2), PARA_DATA_2);

            LIB.DshPutPrjRcpInfo(ref info, ref rcpinfo);            // TPRJ_INFO 構造体へ レシピ情報のコピー
            LIB.DshFreeTRCP_INFO(ref rcpinfo);                      // rcpinfo用メモリー解放（これまで確保したメモリーは全て解放）

            // The slot count passed here is 25, the same bound as the loop below.
            LIB.DshInitTCAR_INFO(ref carinfo, CARID, "", 0, 0, 0, "", 25);
            for (i = 0; i < 25; i++)
            {
                // Slot numbers start at 1: i = 0 gives slot 1 and i = 24 gives slot 25. Each
                // slotinfo is freed after it is put, so it can be initialised again on the next
                // pass.
                LIB.DshInitTCAR_SLOT_INFO(ref slotinfo, (i + 1), "", "", "");
                LIB.DshPutTCAR_SLOT_INFO(ref carinfo, ref slotinfo);
                LIB.DshFreeTSLOT_INFO(ref slotinfo);
            }
            // carinfo is put into info before DshFreeTCAR_INFO releases it, so these two calls
            // must stay in this order.
            LIB.DshPutPrjCarInfo(ref info, ref carinfo);
            LIB.DshFreeTCAR_INFO(ref carinfo);

            // The pause event is stored as a uint and converted to int for this call.
            LIB.DshPutPrjPauseCeid(ref info, (int)PRPAUSEEVENT);
        }

    }
}
