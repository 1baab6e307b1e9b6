''' <summary>
''' Sends, answers and logs a stream 3, function 23 request and its function 24 reply over HSMS,
''' using only shared members. send_req builds a TPORTG_INFO from the shared constants, encodes it
''' into a 4096-byte unmanaged buffer and passes it to HSMS.D_SendRequest. recv_req decodes an
''' incoming request and always replies on the same transaction id. recv_rsp decodes such a reply.
''' Each method allocates and frees its own native memory, and the two disp helpers only read
''' decoded structures and write them to formMain's log.
''' </summary>
Class s3f23_class

    Const BUFF_SIZE As Integer = 4096

    ''' <summary>
    ''' Shared by every send_req call and handed to D_SendRequest as its transaction-id argument; no
    ''' statement in this class assigns it directly.
    ''' </summary>
    Private Shared trid_send As Integer = 0

    Private Shared ACTION As String = "ReserveAtPort"
    Private Shared PGROUP As String = "Group-1"
    Private Shared PARA_COUNT As Integer = 1
    Private Shared PARA_NAME As String = "PARA1"
    Private Shared PARA_VAL As String = "PVAL100"

    ''' <summary>
    ''' recv_req picks CAACK (0) when the request decodes and CANAK (1) when it does not; ERR_CODE
    ''' and ERR_TEXT fill the single error entry sent with either status.
    ''' </summary>
    Private Shared CAACK As Integer = 0
    Private Shared CANAK As Integer = 1
    Private Shared ERR_CODE As Integer = 3
    Private Shared ERR_TEXT As String = "ERROR-100"


    ''' <summary>
    ''' Returns the encoder's code if encoding fails, otherwise the code from D_SendRequest, so 0
    ''' means the message was both encoded and sent.
    ''' </summary>
    Public Shared Function send_req() As Integer

        Dim rtn       As Integer
        Dim bp        As IntPtr
        Dim bpsize    As Integer
        Dim info      As TPORTG_INFO
        Dim smsg      As New DSHMSG

        bpsize = 0
        info = New TPORTG_INFO
        bp = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)

        ' The fourth argument is 1 for this request, while the reply built in recv_req passes 0.
        comm_lib.set_dshmsg(smsg, 3, 23, 1, bp, BUFF_SIZE)

        ' Init declares PARA_COUNT (1) parameters and exactly one put follows; the value's length
        ' comes from DshGetStrByteSize, with item format ICODE_A.
        [LIB].DshInitTPORTG_INFO(info, ACTION, PGROUP, PARA_COUNT)
        [LIB].DshPutTPORTG_INFO(info, PARA_NAME, HSMS.ICODE_A, [LIB].DshGetStrByteSize(PARA_VAL), PARA_VAL)

        rtn = API.DSH_EncodeS3F23(bp, BUFF_SIZE, info, bpsize)

        If rtn = 0 Then
            smsg.length = bpsize
            rtn = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)
            If rtn = 0 Then
                disp_S3F23("S3F23 sent", info)
            Else
                formMain.OutLog("      S3F23 send request error")
            End If
        Else
            formMain.OutLog("    S3F23 Send - Encode Error")
        End If

        ' The buffer is released only after sending because the encoded bytes live in it, and info
        ' only after disp_S3F23 has read its native pointers.
        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(bp)
        [LIB].DshFreeTPORTG_INFO(info)

        send_req = rtn
    End Function

    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rtn       As Integer
        Dim rsp_caack As Integer
        Dim bp        As IntPtr
        Dim rtn_dec   As Integer
        Dim info      As TCACT_ERR_INFO
        Dim req_info  As TPORTG_INFO
        Dim bpsize    As Integer

        bpsize = 0
        req_info = New TPORTG_INFO
        ' A decode failure does not stop the reply; it only switches the status to CANAK.
        rtn_dec = API.DSH_DecodeS3F23(smsg.buffer, smsg.length, req_info)
        If rtn_dec = 0 Then
            disp_S3F23("S3F23 rcvd", req_info)
            rsp_caack = CAACK
        Else
            formMain.OutLog("----- S3F23 rcvd")
            formMain.OutLog("      DSH_DecodeS3F23() error")
            rsp_caack = CANAK
        End If

        info = New TCACT_ERR_INFO
        Dim rsp_smsg As New DSHMSG

        bp = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)

        comm_lib.set_dshmsg(rsp_smsg, 3, 24, 0, bp, BUFF_SIZE)

        ' One error entry is declared and index 0 is filled, so every reply sent here has
        ' err_count 1.
        [LIB].DshInitTCACT_ERR_INFO(info, rsp_caack, 1)
        [LIB].DshPutTCACT_ERR_INFO(info, 0, ERR_CODE, ERR_TEXT)
        API.DSH_EncodeS3F24(bp, BUFF_SIZE, info, bpsize)

        rsp_smsg.length = bpsize

        ' The reply goes out on the trid passed in, and this send's result becomes the return
        ' value.
        rtn = HSMS.D_SendResponse(rsp_smsg, trid)
        disp_TPORTG_ERR("S3F24 sent", info)

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(bp)
        [LIB].DshFreeTCACT_ERR_INFO(info)
        ' req_info is freed last, on both the success and the failure path.
        [LIB].DshFreeTPORTG_INFO(req_info)

        recv_req = rtn
    End Function

    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rtn    As Integer
        Dim info   As TCACT_ERR_INFO

        info = New TCACT_ERR_INFO
        rtn = API.DSH_DecodeS3F24(smsg.buffer, smsg.length, info)
        If rtn = 0 Then
            disp_TPORTG_ERR("S3F24 rcvd", info)
        Else
            formMain.OutLog("----- S3F24 rcvd")
            formMain.OutLog("      DSH_DecodeS3F23()")
        End If

        [LIB].DshFreeTCACT_ERR_INFO(info)

        recv_rsp = rtn
    End Function

    ''' <summary>
    ''' Copies pn_count native pointers from pn_list into a managed array and marshals each one to a
    ''' TPORTG_PARA. dsh_edit_vdval renders each value into a 256-byte scratch buffer that is reused
    ''' for every parameter. With pn_count 1, one name/value pair is logged; with 0, only the header
    ''' lines appear.
    ''' </summary>
    Private Shared Sub disp_S3F23(ByVal title As String, ByRef info As TPORTG_INFO)
        Dim bp As IntPtr
        Dim buffer() As IntPtr
        Dim idx As Integer
        Dim port_para As TPORTG_PARA

        port_para = New TPORTG_PARA

        bp = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(256)
        formMain.OutLog(Convert.ToString("----- ") + title)

        formMain.OutLog("    action     = " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(info.portgrpaction))
        formMain.OutLog("    group      = " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(info.portgrpname))
        formMain.OutLog("    para count = " + info.pn_count.ToString())

        If info.pn_count > 0 Then
            ReDim buffer(info.pn_count - 1)
            System.Runtime.InteropServices.Marshal.Copy(info.pn_list, buffer, 0, info.pn_count)

            For idx = 0 To info.pn_count - 1
                port_para = System.Runtime.InteropServices.Marshal.PtrToStructure(buffer(idx), GetType(TPORTG_PARA))
                formMain.OutLog("      " + (idx + 1).ToString() + ". paraname = " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(port_para.paramname))
                [LIB].dsh_edit_vdval(bp, port_para.pval_fmt, port_para.paramval, 0)
                formMain.OutLog("         paraval  = " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(bp))
            Next
        End If

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(bp)

    End Sub

    ''' <summary>
    ''' err_count pointers from err_list are marshaled to TERR_INFO, and each code and text is
    ''' logged with a 1-based index.
    ''' </summary>
    Private Shared Sub disp_TPORTG_ERR(ByVal title As String, ByRef erinfo As TCACT_ERR_INFO)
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
