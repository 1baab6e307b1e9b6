/*
 * Sends and answers SECS-II S3F27 access mode change requests and their S3F28 replies over HSMS,
 * logging each message. send_req asks for access mode MODE on ports 1 and 2. recv_req decodes an
 * incoming S3F27, picks CAACK or CANAK from whether decoding worked, and replies with S3F28
 * holding one fixed error entry for port 1. recv_rsp decodes and logs an S3F28. Native structures
 * are built and released through LIB calls, and each encode buffer is freed before returning.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex {

    internal class s3f27_class {
        /// <summary>
        /// Set by HSMS.D_SendRequest to the id of the latest request sent from send_req.
        /// </summary>
        private static int trid_send = 0;

        private const int BUFF_SIZE = 4096;
        /// <summary>
        /// Access mode and the two port IDs requested; PORT_COUNT is 2, matching the two ports put
        /// into the request.
        /// </summary>
        private static int MODE  = 1;
        private static int PTID_1 = 1;
        private static int PTID_2 = 2;
        private static int PORT_COUNT = 2;

        /// <summary>
        /// CAACK or CANAK becomes the reply's acknowledge code; the single error entry below is
        /// added to every reply either way.
        /// </summary>
        private static int CAACK = 0;
        private static int CANAK = 1;
        private static int ERR_CODE = 3;
        private static string ERR_TEXT = "ERROR-100";

// **************************************************************************
        public static int send_req()
        {
            int rc;
            int wlen = 0;
            INFO.TACCESS_INFO info = new INFO.TACCESS_INFO();
            DSHMSG  smsg = new DSHMSG();

            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            // Stream 3, function 27, flag 1 for a request; the reply in recv_req uses flag 0.
            comm_lib.set_dshmsg(ref smsg, 3, 27, 1, buff, BUFF_SIZE);

            LIB.DshInitTACCESS_INFO(ref info, MODE, PORT_COUNT);
            LIB.DshPutTACCESS_INFO(ref info, PTID_1);
            LIB.DshPutTACCESS_INFO(ref info, PTID_2);
            // A nonzero rc from encoding skips the send and is returned.
            rc = API.DSH_EncodeS3F27(buff, BUFF_SIZE, ref info, ref wlen);
            if(rc == 0) {
                smsg.length = wlen;
                rc = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if(rc == 0) {
                    // Logged before DshFreeTACCESS_INFO, which runs on every path.
                    disp_S3F27("S3F27 sent", ref info);
                }
                else {
                    formMain.OutLog("      S3F27 send request error");
                }
            }
            else {
                formMain.OutLog("    S3F27 Send - Encode Error");
            }

            Marshal.FreeCoTaskMem(buff);
            LIB.DshFreeTACCESS_INFO(ref info);

            return(rc);
        }

// **************************************************************************
        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int rc, wlen = 0;
            int caack;

            INFO.TACCESS_INFO rinfo = new INFO.TACCESS_INFO();

            rc = API.DSH_DecodeS3F27(smsg.buffer, smsg.length, ref rinfo);
            if(rc == 0) {
                disp_S3F27("S3F27 rcvd", ref rinfo);
                // Freed right after logging and only when decoding succeeded.
                LIB.DshFreeTACCESS_INFO(ref rinfo);
                caack = CAACK;
            }
            else {
                formMain.OutLog("----- S3F27 rcvd");
                formMain.OutLog("      DSH_DecodeS3F27() error");
                caack = CANAK;
            }

            INFO.TACCESS_ERR_INFO erinfo = new INFO.TACCESS_ERR_INFO();
            DSHMSG  ssmsg = new DSHMSG();

            IntPtr buff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            comm_lib.set_dshmsg(ref ssmsg, 3, 28, 0, buff, BUFF_SIZE);

            // Initialised with the chosen caack and a count of 1 for the one error entry put next.
            LIB.DshInitTACCESS_ERR_INFO(ref erinfo, caack, 1);
            LIB.DshPutTACCESS_ERR_INFO(ref erinfo, PTID_1, ERR_CODE, ERR_TEXT);
            API.DSH_EncodeS3F28(buff, BUFF_SIZE, ref erinfo, ref wlen);
            ssmsg.length = wlen;
            // Sent with the request's trid so the reply pairs with it; rc from here is what the
            // method returns, not the decode result.
            rc = HSMS.D_SendResponse(ref ssmsg, trid);
            disp_TACCESS_ERR("S3F28 sent", ref erinfo);

            Marshal.FreeCoTaskMem(buff);
            LIB.DshFreeTACCESS_ERR_INFO(ref erinfo);

            return(rc);
        }

// *************************************************************************
        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int rc;
            INFO.TACCESS_ERR_INFO erdinfo = new INFO.TACCESS_ERR_INFO();

            rc = API.DSH_DecodeS3F28(smsg.buffer, smsg.length, ref erdinfo);
            if(rc == 0) {
                disp_TACCESS_ERR("S3F28 rcvd", ref erdinfo);
            }
            else {
                formMain.OutLog("----- S3F28 rcvd");
                formMain.OutLog("      DSH_DecodeS3F28()");
            }

            return(rc);
        }

// **************************************************************************
        private static void disp_S3F27(string title, ref INFO.TACCESS_INFO info)
        {
            int i;
            int[] port_list;

            formMain.OutLog("----- " + title);
            formMain.OutLog("    access moce = " + info.accessmode.ToString());
            formMain.OutLog("    port count  = " + info.port_count.ToString());
            if(info.port_count > 0) {
                port_list = new int[info.port_count];
                // port_list is a native int array, so it is copied straight into int values.
                Marshal.Copy(info.port_list, port_list, 0, info.port_count);
                for(i = 0; i < info.port_count; i++) {
                    formMain.OutLog("      " + (i + 1).ToString() + ". port = " + port_list[i].ToString());
                }
            }

        }

// **************************************************************************
        private static void disp_TACCESS_ERR(string title, ref INFO.TACCESS_ERR_INFO erinfo)
        {
            int i;
            IntPtr[] err_list;
            INFO.TACCESS_ERR_PORT erport = new INFO.TACCESS_ERR_PORT();

            formMain.OutLog("----- " + title);
            formMain.OutLog("    caack     = " + erinfo.caack.ToString());
            formMain.OutLog("    err_count = " + erinfo.err_count.ToString());
            if(erinfo.err_count > 0) {
                err_list = new IntPtr[erinfo.err_count];
                // err_list is an array of pointers, each marshalled to a TACCESS_ERR_PORT that
                // gives the port, error code and a pointer to the error text.
                Marshal.Copy(erinfo.err_list, err_list, 0, erinfo.err_count);
                erport = new INFO.TACCESS_ERR_PORT();
                for(i = 0; i < erinfo.err_count; i++) {
                    erport = (INFO.TACCESS_ERR_PORT)Marshal.PtrToStructure(err_list[i], typeof(INFO.TACCESS_ERR_PORT));
                    formMain.OutLog("      " + (i + 1).ToString() + ". port     = " + erport.port.ToString());
                    formMain.OutLog("         errcode  = " + erport.errcode.ToString());
                    formMain.OutLog("         errtext  = " + Marshal.PtrToStringAnsi(erport.errtext));
                }
            }
        }
    }
    
}
