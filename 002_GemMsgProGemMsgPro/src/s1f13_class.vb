' Handles the S1F13 establish-communications request and its S1F14 reply, and changes behaviour
' with formMain.get_side(). On side 0, send_req includes MDLN and SOFTREV, recv_req decodes the
' incoming request before replying with ACK plus model data, and recv_rsp reads only the ack code.
' On any other side, the request carries no model data, the reply carries only ACK, and the
' received reply is decoded for ack, MDLN and SOFTREV. Every buffer is 128 bytes and is released
' before return.
Option Explicit On


Imports System.Runtime.InteropServices
Public Class s1f13_class


    Const BUFF_SIZE As Integer = 128
    Const MDLN As String = "MODEL1"
    Const SOFTREV As String = "REV1.0"

    ''' <summary>
    ''' ACK is the value every S1F14 built by recv_req carries.
    ''' </summary>
    Const ACK As Integer = 0
    Const NAK As Integer = 1

    Shared trid_send As Integer = 0

    '--------------------------------------------------------------------
    ' Send session establish request to OTHER
    '--------------------------------------------------------------------
    Public Shared Function send_req() As Integer

        Dim ei As Integer
        Dim length As Integer = 0
        Dim buffp As IntPtr

        buffp = Marshal.AllocCoTaskMem(BUFF_SIZE)
        Dim smsg As DSHMSG = Nothing
        set_dshmsg(smsg, 1, 13, 1, buffp, BUFF_SIZE)

        '
        '   encode up S1f1
        '
        If formMain.get_side() = 0 Then

            ' Side 0 encodes the body with MDLN and SOFTREV. Any other side uses the ToEQ encoder,
            ' which takes no model data.
            ei = DSH_EncodeS1F13_ToHost(buffp, BUFF_SIZE, MDLN, SOFTREV, length)

        Else

            ei = DSH_EncodeS1F13_ToEQ(buffp, BUFF_SIZE, length)

        End If

        ' Only used when ei is EI_OK; on an encode error nothing is sent.
        smsg.length = length

        If ei = EI_OK Then

            '   Send
            ei = D_SendRequest(dvno, smsg, trid_send)
            formMain.OutLog("----- S1F13 sent ei = " & ei.ToString())

        Else
            formMain.OutLog("      DSH_EncodeS1F13_ToHost() or DSH_EncodeS1F13_ToQ() error")
        End If

        ' The buffer is released after the send attempt, or right away when the encode failed.
        Marshal.FreeCoTaskMem(buffp)

        Return ei

    End Function


    '--------------------------------------------------------------------
    '   OTHER send back a response s1f14
    '--------------------------------------------------------------------
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ei As Integer
        Dim rmsg As DSHMSG = Nothing
        Dim length As Integer = 0

        formMain.OutLog("----- S1F13 rcvd")


        Dim buffp As IntPtr

        buffp = Marshal.AllocCoTaskMem(BUFF_SIZE)
        set_dshmsg(rmsg, 1, 14, 0, buffp, BUFF_SIZE)

        ' On side 0 the request is decoded first. If the decode fails, no reply is encoded, and
        ' the nonzero ei skips the send below. The other side does not decode the request and
        ' always encodes an ACK reply.
        If formMain.get_side() = 0 Then

            '-- decodeup S1F13 if HOST
            ei = DSH_DecodeS1F13_FromHost(smsg.buffer, smsg.length)

            If (ei = EI_OK) Then

                '   encode up S1F14
                ei = DSH_EncodeS1F14_ToHost(rmsg.buffer, BUFF_SIZE, ACK, MDLN, SOFTREV, length)
                If ei = EI_OK Then

                    formMain.OutLog("      ack     = " & ACK.ToString())
                    formMain.OutLog("      mdln    = " & MDLN)
                    formMain.OutLog("      softrev = " & SOFTREV)

                Else
                    formMain.OutLog("      DSH_EncodeS1F14_ToHost() error")
                End If

            End If

        Else

            ei = DSH_EncodeS1F14_ToEQ(rmsg.buffer, BUFF_SIZE, ACK, length)


            If ei = EI_OK Then

                formMain.OutLog("      ack     = " & ACK.ToString())

            Else
                formMain.OutLog("      DSH_EncodeS1F14_ToEQ) error")
            End If


        End If

        ' The assigned pointer is the same buffp that set_dshmsg received, so the encoded bytes
        ' stay in place.
        rmsg.buffer = buffp

        '   Length を設定してからSendする
        rmsg.length = length

        ' A reply is sent only when every earlier step succeeded, and that step's ei is returned.
        If (ei = EI_OK) Then

            '   Send
            ei = D_SendResponse(rmsg, trid)

            formMain.OutLog("----- S1F14 sent ei = " & ei.ToString())

        End If

        Marshal.FreeCoTaskMem(buffp)

        Return ei

    End Function

    '--------------------------------------------------------------------
    ' HOST received response msg from OTHER
    '--------------------------------------------------------------------
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ei As Integer
        Dim ack_code As Integer = 0
        ' These 32-byte buffers receive the MDLN and SOFTREV strings from the FromEQ decoder. The
        ' side 0 path does not use them.
        Dim buffp1 As IntPtr = Marshal.AllocCoTaskMem(32)
        Dim buffp2 As IntPtr = Marshal.AllocCoTaskMem(32)
        If formMain.get_side() = 0 Then

            ' Decode
            ei = DSH_DecodeS1F14_FromHost(smsg.buffer, smsg.length, ack_code)
            If ei = EI_OK Then

                formMain.OutLog("      ack     = " & ack_code.ToString())

            End If

        Else
            '   Decode up S1F14
            ei = DSH_DecodeS1F14_FromEQ(smsg.buffer, smsg.length, ack_code, buffp1, buffp2)


            If ei = EI_OK Then
                formMain.OutLog("      ack     = " & ack_code.ToString())
                formMain.OutLog("      mdln    = " & Marshal.PtrToStringAnsi(buffp1))
                formMain.OutLog("      softrev = " & Marshal.PtrToStringAnsi(buffp2))
            End If

        End If

        formMain.OutLog("----- S1F14 rcvd ei = " & ei.ToString())


        Marshal.FreeCoTaskMem(buffp1)
        Marshal.FreeCoTaskMem(buffp2)

        Return ei

    End Function

End Class
