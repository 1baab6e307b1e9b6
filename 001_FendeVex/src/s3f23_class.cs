/*
 * Sends an S3F23 request and answers an incoming one with an S3F24 acknowledge, logging both
 * directions. send_req builds a fixed request, action "ReserveAtPort" on group "Group-1" with one
 * ASCII parameter PARA1=PVAL100, then encodes and sends it. recv_req decodes and logs the incoming
 * request. It always replies, with caack 0 if decoding succeeded or 1 if it failed. Both replies
 * carry the same single error entry, code 3 with text "ERROR-100". recv_rsp decodes an S3F24 and
 * logs it. The display helpers read strings and values out of unmanaged pointer arrays.
 */
using System;
using System.Runtime.InteropServices;


namespace FendeVex
{
	class s3f23_class
	{
		private const int BUFF_SIZE = 4096;

		// Tag Names in the Send Message
		private static int trid_send = 0;

		private static string ACTION = "ReserveAtPort";
		private static string PGROUP = "Group-1";
		/// <summary>
		/// PARA_COUNT sizes the parameter list, and exactly one DshPutTPORTG_INFO call follows, so
		/// the two must stay equal.
		/// </summary>
		private static int PARA_COUNT = 1;
		private static string PARA_NAME = "PARA1";
		private static string PARA_VAL = "PVAL100";

		// Error Codes for Acknowledge
		private static int CAACK = 0;
		/// <summary>
		/// The caack sent is chosen by the decode result. ERR_CODE and ERR_TEXT are added to every
		/// reply, including those with caack 0.
		/// </summary>
		private static int CANAK = 1;
		private static int ERR_CODE = 3;
		private static string ERR_TEXT = "ERROR-100";

		// function for primary message (S3F23)
		public static int send_req()
		{
			int ei = 0;
			int msg_size = 0;
			INFO.TPORTG_INFO portg_info = new  INFO.TPORTG_INFO();
			DSHMSG req_msg = new  DSHMSG();

			IntPtr buf = Marshal.AllocCoTaskMem(BUFF_SIZE);

			comm_lib.set_dshmsg(ref req_msg, comm_lib.STREAM_S3, comm_lib.FUNCTION_F23,
								comm_lib.SECONDARY_MSG, buf, BUFF_SIZE);

			// The record is created with the action name, the group name and room for PARA_COUNT
			// parameters.
			LIB.DshInitTPORTG_INFO(ref portg_info, ACTION, PGROUP, PARA_COUNT);

			// The parameter value is stored as ASCII, with its length taken from
			// DshGetStrByteSize.
			LIB.DshPutTPORTG_INFO(ref portg_info, PARA_NAME, HSMS.ICODE_A,
								  LIB.DshGetStrByteSize(PARA_VAL), PARA_VAL);

			// On success, msg_size receives the encoded length, which replaces the buffer capacity
			// as the message length.
			ei = API.DSH_EncodeS3F23(buf, BUFF_SIZE, ref portg_info, ref msg_size);
			if(ei == 0) {
				req_msg.length = msg_size;

				ei = HSMS.D_SendRequest(comm_lib.dvno,ref req_msg, ref trid_send);
				if(ei == 0) {
					disp_S3F23("S3F23 sent", ref portg_info);
				} else {
					formMain.OutLog("      S3F23 send request error");
				}
			} else formMain.OutLog("    S3F23 Send - Encode Error");

			Marshal.FreeCoTaskMem(buf);
			// The record is freed after encoding, on both the success and the failure path.
			LIB.DshFreeTPORTG_INFO(ref portg_info);

			return ei;
		}

		// function for receiving primary message (S3F23)
		public static int recv_req(ref DSHMSG smsg, int trid)
		{
			int ei = 0;
			int msg_size = 0;
			int caack = 0;
			INFO.TPORTG_INFO portg_info = new  INFO.TPORTG_INFO();

			// Only a successful decode yields a record that needs freeing, and only then is caack
			// 0.
			ei = API.DSH_DecodeS3F23(smsg.buffer, smsg.length, ref portg_info);
			if(ei == 0) {
				disp_S3F23("S3F23 rcvd", ref portg_info);
				LIB.DshFreeTPORTG_INFO(ref portg_info);

				caack = CAACK;
			} else {
				formMain.OutLog("----- S3F23 rcvd");
				formMain.OutLog("      DSH_DecodeS3F23() error");

				caack = CANAK;
			}

			INFO.TCACT_ERR_INFO portg_err = new INFO.TCACT_ERR_INFO();
			DSHMSG rsp_msg = new DSHMSG();

			IntPtr buf = Marshal.AllocCoTaskMem(BUFF_SIZE);
			comm_lib.set_dshmsg(ref rsp_msg, comm_lib.STREAM_S3, comm_lib.FUNCTION_F24,
						   comm_lib.PRIMARY_MSG, buf, BUFF_SIZE);
			// The acknowledge is created with the chosen caack and room for one error entry, which
			// the next call fills.
			LIB.DshInitTCACT_ERR_INFO(ref portg_err, caack, 1);
			LIB.DshPutTCACT_ERR_INFO(ref portg_err, 0, ERR_CODE, ERR_TEXT);

			// The encoder's return code is not stored, so the ei this method returns comes from
			// D_SendResponse.
			API.DSH_EncodeS3F24(buf, BUFF_SIZE, ref portg_err, ref msg_size);

			rsp_msg.length = msg_size;

			ei = HSMS.D_SendResponse(ref rsp_msg, trid);

			disp_TPORTG_ERR("S3F24 sent", ref portg_err);

			Marshal.FreeCoTaskMem(buf);
			LIB.DshFreeTCACT_ERR_INFO(ref portg_err);

			return ei;
		}
		// function for receiving response message (S3F24)
		public static int recv_rsp(ref DSHMSG smsg, int trid)
		{
			int ei = 0;
			INFO.TCACT_ERR_INFO portg_err = new INFO.TCACT_ERR_INFO();

			// The decoded acknowledge is freed only when decoding succeeded.
			ei = API.DSH_DecodeS3F24(smsg.buffer, smsg.length, ref portg_err);
			if(ei == 0) {
				disp_TPORTG_ERR("S3F24 rcvd", ref portg_err);
				LIB.DshFreeTCACT_ERR_INFO(ref portg_err);
			} else {
				formMain.OutLog("----- S3F24 rcvd");
				formMain.OutLog("      DSH_DecodeS3F23()");
			}

			return ei;
		}
		// function for displaying port group information
		private static void disp_S3F23(string title, ref INFO.TPORTG_INFO info)
		{
			int i = 0;
			IntPtr work_buf = Marshal.AllocCoTaskMem(256);
			INFO.TPORTG_PARA para = new INFO.TPORTG_PARA();

			formMain.OutLog("----- " + title);
			formMain.OutLog("    action     = " + Marshal.PtrToStringAnsi(info.portgrpaction));
			formMain.OutLog("    group      = " + Marshal.PtrToStringAnsi(info.portgrpname));
			formMain.OutLog("    para count = " + info.pn_count);
			if(info.pn_count > 0) {
				// pn_list holds pn_count pointers to TPORTG_PARA structures. Each value is
				// formatted from its format code into the 256-byte work_buf, so the request above
				// logs PARA1 with PVAL100.
				IntPtr[] para_list_ptr = new IntPtr[info.pn_count];
				Marshal.Copy(info.pn_list, para_list_ptr, 0, info.pn_count);

				for(i = 0; i < info.pn_count; i++) {
					para = (INFO.TPORTG_PARA)Marshal.PtrToStructure(para_list_ptr[i], typeof(INFO.TPORTG_PARA));

					formMain.OutLog("      " + (i + 1) + ". paraname = " + Marshal.PtrToStringAnsi(para.paramname));
					LIB.dsh_edit_vdval(work_buf, para.pval_fmt, para.paramval, comm_lib.NO_LIMIT);
					formMain.OutLog("         paraval  = " + Marshal.PtrToStringAnsi(work_buf));
				}
			}
			Marshal.FreeCoTaskMem(work_buf);
		}
		// function for displaying error information
		private static void disp_TPORTG_ERR(string title, ref INFO.TCACT_ERR_INFO erinfo)
		{
			formMain.OutLog("----- " + title);
			formMain.OutLog("    caack     = " + erinfo.caack);
			formMain.OutLog("    err_count = " + erinfo.err_count);
			if(erinfo.err_count > 0) {
				int i = 0;
				// err_list holds err_count pointers to TERR_INFO structures. For the reply built
				// above, this logs one entry with errcode 3 and ERROR-100.
				IntPtr[] err_list_ptr = new IntPtr[erinfo.err_count];
				Marshal.Copy(erinfo.err_list, err_list_ptr, 0, erinfo.err_count);

				INFO.TERR_INFO errinfo = new INFO.TERR_INFO();
				for(i = 0; i < erinfo.err_count; i++) {
					errinfo = (INFO.TERR_INFO)Marshal.PtrToStructure(err_list_ptr[i], typeof(INFO.TERR_INFO));

					formMain.OutLog("      " + (i + 1) + ". errcode  = " + errinfo.errcode);
					formMain.OutLog("         errtext  = " + Marshal.PtrToStringAnsi(errinfo.errtext));
				}
			}
		}
	}
}
