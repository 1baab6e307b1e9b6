''' <summary>
''' Sends, answers and logs a stream 3, function 25 request, which carries an action, a port number
''' and a parameter list, together with its function 26 reply. send_req encodes a TPORT_INFO built
''' from the shared constants and sends it with D_SendRequest. recv_req decodes an incoming request,
''' releases it, then always sends a reply on the caller's trid. recv_rsp decodes that reply. Every
''' unmanaged buffer and native structure is freed inside the method that created it, and the disp
''' helpers only write to formMain's log.
''' </summary>
Class s3f25_class

    Const BUFF_SIZE As Integer = 4096

    ''' <summary>
    ''' Passed to D_SendRequest as the transaction-id argument and shared by all send_req calls;
    ''' nothing here assigns it except through that call.
    ''' </summary>
    Private Shared trid_send As Integer = 0

    Private Shared ACTION As String    = "ReserveAtPort"
    Private Shared PORT_NO As Integer    = 1
    Private Shared PARA_COUNT As Integer = 1
    Private Shared PARA_NAME As String = "PARA1"
    Private Shared PARA_VAL As String = "PVAL100"

    ''' <summary>
    ''' CAACK (0) or CANAK (1) becomes the reply status; the one error entry carries ERR_CODE and
    ''' ERR_TEXT in both cases.
    ''' </summary>
    Private Shared CAACK As Integer = 0
    Private Shared CANAK As Integer = 1
    Private Shared ERR_CODE As Integer = 3
    Private Shared ERR_TEXT As String = "ERROR-100"

    ''' <summary>
    ''' Returns the encode code on an encode failure, otherwise the send code, so only 0 from both
    ''' steps yields 0.
    ''' </summary>
    Public Shared Function send_req() As Integer

        Dim rtn       As Integer
        Dim bp        As IntPtr
        Dim bpsize    As Integer
        Dim info      As TPORT_INFO
        Dim smsg      As New DSHMSG

        bpsize = 0
        info = New TPORT_INFO
        bp = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)

        comm_lib.set_dshmsg(smsg, 3, 25, 1, bp, BUFF_SIZE)

        ' PORT_NO goes into the init call with a count of PARA_COUNT (1), which matches the single
        ' DshPutTPORT_INFO that adds PARA1 as an ICODE_A value.
        [LIB].DshInitTPORT_INFO(info, ACTION, PORT_NO, PARA_COUNT)
        [LIB].DshPutTPORT_INFO(info, PARA_NAME, HSMS.ICODE_A, [LIB].DshGetStrByteSize(PARA_VAL), PARA_VAL)

        rtn = API.DSH_EncodeS3F25(bp, BUFF_SIZE, info, bpsize)

        If rtn = 0 Then
            ' The length is set to the encoded byte count before sending; an encode failure skips
            ' the send entirely.
            smsg.length = bpsize
            rtn = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)
            If rtn = 0 Then
                disp_S3F25("S3F25 sent", info)
            Else
                formMain.OutLog("      S3F25 send request error")
            End If
        Else
            formMain.OutLog("    S3F25 Send - Encode Error")
        End If

        ' bp holds the encoded bytes, so it is freed only after D_SendRequest; info is freed after
        ' the log has read it.
        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(bp)
        [LIB].DshFreeTPORT_INFO(info)

        send_req = rtn
    End Function

    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim rtn       As Integer
        Dim rsp_caack As Integer
        Dim bp        As IntPtr
        Dim rtn_dec   As Integer
        Dim info      As TCACT_ERR_INFO
        Dim req_info  As TPORT_INFO
        Dim bpsize    As Integer

        bpsize = 0
        req_info = New TPORT_INFO
        ' Decoding fills req_info with native allocations that disp_S3F25 reads.
        rtn_dec = API.DSH_DecodeS3F25(smsg.buffer, smsg.length, req_info)
        If rtn_dec = 0 Then
            disp_S3F25("S3F25 rcvd", req_info)
            rsp_caack = CAACK
        Else
            formMain.OutLog("----- S3F25 rcvd")
            formMain.OutLog("      DSH_DecodeS3F25() error")
            rsp_caack = CANAK
        End If
        ' Unlike the S3F23 handler, the request is released right after it is logged, before the
        ' reply is built, on both paths.
        [LIB].DshFreeTPORT_INFO(req_info)

        info = New TCACT_ERR_INFO
        Dim rsp_smsg As New DSHMSG

        bp = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(rsp_smsg, 3, 26, 0, bp, BUFF_SIZE)

        ' One error entry is declared and slot 0 is filled, so the reply always lists one error,
        ' even when the status is CAACK.
        [LIB].DshInitTCACT_ERR_INFO(info, rsp_caack, 1)
        [LIB].DshPutTCACT_ERR_INFO(info, 0, ERR_CODE, ERR_TEXT)
        API.DSH_EncodeS3F26(bp, BUFF_SIZE, info, bpsize)

        rsp_smsg.length = bpsize

        ' The reply uses the trid received with the request; its send result is what the method
        ' returns.
        rtn = HSMS.D_SendResponse(rsp_smsg, trid)
        disp_TPORT_ERR("S3F26 sent", info)

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(bp)
        [LIB].DshFreeTCACT_ERR_INFO(info)

        recv_req = rtn
    End Function

    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rtn As Integer
        Dim info As TCACT_ERR_INFO

        info = New TCACT_ERR_INFO
        ' The decode code is returned as is; the error entry list is logged only when decoding
        ' succeeds.
        rtn = API.DSH_DecodeS3F26(smsg.buffer, smsg.length, info)
        If rtn = 0 Then
            disp_TPORT_ERR("S3F26 rcvd", info)
        Else
            formMain.OutLog("----- S3F26 rcvd")
            formMain.OutLog("      DSH_DecodeS3F25()")
        End If
        [LIB].DshFreeTCACT_ERR_INFO(info)

        recv_rsp = rtn

    End Function


    ''' <summary>
    ''' Logs the action and port number, then marshals each of the pn_count pointers in pn_list to a
    ''' TPORT_PARA. dsh_edit_vdval formats each value into the same 256-byte scratch buffer. For the
    ''' one-parameter message sent here, that gives one name line and one value line.
    ''' </summary>
    Private Shared Sub disp_S3F25(ByVal title As String, ByRef info As TPORT_INFO)

        Dim bp As IntPtr
        Dim buffer() As IntPtr
        Dim idx As Integer
        Dim port_para As TPORT_PARA
        bp = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(256)
        port_para = New TPORT_PARA
        formMain.OutLog(Convert.ToString("----- ") + title)

        formMain.OutLog("    action     = " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(info.portaction))
        formMain.OutLog("    port no    = " + info.ptn.ToString())
        formMain.OutLog("    para count = " + info.pn_count.ToString())

        If info.pn_count > 0 Then
            ReDim buffer(info.pn_count - 1)
            System.Runtime.InteropServices.Marshal.Copy(info.pn_list, buffer, 0, info.pn_count)

            For idx = 0 To info.pn_count - 1
                port_para = System.Runtime.InteropServices.Marshal.PtrToStructure(buffer(idx), GetType(TPORT_PARA))
                formMain.OutLog("      " + (idx + 1).ToString() + ". paraname = " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(port_para.paramname))
                [LIB].dsh_edit_vdval(bp, port_para.pval_fmt, port_para.paramval, 0)
                formMain.OutLog("         paraval  = " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(bp))
            Next
        End If

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(bp)

    End Sub

    ''' <summary>
    ''' Marshals each err_list pointer to a TERR_INFO and logs its code and text; with err_count 0,
    ''' only caack and the count are shown.
    ''' </summary>
    Private Shared Sub disp_TPORT_ERR(ByVal title As String, ByRef erinfo As TCACT_ERR_INFO)
        Dim buffer() As IntPtr
        Dim idx As Integer
        Dim info As TERR_INFO

        formMain.OutLog(Convert.ToString("----- ") + title)
        formMain.OutLog("    caack     = " + erinfo.caack.ToString())
        formMain.OutLog("    err_count = " + erinfo.err_count.ToString())

        If erinfo.err_count > 0 Then
            ReDim buffer(erinfo.err_count - 1)
            System.Runtime.InteropServices.Marshal.Copy(erinfo.err_list, buffer, 0, erinfo.err_count)

            info = New TERR_INFO
            For idx = 0 To erinfo.err_count - 1
                info = System.Runtime.InteropServices.Marshal.PtrToStructure(buffer(idx), GetType(TERR_INFO))
                formMain.OutLog("      " + (idx + 1).ToString() + ". errcode  = " + info.errcode.ToString())
                formMain.OutLog("         errtext  = " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(info.errtext))
            Next
        End If
    End Sub

End Class
