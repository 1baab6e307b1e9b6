/*
 * Sends an S7F3 with a fixed PPID and process program body, answers a received S7F3 with an S7F4
 * acknowledge, and decodes an S7F4 reply, logging each step through formMain.OutLog. Buffers come
 * from AllocCoTaskMem and are freed before each method returns, and the last request's transaction
 * id is kept in trid_send.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s7f3_class
    {
        private const int BUFF_SIZE=4096;
        private static int trid_send=0;
        private static string PPID = "PPID100";
        private static string PPBODY = "PPBODY-10000000";
        /// <summary>
        /// These are the values encoded into S7F4 by recv_req: ACK when decoding succeeded and NAK
        /// otherwise.
        /// </summary>
        private static int ACK=0;
        private static int NAK=1;

        public static int send_req()
        {
            int rv;
            int body_len=0;
            DSHMSG smsg=new DSHMSG();
        
            var body_buff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            comm_lib.set_dshmsg(ref smsg, 7, 3, 1, body_buff, BUFF_SIZE);
            
            rv=API.DSH_EncodeS7F3(body_buff, BUFF_SIZE, PPID, PPBODY, ref body_len);
            if (rv==0) {
                smsg.length=body_len;
                rv=HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (rv==0) {
                    formMain.OutLog("----- S7F3 sent");
                    formMain.OutLog("      ppid    = "+PPID);
                    formMain.OutLog("      ppbody  = "+PPBODY);
                }
                else {
                    formMain.OutLog(@"      S7F3 send request error");
                }
            }
            else {
                formMain.OutLog(@"    S7F3 Send - Encode Error");
            }

            Marshal.FreeCoTaskMem(body_buff);

            return rv;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int rv;
            int body_len=0;
            
            // a decoded field can never be longer than the message body it comes from
            int field_size = Math.Max(smsg.length, 0) + 1;
            // The +1 leaves room for a zero terminator, and the floors of 64 and 256 fix the size
            // for small messages. A length of 40 gives 41, so the buffers are 64 and 256; a length
            // of 1000 gives 1001 for both; a negative length gives 1.
            var ppid_buff = Marshal.AllocCoTaskMem(Math.Max(64, field_size));
            var ppbody_buff = Marshal.AllocCoTaskMem(Math.Max(256, field_size));


            rv=API.DSH_DecodeS7F3(smsg.buffer, smsg.length, ppid_buff, ppbody_buff);
            
            int ack_val;
            if (rv==0) {
                formMain.OutLog("----- S7F3 rcvd");
                formMain.OutLog("      ppid    = "+Marshal.PtrToStringAnsi(ppid_buff));
                formMain.OutLog("      ppbody  = "+Marshal.PtrToStringAnsi(ppbody_buff));
                ack_val = ACK;
            }
            else {
                formMain.OutLog("----- S7F3 rcvd");
                formMain.OutLog("      DSH_DecodeS7F3() error");            
                ack_val=NAK;
            }


            // The S7F4 is sent whether or not decoding succeeded; only the ack value differs.
            DSHMSG smsg_rsp=new DSHMSG();
        
            var body_buff = Marshal.AllocCoTaskMem(BUFF_SIZE) ;

            comm_lib.set_dshmsg(ref smsg_rsp, 7, 4, 0, body_buff, BUFF_SIZE);
            
            
            API.DSH_EncodeS7F4(body_buff, BUFF_SIZE, ack_val, ref body_len);
            smsg_rsp.length=body_len;
            // rv now holds the send result, which is what the method returns.
            rv=HSMS.D_SendResponse(ref smsg_rsp, trid);

            formMain.OutLog("----- S7F4 sent");
            formMain.OutLog("      ack = "+ack_val);


            Marshal.FreeCoTaskMem(ppid_buff);
            Marshal.FreeCoTaskMem(ppbody_buff);
            Marshal.FreeCoTaskMem(body_buff);
            return rv;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int rv;
            int ack_val=0;

            // Only a successful decode is logged, but the decode result is returned either way.
            rv=API.DSH_DecodeS7F4(smsg.buffer, smsg.length, ref ack_val);
            if (rv==0) {
                formMain.OutLog("----- S7F4 rcvd");
                formMain.OutLog("      ack  = "+ack_val);
            }

            return rv;
        }
    }

}
