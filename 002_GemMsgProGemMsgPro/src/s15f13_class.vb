' Builds, sends, receives and logs a recipe message pair. send_req packs RCPSPEC, RCPBODY and two
' ASCII parameters into a TRCP_INFO, encodes it into a 4096-byte unmanaged buffer and sends it as
' a request under trid_send. recv_req decodes an incoming request, logs it and then replies with
' function 14 in every case: the ack is RMACK after a good decode and RMNAK after a failed one,
' and the two fixed error entries are added either way. recv_rsp decodes and logs such a reply.
' Each unmanaged buffer and each library structure is released only after the log calls that read
' from it.
Imports System.Runtime.InteropServices

Class s15f13_class
    Const BUFF_SIZE = 4096
    ''' <summary>
    ''' Transaction id given to D_SendRequest on every send; it is shared by all calls of send_req
    ''' in this class.
    ''' </summary>
    Shared trid_send As Int32 = 0

    'object specifier
    Shared RCPSPEC As String = "RCP100"
    ''' <summary>
    ''' Passed unchanged to the encoder and to the log; the receiving side logs the value it decodes
    ''' instead.
    ''' </summary>
    Shared RCPUPDT As Int32 = 0

    'RCP Definition (a recipe body)
    Shared RCPBODY As String = "RCPBODY100020003000"

    ' Attribute 1 : Attribute Name and value
    Shared PARA_ATTR_1 As String = "RCPPARA_1"
    Shared PARA_DATA_1 As String = "PARAVAL-10000"

    ' Attribute 2 : Attribute Name and value
    Shared PARA_ATTR_2 As String = "RCPPARA_2"
    Shared PARA_DATA_2 As String = "PARAVAL-20000"

    ' Acknowlegde
    Shared RMACK As Int32 = 0
    Shared RMNAK As Int32 = 1

    ' Error code and version (RCPDATA_ERR value) (If wrong)
    Shared ERR1_CODE As Int32 = 3
    Shared ERR1_TEXT As String = "ERROR-100"

    Shared ERR2_CODE As Int32 = 3
    Shared ERR2_TEXT As String = "ERROR-200"

    ''' <summary>
    ''' Returns 0 only when encoding and sending both succeed; otherwise it returns the encoder's
    ''' code if encoding failed, else the D_SendRequest code.
    ''' </summary>
    Shared Function send_req() As Int32
        Dim buff As IntPtr
        Dim info As TRCP_INFO
        Dim len As Int32 = 0
        Dim ret As Int32
        Dim smsg As New DSHMSG

        ' Allocate Buffer
        buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' smsg points into buff, so buff has to stay allocated until D_SendRequest returns; it is
        ' freed only at the end.
        set_dshmsg(smsg, 15, 13, 1, buff, BUFF_SIZE)

        '   Recipe Data ( RCP Object )
        info = New TRCP_INFO

        ' Recipe Data Setting
        'Initialize 
        DshInitTRCP_INFO(info, RCPSPEC, RCPBODY, 2)   ' Add two attributes

        ' Attr 1  value setting
        DshPutTRCP_PARA(info, PARA_ATTR_1, HSMS.ICODE_A, DshStrLen(PARA_DATA_1), PARA_DATA_1)

        ' Attr 2  value setting
        DshPutTRCP_PARA(info, PARA_ATTR_2, HSMS.ICODE_A, DshStrLen(PARA_DATA_2), PARA_DATA_2)

        '   Encode
        ret = DSH_EncodeS15F13(buff, BUFF_SIZE, info, RCPUPDT, len)

        ' The encoder writes the encoded byte count into len, and that count becomes smsg.length;
        ' a failed encode skips the send entirely.
        If ret = 0 Then

            smsg.length = len

            '   Send
            ret = D_SendRequest(dvno, smsg, trid_send)
            If ret = 0 Then
                disp_S15F13("S15F13 sent", info, RCPUPDT)
            Else
                OutLog("      S15F13 send request error")
            End If
        Else
            OutLog("    S15F13 Send - Encode Error")
        End If

        ' Both releases run on every path, including encode or send failure, and info is released
        ' only after disp_S15F13 has read its pointers.
        Marshal.FreeCoTaskMem(buff)
        DshFreeTRCP_INFO(info)

        Return (ret)

    End Function

    ''' <summary>
    ''' Returns the D_SendResponse result, not the decode result, so a request that failed to decode
    ''' but whose NAK reply went out returns 0.
    ''' </summary>
    Shared Function recv_req(ByRef smsg As DSHMSG, trid As Int32) As Int32
        Dim ack As Int32
        Dim buff As IntPtr
        Dim ret As Int32
        Dim erinfo As TRCP_ERR_INFO
        Dim info As TRCP_INFO
        Dim updt As Int32
        Dim len As Int32 = 0

        info = New TRCP_INFO
        updt = 0
        ' Decode Send 15,13
        ret = DSH_DecodeS15F13(smsg.buffer, smsg.length, info, updt)

        If ret = 0 Then
            ' Display Received data
            disp_S15F13("S15F13 rcvd", info, updt)
            ack = RMACK
        Else
            OutLog("----- S15F13 rcvd")
            OutLog("      DSH_DecodeS15F13() error")
            ack = RMNAK
        End If
        ' Freed on both branches before the reply is built; nothing after this line reads info.
        DshFreeTRCP_INFO(info)

        '-   Reply Send
        erinfo = New TRCP_ERR_INFO
        Dim rsmsg As New DSHMSG

        buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' The reply is paired with the request by sending it with the caller's trid.
        set_dshmsg(rsmsg, 15, 14, 0, buff, BUFF_SIZE)

        '- TRCP_ERR_INFO Structure의 Initialize
        DshInitTRCP_ERR_INFO(erinfo, ack, 2)

        ' Add Err Info
        DshPutTRCP_ERR_INFO(erinfo, ERR1_CODE, ERR1_TEXT)
        DshPutTRCP_ERR_INFO(erinfo, ERR2_CODE, ERR2_TEXT)

        '- 첫번째 변수는 PCHAR, 두번째 변수는 BUFFER SIZE
        '- 세번째 변수는 PBUF_DATA, 네번째 변수는 변환된 BUFFER SIZE의 포인트
        DSH_EncodeS15F14(buff, BUFF_SIZE, erinfo, len)

        rsmsg.length = len
        ' Response Send
        ret = D_SendResponse(rsmsg, trid)
        ' Logged after the send and before erinfo is freed, because the log reads erinfo's
        ' unmanaged pointers.
        disp_TRCP_ERR("S15F14 sent", erinfo)

        ' Free the allocated memory
        Marshal.FreeCoTaskMem(buff)
        DshFreeTRCP_ERR_INFO(erinfo)

        Return (ret)

    End Function

    ''' <summary>
    ''' Returns the decode result; ertp is freed on both branches.
    ''' </summary>
    Shared Function recv_rsp(ByRef smsg As DSHMSG, trid As Int32) As Int32
        Dim ret As Int32
        Dim ertp As New TRCP_ERR_INFO

        ' HSMS Response ( 15, 14) Receive

        ' Decode
        ret = DSH_DecodeS15F14(smsg.buffer, smsg.length, ertp)
        If ret = 0 Then
            ' HSMS Response ( 15, 14) Receive
            disp_TRCP_ERR("S15F14 rcvd", ertp)
        Else
            OutLog("----- S15F14 rcvd")
            OutLog("      DSH_DecodeS15F14()")
        End If
        DshFreeTRCP_ERR_INFO(ertp)


        Return (ret)

    End Function

    ''' <summary>
    ''' para_list is an unmanaged array of para_count pointers, each pointing to one TRCP_PARA. For
    ''' example, para_count 2 copies two pointers and logs entries numbered 1 and 2.
    ''' </summary>
    Private Shared Sub disp_S15F13(title As String, ByRef info As TRCP_INFO, updt As Int32)
        Dim i As Int32
        Dim AttrValue As IntPtr
        Dim TRCP_PARA_array() As IntPtr
        Dim AttrList As TRCP_PARA

        AttrValue = Marshal.AllocCoTaskMem(256)
        OutLog("----- " & Convert.ToString(title))
        OutLog("     rcpupdt      = " & updt.ToString)
        OutLog("     rcpspec      = " & Marshal.PtrToStringAnsi(info.rcpspec))
        OutLog("     rcpbody      = " & Marshal.PtrToStringAnsi(info.rcpbody))

        ' Attribute count and value display
        OutLog("    attr count    = " & info.para_count.ToString)
        ' With para_count 0, only the count is logged and para_list is never read.
        If info.para_count > 0 Then
            ' Get PPartmSpec(void *) Array
            ReDim TRCP_PARA_array(0 To info.para_count - 1)
            Marshal.Copy(info.para_list, TRCP_PARA_array, 0, info.para_count)
            For i = 0 To info.para_count - 1
                AttrList = CType(Marshal.PtrToStructure(TRCP_PARA_array(i), GetType(TRCP_PARA)), TRCP_PARA)
                OutLog("        " & (i + 1).ToString & ". attr_id  = " & Marshal.PtrToStringAnsi(AttrList.rcpparnm))
                ' Convert to Attribute value
                dsh_edit_vdval(AttrValue, AttrList.par_fmt, AttrList.rcpparval, 0)
                OutLog("           attr_val = " & Marshal.PtrToStringAnsi(AttrValue))
            Next
        End If
        Marshal.FreeCoTaskMem(AttrValue)

    End Sub
    ''' <summary>
    ''' err_list is read as err_count pointers to TERR_INFO. For the reply that recv_req builds,
    ''' this logs entries 1 and 2, each with code 3.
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
