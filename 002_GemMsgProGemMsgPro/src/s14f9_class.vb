Imports System.Runtime.InteropServices

Friend Class s14f9_class
  ''' <summary>
  ''' Size in bytes of each unmanaged encode buffer. The same figure goes to set_dshmsg and to the
  ''' encoder, so the encoder is given the real size of the allocation.
  ''' </summary>
  Private Const BUFF_SIZE As Integer = 4096
  ''' <summary>
  ''' Shared by every send_req call and handed to D_SendRequest as its transaction id argument.
  ''' </summary>
  Private Shared trid_send As Integer = 0
  ''' <summary>
  ''' Fixed values that setup_cj_info writes into the control job that send_req sends.
  ''' </summary>
  Private Shared OBJSPEC As String = "equipment"
  Private Shared OBJTYPE As String = "ControlJob"
  Private Shared OBJID As String = "ObjID"
  Private Shared CJID As String = "CJ-001"
  Private Shared CARID As String = "CARD-01"
  Private Shared CARID2 As String = "CARD-02"
  Private Shared PJID As String = "PJ-001"
  Private Shared DC_PLAN As String = "PLAN1"
  ''' <summary>
  ''' Put in the pause event list of attribute 6. It is converted to Integer there, and the value
  ''' fits.
  ''' </summary>
  Private Shared PEVENT As UInt32 = &H3DCD
  ''' <summary>
  ''' ACK (0) and NAK (1) become objack of the S14F10 reply built in recv_req.
  ''' </summary>
  Private Shared ACK As Integer = 0
  Private Shared NAK As Integer = 1

  ' \JA send request
  Public Shared Function send_req() As Integer
    ' Builds a control job with setup_cj_info, encodes it as S14F9 and sends it as a request. The
    ' buffer and the TCJ_INFO are released whether encoding or sending fails.
    Dim smsg As DSHMSG
    Dim text As IntPtr
    Dim size As Integer = BUFF_SIZE
    Dim rtn As Integer
    Dim length As Integer = 0
    Dim info As TCJ_INFO = New TCJ_INFO

    smsg = New DSHMSG()

    ' set_dshmsg ties this unmanaged buffer to smsg, and the encoder fills it. It is freed once
    ' sending is over, on both the success and the error path.
    text = Marshal.AllocCoTaskMem(size)
    ' The fourth argument is 1 for this request and 0 for the S14F10 reply that recv_req builds.
    comm_lib.set_dshmsg(smsg, 14, 9, 1, text, size)
    setup_cj_info(info)
    ' length comes back as the number of encoded bytes, so only that many bytes are sent, not the
    ' whole buffer.
    rtn = API.DSH_EncodeS14F9(text, size, info, length)
    If rtn = 0 Then
      smsg.length = length
      rtn = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)
      If rtn = 0 Then
        ' Success is shown with the S14F11 display of s14f11_class, fed the same TCJ_INFO that was
        ' encoded.
        s14f11_class.disp_S14F11("S14F9 sent", info)
      Else
        formMain.OutLog("      S14F9 send request error")
      End If
    Else
      formMain.OutLog("    S14F9 Send - Encode Error")
    End If

    ' \JA release resources
    Marshal.FreeCoTaskMem(text)
    [LIB].DshFreeTCJ_INFO(info)

    ' Returns the encoder's code if encoding failed, otherwise the result of D_SendRequest.
    Return rtn
  End Function

  ''' <summary>
  ''' Decodes an incoming S14F9 and always answers with S14F10 on the received trid, even when
  ''' decoding fails. The objack of the reply tells the peer whether decoding worked.
  ''' </summary>
  Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
    ' \JA reply message
    ' \JA 15 WBit always OFF(0)
    '  item       no. ally format 
    '  ObjAck     1        U1      
    '  ErrCode    1..N     U1 or U2 Optional
    Dim info As TCJ_INFO = New TCJ_INFO
    Dim erinfo As TOBJ_ERR_INFO
    Dim rtn As Integer
    Dim rpymsg As DSHMSG
    Dim rpytext As IntPtr
    Dim rpylen As Integer = 0


    ' \JA decode received request message
    rtn = API.DSH_DecodeS14F9(smsg.buffer, smsg.length, info)
    ' info is freed at the end whether or not decoding succeeded.
    If rtn = 0 Then
      s14f11_class.disp_S14F11("S14F9 rcvd", info)
      ' rtn holds ACK or NAK only until the reply is sent. The function returns the result of
      ' D_SendResponse, not the acknowledge code.
      rtn = ACK
    Else
      formMain.OutLog("----- S14F9 rcvd")
      formMain.OutLog("      DSH_DecodeS14F9() error")
      rtn = NAK
    End If

    erinfo = New TOBJ_ERR_INFO
    erinfo.objack = rtn
    rpymsg = New DSHMSG()
    rpytext = Marshal.AllocCoTaskMem(BUFF_SIZE)
    ' Stream 14, function 10, fourth argument 0. The reply is sent on the request's trid, which
    ' lets the peer pair it with its S14F9.
    comm_lib.set_dshmsg(rpymsg, 14, 10, 0, rpytext, BUFF_SIZE)
    API.DSH_EncodeS14F10(rpytext, BUFF_SIZE, info, erinfo, rpylen)

    rpymsg.length = rpylen
    ' The reply is displayed after this call, whatever D_SendResponse returns.
    rtn = HSMS.D_SendResponse(rpymsg, trid)

    ' \JA display reply message
    disp_TOBJ_ERR_INFO("S14F10 sent", info, erinfo)

    ' \JA release message
    Marshal.FreeCoTaskMem(rpytext)
    [LIB].DshFreeTOBJ_ERR_INFO(erinfo)
    [LIB].DshFreeTCJ_INFO(info)

    Return rtn
  End Function

  Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
    Dim rtn As Integer
    ' The decoder fills erinfo. Its error list is only displayed when decoding returned 0.
    Dim erinfo As TOBJ_S14_ERR_INFO = New TOBJ_S14_ERR_INFO()

    '\JA decode received response message
    rtn = API.DSH_DecodeS14F10(smsg.buffer, smsg.length, erinfo)

    '\JA display received message
    If rtn = 0 Then
      disp_TOBJ_S14_ERR_INFO("S14F10 rcvd", erinfo)
    Else
      formMain.OutLog("----- S14F10 rcvd")
      formMain.OutLog("      DSH_DecodeS14F10() eror")
    End If

    Return rtn
  End Function

  ''' <summary>
  ''' err_list points at err_count pointers, each to a TERR_INFO. Each one is marshalled into a
  ''' managed copy before its code and text are logged.
  ''' </summary>
  Private Shared Sub disp_TOBJ_S14_ERR_INFO(ByVal title As String, ByRef info As TOBJ_S14_ERR_INFO)
    formMain.OutLog(System.Convert.ToString("----- ") & title)
    formMain.OutLog("      objspec   = " & Marshal.PtrToStringAnsi(info.objspec))
    formMain.OutLog("      objack    = " & info.objack.ToString())
    formMain.OutLog("      err_count = " & info.err_count.ToString())
    ' When there are no errors, err_list is never read.
    If info.err_count > 0 Then
      Dim eclist As IntPtr() = New IntPtr(info.err_count - 1) {}
      Marshal.Copy(info.err_list, eclist, 0, info.err_count)
      Dim errinfo As TERR_INFO
      For i As Integer = 0 To info.err_count - 1
        errinfo = New TERR_INFO
        errinfo = DirectCast(Marshal.PtrToStructure(eclist(i), GetType(TERR_INFO)), TERR_INFO)
        formMain.OutLog("        " & (i + 1).ToString() & ". err code  = " & errinfo.errcode.ToString())
        formMain.OutLog("           err_text  = " & Marshal.PtrToStringAnsi(errinfo.errtext))
      Next
    End If
  End Sub

  ''' <summary>
  ''' Same layout as the S14F10 display above, but objspec comes from the request's TCJ_INFO, while
  ''' objack and the error list come from erinfo.
  ''' </summary>
  Private Shared Sub disp_TOBJ_ERR_INFO(ByVal title As String, ByRef info As TCJ_INFO, ByRef erinfo As TOBJ_ERR_INFO)
    formMain.OutLog(System.Convert.ToString("----- ") & title)
    formMain.OutLog("      objspec   = " & Marshal.PtrToStringAnsi(info.objspec))
    formMain.OutLog("      objack = " & erinfo.objack.ToString())
    formMain.OutLog("      err_count = " & erinfo.err_count.ToString())
    If erinfo.err_count > 0 Then
      Dim elist As IntPtr() = New IntPtr(erinfo.err_count - 1) {}
      Marshal.Copy(erinfo.err_list, elist, 0, erinfo.err_count)
      Dim errinfo As TERR_INFO
      For i As Integer = 0 To erinfo.err_count - 1
        errinfo = New TERR_INFO
        errinfo = DirectCast(Marshal.PtrToStructure(elist(i), GetType(TERR_INFO)), TERR_INFO)
        formMain.OutLog("        " & (i + 1).ToString() & ". err code  = " & errinfo.errcode.ToString())
        formMain.OutLog("           err_text  = " & Marshal.PtrToStringAnsi(errinfo.errtext))
      Next
    End If
  End Sub

  ''' <summary>
  ''' Initialises info with 12 attribute slots, then puts exactly one value for each index 0 to 11,
  ''' in order. Nested values are built in a helper struct, put into info, and freed before the
  ''' helper is initialised again.
  ''' </summary>
  Private Shared Sub setup_cj_info(ByRef info As TCJ_INFO)
    Dim i As Integer
    Dim text_info As TCJ_TEXT_INFO
    Dim stat_out_info As TMTRL_OUT_STAT
    Dim out_info As TMTRL_OUT_SPEC
    Dim vidata As TVOID_LIST = New TVOID_LIST
    Dim pause_info As TPAUSE_EVENT
    Dim ctrl_spec As TCTRL_SPEC
    Dim prjstate As TPRJ_STATE_LIST

    ' \JA set item
    [LIB].DshInitTCJ_INFO(info, OBJID, OBJSPEC, OBJTYPE, 12)

    ' \JA set attribute
    ' \JA carrier job id
    [LIB].DshPutTCJ_ATTR_INFO(info, 0, CJID)

    ' \JA carrier id
    text_info = New TCJ_TEXT_INFO()
    ' A text list with one entry. The same text_info is initialised again for the project job id,
    ' so it is freed first.
    [LIB].DshInitTCJ_TEXT_INFO(text_info, 1)
    [LIB].DshPutTCJ_TEXT_INFO(text_info, CARID)
    [LIB].DshPutTCJ_ATTR_INFO(info, 1, text_info)
    [LIB].DshFreeTCJ_TEXT_INFO(text_info)

    ' \JA project job id
    [LIB].DshInitTCJ_TEXT_INFO(text_info, 1)
    [LIB].DshPutTCJ_TEXT_INFO(text_info, PJID)
    [LIB].DshPutTCJ_ATTR_INFO(info, 2, text_info)
    [LIB].DshFreeTCJ_TEXT_INFO(text_info)

    ' \JA data collection plan
    [LIB].DshPutTCJ_ATTR_INFO(info, 3, DC_PLAN)

    ' \JA material out status
    [LIB].DshInitTVOID_LIST(vidata, 1)
    ' One status entry for carrier CARID with 25 slots, which the loop fills with the values 1 to
    ' 25.
    stat_out_info = New TMTRL_OUT_STAT
    [LIB].DshInitTMTRL_OUT_STAT(stat_out_info, 3, CARID, 25)
    For i = 0 To 24
      [LIB].DshPutTMTRL_OUT_STAT(stat_out_info, (i + 1))
    Next
    [LIB].DshPutTVOID_LIST_TMTRL_OUT_STAT(vidata, stat_out_info)
    [LIB].DshPutTCJ_ATTR_INFO(info, 4, vidata)
    [LIB].DshFreeTVOID_LIST_TMTRL_OUT_STAT(vidata)

    ' \JA material out spec
    [LIB].DshInitTVOID_LIST(vidata, 1)
    out_info = New TMTRL_OUT_SPEC()
    ' Source carrier CARID and destination carrier CARID2, with 25 slots each.
    [LIB].DshInitTMTRL_OUT_SPEC(out_info, CARID, 25, CARID2, 25)
    For i = 0 To 24
      [LIB].DshPutTMTRL_OUT_SPECSrc(out_info, (i + 1))
    Next
    For i = 0 To 24
      ' i + 50 gives destination values from 50 (i = 0) to 74 (i = 24), while the sources above
      ' are 1 to 25.
      [LIB].DshPutTMTRL_OUT_SPECDst(out_info, (i + 50))
    Next
    [LIB].DshPutTVOID_LIST_TMTRL_OUT_SPEC(vidata, out_info)
    [LIB].DshPutTCJ_ATTR_INFO(info, 5, vidata)
    ' Each time, vidata is freed with the routine for the type that was just put into it, before
    ' it is reused for attribute 7.
    [LIB].DshFreeTVOID_LIST_TMTRL_OUT_SPEC(vidata)

    ' \JA pause event list
    [LIB].DshInitTPAUSE_EVENT(pause_info, 1)
    [LIB].DshPutTPAUSE_EVENT(pause_info, CType(PEVENT, Integer))
    [LIB].DshPutTCJ_ATTR_INFO(info, 6, pause_info)
    [LIB].DshFreeTPAUSE_EVENT(pause_info)

    ' \JA control spec. list
    [LIB].DshInitTVOID_LIST(vidata, 1)
    ctrl_spec = New TCTRL_SPEC()
    [LIB].DshInitTCTRL_SPEC(ctrl_spec, PJID, 1, 1)
    ' The lengths 10 and 9 are the character counts of the A values "CTRL VALUE" and "OUT_VALUE".
    [LIB].DshPutTCTRL_RULE(ctrl_spec, "RULE_NAME", HSMS.ICODE_A, 10, "CTRL VALUE")
    [LIB].DshPutTOUT_RULE(ctrl_spec, 5, HSMS.ICODE_A, 9, "OUT_VALUE")
    [LIB].DshPutTVOID_LIST_TCTRL_SPEC(vidata, ctrl_spec)
    [LIB].DshPutTCJ_ATTR_INFO(info, 7, vidata)
    [LIB].DshFreeTVOID_LIST_TCTRL_SPEC(vidata)

    ' \JA object mgmt
    ' \JA '0': Operator order manager
    ' \JA '1': Equipment order manager
    [LIB].DshPutTCJ_ATTR_INFO(info, 8, 1)

    ' \JA project state list
    [LIB].DshInitTPRJ_STATE_LIST(prjstate, 1)
    ' The project state entry refers to PJID, the same project job id as attribute 2 and the
    ' control spec.
    [LIB].DshPutTPRJ_STATE_LIST(prjstate, PJID, 4)
    [LIB].DshPutTCJ_ATTR_INFO(info, 9, prjstate)
    [LIB].DshFreeTPRJ_STATE_LIST(prjstate)

    ' \JA cj report request 
    ' \JA TRUE : report 5.2.7
    ' \JA FALSE: no report
    [LIB].DshPutTCJ_ATTR_INFO(info, 10, True)

    ' \JA control state
    ' \JA '2': PAUSE
    ' \JA '3': RESUME
    ' \JA '4': CANCEL
    ' \JA '5': STOP
    [LIB].DshPutTCJ_ATTR_INFO(info, 11, 3)
  End Sub
End Class
