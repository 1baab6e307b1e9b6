using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace FendeVex.Tests
{
    // The C# program as equipment side (formMain in this process, started as Program.cs does, from
    // a folder with a passive comm.def) linked over loopback to a peer: a second program started
    // from its own folder with an active comm.def.
    public sealed class LinkFixture : IDisposable
    {
        public static readonly string Bin = Path.GetDirectoryName(typeof(LinkFixture).Assembly.Location);
        public readonly int Port = FreePort();
        public readonly string Dir;
        public string PeerDir;
        public Process Peer;
        public formMain Form;
        Thread ui;

        public string Log { get { return Path.Combine(Dir, "cs_demo.log"); } }
        public string PeerLog { get { return Path.Combine(PeerDir, "cs_demo.log"); } }

        public LinkFixture()
        {
            Dir = NewDir("eq", "passive", Port, false);
            Directory.SetCurrentDirectory(Dir);
            StartForm();
            StartPeer();
            WaitLog(Log, "!! ○ HSMS selected");
            WaitLog(PeerLog, "!! ○ HSMS selected");
        }

        public static int FreePort()
        {
            TcpListener l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        // a folder with a copy of the program's files and a comm.def for one side
        public static string NewDir(string name, string side, int port, bool program)
        {
            string dir = Path.Combine(Path.GetTempPath(), "fendevex-" + Guid.NewGuid().ToString("N").Substring(0, 8), name);
            Directory.CreateDirectory(dir);
            if (program)
                foreach (string f in Directory.GetFiles(Bin).Where(f => f.EndsWith(".dll") || f.EndsWith(".exe") || f.EndsWith(".config")))
                    File.Copy(f, Path.Combine(dir, Path.GetFileName(f)));
            File.WriteAllText(Path.Combine(dir, "comm.def"),
                "side=" + side + "\nip=127.0.0.1\nport=" + port + "\ndevice=1\nt3=45\n");
            return dir;
        }

        public void StartPeer()
        {
            PeerDir = NewDir("host", "active", Port, true);
            ProcessStartInfo si = new ProcessStartInfo("mono", "FendeVex.exe") { WorkingDirectory = PeerDir, UseShellExecute = false };
            Peer = Process.Start(si);
        }

        public void StartForm()
        {
            ManualResetEvent shown = new ManualResetEvent(false);
            ui = new Thread(() =>
            {
                Application.EnableVisualStyles();
                Form = new formMain();
                Form.Shown += (s, e) => shown.Set();
                Application.Run(Form);
            });
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            Assert.True(shown.WaitOne(30000), "formMain did not open");
        }

        // closes formMain as its window's close does; returns once its UI thread has ended
        public bool CloseForm()
        {
            Form.Invoke(new MethodInvoker(() => Form.Close()));
            return ui.Join(30000);
        }

        public T Control<T>(string name) where T : class
        {
            return (T)typeof(formMain).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(Form);
        }

        // clicks a button or menu item of formMain on its UI thread
        public void Click(string name)
        {
            object c = Control<object>(name);
            Form.Invoke(new MethodInvoker(() =>
            {
                if (c is Button) ((Button)c).PerformClick(); else ((ToolStripItem)c).PerformClick();
            }));
        }

        // clicks a message button and waits, each list in order, for what the sender logs on sending,
        // what the peer logs, and what the sender logs on the reply
        public void Job(string button, string[] sent, string[] peer, string[] reply)
        {
            int from = Read(Log).Length, peerFrom = Read(PeerLog).Length;
            Click(button);
            WaitAll(Log, sent, from);
            WaitAll(PeerLog, peer, peerFrom);
            WaitAll(Log, reply, from);
        }

        static void WaitAll(string log, string[] texts, int from)
        {
            foreach (string t in texts) from = WaitLog(log, t, from);
        }

        public static string Read(string file)
        {
            if (!File.Exists(file)) return "";
            using (FileStream fs = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            using (StreamReader r = new StreamReader(fs, System.Text.Encoding.UTF8))
                return r.ReadToEnd();
        }

        // waits until the log holds text after position from; returns the position past it
        public static int WaitLog(string file, string text, int from = 0, int ms = 30000)
        {
            Stopwatch sw = Stopwatch.StartNew();
            while (true)
            {
                string s = Read(file);
                int i = s.IndexOf(text, Math.Min(from, s.Length), StringComparison.Ordinal);
                if (i >= 0) return i + text.Length;
                if (sw.ElapsedMilliseconds > ms) Assert.Fail("'" + text + "' not in " + file + ":\n" + s.Substring(Math.Min(from, s.Length)));
                Thread.Sleep(100);
            }
        }

        public void Dispose()
        {
            if (ui.IsAlive) CloseForm();
            if (!Peer.HasExited) Peer.Kill();
        }
    }

    [CollectionDefinition("link")]
    public class LinkCollection : ICollectionFixture<LinkFixture> { }
}
