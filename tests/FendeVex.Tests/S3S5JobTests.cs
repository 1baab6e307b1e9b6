/*
 * Drives each stream 3 and stream 5 send button through the shared link fixture and checks the
 * texts that both ends write to their logs. It then calls the S3F27 decoder directly with a body
 * of the wrong shape. The theory notes how long both logs already are and clicks the button. It
 * then waits for the peer's texts in sequence, and for each of the sender's texts anywhere after
 * the starting point. Tests in the "link" collection share one fixture, and xUnit does not run
 * them in parallel with each other.
 */
using System;
using System.Runtime.InteropServices;
using Xunit;

namespace FendeVex.Tests
{
    // Stream 3 and 5 buttons (their classes don't look at the EQ/Host mode): the message goes to
    // the peer, which logs it and answers; the sender logs the reply.
    [Collection("link")]
    public class S3S5JobTests
    {
        /// <summary>
        /// The fixture instance xUnit passes to the constructor. Its sender and peer logs keep what
        /// earlier tests wrote, which is why the theory notes log lengths before acting.
        /// </summary>
        readonly LinkFixture f;
        public S3S5JobTests(LinkFixture f) { this.f = f; }

        // button, texts in the sender's log, texts in order in the peer's log
        [Theory]
        [InlineData("btnS3F17",
            new[] { "----- S3F17 sent", "    action     = ProceedWithCarrier", "    carid      = CAR100", "    attr count = 1",
                "      1. attrname = ContentMap", "        attr data count = 25", "        25. lotid   = LOTID-24", "           substid = SUBSTID-24",
                "----- S3F18 rcvd", "    caack     = 0", "      1. errcode  = 3", "         errtext  = ERROR-100" },
            new[] { "----- S3F17 rcvd", "    action     = ProceedWithCarrier", "    carid      = CAR100", "    attr count = 1",
                "      1. attrname = ContentMap", "        attr data count = 25", "        1. lotid   = LOTID-0", "           substid = SUBSTID-0",
                "        25. lotid   = LOTID-24", "           substid = SUBSTID-24",
                "----- S3F18 sent", "    caack     = 0", "    err_count = 1", "      1. errcode  = 3", "         errtext  = ERROR-100" })]
        [InlineData("btnS3F23",
            new[] { "----- S3F23 sent", "    action     = ReserveAtPort", "    group      = Group-1", "      1. paraname = PARA1", "         paraval  = PVAL100",
                "----- S3F24 rcvd", "    caack     = 0", "      1. errcode  = 3", "         errtext  = ERROR-100" },
            new[] { "----- S3F23 rcvd", "    action     = ReserveAtPort", "    group      = Group-1", "    para count = 1",
                "      1. paraname = PARA1", "         paraval  = PVAL100", "----- S3F24 sent", "    caack     = 0", "      1. errcode  = 3", "         errtext  = ERROR-100" })]
        [InlineData("btnS3F25",
            new[] { "----- S3F25 sent", "    action     = ReserveAtPort", "    port no    = 1", "      1. paraname = PARA1", "         paraval  = PVAL100",
                "----- S3F26 rcvd", "    caack     = 0", "      1. errcode  = 3", "         errtext  = ERROR-100" },
            new[] { "----- S3F25 rcvd", "    action     = ReserveAtPort", "    port no    = 1", "    para count = 1",
                "      1. paraname = PARA1", "         paraval  = PVAL100", "----- S3F26 sent", "    caack     = 0", "      1. errcode  = 3", "         errtext  = ERROR-100" })]
        [InlineData("btnS3F27",
            new[] { "----- S3F27 sent", "    access moce = 1", "    port count  = 2", "      2. port = 2",
                "----- S3F28 rcvd", "    caack     = 0", "      1. port     = 1", "         errcode  = 3", "         errtext  = ERROR-100" },
            new[] { "----- S3F27 rcvd", "    access moce = 1", "    port count  = 2", "      1. port = 1", "      2. port = 2",
                "----- S3F28 sent", "    caack     = 0", "    err_count = 1", "      1. port     = 1", "         errcode  = 3", "         errtext  = ERROR-100" })]
        [InlineData("btnS5F1",
            new[] { "----- S5F1 sent", "      alid     = 103", "      alcd     = 2", "      altx     = Chamber Pressure-2 Over", "      on/off   = 1",
                "----- S5F2 rcvd", "      ack  = 0" },
            new[] { "----- S5F1 rcvd", "      alid     = 103", "      alcd     = 2", "      altx     = Chamber Pressure-2 Over", "      on/off   = 1",
                "----- S5F2 sent", "      ack = 0" })]
        [InlineData("btnS5F3",
            new[] { "----- S5F3 sent", "      alid     = 103", "      aled     = 128", "----- S5F4 rcvd", "      ack  = 0" },
            new[] { "----- S5F3 rcvd", "      alid     = 103", "      aled     = 128", "----- S5F4 sent", "      ack = 0" })]
        [InlineData("btnS5F5",
            new[] { "----- S5F5 sent", "      alid count = 3", "        3. alid = 102",
                "----- S5F6 rcvd", "        1. alid    = 1", "           altx    = Chamber Temperature Over",
                "        3. alid    = 102", "           alcd    = 3", "           altx    = Chamber Pressure-2 Over" },
            new[] { "----- S5F5 rcvd", "      alid count = 3", "        1. alid = 1", "        2. alid = 101", "        3. alid = 102",
                "----- S5F6 sent", "      alid count = 3", "        1. alid    = 1", "           alcd    = 2", "           altx    = Chamber Temperature Over",
                "        2. alid    = 101", "           alcd    = 2", "           altx    = Chamber Pressure-1 Over",
                "        3. alid    = 102", "           alcd    = 3", "           altx    = Chamber Pressure-2 Over" })]
        public void ButtonSendsAndThePeerAnswers(string button, string[] log, string[] peerLog)
        {
            // Both lengths are read before the click, so a matching line left by an earlier test
            // in the collection can't satisfy this test's waits.
            int from = LinkFixture.Read(f.Log).Length, peerFrom = LinkFixture.Read(f.PeerLog).Length;
            // The click starts the exchange; everything after it only reads the two logs.
            f.Click(button);
            // Each call's return value becomes the start of the next search, so the peer texts
            // must appear in the order listed. For example, "        25. lotid   = LOTID-24" has
            // to come after "        1. lotid   = LOTID-0".
            foreach (string s in peerLog) peerFrom = LinkFixture.WaitLog(f.PeerLog, s, peerFrom);
            // The return value is dropped and every search starts again from the same point. So
            // the sender's texts are checked only for presence after the click, not for order.
            foreach (string s in log) LinkFixture.WaitLog(f.Log, s, from); // the reply may come before "sent" is logged
        }

        // recv_req of S3F27 answers CANAK when the decoder refuses the body: here L,2 <U1 1> <U1 2>
        [Fact]
        public void S3F27DecodeRefusesABodyOfAnotherShape()
        {
            byte[] body = { 0x01, 0x02, 0xA5, 0x01, 0x01, 0xA5, 0x01, 0x02 };
            // The decoder reads from unmanaged memory given as a pointer plus a byte count, so the
            // managed array is copied into a CoTaskMem block of exactly its length.
            IntPtr p = Marshal.AllocCoTaskMem(body.Length);
            Marshal.Copy(body, 0, p, body.Length);
            // A new struct starts with port_list at IntPtr.Zero, which the later assertion relies
            // on.
            INFO.TACCESS_INFO info = new INFO.TACCESS_INFO();
            // Any nonzero return counts as a refusal; the test does not tie it to a particular
            // error code.
            Assert.NotEqual(0, API.DSH_DecodeS3F27(p, body.Length, ref info));
            // A refused body must not hand back a port list, so port_list has to keep the zero
            // value it started with.
            Assert.Equal(IntPtr.Zero, info.port_list);
            // Frees the block from AllocCoTaskMem once the decoder has returned and the checks
            // have passed.
            Marshal.FreeCoTaskMem(p);
        }
    }
}
