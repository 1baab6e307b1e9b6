' Builds, sends and answers S7F23 formatted process program messages and their S7F24 replies.
' send_req fills a TS7F23_INFO with PPID, MDLN, SOFTREV and two command codes, each holding an
' ASCII parameter and a U4 parameter, then encodes the structure and sends it as a request.
' recv_req decodes an incoming S7F23, logs it, frees it and answers with an S7F24 whose ack is 0
' or 1, and recv_rsp decodes and logs that ack. disp_TS7F23_INFO walks the structure through two
' levels of pointer arrays to log every code and parameter.
Imports System.Runtime.InteropServices

Class s7f23_class
    ''' <summary>
    ''' Used both to allocate each message buffer and as the limit given to set_dshmsg and the
    ''' encoder.
    ''' </summary>
    Const BUFF_SIZE = 4096
    Shared trid_send As Integer = 0
    ''' <summary>
    ''' Fixed sample content for send_req. PARA12 and PARA22 are UInt32 but pass through CInt, which
    ''' throws OverflowException above 2147483647; the values 1234 and 2345 fit.
    ''' </summary>
    Shared PPID As String = "PPID100"
    Shared MDLN As String = "MDLN100"
    Shared SOFTREV As String = "SOFT100"
    Shared CCODE1 As String = "CCODE_1"
    Shared PARA11 As String = "PARA_1"
    Shared PARA12 As UInt32 = 1234
    Shared CCODE2 As String = "CCODE_2"
    Shared PARA21 As String = "PARA_2"
    Shared PARA22 As UInt32 = 2345
    ''' <summary>
    ''' S7F24 ack codes: ACK (0) after a good decode and NAK (1) after a failed one.
    ''' </summary>
    Shared ACK As Integer = 0
    Shared NAK As Integer = 1

    '-------------------------------------------------------------------------------
    '   s7f23 send request
    '-------------------------------------------------------------------------------
    Shared Function send_req() As Integer
        ' Returns 0 only when both the encode and the send succeed; otherwise it returns the
        ' failing status.
        Dim smsg As DSHMSG
        Dim p_buff As IntPtr
        Dim msglen As Integer = 0
        Dim ei As Integer
        Dim info As New TS7F23_INFO
        Dim ccode As TFPP_CCODE
        Dim p_val As IntPtr
        '----------------------------------------------------------
        smsg = New DSHMSG
        p_buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        info = New TS7F23_INFO
        ccode = New TFPP_CCODE
        '----------------------------------------------------------
        Call set_dshmsg(smsg, 7, 23, 1, p_buff, BUFF_SIZE)
        ' 64-byte scratch block that carries each U4 parameter into DshPutTFPP_CCODE; it is reused
        ' for the second code's value.
        p_val = Marshal.AllocCoTaskMem(64)
        '-------------------------
        Call DshInitTS7F23_INFO(info, PPID, MDLN, SOFTREV, 2)
        '-------------------------
        Call DshInitTFPP_CCODE(ccode, HSMS.ICODE_A, CCODE1, 2)
        Call DshPutTFPP_CCODE(ccode, HSMS.ICODE_A, PARA11)
        ' For example, PARA12 (1234) becomes Integer 1234 and is written into p_val before being
        ' put as U4.
        Call copy_int_to_ptr(p_val, CInt(PARA12))
        Call DshPutTFPP_CCODE(ccode, HSMS.ICODE_U4, p_val)
        Call DshPutTS7F23_INFO(info, ccode)
        Call DshFreeTFPP_CCODE(ccode)
        '-------------------------
        Call DshInitTFPP_CCODE(ccode, HSMS.ICODE_A, CCODE2, 2)
        Call DshPutTFPP_CCODE(ccode, HSMS.ICODE_A, PARA21)
        ' p_val is overwritten with 2345 only after the first code has been put and freed.
        Call copy_int_to_ptr(p_val, CInt(PARA22))
        Call DshPutTFPP_CCODE(ccode, HSMS.ICODE_U4, p_val)
        Call DshPutTS7F23_INFO(info, ccode)
        Call DshFreeTFPP_CCODE(ccode)
        '-------------------------
        ei = DSH_EncodeS7F23(p_buff, BUFF_SIZE, info, msglen)
        '----------------------------------------------------------
        If ei = 0 Then
            smsg.length = msglen
            ei = D_SendRequest(dvno, smsg, trid_send)
            If ei = 0 Then
                ' The structure is logged only after a successful send.
                Call disp_TS7F23_INFO("S7F23 sent", info)
            Else
                Call OutLog("      S7F23 send request error")
            End If
        Else
            Call OutLog("    S7F23 Send - Encode Error")
        End If
        '----------------------------------------------------------
        Call DshFreeTS7F23_INFO(info)
        Marshal.FreeCoTaskMem(p_buff)
        Marshal.FreeCoTaskMem(p_val)
        Return ei
    End Function
    '-------------------------------------------------------------------------------
    '   s7f23 receive request
    '-------------------------------------------------------------------------------
    Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        ' Decodes into info and answers with S7F24 under the caller's trid. The return value is
        ' the D_SendResponse status, so a decode failure whose NAK reply is sent successfully
        ' still returns 0.
        Dim ei As Integer
        Dim rsp_ack As Integer
        Dim rmsg As DSHMSG
        Dim p_buff As IntPtr
        Dim msglen As Integer = 0
        Dim info As TS7F23_INFO
        Dim ei_enc As Integer
        '----------------------------------------------------------
        info = New TS7F23_INFO
        ei_enc = DSH_DecodeS7F23(smsg.buffer, smsg.length, info)
        If ei_enc = 0 Then
            Call disp_TS7F23_INFO("S7F23 rcvd", info)
            rsp_ack = ACK
        Else
            Call OutLog("----- S7F23 rcvd")
            Call OutLog("      DSH_DecodeS7F23() error")
            rsp_ack = NAK
        End If
        ' info is freed before the reply is built, since the reply needs only the ack code.
        Call DshFreeTS7F23_INFO(info)
        '----------------------------------------------------------
        rmsg = New DSHMSG
        p_buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' The reply header uses 7, 24 and 0, and p_buff is freed once D_SendResponse has returned.
        Call set_dshmsg(rmsg, 7, 24, 0, p_buff, BUFF_SIZE)
        Call DSH_EncodeS7F24(p_buff, BUFF_SIZE, rsp_ack, msglen)
        rmsg.length = msglen
        ei = D_SendResponse(rmsg, trid)
        Call OutLog("----- S7F24 sent")
        Call OutLog("      ack = " & rsp_ack.ToString)
        Marshal.FreeCoTaskMem(p_buff)
        Return ei
    End Function
    '-------------------------------------------------------------------------------
    '   s7f23 receive response
    '-------------------------------------------------------------------------------
    Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        ' Logs the ack only when the S7F24 decodes; trid is unused.
        Dim ei As Integer
        Dim rsp_ack As Integer = 0
        ei = DSH_DecodeS7F24(smsg.buffer, smsg.length, rsp_ack)
        If ei = 0 Then
            Call OutLog("----- S7F24 rcvd")
            Call OutLog("      ack  = " & rsp_ack.ToString)
        End If
        Return ei
    End Function
    '-------------------------------------------------------------------------------
    '   s7f23 display
    '-------------------------------------------------------------------------------
    Shared Sub disp_TS7F23_INFO(ByVal title As String, _
                                ByRef info As TS7F23_INFO)
        ' info.ccode_list points to ccode_count pointers to TFPP_CCODE, and each code's ppara_list
        ' points to ppara_count pointers to TFPP_PARA. Each level is copied into an IntPtr array
        ' with Marshal.Copy and marshalled entry by entry. dsh_edit_vdval renders every code and
        ' parameter by its format into one reused 256-byte p_val. For send_req's data, this logs
        ' two codes, each with a para count of 2.
        Dim p_ccode() As IntPtr
        Dim i As Integer
        Dim j As Integer
        Dim p_val As IntPtr
        Dim ccode As TFPP_CCODE
        Dim p_para() As IntPtr
        Dim para As TFPP_PARA
        '----------------------------------------------
        Call OutLog(Convert.ToString("----- ") + title)
        Call OutLog("      ppid        = " & Marshal.PtrToStringAnsi(info.ppid))
        Call OutLog("      mdln        = " & Marshal.PtrToStringAnsi(info.mdln))
        Call OutLog("      softrev     = " & Marshal.PtrToStringAnsi(info.softrev))
        Call OutLog("      ccode_count = " & info.ccode_count.ToString)
        ' With no codes, nothing is copied and p_val is never allocated, which is why its free
        ' sits inside this If.
        If info.ccode_count > 0 Then
            ReDim p_ccode(info.ccode_count - 1)
            Call Marshal.Copy(info.ccode_list, p_ccode, 0, info.ccode_count)
            ccode = New TFPP_CCODE
            p_val = Marshal.AllocCoTaskMem(256)
            For i = 0 To info.ccode_count - 1
                ccode = Marshal.PtrToStructure(p_ccode(i), GetType(TFPP_CCODE))
                Call dsh_edit_vdval(p_val, ccode.ccode_fmt, ccode.ccode, 0)
                Call OutLog("        " & (i + 1).ToString & ". ccode     = " & Marshal.PtrToStringAnsi(p_val))
                Call OutLog("          para count = " & ccode.ppara_count.ToString)
                ' Codes without parameters skip the inner copy and loop.
                If ccode.ppara_count > 0 Then
                    para = New TFPP_PARA
                    ReDim p_para(ccode.ppara_count - 1)
                    Call Marshal.Copy(ccode.ppara_list, p_para, 0, ccode.ppara_count)
                    For j = 0 To ccode.ppara_count - 1
                        para = Marshal.PtrToStructure(p_para(j), GetType(TFPP_PARA))
                        Call dsh_edit_vdval(p_val, para.ppara_fmt, para.ppara, 0)
                        Call OutLog("          " & (j + 1).ToString & ". para    = " & Marshal.PtrToStringAnsi(p_val))
                    Next
                End If
            Next
            Marshal.FreeCoTaskMem(p_val)
        End If
    End Sub


End Class
