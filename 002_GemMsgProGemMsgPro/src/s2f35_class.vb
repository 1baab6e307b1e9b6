''' <summary>
''' Links events to reports over stream 2, function 35/36. send_req builds a TCE_LIST of three
''' links: event 2 to report 10, event 100 to report 100 and event 15600 to report 15600. It then
''' encodes, sends and logs the list. recv_req decodes an incoming list, logs it and always replies
''' with ACK or NAK, while recv_rsp decodes and logs the acknowledge. The report IDs are the ones
''' s2f33_class.send_req defines, and the event IDs are the ones s2f37_class lists, so a change here
''' needs matching changes there.
''' </summary>
Class s2f35_class
    Private Const BUFF_SIZE = 4096

    Private Shared trid_send As Integer = 0
    Private Shared ACK As Integer = 0
    Private Shared NAK As Integer = 1

    ' ----- S2F35 -----
#Region " Primary Message Sent by Equipment to Host "
    Public Shared Function send_req() As Integer
        Dim i_retdata As Integer = 0
        Dim tce_list As New TCE_LIST
        Dim dsh As New DSHMSG
        Dim p_buffer As IntPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)

        comm_lib.set_dshmsg(dsh, 2, 35, 1, p_buffer, BUFF_SIZE)
        ' Three slots are filled at indexes 0 to 2; each DshInitTCE_LINK gives an event ID and a
        ' count of 1, matching the single DshPutTCE_LINK that follows it.
        [LIB].DshInitTCE_LIST(tce_list, 3)
        [LIB].DshInitTCE_LINK(tce_list, 0, 2, 1)
        [LIB].DshPutTCE_LINK(tce_list, 0, 10)
        [LIB].DshInitTCE_LINK(tce_list, 1, 100, 1)
        [LIB].DshPutTCE_LINK(tce_list, 1, 100)
        [LIB].DshInitTCE_LINK(tce_list, 2, 15600, 1)
        [LIB].DshPutTCE_LINK(tce_list, 2, 15600)

        Dim ei As Integer = API.DSH_EncodeS2F35(p_buffer, BUFF_SIZE, tce_list, i_retdata)
        If ei = 0 Then
            dsh.length = i_retdata
            ei = HSMS.D_SendRequest(comm_lib.dvno, dsh, trid_send)
            If ei = 0 Then
                ' The list is logged only after a successful send.
                disp_TCE_LIST("S2F35 sent", tce_list)
            Else
                formMain.OutLog("      S2F35 send request error")
            End If
        Else
            formMain.OutLog("    S2F35 Send - Encode Error")
        End If

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(p_buffer)
        ' Freed after logging, because disp_TCE_LIST reads the unmanaged memory the list points
        ' to.
        [LIB].DshFreeTCE_LIST(tce_list)
        Return ei
    End Function
    ''' <summary>
    ''' A decode failure still gets a reply, carrying NAK, and the returned status comes from the
    ''' send, not the decode.
    ''' </summary>
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim i_retdata As Integer = 0
        Dim tce_list As New TCE_LIST

        formMain.OutLog("----- S2F35 rcvd")
        Dim ei As Integer = API.DSH_DecodeS2F35(smsg.buffer, smsg.length, tce_list)
        Dim cmdack As Integer
        If ei = 0 Then
            disp_TCE_LIST("S2F35 rcvd", tce_list)
            cmdack = ACK
        Else
            formMain.OutLog("      DSH_DecodeS2F36() error")
            cmdack = NAK
        End If

        Dim dsh As New DSHMSG
        Dim p_buffer As IntPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(dsh, 2, 36, 0, p_buffer, BUFF_SIZE)
        ' The encoder status is not checked; the reply length is whatever it leaves in i_retdata,
        ' which starts at 0.
        API.DSH_EncodeS2F36(p_buffer, BUFF_SIZE, cmdack, i_retdata)
        dsh.length = i_retdata
        ei = HSMS.D_SendResponse(dsh, trid)
        formMain.OutLog("----- S2F36 sent")
        formMain.OutLog("      ack = " & cmdack.ToString)

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(p_buffer)
        ' The decoded list is freed on both paths, after the reply has been sent.
        [LIB].DshFreeTCE_LIST(tce_list)
        Return ei

    End Function
    ''' <summary>
    ''' Only a successful decode logs the ack value; otherwise the nonzero status is returned
    ''' silently.
    ''' </summary>
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ack As Integer = 0
        Dim ei As Integer = API.DSH_DecodeS2F36(smsg.buffer, smsg.length, ack)
        If ei = 0 Then
            formMain.OutLog("----- S2F36 rcvd")
            formMain.OutLog("      ack  = " & ack.ToString)
        End If

        Return ei
    End Function
#End Region

    ''' <summary>
    ''' list.ce_list holds list.count pointers to TCE_LINK, and each link's rpid_list holds
    ''' ce_link.count 32-bit report IDs; the count &gt; 0 checks skip the copies when a list is
    ''' empty.
    ''' </summary>
    Private Shared Sub disp_TCE_LIST(ByVal title As String, ByRef list As TCE_LIST)

        Dim i As Integer
        Dim ce_link As New TCE_LINK
        formMain.OutLog("----- " & title & " TCE_LIST -----")
        formMain.OutLog("    ce count = " & list.count.ToString)
        If list.count > 0 Then
            Dim ptr_list() As IntPtr = New IntPtr(list.count - 1) {}
            System.Runtime.InteropServices.Marshal.Copy(list.ce_list, ptr_list, 0, list.count)
            For i = 0 To list.count - 1
                ce_link = System.Runtime.InteropServices.Marshal.PtrToStructure(ptr_list(i), GetType(TCE_LINK))
                formMain.OutLog("    " & (i + 1).ToString & " ceid = " & ce_link.ceid.ToString)
                formMain.OutLog("       # of link report = " & ce_link.count.ToString)
                If ce_link.count > 0 Then
                    Dim rp_list() As Integer = New Integer(ce_link.count - 1) {}
                    System.Runtime.InteropServices.Marshal.Copy(ce_link.rpid_list, rp_list, 0, ce_link.count)
                    For j As Integer = 0 To ce_link.count - 1
                        formMain.OutLog("       rpid = " & rp_list(j).ToString)
                    Next
                End If
            Next
        End If
    End Sub

End Class
