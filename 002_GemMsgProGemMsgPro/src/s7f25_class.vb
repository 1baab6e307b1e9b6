' Runs the stream 7, function 25/26 sample exchange. send_req encodes the fixed PPID and sends it
' as a request. recv_req decodes the PPID from an incoming request, logs it, and then replies with
' a function 26 body built from the class's fixed PPID, MDLN, SOFTREV and two CCODE entries.
' recv_rsp decodes an incoming function 26 body and logs it. Format codes come from HSMS.ICODE_A
' and HSMS.ICODE_U4, and each method frees the CoTaskMem blocks it allocated before returning.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Friend Class s7f25_class

    Private Const BUFF_SIZE As Integer = 4096

    ''' <summary>
    ''' Passed to D_SendRequest on every send_req call and not read anywhere else in this class.
    ''' </summary>
    Private Shared trid_send As Integer = 0
    Private Shared PPID As String = "PPID100"
    Private Shared MDLN As String = "MDLN100"
    Private Shared SOFTREV As String = "SOFT100"
    Private Shared CCODE1 As String = "CCODE_1"
    Private Shared PARA11 As String = "PARA_1"
    Private Shared PARA12 As UInt32 = 1234
    Private Shared CCODE2 As String = "CCODE_2"
    Private Shared PARA21 As String = "PARA_2"
    Private Shared PARA22 As UInt32 = 2345

    ' *****************************************************
    ' * S7F25 sample class 
    '*****************************************************

    '*****************************************************
    ' * S7F25 Send Request
    '*****************************************************
    Public Shared Function send_req() As Integer
        Dim sbody As IntPtr
        Dim rtv As Integer
        Dim length As Integer = 0

        Dim smsg As DSHMSG
        smsg = New DSHMSG

        sbody = Marshal.AllocCoTaskMem(BUFF_SIZE)

        Call set_dshmsg(smsg, 7, 25, 1, sbody, BUFF_SIZE)

        '*** Encode Formatted Process Program Load Request
        rtv = DSH_EncodeS7F25(sbody, BUFF_SIZE, PPID, length)
        ' On encode failure nothing is sent and rtv keeps the encoder's nonzero code, which is
        ' returned.
        If rtv = 0 Then
            smsg.length = length

            ' **** send S7F25 request
            rtv = D_SendRequest(dvno, smsg, trid_send)
            If rtv = 0 Then
                Call formMain.OutLog("----- S7F25 sent")
                Call formMain.OutLog("      ppid    = " & PPID)
            Else
                Call formMain.OutLog("      S7F25 send request error")
            End If
        Else

            ' *** error (send == request)
            Call formMain.OutLog("    S7F25 Send - Encode Error")
        End If

        Marshal.FreeCoTaskMem(sbody)

        Return rtv

    End Function

    '*****************************************************
    ' * S7F25 Receive Request
    '*****************************************************
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rbody As IntPtr
        Dim sbody As IntPtr
        Dim rtv As Integer
        Dim info As TS7F23_INFO
        Dim ccode As TFPP_CCODE
        Dim t_ptr As IntPtr
        Dim length As Integer = 0
        Dim ppid_ptr As IntPtr
        Dim dummy As String = ""

        ' Both blocks are sized Math.Max(256, length + 1), so a 300-byte message gets 301 bytes
        ' and anything shorter than 256 bytes gets 256.
        ppid_ptr = Marshal.AllocCoTaskMem(Math.Max(256, smsg.length + 1))
        rbody = Marshal.AllocCoTaskMem(Math.Max(256, smsg.length + 1))

        dummy = ""

        '*** decode S7F25 message
        rtv = DSH_DecodeS7F25(smsg.buffer, smsg.length, ppid_ptr)
        If rtv = 0 Then
            dummy = Marshal.PtrToStringAnsi(ppid_ptr)

            Call formMain.OutLog("----- S7F25 rcvd")
            Call formMain.OutLog("      ppid    = " & dummy)
        Else
            Call formMain.OutLog("----- S7F25 rcvd")
            Call formMain.OutLog("      DSH_DecodeS7F26() error")
        End If

        ' The reply goes out even when decoding failed; the decoded ppid is only logged and never
        ' placed in the reply.
        Dim smsg_s As DSHMSG
        smsg_s = New DSHMSG

        sbody = Marshal.AllocCoTaskMem(BUFF_SIZE)

        Call set_dshmsg(smsg_s, 7, 26, 0, sbody, BUFF_SIZE)

        info = New TS7F23_INFO
        ccode = New TFPP_CCODE

        '*** set S7F26 Info
        Call set_dshmsg(smsg_s, 7, 26, 0, sbody, BUFF_SIZE)

        ' Scratch block for copy_int_to_ptr, rewritten for each U4 parameter, so each put call
        ' must take the value before the next copy.
        t_ptr = Marshal.AllocCoTaskMem(64)

        '*** init S7F26 info (2 CCODEs)
        Call DshInitTS7F23_INFO(info, PPID, MDLN, SOFTREV, 2)

        ' 1st CCODE ( 2 PARAMTERs: 1st = ascii / 2nd = unsigned long )
        Call DshInitTFPP_CCODE(ccode, HSMS.ICODE_A, CCODE1, 2) ' 16 = ascii
        'PARAMETER
        Call DshPutTFPP_CCODE(ccode, HSMS.ICODE_A, PARA11)   ' para type  = ascii
        Call copy_int_to_ptr(t_ptr, PARA12)                  ' para       = 1234
        Call DshPutTFPP_CCODE(ccode, HSMS.ICODE_U4, t_ptr)   '  44 = unsigned long
        Call DshPutTS7F23_INFO(info, ccode)

        ' Released once added to info, so the same ccode variable can be initialised again for
        ' CCODE2.
        Call DshFreeTFPP_CCODE(ccode)

        ' 2nd CCODE ( 2 PARAMETERs: 1st = ascii / 2nd = unsigned long )
        Call DshInitTFPP_CCODE(ccode, HSMS.ICODE_A, CCODE2, 2)
        'PARAMETER
        Call DshPutTFPP_CCODE(ccode, HSMS.ICODE_A, PARA21)
        Call copy_int_to_ptr(t_ptr, PARA22)
        Call DshPutTFPP_CCODE(ccode, HSMS.ICODE_U4, t_ptr)
        Call DshPutTS7F23_INFO(info, ccode)

        Call DshFreeTFPP_CCODE(ccode)

        'Encode S7F26 message
        rtv = DSH_EncodeS7F26(sbody, BUFF_SIZE, info, length)
        smsg_s.length = length
        ' The encoder's result is overwritten here, so the method returns the D_SendResponse
        ' status.
        rtv = D_SendResponse(smsg_s, trid)

        '*** display S7F26 message
        Call disp_S7F26("S7F26 sent", info)

        '*** free S7F26 info
        Call DshFreeTS7F23_INFO(info)

        ' ppid_ptr, rbody, sbody and t_ptr are released after the reply has been sent and displayed.
        Marshal.FreeCoTaskMem(ppid_ptr)
        Marshal.FreeCoTaskMem(rbody)
        Marshal.FreeCoTaskMem(sbody)
        Marshal.FreeCoTaskMem(t_ptr)

        Return rtv

    End Function

    '*****************************************************
    ' * S7F26 Receive Response
    '*****************************************************
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rtv As Integer
        Dim info As TS7F23_INFO

        info = New TS7F23_INFO

        '*** decode S7F26 message
        rtv = DSH_DecodeS7F26(smsg.buffer, smsg.length, info)

        ' info is shown and freed only when decoding returned 0; otherwise two error lines are
        ' logged and the decoder's code is returned.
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

    '*****************************************************
    ' *  display S7F26 message
    '*****************************************************
    Private Shared Sub disp_S7F26(ByVal title As String, ByRef info As TS7F23_INFO)
        ' Walks two pointer levels: info.ccode_list holds ccode_count pointers to TFPP_CCODE, and
        ' each ccode.ppara_list holds ppara_count pointers to TFPP_PARA. A zero count at either
        ' level skips that level.
        Dim i, j As Integer
        Dim ccode As TFPP_CCODE
        Dim ppara As TFPP_PARA
        Dim text_ptr As IntPtr
        Dim ccode_ptr_array(), ppara_ptr_array() As IntPtr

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

            ' One 256-byte buffer receives every value dsh_edit_vdval formats and is freed after
            ' the outer loop.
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
                    ' Example: a CCODE with 2 parameters copies two pointers here and logs "1.
                    ' para" and "2. para".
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
