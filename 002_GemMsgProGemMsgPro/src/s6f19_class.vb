Imports System.Runtime.InteropServices

''' <summary>
''' Handles the S6F19 individual report request (RPID 100) and its S6F20 report data: the clock
''' (VID 8192, A) and the control state (VID 8194, B).
''' </summary>
Class s6f19_class
    ''' <summary>
    ''' Size in bytes of the unmanaged buffer that each message is encoded into.
    ''' </summary>
    Const BUFF_SIZE = 4096
    ''' <summary>
    ''' Shared by every send_req call and given to D_SendRequest as its transaction id argument.
    ''' </summary>
    Shared trid_send As Integer = 0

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
        ' Only the RPID is encoded. length returns its encoded size, which becomes smsg.length.
        ei = API.DSH_EncodeS6F19(buff, BUFF_SIZE, 100, length)     ' RPID = 100
        ' This class compares against EI_OK, where the other handlers compare against 0.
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
        ' The encoder's code if encoding failed, otherwise the result of D_SendRequest.
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   s6f19 receive request
    '-------------------------------------------------------------------------------
    Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim ei As Integer
        Dim length As Integer = 0
        ' Stays 0 when decoding fails.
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
        ' S6F20 is sent whether or not decoding worked, on the received trid, with fourth argument
        ' 0.
        Call comm_lib.set_dshmsg(rmsg, 6, 20, 0, buff, BUFF_SIZE)
        ' Only the report is built, with no CEID around it. HSMS.ICODE_B is the control-state
        ' format here, where the S6F11 and S6F16 replies use 42. The clock is refreshed on each
        ' call.
        Call s6f11_class.makeTS6F11_RP_INFO(info, HSMS.ICODE_B)
        Call API.DSH_EncodeS6F20(buff, BUFF_SIZE, info, length)
        rmsg.length = length
        ' The function returns this send's result. The decode result is only logged.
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
        ' S6F20 decodes into the same TS6F11_RP_INFO that makeTS6F11_RP_INFO fills, which is freed
        ' once it has been shown.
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
    '   s6f20 display
    '-------------------------------------------------------------------------------
    Private Shared Sub disp_S6F20(ByVal title As String, ByRef info As TS6F11_RP_INFO)
        ' The v_count check below is needed because disp_S6F11_V_LIST sizes its array from count
        ' and copies from v_list.
        Call formMain.OutLog("----- " & title)
        Call formMain.OutLog("      rpid      = " & info.rpid.ToString)
        Call formMain.OutLog("      vid count = " & info.v_count.ToString)
        If info.v_count > 0 Then
            Call s6f11_class.disp_S6F11_V_LIST(info.v_list, info.v_count)
        End If
    End Sub

End Class
