Imports Xunit

''' <summary>
''' Stream 2 buttons S2F13 to S2F37 of the VB program (none of their classes branches on the menu
''' mode): the message goes to the C# peer, which logs it and answers; the sender logs the reply.
''' </summary>
<Collection("link")>
Public Class S2aJobTests
    ''' <summary>
    ''' This is the fixture shared with the other "link" classes; the program and peer stay linked
    ''' between rows.
    ''' </summary>
    Private ReadOnly f As LinkFixture

    ''' <summary>
    ''' xUnit passes the same collection fixture to each row's new instance.
    ''' </summary>
    Public Sub New(ByVal f As LinkFixture)
        Me.f = f
    End Sub

    ' button, texts in the sender's log, texts in order in the peer's log
    <Theory>
    <InlineData("btnS2F13",
        New String() {"----- S2F13 sent ei = 0", "----- S2F14 rcvd-----", "      1 MDLN10", "      2 1", "      3 5"},
        New String() {"----- S2F13_rcvd-----", "      1. 1", "      2. 4", "      3. 5", "----- S2F14 sent-----", "      1 MDLN10", "      2 1", "      3 5"})>
    <InlineData("btnS2F15",
        New String() {"----- S2F15 sent", "      1 MDLN10", "      2 1", "      3 5", "----- S2F16 rcvd", "      ack  = 0"},
        New String() {"----- S2F15 rcvd", "      1 MDLN10", "      2 1", "      3 5", "----- S2F16 sent", "      ACK = 0"})>
    <InlineData("btnS2F23",
        New String() {"----- S2F23 sent  ----------", "    traceid = TRACEID_01", "----- S2F24 rcvd", "      ack = 0"},
        New String() {"----- S2F23 rcvd  ----------", "    traceid = TRACEID_01", "    dsper   = 00000100", "    totsmp  = 9", "    repgsz  = 3",
            "    sv count= 2", "      svid = 8193", "      svid = 8194", "----- S2F24 sent", "     ack = 0"})>
    <InlineData("btnS2F29",
        New String() {"----- S2F29 sent ei = 0", "----- S2F30 rcvd-----", "     name count = 3", "      1 name   = EC_Mdln", "         nominal = MODEL10",
            "         units   = string", "      2 name   = EC_InitControlState", "         format  = U1", "         max     = 3", "         units   = ctrlst",
            "      3 name   = EC_InitCommState", "         format  = U2", "         max     = 5", "         units   = commst"},
        New String() {"----- S2F29_rcvd-----", "      1. 1", "      2. 4", "      3. 5", "----- S2F30 sent-----", "     name count = 3",
            "      1 name   = EC_Mdln", "         format  = A", "         nominal = MODEL10", "         units   = string",
            "      2 name   = EC_InitControlState", "         min     = 0", "         max     = 3", "         nominal = 0",
            "      3 name   = EC_InitCommState", "         min     = 0", "         max     = 5", "         nominal = 0"})>
    <InlineData("btnS2F31",
        New String() {"----- S2F31 sent ei = 0", "      DateTime = 20", "----- S2F32 rcvd", "      ack  = 0"},
        New String() {"----- S2F31 rcvd", "      Date/Time = 20", "----- S2F32 sent", "      ack = 0"})>
    <InlineData("btnS2F33",
        New String() {"----- S2F33 sent TRP_LIST -----", "    rp count = 3", "----- S2F34 rcvd", "      ack  = 0"},
        New String() {"----- S2F33 rcvd TRP_LIST -----", "    rp count = 3", "    1 rpid = 10", "       # of link V = 1", "       vid = 8192",
            "    2 rpid = 100", "       # of link V = 2", "       vid = 8192", "       vid = 8194",
            "    3 rpid = 15600", "       # of link V = 2", "       vid = 8192", "       vid = 8198", "----- S2F34 sent", "      ack = 0"})>
    <InlineData("btnS2F35",
        New String() {"----- S2F35 sent TCE_LIST -----", "    ce count = 3", "----- S2F36 rcvd", "      ack  = 0"},
        New String() {"----- S2F35 rcvd TCE_LIST -----", "    ce count = 3", "    1 ceid = 2", "       # of link report = 1", "       rpid = 10",
            "    2 ceid = 100", "       rpid = 100", "    3 ceid = 15600", "       rpid = 15600", "----- S2F36 sent", "      ack = 0"})>
    <InlineData("btnS2F37",
        New String() {"----- S2F37 sent", "    ceed     = 1", "----- S2F38 rcvd", "      ack  = 0"},
        New String() {"----- S2F37 rcvd", "    ceed     = 1", "    ce count = 3", "    1 ceid = 2", "    2 ceid = 100", "    3 ceid = 15600",
            "----- S2F38 sent", "      ack = 0"})>
    Public Sub ButtonSendsAndThePeerAnswers(ByVal button As String, ByVal log As String(), ByVal peerLog As String())
        ' Both offsets are taken before the click, so only text written by this row can match.
        Dim from As Integer = LinkFixture.Read(f.Log).Length
        Dim peerFrom As Integer = LinkFixture.Read(f.PeerLog).Length
        ' No mode is set first, so the rows run in the mode the previous test left.
        f.Click(button)
        For Each s As String In peerLog
            ' The peer logs more than the sender does. For example, S2F23's dsper, totsmp, repgsz
            ' and svid lines appear only in the peer list, and S2F29's format, min and max values
            ' differ between the two lists.
            peerFrom = LinkFixture.WaitLog(f.PeerLog, s, peerFrom)
        Next
        For Each s As String In log ' the reply may come before "sent" is logged
            ' Each text is sought from the same offset, so only presence is checked. Labels differ
            ' between the two logs, such as "ack  = 0" in the sender against "ACK = 0" in the peer
            ' for S2F16, so each list holds its own log's text.
            LinkFixture.WaitLog(f.Log, s, from)
        Next
    End Sub
End Class
