using System;
using System.Runtime.InteropServices;
using Xunit;

namespace FendeVex.Tests
{
    // S6F1 S6F11 S6F15 S6F19 S6F23 S7F1 S7F3 S7F5: the button sends, the peer decodes, logs and answers,
    // the sender logs the reply. None of these classes branches on get_side().
    [Collection("link")]
    public class S6S7aJobTests
    {
        readonly LinkFixture f;
        public S6S7aJobTests(LinkFixture f) { this.f = f; }

        // each text list is waited for in order: what the sender logs on sending, what the peer logs,
        // what the sender logs on the reply
        [Theory]
        [InlineData("btnS6F1",
            new[] { "----- S6F1 sent-----", "traceid = TRID001", "simpln  = 1", "stime   = 2013071013450412", "sv count= 2", "1. 1", "2. 5" },
            new[] { "----- S6F1 rcvd-----", "traceid = TRID001", "simpln  = 1", "stime   = 2013071013450412", "sv count= 2", "1. 1", "2. 5",
                    "----- S6F2 sent", "ACK = 0" },
            new[] { "----- S6F2 rcvd", "ack  = 0" })]
        [InlineData("btnS6F11",
            new[] { "----- S6F11 sent", "ceid     = 100", "rp count = 1", "rpid     = 100", "v count  = 2", "2. 1" },
            new[] { "----- S6F11 rcvd", "ceid     = 100", "rp count = 1", "rpid     = 100", "v count  = 2", "2. 1",
                    "----- S6F12 sent", "ack = 0" },
            new[] { "----- S6F12 rcvd", "ack  = 0" })]
        [InlineData("btnS6F15",
            new[] { "----- S6F15 sent", "ceid  = 100" },
            new[] { "----- S6F15 rcvd", "ceid  = 100",
                    "----- S6F16 sent", "ceid     = 100", "rp count = 1", "rpid     = 100", "v count  = 2", "2. 1" },
            new[] { "----- S6F16 rcvd", "ceid     = 100", "rp count = 1", "rpid     = 100", "v count  = 2", "2. 1" })]
        [InlineData("btnS6F19",
            new[] { "----- S6F19 sent", "rpid  = 100" },
            new[] { "----- S6F19 rcvd", "rpid  = 100",
                    "----- S6F20 sent", "rpid      = 100", "vid count = 2", "2. 0x01" },
            new[] { "----- S6F20 rcvd", "vid count = 2", "2. 0x01" })]    // S6F20 carries no RPID
        [InlineData("btnS6F23",
            new[] { "----- S6F23 sent ei = 0", "rsdc  = 1" },
            new[] { "----- S6F23 rcvd", "rsdc  = 1", "----- S6F24 sent ei = 0", "RSDA  = 0" },
            new[] { "----- S6F24 rcvd ei = 0", "rsda  = 0" })]
        [InlineData("btnS7F1",
            new[] { "----- S7F1 sent", "ppid    = PPID100", "length  = 1000" },
            new[] { "----- S7F1 rcvd", "ppid    = PPID100", "length  = 1000", "----- S7F2 sent", "ack = 0" },
            new[] { "----- S7F2 rcvd", "ack  = 0" })]
        [InlineData("btnS7F3",
            new[] { "----- S7F3 sent", "ppid    = PPID100", "ppbody  = PPBODY-10000000" },
            new[] { "----- S7F3 rcvd", "ppid    = PPID100", "ppbody  = PPBODY-10000000", "----- S7F4 sent", "ack = 0" },
            new[] { "----- S7F4 rcvd", "ack  = 0" })]
        [InlineData("btnS7F5",
            new[] { "----- S7F5 sent", "ppid    = PPID100" },
            new[] { "----- S7F5 rcvd", "ppid    = PPID100", "----- S7F6 sent", "ppid    = PPID100", "ppbody  = PPBODY-10000000" },
            new[] { "----- S7F6 rcvd", "ppid    = PPID100", "ppbody  = PPBODY-10000000" })]
        public void ButtonSendsAndBothLogsShowMessageAndReply(string button, string[] sent, string[] peer, string[] reply)
        {
            f.Job(button, sent, peer, reply);
        }

        // the receivers answer NAK / log an error when a body doesn't fit the message
        [Fact]
        public void DecodersRejectABodyOfTheWrongShape()
        {
            IntPtr body = Marshal.AllocCoTaskMem(16), ppid = Marshal.AllocCoTaskMem(16);
            try
            {
                Marshal.Copy(new byte[] { 0x21, 0x01, 0x00 }, 0, body, 3);    // <B 0x00>, an S6F12 body
                INFO.TS6F11_CE_INFO ce = new INFO.TS6F11_CE_INFO();
                Assert.NotEqual(0, API.DSH_DecodeS6F11(body, 3, ref ce));
                Assert.Equal(IntPtr.Zero, ce.rp_list);
                uint length = 0;
                Marshal.Copy(new byte[] { 0x01, 0x02, 0x41, 0x01, 0x50 }, 0, body, 5);    // S7F1 without LENGTH
                Assert.NotEqual(0, API.DSH_DecodeS7F1(body, 5, ppid, ref length));
            }
            finally { Marshal.FreeCoTaskMem(body); Marshal.FreeCoTaskMem(ppid); }
        }
    }
}
