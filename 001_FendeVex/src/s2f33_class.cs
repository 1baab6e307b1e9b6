/*
 * Runs both sides of S2F33/S2F34. send_req builds a report list of three entries, each with a
 * report id and its variable ids, encodes it and sends it as a request. recv_req decodes an
 * incoming S2F33 and always answers with S2F34, sending ack 0 when decoding succeeded and 1 when
 * it failed. recv_rsp decodes the S2F34 ack. disp_TRP_LIST walks the nested native layout: a list
 * of pointers to TRP_LINK structs, each pointing to an int array of variable ids.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s2f33_class
    {
        const int BUFF_SIZE = 4096;

        // common data ---------------------------------------------------------------------
        static int trid_send = 0;

        // S2F33 ---------------------------------------------------------------------------
        static int ACK = 0;
        static int NAK = 1;

        public static int send_req()
        {
            int rc;
            int outlen = 0;
            INFO.TRP_LIST rplist = new INFO.TRP_LIST();
            DSHMSG smsg = new DSHMSG();

            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);

            // Stream 2, function 33 go on the message header; the last argument here is 1, as in
            // the other requests.
            comm_lib.set_dshmsg(ref smsg, 2, 33, 1, buffer, BUFF_SIZE);

            // Three entries, filled at indexes 0, 1 and 2 below.
            LIB.DshInitTRP_LIST(ref rplist, 3);

            // The last argument is the number of variable ids the entry holds, so the Put calls
            // that follow must match it: 1 for index 0, and 2 each for indexes 1 and 2.
            LIB.DshInitTRP_LINK(ref rplist, 0, 10, 1);
            LIB.DshPutTRP_LINK(ref rplist, 0, eng_id.SV_Clock);

            LIB.DshInitTRP_LINK(ref rplist, 1, 100, 2);
            LIB.DshPutTRP_LINK(ref rplist, 1, eng_id.SV_Clock);
            LIB.DshPutTRP_LINK(ref rplist, 1, eng_id.SV_ControlState);

            LIB.DshInitTRP_LINK(ref rplist, 2, 15600, 2);
            LIB.DshPutTRP_LINK(ref rplist, 2, eng_id.SV_Clock);
            LIB.DshPutTRP_LINK(ref rplist, 2, eng_id.SV_ReadyToLoad);

            // encode
            rc = API.DSH_EncodeS2F33(buffer, BUFF_SIZE, ref rplist, ref outlen);
            if (rc == 0)
            {
                smsg.length = outlen;
                rc = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (rc == 0)
                {
                    // Logged only when the send succeeds; the list is freed below on every path.
                    disp_TRP_LIST("S2F33 sent", ref rplist);
                }
                else
                {
                    formMain.OutLog("      S2F33 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S2F33 Send - Encode Error");
            }

            Marshal.FreeCoTaskMem(buffer);
            LIB.DshFreeTRP_LIST(ref rplist);

            return rc;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int rc;
            int outlen = 0;
            int ack;

            INFO.TRP_LIST rplist = new INFO.TRP_LIST();

            // RX
            formMain.OutLog("----- S2F33 rcvd");
            rc = API.DSH_DecodeS2F33(smsg.buffer, smsg.length, ref rplist);
            if (rc == 0)
            {
                disp_TRP_LIST("S2F33 rcvd", ref rplist);
                ack = ACK;  // 0: ack
            }
            else
            {
                formMain.OutLog("      DSH_DecodeS2F34() error");
                ack = NAK;  // 1: nak
            }
            DSHMSG smsg_send = new DSHMSG();
            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);
            comm_lib.set_dshmsg(ref smsg_send, 2, 34, 0, buffer, BUFF_SIZE);

            // encode
            API.DSH_EncodeS2F34(buffer, BUFF_SIZE, ack, ref outlen);

            smsg_send.length = outlen;
            rc = HSMS.D_SendResponse(ref smsg_send, trid);

            formMain.OutLog("----- S2F34 sent");
            formMain.OutLog("      ack = " + ack.ToString());

            Marshal.FreeCoTaskMem(buffer);
            // Freed on both decode outcomes, after the reply has been sent.
            LIB.DshFreeTRP_LIST(ref rplist);

            return rc;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int rc;
            int ack = 0;
            // ack starts at 0 and is logged only when decoding succeeds; on failure nothing is
            // logged and rc is returned.
            rc = API.DSH_DecodeS2F34(smsg.buffer, smsg.length, ref ack);
            if (rc == 0)
            {
                formMain.OutLog("----- S2F34 rcvd");
                formMain.OutLog("      ack  = " + ack.ToString());
            }

            return rc;
        }

        static void disp_TRP_LIST(string title, ref INFO.TRP_LIST list)
        {
            formMain.OutLog("----- " + title + " TRP_LIST -----");
            formMain.OutLog("    rp count = " + list.count.ToString());
            if (list.count > 0)
            {
                INFO.TRP_LINK rpinfo = new INFO.TRP_LINK();
                // Two levels of native data: rp_list gives count pointers to TRP_LINK, and each
                // link's vid_list gives rpinfo.count ints.
                IntPtr[] rpinfo_list = new IntPtr[list.count];
                Marshal.Copy(list.rp_list, rpinfo_list, 0, list.count);
                for (int i = 0; i < list.count; i++)
                {
                    rpinfo = (INFO.TRP_LINK)Marshal.PtrToStructure(rpinfo_list[i], typeof(INFO.TRP_LINK));
                    formMain.OutLog("    " + (i + 1).ToString() + " rpid = " + rpinfo.rpid.ToString());
                    formMain.OutLog("       # of link V = " + rpinfo.count.ToString());
                    if (rpinfo.count > 0)
                    {
                        int[] vid_list = new int[rpinfo.count];
                        Marshal.Copy(rpinfo.vid_list, vid_list, 0, rpinfo.count);

                        for (int kk = 0; kk < rpinfo.count; kk++)
                        {
                            formMain.OutLog("       vid = " + vid_list[kk].ToString());
                        }
                    }
                }
            }
        }
    }
}
