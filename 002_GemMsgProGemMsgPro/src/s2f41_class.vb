' Builds, sends, receives and logs the S2F41/S2F42 message pair through the Dsh encode and decode
' calls. send_req fills a TRCMD_INFO with the command RC_CMD and three name-value parameters,
' encodes it into a native buffer and sends it as a request. recv_req decodes an incoming S2F41
' and answers on every path with an S2F42 built from fixed codes, and recv_rsp decodes an S2F42
' answer. Both directions log through two private routines that walk the native pointer arrays
' held in the structures.
Imports System.Runtime.InteropServices

Friend Class s2f41_class

    Private Const BUFF_SIZE As Integer = 4096
    ''' <summary>
    ''' Shared by every send_req call and handed to D_SendRequest; nothing in this class assigns it.
    ''' </summary>
    Private Shared trid_send As Integer = 0
    Private Shared RC_CMD As String = "PP-Select"
    Private Shared PARA1 As String = "PARA1"
    Private Shared PARA2 As String = "PARA2"
    Private Shared PARA3 As String = "PARA3"
    Private Shared VALUE1 As String = "VALUE1"
    Private Shared VALUE2 As String = "VALUE2"
    Private Shared VALUE3 As String = "VALUE3"

    ''' <summary>
    ''' ACK or NAK becomes the header value of the S2F42 reply: 0 when the incoming S2F41 decoded, 1
    ''' when it did not.
    ''' </summary>
    Private Shared ACK As Integer = 0
    Private Shared NAK As Integer = 1

    ''' <summary>
    ''' Fixed per-parameter codes put in every S2F42 reply, paired with PARA1 and PARA2
    ''' respectively.
    ''' </summary>
    Private Shared ACK1 As Integer = 1
    Private Shared ACK2 As Integer = 2
    ''' <summary>
    ''' Returns 0 only when encoding and sending both succeed, otherwise the nonzero code of the
    ''' step that failed; nothing is sent after an encode error.
    ''' </summary>
    Shared Function send_req() As Integer
        Dim buf As IntPtr
        Dim dwRc As Integer
        Dim len As Integer = 0
        Dim info As TRCMD_INFO = New TRCMD_INFO
        Dim smsg As DSHMSG = New DSHMSG

        ' smsg points at this native buffer, so it may be released only after D_SendRequest has
        ' returned.
        buf = Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(smsg, 2, 41, 1, buf, BUFF_SIZE)

        ' The count 3 must equal the number of DshPutTRCMD_INFO calls that follow; adding a
        ' parameter means changing both.
        DshInitTRCMD_INFO(info, RC_CMD, 3)
        DshPutTRCMD_INFO(info, PARA1, HSMS.ICODE_A, DshStrLen(VALUE1), VALUE1)
        DshPutTRCMD_INFO(info, PARA2, HSMS.ICODE_A, DshStrLen(VALUE2), VALUE2)
        DshPutTRCMD_INFO(info, PARA3, HSMS.ICODE_A, DshStrLen(VALUE3), VALUE3)

        ' On success len holds the encoded byte count, which becomes the length of the message
        ' sent.
        dwRc = DSH_EncodeS2F41(buf, BUFF_SIZE, info, len)

        If dwRc = 0 Then
            smsg.length = len
            dwRc = D_SendRequest(comm_lib.dvno, smsg, trid_send)
            If dwRc = 0 Then
                disp_S2F41("S2F41 sent", info)
            Else
                formMain.OutLog("      S2F41 send request error")
            End If
        Else
            formMain.OutLog("    S2F41 Send - Encode Error")
        End If

        ' Both frees run on every path, including encode or send failure.
        Marshal.FreeCoTaskMem(buf)
        DshFreeTRCMD_INFO(info)

        Return dwRc

    End Function
    ''' <summary>
    ''' Replies even when decoding fails, and returns the D_SendResponse code, so a decode error
    ''' shows only in the log and the NAK header.
    ''' </summary>
    Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim dwRc, val As Integer
        Dim len As Integer = 0
        Dim info As TRCMD_INFO = New TRCMD_INFO
        Dim erinfo As TRCMD_HERR_INFO
        Dim buf As IntPtr
        Dim imsg As DSHMSG = New DSHMSG

        dwRc = DSH_DecodeS2F41(smsg.buffer, smsg.length, info)
        If dwRc = 0 Then
            disp_S2F41("S2F41 rcvd", info)
            DshFreeTRCMD_INFO(info)
            val = ACK
        Else
            formMain.OutLog("----- S2F41 rcvd")
            formMain.OutLog("      DSH_DecodeS2F41() error")
            val = NAK
        End If

        erinfo = New TRCMD_HERR_INFO()

        buf = Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(imsg, 2, 42, 0, buf, BUFF_SIZE)

        ' The reply always lists two parameters, whatever the request carried; slots 0 and 1 fill
        ' the count of 2 given here.
        DshInitTRCMD_HERR_INFO(erinfo, val, 2)
        DshPutTRCMD_HERR_PARA(erinfo, 0, PARA1, ACK1)
        DshPutTRCMD_HERR_PARA(erinfo, 1, PARA2, ACK2)

        DSH_EncodeS2F42(buf, BUFF_SIZE, erinfo, len)
        imsg.length = len
        ' The reply goes out with the trid the caller received along with the request.
        dwRc = HSMS.D_SendResponse(imsg, trid)
        disp_TRCMD_ERR("S2F42 sent", erinfo)

        Marshal.FreeCoTaskMem(buf)
        DshFreeTRCMD_HERR_INFO(erinfo)

        Return dwRc
    End Function
    ''' <summary>
    ''' Returns the decode code; erinfo is freed only when decoding succeeded.
    ''' </summary>
    Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim dwRc As Integer
        Dim erinfo As TRCMD_HERR_INFO

        erinfo = New TRCMD_HERR_INFO()

        dwRc = DSH_DecodeS2F42(smsg.buffer, smsg.length, erinfo)
        If dwRc = 0 Then
            disp_TRCMD_ERR("S2F42 rcvd", erinfo)
            DshFreeTRCMD_HERR_INFO(erinfo)
        Else
            formMain.OutLog("----- S2F42 rcvd")
            formMain.OutLog("      DSH_DecodeS2F42()")
        End If

        Return dwRc
    End Function
    ''' <summary>
    ''' cp_list is a native array of cp_count pointers; it is copied into a managed IntPtr array and
    ''' each pointer is marshalled into a TRCMD_PARA before logging.
    ''' </summary>
    Private Shared Sub disp_S2F41(ByVal title As String, ByRef info As TRCMD_INFO)
        Dim buf As IntPtr = Marshal.AllocCoTaskMem(256)
        Dim i As Integer
        Dim cp_info As TRCMD_PARA = New TRCMD_PARA
        Dim cps(), cp As IntPtr

        formMain.OutLog(Convert.ToString("----- ") + title)
        formMain.OutLog("    rcmd      = " + Marshal.PtrToStringAnsi(info.rcmd))
        formMain.OutLog("    para_count= " + info.cp_count.ToString)

        If info.cp_count > 0 Then
            ReDim cps(info.cp_count - 1)
            Marshal.Copy(info.cp_list, cps, 0, info.cp_count)

            For i = 0 To info.cp_count - 1
                cp_info = Marshal.PtrToStructure(cps(i), GetType(TRCMD_PARA))
                formMain.OutLog("      ".ToString + (i + 1).ToString + ". cpname = " + Marshal.PtrToStringAnsi(cp_info.cpname))
                ' A cpval_fmt of 0 logs only the name; otherwise dsh_edit_vdval renders the value
                ' as text into the 256-byte buf.
                If cp_info.cpval_fmt = 0 Then
                Else
                    dsh_edit_vdval(buf, cp_info.cpval_fmt, cp_info.cpval, 0)
                    formMain.OutLog("         cpval  = " + Marshal.PtrToStringAnsi(buf))
                End If
            Next
        End If

        Marshal.FreeCoTaskMem(buf)
    End Sub
    ''' <summary>
    ''' cpname_list and cpack_list are parallel native arrays of err_count entries, so index i pairs
    ''' a name with its code; for the reply built in recv_req this logs PARA1 with 1, then PARA2
    ''' with 2.
    ''' </summary>
    Private Shared Sub disp_TRCMD_ERR(ByVal title As String, ByRef erinfo As TRCMD_HERR_INFO)
        Dim names(), ptr As IntPtr
        Dim acks() As Integer
        Dim i As Integer

        formMain.OutLog(Convert.ToString("----- ") + title)
        formMain.OutLog("    hack      = " + erinfo.hcack.ToString)
        formMain.OutLog("    err_count = " + erinfo.err_count.ToString)

        If erinfo.err_count > 0 Then
            ReDim names(erinfo.err_count - 1)
            Marshal.Copy(erinfo.cpname_list, names, 0, erinfo.err_count)

            ReDim acks(erinfo.err_count - 1)
            Marshal.Copy(erinfo.cpack_list, acks, 0, erinfo.err_count)

            For i = 0 To erinfo.err_count - 1
                formMain.OutLog("      " + (i + 1).ToString + ". cpname  = " + Marshal.PtrToStringAnsi(names(i)))
                formMain.OutLog("         cpack   = " + acks(i).ToString)
            Next
        End If
    End Sub
End Class
