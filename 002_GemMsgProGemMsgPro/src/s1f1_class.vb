' Handles the S1F1 request and its S1F2 reply. The request has no body. recv_req answers with an
' S1F2 whose content depends on formMain.get_side(): side 0 encodes MDLN and SOFTREV, and any
' other side uses the ToEQ encoder. recv_rsp decodes the reply in the matching way and logs the
' model data only when the side is 1.
Option Explicit On

Imports System.Runtime.InteropServices
Public Class s1f1_class

    Const BUFF_SIZE As Integer = 128
    Const MDLN As String = "MODEL1"
    Const SOFTREV As String = "REV1.0"

    ''' <summary>
    ''' Shared transaction id passed to D_SendRequest by send_req; it starts at 0.
    ''' </summary>
    Shared trid_send As Integer = 0

    '--------------------------------------------------------------------
    ' Send request "S1F1"
    '--------------------------------------------------------------------
    Public Shared Function send_req() As Integer

        Dim ei As Integer
        Dim smsg As DSHMSG = Nothing

        ' A zero pointer and a zero length make S1F1 a header-only message.
        set_dshmsg(smsg, 1, 1, 1, IntPtr.Zero, 0)

        ei = D_SendRequest(dvno, smsg, trid_send)
        formMain.OutLog("----- S1F1 sent ei = " & ei.ToString())

        Return ei

    End Function

    '--------------------------------------------------------------------
    '   OTHER send back a response s1f2
    '--------------------------------------------------------------------
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ei As Integer
        Dim rmsg As DSHMSG = Nothing
        Dim length As Integer = 0

        formMain.OutLog("----- S1F1 rcvd")

        Dim buffp As IntPtr
        buffp = Marshal.AllocCoTaskMem(BUFF_SIZE)

        set_dshmsg(rmsg, 1, 2, 0, buffp, BUFF_SIZE)

        ' Side 0 encodes MDLN and SOFTREV into the reply, and the other encoder takes only the
        ' buffer.
        If (formMain.get_side() = 0) Then

            ei = DSH_EncodeS1F2_ToHost(buffp, BUFF_SIZE, MDLN, SOFTREV, length)

        Else

            ei = DSH_EncodeS1F2_ToEQ(buffp, BUFF_SIZE, length)

        End If

        rmsg.buffer = buffp
        rmsg.length = length

        ei = D_SendResponse(rmsg, trid)
        ' The buffer is released after the send, and the returned ei is the D_SendResponse result.
        Marshal.FreeCoTaskMem(buffp)
        formMain.OutLog("----- S1F2 sent ei = " & ei.ToString())

        Return ei

    End Function

    '--------------------------------------------------------------------
    ' HOST received response msg from OTHER
    '--------------------------------------------------------------------
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ei As Integer
        Dim buffp1 As IntPtr = Marshal.AllocCoTaskMem(32)
        Dim buffp2 As IntPtr = Marshal.AllocCoTaskMem(32)
        ' Zeroing the first byte makes PtrToStringAnsi read an empty string when the decoder
        ' writes nothing into these buffers.
        Marshal.WriteByte(buffp1, 0)
        Marshal.WriteByte(buffp2, 0)


        If formMain.get_side() = 0 Then

            ei = DSH_DecodeS1F2_FromHost(smsg.buffer, smsg.length)

        Else

            ei = DSH_DecodeS1F2_FromEQ(smsg.buffer, smsg.length, buffp1, buffp2)

        End If

        formMain.OutLog("----- S1F2 rcvd ei = " & ei.ToString())

        ' The strings are printed only for side 1, and they are printed whether or not the decode
        ' succeeded.
        If formMain.get_side() = 1 Then
            formMain.OutLog("      mdln = " & Marshal.PtrToStringAnsi(buffp1) &
                   " softrev = " & Marshal.PtrToStringAnsi(buffp2))

        End If

        Marshal.FreeCoTaskMem(buffp1)
        Marshal.FreeCoTaskMem(buffp2)

        Return ei

    End Function

End Class
