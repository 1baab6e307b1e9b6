''' <summary>
''' Sends and answers the stream 2, function 31/32 date-and-time exchange. send_req stamps the
''' current local time as a 16-character string and sends it as a request. recv_req decodes an
''' incoming time, logs its text and always replies with ACK or NAK. recv_rsp decodes and logs the
''' acknowledge code.
''' </summary>
Class s2f31_class
    Private Const BUFF_SIZE = 4096

    Private Shared trid_send As Integer = 0
    ''' <summary>
    ''' These are the codes recv_req puts into its reply: 0 when decoding succeeded, 1 when it
    ''' failed.
    ''' </summary>
    Private Shared ACK As Integer = 0
    Private Shared NAK As Integer = 1
    ' ----- S2F31 or S2F17 ----- 
#Region " Primary Message Sent by Equipment to Host "
    Public Shared Function send_req() As Integer
        Dim i_retdata As Integer = 0
        Dim dsh As New DSHMSG
        Dim p_buffer As IntPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)

        comm_lib.set_dshmsg(dsh, 2, 31, 1, p_buffer, BUFF_SIZE)
        Dim date_time_now As DateTime = DateTime.Now
        ' A four-digit year, then month, day, hour, minute, second and hundredths at two digits
        ' each, 16 characters in total.
        Dim time_str As String = date_time_now.ToString("yyyyMMddHHmmssff")
        Dim ei As Integer = API.DSH_EncodeS2F31(p_buffer, BUFF_SIZE, time_str, i_retdata)
        If ei = 0 Then
            dsh.length = i_retdata
            ei = HSMS.D_SendRequest(comm_lib.dvno, dsh, trid_send)
            If ei = 0 Then
                formMain.OutLog("----- S2F31 sent ei = " & ei.ToString)
                formMain.OutLog("      DateTime = " & time_str)
            Else
                formMain.OutLog("      S2F31 send request error")
            End If
        Else
            formMain.OutLog("    S2F31 Encode Error")
        End If

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(p_buffer)
        Return ei
    End Function

    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim cmdack As Integer
        Dim p_timestamp, p_buffer As IntPtr
        Dim ei As Integer
        Dim i_retdata_2 As Integer = 0

        ' The decoder fills these 64 bytes with the received time as ANSI text.
        p_timestamp = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(64)
        formMain.OutLog("----- S2F31 rcvd")
        ei = API.DSH_DecodeS2F31(smsg.buffer, smsg.length, p_timestamp)
        If ei = 0 Then
            Dim dt_str As String = System.Runtime.InteropServices.Marshal.PtrToStringAnsi(p_timestamp)
            formMain.OutLog("      Date/Time = " & dt_str)
            cmdack = ACK
        Else
            formMain.OutLog("      DSH_DecodeS2F32() error")
            cmdack = NAK
        End If

        ' The reply is built and sent on both paths, so the sender always gets an answer; ei is
        ' overwritten, so the function returns the send status rather than the decode status.
        Dim dsh As New DSHMSG
        p_buffer = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(dsh, 2, 32, 0, p_buffer, BUFF_SIZE)
        ' The encode status is not checked; the reply length is whatever the encoder leaves in
        ' i_retdata_2, which starts at 0.
        API.DSH_EncodeS2F32(p_buffer, BUFF_SIZE, cmdack, i_retdata_2)
        dsh.length = i_retdata_2
        ei = HSMS.D_SendResponse(dsh, trid)
        formMain.OutLog("----- S2F32 sent")
        formMain.OutLog("      ack = " & cmdack.ToString)

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(p_buffer)
        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(p_timestamp)
        Return ei
    End Function

    ''' <summary>
    ''' Only a successful decode logs the ack value; any nonzero decode status is simply returned.
    ''' </summary>
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        formMain.OutLog("----- S2F32 rcvd")
        Dim ack As Integer = 0
        Dim ei As Integer = API.DSH_DecodeS2F32(smsg.buffer, smsg.length, ack)
        If ei = 0 Then
            formMain.OutLog("----- S2F32 rcvd")
            formMain.OutLog("      ack  = " & ack.ToString)
        End If

        Return ei
    End Function
#End Region

End Class
