Imports System.Runtime.InteropServices

''' <summary>
''' Handles the program list inquiry. S7F19 carries no data, and the S7F20 reply lists the PPIDs.
''' </summary>
Class s7f19_class

    Const BUFF_SIZE = 4096
    ''' <summary>
    ''' Passed to D_SendRequest as the transaction ID argument and shared across calls.
    ''' </summary>
    Shared trid_send As Integer = 0
    Shared PP_COUNT As Integer = 3
    ''' <summary>
    ''' IDs returned in every S7F20 reply, in this order. With PP_COUNT at 3, all three are sent.
    ''' </summary>
    Shared ppid_list() As String = {"PPID100", "PPID200", "PPID300"}

    '-------------------------------------------------------------------------------
    '   s7f19 send request
    '-------------------------------------------------------------------------------
    Shared Function send_req() As Integer
        Dim ei As Integer
        Dim smsg As DSHMSG
        Dim p_buff As IntPtr
        Dim msg_len As Integer = 0
        '----------------------------------------------------------
        smsg = New DSHMSG
        ' The buffer is freed at the end whether the encode or the send fails.
        p_buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        '----------------------------------------------------------
        Call set_dshmsg(smsg, 7, 19, 1, p_buff, BUFF_SIZE)
        ' Only the message header is encoded, because S7F19 has no body.
        ei = DSH_EncodeS7F19(p_buff, BUFF_SIZE, msg_len)
        If ei = 0 Then
            smsg.length = msg_len
            ' Sent only after a successful encode. The smsg length is the header-only byte count
            ' from the encoder.
            ei = D_SendRequest(dvno, smsg, trid_send)
            If ei = 0 Then
                Call OutLog("----- S7F19 sent")
            Else
                Call OutLog("      S7F19 send request error")
            End If
        Else
            Call OutLog("    S7F19 Send - Encode Error")
        End If
        '----------------------------------------------------------
        Marshal.FreeCoTaskMem(p_buff)
        ' Returns 0 only if both the encode and the send succeeded.
        Return ei
    End Function
    '-------------------------------------------------------------------------------
    '   s7f19 receive request
    '-------------------------------------------------------------------------------
    Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim ei As Integer
        Dim rmsg As DSHMSG
        Dim p_buff As IntPtr
        Dim msglen As Integer = 0
        Dim list As TPPID_LIST
        Dim idx As Integer
        Dim ei_enc As Integer
        '----------------------------------------------------------
        ei_enc = DSH_DecodeS7F19(smsg.buffer, smsg.length)
        Call OutLog("----- S7F19 rcvd")
        rmsg = New DSHMSG
        p_buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' Reply header for stream 7, function 20, with 0 in the third argument as in the other
        ' responses.
        Call set_dshmsg(rmsg, 7, 20, 0, p_buff, BUFF_SIZE)
        list = New TPPID_LIST
        ' PP_COUNT must not exceed the length of ppid_list (3) for this loop to stay in range.
        Call DshInitTPPID_LIST(list, PP_COUNT)
        For idx = 0 To PP_COUNT - 1
            Call DshPutTPPID_LIST(list, ppid_list(idx))
        Next
        ' Encodes the list filled above. msglen receives the encoded byte count, which becomes the
        ' reply length.
        ei_enc = DSH_EncodeS7F20(p_buff, BUFF_SIZE, list, msglen)
        rmsg.length = msglen
        ei = D_SendResponse(rmsg, trid)
        If ei = 0 Then
            ' Displayed before DshFreeTPPID_LIST, because the display dereferences the list's
            ' string pointers.
            Call disp_TPPID_LIST("S7F20 sent", list)
        Else
            Call OutLog("      S7F20 send error")
        End If
        '-----------------------------------------------------------
        Call DshFreeTPPID_LIST(list)
        Marshal.FreeCoTaskMem(p_buff)
        ' The result is the send code alone. The decode and encode codes are not part of it.
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   s7f19 receive response
    '-------------------------------------------------------------------------------
    Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim ei As Integer
        Dim list As New TPPID_LIST
        ' The decoder fills the list from the received bytes, so its count can differ from
        ' PP_COUNT.
        ei = DSH_DecodeS7F20(smsg.buffer, smsg.length, list)
        If ei = 0 Then
            ' The log comes from the decoded list, so the count and IDs shown are those received.
            Call disp_TPPID_LIST("S7F20 rcvd", list)
            ' Freed after the display has read the entries, within the success branch.
            Call DshFreeTPPID_LIST(list)
        Else
            Call OutLog("----- S7F20 rcvd")
            Call OutLog("      S7F20 decode error")

        End If
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   s7f19 display
    '-------------------------------------------------------------------------------
    Shared Sub disp_TPPID_LIST(ByVal title As String, _
                               ByRef list As TPPID_LIST)
        Dim idx As Integer

        ' Logs the title first and then the count, so an empty list still leaves two log lines.
        Call OutLog(Convert.ToString("----- ") + title)
        Call OutLog("      pp count = " & list.count.ToString)
        If list.count > 0 Then
            Dim p_ppid(list.count - 1) As IntPtr
            ' Copies count pointers from unmanaged memory. For a count of 3, p_ppid holds indexes
            ' 0 to 2.
            Call Marshal.Copy(list.ppid_list, p_ppid, 0, list.count)
            For idx = 0 To list.count - 1
                Call OutLog("       " & (idx + 1).ToString & ". " & _
                             Marshal.PtrToStringAnsi(p_ppid(idx)))
            Next
        End If
    End Sub
End Class
