' Sends an S2F15 carrying three fixed equipment-constant values, and answers incoming S2F15
' messages with an S2F16 acknowledge code. send_req builds a TV_VALUE_LIST from ecid_list and the
' VAL_EC_ fields, then encodes and sends it. It then frees the list and both unmanaged blocks.
' recv_req decodes and logs the incoming values, then replies with ACK (0), or NAK (1) if decoding
' failed. recv_rsp decodes the returned code and logs it. Received values are only displayed; they
' are never stored into the VAL_EC_ fields.
Imports System.Runtime.InteropServices

Friend Class s2f15_class

    Private Const BUFF_SIZE As Integer = 4096
    ' for sending S2f15
    Private Shared trid_send As Integer = 0

    ' varibles in S2F15
    Private Shared EC_COUNT As Integer = 3
    Private Shared ecid_list() As UInteger = {&H1, &H4, &H5}

    Private Shared VAL_EC_Mdln As String = "MDLN10"
    Private Shared VAL_EC_InitCommState As Integer = 5
    Private Shared VAL_EC_InitControlState As UShort = &H1

    ''' <summary>
    ''' These are the codes encoded into S2F16: 0 when the incoming S2F15 decodes, and 1 when it
    ''' does not.
    ''' </summary>
    Private Shared ACK As Integer = 0
    Private Shared NAK As Integer = 1

    Public Shared Function send_req() As Integer
        Dim pbuff As IntPtr
        Dim ei As Integer
        Dim var_list As TV_VALUE_LIST
        Dim out_length As Integer = 0
        Dim dmsg As DSHMSG
        ' Scratch block for the U1 and U2 values below, freed at the end together with pbuff.
        Dim tmp_val As IntPtr = Marshal.AllocCoTaskMem(256)

        dmsg = New DSHMSG
        pbuff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        var_list = New TV_VALUE_LIST
        comm_lib.set_dshmsg(dmsg, 2, 15, 1, pbuff, BUFF_SIZE)

        ' The list is built before encoding, so it exists on every path and is freed
        ' unconditionally further down.
        [LIB].DshInitTV_VALUE_LIST(var_list, EC_COUNT)
        [LIB].DshPutTV_VALUE_LIST(var_list, ecid_list(0), HSMS.ICODE_A, [LIB].DshGetStrByteSize(VAL_EC_Mdln), VAL_EC_Mdln)
        ' The U1 control value goes to ecid_list(1) and the U2 communication value to
        ' ecid_list(2), the same placement as in the S2F14 reply.
        [LIB].DshPutTV_VALUE_LIST(var_list, ecid_list(1), HSMS.ICODE_U1, 1, comm_lib.copy_int_to_ptr(tmp_val, VAL_EC_InitControlState))
        [LIB].DshPutTV_VALUE_LIST(var_list, ecid_list(2), HSMS.ICODE_U2, 1, comm_lib.copy_int_to_ptr(tmp_val, VAL_EC_InitCommState))
        ' On success, out_length gives the encoded size that becomes dmsg.length.
        ei = API.DSH_EncodeS2F15(pbuff, BUFF_SIZE, var_list, out_length)

        If ei = 0 Then
            dmsg.length = out_length
            ei = HSMS.D_SendRequest(comm_lib.dvno, dmsg, trid_send)
            If ei = 0 Then
                disp_v_value_list("S2F15 sent", var_list)
            Else
                formMain.OutLog("      S2F15 send request error")
            End If
        Else
            formMain.OutLog("    S2F15 Encode Error")
        End If

        ' Freed whether the encode or the send succeeded or not.
        [LIB].DshFreeTV_VALUE_LIST(var_list)
        Marshal.FreeCoTaskMem(pbuff)
        Marshal.FreeCoTaskMem(tmp_val)
        Return ei
    End Function

    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim pbuff As IntPtr
        Dim tmp_buff() As Integer
        Dim ei As Integer
        Dim var_list As TV_VALUE_LIST
        Dim out_length As Integer = 0
        ReDim tmp_buff(0)

        ' Buffer of current message.
        Dim rspmsg As DSHMSG

        rspmsg = New DSHMSG
        pbuff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' Stream 2, function 16, with the response flag 0; the reply goes back under the received
        ' trid.
        comm_lib.set_dshmsg(rspmsg, 2, 16, 0, pbuff, BUFF_SIZE)
        var_list = New TV_VALUE_LIST


        formMain.OutLog("----- S2F15 rcvd")
        ei = API.DSH_DecodeS2F15(smsg.buffer, smsg.length, var_list)
        If ei = 0 Then
            disp_v_value_list("S2F15 rcvd", var_list)
            ' ACK is sent whenever decoding succeeds; the decoded values themselves are not
            ' examined.
            ei = API.DSH_EncodeS2F16(pbuff, BUFF_SIZE, ACK, out_length)
            If ei = 0 Then
                rspmsg.length = out_length
                ei = HSMS.D_SendResponse(rspmsg, trid)
                If ei = 0 Then
                    formMain.OutLog("----- S2F16 sent")
                    formMain.OutLog("      ACK = " & ACK.ToString())
                Else
                    formMain.OutLog("      D_SendResponse() error ei = " & ei.ToString())
                End If
            Else
                formMain.OutLog("      DSH_EncodeS2F16() error")
            End If
            [LIB].DshFreeTV_VALUE_LIST(var_list)
        Else
            formMain.OutLog("      DSH_DecodeS2F15() error")
            ' On this path, ei comes from D_SendResponse. So if the NAK reply is sent, the method
            ' returns 0 even though decoding failed.
            API.DSH_EncodeS2F16(pbuff, BUFF_SIZE, NAK, out_length)
            rspmsg.length = out_length
            ei = HSMS.D_SendResponse(rspmsg, trid)
            formMain.OutLog("----- S2F16 sent")
            formMain.OutLog("      ACK = " & NAK.ToString())
        End If
        Marshal.FreeCoTaskMem(pbuff)
        Return ei
    End Function

    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        formMain.OutLog("----- S2F16 rcvd")
        Dim rcvd_ack As Integer = 0
        Dim ei As Integer
        ' On success, rcvd_ack receives the code from the reply, for example 0 for ACK or 1 for
        ' NAK under the codes used above.
        ei = API.DSH_DecodeS2F16(smsg.buffer, smsg.length, rcvd_ack)
        If ei = 0 Then
            formMain.OutLog("----- S2F16 rcvd")
            formMain.OutLog("      ack  = " & rcvd_ack.ToString())
        End If
        Return ei
    End Function

    Private Shared Sub disp_v_value_list(ByVal title As String, ByRef list As TV_VALUE_LIST)
        Dim tmp_val As IntPtr
        Dim disp_val As String
        ' The bound list.count - 1 gives exactly list.count slots for the pointers copied below.
        Dim ary(list.count - 1) As IntPtr
        Dim vval As TV_VALUE

        tmp_val = Marshal.AllocCoTaskMem(256)

        Marshal.Copy(list.vv_list, ary, 0, list.count)

        formMain.OutLog("----- " & title)
        For ii As Integer = 0 To list.count - 1
            vval = Marshal.PtrToStructure(ary(ii), GetType(TV_VALUE))
            ' Each value is formatted by its format code into the 256-byte tmp_val block and read
            ' back as an ANSI string.
            [LIB].dsh_edit_vdval(tmp_val, vval.format, vval.value, Nothing)
            disp_val = Marshal.PtrToStringAnsi(tmp_val)
            formMain.OutLog("      " & (ii + 1).ToString() & " " & disp_val)
        Next
        Marshal.FreeCoTaskMem(tmp_val)
    End Sub

End Class
