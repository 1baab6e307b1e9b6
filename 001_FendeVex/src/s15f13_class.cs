/*
 * Sends and answers stream 15 function 13 messages, which carry a recipe spec, a recipe body, an
 * update flag and a list of named parameters. It also handles the function 14 reply, which holds
 * an acknowledge code and an error list. send_req fills a TRCP_INFO through the LIB Init and Put
 * calls, encodes it and sends it. recv_req decodes one into a TRCP_INFO, logs it and frees it,
 * then builds a TRCP_ERR_INFO with the ack and two fixed error entries and sends it as the reply.
 * recv_rsp decodes and logs such a reply. Each TRCP structure is freed by the method that created
 * it. The display helpers walk the unmanaged pointer arrays inside these structures.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
	class s15f13_class
	{
		private const int BUFF_SIZE = 4096;

		//--------------------------
		//   S15F13
		//--------------------------
		private static int trid_send = 0;

		private static string RCPSPEC = "RCP100";
		private static int RCPUPDT     = 0;
		private static string RCPBODY  = "RCPBODY100020003000";

		private static string PARA_ATTR_1 = "RCPPARA_1";
		private static string PARA_DATA_1 = "PARAVAL-10000";

		private static string PARA_ATTR_2 = "RCPPARA_2";
		private static string PARA_DATA_2 = "PARAVAL-20000";

		// define literals
		private static int RMACK        = 0;
		private static int RMNAK        = 1;
		private static int ERR1_CODE    = 3;
		private static string ERR1_TEXT = "ERROR-100";
		private static int ERR2_CODE    = 3;
		private static string ERR2_TEXT = "ERROR-200";

		//-------------------------------------------------
		//   S15F13 send request
		//-------------------------------------------------
		public static int send_req()
		{
			int ei;
			int body_length = 0;

			DSHMSG smsg = new DSHMSG();
			IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
			comm_lib.set_dshmsg(ref smsg, 15, 13, 1, buff, BUFF_SIZE);

			INFO.TRCP_INFO info = new INFO.TRCP_INFO();

			// The last argument, 2, matches the two DshPutTRCP_PARA calls below. Each parameter is
			// added as ICODE_A, with its length taken from DshStrLen.
			LIB.DshInitTRCP_INFO(ref info, RCPSPEC, RCPBODY, 2);
			LIB.DshPutTRCP_PARA(ref info, PARA_ATTR_1, HSMS.ICODE_A,
				LIB.DshStrLen(PARA_DATA_1), PARA_DATA_1);
			LIB.DshPutTRCP_PARA(ref info, PARA_ATTR_2, HSMS.ICODE_A,
				LIB.DshStrLen(PARA_DATA_2), PARA_DATA_2);

			// RCPUPDT (0) is passed separately from info and is encoded together with it.
			ei = API.DSH_EncodeS15F13(buff, BUFF_SIZE, ref info, RCPUPDT, ref body_length);
			if (ei == LIB.SUCCESS) {
				smsg.length = body_length;

				ei = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
				if (ei == LIB.SUCCESS) {
					// disp_S15F13 reads info, so it has to run before DshFreeTRCP_INFO below.
					disp_S15F13("S15F13 sent", ref info, RCPUPDT);
				}
				else {
					formMain.OutLog("      S15F13 send request error"); 
				}
			}
			else {
				formMain.OutLog("    S15F13 Send - Encode Error");
			}

			Marshal.FreeCoTaskMem(buff);
			// info is freed on every path, including encode and send failures.
			LIB.DshFreeTRCP_INFO(ref info);

			return ei;
		}

		//-------------------------------------------------
		//	S15F13 recv request
		//-------------------------------------------------
		public static int recv_req(ref DSHMSG smsg, int trid)
		{
			int ei;
			INFO.TRCP_INFO info = new INFO.TRCP_INFO();
			int recp_updt = 0;

			// S15F13 rcv
			ei = API.DSH_DecodeS15F13(smsg.buffer, smsg.length, ref info, ref recp_updt);
			int rm_ack;
			if (ei == LIB.SUCCESS) {
				disp_S15F13("S15F13 rcvd", ref info, recp_updt);
				rm_ack = RMACK;
			}
			else {
				formMain.OutLog("----- S15F13 rcvd");
				formMain.OutLog("      DSH_DecodeS15F13() error");
				rm_ack = RMNAK;
			}
			// The decoded recipe is freed here, once it has been logged, because the reply below
			// does not use it.
			LIB.DshFreeTRCP_INFO(ref info);

			// S15F14 send
			INFO.TRCP_ERR_INFO info_err = new INFO.TRCP_ERR_INFO();
			DSHMSG rmsg = new DSHMSG();
			IntPtr body = Marshal.AllocCoTaskMem(BUFF_SIZE);
			int body_length = 0;
			comm_lib.set_dshmsg(ref rmsg, 15, 14, 0, body, BUFF_SIZE);

			// rm_ack is RMACK (0) after a good decode and RMNAK (1) otherwise. The two code-3
			// error entries are added in either case, and the 2 matches those two Put calls.
			LIB.DshInitTRCP_ERR_INFO(ref info_err, rm_ack, 2);
			LIB.DshPutTRCP_ERR_INFO(ref info_err, ERR1_CODE, ERR1_TEXT);
			LIB.DshPutTRCP_ERR_INFO(ref info_err, ERR2_CODE, ERR2_TEXT);
			API.DSH_EncodeS15F14(body, BUFF_SIZE, ref info_err, ref body_length);
			rmsg.length = body_length;

			// ei is replaced by the send result, so a decode failure shows only as RMNAK inside
			// the reply.
			ei = HSMS.D_SendResponse(ref rmsg, trid);
			// This is logged before DshFreeTRCP_ERR_INFO, because disp_TRCP_ERR follows the
			// pointers in err_list.
			disp_TRCP_ERR("S15F14 sent", ref info_err);

			Marshal.FreeCoTaskMem(body);
			LIB.DshFreeTRCP_ERR_INFO(ref info_err);

			return ei;
		}

		//-------------------------------------------------
		//	S15F14 recv response
		//-------------------------------------------------
		public static int recv_rsp(ref DSHMSG smsg, int trid)
		{
			int ei;

			INFO.TRCP_ERR_INFO info = new INFO.TRCP_ERR_INFO();

			ei = API.DSH_DecodeS15F14(smsg.buffer, smsg.length, ref info);
			if (ei == LIB.SUCCESS) {
				disp_TRCP_ERR("S15F14 rcvd", ref info);
			}
			else {
				formMain.OutLog("----- S15F14 rcvd");
				formMain.OutLog("      DSH_DecodeS15F14()");
			}
			// info is freed whether or not the decode succeeded.
			LIB.DshFreeTRCP_ERR_INFO(ref info);

			return ei;
		}

		//============================
		//	display
		//============================
		private static void disp_S15F13(
			string title, ref INFO.TRCP_INFO info, int rcpupdt)
		{
			IntPtr buff = Marshal.AllocCoTaskMem(256);

            formMain.OutLog("----- " + title);
            formMain.OutLog("     rcpupdt      = " + rcpupdt.ToString());
            formMain.OutLog("     rcpspec      = " + Marshal.PtrToStringAnsi(info.rcpspec));
			formMain.OutLog("     rcpbody      = " + Marshal.PtrToStringAnsi(info.rcpbody));
			formMain.OutLog("    attr count    = " + info.para_count.ToString());

			// para_list is read as an unmanaged array of para_count pointers, each pointing to a
			// TRCP_PARA. With a count of zero, nothing is copied or printed.
			if (info.para_count > 0) {
				IntPtr[] t1 = new IntPtr[info.para_count];

				Marshal.Copy(info.para_list, t1, 0, info.para_count);
				INFO.TRCP_PARA p1 = new INFO.TRCP_PARA();

				for (int i = 0; i < info.para_count; i++) {
					p1 = (INFO.TRCP_PARA)Marshal.PtrToStructure(t1[i], typeof(INFO.TRCP_PARA));
                    // i + 1 gives 1-based numbering, so the first parameter is logged as "1.".
                    formMain.OutLog("        " + (i + 1).ToString() + ". attr_id  = " + Marshal.PtrToStringAnsi(p1.rcpparnm));
					// dsh_edit_vdval is given par_fmt and rcpparval and writes into the 256-byte
					// buff. The same buffer is reused for every parameter and read back as ANSI
					// text.
					LIB.dsh_edit_vdval(buff, p1.par_fmt, p1.rcpparval, 0);
					formMain.OutLog("           attr_val = " + Marshal.PtrToStringAnsi(buff));
				}
			}

			Marshal.FreeCoTaskMem(buff);
		}

		private static void disp_TRCP_ERR(string title, ref INFO.TRCP_ERR_INFO erinfo)
		{
            formMain.OutLog("----- " + title);
            formMain.OutLog("    rmack     = " + erinfo.rmack.ToString());
            formMain.OutLog("    err_count = " + erinfo.err_count.ToString());
            if (erinfo.err_count > 0) {
				IntPtr[] t1 = new IntPtr[erinfo.err_count];

				// err_list is read the same way as para_list: err_count pointers, each pointing to
				// a TERR_INFO.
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
