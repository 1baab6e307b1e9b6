' Runs the stream 7, function 23 sample exchange over D_SendRequest and D_SendResponse, logging
' each step through formMain.OutLog. send_req encodes PPID, MDLN, SOFTREV and a count of 2 into a
' 4096-byte body and sends it. recv_req decodes an incoming request, then builds a function 24
' reply from the class's fixed fields with two CCODE entries of two parameters each, sends it and
' logs it. recv_rsp decodes a function 26 body into the same kind of info record. Every CoTaskMem
' block is freed in the method that allocated it.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Friend Class s7f23_class

    ''' <summary>
    ''' Capacity of each outgoing body buffer; the encoders receive it as their limit and write back
    ''' the bytes actually used.
    ''' </summary>
    Private Const BUFF_SIZE As Integer = 4096

    ''' <summary>
    ''' Passed to D_SendRequest by every send_req call; nothing else in this class reads it.
    ''' </summary>
    Private Shared trid_send As Integer = 0
    ''' <summary>
    ''' Fixed sample values used for both the outgoing request and the reply. PARA12 and PARA22 are
    ''' UInt32, so they travel as unsigned 32-bit parameters.
    ''' </summary>
    Private Shared PPID As String = "PPID100"
    Private Shared MDLN As String = "MDLN100"
    Private Shared SOFTREV As String = "SOFT100"
    Private Shared CCODE1 As String = "CCODE_1"
    Private Shared PARA11 As String = "PARA_1"
    Private Shared PARA12 As UInt32 = 1234
    Private Shared CCODE2 As String = "CCODE_2"
    Private Shared PARA21 As String = "PARA_2"
    Private Shared PARA22 As UInt32 = 2345

    '************************************ 
    'Send Request
    Public Shared Function send_req() As Integer
        Dim sbody As IntPtr
        Dim sbody_size As Integer
        Dim rtv As Integer
        Dim length As Integer = 0

        Dim smsg As DSHMSG
        smsg = New DSHMSG

        sbody = Marshal.AllocCoTaskMem(BUFF_SIZE)

        Call set_dshmsg(smsg, 7, 23, 1, sbody, BUFF_SIZE)

        '*** Encode Process Program Load Inquire
        rtv = DSH_EncodeS7F23(sbody, BUFF_SIZE, PPID, MDLN, SOFTREV, 2, sbody_size)
        If rtv = 0 Then
            smsg.length = sbody_size

            ' **** send S7F23 request
            rtv = D_SendRequest(dvno, smsg, trid_send)
            If rtv = 0 Then
                Call formMain.OutLog("----- S7F23 sent")
                Call formMain.OutLog("      ppid    = " & PPID)
                Call formMain.OutLog("      mdln    = " & MDLN)
                Call formMain.OutLog("      softrev = " & SOFTREV)
                Call formMain.OutLog("      length  = " & "2")
            Else
                Call formMain.OutLog("      S7F23 send request error")
            End If
        Else

            ' *** error (send == request)
            Call formMain.OutLog("    S7F23 Send - Encode Error")
        End If

        ' Freed on every path after D_SendRequest returns, so the send call must be finished with
        ' the body by then.
        Marshal.FreeCoTaskMem(sbody)

        Return rtv

    End Function

    'Receive Request
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rbody As IntPtr
        Dim sbody As IntPtr
        Dim rtv As Integer
        Dim info As TS7F23_INFO
        Dim ccode As TFPP_CCODE
        Dim t_ptr As IntPtr
        Dim length As Integer = 0
        Dim ppid_ptr As IntPtr
        Dim mdln_ptr As IntPtr
        Dim softrev_ptr As IntPtr
        Dim pcount As Integer
        Dim dummy As String = ""

        ' Each decode target is sized Math.Max(256, length + 1). A 40-byte message gets 256 bytes
        ' and a 1000-byte message gets 1001, so any string copied out of the body, plus its null
        ' terminator, fits.
        ppid_ptr = Marshal.AllocCoTaskMem(Math.Max(256, smsg.length + 1))
        mdln_ptr = Marshal.AllocCoTaskMem(Math.Max(256, smsg.length + 1))
        softrev_ptr = Marshal.AllocCoTaskMem(Math.Max(256, smsg.length + 1))

        rbody = Marshal.AllocCoTaskMem(Math.Max(256, smsg.length + 1))

        dummy = ""

        '*** Decode S7F23 (Formatted Process Program Load Inquire)
        rtv = DSH_DecodeS7F23(smsg.buffer, smsg.length, ppid_ptr, mdln_ptr, softrev_ptr, pcount, rbody)
        If rtv = 0 Then
            dummy = Marshal.PtrToStringAnsi(ppid_ptr)

            Call formMain.OutLog("----- S7F23 rcvd")
            Call formMain.OutLog("      ppid    = " & dummy)
            Call formMain.OutLog("      mdln    = " & Marshal.PtrToStringAnsi(mdln_ptr))
            Call formMain.OutLog("      softrev = " & Marshal.PtrToStringAnsi(softrev_ptr))
            Call formMain.OutLog("      length  = " & pcount.ToString)
        Else
            Call formMain.OutLog("----- S7F23 rcvd")
            Call formMain.OutLog("      DSH_DecodeS7F23() error")
        End If

        ' The reply is built and sent whether or not decoding succeeded, and its content comes
        ' from the class's fixed fields rather than from the decoded values.
        Dim smsg_s As DSHMSG
        smsg_s = New DSHMSG

        sbody = Marshal.AllocCoTaskMem(BUFF_SIZE)

        Call set_dshmsg(smsg_s, 7, 24, 0, sbody, BUFF_SIZE)

        info = New TS7F23_INFO
        ccode = New TFPP_CCODE

        '*** set S7F24 Info (Send S7F24 Data)
        Call set_dshmsg(smsg, 7, 23, 1, sbody, BUFF_SIZE)

        ' 64-byte scratch block that copy_int_to_ptr fills so a numeric parameter can be passed by
        ' address. It is rewritten for PARA22, so DshPutTFPP_CCODE must take the first value
        ' before then.
        t_ptr = Marshal.AllocCoTaskMem(64)

        '*** init S7F24 info (2 CCODEs)
        Call DshInitTS7F23_INFO(info, PPID, MDLN, SOFTREV, 2)

        ' 1st CCODE ( 2 PARAMETERs: 1st = ascii / 2nd = unsigned long )
        Call DshInitTFPP_CCODE(ccode, 16, CCODE1, 2)         ' 16 = ascii
        'PARAMETER
        Call DshPutTFPP_CCODE(ccode, 16, PARA11)             ' para type  = ascii
        Call copy_int_to_ptr(t_ptr, PARA12)                  ' para       = 1234
        Call DshPutTFPP_CCODE(ccode, 44, t_ptr)              '  44 = unsigned long
        Call DshPutTS7F23_INFO(info, ccode)

        ' ccode is released after being added to info so that the same variable can be
        ' reinitialised for the second entry.
        Call DshFreeTFPP_CCODE(ccode)

        ' 2nd CCODE ( 2 PARAMETERs: 1st = ascii / 2nd = unsigned long )
        Call DshInitTFPP_CCODE(ccode, 16, CCODE2, 2)
        'PARAMETER
        Call DshPutTFPP_CCODE(ccode, 16, PARA21)
        Call copy_int_to_ptr(t_ptr, PARA22)
        Call DshPutTFPP_CCODE(ccode, 44, t_ptr)
        Call DshPutTS7F23_INFO(info, ccode)

        Call DshFreeTFPP_CCODE(ccode)

        'Encode S7F24 message
        rtv = DSH_EncodeS7F24(sbody, BUFF_SIZE, info, length)
        smsg_s.length = length
        rtv = D_SendResponse(smsg_s, trid)

        '*** display S7F24 message
        Call disp_S7F24(info)

        '*** free S7F24 info
        Call DshFreeTS7F23_INFO(info)

        Marshal.FreeCoTaskMem(rbody)
        Marshal.FreeCoTaskMem(sbody)
        Marshal.FreeCoTaskMem(ppid_ptr)
        Marshal.FreeCoTaskMem(mdln_ptr)
        Marshal.FreeCoTaskMem(softrev_ptr)
        Marshal.FreeCoTaskMem(t_ptr)

        Return rtv

    End Function

    'Receive Request
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rtv As Integer
        Dim info As TS7F23_INFO

        info = New TS7F23_INFO

        '*** decode S7F26 message
        rtv = DSH_DecodeS7F26(smsg.buffer, smsg.length, info)

        If rtv = 0 Then
            '*** display S7F26 message
            Call disp_S7F26("S7F26 rcvd", info)

            '*** free S7F26 info
            Call DshFreeTS7F23_INFO(info)
        Else
            Call formMain.OutLog("----- S7F26 rcvd")
            Call formMain.OutLog("      S7F26 decode error")
        End If

        Return rtv

    End Function

    '*** display S7F24 message
    Private Shared Sub disp_S7F24(ByRef info As TS7F23_INFO)
        Dim i, j As Integer
        Dim ccode As TFPP_CCODE
        Dim ppara As TFPP_PARA
        Dim text_ptr As IntPtr
        Dim ccode_ptr_array(), ppara_ptr_array() As IntPtr

        ' Each header line shows the fixed class value with the info pointer's text in brackets,
        ' for example "ppid = PPID100 (PPID100)", so the two can be compared.
        Call formMain.OutLog("----- S7F24 sent")
        Call formMain.OutLog("      ppid        = " & PPID & " (" & Marshal.PtrToStringAnsi(info.ppid) & ")")
        Call formMain.OutLog("      mdln        = " & MDLN & " (" & Marshal.PtrToStringAnsi(info.mdln) & ")")
        Call formMain.OutLog("      softrev     = " & SOFTREV & " (" & Marshal.PtrToStringAnsi(info.softrev) & ")")
        Call formMain.OutLog("      ccode_count = " & info.ccode_count.ToString & " (" & CCODE1 & "," & CCODE2 & ")")

        ' **** loop of ccode_count
        If info.ccode_count > 0 Then
            ' ccode_list points to ccode_count consecutive pointers, which are first copied into a
            ' managed array and then each converted with PtrToStructure. A count of 0 skips this,
            ' and the text buffer is then never allocated.
            ReDim ccode_ptr_array(info.ccode_count - 1)
            Marshal.Copy(info.ccode_list, ccode_ptr_array, 0, info.ccode_count)

            ccode = New TFPP_CCODE

            ' One 256-byte text buffer is reused for every value dsh_edit_vdval formats, and it is
            ' freed after both loops.
            text_ptr = Marshal.AllocCoTaskMem(256)

            For i = 0 To info.ccode_count - 1
                ccode = CType(Marshal.PtrToStructure(ccode_ptr_array(i), GetType(TFPP_CCODE)), TFPP_CCODE)

                ' **** display ccode
                Call dsh_edit_vdval(text_ptr, ccode.ccode_fmt, ccode.ccode, 0)
                Call formMain.OutLog("        " & (i + 1).ToString & ". ccode     = " & Marshal.PtrToStringAnsi(text_ptr))
                Call formMain.OutLog("          para count = " & ccode.ppara_count.ToString)

                ' **** loop of ppara_count
                If ccode.ppara_count > 0 Then
                    ppara = New TFPP_PARA

                    ' Same two-step read for parameters. With 2 CCODEs of 2 parameters each, the
                    ' outer loop runs twice and four para lines are logged.
                    ReDim ppara_ptr_array(ccode.ppara_count - 1)
                    Marshal.Copy(ccode.ppara_list, ppara_ptr_array, 0, ccode.ppara_count)

                    For j = 0 To ccode.ppara_count - 1
                        ' *** display ppara
                        ppara = CType(Marshal.PtrToStructure(ppara_ptr_array(j), GetType(TFPP_PARA)), TFPP_PARA)

                        Call dsh_edit_vdval(text_ptr, ppara.ppara_fmt, ppara.ppara, 0)
                        Call formMain.OutLog("          " & (j + 1).ToString & ". para    = " & Marshal.PtrToStringAnsi(text_ptr))
                    Next
                End If
            Next
            Marshal.FreeCoTaskMem(text_ptr)
        End If

    End Sub

    '*** display S7F26 message
    Private Shared Sub disp_S7F26(ByVal title As String, ByRef info As TS7F23_INFO)
        Dim i, j As Integer
        Dim ccode As TFPP_CCODE
        Dim ppara As TFPP_PARA
        Dim text_ptr As IntPtr
        Dim ccode_ptr_array(), ppara_ptr_array() As IntPtr

        ' Unlike the function 24 display, only the values read from info are logged, under the
        ' caller's title.
        Call formMain.OutLog("----- " & title)
        Call formMain.OutLog("      ppid        = " & Marshal.PtrToStringAnsi(info.ppid))
        Call formMain.OutLog("      mdln        = " & Marshal.PtrToStringAnsi(info.mdln))
        Call formMain.OutLog("      softrev     = " & Marshal.PtrToStringAnsi(info.softrev))
        Call formMain.OutLog("      ccode_count = " & info.ccode_count.ToString)

        ' **** loop of ccode_count
        If info.ccode_count > 0 Then
            ReDim ccode_ptr_array(info.ccode_count - 1)
            Marshal.Copy(info.ccode_list, ccode_ptr_array, 0, info.ccode_count)

            ccode = New TFPP_CCODE

            text_ptr = Marshal.AllocCoTaskMem(256)

            For i = 0 To info.ccode_count - 1
                ccode = CType(Marshal.PtrToStructure(ccode_ptr_array(i), GetType(TFPP_CCODE)), TFPP_CCODE)

                ' **** display ccode
                Call dsh_edit_vdval(text_ptr, ccode.ccode_fmt, ccode.ccode, 0)
                Call formMain.OutLog("        " & (i + 1).ToString & ". ccode     = " & Marshal.PtrToStringAnsi(text_ptr))
                Call formMain.OutLog("          para count = " & ccode.ppara_count.ToString)

                ' **** loop of ppara_count
                If ccode.ppara_count > 0 Then
                    ppara = New TFPP_PARA

                    ReDim ppara_ptr_array(ccode.ppara_count - 1)
                    Marshal.Copy(ccode.ppara_list, ppara_ptr_array, 0, ccode.ppara_count)

                    For j = 0 To ccode.ppara_count - 1
                        ' *** display ppara
                        ppara = CType(Marshal.PtrToStructure(ppara_ptr_array(j), GetType(TFPP_PARA)), TFPP_PARA)

                        Call dsh_edit_vdval(text_ptr, ppara.ppara_fmt, ppara.ppara, 0)
                        Call formMain.OutLog("          " & (j + 1).ToString & ". para    = " & Marshal.PtrToStringAnsi(text_ptr))
                    Next
                End If
            Next
            Marshal.FreeCoTaskMem(text_ptr)
        End If
    End Sub

End Class
