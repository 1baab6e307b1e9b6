' Handles S10F3 terminal display messages over HSMS, with formMain.OutLog recording each step.
' send_req encodes the shared TID and TERM_TEXT into a 4096-byte unmanaged buffer and sends it as
' a request. recv_req decodes an incoming S10F3 and always replies with S10F4 under the
' transaction id it was given, and recv_rsp decodes the S10F4 returned for a request sent from
' here. Each buffer is freed in the same function that allocated it.
Imports System.Runtime.InteropServices

Class s10f3_class

    ' --------------------------------------------------------------------------------
    '  S10F3 - Terminal Display, Single (Text)
    ' --------------------------------------------------------------------------------
    Const BUFF_SIZE As Integer = 4096

    ''' <summary>
    ''' Handed to HSMS.D_SendRequest with each S10F3; the field is Shared, so one value is used
    ''' across all sends.
    ''' </summary>
    Private Shared trid_send As Integer = 0                             ' transaction id (for sending S10F3)
    '
    Private Shared TID As Integer = 2                                   ' terminal display id
    Private Shared TERM_TEXT As String = "This is a sample text."       ' text to display
    '
    Private Shared ACK As Integer = 0                                   ' ack
    Private Shared NAK As Integer = 1

    Public Shared Function send_req() As Integer

        Dim ptr As IntPtr
        Dim msg_len As Integer
        Dim ret As Integer
        Dim smsg As DSHMSG

        msg_len = 0
        smsg = New DSHMSG
        ptr = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' Stream 10, function 3, with 1 as the third argument; the S10F4 reply below uses 0 there.
        set_dshmsg(smsg, 10, 3, 1, ptr, BUFF_SIZE)
        ' On success msg_len holds the encoded size and is copied into smsg.length; on failure
        ' nothing is sent and the encoder's code is returned.
        ret = API.DSH_EncodeS10F3(ptr, BUFF_SIZE, TID, TERM_TEXT, msg_len)
        If ret = 0 Then
            smsg.length = msg_len
            ret = HSMS.D_SendRequest(dvno, smsg, trid_send)
            If ret = 0 Then
                formMain.OutLog("----- S10F3 sent")
                formMain.OutLog("      tid       = " + TID.ToString)
                formMain.OutLog("      term text = " + TERM_TEXT)
            Else
                formMain.OutLog("      S10F3 send request error")
            End If
        Else
            formMain.OutLog("    S10F3 Send - Encode Error")
        End If
        ' free memories
        Marshal.FreeCoTaskMem(ptr)
        ' ptr is released on all paths first; a zero return means the message was both encoded and
        ' sent.
        Return ret
    End Function

    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ret As Integer
        Dim send_len As Integer
        Dim sptr As IntPtr
        '
        Dim ack_code As Integer
        Dim rcv_tid As Integer
        Dim ptext As IntPtr
        Dim str As String

        ' msg --> parameters
        send_len = 0
        rcv_tid = 0
        ptext = Marshal.AllocCoTaskMem(256)
        ' Text lands in the 256-byte ptext block, matching the size argument given to the decoder.
        ret = API.DSH_DecodeS10F3(smsg.buffer, smsg.length, rcv_tid, ptext, 256)
        If ret = 0 Then
            formMain.OutLog("----- S10F3 rcvd")
            formMain.OutLog("      tid       = " + rcv_tid.ToString())
            str = Marshal.PtrToStringAnsi(ptext)
            formMain.OutLog("      term text = " + str)
            ' ACK (0) follows a good decode and NAK (1) a failed one; either way an S10F4 goes
            ' back.
            ack_code = ACK
        Else
            formMain.OutLog("----- S10F3 rcvd")
            formMain.OutLog("      DSH_DecodeS10F3() error")
            ack_code = NAK
        End If
        ' msg -->
        Dim smsg_ack As New DSHMSG
        sptr = Marshal.AllocCoTaskMem(BUFF_SIZE)
        set_dshmsg(smsg_ack, 10, 4, 0, sptr, BUFF_SIZE)
        ' send_len starts at 0 and receives the encoded size; the encoder's own return value is
        ' ignored.
        API.DSH_EncodeS10F4(sptr, BUFF_SIZE, ack_code, send_len)
        smsg_ack.length = send_len
        ' The reply uses the incoming trid so it answers this S10F3; because ret is reassigned,
        ' the caller learns only whether the reply was sent, not whether decoding worked.
        ret = HSMS.D_SendResponse(smsg_ack, trid)
        formMain.OutLog("----- S10F4 sent")
        formMain.OutLog("      ack = " + ack_code.ToString())

        Marshal.FreeCoTaskMem(ptext)
        Marshal.FreeCoTaskMem(sptr)
        Return ret
    End Function

    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ret As Integer
        Dim ack_code As Integer
        '
        ack_code = 0
        ' Decodes the single ack code; on failure the log stays silent and the decoder's status is
        ' returned.
        ret = API.DSH_DecodeS10F4(smsg.buffer, smsg.length, ack_code)
        If ret = 0 Then
            formMain.OutLog("----- S10F4 rcvd")
            formMain.OutLog("      ack  = " + ack_code.ToString)
        End If
        Return ret
    End Function

End Class
