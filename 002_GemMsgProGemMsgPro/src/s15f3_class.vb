' Handles an exchange that sends RMNSSPEC together with the command value RMNSCMD. send_req
' encodes both into a TRCP_ACT_INFO and sends it as a request. recv_req decodes such a request,
' logs it and replies with function 4 in every case; the ack is RMACK or RMNAK depending on the
' decode, and the two fixed error entries are always added. recv_rsp decodes and logs a function-4
' reply. Each sending method allocates a 4096-byte unmanaged buffer and frees it before returning.
Imports System.Runtime.InteropServices

Class s15f3_class
    Const BUFF_SIZE = 4096
    Shared trid_send As Int32 = 0

    '  Unit Name
    Shared RMNSSPEC As String = "RCP100"

    ''' <summary>
    ''' Sent as the command value exactly as it stands and echoed to the log from the constant.
    ''' </summary>
    Shared RMNSCMD As Int32 = 2

    ' Acknowlegde
    Shared RMACK As Int32 = 0
    ''' <summary>
    ''' RMACK (0) marks a successful decode and RMNAK (1) a failed one in the reply.
    ''' </summary>
    Shared RMNAK As Int32 = 1

    ' Error code and version (RCPDATA_ERR value) (If wrong)
    Shared ERR1_CODE As Int32 = 3
    Shared ERR1_TEXT As String = "ERROR-100"

    Shared ERR2_CODE As Int32 = 3
    Shared ERR2_TEXT As String = "ERROR-200"

    ''' <summary>
    ''' Returns 0 only when encoding and sending both succeed; otherwise it returns the encoder's
    ''' code or the D_SendRequest code.
    ''' </summary>
    Shared Function send_req() As Int32
        Dim buff As IntPtr
        Dim info As TRCP_ACT_INFO
        Dim len As Int32 = 0
        Dim ret As Int32
        Dim smsg As New DSHMSG

        info = New TRCP_ACT_INFO
        ' Allocate Buffer
        buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        set_dshmsg(smsg, 15, 3, 1, buff, BUFF_SIZE)

        'Initialize 
        DshInitTRCP_ACT_INFO(info, RMNSSPEC, RMNSCMD)

        '   Encode
        ret = DSH_EncodeS15F3(buff, BUFF_SIZE, info, len)

        ' Only a successful encode gives a valid len, so a failed encode skips the send.
        If ret = 0 Then

            smsg.length = len

            '   Send
            ret = D_SendRequest(dvno, smsg, trid_send)
            If ret = 0 Then
                disp_S15F3("S15F3 sent", RMNSSPEC, RMNSCMD)
            Else
                OutLog("      S15F3 send request error")
            End If
        Else
            OutLog("    S15F3 Send - Encode Error")
        End If

        ' Both releases run on every path, after disp_S15F3 has finished with the constants.
        DshFreeTRCP_ACT_INFO(info)
        Marshal.FreeCoTaskMem(buff)

        Return (ret)

    End Function

    ''' <summary>
    ''' Returns the D_SendResponse result, so the decode outcome shows up only as the ack inside the
    ''' reply.
    ''' </summary>
    Shared Function recv_req(ByRef smsg As DSHMSG, trid As Int32) As Int32
        Dim ack As Int32
        Dim buff As IntPtr
        Dim ret As Int32
        Dim info As TRCP_ACT_INFO
        Dim erinfo As TRCP_ERR_INFO
        Dim rsmsg As DSHMSG
        Dim rbuff As IntPtr
        Dim rlen As Int32 = 0

        info = New TRCP_ACT_INFO
        ' Decode Send 15,3
        ret = DSH_DecodeS15F3(smsg.buffer, smsg.length, info)

        If ret = 0 Then
            ' Display Received data
            disp_S15F3("S15F3 rcvd", Marshal.PtrToStringAnsi(info.rmnsspec), info.rmnscmd)
            ' Freed inside the success branch, right after its rmnsspec text has been read for the
            ' log.
            DshFreeTRCP_ACT_INFO(info)
            ack = RMACK
        Else
            OutLog("----- S15F3 rcvd")
            OutLog("      DSH_DecodeS15F3() error")
            ack = RMNAK
        End If

        '-   Reply Send
        erinfo = New TRCP_ERR_INFO

        rsmsg = New DSHMSG

        ' Allocate Buffer
        rbuff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' rsmsg points into rbuff, which stays allocated until after D_SendResponse.
        set_dshmsg(rsmsg, 15, 4, 0, rbuff, BUFF_SIZE)

        '- TRCP_ERR_INFO Structure의 Initialize
        DshInitTRCP_ERR_INFO(erinfo, ack, 2)

        ' Add Err Info
        DshPutTRCP_ERR_INFO(erinfo, ERR1_CODE, ERR1_TEXT)
        DshPutTRCP_ERR_INFO(erinfo, ERR2_CODE, ERR2_TEXT)

        '- 첫번째 변수는 PCHAR, 두번째 변수는 BUFFER SIZE
        '- 세번째 변수는 PBUF_DATA, 네번째 변수는 변환된 BUFFER SIZE의 포인트
        DSH_EncodeS15F4(rbuff, BUFF_SIZE, erinfo, rlen)

        ' rlen carries the byte count the encoder wrote; it starts at 0.
        rsmsg.length = rlen
        ' Response Send
        ret = D_SendResponse(rsmsg, trid)
        ' Logged before erinfo is freed, because the log reads erinfo's unmanaged error list.
        disp_TRCP_ERR("S15F4 sent", erinfo)

        ' Free the allocated memory
        Marshal.FreeCoTaskMem(rbuff)
        DshFreeTRCP_ERR_INFO(erinfo)

        Return (ret)

    End Function

    ''' <summary>
    ''' Returns the decode result; ertp is released inside the success branch after logging.
    ''' </summary>
    Shared Function recv_rsp(ByRef smsg As DSHMSG, trid As Int32) As Int32
        Dim ret As Int32
        Dim ertp As New TRCP_ERR_INFO

        ' HSMS Response ( 15, 4) Receive

        ' Decode
        ret = DSH_DecodeS15F4(smsg.buffer, smsg.length, ertp)
        If ret = 0 Then
            ' HSMS Response ( 15, 4) Receive
            disp_TRCP_ERR("S15F4 rcvd", ertp)
            DshFreeTRCP_ERR_INFO(ertp)
        Else
            OutLog("----- S15F4 rcvd")
            OutLog("      DSH_DecodeS15F4()")
        End If

        Return (ret)

    End Function

    ''' <summary>
    ''' Logs only the two values passed in; namelabel is allocated and freed without being read.
    ''' </summary>
    Private Shared Sub disp_S15F3(title As String, spec As String, cmd As Int32)
        Dim namelabel As IntPtr

        namelabel = Marshal.AllocCoTaskMem(256)
        OutLog("----- " & Convert.ToString(title))
        OutLog("    rmnsspec     = " & Convert.ToString(spec))
        OutLog("    rmnscmd      = " & cmd.ToString)
        Marshal.FreeCoTaskMem(namelabel)
    End Sub

    ''' <summary>
    ''' err_list is read as err_count pointers to TERR_INFO. For recv_req's reply, this logs entries
    ''' 1 and 2, each with code 3.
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
