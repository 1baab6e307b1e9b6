/*
 * Sends and answers S3F17/S3F18 messages and logs each one. The S3F17 carries an action with a
 * Content attribute that lists a lot id and a substrate id per slot. send_req fills the slot
 * tables, builds TCACT_INFO with one TCACT_PARA, then encodes and sends it. recv_req decodes a
 * received S3F17 and always replies with an S3F18 carrying CAACK or CANAK plus one fixed error
 * entry, and recv_rsp decodes and logs an S3F18. The disp_ helpers walk the native pointer lists
 * inside these structures, so each structure is freed only after it has been displayed.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;



namespace FendeVex
{
	class s3f17_class
	{
		private const int	BUFF_SIZE			= 4096;

		//// define/set for TX-S3F17
		private static int		trid_send	= 0;
		private static string	CARID		= "CAR100";
		private static int		PORTID		= 1;
		private static int		ATR_COUNT	= 1;
		private static int		MAX_SLOT	= 25;
		/// <summary>
		/// Static initializers run in textual order, so MAX_SLOT is already 25 when this
		/// pointer-sized count and the two tables are created; changing MAX_SLOT afterwards would
		/// not resize them.
		/// </summary>
		private static IntPtr	MAX_SLOT_PTR= new IntPtr(MAX_SLOT);
		private static string[]	lotid_tab	= new string[MAX_SLOT];
		private static string[]	substid_tab	= new string[MAX_SLOT];


		//// define/set for RX-S3F17
		private static int		CAACK		= 0;
		private static int		CANAK		= 1;

		/// <summary>
		/// recv_req puts this code and ERR_TEXT into the single error entry of every S3F18 it
		/// sends, with CAACK as well as with CANAK.
		/// </summary>
		private static int		ERR_CODE	= 3;
		private static string	ERR_TEXT	= "ERROR-100";


		/// <summary>
		/// Slot i gets "LOTID-i" and "SUBSTID-i": slot 0 gets LOTID-0/SUBSTID-0 and slot 24 gets
		/// LOTID-24/SUBSTID-24. send_req calls this first because its put loop reads both tables.
		/// </summary>
		private static void setup_content_data()
		{
			for (int i=0; i<MAX_SLOT; i++)
			{
				lotid_tab[i]	= "LOTID-" + i.ToString();
				substid_tab[i]	= "SUBSTID-" + i.ToString();
			}
		}

		public static int send_req()
		{
			//// setup sample contents
			setup_content_data();


			int						ret;
			int						size = 0;
			
			INFO.TCACT_INFO			info = new INFO.TCACT_INFO();
			INFO.TCACT_PARA			para = new INFO.TCACT_PARA();
			
			DSHMSG					tmp_msg = new DSHMSG();
			IntPtr					data_buf = Marshal.AllocCoTaskMem(BUFF_SIZE);
			
			
			//// set msg structure
			comm_lib.set_dshmsg(ref tmp_msg, 3, 17, 1, data_buf, BUFF_SIZE);


			//// init TCACT_INFO - 11:"CarrierAttr"
			LIB.DshInitTCACT_INFO(ref info, 11, CARID, PORTID, ATR_COUNT);


			//// init TCACT_PARA - 5:"Content"
			LIB.DshInitTCACT_PARA(ref para, 5, MAX_SLOT_PTR);
			

			//// put TCACT_PARA - lotid/substid for each slot
			for (int i=0; i<MAX_SLOT; i++)
			{
				// Slot indexes 0 to MAX_SLOT-1 are filled, matching the slot count the parameter
				// was initialised with.
				LIB.DshPutTCACT_CONTENT(ref para, i, lotid_tab[i], substid_tab[i]);
			}
			LIB.DshPutTCACT_INFO(ref info, ref para);
			// para is freed after it has been put into info and before encoding. info itself stays
			// alive until encoding and logging are done.
			LIB.DshFreeTCACT_PARA(ref para);



			///////////////////////////////
			////  encode
			ret = API.DSH_EncodeS3F17(data_buf, BUFF_SIZE, ref info, ref size);
			if (ret == 0)
			{
				//// set message length
				tmp_msg.length = size;
				
				//// send the request
				ret = HSMS.D_SendRequest(comm_lib.dvno, ref tmp_msg, ref trid_send);
				if (ret == 0)
				{
					//// Display Send List
					disp_S3F17("S3F17 sent", ref info);
				}
				else
				{
					formMain.OutLog("      S3F17 send request error");
				}
			}
			else
			{
				formMain.OutLog("    S3F17 Send - Encode Error");
			}


			//// free send message
			Marshal.FreeCoTaskMem(data_buf);


			//// free TCACT_INFO
			LIB.DshFreeTCACT_INFO(ref info);


			return ret;
		}



		public static int recv_req(ref DSHMSG smsg, int trid)
		{
			//// S3F17 request recevied
			////      1. Parse S3F17

			int						ret, caack;
			int						size = 0;
			
			INFO.TCACT_INFO			tcinfo = new INFO.TCACT_INFO();

			ret = API.DSH_DecodeS3F17(smsg.buffer, smsg.length, ref tcinfo);
			if (ret == 0)
			{
				////  Display S3F17 Data
				disp_S3F17("S3F17 rcvd", ref tcinfo);
				// Freed only on a successful decode, after disp_S3F17 has read its contents.
				LIB.DshFreeTCACT_INFO(ref tcinfo);
				caack = CAACK;
			}
			else
			{
				formMain.OutLog("----- S3F17 rcvd");
				formMain.OutLog("      DSH_DecodeS3F17() error");
				caack = CANAK;
			}


			////////////////////////////////
			////  Send Response
			INFO.TCACT_ERR_INFO		erinfo = new INFO.TCACT_ERR_INFO();
			DSHMSG					rmsg = new DSHMSG();
			IntPtr					rmsg_buf = Marshal.AllocCoTaskMem(BUFF_SIZE);


			/////////////////////////////
			////  send S3F18
			comm_lib.set_dshmsg(ref rmsg, 3, 18, 0, rmsg_buf, BUFF_SIZE);

			// caack comes from the decode result above. The error count of 1 must match the single
			// DshPutTCACT_ERR_INFO call at index 0.
			LIB.DshInitTCACT_ERR_INFO(ref erinfo, caack, 1); ///// 1 : error count
			LIB.DshPutTCACT_ERR_INFO(ref erinfo, 0, ERR_CODE, ERR_TEXT);
			
			API.DSH_EncodeS3F18(rmsg_buf, BUFF_SIZE, ref erinfo, ref size);
			rmsg.length = size;
			// ret now holds the D_SendResponse result, and that is what recv_req returns.
			ret = HSMS.D_SendResponse(ref rmsg, trid);

			disp_TCACT_ERR("S3F18 sent", ref erinfo);


			Marshal.FreeCoTaskMem(rmsg_buf);
			LIB.DshFreeTCACT_ERR_INFO(ref erinfo);


			return ret;
		}


		public static int recv_rsp(ref DSHMSG smsg, int trid)
		{
			//// S3F18 received
			////	 1. Parse S3F18

			int						ret;

			INFO.TCACT_ERR_INFO		erinfo = new INFO.TCACT_ERR_INFO();

			ret = API.DSH_DecodeS3F18(smsg.buffer, smsg.length, ref erinfo);
			if (ret == 0)
			{
				disp_TCACT_ERR("S3F18 rcvd", ref erinfo);
				// Only a successful decode is logged in full and freed; a failed one logs just a
				// heading and the decoder name.
				LIB.DshFreeTCACT_ERR_INFO(ref erinfo);
			}
			else
			{
				formMain.OutLog("----- S3F18 rcvd");
				formMain.OutLog("      DSH_DecodeS3F18()");
			}

			return ret;
		}


		/// <summary>
		/// Logs the action, carid and attribute count, then copies cp_count native pointers out of
		/// cp_list and marshals each one to TCACT_PARA. Only the Content attribute prints its data:
		/// a TCACT_CONTENT whose lotid and substid arrays each hold count string pointers. For the
		/// message send_req builds, this prints attr count 1 and attr data count 25, then the pairs
		/// from LOTID-0/SUBSTID-0 to LOTID-24/SUBSTID-24. Every other attribute prints only its
		/// name.
		/// </summary>
		private static void disp_S3F17(string title, ref INFO.TCACT_INFO  info)
		{
			int						i;
			IntPtr					sptr = Marshal.AllocCoTaskMem(256);

		    formMain.OutLog("----- " + title);
		    formMain.OutLog("    action     = " + Marshal.PtrToStringAnsi(info.caction));
		    formMain.OutLog("    carid      = " + Marshal.PtrToStringAnsi(info.carspec));
		    formMain.OutLog("    attr count = " + info.cp_count.ToString());


			if (info.cp_count > 0)
			{
				IntPtr[]				sub_para_eptr = new IntPtr[info.cp_count];
				INFO.TCACT_PARA			sub_para = new INFO.TCACT_PARA();

				Marshal.Copy(info.cp_list, sub_para_eptr, 0, info.cp_count);
				for (i=0; i<info.cp_count; i++)
				{
					sub_para = (INFO.TCACT_PARA)(Marshal.PtrToStructure(sub_para_eptr[i], typeof(INFO.TCACT_PARA)));
					formMain.OutLog("      " + (i + 1).ToString() + ". attrname = " + Marshal.PtrToStringAnsi(sub_para.cattrid));
					switch (sub_para.attr_index)
					{
						case DEF.CACT_ATTR.Transfer_State:
							break;								
						case DEF.CACT_ATTR.Enable_Flag:
							break;								
						case DEF.CACT_ATTR.Port_Count:  
							break;
						case DEF.CACT_ATTR.Slot_Count:
							break;
						case DEF.CACT_ATTR.Cur_Port:
							break;
						case DEF.CACT_ATTR.Content:
							INFO.TCACT_CONTENT			content = new INFO.TCACT_CONTENT();
							content = (INFO.TCACT_CONTENT)(Marshal.PtrToStructure(sub_para.cattrdata, typeof(INFO.TCACT_CONTENT)));
							formMain.OutLog("        attr data count = " + content.count.ToString());
							if (content.count > 0)
							{
								IntPtr[]			lotptr = new IntPtr[content.count];
								IntPtr[]			substptr = new IntPtr[content.count];
		
								Marshal.Copy(content.lotid, lotptr, 0, content.count);
								Marshal.Copy(content.substid, substptr, 0, content.count);
								
								for (int j=0; j<content.count; j++)
								{
									formMain.OutLog("        " + (j + 1).ToString() + ". lotid   = " + Marshal.PtrToStringAnsi(lotptr[j]));
									formMain.OutLog("           substid = " + Marshal.PtrToStringAnsi(substptr[j]));
								}
							}

							break;

						case DEF.CACT_ATTR.Carrier_Type:
							break;
						case DEF.CACT_ATTR.Substrate_Type:
							break;
						case DEF.CACT_ATTR.Substrate_Size:
							break;
						case DEF.CACT_ATTR.Substrate_Thickness:
							break;
						case DEF.CACT_ATTR.Substrate_Notch:
							break;
						default:
							break;
					}
				}
			}
		}

		/// <summary>
		/// Copies err_count pointers from err_list and marshals each one to TERR_INFO. For the
		/// reply recv_req sends, this logs err_count 1, then errcode 3 and errtext ERROR-100.
		/// </summary>
		private static void disp_TCACT_ERR(string title, ref INFO.TCACT_ERR_INFO  erinfo)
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
