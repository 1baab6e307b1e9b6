' Builds, sends and answers S10F1 terminal request messages over HSMS, logging each step through
' formMain.OutLog. send_req encodes the shared TID and TERM_TEXT into a 4096-byte unmanaged
' buffer, sets the encoded length on a DSHMSG and sends it as a request. recv_req decodes an
' incoming S10F1 and always answers with S10F2 on the caller's transaction id, while recv_rsp
' decodes the S10F2 that answers a request sent here. Every unmanaged buffer is allocated and
' freed within the same call.
Imports System.Runtime.InteropServices

Class s10f1_class

    ' --------------------------------------------------------------------------------
    '  S10F1 - Terminal Request (Text)
    ' --------------------------------------------------------------------------------
    Const BUFF_SIZE As Integer = 4096

    ''' <summary>
    ''' Passed to HSMS.D_SendRequest for every S10F1 sent; being Shared, one value serves all calls.
    ''' </summary>
    Private Shared trid_send As Integer = 0                             ' transaction id (for sending S10F1)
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
        ' The header points at ptr with the full BUFF_SIZE; the request passes 1 as the third
        ' argument, whereas the S10F2 reply in recv_req passes 0.
        set_dshmsg(smsg, 10, 1, 1, ptr, BUFF_SIZE)
        ' msg_len receives the encoded byte count, which becomes smsg.length only on success; a
        ' nonzero result skips the send and is returned unchanged.
        ret = API.DSH_EncodeS10F1(ptr, BUFF_SIZE, TID, TERM_TEXT, msg_len)
        If ret = 0 Then
            smsg.length = msg_len
            ret = HSMS.D_SendRequest(dvno, smsg, trid_send)
            If ret = 0 Then
                formMain.OutLog("----- S10F1 sent")
                formMain.OutLog("      tid       = " + TID.ToString)
                formMain.OutLog("      term text = " + TERM_TEXT)
            Else
                formMain.OutLog("      S10F1 send request error")
            End If
        Else
            formMain.OutLog("    S10F1 Send - Encode Error")
        End If
        ' free memories
        Marshal.FreeCoTaskMem(ptr)
        ' ret is 0 only when both encoding and sending succeeded; ptr has been freed on every path
        ' before this point.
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
        ' The decoded text is written into the 256-byte ptext block, and the size passed matches
        ' that allocation.
        ret = API.DSH_DecodeS10F1(smsg.buffer, smsg.length, rcv_tid, ptext, 256)
        If ret = 0 Then
            formMain.OutLog("----- S10F1 rcvd")
            formMain.OutLog("      tid       = " + rcv_tid.ToString())
            str = Marshal.PtrToStringAnsi(ptext)
            formMain.OutLog("      term text = " + str)
            ' A successful decode answers ACK (0) and a failed one NAK (1); the S10F2 reply is
            ' sent in both cases.
            ack_code = ACK
        Else
            formMain.OutLog("----- S10F1 rcvd")
            formMain.OutLog("      DSH_DecodeS10F1() error")
            ack_code = NAK
        End If
        ' msg -->
        Dim smsg_ack As New DSHMSG
        sptr = Marshal.AllocCoTaskMem(BUFF_SIZE)
        set_dshmsg(smsg_ack, 10, 2, 0, sptr, BUFF_SIZE)
        ' The encode result is not checked; send_len, starting at 0, carries the encoded length
        ' into smsg_ack.length.
        API.DSH_EncodeS10F2(sptr, BUFF_SIZE, ack_code, send_len)
        smsg_ack.length = send_len
        ' Replying on the received trid pairs this S10F2 with the incoming S10F1; ret is
        ' overwritten here, so the caller sees only the reply's send status, not the decode
        ' result.
        ret = HSMS.D_SendResponse(smsg_ack, trid)
        formMain.OutLog("----- S10F2 sent")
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
        ' Only the ack code is extracted; nothing is logged when decoding fails, and the decode
        ' status is what the caller gets back.
        ret = API.DSH_DecodeS10F2(smsg.buffer, smsg.length, ack_code)
        If ret = 0 Then
            formMain.OutLog("----- S10F2 rcvd")
            formMain.OutLog("      ack  = " + ack_code.ToString)
        End If
        Return ret
    End Function

End Class
