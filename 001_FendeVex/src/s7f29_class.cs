/*
 * Sends an S7F29 carrying a fixed length of 1000, answers an incoming S7F29 with an acknowledge
 * code, and decodes that acknowledge when it comes back, logging each step. Each sending path
 * allocates a 4096-byte unmanaged buffer for encoding and frees it before returning. recv_req
 * sends its reply whether or not decoding succeeded, with 0 after a successful decode and 1 after
 * a failed one.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
        class s7f29_class
        {
                /// <summary>
                /// Passed by ref to D_SendRequest, so it may be updated by the transport; as a
                /// static field, it carries over between send_req calls.
                /// </summary>
                static int trid_send = 0;
                /// <summary>
                /// The only payload value that send_req encodes and logs.
                /// </summary>
                static uint PP_LENGTH = 1000;
                const int BUFF_SIZE = 4096;
                static int ACK = 0;
                static int NAK = 1;

                //----------------------------------------------------
                // send S7F29
                //----------------------------------------------------
                public static int send_req()
                {
                        int i;
                        int length = 0;
                        DSHMSG smsg = new DSHMSG();
                        IntPtr ptmsg = Marshal.AllocCoTaskMem(BUFF_SIZE);

                        // set header
                        comm_lib.set_dshmsg(ref smsg, 7, 29, 1, ptmsg, BUFF_SIZE);

                        // encode S7F29
                        i = API.DSH_EncodeS7F29(ptmsg,
                                                BUFF_SIZE,
                                                PP_LENGTH,
                                                ref length);
                        // The send is attempted only if encoding returned 0; otherwise the
                        // encoder's code is returned.
                        if (i == 0) {                            
                                // send S7F29
                                smsg.length = length;
                                // Uses the encoded length set just above and the shared device
                                // number comm_lib.dvno.
                                i = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                                if (i == 0) {
                                        formMain.OutLog("----- S7F29 sent");
                                		formMain.OutLog("      length  = " + PP_LENGTH.ToString());
                                } else {
                                	    formMain.OutLog("      S7F29 send request error");
                                }
                        } else {
                                formMain.OutLog("    S7F29 Send - Encode Error");
                        }

                        // free mem
                        Marshal.FreeCoTaskMem(ptmsg);

                        // 0 only when both the encode and the send succeeded.
                        return i;
                }

                //----------------------------------------------------
                // receve S7F29
                //----------------------------------------------------
                public static int recv_req(ref DSHMSG smsg, int trid)
                {
                        int i;
                        int length = 0;
                        int ack;
                        // Receives the decoded length, which is logged only after a successful
                        // decode.
                        uint ppvalue = 0;

                        // decode S7F29
                        i = API.DSH_DecodeS7F29(smsg.buffer,
                                                smsg.length,
                                                ref ppvalue);
                        if (i == 0) {
                        	formMain.OutLog("----- S7F29 rcvd");
                        	formMain.OutLog("      length  = " + ppvalue.ToString());
                            ack = ACK;
                        } else {
                         	formMain.OutLog("----- S7F29 rcvd");
                        	formMain.OutLog("      DSH_DecodeS7F2() error");
                            ack = NAK;
                        }

                        // encode S7F2
                        DSHMSG rsmsg = new DSHMSG();
                        // Separate buffer for the reply; the header uses stream 7, function 30,
                        // and the body is encoded from the ack code alone.
                        IntPtr ptmsg = Marshal.AllocCoTaskMem(BUFF_SIZE);

                        // set header
                        comm_lib.set_dshmsg(ref rsmsg, 7, 30, 0, ptmsg, BUFF_SIZE);

                        // encode S7F30
                        API.DSH_EncodeS7F2(ptmsg,
                                        BUFF_SIZE,
                                        ack,
                                        ref length);

                        // send ack
                        rsmsg.length = length;
                        // Replies under the incoming trid and replaces the decode result, so the
                        // return value reflects only the send.
                        i = HSMS.D_SendResponse(ref rsmsg, trid);
                        formMain.OutLog("----- S7F2 sent");
                        formMain.OutLog("      ack = " + ack.ToString());

                        // free mem
                        Marshal.FreeCoTaskMem(ptmsg);

                        return i;
                }

                //---------------------------------------------------
                // recv S7F2
                //---------------------------------------------------
                public static int recv_rsp(ref DSHMSG smsg, int trid)
                {
                        int i;
                        int ack = 0;

                        i = API.DSH_DecodeS7F2(smsg.buffer,
                                               smsg.length, 
                                               ref ack);
                        // Only a successful decode is logged; on failure nothing is logged, and
                        // the decoder's code is returned.
                        if (i == 0) {
                        	 	formMain.OutLog("----- S7F2 rcvd");
                        	formMain.OutLog("      ack  = " + ack.ToString());
                        }

                        return i;
                }
        }
}
