' Sends, answers and logs the S2F45/S2F46 pair, whose payload assigns lower and upper bounds to
' numbered limits under each variable ID. send_req builds a TLIMIT_LIST with two entries, VID 8303
' in U2 format with limit IDs 11, 22 and 33 and VID 8305 in U4 format with limit ID 55, then
' encodes it into a native buffer and sends it as a request. recv_req decodes an incoming S2F45
' and replies on every path with an S2F46 of fixed codes; recv_rsp decodes such a reply. Two
' private routines log both structures by walking their nested native pointer arrays.
Imports System.Runtime.InteropServices

Friend Class s2f45_class

    Private Const BUFF_SIZE As Integer = 4096
    Private Shared trid_send As Integer = 0
    ''' <summary>
    ''' LIMIT_COUNT sizes the outer list and each ID count sizes its VID entry; each must equal the
    ''' number of matching Put calls in send_req.
    ''' </summary>
    Private Shared LIMIT_COUNT As Integer = 2
    Private Shared LIMIT_1_ID_COUNT As Integer = 3
    ''' <summary>
    ''' Each limit ID under VID 8303 has its own range: 11 spans 10 to 50, 22 spans 51 to 70 and 33
    ''' spans 71 to 100, so the three ranges do not overlap.
    ''' </summary>
    Private Shared LIMIT_1_ID_1 As Integer = 11
    Private Shared LMTID_1_1_LOWER As UInt16 = 10
    Private Shared LMTID_1_1_UPPER As UInt16 = 50
    Private Shared LIMIT_1_ID_2 As Integer = 22
    Private Shared LMTID_1_2_LOWER As UInt16 = 51
    Private Shared LMTID_1_2_UPPER As UInt16 = 70
    Private Shared LIMIT_1_ID_3 As Integer = 33
    Private Shared LMTID_1_3_LOWER As UInt16 = 71
    Private Shared LMTID_1_3_UPPER As UInt16 = 100
    Private Shared LIMIT_2_ID_COUNT As Integer = 1
    ''' <summary>
    ''' The single limit for VID 8305, ID 55, spans 40 to 300.
    ''' </summary>
    Private Shared LIMIT_2_ID_1 As Integer = 55
    Private Shared LMTID_2_1_LOWER As Integer = 40
    Private Shared LMTID_2_1_UPPER As Integer = 300

    ''' <summary>
    ''' VLAACK heads every S2F46 reply; LVACK1 and LVACK2 are each passed both to
    ''' DshInitTLIMIT_ERR_INFO and as the per-limit code for VIDs 8303 and 8305.
    ''' </summary>
    Private Shared VLAACK As Integer = 0
    Private Shared LVACK1 As Integer = 1
    Private Shared LVACK2 As Integer = 3

    ''' <summary>
    ''' Returns 0 only if encoding and sending both succeed, otherwise the failing step's code;
    ''' nothing is sent after an encode error.
    ''' </summary>
    Shared Function send_req() As Integer
        Dim buf As IntPtr
        Dim dwRc As Integer
        Dim len As Integer = 0
        Dim list_info As TLIMIT_LIST
        Dim info As TLIMIT_INFO
        ' These two 16-byte native buffers hold one lower and one upper value at a time and are
        ' refilled for every limit ID, so each DshPutTLIMIT_INFO call must take its values before
        ' the next copy_int_to_ptr overwrites them.
        Dim LowerBuf As IntPtr = Marshal.AllocCoTaskMem(16)
        Dim UpperBuf As IntPtr = Marshal.AllocCoTaskMem(16)
        Dim smsg As DSHMSG = New DSHMSG
        list_info = New TLIMIT_LIST()
        info = New TLIMIT_INFO
        buf = Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(smsg, 2, 45, 1, buf, BUFF_SIZE)

        DshInitTLIMIT_LIST(list_info, LIMIT_COUNT)
        ' The last argument, 3, must equal the three DshPutTLIMIT_INFO calls below.
        DshInitTLIMIT_INFO(info, 8303, HSMS.ICODE_U2, 1, LIMIT_1_ID_COUNT)

        ' The upper value is passed before the lower one; for ID 11 that is 50, then 10.
        DshPutTLIMIT_INFO(info, LIMIT_1_ID_1, comm_lib.copy_int_to_ptr(UpperBuf, LMTID_1_1_UPPER), comm_lib.copy_int_to_ptr(LowerBuf, LMTID_1_1_LOWER))
        DshPutTLIMIT_INFO(info, LIMIT_1_ID_2, comm_lib.copy_int_to_ptr(UpperBuf, LMTID_1_2_UPPER), comm_lib.copy_int_to_ptr(LowerBuf, LMTID_1_2_LOWER))

        DshPutTLIMIT_INFO(info, LIMIT_1_ID_3, comm_lib.copy_int_to_ptr(UpperBuf, LMTID_1_3_UPPER), comm_lib.copy_int_to_ptr(LowerBuf, LMTID_1_3_LOWER))

        DshPutTLIMIT_LIST(list_info, info)
        ' info is freed after being appended and then re-initialised for the second VID, so each
        ' entry must go through Init, Put, append and Free in that order.
        DshFreeTLIMIT_INFO(info)
        DshInitTLIMIT_INFO(info, 8305, HSMS.ICODE_U4, 1, LIMIT_2_ID_COUNT)

        DshPutTLIMIT_INFO(info, LIMIT_2_ID_1, comm_lib.copy_int_to_ptr(UpperBuf, LMTID_2_1_UPPER), comm_lib.copy_int_to_ptr(LowerBuf, LMTID_2_1_LOWER))
        DshPutTLIMIT_LIST(list_info, info)
        DshFreeTLIMIT_INFO(info)
        ' On success len receives the encoded size, which becomes the message length.
        dwRc = DSH_EncodeS2F45(buf, BUFF_SIZE, list_info, len)

        If dwRc = 0 Then
            smsg.length = len
            dwRc = D_SendRequest(comm_lib.dvno, smsg, trid_send)
            If dwRc = 0 Then
                disp_S2F45("S2F45 sent", list_info)
            Else
                formMain.OutLog("      S2F45 send request error")
            End If
        Else
            formMain.OutLog("    S2F45 Send - Encode Error")
        End If

        ' Every buffer and the list are released on every path, and only after the send, since
        ' smsg points into buf.
        Marshal.FreeCoTaskMem(buf)
        Marshal.FreeCoTaskMem(LowerBuf)
        Marshal.FreeCoTaskMem(UpperBuf)
        DshFreeTLIMIT_LIST(list_info)

        Return dwRc

    End Function
    ''' <summary>
    ''' Replies to every request, even one that fails to decode, and returns the D_SendResponse
    ''' code, so a decode failure shows only in the log.
    ''' </summary>
    Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim erinfo As TLIMIT_ERR_INFO
        Dim erlist As TLIMIT_ERR_LIST
        Dim list_info As TLIMIT_LIST
        Dim dwRc, len As Integer
        len = 0

        list_info = New TLIMIT_LIST()

        dwRc = DSH_DecodeS2F45(smsg.buffer, smsg.length, list_info)
        If dwRc = 0 Then
            disp_S2F45("S2F45 rcvd", list_info)
            DshFreeTLIMIT_LIST(list_info)
        Else
            formMain.OutLog("----- S2F45 rcvd")
            formMain.OutLog("      DSH_DecodeS2F45() error")
        End If

        Dim buf As IntPtr

        erlist = New TLIMIT_ERR_LIST()
        erinfo = New TLIMIT_ERR_INFO
        ' Send S2F46 Response
        Dim imsg As DSHMSG = New DSHMSG


        buf = Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(imsg, 2, 46, 0, buf, BUFF_SIZE)

        ' The reply is fixed, not derived from the request: VLAACK 0 and two VID entries, 8303
        ' with LVACK1 listing limit 11 with code 1, and 8305 with LVACK2 listing limit 55 with
        ' code 3; the count 2 matches the two appends.
        DshInitTLIMIT_ERR_LIST(erlist, VLAACK, 2)
        DshInitTLIMIT_ERR_INFO(erinfo, 8303, LVACK1, 1)
        DshPutTLIMIT_ERR_ID(erinfo, LIMIT_1_ID_1, LVACK1)
        DshPutTLIMIT_ERR_LIST(erlist, erinfo)
        DshFreeTLIMIT_ERR_INFO(erinfo)
        DshInitTLIMIT_ERR_INFO(erinfo, 8305, LVACK2, 1)
        DshPutTLIMIT_ERR_ID(erinfo, LIMIT_2_ID_1, LVACK2)
        DshPutTLIMIT_ERR_LIST(erlist, erinfo)
        DshFreeTLIMIT_ERR_INFO(erinfo)
        DSH_EncodeS2F46(buf, BUFF_SIZE, erlist, len)
        imsg.length = len
        ' The response carries the trid received with the request.
        dwRc = HSMS.D_SendResponse(imsg, trid)
        disp_TLIMIT_ERR("S2F46 sent", erlist)

        Marshal.FreeCoTaskMem(buf)
        DshFreeTLIMIT_ERR_LIST(erlist)

        Return dwRc
    End Function
    ''' <summary>
    ''' Returns the decode code; erlist is freed only after a successful decode.
    ''' </summary>
    Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim dwRc As Integer
        Dim erlist As TLIMIT_ERR_LIST

        erlist = New TLIMIT_ERR_LIST()

        dwRc = DSH_DecodeS2F46(smsg.buffer, smsg.length, erlist)
        If dwRc = 0 Then
            disp_TLIMIT_ERR("S2F46 rcvd", erlist)
            DshFreeTLIMIT_ERR_LIST(erlist)
        Else
            formMain.OutLog("----- S2F46 rcvd")
            formMain.OutLog("      DSH_DecodeS2F46()")
        End If

        Return dwRc
    End Function
    ''' <summary>
    ''' limit_list holds vid_count pointers to TLIMIT_INFO, and each of those holds limit_count
    ''' pointers to TLIMIT_ID_INFO in limitid_list; both levels are copied into managed IntPtr
    ''' arrays before marshalling.
    ''' </summary>
    Private Shared Sub disp_S2F45(ByVal title As String, ByRef list As TLIMIT_LIST)
        Dim buf As IntPtr = Marshal.AllocCoTaskMem(256)
        Dim i, j, ids_count, upper_count, lower_count As Integer

        Dim info As TLIMIT_INFO = New TLIMIT_INFO
        Dim ids(), lmtids() As IntPtr
        Dim lmt_id_info As TLIMIT_ID_INFO

        formMain.OutLog(Convert.ToString("----- ") + title)
        formMain.OutLog("    vid_count= " + list.vid_count.ToString)

        If list.vid_count > 0 Then
            ReDim ids(list.vid_count - 1)
            Marshal.Copy(list.limit_list, ids, 0, list.vid_count)

            For i = 0 To list.vid_count - 1
                info = Marshal.PtrToStructure(ids(i), GetType(TLIMIT_INFO))
                formMain.OutLog("      ".ToString + (i + 1).ToString + ". vid    = " + info.vid.ToString)
                formMain.OutLog("       limitid_count = " + info.limit_count.ToString)
                If info.limit_count > 0 Then
                    ReDim lmtids(info.limit_count - 1)
                    Marshal.Copy(info.limitid_list, lmtids, 0, info.limit_count)

                    For j = 0 To info.limit_count - 1
                        lmt_id_info = New TLIMIT_ID_INFO
                        lmt_id_info = Marshal.PtrToStructure(lmtids(j), GetType(TLIMIT_ID_INFO))
                        formMain.OutLog("        limitid = " + lmt_id_info.limit_id.ToString)
                        ' The parent entry's format drives the rendering of both bounds, and the
                        ' shared 256-byte buf is logged right after each render because the next
                        ' call overwrites it.
                        dsh_edit_vdval(buf, info.format, lmt_id_info.lowerdb, 0)
                        formMain.OutLog("        lowerdb = " + Marshal.PtrToStringAnsi(buf))
                        dsh_edit_vdval(buf, info.format, lmt_id_info.upperdb, 0)
                        formMain.OutLog("        upperdb = " + Marshal.PtrToStringAnsi(buf))

                    Next
                End If
            Next
        End If

        Marshal.FreeCoTaskMem(buf)
    End Sub
    ''' <summary>
    ''' Each TLIMIT_ERR_INFO holds limit_id and limitack as parallel Integer arrays of lmt_count
    ''' entries, so index j pairs a limit ID with its code; for the reply built in recv_req this
    ''' logs limit 11 with 1 under VID 8303, then limit 55 with 3 under VID 8305.
    ''' </summary>
    Private Shared Sub disp_TLIMIT_ERR(ByVal title As String, ByRef erlist As TLIMIT_ERR_LIST)
        Dim ids(), errid As IntPtr
        Dim ack() As Integer
        Dim i, j, count As Integer
        Dim erinfo As TLIMIT_ERR_INFO = New TLIMIT_ERR_INFO

        formMain.OutLog(Convert.ToString("----- ") + title)
        formMain.OutLog("    vlaack    = " + erlist.vlaack.ToString)
        formMain.OutLog("    err_count = " + erlist.err_count.ToString)

        If erlist.err_count > 0 Then
            ReDim ids(erlist.err_count - 1)
            Marshal.Copy(erlist.limit_list, ids, 0, erlist.err_count)

            For i = 0 To erlist.err_count - 1
                erinfo = Marshal.PtrToStructure(ids(i), GetType(TLIMIT_ERR_INFO))
                formMain.OutLog("      ".ToString + (i + 1).ToString + ". vid    = " + erinfo.vid.ToString)
                formMain.OutLog("         lvack   = " + erinfo.lvack.ToString)
                formMain.OutLog("         id count= " + erinfo.lmt_count.ToString)
                If erinfo.lmt_count > 0 Then
                    Dim limit_id(), limitack() As Integer

                    ReDim limit_id(erinfo.lmt_count - 1)
                    ReDim limitack(erinfo.lmt_count - 1)
                    Marshal.Copy(erinfo.limit_id, limit_id, 0, erinfo.lmt_count)
                    Marshal.Copy(erinfo.limitack, limitack, 0, erinfo.lmt_count)

                    For j = 0 To erinfo.lmt_count - 1
                        formMain.OutLog("           limit_id  = " + limit_id(j).ToString)
                        formMain.OutLog("           limit_ack = " + limitack(j).ToString)
                    Next
                End If
            Next
        End If
    End Sub
End Class
