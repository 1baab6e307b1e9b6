''' <summary>
''' Sends, answers and logs a stream 5, function 3 message carrying an alarm id, an ALED value and
''' an all-alarms flag, together with its function 4 reply. send_req encodes the three shared values
''' directly, without building a structure. recv_req decodes them into locals and always answers
''' with a single ack on the caller's trid. recv_rsp decodes that ack.
''' </summary>
Class s5f3_class

    Const BUFF_SIZE   As Integer = 4096

    Private Shared trid_send As Integer = 0

    Private Shared ALID As UInteger = 103         ' input Alarm ID
    ''' <summary>
    ''' ALED is &amp;H80 (128) and is passed to the encoder unchanged.
    ''' </summary>
    Private Shared ALED As Integer = &H80
    Private Shared ALL_FLAG As Integer = 0        ' set alid unless all_flag is defined

    ''' <summary>
    ''' ACK (0) is sent back when a request decodes, and NAK (1) when it does not.
    ''' </summary>
    Private Shared ACK As Integer = 0
    Private Shared NAK As Integer = 1

    ''' <summary>
    ''' With no structure to free, only bp is released; the return value is the encode code on
    ''' failure, otherwise the send code.
    ''' </summary>
    Public Shared Function send_req() As Integer

        Dim rtn       As Integer
        Dim bp        As IntPtr
        Dim bpsize   As Integer
        Dim smsg      As New DSHMSG

        bpsize = 0

        bp = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)

        comm_lib.set_dshmsg(smsg, 5, 3, 1, bp, BUFF_SIZE)

        rtn = API.DSH_EncodeS5F3(bp, BUFF_SIZE, ALID, ALED, ALL_FLAG, bpsize)

        If rtn = 0 Then
            smsg.length = bpsize
            rtn = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)
            If rtn = 0 Then
                disp_S5F3("S5F3 sent", ALID, ALED, ALL_FLAG)
            Else
                formMain.OutLog("      S5F3 send request error")
            End If
        Else
            formMain.OutLog("    S5F3 Send - Encode Error")
        End If

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(bp)

        send_req = rtn

    End Function

    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim rtn      As Integer
        Dim rsp_ack   As Integer
        Dim bp        As IntPtr
        Dim rtn_dec   As Integer
        Dim bpsize    As Integer
        Dim rcv_alid As UInteger
        Dim rcv_aled As Integer
        Dim rcv_all_flag As Integer

        ' The locals are zeroed first, so a failed decode leaves them at 0.
        bpsize = 0
        rcv_alid = 0
        rcv_aled = 0
        rcv_all_flag = 0
        rtn_dec = API.DSH_DecodeS5F3(smsg.buffer, smsg.length, rcv_alid, rcv_aled, rcv_all_flag)
        If rtn_dec = 0 Then
            disp_S5F3("S5F3 rcvd", rcv_alid, rcv_aled, rcv_all_flag)
            rsp_ack = ACK
        Else
            formMain.OutLog("----- S5F3 rcvd")
            formMain.OutLog("      DSH_DecodeS5F4() error")
            rsp_ack = NAK
        End If

        Dim rsp_smsg As New DSHMSG

        bp = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(rsp_smsg, 5, 4, 0, bp, BUFF_SIZE)

        ' The reply holds only rsp_ack; this send's code becomes the return value.
        API.DSH_EncodeS5F4(bp, BUFF_SIZE, rsp_ack, bpsize)
        rsp_smsg.length = bpsize

        rtn = HSMS.D_SendResponse(rsp_smsg, trid)
        formMain.OutLog("----- S5F4 sent")
        formMain.OutLog("      ack = " + rsp_ack.ToString())

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(bp)

        recv_req = rtn

    End Function

    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim rtn       As Integer
        Dim rcv_ack   As Integer

        rcv_ack = 0
        rtn = API.DSH_DecodeS5F4(smsg.buffer, smsg.length, rcv_ack)
        If rtn = 0 Then
            formMain.OutLog("----- S5F4 rcvd")
            formMain.OutLog("      ack  = " + rcv_ack.ToString())
        End If

        recv_rsp = rtn

    End Function

    ''' <summary>
    ''' A p_all_flag of 0 logs the numeric id, for example "alid = 103" for the values sent here;
    ''' any other value logs "(ALL)" and the id is not shown.
    ''' </summary>
    Private Shared Sub disp_S5F3(ByVal title As String, ByVal p_alid As UInteger, ByVal p_aled As Integer, ByVal p_all_flag As Integer)
        formMain.OutLog(Convert.ToString("----- ") + title)

        If p_all_flag = 0 Then
            formMain.OutLog("      alid     = " + p_alid.ToString())
        Else
            formMain.OutLog("      alid     = (ALL)")
        End If

        formMain.OutLog("      aled     = " + p_aled.ToString())

    End Sub

End Class
