Imports System.Collections.Generic
Imports Xunit

''' <summary>
''' S16F5 S16F11 S16F15 S16F17 S16F19 S16F21 S16F27 in the VB program: the button sends, the C# peer
''' decodes, logs and answers, the VB program logs the reply. None of these classes branches on
''' get_side().
''' </summary>
<Collection("link")>
Public Class S16JobTests
    ''' <summary>
    ''' This is the fixture shared with the other "link" test classes, which run one at a time.
    ''' </summary>
    Private ReadOnly f As LinkFixture

    Public Sub New(ByVal f As LinkFixture)
        Me.f = f
    End Sub

    ''' <summary>
    ''' This is the request body logged for S16F11 and S16F15. Sender and peer print it with the
    ''' same text, so one array serves both sides. Only slots 1 and 25 of the 25 are sampled.
    ''' </summary>
    Private Shared ReadOnly Job As String() = {"prjobid      = PJ1000", "mf           = 13", "car_count    = 1",
        "1. carid      = CARID001", "slot_count = 25", "1. slot_id = 1", "25. slot_id = 25", "prrecipemethod = 1",
        "rcpspec        = RCP100", "rcp para count = 2", "1. rcpparnm  = RCPPARA_1", "cpval     = PARAVAL-10000",
        "2. rcpparnm  = RCPPARA_2", "cpval     = PARAVAL-20000", "prprocessstart   = 1", "pauseevent count = 1", "1. ceid   = 100"}
    ''' <summary>
    ''' This is the reply body for S16F6, S16F12 and S16F16, again printed identically on both
    ''' sides.
    ''' </summary>
    Private Shared ReadOnly JobAck As String() = {"prjobid   = PJ1000", "acka      = 0", "err_count = 2",
        "1. errcode  = 3", "errtext  = ERROR-100", "2. errcode  = 3", "errtext  = ERROR-200"}
    ''' <summary>
    ''' Cmd is the S16F5 request body, logged by the sender on sending and by the peer on receipt.
    ''' </summary>
    Private Shared ReadOnly Cmd As String() = {"prjobid      = PJ1000", "prcmdname    = ABORT", "cp_count     = 2",
        "1. attr_id  = CPNAME_1", "attr_val = CPVAL-10000", "2. attr_id  = CPNAMEA_2", "attr_val = CPVAL-20000"}
    ''' <summary>
    ''' Deq is the S16F17 request. DeqAck repeats its two job ids before acka and the two errors.
    ''' </summary>
    Private Shared ReadOnly Deq As String() = {"prjid count  = 2", "1. prjobid  = PJ1000", "2. prjobid  = PJ2000"}
    Private Shared ReadOnly DeqAck As String() = {"prjid count  = 2", "1. prjobid  = PJ1000", "2. prjobid  = PJ2000",
        "acka      = 0", "err_count = 2", "1. errcode  = 2", "errtext  = ERROR-100", "2. errcode  = 3", "errtext  = ERROR-200"}
    ''' <summary>
    ''' States is the S16F20 reply body; the S16F19 request carries no logged body.
    ''' </summary>
    Private Shared ReadOnly States As String() = {"prj count  = 2", "1.  prjid = PJ1000", "state = 2", "2.  prjid = PJ2000", "state = 3"}
    Private Shared ReadOnly CjCmd As String() = {"cjid     = CJ1000", "cj cmd   = 3", "cpname   = CP100", "cpval    = CJVAL1000"}
    ''' <summary>
    ''' CjAck is the S16F28 reply to the CjCmd request of S16F27.
    ''' </summary>
    Private Shared ReadOnly CjAck As String() = {"acka     = 0", "errcode  = 5", "errtext  = ERROR_TEXT"}

    ''' <summary>
    ''' Cat flattens strings and string arrays into one list in argument order. For example,
    ''' Cat("----- S16F6 rcvd", JobAck) gives 8 texts: the title, then JobAck's 7. Any other
    ''' argument type fails the CType cast.
    ''' </summary>
    Private Shared Function Cat(ByVal ParamArray parts As Object()) As String()
        Dim all As New List(Of String)
        For Each p As Object In parts
            If TypeOf p Is String Then all.Add(CStr(p)) Else all.AddRange(CType(p, String()))
        Next
        Return all.ToArray()
    End Function

    ' row: button, what the sender logs on sending, what the peer logs (request, reply sent), what the
    ' sender logs on the reply; each list is waited for in order
    Public Shared ReadOnly Property Rows As TheoryData(Of String, String(), String(), String())
        Get
            ' MemberData reads this Public Shared property by name, and each Add becomes one
            ' theory row.
            Dim d As New TheoryData(Of String, String(), String(), String())
            d.Add("btnS16F5", Cat("----- S16F5 sent", Cmd), Cat("----- S16F5 rcvd", Cmd, "----- S16F6 sent", JobAck), Cat("----- S16F6 rcvd", JobAck))
            d.Add("btnS16F11", Cat("----- S16F11 sent", Job), Cat("----- S16F11 rcvd", Job, "----- S16F12 sent", JobAck), Cat("----- S16F12 rcvd", JobAck))
            d.Add("btnS16F15", Cat("----- S16F15 sent", Job), Cat("----- S16F15 rcvd", Job, "----- S16F16 sent", JobAck), Cat("----- S16F16 rcvd", JobAck))
            d.Add("btnS16F17", Cat("----- S16F17 sent", Deq), Cat("----- S16F17 rcvd", Deq, "----- S16F18 sent", DeqAck), Cat("----- S16F18 rcvd", DeqAck))
            ' S16F19 sends no body, so the sender's list is just the title.
            d.Add("btnS16F19", Cat("----- S16F19 sent"), Cat("----- S16F19 rcvd", "----- S16F20 sent", States), Cat("----- S16F20 rcvd", States))
            ' The peer's line has two spaces before "=" and the sender's has one, because each
            ' list uses its own log's spacing.
            d.Add("btnS16F21", Cat("----- S16F21 sent"), Cat("----- S16F21 rcvd", "----- S16F22 sent", "space  = 128"), Cat("----- S16F22 rcvd", "space = 128"))
            d.Add("btnS16F27", Cat("----- S16F27 sent", CjCmd), Cat("----- S16F27 rcvd", CjCmd, "----- S16F28 sent", CjAck), Cat("----- S16F28 rcvd", CjAck))
            Return d
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(Rows))>
    Public Sub ButtonSendsAndBothLogsShowMessageAndReply(ByVal button As String, ByVal sent As String(), ByVal peer As String(), ByVal reply As String())
        ' Job receives the row exactly as built by Cat.
        f.Job(button, sent, peer, reply)
    End Sub
End Class
