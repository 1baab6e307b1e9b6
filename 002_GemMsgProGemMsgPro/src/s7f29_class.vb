' Runs the stream 7, function 29/30 sample exchange. send_req sends the fixed length 1000,
' recv_req decodes a received length and replies with an acknowledge code, and recv_rsp decodes
' and logs that code. The reply is framed as function 30, while its body is encoded and decoded
' with the S7F2 routines and logged as S7F2.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Friend Class s7f29_class

    Private Const BUFF_SIZE As Integer = 4096

    Private Shared trid_send As Integer = 0

    Private Shared PP_LENGTH As UInt32 = 1000

    ''' <summary>
    ''' ACK (0) is sent when the request decodes, NAK (1) when it does not.
    ''' </summary>
    Private Shared ACK As Integer = 0
    Private Shared NAK As Integer = 1

    ' *****************************************************
    '   * S7F29 sample class 
    '*****************************************************


    '*****************************************************
    '   * S7F29 Send Request
    '*****************************************************
    Public Shared Function send_req() As Integer
        Dim sbody As IntPtr
        Dim rtv As Integer
        Dim length As Integer = 0

        Dim smsg As DSHMSG
        smsg = New DSHMSG

        sbody = Marshal.AllocCoTaskMem(BUFF_SIZE)

        Call set_dshmsg(smsg, 7, 29, 1, sbody, BUFF_SIZE)

        '*** Encode Process Program Data Length Request
        rtv = DSH_EncodeS7F29(sbody, BUFF_SIZE, PP_LENGTH, length)
        If rtv = 0 Then
            smsg.length = length

            ' **** send S7F29 request
            rtv = D_SendRequest(dvno, smsg, trid_send)
            If rtv = 0 Then
                Call formMain.OutLog("----- S7F29 sent")
                Call formMain.OutLog("      length  = " & PP_LENGTH.ToString)
            Else
                Call formMain.OutLog("      S7F29 send request error")
            End If
        Else

            ' *** error (send == request)
            Call formMain.OutLog("    S7F29 Send - Encode Error")
        End If

        Marshal.FreeCoTaskMem(sbody)

        Return rtv

    End Function

    '*****************************************************
    ' * S7F29 Receive Request
    '*****************************************************
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rtv As Integer
        Dim sbody As IntPtr
        Dim ack_value As Integer
        Dim length As Integer = 0

        Dim rcvd_length As UInt32 = 0

        ' *** decode S7F29
        rtv = DSH_DecodeS7F29(smsg.buffer, smsg.length, rcvd_length)
        If rtv = 0 Then
            Call formMain.OutLog("----- S7F29 rcvd")
            Call formMain.OutLog("      length  = " & rcvd_length.ToString)
            ' *** set S7F30 Ack Value
            ack_value = ACK
        Else
            Call formMain.OutLog("----- S7F29 rcvd")
            Call formMain.OutLog("      DSH_DecodeS7F2() error")
            ' *** set S7F30 NAK Value
            ack_value = NAK
        End If

        Dim smsg_s As DSHMSG
        smsg_s = New DSHMSG

        sbody = Marshal.AllocCoTaskMem(BUFF_SIZE)

        Call set_dshmsg(smsg_s, 7, 30, 0, sbody, BUFF_SIZE)

        'Encode S7F30 message
        rtv = DSH_EncodeS7F2(sbody, BUFF_SIZE, ack_value, length)
        smsg_s.length = length
        ' rtv from encoding is replaced here, so the method returns the send status.
        rtv = D_SendResponse(smsg_s, trid)

        Call formMain.OutLog("----- S7F2 sent")
        Call formMain.OutLog("      ack = " & ack_value.ToString)

        Marshal.FreeCoTaskMem(sbody)

        Return rtv

    End Function

    '*****************************************************
    ' * S7F30 Receive Response
    '*****************************************************
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rtv As Integer
        Dim ack_value As Integer = 0

        ' *** decode S7F30
        rtv = DSH_DecodeS7F2(smsg.buffer, smsg.length, ack_value)
        ' On decode failure nothing is logged and the decoder's code is returned.
        If rtv = 0 Then
            Call formMain.OutLog("----- S7F2 rcvd")
            Call formMain.OutLog("      ack  = " & ack_value.ToString)
        End If

        Return rtv

    End Function

End Class
