/*
 * Sends an S2F43 request and answers an incoming one with an S2F44 reply, both built from one
 * fixed pair: stream S5 with function F1 and stream S6 with function F11. send_req builds a
 * two-entry stream list, encodes it, sends it and logs it, then frees the list. recv_req decodes
 * and logs the incoming request, then sends the same fixed S2F44 reply whether or not decoding
 * succeeded. In that reply RSACK is 0, S5 has strack 1, S6 has strack 2, and each function carries
 * error value 1. recv_rsp decodes an S2F44 and logs it. The two display helpers walk the unmanaged
 * pointer arrays inside these structures.
 */
using System;
using System.Runtime.InteropServices;


namespace FendeVex
{
	class s2f43_class
	{
		private const int BUFF_SIZE = 4096;
		private static int trid_send = 0;

		/// <summary>
		/// RSACK is the overall acknowledge in the S2F44 reply. S_ACK5 and S_ACK6 are the
		/// per-stream strack values for S5 and S6.
		/// </summary>
		private static int RSACK = 0;
		private static int S_ACK5 = 1;
		private static int S_ACK6 = 2;
		/// <summary>
		/// The fixed stream and function numbers, paired as S5 with F1 and S6 with F11 in both the
		/// request and the reply.
		/// </summary>
		private const int S5 = 5;
		private const int F1 = 1;
		private const int S6 = 6;
		private const int F11 = 11;

		// function for primary message (S2F43)
		public static int send_req()
		{
			int ei = 0;
			int msg_size = 0;
			INFO.TSPOOL_INFO rstrm_info = new INFO.TSPOOL_INFO();
			INFO.TSTRE_INFO strm_info = new INFO.TSTRE_INFO();
			DSHMSG req_msg = new DSHMSG();

			IntPtr buf = Marshal.AllocCoTaskMem(BUFF_SIZE);

			comm_lib.set_dshmsg(ref req_msg, comm_lib.STREAM_S2, comm_lib.FUNCTION_F43,
								comm_lib.SECONDARY_MSG, buf, BUFF_SIZE); // Stream, Function Number, Wait Bit

			// The list is sized for 2 streams, matching the two DshPutTSPOOL_INFO calls below.
			LIB.DshInitTSPOOL_INFO(ref rstrm_info, 2);

			// Each stream follows the same order: init with a function count of 1, put the
			// function, add the stream to the list, then free strm_info so the same local can be
			// reused for the next stream.
			LIB.DshInitTSTRE_INFO(ref strm_info, S5, 1);
			LIB.DshPutTSTRE_INFO(ref strm_info, F1);
			LIB.DshPutTSPOOL_INFO(ref rstrm_info, ref strm_info);
			LIB.DshFreeTSTRE_INFO(ref strm_info);

			LIB.DshInitTSTRE_INFO(ref strm_info, S6, 1);
			LIB.DshPutTSTRE_INFO(ref strm_info, F11);
			LIB.DshPutTSPOOL_INFO(ref rstrm_info, ref strm_info);
			LIB.DshFreeTSTRE_INFO(ref strm_info);

			// On success, msg_size receives the encoded length, which then replaces the buffer
			// capacity as the message length.
			ei = API.DSH_EncodeS2F43(buf, BUFF_SIZE, ref rstrm_info, ref msg_size);

			if(ei == 0) {
				req_msg.length = msg_size;

				ei = HSMS.D_SendRequest(comm_lib.dvno, ref req_msg, ref trid_send);
				if(ei == 0) {
					disp_S2F43("S2F43 sent", ref rstrm_info);
				} else {
					formMain.OutLog("      S2F43 send request error");
				}
			} else formMain.OutLog("    S2F43 Send - Encode Error");

			Marshal.FreeCoTaskMem(buf);
			// The stream list is freed after encoding, on both the success and the failure path.
			LIB.DshFreeTSPOOL_INFO(ref rstrm_info);

			return ei;
		}

		// function for receiving primary message (S2F43)
		public static int recv_req(ref DSHMSG smsg, int trid)
		{
			int ei = 0;
			int msg_size = 0;
			INFO.TSPOOL_INFO rstrm_info = new INFO.TSPOOL_INFO();

			// Only a successful decode produces a list that needs freeing. The reply below is
			// built and sent in either case.
			ei = API.DSH_DecodeS2F43(smsg.buffer, smsg.length, ref rstrm_info);
			if(ei == 0) {
				disp_S2F43("S2F43 rcvd", ref rstrm_info);
				LIB.DshFreeTSPOOL_INFO(ref rstrm_info);
			} else {
				formMain.OutLog("----- S2F43 rcvd");
				formMain.OutLog("      DSH_DecodeS2F43() error");
			}

			INFO.TSPOOL_ERR_INFO rstrm_err = new INFO.TSPOOL_ERR_INFO();
			INFO.TSTRE_ERR_INFO strm_err = new INFO.TSTRE_ERR_INFO();
			DSHMSG rsp_msg = new DSHMSG();

			IntPtr buf = Marshal.AllocCoTaskMem(BUFF_SIZE);
			comm_lib.set_dshmsg(ref rsp_msg, comm_lib.STREAM_S2, comm_lib.FUNCTION_F44,
						   comm_lib.PRIMARY_MSG, buf, BUFF_SIZE);
			// The reply list is created with RSACK and room for 2 stream error entries.
			LIB.DshInitTSPOOL_ERR_INFO(ref rstrm_err, RSACK, 2);

			// Each entry gets its strack, its stream number and a function count of 1. The put
			// then adds that function with error value 1.
			LIB.DshInitTSTRE_ERR_INFO(ref strm_err, S_ACK5, S5, 1);
			LIB.DshPutTSTRE_ERR_INFO(ref strm_err, F1, 1);
			LIB.DshPutTSPOOL_ERR_INFO(ref rstrm_err, ref strm_err);
			LIB.DshFreeTSTRE_ERR_INFO(ref strm_err);

			LIB.DshInitTSTRE_ERR_INFO(ref strm_err, S_ACK6, S6, 1);
			LIB.DshPutTSTRE_ERR_INFO(ref strm_err, F11, 1);
			LIB.DshPutTSPOOL_ERR_INFO(ref rstrm_err, ref strm_err);
			LIB.DshFreeTSTRE_ERR_INFO(ref strm_err);

			// The encoder's return code is not stored, so the ei this method returns comes from
			// D_SendResponse.
			API.DSH_EncodeS2F44(buf, BUFF_SIZE, ref rstrm_err, ref msg_size);

			rsp_msg.length = msg_size;

			ei = HSMS.D_SendResponse(ref rsp_msg, trid);

			// The reply is logged whatever the result of the send was.
			disp_TRCMD_ERR("S2F44 sent", ref rstrm_err);

			Marshal.FreeCoTaskMem(buf);
			LIB.DshFreeTSPOOL_ERR_INFO(ref rstrm_err);

			return ei;
		}
		// function for receiving response message (S2F44)
		public static int recv_rsp(ref DSHMSG smsg, int trid)
		{
			int ei = 0;
			INFO.TSPOOL_ERR_INFO rstrm_err = new INFO.TSPOOL_ERR_INFO();

			ei = API.DSH_DecodeS2F44(smsg.buffer, smsg.length, ref rstrm_err);
			if(ei == 0) {
				disp_TRCMD_ERR("S2F44 rcvd", ref rstrm_err);
				LIB.DshFreeTSPOOL_ERR_INFO(ref rstrm_err);
			} else {
				formMain.OutLog("----- S2F44 rcvd");
				formMain.OutLog("      DSH_DecodeS2F44()");
			}

			return ei;
		}

		// function for displaying reserved stream information
		private static void disp_S2F43(string title, ref INFO.TSPOOL_INFO info)
		{
			int i = 0;
			IntPtr work_buf = Marshal.AllocCoTaskMem(256);
			INFO.TSTRE_INFO strinfo = new INFO.TSTRE_INFO();


			formMain.OutLog("----- " + title);
			formMain.OutLog("    stream_count= " + info.s_count);
			if(info.s_count > 0) {
				// stre_list holds s_count pointers to TSTRE_INFO structures, and each structure's
				// func_list holds f_count ints. For the request built above, the log shows S5 with
				// F1, then S6 with F11.
				IntPtr[] stre_list_ptr = new IntPtr[info.s_count];
				Marshal.Copy(info.stre_list, stre_list_ptr, 0, info.s_count);

				for(i = 0; i < info.s_count; i++) {
					strinfo = (INFO.TSTRE_INFO)Marshal.PtrToStructure(stre_list_ptr[i], typeof(INFO.TSTRE_INFO));

					formMain.OutLog("      " + (i + 1) + ". stream  = S" + strinfo.stream);
					int fcount = strinfo.f_count;
					formMain.OutLog("         func count = " + fcount);
					if(fcount > 0) {
						int[] func_list = new int[fcount];
						Marshal.Copy(strinfo.func_list, func_list, 0, fcount);
						for(int j = 0; j < fcount; j++) {
							formMain.OutLog("          F" + func_list[j]);
						}
					}
				}
			}
			Marshal.FreeCoTaskMem(work_buf);
		}
		// function for displaying error stream information
		private static void disp_TRCMD_ERR(string title, ref INFO.TSPOOL_ERR_INFO erinfo)
		{
			formMain.OutLog("----- " + title);
			formMain.OutLog("    rsack     = " + erinfo.rsack);
			formMain.OutLog("    err_count = " + erinfo.err_count);
			if(erinfo.err_count > 0) {
				// Each stream entry has two parallel arrays, func_list and func_err, matched by
				// index. For the reply built above, the log shows stream 5 with strack 1 and F1
				// with err 1.
				IntPtr[] stre_list_ptr = new IntPtr[erinfo.err_count];
				Marshal.Copy(erinfo.stre_list, stre_list_ptr, 0, erinfo.err_count);

				INFO.TSTRE_ERR_INFO strinfo = new INFO.TSTRE_ERR_INFO();
				for(int i = 0; i < erinfo.err_count; i++) {
					strinfo = (INFO.TSTRE_ERR_INFO)Marshal.PtrToStructure(stre_list_ptr[i], typeof(INFO.TSTRE_ERR_INFO));

					formMain.OutLog("      " + (i + 1) + ". stream  = " + strinfo.stream);
					formMain.OutLog("          strack     = " + strinfo.strack);
					formMain.OutLog("          func count = " + strinfo.f_count);

					if(strinfo.f_count > 0) {
						int[] func_list = new int[strinfo.f_count];
						Marshal.Copy(strinfo.func_list, func_list, 0, strinfo.f_count);

						int[] func_err = new int[strinfo.f_count];
						Marshal.Copy(strinfo.func_err, func_err, 0, strinfo.f_count);

						for(int j = 0; j < strinfo.f_count; j++) {
							formMain.OutLog("        F" + func_list[j]);
							formMain.OutLog("        err =" + func_err[j]);
						}
					}
				}
			}
		}
	}
}
