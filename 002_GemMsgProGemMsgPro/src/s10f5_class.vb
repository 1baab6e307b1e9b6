' Sends and answers S10F5 messages carrying a terminal id and a list of texts over HSMS. send_req
' fills a TTERMTEXT_INFO through the [LIB] helpers with three fixed texts, encodes it into a
' 4096-byte unmanaged buffer and sends it as a request. recv_req decodes an incoming S10F5 into a
' TTERMTEXT_INFO and always answers with S10F6 on the given transaction id, and recv_rsp decodes
' the S10F6 that comes back. disp_S10F5 logs the terminal id, text count and each text for both
' the sent and the received message.
Imports System.Runtime.InteropServices

Class s10f5_class
    ' --------------------------------------------------------------------------------
    '  S10F5 - Terminal Display, Single (Text List)
    ' --------------------------------------------------------------------------------
    Const BUFF_SIZE As Integer = 4096

    ''' <summary>
    ''' Passed to HSMS.D_SendRequest for each S10F5; shared by all sends because the field is
    ''' Shared.
    ''' </summary>
    Private Shared trid_send As Integer = 0                              ' トランザクションID（S10F5の送信用）
    '
    Private Shared TID As Integer = 2                                    ' 端末番号
    Private Shared TERM_TEXT1 As String = "Check TERM_TEXT100-1000"      ' 表示テキスト1
    Private Shared TERM_TEXT2 As String = "Check TERM_TEXT100-2000"      ' 表示テキスト2
    Private Shared TERM_TEXT3 As String = "Check TERM_TEXT100-3000"      ' 表示テキスト3
    '
    Private Shared ACK As Integer = 0                                    ' ack
    Private Shared NAK As Integer = 1

    Public Shared Function send_req() As Integer

        Dim ptr As IntPtr
        Dim msg_len As Integer
        Dim ret As Integer
        Dim smsg As DSHMSG
        Dim info As TTERMTEXT_INFO

        msg_len = 0
        smsg = New DSHMSG()
        ptr = Marshal.AllocCoTaskMem(BUFF_SIZE)
        set_dshmsg(smsg, 10, 5, 1, ptr, BUFF_SIZE)
        ' trmText --> msg
        info = New TTERMTEXT_INFO()
        ' The third argument, 3, matches the three DshPutTTERMTEXT_INFO calls that follow; the
        ' texts go into the list in the order put.
        [LIB].DshInitTTERMTEXT_INFO(info, TID, 3)
        [LIB].DshPutTTERMTEXT_INFO(info, TERM_TEXT1)
        [LIB].DshPutTTERMTEXT_INFO(info, TERM_TEXT2)
        [LIB].DshPutTTERMTEXT_INFO(info, TERM_TEXT3)
        ' The encoder reads the filled info and reports the encoded size in msg_len, which becomes
        ' smsg.length only when encoding succeeds.
        ret = API.DSH_EncodeS10F5(ptr, BUFF_SIZE, info, msg_len)
        If ret = 0 Then
            smsg.length = msg_len
            ret = HSMS.D_SendRequest(dvno, smsg, trid_send)
            If ret = 0 Then
                ' The info just encoded is logged, so the log shows exactly the tid and texts that
                ' were sent.
                disp_S10F5("S10F5 sent", info)
            Else
                formMain.OutLog("      S10F5 send request error")
            End If
        Else
            formMain.OutLog("    S10F5 Send - Encode Error")
        End If

        Marshal.FreeCoTaskMem(ptr)
        ' ptr is freed on every path; 0 means both encode and send succeeded, otherwise the
        ' failing step's code is returned.
        Return ret

    End Function

    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ret As Integer
        Dim send_len As Integer
        Dim sptr As IntPtr
        Dim info As TTERMTEXT_INFO
        ' ack
        Dim ack_code As Integer
        ' ack msg
        Dim ptext As IntPtr
        Dim smsg_ack As DSHMSG

        ' msg --> parameters
        send_len = 0
        ptext = Marshal.AllocCoTaskMem(256)
        info = New TTERMTEXT_INFO()
        ' On success info holds tid, text_count and text_list, which disp_S10F5 reads.
        ret = API.DSH_DecodeS10F5(smsg.buffer, smsg.length, info)
        If ret = 0 Then
            disp_S10F5("S10F5 rcvd", info)
            ' A good decode is answered with ACK (0), a failed one with NAK (1); the S10F6 reply
            ' is sent either way.
            ack_code = ACK
        Else
            formMain.OutLog("----- S10F5 rcvd")
            formMain.OutLog("      DSH_DecodeS10F5() error")
            ack_code = NAK
        End If

        ' msg -->
        smsg_ack = New DSHMSG()
        sptr = Marshal.AllocCoTaskMem(BUFF_SIZE)
        set_dshmsg(smsg_ack, 10, 6, 0, sptr, BUFF_SIZE)
        ' The encode result goes unchecked; send_len, starting at 0, carries the encoded size into
        ' smsg_ack.length.
        API.DSH_EncodeS10F6(sptr, BUFF_SIZE, ack_code, send_len)
        smsg_ack.length = send_len
        ' The reply is tied to the received trid; since ret is reassigned here, the return reports
        ' only the reply send, not the decode.
        ret = HSMS.D_SendResponse(smsg_ack, trid)
        formMain.OutLog("----- S10F6 sent")
        formMain.OutLog("      ack = " + ack_code.ToString)

        ' free memories
        Marshal.FreeCoTaskMem(ptext)
        Marshal.FreeCoTaskMem(sptr)
        Return ret

    End Function

    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ret As Integer
        Dim ack_code As Integer
        '
        ack_code = 0
        ' Extracts only the ack code; nothing is logged when decoding fails, and that status is
        ' returned.
        ret = API.DSH_DecodeS10F6(smsg.buffer, smsg.length, ack_code)
        If ret = 0 Then
            formMain.OutLog("----- S10F6 rcvd")
            formMain.OutLog("      ack  = " + ack_code.ToString)
        End If
        Return ret

    End Function

    ''' <summary>
    ''' Used by send_req after a successful send and by recv_req after a successful decode, so info
    ''' is always filled when it runs.
    ''' </summary>
    Private Shared Sub disp_S10F5(ByVal title As String, ByRef info As TTERMTEXT_INFO)

        formMain.OutLog("----- " + title)
        formMain.OutLog("      tid        = " + info.tid.ToString)
        formMain.OutLog("      text count = " + info.text_count.ToString)
        ' With no texts, the pointer copy and the list are skipped and only tid and count are
        ' logged.
        If info.text_count > 0 Then
            Dim ptabl(0 To info.text_count - 1) As IntPtr
            ' text_list is read as text_count native pointers; with a count of 3, ptabl gets three
            ' entries, indexes 0 to 2.
            Marshal.Copy(info.text_list, ptabl, 0, info.text_count)
            For i As Integer = 0 To info.text_count - 1
                ' Each pointer is read as an ANSI string and numbered from 1, so three texts log
                ' as "1.", "2." and "3.".
                formMain.OutLog("        " + (i + 1).ToString + ". text = " + Marshal.PtrToStringAnsi(ptabl(i)))
            Next i
        End If

    End Sub

End Class
