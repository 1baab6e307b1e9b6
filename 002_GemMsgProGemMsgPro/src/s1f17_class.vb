' Handles the S1F17 request and its S1F18 reply. The request is sent with no body. recv_req always
' answers with an S1F18 carrying the fixed ACK 0, and recv_rsp decodes the ack code from the reply
' and logs it.
Option Explicit On


Imports System.Runtime.InteropServices
Public Class s1f17_class

    Const BUFF_SIZE As Integer = 128

    Const ACK As Integer = 0

    ''' <summary>
    ''' Shared transaction id passed to D_SendRequest by send_req; it starts at 0.
    ''' </summary>
    Shared trid_send As Integer = 0

    '--------------------------------------------------------------------
    ' Send session establish request to OTHER
    '--------------------------------------------------------------------
    Public Shared Function send_req() As Integer

        Dim ei As Integer
        Dim smsg As DSHMSG = Nothing

        ' A zero pointer and a zero length make this a header-only message.
        set_dshmsg(smsg, 1, 17, 1, IntPtr.Zero, 0)

        ei = D_SendRequest(dvno, smsg, trid_send)
        formMain.OutLog("----- S1F17 sent ei = " & ei.ToString())

        Return ei

    End Function

    '--------------------------------------------------------------------
    '   OTHER send back a response s1f18
    '--------------------------------------------------------------------
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ei As Integer
        Dim rmsg As DSHMSG = Nothing
        Dim length As Integer = 0

        formMain.OutLog("----- S1F17 rcvd")

        Dim buffp As IntPtr
        buffp = Marshal.AllocCoTaskMem(BUFF_SIZE)

        set_dshmsg(rmsg, 1, 18, 0, buffp, BUFF_SIZE)

        ' The ack is encoded into buffp, and rmsg then takes the encoded size as its length.
        ei = DSH_EncodeS1F18(buffp, BUFF_SIZE, ACK, length)

        rmsg.buffer = buffp
        rmsg.length = length

        ei = D_SendResponse(rmsg, trid)
        ' The buffer is released only after the send returns, because rmsg.buffer points into it.
        Marshal.FreeCoTaskMem(buffp)
        formMain.OutLog("----- S1F18 sent ei = " & ei.ToString())
        formMain.OutLog("      ACK  = " & ACK.ToString())

        Return ei

    End Function

    '--------------------------------------------------------------------
    '   HOST received response(S1F18) msg from OTHER
    '--------------------------------------------------------------------
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ei As Integer
        Dim ack_code As Integer = 0

        '   decodeup S1F18
        ei = DSH_DecodeS1F18(smsg.buffer, smsg.length, ack_code)

        formMain.OutLog("----- S1F18 rcvd ei = " & ei.ToString())

        ' S1F18 rcvd
        If ei = EI_OK Then

            formMain.OutLog("      ack = " & ack_code.ToString())

        End If


        ' The caller gets the decode status, whether or not an ack was read.
        Return ei

    End Function

End Class
