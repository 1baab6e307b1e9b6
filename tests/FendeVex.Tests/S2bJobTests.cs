/*
 * Clicks each stream 2 button from S2F41 to S2F49 and waits for the expected texts in both logs,
 * then checks that the native S2F49 decoder refuses a body shaped for S2F41. The peer's log is
 * matched strictly in order. The sender's log is matched block by block: a "-----" title may lie
 * anywhere after the click, while the lines under it must follow it in order.
 */
using System;
using System.Runtime.InteropServices;
using Xunit;

namespace FendeVex.Tests
{
    // Stream 2 buttons S2F41 to S2F49 (none of their classes branches on the menu mode): the
    // message goes to the peer, which logs it and answers; the sender logs the reply.
    [Collection("link")]
    public class S2bJobTests
    {
        readonly LinkFixture f;
        /// <summary>
        /// Tests in one xUnit collection never run in parallel, so each row starts from the program
        /// state the previous test left.
        /// </summary>
        public S2bJobTests(LinkFixture f) { this.f = f; }

        // button, texts in the sender's log (in order after each "-----" block title), texts in
        // order in the peer's log
        [Theory]
        [InlineData("btnS2F41",
            new[] { "----- S2F41 sent", "    rcmd      = PP-Select", "    para_count= 3", "      1. cpname = PARA1", "         cpval  = VALUE1",
                "      3. cpname = PARA3", "         cpval  = VALUE3",
                "----- S2F42 rcvd", "    hack      = 0", "    err_count = 2", "      1. cpname  = PARA1", "         cpack   = 1",
                "      2. cpname  = PARA2", "         cpack   = 2" },
            new[] { "----- S2F41 rcvd", "    rcmd      = PP-Select", "    para_count= 3", "      1. cpname = PARA1", "         cpval  = VALUE1",
                "      2. cpname = PARA2", "         cpval  = VALUE2", "      3. cpname = PARA3", "         cpval  = VALUE3",
                "----- S2F42 sent", "    hack      = 0", "    err_count = 2", "      1. cpname  = PARA1", "         cpack   = 1",
                "      2. cpname  = PARA2", "         cpack   = 2" })]
        [InlineData("btnS2F43",
            new[] { "----- S2F43 sent", "    stream_count= 2", "      1. stream  = S5", "          F1", "      2. stream  = S6", "          F11",
                "----- S2F44 rcvd", "    rsack     = 0", "    err_count = 2", "      1. stream  = 5", "          strack     = 1",
                "          func count = 1", "        F1", "      2. stream  = 6", "          strack     = 2", "        F11" },
            new[] { "----- S2F43 rcvd", "    stream_count= 2", "      1. stream  = S5", "         func count = 1", "          F1",
                "      2. stream  = S6", "         func count = 1", "          F11",
                "----- S2F44 sent", "    rsack     = 0", "    err_count = 2", "      1. stream  = 5", "          strack     = 1", "        F1",
                "      2. stream  = 6", "          strack     = 2", "        F11" })]
        [InlineData("btnS2F45",
            new[] { "----- S2F45 sent", "    vid_count= 2", "      1. vid    = 8303", "       limitid_count = 3",
                "----- S2F46 rcvd", "    vlaack    = 0", "    err_count = 2", "      1. vid    = 8303", "         lvack   = 1", "         id count= 1",
                "           limit_id  = 11", "           limit_ack = 1", "      2. vid    = 8305", "         lvack   = 3",
                "           limit_id  = 55", "           limit_ack = 3" },
            new[] { "----- S2F45 rcvd", "    vid_count= 2", "      1. vid    = 8303", "       limitid_count = 3",
                "        limitid = 11", "        lowerdb = 10", "        upperdb = 50", "        limitid = 22", "        lowerdb = 51", "        upperdb = 70",
                "        limitid = 33", "        lowerdb = 71", "        upperdb = 100", "      2. vid    = 8305", "       limitid_count = 1",
                "        limitid = 55", "        lowerdb = 40", "        upperdb = 300",
                "----- S2F46 sent", "    vlaack    = 0", "    err_count = 2", "      1. vid    = 8303", "         lvack   = 1",
                "           limit_id  = 11", "           limit_ack = 1", "      2. vid    = 8305", "         lvack   = 3",
                "           limit_id  = 55", "           limit_ack = 3" })]
        [InlineData("btnS2F47",
            new[] { "----- S2F47 sent-----", "      1. 8303", "      2. 8305",
                "----- S2F48 rcvd", "    vid_count= 2", "      1. vid    = 8303", "        units   = ℃", "        format  = U2",
                "        min val = 15", "        max val = 100", "        limit_count = 3", "         limitid  = 11", "          lowerdb = 10",
                "          upperdb = 50", "         limitid  = 22", "          lowerdb = 51", "          upperdb = 70", "         limitid  = 33",
                "          lowerdb = 71", "          upperdb = 100", "      2. vid    = 8305", "        units   = ℃", "        min val = 25",
                "        max val = 300", "        limit_count = 1", "         limitid  = 55", "          lowerdb = 40", "          upperdb = 300" },
            new[] { "----- S2F47 rcvd-----", "      1. 8303", "      2. 8305",
                "----- S2F48 sent", "    vid_count= 2", "      1. vid    = 8303", "        min val = 15", "        max val = 100", "        limit_count = 3",
                "      2. vid    = 8305", "        min val = 25", "        max val = 300", "        limit_count = 1" })]
        [InlineData("btnS2F49",
            new[] { "----- S2F49 sent", "    objspec   = PP-OBJECT", "    rcmd      = PP-SELECT", "    cp_count  = 2",
                "----- S2F50 rcvd", "    hack      = 0", "    err_count = 2", "      1. cpname  = PP-CC011", "         cpack   = 1",
                "      2. cpname  = PP-CC022", "         cpack   = 2" },
            new[] { "----- S2F49 rcvd", "    objspec   = PP-OBJECT", "    rcmd      = PP-SELECT", "    cp_count  = 2",
                "      1. cpname = PP-CC011", "        val  =  RCP111", "      2. cpname = PP-CC022", "        val  =  RCP222",
                "----- S2F50 sent", "    hack      = 0", "    err_count = 2", "      1. cpname  = PP-CC011", "         cpack   = 1",
                "      2. cpname  = PP-CC022", "         cpack   = 2" })]
        public void ButtonSendsAndThePeerAnswers(string button, string[] log, string[] peerLog)
        {
            // Offsets are taken before the click so nothing logged earlier matches.
            int from = LinkFixture.Read(f.Log).Length, peerFrom = LinkFixture.Read(f.PeerLog).Length;
            f.Click(button);
            // Each returned position starts the next search, so the peer must log the request
            // block before the reply block.
            foreach (string s in peerLog) peerFrom = LinkFixture.WaitLog(f.PeerLog, s, peerFrom);
            // the reply may be logged before or amid the "sent" block
            int at = from;
            // A title is searched from from, and any other text from at, the position WaitLog
            // returned for the text before it. If "----- S2F42 rcvd" is logged before the "sent"
            // block ends, the title is still found from from, and "    hack      = 0" is then
            // looked for only after that title.
            foreach (string s in log) at = LinkFixture.WaitLog(f.Log, s, s.StartsWith("-----") ? from : at);
        }

        // recv_req of S2F49 answers NAK when the decoder refuses the body: here one of S2F41's shape
        [Fact]
        public void S2F49DecodeRefusesABodyOfAnotherShape()
        {
            byte[] body = { 0x01, 0x02, 0x41, 0x01, (byte)'X', 0x01, 0x00 }; // L,2 <A "X"> L,0
            IntPtr p = Marshal.AllocCoTaskMem(body.Length);
            Marshal.Copy(body, 0, p, body.Length);
            // info starts zeroed, so cp_list still being IntPtr.Zero after the refusal shows that
            // no parameter list was handed back.
            INFO.TERCMD_INFO info = new INFO.TERCMD_INFO();
            // A nonzero return means the decoder refused the body.
            Assert.NotEqual(0, API.DSH_DecodeS2F49(p, body.Length, ref info));
            Assert.Equal(IntPtr.Zero, info.cp_list);
            Marshal.FreeCoTaskMem(p);
        }
    }
}
