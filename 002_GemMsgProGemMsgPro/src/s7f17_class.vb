Imports System.Runtime.InteropServices

''' <summary>
''' Handles the process program ID list. S7F17 sends the PPID list and S7F18 answers with an ack.
''' </summary>
Class s7f17_class

    ''' <summary>
    ''' Capacity in bytes of each unmanaged buffer used for encoding. It is passed both to
    ''' set_dshmsg and to the encoder as the limit.
    ''' </summary>
    Const BUFF_SIZE = 4096
    ''' <summary>
    ''' Shared by every send_req call in this class and passed to D_SendRequest as the transaction
    ''' ID argument.
    ''' </summary>
    Shared trid_send As Integer = 0
    ''' <summary>
    ''' PP_COUNT must not exceed the length of ppid_list (3), because the loops index ppid_list(0)
    ''' to ppid_list(PP_COUNT - 1).
    ''' </summary>
    Shared PP_COUNT As Integer = 3
    ''' <summary>
    ''' The IDs are sent in this order. With PP_COUNT at 3, the loops put PPID100, then PPID200,
    ''' then PPID300.
    ''' </summary>
    Shared ppid_list() As String = {"PPID100", "PPID200", "PPID300"}
    ''' <summary>
    ''' These are the ack codes placed in S7F18: 0 when the received S7F17 decoded and 1 when it did
    ''' not.
    ''' </summary>
    Shared ACK As Integer = 0
    Shared NAK As Integer = 1
    '-------------------------------------------------------------------------------
    '   s7f17 send request
    '-------------------------------------------------------------------------------
    Shared Function send_req() As Integer
        Dim smsg As DSHMSG
        Dim p_buff As IntPtr
        Dim msglen As Integer = 0
        Dim ei As Integer
        Dim info As New TPPID_LIST
        Dim idx As Integer
        '----------------------------------------------------------
        smsg = New DSHMSG
        ' Allocated before encoding and freed at the end of the function on every path, including
        ' encode and send errors.
        p_buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        '----------------------------------------------------------
        Call set_dshmsg(smsg, 7, 17, 1, p_buff, BUFF_SIZE)
        ' The list is initialized with PP_COUNT before any put, and each put appends one ID.
        Call DshInitTPPID_LIST(info, PP_COUNT)
        For idx = 0 To PP_COUNT - 1
            Call DshPutTPPID_LIST(info, ppid_list(idx))
        Next
        ' msglen receives the encoded byte count. It is copied into smsg.length so that only the
        ' encoded bytes are sent, not the whole 4096-byte buffer.
        ei = DSH_EncodeS7F17(p_buff, BUFF_SIZE, info, msglen)
        '----------------------------------------------------------
        If ei = 0 Then
            smsg.length = msglen
            ' Reached only after a successful encode. A nonzero result here becomes the function's
            ' return value.
            ei = D_SendRequest(dvno, smsg, trid_send)
            If ei = 0 Then
                ' The display reads the string pointers held in info, so it has to run before
                ' DshFreeTPPID_LIST frees them.
                Call disp_TPPID_LIST("S7F17 sent", info)
            Else
                Call OutLog("      S7F17 send request error")
            End If
        Else
            Call OutLog("    S7F17 Send - Encode Error")
        End If
        '----------------------------------------------------------
        Call DshFreeTPPID_LIST(info)
        Marshal.FreeCoTaskMem(p_buff)
        ' Returns 0 only when both the encode and the send succeeded. Otherwise it returns the
        ' code from whichever step failed.
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   s7f17 receive request
    '-------------------------------------------------------------------------------
    Shared Function recv_req(ByRef smsg As DSHMSG, _
                             ByVal trid As Integer) As Integer
        Dim ei As Integer
        Dim ei_dec As Integer
        Dim rsp_ack As Integer
        Dim rmsg As DSHMSG
        Dim info As New TPPID_LIST
        Dim p_buff As IntPtr
        Dim msglen As Integer = 0
        '-------------------------------------------------------
        ei_dec = DSH_DecodeS7F17(smsg.buffer, smsg.length, info)
        If ei_dec = 0 Then
            Call disp_TPPID_LIST("S7F17 rcvd", info)
            rsp_ack = ACK
        Else
            Call OutLog("----- S7F17 rcvd")
            Call OutLog("      DSH_DecodeS7F17() error")
            rsp_ack = NAK
        End If
        '----------------------------------------------------------
        rmsg = New DSHMSG
        p_buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' Reply header for stream 7, function 18. The third argument is 0 here, while the request
        ' senders in these files pass 1.
        Call set_dshmsg(rmsg, 7, 18, 0, p_buff, BUFF_SIZE)
        ei = DSH_EncodeS7F18(p_buff, BUFF_SIZE, rsp_ack, msglen)
        '----------------------------------------------------------
        rmsg.length = msglen
        ' The function returns this send result. The reply length was taken from msglen as set by
        ' the encode call above.
        ei = D_SendResponse(rmsg, trid)
        Call OutLog("----- S7F18 sent")
        Call OutLog("      ack = " & rsp_ack.ToString)
        ' info is freed on both paths, including after a failed decode.
        Call DshFreeTPPID_LIST(info)
        Marshal.FreeCoTaskMem(p_buff)
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   s7f17 receive response
    '-------------------------------------------------------------------------------
    Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim ei As Integer
        Dim rsp_ack As Integer = 0
        ' The decoder fills rsp_ack. When decoding fails, nothing is logged and only the error
        ' code goes back to the caller.
        ei = DSH_DecodeS7F18(smsg.buffer, smsg.length, rsp_ack)
        If ei = 0 Then
            Call OutLog("----- S7F18 rcvd")
            Call OutLog("      ack  = " & rsp_ack.ToString)
        End If
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   s7f17 display
    '-------------------------------------------------------------------------------
    Shared Sub disp_TPPID_LIST(ByVal title As String, _
                               ByRef list As TPPID_LIST)
        Dim idx As Integer

        Call OutLog(Convert.ToString("----- ") + title)
        Call OutLog("      pp count = " & list.count.ToString)
        ' With a count of 0, only the title and count lines are logged.
        If list.count > 0 Then
            Dim p_ppid(list.count - 1) As IntPtr
            ' list.ppid_list points to count unmanaged string pointers. They are copied into a
            ' managed IntPtr array so that each one can be read with PtrToStringAnsi.
            Call Marshal.Copy(list.ppid_list, p_ppid, 0, list.count)
            For idx = 0 To list.count - 1
                ' Entries are numbered from 1, so three IDs log as "1. PPID100" through "3.
                ' PPID300".
                Call OutLog("       " & (idx + 1).ToString & ". " & _
                             Marshal.PtrToStringAnsi(p_ppid(idx)))
            Next
        End If
    End Sub

End Class
