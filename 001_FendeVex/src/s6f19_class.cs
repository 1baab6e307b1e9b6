/*
 * Handles SECS-II S6F19 individual report requests and their S6F20 replies over HSMS. send_req
 * encodes and sends a request for report 100. recv_req decodes an incoming S6F19 and always
 * answers with an S6F20, whose report makeTS6F11_RP_INFO fills with the current clock and the
 * control state. recv_rsp decodes an S6F20 reply and, like recv_req, prints it through disp_S6F20.
 * That method walks the unmanaged value list and recurses into nested lists through
 * disp_S6F20_LINK. The static CLOCK and C_STATE fields supply the reply's values.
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
    class s6f19_class
    {
        private const int BUFF_SIZE = 4096;

        private static int trid_send = 0;
        /// <summary>
        /// Reassigned with the current time in makeTS6F11_RP_INFO just before it is encoded.
        /// </summary>
        private static string CLOCK = "2013071013450420";
        /// <summary>
        /// Encoded as the one-item ICODE_B value of the control-state entry.
        /// </summary>
        private static int C_STATE = 1;


        public static int send_req()
        {
            int ret;
            int SML_size = 0;

            IntPtr sml_data = Marshal.AllocCoTaskMem(BUFF_SIZE);

            DSHMSG tmsg = new DSHMSG();

            comm_lib.set_dshmsg(ref tmsg, 6, 19, 1, sml_data, BUFF_SIZE);

            // The report id 100 is fixed here and repeated in the log below.
            ret = API.DSH_EncodeS6F19(sml_data, BUFF_SIZE, 100, ref SML_size);

            if(ret==INFO.EI_OK) { 
                tmsg.length = SML_size;

                ret = HSMS.D_SendRequest(comm_lib.dvno, ref tmsg, ref trid_send);

                if (ret == INFO.EI_OK)
                {
                    formMain.OutLog("----- S6F19 sent");

                    formMain.OutLog("      rpid  = " + 100.ToString());
                }
                else
                {
                    formMain.OutLog("      S6F19 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S6F19 Send - Encode Error");
            }

            Marshal.FreeCoTaskMem(sml_data);

            return ret;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ret;
            int SML_size = 0;

            uint rpid = 0;

            INFO.TS6F11_RP_INFO info = new INFO.TS6F11_RP_INFO();

            // rpid stays 0 if decoding fails, yet the S6F20 reply is still built and sent below.
            ret = API.DSH_DecodeS6F19(smsg.buffer, smsg.length, ref rpid);

            if (ret == INFO.EI_OK)
            {
                formMain.OutLog("----- S6F19 rcvd");

                formMain.OutLog("      rpid  = " + rpid.ToString());
            }
            else
            {
                formMain.OutLog("----- S6F19 rcvd");

                formMain.OutLog("      DSH_DecodeS6F20() error");
            }

            DSHMSG sval = new DSHMSG();

            IntPtr x = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref sval, 6, 20, 0, x, BUFF_SIZE);

            // Fills info with the two report values; info is logged and then freed after the send.
            makeTS6F11_RP_INFO(ref info, rpid);

            API.DSH_EncodeS6F20(x, BUFF_SIZE, ref info, ref SML_size);
           
            sval.length = SML_size;

            // The request's trid pairs the reply with it; ret now holds the send status rather
            // than the decode result.
            ret = HSMS.D_SendResponse(ref sval, trid);

            disp_S6F20("S6F20 sent", ref info);

            SyvoLinMsg.DshFreeTS6F11_RP_INFO(ref info);
            
            Marshal.FreeCoTaskMem(x);

            return ret;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int ret;

            INFO.TS6F11_RP_INFO info = new INFO.TS6F11_RP_INFO();

            ret = API.DSH_DecodeS6F20(smsg.buffer, smsg.length, ref info);

            if (ret == INFO.EI_OK)
            {
                disp_S6F20("S6F20 rcvd", ref info);

                SyvoLinMsg.DshFreeTS6F11_RP_INFO(ref info);
            }
            else
            {
                formMain.OutLog("----- S6F20 rcvd\n");

                formMain.OutLog("      S6F20 decode error");
            }

            return ret;
        }

        private static void makeTS6F11_RP_INFO(ref INFO.TS6F11_RP_INFO info, uint rpid)
        {
            IntPtr c_icode = Marshal.AllocCoTaskMem(64);

            INFO.TS6F11_V_INFO vinfo = new INFO.TS6F11_V_INFO();

            // The report starts with id 100; the two values appended below are the clock and the
            // control state.
            SyvoLinMsg.DshInitTS6F11_RP_INFO(ref info, 100, 2);

            // The format gives 16 digits: 4 for the year, then 2 each for month, day, hour,
            // minute, second and hundredths of a second.
            CLOCK = DateTime.Now.ToString("yyyyMMddHHmmssff");

            // The length passed is the string length of CLOCK, so this ASCII item carries 16
            // characters.
            SyvoLinMsg.DshInitTS6F11_V_INFO(ref vinfo, eng_id.SV_Clock, HSMS.ICODE_A, SyvoLinMsg.DshStrLen(CLOCK), CLOCK);
            SyvoLinMsg.DshPutTS6F11_RP_INFO(ref info, ref vinfo);
            // Each value follows the same init, put, free sequence on the reused vinfo variable.
            SyvoLinMsg.DshFreeTS6F11_V_INFO(ref vinfo);

            // C_STATE is written into the 64-byte unmanaged block because this binary item of
            // length 1 is passed to the initialiser as a pointer.
            comm_lib.copy_int_to_ptr(c_icode, C_STATE);

            SyvoLinMsg.DshInitTS6F11_V_INFO(ref vinfo, eng_id.SV_ControlState, HSMS.ICODE_B, 1, c_icode);
            SyvoLinMsg.DshPutTS6F11_RP_INFO(ref info, ref vinfo);
            SyvoLinMsg.DshFreeTS6F11_V_INFO(ref vinfo);

        }

        private static void disp_S6F20(string title, ref INFO.TS6F11_RP_INFO info)
        {
            IntPtr vval = Marshal.AllocCoTaskMem(256);

            INFO.TS6F11_V_INFO vinfo = new INFO.TS6F11_V_INFO();

            formMain.OutLog("----- " + title);

            formMain.OutLog("      rpid      = " + info.rpid.ToString());

            formMain.OutLog("      vid count = " + info.v_count.ToString());

           
            if (info.v_count > 0)
            {
                // v_list points to an array of v_count pointers, one per value; they are copied
                // out first, and each is then marshalled into a TS6F11_V_INFO.
                IntPtr[] ps = new IntPtr[info.v_count];

                Marshal.Copy(info.v_list, ps, 0, info.v_count);

                for (int i = 0; i < info.v_count; ++i)
                {
                    vinfo = (INFO.TS6F11_V_INFO)Marshal.PtrToStructure(ps[i], typeof(INFO.TS6F11_V_INFO));

                    // List items carry their element count in asize and a pointer array in link,
                    // which the recursive disp_S6F20_LINK prints; an empty list prints only its
                    // count.
                    if (vinfo.format == HSMS.ICODE_L)
                    {
                        formMain.OutLog("           " + (i + 1).ToString() + ". ICODE_L = " + vinfo.asize.ToString());
                        if (vinfo.asize > 0)
                        {
                            disp_S6F20_LINK(vinfo.link, vinfo.asize);
                        }
                    }
                    else
                    {
                        // Other formats are rendered as text into the 256-byte vval buffer, which
                        // is reused for each value; for v_count 2 the log shows lines numbered 1.
                        // and 2.
                        LIB.dsh_edit_vdval(vval, vinfo.format, vinfo.value, 0);

                        formMain.OutLog("           " + (i + 1).ToString() + ". " + Marshal.PtrToStringAnsi(vval));
                    }
                }
            }

            Marshal.FreeCoTaskMem(vval);
        }

        /// <summary>
        /// Prints count values from a pointer array and recurses into nested lists, so the depth
        /// follows the data's nesting. Each call allocates and frees its own 256-byte buffer. Both
        /// callers only pass a count above 0.
        /// </summary>
        private static void disp_S6F20_LINK(IntPtr link, int count)
        {
            IntPtr vval = Marshal.AllocCoTaskMem(256);
            IntPtr[] ps = new IntPtr[count];

            Marshal.Copy(link, ps, 0, count);

            for (int i = 0; i < count; ++i)
            {
                INFO.TS6F11_V_INFO vinfo = (INFO.TS6F11_V_INFO)Marshal.PtrToStructure(ps[i], typeof(INFO.TS6F11_V_INFO));

                if (vinfo.format == HSMS.ICODE_L)
                {
                    // Nested lines use a deeper indent than the top level, but every nesting depth
                    // shares this same indent.
                    formMain.OutLog("             " + (i + 1).ToString() + ". ICODE_L = " + vinfo.asize.ToString());
                    if(vinfo.asize > 0) 
                    { 
                        disp_S6F20_LINK(vinfo.link, vinfo.asize);
                    }
                }
                else
                {
                    LIB.dsh_edit_vdval(vval, vinfo.format, vinfo.value, 0);

                    formMain.OutLog("             " + (i + 1).ToString() + ". " + Marshal.PtrToStringAnsi(vval));
                }
            }

            Marshal.FreeCoTaskMem(vval);
        }
    }
}
