/*
 * Exchanges S6F15 and S6F16. send_req asks for the event report of CEID 100. recv_req decodes the
 * requested ceid and replies with an S6F16 built by makeTS6F11_CE_INFO. recv_rsp decodes an S6F16
 * and prints it. The report is a tree of ce info, report info and variable info, built with LIB
 * init, put and free calls. disp_S6F16 reads it back by walking the unmanaged pointer arrays, and
 * it recurses through disp_S6F15_LINK for nested list values. CLOCK and C_STATE are static fields
 * read when every reply is built.
 */
using System;
using FendeVex;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s6f15_class
    {
        private const int BUFF_SIZE = 4096;

        private static int trid_send = 0;

        /// <summary>
        /// makeTS6F11_CE_INFO overwrites this with the current local time on each call, so the
        /// initial literal is never what a reply carries.
        /// </summary>
        private static string CLOCK = "2013071013450416";

        // EVENT REPORT REQUEST (Host -> Equip)
        private static int C_STATE = 1;

        public static int send_req()
        {
            int i;
            int len = 0;
            DSHMSG smsg = new DSHMSG();
            IntPtr inBuff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref smsg, 6, 15, 1, inBuff, BUFF_SIZE);
            // The encoded size goes into len, which is applied to smsg only when encoding returns
            // 0.
            i = API.DSH_EncodeS6F15(inBuff, BUFF_SIZE, 100, ref len);   // CEID = 100
            if (i == 0)
            {
                smsg.length = len;
                i = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (i == 0)
                {
                    formMain.OutLog("----- S6F15 sent");
                    formMain.OutLog("      ceid  = " + (100).ToString());
                }
                else
                {
                    formMain.OutLog("      S6F15 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S6F15 Send - Encode Error");
            }
            Marshal.FreeCoTaskMem(inBuff);

            return i;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int i;
            int len = 0;
            // This stays 0 if decoding fails. The reply below is sent on either path.
            uint ceid = 0;
            INFO.TS6F11_CE_INFO s6f16 = new INFO.TS6F11_CE_INFO();

            i = API.DSH_DecodeS6F15(smsg.buffer, smsg.length, ref ceid);
            if (i == 0)
            {
                formMain.OutLog("----- S6F15 rcvd");
                formMain.OutLog("      ceid  = " + ceid.ToString());
            }
            else
            {
                formMain.OutLog("----- S6F15 rcvd");
                formMain.OutLog("      DSH_DecodeS6F15() error");
            }

            DSHMSG outMsg = new DSHMSG();
            IntPtr outBuff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref outMsg, 6, 16, 0, outBuff, BUFF_SIZE);
            // The reply content comes entirely from makeTS6F11_CE_INFO and the static fields. The
            // encode status below is not checked, so the method returns the D_SendResponse status.
            makeTS6F11_CE_INFO(ref s6f16, ceid);

            API.DSH_EncodeS6F16(outBuff, BUFF_SIZE, ref s6f16, ref len);
            outMsg.length = len;
            i = HSMS.D_SendResponse(ref outMsg, trid);
            // The structure is logged before DshFreeTS6F11_CE_INFO runs, because disp_S6F16
            // follows its unmanaged pointers.
            disp_S6F16("S6F16 sent", ref s6f16);
            LIB.DshFreeTS6F11_CE_INFO(ref s6f16);

            Marshal.FreeCoTaskMem(outBuff);

            return i;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int i;
            INFO.TS6F11_CE_INFO s6f16 = new INFO.TS6F11_CE_INFO();

            // The decoded structure is freed only on the success path, after it has been
            // displayed.
            i = API.DSH_DecodeS6F16(smsg.buffer, smsg.length, ref s6f16);
            if (i == 0)
            {
                disp_S6F16("S6F16 rcvd", ref s6f16);
                LIB.DshFreeTS6F11_CE_INFO(ref s6f16);
            }
            else
            {
                formMain.OutLog("----- S6F16 rcvd\n");
                formMain.OutLog("      S6F16 decode error");
            }
            return i;
        }

        /// <summary>
        /// Builds one ce entry holding one report with two variables: SV_Clock as an ASCII time
        /// string and SV_ControlState as U2 from C_STATE. Each V_INFO is initialized, put into the
        /// report and freed before v_info is reused for the next variable. The report is then put
        /// into the ce info and freed. The init counts, 1 report and 2 variables, match the number
        /// of put calls that follow.
        /// </summary>
        private static void makeTS6F11_CE_INFO(ref INFO.TS6F11_CE_INFO info, uint ceid)
        {
            // This 64-byte block holds the numeric variable value, and copy_int_to_ptr writes only
            // its first four bytes.
            IntPtr ptr = Marshal.AllocCoTaskMem(64);
            INFO.TS6F11_RP_INFO rp_info = new INFO.TS6F11_RP_INFO();
            INFO.TS6F11_V_INFO v_info = new INFO.TS6F11_V_INFO();

            LIB.DshInitTS6F11_CE_INFO(ref info, 100, 1);

            LIB.DshInitTS6F11_RP_INFO(ref rp_info, 100, 2);

            // The format yields 16 digits: a four-digit year, then month, day, 24-hour hour,
            // minute, second and hundredths of a second, two digits each.
            CLOCK = System.DateTime.Now.ToString("yyyyMMddHHmmssff");

            // The string length from DshStrLen is passed as the item count for the ICODE_A value.
            LIB.DshInitTS6F11_V_INFO(ref v_info, eng_id.SV_Clock, HSMS.ICODE_A, LIB.DshStrLen(CLOCK), CLOCK);
            LIB.DshPutTS6F11_RP_INFO(ref rp_info, ref v_info);
            LIB.DshFreeTS6F11_V_INFO(ref v_info);

            comm_lib.copy_int_to_ptr(ptr, C_STATE);
            LIB.DshInitTS6F11_V_INFO(ref v_info, eng_id.SV_ControlState, HSMS.ICODE_U2, 1, ptr);
            LIB.DshPutTS6F11_RP_INFO(ref rp_info, ref v_info);
            LIB.DshFreeTS6F11_V_INFO(ref v_info);

            LIB.DshPutTS6F11_CE_INFO(ref info, ref rp_info);
            LIB.DshFreeTS6F11_RP_INFO(ref rp_info);
        }

        /// <summary>
        /// info.rp_list holds rp_count pointers to report structures, and each report's v_list
        /// holds v_count pointers to V_INFO. A format of 0 is a list whose asize children go to
        /// disp_S6F15_LINK. Any other format is rendered by dsh_edit_vdval into the 256-byte vs
        /// buffer and read back as an ANSI string.
        /// </summary>
        private static void disp_S6F16(string title, ref INFO.TS6F11_CE_INFO info)
        {
            int i, j;
            IntPtr vs = Marshal.AllocCoTaskMem(256);
            INFO.TS6F11_RP_INFO rp_info = new INFO.TS6F11_RP_INFO();
            INFO.TS6F11_V_INFO v_info = new INFO.TS6F11_V_INFO();

            formMain.OutLog("----- " + title);
            formMain.OutLog("      ceid     = " + info.ceid.ToString());
            formMain.OutLog("      rp count = " + info.rp_count.ToString());

            if (info.rp_count > 0)
            {
                IntPtr[] rp_list = new IntPtr[info.rp_count];
                Marshal.Copy(info.rp_list, rp_list, 0, info.rp_count);
                for (i = 0; i < info.rp_count; ++i)
                {
                    rp_info = (INFO.TS6F11_RP_INFO)Marshal.PtrToStructure(rp_list[i], typeof(INFO.TS6F11_RP_INFO));
                    formMain.OutLog("        rpid     = " + rp_info.rpid.ToString());
                    formMain.OutLog("        v count  = " + rp_info.v_count.ToString());
                    if (rp_info.v_count > 0)
                    {
                        IntPtr[] v_list = new IntPtr[rp_info.v_count];
                        Marshal.Copy(rp_info.v_list, v_list, 0, rp_info.v_count);
                        for (j = 0; j < rp_info.v_count; ++j)
                        {
                            v_info = (INFO.TS6F11_V_INFO)Marshal.PtrToStructure(v_list[j], typeof(INFO.TS6F11_V_INFO));
                            if (v_info.format == 0)     // vseq format = LINK
                            {
                                formMain.OutLog("           " + (j + 1).ToString() + ". ICODE_L = " + v_info.asize.ToString());
                                if (v_info.asize > 0)
                                    disp_S6F15_LINK(v_info.link, v_info.asize);
                            }
                            else
                            {
                                LIB.dsh_edit_vdval(vs, v_info.format, v_info.value, 0);
                                formMain.OutLog("           " + (j + 1).ToString() + ". " + Marshal.PtrToStringAnsi(vs));
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// link points to count V_INFO pointers. Nested lists recurse, so the call depth follows
        /// the nesting of the data, and each level allocates its own 256-byte vs buffer.
        /// </summary>
        private static void disp_S6F15_LINK(IntPtr link, int count)
        {
            IntPtr vs = Marshal.AllocCoTaskMem(256);
            INFO.TS6F11_V_INFO v_info = new INFO.TS6F11_V_INFO();

            IntPtr[] lptr = new IntPtr[count];
            Marshal.Copy(link, lptr, 0, count);
            for (int i = 0; i < count; ++i)
            {
                v_info = (INFO.TS6F11_V_INFO)Marshal.PtrToStructure(lptr[i], typeof(INFO.TS6F11_V_INFO));
                if (v_info.format == 0)
                {
                    formMain.OutLog("             " + (i + 1).ToString() + ". ICODE_L = " + v_info.asize.ToString());
                    if (v_info.asize > 0)
                        disp_S6F15_LINK(v_info.link, v_info.asize);
                }
                else
                {
                    LIB.dsh_edit_vdval(vs, v_info.format, v_info.value, 0);
                    formMain.OutLog("             " + (i + 1).ToString() + ". " + Marshal.PtrToStringAnsi(vs));
                }
            }
        }
    }
}
