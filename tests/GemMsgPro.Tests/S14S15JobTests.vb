Imports Xunit

''' <summary>
''' S14F9 S14F11 S15F3 S15F5 S15F7 S15F9 S15F13 S15F17 in the VB program: the button sends, the C# peer
''' decodes, logs and answers, the VB program logs the reply. None of these classes branches on get_side().
''' </summary>
<Collection("link")>
Public Class S14S15JobTests
    ''' <summary>
    ''' The program and the C# peer stay running and linked across all rows here and across the
    ''' other "link" classes. xUnit runs these classes one at a time, so rows never overlap on the
    ''' shared link.
    ''' </summary>
    Private ReadOnly f As LinkFixture

    ''' <summary>
    ''' xUnit builds a new instance of this class for each row but passes in the same collection
    ''' fixture every time.
    ''' </summary>
    Public Sub New(ByVal f As LinkFixture)
        Me.f = f
    End Sub

    ' each text list is waited for in order: what the sender logs on sending, what the peer logs,
    ' what the sender logs on the reply
    <Theory>
    <InlineData("btnS14F9",
        New String() {"----- S14F9 sent", "objspec    = equipment", "objtype    = ControlJob", "attr count = 12", "objid    = CJ-001",
                      "1. CARD-01", "plan     = PLAN1", "25. 25", "dst carid = CARD-02", "25. 74", "ceid  = 15821", "name   = RULE_NAME",
                      "value  = CTRL VALUE", "status = 5", "value  = OUT_VALUE", "order mgmt   = 1", "prjobid = PJ-001",
                      "state    = 4", "true/false = 1", "state      = 3"},
        New String() {"----- S14F9 rcvd", "objspec    = equipment", "objtype    = ControlJob", "attr count = 12", "objid    = CJ-001",
                      "1. CARD-01", "plan     = PLAN1", "25. 25", "dst carid = CARD-02", "25. 74", "ceid  = 15821", "name   = RULE_NAME",
                      "value  = CTRL VALUE", "status = 5", "value  = OUT_VALUE", "order mgmt   = 1", "prjobid = PJ-001",
                      "state    = 4", "true/false = 1", "state      = 3", "----- S14F10 sent", "objspec   = equipment",
                      "objack = 0", "err_count = 0"},
        New String() {"----- S14F10 rcvd", "objspec   = equipment", "objack    = 0", "err_count = 0"})>
    <InlineData("btnS14F11",
        New String() {"----- S14F11 sent", "objspec    = ABCDEF", "attr count = 12", "plan     = PLAN1", "ceid  = 15829",
                      "value  = OUT_VALUE", "prjobid = PJ-001", "state      = 3"},
        New String() {"----- S14F11 rcvd", "objspec    = ABCDEF", "attr count = 12", "plan     = PLAN1", "ceid  = 15829",
                      "value  = OUT_VALUE", "prjobid = PJ-001", "state      = 3", "----- S14F12 sent", "objack = 0", "err_count = 0"},
        New String() {"----- S14F12 rcvd", "objack    = 0", "err_count = 0"})>
    <InlineData("btnS15F3",
        New String() {"----- S15F3 sent", "rmnsspec     = RCP100", "rmnscmd      = 2"},
        New String() {"----- S15F3 rcvd", "rmnsspec     = RCP100", "rmnscmd      = 2", "----- S15F4 sent", "rmack     = 0",
                      "err_count = 2", "1. errcode  = 3", "errtext  = ERROR-100", "2. errcode  = 3", "errtext  = ERROR-200"},
        New String() {"----- S15F4 rcvd", "rmack     = 0", "err_count = 2", "errtext  = ERROR-100", "errtext  = ERROR-200"})>
    <InlineData("btnS15F5",
        New String() {"----- S15F5 sent", "rmnsspec     = RCP100", "rmnsrmnewns  = RCP100A"},
        New String() {"----- S15F5 rcvd", "rmnsspec     = RCP100", "rmnsrmnewns  = RCP100A", "----- S15F6 sent", "rmack     = 0",
                      "err_count = 2", "errtext  = ERROR-200"},
        New String() {"----- S15F6 rcvd", "rmack     = 0", "err_count = 2", "errtext  = ERROR-100", "errtext  = ERROR-200"})>
    <InlineData("btnS15F7",
        New String() {"----- S15F7 sent", "objspec     = RCP100"},
        New String() {"----- S15F7 rcvd", "objspec     = RCP100", "----- S15F8 sent", "rmspace   = 1024", "rmack     = 0",
                      "err_count = 2", "errtext  = ERROR-200"},
        New String() {"----- S15F8 rcvd", "rmspace   = 1024", "rmack     = 0", "err_count = 2", "errtext  = ERROR-100",
                      "errtext  = ERROR-200"})>
    <InlineData("btnS15F9",
        New String() {"----- S15F9 sent", "objspec     = RCP100"},
        New String() {"----- S15F9 rcvd", "objspec     = RCP100", "----- S15F10 sent", "rcptate   = 1", "rcpvers   = VER100",
                      "rmack     = 0", "err_count = 2", "errtext  = ERROR-200"},
        New String() {"----- S15F10 rcvd", "rcptate   = 1", "rcpvers   = VER100", "rmack     = 0", "err_count = 2", "errtext  = ERROR-200"})>
    <InlineData("btnS15F13",
        New String() {"----- S15F13 sent", "rcpupdt      = 0", "rcpspec      = RCP100", "rcpbody      = RCPBODY100020003000",
                      "attr count    = 2", "1. attr_id  = RCPPARA_1", "attr_val = PARAVAL-10000", "2. attr_id  = RCPPARA_2",
                      "attr_val = PARAVAL-20000"},
        New String() {"----- S15F13 rcvd", "rcpupdt      = 0", "rcpspec      = RCP100", "rcpbody      = RCPBODY100020003000",
                      "attr count    = 2", "1. attr_id  = RCPPARA_1", "attr_val = PARAVAL-10000", "2. attr_id  = RCPPARA_2",
                      "attr_val = PARAVAL-20000", "----- S15F14 sent", "rmack     = 0", "err_count = 2", "errtext  = ERROR-200"},
        New String() {"----- S15F14 rcvd", "rmack     = 0", "err_count = 2", "errtext  = ERROR-100", "errtext  = ERROR-200"})>
    <InlineData("btnS15F17",
        New String() {"----- S15F17 sent", "objspec     = RCP100", "rcpseccode  = 1"},
        New String() {"----- S15F17 rcvd", "objspec     = RCP100", "rcpseccode  = 1", "----- S15F18 sent", "q_count   = 1",
                      "rcpbody   = RCPBODY100020003000", "r_count   = 0", "m_count   = 2", "rcpseqnum  = RCPSEC_100", "1. atrid    = RCPPARA_1",
                      "attrdata = PARAVAL-10000", "2. atrid    = RCPPARA_2", "attrdata = PARAVAL-20000", "rcpseqnum  = RCPSEC_200",
                      "2. atrid    = RCPPARA_4", "attrdata = PARAVAL-40000", "rmack     = 0", "err_count = 2", "2. errcode  = 7",
                      "errtext  = ERR_TEXT9"},
        New String() {"----- S15F18 rcvd", "q_count   = 1", "rcpbody   = RCPBODY100020003000", "r_count   = 0", "s_count   = 2",
                      "rcpseqnum  = RCPSEC_100", "attrdata = PARAVAL-10000", "attrdata = PARAVAL-20000", "rcpseqnum  = RCPSEC_200",
                      "2. atrid    = RCPPARA_4", "attrdata = PARAVAL-40000", "rmack     = 0", "err_count = 2", "1. errcode  = 6",
                      "errtext  = ERR_TEXT6", "2. errcode  = 7", "errtext  = ERR_TEXT9"})>
    Public Sub ButtonSendsAndBothLogsShowMessageAndReply(ByVal button As String, ByVal sent As String(), ByVal peer As String(), ByVal reply As String())
        ' Job receives the row's button, sender list, peer list and reply list together. Because
        ' the lists are only matched in order, each one is a sample of its log: lines may be
        ' skipped but not reordered. For example, the S15F6 peer list names only ERROR-200 after
        ' "err_count = 2", while the sender's list for the same reply names both ERROR-100 and
        ' ERROR-200. Labels and spacing differ between the two programs, such as "objack = 0" in
        ' the peer and "objack    = 0" in the sender for S14F10. Each list therefore holds the
        ' exact text of its own log.
        f.Job(button, sent, peer, reply)
    End Sub
End Class
