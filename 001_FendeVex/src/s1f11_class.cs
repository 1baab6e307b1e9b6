/*
 * Encodes, sends, decodes and logs the SECS-II stream 1 function 11 status variable namelist
 * request and its function 12 reply, using a fixed table of three status variables. send_req sends
 * the table's IDs as a request. recv_req decodes an incoming request, logs the IDs it asked for
 * and replies with the name and units of all three table entries whatever was requested, or with
 * an empty list if decoding fails. recv_rsp decodes and logs a reply. svid_list, sv_name_list and
 * sv_units_list are parallel arrays read with the same index, and SV_COUNT sets how many entries
 * are used.
 */
using System;

namespace FendeVex {
    // 
    //  【S1/F11,F12 送受信】
    //  S1F11  Standard Variable Namelist Request(S1/F11)
    //  S1F12  Standard Variable Namelist(S1/F12)
    // 

    class s1f11_class {
        const  int  BUFF_SIZE   =  4096;
        /// <summary>
        /// Shared by every send_req call and passed by ref to D_SendRequest.
        /// </summary>
        static int  trid_send   =  0;

        /// <summary>
        /// Must not exceed the length of the three arrays below, which is 3; a larger value would
        /// make the reply loop in recv_req throw IndexOutOfRangeException.
        /// </summary>
        static int  SV_COUNT = 3;
        /// <summary>
        /// The const int IDs from eng_id convert implicitly to uint here because each is a
        /// non-negative constant.
        /// </summary>
        static uint[] svid_list = new uint[]{
            eng_id.SV_Clock,                                 // Equipment clock
            eng_id.SV_CommunicationState,                    // Communication State
            eng_id.SV_ControlState                           // Control State
        };
        static string[] sv_name_list = new string[]{
            "SV_Clock",
            "SV_CommunicationState",
            "SV_ControlState"
        };
        /// <summary>
        /// Read with the same index as the two arrays above: index 0 gives 8192, "SV_Clock" and
        /// "10ms".
        /// </summary>
        static string[] sv_units_list = new string[]{
            "10ms",
            "state",
            "state"
        };
        //
        //  SF11 送信
        //

        public static int send_req()
        {
            int ei;
            int size = 0;
            DSHMSG smsg;
            smsg = new DSHMSG();

            IntPtr buff = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE);
            // Stream 1, function 11, with 1 in the third argument as for other requests in this
            // program.
            comm_lib.set_dshmsg(ref smsg, 1, 11, 1, buff, BUFF_SIZE);
            // Encodes the first SV_COUNT IDs and reports the encoded length through size.
            ei = API.DSH_EncodeS1F11(buff, BUFF_SIZE, svid_list, SV_COUNT, ref size);
            if (ei == 0) {
                smsg.length = size;
                ei = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                // The send result is logged whether or not it succeeded.
                formMain.OutLog("----- S1F11 sent ei = " + ei.ToString());

                if (ei == 0) {
                    disp_vid_list("S1F11 sent", svid_list, SV_COUNT);
                } else
                    formMain.OutLog("      S1F11 send request error");
            } else {
                formMain.OutLog("    S1F11 Encode Error");
            }
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(buff);
            return ei;
        }

        // 
        //  S1F11受信
        //  S1F12送信（正常／異常）
        // 
        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ei;
            int size = 0;
            // The capacity of 256 matches the maximum passed to the decoder, and vid_count
            // receives how many IDs were decoded.
            uint[] vid_list = new uint[256];
            int vid_count = 0;
            IntPtr buff__ = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(256);

            int[] vid = new int[1];
            DSHMSG smsg_;
            smsg_ = new DSHMSG();

            IntPtr buff_ = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE);
            // The response is prepared before decoding so the error path can send it from the same
            // buffer.
            comm_lib.set_dshmsg(ref smsg_, 1, 12, 0, buff_, BUFF_SIZE);

            INFO.TSV_NAME_LIST  list;
            list = new INFO.TSV_NAME_LIST();

            ei = API.DSH_DecodeS1F11(smsg.buffer, smsg.length, vid_list, 256, ref vid_count);
            if (ei == 0) {
                disp_vid_list("S1F11_rcvd", vid_list, vid_count);
                // The reply always lists the three table entries, whichever IDs the request named.
                LIB.DshInitTSV_NAME_LIST(ref list, SV_COUNT);
                for (int i = 0; i < SV_COUNT; i++) {
                   LIB.DshPutTSV_NANE_LIST(ref list, svid_list[i], sv_name_list[i], sv_units_list[i]);
                }
                
                ei = API.DSH_EncodeS1F12(buff_, BUFF_SIZE, ref list, ref size);
                if (ei == 0) {
                    smsg_.length = size;
                    ei = HSMS.D_SendResponse(ref smsg_, trid);
                    if (ei == 0) {
                        disp_v_name_list("S1F12 sent", ref list);
                    } else {
                        formMain.OutLog("      D_SendResponse() error ei = " + ei.ToString());
                    }
                } else {
                    formMain.OutLog("      DSH_EncodeS1F12() error");
                }

                // Freed only on this path, because list is initialised only after a successful
                // decode.
                LIB.DshFreeTSV_NAME_LIST(ref list);
            } else {
                formMain.OutLog("----- S1F11 rcvd");
                formMain.OutLog("      DSH_DecodeS1F12() error");

                // ei keeps the decode error, so the caller sees the failure even though an empty
                // reply is sent.
                send_s1f11_error_rsp(ref smsg_, trid);
            }

            // Freed only after both paths have finished sending, because smsg_ points into buff_.
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(buff_);    // バッファー解放
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(buff__);
            return ei;
        }

        // 
        //  S1F11 デコードエラー時
        //    --> L-0 の S1F12 を送信
        // 
        private static void send_s1f11_error_rsp(ref DSHMSG rmsg, int trid)
        {
            // Writes into the caller's buffer, which the caller frees after this method returns.
            HSMS.D_PutItem(ref rmsg, 0, System.IntPtr.Zero, 0);
            int rc = HSMS.D_SendResponse(ref rmsg, trid);
            // rc is only logged and not returned to the caller.
            formMain.OutLog("     sent L-0, ei = " + rc.ToString());
        }

        // 
        //  【S1F12受信】
        //   　引数     smsg  受信S1F12メッセージ
        //     trid  Transaction ID
        //     戻り値   0    正常
        //              1以上 エラー
        // 
        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            formMain.OutLog("----- S1F12 rcvd");

            int ei;
            INFO.TSV_NAME_LIST list;
            list = new INFO.TSV_NAME_LIST();
            ei = API.DSH_DecodeS1F12(smsg.buffer, smsg.length, ref list);
            if (ei == 0) {
                disp_v_name_list("S1F12 rcvd", ref list);
                // Freed only when decoding succeeded.
                LIB.DshFreeTSV_NAME_LIST(ref list);
            }

            // Logged on both the success and the failure path.
            formMain.OutLog("----- S1F12 rcvd ei = " + ei.ToString());
            return ei;
        }

        private static void disp_vid_list(string title, uint[] vid_list, int count)
        {
            formMain.OutLog("----- " + title + "-----");

            for (int i = 0; i < count; i++) {
                // Entries are numbered from 1 in the log.
                formMain.OutLog("      " + (i+1).ToString() + ". " + vid_list[i].ToString());
            }
        }

        private static void disp_v_name_list(string title, ref INFO.TSV_NAME_LIST list)
        {
            INFO.TSV_NAME vname;
            IntPtr buff = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(256);
            IntPtr[] p = new IntPtr[list.count];
            // Copies list.count pointers from the native array; each points to a TSV_NAME whose
            // name and units are ANSI strings.
            System.Runtime.InteropServices.Marshal.Copy(list.name_list, p, 0, list.count);
            formMain.OutLog("----- " + title + "-----");
            for (int i = 0; i < list.count; i++) {
                vname = (INFO.TSV_NAME)System.Runtime.InteropServices.Marshal.PtrToStructure(p[i], typeof(INFO.TSV_NAME));

                string str;
                str = System.Runtime.InteropServices.Marshal.PtrToStringAnsi(vname.name);
                formMain.OutLog("      " + (i+1).ToString() + ".  name  = " + str);
                str = System.Runtime.InteropServices.Marshal.PtrToStringAnsi(vname.units);
                formMain.OutLog("      " + (i+1).ToString() + ".  units = " + str);
            }
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(buff);
        }
    }
}
