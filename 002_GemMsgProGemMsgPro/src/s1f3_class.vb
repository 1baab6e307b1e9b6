' Builds, sends, receives and logs S1F3 status-variable requests and their S1F4 replies, using the
' DSH encode/decode API and the HSMS send calls. send_req encodes the fixed three-ID svid_list
' into an unmanaged buffer and sends it as a request. recv_req decodes an incoming request and
' answers with the same three fixed values. When the request fails to decode, it answers with an
' empty list instead. recv_rsp decodes a received reply and logs it. At each step, a result of 0
' is what lets the next step run, and each method frees its CoTaskMem blocks before returning.
Imports System.Runtime.InteropServices

Friend Class s1f3_class

    Private Const BUFF_SIZE As Integer = 4096
    ' for sending S1f3
    Private Shared trid_send As Integer = 0

    ' varibles in S1F4
    Private Shared SV_COUNT As Integer = 3
    ''' <summary>
    ''' disp_vid_list logs these IDs in decimal, so &amp;H2000 appears as 8192 and &amp;H2002 as
    ''' 8194.
    ''' </summary>
    Private Shared svid_list() As UInteger = {&H2000, &H2001, &H2002}

    Private Shared VAL_SV_Clock As String = "2013070610000023"
    ''' <summary>
    ''' Sent as a U2 item, while VAL_SV_ControlState is sent as U1. Both go through copy_int_to_ptr
    ''' into the same tmp_val block in recv_req.
    ''' </summary>
    Private Shared VAL_SV_CommunicationState As Integer = 5
    Private Shared VAL_SV_ControlState As UShort = &H1

    Public Shared Function send_req() As Integer
        Dim pbuff As IntPtr
        Dim ei As Integer
        Dim out_length As Integer = 0
        Dim dmsg As DSHMSG

        dmsg = New DSHMSG
        pbuff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' Stream 1, function 3. In these classes, requests pass 1 as the third argument and
        ' responses pass 0. pbuff is handed to the message and freed only after the send has
        ' returned.
        comm_lib.set_dshmsg(dmsg, 1, 3, 1, pbuff, BUFF_SIZE)

        ' message preparation
        ei = API.DSH_EncodeS1F3(pbuff, BUFF_SIZE, svid_list, SV_COUNT, out_length)

        If ei = 0 Then
            ' Only the out_length bytes written by the encoder form the message body; BUFF_SIZE is
            ' just the capacity.
            dmsg.length = out_length
            ei = HSMS.D_SendRequest(comm_lib.dvno, dmsg, trid_send)
            formMain.OutLog("----- S1F3 sent ei = " & ei.ToString())
            If ei = 0 Then
                disp_vid_list("S1F3 sent", svid_list, SV_COUNT)
            Else
                formMain.OutLog("      S1F3 send request error")
            End If
        Else
            formMain.OutLog("    S1F3 Encode Error")
        End If

        ' Reached on success and on both failure paths. ei holds the code of whichever step failed
        ' first, encode or send.
        Marshal.FreeCoTaskMem(pbuff)
        Return ei
    End Function

    ''' <summary>
    ''' Receive S1f3.
    ''' </summary>
    ''' <param name="smsg">Recieved message.</param>
    ''' <param name="trid">Tranmsit ID.</param>
    ''' <returns>Return code.</returns>
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim pbuff As IntPtr
        Dim tmp_buff() As Integer
        Dim ei As Integer
        Dim var_list As TV_VALUE_LIST
        Dim out_length As Integer = 0

        ' Buffer of current message.
        Dim rspmsg As DSHMSG
        ' An upper bound of 255 gives 256 slots, which matches the capacity 256 passed to
        ' DSH_DecodeS1F3. svid_count reports how many slots were filled.
        Dim rcvd_svid_list(255) As UInteger
        Dim svid_count As Integer = 0

        Dim tmp_val As IntPtr
        ' A single 256-byte scratch block, reused for both numeric values put below.
        tmp_val = Marshal.AllocCoTaskMem(256)
        ReDim tmp_buff(0)

        rspmsg = New DSHMSG
        pbuff = Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(rspmsg, 1, 4, 0, pbuff, BUFF_SIZE)

        var_list = New TV_VALUE_LIST
        ' Get current status value list from GEM.
        ei = API.DSH_DecodeS1F3(smsg.buffer, smsg.length, rcvd_svid_list, 256, svid_count)
        If ei = 0 Then
            ' The reply does not depend on the IDs that were asked for: the same three fixed
            ' values are sent whatever the request lists.
            disp_vid_list("S1F3_rcvd", rcvd_svid_list, svid_count)

            ' Sized for SV_COUNT (3) entries, matching the three puts that follow.
            [LIB].DshInitTV_VALUE_LIST(var_list, SV_COUNT)
            [LIB].DshPutTV_VALUE_LIST(var_list, svid_list(0), HSMS.ICODE_A, [LIB].DshGetStrByteSize(VAL_SV_Clock), VAL_SV_Clock)
            ' The entries are not put in svid_list order: index 2 receives the U2 communication
            ' value and index 1 the U1 control value.
            [LIB].DshPutTV_VALUE_LIST(var_list, svid_list(2), HSMS.ICODE_U2, 1, comm_lib.copy_int_to_ptr(tmp_val, VAL_SV_CommunicationState))
            [LIB].DshPutTV_VALUE_LIST(var_list, svid_list(1), HSMS.ICODE_U1, 1, comm_lib.copy_int_to_ptr(tmp_val, VAL_SV_ControlState))
            ei = API.DSH_EncodeS1F4(pbuff, BUFF_SIZE, var_list, out_length)
            If ei = 0 Then
                rspmsg.length = out_length
                ei = HSMS.D_SendResponse(rspmsg, trid)
                If ei = 0 Then
                    disp_v_value_list("S1F4 sent", var_list)
                Else
                    formMain.OutLog("      D_SendResponse() error ei = " & ei.ToString())
                End If
            Else
                formMain.OutLog("      DSH_EncodeS1F4() error")
            End If
            ' Only this branch initialised the list, and it is released whether the encode or the
            ' send succeeded or not.
            [LIB].DshFreeTV_VALUE_LIST(var_list)
        Else
            formMain.OutLog("----- S1F3 rcvd")
            formMain.OutLog("      DSH_DecodeS1F4() error")
            ' The reply is an L item with zero entries, put straight into rspmsg. Its send result
            ' is only logged, so ei keeps the decode error code.
            send_s1f3_error_rsp(rspmsg, trid)
        End If
        Marshal.FreeCoTaskMem(pbuff)
        Marshal.FreeCoTaskMem(tmp_val)
        Return ei
    End Function

    Private Shared Sub send_s1f3_error_rsp(ByRef rmsg As DSHMSG, ByVal trid As Integer)
        HSMS.D_PutItem(rmsg, HSMS.ICODE_L, IntPtr.Zero, 0)
        Dim ei As Integer = HSMS.D_SendResponse(rmsg, trid)
        formMain.OutLog("     sent L-0, ei = " & ei.ToString())
    End Sub

    ''' <summary>
    ''' Receive S1f4.
    ''' </summary>
    ''' <param name="smsg">Received message.</param>
    ''' <param name="trid">Tranmsit ID.</param>
    ''' <returns>Return code.</returns>
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        formMain.OutLog("----- S1F4 rcvd")
        Dim var_list As TV_VALUE_LIST
        Dim ei As Integer
        var_list = New TV_VALUE_LIST
        ei = API.DSH_DecodeS1F4(smsg.buffer, smsg.length, var_list)
        If ei = 0 Then
            disp_v_value_list("S1F4 rcvd", var_list)
        Else
            formMain.OutLog("----- S1F4 rcvd ei = " & ei.ToString())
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
        ' For list.count = 3, this gives indices 0 to 2. vv_list holds list.count native pointers,
        ' one per TV_VALUE.
        Dim ary(list.count - 1) As IntPtr
        Dim vval As TV_VALUE

        tmp_val = Marshal.AllocCoTaskMem(256)

        Marshal.Copy(list.vv_list, ary, 0, list.count)

        formMain.OutLog("----- " & title & "-----")
        For ii As Integer = 0 To list.count - 1
            vval = Marshal.PtrToStructure(ary(ii), GetType(TV_VALUE))
            ' Formats the value according to its format code into tmp_val. The text is then read
            ' back as an ANSI string.
            [LIB].dsh_edit_vdval(tmp_val, vval.format, vval.value, Nothing)
            disp_val = Marshal.PtrToStringAnsi(tmp_val)
            formMain.OutLog("      " & (ii + 1).ToString() & " " & disp_val)
        Next
        Marshal.FreeCoTaskMem(tmp_val)
    End Sub
End Class
