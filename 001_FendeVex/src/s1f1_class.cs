using System;
using System.Runtime.InteropServices;


namespace FendeVex
{
	public class s1f1_class
	{
		private const int BUFF_SIZE = 128;

		private static int trid_send = 0;

		private const string MDLN = "MODEL1";
		private const string SOFTREV = "REV1.0";

		// function for primary message (S1F1)
		public static int send_req()
		{
			int ei = 0;
			DSHMSG req_msg = new  DSHMSG();

			comm_lib.set_dshmsg(ref req_msg, comm_lib.STREAM_S1, comm_lib.FUNCTION_F1,
								comm_lib.SECONDARY_MSG, IntPtr.Zero, 0); // Stream, Function Number, Wait Bit

			// Wait Bit에 따라 종류 결정 W_Bit = 0(non reply) or 1(reply)
			ei = HSMS.D_SendRequest(comm_lib.dvno,ref req_msg, ref trid_send);
			formMain.OutLog("----- S1F1 sent ei = " + ei);

			return ei;
		}

		// function for receiving primary message (S1F1)
		public static int recv_req(ref DSHMSG smsg, int trid)
		{
			int ei = 0;
			int msg_size = 0;

			formMain.OutLog("----- S1F1 rcvd");

			DSHMSG rsp_msg = new DSHMSG();

			IntPtr buf = Marshal.AllocCoTaskMem(BUFF_SIZE);
			comm_lib.set_dshmsg(ref rsp_msg, comm_lib.STREAM_S1, comm_lib.FUNCTION_F2,
								comm_lib.PRIMARY_MSG, buf, BUFF_SIZE); // Stream, Function Number, Wait Bit

			if(formMain.get_side() == 0) {
				// EQ를 시뮬레이트 할 때 호출
				ei = API.DSH_EncodeS1F2_ToHost(buf, BUFF_SIZE, MDLN, SOFTREV, ref msg_size);
			} else {
				// Host를 시뮬레이트 할 때 호출
				ei = API.DSH_EncodeS1F2_ToEQ(buf, BUFF_SIZE, ref msg_size);
			}
			rsp_msg.buffer = buf;
			rsp_msg.length = msg_size;

			ei = HSMS.D_SendResponse(ref rsp_msg, trid);
			formMain.OutLog("----- S1F2 sent ei = " + ei);

			Marshal.FreeCoTaskMem(buf);

			return ei;
		}
		// function for receiving response message (S1F2)
		public static int recv_rsp(ref DSHMSG smsg, int trid)
		{
			int ei = 0;

			IntPtr mdln_buf = Marshal.AllocCoTaskMem(32);
			IntPtr softrev_buf = Marshal.AllocCoTaskMem(32);
			Marshal.WriteByte(mdln_buf, 0);
			Marshal.WriteByte(softrev_buf, 0);

			if(formMain.get_side() == 0) {
				// EQ를 시뮬레이트 할 때 호출
				ei = API.DSH_DecodeS1F2_FromHost(smsg.buffer, smsg.length);
			} else {
				// Host를 시뮬레이트 할 때 호출
				ei = API.DSH_DecodeS1F2_FromEQ(smsg.buffer, smsg.length, mdln_buf, softrev_buf);
			}

			formMain.OutLog("----- S1F2 rcvd ei = " + ei);
			if(formMain.get_side() == 1) {
				formMain.OutLog("      mdln = " + Marshal.PtrToStringAnsi(mdln_buf) + "" +
											   " softrev = " + Marshal.PtrToStringAnsi(softrev_buf));
			}
			Marshal.FreeCoTaskMem(mdln_buf);
			Marshal.FreeCoTaskMem(softrev_buf);

			return ei;
		}
	}
}
