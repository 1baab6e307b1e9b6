/*
 * Sends an S2F13 request for a fixed set of three IDs and answers an incoming one with an S2F14
 * reply, logging both directions. send_req encodes ecid_list into a 4096-byte unmanaged buffer and
 * sends it. recv_req decodes the requested IDs only to log them. It then builds its S2F14 reply
 * from the three fixed values in ecid_list order, whichever IDs were asked for. If decoding fails,
 * it answers with an empty list instead. recv_rsp decodes a reply and prints each value. Each
 * method frees the unmanaged buffers and value lists it creates.
 */
using System;
using System.Runtime.InteropServices;


namespace FendeVex
{
	class s2f13_class
	{
		private const int BUFF_SIZE = 4096;

		private static int trid_send = 0;

		/// <summary>
		/// EC_COUNT must equal the length of ecid_list, because it bounds both the encoded request
		/// and the reply list, and recv_req indexes ecid_list[0] through [2].
		/// </summary>
		private static int EC_COUNT = 3;
		private static uint[] ecid_list = new uint[3]{ 1, 4, 5}; //Mdln, InitControlState, InitCommState

		private static string VAL_EC_Mdln = "MDLN10";
		/// <summary>
		/// These values go into the S2F14 reply. InitControlState is sent as U1 and InitCommState
		/// as U2, each as a single element.
		/// </summary>
		private static int VAL_EC_InitCommState = 5;
		private static UInt16 VAL_EC_InitControlState = 1;

		// function for primary message (S2F13)
		public static int send_req()
		{
			int ei = 0;
			int msg_size = 0;
			DSHMSG req_msg = new  DSHMSG();

			IntPtr buf = Marshal.AllocCoTaskMem(BUFF_SIZE);
			comm_lib.set_dshmsg(ref req_msg, comm_lib.STREAM_S2, comm_lib.FUNCTION_F13,
								comm_lib.SECONDARY_MSG, buf, BUFF_SIZE); // Stream, Function Number, Wait Bit


			// On success the encoder writes the number of bytes it used into msg_size. That size
			// then becomes req_msg.length, so the send covers only the encoded bytes and not the
			// whole 4096-byte buffer.
			ei = API.DSH_EncodeS2F13Ext(buf, BUFF_SIZE, ecid_list, EC_COUNT, ref msg_size);

			if(ei == 0) {
				req_msg.length = msg_size;

				ei = HSMS.D_SendRequest(comm_lib.dvno,ref req_msg, ref trid_send);
				formMain.OutLog("----- S2F13 sent ei = " + ei);
				if(ei == 0) {
					disp_vid_list("S2F13 sent", ecid_list, EC_COUNT);
				} else formMain.OutLog("      S2F13 send request error");

			} else formMain.OutLog("    S2F13 Encode Error");

			Marshal.FreeCoTaskMem(buf);

			return ei;
		}

		// function for receiving primary message (S2F13)
		public static int recv_req(ref DSHMSG smsg, int trid)
		{
			int ei = 0;
			int msg_size = 0;
			// The decoder is told the capacity of 256 and reports the real count in vid_count,
			// which is the only count used to print the list.
			uint[] vid_list = new uint[256];
			int vid_count = 0;
			// Scratch memory for the numeric values. copy_int_to_ptr writes each value here and
			// returns the pointer that is handed to DshPutTV_VALUE_LIST.
			IntPtr buf32 = Marshal.AllocCoTaskMem(256);
			int[] feacks = new int[1];

			DSHMSG rsp_msg = new DSHMSG();

			IntPtr buf = Marshal.AllocCoTaskMem(BUFF_SIZE);
			comm_lib.set_dshmsg(ref rsp_msg, comm_lib.STREAM_S2, comm_lib.FUNCTION_F14,
								comm_lib.PRIMARY_MSG, buf, BUFF_SIZE); 

			INFO.TV_VALUE_LIST vv_list = new INFO.TV_VALUE_LIST();

			ei = API.DSH_DecodeS2F13Ext(smsg.buffer, smsg.length, vid_list, 256, ref vid_count);
			if(ei == 0) {
				disp_vid_list("S2F13_rcvd", vid_list, vid_count);

				// The list is sized for EC_COUNT entries and is filled in ecid_list order. For
				// example, ID 1 gets "MDLN10", ID 4 gets 1 and ID 5 gets 5.
				LIB.DshInitTV_VALUE_LIST(ref vv_list, EC_COUNT);
				LIB.DshPutTV_VALUE_LIST(ref vv_list, ecid_list[0], HSMS.ICODE_A, 
								  LIB.DshGetStrByteSize(VAL_EC_Mdln), VAL_EC_Mdln);

				LIB.DshPutTV_VALUE_LIST(ref vv_list, ecid_list[1], HSMS.ICODE_U1,
							  1, comm_lib.copy_int_to_ptr(buf32, VAL_EC_InitControlState));

				LIB.DshPutTV_VALUE_LIST(ref vv_list, ecid_list[2], HSMS.ICODE_U2,
							  1, comm_lib.copy_int_to_ptr(buf32, VAL_EC_InitCommState));

				ei = API.DSH_EncodeS2F14(buf, BUFF_SIZE, ref vv_list, ref msg_size);
				if(ei == 0) {
					rsp_msg.length = msg_size;

					ei = HSMS.D_SendResponse(ref rsp_msg, trid);
					if(ei == 0) {
						disp_v_value_list("S2F14 sent", ref vv_list);
					} else {
						formMain.OutLog("      D_SendResponse() error ei = " + ei);
					}
				} else {
					formMain.OutLog("      DSH_EncodeS2F14() error");
				}
				// The list is created only in this branch, so it is freed here whether encoding or
				// sending failed.
				LIB.DshFreeTV_VALUE_LIST(ref vv_list);
				
			} else {
				formMain.OutLog("----- S2F13 rcvd");
				formMain.OutLog("      DSH_DecodeS2F14() error");

				// rsp_msg already carries the S2F14 header and the buffer, so the fallback only
				// needs to add its one item.
				send_s2f13_error_rsp(ref rsp_msg, trid);
			}

			Marshal.FreeCoTaskMem(buf);
			Marshal.FreeCoTaskMem(buf32);

			return ei;
		}

		/// <summary>
		/// Appends one list item of length zero with no data (an L-0) to the caller's S2F14 message
		/// and sends it. The caller frees the message buffer afterwards.
		/// </summary>
		private static void send_s2f13_error_rsp(ref DSHMSG rmsg, int trid)
		{
			HSMS.D_PutItem(ref rmsg, HSMS.ICODE_L, IntPtr.Zero, 0);
			int ei = HSMS.D_SendResponse(ref rmsg, trid);
			formMain.OutLog("     sent L-0, ei = " + ei);
		}

		// function for receiving response message (S2F14)
		public static int recv_rsp(ref DSHMSG smsg, int trid)
		{
			int ei = 0;

			INFO.TV_VALUE_LIST v_list = new INFO.TV_VALUE_LIST();

			ei = API.DSH_DecodeS2F14(smsg.buffer, smsg.length, ref v_list);
			if(ei == 0) {
				disp_v_value_list("S2F14 rcvd", ref v_list);
				LIB.DshFreeTV_VALUE_LIST(ref v_list);
			} else formMain.OutLog("----- S2F14 rcvd ei = " + ei);

			return ei;
		}

		private static void disp_vid_list(string title, uint[] vid_list, int count)
		{
			formMain.OutLog("----- " + title + "-----");
			for(int i = 0; i < count; i++) {
				formMain.OutLog("      " + (i + 1) + ". " + vid_list[i]);
			}
		}

		private static void disp_v_value_list(string title, ref INFO.TV_VALUE_LIST list)
		{
			INFO.TV_VALUE v_value = new INFO.TV_VALUE();
			IntPtr work_buf = Marshal.AllocCoTaskMem(256);
			// list.vv_list points to an unmanaged array of list.count pointers. Each pointer is
			// marshaled to a TV_VALUE, and dsh_edit_vdval formats it into text according to its
			// format code.
			IntPtr[] tv_list_ptr = new IntPtr[list.count];
			Marshal.Copy(list.vv_list, tv_list_ptr, 0, list.count);

			formMain.OutLog("----- " + title + "-----");
			for(int i = 0; i < list.count; i++) {
				v_value = (INFO.TV_VALUE)Marshal.PtrToStructure(tv_list_ptr[i], typeof(INFO.TV_VALUE));
				LIB.dsh_edit_vdval(work_buf, v_value.format, v_value.value, comm_lib.NO_LIMIT);
				string val = Marshal.PtrToStringAnsi(work_buf);
				formMain.OutLog("      " + (i + 1) + " " + val);
			}
			Marshal.FreeCoTaskMem(work_buf);
		}
	}
}
