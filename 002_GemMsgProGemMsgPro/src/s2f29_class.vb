''' <summary>
''' Handles the stream 2, function 29/30 exchange that asks for and describes equipment constants.
''' send_req encodes the shared ecid_list into a 4096-byte unmanaged buffer and sends it as a
''' request. recv_req decodes an incoming request and answers with a TEC_NAME_LIST that describes
''' the three constants from the NAME_, MIN_, MAX_, DEF_ and UNITS_ fields. recv_rsp decodes a reply
''' into the same list type, and the disp_ helpers write everything to formMain.OutLog. Each method
''' frees every AllocCoTaskMem buffer it allocates before returning, on every branch, and returns
''' the last library status, where 0 means success.
''' </summary>
Class s2f29_class
    ''' <summary>
    ''' Capacity in bytes of each encode buffer; it is passed to both set_dshmsg and the encoder, so
    ''' both see the same limit.
    ''' </summary>
    Private Const BUFF_SIZE = 4096

    Private Shared trid_send As Integer = 0
    ''' <summary>
    ''' Must equal the length of ecid_list: it is the count given to the encoder and to
    ''' disp_vid_list, and it sizes the name list in recv_req.
    ''' </summary>
    Private Shared EC_COUNT As Integer = 3 ' 3 EC
    ''' <summary>
    ''' Index order matters: recv_req pairs ecid_list(0) with the EC_Mdln fields, (1) with
    ''' EC_InitControlState and (2) with EC_InitCommState, so reordering this array without
    ''' reordering those calls mislabels the reply.
    ''' </summary>
    Private Shared ecid_list() As UInteger = {1, 4, 5} ' EC_Mdln='1', EC_InitControlState=4, EC_InitCommState=5
    Private Shared MAX_R_VID As Integer = 100
    Private Shared r_vid_list(MAX_R_VID - 1) As UInteger

    ' ----- EC parameters -----

    Private Shared NAME_EC_Mdln As String = "EC_Mdln" ' VID = 1
    Private Shared MIN_EC_Mdln As String = ""
    Private Shared MAX_EC_Mdln As String = ""
    ''' <summary>
    ''' The string constant's values are handed to DshPutTEC_NAME_LIST as they are, tagged with the
    ''' ASCII item code.
    ''' </summary>
    Private Shared DEF_EC_Mdln As String = "MODEL10"
    Private Shared UNITS_EC_Mdln As String = "string"

    Private Shared NAME_EC_InitCommState As String = "EC_InitCommState" ' VID = 5
    ''' <summary>
    ''' Range 0..5 with default 0; recv_req writes these into p_name and tags the constant with the
    ''' U2 item code.
    ''' </summary>
    Private Shared MIN_EC_InitCommState As Integer = 0
    Private Shared MAX_EC_InitCommState As Integer = 5
    Private Shared DEF_EC_InitCommState As Integer = 0
    Private Shared UNITS_EC_InitCommState As String = "commst"

    Private Shared NAME_EC_InitControlState As String = "EC_InitControlState" ' VID = 4
    ''' <summary>
    ''' Range 0..3 with default 0, tagged with the U1 item code in recv_req.
    ''' </summary>
    Private Shared MIN_EC_InitControlState As Integer = 0
    Private Shared MAX_EC_InitControlState As Integer = 3
    Private Shared DEF_EC_InitControlState As Integer = 0
    Private Shared UNITS_EC_InitControlState As String = "ctrlst"

#Region " Primary Messsage Sent By Equipment to Host "
    Public Shared Function send_req() As Integer
        Dim i_retdata As Integer = 0
        Dim dsh As New DSHMSG
        Dim p_buffer As IntPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)

        ' Points the message header at p_buffer; the third argument is 1 for this request and 0 in
        ' the reply built by recv_req.
        comm_lib.set_dshmsg(dsh, 2, 29, 1, p_buffer, BUFF_SIZE)
        ' On success i_retdata holds the encoded byte count, which becomes dsh.length so only the
        ' written bytes are sent.
        Dim ei As Integer = API.DSH_EncodeS2F29(p_buffer, BUFF_SIZE, ecid_list, EC_COUNT, i_retdata)
        If ei = 0 Then
            dsh.length = i_retdata
            ' trid_send is passed here, and nothing else in this class reads it.
            ei = HSMS.D_SendRequest(comm_lib.dvno, dsh, trid_send)
            formMain.OutLog("----- S2F29 sent ei = " & ei.ToString)
            If ei = 0 Then
                disp_vid_list("S2F29 sent", ecid_list, EC_COUNT)
            Else
                formMain.OutLog("      S2F29 send request error")
            End If
        Else
            formMain.OutLog("    S2F29 Encode Error")
        End If

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(p_buffer)
        Return ei
    End Function

    ''' <summary>
    ''' If decoding fails, the status is logged and returned and no reply is sent.
    ''' </summary>
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim i_retdata As Integer = 0
        ' Only offsets 0, 4 and 8 of these 256 bytes are used, one 4-byte slot each for min, max
        ' and default.
        Dim p_name As IntPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(256)
        Dim p_ecmin() As Integer = New Integer(0) {}
        Dim p_buffer As IntPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)
        Dim ei As Integer
        ' Index 255 gives 256 elements, matching the 256 passed to the decoder as its limit.
        Dim vid_array(255) As UInteger
        Dim vid_count As Integer = 0

        ei = API.DSH_DecodeS2F29(smsg.buffer, smsg.length, vid_array, 256, vid_count)
        If ei = 0 Then
            ' The decoded IDs are only logged: the reply describes the three local constants
            ' whatever IDs were asked for.
            disp_vid_list("S2F29_rcvd", vid_array, vid_count)
            Dim dsh As New DSHMSG
            comm_lib.set_dshmsg(dsh, 2, 30, 0, p_buffer, BUFF_SIZE)

            Dim ecname_list As New TEC_NAME_LIST
            ' Sized to EC_COUNT, and exactly three DshPutTEC_NAME_LIST calls follow to fill it.
            [LIB].DshInitTEC_NAME_LIST(ecname_list, EC_COUNT)
            ' The string EC passes its min, max and default as strings, while the integer ECs
            ' below pass them through p_name, each in its own slot (all three are read after the calls).
            [LIB].DshPutTEC_NAME_LIST(ecname_list, ecid_list(0), NAME_EC_Mdln, HSMS.ICODE_A, MIN_EC_Mdln, MAX_EC_Mdln, DEF_EC_Mdln, UNITS_EC_Mdln)
            [LIB].DshPutTEC_NAME_LIST(ecname_list, ecid_list(1), NAME_EC_InitControlState, HSMS.ICODE_U1, comm_lib.copy_int_to_ptr(p_name, MIN_EC_InitControlState), comm_lib.copy_int_to_ptr(IntPtr.Add(p_name, 4), MAX_EC_InitControlState), comm_lib.copy_int_to_ptr(IntPtr.Add(p_name, 8), DEF_EC_InitControlState), UNITS_EC_InitControlState)
            [LIB].DshPutTEC_NAME_LIST(ecname_list, ecid_list(2), NAME_EC_InitCommState, HSMS.ICODE_U2, comm_lib.copy_int_to_ptr(p_name, MIN_EC_InitCommState), comm_lib.copy_int_to_ptr(IntPtr.Add(p_name, 4), MAX_EC_InitCommState), comm_lib.copy_int_to_ptr(IntPtr.Add(p_name, 8), DEF_EC_InitCommState), UNITS_EC_InitCommState)

            ei = API.DSH_EncodeS2F30(p_buffer, BUFF_SIZE, ecname_list, i_retdata)
            If ei = 0 Then
                dsh.length = i_retdata
                ei = HSMS.D_SendResponse(dsh, trid)
                If ei = 0 Then
                    disp_TEC_NAME_LIST("S2F30 sent", ecname_list)
                Else
                    formMain.OutLog("      D_SendResponse() error ei = " & ei.ToString)
                End If
            Else
                formMain.OutLog("      DSH_EncodeS2F30() error")
            End If
            ' Runs after both the encode and send branches, so the list is freed whether or not
            ' they succeeded.
            [LIB].DshFreeTEC_NAME_LIST(ecname_list)
        Else
            formMain.OutLog("----- S2F29 rcvd")
            formMain.OutLog("      DSH_DecodeS2F30() error")
        End If

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(p_buffer)
        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(p_name)
        Return ei
    End Function

    Private Shared Sub send_s2f13_error_rsp(ByRef rmsg As DSHMSG, ByVal trid As Integer)
        HSMS.D_PutItem(rmsg, 0, IntPtr.Zero, 0)
        Dim ei As Integer = HSMS.D_SendResponse(rmsg, trid)
        formMain.OutLog("     sent L-0, ei = " & ei.ToString)
    End Sub
    ''' <summary>
    ''' Decodes a reply into a fresh TEC_NAME_LIST, logs it on success and returns the decode
    ''' status.
    ''' </summary>
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
        Dim name_list As New TEC_NAME_LIST
        Dim ei As Integer = API.DSH_DecodeS2F30(smsg.buffer, smsg.length, name_list)
        If ei = 0 Then
            disp_TEC_NAME_LIST("S2F30 rcvd", name_list)
        Else
            formMain.OutLog("----- S2F30 rcvd ei = " & ei.ToString)
        End If
        Return ei
    End Function

    ''' <summary>
    ''' Logs the first count entries numbered from 1; for ecid_list that gives 1. 1, 2. 4, 3. 5.
    ''' count must not exceed the array length.
    ''' </summary>
    Private Shared Sub disp_vid_list(ByVal title As String, ByVal vid_list() As UInteger, ByVal count As Integer)
        Dim i As Integer
        formMain.OutLog("----- " & title & "-----")
        For i = 0 To count - 1
            Dim msg As String = "      " & (i + 1).ToString & ". " & vid_list(i).ToString
            formMain.OutLog(msg)
        Next
    End Sub

    ''' <summary>
    ''' list.name_list is read as an unmanaged array of list.count pointers, each to a TEC_NAME;
    ''' nothing is read when count is 0.
    ''' </summary>
    Private Shared Sub disp_TEC_NAME_LIST(ByVal title As String, ByRef list As TEC_NAME_LIST)
        formMain.OutLog("----- " & title & "-----")
        formMain.OutLog("     name count = " & list.count.ToString)
        If list.count > 0 Then
            Dim name As String
            Dim name_link As New TEC_NAME
            ' One 256-byte scratch buffer serves min, max and nominal: each dsh_edit_vdval call
            ' writes the value as text according to name_link.format, and the text is read back as
            ' ANSI before the next call overwrites it.
            Dim p_val As IntPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(256)
            Dim ptr_list() As IntPtr = New IntPtr(list.count - 1) {}
            System.Runtime.InteropServices.Marshal.Copy(list.name_list, ptr_list, 0, list.count)
            For i As Integer = 0 To list.count - 1
                name_link = System.Runtime.InteropServices.Marshal.PtrToStructure(ptr_list(i), GetType(TEC_NAME))
                formMain.OutLog("      " & (i + 1).ToString & " name   = " & System.Runtime.InteropServices.Marshal.PtrToStringAnsi(name_link.name))
                ' format holds an item code, which is shown by its symbol.
                name = [LIB].DshGetItemSymbol(name_link.format)
                formMain.OutLog("         format  = " & name)
                [LIB].dsh_edit_vdval(p_val, name_link.format, name_link.ecmin, 0)
                name = System.Runtime.InteropServices.Marshal.PtrToStringAnsi(p_val)
                formMain.OutLog("         min     = " & name)
                [LIB].dsh_edit_vdval(p_val, name_link.format, name_link.ecmax, 0)
                name = System.Runtime.InteropServices.Marshal.PtrToStringAnsi(p_val)
                formMain.OutLog("         max     = " & name)
                [LIB].dsh_edit_vdval(p_val, name_link.format, name_link.ecdef, 0)
                name = System.Runtime.InteropServices.Marshal.PtrToStringAnsi(p_val)
                formMain.OutLog("         nominal = " & name)
                name = System.Runtime.InteropServices.Marshal.PtrToStringAnsi(name_link.units)
                formMain.OutLog("         units   = " & name)
            Next
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(p_val)
        End If
    End Sub
#End Region

End Class
