/*
 * Sends and answers the stream 10 function 3 message, which carries a numeric id and a text, and
 * reads its function 4 reply. send_req encodes the fixed TID and TERM_TEXT into a 4096-byte
 * unmanaged buffer and sends it as a request. recv_req decodes an incoming message, logs it and
 * replies with function 4 under the caller's transaction id. recv_rsp decodes that reply and logs
 * its acknowledge code. Every buffer is allocated and freed within the same call.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
	class s10f3_class
	{
		private const int BUFF_SIZE = 4096;

		//--------------------------
		//   S10F3
		//--------------------------
		private static int trid_send = 0;

		private static int TID = 2;
		private static string TERM_TEXT = "This is a sample text.";

		// define literals
		private static int ACK = 0;
		private static int NAK = 1;

		//-------------------------------------------------
		//   S10F3 send request
		//-------------------------------------------------
		public static int send_req()
		{
			int ei;
			int body_length = 0;

			DSHMSG smsg = new DSHMSG();
			IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
			// The header points at buff, so buff has to stay allocated until D_SendRequest
			// returns, and it is freed only after that.
			comm_lib.set_dshmsg(ref smsg, 10, 3, 1, buff, BUFF_SIZE);

			ei = API.DSH_EncodeS10F3(buff, BUFF_SIZE, TID, TERM_TEXT, ref body_length);
			if (ei == LIB.SUCCESS) {
				// The header length is set to the encoded byte count rather than BUFF_SIZE, so
				// only the written body is sent.
				smsg.length = body_length;
				// trid_send is static and passed by ref, so the value written for one request is
				// kept for the next call of this method.
				ei = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
				if (ei == LIB.SUCCESS) {
					formMain.OutLog("----- S10F3 sent");
					formMain.OutLog("      tid       = " + TID.ToString());
					formMain.OutLog("      term text = " + TERM_TEXT);

				}
				else {
					formMain.OutLog("      S10F3 send request error"); 
				}
			}
			else {
				formMain.OutLog("    S10F3 Send - Encode Error");
			}

			Marshal.FreeCoTaskMem(buff);

			return ei;
		}

		//-------------------------------------------------
		//	S10F3 recv request
		//-------------------------------------------------
		public static int recv_req(ref DSHMSG smsg, int trid)
		{
			int ei;
			int tid = 0;
			// The decoder is given this 256-byte buffer and the same size, and the result is read
			// back as an ANSI string.
			IntPtr term_text = Marshal.AllocCoTaskMem(256);

			// S10F3 rcv
			ei = API.DSH_DecodeS10F3(smsg.buffer, smsg.length, ref tid, term_text, 256);
			int ack;
			if (ei == LIB.SUCCESS) {
				formMain.OutLog("----- S10F3 rcvd");
				formMain.OutLog("      tid       = " + tid.ToString());
				formMain.OutLog("      term text = " + Marshal.PtrToStringAnsi(term_text));
				ack = ACK;
			}
			else {
				formMain.OutLog("----- S10F3 rcvd");
				formMain.OutLog("      DSH_DecodeS10F3() error");
				// A decode failure still produces a reply, with NAK (1) in place of ACK (0).
				ack = NAK;
			}

			// S10F4 send
			DSHMSG rmsg = new DSHMSG();
			IntPtr body = Marshal.AllocCoTaskMem(BUFF_SIZE);
			int body_length = 0;
			comm_lib.set_dshmsg(ref rmsg, 10, 4, 0, body, BUFF_SIZE);

			API.DSH_EncodeS10F4(body, BUFF_SIZE, ack, ref body_length);
			rmsg.length = body_length;

			// The caller's trid pairs this reply with the received request. ei now holds the send
			// result, so a decode failure shows only in the logged ack.
			ei = HSMS.D_SendResponse(ref rmsg, trid);
			formMain.OutLog("----- S10F4 sent");
			formMain.OutLog("      ack = " + ack.ToString());

			Marshal.FreeCoTaskMem(term_text);

			Marshal.FreeCoTaskMem(body);
			return ei;
		}

		//-------------------------------------------------
		//	S10F4 recv response
		//-------------------------------------------------
		public static int recv_rsp(ref DSHMSG smsg, int trid)
		{
			int ei;
			int ack = 0;

			// Output is written only for a successful decode; on failure the code is returned with
			// no log line.
			ei = API.DSH_DecodeS10F4(smsg.buffer, smsg.length, ref ack);
			if (ei == LIB.SUCCESS) {
				formMain.OutLog("----- S10F4 rcvd");
				formMain.OutLog("      ack  = " + ack.ToString());
			}

			return ei;
		}
	}

}
