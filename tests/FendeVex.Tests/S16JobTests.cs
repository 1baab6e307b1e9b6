/*
 * Runs the stream 16 buttons as theory rows built from shared text arrays, and checks two native
 * decoders against a body of the wrong shape. Cat flattens a mix of single texts and arrays into
 * one ordered list, so the same field texts serve the sender's, the peer's and the reply's
 * expectations. Each row goes to LinkFixture.Job, which does the clicking and the waiting.
 */
using System;
using System.Runtime.InteropServices;
using Xunit;

namespace FendeVex.Tests
{
    // S16F5 S16F11 S16F15 S16F17 S16F19 S16F21 S16F27: the button sends, the peer decodes, logs and
    // answers, the sender logs the reply. None of these classes branches on get_side().
    [Collection("link")]
    public class S16JobTests
    {
        readonly LinkFixture f;
        public S16JobTests(LinkFixture f) { this.f = f; }

        /// <summary>
        /// Job request field texts shared by the S16F11 and S16F15 rows, which differ only in the
        /// message names.
        /// </summary>
        static readonly string[] Job = { "prjobid      = PJ1000", "mf           = 13", "car_count    = 1",
            "1. carid      = CARID001", "slot_count = 25", "1. slot_id = 1", "25. slot_id = 25", "prrecipemethod = 1",
            "rcpspec        = RCP100", "rcp para count = 2", "1. rcpparnm  = RCPPARA_1", "cpval     = PARAVAL-10000",
            "2. rcpparnm  = RCPPARA_2", "cpval     = PARAVAL-20000", "prprocessstart   = 1", "pauseevent count = 1", "1. ceid   = 100" };
        /// <summary>
        /// Acknowledge texts shared by the S16F6, S16F12 and S16F16 replies, checked on both the
        /// peer and the sender side.
        /// </summary>
        static readonly string[] JobAck = { "prjobid   = PJ1000", "acka      = 0", "err_count = 2",
            "1. errcode  = 3", "errtext  = ERROR-100", "2. errcode  = 3", "errtext  = ERROR-200" };
        static readonly string[] Cmd = { "prjobid      = PJ1000", "prcmdname    = ABORT", "cp_count     = 2",
            "1. attr_id  = CPNAME_1", "attr_val = CPVAL-10000", "2. attr_id  = CPNAMEA_2", "attr_val = CPVAL-20000" };
        static readonly string[] Deq = { "prjid count  = 2", "1. prjobid  = PJ1000", "2. prjobid  = PJ2000" };
        static readonly string[] DeqAck = { "prjid count  = 2", "1. prjobid  = PJ1000", "2. prjobid  = PJ2000",
            "acka      = 0", "err_count = 2", "1. errcode  = 2", "errtext  = ERROR-100", "2. errcode  = 3", "errtext  = ERROR-200" };
        static readonly string[] States = { "prj count  = 2", "1.  prjid = PJ1000", "state = 2", "2.  prjid = PJ2000", "state = 3" };
        static readonly string[] CjCmd = { "cjid     = CJ1000", "cj cmd   = 3", "cpname   = CP100", "cpval    = CJVAL1000" };
        static readonly string[] CjAck = { "acka     = 0", "errcode  = 5", "errtext  = ERROR_TEXT" };

        /// <summary>
        /// Takes strings and string arrays in argument order: Cat("----- S16F5 sent", Cmd) gives 8
        /// texts, the title and then Cmd's 7. A null part fails the string test and reaches
        /// AddRange as a null array, which throws, and any other type throws at the cast.
        /// </summary>
        static string[] Cat(params object[] parts)
        {
            var all = new System.Collections.Generic.List<string>();
            foreach (object p in parts) if (p is string) all.Add((string)p); else all.AddRange((string[])p);
            return all.ToArray();
        }

        // row: button, what the sender logs on sending, what the peer logs (request, reply sent),
        // what the sender logs on the reply; each list is waited for in order
        public static readonly TheoryData<string, string[], string[], string[]> Rows = new TheoryData<string, string[], string[], string[]>
        {
            { "btnS16F5", Cat("----- S16F5 sent", Cmd), Cat("----- S16F5 rcvd", Cmd, "----- S16F6 sent", JobAck), Cat("----- S16F6 rcvd", JobAck) },
            { "btnS16F11", Cat("----- S16F11 sent", Job), Cat("----- S16F11 rcvd", Job, "----- S16F12 sent", JobAck), Cat("----- S16F12 rcvd", JobAck) },
            { "btnS16F15", Cat("----- S16F15 sent", Job), Cat("----- S16F15 rcvd", Job, "----- S16F16 sent", JobAck), Cat("----- S16F16 rcvd", JobAck) },
            { "btnS16F17", Cat("----- S16F17 sent", Deq), Cat("----- S16F17 rcvd", Deq, "----- S16F18 sent", DeqAck), Cat("----- S16F18 rcvd", DeqAck) },
            { "btnS16F19", Cat("----- S16F19 sent"), Cat("----- S16F19 rcvd", "----- S16F20 sent", States), Cat("----- S16F20 rcvd", States) },
            { "btnS16F21", Cat("----- S16F21 sent"), Cat("----- S16F21 rcvd", "----- S16F22 sent", "space  = 128"), Cat("----- S16F22 rcvd", "space = 128") },
            { "btnS16F27", Cat("----- S16F27 sent", CjCmd), Cat("----- S16F27 rcvd", CjCmd, "----- S16F28 sent", CjAck), Cat("----- S16F28 rcvd", CjAck) },
        };

        /// <summary>
        /// S16F19 and S16F21 send no fields, so their sender lists hold only the title, and their
        /// peer lists go straight from the request title to the reply.
        /// </summary>
        [Theory]
        [MemberData(nameof(Rows))]
        public void ButtonSendsAndBothLogsShowMessageAndReply(string button, string[] sent, string[] peer, string[] reply)
        {
            f.Job(button, sent, peer, reply);
        }

        // the receivers log a decode error and answer NAK when a body doesn't fit the message
        [Fact]
        public void DecodersRejectABodyOfTheWrongShape()
        {
            // an S16F28 body: L,2 <BOOLEAN 0> L,0
            byte[] ack = { 0x01, 0x02, 0x25, 0x01, 0x00, 0x01, 0x00 };
            // Allocated to the body's exact size; the same 7 bytes go to both decoders.
            IntPtr body = Marshal.AllocCoTaskMem(ack.Length);
            try
            {
                Marshal.Copy(ack, 0, body, ack.Length);
                INFO.TCJ_CMD_INFO info = new INFO.TCJ_CMD_INFO();
                // With info zeroed beforehand, ctljobid staying IntPtr.Zero shows that the refused
                // decode set no job id pointer.
                Assert.NotEqual(0, API.DSH_DecodeS16F27(body, ack.Length, ref info));
                Assert.Equal(IntPtr.Zero, info.ctljobid);
                Assert.NotEqual(0, API.DSH_DecodeS16F19(body, ack.Length)); // S16F19 is header only
            }
            finally
            {
                // Freed in finally so a failing assertion doesn't leak it.
                Marshal.FreeCoTaskMem(body);
            }
        }
    }
}
