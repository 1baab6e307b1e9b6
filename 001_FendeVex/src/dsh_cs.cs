/*
 * Encodes, sends, receives and answers several SECS-II primary and reply message pairs over HSMS
 * through a native encode/decode library, with one static class per pair. Each class follows the
 * same shape: send_req allocates an unmanaged buffer, encodes the primary into it, sends it as a
 * request and logs what went out; recv_req decodes an incoming primary, encodes a reply and sends
 * it back under the caller's transaction id; recv_rsp decodes the reply and logs its fields. In
 * most classes the reply carries ack 0 when decoding succeeded and 1 when it failed. The values
 * sent come from static fields of each class, and all output goes through formMain.OutLog. wm_msg
 * and WinAPI add two window message ids and SendMessage overloads for user32.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace FendeVex
{
    /// <summary>
    /// Handles the S2F23 trace request and its S2F24 acknowledge, tracing the status variables
    /// listed in svid_list.
    /// </summary>
    class s2f23_class
    {
        /// <summary>
        /// Capacity in bytes of both the request and reply buffers; the encoder is told this size
        /// so it can fail instead of writing past the end.
        /// </summary>
        const int BUFF_SIZE = 4096;

        private static string trace_id = "TRACEID_01";
        private static string dsper = "00000100";
        private static int totsmp = 9;
        private static int repgsz = 3;
        /// <summary>
        /// Must not exceed svid_list.Length, because send_req indexes svid_list from 0 to SV_COUNT
        /// - 1 and also passes this count to the trace init.
        /// </summary>
        private static int SV_COUNT = 2;
        private static uint[] svid_list = new uint[] { eng_id.SV_CommunicationState, eng_id.SV_ControlState };
        /// <summary>
        /// Ack codes placed in the S2F24 reply: ACK after a clean decode, NAK after a decode error.
        /// </summary>
        private static int ACK = 0;
        private static int NAK = 1;
        /// <summary>
        /// Fills a trace structure from the static fields, encodes it as S2F23, sends it and logs
        /// it; returns 0 only if both encode and send succeed, otherwise the first nonzero error
        /// code.
        /// </summary>
        public static int send_req()
        {
            int ei;
            int trid = 0;
            INFO.TTRACE_INFO info = new INFO.TTRACE_INFO();
            int length = 0;

            DSHMSG smsg = new DSHMSG();
            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            // Stream 2, function 23, with 1 in the third argument; every reply built in this
            // document passes 0 there instead.
            comm_lib.set_dshmsg(ref smsg, 2, 23, 1, buff, BUFF_SIZE);

            // Init is given SV_COUNT first so that the following Put calls can store one id per
            // index 0..SV_COUNT-1.
            LIB.DshInitTTRACE_INFO(ref info, trace_id, dsper, totsmp, repgsz, SV_COUNT);
            for (int i = 0; i < SV_COUNT; i++)
            {
                LIB.DshPutTTRACE_INFO(ref info, i, svid_list[i]);
            }

            // On success the encoder reports the encoded byte count through length, which becomes
            // the message length sent.
            ei = API.DSH_EncodeS2F23(buff, BUFF_SIZE, ref info, ref length);
            if (ei == 0)
            {
                smsg.length = length;
                // trid is filled by the send call; it stays local here, so the id is not kept
                // after the method returns.
                ei = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid);
                if (ei == 0)
                {
                    disp_TTRACE_INFO("S2F23 sent ", ref info);
                }
                else
                {
                    formMain.OutLog("    S2F23 send error\n");
                }
            }
            else
            {
                formMain.OutLog("    S2F23 Encode Error\n");
            }

            // The trace structure and buffer are released on every path, after the last read of
            // info by disp_TTRACE_INFO.
            LIB.DshFreeTTRACE_INFO(ref info);
            Marshal.FreeCoTaskMem(buff);

            return ei;
        }
        /// <summary>
        /// Decodes an incoming S2F23 and always tries to answer with S2F24, even when decoding
        /// failed. The returned code is the reply's encode or send result, because ei is
        /// overwritten after decoding.
        /// </summary>
        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ei;
            int length = 0;
            int ack = 0;

            INFO.TTRACE_INFO info = new INFO.TTRACE_INFO();

            // A decode failure is not returned; it only turns the reply ack into NAK.
            ei = API.DSH_DecodeS2F23(smsg.buffer, smsg.length, ref info);
            if (ei == 0)
            {
                disp_TTRACE_INFO("S2F23 rcvd ", ref info);
                ack = ACK;
            }
            else
            {
                formMain.OutLog("----- S2F23 rcvd");
                formMain.OutLog("     S2F23 Decode Error\n");
                ack = NAK;
            }

            DSHMSG smsg1 = new DSHMSG();
            IntPtr buff1 = Marshal.AllocCoTaskMem(BUFF_SIZE);
            // The reply buffer is allocated only after decoding, so the incoming message buffer
            // and the reply buffer are never the same memory.
            comm_lib.set_dshmsg(ref smsg1, 2, 24, 0, buff1, BUFF_SIZE);

            ei = API.DSH_EncodeS2F24(buff1, BUFF_SIZE, ack, ref length);
            if (ei == 0)
            {
                smsg1.length = length;
                // The reply goes out under the trid that came with the request so the peer can
                // match it to its S2F23.
                ei = HSMS.D_SendResponse(ref smsg1, trid);
                if (ei == 0)
                {
                    formMain.OutLog("----- S2F24 sent\n");
                    formMain.OutLog("     ack = " + ack.ToString());
                }
                else
                {
                    formMain.OutLog("----- S2F24 send error\n");
                }
            }
            else
            {
                formMain.OutLog("      DSH_EncodeS2F24() error\n");
            }

            Marshal.FreeCoTaskMem(buff1);
            LIB.DshFreeTTRACE_INFO(ref info);
            return ei;
        }
        /// <summary>
        /// Decodes an S2F24 and logs the ack; returns the decoder's code, and logs only an error
        /// line when it is nonzero.
        /// </summary>
        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            formMain.OutLog("----- S2F24 rcvd");

            int ei;
            int ack = 0;

            ei = API.DSH_DecodeS2F24(smsg.buffer, smsg.length, ref ack);
            if (ei == 0)
            {
                formMain.OutLog("      ack = " + ack.ToString());
            }
            else
            {
                formMain.OutLog("----- DSH_DecodeS1F12() Decode Error");
            }

            return ei;
        }
        /// <summary>
        /// Writes every field of a trace structure to the log; the string fields are native
        /// pointers read as ANSI text.
        /// </summary>
        private static void disp_TTRACE_INFO(string title, ref INFO.TTRACE_INFO info)
        {
            formMain.OutLog("----- " + title + " ----------");
            formMain.OutLog("    traceid = " + Marshal.PtrToStringAnsi(info.trid));
            formMain.OutLog("    dsper   = " + Marshal.PtrToStringAnsi(info.dsper));
            formMain.OutLog("    totsmp  = " + info.totsmp.ToString());
            formMain.OutLog("    repgsz  = " + info.repgsz.ToString());
            formMain.OutLog("    sv count= " + info.svid_count.ToString());

            // The copy is skipped for a zero count, so an empty list prints only the "sv count= 0"
            // line.
            if (info.svid_count > 0)
            {
                int[] svid_list = new int[info.svid_count];

                // Copies svid_count 32-bit entries from the native array into a managed array
                // before logging them one by one.
                Marshal.Copy(info.svid_list, svid_list, 0, info.svid_count);

                for (int i = 0; i < info.svid_count; i++)
                {
                    formMain.OutLog("      svid = " + svid_list[i].ToString());
                }
            }
        }
    }

    /// <summary>
    /// Handles S1F13 establish-communication and its S1F14 reply; formMain.get_side() picks the
    /// host-side or equipment-side encode and decode variants in every method.
    /// </summary>
    public class s1f13_class
    {
        /// <summary>
        /// 128 bytes must hold the whole encoded S1F13 or S1F14, including MDLN and SOFTREV on the
        /// host-side variants.
        /// </summary>
        const int BUFF_SIZE = 128;
        /// <summary>
        /// Shared by every send_req call; each successful send overwrites it with the new
        /// transaction id.
        /// </summary>
        private static int trid_send = 0;
        private const string MDLN = "MODEL1";
        private const string SOFTREV = "REV1.0";
        const int ACK = 0;
        const int NAK = 1;

        /// <summary>
        /// Encodes S1F13 in the variant chosen by side (with MDLN and SOFTREV for side 0, empty
        /// otherwise), sends it when encoding succeeded, and returns the encode or send code.
        /// </summary>
        public static int send_req()
        {
            int ei;
            int length = 0;

            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            DSHMSG smsg = new DSHMSG();
            comm_lib.set_dshmsg(ref smsg, 1, 13, 1, buff, BUFF_SIZE);

            if (formMain.get_side() == 0) // S1F13 TO HOST
            {
                ei = API.DSH_EncodeS1F13_ToHost(buff, BUFF_SIZE, MDLN, SOFTREV, ref length);
            }
            else // S1F13 TO EQ
            {
                ei = API.DSH_EncodeS1F13_ToEQ(buff, BUFF_SIZE, ref length);
            }

            // length is set before the error check, but a request is sent only when ei is 0.
            smsg.length = length;

            if (ei == 0)
            {
                ei = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);

                formMain.OutLog("----- S1F13 sent ei = " + ei.ToString());
            }
            else
            {
                formMain.OutLog("      DSH_EncodeS1F13_ToHost() or DSH_EncodeS1F13_ToQ() error");
            }

            Marshal.FreeCoTaskMem(buff);

            return ei;
        }
        /// <summary>
        /// Answers an incoming S1F13 with S1F14 carrying ack 0 and returns the code of the last
        /// step taken.
        /// </summary>
        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ei;
            int length = 0;

            formMain.OutLog("----- S1F13 rcvd");

            DSHMSG smsg1 = new DSHMSG();
            IntPtr buff1 = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref smsg1, 1, 14, 0, buff1, BUFF_SIZE);

            // On side 0 the request is decoded first and the reply includes MDLN and SOFTREV; the
            // other side skips decoding and sends ack only.
            if (formMain.get_side() == 0) // HOST NOTICE
            {
                // If this decode fails, ei stays nonzero, no reply is encoded or sent, and that
                // code is returned.
                ei = API.DSH_DecodeS1F13_FromHost(smsg.buffer, smsg.length);
                if (ei == 0)
                {
                    ei = API.DSH_EncodeS1F14_ToHost(smsg1.buffer, BUFF_SIZE, 0, MDLN, SOFTREV, ref length);
                    if (ei == 0)
                    {
                        formMain.OutLog("      ack     = " + 0);
                        formMain.OutLog("      mdln    = " + MDLN);
                        formMain.OutLog("      softrev = " + SOFTREV);
                    }
                    else
                    {
                        formMain.OutLog("      DSH_EncodeS1F14_ToHost() error");
                    }
                }
            }
            else // EQ NOTICE
            {
                ei = API.DSH_EncodeS1F14_ToEQ(smsg1.buffer, BUFF_SIZE, 0, ref length);
                if (ei == 0)
                {
                    formMain.OutLog("      ack     = " + 0);
                }
                else
                {
                    formMain.OutLog("      DSH_EncodeS1F14_ToEQ) error");
                }
            }

            smsg1.buffer = buff1;
            smsg1.length = length;

            // The reply is sent only if every preceding decode and encode step left ei at 0.
            if (ei == 0)
            {
                ei = HSMS.D_SendResponse(ref smsg1, trid);

                formMain.OutLog("----- S1F14 sent ei = " + ei.ToString());
            }

            Marshal.FreeCoTaskMem(buff1);
            return ei;
        }
        /// <summary>
        /// Decodes an S1F14 reply using the side-specific decoder; the equipment-side variant also
        /// yields MDLN and SOFTREV.
        /// </summary>
        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int ei;
            int ack = 0;

            // Two 32-byte native buffers receive the model name and revision strings from the
            // equipment-side decoder; they are allocated on both sides and freed before returning.
            IntPtr mdln = Marshal.AllocCoTaskMem(32);
            IntPtr softrev = Marshal.AllocCoTaskMem(32);

            if (formMain.get_side() == 0) // HOST NOTICE Ack
            {
                ei = API.DSH_DecodeS1F14_FromHost(smsg.buffer, smsg.length, ref ack);
                if (ei == 0)
                {
                    formMain.OutLog("      ack     = " + ack.ToString());
                }
            }
            else // EQ NOTICE Ack
            {
                ei = API.DSH_DecodeS1F14_FromEQ(smsg.buffer, smsg.length, ref ack, mdln, softrev);

                if (ei == 0)
                {
                    formMain.OutLog("      ack     = " + ack.ToString());
                    formMain.OutLog("      mdln    = " + Marshal.PtrToStringAnsi(mdln));
                    formMain.OutLog("      softrev = " + Marshal.PtrToStringAnsi(softrev));
                }
            }

            // Logged on every path, so a failed decode still leaves its error code in the log.
            formMain.OutLog("----- S1F14 rcvd ei = " + ei.ToString());

            Marshal.FreeCoTaskMem(mdln);
            Marshal.FreeCoTaskMem(softrev);

            return ei;
        }
    }

    /// <summary>
    /// Handles the S16F21 request and its S16F22 reply, which carries a space count.
    /// </summary>
    class s16f21_class
    {
        const int BUFF_SIZE = 4096;

        private static int trid_send = 0;
        /// <summary>
        /// Value reported back in every S16F22 reply, whatever the request contained.
        /// </summary>
        private static int PRJOBSPACE = 128;

        /// <summary>
        /// Sends S16F21 as a header-only message and returns the encode or send code.
        /// </summary>
        public static int send_req()
        {
            int ei;
            int length = 0;

            DSHMSG smsg = new DSHMSG();

            // No body buffer is attached: the pointer is zero and the size 0, matching the empty
            // encode below.
            comm_lib.set_dshmsg(ref smsg, 16, 21, 1, IntPtr.Zero, 0);

            // Encoding with a zero buffer only reports the body length through length, which the
            // message then carries.
            ei = API.DSH_EncodeS16F21(IntPtr.Zero, 0, ref length);
            if (ei == 0)
            {
                smsg.length = length;
                ei = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (ei == 0)
                {
                    formMain.OutLog("----- S16F21 sent");
                }
                else
                {
                    formMain.OutLog("      S16F21 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S16F21 Send - Encode Error");
            }

            return ei;
        }
        /// <summary>
        /// Logs an incoming S16F21 and always replies with S16F22 carrying PRJOBSPACE; a decode
        /// failure is only logged.
        /// </summary>
        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ei;
            int length = 0;

            ei = API.DSH_DecodeS16F21(smsg.buffer, smsg.length);
            if (ei == 0)
            {
                formMain.OutLog("----- S16F21 rcvd");
            }
            else
            {
                formMain.OutLog("----- S16F21 rcvd");
                formMain.OutLog("      DSH_DecodeS16F21() error");
            }

            DSHMSG smsg1 = new DSHMSG();
            IntPtr buff1 = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref smsg1, 16, 22, 0, buff1, BUFF_SIZE);

            API.DSH_EncodeS16F22(buff1, BUFF_SIZE, PRJOBSPACE, ref length);

            smsg1.length = length;

            // ei is overwritten here, so the return value is the send result, never the decode
            // result.
            ei = HSMS.D_SendResponse(ref smsg1, trid);

            formMain.OutLog("----- S16F22 sent");
            formMain.OutLog("      space  = " + PRJOBSPACE.ToString());

            Marshal.FreeCoTaskMem(buff1);
            return ei;
        }
        /// <summary>
        /// Decodes an S16F22 reply, logs the reported space and returns the decoder's code.
        /// </summary>
        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int ei;
            int space = 0;

            ei = API.DSH_DecodeS16F22(smsg.buffer, smsg.length, ref space);
            if (ei == 0)
            {
                formMain.OutLog("----- S16F22 rcvd");
                formMain.OutLog("      space = " + space.ToString());
            }
            else
            {
                formMain.OutLog("----- S16F22 rcvd");
                formMain.OutLog("      DSH_DecodeS16F21()");
            }

            return ei;
        }
    }

    /// <summary>
    /// Handles S7F1 with PPID and PP_LENGTH as its values and the S7F2 acknowledge.
    /// </summary>
    class s7f1_class
    {
        const int BUFF_SIZE = 4096;
        private static int trid_send = 0;
        private static string PPID = "PPID100";
        private static int PP_LENGTH = 1000;
        private static int ACK = 0;
        private static int NAK = 1;

        /// <summary>
        /// Encodes PPID and PP_LENGTH as S7F1, sends it and returns the encode or send code; the
        /// buffer is freed on every path.
        /// </summary>
        public static int send_req()
        {
            int ei;
            int length = 0;

            DSHMSG smsg = new DSHMSG();
            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref smsg, 7, 1, 1, buff, BUFF_SIZE);

            ei = API.DSH_EncodeS7F1(buff, BUFF_SIZE, PPID, PP_LENGTH, ref length);
            if (ei == 0)
            {
                smsg.length = length;

                ei = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (ei == 0)
                {
                    formMain.OutLog("----- S7F1 sent");
                    formMain.OutLog("      ppid    = " + PPID);
                    formMain.OutLog("      length  = " + PP_LENGTH.ToString());
                }
                else
                {
                    formMain.OutLog("      S7F1 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S7F1 Send - Encode Error");
            }

            Marshal.FreeCoTaskMem(buff);

            return ei;
        }
        /// <summary>
        /// Decodes an incoming S7F1, logs the PPID and length, and replies with S7F2 holding ACK on
        /// success or NAK on decode failure.
        /// </summary>
        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ei;
            int length = 0;
            int ack = 0;

            // 256-byte native buffer that the decoder fills with the PPID as a null-terminated
            // string, read back with PtrToStringAnsi.
            IntPtr pid = Marshal.AllocCoTaskMem(256);
            uint up_length = 0;

            ei = API.DSH_DecodeS7F1(smsg.buffer, smsg.length, pid, ref up_length);
            if (ei == 0)
            {
                formMain.OutLog("----- S7F1 rcvd");
                formMain.OutLog("      ppid    = " + Marshal.PtrToStringAnsi(pid));
                formMain.OutLog("      length  = " + up_length.ToString());

                ack = ACK;
            }
            else
            {
                formMain.OutLog("----- S7F1 rcvd");
                formMain.OutLog("      DSH_DecodeS7F2() error");
                ack = NAK;
            }

            DSHMSG smsg1 = new DSHMSG();
            IntPtr buff1 = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref smsg1, 7, 2, 0, buff1, BUFF_SIZE);

            API.DSH_EncodeS7F2(buff1, BUFF_SIZE, ack, ref length);
            smsg1.length = length;

            // The returned code is this send result; the earlier decode result only decided the
            // ack value.
            ei = HSMS.D_SendResponse(ref smsg1, trid);

            formMain.OutLog("----- S7F2 sent");
            formMain.OutLog("      ack = " + ack.ToString());

            Marshal.FreeCoTaskMem(pid);
            Marshal.FreeCoTaskMem(buff1);

            return ei;
        }
        /// <summary>
        /// Decodes S7F2 and logs the ack; on a nonzero code nothing is logged and the code is
        /// returned.
        /// </summary>
        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int ei;
            int ack = 0;

            ei = API.DSH_DecodeS7F2(smsg.buffer, smsg.length, ref ack);
            if (ei == 0)
            {
                formMain.OutLog("----- S7F2 rcvd");
                formMain.OutLog("      ack  = " + ack.ToString());
            }
            return ei;
        }
    }

    /// <summary>
    /// Handles S5F3 with ALID, ALED and ALL_FLAG as its values and its S5F4 acknowledge.
    /// </summary>
    class s5f3_class
    {
        const int BUFF_SIZE = 4096;
        private static int trid_send = 0;
        private static uint ALID = 103;
        private static int ALED = 128;
        private static int ALL_FLAG = 0;
        private static int ACK = 0;
        private static int NAK = 1;

        /// <summary>
        /// Encodes ALID, ALED and ALL_FLAG as S5F3, sends it, logs through disp_S5F3 on success and
        /// returns the encode or send code.
        /// </summary>
        public static int send_req()
        {
            int ei;
            int length = 0;

            DSHMSG smsg = new DSHMSG();
            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref smsg, 5, 3, 1, buff, BUFF_SIZE);

            ei = API.DSH_EncodeS5F3(buff, BUFF_SIZE, ALID, ALED, ALL_FLAG, ref length);
            if (ei == 0)
            {
                smsg.length = length;

                ei = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (ei == 0)
                {
                    disp_S5F3("S5F3 sent", ALID, ALED, ALL_FLAG);
                }
                else
                {
                    formMain.OutLog("      S5F3 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S5F3 Send - Encode Error");
            }
            Marshal.FreeCoTaskMem(buff);

            return ei;
        }
        /// <summary>
        /// Decodes the three S5F3 values, logs them, and replies with S5F4 holding ACK after a
        /// clean decode or NAK otherwise; returns the reply send code.
        /// </summary>
        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ei;
            int length = 0;
            int ack = 0;

            uint alid = 0;
            int aled = 0;
            int all_flag = 0;

            ei = API.DSH_DecodeS5F3(smsg.buffer, smsg.length, ref alid, ref aled, ref all_flag);
            if (ei == 0)
            {
                disp_S5F3("S5F3 rcvd", alid, aled, all_flag);
                ack = ACK;
            }
            else
            {
                formMain.OutLog("----- S5F3 rcvd");
                formMain.OutLog("      DSH_DecodeS5F4() error");
                ack = NAK;
            }

            DSHMSG smsg1 = new DSHMSG();
            IntPtr buff1 = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref smsg1, 5, 4, 0, buff1, BUFF_SIZE);

            API.DSH_EncodeS5F4(buff1, BUFF_SIZE, ack, ref length);
            smsg1.length = length;

            ei = HSMS.D_SendResponse(ref smsg1, trid);

            formMain.OutLog("----- S5F4 sent");
            formMain.OutLog("      ack = " + ack.ToString());

            Marshal.FreeCoTaskMem(buff1);

            return ei;
        }
        /// <summary>
        /// Decodes S5F4 and logs the ack only when decoding succeeded; returns the decoder's code.
        /// </summary>
        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int ei;
            int ack = 0;

            ei = API.DSH_DecodeS5F4(smsg.buffer, smsg.length, ref ack);
            if (ei == 0)
            {
                formMain.OutLog("----- S5F4 rcvd");
                formMain.OutLog("      ack  = " + ack.ToString());
            }

            return ei;
        }
        /// <summary>
        /// A flag of 0 logs the numeric alid; any other flag value logs "(ALL)" and the alid value
        /// is not shown.
        /// </summary>
        private static void disp_S5F3(string title, uint alid, int aled, int all_flag)
        {
            formMain.OutLog("----- " + title);

            if (all_flag == 0) // Flag == 0 : apecific alid
            {
                formMain.OutLog("      alid     = " + alid.ToString());
            }
            else               // Flag = 128 : ALL alid
            {
                formMain.OutLog("      alid     = (ALL)");
            }

            formMain.OutLog("      aled     = " + aled.ToString());
        }
    }

    /// <summary>
    /// Window message numbers kept together as constants for use with SendMessage.
    /// </summary>
    public class wm_msg
    {
        public const int WM_pass_info = 3000;
        public const int WM_log = 3001;
    }

    /// <summary>
    /// user32 SendMessage declared four times so wParam and lParam can each be passed as an int or
    /// an IntPtr without casting.
    /// </summary>
    public class WinAPI
    {
        [DllImport("USER32.dll")]
        static public extern IntPtr SendMessage(IntPtr hWnd, int msg, int wp, int lp);
        [DllImport("USER32.dll")]
        static public extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wp, int lp);
        [DllImport("USER32.dll")]
        static public extern IntPtr SendMessage(IntPtr hWnd, int msg, int wp, IntPtr lp);
        [DllImport("USER32.dll")]
        static public extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wp, IntPtr lp);
    }

    /// <summary>
    /// Handles the S6F11 event report and its S6F12 acknowledge, building one event with one report
    /// of two variables.
    /// </summary>
    class s6f11_class
    {
        const int BUFF_SIZE = 4096;
        private static int trid_send = 0;
        /// <summary>
        /// Overwritten with the current local time as "yyyyMMddHHmmssff" (16 characters) each time
        /// makeTS6F11_CE_INFO runs.
        /// </summary>
        private static string CLOCK = "2013071013450412";
        /// <summary>
        /// Value copied into native memory and sent as the control-state variable in the event
        /// report.
        /// </summary>
        private static int C_STATE = 1;
        private static int ACK = 0;
        private static int NAK = 1;

        /// <summary>
        /// Builds the event structure, encodes it as S6F11, sends it, logs it through disp_S6F11 on
        /// success and frees the structure on every path.
        /// </summary>
        public static int send_req()
        {
            int ei;
            int length = 0;

            IntPtr clock;
            clock = Marshal.AllocCoTaskMem(64);

            DSHMSG smsg = new DSHMSG();
            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref smsg, 6, 11, 1, buff, BUFF_SIZE);

            INFO.TS6F11_CE_INFO t_s6f11_ce_info = new INFO.TS6F11_CE_INFO();
            // ceid 100 is passed here, but makeTS6F11_CE_INFO initializes the event with the
            // literal 100, so the argument does not change the event sent.
            makeTS6F11_CE_INFO(ref t_s6f11_ce_info, 100);

            ei = API.DSH_EncodeS6F11(buff, BUFF_SIZE, ref t_s6f11_ce_info, ref length);
            if (ei == 0)
            {

                smsg.length = length;
                ei = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (ei == 0)
                {
                    disp_S6F11("S6F11 sent", ref t_s6f11_ce_info);
                }
                else
                {
                    formMain.OutLog("      S6F11 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S6F11 Send - Encode Error");
            }

            LIB.DshFreeTS6F11_CE_INFO(ref t_s6f11_ce_info);
            Marshal.FreeCoTaskMem(buff);

            return ei;
        }
        /// <summary>
        /// Decodes an incoming S6F11, logs its reports, and replies with S6F12 holding ACK or NAK;
        /// returns the reply send code.
        /// </summary>
        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ei;
            int length = 0;
            int ack = 0;

            INFO.TS6F11_CE_INFO t_s6f11_ce_info = new INFO.TS6F11_CE_INFO();

            ei = API.DSH_DecodeS6F11(smsg.buffer, smsg.length, ref t_s6f11_ce_info);
            if (ei == 0)
            {
                disp_S6F11("S6F11 rcvd", ref t_s6f11_ce_info);
                // The decoded structure is freed only on this success path, after it has been
                // displayed.
                LIB.DshFreeTS6F11_CE_INFO(ref t_s6f11_ce_info);
                ack = ACK;
            }
            else
            {
                formMain.OutLog("----- S6F11 rcvd");
                formMain.OutLog("      DSH_DecodeS6F12() error");
                ack = NAK;
            }

            DSHMSG smsg1 = new DSHMSG();
            IntPtr buff1 = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref smsg1, 6, 12, 0, buff1, BUFF_SIZE);

            API.DSH_EncodeS6F12(buff1, BUFF_SIZE, ack, ref length);
            smsg1.length = length;

            ei = HSMS.D_SendResponse(ref smsg1, trid);

            formMain.OutLog("----- S6F12 sent");
            formMain.OutLog("      ack = " + ack.ToString());

            Marshal.FreeCoTaskMem(buff1);

            return ei;
        }
        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int ei;
            int ack = 0;

            ei = API.DSH_DecodeS6F12(smsg.buffer, smsg.length, ref ack);
            if (ei == 0)
            {
                formMain.OutLog("----- S6F12 rcvd");
                formMain.OutLog("      ack  = " + ack.ToString());
            }

            return ei;
        }
        /// <summary>
        /// Fills info with one report whose two variables are built in order: Init a variable, Put
        /// it into the report, Free it, so v_info can be reused for the next one; the finished
        /// report is then Put into the event and freed.
        /// </summary>
        private static void makeTS6F11_CE_INFO(ref INFO.TS6F11_CE_INFO info, uint ceid)
        {
            // 64 bytes of native memory receive C_STATE, because the variable init takes the value
            // through a pointer.
            IntPtr link = Marshal.AllocCoTaskMem(64);

            INFO.TS6F11_RP_INFO rp_info = new INFO.TS6F11_RP_INFO();
            INFO.TS6F11_V_INFO v_info = new INFO.TS6F11_V_INFO();

            LIB.DshInitTS6F11_CE_INFO(ref info, 100, 1);

            // RPID-100
            LIB.DshInitTS6F11_RP_INFO(ref rp_info, 100, 2);

            // vid=8192 - clock
            CLOCK = DateTime.Now.ToString("yyyyMMddHHmmssff");
            // The clock goes in as ASCII with its length from DshStrLen, e.g. 16 for the
            // 16-character time string.
            LIB.DshInitTS6F11_V_INFO(ref v_info, eng_id.SV_Clock, HSMS.ICODE_A, LIB.DshStrLen(CLOCK), CLOCK);
            LIB.DshPutTS6F11_RP_INFO(ref rp_info, ref v_info);
            LIB.DshFreeTS6F11_V_INFO(ref v_info);

            // vid=8194 - c_state
            comm_lib.copy_int_to_ptr(link, C_STATE);
            // Control state goes in as U2 with an element count of 1, read from link.
            LIB.DshInitTS6F11_V_INFO(ref v_info, eng_id.SV_ControlState, HSMS.ICODE_U2, 1, link);
            LIB.DshPutTS6F11_RP_INFO(ref rp_info, ref v_info);
            LIB.DshFreeTS6F11_V_INFO(ref v_info);

            LIB.DshPutTS6F11_CE_INFO(ref info, ref rp_info);
            LIB.DshFreeTS6F11_RP_INFO(ref rp_info);
        }
        /// <summary>
        /// Walks the native event structure: the report pointer array, then each report's variable
        /// pointer array, printing list variables by size and other variables as text formatted by
        /// dsh_edit_vdval.
        /// </summary>
        private static void disp_S6F11(string title, ref INFO.TS6F11_CE_INFO info)
        {
            IntPtr buff = Marshal.AllocCoTaskMem(256);

            INFO.TS6F11_RP_INFO t_rp_info = new INFO.TS6F11_RP_INFO();
            INFO.TS6F11_V_INFO t_v_info = new INFO.TS6F11_V_INFO();


            formMain.OutLog("----- " + title);
            formMain.OutLog("      ceid     = " + info.ceid.ToString());
            formMain.OutLog("      rp count = " + info.rp_count.ToString());

            // display report information
            if (info.rp_count > 0)
            {
                IntPtr[] rp_list = new IntPtr[info.rp_count];
                // rp_list is a native array of rp_count pointers, each to one report structure
                // that PtrToStructure copies into t_rp_info.
                Marshal.Copy(info.rp_list, rp_list, 0, info.rp_count);

                for (int i = 0; i < info.rp_count; i++)
                {
                    t_rp_info = (INFO.TS6F11_RP_INFO)Marshal.PtrToStructure(rp_list[i], typeof(INFO.TS6F11_RP_INFO));

                    formMain.OutLog("        rpid     = " + t_rp_info.rpid.ToString());
                    formMain.OutLog("        v count  = " + t_rp_info.v_count.ToString());

                    // display variable information
                    if (t_rp_info.v_count > 0)
                    {
                        IntPtr[] v_list = new IntPtr[t_rp_info.v_count];
                        Marshal.Copy(t_rp_info.v_list, v_list, 0, t_rp_info.v_count);

                        for (int j = 0; j < t_rp_info.v_count; j++)
                        {
                            t_v_info = (INFO.TS6F11_V_INFO)Marshal.PtrToStructure(v_list[j], typeof(INFO.TS6F11_V_INFO));

                            if (t_v_info.format == 0) // LIST Format
                            {
                                formMain.OutLog("           " + ((j + 1)).ToString() + ". ICODE_L = " + t_v_info.asize.ToString());

                                // A list of size 0 prints only its header line; larger lists are
                                // expanded element by element in disp_S6F11_LINK.
                                if (t_v_info.asize > 0)
                                {
                                    disp_S6F11_LINK(t_v_info.link, t_v_info.asize);
                                }
                            }
                            else
                            {
                                // dsh_edit_vdval writes a text form of the value into the 256-byte
                                // buff, which the next line reads as ANSI.
                                LIB.dsh_edit_vdval(buff, t_v_info.format, t_v_info.value, 0);
                                formMain.OutLog("           " + ((j + 1)).ToString() + ". " + Marshal.PtrToStringAnsi(buff));
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Prints the count elements of a list variable, recursing into nested lists. Every depth
        /// uses the same indentation and restarts numbering at 1: a list of 2 whose second element
        /// is a list of 3 prints "1.", "2. ICODE_L = 3", then "1.", "2.", "3." at the same indent.
        /// </summary>
        private static void disp_S6F11_LINK(IntPtr link, int count)
        {
            IntPtr buff = Marshal.AllocCoTaskMem(256);

            IntPtr[] vp_link = new IntPtr[count];
            // link points to a native array of count pointers, one per element structure.
            Marshal.Copy(link, vp_link, 0, count);

            for (int i = 0; i < count; i++)
            {
                INFO.TS6F11_V_INFO t_v_info = (INFO.TS6F11_V_INFO)Marshal.PtrToStructure(vp_link[i], typeof(INFO.TS6F11_V_INFO));

                if (t_v_info.format == 0) // LIST Format
                {
                    formMain.OutLog("             " + ((i + 1)).ToString() + ". ICODE_L = " + t_v_info.asize.ToString());

                    if (t_v_info.asize > 0)
                    {
                        disp_S6F11_LINK(t_v_info.link, t_v_info.asize);
                    }
                }
                else
                {
                    LIB.dsh_edit_vdval(buff, t_v_info.format, t_v_info.value, 0);
                    formMain.OutLog("             " + ((i + 1)).ToString() + ". " + Marshal.PtrToStringAnsi(buff));
                }
            }
        }
    }
}
