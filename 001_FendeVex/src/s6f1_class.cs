/*
 * Sends S6F1 trace data made of a trace ID, sample number, time string and two sampled values, and
 * answers any incoming S6F1 with an S6F2 acknowledge code. send_req fills a TTRACE_DATA through
 * the library's Init and Put calls, encodes it and sends it as a request. recv_req decodes the
 * trace data and replies with ACK or NAK. recv_rsp decodes the S6F2 and logs its code. disp_S6F1
 * logs trace data on both sides. Every method returns the last status it got, where 0 means
 * success.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace FendeVex
{
	internal class s6f1_class
	{
		private static int	trid_send =  0 ;		// Transaction ID of message sent
		private static string	TRID = "TRID001";
		/// <summary>
		/// TRID, SMPLIN and STIME go straight into DshInitTTRACE_DATA. SV_COUNT is 2, matching the
		/// two SVs added in send_req.
		/// </summary>
		private static int	SMPLIN = 1;
		private static string  	STIME = "2013071013450412";
		private static int	SV_COUNT = 2;
		/// <summary>
		/// The values carried by the two SVs: the first as U2, the second as U1.
		/// </summary>
		private static int	SV_VAL_1 = 1;
		private static int	SV_VAL_2 = 5;
		/// <summary>
		/// recv_req sends ACK when the S6F1 decodes and NAK when it does not.
		/// </summary>
		private static int	ACK = 0;
		private static int	NAK = 1;

		private const  int	BUFF_SIZE = 4096;

		/* //////////////////////////////////////////////////////////
		send_req()
		Send Trace Data
		//////////////////////////////////////////////////////////*/
		public static int send_req() {
			int		ei; 
			int		buff_len=0;

			// sv_ptr point to sv_1
			IntPtr	sv_ptr = Marshal.AllocCoTaskMem(256);	// ptr for sv

			// DSHMSG ////////////////////////////////////////////
			DSHMSG	smsg;	
			smsg = new DSHMSG();

			// buffer for encoding of S6F1
			IntPtr	buffer	= Marshal.AllocCoTaskMem(BUFF_SIZE);	

			comm_lib.set_dshmsg(ref smsg, 
				6, 1, 1, buffer, BUFF_SIZE);

			///////////////////////////////////////////////////
			// TTRACE_DATA
			INFO.TTRACE_DATA info = new INFO.TTRACE_DATA();

			LIB.DshInitTTRACE_DATA(ref info, TRID, SMPLIN, STIME, SV_COUNT);

			// TTRACE_SV
			INFO.TTRACE_SV	sv_val = new INFO.TTRACE_SV(), sv_time = new INFO.TTRACE_SV();

			// sv_1
			comm_lib.copy_int_to_ptr(sv_ptr, SV_VAL_1);			// set value to sv
			LIB.DshInitTTRACE_SV(ref sv_val, HSMS.ICODE_U2, 1, sv_ptr);	// ( vid, frmt, ptr )
			LIB.DshPutTTRACE_DATA(ref info, ref sv_val);

			// Each SV is freed only after DshPutTTRACE_DATA has added it to info.
			LIB.DshFreeTTRACE_SV(ref sv_val);

			// sv_2
			comm_lib.copy_int_to_ptr(sv_ptr, SV_VAL_2);			// set value to sv
			LIB.DshInitTTRACE_SV(ref sv_time, HSMS.ICODE_U1, 1, sv_ptr);	// ( vid, frmt, ptr )
			LIB.DshPutTTRACE_DATA(ref info, ref sv_time);

			LIB.DshFreeTTRACE_SV(ref sv_time);

			// Encoding runs after both SVs have been added.
			ei = API.DSH_EncodeS6F1(buffer, BUFF_SIZE, ref info, ref buff_len);
			if (ei == 0) {
				smsg.length		= buff_len;

				ei = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send); 
				if (ei == 0) {
					disp_S6F1("S6F1 sent", ref info);
				}
				else
					formMain.OutLog("----- S6F1 send request error");
			}
			else {
				formMain.OutLog("    S6F1 Encode Error");
			}
			
			// Clear buffers 
			LIB.DshFreeTTRACE_DATA(ref info);
			Marshal.FreeCoTaskMem(buffer);
			Marshal.FreeCoTaskMem(sv_ptr);

			return ei;
		}

		/* //////////////////////////////////////////////////////////
		recv_req()
		*/
		public static int recv_req(ref DSHMSG smsg, int trid) {
			int		ei;
			int		buff_len = 0;

			////////////////////////////////////////////////
			DSHMSG rmsg;									// for response
			rmsg = new DSHMSG();

			// buffer for encoding of S6F2
			IntPtr	buffer	= Marshal.AllocCoTaskMem(BUFF_SIZE);	

			comm_lib.set_dshmsg(ref rmsg, 
			6, 2, 0, buffer, BUFF_SIZE);

			///////////////////////////////////////////////////
			// TTRACE_DATA

			INFO.TTRACE_DATA info = new INFO.TTRACE_DATA();

			// The reply message is built on buffer before decoding, so either branch below can
			// encode into it.
			ei = API.DSH_DecodeS6F1(smsg.buffer, smsg.length, ref info);
			if (ei == 0) {
				disp_S6F1("S6F1 rcvd", ref info);

				// Send response ack=0
				ei = API.DSH_EncodeS6F2(buffer, BUFF_SIZE, ACK, ref buff_len);
				if (ei == 0) {
					rmsg.length = buff_len;

					ei = HSMS.D_SendResponse(ref rmsg, trid);
					 if (ei == 0) {
						formMain.OutLog("----- S6F2 sent");
						formMain.OutLog("      ACK = " + ACK.ToString());
					 }
					 else {
						formMain.OutLog("      D_SendResponse() error ei = " + ei.ToString());
					 }
				}
				else
					formMain.OutLog("      DSH_EncodeS6F2() error");
			}
			else {
				formMain.OutLog("      DSH_DecodeS6F1() error");
				// Send response ack=1
				API.DSH_EncodeS6F2(buffer, BUFF_SIZE, NAK, ref buff_len);
				rmsg.length = buff_len;

				ei = HSMS.D_SendResponse(ref rmsg, trid);
				formMain.OutLog("----- S6F2 sent");
				formMain.OutLog("      ack = " + NAK.ToString());
			}
			// info is freed on both branches, after any logging has read it.
			LIB.DshFreeTTRACE_DATA(ref info);

			// Clear buffers 
			Marshal.FreeCoTaskMem(buffer);
			return ei;
		}

		/* //////////////////////////////////////////////////////////
		recv_rsp()
		*/
		public static int recv_rsp(ref DSHMSG smsg, int trid) {
			formMain.OutLog("----- S6F2 rcvd");
			int	ei;
			int	ack = 0;
			
			// ack receives the decoded acknowledge code, which is logged only when decoding
			// succeeds.
			ei = API.DSH_DecodeS6F2(smsg.buffer, smsg.length, ref ack);
			if (ei == 0) {
				formMain.OutLog("      ack  = " + ack.ToString());
			}
			else {
				formMain.OutLog("      S6F2 decode error");
			}
			return ei;
		}

		private static void disp_S6F1(string title, ref INFO.TTRACE_DATA info) {
			INFO.TTRACE_SV	sv;
			IntPtr	str1	= Marshal.AllocCoTaskMem(256);
			// plist is sized from info.count and receives the SV pointers copied below.
			IntPtr[] plist	= new IntPtr[info.count];

			formMain.OutLog("----- " + title + "-----");
			formMain.OutLog("      traceid = " + Marshal.PtrToStringAnsi(info.trid));
			formMain.OutLog("      simpln  = " + info.smpln.ToString());
			formMain.OutLog("      stime   = " + Marshal.PtrToStringAnsi(info.stime));
			formMain.OutLog("      sv count= " + info.count.ToString());

			if (info.count > 0) {
				// Get pointer of sv list
				Marshal.Copy(info.sv_list, plist, 0, info.count);

				// Display SV list
				for (int i=0; i < info.count; i++) {
					sv	 = (INFO.TTRACE_SV)Marshal.PtrToStructure(plist[i], typeof(INFO.TTRACE_SV));
					
					LIB.dsh_edit_vdval(str1, sv.format, sv.sv, 0);
					formMain.OutLog( "      " + (i+1).ToString() + ". " + Marshal.PtrToStringAnsi(str1) );
				}
			}

			Marshal.FreeCoTaskMem(str1);
		}
	}
}
