Imports System.Runtime.InteropServices

''' <summary>
''' Builds, sends, receives and logs S14F11 messages and their S14F12 replies. It uses the encoders
''' and decoders in API and the structure helpers in [LIB]. send_req is the outgoing path, recv_req
''' answers an incoming request, and recv_rsp reads the reply to a request.
''' </summary>
Friend Class s14f11_class
  ''' <summary>
  ''' Size in bytes of each unmanaged buffer given to the encoders; an encoded message has to fit in
  ''' it.
  ''' </summary>
  Private Const BUFF_SIZE As Integer = 4096
  ''' <summary>
  ''' Transaction id variable passed to HSMS.D_SendRequest on each send, shared by all calls of
  ''' send_req.
  ''' </summary>
  Private Shared trid_send As Integer = 0
  ''' <summary>
  ''' Fixed sample values that setup_cj_info writes into the outgoing S14F11; CARID is the source
  ''' carrier and CARID2 the destination in the material spec.
  ''' </summary>
  Private Shared OBJSPEC As String = "ABCDEF"
  Private Shared OBJID As String = "ObjID"
  Private Shared CJID As String = "CJ-001"
  Private Shared CARID As String = "CARD-01"
  Private Shared CARID2 As String = "CARD-02"
  Private Shared PJID As String = "PJ-001"
  Private Shared DC_PLAN As String = "PLAN1"
  ''' <summary>
  ''' Pause event id for the pause list; it is cast to Integer where used, which holds because the
  ''' value is far below Integer.MaxValue.
  ''' </summary>
  Private Shared PEVENT As UInt32 = &H3DD5
  ''' <summary>
  ''' Values written to objack in the S14F12 reply: ACK when the request decodes and NAK when it
  ''' does not.
  ''' </summary>
  Private Shared ACK As Integer = 0
  Private Shared NAK As Integer = 1

  ' \JA send request
  Public Shared Function send_req() As Integer
    Dim smsg As DSHMSG
    Dim text As IntPtr
    Dim size As Integer = BUFF_SIZE
    Dim rtn As Integer
    Dim length As Integer = 0
    Dim info As TCJ_INFO = New TCJ_INFO

    smsg = New DSHMSG()

    ' Unmanaged buffer of BUFF_SIZE bytes that the encoder writes into; it is freed at the end
    ' whichever branch runs.
    text = Marshal.AllocCoTaskMem(size)
    ' Stream 14, function 11; the 1 is in the position where the reply in recv_req passes 0 with
    ' the W bit off.
    comm_lib.set_dshmsg(smsg, 14, 11, 1, text, size)
    setup_cj_info(info)
    ' On success, length receives the number of encoded bytes, which becomes the message length,
    ' while size stays the buffer capacity.
    rtn = API.DSH_EncodeS14F11(text, size, info, length)
    If rtn = 0 Then
      smsg.length = length
      ' Sent on the device number held in comm_lib.dvno, with trid_send as the transaction id.
      rtn = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)
      If rtn = 0 Then
        ' Logs the structure that was encoded, not a decode of the bytes on the wire.
        disp_S14F11("S14F11 sent", info)
      Else
        formMain.OutLog("      S14F11 send request error")
      End If
    Else
      formMain.OutLog("    S14F11 Send - Encode Error")
    End If

    ' \JA release resources
    Marshal.FreeCoTaskMem(text)
    ' info holds the attribute data built by setup_cj_info, so it is released here on both the
    ' success and the error paths.
    [LIB].DshFreeTCJ_INFO(info)

    Return rtn
  End Function

  ''' <summary>
  ''' Answers a received S14F11: it decodes the message, replies with S14F12 carrying ACK or NAK in
  ''' objack, and logs the reply. The return value comes from HSMS.D_SendResponse, not the ACK/NAK
  ''' result, so a request that fails to decode still returns 0 if the reply is sent.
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
    rtn = API.DSH_DecodeS14F11(smsg.buffer, smsg.length, info)
    If rtn = 0 Then
      disp_S14F11("S14F11 rcvd", info)
      ' rtn serves as the objack value until the send result overwrites it.
      rtn = ACK
    Else
      formMain.OutLog("----- S14F11 rcvd")
      formMain.OutLog("      DSH_DecodeS14F11() error")
      rtn = NAK
    End If

    erinfo = New TOBJ_ERR_INFO
    ' For example, a decode return of 0 gives objack 0 (ACK), and any nonzero decode code gives
    ' objack 1 (NAK).
    erinfo.objack = rtn
    rpymsg = New DSHMSG()
    rpytext = Marshal.AllocCoTaskMem(BUFF_SIZE)
    comm_lib.set_dshmsg(rpymsg, 14, 12, 0, rpytext, BUFF_SIZE)
    API.DSH_EncodeS14F12(rpytext, BUFF_SIZE, info, erinfo, rpylen)

    rpymsg.length = rpylen
    ' Sent with the transaction id of the received request, so the peer can pair the reply with
    ' its request.
    rtn = HSMS.D_SendResponse(rpymsg, trid)

    ' \JA display reply message
    disp_TOBJ_ERR_INFO("S14F12 sent", info, erinfo)

    ' \JA release message
    Marshal.FreeCoTaskMem(rpytext)
    [LIB].DshFreeTOBJ_ERR_INFO(erinfo)
    ' Both structures are released after the reply is sent and logged, on the NAK path as well.
    [LIB].DshFreeTCJ_INFO(info)

    Return rtn
  End Function

  ''' <summary>
  ''' Decodes an S14F12 reply into TOBJ_S14_ERR_INFO and logs its objack and error list. It returns
  ''' the decoder's code, where 0 means the reply could be read; trid is not used.
  ''' </summary>
  Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
    Dim rtn As Integer
    Dim erinfo As TOBJ_S14_ERR_INFO = New TOBJ_S14_ERR_INFO()

    '\JA decode received response message
    rtn = API.DSH_DecodeS14F12(smsg.buffer, smsg.length, erinfo)

    '\JA display received message
    If rtn = 0 Then
      disp_TOBJ_S14_ERR_INFO("S14F12 rcvd", erinfo)
    Else
      formMain.OutLog("----- S14F12 rcvd")
      formMain.OutLog("      DSH_DecodeS14F12() eror")
    End If

    Return rtn
  End Function

  ''' <summary>
  ''' Logs a TCJ_INFO attribute by attribute. attr_list is a native array of attr_count pointers,
  ''' each to a TOBJ_ATTR_INFO whose attrid_index decides how attrdata is read: 0 and 3 as a string
  ''' pointer, 1 and 2 as a TCJ_TEXT_INFO, 4, 5 and 7 as a TVOID_LIST of struct pointers, 6 as a
  ''' TPAUSE_EVENT, 9 as a TPRJ_STATE_LIST, and 8, 10 and 11 as a value held in attrdata itself. Any
  ''' other index logs only its attrid.
  ''' </summary>
  Friend Shared Sub disp_S14F11(ByVal title As String, ByRef info As TCJ_INFO)
    Dim attrinfo As TOBJ_ATTR_INFO
    Dim i As Integer, k As Integer, m As Integer
    Dim text As IntPtr
    Dim text_info As TCJ_TEXT_INFO
    Dim mtrl_stat_info As TMTRL_OUT_STAT
    Dim mtrl_stat_slot_list As Integer()
    Dim mtrl_info As TMTRL_OUT_SPEC
    Dim mtrl_slot_list As Integer()
    Dim mtrl_slot_list2 As Integer()
    Dim vidata As TVOID_LIST = New TVOID_LIST
    Dim pause_event As TPAUSE_EVENT
    Dim ctrlspec As TCTRL_SPEC
    Dim tctrlrule As TCTRL_RULE
    Dim toutrule As TOUT_RULE
    Dim prjstate As TPRJ_STATE_LIST

    attrinfo = New TOBJ_ATTR_INFO()

    ' 256-byte scratch buffer that dsh_edit_vdval fills with the text form of rule values in case
    ' 7.
    text = Marshal.AllocCoTaskMem(256)

    formMain.OutLog(System.Convert.ToString("----- ") & title)
    formMain.OutLog("     objspec    = " & Marshal.PtrToStringAnsi(info.objspec))
    formMain.OutLog("     objtype    = " & Marshal.PtrToStringAnsi(info.objtype))
    formMain.OutLog("     attr count = " & info.attr_count.ToString())
    If info.attr_count > 0 Then
      Dim attrlist As IntPtr() = New IntPtr(info.attr_count - 1) {}
      ' Copies the attr_count pointer values out of native memory so each one can be dereferenced
      ' below.
      Marshal.Copy(info.attr_list, attrlist, 0, info.attr_count)

      For x As Integer = 0 To info.attr_count - 1

        ' PtrToStructure copies the fields into a managed struct; pointer fields inside it still
        ' refer to native memory and are read with further Marshal calls.
        attrinfo = DirectCast(Marshal.PtrToStructure(attrlist(x), GetType(TOBJ_ATTR_INFO)), TOBJ_ATTR_INFO)

        formMain.OutLog("      " & (x + 1).ToString() & ". attrid    = " & Marshal.PtrToStringAnsi(attrinfo.attrid))
        ' These index values match the ones passed to DshPutTCJ_ATTR_INFO in setup_cj_info, so a
        ' message built there reaches every case from 0 to 11.
        Select Case attrinfo.attrid_index
          Case 0
            formMain.OutLog("          objid    = " & Marshal.PtrToStringAnsi(attrinfo.attrdata))
            Exit Select
          Case 1
            '\JA output carid
            text_info = New TCJ_TEXT_INFO()
            ' text_list is a native array of text_count string pointers; for example, the single
            ' carrier put by setup_cj_info logs count 1 followed by CARD-01.
            text_info = DirectCast(Marshal.PtrToStructure(attrinfo.attrdata, GetType(TCJ_TEXT_INFO)), TCJ_TEXT_INFO)
            formMain.OutLog("          carid count = " & text_info.text_count.ToString())
            If text_info.text_count > 0 Then
              Dim carid_ptr As IntPtr() = New IntPtr(text_info.text_count - 1) {}
              Marshal.Copy(text_info.text_list, carid_ptr, 0, text_info.text_count)
              For k = 0 To text_info.text_count - 1
                formMain.OutLog("            " & (k + 1).ToString() & ". " & Marshal.PtrToStringAnsi(carid_ptr(k)))
              Next
            End If
            Exit Select
          Case 2
            '\JA output pjid
            text_info = DirectCast(Marshal.PtrToStructure(attrinfo.attrdata, GetType(TCJ_TEXT_INFO)), TCJ_TEXT_INFO)
            formMain.OutLog("          pjid  count = " & text_info.text_count.ToString())
            If text_info.text_count > 0 Then
              Dim pjid_ptr As IntPtr() = New IntPtr(text_info.text_count - 1) {}
              Marshal.Copy(text_info.text_list, pjid_ptr, 0, text_info.text_count)
              For k = 0 To text_info.text_count - 1
                formMain.OutLog("            " & (k + 1).ToString() & ". " & Marshal.PtrToStringAnsi(pjid_ptr(k)))
              Next
            End If
            Exit Select
          Case 3
            '\JA output data collection plan
            formMain.OutLog("          plan     = " & Marshal.PtrToStringAnsi(attrinfo.attrdata))
            Exit Select
          Case 4
            '\JA output material stat list
            mtrl_stat_info = New TMTRL_OUT_STAT()
            ' Each void_list entry points to one TMTRL_OUT_STAT, and inside each one slotid_list
            ' is an Integer array of slot_count entries, so this walks two levels of native
            ' memory.
            vidata = DirectCast(Marshal.PtrToStructure(attrinfo.attrdata, GetType(TVOID_LIST)), TVOID_LIST)
            formMain.OutLog("          count = " & vidata.count.ToString())
            If vidata.count > 0 Then
              Dim void_ptr As IntPtr() = New IntPtr(vidata.count - 1) {}
              Marshal.Copy(vidata.void_list, void_ptr, 0, vidata.count)
              For k = 0 To vidata.count - 1
                mtrl_stat_info = DirectCast(Marshal.PtrToStructure(void_ptr(k), GetType(TMTRL_OUT_STAT)), TMTRL_OUT_STAT)
                formMain.OutLog("          " & (k + 1).ToString() & ". status    = " & mtrl_stat_info.mtrl_status.ToString())
                formMain.OutLog("             carid     = " & Marshal.PtrToStringAnsi(mtrl_stat_info.carid))
                formMain.OutLog("             slot count= " & mtrl_stat_info.slot_count.ToString())
                If mtrl_stat_info.slot_count > 0 Then
                  mtrl_stat_slot_list = New Integer(mtrl_stat_info.slot_count - 1) {}
                  Marshal.Copy(mtrl_stat_info.slotid_list, mtrl_stat_slot_list, 0, mtrl_stat_info.slot_count)
                  For m = 0 To mtrl_stat_info.slot_count - 1
                    formMain.OutLog("             " & (m + 1).ToString() & ". " & mtrl_stat_slot_list(m).ToString())
                  Next
                End If
              Next
            End If
            Exit Select
          Case 5
            '\JA output material spec list
            mtrl_info = New TMTRL_OUT_SPEC()
            vidata = DirectCast(Marshal.PtrToStructure(attrinfo.attrdata, GetType(TVOID_LIST)), TVOID_LIST)
            formMain.OutLog("          count = " & vidata.count.ToString())
            If vidata.count > 0 Then
              Dim void_ptr As IntPtr() = New IntPtr(vidata.count - 1) {}
              Marshal.Copy(vidata.void_list, void_ptr, 0, vidata.count)
              For k = 0 To vidata.count - 1
                ' Each spec has separate source and destination slot arrays with their own counts;
                ' the spec built in setup_cj_info logs slots 1 to 25 under CARD-01 and 50 to 74
                ' under CARD-02.
                mtrl_info = DirectCast(Marshal.PtrToStructure(void_ptr(k), GetType(TMTRL_OUT_SPEC)), TMTRL_OUT_SPEC)
                formMain.OutLog("          " & (k + 1).ToString() & ". src carid = " & Marshal.PtrToStringAnsi(mtrl_info.src_carid))
                formMain.OutLog("             slot count= " & mtrl_info.src_slot_count.ToString())
                If mtrl_info.src_slot_count > 0 Then
                  mtrl_slot_list = New Integer(mtrl_info.src_slot_count - 1) {}
                  Marshal.Copy(mtrl_info.src_slotid_list, mtrl_slot_list, 0, mtrl_info.src_slot_count)
                  For m = 0 To mtrl_info.src_slot_count - 1
                    formMain.OutLog("             " & (m + 1).ToString() & ". " & mtrl_slot_list(m).ToString())
                  Next
                End If
                formMain.OutLog("             dst carid = " & Marshal.PtrToStringAnsi(mtrl_info.dst_carid))
                formMain.OutLog("             slot count= " & mtrl_info.dst_slot_count.ToString())
                If mtrl_info.dst_slot_count > 0 Then
                  mtrl_slot_list2 = New Integer(mtrl_info.dst_slot_count - 1) {}
                  Marshal.Copy(mtrl_info.dst_slotid_list, mtrl_slot_list2, 0, mtrl_info.dst_slot_count)
                  For m = 0 To mtrl_info.dst_slot_count - 1
                    formMain.OutLog("             " & (m + 1).ToString() & ". " & mtrl_slot_list2(m).ToString())
                  Next
                End If
              Next
            End If
            Exit Select
          Case 6
            '\JA output ceid list
            pause_event = New TPAUSE_EVENT()
            ' ceid_list is a plain Integer array, so it is copied directly rather than through a
            ' pointer list.
            pause_event = DirectCast(Marshal.PtrToStructure(attrinfo.attrdata, GetType(TPAUSE_EVENT)), TPAUSE_EVENT)
            formMain.OutLog("        count = " & pause_event.ce_count.ToString())
            If pause_event.ce_count > 0 Then
              Dim ceid_list As Integer() = New Integer(pause_event.ce_count - 1) {}
              Marshal.Copy(pause_event.ceid_list, ceid_list, 0, pause_event.ce_count)
              For k = 0 To pause_event.ce_count - 1
                formMain.OutLog("        " & (k + 1).ToString() & ". ceid  = " & ceid_list(k).ToString())
              Next
            End If
            Exit Select
          Case 7
            '\JA output control spec. list
            ctrlspec = New TCTRL_SPEC()
            tctrlrule = New TCTRL_RULE()
            toutrule = New TOUT_RULE()
            vidata = DirectCast(Marshal.PtrToStructure(attrinfo.attrdata, GetType(TVOID_LIST)), TVOID_LIST)
            formMain.OutLog("          count = " & vidata.count.ToString())
            If vidata.count > 0 Then
              Dim void_ptr As IntPtr() = New IntPtr(vidata.count - 1) {}
              Marshal.Copy(vidata.void_list, void_ptr, 0, vidata.count)
              For k = 0 To vidata.count - 1
                ' Each control spec holds two pointer lists, control rules and output rules, and
                ' each list has its own count.
                ctrlspec = DirectCast(Marshal.PtrToStructure(void_ptr(k), GetType(TCTRL_SPEC)), TCTRL_SPEC)
                formMain.OutLog("        " & (k + 1).ToString() & ". prjob = " & Marshal.PtrToStringAnsi(ctrlspec.prjobid))
                formMain.OutLog("          ctrl rule count= " & ctrlspec.ctrl_rule_count.ToString())
                Dim ctrlrule As IntPtr() = New IntPtr(ctrlspec.ctrl_rule_count - 1) {}
                If ctrlspec.ctrl_rule_count > 0 Then
                  Marshal.Copy(ctrlspec.ctrl_rule_list, ctrlrule, 0, ctrlspec.ctrl_rule_count)
                  For m = 0 To ctrlspec.ctrl_rule_count - 1
                    tctrlrule = DirectCast(Marshal.PtrToStructure(ctrlrule(m), GetType(TCTRL_RULE)), TCTRL_RULE)
                    formMain.OutLog("            " & (m + 1).ToString() & ". name   = " & Marshal.PtrToStringAnsi(tctrlrule.name))
                    ' Turns the rule's fmt and value into display text in the shared scratch
                    ' buffer; each call overwrites the previous text, so it is logged at once.
                    [LIB].dsh_edit_vdval(text, tctrlrule.fmt, tctrlrule.value, 0)
                    formMain.OutLog("               value  = " & Marshal.PtrToStringAnsi(text))
                  Next
                End If
                formMain.OutLog("          out rule count = " & ctrlspec.out_rule_count.ToString())
                If ctrlspec.out_rule_count > 0 Then
                  Dim outrule As IntPtr() = New IntPtr(ctrlspec.out_rule_count - 1) {}
                  Marshal.Copy(ctrlspec.out_rule_list, outrule, 0, ctrlspec.out_rule_count)
                  For m = 0 To ctrlspec.out_rule_count - 1
                    toutrule = DirectCast(Marshal.PtrToStructure(outrule(m), GetType(TOUT_RULE)), TOUT_RULE)
                    formMain.OutLog("            " & (m + 1).ToString() & ". status = " & toutrule.status.ToString())
                    ' Output rule values go through the same scratch buffer and are logged right
                    ' after formatting for the same reason.
                    [LIB].dsh_edit_vdval(text, toutrule.fmt, toutrule.value, 0)
                    formMain.OutLog("               value  = " & Marshal.PtrToStringAnsi(text))
                  Next
                End If
              Next
            End If
            Exit Select
          Case 8
            '\JA output object mgmt
            formMain.OutLog("        order mgmt   = " & (CType(attrinfo.attrdata, Integer)).ToString())
            Exit Select
          Case 9
            '\JA output project state list
            Dim j As Integer
            prjstate = New TPRJ_STATE_LIST()
            ' prj_list and state_list are parallel arrays of prj_count entries; entry j of each
            ' describes the same project job.
            prjstate = DirectCast(Marshal.PtrToStructure(attrinfo.attrdata, GetType(TPRJ_STATE_LIST)), TPRJ_STATE_LIST)
            formMain.OutLog("        prj count =" & prjstate.prj_count)
            If prjstate.prj_count > 0 Then
              Dim prjobid_list As IntPtr() = New IntPtr(prjstate.prj_count - 1) {}
              Marshal.Copy(prjstate.prj_list, prjobid_list, 0, prjstate.prj_count)
              Dim prj_state As Integer() = New Integer(prjstate.prj_count - 1) {}
              Marshal.Copy(prjstate.state_list, prj_state, 0, prjstate.prj_count)
              For j = 0 To prjstate.prj_count - 1
                formMain.OutLog("        " & (j + 1).ToString() & ". prjobid = " & Marshal.PtrToStringAnsi(prjobid_list(j)))
                formMain.OutLog("           state    = " & prj_state(j).ToString())
              Next
            End If
            Exit Select
          Case 10
            '\JA output requested true/false
            Dim cjreportrequest As Integer = CType(attrinfo.attrdata, Integer)
            formMain.OutLog("        true/false = " & cjreportrequest.ToString())
            Exit Select
          Case 11
            '\JA output ABORT/STOP
            Dim controlstate As Integer = CType(attrinfo.attrdata, Integer)
            formMain.OutLog("        state      = " & controlstate.ToString())
            Exit Select
        End Select
      Next
    End If

  End Sub

  ''' <summary>
  ''' Logs a decoded S14F12: objack, then err_count entries of err_list, each a pointer to a
  ''' TERR_INFO holding a code and a text.
  ''' </summary>
  Private Shared Sub disp_TOBJ_S14_ERR_INFO(ByVal title As String, ByRef info As TOBJ_S14_ERR_INFO)
    formMain.OutLog(System.Convert.ToString("----- ") & title)
    formMain.OutLog("      objack    = " & info.objack.ToString())
    formMain.OutLog("      err_count = " & info.err_count.ToString())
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
  ''' Logs the reply built in recv_req by reading the error list from erinfo the same way as
  ''' disp_TOBJ_S14_ERR_INFO; info is not read.
  ''' </summary>
  Private Shared Sub disp_TOBJ_ERR_INFO(ByVal title As String, ByRef info As TCJ_INFO, ByRef erinfo As TOBJ_ERR_INFO)
    formMain.OutLog(System.Convert.ToString("----- ") & title)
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
  ''' Fills info with a fixed carrier job. DshInitTCJ_INFO runs first with 12, which equals the
  ''' number of attributes put below, one DshPutTCJ_ATTR_INFO for each index from 0 to 11. That is
  ''' the same index set disp_S14F11 decodes. Each list-valued attribute is built in a local
  ''' structure, attached, and then freed before the next block, so the same locals can be
  ''' initialised again.
  ''' </summary>
  Private Shared Sub setup_cj_info(ByRef info As TCJ_INFO)
    Dim i As Integer
    Dim text_info As TCJ_TEXT_INFO
    Dim stat_out_info As TMTRL_OUT_STAT
    Dim ptr As IntPtr
    Dim out_info As TMTRL_OUT_SPEC
    Dim vidata As TVOID_LIST = New TVOID_LIST
    Dim pause_info As TPAUSE_EVENT
    Dim ctrl_spec As TCTRL_SPEC
    Dim prjstate As TPRJ_STATE_LIST

    ' \JA set item
    [LIB].DshInitTCJ_INFO(info, OBJID, OBJSPEC, "", 12)

    ' \JA set attribute
    ' \JA carrier job id
    [LIB].DshPutTCJ_ATTR_INFO(info, 0, CJID)

    ' \JA carrier id
    text_info = New TCJ_TEXT_INFO()
    [LIB].DshInitTCJ_TEXT_INFO(text_info, 1)
    [LIB].DshPutTCJ_TEXT_INFO(text_info, CARID)
    [LIB].DshPutTCJ_ATTR_INFO(info, 1, text_info)
    ' Freed right after being attached, so text_info can be initialised again for the project job
    ' id.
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
    stat_out_info = New TMTRL_OUT_STAT
    ' Sized for 25 slots; the loop fills slot ids 1 to 25 because it adds i + 1 for i from 0 to
    ' 24.
    [LIB].DshInitTMTRL_OUT_STAT(stat_out_info, 3, CARID, 25)
    For i = 0 To 24
      [LIB].DshPutTMTRL_OUT_STAT(stat_out_info, (i + 1))
    Next
    ptr = Marshal.AllocCoTaskMem(Marshal.SizeOf(stat_out_info))
    ' The filled status entry becomes the single entry of the one-element list, and that list
    ' becomes attribute 4.
    [LIB].DshPutTVOID_LIST_TMTRL_OUT_STAT(vidata, stat_out_info)
    [LIB].DshPutTCJ_ATTR_INFO(info, 4, vidata)
    [LIB].DshFreeTVOID_LIST_TMTRL_OUT_STAT(vidata)

    ' \JA material out spec
    [LIB].DshInitTVOID_LIST(vidata, 1)
    out_info = New TMTRL_OUT_SPEC()
    ' Source CARID and destination CARID2 have 25 slots each; the loops below put source ids 1 to
    ' 25 and destination ids i + 50, from 50 at i = 0 up to 74 at i = 24.
    [LIB].DshInitTMTRL_OUT_SPEC(out_info, CARID, 25, CARID2, 25)
    For i = 0 To 24
      [LIB].DshPutTMTRL_OUT_SPECSrc(out_info, (i + 1))
    Next
    For i = 0 To 24
      [LIB].DshPutTMTRL_OUT_SPECDst(out_info, (i + 50))
    Next
    [LIB].DshPutTVOID_LIST_TMTRL_OUT_SPEC(vidata, out_info)
    [LIB].DshPutTCJ_ATTR_INFO(info, 5, vidata)
    [LIB].DshFreeTVOID_LIST_TMTRL_OUT_SPEC(vidata)

    ' \JA pause event list
    [LIB].DshInitTPAUSE_EVENT(pause_info, 1)
    ' The put call takes an Integer, so the UInt32 constant is cast down; its value fits without
    ' overflow.
    [LIB].DshPutTPAUSE_EVENT(pause_info, CType(PEVENT, Integer))
    [LIB].DshPutTCJ_ATTR_INFO(info, 6, pause_info)
    [LIB].DshFreeTPAUSE_EVENT(pause_info)

    ' \JA control spec. list
    [LIB].DshInitTVOID_LIST(vidata, 1)
    ctrl_spec = New TCTRL_SPEC()
    ' The two 1s are followed by exactly one control rule and one output rule, both with the
    ' format code HSMS.ICODE_A.
    [LIB].DshInitTCTRL_SPEC(ctrl_spec, PJID, 1, 1)
    [LIB].DshPutTCTRL_RULE(ctrl_spec, "RULE_NAME", HSMS.ICODE_A, 10, "CTRL VALUE")
    [LIB].DshPutTOUT_RULE(ctrl_spec, 5, HSMS.ICODE_A, 11, "OUT_VALUE")
    [LIB].DshPutTVOID_LIST_TCTRL_SPEC(vidata, ctrl_spec)
    [LIB].DshPutTCJ_ATTR_INFO(info, 7, vidata)
    [LIB].DshFreeTVOID_LIST_TCTRL_SPEC(vidata)

    ' \JA object mgmt
    ' \JA '0': Operator order manager
    ' \JA '1': Equipment order manager
    [LIB].DshPutTCJ_ATTR_INFO(info, 8, 1)

    ' \JA project state list
    [LIB].DshInitTPRJ_STATE_LIST(prjstate, 1)
    ' One project job, PJID, with state 4, matching the 1 given to the init call.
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
