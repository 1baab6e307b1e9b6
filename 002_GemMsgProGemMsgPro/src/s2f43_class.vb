' Sends, answers and logs the S2F43/S2F44 pair, whose payload is a list of streams, each carrying
' a list of function numbers. send_req assembles a TSPOOL_INFO naming stream 5 with function 1 and
' stream 6 with function 11, encodes it into a native buffer and sends it as a request. recv_req
' decodes an incoming S2F43 and replies on every path with an S2F44 built from fixed codes, while
' recv_rsp decodes such a reply. Two private routines log the structures by walking nested native
' pointer arrays, and each decoded structure is freed with its matching DshFree call once logged.
Imports System.Runtime.InteropServices
Friend Class s2f43_class
    Private Const BUFF_SIZE As Integer = 4096

    ''' <summary>
    ''' Stream and function numbers for the outgoing request: S5 with F1 form the first entry and S6
    ''' with F11 the second.
    ''' </summary>
    Private Const S5 As Integer = 5
    Private Const F1 As Integer = 1

    Private Const S6 As Integer = 6
    Private Const F11 As Integer = 11

    Private Shared trid_send As Integer = 0
    ''' <summary>
    ''' RSACK heads every S2F44 reply; S_ACK5 and S_ACK6 are the per-stream codes used for streams 5
    ''' and 6.
    ''' </summary>
    Private Shared RSACK As Integer = 0
    Private Shared S_ACK5 As Integer = 1
    Private Shared S_ACK6 As Integer = 2
    ''' <summary>
    ''' Returns 0 when encoding and sending both succeed, else the code of the failing step; no send
    ''' is attempted after an encode error.
    ''' </summary>
    Shared Function send_req() As Integer
        Dim buf As IntPtr
        Dim dwRc As Integer
        Dim len As Integer = 0
        Dim spools_info As TSPOOL_INFO = New TSPOOL_INFO
        Dim stre_info As TSTRE_INFO = New TSTRE_INFO
        Dim imsg As DSHMSG = New DSHMSG

        buf = Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(imsg, 2, 43, 1, buf, BUFF_SIZE)

        ' The spool list is sized for 2 streams, matching the two DshPutTSPOOL_INFO calls below.
        DshInitTSPOOL_INFO(spools_info, 2)
        ' stre_info is reused for each stream through the same sequence of Init with the stream
        ' number and a function count of 1, Put of the one function, append to the spool list,
        ' then Free; the next Init comes only after that Free.
        DshInitTSTRE_INFO(stre_info, S5, 1)
        DshPutTSTRE_INFO(stre_info, F1)
        DshPutTSPOOL_INFO(spools_info, stre_info)
        DshFreeTSTRE_INFO(stre_info)
        DshInitTSTRE_INFO(stre_info, S6, 1)
        DshPutTSTRE_INFO(stre_info, F11)
        DshPutTSPOOL_INFO(spools_info, stre_info)
        DshFreeTSTRE_INFO(stre_info)

        dwRc = DSH_EncodeS2F43(buf, BUFF_SIZE, spools_info, len)

        If dwRc = 0 Then
            imsg.length = len
            dwRc = D_SendRequest(comm_lib.dvno, imsg, trid_send)
            If dwRc = 0 Then
                disp_S2F43("S2F43 sent", spools_info)
            Else
                formMain.OutLog("      S2F43 send request error")
            End If
        Else
            formMain.OutLog("    S2F43 Send - Encode Error")
        End If

        ' buf backs imsg, so it is freed only after the send; both frees run whatever the result.
        Marshal.FreeCoTaskMem(buf)
        DshFreeTSPOOL_INFO(spools_info)

        Return dwRc

    End Function
    ''' <summary>
    ''' Answers every request, including one that failed to decode, and returns the D_SendResponse
    ''' code rather than the decode result.
    ''' </summary>
    Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim len As Integer = 0
        Dim dwRc As Integer
        Dim spools_info As TSPOOL_INFO = New TSPOOL_INFO



        dwRc = DSH_DecodeS2F43(smsg.buffer, smsg.length, spools_info)
        If dwRc = 0 Then
            disp_S2F43("S2F43 rcvd", spools_info)
            ' spools_info is freed only after a successful decode, once it has been logged.
            DshFreeTSPOOL_INFO(spools_info)
        Else
            formMain.OutLog("----- S2F43 rcvd")
            formMain.OutLog("      DSH_DecodeS2F43() error")
        End If

        Dim buf As IntPtr
        Dim erinfo As TSPOOL_ERR_INFO = New TSPOOL_ERR_INFO()
        Dim imsg As DSHMSG = New DSHMSG
        Dim stre_erinfo As TSTRE_ERR_INFO = New TSTRE_ERR_INFO

        buf = Marshal.AllocCoTaskMem(BUFF_SIZE)
        comm_lib.set_dshmsg(imsg, 2, 44, 0, buf, BUFF_SIZE)

        ' The reply is fixed, not derived from the request: rsack 0 and two stream entries, the
        ' first built from S_ACK5 and stream 5 listing function 1 with error 1, the second from
        ' S_ACK6 and stream 6 listing F11 with error 1; the count 2 matches the two appends.
        DshInitTSPOOL_ERR_INFO(erinfo, RSACK, 2)
        DshInitTSTRE_ERR_INFO(stre_erinfo, S_ACK5, 5, 1)
        DshPutTSTRE_ERR_INFO(stre_erinfo, 1, 1)
        DshPutTSPOOL_ERR_INFO(erinfo, stre_erinfo)
        DshFreeTSTRE_ERR_INFO(stre_erinfo)

        ' 2nd Stream
        DshInitTSTRE_ERR_INFO(stre_erinfo, S_ACK6, 6, 1)
        DshPutTSTRE_ERR_INFO(stre_erinfo, F11, 1)

        DshPutTSPOOL_ERR_INFO(erinfo, stre_erinfo)
        DshFreeTSTRE_ERR_INFO(stre_erinfo)

        DSH_EncodeS2F44(buf, BUFF_SIZE, erinfo, len)
        imsg.length = len
        ' The response carries the trid received alongside the request.
        dwRc = HSMS.D_SendResponse(imsg, trid)
        disp_TRCMD_ERR("S2F44 sent", erinfo)

        Marshal.FreeCoTaskMem(buf)
        DshFreeTSPOOL_ERR_INFO(erinfo)

        Return dwRc
    End Function
    ''' <summary>
    ''' Returns the decode code; erinfo is freed only on success.
    ''' </summary>
    Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim dwRc As Integer
        Dim erinfo As TSPOOL_ERR_INFO

        erinfo = New TSPOOL_ERR_INFO()

        dwRc = DSH_DecodeS2F44(smsg.buffer, smsg.length, erinfo)
        If dwRc = 0 Then
            disp_TRCMD_ERR("S2F44 rcvd", erinfo)
            DshFreeTSPOOL_ERR_INFO(erinfo)
        Else
            formMain.OutLog("----- S2F44 rcvd")
            formMain.OutLog("      DSH_DecodeS2F44()")
        End If

        Return dwRc
    End Function
    ''' <summary>
    ''' stre_list holds s_count pointers to TSTRE_INFO, and each of those holds f_count plain
    ''' function numbers in func_list, copied as Integers. For the request built in send_req this
    ''' logs stream S5 with F1, then stream S6 with F11.
    ''' </summary>
    Private Shared Sub disp_S2F43(ByVal title As String, ByRef info As TSPOOL_INFO)
        Dim buf As IntPtr = Marshal.AllocCoTaskMem(256)
        Dim i, j, s_count, f_count As Integer
        Dim s_info As TSTRE_INFO = New TSTRE_INFO
        Dim streams(), ptr As IntPtr
        Dim functions() As Integer

        formMain.OutLog(Convert.ToString("----- ") + title)
        formMain.OutLog("    stream_count= " + info.s_count.ToString)

        If info.s_count > 0 Then
            ReDim streams(info.s_count - 1)
            Marshal.Copy(info.stre_list, streams, 0, info.s_count)

            For i = 0 To info.s_count - 1
                s_info = Marshal.PtrToStructure(streams(i), GetType(TSTRE_INFO))
                formMain.OutLog("      ".ToString + (i + 1).ToString + ". stream  = S" + s_info.stream.ToString())
                f_count = s_info.f_count
                formMain.OutLog("         func count = " + f_count.ToString)
                ' A stream with no functions logs only its count.
                If f_count > 0 Then
                    ReDim functions(f_count - 1)
                    Marshal.Copy(s_info.func_list, functions, 0, f_count)

                    For j = 0 To f_count - 1
                        formMain.OutLog("          F" + functions(j).ToString)
                    Next
                End If
            Next
        End If

        Marshal.FreeCoTaskMem(buf)
    End Sub
    ''' <summary>
    ''' Each stream entry of an S2F44 structure carries func_list and func_err as parallel Integer
    ''' arrays of f_count entries, so index j pairs a function number with its error code.
    ''' </summary>
    Private Shared Sub disp_TRCMD_ERR(ByVal title As String, ByRef erinfo As TSPOOL_ERR_INFO)
        Dim i As Integer
        formMain.OutLog(Convert.ToString("----- ") + title)
        formMain.OutLog("    rsack     = " + erinfo.rsack.ToString)
        formMain.OutLog("    err_count = " + erinfo.err_count.ToString)

        If erinfo.err_count > 0 Then
            Dim streams(), ptr As IntPtr
            ' stre_list is a native array of err_count pointers, each marshalled into a
            ' TSTRE_ERR_INFO before its fields are logged.
            ReDim streams(erinfo.err_count - 1)
            Marshal.Copy(erinfo.stre_list, streams, 0, erinfo.err_count)

            For i = 0 To erinfo.err_count - 1
                Dim stre_err_info As TSTRE_ERR_INFO = New TSTRE_ERR_INFO
                stre_err_info = Marshal.PtrToStructure(streams(i), GetType(TSTRE_ERR_INFO))
                formMain.OutLog("      ".ToString + (i + 1).ToString + ". stream  = " + stre_err_info.stream.ToString)
                formMain.OutLog("          strack     = " + stre_err_info.strack.ToString)
                formMain.OutLog("          func count = " + stre_err_info.f_count.ToString)
                If stre_err_info.f_count > 0 Then
                    Dim cperr(), cpack() As Integer
                    Dim cps() As Integer
                    Dim j, f_count As Integer
                    ReDim cps(stre_err_info.f_count - 1)
                    Marshal.Copy(stre_err_info.func_list, cps, 0, stre_err_info.f_count)

                    ReDim cpack(stre_err_info.f_count - 1)
                    Marshal.Copy(stre_err_info.func_err, cpack, 0, stre_err_info.f_count)

                    For j = 0 To stre_err_info.f_count - 1
                        formMain.OutLog("        F" + cps(j).ToString)
                        formMain.OutLog("        err =" + cpack(j).ToString)
                    Next
                End If
            Next
        End If
    End Sub
End Class
