' Handles the S1F15 request and its S1F16 reply. The request is a header-only message with no
' body. recv_req always answers with an S1F16 carrying the fixed ACK 0, and recv_rsp decodes the
' ack code from the reply and logs it.
Option Explicit On


Imports System.Runtime.InteropServices
Public Class s1f15_class

    Const BUFF_SIZE As Integer = 128

    Const ACK As Integer = 0

    Shared trid_send As Integer = 0

    '--------------------------------------------------------------------
    ' Send session establish request to OTHER
    '--------------------------------------------------------------------
    Public Shared Function send_req() As Integer

        Dim ei As Integer
        Dim smsg As DSHMSG = Nothing

        ' A zero pointer and a zero length make this a header-only message.
        set_dshmsg(smsg, 1, 15, 1, IntPtr.Zero, 0)

        ei = D_SendRequest(dvno, smsg, trid_send)
        formMain.OutLog("----- S1F15 sent ei = " & ei.ToString())

        Return ei

    End Function

    '--------------------------------------------------------------------
    '   OTHER send back a response s1f16
    '--------------------------------------------------------------------
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ei As Integer
        Dim rmsg As DSHMSG = Nothing
        Dim length As Integer = 0

        formMain.OutLog("----- S1F15 rcvd")

        Dim buffp As IntPtr
        buffp = Marshal.AllocCoTaskMem(BUFF_SIZE)

        set_dshmsg(rmsg, 1, 16, 0, buffp, BUFF_SIZE)

        ' The reply buffer holds only the encoded ack, and length takes its encoded size.
        ei = DSH_EncodeS1F16(buffp, BUFF_SIZE, ACK, length)

        rmsg.buffer = buffp
        rmsg.length = length

        ei = D_SendResponse(rmsg, trid)
        ' buffp is released only after D_SendResponse returns, because rmsg.buffer points into it.
        Marshal.FreeCoTaskMem(buffp)
        formMain.OutLog("----- S1F16 sent ei = " & ei.ToString())
        ' Logs the constant ACK, which is the value just encoded.
        formMain.OutLog("      ACK  = " & ACK.ToString())

        Return ei

    End Function

    '--------------------------------------------------------------------
    ' HOST received response msg from OTHER
    '--------------------------------------------------------------------
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ei As Integer
        Dim ack_code As Integer = 0

        ' The decode status is logged and returned, and ack_code is printed only on success.
        ei = DSH_DecodeS1F16(smsg.buffer, smsg.length, ack_code)

        formMain.OutLog("----- S1F16 rcvd ei = " & ei.ToString())

        If ei = EI_OK Then

            formMain.OutLog("      ack = " & ack_code.ToString())

        End If


        Return ei

    End Function

End Class
