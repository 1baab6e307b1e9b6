' Drives a recipe retrieval exchange. send_req encodes a TRCP_RETRIEVE_INFO built from RCPSPEC and
' RCPSECCODE and sends it as a request. recv_req decodes such a request and replies with function
' 18, built in a TRCP_S15F18_INFO that holds RCPBODY, two named sections with two ASCII attributes
' each, and two error entries. recv_rsp decodes and logs a function-18 reply. RCPSPEC and
' RCPSECCODE feed only the request, while RCPBODY and the section constants feed only the reply.
' send_req and recv_req each allocate their own 4096-byte unmanaged buffer and free it before
' returning.
Imports System.Runtime.InteropServices

Class s15f17_class
    Const BUFF_SIZE = 4096
    Shared trid_send As Int32 = 0

    'object specifier
    Shared RCPSPEC As String = "RCP100"

    ''' <summary>
    ''' Sent as the section code and logged from the constant; the receiving side logs the seccode
    ''' it decodes instead.
    ''' </summary>
    Shared RCPSECCODE As Int32 = 1

    'RCP Definition (a recipe body)
    Shared RCPBODY As String = "RCPBODY100020003000"

    ' Attribute 1 : Attribute Name and value
    Shared RCPSECNAME_1 As String = "RCPSEC_100"
    ''' <summary>
    ''' The two name/value pairs placed under RCPSECNAME_1 in recv_req's reply.
    ''' </summary>
    Shared PARA_ATTR_11 As String = "RCPPARA_1"
    Shared PARA_DATA_11 As String = "PARAVAL-10000"
    Shared PARA_ATTR_12 As String = "RCPPARA_2"
    Shared PARA_DATA_12 As String = "PARAVAL-20000"

    ' Attribute 2 : Attribute Name and value
    Shared RCPSECNAME_2 As String = "RCPSEC_200"
    ''' <summary>
    ''' The pairs placed under RCPSECNAME_2; PARA_DATA_21 holds the same text as PARA_DATA_12.
    ''' </summary>
    Shared PARA_ATTR_21 As String = "RCPPARA_3"
    Shared PARA_DATA_21 As String = "PARAVAL-20000"
    Shared PARA_ATTR_22 As String = "RCPPARA_4"
    Shared PARA_DATA_22 As String = "PARAVAL-40000"

    ' Acknowlegde
    Shared RMACK As Int32 = 0
    Shared RMNAK As Int32 = 1

    ''' <summary>
    ''' Returns 0 only when encoding and sending both succeed; otherwise it returns the first
    ''' non-zero code, from the encoder or from D_SendRequest.
    ''' </summary>
    Shared Function send_req() As Int32
        Dim buff As IntPtr
        Dim info As TRCP_RETRIEVE_INFO
        Dim len As Int32 = 0
        Dim ret As Int32
        Dim smsg As New DSHMSG

        info = New TRCP_RETRIEVE_INFO
        ' Allocate Buffer
        buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' smsg refers to buff, so buff is freed only after the send has returned.
        set_dshmsg(smsg, 15, 17, 1, buff, BUFF_SIZE)

        'Initialize 
        DshInitTRCP_RETRIEVE_INFO(info, RCPSPEC, RCPSECCODE)

        '   Encode
        ret = DSH_EncodeS15F17(buff, BUFF_SIZE, info, len)

        ' len holds the encoded size only when the encoder returns 0, and only then is anything
        ' sent.
        If ret = 0 Then

            smsg.length = len

            '   Send
            ret = D_SendRequest(dvno, smsg, trid_send)
            If ret = 0 Then
                ' The log prints the constants directly rather than reading them back from info.
                disp_S15F17("S15F17 sent", RCPSPEC, RCPSECCODE)
            Else
                OutLog("      S15F17 send request error")
            End If
        Else
            OutLog("    S15F17 Send - Encode Error")
        End If

        Marshal.FreeCoTaskMem(buff)

        Return (ret)

    End Function

    ''' <summary>
    ''' Sends a function-18 reply whether or not the decode succeeded. Only the ack differs between
    ''' the two cases; the body, sections and errors are added the same way. Returns the
    ''' D_SendResponse result, not the decode result.
    ''' </summary>
    Shared Function recv_req(ByRef smsg As DSHMSG, trid As Int32) As Int32
        Dim ack As Int32
        Dim buff As IntPtr
        Dim ret As Int32
        Dim len As Int32 = 0
        Dim info As TRCP_RETRIEVE_INFO
        Dim erinfo As TRCP_S15F18_INFO
        Dim rsmsg As DSHMSG
        Dim rbuff As IntPtr
        Dim tbuff As IntPtr

        tbuff = Marshal.AllocCoTaskMem(1210)
        info = New TRCP_RETRIEVE_INFO
        ' Decode Send 15,17
        ret = DSH_DecodeS15F17(smsg.buffer, smsg.length, info)

        ' On success, rcpspec is read as ANSI text from the decoded structure, which must stay
        ' allocated until the release at the end.
        If ret = 0 Then
            ' Display Received data
            disp_S15F17("S15F17 rcvd", Marshal.PtrToStringAnsi(info.rcpspec), info.seccode)
            ack = RMACK
        Else
            OutLog("----- S15F17 rcvd")
            OutLog("      DSH_DecodeS15F17() error")
            ack = RMNAK
        End If

        '-   Reply Send
        erinfo = New TRCP_S15F18_INFO

        ' TRCP_S15F18_INFO Structure의 Initialize
        rsmsg = New DSHMSG

        rbuff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' Replies pass 0 as the third argument to set_dshmsg, while send_req passes 1.
        set_dshmsg(rsmsg, 15, 18, 0, rbuff, BUFF_SIZE)

        ' ack is passed at initialisation, so the reply carries the decode outcome.
        DshInitTRCP_S15F18_INFO(erinfo, 1, 2, RCPBODY, 0, ack, 2)

        ' The attribute calls that follow take no section argument, so the section they join
        ' depends only on call order: put the section name first, then its two attributes.
        DshPutTRCP_S15F18_M_SECNM_INFO(erinfo, RCPSECNAME_1, 2)
        ' add attr1 & value1
        DshPutTRCP_M_SECNM_ATTR(erinfo, PARA_ATTR_11, HSMS.ICODE_A, DshStrLen(PARA_DATA_11), PARA_DATA_11)
        ' add attr1 & value2
        DshPutTRCP_M_SECNM_ATTR(erinfo, PARA_ATTR_12, HSMS.ICODE_A, DshStrLen(PARA_DATA_12), PARA_DATA_12)

        ' The second section begins here, so the next two attributes belong to RCPSECNAME_2 and
        ' not to the first section.
        DshPutTRCP_S15F18_M_SECNM_INFO(erinfo, RCPSECNAME_2, 2)
        ' add attr2 & value1
        DshPutTRCP_M_SECNM_ATTR(erinfo, PARA_ATTR_21, HSMS.ICODE_A, DshStrLen(PARA_DATA_21), PARA_DATA_21)
        ' add attr2 & value2
        DshPutTRCP_M_SECNM_ATTR(erinfo, PARA_ATTR_22, HSMS.ICODE_A, DshStrLen(PARA_DATA_22), PARA_DATA_22)

        ' Add Error Text
        DshPutTRCP_S15F18_ERR(erinfo, 6, "ERR_TEXT6")
        ' The error entries use literal codes 6 and 7 with their own texts instead of class
        ' constants.
        DshPutTRCP_S15F18_ERR(erinfo, 7, "ERR_TEXT9")

        '- 첫번째 변수는 PCHAR, 두번째 변수는 BUFFER SIZE
        '- 세번째 변수는 PBUF_DATA, 네번째 변수는 변환된 BUFFER SIZE의 포인트
        DSH_EncodeS15F18(rbuff, BUFF_SIZE, erinfo, len)

        ' rsmsg.length takes the byte count the encoder wrote into len, which starts at 0.
        rsmsg.length = len
        ' Response Send
        ret = D_SendResponse(rsmsg, trid)
        ' Logged after the send and before erinfo is freed, because the log follows erinfo's
        ' unmanaged pointers.
        disp_TRCP_ERR("S15F18 sent", erinfo)

        ' Free the allocated memory
        Marshal.FreeCoTaskMem(rbuff)
        ' Both structures are released on every path, and info only after its rcpspec text has
        ' been logged.
        DshFreeTRCP_S15F18_INFO(erinfo)
        DshFreeTRCP_RETRIEVE_INFO(info)

        Return (ret)

    End Function

    ''' <summary>
    ''' Returns the decode result; the decoded ertp is logged only when decoding returns 0.
    ''' </summary>
    Shared Function recv_rsp(ByRef smsg As DSHMSG, trid As Int32) As Int32
        Dim ret As Int32
        Dim ertp As New TRCP_S15F18_INFO

        ' HSMS Response ( 15, 18) Receive

        ' Decode
        ret = DSH_DecodeS15F18(smsg.buffer, smsg.length, ertp)
        If ret = 0 Then
            ' HSMS Response ( 15, 18) Receive
            disp_TRCP_ERR("S15F18 rcvd", ertp)
        Else
            OutLog("----- S15F18 rcvd")
            OutLog("      DSH_DecodeS15F18() error")
        End If

        Return (ret)

    End Function

    ''' <summary>
    ''' Logs only the two values passed in and reads no unmanaged structure.
    ''' </summary>
    Private Shared Sub disp_S15F17(title As String, objspec As String, seccode As Int32)
        Dim namelabel As IntPtr

        namelabel = Marshal.AllocCoTaskMem(256)
        OutLog("----- " & Convert.ToString(title))
        OutLog("    objspec     = " & Convert.ToString(objspec))
        OutLog("    rcpseccode  = " & seccode.ToString)
    End Sub
    ''' <summary>
    ''' Logs a function 18 structure in four parts: q_count and the body; the single section at
    ''' m_secnm when r_count is above 0; the m_count sections in secnm_list; then the ack and
    ''' the errors.
    ''' </summary>
    Private Shared Sub disp_TRCP_ERR(title As String, ByRef erinfo As TRCP_S15F18_INFO)
        Dim i As Int32
        Dim j As Int32
        Dim k As Int32
        Dim valtmp As IntPtr
        Dim ErrList As TERR_INFO
        Dim Err_array() As IntPtr
        Dim SubErrList As TRCP_SECNM
        Dim Sub_ERR_array() As IntPtr
        Dim AttrList As TRCP_ATTR
        Dim Attr_array() As IntPtr

        ' One 512-byte scratch buffer serves every attribute value in both section loops, each
        ' value overwriting the last.
        valtmp = Marshal.AllocCoTaskMem(512)
        OutLog("----- " & Convert.ToString(title))

        OutLog("    q_count   = " & erinfo.q_count.ToString)
        OutLog("    rcpbody   = " & Marshal.PtrToStringAnsi(erinfo.rcpbody))
        OutLog("    r_count   = " & erinfo.r_count.ToString)
        ' m_secnm is dereferenced as one TRCP_SECNM only when r_count is positive; with r_count 0
        ' that pointer is never read.
        If erinfo.r_count > 0 Then
            SubErrList = New TRCP_SECNM
            SubErrList = CType(Marshal.PtrToStructure(erinfo.m_secnm, GetType(TRCP_SECNM)), TRCP_SECNM)
            OutLog("         rcpseqnum  = " & Marshal.PtrToStringAnsi(SubErrList.rcpsecnm))
            OutLog("         attr_count = " & SubErrList.attr_count.ToString)
            ' attr_list holds attr_count pointers, each pointing to a TRCP_ATTR whose format and
            ' attrdata go to dsh_edit_vdval.
            If SubErrList.attr_count > 0 Then
                ReDim Attr_array(0 To SubErrList.attr_count - 1)
                Marshal.Copy(SubErrList.attr_list, Attr_array, 0, SubErrList.attr_count)
                For j = 0 To SubErrList.attr_count - 1
                    AttrList = New TRCP_ATTR
                    AttrList = CType(Marshal.PtrToStructure(Attr_array(j), GetType(TRCP_ATTR)), TRCP_ATTR)
                    OutLog("          " + (j + 1).ToString & ". atrid    = " & Marshal.PtrToStringAnsi(AttrList.attrid))
                    dsh_edit_vdval(valtmp, AttrList.format, AttrList.attrdata, 0)
                    OutLog("             attrdata = " & Marshal.PtrToStringAnsi(valtmp))
                Next
            End If
        End If

        OutLog("    s_count   = " & erinfo.m_count.ToString)
        ' With m_count 0, only the count is logged and secnm_list is not read.
        If erinfo.m_count > 0 Then
            ReDim Sub_ERR_array(0 To erinfo.m_count - 1)
            ' secnm_list holds m_count pointers, one per TRCP_SECNM, and each section carries
            ' its own attribute list.
            Marshal.Copy(erinfo.secnm_list, Sub_ERR_array, 0, erinfo.m_count)

            ' Attribute numbering restarts at 1 in each section because j restarts inside every
            ' iteration of i.
            For i = 0 To erinfo.m_count - 1
                SubErrList = New TRCP_SECNM
                SubErrList = CType(Marshal.PtrToStructure(Sub_ERR_array(i), GetType(TRCP_SECNM)), TRCP_SECNM)
                OutLog("         rcpseqnum  = " & Marshal.PtrToStringAnsi(SubErrList.rcpsecnm))
                OutLog("         attr_count = " & SubErrList.attr_count.ToString)
                If SubErrList.attr_count > 0 Then
                    ReDim Attr_array(0 To SubErrList.attr_count - 1)
                    Marshal.Copy(SubErrList.attr_list, Attr_array, 0, SubErrList.attr_count)
                    For j = 0 To SubErrList.attr_count - 1
                        AttrList = New TRCP_ATTR
                        AttrList = CType(Marshal.PtrToStructure(Attr_array(j), GetType(TRCP_ATTR)), TRCP_ATTR)
                        OutLog("          " + (j + 1).ToString & ". atrid    = " & Marshal.PtrToStringAnsi(AttrList.attrid))
                        dsh_edit_vdval(valtmp, AttrList.format, AttrList.attrdata, 0)
                        OutLog("             attrdata = " & Marshal.PtrToStringAnsi(valtmp))
                    Next
                End If
            Next

        End If

        OutLog("    rmack     = " & erinfo.rmack.ToString)
        OutLog("    err_count = " & erinfo.err_count.ToString)
        ' The error entries use their own index k, so their numbering is independent of the
        ' section loops above.
        If erinfo.err_count > 0 Then
            ' Get TERR_INfo[] Array
            ReDim Err_array(0 To erinfo.err_count - 1)
            Marshal.Copy(erinfo.err_list, Err_array, 0, erinfo.err_count)

            ErrList = New TERR_INFO
            For k = 0 To erinfo.err_count - 1
                ErrList = CType(Marshal.PtrToStructure(Err_array(k), GetType(TERR_INFO)), TERR_INFO)
                OutLog("      " & (k + 1).ToString & ". errcode  = " & ErrList.errcode.ToString)
                OutLog("         errtext  = " & Marshal.PtrToStringAnsi(ErrList.errtext))
            Next

        End If
    End Sub
End Class
