/*
 * Runs both sides of S16F19/S16F20: send_req sends an S16F19 request with no body, and recv_req
 * answers an incoming S16F19 with two fixed project id/state pairs. recv_rsp decodes and logs the
 * S16F20 reply. The S16F20 list is built and freed inside recv_req. disp_TPRJ_STATE reads two
 * parallel native arrays, one of id strings and one of states, both prj_count long.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s16f19_class
    {
        const int BUFF_SIZE = 4096;
        // common data ---------------------------------------------------------------------
        static int trid_send = 0;

        // S16F20
        static String PRJID1 = "PJ1000";
        static int PRJ_STAT1 = 2;
        static String PRJID2 = "PJ2000";
        static int PRJ_STAT2 = 3;

        public static int send_req()
        {
            int rc;
            int outlen = 0;
            DSHMSG smsg = new DSHMSG();

            // No buffer is passed: this message is encoded with a null pointer and zero size, and
            // only its length is taken.
            comm_lib.set_dshmsg(ref smsg, 16, 19, 1, IntPtr.Zero, 0);

            // encode
            rc = API.DSH_EncodeS16F19(IntPtr.Zero, 0, ref outlen);
            if (rc == 0)
            {
                smsg.length = outlen;
                // trid_send is a static shared across calls and updated by reference.
                rc = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (rc == 0)
                {
                    formMain.OutLog("----- S16F19 sent");
                }
                else
                {
                    formMain.OutLog("      S16F19 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S16F19 Send - Encode Error");
            }

            return rc;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int rc;

            // Only the message is checked here; the S16F20 reply is still sent if decoding fails.
            rc = API.DSH_DecodeS16F19(smsg.buffer, smsg.length);
            if (rc == 0)
            {
                formMain.OutLog("----- S16F19 rcvd");
            }
            else
            {
                formMain.OutLog("----- S16F19 rcvd");
                formMain.OutLog("      DSH_DecodeS16F19() error");
            }

            // TX S16F20
            INFO.TPRJ_STATE_LIST rspinfo = new INFO.TPRJ_STATE_LIST();
            DSHMSG smsg_send = new DSHMSG();

            IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);
            comm_lib.set_dshmsg(ref smsg_send, 16, 20, 0, buffer, BUFF_SIZE);

            // The count 2 matches the two entries added next, PJ1000 with state 2 and PJ2000 with
            // state 3.
            LIB.DshInitTPRJ_STATE_LIST(ref rspinfo, 2);
            LIB.DshPutTPRJ_STATE_LIST(ref rspinfo, PRJID1, PRJ_STAT1);
            LIB.DshPutTPRJ_STATE_LIST(ref rspinfo, PRJID2, PRJ_STAT2);

            int outlen = 0;
            API.DSH_EncodeS16F20(buffer, BUFF_SIZE, ref rspinfo, ref outlen);

            smsg_send.length = outlen;
            rc = HSMS.D_SendResponse(ref smsg_send, trid);

            // Reads the native lists in rspinfo, so it runs before DshFreeTPRJ_STATE_LIST.
            disp_TPRJ_STATE("S16F20 sent", ref rspinfo);

            Marshal.FreeCoTaskMem(buffer);
            LIB.DshFreeTPRJ_STATE_LIST(ref rspinfo);

            return rc;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int rc;
            INFO.TPRJ_STATE_LIST rspinfo = new INFO.TPRJ_STATE_LIST();

            rc = API.DSH_DecodeS16F20(smsg.buffer, smsg.length, ref rspinfo);
            if (rc == 0)
            {
                disp_TPRJ_STATE("S16F20 rcvd", ref rspinfo);
            }
            else
            {
                formMain.OutLog("----- S16F20 rcvd");
                formMain.OutLog("      DSH_DecodeS16F19()");
            }

            // On success rspinfo is displayed but not freed here.
            return rc;
        }

        static void disp_TPRJ_STATE(String title, ref INFO.TPRJ_STATE_LIST rspinfo)
        {
            formMain.OutLog("----- " + title);
            formMain.OutLog("      prj count  = " + rspinfo.prj_count.ToString());

            if (rspinfo.prj_count > 0)
            {
                // prj_list holds pointers to ANSI strings, and state_list is an int array at the
                // same index; entry i pairs temp[i] with state[i].
                IntPtr[] temp = new IntPtr[rspinfo.prj_count];
                Marshal.Copy(rspinfo.prj_list, temp, 0, rspinfo.prj_count);
                int[] state = new int[rspinfo.prj_count];
                Marshal.Copy(rspinfo.state_list, state, 0, rspinfo.prj_count);

                for (int i = 0; i < rspinfo.prj_count; i++)
                {
                    formMain.OutLog("      " + (i + 1).ToString() + ".  prjid = " + Marshal.PtrToStringAnsi(temp[i]));
                    formMain.OutLog("          state = " + state[i].ToString());
                }
            }
        }
    }
}
