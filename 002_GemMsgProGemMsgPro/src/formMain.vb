' Main window that starts the FendeVex DLL and the dshdr2 HSMS driver when it loads, then sends a
' request whenever one of its message buttons is clicked. Each button handler calls send_req on
' the class named after that message. Logging is routed through the window itself: OutLog copies
' the text into unmanaged ANSI memory and sends message 3001 to the form's handle. WndProc reads
' the text back, shows it on screen and writes it with a timestamp to GemMsgPro.log. For this to
' work, Load must set fm_h and open the log stream before anything calls OutLog.
Imports System.IO
Imports System.Runtime.InteropServices


Public Class formMain


    ''' <summary>
    ''' Created only by setup_dshdr2 after the driver, port and device have all started, so it is
    ''' Nothing if any of those steps fail.
    ''' </summary>
    Private p_thread As poll_thread         '  DSHDR2 ポーリングスレッド

    '  FendeVex Dll関連
    Public Shared fm As formMain
    ''' <summary>
    ''' The two values comm_side can take; the Equipment and Host menu items switch between them.
    ''' </summary>
    Public Const EQ_MODE As Integer = 0
    Public Const HOST_MODE As Integer = 1

    ''' <summary>
    ''' Shared so get_side can report it without a form instance; it starts as EQ_MODE to match the
    ''' menu check marks set in Load.
    ''' </summary>
    Public Shared comm_side As Integer = EQ_MODE

    ''' <summary>
    ''' Relative file names, so both the driver definition file and the log file are resolved
    ''' against the process's current directory.
    ''' </summary>
    Private comm_def As String = "comm.def"
    Private DVNO As Integer = 1
    Private PTNO As Integer = 1

    '  MainForm関連
    Private Shared fm_h As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Shadow copy of every displayed log line, kept off-screen so the text box can be rebuilt
    ''' after old lines are trimmed.
    ''' </summary>
    Public Shared LogList As New ListBox

    Private strm As StreamWriter        '   Logファイル出力用
    ''' <summary>
    ''' Once the list exceeds MAX_LOG_LINE entries, LOG_MARGINE of the oldest are dropped: 3001
    ''' lines trimmed by 500 leaves 2501.
    ''' </summary>
    Private Const MAX_LOG_LINE As Integer = 3000
    Private Const LOG_MARGINE As Integer = 500
    Private Shared log_count As Integer = 0
    Private log_file As String = "GemMsgPro.log"


    ''' <summary>
    ''' Startup order matters: fm_h and strm must exist before setup_dshdr2 runs, because its OutLog
    ''' calls go through the window handle and end in a write to strm.
    ''' </summary>
    Private Sub formMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ret As Integer = 0

        Me.Top = 0
        Me.Left = 0

        menuEQ.Checked = True
        menuHost.Checked = False

        fm = Me
        fm_h = Me.Handle
        ' The log file is overwritten on each start, not appended to.
        strm = New StreamWriter(log_file)

        '   FendeVex.dll の起動
        ret = API.DSH_StartGemMsgPro(1)
        ' If the DLL fails to start, setup_dshdr2 is never called, so there is no HSMS connection
        ' and no poll thread, but the window stays open.
        If 0 <> ret Then
            MessageBox.Show(" FendeVex DLLの起動に失敗しました。")
            Exit Sub
        End If

        '   通信 HSMS 設定
        ret = setup_dshdr2()
        If 0 <> ret Then
            MessageBox.Show(" DSHDR2 HSMS通信ドライバーの起動に失敗しました。")
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Stops polling first, then closes the log, then stops the driver; a failed startup leaves
    ''' p_thread as Nothing, which the check below allows for.
    ''' </summary>
    Private Sub formMain_FormClosed(ByVal sender As System.Object, _
                                    ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        If p_thread IsNot Nothing Then p_thread.stop_poll()

        strm.Close()

        HSMS.D_StopDriver()
    End Sub

    ''' <summary>
    ''' Only changes the shared mode value; nothing already sent or started is re-initialised.
    ''' </summary>
    Private Sub menuEQ_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuEQ.Click
        menuEQ.Checked = True
        menuHost.Checked = False
        comm_side = EQ_MODE
    End Sub

    Private Sub menuHost_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuHost.Click
        menuEQ.Checked = False
        menuHost.Checked = True
        comm_side = HOST_MODE
    End Sub

    ''' <summary>
    ''' Lets code outside the form read the current side through the class rather than through an
    ''' instance.
    ''' </summary>
    Shared Function get_side() As Integer
        Return comm_side

    End Function

    ''' <summary>
    ''' Brings up the driver in three steps (driver, port, device) and returns 0 on success or -1 on
    ''' the first failure. After the driver has started, a later failure stops it again before
    ''' returning.
    ''' </summary>
    Private Function setup_dshdr2() As Integer
        Dim ret As Integer

        '   dshdr2 DLLの初期化
        comm_lib.dvno = DVNO
        ' DVNO has already been copied into comm_lib.dvno, and the driver is started from the
        ' settings in comm.def.
        ret = HSMS.D_StartDriver(comm_def)
        If 0 <> ret Then
            OutLog(" dshdr2 D_StartDriver() error, " + ret.ToString())
            Return (-1)
        End If

        ret = HSMS.D_StartPort(PTNO)
        If 0 <> ret Then
            OutLog(" dshdr2 D_StartPort() error, " + ret.ToString())
            HSMS.D_StopDriver()
            Return (-1)
        End If

        ret = HSMS.D_StartDevice(DVNO)
        If 0 <> ret Then
            OutLog(" dshdr2 D_StartDevice() error, " + ret.ToString())
            HSMS.D_StopDriver()
            Return (-1)
        End If

        '   dshdr2のポーリングスレッドスタート
        p_thread = New poll_thread(DVNO)

        ' Reached only if all three start calls returned 0 and the poll thread has been created.
        OutLog(" setup_dshdr2() completed")

        Return (0)
    End Function

    ''' <summary>
    ''' Routes text through window message 3001 rather than touching the controls directly. A
    ''' newline is always appended, so OutLog("") arrives as a lone vbLf and is logged without a
    ''' timestamp.
    ''' </summary>
    Public Shared Sub OutLog(ByVal str As String)
        ' The string goes into unmanaged memory so that its pointer can travel in the message's
        ' WParam.
        Dim ip As IntPtr = Marshal.StringToCoTaskMemAnsi(str + Convert.ToString(vbLf))

        WinAPI.SendMessage(fm_h, 3001, ip, 0)
        ' Freed as soon as SendMessage returns, so the 3001 handler must finish reading the
        ' pointer during that call and never keep it.
        Marshal.FreeCoTaskMem(ip)
    End Sub

    '   Call back Log出力用
    <System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Only message 3001 is handled here; every message, including 3001, is still passed on to
        ' the base WndProc afterwards.
        Select Case m.Msg
            Case 3001
                Dim ip As IntPtr
                Dim str As String
                Dim st As String
                Dim d As DateTime

                ip = m.WParam           '   WParam に log 文字列へのポインターが格納されている
                ' The pointer holds the ANSI text made by OutLog, so it is decoded with the
                ' matching ANSI conversion.
                str = Marshal.PtrToStringAnsi(ip)

                If m.Msg = 3001 Then
                    display_log(str)
                End If

                st = ""
                ' A line that is only a newline is written bare, without a timestamp. Any other
                ' text gets a local-time prefix with milliseconds, such as "2000/01/02
                ' 03:04:05.678 ".
                If ((vbLf <> str) AndAlso (vbCrLf <> str)) Then
                    d = DateTime.Now
                    st = d.ToString("yyyy/MM/dd HH:mm:ss.fff") + " "
                End If
                strm.Write(st + str)
                ' Flushed on every line, so the file stays current even if the process ends
                ' without FormClosed running.
                strm.Flush()

                Exit Select

            Case Else
                Exit Select
        End Select
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Adds the text to the visible box and the shadow list. When the list grows past MAX_LOG_LINE,
    ''' it trims the oldest entries and redraws the box from the list.
    ''' </summary>
    Private Sub display_log(ByVal str As String)
        txtLog.AppendText(str)

        log_count = log_count + 1
        LogList.Items.Add(str)
        '      ログが一定の行数を超えたら削除する
        If LogList.Items.Count > MAX_LOG_LINE Then
            ' Removes from index 0 each time, so the oldest LOG_MARGINE entries go and the newer
            ' lines keep their order.
            Dim x As Integer = 0
            While (x < LOG_MARGINE)
                LogList.Items.RemoveAt(0)
                x = x + 1
            End While
            txtLog.Clear()

            ' Hidden while the box is refilled line by line, so the many AppendText calls are not
            ' drawn one at a time.
            txtLog.Visible = False
            Dim i As Integer = 0
            While (i < LogList.Items.Count)
                txtLog.AppendText(LogList.Items(i).ToString())
                i += 1
            End While
            txtLog.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Clears both the box and the shadow list together; clearing only one would let the next trim
    ''' rebuild lines that were erased.
    ''' </summary>
    Private Sub menuErase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuErase.Click
        txtLog.Clear()
        LogList.Items.Clear()
    End Sub

    ''' <summary>
    ''' Every message button follows this pattern: the handler adds nothing of its own and passes
    ''' straight to the send_req of the class named after the message.
    ''' </summary>
    Private Sub btnS1F1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS1F1.Click
        s1f1_class.send_req()
    End Sub

    Private Sub btnS1F3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS1F3.Click
        s1f3_class.send_req()
    End Sub

    Private Sub btnS1F11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS1F11.Click
        s1f11_class.send_req()
    End Sub

    Private Sub btnS1F13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS1F13.Click
        s1f13_class.send_req()
    End Sub

    Private Sub btnS1F15_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS1F15.Click
        s1f15_class.send_req()
    End Sub

    Private Sub btnS1F17_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS1F17.Click
        s1f17_class.send_req()
    End Sub

    Private Sub btnS2F13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS2F13.Click
        s2f13_class.send_req()
    End Sub

    Private Sub btnS2F15_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS2F15.Click
        s2f15_class.send_req()
    End Sub

    Private Sub btnS2F23_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS2F23.Click
        s2f23_class.send_req()
    End Sub

    Private Sub btnS2F29_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS2F29.Click
        s2f29_class.send_req()
    End Sub

    Private Sub btnS2F31_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS2F31.Click
        s2f31_class.send_req()
    End Sub

    Private Sub btnS2F33_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS2F33.Click
        s2f33_class.send_req()
    End Sub

    Private Sub btnS2F35_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS2F35.Click
        s2f35_class.send_req()
    End Sub

    Private Sub btnS2F37_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS2F37.Click
        s2f37_class.send_req()
    End Sub

    Private Sub btnS2F41_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS2F41.Click
        s2f41_class.send_req()
    End Sub

    Private Sub btnS2F43_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS2F43.Click
        s2f43_class.send_req()
    End Sub

    Private Sub btnS2F45_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS2F45.Click
        s2f45_class.send_req()
    End Sub

    Private Sub btnS2F47_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS2F47.Click
        s2f47_class.send_req()
    End Sub

    Private Sub btnS2F49_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS2F49.Click
        s2f49_class.send_req()
    End Sub

    Private Sub btnS3F17_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS3F17.Click
        s3f17_class.send_req()
    End Sub

    Private Sub btnS3F23_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS3F23.Click
        s3f23_class.send_req()
    End Sub

    Private Sub btnS3F25_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS3F25.Click
        s3f25_class.send_req()
    End Sub

    Private Sub btnS3F27_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS3F27.Click
        s3f27_class.send_req()
    End Sub

    Private Sub btnS5F1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS5F1.Click
        s5f1_class.send_req()
    End Sub

    Private Sub btnS5F3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS5F3.Click
        s5f3_class.send_req()
    End Sub

    Private Sub btnS5F5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS5F5.Click
        s5f5_class.send_req()
    End Sub

    Private Sub btnS6F1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS6F1.Click
        s6f1_class.send_req()
    End Sub

    Private Sub btnS6F11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS6F11.Click
        s6f11_class.send_req()
    End Sub

    Private Sub btnS6F15_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS6F15.Click
        s6f15_class.send_req()
    End Sub

    Private Sub btnS6F19_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS6F19.Click
        s6f19_class.send_req()
    End Sub

    Private Sub btnS6F23_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS6F23.Click
        s6f23_class.send_req()
    End Sub

    Private Sub btnS7F1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS7F1.Click
        s7f1_class.send_req()
    End Sub

    Private Sub btnS7F3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS7F3.Click
        s7f3_class.send_req()
    End Sub

    Private Sub btnS7F5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS7F5.Click
        s7f5_class.send_req()
    End Sub

    Private Sub btnS7F17_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS7F17.Click
        s7f17_class.send_req()
    End Sub

    Private Sub btnS7F19_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS7F19.Click
        s7f19_class.send_req()
    End Sub

    Private Sub btnS7F23_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS7F23.Click
        s7f23_class.send_req()
    End Sub

    Private Sub btnS7F25_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS7F25.Click
        s7f25_class.send_req()
    End Sub

    Private Sub btnS7F27_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS7F27.Click
        s7f27_class.send_req()
    End Sub

    Private Sub btnS7F29_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS7F29.Click
        s7f29_class.send_req()
    End Sub

    Private Sub btnS10F1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS10F1.Click
        s10f1_class.send_req()
    End Sub

    Private Sub btnS10F3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS10F3.Click
        s10f3_class.send_req()
    End Sub

    Private Sub btnS10F5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS10F5.Click
        s10f5_class.send_req()
    End Sub

    Private Sub btnS14F9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS14F9.Click
        s14f9_class.send_req()
    End Sub

    Private Sub btnS14F11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS14F11.Click
        s14f11_class.send_req()
    End Sub

    Private Sub btnS15F3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS15F3.Click
        s15f3_class.send_req()
    End Sub

    Private Sub btnS15F5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS15F5.Click
        s15f5_class.send_req()
    End Sub

    Private Sub btnS15F7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS15F7.Click
        s15f7_class.send_req()
    End Sub

    Private Sub btnS15F9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS15F9.Click
        s15f9_class.send_req()
    End Sub

    Private Sub btnS15F13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS15F13.Click
        s15f13_class.send_req()
    End Sub

    Private Sub btnS15F17_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS15F17.Click
        s15f17_class.send_req()
    End Sub

    Private Sub btnS16F5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS16F5.Click
        s16f5_class.send_req()
    End Sub

    Private Sub btnS16F11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS16F11.Click
        s16f11_class.send_req()
    End Sub

    Private Sub btnS16F15_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS16F15.Click
        s16f15_class.send_req()
    End Sub

    Private Sub btnS16F17_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS16F17.Click
        s16f17_class.send_req()
    End Sub

    Private Sub btnS16F19_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS16F19.Click
        s16f19_class.send_req()
    End Sub

    Private Sub btnS16F21_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS16F21.Click
        s16f21_class.send_req()
    End Sub

    Private Sub btnS16F27_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS16F27.Click
        ' Last handler of the same form; a new message button needs only another handler like
        ' these, pointing at its own class.
        s16f27_class.send_req()
    End Sub

End Class
