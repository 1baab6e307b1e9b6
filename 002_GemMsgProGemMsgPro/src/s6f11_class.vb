Imports System.Runtime.InteropServices

''' <summary>
''' Handles the S6F11 event report and its S6F12 ack. The report carries CEID 100 with one report,
''' RPID 100, holding the clock (VID 8192) and the control state (VID 8194).
''' </summary>
Class s6f11_class
    ''' <summary>
    ''' Size in bytes of the unmanaged buffer that each message is encoded into.
    ''' </summary>
    Const BUFF_SIZE = 4096
    ''' <summary>
    ''' Shared by every send_req call and given to D_SendRequest as its transaction id argument.
    ''' </summary>
    Shared trid_send As Integer = 0
    ''' <summary>
    ''' makeTS6F11_RP_INFO overwrites this with the current time before each use, so the initial
    ''' value never reaches a message.
    ''' </summary>
    Shared CLOCK As String = "2013071013450412"
    ''' <summary>
    ''' Value of VID 8194. makeTS6F11_RP_INFO copies it into unmanaged memory each time it builds a
    ''' report.
    ''' </summary>
    Shared C_STATE As Integer = 1
    ''' <summary>
    ''' ACK and NAK are the ack values of the S6F12 reply.
    ''' </summary>
    Shared ACK As Integer = 0
    Shared NAK As Integer = 1

    '-------------------------------------------------------------------------------
    '   s6f11 send request
    '-------------------------------------------------------------------------------
    Shared Function send_req() As Integer
        Dim ei As Integer
        Dim length As Integer = 0
        Dim smsg As New DSHMSG
        Dim buff As IntPtr
        Dim info As New TS6F11_CE_INFO
        '----------------------------------------------------------
        buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' The fourth argument is 1 for the request. The S6F12 reply uses 0.
        Call comm_lib.set_dshmsg(smsg, 6, 11, 1, buff, BUFF_SIZE)
        ' info is freed below whether or not encoding and sending worked.
        Call makeTS6F11_CE_INFO(info, 100)
        ' length returns the encoded size, which becomes smsg.length.
        ei = API.DSH_EncodeS6F11(buff, BUFF_SIZE, info, length)
        If ei = 0 Then
            smsg.length = length
            ei = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)
            If ei = 0 Then
                Call disp_S6F11("S6F11 sent", info)
            Else
                Call formMain.OutLog("      S6F11 send request error")
            End If
        Else
            Call formMain.OutLog("    S6F11 Send - Encode Error")
        End If
        '----------------------------------------------------------
        Call [LIB].DshFreeTS6F11_CE_INFO(info)
        ' The buffer is released after the send and the display, on every path.
        Marshal.FreeCoTaskMem(buff)
        ' The encoder's code if encoding failed, otherwise the result of D_SendRequest.
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   s6f11 receive request
    '-------------------------------------------------------------------------------
    Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim ei As Integer
        Dim length As Integer = 0
        Dim ack_val As Integer
        Dim info As New TS6F11_CE_INFO
        Dim rmsg As New DSHMSG
        Dim buff As IntPtr
        '----------------------------------------------------------
        ei = API.DSH_DecodeS6F11(smsg.buffer, smsg.length, info)
        ' A decoded report is shown and freed at once. Only the ack value outlives this branch.
        If ei = 0 Then
            Call disp_S6F11("S6F11 rcvd", info)
            Call [LIB].DshFreeTS6F11_CE_INFO(info)
            ack_val = ACK
        Else
            Call formMain.OutLog("----- S6F11 rcvd")
            Call formMain.OutLog("      DSH_DecodeS6F12() error")
            ack_val = NAK
        End If
        '----------------------------------------------------------
        buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' S6F12 is sent on both paths, with ack 0 after a good decode and 1 after a failed one.
        Call comm_lib.set_dshmsg(rmsg, 6, 12, 0, buff, BUFF_SIZE)
        Call API.DSH_EncodeS6F12(buff, BUFF_SIZE, ack_val, length)
        rmsg.length = length
        ' The function returns the result of this send, not ack_val.
        ei = HSMS.D_SendResponse(rmsg, trid)
        Call formMain.OutLog("----- S6F12 sent")
        Call formMain.OutLog("      ack = " & ack_val.ToString)
        Marshal.FreeCoTaskMem(buff)
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   s6f11 receive response
    '-------------------------------------------------------------------------------
    Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim ei As Integer
        Dim ack_val As Integer = 0
        ' If decoding fails, ack_val stays 0, nothing is logged, and the decoder's code is
        ' returned.
        ei = API.DSH_DecodeS6F12(smsg.buffer, smsg.length, ack_val)
        If ei = 0 Then
            Call formMain.OutLog("----- S6F12 rcvd")
            Call formMain.OutLog("      ack  = " & ack_val.ToString)
        End If
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   CEID 100 / RPID 100: clock (A) and control state (U2)
    '-------------------------------------------------------------------------------
    Friend Shared Sub makeTS6F11_CE_INFO(ByRef info As TS6F11_CE_INFO, ByVal ceid As UInteger)
        Dim rp_info As New TS6F11_RP_INFO

        ' CEID 100 with room for one report.
        Call [LIB].DshInitTS6F11_CE_INFO(info, 100, 1)
        ' 42 is passed as the format code of the control-state value. s6f19_class passes
        ' HSMS.ICODE_B there instead.
        Call makeTS6F11_RP_INFO(rp_info, 42)
        ' rp_info is put into info before it is freed.
        Call [LIB].DshPutTS6F11_CE_INFO(info, rp_info)
        Call [LIB].DshFreeTS6F11_RP_INFO(rp_info)
    End Sub

    '-------------------------------------------------------------------------------
    '   RPID 100: clock (A) and control state (format cs_fmt)
    '-------------------------------------------------------------------------------
    Friend Shared Sub makeTS6F11_RP_INFO(ByRef rp_info As TS6F11_RP_INFO, ByVal cs_fmt As Integer)
        Dim p_val As IntPtr
        Dim v_info As New TS6F11_V_INFO

        ' 64 bytes that hold C_STATE for the control-state value. They are freed last, after that
        ' value's V_INFO has been put and freed.
        p_val = Marshal.AllocCoTaskMem(64)
        ' RPID 100 with room for two values, added in order: clock, then control state.
        Call [LIB].DshInitTS6F11_RP_INFO(rp_info, 100, 2)

        ' The format gives 16 characters: four for the year, then two each for month, day, hour,
        ' minute, second and hundredths.
        CLOCK = DateTime.Now.ToString("yyyyMMddHHmmssff")
        ' The length comes from DshStrLen, so the A item carries exactly the characters of CLOCK.
        Call [LIB].DshInitTS6F11_V_INFO(v_info, 8192, HSMS.ICODE_A, [LIB].DshStrLen(CLOCK), CLOCK)
        Call [LIB].DshPutTS6F11_RP_INFO(rp_info, v_info)
        Call [LIB].DshFreeTS6F11_V_INFO(v_info)

        Call comm_lib.copy_int_to_ptr(p_val, C_STATE)
        ' One element, of format cs_fmt, read from p_val.
        Call [LIB].DshInitTS6F11_V_INFO(v_info, 8194, cs_fmt, 1, p_val)
        Call [LIB].DshPutTS6F11_RP_INFO(rp_info, v_info)
        Call [LIB].DshFreeTS6F11_V_INFO(v_info)
        Marshal.FreeCoTaskMem(p_val)
    End Sub

    '-------------------------------------------------------------------------------
    '   s6f11 display
    '-------------------------------------------------------------------------------
    Friend Shared Sub disp_S6F11(ByVal title As String, ByRef info As TS6F11_CE_INFO)
        ' Each report is marshalled from the rp_count pointers in rp_list. s6f15_class also uses
        ' this display to show S6F16.
        Dim i As Integer
        Dim rp_list() As IntPtr
        Dim rp_info As TS6F11_RP_INFO

        Call formMain.OutLog("----- " & title)
        Call formMain.OutLog("      ceid     = " & info.ceid.ToString)
        Call formMain.OutLog("      rp count = " & info.rp_count.ToString)
        If info.rp_count > 0 Then
            ReDim rp_list(info.rp_count - 1)
            Marshal.Copy(info.rp_list, rp_list, 0, info.rp_count)
            For i = 0 To info.rp_count - 1
                rp_info = CType(Marshal.PtrToStructure(rp_list(i), GetType(TS6F11_RP_INFO)), TS6F11_RP_INFO)
                Call formMain.OutLog("        rpid     = " & rp_info.rpid.ToString)
                Call formMain.OutLog("        v count  = " & rp_info.v_count.ToString)
                ' disp_S6F11_V_LIST sizes its array from count and copies from v_link. Both of its
                ' callers, here and in s6f19_class, pass only a positive count.
                If rp_info.v_count > 0 Then
                    Call disp_S6F11_V_LIST(rp_info.v_list, rp_info.v_count)
                End If
            Next
        End If
    End Sub

    ' the values of one report
    Friend Shared Sub disp_S6F11_V_LIST(ByVal v_link As IntPtr, ByVal count As Integer)
        ' Format 0 marks a list, whose asize elements disp_S6F11_LINK shows. Any other format is
        ' turned into text by dsh_edit_vdval, in a 256-byte buffer that is reused for every item
        ' and freed at the end.
        Dim j As Integer
        Dim p_val As IntPtr
        Dim v_list(count - 1) As IntPtr
        Dim v_info As TS6F11_V_INFO

        p_val = Marshal.AllocCoTaskMem(256)
        Marshal.Copy(v_link, v_list, 0, count)
        For j = 0 To count - 1
            v_info = CType(Marshal.PtrToStructure(v_list(j), GetType(TS6F11_V_INFO)), TS6F11_V_INFO)
            If v_info.format = 0 Then   ' LIST format
                Call formMain.OutLog("           " & (j + 1).ToString & ". ICODE_L = " & v_info.asize.ToString)
                If v_info.asize > 0 Then
                    Call disp_S6F11_LINK(v_info.link, v_info.asize)
                End If
            Else
                Call [LIB].dsh_edit_vdval(p_val, v_info.format, v_info.value, 0)
                Call formMain.OutLog("           " & (j + 1).ToString & ". " & Marshal.PtrToStringAnsi(p_val))
            End If
        Next
        Marshal.FreeCoTaskMem(p_val)
    End Sub

    ''' <summary>
    ''' Works like disp_S6F11_V_LIST one level down, and calls itself for nested lists. Every level
    ''' below the first uses the same 13-space indent. For example, if item 2 is a list of 3, the
    ''' log shows "2. ICODE_L = 3" followed by three lines at 13 spaces. Each call allocates and
    ''' frees its own buffer.
    ''' </summary>
    Private Shared Sub disp_S6F11_LINK(ByVal link As IntPtr, ByVal count As Integer)
        Dim i As Integer
        Dim p_val As IntPtr
        Dim vp_link(count - 1) As IntPtr
        Dim v_info As TS6F11_V_INFO

        p_val = Marshal.AllocCoTaskMem(256)
        Marshal.Copy(link, vp_link, 0, count)
        For i = 0 To count - 1
            v_info = CType(Marshal.PtrToStructure(vp_link(i), GetType(TS6F11_V_INFO)), TS6F11_V_INFO)
            If v_info.format = 0 Then   ' LIST format
                Call formMain.OutLog("             " & (i + 1).ToString & ". ICODE_L = " & v_info.asize.ToString)
                If v_info.asize > 0 Then
                    Call disp_S6F11_LINK(v_info.link, v_info.asize)
                End If
            Else
                Call [LIB].dsh_edit_vdval(p_val, v_info.format, v_info.value, 0)
                Call formMain.OutLog("             " & (i + 1).ToString & ". " & Marshal.PtrToStringAnsi(p_val))
            End If
        Next
        Marshal.FreeCoTaskMem(p_val)
    End Sub

End Class
