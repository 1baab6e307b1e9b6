''' <summary>
''' Sends, answers and logs a stream 5, function 1 message built from one alarm id, code, text and
''' on/off flag, together with its function 2 reply. send_req encodes a TAL_S5F1_INFO created by a
''' single init call. recv_req decodes an incoming message and always answers with a single ack
''' value on the caller's trid. recv_rsp decodes that ack.
''' </summary>
Class s5f1_class

    Const BUFF_SIZE   As Integer = 4096

    Private Shared trid_send As Integer = 0

    ''' <summary>
    ''' ALID is unsigned and is passed unchanged to the init call alongside the code, text and
    ''' on/off flag.
    ''' </summary>
    Private Shared ALID As UInteger = 103
    Private Shared ALCD As Integer = 2
    Private Shared ALTX As String = "Chamber Pressure-2 Over"
    Private Shared AL_ONOFF As Integer = 1

    ''' <summary>
    ''' ACK (0) is sent when an incoming message decodes, and NAK (1) when it does not.
    ''' </summary>
    Private Shared ACK As Integer = 0
    Private Shared NAK As Integer = 1

    ''' <summary>
    ''' Returns the encode code on failure, otherwise D_SendRequest's code.
    ''' </summary>
    Public Shared Function send_req() As Integer

        Dim rtn       As Integer
        Dim bp        As IntPtr
        Dim bpsize   As Integer
        Dim al_info   As TAL_S5F1_INFO
        Dim smsg      As New DSHMSG

        bpsize = 0

        bp = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)

        comm_lib.set_dshmsg(smsg, 5, 1, 1, bp, BUFF_SIZE)

        al_info = New TAL_S5F1_INFO
        [LIB].DshInitTAL_S5F1_INFO(al_info, ALID, ALCD, ALTX, AL_ONOFF)

        rtn = API.DSH_EncodeS5F1(bp, BUFF_SIZE, al_info, bpsize)

        If rtn = 0 Then
            smsg.length = bpsize
            rtn = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)
            If rtn = 0 Then
                disp_S5F1("S5F1 sent", al_info)
            Else
                formMain.OutLog("      S5F1 send request error")
            End If
        Else
            formMain.OutLog("    S5F1 Send - Encode Error")
        End If

        ' al_info is freed after disp_S5F1 has read its text pointer, then the encode buffer is
        ' released.
        [LIB].DshFreeTAL_S5F1_INFO(al_info)
        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(bp)

        send_req = rtn
    End Function

    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim rtn       As Integer
        Dim rsp_ack   As Integer
        Dim bp        As IntPtr
        Dim rtn_dec   As Integer
        Dim bpsize    As Integer
        Dim info      As TAL_S5F1_INFO

        bpsize = 0
        info = New TAL_S5F1_INFO
        rtn_dec = API.DSH_DecodeS5F1(smsg.buffer, smsg.length, info)
        If rtn_dec = 0 Then
            disp_S5F1("S5F1 rcvd", info)
            ' The decoded structure is freed only on this success path, right after logging.
            [LIB].DshFreeTAL_S5F1_INFO(info)
            rsp_ack = ACK
        Else
            formMain.OutLog("----- S5F1 rcvd")
            formMain.OutLog("      DSH_DecodeS5F2() error")
            rsp_ack = NAK
        End If

        Dim rsp_smsg As New DSHMSG

        bp = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(rsp_smsg, 5, 2, 0, bp, BUFF_SIZE)

        ' The reply carries just the ack integer, so no structure is built for it.
        API.DSH_EncodeS5F2(bp, BUFF_SIZE, rsp_ack, bpsize)

        rsp_smsg.length = bpsize

        rtn = HSMS.D_SendResponse(rsp_smsg, trid)
        formMain.OutLog("----- S5F2 sent")
        formMain.OutLog("      ack = " + rsp_ack.ToString())
        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(bp)

        recv_req = rtn

    End Function

    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rtn       As Integer
        Dim rcv_ack   As Integer

        rcv_ack = 0

        ' Nothing is logged on a decode failure; the caller sees only the returned code.
        rtn = API.DSH_DecodeS5F2(smsg.buffer, smsg.length, rcv_ack)
        If rtn = 0 Then
            formMain.OutLog("----- S5F2 rcvd")
            formMain.OutLog("      ack  = " + rcv_ack.ToString())
        End If

        recv_rsp = rtn

    End Function

    Private Shared Sub disp_S5F1(ByVal title As String, ByRef info As TAL_S5F1_INFO)
        formMain.OutLog(Convert.ToString("----- ") + title)
        formMain.OutLog("      alid     = " + info.alid.ToString())
        formMain.OutLog("      alcd     = " + info.alcd.ToString())
        formMain.OutLog("      altx     = " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(info.altx))
        formMain.OutLog("      on/off   = " + info.on_off.ToString())
    End Sub

End Class
