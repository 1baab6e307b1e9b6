''' <summary>
''' Defines reports and exchanges them over stream 2, function 33/34. send_req builds a TRP_LIST of
''' three reports, each with an ID and a list of VIDs, then encodes and sends it and logs it after a
''' successful send. recv_req decodes an incoming list, logs it and always replies with ACK or NAK,
''' and recv_rsp decodes and logs the acknowledge. disp_TRP_LIST walks the unmanaged list for
''' logging, and each TRP_LIST built or decoded here is released with DshFreeTRP_LIST before its
''' method returns.
''' </summary>
Class s2f33_class
    Private Const BUFF_SIZE = 4096

    Private Shared trid_send As Integer = 0
    Private Shared ACK As Integer = 0
    Private Shared NAK As Integer = 1

    ' ----- S2F33 -----
#Region " Primary Message Sent by Equipment to Host "
    Public Shared Function send_req() As Integer
        Dim i_retdata As Integer = 0
        Dim trp_list As New TRP_LIST
        Dim dsh As New DSHMSG
        Dim p_buffer As IntPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)

        comm_lib.set_dshmsg(dsh, 2, 33, 1, p_buffer, BUFF_SIZE)

        ' Three slots are reserved, one for each DshInitTRP_LINK below, at indexes 0, 1 and 2.
        [LIB].DshInitTRP_LIST(trp_list, 3)
        ' Each link gets its slot, an ID and a count matching the DshPutTRP_LINK calls for that
        ' slot: report 10 gets one VID, and reports 100 and 15600 get two each. These report IDs
        ' are the ones s2f35_class links to events.
        [LIB].DshInitTRP_LINK(trp_list, 0, 10, 1)
        [LIB].DshPutTRP_LINK(trp_list, 0, 8192)
        [LIB].DshInitTRP_LINK(trp_list, 1, 100, 2)
        [LIB].DshPutTRP_LINK(trp_list, 1, 8192)
        [LIB].DshPutTRP_LINK(trp_list, 1, 8194)
        [LIB].DshInitTRP_LINK(trp_list, 2, 15600, 2)
        [LIB].DshPutTRP_LINK(trp_list, 2, 8192)
        [LIB].DshPutTRP_LINK(trp_list, 2, 8198)

        Dim ei As Integer = API.DSH_EncodeS2F33(p_buffer, BUFF_SIZE, trp_list, i_retdata)
        If ei = 0 Then
            dsh.length = i_retdata
            ei = HSMS.D_SendRequest(comm_lib.dvno, dsh, trid_send)
            If ei = 0 Then
                ' The list is logged only when the send succeeded.
                disp_TRP_LIST("S2F33 sent", trp_list)
            Else
                formMain.OutLog("      S2F33 send request error")
            End If
        Else
            formMain.OutLog("    S2F33 Send - Encode Error")
        End If

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(p_buffer)
        ' Freed only after logging, because disp_TRP_LIST reads the unmanaged memory the list
        ' points to.
        [LIB].DshFreeTRP_LIST(trp_list)

        Return ei
    End Function

    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim i_retdata As Integer = 0
        Dim trp_list As New TRP_LIST

        formMain.OutLog("----- S2F33 rcvd")
        Dim ei As Integer = API.DSH_DecodeS2F33(smsg.buffer, smsg.length, trp_list)
        Dim cmdack As Integer
        If ei = 0 Then
            disp_TRP_LIST("S2F33 rcvd", trp_list)
            cmdack = ACK
        Else
            formMain.OutLog("      DSH_DecodeS2F34() error")
            cmdack = NAK
        End If

        ' The reply goes out even after a decode failure, carrying NAK, and ei is overwritten, so
        ' the send status is returned.
        Dim dsh As New DSHMSG
        Dim p_buffer As IntPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(dsh, 2, 34, 0, p_buffer, BUFF_SIZE)
        ' The encoder status is not checked; i_retdata, starting at 0, becomes the reply length.
        API.DSH_EncodeS2F34(p_buffer, BUFF_SIZE, cmdack, i_retdata)
        dsh.length = i_retdata
        ei = HSMS.D_SendResponse(dsh, trid)
        formMain.OutLog("----- S2F34 sent")
        formMain.OutLog("      ack = " & cmdack.ToString)

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(p_buffer)

        [LIB].DshFreeTRP_LIST(trp_list)
        Return ei
    End Function

    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ack As Integer = 0
        Dim ei As Integer = API.DSH_DecodeS2F34(smsg.buffer, smsg.length, ack)
        If ei = 0 Then
            formMain.OutLog("----- S2F34 rcvd")
            formMain.OutLog("      ack  = " & ack.ToString)
        End If

        Return ei
    End Function

#End Region

    ''' <summary>
    ''' list.rp_list is read as list.count pointers to TRP_LINK, and each link's vid_list as
    ''' rp_link.count 32-bit integers; for send_req's list this logs rpid 10 with one VID, then 100
    ''' and 15600 with two each.
    ''' </summary>
    Private Shared Sub disp_TRP_LIST(ByVal title As String, ByRef list As TRP_LIST)

        Dim i As Integer
        Dim rp_link As New TRP_LINK
        formMain.OutLog("----- " & title & " TRP_LIST -----")
        formMain.OutLog("    rp count = " & list.count.ToString)
        If list.count > 0 Then
            Dim ptr_list() As IntPtr = New IntPtr(list.count - 1) {}
            System.Runtime.InteropServices.Marshal.Copy(list.rp_list, ptr_list, 0, list.count)
            For i = 0 To list.count - 1
                rp_link = System.Runtime.InteropServices.Marshal.PtrToStructure(ptr_list(i), GetType(TRP_LINK))
                formMain.OutLog("    " & (i + 1).ToString & " rpid = " & rp_link.rpid.ToString)
                formMain.OutLog("       # of link V = " & rp_link.count.ToString)
                If rp_link.count > 0 Then
                    Dim vid_list() As Integer = New Integer(rp_link.count - 1) {}
                    System.Runtime.InteropServices.Marshal.Copy(rp_link.vid_list, vid_list, 0, rp_link.count)
                    For j As Integer = 0 To rp_link.count - 1
                        formMain.OutLog("       vid = " & vid_list(j).ToString)
                    Next
                End If
            Next
        End If
    End Sub

End Class
