''' <summary>
''' Enables or disables event reports over stream 2, function 37/38. send_req encodes the fixed
''' ceid_list together with the CEED flag, sends it and logs it. recv_req decodes an incoming list
''' and flag into a 256-entry array, logs it and always replies with ACK or NAK. recv_rsp decodes
''' and logs the acknowledge code.
''' </summary>
Class s2f37_class
    Private Const BUFF_SIZE = 4096
    ''' <summary>
    ''' The flag sent with every request from send_req, and logged with it.
    ''' </summary>
    Private Const CEED = 1

    Private Shared trid_send As Integer = 0
    ''' <summary>
    ''' These are the event IDs that s2f35_class.send_req links to reports; send_req passes a
    ''' literal 3 as their count, which must stay equal to this array's length.
    ''' </summary>
    Private Shared ceid_list() As UInteger = {2, 100, 15600}
    Private Shared ACK As Integer = 0
    Private Shared NAK As Integer = 1

    ' ----- S2F37 -----    
#Region " Primary Message Sent by Equipment Host "
    Public Shared Function send_req() As Integer
        Dim i_retdata As Integer = 0
        Dim dsh As New DSHMSG
        Dim p_buffer As IntPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)

        comm_lib.set_dshmsg(dsh, 2, 37, 1, p_buffer, BUFF_SIZE)

        ' The literal 3 is both the number of IDs read from ceid_list and the count logged
        ' afterwards.
        Dim ei As Integer = API.DSH_EncodeS2F37(p_buffer, BUFF_SIZE, ceid_list, 3, CEED, i_retdata)
        If ei = 0 Then
            dsh.length = i_retdata
            ei = HSMS.D_SendRequest(comm_lib.dvno, dsh, trid_send)
            If ei = 0 Then
                disp_S2F37("S2F37 sent", ceid_list, 3, CEED)
            Else
                formMain.OutLog("      S2F37 send request error")
            End If
        Else
            formMain.OutLog("    S2F37 Send - Encode Error")
        End If

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(p_buffer)
        Return ei
    End Function

    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim cmdack As Integer
        Dim p_buffer As IntPtr
        Dim i_retdata As Integer = 0
        ' Index 255 gives 256 entries, matching the limit of 256 passed to the decoder.
        Dim v_array(255) As UInteger
        Dim v_count As Integer = 0
        Dim rcvd_ceed As Integer = 0
        Dim ei As Integer = API.DSH_DecodeS2F37(smsg.buffer, smsg.length, v_array, 256, v_count, rcvd_ceed)
        If ei = 0 Then
            disp_S2F37("S2F37 rcvd", v_array, v_count, rcvd_ceed)
            cmdack = ACK
        Else
            formMain.OutLog("----- S2F37 rcvd")
            formMain.OutLog("      DSH_DecodeS2F38() error")
            cmdack = NAK
        End If

        ' A reply goes out even after a decode failure, carrying NAK, and ei is overwritten, so
        ' the send status is returned.
        Dim dsh As New DSHMSG
        p_buffer = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(dsh, 2, 38, 0, p_buffer, BUFF_SIZE)
        ' The encoder status is not checked; i_retdata, starting at 0, becomes the reply length.
        API.DSH_EncodeS2F38(p_buffer, BUFF_SIZE, cmdack, i_retdata)
        dsh.length = i_retdata
        ei = HSMS.D_SendResponse(dsh, trid)
        formMain.OutLog("----- S2F38 sent")
        formMain.OutLog("      ack = " & cmdack.ToString)

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(p_buffer)
        Return ei
    End Function
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ack As Integer = 0
        Dim ei As Integer = API.DSH_DecodeS2F38(smsg.buffer, smsg.length, ack)
        If ei = 0 Then
            formMain.OutLog("----- S2F38 rcvd")
            formMain.OutLog("      ack  = " & ack.ToString)
        End If

        Return ei
    End Function

    ''' <summary>
    ''' Logs the flag, the count and the first count IDs numbered from 1; for send_req that is ceed
    ''' 1, count 3, then 2, 100 and 15600.
    ''' </summary>
    Private Shared Sub disp_S2F37(ByVal title As String, ByVal ceid_list() As UInteger, ByVal count As Integer, ByVal ceed_value As Integer)
        formMain.OutLog("----- " & title)
        formMain.OutLog("    ceed     = " & ceed_value.ToString)
        formMain.OutLog("    ce count = " & count.ToString)
        For i As Integer = 0 To count - 1
            formMain.OutLog("    " & (i + 1).ToString & " ceid = " & ceid_list(i).ToString)
        Next
    End Sub

#End Region

End Class
