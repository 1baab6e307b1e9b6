/*
 * Sends and answers S3F25/S3F26 messages and logs each one. The S3F25 carries a port action with a
 * list of named, typed parameters. send_req builds a TPORT_INFO for one port with one parameter,
 * encodes and sends it, then frees the buffer and the structure. recv_req decodes an S3F25 and
 * always replies with an S3F26 built from a TCACT_ERR_INFO that holds CAACK or CANAK and one fixed
 * error entry. recv_rsp decodes and logs that reply.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;



namespace FendeVex
{
	class s3f25_class
	{
		private const int	BUFF_SIZE			= 4096;
		
		//// define/set for TX-S3F25		
		private static int		trid_send	= 0;
		private static string	ACTION		= "ReserveAtPort";
		private static int		PORT_NO		= 1;
		/// <summary>
		/// This is the parameter count given to DshInitTPORT_INFO, and it matches the one
		/// DshPutTPORT_INFO call in send_req.
		/// </summary>
		private static int		PARA_COUNT	= 1;
		private static string	PARA_NAME   = "PARA1";
		private static string	PARA_VAL	= "PVAL100";


		//// define/set for RX-S3F25
		private static int		CAACK		= 0;
		private static int		CANAK		= 1;

		private static int		ERR_CODE	= 3;
		private static string	ERR_TEXT	= "ERROR-100";


		public static int send_req()
		{
			int						ret;
			int						size = 0;
			
			INFO.TPORT_INFO			info = new INFO.TPORT_INFO();
			
			DSHMSG					tmp_msg = new DSHMSG();
			IntPtr					data_buf = Marshal.AllocCoTaskMem(BUFF_SIZE);
			

			//// set msg structure
			comm_lib.set_dshmsg(ref tmp_msg, 3, 25, 1, data_buf, BUFF_SIZE);
			


			//// init TPORT_INFO
			LIB.DshInitTPORT_INFO(ref info, ACTION, PORT_NO, PARA_COUNT);


			///// set TPORT_PARA - "PARA1"-"PVAL100"
			LIB.DshPutTPORT_INFO(ref info, PARA_NAME, 
							HSMS.ICODE_A, LIB.DshGetStrByteSize(PARA_VAL), PARA_VAL);

			
			
			//// encode s3f25
			ret = API.DSH_EncodeS3F25(data_buf, BUFF_SIZE, ref info, ref size);
			// On an encode failure nothing is sent and the nonzero code is returned. data_buf and
			// info are freed on every path.
			if (ret == 0)
			{
				//// set message length
				tmp_msg.length = size;
				
				
				//// send the request
				ret = HSMS.D_SendRequest(comm_lib.dvno, ref tmp_msg, ref trid_send);
				if (ret == 0)
				{
					// Logged only after a successful send and before info is freed, because
					// disp_S3F25 reads its native lists.
					disp_S3F25("S3F25 sent", ref info);
				}
				else
				{
					formMain.OutLog("      S3F25 send request error");
				}
			}
			else
			{
				formMain.OutLog("    S3F25 Send - Encode Error");
			}

			
			//// free send message
			Marshal.FreeCoTaskMem(data_buf);
			

			//// free TPORT_INFO
			LIB.DshFreeTPORT_INFO(ref info);
			

			return ret;
		}






		public static int recv_req(ref DSHMSG smsg, int trid)
		{
			//// S3F25 request recevied
			////      1. Parse S3F25

			int						ret, caack;
			int						size = 0;
			
			INFO.TPORT_INFO			tpinfo = new INFO.TPORT_INFO();

			ret = API.DSH_DecodeS3F25(smsg.buffer, smsg.length, ref tpinfo);
			if (ret == 0)
			{
				////  Display S3F25 Data
				disp_S3F25("S3F25 rcvd", ref tpinfo);
				// Freed only on success, after it has been displayed.
				LIB.DshFreeTPORT_INFO(ref tpinfo);
				caack = CAACK;
			}
			else
			{
				formMain.OutLog("----- S3F25 rcvd");
				formMain.OutLog("      DSH_DecodeS3F25() error");
				caack = CANAK;
			}


			////////////////////////////////
			////  Send Response
			INFO.TCACT_ERR_INFO		erinfo = new INFO.TCACT_ERR_INFO();
			DSHMSG					rmsg = new DSHMSG();
			IntPtr					rmsg_buf = Marshal.AllocCoTaskMem(BUFF_SIZE);

			comm_lib.set_dshmsg(ref rmsg, 3, 26, 0, rmsg_buf, BUFF_SIZE); 


			/////  init TCACT_ERR_INFO - error count is "1"
			LIB.DshInitTCACT_ERR_INFO(ref erinfo, caack, 1); ///// 1 : error count
			// Index 0 of the single error slot gets ERR_CODE 3 and ERR_TEXT, whether caack is
			// CAACK or CANAK.
			LIB.DshPutTCACT_ERR_INFO(ref erinfo, 0, ERR_CODE, ERR_TEXT);


			/////    send S3F26
			API.DSH_EncodeS3F26(rmsg_buf, BUFF_SIZE, ref erinfo, ref size);
			rmsg.length = size;
			// ret is replaced by the send result, so the return value reports only D_SendResponse.
			ret = HSMS.D_SendResponse(ref rmsg, trid);
			
			/////    Display S3F26
			disp_TPORT_ERR("S3F26 sent", ref erinfo);


			Marshal.FreeCoTaskMem(rmsg_buf);
			LIB.DshFreeTCACT_ERR_INFO(ref erinfo);

			return ret;
		}


		public static int recv_rsp(ref DSHMSG smsg, int trid)
		{
			//// S3F26 received
			////	 1. Parse S3F26

			int						ret;
			
			INFO.TCACT_ERR_INFO		erinfo = new INFO.TCACT_ERR_INFO();

			ret = API.DSH_DecodeS3F26(smsg.buffer, smsg.length, ref erinfo);
			if (ret == 0)
			{
				disp_TPORT_ERR("S3F26 rcvd", ref erinfo);
				LIB.DshFreeTCACT_ERR_INFO(ref erinfo);
			}
			else
			{
				formMain.OutLog("----- S3F26 rcvd");
				formMain.OutLog("      DSH_DecodeS3F26()");
			}

			return ret;
		}


		/// <summary>
		/// Logs the action, port number and parameter count, then copies pn_count pointers from
		/// pn_list and marshals each one to TPORT_PARA. Each value is rendered by dsh_edit_vdval
		/// from its format code into the 256-byte sptr buffer and read back as an ANSI string. For
		/// send_req's message this prints paraname PARA1 followed by its rendered value.
		/// </summary>
		private static void disp_S3F25(string title, ref INFO.TPORT_INFO info)
		{
			int						i;
			IntPtr					sptr = Marshal.AllocCoTaskMem(256);
			INFO.TPORT_PARA			sub_para = new INFO.TPORT_PARA();

			formMain.OutLog("----- " + title);
			formMain.OutLog("    action     = " + Marshal.PtrToStringAnsi(info.portaction));
			formMain.OutLog("    port no    = " + info.ptn.ToString());
			formMain.OutLog("    para count = " + info.pn_count.ToString());

			if (info.pn_count > 0)
			{
				IntPtr[]				sub_para_eptr = new IntPtr[info.pn_count];

				Marshal.Copy(info.pn_list, sub_para_eptr, 0, info.pn_count);
				for (i=0; i<info.pn_count; i++)
				{
					sub_para = (INFO.TPORT_PARA)(Marshal.PtrToStructure(sub_para_eptr[i], typeof(INFO.TPORT_PARA)));
					formMain.OutLog("      " + (i + 1).ToString() + ". paraname = " + Marshal.PtrToStringAnsi(sub_para.paramname));
					LIB.dsh_edit_vdval(sptr, sub_para.pval_fmt, sub_para.paramval, 0);
					formMain.OutLog("         paraval  = " + Marshal.PtrToStringAnsi(sptr));
				}
			}
		}

		/// <summary>
		/// Uses the same layout as the S3F18 log: caack, err_count, then each TERR_INFO reached
		/// through err_list. The reply from recv_req shows one entry, errcode 3 with ERROR-100.
		/// </summary>
		private static void disp_TPORT_ERR(string title, ref INFO.TCACT_ERR_INFO  erinfo)
		{
			formMain.OutLog("----- " + title);
			formMain.OutLog("    caack     = " + erinfo.caack.ToString());
			formMain.OutLog("    err_count = " + erinfo.err_count.ToString());

			if (erinfo.err_count > 0)
			{
				IntPtr[]				eptr = new IntPtr[erinfo.err_count];
				INFO.TERR_INFO			einfo = new INFO.TERR_INFO();

				Marshal.Copy(erinfo.err_list, eptr, 0, erinfo.err_count);

				for (int i=0; i<erinfo.err_count; i++)
				{
					einfo = (INFO.TERR_INFO)(Marshal.PtrToStructure(eptr[i], typeof(INFO.TERR_INFO)));
					formMain.OutLog("      " + (i + 1).ToString() + ". errcode  = " + einfo.errcode.ToString());
					formMain.OutLog("         errtext  = " + Marshal.PtrToStringAnsi(einfo.errtext));
				}
			}
		}
	}
}
