Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Xunit
Imports VbForm = GemMsgPro.GemMsgPro.formMain

''' <summary>
''' Start, link, menus and the log window of the VB program, with the C# program as the peer process.
''' </summary>
<Collection("link")>
Public Class LinkTests
    ''' <summary>
    ''' The fixture is shared by every class in the "link" collection, and xUnit runs those classes
    ''' one at a time. Each test must therefore leave the program started, linked to the C# peer and
    ''' in EQ mode for the tests that follow.
    ''' </summary>
    Private ReadOnly f As LinkFixture

    ''' <summary>
    ''' xUnit passes in the collection's single fixture instance, so every test in this class works
    ''' on the same running program and peer.
    ''' </summary>
    Public Sub New(ByVal f As LinkFixture)
        Me.f = f
    End Sub

    <Fact>
    Public Sub StartsAndLinksWithThePeer()
        ' Multiline lets ^ match at each line start. Some line of the log file must begin with a
        ' four-digit year, two-digit month and day, a time to milliseconds and two spaces, then
        ' the completion text.
        Assert.Matches(New Regex("^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\.\d{3}  setup_dshdr2\(\) completed", RegexOptions.Multiline), LinkFixture.Read(f.Log))
        Assert.Contains(" setup_dshdr2() completed", f.Text("txtLog"))
        ' The peer's own log shows that the HSMS session reached the selected state.
        Assert.Contains("!! ○ HSMS selected", LinkFixture.Read(f.PeerLog))
    End Sub

    <Fact>
    Public Sub ClosingTheProgramDeselectsThePeer()
        ' The length is taken before closing, so the wait below only accepts a "deselected" line
        ' written after this point and not one left by an earlier test.
        Dim from As Integer = LinkFixture.Read(f.PeerLog).Length
        Assert.True(f.CloseForm(), "the closed program's UI thread goes on")
        LinkFixture.WaitLog(f.PeerLog, "!! ● HSMS deselected", from)

        ' A new offset is taken again, so the restart must produce a fresh "selected" line. The
        ' restart also leaves the program linked for the tests that follow.
        from = LinkFixture.Read(f.PeerLog).Length
        f.StartForm()
        LinkFixture.WaitLog(f.PeerLog, "!! ○ HSMS selected", from)
    End Sub

    ' A start without comm.def shows its message box and leaves the program open without a driver;
    ' closing it then ends it without an error.
    <Fact>
    Public Async Function ClosingAfterAFailedStartEndsTheProgram() As Task
        ' The linked instance is closed first, so the message box searched for below is the only
        ' other open form.
        Assert.True(f.CloseForm(), "the closed program's UI thread goes on")
        Dim d As String = f.NewDir("nodef", "active", False)
        ' Removing comm.def from the fresh directory is what makes the start fail.
        File.Delete(Path.Combine(d, "comm.def"))
        Directory.SetCurrentDirectory(d)
        ' StartForm runs on a pool thread so that this thread stays free to find and close the
        ' message box. The task is awaited only after the box is gone.
        Dim start As Task = Task.Run(AddressOf f.StartForm)
        Dim box As Form = Nothing
        ' The loop makes up to 300 tries 100 ms apart, about 30 seconds. Any open form that is not
        ' the main form counts as the box.
        For i As Integer = 1 To 300
            box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) Not TypeOf x Is VbForm)
            If box IsNot Nothing Then Exit For
            Thread.Sleep(100)
        Next
        Assert.NotNull(box)
        ' Invoke runs Close on the thread that owns the box, as Windows Forms requires for a form
        ' made on another thread.
        box.Invoke(New MethodInvoker(AddressOf box.Close))
        Await start
        ' The failed driver start is logged to GemMsgPro.log in the new directory, not to the
        ' fixture's log.
        LinkFixture.WaitLog(Path.Combine(d, "GemMsgPro.log"), " dshdr2 D_StartDriver() error")
        Dim thrown As Exception = Nothing
        ' Application.ThreadException is raised for an unhandled exception on a Windows Forms
        ' thread. The handler records any such exception raised during the close and is removed
        ' right after it.
        Dim seen As ThreadExceptionEventHandler = Sub(s, e) thrown = e.Exception
        AddHandler Application.ThreadException, seen
        Dim ended As Boolean = f.CloseForm()
        RemoveHandler Application.ThreadException, seen
        ' Both conditions must hold: the close reports success and no exception was seen. The
        ' message carries the exception text when there was one.
        Assert.True(ended AndAlso thrown Is Nothing, "closing after a failed start: " + If(thrown Is Nothing, "", thrown.ToString()))

        ' The fixture's directory is restored before restarting, so the next start finds comm.def
        ' again.
        Directory.SetCurrentDirectory(f.Dir)
        Dim from As Integer = LinkFixture.Read(f.PeerLog).Length
        f.StartForm()
        LinkFixture.WaitLog(f.PeerLog, "!! ○ HSMS selected", from)
    End Function

    ' A second poll thread, started and stopped, leaves the program's own one polling.
    <Fact>
    Public Sub StoppingASecondPollThreadLeavesTheProgramPolling()
        ' A second poll_thread is created on the driver's device number and stopped at once.
        Dim extra As New GemMsgPro.GemMsgPro.poll_thread(FendeVex.comm_lib.dvno)
        extra.stop_poll()
        ' The half-second pause gives the stop time to take effect before the check.
        Thread.Sleep(500)
        Dim from As Integer = LinkFixture.Read(f.Log).Length
        ' An S1F16 reply logged after this point shows that the program's own polling still
        ' delivers messages.
        f.Click("btnS1F15")
        LinkFixture.WaitLog(f.Log, "----- S1F16 rcvd ei = 0", from)
    End Sub

    <Fact>
    Public Sub SideMenuMovesTheChecksAndGetSideFollows()
        Dim eq As ToolStripMenuItem = f.Control(Of ToolStripMenuItem)("menuEQ")
        Dim host As ToolStripMenuItem = f.Control(Of ToolStripMenuItem)("menuHost")
        ' The two items act as a pair: checking one unchecks the other, and get_side follows the
        ' last click.
        f.Click("menuHost")
        Assert.Equal(VbForm.HOST_MODE, VbForm.get_side())
        Assert.True(host.Checked AndAlso Not eq.Checked)
        ' Ending on EQ leaves the mode the other tests expect.
        f.Click("menuEQ")
        Assert.Equal(VbForm.EQ_MODE, VbForm.get_side())
        Assert.True(eq.Checked AndAlso Not host.Checked)
    End Sub

    ' Past 3000 lines the oldest 500 leave the window; the rest, the newest included, stay.
    <Fact>
    Public Sub LogWindowKeepsTheNewestLinesPast3000()
        ' The window is erased first so that the count below starts from zero lines.
        f.Click("menuErase")
        Assert.Equal("", f.Text("txtLog"))

        For i As Integer = 1 To 3001
            VbForm.OutLog("line " + i.ToString())
        Next
        ' TrimEnd drops the final line feed, so Split yields no empty last element.
        Dim lines As String() = f.Text("txtLog").TrimEnd(ControlChars.Lf).Split(ControlChars.Lf)
        Assert.Equal(2501, lines.Length)
        Assert.Equal("line 501", lines(0))
        Assert.Equal("line 3001", lines(lines.Length - 1))
    End Sub
End Class
