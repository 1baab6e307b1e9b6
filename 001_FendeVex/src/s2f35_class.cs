/*
 * Builds, sends and answers S2F35 messages that carry a list of CE links, each holding an id and a
 * list of rpids, together with their S2F36 acknowledge. send_req fills a three-entry TCE_LIST
 * through LIB calls, encodes it into an unmanaged buffer and sends it only when encoding returns
 * 0. recv_req decodes the incoming list, picks ACK or NAK from the decode status and replies with
 * S2F36 on both paths. recv_rsp decodes the reply's ack. Each method frees the buffers and lists
 * it creates before it returns.
 */
using System;
using FendeVex;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class s2f35_class
    {
        private const int BUFF_SIZE = 4096;

        private static int trid_send = 0;

        /// <summary>
        /// These are the two codes recv_req puts in S2F36: 0 after a good decode and 1 after a
        /// decode error.
        /// </summary>
        private static int ACK = 0;
        private static int NAK = 1;

        public static int send_req()
        {
            int i;
            int len = 0;
            INFO.TCE_LIST list = new INFO.TCE_LIST();
            DSHMSG smsg = new DSHMSG();

            IntPtr inBuff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            // Length starts as the whole 4096-byte capacity and is replaced by the encoded length
            // only if encoding succeeds.
            comm_lib.set_dshmsg(ref smsg, 2, 35, 1, inBuff, BUFF_SIZE);

            // The list is set up for 3 entries, indexes 0 to 2. Each index gets one
            // DshInitTCE_LINK call ending in a count of 1, followed by a single DshPutTCE_LINK for
            // that index.
            LIB.DshInitTCE_LIST(ref list, 3);
            LIB.DshInitTCE_LINK(ref list, 0, 2, 1);
            LIB.DshPutTCE_LINK(ref list, 0, 10);
            LIB.DshInitTCE_LINK(ref list, 1, 100, 1);
            LIB.DshPutTCE_LINK(ref list, 1, 100);
            LIB.DshInitTCE_LINK(ref list, 2, 15600, 1);
            LIB.DshPutTCE_LINK(ref list, 2, 15600);

            // On success len holds the encoded byte count, and it becomes smsg.length so that only
            // those bytes are sent.
            i = API.DSH_EncodeS2F35(inBuff, BUFF_SIZE, ref list, ref len);
            if (i == 0)
            {
                smsg.length = len;
                i = HSMS.D_SendRequest(comm_lib.dvno, ref smsg, ref trid_send);
                if (i == 0)
                {
                    disp_TCE_LIST("S2F35 sent", ref list);
                }
                else
                {
                    formMain.OutLog("      S2F35 send request error");
                }
            }
            else
            {
                formMain.OutLog("    S2F35 Send - Encode Error");
            }

            // Both releases run on every path, including encode and send failures.
            Marshal.FreeCoTaskMem(inBuff);
            LIB.DshFreeTCE_LIST(ref list);

            return i;
        }

        public static int recv_req(ref DSHMSG smsg, int trid)
        {
            int i;
            int len = 0;
            INFO.TCE_LIST list = new INFO.TCE_LIST();

            formMain.OutLog("----- S2F35 rcvd");
            // The list is filled by the decoder and is released at the end even when decoding
            // fails.
            i = API.DSH_DecodeS2F35(smsg.buffer, smsg.length, ref list);
            int ack;
            if (i == 0)
            {
                disp_TCE_LIST("S2F35 rcvd", ref list);
                ack = ACK;
            }
            else
            {
                formMain.OutLog("      DSH_DecodeS2F35() error");
                ack = NAK;
            }

            DSHMSG outMsg = new DSHMSG();
            IntPtr outBuff = Marshal.AllocCoTaskMem(BUFF_SIZE);
            comm_lib.set_dshmsg(ref outMsg, 2, 36, 0, outBuff, BUFF_SIZE);
            API.DSH_EncodeS2F36(outBuff, BUFF_SIZE, ack, ref len);
            outMsg.length = len;
            // The encode result above is not kept. The caller receives this send status.
            i = HSMS.D_SendResponse(ref outMsg, trid);
            formMain.OutLog("----- S2F36 sent");
            formMain.OutLog("      ack = " + ack.ToString());

            Marshal.FreeCoTaskMem(outBuff);
            LIB.DshFreeTCE_LIST(ref list);

            return i;
        }

        public static int recv_rsp(ref DSHMSG smsg, int trid)
        {
            int i;
            int ack = 0;

            i = API.DSH_DecodeS2F36(smsg.buffer, smsg.length, ref ack);
            if (i == 0)
            {
                formMain.OutLog("----- S2F36 rcvd");
                formMain.OutLog("      ack  = " + ack.ToString());
            }
            return i;
        }

        /// <summary>
        /// list.ce_list points to an unmanaged array of list.count pointers. Each pointer is
        /// marshalled into a TCE_LINK, and that link's rpid_list is copied as link.count ints. For
        /// example, the list built by send_req logs three entries, each followed by one rpid line.
        /// When the count is 0 or less, only the count line is printed.
        /// </summary>
        private static void disp_TCE_LIST(string title, ref INFO.TCE_LIST list)
        {
            int i, j;

            formMain.OutLog("----- " + title + " TCE_LIST -----");
            formMain.OutLog("    ce count = " + list.count.ToString());

            if (list.count > 0)
            {
                IntPtr[] ce_list = new IntPtr[list.count];

                INFO.TCE_LINK link = new INFO.TCE_LINK();

                Marshal.Copy(list.ce_list, ce_list, 0, list.count);
                for (i = 0; i < list.count; ++i)
                {
                    link = (INFO.TCE_LINK)Marshal.PtrToStructure(ce_list[i], typeof(INFO.TCE_LINK));
                    formMain.OutLog("    " + (i + 1).ToString() + " ceid = " + link.ceid.ToString());
                    formMain.OutLog("       # of link report = " + link.count.ToString());
                    if (link.count > 0)
                    {
                        int[] rpid_list = new int[link.count];
                        Marshal.Copy(link.rpid_list, rpid_list, 0, link.count);
                        for (j = 0; j < link.count; j++)
                        {
                            formMain.OutLog("       rpid = " + rpid_list[j].ToString());
                        }
                    }
                }
            }
        }
    }
}
