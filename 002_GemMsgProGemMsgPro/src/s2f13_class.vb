' Requests equipment-constant values with S2F13 and answers incoming S2F13 requests with an S2F14
' value list, using the DSH encode/decode API and the HSMS send calls. send_req encodes the fixed
' ecid_list and sends it. recv_req decodes the requested IDs and logs them. It then replies with
' three fixed values, or with an empty list if decoding failed. recv_rsp decodes an S2F14 and logs
' it, then frees it. A result of 0 from each call gates the next step, and every CoTaskMem block a
' method allocates is freed before it returns.
Imports System.Runtime.InteropServices

Friend Class s2f13_class

    Private Const BUFF_SIZE As Integer = 4096
    ' for sending S2f13
    Private Shared trid_send As Integer = 0

    ' varibles in S2F13 and S2F14
    Private Shared EC_COUNT As Integer = 3
    ''' <summary>
    ''' Logged in decimal as 1, 4 and 5.
    ''' </summary>
    Private Shared ecid_list() As UInteger = {&H1, &H4, &H5}

    Private Shared VAL_EC_Mdln As String = "MDLN10"
    Private Shared VAL_EC_InitCommState As Integer = 5
    Private Shared VAL_EC_InitControlState As UShort = &H1

    Public Shared Function send_req() As Integer
        Dim pbuff As IntPtr
        Dim ei As Integer
        Dim out_length As Integer = 0
        Dim dmsg As DSHMSG

        dmsg = New DSHMSG
        pbuff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' Stream 2, function 13, with 1 as the request flag used throughout these classes.
        comm_lib.set_dshmsg(dmsg, 2, 13, 1, pbuff, BUFF_SIZE)

        ' message preparation
        ei = API.DSH_EncodeS2F13Ext(pbuff, BUFF_SIZE, ecid_list, EC_COUNT, out_length)
        ' Sending is attempted only when encoding returned 0. Otherwise the encoder's error code
        ' is returned unchanged.
        If ei = 0 Then
            dmsg.length = out_length
            ei = HSMS.D_SendRequest(comm_lib.dvno, dmsg, trid_send)
            formMain.OutLog("----- S2F13 sent ei = " & ei.ToString())
            If ei = 0 Then
                disp_vid_list("S2F13 sent", ecid_list, EC_COUNT)
            Else
                formMain.OutLog("      S2F13 send request error")
            End If
        Else
            formMain.OutLog("    S2F13 Encode Error")
        End If
        ' Freed after the send on every path. ei reports the first failing step.
        Marshal.FreeCoTaskMem(pbuff)
        Return ei
    End Function

    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim pbuff As IntPtr
        Dim tmp_buff() As Integer
        Dim ei As Integer
        Dim var_list As TV_VALUE_LIST
        Dim out_length As Integer = 0

        ' Buffer of current message.
        Dim rspmsg As DSHMSG
        Dim rcvd_ecid_list() As UInteger
        ' 256 slots (indices 0 to 255), matching the capacity passed to DSH_DecodeS2F13Ext.
        ' ecid_count is set to the number actually decoded.
        ReDim rcvd_ecid_list(255)
        Dim ecid_count As Integer
        ecid_count = 0

        ' Scratch block shared by the two numeric values put below, and freed at the end together
        ' with pbuff.
        Dim tmp_val As IntPtr = Marshal.AllocCoTaskMem(256)

        ReDim tmp_buff(0)

        rspmsg = New DSHMSG
        pbuff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(rspmsg, 2, 14, 0, pbuff, BUFF_SIZE)
        var_list = New TV_VALUE_LIST

        ' Get current status value list from GEM.
        ei = API.DSH_DecodeS2F13Ext(smsg.buffer, smsg.length, rcvd_ecid_list, 256, ecid_count)
        If ei = 0 Then
            ' The reply values are fixed and independent of the ECIDs that were received.
            disp_vid_list("S2F13_rcvd", rcvd_ecid_list, ecid_count)

            ' Sized for EC_COUNT (3) entries; one put follows for each entry.
            [LIB].DshInitTV_VALUE_LIST(var_list, EC_COUNT)
            [LIB].DshPutTV_VALUE_LIST(var_list, ecid_list(0), HSMS.ICODE_A, [LIB].DshGetStrByteSize(VAL_EC_Mdln), VAL_EC_Mdln)
            [LIB].DshPutTV_VALUE_LIST(var_list, ecid_list(1), HSMS.ICODE_U1, 1, comm_lib.copy_int_to_ptr(tmp_val, VAL_EC_InitControlState))
            [LIB].DshPutTV_VALUE_LIST(var_list, ecid_list(2), HSMS.ICODE_U2, 1, comm_lib.copy_int_to_ptr(tmp_val, VAL_EC_InitCommState))
            ei = API.DSH_EncodeS2F14(pbuff, BUFF_SIZE, var_list, out_length)
            If ei = 0 Then
                rspmsg.length = out_length
                ei = HSMS.D_SendResponse(rspmsg, trid)
                If ei = 0 Then
                    disp_v_value_list("S2F14 sent", var_list)
                Else
                    formMain.OutLog("      D_SendResponse() error ei = " & ei.ToString())
                End If
            Else
                formMain.OutLog("      DSH_EncodeS2F14() error")
            End If
            ' Released once the encode or send has finished, whichever way it went. The list
            ' exists only in this branch.
            [LIB].DshFreeTV_VALUE_LIST(var_list)
        Else
            formMain.OutLog("----- S2F13 rcvd")
            formMain.OutLog("      DSH_DecodeS2F14() error")
            ' The reply is an empty list. The decode error code remains the return value, and the
            ' result of this send is only logged.
            send_s2f13_error_rsp(rspmsg, trid)
        End If
        Marshal.FreeCoTaskMem(pbuff)
        Marshal.FreeCoTaskMem(tmp_val)
        Return ei
    End Function

    Private Shared Sub send_s2f13_error_rsp(ByRef rmsg As DSHMSG, ByVal trid As Integer)
        HSMS.D_PutItem(rmsg, HSMS.ICODE_L, IntPtr.Zero, 0)
        Dim ei As Integer = HSMS.D_SendResponse(rmsg, trid)
        formMain.OutLog("     sent L-0, ei = " & ei.ToString())
    End Sub

    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim var_list As TV_VALUE_LIST
        Dim ei As Integer
        var_list = New TV_VALUE_LIST
        ' The decoded list is freed only when decoding succeeds.
        ei = API.DSH_DecodeS2F14(smsg.buffer, smsg.length, var_list)
        If ei = 0 Then
            disp_v_value_list("S2F14 rcvd", var_list)
            [LIB].DshFreeTV_VALUE_LIST(var_list)
        Else
            formMain.OutLog("----- S2F14 rcvd ei = " & ei.ToString())
        End If
        Return ei
    End Function

    Private Shared Sub disp_vid_list(ByVal title As String, ByVal vid_list() As UInteger, ByVal count As Integer)
        formMain.OutLog("----- " & title & "-----")
        For totsmp As Integer = 0 To count - 1
            formMain.OutLog("      " & (totsmp + 1).ToString() & ". " & vid_list(totsmp).ToString())
        Next
    End Sub

    Private Shared Sub disp_v_value_list(ByVal title As String, ByRef list As TV_VALUE_LIST)
        Dim tmp_val As IntPtr
        Dim disp_val As String
        ' Sized to list.count; for 3 entries, this gives IntPtr indices 0 to 2.
        Dim ary(list.count - 1) As IntPtr
        Dim vval As TV_VALUE

        tmp_val = Marshal.AllocCoTaskMem(256)

        ' Copies the native pointer array into managed memory so that each TV_VALUE can be
        ' marshaled on its own.
        Marshal.Copy(list.vv_list, ary, 0, list.count)

        formMain.OutLog("----- " & title & "-----")
        For ii As Integer = 0 To list.count - 1
            vval = Marshal.PtrToStructure(ary(ii), GetType(TV_VALUE))
            ' Writes the formatted text of one value into the 256-byte tmp_val block, which is
            ' then read as ANSI.
            [LIB].dsh_edit_vdval(tmp_val, vval.format, vval.value, Nothing)
            disp_val = Marshal.PtrToStringAnsi(tmp_val)
            formMain.OutLog("      " & (ii + 1).ToString() & " " & disp_val)
        Next
        Marshal.FreeCoTaskMem(tmp_val)
    End Sub
End Class
