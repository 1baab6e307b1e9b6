' Sends, answers and logs the S15F7 request and its S15F8 reply through the DSH library. send_req
' encodes the fixed object spec and sends it to device dvno. recv_req decodes an incoming S15F7
' and always replies with an S15F8, whose ack depends on whether the decode worked. recv_rsp
' decodes and logs an S15F8 that arrives. Every unmanaged buffer is allocated and freed within the
' same call, and all output goes to formMain.OutLog.
Imports System.Runtime.InteropServices

Class s15f7_class
    Private Const BUFF_SIZE = 4096
    Private Shared trid_send As Integer = 0
    Private Shared OBJSPEC As String = "RCP100"
    ''' <summary>
    ''' recv_req puts 0 in the reply after a successful decode and 1 after a failed one.
    ''' </summary>
    Private Shared RMACK As Integer = 0
    Private Shared RMNAK As Integer = 1
    ''' <summary>
    ''' Both entries use code 3 and differ only in their text. recv_req adds both to every reply,
    ''' whatever the ack.
    ''' </summary>
    Private Shared ERR1_CODE As Integer = 3
    Private Shared ERR1_TEXT As String = "ERROR-100"
    Private Shared ERR2_CODE As Integer = 3
    Private Shared ERR2_TEXT As String = "ERROR-200"


    Public Shared Function send_req() As Integer
        Dim buff_s As IntPtr
        Dim ret_err As Integer = 0
        Dim s15f7msg As New DSHMSG
        send_req = 0

        ' set_dshmsg attaches this buffer to the message, so it is freed only after D_SendRequest
        ' has returned.
        buff_s = Marshal.AllocCoTaskMem(BUFF_SIZE)
        set_dshmsg(s15f7msg, 15, 7, 1, buff_s, BUFF_SIZE)
        ' A zero result means the encode worked, and ret_err then holds the encoded length that
        ' becomes the message length. send_req returns either the nonzero encode result or
        ' D_SendRequest's result.
        send_req = DSH_EncodeS15F7(buff_s, BUFF_SIZE, OBJSPEC, ret_err)
        If (send_req = 0) Then
            s15f7msg.length = ret_err
            send_req = D_SendRequest(dvno, s15f7msg, trid_send)
            If send_req = 0 Then
                disp_S15F7("S15F7 sent", OBJSPEC)
            Else
                Call formMain.OutLog("      S15F7 send request error")
            End If
        Else
            Call formMain.OutLog("    S15F7 Send - Encode Error")
        End If
        Marshal.FreeCoTaskMem(buff_s)
    End Function

    Public Shared Function recv_req(ByRef smsg As DSHMSG, trid As Integer) As Integer
        Dim buff_r As IntPtr
        Dim decode_err As Integer
        Dim ack As Integer
        Dim erinfo As New TRCP_S15F8_INFO
        Dim ret_err As Integer = 0
        Dim repmsg As New DSHMSG

        ' Receives the decoded object spec as an ANSI string, which is read only when the decode
        ' returns 0.
        buff_r = Marshal.AllocCoTaskMem(128)
        decode_err = DSH_DecodeS15F7(smsg.buffer, smsg.length, buff_r)
        If decode_err = 0 Then
            disp_S15F7("S15F7 rcvd", Marshal.PtrToStringAnsi(buff_r))
            ack = RMACK
        Else
            Call formMain.OutLog("----- S15F7 rcvd")
            Call formMain.OutLog("      DSH_DecodeS15F7() error")
            ack = RMNAK
        End If
        Marshal.FreeCoTaskMem(buff_r)

        ' The reply is built even when decoding failed, so the sender still gets an S15F8,
        ' carrying RMNAK in that case.
        erinfo = New TRCP_S15F8_INFO
        repmsg = New DSHMSG
        Dim buff_s As IntPtr = Marshal.AllocCoTaskMem(BUFF_SIZE)
        set_dshmsg(repmsg, 15, 8, 0, buff_s, BUFF_SIZE)
        ' The last argument, 2, matches the two DshPutTRCP_S15F8_INFO calls that follow.
        DshInitTRCP_S15F8_INFO(erinfo, 1024, ack, 2)
        DshPutTRCP_S15F8_INFO(erinfo, ERR1_CODE, ERR1_TEXT)
        DshPutTRCP_S15F8_INFO(erinfo, ERR2_CODE, ERR2_TEXT)

        DSH_EncodeS15F8(buff_s, BUFF_SIZE, erinfo, ret_err)
        repmsg.length = ret_err
        recv_req = D_SendResponse(repmsg, trid)
        disp_TRCP_ERR("S15F8 sent", erinfo)
        Marshal.FreeCoTaskMem(buff_s)
        ' erinfo is released only after disp_TRCP_ERR has read its error list.
        DshFreeTRCP_S15F8_INFO(erinfo)
    End Function

    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, trid As Integer) As Integer
        Dim decode_err As Integer
        Dim erinfo As New TRCP_S15F8_INFO

        decode_err = DSH_DecodeS15F8(smsg.buffer, smsg.length, erinfo)
        If decode_err = 0 Then
            disp_TRCP_ERR("S15F8 rcvd", erinfo)
        Else
            Call formMain.OutLog("----- S15F8 rcvd")
            Call formMain.OutLog("      DSH_DecodeS15F8() error")
        End If
        Return decode_err
    End Function

    Private Shared Sub disp_S15F7(ByVal title As String, ByVal spec As String)
        Dim buff_s As IntPtr = Marshal.AllocCoTaskMem(256)

        Call formMain.OutLog(Convert.ToString("----- ") & title)
        Call formMain.OutLog(Convert.ToString("    objspec     = ") & spec)
        Marshal.FreeCoTaskMem(buff_s)
    End Sub

    ''' <summary>
    ''' err_list is an unmanaged array of err_count pointers to TERR_INFO. With err_count 2, ary
    ''' gets indices 0 and 1, and Marshal.Copy fills both. Each pointer is then marshalled to a
    ''' TERR_INFO, and its code and ANSI text are logged as entries 1 and 2.
    ''' </summary>
    Private Shared Sub disp_TRCP_ERR(ByVal title As String, ByRef erinfo As TRCP_S15F8_INFO)
        Dim i As Integer
        Dim ary() As IntPtr
        Dim erclass As New TERR_INFO

        Call formMain.OutLog(Convert.ToString("----- ") & title)
        Call formMain.OutLog("    rmspace   = " & erinfo.rmspace.ToString)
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
