' Runs the stream 7, function 5/6 sample exchange. send_req requests the fixed PPID. recv_req
' decodes the requested PPID and replies with that PPID and the fixed PPBODY. recv_rsp decodes a
' reply's PPID and body and logs them.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Friend Class s7f5_class

    Private Const BUFF_SIZE As Integer = 4096

    Private Shared trid_send As Integer = 0
    Private Shared PPID As String = "PPID100"
    Private Shared PPBODY As String = "PPBODY-10000000"

    ' *****************************************************
    ' * S7F5 sample class 
    '*****************************************************

    '************************************ 
    'Send Request
    Public Shared Function send_req() As Integer
        Dim sbody As IntPtr
        Dim rtv As Integer
        Dim length As Integer = 0

        Dim smsg As DSHMSG
        smsg = New DSHMSG

        sbody = Marshal.AllocCoTaskMem(BUFF_SIZE)

        Call set_dshmsg(smsg, 7, 5, 1, sbody, BUFF_SIZE)

        '*** Encode Formatted Process Program Request
        rtv = DSH_EncodeS7F5(sbody, BUFF_SIZE, PPID, length)
        If rtv = 0 Then
            smsg.length = length

            ' **** send S7F5 request
            rtv = D_SendRequest(dvno, smsg, trid_send)
            If rtv = 0 Then
                Call formMain.OutLog("----- S7F5 sent")
                Call formMain.OutLog("      ppid    = " & PPID)
            Else
                Call formMain.OutLog("      S7F5 send request error")
            End If
        Else

            ' *** error (send == request)
            Call formMain.OutLog("    S7F5 Send - Encode Error")
        End If

        Marshal.FreeCoTaskMem(sbody)

        Return rtv

    End Function

    '*****************************************************
    '   * S7F5 Receive Request
    '*****************************************************
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim sbody As IntPtr
        Dim rtv As Integer
        Dim length As Integer = 0

        Dim ppid_ptr As IntPtr
        ' Starts empty and is replaced only when decoding succeeds, so a failed decode still sends
        ' a reply, with an empty PPID.
        Dim ppid_string As String = ""

        ' Sized Math.Max(66, length + 1), so short messages still get 66 bytes and a 200-byte
        ' message gets 201.
        ppid_ptr = Marshal.AllocCoTaskMem(Math.Max(66, smsg.length + 1))

        ' *** decode S7F5
        rtv = DSH_DecodeS7F5(smsg.buffer, smsg.length, ppid_ptr)
        If rtv = 0 Then
            ppid_string = Marshal.PtrToStringAnsi(ppid_ptr)
            Call formMain.OutLog("----- S7F5 rcvd")
            Call formMain.OutLog("      ppid    = " & ppid_string)
        Else
            Call formMain.OutLog("----- S7F5 rcvd")
            Call formMain.OutLog("      DSH_DecodeS7F5() error")
        End If

        Dim smsg_s As DSHMSG
        smsg_s = New DSHMSG

        sbody = Marshal.AllocCoTaskMem(BUFF_SIZE)

        Call set_dshmsg(smsg_s, 7, 6, 0, sbody, BUFF_SIZE)

        'Encode S7F6 message
        rtv = DSH_EncodeS7F6(sbody, BUFF_SIZE, ppid_string, PPBODY, length)
        smsg_s.length = length
        rtv = D_SendResponse(smsg_s, trid)

        Call formMain.OutLog("----- S7F6 sent")
        Call formMain.OutLog("      ppid    = " & ppid_string)
        Call formMain.OutLog("      ppbody  = " & PPBODY)

        Marshal.FreeCoTaskMem(ppid_ptr)
        Marshal.FreeCoTaskMem(sbody)

        Return rtv

    End Function


    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim ppid_ptr As IntPtr
        Dim ppbody_ptr As IntPtr
        Dim rtv As Integer

        ' ppid gets at least 64 bytes and ppbody at least 256, growing to length + 1 for larger
        ' messages.
        ppid_ptr = Marshal.AllocCoTaskMem(Math.Max(64, smsg.length + 1))
        ppbody_ptr = Marshal.AllocCoTaskMem(Math.Max(256, smsg.length + 1))

        '*** decode S7F6 message
        rtv = DSH_DecodeS7F6(smsg.buffer, smsg.length, ppid_ptr, ppbody_ptr)

        ' Both buffers are freed whether or not decoding succeeded; nothing is logged on failure.
        If rtv = 0 Then
            Call formMain.OutLog("----- S7F6 rcvd")
            Call formMain.OutLog("      ppid    = " & Marshal.PtrToStringAnsi(ppid_ptr))
            Call formMain.OutLog("      ppbody  = " & Marshal.PtrToStringAnsi(ppbody_ptr))
        End If
        Marshal.FreeCoTaskMem(ppid_ptr)
        Marshal.FreeCoTaskMem(ppbody_ptr)

        Return rtv

    End Function

End Class
