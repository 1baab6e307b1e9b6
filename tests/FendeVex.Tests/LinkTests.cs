/*
 * Drives the running main form and the fixture's peer process through the shared LinkFixture, then
 * checks both log files and the form's controls. Before an action, each check takes the log's
 * current length as its start, so only text written after the action counts. Tests that close the
 * program start it again before they end, so the next test in the "link" collection finds a linked
 * program.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Xunit;

namespace FendeVex.Tests
{
    // Start, link, menus and the log window of the C# program, with the peer as a second process.
    [Collection("link")]
    public class LinkTests
    {
        readonly LinkFixture f;
        /// <summary>
        /// Tests in one xUnit collection never run in parallel, so each test sees the program state
        /// the previous one left.
        /// </summary>
        public LinkTests(LinkFixture f) { this.f = f; }

        [Fact]
        public void StartsAndLinksWithThePeer()
        {
            foreach (string log in new[] { f.Log, f.PeerLog })
            {
                string s = LinkFixture.Read(log);
                // Multiline lets ^ match at each line start; after the time stamp, this line needs
                // two spaces where the next one has " !! ".
                Assert.Matches(new Regex(@"^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\.\d{3}  setup_dshdr2\(\) completed", RegexOptions.Multiline), s);
                Assert.Matches(new Regex(@"^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\.\d{3} !! ○ HSMS selected", RegexOptions.Multiline), s);
            }
            ToolStripItem state = f.Control<ToolStripItem>("menuHSMSState");
            // Control properties are read through Form.Invoke so the read runs on the form's UI
            // thread, as Windows Forms requires.
            Assert.Equal("● (selected)", (string)f.Form.Invoke(new Func<string>(() => state.Text)));
            Assert.Equal(Color.Green, (Color)f.Form.Invoke(new Func<Color>(() => state.ForeColor)));
        }

        [Fact]
        public void ClosingTheProgramDeselectsThePeer()
        {
            // Taking the peer log's length first keeps an older deselect line from satisfying the
            // wait.
            int from = LinkFixture.Read(f.PeerLog).Length;
            Assert.True(f.CloseForm(), "the closed program's UI thread goes on");
            LinkFixture.WaitLog(f.PeerLog, "!! ● HSMS deselected", from);

            f.StartForm(); // its log file starts anew
            // Waiting for the new select restores the linked state that later tests in the
            // collection rely on.
            LinkFixture.WaitLog(f.Log, "!! ○ HSMS selected");
        }

        // A start without comm.def shows its message box and leaves the program open without a driver;
        // closing it then ends it without an error.
        [Fact]
        public async Task ClosingAfterAFailedStartEndsTheProgram()
        {
            Assert.True(f.CloseForm(), "the closed program's UI thread goes on");
            string dir = LinkFixture.NewDir("nodef", "passive", f.Port, false);
            File.Delete(Path.Combine(dir, "comm.def"));
            Directory.SetCurrentDirectory(dir);
            // StartForm runs on a pool thread so the test can find and close the message box while
            // the start is still in progress; it is awaited only after the box is closed.
            Task start = Task.Run(() => f.StartForm());
            Form box = null;
            // Polls at most 300 times, 100 ms apart (about 30 seconds), for any open form other
            // than the main one.
            for (int i = 0; box == null && i < 300; i++, Thread.Sleep(100))
                box = Application.OpenForms.Cast<Form>().FirstOrDefault(x => !(x is formMain));
            Assert.NotNull(box);
            box.Invoke(new MethodInvoker(box.Close));
            await start;
            LinkFixture.WaitLog(Path.Combine(dir, "cs_demo.log"), " dshdr2 D_StartDriver() error");
            Exception thrown = null;
            // Catches an exception raised on the UI thread during the close; the handler is
            // removed right after, so it misses later tests' errors.
            ThreadExceptionEventHandler seen = (s, e) => thrown = e.Exception;
            Application.ThreadException += seen;
            bool ended = f.CloseForm();
            Application.ThreadException -= seen;
            Assert.True(ended && thrown == null, "closing after a failed start: " + thrown);

            // Back in the fixture's folder, the restart finds its comm.def and links again.
            Directory.SetCurrentDirectory(f.Dir);
            f.StartForm();
            LinkFixture.WaitLog(f.Log, "!! ○ HSMS selected");
        }

        // A second poll thread, started and stopped, leaves the program's own one polling.
        [Fact]
        public void StoppingASecondPollThreadLeavesTheProgramPolling()
        {
            new poll_thread(comm_lib.dvno).stop_poll();
            Thread.Sleep(500);
            int from = LinkFixture.Read(f.Log).Length;
            f.Click("btnS1F15");
            // An S1F16 reply still arriving shows the program's own poll thread survived the stop.
            LinkFixture.WaitLog(f.Log, "----- S1F16 rcvd ei = 0", from);
        }

        [Fact]
        public void SideMenuMovesTheChecksAndGetSideFollows()
        {
            ToolStripMenuItem eq = f.Control<ToolStripMenuItem>("menuEQ"), host = f.Control<ToolStripMenuItem>("menuHost");
            f.Click("menuHost");
            Assert.Equal(formMain.HOST_MODE, formMain.get_side());
            Assert.True(host.Checked && !eq.Checked);
            // Ending in EQ mode leaves the mode that the other tests expect.
            f.Click("menuEQ");
            Assert.Equal(formMain.EQ_MODE, formMain.get_side());
            Assert.True(eq.Checked && !host.Checked);
        }

        // Past 3000 lines the oldest 500 leave the window; the rest, the newest included, stay.
        [Fact]
        public void LogWindowKeepsTheNewestLinesPast3000()
        {
            TextBox log = f.Control<TextBox>("txtLog");
            f.Click("menuErase");
            Assert.Equal("", (string)f.Form.Invoke(new Func<string>(() => log.Text)));

            for (int i = 1; i <= 3001; i++) formMain.OutLog("line " + i);
            // TrimEnd drops the final newline so Split yields no empty last entry.
            string[] lines = ((string)f.Form.Invoke(new Func<string>(() => log.Text))).TrimEnd('\n').Split('\n');
            Assert.Equal(2501, lines.Length);
            Assert.Equal("line 501", lines[0]);
            Assert.Equal("line 3001", lines[lines.Length - 1]);
        }
    }
}
