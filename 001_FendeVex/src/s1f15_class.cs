/*
 * Sends the stream 1 function 15 request, which has no body, answers an incoming one with a
 * function 16 reply, and decodes such a reply. send_req sends only a header. recv_req encodes an
 * acknowledge value of 0 into a 128-byte buffer and sends it under the caller's transaction id.
 * recv_rsp decodes and logs the received value.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
	//===================================================
	//	<S1F15/-F16 Host send class>
	//===================================================
	public class s1f15_class
	{
		private const int BUFF_SIZE = 128;

		//--------------------------
		//   S1F15/-F16
		//--------------------------
		private static int trid_send = 0;

		private const int ACK = 0;

		//-------------------------------------------------
		//   S1F15 send request
		//-------------------------------------------------
		public static int send_req()
		{
			int ei;

			DSHMSG msg = new DSHMSG();

			// The request carries only a header, so the buffer pointer is IntPtr.Zero and the size
			// is 0.
			comm_lib.set_dshmsg(ref msg, 1, 15, 1, System.IntPtr.Zero, 0);

			ei = HSMS.D_SendRequest(comm_lib.dvno, ref msg, ref trid_send);

			formMain.OutLog("----- S1F15 sent ei = " + ei.ToString());

			return ei;
		}


		//=====================================
		//	<S1F15 recv request>
		//=====================================
		public static int recv_req(ref DSHMSG smsg, int trid)
		{
			int ei;
			int one_cycle = 0;

			formMain.OutLog("----- S1F15 rcvd");

			//--------------------------------------
			//	<S1F16 send response>
			//--------------------------------------
			DSHMSG msg = new DSHMSG();
			IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);

			comm_lib.set_dshmsg(ref msg, 1, 16, 0, buff, BUFF_SIZE);

			// The ack is the literal 0, and one_cycle receives the encoded length, which becomes
			// msg.length. The encode result in ei is replaced by the send result below.
			ei = API.DSH_EncodeS1F16(buff, BUFF_SIZE, 0, ref one_cycle);

			msg.buffer = buff;
			msg.length = one_cycle;
			ei = HSMS.D_SendResponse(ref msg, trid);
			// The buffer is freed as soon as D_SendResponse returns.
			Marshal.FreeCoTaskMem(buff);

			formMain.OutLog("----- S1F16 sent ei = " + ei.ToString());
			formMain.OutLog("      ACK  = " + (0).ToString());

			return ei;
		}


		//=================================================
		//	<S1F16 recv response>
		//=================================================
		public static int recv_rsp(ref DSHMSG smsg, int trid)
		{
			int ei;
			int err_ack = 0;

			ei = API.DSH_DecodeS1F16(smsg.buffer, smsg.length, ref err_ack);
			// The result code is logged on every path, but the ack value only when decoding
			// succeeded.
			formMain.OutLog("----- S1F16 rcvd ei = " + ei.ToString());
			if (ei == LIB.SUCCESS) {
				formMain.OutLog("      ack = " + err_ack.ToString());
			}

			return ei;
		}
	}
}
