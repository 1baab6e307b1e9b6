/*
 * Builds, sends and answers SECS-II stream 5 alarm messages over HSMS through the DSH encode and
 * decode calls. send_req encodes a fixed S5F1 alarm from the static fields and sends it as a
 * request. recv_req decodes an incoming S5F1 and always replies with an S5F2 carrying ACK or NAK.
 * recv_rsp decodes the S5F2 that answers an S5F1 sent from here. Each send path allocates an
 * unmanaged 4096-byte buffer, encodes into it and frees it before returning.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms; 
using INFO = FendeVex.INFO;
using SyvoLinMsg = FendeVex.LIB;
using API = FendeVex.API;
using comm_lib = FendeVex.comm_lib;

namespace FendeVex
{
    class s5f1_class
    {
        private const int BUFF_SIZE = 4096;

        /// <summary>
        /// Passed by ref to D_SendRequest on every send, so it is shared across calls and holds
        /// whatever that call writes into it.
        /// </summary>
        private static int trid_send = 0;
        private static uint ALID = 103;
        private static int ALCD = 2;
        private static string ALTX = "Chamber Pressure-2 Over";
        private static int AL_ONOFF = 1;

        private static  int ACK = 0;
        private static  int NAK = 1;

        public static int send_req()
        {
            int ret;
            int SML_size = 0;

            IntPtr sml_data = Marshal.AllocCoTaskMem(BUFF_SIZE);

            DSHMSG tmsg = new DSHMSG();

            // Header for stream 5, function 1; the third argument is 1 here and 0 on the S5F2
            // reply built in recv_req.
            comm_lib.set_dshmsg(ref tmsg, 5, 1, 1, sml_data, BUFF_SIZE);

            INFO.TAL_S5F1_INFO info = new INFO.TAL_S5F1_INFO();

            SyvoLinMsg.DshInitTAL_S5F1_INFO(ref info, ALID, ALCD, ALTX, AL_ONOFF);

            ret = API.DSH_EncodeS5F1(sml_data, BUFF_SIZE, ref info, ref SML_size);

            if(ret==INFO.EI_OK) { 
                // The encoder reports the bytes it actually used, so only those are sent rather
                // than the whole 4096-byte buffer.
                tmsg.length = SML_size;

                ret = HSMS.D_SendRequest(comm_lib.dvno, ref tmsg, ref trid_send);

                if (ret == INFO.EI_OK)
                {
                    disp_S5F1("S5F1 sent", ref info);
                }
                else
                {
                    formMain.OutLog("      S5F1 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S5F1 Send - Encode Error");
            }

            // Runs on every path, encode failure included, since the method has no early return.
            SyvoLinMsg.DshFreeTAL_S5F1_INFO(ref info);

            Marshal.FreeCoTaskMem(sml_data);

            return ret;
        }


        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ret;
            int SML_size = 0;
            int ack;

            INFO.TAL_S5F1_INFO info = new INFO.TAL_S5F1_INFO();

            ret = API.DSH_DecodeS5F1(smsg.buffer, smsg.length, ref info);

            // ack becomes 0 on a good decode and 1 otherwise, and that value is encoded into the
            // reply.
            if (ret == INFO.EI_OK)
            {
                disp_S5F1("S5F1 rcvd", ref info);

                // The decoded info is released only on this branch; on a decode failure nothing is
                // freed.
                SyvoLinMsg.DshFreeTAL_S5F1_INFO(ref info);

                ack = ACK;
            }
            else
            {
                formMain.OutLog("----- S5F1 rcvd");

                formMain.OutLog("      DSH_DecodeS5F2() error");

                ack = NAK;
            }

            DSHMSG sval = new DSHMSG();

            IntPtr x = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref sval, 5, 2, 0, x, BUFF_SIZE);

            API.DSH_EncodeS5F2(x, BUFF_SIZE, ack, ref SML_size);
           
            sval.length = SML_size;

            // Replying with the request's trid lets the peer pair this S5F2 with its S5F1; the
            // decode result in ret is overwritten, so the caller sees the send status.
            ret = HSMS.D_SendResponse(ref sval, trid);


            formMain.OutLog("----- S5F2 sent");
            formMain.OutLog("      ack = " + ack.ToString());
            
            
            Marshal.FreeCoTaskMem(x);

            return ret;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int ret;
            int ack = 0;

            ret = API.DSH_DecodeS5F2(smsg.buffer, smsg.length, ref ack);

            if (ret == INFO.EI_OK)
            {
                formMain.OutLog("----- S5F2 rcvd");

                // Nothing is logged when decoding fails; the caller only gets the error code.
                formMain.OutLog("      ack  = " + ack.ToString());
            }

            return ret;
        }

        private static void disp_S5F1(string title, ref INFO.TAL_S5F1_INFO info)
        {
            formMain.OutLog("----- " + title);

            formMain.OutLog("      alid     = " + info.alid.ToString());

            formMain.OutLog("      alcd     = " + info.alcd.ToString());

            // altx holds an unmanaged pointer, read here as an ANSI string.
            formMain.OutLog("      altx     = " + Marshal.PtrToStringAnsi(info.altx));

            formMain.OutLog("      on/off   = " + info.on_off.ToString());
        }
    }
}
