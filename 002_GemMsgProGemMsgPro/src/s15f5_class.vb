' Runs an exchange built on a TRCP_RENAME_INFO. send_req fills it from RMNSSPEC and RMNEWNS,
' encodes it and sends it as a request. recv_req decodes a request through DSH_DecodeS15F5Ext into
' two 128-byte unmanaged string buffers, logs them and replies with function 6 in every case,
' carrying the ack and two fixed error entries. recv_rsp decodes and logs a function-6 reply.
Imports System.Runtime.InteropServices

Class s15f5_class
    Const BUFF_SIZE = 4096
    Shared trid_send As Int32 = 0

    '  Unit Name
    Shared RMNSSPEC As String = "RCP100"
    ''' <summary>
    ''' The second string of the request, logged under the label rmnsrmnewns.
    ''' </summary>
    Shared RMNEWNS As String = "RCP100A"

    ' Acknowlegde
    Shared RMACK As Int32 = 0
    ''' <summary>
    ''' recv_req places RMACK (0) in the reply after a good decode and RMNAK (1) after a failed one.
    ''' </summary>
    Shared RMNAK As Int32 = 1

    ' Error code and version (RCPDATA_ERR value) (If wrong)
    Shared ERR1_CODE As Int32 = 3
    Shared ERR1_TEXT As String = "ERROR-100"

    Shared ERR2_CODE As Int32 = 3
    Shared ERR2_TEXT As String = "ERROR-200"

    ''' <summary>
    ''' Returns 0 only when encoding and sending both succeed; otherwise it returns the first
    ''' failing code.
    ''' </summary>
    Shared Function send_req() As Int32
        Dim buff As IntPtr
        Dim info As TRCP_RENAME_INFO
        Dim len As Int32 = 0
        Dim ret As Int32
        Dim smsg As New DSHMSG

        ' Allocate Buffer
        buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        set_dshmsg(smsg, 15, 5, 1, buff, BUFF_SIZE)

        info = New TRCP_RENAME_INFO
        'Initialize 
        DshInitTRCP_RENAME_INFO(info, RMNSSPEC, RMNEWNS)

        '   Encode
        ret = DSH_EncodeS15F5(buff, BUFF_SIZE, info, len)

        ' smsg.length is set from len only after a successful encode, so a failed encode sends
        ' nothing.
        If ret = 0 Then

            smsg.length = len

            '   Send
            ret = D_SendRequest(dvno, smsg, trid_send)
            If ret = 0 Then
                disp_S15F5("S15F5 sent", RMNSSPEC, RMNEWNS)
            Else
                OutLog("      S15F5 send request error")
            End If
        Else
            OutLog("    S15F5 Send - Encode Error")
        End If

        ' buff is released on every path, after D_SendRequest has returned.
        Marshal.FreeCoTaskMem(buff)

        Return (ret)

    End Function

    ''' <summary>
    ''' The decoder writes into two caller-allocated 128-byte buffers rather than into a structure,
    ''' so there is no decoded structure to free. Both buffers are released at the end on every
    ''' path. Returns the D_SendResponse result.
    ''' </summary>
    Shared Function recv_req(ByRef smsg As DSHMSG, trid As Int32) As Int32
        Dim ack As Int32
        Dim buff As IntPtr
        Dim ret As Int32
        Dim erinfo As TRCP_ERR_INFO
        Dim rsmsg As DSHMSG
        Dim rbuff As IntPtr
        Dim specBuf As IntPtr
        Dim rmnsrmnewns As IntPtr
        Dim rlen As Int32 = 0

        specBuf = Marshal.AllocCoTaskMem(128)
        rmnsrmnewns = Marshal.AllocCoTaskMem(128)
        ' Decode Send 15,5
        ret = DSH_DecodeS15F5Ext(smsg.buffer, smsg.length, specBuf, rmnsrmnewns)
        ' Both buffers are read as ANSI text only when the decode returns 0.
        If ret = 0 Then
            ' Display Received data
            disp_S15F5("S15F5 rcvd", Marshal.PtrToStringAnsi(specBuf), Marshal.PtrToStringAnsi(rmnsrmnewns))
            ack = RMACK
        Else
            OutLog("----- S15F5 rcvd")
            OutLog("      DSH_DecodeS15F5() error")
            ack = RMNAK
        End If

        '-   Reply Send
        erinfo = New TRCP_ERR_INFO

        rsmsg = New DSHMSG

        ' Allocate Buffer
        rbuff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' The reply goes into its own rbuff; the request's memory is not reused.
        set_dshmsg(rsmsg, 15, 6, 0, rbuff, BUFF_SIZE)

        '- TRCP_ERR_INFO Structure의 Initialize
        DshInitTRCP_ERR_INFO(erinfo, ack, 2)

        ' Add Err Info
        DshPutTRCP_ERR_INFO(erinfo, ERR1_CODE, ERR1_TEXT)
        DshPutTRCP_ERR_INFO(erinfo, ERR2_CODE, ERR2_TEXT)

        '- 첫번째 변수는 PCHAR, 두번째 변수는 BUFFER SIZE
        '- 세번째 변수는 PBUF_DATA, 네번째 변수는 변환된 BUFFER SIZE의 포인트
        DSH_EncodeS15F6(rbuff, BUFF_SIZE, erinfo, rlen)

        ' rlen starts at 0 and receives the encoded byte count from DSH_EncodeS15F6.
        rsmsg.length = rlen
        ' Response Send
        ret = D_SendResponse(rsmsg, trid)
        ' Logged after the send, while erinfo's unmanaged error list is still allocated.
        disp_TRCP_ERR("S15F6 sent", erinfo)

        ' Free the allocated memory
        Marshal.FreeCoTaskMem(rbuff)
        DshFreeTRCP_ERR_INFO(erinfo)
        ' The decode buffers are released last, after every use of their text has finished.
        Marshal.FreeCoTaskMem(specBuf)
        Marshal.FreeCoTaskMem(rmnsrmnewns)

        Return (ret)

    End Function

    ''' <summary>
    ''' Returns the decode result; ertp is logged only when decoding returns 0.
    ''' </summary>
    Shared Function recv_rsp(ByRef smsg As DSHMSG, trid As Int32) As Int32
        Dim ret As Int32
        Dim ertp As New TRCP_ERR_INFO

        ' HSMS Response ( 15, 6) Receive

        ' Decode
        ret = DSH_DecodeS15F6(smsg.buffer, smsg.length, ertp)
        If ret = 0 Then
            ' HSMS Response ( 15, 6) Receive
            disp_TRCP_ERR("S15F6 rcvd", ertp)
        Else
            OutLog("----- S15F6 rcvd")
            OutLog("      DSH_DecodeS15F6()")
        End If

        Return (ret)

    End Function

    ''' <summary>
    ''' Logs the two strings it is given; namelabel is allocated and freed without being read.
    ''' </summary>
    Private Shared Sub disp_S15F5(title As String, spec As String, rmnsrmnewns As String)
        Dim namelabel As IntPtr

        namelabel = Marshal.AllocCoTaskMem(256)
        OutLog("----- " & Convert.ToString(title))
        OutLog("    rmnsspec     = " & Convert.ToString(spec))
        OutLog("    rmnsrmnewns  = " & Convert.ToString(rmnsrmnewns))
        Marshal.FreeCoTaskMem(namelabel)
    End Sub

    ''' <summary>
    ''' err_list is read as err_count pointers to TERR_INFO. With err_count 0, only the ack and the
    ''' count are logged.
    ''' </summary>
    Private Shared Sub disp_TRCP_ERR(title As String, ByRef erinfo As TRCP_ERR_INFO)
        Dim i As Int32
        Dim PTERR_array() As IntPtr
        Dim ERR_List As TERR_INFO

        OutLog("----- " & Convert.ToString(title))
        OutLog("    rmack     = " & erinfo.rmack.ToString)
        OutLog("    err_count = " & erinfo.err_count.ToString)
        If erinfo.err_count > 0 Then
            ' Get TERR_INfo[] Array
            ReDim PTERR_array(0 To erinfo.err_count - 1)
            Marshal.Copy(erinfo.err_list, PTERR_array, 0, erinfo.err_count)

            ERR_List = New TERR_INFO
            For i = 0 To erinfo.err_count - 1
                ERR_List = CType(Marshal.PtrToStructure(PTERR_array(i), GetType(TERR_INFO)), TERR_INFO)
                OutLog("      " & (i + 1).ToString & ". errcode  = " & ERR_List.errcode.ToString)
                OutLog("         errtext  = " & Marshal.PtrToStringAnsi(ERR_List.errtext))
            Next

        End If
    End Sub
End Class
