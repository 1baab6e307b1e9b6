/*
 * Clicks each stream 1 button after choosing the host or equipment mode from the menu, then waits
 * for the expected texts in both logs; one more test calls the native S1F11 decoder directly with
 * a body it must refuse. The mode returns to EQ in a finally block, so a failed wait still leaves
 * later tests of the shared fixture in EQ mode.
 */
using System;
using System.Runtime.InteropServices;
using Xunit;

namespace FendeVex.Tests
{
    // Stream 1 buttons: the message goes to the peer (EQ mode), which logs it and answers; the
    // sender logs the reply.
    [Collection("link")]
    public class S1JobTests
    {
        readonly LinkFixture f;
        public S1JobTests(LinkFixture f) { this.f = f; }

        // button, menu mode to set first, texts in the sender's log, texts in order in the peer's log
        [Theory]
        [InlineData("btnS1F1", "menuHost",
            new[] { "----- S1F1 sent ei = 0", "----- S1F2 rcvd ei = 0", "      mdln = MODEL1 softrev = REV1.0" },
            new[] { "----- S1F1 rcvd", "----- S1F2 sent ei = 0" })]
        [InlineData("btnS1F3", "menuEQ",
            new[] { "----- S1F3 sent ei = 0", "----- S1F4 rcvd-----", "      1 2013070610000023", "      2 5", "      3 1" },
            new[] { "----- S1F3_rcvd-----", "      1. 8192", "      2. 8193", "      3. 8194", "----- S1F4 sent-----", "      1 2013070610000023", "      2 5", "      3 1" })]
        [InlineData("btnS1F11", "menuEQ",
            new[] { "----- S1F11 sent ei = 0", "----- S1F12 rcvd-----", "      1.  name  = SV_Clock", "      1.  units = 10ms",
                "      2.  name  = SV_CommunicationState", "      3.  name  = SV_ControlState", "      3.  units = state", "----- S1F12 rcvd ei = 0" },
            new[] { "----- S1F11_rcvd-----", "      1. 8192", "      2. 8193", "      3. 8194", "----- S1F12 sent-----", "      1.  name  = SV_Clock" })]
        [InlineData("btnS1F13", "menuHost",
            new[] { "----- S1F13 sent ei = 0", "      ack     = 0", "      mdln    = MODEL1", "      softrev = REV1.0", "----- S1F14 rcvd ei = 0" },
            new[] { "----- S1F13 rcvd", "      ack     = 0", "      mdln    = MODEL1", "      softrev = REV1.0", "----- S1F14 sent ei = 0" })]
        [InlineData("btnS1F15", "menuEQ",
            new[] { "----- S1F15 sent ei = 0", "----- S1F16 rcvd ei = 0", "      ack = 0" },
            new[] { "----- S1F15 rcvd", "----- S1F16 sent ei = 0", "      ACK  = 0" })]
        [InlineData("btnS1F17", "menuEQ",
            new[] { "----- S1F17 sent ei = 0", "----- S1F18 rcvd ei = 0", "      ack = 0" },
            new[] { "----- S1F17 rcvd", "----- S1F18 sent ei = 0", "      ACK  = 0" })]
        public void ButtonSendsAndThePeerAnswers(string button, string mode, string[] log, string[] peerLog)
        {
            // Both start offsets are taken before the mode click, so nothing logged earlier can
            // satisfy a wait.
            int from = LinkFixture.Read(f.Log).Length, peerFrom = LinkFixture.Read(f.PeerLog).Length;
            f.Click(mode);
            try
            {
                f.Click(button);
                // Each returned position becomes the start of the next peer search, so the peer's
                // texts must appear in the listed order.
                foreach (string s in peerLog) peerFrom = LinkFixture.WaitLog(f.PeerLog, s, peerFrom);
                foreach (string s in log) LinkFixture.WaitLog(f.Log, s, from); // the reply may come before "sent" is logged
            }
            finally
            {
                f.Click("menuEQ");
            }
        }

        // recv_req of S1F3/S1F11 answers L,0 when the decoder refuses the body: here L,1 <A "x">
        [Fact]
        public void S1F11DecodeRefusesABodyOfAnotherShape()
        {
            byte[] body = { 0x01, 0x01, 0x41, 0x01, (byte)'x' };
            IntPtr p = Marshal.AllocCoTaskMem(body.Length);
            Marshal.Copy(body, 0, p, body.Length);
            int count = 0;
            // The id array has room for 256 entries, and that capacity is passed with it; count is
            // filled by reference. A nonzero return is the refusal.
            Assert.NotEqual(0, API.DSH_DecodeS1F11(p, body.Length, new uint[256], 256, ref count));
            Marshal.FreeCoTaskMem(p);
        }
    }
}
