Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit
Imports VbForm = GemMsgPro.GemMsgPro.formMain

''' <summary>
''' The VB program as host side (formMain in this process, from a folder with an active comm.def)
''' linked over loopback to a peer: the C# program started from its own folder with a passive
''' comm.def.
''' </summary>
Public NotInheritable Class LinkFixture
    Implements IDisposable

    Public Shared ReadOnly Bin As String = Path.GetDirectoryName(GetType(LinkFixture).Assembly.Location)
    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly Dir As String
    Public ReadOnly PeerDir As String
    Public ReadOnly Peer As Process
    Public Form As VbForm
    Private ui As Thread

    Public ReadOnly Property Log As String
        Get
            Return Path.Combine(Dir, "GemMsgPro.log")
        End Get
    End Property

    Public ReadOnly Property PeerLog As String
        Get
            Return Path.Combine(PeerDir, "cs_demo.log")
        End Get
    End Property

    Public Sub New()
        PeerDir = NewDir("eq", "passive", True)
        Peer = Process.Start(New ProcessStartInfo("mono", "FendeVex.exe") With {.WorkingDirectory = PeerDir, .UseShellExecute = False})
        Dir = NewDir("host", "active", False)
        Directory.SetCurrentDirectory(Dir)
        StartForm()
        WaitLog(PeerLog, "!! ○ HSMS selected")
    End Sub

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ' a folder (with a copy of the programs' files where program is set) and a comm.def for one side
    Public Function NewDir(ByVal name As String, ByVal side As String, ByVal program As Boolean) As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "gemmsgpro-" + Guid.NewGuid().ToString("N").Substring(0, 8), name)
        Directory.CreateDirectory(d)
        If program Then
            For Each f As String In Directory.GetFiles(Bin).Where(Function(x) x.EndsWith(".dll") OrElse x.EndsWith(".exe") OrElse x.EndsWith(".config"))
                File.Copy(f, Path.Combine(d, Path.GetFileName(f)))
            Next
        End If
        File.WriteAllText(Path.Combine(d, "comm.def"), "side=" + side + vbLf + "ip=127.0.0.1" + vbLf + "port=" + Port.ToString() + vbLf + "device=1" + vbLf + "t3=45" + vbLf)
        Return d
    End Function

    Public Sub StartForm()
        Dim shown As New ManualResetEvent(False)
        ui = New Thread(Sub()
                            Form = New VbForm()
                            AddHandler Form.Shown, Sub(s, e) shown.Set()
                            Application.Run(Form)
                        End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(shown.WaitOne(30000), "formMain did not open")
    End Sub

    ' closes formMain as its window's close does; returns once its UI thread has ended
    Public Function CloseForm() As Boolean
        Form.Invoke(New MethodInvoker(Sub() Form.Close()))
        Return ui.Join(30000)
    End Function

    ' a control or menu item of formMain by its name
    Public Function Control(Of T)(ByVal name As String) As T
        Return CType(GetType(VbForm).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(Form, Nothing), T)
    End Function

    ' clicks a button or menu item of formMain on its UI thread
    Public Sub Click(ByVal name As String)
        Dim c As Object = Control(Of Object)(name)
        Form.Invoke(New MethodInvoker(Sub()
                                          If TypeOf c Is Button Then CType(c, Button).PerformClick() Else CType(c, ToolStripItem).PerformClick()
                                      End Sub))
    End Sub

    Public Function Text(ByVal name As String) As String
        Dim c As Control = Control(Of Control)(name)
        Return CStr(Form.Invoke(New Func(Of String)(Function() c.Text)))
    End Function

    ' clicks a message button and waits, each list in order, for what the sender logs on sending,
    ' what the peer logs, and what the sender logs on the reply
    Public Sub Job(ByVal button As String, ByVal sent As String(), ByVal peer As String(), ByVal reply As String())
        Dim from As Integer = Read(Log).Length, peerFrom As Integer = Read(PeerLog).Length
        Click(button)
        WaitAll(Log, sent, from)
        WaitAll(PeerLog, peer, peerFrom)
        WaitAll(Log, reply, from)
    End Sub

    Private Shared Sub WaitAll(ByVal file As String, ByVal texts As String(), ByVal from As Integer)
        For Each t As String In texts
            from = WaitLog(file, t, from)
        Next
    End Sub

    Public Shared Function Read(ByVal file As String) As String
        If Not IO.File.Exists(file) Then Return ""
        Using fs As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), r As New StreamReader(fs, System.Text.Encoding.UTF8)
            Return r.ReadToEnd()
        End Using
    End Function

    ' waits until the log holds text after position from; returns the position past it
    Public Shared Function WaitLog(ByVal file As String, ByVal text As String, Optional ByVal from As Integer = 0, Optional ByVal ms As Integer = 30000) As Integer
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            Dim s As String = Read(file)
            Dim i As Integer = s.IndexOf(text, Math.Min(from, s.Length), StringComparison.Ordinal)
            If i >= 0 Then Return i + text.Length
            If sw.ElapsedMilliseconds > ms Then Assert.Fail("'" + text + "' not in " + file + ":" + vbLf + s.Substring(Math.Min(from, s.Length)))
            Thread.Sleep(100)
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If ui.IsAlive Then CloseForm()
        If Not Peer.HasExited Then Peer.Kill()
    End Sub
End Class

<CollectionDefinition("link")>
Public Class LinkCollection
    Implements ICollectionFixture(Of LinkFixture)
End Class
