/*
 * Drives the stream 14 and 15 request buttons through the shared fixture, and calls two native
 * decoders directly with bodies they must refuse. Each theory row hands three ordered lists of log
 * texts to LinkFixture.Job, which does the clicking and the waiting, so the rows differ only in
 * data. The decoder test reuses one unmanaged buffer for both bodies and frees it in a finally
 * block, so a failing assertion still releases it.
 */
using System;
using System.Runtime.InteropServices;
using Xunit;

namespace FendeVex.Tests
{
    // S14F9 S14F11 S15F3 S15F5 S15F7 S15F9 S15F13 S15F17: the button sends, the peer decodes, logs and
    // answers, the sender logs the reply. None of these classes branches on get_side().
    [Collection("link")]
    public class S14S15JobTests
    {
        readonly LinkFixture f;
        /// <summary>
        /// Tests in one xUnit collection never run in parallel, so each row starts from the program
        /// state the previous test left.
        /// </summary>
        public S14S15JobTests(LinkFixture f) { this.f = f; }

        // each text list is waited for in order: what the sender logs on sending, what the peer logs,
        // what the sender logs on the reply
        [Theory]
        [InlineData("btnS14F9",
            new[] { "----- S14F9 sent", "objspec    = equipment", "objtype    = ControlJob", "attr count = 12", "objid    = CJ-001",
                    "1. CARD-01", "plan     = PLAN1", "25. 25", "dst carid = CARD-02", "25. 74", "ceid  = 15821",
                    "name   = RULE_NAME", "value  = CTRL VALUE", "status = 5", "value  = OUT_VALUE", "order mgmt   = 1",
                    "prjobid = PJ-001", "state    = 4", "true/false = 1", "state      = 3" },
            new[] { "----- S14F9 rcvd", "objspec    = equipment", "objtype    = ControlJob", "attr count = 12", "objid    = CJ-001",
                    "1. CARD-01", "plan     = PLAN1", "25. 25", "dst carid = CARD-02", "25. 74", "ceid  = 15821",
                    "name   = RULE_NAME", "value  = CTRL VALUE", "status = 5", "value  = OUT_VALUE", "order mgmt   = 1",
                    "prjobid = PJ-001", "state    = 4", "true/false = 1", "state      = 3",
                    "----- S14F10 sent", "objspec   = equipment", "objack = 0", "err_count = 0" },
            new[] { "----- S14F10 rcvd", "objspec   = equipment", "objack    = 0", "err_count = 0" })]
        [InlineData("btnS14F11",
            new[] { "----- S14F11 sent", "objspec    = ABCDEF", "attr count = 12", "plan     = PLAN1", "ceid  = 15829",
                    "value  = OUT_VALUE", "prjobid = PJ-001", "state      = 3" },
            new[] { "----- S14F11 rcvd", "objspec    = ABCDEF", "attr count = 12", "plan     = PLAN1", "ceid  = 15829",
                    "value  = OUT_VALUE", "prjobid = PJ-001", "state      = 3", "----- S14F12 sent", "objack = 0", "err_count = 0" },
            new[] { "----- S14F12 rcvd", "objack    = 0", "err_count = 0" })]
        [InlineData("btnS15F3",
            new[] { "----- S15F3 sent", "rmnsspec     = RCP100", "rmnscmd      = 2" },
            new[] { "----- S15F3 rcvd", "rmnsspec     = RCP100", "rmnscmd      = 2", "----- S15F4 sent", "rmack     = 0",
                    "err_count = 2", "1. errcode  = 3", "errtext  = ERROR-100", "2. errcode  = 3", "errtext  = ERROR-200" },
            new[] { "----- S15F4 rcvd", "rmack     = 0", "err_count = 2", "errtext  = ERROR-100", "errtext  = ERROR-200" })]
        [InlineData("btnS15F5",
            new[] { "----- S15F5 sent", "rmnsspec     = RCP100", "rmnsrmnewns  = RCP100A" },
            new[] { "----- S15F5 rcvd", "rmnsspec     = RCP100", "rmnsrmnewns  = RCP100A", "----- S15F6 sent", "rmack     = 0",
                    "err_count = 2", "errtext  = ERROR-200" },
            new[] { "----- S15F6 rcvd", "rmack     = 0", "err_count = 2", "errtext  = ERROR-100", "errtext  = ERROR-200" })]
        [InlineData("btnS15F7",
            new[] { "----- S15F7 sent", "objspec     = RCP100" },
            new[] { "----- S15F7 rcvd", "objspec     = RCP100", "----- S15F8 sent", "rmspace   = 1024", "rmack     = 0",
                    "err_count = 2", "errtext  = ERROR-200" },
            new[] { "----- S15F8 rcvd", "rmspace   = 1024", "rmack     = 0", "err_count = 2", "errtext  = ERROR-100", "errtext  = ERROR-200" })]
        [InlineData("btnS15F9",
            new[] { "----- S15F9 sent", "objspec     = RCP100" },
            new[] { "----- S15F9 rcvd", "objspec     = RCP100", "----- S15F10 sent", "rcptate   = 1", "rcpvers   = VER100",
                    "rmack     = 0", "err_count = 2", "errtext  = ERROR-200" },
            new[] { "----- S15F10 rcvd", "rcptate   = 1", "rcpvers   = VER100", "rmack     = 0", "err_count = 2", "errtext  = ERROR-200" })]
        [InlineData("btnS15F13",
            new[] { "----- S15F13 sent", "rcpupdt      = 0", "rcpspec      = RCP100", "rcpbody      = RCPBODY100020003000",
                    "attr count    = 2", "1. attr_id  = RCPPARA_1", "attr_val = PARAVAL-10000", "2. attr_id  = RCPPARA_2", "attr_val = PARAVAL-20000" },
            new[] { "----- S15F13 rcvd", "rcpupdt      = 0", "rcpspec      = RCP100", "rcpbody      = RCPBODY100020003000",
                    "attr count    = 2", "1. attr_id  = RCPPARA_1", "attr_val = PARAVAL-10000", "2. attr_id  = RCPPARA_2", "attr_val = PARAVAL-20000",
                    "----- S15F14 sent", "rmack     = 0", "err_count = 2", "errtext  = ERROR-200" },
            new[] { "----- S15F14 rcvd", "rmack     = 0", "err_count = 2", "errtext  = ERROR-100", "errtext  = ERROR-200" })]
        [InlineData("btnS15F17",
            new[] { "----- S15F17 sent", "objspec     = RCP100", "rcpseccode  = 1" },
            new[] { "----- S15F17 rcvd", "objspec     = RCP100", "rcpseccode  = 1", "----- S15F18 sent", "q_count   = 1",
                    "rcpbody   = RCPBODY100020003000", "r_count   = 0", "m_count   = 2", "rcpseqnum  = RCPSEC_100", "1. atrid    = RCPPARA_1",
                    "attrdata = PARAVAL-10000", "2. atrid    = RCPPARA_2", "attrdata = PARAVAL-20000", "rcpseqnum  = RCPSEC_200",
                    "2. atrid    = RCPPARA_4", "attrdata = PARAVAL-40000", "rmack     = 0", "err_count = 2", "2. errcode  = 7", "errtext  = ERR_TEXT9" },
            new[] { "----- S15F18 rcvd", "q_count   = 1", "rcpbody   = RCPBODY100020003000", "r_count   = 0", "m_count   = 2",
                    "rcpseqnum  = RCPSEC_100", "attrdata = PARAVAL-10000", "attrdata = PARAVAL-20000", "rcpseqnum  = RCPSEC_200",
                    "2. atrid    = RCPPARA_4", "attrdata = PARAVAL-40000", "rmack     = 0", "err_count = 2", "1. errcode  = 6",
                    "errtext  = ERR_TEXT6", "2. errcode  = 7", "errtext  = ERR_TEXT9" })]
        public void ButtonSendsAndBothLogsShowMessageAndReply(string button, string[] sent, string[] peer, string[] reply)
        {
            // All matching lives in the fixture's Job. A peer list also holds the reply the peer
            // sends, so it covers the peer's decoding and its answer. The lists name only the
            // texts they check: the S15F4 reply list has both errtext lines but no errcode line.
            f.Job(button, sent, peer, reply);
        }

        // the receivers log a decode error and answer NAK when a body doesn't fit the message
        [Fact]
        public void DecodersRejectABodyOfTheWrongShape()
        {
            // 32 bytes hold either body below: 19 bytes for the control-job body and 7 for the
            // acknowledge body.
            IntPtr body = Marshal.AllocCoTaskMem(32);
            try
            {
                // S14F9 with an attribute that is not a control job's: L,3 <A> <A> L,1 {L,2 <A "Bogus"> <A>}
                byte[] cj = { 0x01, 0x03, 0x41, 0x00, 0x41, 0x00, 0x01, 0x01, 0x01, 0x02, 0x41, 0x05, (byte)'B', (byte)'o', (byte)'g', (byte)'u', (byte)'s', 0x41, 0x00 };
                // Only cj.Length bytes are copied and passed, so the decoder never reads the
                // uninitialised rest of the 32-byte buffer.
                Marshal.Copy(cj, 0, body, cj.Length);
                // info starts with zeroed fields, so the check on attr_list below tells whether
                // the failed decode left a list behind.
                INFO.TCJ_INFO info = new INFO.TCJ_INFO();
                // A nonzero return is the refusal; zero would mean the body was accepted.
                Assert.NotEqual(0, API.DSH_DecodeS14F9(body, cj.Length, ref info));
                Assert.Equal(IntPtr.Zero, info.attr_list);

                // an S15F4 body given to the S15F8 decoder (RMSPACE missing)
                byte[] ack = { 0x01, 0x02, 0xA5, 0x01, 0x00, 0x01, 0x00 };
                // The second body overwrites the first 7 bytes; the stale bytes of the first body
                // lie past ack.Length and are not passed.
                Marshal.Copy(ack, 0, body, ack.Length);
                INFO.TRCP_S15F8_INFO sp = new INFO.TRCP_S15F8_INFO();
                // Only the return value is checked here; the S15F8 result struct is not inspected.
                Assert.NotEqual(0, API.DSH_DecodeS15F8(body, ack.Length, ref sp));
            }
            finally
            {
                // Freed in finally so a failed assertion doesn't leak the unmanaged block.
                Marshal.FreeCoTaskMem(body);
            }
        }
    }
}
