/*
 * Sends and answers S7F27/S7F28 messages and logs them. The S7F27 carries a PPID with a list of
 * entries, each an ackc7a code, a sequence number and an errw7 text. send_req builds a
 * TPP_PVS_LIST with two fixed entries, then encodes, sends and frees it. recv_req decodes an
 * S7F27, logs it and replies with an S7F28 that carries no data, whether or not the decode worked.
 * recv_rsp decodes an S7F28 and logs only on success.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;



namespace FendeVex
{
	class s7f27_class
	{
		private const int	BUFF_SIZE			= 4096;
		
		//// For TX-S7F27
		private static int		trid_send	= 0;
		private static string	PPID		= "PPID100";

		//// For TX-S7F27 
		private static int		ACKC7A_1	= 1;
		/// <summary>
		/// The two entries are put in order, so they log as 1. ackc7a 1, seq num 101, ERRW7_1, then
		/// 2. ackc7a 2, seq num 202, ERRW7_2.
		/// </summary>
		private static int		SEQNUM_1	= 101;
		private static string	ERRW7_1		= "ERRW7_1";

		private static int		ACKC7A_2	= 2;
		private static int		SEQNUM_2	= 202;
		private static string	ERRW7_2		= "ERRW7_2";


		public static int send_req()
		{
			int						ret;
			int						size = 0;
			DSHMSG					tmp_msg = new DSHMSG();
			IntPtr					data_buf = Marshal.AllocCoTaskMem(BUFF_SIZE);
			INFO.TPP_PVS_LIST		list = new INFO.TPP_PVS_LIST();
			

			//// set msg structure
			comm_lib.set_dshmsg(ref tmp_msg, 7, 27, 1, data_buf, BUFF_SIZE);


			//// init TPP_PVS_LIST
			LIB.DshInitTPP_PVS_LIST(ref list, PPID, 2);


			//// put TPP_PVS_INFO
			LIB.DshPutTPP_PVS_LIST(ref list, ACKC7A_1, SEQNUM_1, ERRW7_1);
			// The list was initialised for 2 entries, so adding an entry means raising that count
			// too.
			LIB.DshPutTPP_PVS_LIST(ref list, ACKC7A_2, SEQNUM_2, ERRW7_2);


			//// encode s7f27
			ret = API.DSH_EncodeS7F27(data_buf, BUFF_SIZE, ref list, ref size);
			// Whatever this branch does, the list is freed after the send attempt and display, and
			// the buffer is freed after it.
			if (ret == 0)
			{
				//// set message length
				tmp_msg.length = size;
				
				//// send the request
				ret = HSMS.D_SendRequest(comm_lib.dvno, ref tmp_msg, ref trid_send);
				if (ret == 0)
				{
					//// Display Send List
					disp_TPP_PVS_LIST("S7F27 sent", ref list);
				}
				else
				{
					formMain.OutLog("      S7F27 send request error");
				}
			}
			else
			{
				formMain.OutLog("    S7F27 Send - Encode Error");
			}


			//// free TPP_PVS_LIST
			LIB.DshFreeTPP_PVS_LIST(ref list);

			//// free send message
			Marshal.FreeCoTaskMem(data_buf);

			return ret;
		}




		public static int recv_req(ref DSHMSG smsg, int trid)
		{
			//// S7F27 request recevied
			////      1. Parse S7F27

			int						ret;
			int						size = 0;
			INFO.TPP_PVS_LIST		list = new INFO.TPP_PVS_LIST();


			ret = API.DSH_DecodeS7F27(smsg.buffer, smsg.length, ref list);
			if (ret == 0)
			{
				////  Display S7F27 Data
				disp_TPP_PVS_LIST("S7F27 rcvd", ref list);

				// Freed only on a successful decode, after it has been displayed.
				LIB.DshFreeTPP_PVS_LIST(ref list);
			}
			else
			{
				formMain.OutLog("----- S7F27 rcvd");
				formMain.OutLog("      DSH_DecodeS7F27() error");
			}



			////////////////////////////////
			////  Send Response
			DSHMSG			rmsg = new DSHMSG();
			IntPtr			rbuff = Marshal.AllocCoTaskMem(BUFF_SIZE);

			comm_lib.set_dshmsg(ref rmsg, 7, 28, 0, rbuff, BUFF_SIZE); 

			// S7F28 is encoded with no data. Its encode result is not used, and ret becomes the
			// D_SendResponse result.
			API.DSH_EncodeS7F28(rbuff, BUFF_SIZE, ref size);
			rmsg.length = size;
			ret = HSMS.D_SendResponse(ref rmsg, trid);

			formMain.OutLog("----- S7F28 sent");

			Marshal.FreeCoTaskMem(rbuff);

			return ret;
		}


		public static int recv_rsp(ref DSHMSG smsg, int trid)
		{
			//// S7F28 recevied
			//	 1. Parse S7F28, Do nothing

			int						ret;

			ret = API.DSH_DecodeS7F28(smsg.buffer, smsg.length);
			if (ret == 0)
			{
				formMain.OutLog("----- S7F28 rcvd");
			}

			return ret;
		}


		/// <summary>
		/// Copies err_count pointers from err_list and marshals each one to TPP_PVS_INFO before
		/// printing its three fields.
		/// </summary>
		private static void disp_TPP_PVS_LIST(string title, ref INFO.TPP_PVS_LIST  list)
		{
			formMain.OutLog("----- " + title);
			formMain.OutLog("      ppid      = " + Marshal.PtrToStringAnsi(list.ppid));
			formMain.OutLog("      err_count = " + list.err_count.ToString());

			if (list.err_count > 0)
			{
				IntPtr[]				eptr = new IntPtr[list.err_count];
				INFO.TPP_PVS_INFO		pvs_info = new INFO.TPP_PVS_INFO();
				IntPtr					sptr = Marshal.AllocCoTaskMem(256);

				Marshal.Copy(list.err_list, eptr, 0, list.err_count);
				for (int i=0; i<list.err_count; i++)
				{
					pvs_info = (INFO.TPP_PVS_INFO)(Marshal.PtrToStructure(eptr[i], typeof(INFO.TPP_PVS_INFO)));
					formMain.OutLog("        " + (i + 1).ToString() + ". ackc7a   = " + pvs_info.ackc7a.ToString());
					formMain.OutLog("           seq num  = " + pvs_info.seqnum.ToString());
					formMain.OutLog("           errw7    = " + Marshal.PtrToStringAnsi(pvs_info.errw7));
				}
				Marshal.FreeCoTaskMem(sptr);
			}
		}
	}
}
