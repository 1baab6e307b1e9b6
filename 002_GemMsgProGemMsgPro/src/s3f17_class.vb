''' <summary>
''' Demonstrates the S3F17 carrier action and S3F18 reply. The request carries slot contents (lot
''' and substrate IDs), and the reply carries an ack plus one error entry.
''' </summary>
Class s3f17_class

#Region "Private Const"

    Private Const BUFF_SIZE As Integer = 4096 ' Encode/Decode buffer

#End Region

    ' The following codes define the variables as part of S3F17
    Private Shared trid_send As Integer ' Current TRID for S3F17
    Private Shared CARID As String = "CAR100" ' CARID
    Private Shared PORTID As Integer = 1 ' PORTID
    Private Shared ATR_COUNT As Integer = 1
    Private Shared MAX_SLOT As Integer = 25

    Private Shared MAX_SLOT_PTR As IntPtr = New IntPtr(MAX_SLOT)

    ' The following codes define the variables as part of S3F18.
    Private Shared lotid_tab(24) As String
    Private Shared substid_tab(24) As String
    Private Shared CAACK As Integer
    Private Shared CANAK As Integer = 1
    Private Shared ERR_CODE As Integer = 3
    Private Shared ERR_TEXT As String = "ERROR-100"

    ''' <summary>
    ''' Writes slots 0 to 24, so both tables need at least 25 elements. Values run from "LOTID-0" to
    ''' "LOTID-24".
    ''' </summary>
    Private Shared Sub setup_content_data()

        For snd_slot As Integer = 0 To 24
            lotid_tab(snd_slot) = "LOTID-" & snd_slot.ToString
            substid_tab(snd_slot) = "SUBSTID-" & snd_slot.ToString
        Next

    End Sub

    ''' <summary>
    ''' Refills the content tables on every call, then encodes and sends. Returns 0, the encoder's
    ''' code, or D_SendRequest's code.
    ''' </summary>
    Public Shared Function send_req() As Integer ' Send Request to device

        setup_content_data()

        Dim ret As Integer
        Dim len As Integer = 0
        Dim cact_info As TCACT_INFO = New TCACT_INFO

        Dim cp_actpara As TCACT_PARA = New TCACT_PARA

        Dim smsg As DSHMSG = New DSHMSG
        Dim wbuf As IntPtr = Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE) ' For message structure storage

        ' Populate temporary DSHMSG structure for later copy to HSMS
        comm_lib.set_dshmsg(smsg, 3, 17, 1, wbuf, BUFF_SIZE)

        ' Populate SML-2 for S3F17 message by calling set routines
        [LIB].DshInitTCACT_INFO(cact_info, 11, CARID, PORTID, ATR_COUNT)

        ' Sorting Processing Instructions
        [LIB].DshInitTCACT_PARA(cp_actpara, 5, MAX_SLOT_PTR)

        ' Populate the process and slot data.
        For idx_c As Integer = 0 To MAX_SLOT - 1
            ' Reads slots 0 to MAX_SLOT - 1, so MAX_SLOT may not exceed the 25 slots filled by
            ' setup_content_data.
            [LIB].DshPutTCACT_CONTENT(cp_actpara, idx_c, lotid_tab(idx_c), substid_tab(idx_c))
        Next

        ' Put the SubstrateContent to the ContentAction
        [LIB].DshPutTCACT_INFO(cact_info, cp_actpara)
        ' Free the ParameterAction
        [LIB].DshFreeTCACT_PARA(cp_actpara)

        ' Encode the S3F17 message
        ret = API.DSH_EncodeS3F17(wbuf, BUFF_SIZE, cact_info, len)


        If ret = 0 Then
            ' If DSH_EncodeS3F17() succeed, 
            ' The smsg.length should be set
            ' The smsg.length variable should contains the data length
            ' after encode call success. This value is the number of
            ' bytes before the SML stream is sent to the share memory.
            ' If the smsg.length is not set correctly, data overflow
            ' may happend.
            smsg.length = len

            ' Send S3F17 to the equipment
            ret = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)

            If ret = 0 Then
                ' send succeed
                disp_S3F17("S3F17 sent", cact_info)
            Else
                formMain.OutLog("      S3F17 send request error")
            End If
        Else
            formMain.OutLog("    S3F17 Send - Encode Error")
        End If

        ' Free the output SML-2 buffer
        Runtime.InteropServices.Marshal.FreeCoTaskMem(wbuf)
        ' cact_info is freed on every path. The content parameter was already freed after being
        ' put into it.
        [LIB].DshFreeTCACT_INFO(cact_info)

        send_req = ret

    End Function


    ''' <summary>
    ''' Always answers with S3F18 under the received trid. The ack is CAACK on decode success and
    ''' CANAK on failure. Returns the D_SendResponse result; the encode result is not checked.
    ''' </summary>
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ret As Integer
        Dim ack_code As Integer
        Dim len As Integer = 0
        Dim wmsg As DSHMSG
        Dim wbuf As IntPtr
        Dim cact_info As TCACT_INFO = New TCACT_INFO

        'An application should not process the request  if  the equipment is not in either the DSH_LOCAL or DSH_REMOTE
        ' states ; it should simply throw away the message.

        ' Decode S3F17 message from device
        ret = API.DSH_DecodeS3F17(smsg.buffer, smsg.length, cact_info)

        If ret = 0 Then

            ' Usually the S3F17 request command will be checked here, if the command is not something
            ' which the equipment can handle, a NAK with proper error code (Which can be found in EDS Failure code)
            ' will be returned. For this example simply return ACK.
            
            disp_S3F17("S3F17 rcvd", cact_info)
            ack_code = CAACK

        Else              ' Error

            ' Two possible errors when S3F17 is received.
            ' (1) Incorrect message structure For S3F17
            ' (2) Decode failure
            ' The user should be aware of the proper structure of S3F17 message, and
            ' should take proper error handling.
            formMain.OutLog("----- S3F17 rcvd")
            formMain.OutLog("      DSH_DecodeS3F17() error")

            ' Response S3F18 with the error message
            ack_code = CANAK

        End If
        [LIB].DshFreeTCACT_INFO(cact_info)

        ' The reply always has exactly one error entry (index 0), filled from ERR_CODE and
        ' ERR_TEXT.
        Dim caerinfo As TCACT_ERR_INFO = New TCACT_ERR_INFO

        ' Declare the pointer of msg structure i.e.
        ' Raw Data in API
        wmsg = New DSHMSG

        ' Allocate working memory for later message composing and copy
        wbuf = Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)

        ' Populate temporary DSHMSG structure for later copy to HSMS
        comm_lib.set_dshmsg(wmsg, 3, 18, 0, wbuf, BUFF_SIZE)


        ' Populate SML-2 for S3F18 message: 
        [LIB].DshInitTCACT_ERR_INFO(caerinfo, ack_code, 1)

        ' Put Error-list
        [LIB].DshPutTCACT_ERR_INFO(caerinfo, 0, ERR_CODE, ERR_TEXT)

        ' Encode SML-2 for S3F18 message
        API.DSH_EncodeS3F18(wbuf, BUFF_SIZE, caerinfo, len)

        ' Add the run time data length to S3F18 message for outgoing message
        wmsg.length = len

        ' Response S3F18 message
        ret = HSMS.D_SendResponse(wmsg, trid)

        ' Logged after the send, whether or not D_SendResponse succeeded.
        disp_TCACT_ERR("S3F18 sent", caerinfo)

        ' Free the working memory
        Runtime.InteropServices.Marshal.FreeCoTaskMem(wbuf)

        ' Free the TCACT_ERR_INFO data
        [LIB].DshFreeTCACT_ERR_INFO(caerinfo)

        ' Return code for D_RecvRequest
        Return ret

    End Function

    ''' <summary>
    ''' Decodes and logs an S3F18. Nothing is sent back.
    ''' </summary>
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        ' Receive Response from device
        Dim ret As Integer

        ' Decode S3F18 message from device
        Dim caerinfo As TCACT_ERR_INFO = New TCACT_ERR_INFO

        ' Decode S3F18 message from device
        ret = API.DSH_DecodeS3F18(smsg.buffer, smsg.length, caerinfo)

        If ret = 0 Then

            ' A well-defined S3F18 has been received from the equipment. At this point, the application
            ' should not need to decode the SML-2 message any longer. Instead, the returned information
            ' from the fetch-able data should be fine to carry out the operation needed. In this example,
            ' the returned data is simply being displayed.
            disp_TCACT_ERR("S3F18 rcvd", caerinfo)

        Else

            ' Two possible errors when S3F18 is received.
            ' (1) Incorrect message structure For S3F18
            ' (2) Decode failure
            ' The user should be aware of the proper structure of S3F18 message, and
            ' should take proper error handling.

            formMain.OutLog("----- S3F18 rcvd")
            formMain.OutLog("      DSH_DecodeS3F18()")

        End If
        [LIB].DshFreeTCACT_ERR_INFO(caerinfo)

        Return ret

    End Function

    '@ Utility Routines

    Private Shared Sub disp_S3F17(ByVal title As String, ByRef info As TCACT_INFO)

        Dim str_vd As IntPtr = Runtime.InteropServices.Marshal.AllocCoTaskMem(256)

        Dim cpxlist_info As TCACT_PARA = New TCACT_PARA 'Management Information cpx List format
        Dim content_dat As TCACT_CONTENT = New TCACT_CONTENT

        formMain.OutLog(Convert.ToString("----- ") + title)
        formMain.OutLog("    action     = " + Runtime.InteropServices.Marshal.PtrToStringAnsi(info.caction))
        formMain.OutLog("    carid      = " + Runtime.InteropServices.Marshal.PtrToStringAnsi(info.carspec))
        formMain.OutLog("    attr count = " + info.cp_count.ToString)

        Dim att_idx As Integer
        Dim tptr_cp() As IntPtr ' Pointer to CP address

        If info.cp_count > 0 Then
            ' Declare pointer variable to array of pointer in unmanaged code
            tptr_cp = New IntPtr(info.cp_count - 1) {}
            ' Copy from unmanaged to managed memory
            System.Runtime.InteropServices.Marshal.Copy(info.cp_list, tptr_cp, 0, info.cp_count)

            For att_idx = 0 To info.cp_count - 1
                cpxlist_info = Runtime.InteropServices.Marshal.PtrToStructure(tptr_cp(att_idx), GetType(TCACT_PARA))

                formMain.OutLog("      " + (att_idx + 1).ToString + ". attrname = " + Runtime.InteropServices.Marshal.PtrToStringAnsi(cpxlist_info.cattrid))

                ' Only attribute index 5, the slot content that send_req builds, is rendered.
                ' Indexes 0 to 4 and 6 to 10 print only the attribute name, as do values outside
                ' that range.
                Select Case cpxlist_info.attr_index

                    Case 0
                    Case 1
                    Case 2
                    Case 3
                    Case 4
                    Case 5
                        Dim tptr_lot() As IntPtr ' Pointer to lot id address
                        Dim tptr_sbst() As IntPtr ' Pointer to substrate id address

                        ' cattrdata points to a TCACT_CONTENT. Its lotid and substid are parallel
                        ' pointer arrays of count entries.
                        content_dat = Runtime.InteropServices.Marshal.PtrToStructure(cpxlist_info.cattrdata, GetType(TCACT_CONTENT))
                        formMain.OutLog("        attr data count = " + content_dat.count.ToString)

                        If content_dat.count > 0 Then
                            ' Declare pointer variable to array of pointer in unmanaged code
                            tptr_lot = New IntPtr(content_dat.count - 1) {}
                            ' Copy from unmanaged to managed memory
                            System.Runtime.InteropServices.Marshal.Copy(content_dat.lotid, tptr_lot, 0, content_dat.count)
                            tptr_sbst = New IntPtr(content_dat.count - 1) {}
                            System.Runtime.InteropServices.Marshal.Copy(content_dat.substid, tptr_sbst, 0, content_dat.count)

                            ' Slot numbers are printed from 1, while the arrays are indexed from
                            ' 0.
                            For slot_idx As Integer = 0 To content_dat.count - 1
                                formMain.OutLog("        " + (slot_idx + 1).ToString + ". lotid   = " + Runtime.InteropServices.Marshal.PtrToStringAnsi(tptr_lot(slot_idx)))
                                formMain.OutLog("           substid = " + Runtime.InteropServices.Marshal.PtrToStringAnsi(tptr_sbst(slot_idx)))
                            Next slot_idx
                        End If
                    Case 6
                    Case 7
                    Case 8
                    Case 9
                    Case 10
                End Select
            Next att_idx

        End If

        ' Free the output buffer
        Runtime.InteropServices.Marshal.FreeCoTaskMem(str_vd)

    End Sub

    ''' <summary>
    ''' err_list is an unmanaged array of err_count pointers to TERR_INFO. An err_count of 0 prints
    ''' only the ack and count.
    ''' </summary>
    Private Shared Sub disp_TCACT_ERR(ByVal title As String, ByRef erinfo As TCACT_ERR_INFO)

        formMain.OutLog(Convert.ToString("----- ") + title)

        formMain.OutLog("    caack     = " + erinfo.caack.ToString)
        formMain.OutLog("    err_count = " + erinfo.err_count.ToString)

        If erinfo.err_count > 0 Then

            Dim erlist_info As TERR_INFO 'List of Error Code & Text format
            Dim tptr_err() As IntPtr = New IntPtr(erinfo.err_count - 1) {}
            ' Copy from unmanaged to managed memory
            System.Runtime.InteropServices.Marshal.Copy(erinfo.err_list, tptr_err, 0, erinfo.err_count)

            erlist_info = New TERR_INFO

            For err_idx As Integer = 0 To erinfo.err_count - 1
                erlist_info = Runtime.InteropServices.Marshal.PtrToStructure(tptr_err(err_idx), GetType(TERR_INFO))

                formMain.OutLog("      " + (err_idx + 1).ToString + ". errcode  = " + erlist_info.errcode.ToString)
                formMain.OutLog("         errtext  = " + Runtime.InteropServices.Marshal.PtrToStringAnsi(erlist_info.errtext))
            Next err_idx

        End If

    End Sub

End Class
