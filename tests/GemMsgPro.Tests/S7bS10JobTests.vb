Imports Xunit

''' <summary>
''' S7F17 S7F19 S7F23 S7F25 S7F27 S7F29 S10F1 S10F3 S10F5 in the VB program: the button sends, the C#
''' peer decodes, logs and answers, the VB program logs the reply. None of these classes branches on
''' get_side().
''' </summary>
<Collection("link")>
Public Class S7bS10JobTests
    ''' <summary>
    ''' The same LinkFixture is shared across the "link" collection, so this class drives the same
    ''' VB program and peer as the other job test classes, and their logs carry over between tests.
    ''' </summary>
    Private ReadOnly f As LinkFixture

    ''' <summary>
    ''' xUnit supplies the collection's shared fixture here, which keeps one link open for all the
    ''' rows instead of starting a new one for each test.
    ''' </summary>
    Public Sub New(ByVal f As LinkFixture)
        Me.f = f
    End Sub

    ' each text list is waited for in order: what the sender logs on sending, what the peer logs,
    ' what the sender logs on the reply
    <Theory>
    <InlineData("btnS7F17",
        New String() {"----- S7F17 sent", "pp count = 3", "1. PPID100", "2. PPID200", "3. PPID300"},
        New String() {"----- S7F17 rcvd", "pp count = 3", "1. PPID100", "2. PPID200", "3. PPID300", "----- S7F18 sent", "ack = 0"},
        New String() {"----- S7F18 rcvd", "ack  = 0"})>
    <InlineData("btnS7F19",
        New String() {"----- S7F19 sent"},
        New String() {"----- S7F19 rcvd", "----- S7F20 sent", "pp count = 3", "1. PPID100", "3. PPID300"},
        New String() {"----- S7F20 rcvd", "pp count = 3", "1. PPID100", "2. PPID200", "3. PPID300"})>
    <InlineData("btnS7F23",
        New String() {"----- S7F23 sent", "ppid        = PPID100", "mdln        = MDLN100", "softrev     = SOFT100", "ccode_count = 2",
                      "1. ccode     = CCODE_1", "para count = 2", "1. para    = PARA_1", "2. para    = 1234",
                      "2. ccode     = CCODE_2", "para count = 2", "1. para    = PARA_2", "2. para    = 2345"},
        New String() {"----- S7F23 rcvd", "ppid        = PPID100", "mdln        = MDLN100", "softrev     = SOFT100", "ccode_count = 2",
                      "1. ccode     = CCODE_1", "para count = 2", "1. para    = PARA_1", "2. para    = 1234",
                      "2. ccode     = CCODE_2", "para count = 2", "1. para    = PARA_2", "2. para    = 2345",
                      "----- S7F24 sent", "ack = 0"},
        New String() {"----- S7F24 rcvd", "ack  = 0"})>
    <InlineData("btnS7F25",
        New String() {"----- S7F25 sent", "ppid    = PPID100"},
        New String() {"----- S7F25 rcvd", "ppid    = PPID100", "----- S7F26 sent", "ppid        = PPID100", "ccode_count = 2",
                      "1. ccode     = CCODE_1", "2. para    = 1234", "2. ccode     = CCODE_2", "2. para    = 2345"},
        New String() {"----- S7F26 rcvd", "ppid        = PPID100", "mdln        = MDLN100", "softrev     = SOFT100", "ccode_count = 2",
                      "1. ccode     = CCODE_1", "para count = 2", "1. para    = PARA_1", "2. para    = 1234",
                      "2. ccode     = CCODE_2", "para count = 2", "1. para    = PARA_2", "2. para    = 2345"})>
    <InlineData("btnS7F27",
        New String() {"----- S7F27 sent", "ppid      = PPID100", "err_count = 2", "1. ackc7a   = 1", "seq num  = 101", "errw7    = ERRW7_1",
                      "2. ackc7a   = 2", "seq num  = 202", "errw7    = ERRW7_2"},
        New String() {"----- S7F27 rcvd", "ppid      = PPID100", "err_count = 2", "1. ackc7a   = 1", "seq num  = 101", "errw7    = ERRW7_1",
                      "2. ackc7a   = 2", "seq num  = 202", "errw7    = ERRW7_2", "----- S7F28 sent"},
        New String() {"----- S7F28 rcvd"})>
    <InlineData("btnS7F29",
        New String() {"----- S7F29 sent", "length  = 1000"},
        New String() {"----- S7F29 rcvd", "length  = 1000", "----- S7F2 sent", "ack = 0"},
        New String() {"----- S7F2 rcvd", "ack  = 0"})>
    <InlineData("btnS10F1",
        New String() {"----- S10F1 sent", "tid       = 2", "term text = This is a sample text."},
        New String() {"----- S10F1 rcvd", "tid       = 2", "term text = This is a sample text.", "----- S10F2 sent", "ack = 0"},
        New String() {"----- S10F2 rcvd", "ack  = 0"})>
    <InlineData("btnS10F3",
        New String() {"----- S10F3 sent", "tid       = 2", "term text = This is a sample text."},
        New String() {"----- S10F3 rcvd", "tid       = 2", "term text = This is a sample text.", "----- S10F4 sent", "ack = 0"},
        New String() {"----- S10F4 rcvd", "ack  = 0"})>
    <InlineData("btnS10F5",
        New String() {"----- S10F5 sent", "tid        = 2", "text count = 3", "1. text = Check TERM_TEXT100-1000",
                      "2. text = Check TERM_TEXT100-2000", "3. text = Check TERM_TEXT100-3000"},
        New String() {"----- S10F5 rcvd", "tid        = 2", "text count = 3", "1. text = Check TERM_TEXT100-1000",
                      "2. text = Check TERM_TEXT100-2000", "3. text = Check TERM_TEXT100-3000", "----- S10F6 sent", "ack = 0"},
        New String() {"----- S10F6 rcvd", "ack  = 0"})>
    Public Sub ButtonSendsAndBothLogsShowMessageAndReply(ByVal button As String, ByVal sent As String(), ByVal peer As String(), ByVal reply As String())
        ' Each row's three lists are handed to Job as the sending, peer and reply texts; a list
        ' may pick out a few lines, as btnS7F19's peer list names only items 1 and 3 while its
        ' reply list names all three. The reply need not be the next function: btnS7F29 expects
        ' the peer to answer with S7F2. btnS7F27 checks only the "----- S7F28 rcvd" header for its
        ' reply.
        f.Job(button, sent, peer, reply)
    End Sub
End Class
