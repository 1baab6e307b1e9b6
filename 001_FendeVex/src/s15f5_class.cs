/*
 * Sends and answers stream 15 function 5 messages, which name an existing spec and a new name, and
 * reads the function 6 reply. That reply holds an acknowledge code and an error list. send_req
 * fills a TRCP_RENAME_INFO from RMNSSPEC and RMNEWNS, then encodes, sends and logs it. recv_req
 * decodes the two names into 128-byte unmanaged buffers, logs them, and replies under the caller's
 * transaction id. The reply is a TRCP_ERR_INFO holding RMACK or RMNAK plus two fixed error
 * entries. recv_rsp decodes such a reply and prints it through disp_TRCP_ERR.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
	class s15f5_class
	{
		private const int BUFF_SIZE = 4096;

		//--------------------------
		//   S15F5
		//--------------------------
		private static int trid_send = 0;

		private static string RMNSSPEC = "RCP100";
		private static string RMNEWNS  = "RCP100A";

		// define literals
		private static int RMACK        = 0;
		private static int RMNAK        = 1;
		private static int ERR1_CODE    = 3;
		private static string ERR1_TEXT = "ERROR-100";
		private static int ERR2_CODE    = 3;
		private static string ERR2_TEXT = "ERROR-200";

		//-------------------------------------------------
		//   S15F5 send request
		//-------------------------------------------------
		public static int send_req()
		{
			int ei;
			int body_length = 0;

			DSHMSG smsg = new DSHMSG();
			IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
			comm_lib.set_dshmsg(ref smsg, 15, 5, 1, buff, BUFF_SIZE);

			INFO.TRCP_RENAME_INFO info = new INFO.TRCP_RENAME_INFO();
			// Init takes the spec and the new name directly, so this message needs no Put calls.
			LIB.DshInitTRCP_RENAME_INFO(ref info, RMNSSPEC, RMNEWNS);

			ei = API.DSH_EncodeS15F5(buff, BUFF_SIZE, ref info, ref body_length);
			if (ei == LIB.SUCCESS) {
				smsg.length = body_length;
				ei = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
				if (ei == LIB.SUCCESS) {
					// The log shows the two constants, not values read back from info.
					disp_S15F5("S15F5 sent", RMNSSPEC, RMNEWNS);
				}
				else {
					formMain.OutLog("      S15F5 send request error"); 
				}
			}
			else {
				formMain.OutLog("    S15F5 Send - Encode Error");
			}

			Marshal.FreeCoTaskMem(buff);

			return ei;
		}

		//-------------------------------------------------
		//	S15F5 recv request
		//-------------------------------------------------
		public static int recv_req(ref DSHMSG smsg, int trid)
		{
			int ei;
			// Both names are decoded into these 128-byte buffers and read back as ANSI strings.
			// The buffers are freed at the end of the method, after the reply has been sent.
			IntPtr rmnsspec = Marshal.AllocCoTaskMem(128);
			IntPtr rmnewspr = Marshal.AllocCoTaskMem(128);

			// S15F5 rcv
			ei = API.DSH_DecodeS15F5Ext(smsg.buffer, smsg.length, rmnsspec, rmnewspr);
			int rm_ack;
			if (ei == LIB.SUCCESS) {
				disp_S15F5("S15F5 rcvd",
					Marshal.PtrToStringAnsi(rmnsspec), Marshal.PtrToStringAnsi(rmnewspr));
				rm_ack = RMACK;
			}
			else {
				formMain.OutLog("----- S15F5 rcvd");
				formMain.OutLog("      DSH_DecodeS15F5() error");
				// On a decode failure the reply is still sent, carrying RMNAK (1).
				rm_ack = RMNAK;
			}

			// S15F6 send
			INFO.TRCP_ERR_INFO info = new INFO.TRCP_ERR_INFO();
			DSHMSG rmsg = new DSHMSG();
			IntPtr body = Marshal.AllocCoTaskMem(BUFF_SIZE);
			int body_length = 0;
			comm_lib.set_dshmsg(ref rmsg, 15, 6, 0, body, BUFF_SIZE);

			// The count 2 matches the two DshPutTRCP_ERR_INFO calls. Both entries use code 3 and
			// are added whatever rm_ack is.
			LIB.DshInitTRCP_ERR_INFO(ref info, rm_ack, 2);
			LIB.DshPutTRCP_ERR_INFO(ref info, ERR1_CODE, ERR1_TEXT);
			LIB.DshPutTRCP_ERR_INFO(ref info, ERR2_CODE, ERR2_TEXT);

			API.DSH_EncodeS15F6(body, BUFF_SIZE, ref info, ref body_length);
			rmsg.length = body_length;

			// ei now holds the send result in place of the decode result. The caller's trid pairs
			// this reply with the request.
			ei = HSMS.D_SendResponse(ref rmsg, trid);
			// This is logged before DshFreeTRCP_ERR_INFO, because the display reads the error list
			// through its pointers.
			disp_TRCP_ERR("S15F6 sent", ref info);

			Marshal.FreeCoTaskMem(body);
			LIB.DshFreeTRCP_ERR_INFO(ref info);

			Marshal.FreeCoTaskMem(rmnsspec);
			Marshal.FreeCoTaskMem(rmnewspr);
			return ei;
		}

		//-------------------------------------------------
		//	S15F6 recv response
		//-------------------------------------------------
		public static int recv_rsp(ref DSHMSG smsg, int trid)
		{
			int ei;

			INFO.TRCP_ERR_INFO info = new INFO.TRCP_ERR_INFO();

			// On failure only a title and the decoder name are logged, and the error code is
			// returned to the caller.
			ei = API.DSH_DecodeS15F6(smsg.buffer, smsg.length, ref info);
			if (ei == LIB.SUCCESS) {
				disp_TRCP_ERR("S15F6 rcvd", ref info);
			}
			else {
				formMain.OutLog("----- S15F6 rcvd");
				formMain.OutLog("      DSH_DecodeS15F6()");
			}

			return ei;
		}

		//============================
		//	display
		//============================
		private static void disp_S15F5(
			string title, string rmnsspec, string rmnsrmnewns)
		{
            // Both the sent and the received paths use this, so they log the same layout.
            formMain.OutLog("----- " + title);
            formMain.OutLog("    rmnsspec     = " + rmnsspec);
            formMain.OutLog("    rmnsrmnewns  = " + rmnsrmnewns);
		}

		private static void disp_TRCP_ERR(string title, ref INFO.TRCP_ERR_INFO erinfo)
		{
            formMain.OutLog("----- " + title);
            formMain.OutLog("    rmack     = " + erinfo.rmack.ToString());
            formMain.OutLog("    err_count = " + erinfo.err_count.ToString());
            if (erinfo.err_count > 0) {
				IntPtr[] t1 = new IntPtr[erinfo.err_count];

				// err_count pointers are copied out of err_list, and each one is then marshalled
				// into a TERR_INFO.
				Marshal.Copy(erinfo.err_list, t1, 0, erinfo.err_count);
				INFO.TERR_INFO p1 = new INFO.TERR_INFO();

				for (int i = 0; i < erinfo.err_count; i++) {
					p1 = (INFO.TERR_INFO)Marshal.PtrToStructure(t1[i], typeof(INFO.TERR_INFO));
					formMain.OutLog("      " + (i + 1).ToString() + ". errcode  = " + p1.errcode.ToString());
					formMain.OutLog("         errtext  = " + Marshal.PtrToStringAnsi(p1.errtext));
				}
			}
		}

	}
}
