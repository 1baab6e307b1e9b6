/*
 * Sends an S5F5 request for three fixed alarm ids, answers a received S5F5 with an S5F6 carrying
 * three fixed alarm entries, and decodes S5F6 replies, logging every step through formMain.OutLog.
 * Each sender allocates a body buffer with AllocCoTaskMem and points a DSHMSG at it through
 * comm_lib.set_dshmsg. It then encodes with an API.DSH_Encode call, sets the message length to the
 * encoded size, sends, and frees the buffer. The transaction id of the last request is kept in the
 * static trid_send.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s5f5_class
    {
        /// <summary>
        /// This is both the allocation size and the limit given to the encoders and to set_dshmsg,
        /// so these uses must stay equal.
        /// </summary>
        private const int BUFF_SIZE=4096;
        private static int trid_send=0;

        /// <summary>
        /// AL_COUNT is passed as the length of alid_list, so it must match the three ids in the
        /// array.
        /// </summary>
        private static int    AL_COUNT=3;
        private static uint[] alid_list=new uint[] {1,101,102};
    
        /// <summary>
        /// These codes and texts go into the S5F6 reply, paired with alid 1, 101 and 102 in
        /// recv_req.
        /// </summary>
        private static int  ALCD_AL_AlarmTempOver = 2;
        private static int  ALCD_AL_AlarmPressure_1_Low = 2;
        private static int  ALCD_AL_AlarmPressure_2_Low = 3;
        private static string ALTX_AL_AlarmTempOver = "Chamber Temperature Over";
        private static string ALTX_AL_AlarmPressure_1_Low = "Chamber Pressure-1 Over";
        private static string ALTX_AL_AlarmPressure_2_Low = "Chamber Pressure-2 Over";

        public static int send_req()
        {
            int rv;
            int body_len=0;

            var tal_buff = Marshal.AllocCoTaskMem(256);
            DSHMSG smsg=new DSHMSG();
        
            var body_buff = Marshal.AllocCoTaskMem(BUFF_SIZE);

            // Requests pass 1 as the third set_dshmsg argument and responses pass 0.
            comm_lib.set_dshmsg(ref smsg, 5, 5, 1, body_buff, BUFF_SIZE);
            
            
            rv=API.DSH_EncodeS5F5(body_buff, BUFF_SIZE, alid_list, AL_COUNT, ref body_len);
            if (rv==0) {
                // The length is set to the encoded body size rather than BUFF_SIZE.
                smsg.length=body_len;
                // D_SendRequest writes the transaction id into the shared trid_send.
                rv=HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (rv==0) {
                    disp_alid_list("S5F5 sent", alid_list, AL_COUNT);
                }
                else 
                    formMain.OutLog(@"      S5F5 send request error");
            }
            else {
                formMain.OutLog(@"    S5F5 Encode Error");
            }


            // Both buffers are freed on every path, whether encoding or sending succeeded or not.
            Marshal.FreeCoTaskMem(body_buff);
            Marshal.FreeCoTaskMem(tal_buff);

            return rv;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int rv;
            int body_len=0;
            

            // The 256 given to the decoder matches this array's size and caps how many ids are
            // read.
            uint[] rlist=new uint[256];
            int rcount=0;

            INFO.TAL_S5F6_LIST tl;
            tl=new INFO.TAL_S5F6_LIST();

            INFO.TAL_S5F1_INFO ti;
            ti=new INFO.TAL_S5F1_INFO();

            DSHMSG smsg_rsp=new DSHMSG();
            var body_buff = Marshal.AllocCoTaskMem(BUFF_SIZE) ;

            comm_lib.set_dshmsg(ref smsg_rsp, 5, 6, 0, body_buff, BUFF_SIZE);

            formMain.OutLog("----- S5F5 rcvd");
            rv=API.DSH_DecodeS5F5(smsg.buffer, smsg.length, 
                         rlist, 256, ref rcount);
            if (rv==0) {
                disp_alid_list("S5F5 rcvd", rlist, rcount);

                // The list is prepared for 3 entries, matching the three puts below.
                LIB.DshInitTAL_S5F6_LIST(ref tl, 3);

                // ti is reused for each entry: it is initialised, added to tl, then freed before
                // the next one.
                LIB.DshInitTAL_S5F1_INFO(ref ti, 1, ALCD_AL_AlarmTempOver, 
                                ALTX_AL_AlarmTempOver, 1);
                LIB.DshPutTAL_S5F6_LIST(ref tl, ref ti);
                LIB.DshFreeTAL_S5F1_INFO(ref ti);

                LIB.DshInitTAL_S5F1_INFO(ref ti, 101, ALCD_AL_AlarmPressure_1_Low,
                                ALTX_AL_AlarmPressure_1_Low, 1);
                LIB.DshPutTAL_S5F6_LIST(ref tl, ref ti);
                LIB.DshFreeTAL_S5F1_INFO(ref ti);

                LIB.DshInitTAL_S5F1_INFO(ref ti, 102, ALCD_AL_AlarmPressure_2_Low,
                                ALTX_AL_AlarmPressure_2_Low, 1);
                LIB.DshPutTAL_S5F6_LIST(ref tl, ref ti);
                LIB.DshFreeTAL_S5F1_INFO(ref ti);

                
                rv=API.DSH_EncodeS5F6(body_buff, BUFF_SIZE, ref tl, ref body_len);
                if (rv==0) {
                    smsg_rsp.length=body_len;
                    rv=HSMS.D_SendResponse(ref smsg_rsp, trid);
                    if (rv==0) {
                        disp_S5F6("S5F6 sent", ref tl);
                    }
                    else {
                        formMain.OutLog("      D_SendResponse() error ei = "+rv);
                    }
                }
                else {
                    formMain.OutLog(@"      DSH_EncodeS5F6() error");
                }
                // tl is freed after encoding whether or not the send succeeded.
                LIB.DshFreeTAL_S5F6_LIST(ref tl);
            }
            else {
                formMain.OutLog(@"      DSH_DecodeS5F5() error");
                // When decoding fails, an S5F6 with an empty list is still sent, so the request
                // gets a reply for its trid.
                LIB.DshInitTAL_S5F6_LIST(ref tl, 0);
                API.DSH_EncodeS5F6(body_buff, BUFF_SIZE, ref tl, ref body_len);
                smsg_rsp.length=body_len;
                rv=HSMS.D_SendResponse(ref smsg_rsp, trid);
                disp_S5F6("S5F6 sent", ref tl);
            }


            Marshal.FreeCoTaskMem(body_buff);
 
            // Returns the send result, or the encode error if encoding failed on the success path.
            return rv;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int rv;
            INFO.TAL_S5F6_LIST tl;
       
            tl=new INFO.TAL_S5F6_LIST();

            rv=API.DSH_DecodeS5F6(smsg.buffer, smsg.length, ref tl);
            if (rv==0) {
                disp_S5F6("S5F6 rcvd", ref tl);
                // tl is freed only after a successful decode.
                LIB.DshFreeTAL_S5F6_LIST(ref tl);
            }
            else {
                formMain.OutLog("----- S5F6 rcvd");
                formMain.OutLog("      S5F6 decode error");            
            }
            
            return rv;
        }
        

        private static void disp_alid_list(string title, uint[] list, int count)
        {
            int i;

            formMain.OutLog("----- "+title);
            formMain.OutLog("      alid count = "+count);
            for (i=0;i<count;i++) {
                formMain.OutLog("        "+(i+1)+". alid = "+list[i]);
            }
        }

        
        private static void disp_S5F6(string title, ref INFO.TAL_S5F6_LIST list)
        {
            int i;
            INFO.TAL_S5F1_INFO ti;
            // al_list is read as list.count pointers, each to a TAL_S5F1_INFO; a count of 0 logs
            // only the header lines.
            IntPtr[] tibuff=new IntPtr[list.count];
            Marshal.Copy(list.al_list, tibuff, 0, list.count);

            formMain.OutLog("----- "+title);
            formMain.OutLog("      alid count = "+list.count);
            for (i=0;i<list.count;i++) {
                ti=(INFO.TAL_S5F1_INFO)Marshal.PtrToStructure(
                                       tibuff[i], typeof(INFO.TAL_S5F1_INFO));
                formMain.OutLog("        "+(i+1)+". alid    = "+ti.alid);
                formMain.OutLog("           alcd    = "+ti.alcd);
                formMain.OutLog("           altx    = "
                                            + Marshal.PtrToStringAnsi(ti.altx));
            }
        }
    }
}
