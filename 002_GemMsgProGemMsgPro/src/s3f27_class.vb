''' <summary>
''' Sends, answers and logs a stream 3, function 27 request, which carries an access mode and a list
''' of integer port ids, together with its function 28 reply, whose error entries name a port.
''' send_req encodes MODE and two ports and sends them. recv_req decodes the request, builds the
''' reply from it, and answers on the same trid. recv_rsp decodes the reply. The helpers log decoded
''' structures through formMain.OutLog.
''' </summary>
Class s3f27_class

    Const BUFF_SIZE As Integer = 4096

    ''' <summary>
    ''' Shared across send_req calls and given to D_SendRequest as its transaction-id argument.
    ''' </summary>
    Private Shared trid_send As Integer = 0

    Private Shared MODE As Integer = 1
    Private Shared PTID_1 As Integer = 1
    Private Shared PTID_2 As Integer = 2
    ''' <summary>
    ''' PORT_COUNT is 2, matching the two DshPutTACCESS_INFO calls that add PTID_1 and PTID_2.
    ''' </summary>
    Private Shared PORT_COUNT As Integer = 2

    Private Shared CAACK As Integer = 0
    Private Shared CANAK As Integer = 1
    Private Shared ERR_CODE As Integer = 3
    Private Shared ERR_TEXT As String = "ERROR-100"

    ''' <summary>
    ''' Returns 0 only when both encoding and sending succeed; otherwise it returns the first
    ''' non-zero code.
    ''' </summary>
    Public Shared Function send_req() As Integer
        Dim rtn       As Integer
        Dim bp        As IntPtr
        Dim bpsize    As Integer
        Dim info As TACCESS_INFO
        Dim smsg      As New DSHMSG

        bpsize = 0
        info = New TACCESS_INFO
        bp = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)

        comm_lib.set_dshmsg(smsg, 3, 27, 1, bp, BUFF_SIZE)

        [LIB].DshInitTACCESS_INFO(info, MODE, PORT_COUNT)
        [LIB].DshPutTACCESS_INFO(info, PTID_1)
        [LIB].DshPutTACCESS_INFO(info, PTID_2)

        rtn = API.DSH_EncodeS3F27(bp, BUFF_SIZE, info, bpsize)

        ' The length is assigned from bpsize only after a successful encode, so the send never
        ' sees an unset length.
        If rtn = 0 Then
            smsg.length = bpsize
            rtn = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)
            If rtn = 0 Then
                disp_S3F27("S3F27 sent", info)
            Else
                formMain.OutLog("      S3F27 send request error")
            End If
        Else
            formMain.OutLog("    S3F27 Send - Encode Error")
        End If

        ' bp is freed after the send because the encoded message lives in it.
        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(bp)
        [LIB].DshFreeTACCESS_INFO(info)

        send_req = rtn

    End Function

    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rtn       As Integer
        Dim rsp_caack As Integer
        Dim bp        As IntPtr
        Dim rtn_dec   As Integer
        Dim info      As TACCESS_ERR_INFO
        Dim req_info  As TACCESS_INFO
        Dim bpsize    As Integer

        bpsize = 0
        req_info = New TACCESS_INFO
        rtn_dec = API.DSH_DecodeS3F27(smsg.buffer, smsg.length, req_info)

        ' Decode status only selects CAACK or CANAK; a reply is sent either way.
        If rtn_dec = 0 Then
            disp_S3F27("S3F27 rcvd", req_info)
            rsp_caack = CAACK
        Else
            formMain.OutLog("----- S3F27 rcvd")
            formMain.OutLog("      DSH_DecodeS3F27() error")
            rsp_caack = CANAK
        End If

        info = New TACCESS_ERR_INFO
        Dim rsp_smsg As New DSHMSG

        bp = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(rsp_smsg, 3, 28, 0, bp, BUFF_SIZE)

        ' The reply's init call also takes the decoded request, then one error entry tied to port
        ' PTID_1 is added with ERR_CODE and ERR_TEXT.
        [LIB].DshInitTACCESS_ERR_INFO(info, req_info, rsp_caack, 1)
        [LIB].DshPutTACCESS_ERR_INFO_Ext(info, PTID_1, ERR_CODE, ERR_TEXT)
        API.DSH_EncodeS3F28(bp, BUFF_SIZE, info, bpsize)

        rsp_smsg.length = bpsize

        ' The response goes back on the caller's trid; this send's code is the return value.
        rtn = HSMS.D_SendResponse(rsp_smsg, trid)
        disp_TACCESS_ERR("S3F28 sent", info)

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(bp)
        [LIB].DshFreeTACCESS_ERR_INFO(info)
        ' The request structure is freed only when decoding succeeded.
        If rtn_dec = 0 Then
            [LIB].DshFreeTACCESS_INFO(req_info)
        End If

        recv_req = rtn

    End Function

    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rtn   As Integer
        Dim info   As TACCESS_ERR_INFO

        info = New TACCESS_ERR_INFO
        rtn = API.DSH_DecodeS3F28(smsg.buffer, smsg.length, info)
        If rtn = 0 Then
            disp_TACCESS_ERR("S3F28 rcvd", info)
        Else
            formMain.OutLog("----- S3F28 rcvd")
            formMain.OutLog("      DSH_DecodeS3F27()")
        End If

        recv_rsp = rtn

    End Function


    ''' <summary>
    ''' Port ids are plain integers, so port_list is copied straight into an Integer array rather
    ''' than marshaled as structures. With port_count 2, the ports are logged as entries 1 and 2.
    ''' </summary>
    Private Shared Sub disp_S3F27(ByVal title As String, ByRef info As TACCESS_INFO)

        Dim bp As IntPtr
        Dim buffer() As Integer
        Dim idx As Integer

        bp = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(256 + 20)
        formMain.OutLog(Convert.ToString("----- ") + title)
        formMain.OutLog("    access moce = " + info.accessmode.ToString())
        formMain.OutLog("    port count  = " + info.port_count.ToString())

        If info.port_count > 0 Then
            ReDim buffer(info.port_count - 1)
            System.Runtime.InteropServices.Marshal.Copy(info.port_list, buffer, 0, info.port_count)
            For idx = 0 To info.port_count - 1
                formMain.OutLog("      " + (idx + 1).ToString() + ". port = " + buffer(idx).ToString)
            Next
        End If

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(bp)

    End Sub

    ''' <summary>
    ''' Each err_list pointer is marshaled to a TACCESS_ERR_PORT, and its port, code and text are
    ''' logged under a 1-based index.
    ''' </summary>
    Private Shared Sub disp_TACCESS_ERR(ByVal title As String, ByRef erinfo As TACCESS_ERR_INFO)
        Dim buffer() As IntPtr
        Dim idx As Integer
        Dim per_info As TACCESS_ERR_PORT

        formMain.OutLog(Convert.ToString("----- ") + title)
        formMain.OutLog("    caack     = " + erinfo.caack.ToString())
        formMain.OutLog("    err_count = " + erinfo.err_count.ToString())

        If erinfo.err_count > 0 Then
            ReDim buffer(erinfo.err_count - 1)
            System.Runtime.InteropServices.Marshal.Copy(erinfo.err_list, buffer, 0, erinfo.err_count)

            per_info = New TACCESS_ERR_PORT
            For idx = 0 To erinfo.err_count - 1
                per_info = System.Runtime.InteropServices.Marshal.PtrToStructure(buffer(idx), GetType(TACCESS_ERR_PORT))
                formMain.OutLog("      " + (idx + 1).ToString() + ". port     = " + per_info.port.ToString())
                formMain.OutLog("         errcode  = " + per_info.errcode.ToString())
                formMain.OutLog("         errtext  = " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(per_info.errtext))
            Next
        End If
    End Sub
    
End Class
