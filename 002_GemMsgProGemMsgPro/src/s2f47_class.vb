''' <summary>
''' Demonstrates the S2F47 request and S2F48 reply. send_req asks for the limits of the VIDs in
''' vid_list. recv_req answers every S2F47 with a fixed limit list. recv_rsp decodes and logs the
''' S2F48 it gets back.
''' </summary>
Class s2f47_class
    ' This class demostrates the S2F47/S2F48 message transaction.
    ' It is used to send Limit Variable setup(S2F48) to an equipment.

#Region "Private Const"

    ''' <summary>
    ''' Used both as the allocation size of each buffer and as the capacity handed to the encoder,
    ''' so an encoded message has to fit in 4096 bytes.
    ''' </summary>
    Private Const BUFF_SIZE As Integer = 4096 ' Encode/Decode buffer

#End Region

    ''' <summary>
    ''' Shared by every send_req call of this class and passed on to D_SendRequest.
    ''' </summary>
    Private Shared trid_send As Integer = 0 ' Current TRID for S2F47
    ' Note that S2F48 requires the TRID information, therefore
    ' it is used as a parameter for recv_req().

    ' The following codes define the variables as part of S2F48
    Private Shared LIMIT_1_ID_COUNT As Integer = 3 ' Number of limit
    ''' <summary>
    ''' Group 1 belongs to VID 8303. LIMIT_1_ID_COUNT (3) is passed to DshInitTLIMIT_RSP_INFO and
    ''' must equal the number of DshPutTLIMIT_RSP_INFO calls made for that VID in recv_req.
    ''' </summary>
    Private Shared LIMIT_1_ID_1 As Integer = 11
    ''' <summary>
    ''' The three bands are adjacent and do not overlap: 10-50, 51-70, 71-100.
    ''' </summary>
    Private Shared LMTID_1_1_LOWER As UInt16 = 10
    Private Shared LMTID_1_1_UPPER As UInt16 = 50

    Private Shared LIMIT_1_ID_2 As Integer = 22
    Private Shared LMTID_1_2_LOWER As UInt16 = 51
    Private Shared LMTID_1_2_UPPER As UInt16 = 70

    Private Shared LIMIT_1_ID_3 As Integer = 33
    Private Shared LMTID_1_3_LOWER As UInt16 = 71
    Private Shared LMTID_1_3_UPPER As UInt16 = 100

    ''' <summary>
    ''' Group 2 belongs to VID 8305, with one limit (ID 55) spanning 40 to 300. The count has to
    ''' match the single Put call for it.
    ''' </summary>
    Private Shared LIMIT_2_ID_COUNT As Integer = 1 ' Number of limit
    Private Shared LIMIT_2_ID_1 As Integer = 55
    Private Shared LMTID_2_1_LOWER As Integer = 40
    Private Shared LMTID_2_1_UPPER As Integer = 300

    ' Minimum and maximum values for VID 8303.
    Private Shared LIMIT_1_MIN As Integer = 15
    Private Shared LIMIT_1_MAX As Integer = 100

    ' Minimum and maximum values for VID 8305.
    Private Shared LIMIT_2_MIN As Integer = 25
    Private Shared LIMIT_2_MAX As Integer = 300

    ' The following codes define the variables as part of S2F47
    Private Shared VID_COUNT As Integer = 2 ' Number of vid
    ''' <summary>
    ''' VID_COUNT is passed as the number of entries to read from vid_list, so it must not exceed
    ''' the array length (2 here).
    ''' </summary>
    Private Shared vid_list() As UInt32 = {8303, 8305} ' Two vid,8303 and 8305

    ''' <summary>
    ''' Encodes and sends S2F47. Returns 0 on success. If encoding fails, nothing is sent and the
    ''' encoder's code is returned; otherwise D_SendRequest's code is returned. The buffer is freed
    ''' on every path.
    ''' </summary>
    Public Shared Function send_req() As Integer ' Send Request to device

        Dim ret As Integer
        Dim len As Integer = 0
        Dim smsg As DSHMSG = New DSHMSG
        ' smsg is set up over wbuf, so wbuf is freed only after D_SendRequest has returned.
        Dim wbuf As IntPtr = Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE) ' For message structure storage

        ' Requests in this program pass 1 in this position, and responses pass 0.
        comm_lib.set_dshmsg(smsg, 2, 47, 1, wbuf, BUFF_SIZE)

        ' Encode the S2F47 message
        ret = API.DSH_EncodeS2F47(wbuf, BUFF_SIZE, vid_list, VID_COUNT, len)

        ' On a nonzero encode result, smsg.length is never set and the message is not sent.
        If ret = 0 Then
            ' If DSH_EncodeS2F47() succeed, 
            ' The smsg.length should be set
            ' The smsg.length variable should contains the data length
            ' after encode call success. This value is the number of
            ' bytes before the SML stream is sent to the share memory.
            ' If the smsg.length is not set correctly, data overflow
            ' may happend.
            smsg.length = len

            ' Send S2F47 to the equipment
            ret = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)

            If ret = 0 Then
                ' send succeed
                disp_vid_list("S2F47 sent", vid_list, VID_COUNT)
            Else
                formMain.OutLog("      S2F47 send request error")
            End If
        Else
            formMain.OutLog("    S2F47 Send - Encode Error")
        End If

        ' Free the output SML-2 buffer
        Runtime.InteropServices.Marshal.FreeCoTaskMem(wbuf)

        send_req = ret

    End Function

    ''' <summary>
    ''' Always sends an S2F48 back under the received trid, even when decoding fails. The reply
    ''' always describes VIDs 8303 and 8305, whatever VIDs the request listed. Returns the
    ''' D_SendResponse result; the S2F48 encode result is not checked.
    ''' </summary>
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        'An application should not process the S2F47 message unless the equipment is in the DSH_IDLE state

        Dim ret As Integer
        ' An upper bound of 255 gives 256 elements, which matches the capacity of 256 passed to
        ' DSH_DecodeS2F47.
        Dim vid_rls(255) As UInt32 ' vid list
        Dim vid_rcount As Integer
        Dim len As Integer = 0
        Dim wmsg As DSHMSG
        Dim rinfo As TLIMIT_RSP_INFO
        Dim wbuf As IntPtr
        Dim limitlist As TLIMIT_RSP_LIST
        Dim pMinValue As IntPtr
        Dim pMaxValue As IntPtr

        ' Decode s2f47 message from device, this will return the list of VIDs.
        ' The SML-2 data inside the "smsg" must be decoded within the 
        ' final message handler.
        vid_rcount = 0
        ret = API.DSH_DecodeS2F47(smsg.buffer, smsg.length, vid_rls, 256, vid_rcount)

        ' A decode failure is only logged. Execution still falls through to build and send the
        ' reply.
        If ret = 0 Then
            ' Display the VIDs
            disp_vid_list("S2F47 rcvd", vid_rls, vid_rcount)
        Else              ' Error

            ' Two possible errors when S2F47 is received.
            ' (1) Incorrect message structure For S2F47
            ' (2) Decode failure
            ' The user should be aware of the proper structure of S2F47 message, and
            ' should take proper error handling.
            formMain.OutLog("----- S2F47 rcvd")
            formMain.OutLog("      DSH_DecodeS2F47() error")
        End If

        ' Now the S2F48 message is sent back to the equipment
        ' an S2F48 must be composed first
        wmsg = New DSHMSG

        ' Allocate working memory for later message composing and copy
        wbuf = Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)

        ' populate temporary DSHMSG structure for later copy to HSMS
        comm_lib.set_dshmsg(wmsg, 2, 48, 0, wbuf, BUFF_SIZE)

        ' Populate the limitlist structure
        limitlist = New TLIMIT_RSP_LIST
        ' A single rinfo is reused for both VIDs. It is freed after each DshPutTLIMIT_RSP_LIST and
        ' then initialised again.
        rinfo = New TLIMIT_RSP_INFO


        ' This is Limit-Count=3 VID=8303
        pMinValue = Runtime.InteropServices.Marshal.AllocCoTaskMem(16) ' Reserve pointer
        ' These two 16-byte cells are rewritten by every copy_int_to_ptr call below. They are
        ' freed only at the end of the method, after encoding and display.
        pMaxValue = Runtime.InteropServices.Marshal.AllocCoTaskMem(16) ' Reserve pointer

        comm_lib.set_dshmsg(wmsg, 2, 48, 0, wbuf, BUFF_SIZE)

        ' 2 is the number of VIDs added below with DshPutTLIMIT_RSP_LIST (8303 and 8305). Change
        ' it together with those calls.
        [LIB].DshInitTLIMIT_RSP_LIST(limitlist, 2)

        ' Init takes minimum then maximum (15, 100 here). The last argument is the number of
        ' limits that follow.
        [LIB].DshInitTLIMIT_RSP_INFO(rinfo, 8303, "℃", HSMS.ICODE_U2, comm_lib.copy_int_to_ptr(pMinValue, LIMIT_1_MIN), _
                                    comm_lib.copy_int_to_ptr(pMaxValue, LIMIT_1_MAX), LIMIT_1_ID_COUNT)

        ' Put takes the limit ID, then the upper value, then the lower value. This is the reverse
        ' of the min/max order in Init.
        [LIB].DshPutTLIMIT_RSP_INFO(rinfo, LIMIT_1_ID_1, comm_lib.copy_int_to_ptr(pMaxValue, LMTID_1_1_UPPER), _
                                    comm_lib.copy_int_to_ptr(pMinValue, LMTID_1_1_LOWER))

        [LIB].DshPutTLIMIT_RSP_INFO(rinfo, LIMIT_1_ID_2, comm_lib.copy_int_to_ptr(pMaxValue, LMTID_1_2_UPPER), _
                                    comm_lib.copy_int_to_ptr(pMinValue, LMTID_1_2_LOWER))

        [LIB].DshPutTLIMIT_RSP_INFO(rinfo, LIMIT_1_ID_3, comm_lib.copy_int_to_ptr(pMaxValue, LMTID_1_3_UPPER), _
                                    comm_lib.copy_int_to_ptr(pMinValue, LMTID_1_3_LOWER))

        ' rinfo is added to the list first and only then freed, so it can be initialised again for
        ' the next VID.
        [LIB].DshPutTLIMIT_RSP_LIST(limitlist, rinfo)
        [LIB].DshFreeTLIMIT_RSP_INFO(rinfo)

        ' This is Limit-Count=1 VID=8305
        [LIB].DshInitTLIMIT_RSP_INFO(rinfo, 8305, "℃", HSMS.ICODE_U2, comm_lib.copy_int_to_ptr(pMinValue, LIMIT_2_MIN), _
                                    comm_lib.copy_int_to_ptr(pMaxValue, LIMIT_2_MAX), LIMIT_2_ID_COUNT)

        [LIB].DshPutTLIMIT_RSP_INFO(rinfo, LIMIT_2_ID_1, comm_lib.copy_int_to_ptr(pMaxValue, LMTID_2_1_UPPER), _
                                    comm_lib.copy_int_to_ptr(pMinValue, LMTID_2_1_LOWER))

        [LIB].DshPutTLIMIT_RSP_LIST(limitlist, rinfo)
        [LIB].DshFreeTLIMIT_RSP_INFO(rinfo)


        ' Encode SML-2 for S2F48 message
        API.DSH_EncodeS2F48(wbuf, BUFF_SIZE, limitlist, len)

        ' Add the run time data length to S2F48 message for outgoing message
        wmsg.length = len

        ' Response S2F48 message
        ret = HSMS.D_SendResponse(wmsg, trid)

        ' Logged after the send, whether or not D_SendResponse succeeded.
        disp_TLIMIT_RSP_LIST("S2F48 sent", limitlist)

        ' Free the working memory
        Runtime.InteropServices.Marshal.FreeCoTaskMem(wbuf)

        ' Free the data
        [LIB].DshFreeTLIMIT_RSP_LIST(limitlist)

        ' Free the value pointers
        Runtime.InteropServices.Marshal.FreeCoTaskMem(pMinValue)
        ' Freed last, once encoding and display no longer read the values.
        Runtime.InteropServices.Marshal.FreeCoTaskMem(pMaxValue)

        Return ret

    End Function

    ''' <summary>
    ''' Decodes and logs an S2F48. The decoded list is freed only when decoding succeeded.
    ''' </summary>
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer ' Receive Response from device

        Dim ret As Integer

        ' Decode s2f48 message from device
        Dim limitlist As TLIMIT_RSP_LIST = New TLIMIT_RSP_LIST

        ' Decode SML-2
        ret = API.DSH_DecodeS2F48(smsg.buffer, smsg.length, limitlist)

        If ret = 0 Then

            disp_TLIMIT_RSP_LIST("S2F48 rcvd", limitlist)
            [LIB].DshFreeTLIMIT_RSP_LIST(limitlist)

        Else                  ' Error

            ' Two possible errors when S2F48 is received.
            ' (1) Incorrect message structure For S2F48
            ' (2) Decode failure
            ' The user should be aware of the proper structure of S2F48 message, and
            ' should take proper error handling.
            formMain.OutLog("----- S2F48 rcvd")
            formMain.OutLog("      DSH_DecodeS2F48()")

        End If

        recv_rsp = ret

    End Function

    '@ Utility Routines

    Private Shared Sub disp_vid_list(ByVal title As String, ByVal vid_list() As UInt32, ByVal count As Integer)

        formMain.OutLog(Convert.ToString("----- ") + title + "-----")

        ' A count of 0 logs only the title line.
        For vid_no As Integer = 0 To count - 1
            formMain.OutLog("      " + (vid_no + 1).ToString + ". " + vid_list(vid_no).ToString)
        Next vid_no

    End Sub

    ''' <summary>
    ''' limit_list is an unmanaged array of vid_count pointers to TLIMIT_RSP_INFO. Each of those
    ''' holds limitid_list, an array of limit_count pointers to TLIMIT_ID_INFO.
    ''' </summary>
    Private Shared Sub disp_TLIMIT_RSP_LIST(ByVal title As String, ByRef list As TLIMIT_RSP_LIST)

        ' A 256-byte text buffer reused by every dsh_edit_vdval call in this routine. It is freed
        ' at the end.
        Dim str_vd As IntPtr = Runtime.InteropServices.Marshal.AllocCoTaskMem(256)
        formMain.OutLog(Convert.ToString("----- ") + title)

        '
        ' Format Limit Variable
        '
        Dim lmt_idx As Integer
        Dim limit_info As TLIMIT_RSP_INFO = New TLIMIT_RSP_INFO
        Dim limitid_info As TLIMIT_ID_INFO
        Dim lmtid_idx As Integer
        Dim tptr_limit As IntPtr() ' Pointer to limit info address
        Dim tptr_limitid As IntPtr()
        formMain.OutLog("    vid_count= " + list.vid_count.ToString)

        ' Skips the pointer copy entirely when the list is empty.
        If list.vid_count > 0 Then

            ' An upper bound of vid_count - 1 yields exactly vid_count slots for Marshal.Copy.
            tptr_limit = New IntPtr(list.vid_count - 1) {}

            ' Copy from unmanaged to managed memory
            System.Runtime.InteropServices.Marshal.Copy(list.limit_list, tptr_limit, 0, list.vid_count)

            For lmt_idx = 0 To list.vid_count - 1
                limit_info = Runtime.InteropServices.Marshal.PtrToStructure(tptr_limit(lmt_idx), GetType(TLIMIT_RSP_INFO))

                formMain.OutLog("      " + (lmt_idx + 1).ToString + ". vid    = " + limit_info.vid.ToString)
                formMain.OutLog("        units   = " + Runtime.InteropServices.Marshal.PtrToStringAnsi(limit_info.units))
                formMain.OutLog("        format  = " + [LIB].DshGetItemSymbol(limit_info.format))

                ' Values are formatted with the VID's own format code. The lower and upper bounds
                ' below use the same code.
                [LIB].dsh_edit_vdval(str_vd, limit_info.format, limit_info.limit_min, 0)
                formMain.OutLog("        min val = " + Runtime.InteropServices.Marshal.PtrToStringAnsi(str_vd))

                [LIB].dsh_edit_vdval(str_vd, limit_info.format, limit_info.limit_max, 0)
                formMain.OutLog("        max val = " + Runtime.InteropServices.Marshal.PtrToStringAnsi(str_vd))
                formMain.OutLog(" ")

                formMain.OutLog("        limit_count = " + limit_info.limit_count.ToString)

                ' A VID with no limits prints only its header fields.
                If limit_info.limit_count > 0 Then

                    ' Declare pointer variable to array of pointer in unmanaged code
                    tptr_limitid = New IntPtr(limit_info.limit_count - 1) {}

                    ' Copy from unmanaged to managed memory
                    System.Runtime.InteropServices.Marshal.Copy(limit_info.limitid_list, tptr_limitid, 0, limit_info.limit_count)

                    For lmtid_idx = 0 To limit_info.limit_count - 1
                        limitid_info = New TLIMIT_ID_INFO
                        limitid_info = Runtime.InteropServices.Marshal.PtrToStructure(tptr_limitid(lmtid_idx), GetType(TLIMIT_ID_INFO))

                        formMain.OutLog("         limitid  = " + limitid_info.limit_id.ToString)

                        [LIB].dsh_edit_vdval(str_vd, limit_info.format, limitid_info.lowerdb, 0)
                        formMain.OutLog("          lowerdb = " + Runtime.InteropServices.Marshal.PtrToStringAnsi(str_vd))

                        [LIB].dsh_edit_vdval(str_vd, limit_info.format, limitid_info.upperdb, 0)
                        formMain.OutLog("          upperdb = " + Runtime.InteropServices.Marshal.PtrToStringAnsi(str_vd))
                    Next lmtid_idx

                End If
            Next lmt_idx

        End If

        ' Free the output SML-2 buffer
        Runtime.InteropServices.Marshal.FreeCoTaskMem(str_vd)

    End Sub


End Class
