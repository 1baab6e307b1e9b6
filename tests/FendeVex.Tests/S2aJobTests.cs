/*
 * Clicks each stream 2 button from S2F13 to S2F37 and waits for its texts in both the sender's and
 * the peer's log, then checks that the native S2F31 decoder refuses a time of the wrong length.
 * The peer's texts are matched in strict order, but every sender text is searched from the same
 * start offset. The mode menu is not touched, so the tests run in whatever mode the fixture holds.
 */
using System;
using System.Runtime.InteropServices;
using Xunit;

namespace FendeVex.Tests
{
    // Stream 2 buttons S2F13 to S2F37 (none of their classes branches on the menu mode): the
    // message goes to the peer, which logs it and answers; the sender logs the reply.
    [Collection("link")]
    public class S2aJobTests
    {
        readonly LinkFixture f;
        /// <summary>
        /// Tests in one xUnit collection never run in parallel, so each row starts from the program
        /// state the previous test left.
        /// </summary>
        public S2aJobTests(LinkFixture f) { this.f = f; }

        // button, texts in the sender's log, texts in order in the peer's log
        [Theory]
        [InlineData("btnS2F13",
            new[] { "----- S2F13 sent ei = 0", "----- S2F14 rcvd-----", "      1 MDLN10", "      2 1", "      3 5" },
            new[] { "----- S2F13_rcvd-----", "      1. 1", "      2. 4", "      3. 5", "----- S2F14 sent-----", "      1 MDLN10", "      2 1", "      3 5" })]
        [InlineData("btnS2F15",
            new[] { "----- S2F15 sent", "      1 MDLN10", "      2 1", "      3 5", "----- S2F16 rcvd", "      ack  = 0" },
            new[] { "----- S2F15 rcvd", "      1 MDLN10", "      2 1", "      3 5", "----- S2F16 sent", "      ACK = 0" })]
        [InlineData("btnS2F23",
            new[] { "----- S2F23 sent  ----------", "    traceid = TRACEID_01", "----- S2F24 rcvd", "      ack = 0" },
            new[] { "----- S2F23 rcvd  ----------", "    traceid = TRACEID_01", "    dsper   = 00000100", "    totsmp  = 9", "    repgsz  = 3",
                "    sv count= 2", "      svid = 8193", "      svid = 8194", "----- S2F24 sent", "     ack = 0" })]
        [InlineData("btnS2F29",
            new[] { "----- S2F29 sent ei = 0", "----- S2F30 rcvd-----", "     name count = 3", "      1 name   = EC_Mdln", "         nominal = MODEL10",
                "         units   = string", "      2 name   = EC_InitControlState", "         format  = U1", "         max     = 3", "         units   = ctrlst",
                "      3 name   = EC_InitCommState", "         format  = U2", "         max     = 5", "         units   = commst" },
            new[] { "----- S2F29_rcvd-----", "      1. 1", "      2. 4", "      3. 5", "----- S2F30 sent-----", "     name count = 3",
                "      1 name   = EC_Mdln", "         format  = A", "         nominal = MODEL10", "         units   = string",
                "      2 name   = EC_InitControlState", "         min     = 0", "         max     = 3", "         nominal = 0",
                "      3 name   = EC_InitCommState", "         min     = 0", "         max     = 5", "         nominal = 0" })]
        [InlineData("btnS2F31",
            new[] { "----- S2F31 sent ei = 0", "      DateTime = 20", "----- S2F32 rcvd", "      ack  = 0" },
            new[] { "----- S2F31 rcvd", "      Date/Time = 20", "----- S2F32 sent", "      ack = 0" })]
        [InlineData("btnS2F33",
            new[] { "----- S2F33 sent TRP_LIST -----", "    rp count = 3", "----- S2F34 rcvd", "      ack  = 0" },
            new[] { "----- S2F33 rcvd TRP_LIST -----", "    rp count = 3", "    1 rpid = 10", "       # of link V = 1", "       vid = 8192",
                "    2 rpid = 100", "       # of link V = 2", "       vid = 8192", "       vid = 8194",
                "    3 rpid = 15600", "       # of link V = 2", "       vid = 8192", "       vid = 8198", "----- S2F34 sent", "      ack = 0" })]
        [InlineData("btnS2F35",
            new[] { "----- S2F35 sent TCE_LIST -----", "    ce count = 3", "----- S2F36 rcvd", "      ack  = 0" },
            new[] { "----- S2F35 rcvd TCE_LIST -----", "    ce count = 3", "    1 ceid = 2", "       # of link report = 1", "       rpid = 10",
                "    2 ceid = 100", "       rpid = 100", "    3 ceid = 15600", "       rpid = 15600", "----- S2F36 sent", "      ack = 0" })]
        [InlineData("btnS2F37",
            new[] { "----- S2F37 sent", "    ceed     = 1", "----- S2F38 rcvd", "      ack  = 0" },
            new[] { "----- S2F37 rcvd", "    ceed     = 1", "    ce count = 3", "    1 ceid = 2", "    2 ceid = 100", "    3 ceid = 15600",
                "----- S2F38 sent", "      ack = 0" })]
        public void ButtonSendsAndThePeerAnswers(string button, string[] log, string[] peerLog)
        {
            // Offsets are taken before the click so only text written in answer to it counts.
            int from = LinkFixture.Read(f.Log).Length, peerFrom = LinkFixture.Read(f.PeerLog).Length;
            f.Click(button);
            // Each returned position starts the next search, so the peer must log its request
            // lines before its reply lines, each in the listed order.
            foreach (string s in peerLog) peerFrom = LinkFixture.WaitLog(f.PeerLog, s, peerFrom);
            foreach (string s in log) LinkFixture.WaitLog(f.Log, s, from); // the reply may come before "sent" is logged
        }

        // recv_req of S2F31 answers NAK when the decoder refuses the body: here a TIME of 4 characters
        [Fact]
        public void S2F31DecodeRefusesATimeOfAnotherLength()
        {
            byte[] body = { 0x41, 0x04, (byte)'2', (byte)'0', (byte)'2', (byte)'6' };
            // time is a separate 64-byte output buffer for the decoded time, apart from the 6-byte
            // body.
            IntPtr p = Marshal.AllocCoTaskMem(body.Length), time = Marshal.AllocCoTaskMem(64);
            Marshal.Copy(body, 0, p, body.Length);
            // A nonzero return is the refusal; the contents of time are not checked.
            Assert.NotEqual(0, API.DSH_DecodeS2F31(p, body.Length, time));
            Marshal.FreeCoTaskMem(p);
            Marshal.FreeCoTaskMem(time);
        }
    }
}
