Imports System.Runtime.InteropServices

''' <summary>
''' Handles the process program load inquiry. S7F1 sends a PPID and a length, and S7F2 returns an
''' ack.
''' </summary>
Class s7f1_class

    Const BUFF_SIZE = 4096
    ''' <summary>
    ''' Shared across calls and passed to D_SendRequest as the transaction ID argument.
    ''' </summary>
    Shared trid_send As Integer = 0
    ''' <summary>
    ''' The PPID sent in S7F1 on every call.
    ''' </summary>
    Shared PPID As String = "PPID100"
    ''' <summary>
    ''' This is the length value carried in S7F1. No program body is sent with this message.
    ''' </summary>
    Shared PP_LENGTH As Integer = 1000
    ''' <summary>
    ''' Ack codes returned in S7F2: 0 after a successful decode and 1 after a failed one.
    ''' </summary>
    Shared ACK As Integer = 0
    Shared NAK As Integer = 1
    '-------------------------------------------------------------------------------
    '   s7f1 send request
    '-------------------------------------------------------------------------------
    Shared Function send_req() As Integer
        Dim smsg As DSHMSG
        Dim p_buff As IntPtr
        Dim msglen As Integer = 0
        Dim ei As Integer
        '----------------------------------------------------------
        smsg = New DSHMSG
        ' Freed at the end of the function on every path, including encode and send errors.
        p_buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        '----------------------------------------------------------
        Call set_dshmsg(smsg, 7, 1, 1, p_buff, BUFF_SIZE)
        ' Encodes PPID100 with length 1000. msglen receives the encoded byte count, which becomes
        ' smsg.length.
        ei = DSH_EncodeS7F1(p_buff, BUFF_SIZE, PPID, PP_LENGTH, msglen)
        '----------------------------------------------------------
        If ei = 0 Then
            smsg.length = msglen
            ' Reached only when the encode succeeded. The function returns this result.
            ei = D_SendRequest(dvno, smsg, trid_send)
            If ei = 0 Then
                Call OutLog("----- S7F1 sent")
                Call OutLog(Convert.ToString("      ppid    = ") + PPID)
                Call OutLog("      length  = " & PP_LENGTH.ToString)
            Else
                Call OutLog("      S7F1 send request error")
            End If
        Else
            Call OutLog("    S7F1 Send - Encode Error")
        End If
        '----------------------------------------------------------
        Marshal.FreeCoTaskMem(p_buff)
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   s7f1 receive request
    '-------------------------------------------------------------------------------
    Shared Function recv_req(ByRef smsg As DSHMSG, _
                             ByVal trid As Integer) As Integer
        Dim ei As Integer
        Dim ei_dec As Integer
        Dim rmsg As DSHMSG
        Dim p_buff_svr As IntPtr
        Dim p_ppid As IntPtr
        Dim ppid_chars() As Char
        Dim len() As UInt32
        Dim rsp_ack As Integer
        Dim msglen As Integer = 0
        Dim pplen As UInt32
        '-------------------------------------------
        p_ppid = Marshal.AllocCoTaskMem(256)
        pplen = 0
        ' pplen is a UInt32 that starts at 0. It is logged only when the decode succeeds.
        ei_dec = DSH_DecodeS7F1(smsg.buffer, smsg.length, p_ppid, pplen)
        '-------------------------------------------
        If ei_dec = 0 Then
            Call OutLog("----- S7F1 rcvd")
            ' PtrToStringAnsi reads the decoded PPID from p_ppid up to its terminating zero byte.
            Call OutLog("      ppid    = " & Marshal.PtrToStringAnsi(p_ppid))
            Call OutLog("      length  = " & pplen.ToString)
            rsp_ack = ACK
        Else
            Call OutLog("----- S7F1 rcvd")
            Call OutLog("      DSH_DecodeS7F2() error")
            rsp_ack = NAK
        End If
        '-------------------------------------------
        rmsg = New DSHMSG
        ' A separate buffer for the reply, allocated after the decode so that p_ppid and this
        ' buffer are both live until the end.
        p_buff_svr = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' Reply header for stream 7, function 2, with 0 in the third argument as in the other
        ' responses.
        Call set_dshmsg(rmsg, 7, 2, 0, p_buff_svr, BUFF_SIZE)
        ' The encode result is not kept. ei comes from D_SendResponse.
        Call DSH_EncodeS7F2(p_buff_svr, BUFF_SIZE, rsp_ack, msglen)
        '-------------------------------------------
        rmsg.length = msglen
        ' The function's return value is this send result, whatever the decode returned.
        ei = D_SendResponse(rmsg, trid)
        Call OutLog("----- S7F2 sent")
        Call OutLog("      ack = " & rsp_ack.ToString)
        '-------------------------------------------
        Marshal.FreeCoTaskMem(p_ppid)
        ' Both unmanaged buffers are freed only after the reply has been sent.
        Marshal.FreeCoTaskMem(p_buff_svr)
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   s7f1 receive response
    '-------------------------------------------------------------------------------
    Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim ei As Integer
        Dim rsp_ack As Integer = 0
        ' Decodes the ack code from S7F2. When decoding fails, nothing is logged and only the
        ' error code is returned.
        ei = DSH_DecodeS7F2(smsg.buffer, smsg.length, rsp_ack)
        If ei = 0 Then
            Call OutLog("----- S7F2 rcvd")
            Call OutLog("      ack  = " & rsp_ack.ToString)
        End If
        Return ei
    End Function

End Class
