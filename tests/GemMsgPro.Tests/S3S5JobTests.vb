Imports Xunit

''' <summary>
''' S3F17 S3F23 S3F25 S3F27 S5F1 S5F3 S5F5 in the VB program: the button sends, the C# peer decodes,
''' logs and answers, the VB program logs the reply. None of these classes branches on get_side().
''' </summary>
<Collection("link")>
Public Class S3S5JobTests
    ''' <summary>
    ''' One LinkFixture is shared by every test class in the "link" collection, so its Log and
    ''' PeerLog keep text from earlier tests; each test therefore searches only what was appended
    ''' after its own starting positions.
    ''' </summary>
    Private ReadOnly f As LinkFixture

    ''' <summary>
    ''' xUnit passes in the collection's shared LinkFixture rather than building a new one for each
    ''' test, so the link and both logs carry over between tests.
    ''' </summary>
    Public Sub New(ByVal f As LinkFixture)
        Me.f = f
    End Sub

    ' button, texts in the sender's log, texts in order in the peer's log
    <Theory>
    <InlineData("btnS3F17",
        New String() {"----- S3F17 sent", "    action     = ProceedWithCarrier", "    carid      = CAR100", "    attr count = 1",
            "      1. attrname = ContentMap", "        attr data count = 25", "        25. lotid   = LOTID-24", "           substid = SUBSTID-24",
            "----- S3F18 rcvd", "    caack     = 0", "      1. errcode  = 3", "         errtext  = ERROR-100"},
        New String() {"----- S3F17 rcvd", "    action     = ProceedWithCarrier", "    carid      = CAR100", "    attr count = 1",
            "      1. attrname = ContentMap", "        attr data count = 25", "        1. lotid   = LOTID-0", "           substid = SUBSTID-0",
            "        25. lotid   = LOTID-24", "           substid = SUBSTID-24",
            "----- S3F18 sent", "    caack     = 0", "    err_count = 1", "      1. errcode  = 3", "         errtext  = ERROR-100"})>
    <InlineData("btnS3F23",
        New String() {"----- S3F23 sent", "    action     = ReserveAtPort", "    group      = Group-1", "      1. paraname = PARA1", "         paraval  = PVAL100",
            "----- S3F24 rcvd", "    caack     = 0", "      1. errcode  = 3", "         errtext  = ERROR-100"},
        New String() {"----- S3F23 rcvd", "    action     = ReserveAtPort", "    group      = Group-1", "    para count = 1",
            "      1. paraname = PARA1", "         paraval  = PVAL100", "----- S3F24 sent", "    caack     = 0", "      1. errcode  = 3", "         errtext  = ERROR-100"})>
    <InlineData("btnS3F25",
        New String() {"----- S3F25 sent", "    action     = ReserveAtPort", "    port no    = 1", "      1. paraname = PARA1", "         paraval  = PVAL100",
            "----- S3F26 rcvd", "    caack     = 0", "      1. errcode  = 3", "         errtext  = ERROR-100"},
        New String() {"----- S3F25 rcvd", "    action     = ReserveAtPort", "    port no    = 1", "    para count = 1",
            "      1. paraname = PARA1", "         paraval  = PVAL100", "----- S3F26 sent", "    caack     = 0", "      1. errcode  = 3", "         errtext  = ERROR-100"})>
    <InlineData("btnS3F27",
        New String() {"----- S3F27 sent", "    access moce = 1", "    port count  = 2", "      2. port = 2",
            "----- S3F28 rcvd", "    caack     = 0", "      1. port     = 1", "         errcode  = 3", "         errtext  = ERROR-100"},
        New String() {"----- S3F27 rcvd", "    access moce = 1", "    port count  = 2", "      1. port = 1", "      2. port = 2",
            "----- S3F28 sent", "    caack     = 0", "    err_count = 1", "      1. port     = 1", "         errcode  = 3", "         errtext  = ERROR-100"})>
    <InlineData("btnS5F1",
        New String() {"----- S5F1 sent", "      alid     = 103", "      alcd     = 2", "      altx     = Chamber Pressure-2 Over", "      on/off   = 1",
            "----- S5F2 rcvd", "      ack  = 0"},
        New String() {"----- S5F1 rcvd", "      alid     = 103", "      alcd     = 2", "      altx     = Chamber Pressure-2 Over", "      on/off   = 1",
            "----- S5F2 sent", "      ack = 0"})>
    <InlineData("btnS5F3",
        New String() {"----- S5F3 sent", "      alid     = 103", "      aled     = 128", "----- S5F4 rcvd", "      ack  = 0"},
        New String() {"----- S5F3 rcvd", "      alid     = 103", "      aled     = 128", "----- S5F4 sent", "      ack = 0"})>
    <InlineData("btnS5F5",
        New String() {"----- S5F5 sent", "      alid count = 3", "        3. alid = 102",
            "----- S5F6 rcvd", "        1. alid    = 1", "           altx    = Chamber Temperature Over",
            "        3. alid    = 102", "           alcd    = 3", "           altx    = Chamber Pressure-2 Over"},
        New String() {"----- S5F5 rcvd", "      alid count = 3", "        1. alid = 1", "        2. alid = 101", "        3. alid = 102",
            "----- S5F6 sent", "      alid count = 3", "        1. alid    = 1", "           alcd    = 2", "           altx    = Chamber Temperature Over",
            "        2. alid    = 101", "           alcd    = 2", "           altx    = Chamber Pressure-1 Over",
            "        3. alid    = 102", "           alcd    = 3", "           altx    = Chamber Pressure-2 Over"})>
    Public Sub ButtonSendsAndThePeerAnswers(ByVal button As String, ByVal log As String(), ByVal peerLog As String())
        ' The starting positions are taken before the click, so older text already in the shared
        ' log cannot satisfy this row's waits; starting later would risk skipping a reply that
        ' arrives quickly.
        Dim from As Integer = LinkFixture.Read(f.Log).Length
        Dim peerFrom As Integer = LinkFixture.Read(f.PeerLog).Length
        ' Clicking the named button makes the VB program send its message, and everything after
        ' this waits on that message's effects in the two logs.
        f.Click(button)
        For Each s As String In peerLog
            ' The position WaitLog returns becomes the start of the next search, so the peer's
            ' texts must appear in the listed order; for btnS3F17, "1. lotid   = LOTID-0" has to
            ' come before "25. lotid   = LOTID-24", and both before "----- S3F18 sent".
            peerFrom = LinkFixture.WaitLog(f.PeerLog, s, peerFrom)
        Next
        ' The peer's log is waited on first because the reply the sender logs is the peer's
        ' answer; by the time "----- S3F18 sent" is found, the sender has usually already received
        ' or is about to receive it.
        For Each s As String In log ' the reply may come before "sent" is logged
            ' The returned position is dropped and every search restarts at from, so the sender's
            ' texts are checked only for presence, not order; a row can therefore list "-----
            ' S3F18 rcvd" after "----- S3F17 sent" even when the log holds them the other way
            ' round, and may pick single items such as "25. lotid   = LOTID-24" without listing
            ' the others.
            LinkFixture.WaitLog(f.Log, s, from)
        Next
    End Sub
End Class
