Imports Xunit

''' <summary>
''' Stream 1 buttons of the VB program: the message goes to the C# peer (EQ mode), which logs it and
''' answers; the sender logs the reply.
''' </summary>
<Collection("link")>
Public Class S1JobTests
    ''' <summary>
    ''' This is the fixture shared with the other "link" classes, so the mode set here stays in
    ''' effect for them unless reset.
    ''' </summary>
    Private ReadOnly f As LinkFixture

    Public Sub New(ByVal f As LinkFixture)
        Me.f = f
    End Sub

    ' button, menu mode to set first, texts in the sender's log, texts in order in the peer's log
    <Theory>
    <InlineData("btnS1F1", "menuHost",
        New String() {"----- S1F1 sent ei = 0", "----- S1F2 rcvd ei = 0", "      mdln = MODEL1 softrev = REV1.0"},
        New String() {"----- S1F1 rcvd", "----- S1F2 sent ei = 0"})>
    <InlineData("btnS1F3", "menuEQ",
        New String() {"----- S1F3 sent ei = 0", "----- S1F4 rcvd-----", "      1 2013070610000023", "      2 5", "      3 1"},
        New String() {"----- S1F3_rcvd-----", "      1. 8192", "      2. 8193", "      3. 8194", "----- S1F4 sent-----", "      1 2013070610000023", "      2 5", "      3 1"})>
    <InlineData("btnS1F11", "menuEQ",
        New String() {"----- S1F11 sent ei = 0", "----- S1F12 rcvd-----", "      1.  name  = SV_Clock", "      1.  units = 10ms",
            "      2.  name  = SV_CommunicationState", "      3.  name  = SV_ControlState", "      3.  units = state", "----- S1F12 rcvd ei = 0"},
        New String() {"----- S1F11_rcvd-----", "      1. 8192", "      2. 8193", "      3. 8194", "----- S1F12 sent-----", "      1.  name  = SV_Clock"})>
    <InlineData("btnS1F13", "menuHost",
        New String() {"----- S1F13 sent ei = 0", "      ack     = 0", "      mdln    = MODEL1", "      softrev = REV1.0", "----- S1F14 rcvd ei = 0"},
        New String() {"----- S1F13 rcvd", "      ack     = 0", "      mdln    = MODEL1", "      softrev = REV1.0", "----- S1F14 sent ei = 0"})>
    <InlineData("btnS1F15", "menuEQ",
        New String() {"----- S1F15 sent ei = 0", "----- S1F16 rcvd ei = 0", "      ack = 0"},
        New String() {"----- S1F15 rcvd", "----- S1F16 sent ei = 0", "      ACK  = 0"})>
    <InlineData("btnS1F17", "menuEQ",
        New String() {"----- S1F17 sent ei = 0", "----- S1F18 rcvd ei = 0", "      ack = 0"},
        New String() {"----- S1F17 rcvd", "----- S1F18 sent ei = 0", "      ACK  = 0"})>
    Public Sub ButtonSendsAndThePeerAnswers(ByVal button As String, ByVal mode As String, ByVal log As String(), ByVal peerLog As String())
        ' Both offsets are taken before any click, so only text written by this row can match.
        Dim from As Integer = LinkFixture.Read(f.Log).Length
        Dim peerFrom As Integer = LinkFixture.Read(f.PeerLog).Length
        ' S1F1 and S1F13 run in Host mode; the other rows run in EQ mode.
        f.Click(mode)
        Try
            f.Click(button)
            For Each s As String In peerLog
                ' Each peer text is sought from where the previous one was found, so the peer's
                ' texts must appear in the listed order.
                peerFrom = LinkFixture.WaitLog(f.PeerLog, s, peerFrom)
            Next
            For Each s As String In log ' the reply may come before "sent" is logged
                ' Each sender text is sought from the same starting offset, so only its presence
                ' after the click is checked, not its order.
                LinkFixture.WaitLog(f.Log, s, from)
            Next
        Finally
            ' Finally runs even when a wait fails, so the next test still starts in EQ mode.
            f.Click("menuEQ")
        End Try
    End Sub
End Class
