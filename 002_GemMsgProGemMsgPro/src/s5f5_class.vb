Imports System.Runtime.InteropServices

''' <summary>
''' Handler for the S5F5 list alarms request and its S5F6 alarm data. The reply always lists the
''' same three alarms.
''' </summary>
Class s5f5_class

    ''' <summary>
    ''' Size in bytes of the unmanaged buffer that each message is encoded into.
    ''' </summary>
    Const BUFF_SIZE   As Integer = 4096

    ''' <summary>
    ''' Shared by every send_req call and given to D_SendRequest as its transaction id argument.
    ''' </summary>
    Private Shared trid_send As Integer = 0

    ''' <summary>
    ''' Must equal the length of alid_list, because send_req passes both to the encoder and to
    ''' disp_alid_list.
    ''' </summary>
    Private Shared AL_COUNT As Integer = 3
    ''' <summary>
    ''' These are the same ids that recv_req puts in its S5F6 reply, so a request built here asks
    ''' for exactly the alarms the reply lists.
    ''' </summary>
    Private Shared alid_list() As UInteger = {1, 101, 102}

    ''' <summary>
    ''' Each ALCD and ALTX pair goes into one reply entry, together with its alid.
    ''' </summary>
    Private Shared ALCD_AL_AlarmTempOver As Integer = 2
    Private Shared ALCD_AL_AlarmPressure_1_Low As Integer = 2
    Private Shared ALCD_AL_AlarmPressure_2_Low As Integer = 3
    Private Shared ALTX_AL_AlarmTempOver As String = "Chamber Temperature Over"
    Private Shared ALTX_AL_AlarmPressure_1_Low As String = "Chamber Pressure-1 Over"
    Private Shared ALTX_AL_AlarmPressure_2_Low As String = "Chamber Pressure-2 Over"

    Public Shared Function send_req() As Integer

        Dim rtn       As Integer
        Dim bp        As IntPtr
        Dim bpsize    As Integer
        Dim smsg      As New DSHMSG

        bpsize = 0

        ' Freed at the end, whether encoding or sending fails.
        bp = Marshal.AllocCoTaskMem(BUFF_SIZE)

        ' The fourth argument is 1 for the request. The S5F6 reply in recv_req uses 0.
        comm_lib.set_dshmsg(smsg, 5, 5, 1, bp, BUFF_SIZE)

        rtn = API.DSH_EncodeS5F5(bp, BUFF_SIZE, alid_list, AL_COUNT, bpsize)

        If rtn = 0 Then
            smsg.length = bpsize
            rtn = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)
            If rtn = 0 Then
                disp_alid_list("S5F5 sent", alid_list, AL_COUNT)
            Else
                formMain.OutLog("      S5F5 send request error")
            End If
        Else
            formMain.OutLog("    S5F5 Encode Error")
        End If

        Marshal.FreeCoTaskMem(bp)

        ' The encoder's code if encoding failed, otherwise the result of D_SendRequest.
        send_req = rtn
    End Function

    ''' <summary>
    ''' Answers any S5F5 with the three alarms. A failed decode still sends S5F6, with an empty
    ''' list, on the received trid.
    ''' </summary>
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim rtn       As Integer
        Dim bp        As IntPtr
        Dim bpsize    As Integer
        ' rlist(255) has 256 elements, matching the capacity passed to the decoder. rcount returns
        ' how many were filled.
        Dim rlist(255) As UInteger
        Dim rcount    As Integer
        Dim tl        As New TAL_S5F6_LIST
        Dim ti        As New TAL_S5F1_INFO
        Dim rsp_smsg  As New DSHMSG

        bpsize = 0
        rcount = 0

        bp = Marshal.AllocCoTaskMem(BUFF_SIZE)
        ' The reply message is set up before decoding, because a reply is sent on both paths.
        comm_lib.set_dshmsg(rsp_smsg, 5, 6, 0, bp, BUFF_SIZE)

        formMain.OutLog("----- S5F5 rcvd")
        rtn = API.DSH_DecodeS5F5(smsg.buffer, smsg.length, rlist, 256, rcount)
        If rtn = 0 Then
            disp_alid_list("S5F5 rcvd", rlist, rcount)

            ' Room for three entries, filled by the three puts below.
            [LIB].DshInitTAL_S5F6_LIST(tl, 3)

            ' ti is initialised, put into tl, then freed before the next alarm reuses it.
            [LIB].DshInitTAL_S5F1_INFO(ti, 1, ALCD_AL_AlarmTempOver, ALTX_AL_AlarmTempOver, 1)
            [LIB].DshPutTAL_S5F6_LIST(tl, ti)
            [LIB].DshFreeTAL_S5F1_INFO(ti)

            [LIB].DshInitTAL_S5F1_INFO(ti, 101, ALCD_AL_AlarmPressure_1_Low, ALTX_AL_AlarmPressure_1_Low, 1)
            [LIB].DshPutTAL_S5F6_LIST(tl, ti)
            [LIB].DshFreeTAL_S5F1_INFO(ti)

            [LIB].DshInitTAL_S5F1_INFO(ti, 102, ALCD_AL_AlarmPressure_2_Low, ALTX_AL_AlarmPressure_2_Low, 1)
            [LIB].DshPutTAL_S5F6_LIST(tl, ti)
            [LIB].DshFreeTAL_S5F1_INFO(ti)

            rtn = API.DSH_EncodeS5F6(bp, BUFF_SIZE, tl, bpsize)
            If rtn = 0 Then
                rsp_smsg.length = bpsize
                ' Sent on the request's trid, so the peer can pair it with its S5F5.
                rtn = HSMS.D_SendResponse(rsp_smsg, trid)
                If rtn = 0 Then
                    disp_S5F6("S5F6 sent", tl)
                Else
                    formMain.OutLog("      D_SendResponse() error ei = " + rtn.ToString())
                End If
            Else
                formMain.OutLog("      DSH_EncodeS5F6() error")
            End If
            [LIB].DshFreeTAL_S5F6_LIST(tl)
        Else
            formMain.OutLog("      DSH_DecodeS5F5() error")
            ' An empty list. disp_S5F6 then logs a count of 0 and never reads al_list.
            [LIB].DshInitTAL_S5F6_LIST(tl, 0)
            API.DSH_EncodeS5F6(bp, BUFF_SIZE, tl, bpsize)
            rsp_smsg.length = bpsize
            rtn = HSMS.D_SendResponse(rsp_smsg, trid)
            disp_S5F6("S5F6 sent", tl)
        End If

        Marshal.FreeCoTaskMem(bp)

        ' On success this is the result of the last step reached: decode, encode or
        ' D_SendResponse. The decode-error path returns the result of its send.
        recv_req = rtn

    End Function

    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim rtn       As Integer
        Dim tl        As New TAL_S5F6_LIST

        rtn = API.DSH_DecodeS5F6(smsg.buffer, smsg.length, tl)
        If rtn = 0 Then
            ' tl is freed only after it has been shown.
            disp_S5F6("S5F6 rcvd", tl)
            [LIB].DshFreeTAL_S5F6_LIST(tl)
        Else
            formMain.OutLog("----- S5F6 rcvd")
            formMain.OutLog("      S5F6 decode error")
        End If

        recv_rsp = rtn

    End Function

    Private Shared Sub disp_alid_list(ByVal title As String, ByVal list() As UInteger, ByVal count As Integer)
        Dim i As Integer

        formMain.OutLog("----- " + title)
        formMain.OutLog("      alid count = " + count.ToString())
        ' With a count of 0 this loop runs no times.
        For i = 0 To count - 1
            formMain.OutLog("        " + (i + 1).ToString() + ". alid = " + list(i).ToString())
        Next
    End Sub

    Private Shared Sub disp_S5F6(ByVal title As String, ByRef list As TAL_S5F6_LIST)
        Dim i As Integer
        Dim ti As TAL_S5F1_INFO

        formMain.OutLog("----- " + title)
        formMain.OutLog("      alid count = " + list.count.ToString())
        ' al_list holds count pointers, each to a TAL_S5F1_INFO. The guard skips reading it when
        ' the list is empty.
        If list.count > 0 Then
            Dim tibuff(list.count - 1) As IntPtr
            Marshal.Copy(list.al_list, tibuff, 0, list.count)
            For i = 0 To list.count - 1
                ti = CType(Marshal.PtrToStructure(tibuff(i), GetType(TAL_S5F1_INFO)), TAL_S5F1_INFO)
                formMain.OutLog("        " + (i + 1).ToString() + ". alid    = " + ti.alid.ToString())
                formMain.OutLog("           alcd    = " + ti.alcd.ToString())
                formMain.OutLog("           altx    = " + Marshal.PtrToStringAnsi(ti.altx))
            Next
        End If
    End Sub

End Class
