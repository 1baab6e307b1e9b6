/*
 * Handles S1F3, a request for status variable values by id, and the S1F4 reply that carries those
 * values. send_req sends the three ids in svid_list. recv_req decodes the requested ids, logs
 * them, and replies with a fixed TV_VALUE_LIST of three typed values, or with an empty item when
 * decoding fails. recv_rsp decodes and logs a received S1F4. Values in a TV_VALUE_LIST are native
 * and are shown by formatting each one with LIB.dsh_edit_vdval.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s1f3_class
    {
        private const int BUFF_SIZE= 4096;
        private static int trid_send = 0;
        /// <summary>
        /// Must equal the length of svid_list, because it is passed as the id count to the encoder
        /// and to DshInitTV_VALUE_LIST.
        /// </summary>
        private static int SV_COUNT = 3;
        private static UInt32[] svid_list = new UInt32[] { eng_id.SV_Clock, eng_id.SV_CommunicationState, eng_id.SV_ControlState };
        private static string VAL_SV_Clock = "2013070610000023";
        private static int VAL_SV_CommunicationState = 5;
        private static UInt16 VAL_SV_ControlState = 1;

        public static int send_req()
        {
            int ei;
            int size=0;
            DSHMSG sm = new DSHMSG();
            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref sm, 1,3, 1, buff, BUFF_SIZE);

            ei = API.DSH_EncodeS1F3(buff, BUFF_SIZE, svid_list, SV_COUNT, ref size);
            if (ei == INFO.EI_OK)
            {
                sm.length = size;
                ei = HSMS.D_SendRequest(comm_lib.dvno, ref sm, ref trid_send);
                formMain.OutLog("----- S1F3 sent ei = " + ei.ToString());
                if (ei == INFO.EI_OK)
                {
                    disp_vid_list("S1F3 sent", svid_list, SV_COUNT);
                }
                else
                    formMain.OutLog("      S1F3 send request error");
            }
            else
            {
                formMain.OutLog("    S1F3 Encode Error");
            }

            Marshal.FreeCoTaskMem(buff);

            return ei;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int ei;
            int size=0, cnt = 0;
            // Room for at most 256 ids; the same limit is passed to the decoder, which reports the
            // real number in cnt.
            UInt32[] vid_list = new UInt32[256];
            // Scratch block for the numeric values handed to DshPutTV_VALUE_LIST; it is freed at
            // the end together with the message buffer.
            IntPtr temp_int = Marshal.AllocCoTaskMem(256);
            int[] tmp = new int[1];
            DSHMSG sm = new DSHMSG();
            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            // The reply message is prepared up front so that both the normal S1F4 and the error
            // reply in send_s1f3_error_rsp can use it.
            comm_lib.set_dshmsg(ref sm, 1, 4, 0, buff, BUFF_SIZE);

            INFO.TV_VALUE_LIST list = new INFO.TV_VALUE_LIST();

            ei = API.DSH_DecodeS1F3(smsg.buffer, smsg.length, vid_list, 256, ref cnt);
            if (ei == INFO.EI_OK)
            {
                disp_vid_list("S1F3_rcvd", vid_list, cnt);

                // The reply does not depend on the requested ids: it always carries the same three
                // entries, and SV_COUNT matches the three Put calls below.
                LIB.DshInitTV_VALUE_LIST(ref list, SV_COUNT);
                // ASCII item: its length is the string's byte size from DshGetStrByteSize, while
                // the numeric items below use a count of 1.
                LIB.DshPutTV_VALUE_LIST(ref list, svid_list[0], HSMS.ICODE_A, LIB.DshGetStrByteSize(VAL_SV_Clock), VAL_SV_Clock);
                // The same temp_int block is rewritten before each numeric Put, so each call must
                // take its value before the next copy_int_to_ptr overwrites it.
                LIB.DshPutTV_VALUE_LIST(ref list, svid_list[2], HSMS.ICODE_U2, 1, comm_lib.copy_int_to_ptr(temp_int, VAL_SV_CommunicationState));
                LIB.DshPutTV_VALUE_LIST(ref list, svid_list[1], HSMS.ICODE_U1, 1, comm_lib.copy_int_to_ptr(temp_int, VAL_SV_ControlState));

                ei = API.DSH_EncodeS1F4(buff, BUFF_SIZE, ref list, ref size);
                if (ei == INFO.EI_OK)
                {

                    sm.length = size;
                    ei = HSMS.D_SendResponse(ref sm, trid);
                    if (ei == INFO.EI_OK)
                    {
                        disp_v_value_list("S1F4 sent", ref list);
                    }
                    else
                    {
                        formMain.OutLog("      D_SendResponse() error ei = " + ei.ToString());
                    }
                }
                else
                {
                    formMain.OutLog("      DSH_EncodeS1F4() error");
                }
                // Runs after the send attempt on every path inside the successful-decode branch.
                LIB.DshFreeTV_VALUE_LIST(ref list);
            }
            else
            {
                formMain.OutLog("----- S1F3 rcvd");
                formMain.OutLog("      DSH_DecodeS1F4() error");

                send_s1f3_error_rsp(ref sm, trid);
            }
            
            Marshal.FreeCoTaskMem(buff);
            Marshal.FreeCoTaskMem(temp_int);

            return ei;
        }

        /// <summary>
        /// Reuses the S1F4 message prepared by the caller and puts one item with no data and zero
        /// length, which is logged as an L-0 reply. The send result is only logged, not returned.
        /// </summary>
        private static void send_s1f3_error_rsp(ref DSHMSG rmsg, int trid)
        {
            HSMS.D_PutItem(ref rmsg, 0, IntPtr.Zero, 0);
            int ei = HSMS.D_SendResponse(ref rmsg, trid);
            formMain.OutLog("     sent L-0, ei = " + ei.ToString());
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            formMain.OutLog("----- S1F4 rcvd");

            int ei;
            INFO.TV_VALUE_LIST list = new INFO.TV_VALUE_LIST();

            ei = API.DSH_DecodeS1F4(smsg.buffer, smsg.length, ref list);
            if (ei == INFO.EI_OK)
            {
                disp_v_value_list("S1F4 rcvd", ref list);
            }
            else
                formMain.OutLog("----- S1F4 rcvd ei = " + ei.ToString());

            return ei;
        }


        private static void disp_vid_list(string title, UInt32[] vid_list, int count)
        {
            formMain.OutLog("----- " + title + "-----");
            for (int i = 0; i < count; i++)
            {
                formMain.OutLog("      " + (i + 1).ToString() + ". " + vid_list[i].ToString());
            }
        }

        /// <summary>
        /// vv_list is a native array of list.count pointers. Each one is marshalled into a
        /// TV_VALUE, and its value is rendered by dsh_edit_vdval, using the entry's format, into a
        /// 256-byte native block that is read back as an ANSI string. For the list built in
        /// recv_req this prints three numbered lines.
        /// </summary>
        private static void disp_v_value_list(string title, ref INFO.TV_VALUE_LIST list)
        {
            //update display..
            INFO.TV_VALUE value = new INFO.TV_VALUE();
            IntPtr vale = Marshal.AllocCoTaskMem(256);
            IntPtr[] tmp_ptr = new IntPtr[list.count];
            
            Marshal.Copy(list.vv_list, tmp_ptr, 0, list.count);
            formMain.OutLog("----- " + title + "-----");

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
