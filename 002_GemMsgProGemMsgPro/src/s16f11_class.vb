' Builds, sends, answers and logs the S16F11 request and its S16F12 reply through the DSH library.
' send_req fills a TPRJ_INFO through setup_prj_info. The filled record holds one carrier with 25
' slots, a recipe with two ASCII parameters and one pause event. send_req encodes that record,
' sends it to dvno and frees it. recv_req decodes an incoming request and logs it with
' disp_S16F11. It then replies with an ack, two fixed error entries and the decoded job id.
' recv_rsp decodes and logs a reply. Each Dsh*Info record that is initialized or decoded here is
' released with its matching DshFree call before the method returns.
Imports System.Runtime.InteropServices

Class s16f11_class
    Private Const BUFF_SIZE = 4096
    Private Shared trid_send As Integer = 0
    Private Shared PRJID As String = "PJ1000"
    Private Shared MF As Integer = 13
    Private Shared CARID As String = "CARID001"
    Private Shared PRRECIPEMETHOD As Integer = 1
    Private Shared PRPROCSSSTART As Integer = 1
    ''' <summary>
    ''' PRPAUSEEVENT is &amp;H64, which is 100. setup_prj_info converts it with CInt before adding
    ''' it as the single pause event.
    ''' </summary>
    Private Shared PRPAUSEEVENT As UInteger = &H64
    Private Shared RCPSPEC As String = "RCP100"
    Private Shared RCPBODY As String = "RCPBODY100020003000"
    Private Shared PARA_ATTR_1 As String = "RCPPARA_1"
    Private Shared PARA_DATA_1 As String = "PARAVAL-10000"
    Private Shared PARA_ATTR_2 As String = "RCPPARA_2"
    Private Shared PARA_DATA_2 As String = "PARAVAL-20000"
    ''' <summary>
    ''' recv_req sends ACK (0) after a successful decode and NAK (1) after a failed one.
    ''' </summary>
    Private Shared ACK As Integer = 0
    Private Shared NAK As Integer = 1
    ''' <summary>
    ''' The two error entries share code 3 and are added to every S16F12 reply.
    ''' </summary>
    Private Shared ERR1_CODE As Integer = 3
    Private Shared ERR1_TEXT As String = "ERROR-100"
    Private Shared ERR2_CODE As Integer = 3
    Private Shared ERR2_TEXT As String = "ERROR-200"

    Public Shared Function send_req() As Integer
        Dim buff_s As IntPtr
        Dim prj_info As TPRJ_INFO
        Dim ret_err As Integer = 0
        Dim s16f11msg As New DSHMSG
        send_req = 0

        buff_s = Marshal.AllocCoTaskMem(BUFF_SIZE)
        set_dshmsg(s16f11msg, 16, 11, 1, buff_s, BUFF_SIZE)
        prj_info = New TPRJ_INFO
        ' The job record must be complete before encoding. setup_prj_info adds the recipe, the
        ' carrier and the pause event to prj_info.
        Call setup_prj_info(prj_info)
        ' ret_err becomes the message length only when encoding returns 0. Otherwise the send is
        ' skipped and only the encode error is logged.
        send_req = DSH_EncodeS16F11(buff_s, BUFF_SIZE, prj_info, ret_err)
        If (send_req = 0) Then
            s16f11msg.length = ret_err
            send_req = D_SendRequest(dvno, s16f11msg, trid_send)
            If send_req = 0 Then
                disp_S16F11("S16F11 sent", prj_info)
            Else
                Call formMain.OutLog("      S16F11 send request error")
            End If
        Else
            Call formMain.OutLog("    S16F11 Send - Encode Error")
        End If
        ' The job record and the buffer are released on every path, after disp_S16F11 has read the
        ' record.
        DshFreeTPRJ_INFO(prj_info)
        Marshal.FreeCoTaskMem(buff_s)
    End Function

    Public Shared Function recv_req(ByRef smsg As DSHMSG, trid As Integer) As Integer
        Dim decode_err As Integer
        Dim ack_code As Integer
        Dim erinfo As TPRJ_ERR_INFO
        Dim prj_info As TPRJ_INFO
        Dim ret_err As Integer = 0
        Dim repmsg As DSHMSG

        prj_info = New TPRJ_INFO
        ' prj_info is used after this point whether or not the decode worked. Its prjobid is
        ' echoed into the reply either way.
        decode_err = DSH_DecodeS16F11(smsg.buffer, smsg.length, prj_info)
        If decode_err = 0 Then
            disp_S16F11("S16F11 rcvd", prj_info)
            ack_code = ACK
        Else
            Call formMain.OutLog("----- S16F11 rcvd")
            Call formMain.OutLog("      DSH_DecodeS16F11() error")
            ack_code = NAK
        End If

        erinfo = New TPRJ_ERR_INFO
        repmsg = New DSHMSG
        Dim buff_s As IntPtr = Marshal.AllocCoTaskMem(BUFF_SIZE)
        set_dshmsg(repmsg, 16, 12, 0, buff_s, BUFF_SIZE)

        ' The last argument, 2, matches the two DshPutTPRJ_ERR_INFO calls.
        DshInitTPRJ_ERR_INFO(erinfo, 1, ack_code, 2)
        DshPutTPRJ_ERR_INFO(erinfo, ERR1_CODE, ERR1_TEXT)
        DshPutTPRJ_ERR_INFO(erinfo, ERR2_CODE, ERR2_TEXT)
        ' The decoded job id is added to the reply's prj_list, which disp_TPRJ_ERR_INFO prints as
        ' prjobid.
        DshPutTPRJ_ERR_PRJID(erinfo, prj_info.prjobid)

        DSH_EncodeS16F12(buff_s, BUFF_SIZE, erinfo, ret_err)
        repmsg.length = ret_err
        recv_req = D_SendResponse(repmsg, trid)
        disp_TPRJ_ERR_INFO("S16F12 sent", erinfo)
        ' prj_info is freed only after its prjobid has been placed in erinfo, the reply has been
        ' sent and the reply has been logged.
        DshFreeTPRJ_INFO(prj_info)
        Marshal.FreeCoTaskMem(buff_s)
        DshFreeTPRJ_ERR_INFO(erinfo)
    End Function

    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, trid As Integer) As Integer
        Dim decode_err As Integer
        Dim erinfo As New TPRJ_ERR_INFO

        decode_err = DSH_DecodeS16F12(smsg.buffer, smsg.length, erinfo)
        If decode_err = 0 Then
            disp_TPRJ_ERR_INFO("S16F12 rcvd", erinfo)
        Else
            Call formMain.OutLog("----- S16F12 rcvd")
            Call formMain.OutLog("      DSH_DecodeS16F11()")
        End If
        ' erinfo is released after both a successful and a failed decode.
        DshFreeTPRJ_ERR_INFO(erinfo)
        Return decode_err
    End Function

    ''' <summary>
    ''' Walks the unmanaged job tree. car_list holds car_count pointers to TCAR_INFO, and each
    ''' carrier's slot_list holds slot_count pointers to TSLOT_INFO. rcp_info is an optional
    ''' pointer, skipped when it is zero, and its para_list holds para_count pointers to TRCP_PARA.
    ''' pause_ceid_list holds plain Integers, not pointers. Every count is checked before its ReDim,
    ''' because a count of 0 would otherwise size an array with index -1.
    ''' </summary>
    Private Shared Sub disp_S16F11(ByVal title As String, ByRef info As TPRJ_INFO)
        ' dsh_edit_vdval formats each parameter value into this buffer according to par_fmt. The
        ' buffer is reused for every parameter and freed at the end.
        Dim buff_s As IntPtr = Marshal.AllocCoTaskMem(2116)
        Dim i, j, k As Integer
        Dim ary1() As IntPtr
        Dim class1 As TCAR_INFO
        Dim ary2() As IntPtr
        Dim class2 As TSLOT_INFO
        Dim rcpinfo As TRCP_INFO
        Dim ary3() As IntPtr
        Dim rcppara As TRCP_PARA
        Dim ary4() As Integer

        Call formMain.OutLog(Convert.ToString("----- ") & title)
        Call formMain.OutLog("     prjobid      = " & Marshal.PtrToStringAnsi(info.prjobid))
        Call formMain.OutLog("     mf           = " & info.mf.ToString)
        Call formMain.OutLog("     car_count    = " & info.car_count.ToString)
        If info.car_count > 0 Then
            ReDim ary1(info.car_count - 1)
            Marshal.Copy(info.car_list, ary1, 0, info.car_count)
            For i = 0 To info.car_count - 1
                class1 = Marshal.PtrToStructure(ary1(i), GetType(TCAR_INFO))
                Call formMain.OutLog("        " & (i + 1).ToString & ". carid      = " & Marshal.PtrToStringAnsi(class1.carid))
                Call formMain.OutLog("           slot_count = " & class1.slot_count.ToString)
                If class1.slot_count > 0 Then
                    ReDim ary2(class1.slot_count - 1)
                    ' For the carrier that send_req builds, slot_count is 25, so ary2 spans
                    ' indices 0 to 24 and the slot ids 1 to 25 are logged.
                    Marshal.Copy(class1.slot_list, ary2, 0, class1.slot_count)
                    For j = 0 To class1.slot_count - 1
                        class2 = Marshal.PtrToStructure(ary2(j), GetType(TSLOT_INFO))
                        Call formMain.OutLog("             " & (j + 1).ToString & ". slot_id = " & class2.slotid.ToString)
                    Next j
                End If
            Next i
        End If
        Call formMain.OutLog("      prrecipemethod = " & info.prrecipemethod.ToString)
        If info.rcp_info <> IntPtr.Zero Then
            rcpinfo = New TRCP_INFO
            rcpinfo = Marshal.PtrToStructure(info.rcp_info, GetType(TRCP_INFO))
            Call formMain.OutLog("      rcpspec        = " & Marshal.PtrToStringAnsi(rcpinfo.rcpspec))
            Call formMain.OutLog("      rcp para count = " & rcpinfo.para_count.ToString)
            If rcpinfo.para_count > 0 Then
                ReDim ary3(rcpinfo.para_count - 1)
                Marshal.Copy(rcpinfo.para_list, ary3, 0, rcpinfo.para_count)
                For k = 0 To rcpinfo.para_count - 1
                    rcppara = Marshal.PtrToStructure(ary3(k), GetType(TRCP_PARA))
                    Call formMain.OutLog("        " & (k + 1).ToString & ". rcpparnm  = " & Marshal.PtrToStringAnsi(rcppara.rcpparnm))
                    Call dsh_edit_vdval(buff_s, rcppara.par_fmt, rcppara.rcpparval, 0)
                    Call formMain.OutLog("           cpval     = " & Marshal.PtrToStringAnsi(buff_s))
                Next k
            End If
        End If
        Call formMain.OutLog("      prprocessstart   = " & info.prprocessstart.ToString)
        Call formMain.OutLog("      pauseevent count = " & info.ceid_count)
        If info.ceid_count > 0 Then
            ReDim ary4(info.ceid_count - 1)
            ' Marshal.Copy into an Integer array reads the event ids directly. For the job
            ' send_req builds, that is one entry, 100.
            Marshal.Copy(info.pause_ceid_list, ary4, 0, info.ceid_count)
            For k = 0 To info.ceid_count - 1
                Call formMain.OutLog("        " & (k + 1).ToString & ". ceid   = " & ary4(k).ToString)
            Next k
        End If
        Marshal.FreeCoTaskMem(buff_s)
    End Sub


    ''' <summary>
    ''' prj_list is read as prj_count pointers to ANSI strings, each printed as a prjobid. err_list
    ''' is read as err_count pointers to TERR_INFO, each printed with its code and text.
    ''' </summary>
    Private Shared Sub disp_TPRJ_ERR_INFO(ByVal title As String, ByRef erinfo As TPRJ_ERR_INFO)
        Dim i, j As Integer
        Dim ary() As IntPtr
        Dim ary2() As IntPtr
        Dim erclass As TERR_INFO

        Call formMain.OutLog(Convert.ToString("----- ") & title)
        If erinfo.prj_count > 0 Then
            ReDim ary(erinfo.prj_count - 1)
            Marshal.Copy(erinfo.prj_list, ary, 0, erinfo.prj_count)
            For i = 0 To erinfo.prj_count - 1
                Call formMain.OutLog("    prjobid   = " & Marshal.PtrToStringAnsi(ary(i)))
            Next i
        End If
        Call formMain.OutLog("    acka      = " & erinfo.acka.ToString)
        Call formMain.OutLog("    err_count = " & erinfo.err_count.ToString)
        If erinfo.err_count > 0 Then
            ReDim ary2(erinfo.err_count - 1)
            Marshal.Copy(erinfo.err_list, ary2, 0, erinfo.err_count)
            erclass = New TERR_INFO
            For j = 0 To erinfo.err_count - 1
                erclass = Marshal.PtrToStructure(ary2(j), GetType(TERR_INFO))
                Call formMain.OutLog("      " & (j + 1).ToString & ". errcode  = " & erclass.errcode.ToString)
                Call formMain.OutLog("         errtext  = " & Marshal.PtrToStringAnsi(erclass.errtext))
            Next j
        End If
    End Sub

    Private Shared Sub setup_prj_info(ByRef info As TPRJ_INFO)
        Dim rcpinfo As New TRCP_INFO
        Dim carinfo As New TCAR_INFO
        Dim slotinfo As New TSLOT_INFO
        Dim i As Integer

        ' The recipe, carrier and pause event are added to info afterwards, through the DshPutPrj
        ' calls below.
        DshInitTPRJ_INFO(info, PRJID, MF, 1, PRRECIPEMETHOD, PRPROCSSSTART, 1)

        '---------- Process Info setting --------------------------------------
        DshInitTRCP_INFO(rcpinfo, RCPSPEC, RCPBODY, 2)
        ' Each value is passed with the ASCII item code HSMS.ICODE_A and a length that DshStrLen
        ' computes from the same string.
        DshPutTRCP_PARA(rcpinfo, PARA_ATTR_1, HSMS.ICODE_A, DshStrLen(PARA_DATA_1), PARA_DATA_1)
        DshPutTRCP_PARA(rcpinfo, PARA_ATTR_2, HSMS.ICODE_A, DshStrLen(PARA_DATA_2), PARA_DATA_2)
        DshPutPrjRcpInfo(info, rcpinfo)
        ' rcpinfo is freed right after it is attached to info, so info is the only holder left
        ' when encoding runs.
        DshFreeTRCP_INFO(rcpinfo)
        '---------- Process Info End setting ----------------------------------
        DshInitTCAR_INFO(carinfo, CARID, "", 0, 0, 0, "", 25)

        For i = 0 To 24
            ' Slot ids run from 1 to 25 (i + 1). Each slot record is initialized, added and freed
            ' before the next pass reuses slotinfo.
            DshInitTCAR_SLOT_INFO(slotinfo, i + 1, "", "", "")
            DshPutTCAR_SLOT_INFO(carinfo, slotinfo)
            DshFreeTSLOT_INFO(slotinfo)
        Next i
        DshPutPrjCarInfo(info, carinfo)
        DshFreeTCAR_INFO(carinfo)

        DshPutPrjPauseCeid(info, CInt(PRPAUSEEVENT))
    End Sub
End Class
