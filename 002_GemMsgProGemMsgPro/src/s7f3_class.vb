' Runs the stream 7, function 3/4 sample exchange. send_req sends the fixed PPID and PPBODY
' strings. recv_req decodes both into CoTaskMem buffers, logs them and answers with an acknowledge
' code. recv_rsp decodes and logs that code. The reply is sent even when decoding fails, carrying
' NAK instead of ACK.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Friend Class s7f3_class

    Private Const BUFF_SIZE As Integer = 4096

    Private Shared trid_send As Integer = 0
    Private Shared PPID As String = "PPID100"
    Private Shared PPBODY As String = "PPBODY-10000000"

    ''' <summary>
    ''' Acknowledge codes for the function 4 reply: 0 after a successful decode, 1 otherwise.
    ''' </summary>
    Private Shared ACK As Integer = 0
    Private Shared NAK As Integer = 1

    ' *****************************************************
    '   * S7F3 sample class 
    '*****************************************************


    '*****************************************************
    ' * S7F3 Send Request
    '*****************************************************
    Public Shared Function send_req() As Integer
        Dim sbody As IntPtr
        Dim rtv As Integer
        Dim length As Integer = 0

        Dim smsg As DSHMSG
        smsg = New DSHMSG

        sbody = Marshal.AllocCoTaskMem(BUFF_SIZE)

        Call set_dshmsg(smsg, 7, 3, 1, sbody, BUFF_SIZE)

        '*** Encode Process Program Send
        rtv = DSH_EncodeS7F3(sbody, BUFF_SIZE, PPID, PPBODY, length)
        If rtv = 0 Then
            smsg.length = length

            ' **** send S7F3 request
            rtv = D_SendRequest(dvno, smsg, trid_send)
            If rtv = 0 Then
                Call formMain.OutLog("----- S7F3 sent")
                Call formMain.OutLog("      ppid    = " & PPID)
                Call formMain.OutLog("      ppbody  = " & PPBODY)
            Else
                Call formMain.OutLog("      S7F3 send request error")
            End If
        Else

            ' *** error (send == request)
            Call formMain.OutLog("    S7F3 Send - Encode Error")
        End If

        Marshal.FreeCoTaskMem(sbody)

        Return rtv

    End Function

    '*****************************************************
    ' * S7F3 Receive Request
    '*****************************************************
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rtv As Integer
        Dim sbody As IntPtr
        Dim ack_value As Integer
        Dim ppid_ptr As IntPtr
        Dim ppbody_ptr As IntPtr
        Dim length As Integer = 0

        ' ppid gets at least 64 bytes and ppbody at least 256; above that each gets length + 1. A
        ' 500-byte message gives both 501 bytes, room for any string in the body plus its null.
        ppid_ptr = Marshal.AllocCoTaskMem(Math.Max(64, smsg.length + 1))
        ppbody_ptr = Marshal.AllocCoTaskMem(Math.Max(256, smsg.length + 1))

        ' *** decode S7F3
        rtv = DSH_DecodeS7F3(smsg.buffer, smsg.length, ppid_ptr, ppbody_ptr)
        If rtv = 0 Then
            Call formMain.OutLog("----- S7F3 rcvd")
            Call formMain.OutLog("      ppid    = " & Marshal.PtrToStringAnsi(ppid_ptr))
            Call formMain.OutLog("      ppbody  = " & Marshal.PtrToStringAnsi(ppbody_ptr))
            ' *** set S7F4 Ack Value
            ack_value = ACK
        Else
            Call formMain.OutLog("----- S7F3 rcvd")
            Call formMain.OutLog("      DSH_DecodeS7F3() error")
            ' *** set S7F4 NAK Value
            ack_value = NAK
        End If

        Dim smsg_s As DSHMSG
        smsg_s = New DSHMSG

        sbody = Marshal.AllocCoTaskMem(BUFF_SIZE)

        Call set_dshmsg(smsg_s, 7, 4, 0, sbody, BUFF_SIZE)

        'Encode S7F4 message
        rtv = DSH_EncodeS7F4(sbody, BUFF_SIZE, ack_value, length)
        smsg_s.length = length
        rtv = D_SendResponse(smsg_s, trid)

        Call formMain.OutLog("----- S7F4 sent")
        Call formMain.OutLog("      ack = " & ack_value.ToString)

        ' All three blocks are freed after the send, whichever branch the decode took.
        Marshal.FreeCoTaskMem(ppid_ptr)
        Marshal.FreeCoTaskMem(ppbody_ptr)
        Marshal.FreeCoTaskMem(sbody)

        Return rtv

    End Function

    '*****************************************************
    ' * S7F4 Receive Response
    '*****************************************************
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rtv As Integer
        Dim ack_value As Integer = 0

        '*** decode S7F4 message
        rtv = DSH_DecodeS7F4(smsg.buffer, smsg.length, ack_value)
        ' No log line on decode failure; the error code is returned.
        If rtv = 0 Then
            Call formMain.OutLog("----- S7F4 rcvd")
            Call formMain.OutLog("      ack  = " & ack_value.ToString)
        End If

        Return rtv

    End Function

End Class
