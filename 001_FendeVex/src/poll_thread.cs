/*
 * Runs one background thread per device that keeps calling HSMS.D_PollDevice and hands each result
 * other than -10 to AnalizePollResult. That method logs every result and frees the transaction id
 * on -14, -11 and any unlisted code. On 1 or 2 it reads the message into a 65536-byte unmanaged
 * buffer and routes it by stream and function to a per-message class: recv_req for the codes built
 * from odd functions, recv_rsp for the code one above each. The constructor allocates the buffer
 * and then starts the thread; stop_poll only sets a flag, and the thread frees the buffer after
 * its loop ends.
 */
using System;
using System.Threading;
using System.Runtime.InteropServices;

namespace FendeVex
{
	public class poll_thread
	{
		/// <summary>
		/// Each code packs stream and function as stream * 256 + function, so the function sits in
		/// the low byte. For example, X_S2F41 = 2 * 256 + 41 = 553. Comparing against sxf from
		/// AnalizePollResult works only while the function stays below 256.
		/// </summary>
		const int X_S1F1 = 1 * 256 + 1;
		const int X_S1F3 = 1 * 256 + 3;
		const int X_S1F11 = 1 * 256 + 11;
		const int X_S1F13 = 1 * 256 + 13;
		const int X_S1F15 = 1 * 256 + 15;
		const int X_S1F17 = 1 * 256 + 17;
		const int X_S2F13 = 2 * 256 + 13;
		const int X_S2F15 = 2 * 256 + 15;
		const int X_S2F23 = 2 * 256 + 23;
		const int X_S2F29 = 2 * 256 + 29;
		const int X_S2F31 = 2 * 256 + 31;
		const int X_S2F33 = 2 * 256 + 33;
		const int X_S2F35 = 2 * 256 + 35;
		const int X_S2F37 = 2 * 256 + 37;
		const int X_S2F41 = 2 * 256 + 41;
		const int X_S2F43 = 2 * 256 + 43;
		const int X_S2F45 = 2 * 256 + 45;
		const int X_S2F47 = 2 * 256 + 47;
		const int X_S2F49 = 2 * 256 + 49;
		const int X_S3F17 = 3 * 256 + 17;
		const int X_S3F23 = 3 * 256 + 23;
		const int X_S3F25 = 3 * 256 + 25;
		const int X_S3F27 = 3 * 256 + 27;
		const int X_S5F1 = 5 * 256 + 1;
		const int X_S5F3 = 5 * 256 + 3;
		const int X_S5F5 = 5 * 256 + 5;
		const int X_S6F1 = 6 * 256 + 1;
		const int X_S6F11 = 6 * 256 + 11;
		const int X_S6F15 = 6 * 256 + 15;
		const int X_S6F19 = 6 * 256 + 19;
		const int X_S6F23 = 6 * 256 + 23;
		const int X_S7F1 = 7 * 256 + 1;
		const int X_S7F3 = 7 * 256 + 3;
		const int X_S7F5 = 7 * 256 + 5;
		const int X_S7F17 = 7 * 256 + 17;
		const int X_S7F19 = 7 * 256 + 19;
		const int X_S7F23 = 7 * 256 + 23;
		const int X_S7F25 = 7 * 256 + 25;
		const int X_S7F27 = 7 * 256 + 27;
		const int X_S7F29 = 7 * 256 + 29;
		const int X_S10F1 = 10 * 256 + 1;
		const int X_S10F3 = 10 * 256 + 3;
		const int X_S10F5 = 10 * 256 + 5;
		const int X_S14F9 = 14 * 256 + 9;
		const int X_S14F11 = 14 * 256 + 11;
		const int X_S15F3 = 15 * 256 + 3;
		const int X_S15F5 = 15 * 256 + 5;
		const int X_S15F7 = 15 * 256 + 7;
		const int X_S15F9 = 15 * 256 + 9;
		const int X_S15F13 = 15 * 256 + 13;
		const int X_S15F17 = 15 * 256 + 17;
		const int X_S16F5 = 16 * 256 + 5;
		const int X_S16F11 = 16 * 256 + 11;
		const int X_S16F15 = 16 * 256 + 15;
		const int X_S16F17 = 16 * 256 + 17;
		const int X_S16F19 = 16 * 256 + 19;
		const int X_S16F21 = 16 * 256 + 21;
		const int X_S16F27 = 16 * 256 + 27;

		/// <summary>
		/// Each even code is its odd partner plus one, for example X_S1F2 = 257 + 1 = 258.
		/// AnalizePollResult sends these to recv_rsp of the same class that handles the odd code.
		/// </summary>
		const int X_S1F2 = X_S1F1 + 1;
		const int X_S1F4 = X_S1F3 + 1;
		const int X_S1F12 = X_S1F11 + 1;
		const int X_S1F14 = X_S1F13 + 1;
		const int X_S1F16 = X_S1F15 + 1;
		const int X_S1F18 = X_S1F17 + 1;
		const int X_S2F14 = X_S2F13 + 1;
		const int X_S2F16 = X_S2F15 + 1;
		const int X_S2F24 = X_S2F23 + 1;
		const int X_S2F30 = X_S2F29 + 1;
		const int X_S2F32 = X_S2F31 + 1;
		const int X_S2F34 = X_S2F33 + 1;
		const int X_S2F36 = X_S2F35 + 1;
		const int X_S2F38 = X_S2F37 + 1;
		const int X_S2F42 = X_S2F41 + 1;
		const int X_S2F44 = X_S2F43 + 1;
		const int X_S2F46 = X_S2F45 + 1;
		const int X_S2F48 = X_S2F47 + 1;
		const int X_S2F50 = X_S2F49 + 1;
		const int X_S3F18 = X_S3F17 + 1;
		const int X_S3F24 = X_S3F23 + 1;
		const int X_S3F26 = X_S3F25 + 1;
		const int X_S3F28 = X_S3F27 + 1;
		const int X_S5F2 = X_S5F1 + 1;
		const int X_S5F4 = X_S5F3 + 1;
		const int X_S5F6 = X_S5F5 + 1;
		const int X_S6F2 = X_S6F1 + 1;
		const int X_S6F12 = X_S6F11 + 1;
		const int X_S6F16 = X_S6F15 + 1;
		const int X_S6F20 = X_S6F19 + 1;
		const int X_S6F24 = X_S6F23 + 1;
		const int X_S7F2 = X_S7F1 + 1;
		const int X_S7F4 = X_S7F3 + 1;
		const int X_S7F6 = X_S7F5 + 1;
		const int X_S7F18 = X_S7F17 + 1;
		const int X_S7F20 = X_S7F19 + 1;
		const int X_S7F24 = X_S7F23 + 1;
		const int X_S7F26 = X_S7F25 + 1;
		const int X_S7F28 = X_S7F27 + 1;
		const int X_S7F30 = X_S7F29 + 1;
		const int X_S10F2 = X_S10F1 + 1;
		const int X_S10F4 = X_S10F3 + 1;
		const int X_S10F6 = X_S10F5 + 1;
		const int X_S14F10 = X_S14F9 + 1;
		const int X_S14F12 = X_S14F11 + 1;
		const int X_S15F4 = X_S15F3 + 1;
		const int X_S15F6 = X_S15F5 + 1;
		const int X_S15F8 = X_S15F7 + 1;
		const int X_S15F10 = X_S15F9 + 1;
		const int X_S15F14 = X_S15F13 + 1;
		const int X_S15F18 = X_S15F17 + 1;
		const int X_S16F6 = X_S16F5 + 1;
		const int X_S16F12 = X_S16F11 + 1;
		const int X_S16F16 = X_S16F15 + 1;
		const int X_S16F18 = X_S16F17 + 1;
		const int X_S16F20 = X_S16F19 + 1;
		const int X_S16F22 = X_S16F21 + 1;
		const int X_S16F28 = X_S16F27 + 1;

		/// <summary>
		/// Thread running thread_poll, started by the constructor.
		/// </summary>
		private Thread p_thread;
		/// <summary>
		/// Device number passed on every D_PollDevice call, and also passed to AnalizePollResult.
		/// </summary>
		private int dvno;
		/// <summary>
		/// Zero keeps the poll loop running; stop_poll sets it to 1 and the loop ends at its next
		/// check.
		/// </summary>
		private int abort_flag = 0;
		/// <summary>
		/// Unmanaged receive buffer shared by every D_Receive on this thread. Each receive
		/// overwrites what the previous message left there. The thread frees it once the loop
		/// exits.
		/// </summary>
		private IntPtr poll_buff;

		/// <summary>
		/// The buffer is allocated before the thread starts, because the thread uses it as soon as
		/// a message arrives. Polling begins as soon as the object is constructed, with no separate
		/// start call.
		/// </summary>
		public poll_thread(int dvno)
		{
			this.dvno = dvno;
			abort_flag = 0;
			poll_buff = Marshal.AllocCoTaskMem(65536);
			p_thread = new Thread(new ThreadStart(thread_poll));
			p_thread.Start();
		}

		/// <summary>
		/// Returns at once without joining the thread. Any poll and dispatch already in progress
		/// finishes first, and only then does the thread exit and free poll_buff.
		/// </summary>
		public void stop_poll()
		{
			abort_flag = 1;
		}

		/// <summary>
		/// Loop body of the poll thread. One DSHMSG and one trid variable are reused across every
		/// iteration, and D_PollDevice fills both by reference.
		/// </summary>
		private void thread_poll()
		{
			int eix;
			int trid = 0;
			DSHMSG smsg = new DSHMSG();

			while (abort_flag == 0) {
				eix = HSMS.D_PollDevice(dvno, ref smsg, ref trid);
				// A -10 result gets no logging and no dispatch. The 10 ms sleep keeps the loop
				// from spinning while the device keeps returning -10.
				if (eix == -10) {
					Thread.Sleep(10);
					continue;
				}
				AnalizePollResult(eix, dvno, ref smsg, trid);
			}
			// The buffer is freed on the poll thread itself, after the last dispatch that could
			// have used it.
			Marshal.FreeCoTaskMem(poll_buff);
		}

		/// <summary>
		/// Decides what to do with a poll result. Failures and unlisted codes are logged and their
		/// trid released. Results 1 and 2 pull the message body and pass smsg and trid to the
		/// matching message class.
		/// </summary>
		private void AnalizePollResult(int eix, int dvno, ref DSHMSG smsg, int trid)
		{
			int stream, function;
			int ret, f1, rc;
			int sxf;

			ret = eix;
			stream = smsg.stream;
			function = smsg.function;

			// Packs the message the same way as the constants. For example, stream 6 function 11
			// gives 6 * 256 + 11 = 1547, which equals X_S6F11.
			sxf = stream * 256 + function;

			// Logs every result that reaches here, including errors, with the original eix before
			// 2 is folded into 1.
			formMain.OutLog("                  ! Poll ei=" + eix.ToString() + " S" + stream.ToString() + "F" + function.ToString());
			// Folding 2 into 1 sends both codes through the same receive and dispatch path.
			if (ret == 2) ret = 1;
			switch (ret) {
			// On -14 the log names T3 timeout; the trid is freed and nothing is received.
			case -14:
				formMain.OutLog(" !!!!! D_SendRequest() T3 Time Out S" + stream.ToString() + "F" + function.ToString());
				HSMS.D_FreeTrid(trid);
				break;

			// -11 is handled like -14: log the undelivered message and release the trid without
			// receiving.
			case -11:
				formMain.OutLog(" !!!!! D_SendRequest() Not Deliverd S" + stream.ToString() + "F" + function.ToString());
				HSMS.D_FreeTrid(trid);
				break;

			// The buffer pointer and capacity must be set on smsg before D_Receive, which writes
			// the message into poll_buff up to 65536 bytes.
			case 1:
				smsg.buffer = poll_buff;
				smsg.length = 65536;
				rc = HSMS.D_Receive(trid, ref smsg);
				// A negative receive result is only logged; the message is not dispatched.
				if (rc < 0) {
					formMain.OutLog(" !!!!! D_Receive() error");
					break;
				}

				// The chain compares f1 with each code in turn and stops at the first match. If
				// nothing matches, control reaches the final break with no handler called and
				// nothing logged beyond the earlier poll line.
				f1 = sxf;

				// Each pair calls the same class twice: recv_req for the odd-function code and
				// recv_rsp for the code one above it, for example s1f1_class for 257 and 258.
				if (f1 == X_S1F1) { s1f1_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S1F2) { s1f1_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S1F3) { s1f3_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S1F4) { s1f3_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S1F11) { s1f11_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S1F12) { s1f11_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S1F13) { s1f13_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S1F14) { s1f13_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S1F15) { s1f15_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S1F16) { s1f15_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S1F17) { s1f17_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S1F18) { s1f17_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S2F13) { s2f13_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S2F14) { s2f13_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S2F15) { s2f15_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S2F16) { s2f15_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S2F23) { s2f23_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S2F24) { s2f23_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S2F29) { s2f29_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S2F30) { s2f29_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S2F31) { s2f31_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S2F32) { s2f31_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S2F33) { s2f33_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S2F34) { s2f33_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S2F35) { s2f35_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S2F36) { s2f35_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S2F37) { s2f37_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S2F38) { s2f37_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S2F41) { s2f41_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S2F42) { s2f41_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S2F43) { s2f43_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S2F44) { s2f43_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S2F45) { s2f45_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S2F46) { s2f45_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S2F47) { s2f47_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S2F48) { s2f47_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S2F49) { s2f49_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S2F50) { s2f49_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S3F17) { s3f17_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S3F18) { s3f17_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S3F23) { s3f23_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S3F24) { s3f23_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S3F25) { s3f25_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S3F26) { s3f25_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S3F27) { s3f27_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S3F28) { s3f27_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S5F1) { s5f1_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S5F2) { s5f1_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S5F3) { s5f3_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S5F4) { s5f3_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S5F5) { s5f5_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S5F6) { s5f5_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S6F1) { s6f1_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S6F2) { s6f1_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S6F11) { s6f11_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S6F12) { s6f11_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S6F15) { s6f15_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S6F16) { s6f15_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S6F19) { s6f19_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S6F20) { s6f19_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S6F23) { s6f23_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S6F24) { s6f23_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S7F1) { s7f1_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S7F2) { s7f1_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S7F3) { s7f3_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S7F4) { s7f3_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S7F5) { s7f5_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S7F6) { s7f5_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S7F17) { s7f17_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S7F18) { s7f17_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S7F19) { s7f19_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S7F20) { s7f19_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S7F23) { s7f23_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S7F24) { s7f23_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S7F25) { s7f25_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S7F26) { s7f25_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S7F27) { s7f27_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S7F28) { s7f27_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S7F29) { s7f29_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S7F30) { s7f29_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S10F1) { s10f1_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S10F2) { s10f1_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S10F3) { s10f3_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S10F4) { s10f3_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S10F5) { s10f5_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S10F6) { s10f5_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S14F9) { s14f9_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S14F10) { s14f9_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S14F11) { s14f11_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S14F12) { s14f11_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S15F3) { s15f3_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S15F4) { s15f3_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S15F5) { s15f5_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S15F6) { s15f5_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S15F7) { s15f7_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S15F8) { s15f7_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S15F9) { s15f9_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S15F10) { s15f9_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S15F13) { s15f13_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S15F14) { s15f13_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S15F17) { s15f17_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S15F18) { s15f17_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S16F5) { s16f5_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S16F6) { s16f5_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S16F11) { s16f11_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S16F12) { s16f11_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S16F15) { s16f15_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S16F16) { s16f15_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S16F17) { s16f17_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S16F18) { s16f17_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S16F19) { s16f19_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S16F20) { s16f19_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S16F21) { s16f21_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S16F22) { s16f21_class.recv_rsp(ref smsg, trid); break; }
				else if (f1 == X_S16F27) { s16f27_class.recv_req(ref smsg, trid); break; }
				else if (f1 == X_S16F28) { s16f27_class.recv_rsp(ref smsg, trid); break; }
				// Reached only when sxf matches none of the listed codes.
				break;

			// Any other eix, for example 0 or a negative value other than -14, -11 or -10, is
			// logged together with its trid, and the trid is freed.
			default:
				formMain.OutLog(" !!!!! eix = " + eix.ToString() + "  trid = " + trid.ToString());
				HSMS.D_FreeTrid(trid);
				break;
			}
		}
	}
}
