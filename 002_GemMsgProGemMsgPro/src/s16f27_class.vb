' Builds, sends, receives and logs SECS-II S16F27 control job command messages and their S16F28
' replies through the DSH encode/decode library. send_req fills a TCJ_CMD_INFO with a fixed job
' id, command code and one ASCII control parameter, encodes it into a 4096-byte unmanaged buffer
' and sends it as a request that expects a reply. recv_req decodes an incoming S16F27, chooses ack
' or nak from the decode result alone, and answers with an S16F28 carrying one error entry.
' recv_rsp decodes that S16F28 on the other end. Each method allocates its own buffers and
' releases them before returning.
Option Explicit On


Imports System.Runtime.InteropServices
Class s16f27_class

    Const BUFF_SIZE As Integer = 4096

    ''' <summary>
    ''' Shared transaction id passed to D_SendRequest by send_req; it starts at 0.
    ''' </summary>
    Private Shared trid_send As Integer = 0


    Private Shared CJID As String = "CJ1000"
    Private Shared CJ_CMD As Integer = 3
    Private Shared CPNAME As String = "CP100"
    Private Shared CPVAL As String = "CJVAL1000"

    Private Shared ERR_CODE As Integer = 5
    Private Shared ERR_TEXT As String = "ERROR_TEXT"

    ''' <summary>
    ''' recv_req puts CJACK in the S16F28 reply when the incoming S16F27 decodes, and CJNAK when it
    ''' does not.
    ''' </summary>
    Private Shared CJACK As Integer = 0  ' S16F28 ack
    Private Shared CJNAK As Integer = 1  ' S16F28 nak


    '--------------------------------------------------------------------
    '   Send
    '--------------------------------------------------------------------
    Public Shared Function send_req() As Integer

        Dim buffp As IntPtr
        Dim ei As Integer
        Dim length As Integer
        Dim info As TCJ_CMD_INFO
        Dim doc_length As Integer = 0
        Dim smsg As DSHMSG = Nothing

        '
        '   buffer 確保
        '
        buffp = Marshal.AllocCoTaskMem(BUFF_SIZE)

        '
        '   msg setup
        '
        set_dshmsg(smsg, 16, 27, 1, buffp, BUFF_SIZE)     ' EQPT -> HOST message 用設定

        '
        '   info setup
        '
        info = Nothing

        ' Init must come first because it sets the job id and command code; the Put call then adds
        ' the single parameter as an ASCII item whose length DshStrLen gives.
        DshInitTCJ_CMD_INFO(info, CJID, CJ_CMD)
        DshPutTCJ_CMD_INFO(info, CPNAME, HSMS.ICODE_A, DshStrLen(CPVAL), CPVAL)


        ' **********************************************************
        '   SENDER_EQ
        '
        '   Encode()/ Send()
        '
        ' **********************************************************
        '   encode up S16F27
        '
        ei = DSH_EncodeS16F27(buffp, BUFF_SIZE, info, doc_length)

        ' A send happens only after a successful encode, and smsg.length must be set to doc_length
        ' first so that only the encoded bytes go out.
        If ei = EI_OK Then

            '   Length を設定してからSendする
            smsg.length = doc_length

            '   Send
            ei = D_SendRequest(dvno, smsg, trid_send)

            If ei = EI_OK Then

                ' The log is written from the local info structure and only after the send
                ' succeeds.
                disp_S16F27("S16F27 sent", info)

            Else
                formMain.OutLog("      S16F27 send request error")
            End If

        Else
            formMain.OutLog("    S16F27 Send - Encode Error")

        End If

        ' Both releases run on every path, including encode or send failure. The returned ei is
        ' the result of the last step that ran.
        Marshal.FreeCoTaskMem(buffp)
        DshFreeTCJ_CMD_INFO(info)

        Return ei

    End Function


    '--------------------------------------------------------------------
    '
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim sack As Integer
        Dim buffp As IntPtr
        Dim ei As Integer
        Dim erinfo As TCJ_CMD_ERR_INFO
        Dim doc_length As Integer = 0
        Dim info As TCJ_CMD_INFO = Nothing

        '
        '   Decode works
        '
        ei = DSH_DecodeS16F27(smsg.buffer, smsg.length, info)
        ' Only the decode result decides the ack. A nak reply is still sent below.
        If ei = EI_OK Then

            disp_S16F27("S16F27 rcvd", info)

            sack = CJACK

        Else
            formMain.OutLog("----- S16F27 rcvd")
            formMain.OutLog("      DSH_DecodeS16F27() error")

            sack = CJNAK

        End If

        '
        '   sends S16F28 as Response Msg
        '
        erinfo = Nothing
        ' The reply is built whether or not the decode succeeded, so the sender always gets an
        ' S16F28. The error entry holds the same fixed code and text in both cases.
        Dim rmsg As DSHMSG = Nothing

        '   buffer 確保
        buffp = Marshal.AllocCoTaskMem(BUFF_SIZE)

        '   Msg setting
        set_dshmsg(rmsg, 16, 28, 0, buffp, BUFF_SIZE)

        '   single error info の場合
        DshInitTCJ_CMD_ERR_INFO(erinfo, sack, 1, ERR_CODE, ERR_TEXT)

        '   Encode 
        DSH_EncodeS16F28(buffp, BUFF_SIZE, erinfo, doc_length)

        rmsg.length = doc_length

        ' The caller gets the send result, so a decode failure above does not show in the return
        ' value.
        ei = D_SendResponse(rmsg, trid)

        ' The sent reply is logged whatever D_SendResponse returned.
        disp_TCJ_CMD_ERR("S16F28 sent", erinfo)

        Marshal.FreeCoTaskMem(buffp)
        DshFreeTCJ_CMD_ERR_INFO(erinfo)

        Return ei

    End Function

    '--------------------------------------------------------------------
    '
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ei As Integer
        Dim erinfo As TCJ_CMD_ERR_INFO = Nothing

        ei = DSH_DecodeS16F28(smsg.buffer, smsg.length, erinfo)
        ' Only a successfully decoded reply is displayed, and the decode result is returned
        ' unchanged.
        If ei = EI_OK Then

            disp_TCJ_CMD_ERR("S16F28 rcvd", erinfo)

        Else
            formMain.OutLog("----- S16F28 rcvd")
            formMain.OutLog("      DSH_DecodeS16F27()")

        End If

        Return ei

    End Function

    '--------------------------------------------------------------------------
    '   Disp S16F27
    '--------------------------------------------------------------------------
    Private Shared Sub disp_S16F27(ByVal title As String, ByRef info As TCJ_CMD_INFO)

        ' This 256-byte scratch buffer receives the text form of the parameter value from
        ' dsh_edit_vdval. It is released at the end of the sub.
        Dim buffp As IntPtr = Marshal.AllocCoTaskMem(256)

        formMain.OutLog("----- " & title)
        formMain.OutLog("     cjid     = " & Marshal.PtrToStringAnsi(info.ctljobid))
        formMain.OutLog("     cj cmd   = " & info.cmd.ToString())

        ' cp_info points to a TCMD_PARA, and a zero pointer means the message carries no
        ' parameter. Only the first parameter is read.
        If info.cp_info <> IntPtr.Zero Then

            ' Currently only one element
            Dim param As TCMD_PARA = CType(Marshal.PtrToStructure(info.cp_info, GetType(TCMD_PARA)), TCMD_PARA)

            formMain.OutLog("     cpname   = " & Marshal.PtrToStringAnsi(param.cpname))

            ' dsh_edit_vdval uses cpval_fmt to turn the raw value into text in buffp, and
            ' PtrToStringAnsi then reads that text.
            dsh_edit_vdval(buffp, param.cpval_fmt, param.cpval, 0)
            formMain.OutLog("     cpval    = " & Marshal.PtrToStringAnsi(buffp))

        Else
            formMain.OutLog("     ( no cmd parameter )")

        End If

        Marshal.FreeCoTaskMem(buffp)

    End Sub

    '--------------------------------------------------------------------------
    '   Disp S16F28
    '--------------------------------------------------------------------------
    Private Shared Sub disp_TCJ_CMD_ERR(ByVal title As String, ByRef erinfo As TCJ_CMD_ERR_INFO)

        formMain.OutLog("----- " & title)
        formMain.OutLog("     acka     = " & erinfo.acka.ToString())
        ' Only the first TERR_INFO at err_info is shown. When the pointer is zero, only the title
        ' and acka are logged.
        If erinfo.err_info <> IntPtr.Zero Then
            Dim ei As TERR_INFO = CType(Marshal.PtrToStructure(erinfo.err_info, GetType(TERR_INFO)), TERR_INFO)
            formMain.OutLog("     errcode  = " & ei.errcode.ToString())
            formMain.OutLog("     errtext  = " & Marshal.PtrToStringAnsi(ei.errtext))

        End If

    End Sub


End Class
