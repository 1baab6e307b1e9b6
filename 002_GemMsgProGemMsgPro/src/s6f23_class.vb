' Sends and answers an S6F23 carrying a single code, together with its S6F24 reply carrying a
' single code. send_req encodes RSDC into a 128-byte buffer and sends it as a request. recv_req
' decodes an incoming S6F23 and replies with S6F24, whose code RSDA is 0 after a good decode and 1
' otherwise, and recv_rsp decodes and logs that reply. RSDA is shared state that recv_req writes
' and that keeps its value after the call returns.
Imports System.Runtime.InteropServices

Public Class s6f23_class
    ''' <summary>
    ''' 128 bytes is both the allocation size and the limit given to set_dshmsg and each encoder,
    ''' since every message here carries one code.
    ''' </summary>
    Const BUFF_SIZE = 128
    Shared trid_send As Integer = 0
    Const ACK As Integer = 0
    ''' <summary>
    ''' RSDC is the fixed code that send_req sends; RSDA holds the reply code from the latest
    ''' recv_req call.
    ''' </summary>
    Shared RSDC As Integer = 1
    Shared RSDA As Integer = 0

    '-------------------------------------------------------------------------------
    '   s6f23 send request
    '-------------------------------------------------------------------------------
    Shared Function send_req() As Integer
        ' The status returned is the one from D_SendRequest, and rsdc is logged only when that
        ' status is 0.
        Dim ei As Integer
        Dim smsg As DSHMSG
        Dim p_buff As IntPtr
        Dim msg_len As Integer = 0
        '----------------------------------------------------------
        smsg = New DSHMSG
        p_buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        '----------------------------------------------------------
        Call set_dshmsg(smsg, 6, 23, 1, p_buff, BUFF_SIZE)
        ei = DSH_EncodeS6F23(p_buff, BUFF_SIZE, RSDC, msg_len)
        smsg.length = msg_len
        ei = D_SendRequest(dvno, smsg, trid_send)
        ' p_buff is attached to smsg by set_dshmsg, so it is freed only after D_SendRequest
        ' returns.
        Marshal.FreeCoTaskMem(p_buff)
        Call OutLog("----- S6F23 sent ei = " & ei.ToString)
        If ei = 0 Then
            Call OutLog("      rsdc  = " & RSDC.ToString)
        End If
        '----------------------------------------------------------
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   s6f23 receive request
    '-------------------------------------------------------------------------------
    Shared Function recv_req(ByRef smsg As DSHMSG, _
                             ByVal trid As Integer) As Integer
        ' trid is the transaction id of the received request and is passed back to D_SendResponse,
        ' so the S6F24 answers that request.
        Dim ei As Integer
        Dim rsdc_val As Integer
        Dim rmsg As DSHMSG
        Dim p_buff_svr As IntPtr
        Dim msg_len As Integer = 0
        '-------------------------------------------
        Call OutLog("----- S6F23 rcvd")
        ei = DSH_DecodeS6F23(smsg.buffer, smsg.length, rsdc_val)
        If ei = 0 Then
            Call OutLog("      rsdc  = " & rsdc_val.ToString)
            ' For example, a message that decodes gives RSDA 0 and a decode failure gives RSDA 1;
            ' either value is then encoded into the reply.
            RSDA = 0
        Else
            Call OutLog("      S6F23 decode error")
            RSDA = 1
        End If
        '-------------------------------------------
        rmsg = New DSHMSG
        p_buff_svr = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' The reply header uses 6, 24 and a third argument of 0, unlike the 1 used in send_req.
        Call set_dshmsg(rmsg, 6, 24, 0, p_buff_svr, BUFF_SIZE)
        ei = DSH_EncodeS6F24(p_buff_svr, BUFF_SIZE, RSDA, msg_len)
        rmsg.buffer = p_buff_svr
        rmsg.length = msg_len
        ei = D_SendResponse(rmsg, trid)
        Marshal.FreeCoTaskMem(p_buff_svr)
        Call OutLog("----- S6F24 sent ei = " & ei.ToString)
        Call OutLog("      RSDA  = " & RSDA.ToString)
        '-------------------------------------------
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   s6f23 receive response
    '-------------------------------------------------------------------------------
    Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        ' Decodes the S6F24 reply and logs its code only when ei is 0; ei is returned either way,
        ' and trid is unused.
        Dim ei As Integer
        Dim rsda_val As Integer = 0
        ei = DSH_DecodeS6F24(smsg.buffer, smsg.length, rsda_val)
        Call OutLog("----- S6F24 rcvd ei = " & ei.ToString)
        If ei = 0 Then
            Call OutLog("      rsda  = " & rsda_val.ToString)
        End If
        Return ei
    End Function

End Class
