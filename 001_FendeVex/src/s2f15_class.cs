/*
 * Sends S2F15, a list of equipment constant ids with new values, and answers or reads the S2F16
 * acknowledge. send_req builds a three-entry TV_VALUE_LIST from ecid_list and the VAL_EC
 * constants, then encodes and sends it. recv_req decodes an incoming list, logs it, and replies
 * with ACK (0), or with NAK (1) when decoding fails. recv_rsp decodes the one-value reply. Native
 * lists and buffers are released in the method that allocates them.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s2f15_class
    {
        private const int BUFF_SIZE = 4096;

        private static int trid_send = 0;
        private static int EC_COUNT = 3;
        /// <summary>
        /// Ids are paired by index with the values put in send_req: 1 gets the ASCII model text, 4
        /// the U1 value 1, and 5 the U2 value 5.
        /// </summary>
        private static UInt32[] ecid_list = new UInt32[] { 1, 4, 5 };
        private static string VAL_EC_Mdln = "MDLN10";
        private static int VAL_EC_InitCommState = 5;
        private static UInt16 VAL_EC_InitControlState = 1;

        private static int ACK = 0;
        private static int NAK = 1;

        public static int send_req()
        {
            int ei;
            int size = 0;
            // Scratch block for one numeric value at a time; each copy_int_to_ptr overwrites it,
            // so each Put must take its value before the next call.
            IntPtr inptr = Marshal.AllocCoTaskMem(256);
            DSHMSG sm = new DSHMSG();
            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            INFO.TV_VALUE_LIST list = new INFO.TV_VALUE_LIST();

            comm_lib.set_dshmsg(ref sm, 2, 15, 1, buff, BUFF_SIZE);

            // EC_COUNT (3) must match the three Put calls below.
            LIB.DshInitTV_VALUE_LIST(ref list, EC_COUNT);
            LIB.DshPutTV_VALUE_LIST(ref list, ecid_list[0], HSMS.ICODE_A, LIB.DshGetStrByteSize(VAL_EC_Mdln), VAL_EC_Mdln);
            LIB.DshPutTV_VALUE_LIST(ref list, ecid_list[1], HSMS.ICODE_U1, 1, comm_lib.copy_int_to_ptr(inptr, VAL_EC_InitControlState));
            LIB.DshPutTV_VALUE_LIST(ref list, ecid_list[2], HSMS.ICODE_U2, 1, comm_lib.copy_int_to_ptr(inptr, VAL_EC_InitCommState));

            // The list stays allocated after encoding so it can be displayed on success; it is
            // freed afterwards on every path.
            ei = API.DSH_EncodeS2F15(buff, BUFF_SIZE, ref list, ref size);
            if (ei == INFO.EI_OK)
            {
                sm.length = size;
                ei = HSMS.D_SendRequest(comm_lib.dvno, ref sm, ref trid_send);
                if (ei == INFO.EI_OK)
                {
                    disp_v_value_list("S2F15 sent", ref list);
                }
                else
                    formMain.OutLog("      S2F15 send request error");
            }
            else
            {
                formMain.OutLog("    S2F15 Encode Error");
            }

            LIB.DshFreeTV_VALUE_LIST(ref list);
            Marshal.FreeCoTaskMem(buff);
            Marshal.FreeCoTaskMem(inptr);

            return ei;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ei;
            int size = 0;
            int[] tmp = new int[1];

            DSHMSG rm = new DSHMSG();
            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            // The S2F16 reply message is set up before decoding because both the ACK and the NAK
            // branches send it.
            comm_lib.set_dshmsg(ref rm, 2, 16, 0, buff, BUFF_SIZE);

            INFO.TV_VALUE_LIST list = new INFO.TV_VALUE_LIST();
            formMain.OutLog("----- S2F15 rcvd");

            ei = API.DSH_DecodeS2F15(smsg.buffer, smsg.length, ref list);
            if (ei == INFO.EI_OK)
            {
                disp_v_value_list("S2F15 rcvd", ref list);

                // ACK here is always 0: the values received are only logged, not checked.
                ei = API.DSH_EncodeS2F16(buff, BUFF_SIZE, ACK, ref size);
                if (ei == INFO.EI_OK)
                {
                    rm.length = size;
                    ei = HSMS.D_SendResponse(ref rm, trid);
                    if (ei == INFO.EI_OK)
                    {
                        formMain.OutLog("----- S2F16 sent");
                        formMain.OutLog("      ACK = " + ACK.ToString());
                    }
                    else
                    {
                        formMain.OutLog("      D_SendResponse() error ei = " + ei.ToString());
                    }
                }
                else
                {
                    formMain.OutLog("      DSH_EncodeS2F16() error");
                }				
                LIB.DshFreeTV_VALUE_LIST(ref list);
            }
            else
            {	
                formMain.OutLog("      DSH_DecodeS2F15() error");
				/* S2F16 Send */
				API.DSH_EncodeS2F16(buff, BUFF_SIZE, NAK, ref size);
				rm.length = size;
                ei = HSMS.D_SendResponse(ref rm, trid);
                formMain.OutLog("----- S2F16 sent");
                formMain.OutLog("      ACK = " + NAK.ToString());
            }

            Marshal.FreeCoTaskMem(buff);

            return ei;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            formMain.OutLog("----- S2F16 rcvd");

            int ei;
            int ack = 0;

            //parse
            ei = API.DSH_DecodeS2F16(smsg.buffer, smsg.length, ref ack);
            if (ei == INFO.EI_OK)
            {
                formMain.OutLog("----- S2F16 rcvd");
                formMain.OutLog("      ack  = " + ack.ToString());
            }

            return ei;
        }


        //display info.
        private static void disp_v_value_list(string title, ref INFO.TV_VALUE_LIST list)
        {
            //update display..
            INFO.TV_VALUE value = new INFO.TV_VALUE();
            IntPtr vale = Marshal.AllocCoTaskMem(256);
            IntPtr[] tmp_ptr = new IntPtr[list.count];

            Marshal.Copy(list.vv_list, tmp_ptr, 0, list.count);
            formMain.OutLog("----- " + title);

            for (int i = 0; i < list.count; i++)
            {
                value = (INFO.TV_VALUE)Marshal.PtrToStructure(tmp_ptr[i], typeof(INFO.TV_VALUE));

                LIB.dsh_edit_vdval(vale, value.format, value.value, 0);
                string st = Marshal.PtrToStringAnsi(vale);

                formMain.OutLog("      " + (i + 1).ToString() + " " + st);
            }
            Marshal.FreeCoTaskMem(vale);
        }
    }
}
