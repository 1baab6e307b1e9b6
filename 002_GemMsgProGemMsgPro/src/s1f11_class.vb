' Handles the S1F11 status variable namelist request and its S1F12 reply with the DSH library.
' send_req encodes three fixed SVIDs and sends them as a request. recv_req decodes up to 256
' requested ids and logs them. It then answers with the names and units of this class's three
' fixed status variables, whichever ids were asked for. If the decode fails, it sends an empty
' list instead. recv_rsp decodes an S1F12 and logs each name and unit.
Option Explicit On


Imports System.Runtime.InteropServices
Class s1f11_class

    Const BUFF_SIZE As Integer = 4096

    ''' <summary>
    ''' Shared transaction id passed to D_SendRequest by send_req; it starts at 0.
    ''' </summary>
    Private Shared trid_send As Integer = 0

    ''' <summary>
    ''' SV_COUNT must match the lengths of svid_list, sv_name_list and sv_units_list. Index i in
    ''' each array describes the same variable, for example 8192 / SV_Clock / 10ms.
    ''' </summary>
    Private Shared SV_COUNT As Integer = 3
    Private Shared svid_list() As UInteger = {8192, 8193, 8194}

    Private Shared sv_name_list() As String = {"SV_Clock",
                                    "SV_CommunicationState",
                                    "SV_ControlState"}

    '-- 変数の単位.
    Private Shared sv_units_list() As String = {"10ms",  ' clock
                                    "state", ' communicationstate
                                    "state"} ' controlstate.

    '--------------------------------------------------------------------
    '   Send
    '--------------------------------------------------------------------
    Public Shared Function send_req() As Integer

        Dim buffp As IntPtr
        Dim ei As Integer
        Dim length As Integer
        Dim doc_length As Integer = 0
        Dim smsg As DSHMSG = Nothing

        '
        '   buffer 確保
        '
        buffp = Marshal.AllocCoTaskMem(BUFF_SIZE)

        '
        '   msg setup
        '
        set_dshmsg(smsg, 1, 11, 1, buffp, BUFF_SIZE)     ' EQPT -> HOST message 用設定

        ' **********************************************************
        '   SENDER_EQ
        '
        '   Encode()/ Send()
        '
        ' **********************************************************
        '   encode up S1F11
        '
        ei = DSH_EncodeS1F11(buffp, BUFF_SIZE, svid_list, SV_COUNT, doc_length)

        ' The request is sent only after a successful encode, with its length set to the encoded
        ' size.
        If ei = EI_OK Then

            '   Length を設定してからSendする
            smsg.length = doc_length

            '   Send
            ei = D_SendRequest(dvno, smsg, trid_send)
            ' The raw send result is logged first. The id list follows only when the send
            ' succeeded.
            formMain.OutLog("----- S1F11 sent ei = " & ei.ToString())

            If ei = EI_OK Then

                disp_vid_list("S1F11 sent", svid_list, SV_COUNT)

            Else
                formMain.OutLog("      S1F11 send request error")

            End If

        Else
            formMain.OutLog("    S1F11 Encode Error")

        End If

        Marshal.FreeCoTaskMem(buffp)

        Return ei

    End Function


    '--------------------------------------------------------------------
    '
    Public Shared Function recv_req(ByRef smsg As DSHMSG,
                                    ByVal trid As Integer) As Integer

        Dim ei As Integer
        Dim rmsg As DSHMSG = Nothing
        Dim buffp As IntPtr = Marshal.AllocCoTaskMem(BUFF_SIZE)
        Dim length As Integer = 0
        ' Max is 256, which matches svid(255): VB bounds are inclusive, so that array has 256
        ' slots. The decoder is told this capacity and reports how many ids it actually wrote
        ' through count.
        Dim Max As Integer = 256
        Dim svid(255) As UInteger
        Dim count As Integer = 0
        Dim buffp2 As IntPtr = Marshal.AllocCoTaskMem(Max)
        Dim comp() As Integer = New Integer(0) {}


        '
        '   Decode works
        '
        set_dshmsg(rmsg, 1, 12, 0, buffp, BUFF_SIZE)

        ' TSV_NAME Initialize
        Dim srp As New TSV_NAME_LIST()
        ei = DSH_DecodeS1F11(smsg.buffer, smsg.length, svid, Max, count)

        If ei = EI_OK Then


            ' Only the first count entries of svid are shown.
            disp_vid_list("S1F11_rcvd", svid, count)
            Dim i As Integer

            ' TSV_NAME_LIST ( for S1F12)
            DshInitTSV_NAME_LIST(srp, SV_COUNT)

            ' The reply is built from the three fixed variables, not from the decoded ids. Init
            ' sizes srp to SV_COUNT, and each Put adds one id/name/units triple in order.
            For i = 0 To SV_COUNT - 1 Step 1

                DshPutTSV_NANE_LIST(srp, svid_list(i), sv_name_list(i),
                                    sv_units_list(i))
            Next i

            ' S1F12 send
            ' コード化してる.
            ei = DSH_EncodeS1F12(buffp, BUFF_SIZE, srp, length)
            ' The response is sent only if the S1F12 encoded, and rmsg.length takes the encoded
            ' size.
            If ei = EI_OK Then

                rmsg.length = length
                ei = D_SendResponse(rmsg, trid)

                If ei = EI_OK Then

                    disp_v_name_list("S1F12 sent", srp)

                Else

                    formMain.OutLog("      D_SendResponse() error ei = " & ei.ToString())

                End If

            Else

                formMain.OutLog("      DSH_EncodeS1F12() error")

            End If


            ' srp is released only on this path, because it is initialized only after a successful
            ' decode.
            DshFreeTSV_NAME_LIST(srp)
        Else
            formMain.OutLog("----- S1F11 rcvd")
            formMain.OutLog("      DSH_DecodeS1F12() error")
            ' On a decode failure the reply is an empty list built into rmsg's buffer. The send
            ' result there is only logged, so the caller still gets the decode error.
            send_s1f11_error_rsp(rmsg, trid)

        End If

        ' Both buffers are released after either path has finished sending.
        Marshal.FreeCoTaskMem(buffp)
        Marshal.FreeCoTaskMem(buffp2)

        Return ei

    End Function

    '---------------------------------------------------------------------------
    ' send error response to HOST
    '---------------------------------------------------------------------------
    Private Shared Sub send_s1f11_error_rsp(ByRef rmsg As DSHMSG, ByVal trid As Integer)

        ' Writes an item with count 0 and no data into rmsg, and the log below reports it as an
        ' empty list, L-0.
        Call HSMS.D_PutItem(rmsg, 0, IntPtr.Zero, 0)

        Dim ei As Integer = D_SendResponse(rmsg, trid)

        formMain.OutLog("     sent L-0, ei = " & ei.ToString())

    End Sub


    '--------------------------------------------------------------------
    '
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG,
                                    ByVal trid As Integer) As Integer

        Dim ei As Integer
        Dim name_list As New TSV_NAME_LIST


        formMain.OutLog("----- S1F12 rcvd")

        '
        '   Decode
        '
        ei = DSH_DecodeS1F12(smsg.buffer, smsg.length, name_list)
        If ei = EI_OK Then

            disp_v_name_list("S1F12 rcvd", name_list)

            ' name_list is released only after a successful decode.
            DshFreeTSV_NAME_LIST(name_list)


        End If

        formMain.OutLog("----- S1F12 rcvd ei = " & ei.ToString())

        Return ei

    End Function


    '--------------------------------------------------------------------------
    '   Disp Vid list
    '--------------------------------------------------------------------------
    Private Shared Sub disp_vid_list(ByVal title As String, ByVal vid_list() As UInteger, ByVal count As Integer)

        formMain.OutLog("----- " & title & "-----")

        ' count, not the array length, bounds the loop, so only filled entries are printed.
        For i As Integer = 0 To count - 1

            formMain.OutLog("      " & (i + 1).ToString() & ". " & vid_list(i).ToString())

        Next

    End Sub

    '----------------------------------------------------------------------------
    '
    Private Shared Sub disp_v_name_list(ByVal title As String, ByRef list As TSV_NAME_LIST)

        Dim buffp As IntPtr = Marshal.AllocCoTaskMem(256)

        ' name_list points to list.count pointers, each to a TSV_NAME. They are copied into a
        ' managed array and then dereferenced one by one.
        Dim ptr(list.count - 1) As IntPtr
        Marshal.Copy(list.name_list, ptr, 0, list.count)

        formMain.OutLog("----- " & title & "-----")
        Dim sv_name As TSV_NAME = Nothing
        Dim str As String
        For i As Integer = 0 To list.count - 1

            sv_name = CType(Marshal.PtrToStructure(ptr(i), GetType(TSV_NAME)), TSV_NAME)
            str = Marshal.PtrToStringAnsi(sv_name.name)
            formMain.OutLog("      " & (i + 1).ToString() & ".  name  = " & str)
            str = Marshal.PtrToStringAnsi(sv_name.units)
            formMain.OutLog("      " & (i + 1).ToString() & ".  units = " & str)

        Next

        Marshal.FreeCoTaskMem(buffp)

    End Sub

End Class
