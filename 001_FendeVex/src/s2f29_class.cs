/*
 * Requests a fixed set of equipment-constant IDs with S2F29 and answers any incoming S2F29 with an
 * S2F30 that describes three constants held in this class. send_req encodes ecid_list and sends it
 * as a request. recv_req decodes the requested IDs, logs them, then builds a TEC_NAME_LIST of the
 * three constants and sends it as the reply. recv_rsp decodes an S2F30 on the requesting side.
 * disp_vid_list and disp_TEC_NAME_LIST write both message kinds to the log. Unmanaged buffers are
 * allocated per call and freed before returning. The result is the last library or send status,
 * where 0 means success.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace FendeVex
{
	internal class s2f29_class
	{
		private static int		trid_send =  0 ;		// Transaction ID of message sent
		/// <summary>
		/// The S2F29 encoder reads EC_COUNT IDs from ecid_list, and DshInitTEC_NAME_LIST reserves
		/// EC_COUNT entries. So EC_COUNT must not exceed ecid_list's length, and recv_req fills
		/// exactly three entries.
		/// </summary>
		private static int		EC_COUNT	= 3;
		/// <summary>
		/// Positions matter for S2F30: ID 1 is paired with EC_Mdln, ID 4 with EC_InitControlState
		/// and ID 5 with EC_InitCommState.
		/// </summary>
		private static uint[]	ecid_list	= new uint[] { 1, 4, 5 };

		private static int		MAX_R_VID	= 100;				// max. No of VID for S2F30
		private static uint[]	r_vid_list	= new uint[MAX_R_VID];

		/*
		EC_Mdln Constant string
		*/
		private static string  NAME_EC_Mdln = "EC_Mdln";
		private static string  MIN_EC_Mdln = "";
		private static string  MAX_EC_Mdln = "";
		private static string  DEF_EC_Mdln = "MODEL10";
		private static string  UNITS_EC_Mdln = "string";

		/*
		EC_InitCommState Constant integer
		*/
		private static string  NAME_EC_InitCommState = "EC_InitCommState";
		/// <summary>
		/// Sent in S2F30 as a U2 item with range 0 to 5 and nominal 0.
		/// </summary>
		private static int  MIN_EC_InitCommState = 0;
		private static int  MAX_EC_InitCommState = 5;
		private static int  DEF_EC_InitCommState = 0;
		private static string  UNITS_EC_InitCommState = "commst";

		/*
		EC_InitControlState Constant integer
		*/
		private static string  NAME_EC_InitControlState = "EC_InitControlState";
		/// <summary>
		/// Sent in S2F30 as a U1 item with range 0 to 3 and nominal 0.
		/// </summary>
		private static int  MIN_EC_InitControlState = 0;
		private static int  MAX_EC_InitControlState = 3;
		private static int  DEF_EC_InitControlState = 0;
		private static string  UNITS_EC_InitControlState = "ctrlst";

		private const  int	BUFF_SIZE=4096;

		/* //////////////////////////////////////////////////////////
		send_req()
		*/
		public static int send_req() {
			int		ei;
			int		buff_len	= 0;

			DSHMSG			smsg;
			smsg			= new DSHMSG();
			IntPtr	buffer	= Marshal.AllocCoTaskMem(BUFF_SIZE);	// buffer for encoding of S2F29

			comm_lib.set_dshmsg(ref smsg, 
				2, 29, 1, buffer, BUFF_SIZE);

			ei = API.DSH_EncodeS2F29(buffer, BUFF_SIZE, ecid_list, EC_COUNT, ref buff_len);

			if (ei == 0) {

				smsg.length		= buff_len;

				// send
				ei = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);

				formMain.OutLog("----- S2F29 sent ei = " + ei.ToString());

				if (ei == 0) {
					disp_vid_list("S2F29 sent", ecid_list, EC_COUNT);
				}
				else
					formMain.OutLog("      S2F29 send request error");
			}
			else {
				formMain.OutLog("    S2F29 Encode Error");
			}
			
			// Clear buffers 
			Marshal.FreeCoTaskMem(buffer);

			return ei;
		}

		/* //////////////////////////////////////////////////////////
		recv_req()
			S2F29->S2F30
		*/
		public static int recv_req(ref DSHMSG smsg, int trid) {
			int		ei;
			// Holds up to 256 IDs. The same capacity goes to the decoder, which sets count to the
			// number actually decoded.
			uint[]	vid_list	= new uint[256];
			int		count		= 0;
			int		buff_len	= 0;

			// IntPtr for nominal value
			IntPtr	num_ptr	= Marshal.AllocCoTaskMem(256);

			// buffer for encoding of S2F30
			IntPtr	buffer	= Marshal.AllocCoTaskMem(BUFF_SIZE);	

			ei = API.DSH_DecodeS2F29(smsg.buffer, smsg.length, vid_list, 256, ref count);
			if (ei == 0) {				// OK to decode
				// The S2F30 built below does not depend on which IDs were requested; it always
				// describes the same three constants.
				disp_vid_list("S2F29_rcvd", vid_list, count);

				////////////////////////////////////////////////
				DSHMSG rmsg;											// for response
				rmsg	= new DSHMSG();

				comm_lib.set_dshmsg(ref rmsg, 
					2, 30, 0, buffer, BUFF_SIZE);

				INFO.TEC_NAME_LIST	ecnl = new INFO.TEC_NAME_LIST();
				LIB.DshInitTEC_NAME_LIST(ref ecnl, EC_COUNT);		// for 3 ECs

				// An ASCII constant, so its min, max and nominal values are passed directly as
				// strings.
				LIB.DshPutTEC_NAME_LIST(ref ecnl,
					ecid_list[0], NAME_EC_Mdln,
					HSMS.ICODE_A, MIN_EC_Mdln, MAX_EC_Mdln, DEF_EC_Mdln, UNITS_EC_Mdln);

				// min, max and nominal each in its own slot of num_ptr (all three are read after the calls)
				LIB.DshPutTEC_NAME_LIST(ref ecnl,
					ecid_list[1], NAME_EC_InitControlState,
					HSMS.ICODE_U1, comm_lib.copy_int_to_ptr(num_ptr, MIN_EC_InitControlState), comm_lib.copy_int_to_ptr(IntPtr.Add(num_ptr, 4), MAX_EC_InitControlState), comm_lib.copy_int_to_ptr(IntPtr.Add(num_ptr, 8), DEF_EC_InitControlState), UNITS_EC_InitControlState);

				// Reuses the same three slots at offsets 0, 4 and 8, so after this call they hold
				// 0, 5 and 0, the InitCommState values.
				LIB.DshPutTEC_NAME_LIST(ref ecnl,
					ecid_list[2], NAME_EC_InitCommState,
					HSMS.ICODE_U2, comm_lib.copy_int_to_ptr(num_ptr, MIN_EC_InitCommState), comm_lib.copy_int_to_ptr(IntPtr.Add(num_ptr, 4), MAX_EC_InitCommState), comm_lib.copy_int_to_ptr(IntPtr.Add(num_ptr, 8), DEF_EC_InitCommState), UNITS_EC_InitCommState);

				// Encoding runs only after all three entries are in place. On success, the encoded
				// length becomes the reply's length.
				ei = API.DSH_EncodeS2F30(buffer, BUFF_SIZE, ref ecnl, ref buff_len);
				if (ei == 0) {
					rmsg.length	= buff_len;
					ei = HSMS.D_SendResponse(ref rmsg, trid);
					if (ei == 0) {
						disp_TEC_NAME_LIST("S2F30 sent", ref ecnl);
					}
					else {
						formMain.OutLog("      D_SendResponse() error ei = " + ei.ToString());
					}
				}
				else
					formMain.OutLog("      DSH_EncodeS2F30() error");

				// The name list is freed inside the decode-success branch, after encoding, sending
				// and logging have used it.
				LIB.DshFreeTEC_NAME_LIST(ref ecnl);
			}
			else {
				formMain.OutLog("----- S2F29 rcvd");
				formMain.OutLog("      DSH_DecodeS2F30() error");
			}

			// Clear buffers 
			Marshal.FreeCoTaskMem(buffer);
			Marshal.FreeCoTaskMem(num_ptr);

			return ei;
		}

		/* ///////////////////////////////////////
		send_s2f13_error_rsp()
		*/
		private static void send_s2f13_error_rsp(ref DSHMSG rmsg, int trid) {
			// Sends a reply with no item on a message and transaction ID the caller prepared, logs
			// the send status and returns nothing.
			HSMS.D_PutItem(ref rmsg, 0, System.IntPtr.Zero, 0);		// no item
			int ei = HSMS.D_SendResponse(ref rmsg, trid);
			formMain.OutLog("     sent L-0, ei = " + ei.ToString());
		}

		/* //////////////////////////////////////////////////////////
		recv_rsp()
		*/
		public static int recv_rsp(ref DSHMSG smsg, int trid) {

			INFO.TEC_NAME_LIST	vidlist = new INFO.TEC_NAME_LIST();
			// On success, each decoded constant entry is logged. On failure, only the status code
			// is logged.
			int ei = API.DSH_DecodeS2F30(smsg.buffer, smsg.length, ref vidlist);
			if (ei == 0) {
				disp_TEC_NAME_LIST("S2F30 rcvd", ref vidlist);
			}
			else
				formMain.OutLog("----- S2F30 rcvd ei = " + ei.ToString());

			return ei;
		}

		/*
		disp_vid_list()
		*/
		private static void disp_vid_list(string title, uint[] vid_list, int count) {
			int		i;

			formMain.OutLog("----- " + title + "-----");
			// Reads only the first count entries and numbers them from 1, so a count of 0 logs
			// just the title line.
			for (i=0; i < count; i++) {
				formMain.OutLog("      " + (i+1).ToString() + ". " + vid_list[i].ToString());
			}
		}

		/// <summary>
		/// name_list holds list.count pointers, each to a TEC_NAME. For each entry, the format
		/// symbol comes from DshGetItemSymbol, and min, max and nominal are formatted with that
		/// entry's format into one 256-byte scratch area. Each string is read out before the next
		/// call overwrites it. With a count of 0, only the count line is logged.
		/// </summary>
		private static void disp_TEC_NAME_LIST(string title, ref INFO.TEC_NAME_LIST list) {
			int		i;
			string	str1;
			INFO.TEC_NAME	name;

			formMain.OutLog("----- " + title + "-----");
			formMain.OutLog("     name count = " + list.count.ToString());
			if (list.count > 0) {
				IntPtr	str_ptr	= Marshal.AllocCoTaskMem(256);
				IntPtr[] plist	= new IntPtr[list.count];
				Marshal.Copy(list.name_list, plist, 0, list.count);
				for (i=0; i < list.count; i++) {
					name		= (INFO.TEC_NAME)Marshal.PtrToStructure(plist[i], typeof(INFO.TEC_NAME));

					formMain.OutLog("      " + (i+1).ToString() + " name   = " + Marshal.PtrToStringAnsi(name.name));
					str1	= LIB.DshGetItemSymbol(name.format);
					formMain.OutLog("         format  = " + str1);

					LIB.dsh_edit_vdval(str_ptr, name.format, name.ecmin, 0);
					str1	= Marshal.PtrToStringAnsi(str_ptr);
					formMain.OutLog("         min     = " + str1);

					LIB.dsh_edit_vdval(str_ptr, name.format, name.ecmax, 0);
					str1	= Marshal.PtrToStringAnsi(str_ptr);
					formMain.OutLog("         max     = " + str1);

					LIB.dsh_edit_vdval(str_ptr, name.format, name.ecdef, 0);
					str1	= Marshal.PtrToStringAnsi(str_ptr);
					formMain.OutLog("         nominal = " + str1);

					str1	= Marshal.PtrToStringAnsi(name.units);
					formMain.OutLog("         units   = " + str1);

				}
				Marshal.FreeCoTaskMem(str_ptr);
			}
		}
	}
}
