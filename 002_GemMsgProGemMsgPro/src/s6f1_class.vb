' Builds, sends, answers and logs the S6F1 trace-data message and its S6F2 reply through the DSH
' encode and decode calls and the D_Send functions. send_req fills a TTRACE_DATA with two status
' values, encodes it into an unmanaged buffer and sends it as a request. recv_req decodes an
' incoming S6F1 and answers with an S6F2 carrying ACK or NAK, while recv_rsp only decodes and logs
' the S6F2 reply. disp_S6F1 logs a TTRACE_DATA for both the sending and the receiving side. Each
' method frees the unmanaged blocks and DSH structures it allocates before returning.
Imports System.Runtime.InteropServices

Class s6f1_class

    ''' <summary>
    ''' Used both to allocate each message buffer and as the limit handed to set_dshmsg and the
    ''' encoder, so the two always agree.
    ''' </summary>
    Const BUFF_SIZE = 4096
    ''' <summary>
    ''' Transaction id slot passed to D_SendRequest for every request sent from this class; it is
    ''' shared across calls.
    ''' </summary>
    Shared trid_send As Integer = 0
    Shared TRID As String = "TRID001"
    ''' <summary>
    ''' SV_COUNT is passed to DshInitTTRACE_DATA and matches the two DshPutTTRACE_DATA calls in
    ''' send_req.
    ''' </summary>
    Shared SMPLIN As Integer = 1
    Shared STIME As String = "2013071013450412"
    Shared SV_COUNT As Integer = 2
    Shared SV_VAL_1 As Integer = 1
    Shared SV_VAL_2 As Integer = 5
    ''' <summary>
    ''' S6F2 codes that recv_req sends back: 0 when the S6F1 decodes and 1 when it does not.
    ''' </summary>
    Shared ACK As Integer = 0
    Shared NAK As Integer = 1
    '-------------------------------------------------------------------------------
    '   s6f1 send request
    '-------------------------------------------------------------------------------
    Shared Function send_req() As Integer
        ' Returns 0 only when both the encode and the send succeed; otherwise it returns the
        ' failing status.
        Dim smsg As DSHMSG
        Dim p_buff As IntPtr
        Dim p_val As IntPtr
        Dim ap_sv As IntPtr
        Dim msglen As Integer = 0
        Dim info As New TTRACE_DATA
        Dim s As New TTRACE_SV
        Dim ei As Integer
        '----------------------------------------------------------
        p_val = Marshal.AllocCoTaskMem(256)
        smsg = New DSHMSG
        ' set_dshmsg attaches p_buff to smsg and the encoder fills it, so it must stay allocated
        ' until D_SendRequest returns; it is freed at the end of the method.
        p_buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        '----------------------------------------------------------
        Call set_dshmsg(smsg, 6, 1, 1, p_buff, BUFF_SIZE)
        Call DshInitTTRACE_DATA(info, TRID, SMPLIN, STIME, SV_COUNT)
        ' First SV is value 1, put as U2. s is freed right after it is put into info, so the same
        ' variable can be initialised again for the next value.
        Call copy_int_to_ptr(p_val, SV_VAL_1)
        Call DshInitTTRACE_SV(s, HSMS.ICODE_U2, 1, p_val)
        Call DshPutTTRACE_DATA(info, s)
        Call DshFreeTTRACE_SV(s)
        '-------------------------------------
        Call copy_int_to_ptr(p_val, SV_VAL_2)
        Call DshInitTTRACE_SV(s, HSMS.ICODE_U1, 1, p_val)
        Call DshPutTTRACE_DATA(info, s)
        Call DshFreeTTRACE_SV(s)
        '-------------------------------------
        ei = DSH_EncodeS6F1(p_buff, BUFF_SIZE, info, msglen)
        '----------------------------------------------------------
        If ei = 0 Then
            smsg.length = msglen
            ei = D_SendRequest(dvno, smsg, trid_send)
            If ei = 0 Then
                ' The trace contents are displayed only after a successful send; a failed send
                ' logs an error line instead.
                Call disp_S6F1("S6F1 sent", info)
            Else
                Call OutLog("----- S6F1 send request error")
            End If
        Else
            Call OutLog("    S6F1 Encode Error")

        End If
        '----------------------------------------------------------
        Call DshFreeTTRACE_DATA(info)
        Marshal.FreeCoTaskMem(p_buff)
        Marshal.FreeCoTaskMem(p_val)
        Return ei
    End Function
    '-------------------------------------------------------------------------------
    '   s6f1 receive request
    '-------------------------------------------------------------------------------
    Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim ei As Integer
        Dim ei_dec As Integer
        Dim p_buff As IntPtr
        Dim rsp_ack As Integer
        Dim sdf() As Integer
        Dim ss As Integer
        Dim info As New TTRACE_DATA
        Dim msglen As Integer = 0
        ReDim sdf(0)
        Dim rmsg As New DSHMSG
        '---------------------------------------------------------------------------
        p_buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' The reply header is prepared before decoding, so the ACK path and the NAK path can both
        ' reuse rmsg and p_buff.
        Call set_dshmsg(rmsg, 6, 2, 0, p_buff, BUFF_SIZE)
        ei_dec = DSH_DecodeS6F1(smsg.buffer, smsg.length, info)
        If ei_dec = 0 Then
            Call disp_S6F1("S6F1 rcvd", info)
            ' On the ACK path, an encode or send failure is only logged, and that nonzero ei is
            ' returned.
            ei = DSH_EncodeS6F2(p_buff, BUFF_SIZE, ACK, msglen)
            If ei = 0 Then
                rmsg.length = msglen
                ei = D_SendResponse(rmsg, trid)
                If ei = 0 Then
                    Call OutLog("----- S6F2 sent")
                    Call OutLog("      ACK = " & ACK.ToString)

                Else
                    Call OutLog("      D_SendResponse() error ei = " & ei.ToString)

                End If

            Else
                Call OutLog("      DSH_EncodeS6F2() error")

            End If
        Else
            Call OutLog("      DSH_DecodeS6F1() error")
            ' On the NAK path, a decode failure still gets an S6F2 reply with code 1, so a
            ' malformed S6F1 is answered as well.
            rsp_ack = NAK
            ei = DSH_EncodeS6F2(p_buff, BUFF_SIZE, rsp_ack, msglen)
            rmsg.length = msglen
            ei = D_SendResponse(rmsg, trid)
            Call OutLog("----- S6F2 sent")
            Call OutLog("      ack = " & NAK.ToString)
        End If
        ' info is freed even when decoding failed.
        Call DshFreeTTRACE_DATA(info)
        Marshal.FreeCoTaskMem(p_buff)
        Return ei
    End Function
    '-------------------------------------------------------------------------------
    '   s6f1 receive response
    '-------------------------------------------------------------------------------
    Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        ' Handles the S6F2 reply to send_req by decoding its single ack code and logging it; trid
        ' is not used, and the return value is 0 when decoding succeeds.
        Dim ei As Integer
        Dim rsp_ack As Integer
        rsp_ack = 0
        Call OutLog("----- S6F2 rcvd")
        ei = DSH_DecodeS6F2(smsg.buffer, smsg.length, rsp_ack)
        If ei = 0 Then
            Call OutLog("      ack  = " & rsp_ack.ToString)
        Else
            Call OutLog("      S6F2 decode error")

        End If
        Return ei
    End Function
    '-------------------------------------------------------------------------------
    '   s6f1 display
    '-------------------------------------------------------------------------------
    Shared Sub disp_S6F1(ByVal title As String, _
                         ByRef info As TTRACE_DATA)
        Dim s As TTRACE_SV
        Dim i As Integer
        Dim idx As Integer
        Dim p_val As IntPtr
        p_val = Marshal.AllocCoTaskMem(256)

        ' With a count of 0, p_sv becomes an empty array (upper bound -1), and the If below skips
        ' the copy.
        Dim p_sv(info.count - 1) As IntPtr
        Call OutLog(Convert.ToString("----- ") + title + "-----")
        Call OutLog("      traceid = " & Marshal.PtrToStringAnsi(info.trid))
        Call OutLog("      simpln  = " & info.smpln.ToString)
        Call OutLog("      stime   = " & Marshal.PtrToStringAnsi(info.stime))
        Call OutLog("      sv count= " & info.count.ToString)
        If info.count > 0 Then
            Call Marshal.Copy(info.sv_list, p_sv, 0, info.count)
            For idx = 0 To info.count - 1
                s = Marshal.PtrToStructure(p_sv(idx), GetType(TTRACE_SV))
                Call dsh_edit_vdval(p_val, s.format, s.sv, 0)
                Call OutLog("      " & (idx + 1).ToString & ". " & Marshal.PtrToStringAnsi(p_val))
            Next
        End If
        Marshal.FreeCoTaskMem(p_val)
    End Sub

End Class
