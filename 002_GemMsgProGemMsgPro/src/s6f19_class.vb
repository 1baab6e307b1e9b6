Imports System.Runtime.InteropServices

''' <summary>
''' Handles the S6F19 individual report request (RPID 100) and its S6F20 report data: the clock
''' (VID 8192, A) and the control state (VID 8194, B).
''' </summary>
Class s6f19_class
    Const BUFF_SIZE = 4096
    Shared trid_send As Integer = 0
    Shared CLOCK As String = "2013071013450420"
    Shared C_STATE As Integer = 1

    '-------------------------------------------------------------------------------
    '   s6f19 send request
    '-------------------------------------------------------------------------------
    Shared Function send_req() As Integer
        Dim ei As Integer
        Dim length As Integer = 0
        Dim smsg As New DSHMSG
        Dim buff As IntPtr
        '----------------------------------------------------------
        buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        Call comm_lib.set_dshmsg(smsg, 6, 19, 1, buff, BUFF_SIZE)
        ei = API.DSH_EncodeS6F19(buff, BUFF_SIZE, 100, length)     ' RPID = 100
        If ei = EI_OK Then
            smsg.length = length
            ei = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)
            If ei = EI_OK Then
                Call formMain.OutLog("----- S6F19 sent")
                Call formMain.OutLog("      rpid  = " & (100).ToString)
            Else
                Call formMain.OutLog("      S6F19 send request error")
            End If
        Else
            Call formMain.OutLog("    S6F19 Send - Encode Error")
        End If
        Marshal.FreeCoTaskMem(buff)
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   s6f19 receive request
    '-------------------------------------------------------------------------------
    Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim ei As Integer
        Dim length As Integer = 0
        Dim rpid As UInteger = 0
        Dim info As New TS6F11_RP_INFO
        Dim rmsg As New DSHMSG
        Dim buff As IntPtr
        '----------------------------------------------------------
        ei = API.DSH_DecodeS6F19(smsg.buffer, smsg.length, rpid)
        If ei = EI_OK Then
            Call formMain.OutLog("----- S6F19 rcvd")
            Call formMain.OutLog("      rpid  = " & rpid.ToString)
        Else
            Call formMain.OutLog("----- S6F19 rcvd")
            Call formMain.OutLog("      DSH_DecodeS6F20() error")
        End If
        '----------------------------------------------------------
        buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        Call comm_lib.set_dshmsg(rmsg, 6, 20, 0, buff, BUFF_SIZE)
        Call makeTS6F11_RP_INFO(info, rpid)
        Call API.DSH_EncodeS6F20(buff, BUFF_SIZE, info, length)
        rmsg.length = length
        ei = HSMS.D_SendResponse(rmsg, trid)
        Call disp_S6F20("S6F20 sent", info)
        Call [LIB].DshFreeTS6F11_RP_INFO(info)
        Marshal.FreeCoTaskMem(buff)
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   s6f19 receive response
    '-------------------------------------------------------------------------------
    Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim ei As Integer
        Dim info As New TS6F11_RP_INFO
        ei = API.DSH_DecodeS6F20(smsg.buffer, smsg.length, info)
        If ei = EI_OK Then
            Call disp_S6F20("S6F20 rcvd", info)
            Call [LIB].DshFreeTS6F11_RP_INFO(info)
        Else
            Call formMain.OutLog("----- S6F20 rcvd")
            Call formMain.OutLog("      S6F20 decode error")
        End If
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   RPID 100: clock (A) and control state (B)
    '-------------------------------------------------------------------------------
    Private Shared Sub makeTS6F11_RP_INFO(ByRef info As TS6F11_RP_INFO, ByVal rpid As UInteger)
        Dim p_val As IntPtr
        Dim v_info As New TS6F11_V_INFO

        p_val = Marshal.AllocCoTaskMem(64)
        Call [LIB].DshInitTS6F11_RP_INFO(info, 100, 2)

        CLOCK = DateTime.Now.ToString("yyyyMMddHHmmssff")
        Call [LIB].DshInitTS6F11_V_INFO(v_info, 8192, HSMS.ICODE_A, [LIB].DshStrLen(CLOCK), CLOCK)
        Call [LIB].DshPutTS6F11_RP_INFO(info, v_info)
        Call [LIB].DshFreeTS6F11_V_INFO(v_info)

        Call comm_lib.copy_int_to_ptr(p_val, C_STATE)
        Call [LIB].DshInitTS6F11_V_INFO(v_info, 8194, HSMS.ICODE_B, 1, p_val)
        Call [LIB].DshPutTS6F11_RP_INFO(info, v_info)
        Call [LIB].DshFreeTS6F11_V_INFO(v_info)
        Marshal.FreeCoTaskMem(p_val)
    End Sub

    '-------------------------------------------------------------------------------
    '   s6f20 display
    '-------------------------------------------------------------------------------
    Private Shared Sub disp_S6F20(ByVal title As String, ByRef info As TS6F11_RP_INFO)
        Dim i As Integer
        Dim p_val As IntPtr
        Dim ps() As IntPtr
        Dim v_info As TS6F11_V_INFO

        p_val = Marshal.AllocCoTaskMem(256)
        Call formMain.OutLog("----- " & title)
        Call formMain.OutLog("      rpid      = " & info.rpid.ToString)
        Call formMain.OutLog("      vid count = " & info.v_count.ToString)
        If info.v_count > 0 Then
            ReDim ps(info.v_count - 1)
            Marshal.Copy(info.v_list, ps, 0, info.v_count)
            For i = 0 To info.v_count - 1
                v_info = CType(Marshal.PtrToStructure(ps(i), GetType(TS6F11_V_INFO)), TS6F11_V_INFO)
                If v_info.format = HSMS.ICODE_L Then
                    Call formMain.OutLog("           " & (i + 1).ToString & ". ICODE_L = " & v_info.asize.ToString)
                    If v_info.asize > 0 Then
                        Call disp_S6F20_LINK(v_info.link, v_info.asize)
                    End If
                Else
                    Call [LIB].dsh_edit_vdval(p_val, v_info.format, v_info.value, 0)
                    Call formMain.OutLog("           " & (i + 1).ToString & ". " & Marshal.PtrToStringAnsi(p_val))
                End If
            Next
        End If
        Marshal.FreeCoTaskMem(p_val)
    End Sub

    Private Shared Sub disp_S6F20_LINK(ByVal link As IntPtr, ByVal count As Integer)
        Dim i As Integer
        Dim p_val As IntPtr
        Dim ps(count - 1) As IntPtr
        Dim v_info As TS6F11_V_INFO

        p_val = Marshal.AllocCoTaskMem(256)
        Marshal.Copy(link, ps, 0, count)
        For i = 0 To count - 1
            v_info = CType(Marshal.PtrToStructure(ps(i), GetType(TS6F11_V_INFO)), TS6F11_V_INFO)
            If v_info.format = HSMS.ICODE_L Then
                Call formMain.OutLog("             " & (i + 1).ToString & ". ICODE_L = " & v_info.asize.ToString)
                If v_info.asize > 0 Then
                    Call disp_S6F20_LINK(v_info.link, v_info.asize)
                End If
            Else
                Call [LIB].dsh_edit_vdval(p_val, v_info.format, v_info.value, 0)
                Call formMain.OutLog("             " & (i + 1).ToString & ". " & Marshal.PtrToStringAnsi(p_val))
            End If
        Next
        Marshal.FreeCoTaskMem(p_val)
    End Sub

End Class
