Imports System.Runtime.InteropServices
Imports Xunit

''' <summary>
''' S6F1 S6F11 S6F15 S6F19 S6F23 S7F1 S7F3 S7F5 in the VB program: the button sends, the C# peer decodes,
''' logs and answers, the VB program logs the reply. None of these classes branches on get_side().
''' </summary>
<Collection("link")>
Public Class S6S7aJobTests
    Private ReadOnly f As LinkFixture

    Public Sub New(ByVal f As LinkFixture)
        Me.f = f
    End Sub

    ' each text list is waited for in order: what the sender logs on sending, what the peer logs,
    ' what the sender logs on the reply
    <Theory>
    <InlineData("btnS6F1",
        New String() {"----- S6F1 sent-----", "traceid = TRID001", "simpln  = 1", "stime   = 2013071013450412", "sv count= 2", "1. 1", "2. 5"},
        New String() {"----- S6F1 rcvd-----", "traceid = TRID001", "simpln  = 1", "stime   = 2013071013450412", "sv count= 2", "1. 1", "2. 5",
                      "----- S6F2 sent", "ACK = 0"},
        New String() {"----- S6F2 rcvd", "ack  = 0"})>
    <InlineData("btnS6F11",
        New String() {"----- S6F11 sent", "ceid     = 100", "rp count = 1", "rpid     = 100", "v count  = 2", "2. 1"},
        New String() {"----- S6F11 rcvd", "ceid     = 100", "rp count = 1", "rpid     = 100", "v count  = 2", "2. 1",
                      "----- S6F12 sent", "ack = 0"},
        New String() {"----- S6F12 rcvd", "ack  = 0"})>
    <InlineData("btnS6F15",
        New String() {"----- S6F15 sent", "ceid  = 100"},
        New String() {"----- S6F15 rcvd", "ceid  = 100",
                      "----- S6F16 sent", "ceid     = 100", "rp count = 1", "rpid     = 100", "v count  = 2", "2. 1"},
        New String() {"----- S6F16 rcvd", "ceid     = 100", "rp count = 1", "rpid     = 100", "v count  = 2", "2. 1"})>
    <InlineData("btnS6F19",
        New String() {"----- S6F19 sent", "rpid  = 100"},
        New String() {"----- S6F19 rcvd", "rpid  = 100",
                      "----- S6F20 sent", "rpid      = 100", "vid count = 2", "2. 0x01"},
        New String() {"----- S6F20 rcvd", "vid count = 2", "2. 0x01"})>
    <InlineData("btnS6F23",
        New String() {"----- S6F23 sent ei = 0", "rsdc  = 1"},
        New String() {"----- S6F23 rcvd", "rsdc  = 1", "----- S6F24 sent ei = 0", "RSDA  = 0"},
        New String() {"----- S6F24 rcvd ei = 0", "rsda  = 0"})>
    <InlineData("btnS7F1",
        New String() {"----- S7F1 sent", "ppid    = PPID100", "length  = 1000"},
        New String() {"----- S7F1 rcvd", "ppid    = PPID100", "length  = 1000", "----- S7F2 sent", "ack = 0"},
        New String() {"----- S7F2 rcvd", "ack  = 0"})>
    <InlineData("btnS7F3",
        New String() {"----- S7F3 sent", "ppid    = PPID100", "ppbody  = PPBODY-10000000"},
        New String() {"----- S7F3 rcvd", "ppid    = PPID100", "ppbody  = PPBODY-10000000", "----- S7F4 sent", "ack = 0"},
        New String() {"----- S7F4 rcvd", "ack  = 0"})>
    <InlineData("btnS7F5",
        New String() {"----- S7F5 sent", "ppid    = PPID100"},
        New String() {"----- S7F5 rcvd", "ppid    = PPID100", "----- S7F6 sent", "ppid    = PPID100", "ppbody  = PPBODY-10000000"},
        New String() {"----- S7F6 rcvd", "ppid    = PPID100", "ppbody  = PPBODY-10000000"})>
    Public Sub ButtonSendsAndBothLogsShowMessageAndReply(ByVal button As String, ByVal sent As String(), ByVal peer As String(), ByVal reply As String())
        f.Job(button, sent, peer, reply)
    End Sub
End Class
