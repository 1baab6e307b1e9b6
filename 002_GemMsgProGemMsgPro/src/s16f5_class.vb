' Builds, sends, receives and logs S16F5 process job command messages and their S16F6 replies
' through the DSH library. send_req issues the fixed command ABORT for job PJ1000 with two ASCII
' parameters. recv_req decodes an incoming S16F5, sets ack or nak from the decode result, and
' replies with an S16F6 that echoes the job id and lists two fixed error entries. recv_rsp decodes
' and logs that reply. The two display helpers walk the pointer arrays the library returns: each
' list field points to an array of pointers, and each pointer leads to one structure.
Option Explicit On

Imports System.Runtime.InteropServices
Class s16f5_class

    Const BUFF_SIZE As Integer = 4096

    ''' <summary>
    ''' Shared transaction id passed to D_SendRequest by send_req; it starts at 0.
    ''' </summary>
    Private Shared trid_send As Integer = 0

    Private Shared PRJID As String = "PJ1000"
    Private Shared CMDNAME As String = "ABORT"
    Private Shared CPNAME_1 As String = "CPNAME_1"
    Private Shared CPVAL_1 As String = "CPVAL-10000"
    Private Shared CPNAME_2 As String = "CPNAMEA_2"

    Private Shared CPVAL_2 As String = "CPVAL-20000"

    '-- ack
    Private Shared PJACK As Integer = 0  ' S16F6 ack
    ''' <summary>
    ''' recv_req uses PJACK when the incoming S16F5 decodes and PJNAK when it does not.
    ''' </summary>
    Private Shared PJNAK As Integer = 1  ' S16F6 nak

    '-- s16f6.
    Private Shared ERR1_CODE As Integer = 3
    ''' <summary>
    ''' Both error entries use code 3 and differ only in their text. recv_req appends ERR1 and then
    ''' ERR2 to every S16F6 it sends.
    ''' </summary>
    Private Shared ERR1_TEXT As String = "ERROR-100"

    Private Shared ERR2_CODE As Integer = 3
    Private Shared ERR2_TEXT As String = "ERROR-200"


    '--------------------------------------------------------------------
    '   Send
    '--------------------------------------------------------------------
    Public Shared Function send_req() As Integer

        Dim buffp As IntPtr
        Dim ei As Integer
        Dim length As Integer
        Dim info As TPRJ_CMD_INFO
        Dim doc_length As Integer = 0
        Dim smsg As DSHMSG = Nothing

        '
        '   buffer 確保
        '
        buffp = Marshal.AllocCoTaskMem(BUFF_SIZE)

        '
        '   msg setup
        '
        set_dshmsg(smsg, 16, 5, 1, buffp, BUFF_SIZE)     ' EQPT -> HOST message 用設定

        '
        '   info setup
        '
        info = Nothing

        ' Init is given a parameter count of 2, which matches the two Put calls that follow. Each
        ' Put appends one ASCII name/value pair in order.
        DshInitTPRJ_CMD_INFO(info, PRJID, CMDNAME, 2)
        DshPutTPRJ_CMD_INFO(info, CPNAME_1, HSMS.ICODE_A, DshStrLen(CPVAL_1), CPVAL_1)
        DshPutTPRJ_CMD_INFO(info, CPNAME_2, HSMS.ICODE_A, DshStrLen(CPVAL_2), CPVAL_2)


        ' **********************************************************
        '   SENDER_EQ
        '
        '   Encode()/ Send()
        '
        ' **********************************************************
        '   encode up S16F5
        '
        ei = DSH_EncodeS16F5(buffp, BUFF_SIZE, info, doc_length)

        ' The message is sent only after a successful encode, and its length is set to the encoded
        ' size doc_length before the send.
        If ei = EI_OK Then

            '   Length を設定してからSendする
            smsg.length = doc_length

            '   Send
            ei = D_SendRequest(dvno, smsg, trid_send)

            If ei = EI_OK Then

                ' Logged from the local info structure only when the send succeeds.
                disp_S16F5("S16F5 sent", info)

            Else
                formMain.OutLog("      S16F5 send request error")
            End If

        Else
            formMain.OutLog("    S16F5 Send - Encode Error")

        End If

        ' Both releases run on every path. ei holds the result of the last step that ran.
        Marshal.FreeCoTaskMem(buffp)
        DshFreeTPRJ_CMD_INFO(info)

        Return ei

    End Function


    '--------------------------------------------------------------------
    '
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim sack As Integer
        Dim buffp As IntPtr
        Dim ei As Integer
        Dim erinfo As TPRJ_CMD_ERR_INFO
        Dim doc_length As Integer = 0
        Dim info As TPRJ_CMD_INFO = Nothing

        '
        '   Decode works
        '
        ei = DSH_DecodeS16F5(smsg.buffer, smsg.length, info)
        ' The decode result alone selects PJACK or PJNAK for the reply.
        If ei = EI_OK Then

            disp_S16F5("S16F5 rcvd", info)

            sack = PJACK
        Else

            formMain.OutLog("----- S16F5 rcvd")
            formMain.OutLog("      DSH_DecodeS16F5() error")

            '-- ark = nak.
            sack = PJNAK

        End If

        '
        '   sends S16F6 as Response Msg
        '
        erinfo = Nothing
        Dim rmsg As DSHMSG = Nothing

        '   buffer 確保
        buffp = Marshal.AllocCoTaskMem(BUFF_SIZE)

        '   Msg setting.
        set_dshmsg(rmsg, 16, 6, 0, buffp, BUFF_SIZE)



        ' 多重化でエラー内容をかえす.
        DshInitTPRJ_CMD_ERR_INFO(erinfo, info.prjobid, sack, 2)
        ' The reply echoes info.prjobid from the decoded request and declares 2 error entries.
        ' These two Put calls fill the entries in that order.
        DshPutTPRJ_CMD_ERR_INFO(erinfo, ERR1_CODE, ERR1_TEXT)
        DshPutTPRJ_CMD_ERR_INFO(erinfo, ERR2_CODE, ERR2_TEXT)

        '   Encode 
        DSH_EncodeS16F6(buffp, BUFF_SIZE, erinfo, doc_length)

        rmsg.length = doc_length

        ' The caller gets the D_SendResponse result, not the decode result.
        ei = D_SendResponse(rmsg, trid)

        ' The reply is logged whatever the send returned.
        disp_TPRJ_CMD_ERR("S16F6 sent", erinfo)

        Marshal.FreeCoTaskMem(buffp)
        DshFreeTPRJ_CMD_ERR_INFO(erinfo)

        Return ei

    End Function

    '--------------------------------------------------------------------
    '
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ei As Integer
        Dim erinfo As TPRJ_CMD_ERR_INFO = Nothing

        ei = DSH_DecodeS16F6(smsg.buffer, smsg.length, erinfo)
        ' Only a decoded reply is displayed, and the decode status is returned to the caller.
        If ei = EI_OK Then

            disp_TPRJ_CMD_ERR("S16F6 rcvd", erinfo)

        Else

            formMain.OutLog("----- S16F6 rcvd")
            formMain.OutLog("      DSH_DecodeS16F5()")

        End If

        Return ei

    End Function

    '--------------------------------------------------------------------------
    '   Disp S16F5
    '--------------------------------------------------------------------------
    Private Shared Sub disp_S16F5(ByVal title As String, ByRef info As TPRJ_CMD_INFO)

        ' This 256-byte buffer receives each formatted parameter value from dsh_edit_vdval and is
        ' reused on every loop pass.
        Dim buffp As IntPtr = Marshal.AllocCoTaskMem(256)

        formMain.OutLog("----- " & title)
        formMain.OutLog("     prjobid      = " & Marshal.PtrToStringAnsi(info.prjobid))
        formMain.OutLog("     prcmdname    = " & Marshal.PtrToStringAnsi(info.cmd))
        formMain.OutLog("     cp_count     = " & info.cp_count.ToString())

        ' cp_list points to cp_count pointers, and each pointer leads to a TRCP_PARA. The pointers
        ' are first copied into a managed array and then dereferenced one by one. With cp_count =
        ' 2, ptr(0) and ptr(1) are read.
        If info.cp_count > 0 Then

            ' VB bounds are inclusive, so ptr(cp_count - 1) holds exactly cp_count elements.
            Dim ptr(info.cp_count - 1) As IntPtr
            Marshal.Copy(info.cp_list, ptr, 0, info.cp_count)

            Dim param As TRCP_PARA
            For i As Integer = 0 To info.cp_count - 1

                param = CType(Marshal.PtrToStructure(ptr(i), GetType(TRCP_PARA)), TRCP_PARA)
                formMain.OutLog("        " & (i + 1).ToString() & ". attr_id  = " & Marshal.PtrToStringAnsi(param.rcpparnm))
                ' The value is formatted according to par_fmt into buffp, and then read back as an
                ' ANSI string.
                dsh_edit_vdval(buffp, param.par_fmt, param.rcpparval, 0)
                formMain.OutLog("           attr_val = " & Marshal.PtrToStringAnsi(buffp))

            Next

        End If

        Marshal.FreeCoTaskMem(buffp)

    End Sub

    '--------------------------------------------------------------------------
    '   Disp S16F6
    '--------------------------------------------------------------------------
    Private Shared Sub disp_TPRJ_CMD_ERR(ByVal title As String, ByRef erinfo As TPRJ_CMD_ERR_INFO)

        formMain.OutLog("----- " & title)
        formMain.OutLog("    prjobid   = " & Marshal.PtrToStringAnsi(erinfo.prjobid))
        formMain.OutLog("    acka      = " & erinfo.acka.ToString())
        formMain.OutLog("    err_count = " & erinfo.err_count.ToString())

        ' err_list uses the same layout: err_count pointers, each to a TERR_INFO, copied first and
        ' then dereferenced.
        If erinfo.err_count > 0 Then

            Dim ei As TERR_INFO = Nothing

            Dim ptr(erinfo.err_count - 1) As IntPtr
            Marshal.Copy(erinfo.err_list, ptr, 0, erinfo.err_count)

            For i As Integer = 0 To erinfo.err_count - 1

                ei = CType(Marshal.PtrToStructure(ptr(i), GetType(TERR_INFO)), TERR_INFO)
                formMain.OutLog("      " & (i + 1).ToString() & ". errcode  = " & ei.errcode.ToString())
                formMain.OutLog("         errtext  = " & Marshal.PtrToStringAnsi(ei.errtext))

            Next

        End If

    End Sub

End Class
