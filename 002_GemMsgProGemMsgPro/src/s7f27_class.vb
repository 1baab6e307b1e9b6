' Runs the stream 7, function 27/28 sample exchange with a process verification list. send_req
' builds a TPP_PVS_LIST holding the fixed PPID and two entries, encodes and sends it, and frees
' the list on every path. recv_req decodes an incoming list, logs it, and answers with a function
' 28 reply that carries no data. recv_rsp only decodes and logs that reply.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Friend Class s7f27_class

    Private Const BUFF_SIZE As Integer = 4096

    Private Shared trid_send As Integer = 0
    Private Shared PPID As String = "PPID100"
    ''' <summary>
    ''' Values for the two entries; each ACKC7A, SEQNUM and ERRW7 triple becomes one TPP_PVS_INFO in
    ''' the sent list.
    ''' </summary>
    Private Shared ACKC7A_1 As Integer = 1
    Private Shared SEQNUM_1 As Integer = 101
    Private Shared ERRW7_1 As String = "ERRW7_1"
    Private Shared ACKC7A_2 As Integer = 2
    Private Shared SEQNUM_2 As Integer = 202
    Private Shared ERRW7_2 As String = "ERRW7_2"

    '************************************ 
    'Send Request
    Public Shared Function send_req() As Integer
        Dim sbody As IntPtr
        Dim rtv As Integer
        Dim list As TPP_PVS_LIST
        Dim length As Integer = 0

        Dim smsg As DSHMSG
        smsg = New DSHMSG

        sbody = Marshal.AllocCoTaskMem(BUFF_SIZE)

        list = New TPP_PVS_LIST

        Call set_dshmsg(smsg, 7, 27, 1, sbody, BUFF_SIZE)

        '*** Set Process Verification List
        Call DshInitTPP_PVS_LIST(list, PPID, 2)
        Call DshPutTPP_PVS_LIST(list, ACKC7A_1, SEQNUM_1, ERRW7_1)
        Call DshPutTPP_PVS_LIST(list, ACKC7A_2, SEQNUM_2, ERRW7_2)

        ' *** encode s7f27
        rtv = DSH_EncodeS7F27(sbody, BUFF_SIZE, list, length)
        If rtv = 0 Then
            smsg.length = length

            ' **** send S7F27 request
            rtv = D_SendRequest(dvno, smsg, trid_send)
            If rtv = 0 Then
                '*** display S7F27 message
                Call disp_TPP_PVS_LIST("S7F27 sent", list)
            Else
                Call formMain.OutLog("      S7F27 send request error")
            End If

        Else
            ' *** error (send == request)
            Call formMain.OutLog("    S7F27 Send - Encode Error")
        End If

        '*** free S7F27 info
        Call DshFreeTPP_PVS_LIST(list)

        Marshal.FreeCoTaskMem(sbody)

        Return rtv

    End Function

    'Receive Request
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim sbody As IntPtr
        Dim rtv As Integer
        Dim list As TPP_PVS_LIST
        Dim length As Integer = 0

        list = New TPP_PVS_LIST

        '*** decode S7F27 message
        rtv = DSH_DecodeS7F27(smsg.buffer, smsg.length, list)
        ' The decoded list is displayed and freed only when decoding returned 0.
        If rtv = 0 Then
            '*** display S7F27 message
            Call disp_TPP_PVS_LIST("S7F27 rcvd", list)

            '*** free S7F27 info
            Call DshFreeTPP_PVS_LIST(list)
        Else
            Call formMain.OutLog("----- S7F27 rcvd")
            Call formMain.OutLog("      DSH_DecodeS7F27() error")
        End If

        Dim smsg_s As DSHMSG
        smsg_s = New DSHMSG

        sbody = Marshal.AllocCoTaskMem(BUFF_SIZE)

        Call set_dshmsg(smsg_s, 7, 28, 0, sbody, BUFF_SIZE)

        'Encode S7F28 message
        rtv = DSH_EncodeS7F28(sbody, BUFF_SIZE, length)
        smsg_s.length = length
        rtv = D_SendResponse(smsg_s, trid)

        Call formMain.OutLog("----- S7F28 sent")

        Marshal.FreeCoTaskMem(sbody)

        Return rtv

    End Function

    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rtv As Integer

        ' *** decode S7F28
        rtv = DSH_DecodeS7F28(smsg.buffer, smsg.length)
        ' On failure the decoder's code is returned without any log line.
        If rtv = 0 Then
            Call formMain.OutLog("----- S7F28 rcvd")
        End If

        Return rtv

    End Function

    '*** display S7F27 message
    Private Shared Sub disp_TPP_PVS_LIST(ByVal title As String, ByRef list As TPP_PVS_LIST)
        Dim i As Integer
        Dim cancel_info As TPP_PVS_INFO
        Dim text_ptr As IntPtr
        Dim cancel_info_ptr_array() As IntPtr

        Call formMain.OutLog("----- " & title)
        Call formMain.OutLog("      ppid      = " & Marshal.PtrToStringAnsi(list.ppid))
        Call formMain.OutLog("      err_count = " & list.err_count.ToString)

        ' **** loop of err_count
        If list.err_count > 0 Then
            ' err_list holds err_count pointers, copied into a managed array and converted one by
            ' one; with err_count 0 nothing is read.
            ReDim cancel_info_ptr_array(list.err_count - 1)
            Marshal.Copy(list.err_list, cancel_info_ptr_array, 0, list.err_count)

            cancel_info = New TPP_PVS_INFO

            text_ptr = Marshal.AllocCoTaskMem(256)

            For i = 0 To list.err_count - 1
                cancel_info = CType(Marshal.PtrToStructure(cancel_info_ptr_array(i), GetType(TPP_PVS_INFO)), TPP_PVS_INFO)

                ' **** display cancel info
                Call formMain.OutLog("        " & (i + 1).ToString & ". ackc7a   = " & cancel_info.ackc7a.ToString)
                Call formMain.OutLog("           seq num  = " & cancel_info.seqnum.ToString)
                Call formMain.OutLog("           errw7    = " & Marshal.PtrToStringAnsi(cancel_info.errw7))
            Next

            Marshal.FreeCoTaskMem(text_ptr)
        End If

    End Sub

End Class
