Imports System.Runtime.InteropServices

''' <summary>
''' Handles the S6F15 event report request (CEID 100) and its S6F16 event report data: one report,
''' RPID 100, holding the clock (VID 8192) and the control state (VID 8194).
''' </summary>
Class s6f15_class
    ''' <summary>
    ''' Size in bytes of the unmanaged buffer that each message is encoded into.
    ''' </summary>
    Const BUFF_SIZE = 4096
    ''' <summary>
    ''' Shared by every send_req call and given to D_SendRequest as its transaction id argument.
    ''' </summary>
    Shared trid_send As Integer = 0

    '-------------------------------------------------------------------------------
    '   s6f15 send request
    '-------------------------------------------------------------------------------
    Shared Function send_req() As Integer
        Dim ei As Integer
        Dim length As Integer = 0
        Dim smsg As New DSHMSG
        Dim buff As IntPtr
        '----------------------------------------------------------
        buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        Call comm_lib.set_dshmsg(smsg, 6, 15, 1, buff, BUFF_SIZE)
        ' Only the CEID is encoded. length returns its encoded size, which becomes smsg.length.
        ei = API.DSH_EncodeS6F15(buff, BUFF_SIZE, 100, length)     ' CEID = 100
        If ei = 0 Then
            smsg.length = length
            ei = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)
            If ei = 0 Then
                Call formMain.OutLog("----- S6F15 sent")
                Call formMain.OutLog("      ceid  = " & (100).ToString)
            Else
                Call formMain.OutLog("      S6F15 send request error")
            End If
        Else
            Call formMain.OutLog("    S6F15 Send - Encode Error")
        End If
        Marshal.FreeCoTaskMem(buff)
        ' The encoder's code if encoding failed, otherwise the result of D_SendRequest.
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   s6f15 receive request
    '-------------------------------------------------------------------------------
    Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim ei As Integer
        Dim length As Integer = 0
        ' Stays 0 when decoding fails.
        Dim ceid As UInteger = 0
        Dim info As New TS6F11_CE_INFO
        Dim rmsg As New DSHMSG
        Dim buff As IntPtr
        '----------------------------------------------------------
        ei = API.DSH_DecodeS6F15(smsg.buffer, smsg.length, ceid)
        If ei = 0 Then
            Call formMain.OutLog("----- S6F15 rcvd")
            Call formMain.OutLog("      ceid  = " & ceid.ToString)
        Else
            Call formMain.OutLog("----- S6F15 rcvd")
            Call formMain.OutLog("      DSH_DecodeS6F15() error")
        End If
        '----------------------------------------------------------
        buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' S6F16 is sent whether or not decoding worked, on the received trid, with fourth argument
        ' 0.
        Call comm_lib.set_dshmsg(rmsg, 6, 16, 0, buff, BUFF_SIZE)
        ' The reply reuses the S6F11 event-report structure built by s6f11_class, so its clock is
        ' taken at the time of this call.
        Call s6f11_class.makeTS6F11_CE_INFO(info, ceid)
        Call API.DSH_EncodeS6F16(buff, BUFF_SIZE, info, length)
        rmsg.length = length
        ' The function returns this send's result. The decode result is only logged.
        ei = HSMS.D_SendResponse(rmsg, trid)
        Call s6f11_class.disp_S6F11("S6F16 sent", info)
        ' info is freed after the display, whatever the send returned.
        Call [LIB].DshFreeTS6F11_CE_INFO(info)
        Marshal.FreeCoTaskMem(buff)
        Return ei
    End Function

    '-------------------------------------------------------------------------------
    '   s6f15 receive response
    '-------------------------------------------------------------------------------
    Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim ei As Integer
        Dim info As New TS6F11_CE_INFO
        ' S6F16 decodes into the same TS6F11_CE_INFO as S6F11 and is shown by the same display. It
        ' is freed only after being shown.
        ei = API.DSH_DecodeS6F16(smsg.buffer, smsg.length, info)
        If ei = 0 Then
            Call s6f11_class.disp_S6F11("S6F16 rcvd", info)
            Call [LIB].DshFreeTS6F11_CE_INFO(info)
        Else
            Call formMain.OutLog("----- S6F16 rcvd")
            Call formMain.OutLog("      S6F16 decode error")
        End If
        Return ei
    End Function

End Class
