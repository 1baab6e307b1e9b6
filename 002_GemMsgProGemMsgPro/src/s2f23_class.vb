' Sends an S2F23 trace request built from fixed settings, and answers incoming S2F23 requests with
' an S2F24 acknowledge. send_req fills a TTRACE_INFO with the trace ID, dsper, totsmp, repgsz and
' two status-variable IDs. It then encodes and sends the request and frees it. recv_req decodes
' the request and picks ACK (0) or NAK (1) from the decode result. It then always encodes an S2F24
' reply. recv_rsp decodes the returned code and logs it.
Imports System.Runtime.InteropServices

Friend Class s2f23_class

    Private Const BUFF_SIZE As Integer = 4096
    Private Shared trace_id As String = "TRACEID_01"
    Private Shared dsper As String = "00000100"
    Private Shared totsmp As Integer = 9
    ''' <summary>
    ''' disp_TTRACE_INFO logs these back as stored, for example totsmp = 9 and repgsz = 3.
    ''' </summary>
    Private Shared repgsz As Integer = 3

    Private Shared SV_COUNT As Integer = 2
    ''' <summary>
    ''' SV_COUNT must not exceed this array's length, because send_req reads svid_list(0) through
    ''' svid_list(SV_COUNT - 1).
    ''' </summary>
    Private Shared svid_list() As UInteger = {&H2001, &H2002}

    Private Shared ACK As Integer = 0
    Private Shared NAK As Integer = 1

    Public Shared Function send_req() As Integer
        Dim pbuff As IntPtr
        Dim ei As Integer
        Dim trace_info As TTRACE_INFO
        Dim out_length As Integer
        Dim dmsg As DSHMSG

        ' Each call passes a fresh trid of 0; no transaction ID is kept between calls.
        Dim trid As Integer = 0
        trace_info = New TTRACE_INFO
        out_length = 0
        dmsg = New DSHMSG
        pbuff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(dmsg, 2, 23, 1, pbuff, BUFF_SIZE)

        ' mesage preparation
        [LIB].DshInitTTRACE_INFO(trace_info, trace_id, dsper, totsmp, repgsz, SV_COUNT)
        ' DshInitTTRACE_INFO was sized with SV_COUNT, and each slot from 0 to SV_COUNT - 1 is then
        ' filled by index.
        For ix As Integer = 0 To SV_COUNT - 1
            [LIB].DshPutTTRACE_INFO(trace_info, ix, svid_list(ix))
        Next

        ei = API.DSH_EncodeS2F23(pbuff, BUFF_SIZE, trace_info, out_length)
        If ei = 0 Then
            dmsg.length = out_length
            ei = HSMS.D_SendRequest(comm_lib.dvno, dmsg, trid)
            If ei = 0 Then
                disp_TTRACE_INFO("S2F23 sent ", trace_info)
            Else
                formMain.OutLog("    S2F23 send error" & vbLf)
            End If
        Else
            formMain.OutLog("    S2F23 Encode Error" & vbLf)
        End If
        ' Freed on every path, after the sent values have been logged.
        [LIB].DshFreeTTRACE_INFO(trace_info)
        Marshal.FreeCoTaskMem(pbuff)

        Return ei
    End Function

    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim pbuff As IntPtr
        Dim ei As Integer
        Dim trace_info As TTRACE_INFO
        Dim out_length As Integer = 0
        Dim out_ack As Integer = 0

        trace_info = New TTRACE_INFO
        ei = API.DSH_DecodeS2F23(smsg.buffer, smsg.length, trace_info)
        If ei = 0 Then
            disp_TTRACE_INFO("S2F23 rcvd ", trace_info)
            ' The decode result only chooses the reply code. ei is overwritten by the encode
            ' below, so the return value reflects only the encode and the send.
            out_ack = ACK
        Else
            formMain.OutLog("----- S2F23 rcvd")
            formMain.OutLog("     S2F23 Decode Error" & vbLf)
            out_ack = NAK
        End If

        ' sending
        Dim rspmsg As DSHMSG
        rspmsg = New DSHMSG
        pbuff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(rspmsg, 2, 24, 0, pbuff, BUFF_SIZE)
        ' Runs on both decode outcomes, so the sender always receives an acknowledge when encoding
        ' succeeds.
        ei = API.DSH_EncodeS2F24(pbuff, BUFF_SIZE, out_ack, out_length)
        If ei = 0 Then
            rspmsg.length = out_length
            ei = HSMS.D_SendResponse(rspmsg, trid)
            If ei = 0 Then
                formMain.OutLog("----- S2F24 sent" & vbLf)
                formMain.OutLog("     ack = " & out_ack.ToString)
            Else
                formMain.OutLog("----- S2F24 send error" & vbLf)
            End If
        Else
            formMain.OutLog("      DSH_EncodeS2F24() error" & vbLf)
        End If

        Marshal.FreeCoTaskMem(pbuff)
        ' Released on both decode outcomes, because trace_info was created before decoding.
        [LIB].DshFreeTTRACE_INFO(trace_info)
        Return ei
    End Function

    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rec_ack As Integer = 0
        formMain.OutLog("----- S2F24 rcvd")
        Dim ei As Integer = API.DSH_DecodeS2F24(smsg.buffer, smsg.length, rec_ack)
        If ei = 0 Then
            formMain.OutLog("      ack = " & rec_ack.ToString)
        Else
            formMain.OutLog("----- DSH_DecodeS1F12() Decode Error")
        End If
        Return ei
    End Function

    Private Shared Sub disp_TTRACE_INFO(ByVal title As String, ByRef info As TTRACE_INFO)
        formMain.OutLog("----- " & title & " ----------")
        formMain.OutLog("    traceid = " & Marshal.PtrToStringAnsi(info.trid))
        formMain.OutLog("    dsper   = " & Marshal.PtrToStringAnsi(info.dsper))
        formMain.OutLog("    totsmp  = " & info.totsmp.ToString)
        formMain.OutLog("    repgsz  = " & info.repgsz.ToString)
        formMain.OutLog("    sv count= " & info.svid_count.ToString)
        ' The guard skips the copy and loop when no IDs are present. IDs are copied as Integer and
        ' printed in decimal, so &H2001 is logged as 8193.
        If info.svid_count > 0 Then
            Dim ary(info.svid_count - 1) As Integer
            Marshal.Copy(info.svid_list, ary, 0, info.svid_count)
            For ix As Integer = 0 To info.svid_count - 1
                formMain.OutLog("      svid = " & ary(ix).ToString)
            Next
        End If
    End Sub

End Class
