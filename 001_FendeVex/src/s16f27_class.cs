/*
 * Builds, sends, answers and logs S16F27 control-job command messages through the library's encode
 * and decode calls and the HSMS send functions. send_req packs a fixed job ID, command code and
 * one parameter into a TCJ_CMD_INFO, encodes it into an unmanaged buffer and sends it as a
 * request. recv_req decodes an incoming S16F27 and replies with an S16F28 whether or not decoding
 * worked. recv_rsp decodes that reply on the sending side. Each method allocates its own unmanaged
 * buffer and library structure and returns the last library or send status, where 0 means success.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace FendeVex
{
	internal class s16f27_class
	{
		/// <summary>
		/// D_SendRequest writes the transaction ID of each request here, and every call to send_req
		/// reuses this one field.
		/// </summary>
		private static int	trid_send =  0 ;

		private static string	CJID = "CJ1000";
		private static int	CJ_CMD = 3;
		private static string	CPNAME = "CP100";
		private static string	CPVAL	= "CJVAL1000";

		/// <summary>
		/// ERR_CODE and ERR_TEXT fill the single error entry that recv_req puts into every S16F28,
		/// whether the command was acknowledged or refused.
		/// </summary>
		private static int	ERR_CODE = 5;					// For S16F28
		private static string	ERR_TEXT = "ERROR_TEXT";	// For S16F28

		/// <summary>
		/// recv_req uses CJACK when the S16F27 decodes and CJNAK when decoding fails.
		/// </summary>
		private static int	CJACK = 0;
		private static int	CJNAK = 1;

		private const  int	BUFF_SIZE=4096;

		/* //////////////////////////////////////////////////////////
		send_req()
		*/
		public static int send_req() {
			int		ei		= 0;
			int		buff_len = 0;

			// for message
			DSHMSG smsg;					// for send
			smsg			= new DSHMSG();
			IntPtr buffer = Marshal.AllocCoTaskMem(BUFF_SIZE);

			// The third argument is 1 for every request built in this file and 0 for every reply.
			comm_lib.set_dshmsg(ref smsg, 
				16, 27, 1, buffer, BUFF_SIZE);

			///////////////////////////////////////////////
			INFO.TCJ_CMD_INFO	info = new INFO.TCJ_CMD_INFO();

			// Init must run before Put: Init records the job ID and command, then Put attaches the
			// single parameter. The value's length comes from DshStrLen(CPVAL).
			LIB.DshInitTCJ_CMD_INFO(ref info, CJID, CJ_CMD);
			LIB.DshPutTCJ_CMD_INFO(ref info, CPNAME, HSMS.ICODE_A, LIB.DshStrLen(CPVAL), CPVAL);

			// ENCODE
			ei = API.DSH_EncodeS16F27(buffer, BUFF_SIZE, ref info, ref buff_len);
			if (ei == 0) {
				// The message length is the encoded size reported by the encoder, not the
				// 4096-byte capacity, so only the encoded bytes are sent.
				smsg.length		= buff_len;

				// send
				ei = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
				if (ei == 0) {
					disp_S16F27("S16F27 sent", ref info);
				}
				else
					formMain.OutLog("      S16F27 send request error");
			}
			else
				formMain.OutLog("    S16F27 Send - Encode Error");
			
			// Clear buffers 
			Marshal.FreeCoTaskMem(buffer);
			// The buffer and info are freed only after sending and logging, because smsg was built
			// on this buffer and disp_S16F27 reads info.
			LIB.DshFreeTCJ_CMD_INFO(ref info);

			return ei;
		}

		/* //////////////////////////////////////////////////////////
		recv_req()
		*/
		public static int recv_req(ref DSHMSG smsg, int trid) {
			int		ei;
			int		ack_cmd;
			int		buff_len = 0;
			INFO.TCJ_CMD_INFO	recv_info = new INFO.TCJ_CMD_INFO();

			// i-information from message received
			ei = API.DSH_DecodeS16F27(smsg.buffer, smsg.length, ref recv_info);
			if (ei == 0) {
				disp_S16F27("S16F27 rcvd", ref recv_info);
				ack_cmd = CJACK;
			}
			else {
				formMain.OutLog("----- S16F27 rcvd");
				formMain.OutLog("      DSH_DecodeS16F27() error");
				ack_cmd = CJNAK;
			}

			// Send Response(s)
			INFO.TCJ_CMD_ERR_INFO	sinfo = new INFO.TCJ_CMD_ERR_INFO();

			// Prepare info for S16F28: err_count=1
			LIB.DshInitTCJ_CMD_ERR_INFO(ref sinfo, ack_cmd, 1, ERR_CODE, ERR_TEXT);	// error(s) exists

			/////////////////////////////////////////
			// S16F28
			DSHMSG rmsg;
			rmsg			= new DSHMSG();
			IntPtr	buffer	= Marshal.AllocCoTaskMem(BUFF_SIZE);			// buffer for message

			comm_lib.set_dshmsg(ref rmsg, 
				16, 28, 0, buffer, BUFF_SIZE);

			API.DSH_EncodeS16F28(buffer, BUFF_SIZE, ref sinfo, ref buff_len);

			rmsg.length = buff_len;

			ei = HSMS.D_SendResponse(ref rmsg, trid);
			disp_TCJ_CMD_ERR("S16F28 sent", ref sinfo);

			// free buffers and etc
			Marshal.FreeCoTaskMem(buffer);
			LIB.DshFreeTCJ_CMD_ERR_INFO(ref sinfo);
			return ei;
		}

		/* //////////////////////////////////////////////////////////
		recv_rsp()
		*/
		public static int recv_rsp(ref DSHMSG smsg, int trid) {
			INFO.TCJ_CMD_ERR_INFO	erinfo = new INFO.TCJ_CMD_ERR_INFO();

			int ei = API.DSH_DecodeS16F28(smsg.buffer, smsg.length, ref erinfo);
			if (ei == 0) {
				disp_TCJ_CMD_ERR("S16F28 rcvd", ref erinfo);
			}
			else {
				formMain.OutLog("----- S16F28 rcvd");
				formMain.OutLog("      DSH_DecodeS16F27()");
			}

			return ei;
		}

		/// <summary>
		/// Reads cp_info as a single TCMD_PARA, so at most one parameter is shown. dsh_edit_vdval
		/// formats the value into a 256-byte scratch area using cpval_fmt. When cp_info is zero,
		/// only a placeholder line is logged.
		/// </summary>
		private static void disp_S16F27(string title, ref INFO.TCJ_CMD_INFO info) {
			IntPtr	str1	= Marshal.AllocCoTaskMem(256);
			INFO.TCMD_PARA	cmd_para;

			formMain.OutLog("----- " + title);
			formMain.OutLog("     cjid     = " + Marshal.PtrToStringAnsi(info.ctljobid));
			formMain.OutLog("     cj cmd   = " + info.cmd.ToString());

			if (info.cp_info != System.IntPtr.Zero) {
				cmd_para = (INFO.TCMD_PARA)Marshal.PtrToStructure(info.cp_info, typeof(INFO.TCMD_PARA));
				formMain.OutLog("     cpname   = " + Marshal.PtrToStringAnsi(cmd_para.cpname));
				LIB.dsh_edit_vdval(str1, cmd_para.cpval_fmt, cmd_para.cpval, 0);
				formMain.OutLog("     cpval    = " + Marshal.PtrToStringAnsi(str1));
			}
			else {
				formMain.OutLog("     ( no cmd parameter )");
			}

			Marshal.FreeCoTaskMem(str1);
		}

		/*
		disp_TCJ_CMD_ERR(
		*/
		private static void disp_TCJ_CMD_ERR(string title, ref INFO.TCJ_CMD_ERR_INFO erinfo) {
			formMain.OutLog("----- " + title);
			formMain.OutLog("     acka     = " + erinfo.acka.ToString());
			// acka is always logged. The error code and text are logged only when err_info points
			// to a TERR_INFO.
			if (erinfo.err_info != System.IntPtr.Zero) {
				INFO.TERR_INFO err_info;
				err_info	= (INFO.TERR_INFO)Marshal.PtrToStructure(erinfo.err_info, typeof(INFO.TERR_INFO));
				formMain.OutLog("     errcode  = " + err_info.errcode.ToString());
				formMain.OutLog("     errtext  = " + Marshal.PtrToStringAnsi(err_info.errtext));
			}
		}
	}
}
