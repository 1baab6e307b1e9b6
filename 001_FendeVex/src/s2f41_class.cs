/*
 * Sends an S2F41 remote command named by RC_CMD with three name-value parameters, and answers any
 * incoming S2F41 with an S2F42. The reply's overall code is ACK or NAK depending on whether
 * decoding succeeded, and it always carries two per-parameter codes. recv_rsp decodes an S2F42 and
 * logs it. disp_S2F41 and disp_TRCMD_ERR walk the pointer lists returned by the library to log
 * each parameter or error entry. Each method frees its unmanaged buffer and library structure
 * before returning its last status, where 0 means success.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace FendeVex
{
	internal class s2f41_class
	{
		private static int trid_send =  0 ;

		/// <summary>
		/// RC_CMD plus the PARA1 to PARA3 and VALUE1 to VALUE3 pairs make up the whole S2F41 that
		/// send_req sends.
		/// </summary>
		private static string	RC_CMD = "PP-Select";
		private static string	PARA1	= "PARA1";
		private static string	PARA2	= "PARA2";
		private static string	PARA3	= "PARA3";
		private static string	VALUE1	= "VALUE1";
		private static string	VALUE2	= "VALUE2";
		private static string	VALUE3	= "VALUE3";

		/// <summary>
		/// recv_req picks ACK or NAK as the overall code. ACK1 and ACK2 are the per-parameter codes
		/// it always reports for PARA1 and PARA2.
		/// </summary>
		private static int	ACK = 0;
		private static int	NAK = 1;
		private static int	ACK1 = 1;
		private static int	ACK2 = 2;

		private const  int	BUFF_SIZE=4096;

		/* //////////////////////////////////////////////////////////
		send_req()
		*/
		public static int send_req() {
			int		ei;
			int		buff_len	= 0;

			// Prepare command info
			INFO.TRCMD_INFO i_reqinfo = new INFO.TRCMD_INFO();
			// The declared count of 3 matches the three Put calls that follow.
			LIB.DshInitTRCMD_INFO(ref i_reqinfo, RC_CMD, 3);	// command with 3 parameters

			// Each value's length is measured with DshStrLen, and all three parameters use format
			// code 16.
			LIB.DshPutTRCMD_INFO(ref i_reqinfo, 
				PARA1, 16, 
				LIB.DshStrLen(VALUE1), VALUE1);

			LIB.DshPutTRCMD_INFO(ref i_reqinfo, 
				PARA2, 16, 
				LIB.DshStrLen(VALUE2), VALUE2);

			LIB.DshPutTRCMD_INFO(ref i_reqinfo, 
				PARA3, 16, 
				LIB.DshStrLen(VALUE3), VALUE3);

			///////////////////////////////////////////////
			DSHMSG			smsg;
			smsg			= new DSHMSG();
			IntPtr	buffer	= Marshal.AllocCoTaskMem(BUFF_SIZE);	// buffer for encoding of S2F41 and sending

			comm_lib.set_dshmsg(ref smsg, 
				2, 41, 1, buffer, BUFF_SIZE);

			// ENCODE
			ei = API.DSH_EncodeS2F41(buffer, BUFF_SIZE, ref i_reqinfo, ref buff_len);
			if (ei == 0) {
				smsg.length		= buff_len;

				// send
				ei = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
				if (ei == 0) {
					disp_S2F41("S2F41 sent", ref i_reqinfo);
				}
				else
					formMain.OutLog("      S2F41 send request error");
			}
			else {
				formMain.OutLog("    S2F41 Send - Encode Error");
			}
			
			// Clear buffers 
			Marshal.FreeCoTaskMem(buffer);

			// The command info is freed after disp_S2F41 has read it, on both the success and
			// failure paths.
			LIB.DshFreeTRCMD_INFO(ref i_reqinfo);

			return ei;
		}

		/* //////////////////////////////////////////////////////////
		recv_req()
		*/
		public static int recv_req(ref DSHMSG smsg, int trid) {
			int		buff_len= 0;
			int		ei, ack_cmd;

			// i-information from message received
			INFO.TRCMD_INFO		recv_info = new INFO.TRCMD_INFO();
			ei = API.DSH_DecodeS2F41(smsg.buffer, smsg.length, ref recv_info);
			if (ei == 0) {
				disp_S2F41("S2F41 rcvd", ref recv_info);
				// Freed right after logging, since recv_info is not used again; the decode-failure
				// branch does not call this.
				LIB.DshFreeTRCMD_INFO(ref recv_info);
				ack_cmd = ACK;
			}
			else {
				formMain.OutLog("----- S2F41 rcvd");
				formMain.OutLog("      DSH_DecodeS2F41() error");
				ack_cmd = NAK;
			}

			// Send Response(s)
			INFO.TRCMD_HERR_INFO	sinfo = new INFO.TRCMD_HERR_INFO();

			// Prepare info for S2F42
			LIB.DshInitTRCMD_HERR_INFO(ref sinfo, ack_cmd, 2);	// with 2 parameters
			// Indexes 0 and 1 fill the two slots declared by Init. These two entries go out
			// unchanged whether the overall code is ACK or NAK.
			LIB.DshPutTRCMD_HERR_PARA(ref sinfo, 0, PARA1, ACK1);
			LIB.DshPutTRCMD_HERR_PARA(ref sinfo, 1, PARA2, ACK2);

			/////////////////////////////////////////
			// S2F42
			DSHMSG rmsg;
			rmsg			= new DSHMSG();

			// buffer for encoding of S2F42
			IntPtr	buffer	= Marshal.AllocCoTaskMem(BUFF_SIZE);	

			comm_lib.set_dshmsg(ref rmsg, 
				2, 42, 0, buffer, BUFF_SIZE);

			API.DSH_EncodeS2F42(buffer, BUFF_SIZE, ref sinfo, ref buff_len);

			rmsg.length = buff_len;

			// The status of the send becomes the method's result.
			ei = HSMS.D_SendResponse(ref rmsg, trid);

			disp_TRCMD_ERR("S2F42 sent", ref sinfo);

			Marshal.FreeCoTaskMem(buffer);
			LIB.DshFreeTRCMD_HERR_INFO(ref sinfo);

			return ei;
		}

		/* //////////////////////////////////////////////////////////
		recv_rsp()
		*/
		public static int recv_rsp(ref DSHMSG smsg, int trid) {
			INFO.TRCMD_HERR_INFO    erinfo = new INFO.TRCMD_HERR_INFO();

			int ei = API.DSH_DecodeS2F42(smsg.buffer, smsg.length, ref erinfo);
			if (ei == 0) {
				disp_TRCMD_ERR("S2F42 rcvd", ref erinfo);
				// The decoded structure is freed only when decoding succeeded.
				LIB.DshFreeTRCMD_HERR_INFO(ref erinfo);
			}
			else {
				formMain.OutLog("----- S2F42 rcvd");
				formMain.OutLog("      DSH_DecodeS2F42()");
			}

			return ei;
		}

		/*
		disp_S2F41(
		*/
		private static void disp_S2F41(string title, ref INFO.TRCMD_INFO info) {
			int		i;
			IntPtr	str1	= Marshal.AllocCoTaskMem(256);
			INFO.TRCMD_PARA	cmd_para;

			formMain.OutLog("----- " + title);
			formMain.OutLog("    rcmd      = " + Marshal.PtrToStringAnsi(info.rcmd));
			formMain.OutLog("    para_count= " + info.cp_count.ToString());

			// cp_list holds cp_count pointers, each to a TRCMD_PARA. They are copied into a
			// managed array and marshalled one by one.
			if (info.cp_count > 0) {
				IntPtr[] plist	= new IntPtr[info.cp_count];
				Marshal.Copy(info.cp_list, plist, 0, info.cp_count);
				for (i=0; i < info.cp_count; i++) {
					cmd_para = (INFO.TRCMD_PARA)Marshal.PtrToStructure(plist[i], typeof(INFO.TRCMD_PARA));

					formMain.OutLog("      " + (i+1).ToString() +
						". cpname = " + Marshal.PtrToStringAnsi(cmd_para.cpname));

					// A value is formatted and logged only when its format code is non-zero. str1
					// is the shared 256-byte scratch area for each value.
					if (cmd_para.cpval_fmt != 0) {
						LIB.dsh_edit_vdval(str1, cmd_para.cpval_fmt, cmd_para.cpval, 0);
						formMain.OutLog("         cpval  = " + Marshal.PtrToStringAnsi(str1));
					}
				}
			}

			Marshal.FreeCoTaskMem(str1);
		}

		/*
		disp_TRCMD_ERR(
		*/
		private static void disp_TRCMD_ERR(string title, ref INFO.TRCMD_HERR_INFO erinfo) {
			formMain.OutLog("----- " + title);
			formMain.OutLog("    hack      = " + erinfo.hcack.ToString());
			formMain.OutLog("    err_count = " + erinfo.err_count.ToString());

			// cpname_list holds err_count name pointers and cpack_list holds err_count ints, and
			// entry i of each belongs together. For the reply recv_req builds, this logs PARA1
			// with cpack 1 and PARA2 with cpack 2.
			if (erinfo.err_count > 0) {
				int	i;
				IntPtr[] plist	= new IntPtr[erinfo.err_count];
				Marshal.Copy(erinfo.cpname_list, plist, 0, erinfo.err_count);

				int[]	acklist	= new int[erinfo.err_count];
				Marshal.Copy(erinfo.cpack_list, acklist, 0, erinfo.err_count);

				for (i=0; i < erinfo.err_count; i++) {
					formMain.OutLog("      " + (i+1).ToString() +
						". cpname  = " + Marshal.PtrToStringAnsi(plist[i]));
					formMain.OutLog("         cpack   = " + acklist[i].ToString());
				}
			}
		}
	}
}
