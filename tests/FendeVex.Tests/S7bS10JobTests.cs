/*
 * Drives each stream 7 process-program button and each stream 10 terminal-text button through the
 * shared link fixture. Each case hands its three expected text lists to the fixture's Job helper.
 * The test then feeds two decoders bodies that don't fit their messages. The expected texts for
 * S10F1 and S10F3 are built from one constant, so the sender's and peer's lines must match it
 * exactly. The rejection test reuses a single unmanaged buffer for both bodies and frees it in a
 * finally block, whether or not an assertion fails.
 */
using System;
using System.Runtime.InteropServices;
using Xunit;

namespace FendeVex.Tests
{
    // S7F17 S7F19 S7F23 S7F25 S7F27 S7F29 S10F1 S10F3 S10F5: the button sends, the peer decodes, logs
    // and answers, the sender logs the reply. None of these classes branches on get_side().
    [Collection("link")]
    public class S7bS10JobTests
    {
        /// <summary>
        /// Fixture instance shared with the other classes in the "link" collection. Tests in one
        /// collection are not run in parallel, so the fixture is not driven by two tests at once.
        /// </summary>
        readonly LinkFixture f;
        public S7bS10JobTests(LinkFixture f) { this.f = f; }

        /// <summary>
        /// Concatenated into the "term text = " lines of S10F1 and S10F3 for sender and peer alike.
        /// Changing it changes what those expected lines must read, not what the buttons send.
        /// </summary>
        const string TEXT = "This is a sample text.";

        // each text list is waited for in order: what the sender logs on sending, what the peer logs,
        // what the sender logs on the reply
        [Theory]
        [InlineData("btnS7F17",
            new[] { "----- S7F17 sent", "pp count = 3", "1. PPID100", "2. PPID200", "3. PPID300" },
            new[] { "----- S7F17 rcvd", "pp count = 3", "1. PPID100", "2. PPID200", "3. PPID300", "----- S7F18 sent", "ack = 0" },
            new[] { "----- S7F18 rcvd", "ack  = 0" })]
        [InlineData("btnS7F19",
            new[] { "----- S7F19 sent" },
            new[] { "----- S7F19 rcvd", "----- S7F20 sent", "pp count = 3", "1. PPID100", "3. PPID300" },
            new[] { "----- S7F20 rcvd", "pp count = 3", "1. PPID100", "2. PPID200", "3. PPID300" })]
        [InlineData("btnS7F23",
            new[] { "----- S7F23 sent", "ppid        = PPID100", "mdln        = MDLN100", "softrev     = SOFT100", "ccode_count = 2",
                    "1. ccode     = CCODE_1", "para count = 2", "1. para    = PARA_1", "2. para    = 1234",
                    "2. ccode     = CCODE_2", "para count = 2", "1. para    = PARA_2", "2. para    = 2345" },
            new[] { "----- S7F23 rcvd", "ppid        = PPID100", "mdln        = MDLN100", "softrev     = SOFT100", "ccode_count = 2",
                    "1. ccode     = CCODE_1", "para count = 2", "1. para    = PARA_1", "2. para    = 1234",
                    "2. ccode     = CCODE_2", "para count = 2", "1. para    = PARA_2", "2. para    = 2345",
                    "----- S7F24 sent", "ack = 0" },
            new[] { "----- S7F24 rcvd", "ack  = 0" })]
        [InlineData("btnS7F25",
            new[] { "----- S7F25 sent", "ppid    = PPID100" },
            new[] { "----- S7F25 rcvd", "ppid    = PPID100", "----- S7F26 sent", "ppid        = PPID100", "ccode_count = 2",
                    "1. ccode     = CCODE_1", "2. para    = 1234", "2. ccode     = CCODE_2", "2. para    = 2345" },
            new[] { "----- S7F26 rcvd", "ppid        = PPID100", "mdln        = MDLN100", "softrev     = SOFT100", "ccode_count = 2",
                    "1. ccode     = CCODE_1", "para count = 2", "1. para    = PARA_1", "2. para    = 1234",
                    "2. ccode     = CCODE_2", "para count = 2", "1. para    = PARA_2", "2. para    = 2345" })]
        [InlineData("btnS7F27",
            new[] { "----- S7F27 sent", "ppid      = PPID100", "err_count = 2", "1. ackc7a   = 1", "seq num  = 101", "errw7    = ERRW7_1",
                    "2. ackc7a   = 2", "seq num  = 202", "errw7    = ERRW7_2" },
            new[] { "----- S7F27 rcvd", "ppid      = PPID100", "err_count = 2", "1. ackc7a   = 1", "seq num  = 101", "errw7    = ERRW7_1",
                    "2. ackc7a   = 2", "seq num  = 202", "errw7    = ERRW7_2", "----- S7F28 sent" },
            new[] { "----- S7F28 rcvd" })]
        [InlineData("btnS7F29",
            new[] { "----- S7F29 sent", "length  = 1000" },
            new[] { "----- S7F29 rcvd", "length  = 1000", "----- S7F2 sent", "ack = 0" },
            new[] { "----- S7F2 rcvd", "ack  = 0" })]
        [InlineData("btnS10F1",
            new[] { "----- S10F1 sent", "tid       = 2", "term text = " + TEXT },
            new[] { "----- S10F1 rcvd", "tid       = 2", "term text = " + TEXT, "----- S10F2 sent", "ack = 0" },
            new[] { "----- S10F2 rcvd", "ack  = 0" })]
        [InlineData("btnS10F3",
            new[] { "----- S10F3 sent", "tid       = 2", "term text = " + TEXT },
            new[] { "----- S10F3 rcvd", "tid       = 2", "term text = " + TEXT, "----- S10F4 sent", "ack = 0" },
            new[] { "----- S10F4 rcvd", "ack  = 0" })]
        [InlineData("btnS10F5",
            new[] { "----- S10F5 sent", "tid        = 2", "text count = 3", "1. text = Check TERM_TEXT100-1000",
                    "2. text = Check TERM_TEXT100-2000", "3. text = Check TERM_TEXT100-3000" },
            new[] { "----- S10F5 rcvd", "tid        = 2", "text count = 3", "1. text = Check TERM_TEXT100-1000",
                    "2. text = Check TERM_TEXT100-2000", "3. text = Check TERM_TEXT100-3000", "----- S10F6 sent", "ack = 0" },
            new[] { "----- S10F6 rcvd", "ack  = 0" })]
        public void ButtonSendsAndBothLogsShowMessageAndReply(string button, string[] sent, string[] peer, string[] reply)
        {
            // The fixture's helper does the clicking and log waiting; the three arrays go to it
            // unchanged, in the order sent, peer, reply.
            f.Job(button, sent, peer, reply);
        }

        // the receivers answer NAK when a body doesn't fit the message
        [Fact]
        public void DecodersRejectABodyOfTheWrongShape()
        {
            // 16 bytes covers the longer of the two bodies (8 bytes). The second copy overwrites
            // the first, starting from offset 0.
            IntPtr body = Marshal.AllocCoTaskMem(16);
            try
            {
                Marshal.Copy(new byte[] { 0x01, 0x03, 0x41, 0x01, 0x50 }, 0, body, 5);    // L,3 <A "P"> and no more
                INFO.TS7F23_INFO info = new INFO.TS7F23_INFO();
                // The declared length is 5. So the rest of the 16-byte block, left over from the
                // allocation, lies outside the body the decoder is given.
                Assert.NotEqual(0, API.DSH_DecodeS7F23(body, 5, ref info));
                // A refused S7F23 must leave ppid at IntPtr.Zero, the value the new struct started
                // with, so no decoded identifier comes back.
                Assert.Equal(IntPtr.Zero, info.ppid);
                // This copy is 8 bytes long, so it fully overwrites the 5 bytes from the previous
                // copy.
                Marshal.Copy(new byte[] { 0x01, 0x02, 0x21, 0x01, 0x02, 0x41, 0x01, 0x54 }, 0, body, 8);    // S10F3's body
                INFO.TTERMTEXT_INFO text = new INFO.TTERMTEXT_INFO();
                // A body that belongs to S10F3 must still be refused by the S10F5 decoder; any
                // nonzero return passes.
                Assert.NotEqual(0, API.DSH_DecodeS10F5(body, 8, ref text));
                // As with ppid above, text_list has to stay at IntPtr.Zero after the refusal.
                Assert.Equal(IntPtr.Zero, text.text_list);
            }
            finally { Marshal.FreeCoTaskMem(body); }
        }
    }
}
