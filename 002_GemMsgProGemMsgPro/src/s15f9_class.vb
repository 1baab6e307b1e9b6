' Carries out the S15F9 exchange: it sends the request and answers or logs the S15F10 reply. The
' flow matches the S15F7 handling. send_req encodes the object spec into a 4096-byte buffer and
' sends it. recv_req decodes the received spec, picks RMACK or RMNAK, and replies with the fixed
' recipe status, version and two error entries. recv_rsp decodes a reply and prints it.
' disp_TRCP_ERR prints a TRCP_S15F10_INFO for both the sent and the received reply.
Imports System.Runtime.InteropServices

Class s15f9_class
    Private Const BUFF_SIZE = 4096
    Private Shared trid_send As Integer = 0
    Private Shared OBJSPEC As String = "RCP100"
    Private Shared RMACK As Integer = 0
    Private Shared RMNAK As Integer = 1
    ''' <summary>
    ''' RCPSTAT and RCPVER go into every S15F10 reply through DshInitTRCP_S15F10_INFO, whichever ack
    ''' is chosen.
    ''' </summary>
    Private Shared RCPSTAT As Integer = 1
    Private Shared RCPVER As String = "VER100"
    Private Shared ERR1_CODE As Integer = 3
    Private Shared ERR1_TEXT As String = "ERROR-100"
    Private Shared ERR2_CODE As Integer = 3
    Private Shared ERR2_TEXT As String = "ERROR-200"

    Public Shared Function send_req() As Integer
        Dim buff_s As IntPtr
        Dim ret_err As Integer = 0
        Dim s15f9msg As New DSHMSG
        send_req = 0

        buff_s = Marshal.AllocCoTaskMem(BUFF_SIZE)
        set_dshmsg(s15f9msg, 15, 9, 1, buff_s, BUFF_SIZE)
        ' ret_err receives the encoded byte count. It is copied into s15f9msg.length only when
        ' encoding returns 0, so a failed encode never reaches D_SendRequest.
        send_req = DSH_EncodeS15F9(buff_s, BUFF_SIZE, OBJSPEC, ret_err)

        If (send_req = 0) Then
            s15f9msg.length = ret_err
            send_req = D_SendRequest(dvno, s15f9msg, trid_send)
            If send_req = 0 Then
                disp_S15F9("S15F9 sent", OBJSPEC)
            Else
                Call formMain.OutLog("      S15F9 send request error")
            End If
        Else
            Call formMain.OutLog("    S15F9 Send - Encode Error")
        End If
        ' The freeing runs on every path, after both the encode and any send.
        Marshal.FreeCoTaskMem(buff_s)
    End Function

    Public Shared Function recv_req(ByRef smsg As DSHMSG, trid As Integer) As Integer
        Dim buff_r As IntPtr
        Dim decode_err As Integer
        Dim ack As Integer
        Dim erinfo As New TRCP_S15F10_INFO
        Dim ret_err As Integer = 0
        Dim repmsg As New DSHMSG

        ' Holds the decoded object spec, read as an ANSI string only after a zero decode result.
        ' It is freed before the reply is built because nothing later reads it.
        buff_r = Marshal.AllocCoTaskMem(1210)
        decode_err = DSH_DecodeS15F9(smsg.buffer, smsg.length, buff_r)
        If decode_err = 0 Then
            disp_S15F9("S15F9 rcvd", Marshal.PtrToStringAnsi(buff_r))
            ack = RMACK
        Else
            Call formMain.OutLog("----- S15F9 rcvd")
            Call formMain.OutLog("      DSH_DecodeS15F9() error")
            ' A failed decode still leads to a reply, with the NAK value 1 in place of 0.
            ack = RMNAK
        End If
        Marshal.FreeCoTaskMem(buff_r)

        erinfo = New TRCP_S15F10_INFO
        repmsg = New DSHMSG
        Dim buff_s As IntPtr = Marshal.AllocCoTaskMem(BUFF_SIZE)
        set_dshmsg(repmsg, 15, 10, 0, buff_s, BUFF_SIZE)
        ' The count 2 matches the two error entries added on the next lines.
        DshInitTRCP_S15F10_INFO(erinfo, RCPSTAT, RCPVER, ack, 2)
        DshPutTRCP_S15F10_INFO(erinfo, ERR1_CODE, ERR1_TEXT)
        DshPutTRCP_S15F10_INFO(erinfo, ERR2_CODE, ERR2_TEXT)

        DSH_EncodeS15F10(buff_s, BUFF_SIZE, erinfo, ret_err)
        repmsg.length = ret_err
        ' recv_req returns D_SendResponse's result. The result of the S15F10 encode only sets the
        ' length and is not returned.
        recv_req = D_SendResponse(repmsg, trid)
        disp_TRCP_ERR("S15F10 sent", erinfo)
        Marshal.FreeCoTaskMem(buff_s)
        DshFreeTRCP_S15F10_INFO(erinfo)
    End Function

    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, trid As Integer) As Integer
        Dim decode_err As Integer
        Dim erinfo As New TRCP_S15F10_INFO

        ' erinfo is freed only on the successful decode path, after it has been printed.
        decode_err = DSH_DecodeS15F10(smsg.buffer, smsg.length, erinfo)
        If decode_err = 0 Then
            disp_TRCP_ERR("S15F10 rcvd", erinfo)
            DshFreeTRCP_S15F10_INFO(erinfo)
        Else
            Call formMain.OutLog("----- S15F10 rcvd")
            Call formMain.OutLog("      DSH_DecodeS15F10() error")
        End If
        Return decode_err
    End Function

    Private Shared Sub disp_S15F9(ByVal title As String, ByVal spec As String)
        Dim buff_s As IntPtr = Marshal.AllocCoTaskMem(256)

        Call formMain.OutLog(Convert.ToString("----- ") & title)
        Call formMain.OutLog(Convert.ToString("    objspec     = ") & spec)
        Marshal.FreeCoTaskMem(buff_s)
    End Sub

    ''' <summary>
    ''' Prints rcpstat, the version string behind rcpver, rmack and err_count. It then copies
    ''' err_count pointers out of err_list and marshals each one to a TERR_INFO. For example,
    ''' err_count 2 gives entries numbered 1 and 2.
    ''' </summary>
    Private Shared Sub disp_TRCP_ERR(ByVal title As String, ByRef erinfo As TRCP_S15F10_INFO)
        Dim i As Integer
        Dim ary() As IntPtr
        Dim erclass As New TERR_INFO

        Call formMain.OutLog(Convert.ToString("----- ") & title)
        Call formMain.OutLog("    rcptate   = " & erinfo.rcpstat.ToString)
        Call formMain.OutLog("    rcpvers   = " & Marshal.PtrToStringAnsi(erinfo.rcpver))
        Call formMain.OutLog("    rmack     = " & erinfo.rmack.ToString)
        Call formMain.OutLog("    err_count = " & erinfo.err_count.ToString)

        If erinfo.err_count > 0 Then
            ReDim ary(erinfo.err_count - 1)
            Marshal.Copy(erinfo.err_list, ary, 0, erinfo.err_count)
            erclass = New TERR_INFO
            For i = 0 To erinfo.err_count - 1
                erclass = Marshal.PtrToStructure(ary(i), GetType(TERR_INFO))
                Call formMain.OutLog("      " & (i + 1).ToString & ". errcode  = " & erclass.errcode.ToString)
                Call formMain.OutLog("         errtext  = " & Marshal.PtrToStringAnsi(erclass.errtext))
            Next i
        End If
    End Sub

End Class
