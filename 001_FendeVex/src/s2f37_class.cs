/*
 * Builds, sends, receives and answers S2F37/S2F38 messages and writes each one to the log through
 * formMain.OutLog. send_req encodes the fixed ceid_list into a native buffer and sends it as a
 * request. recv_req decodes an incoming S2F37 and always answers with an S2F38 carrying ACK or
 * NAK. recv_rsp only decodes and logs the S2F38 answer. Each native buffer is allocated per call
 * and freed before the method returns.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;



namespace FendeVex
{
	class s2f37_class
	{
		private const int	BUFF_SIZE	= 4096;

		////  CEED
		private const int	CEED	= 1;

		////  define/set for TX-S2F37		
		private static int		trid_send	= 0;
		/// <summary>
		/// send_req passes this array with a literal count of 3 both to the encoder and to
		/// disp_S2F37, so changing the array length means changing both counts.
		/// </summary>
		private static uint[]	ceid_list	= new uint[]{2, 100, 15600};

		////  define/set for RX-S2F37
		private static int		ACK	= 0;
		/// <summary>
		/// recv_req puts one of these into S2F38: 0 when DSH_DecodeS2F37 succeeds, 1 when it fails.
		/// </summary>
		private static int		NAK	= 1;


		public static int send_req()
		{
			int						ret;
			int						size = 0;
			DSHMSG					tmp_msg = new DSHMSG();
			IntPtr					data_buf = Marshal.AllocCoTaskMem(BUFF_SIZE);

			//// set msg structure
			comm_lib.set_dshmsg(ref tmp_msg, 2, 37, 1, data_buf, BUFF_SIZE);


			//// encode s2f37
			ret = API.DSH_EncodeS2F37(data_buf, BUFF_SIZE, ceid_list, 3, 1, ref size);
			// A nonzero encode result skips sending and is returned unchanged; data_buf is still
			// freed below on both paths.
			if (ret == 0)
			{
				//// set message length
				tmp_msg.length = size;
				
				//// send the request
				ret = HSMS.D_SendRequest(comm_lib.dvno, ref tmp_msg, ref trid_send);
				if (ret == 0)
				{
					//// Display Send List
					disp_S2F37("S2F37 sent", ceid_list, 3, 1);
				}
				else
				{
					formMain.OutLog("      S2F37 send request error");
				}
			}
			else
			{
				formMain.OutLog("    S2F37 Send - Encode Error");
			}
			

			//// free send message
			Marshal.FreeCoTaskMem(data_buf);

			return ret;
		}



		public static int recv_req(ref DSHMSG smsg, int trid)
		{
			//// S2F37 request recevied
			////      1. Parse S2F37
			////      2. Send S2F38

			int						ret, ack;
			int						size = 0;
			// Receives up to 256 decoded CEIDs; count tells how many are valid, and disp_S2F37
			// reads only that many.
			uint[]					ceid_list = new uint[256];
			int						count = 0;
			int						ceed = 0;


			ret = API.DSH_DecodeS2F37(smsg.buffer, smsg.length, ceid_list, 256, ref count, ref ceed);
			if (ret == 0)
			{
				////  Display S2F37 Data
				disp_S2F37("S2F37 rcvd", ceid_list, count, ceed);
				ack = ACK;
			}
			else
			{
				formMain.OutLog("----- S2F37 rcvd");
				formMain.OutLog("      DSH_DecodeS2F37() error");
				ack = NAK;
			}



			////////////////////////////////
			////  Send Response
			DSHMSG					rmsg = new DSHMSG();
			IntPtr					rmsg_buf = Marshal.AllocCoTaskMem(BUFF_SIZE);

			// The reply is built and sent even when decoding failed, so the requester still gets
			// an S2F38, with NAK. The value returned is the D_SendResponse result, not the decode
			// result.
			comm_lib.set_dshmsg(ref rmsg, 2, 38, 0, rmsg_buf, BUFF_SIZE);

			API.DSH_EncodeS2F38(rmsg_buf, BUFF_SIZE, ack, ref size);
			rmsg.length = size;
			ret = HSMS.D_SendResponse(ref rmsg, trid);
	
			formMain.OutLog("----- S2F38 sent");
			formMain.OutLog("      ack = " + ack.ToString());

			Marshal.FreeCoTaskMem(rmsg_buf);

			return ret;
		}



		public static int recv_rsp(ref DSHMSG smsg, int trid)
		{
			//// S2F38 received
			//	 1. Parse S2F38, Do nothing

			int						ret;
			int						ack = 0;

			ret = API.DSH_DecodeS2F38(smsg.buffer, smsg.length, ref ack);
			if (ret == 0)
			{
				formMain.OutLog("----- S2F38 rcvd");
				formMain.OutLog("      ack  = " + ack.ToString());
			}

			return ret;
		}


		private static void disp_S2F37(string title, uint[] ceid_list, int count, int ceed)
		{
		    formMain.OutLog("----- " + title);
			formMain.OutLog("    ceed     = " + ceed.ToString());
		    formMain.OutLog("    ce count = " + count.ToString());
			for (int i=0; i<count; i++)
			{
		    	// With send_req's list this logs "1 ceid = 2", "2 ceid = 100" and "3 ceid =
		    	// 15600".
		    	formMain.OutLog("    " + (i + 1).ToString() + " ceid = " + ceid_list[i].ToString());
			}
		}
	}
}
