''' <summary>
''' Demonstrates the S2F49 remote command and S2F50 reply. The request carries one command with two
''' named parameters, and the reply carries an overall ack plus one ack per parameter.
''' </summary>
Class s2f49_class

#Region "Private Const"

    Private Const BUFF_SIZE As Integer = 4096 ' Encode/Decode buffer

#End Region

    ' The following codes define the variables as part of S2F49
    Private Shared trid_send As Integer = 0 ' Current TRID for S2F49
    Private Shared OBJ_SPEC As String = "PP-OBJECT"
    Private Shared RCMD As String = "PP-SELECT"
    Private Shared CP_NAME_1 As String = "PP-CC011"
    Private Shared CP_VAL_1 As String = "RCP111"
    Private Shared CP_NAME_2 As String = "PP-CC022"
    Private Shared CP_VAL_2 As String = "RCP222"

    ' The following codes define the variables as part of S2F50.
    Private Shared ACK As Integer = 0
    ''' <summary>
    ''' ACK (0) and NAK (1) become the overall ack of S2F50: 0 when the S2F49 decoded, 1 when it did
    ''' not.
    ''' </summary>
    Private Shared NAK As Integer = 1
    ''' <summary>
    ''' ACK1 and ACK2 are reported against CP_NAME_1 and CP_NAME_2 in every S2F50 this class sends.
    ''' </summary>
    Private Shared ACK1 As Integer = 1
    Private Shared ACK2 As Integer = 2

    ''' <summary>
    ''' Same flow as the other senders. Returns 0, the encoder's code, or D_SendRequest's code. wbuf
    ''' and tercmd_info are freed on every path.
    ''' </summary>
    Public Shared Function send_req() As Integer ' Send Request to device

        Dim ret As Integer
        Dim len As Integer = 0
        Dim smsg As DSHMSG = New DSHMSG
        Dim tercmd_info As TERCMD_INFO = New TERCMD_INFO
        Dim wbuf As IntPtr = Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE) ' For message structure storage

        comm_lib.set_dshmsg(smsg, 2, 49, 1, wbuf, BUFF_SIZE)

        ' 2 is the parameter count and must equal the number of DshPutTERCMD_INFO_PARA calls that
        ' follow.
        [LIB].DshInitTERCMD_INFO(tercmd_info, OBJ_SPEC, RCMD, 2)
        ' The value length comes from DshStrLen on the same string that is passed as the value.
        [LIB].DshPutTERCMD_INFO_PARA(tercmd_info, CP_NAME_1, HSMS.ICODE_A, [LIB].DshStrLen(CP_VAL_1), CP_VAL_1)
        [LIB].DshPutTERCMD_INFO_PARA(tercmd_info, CP_NAME_2, HSMS.ICODE_A, [LIB].DshStrLen(CP_VAL_2), CP_VAL_2)

        ' Encode the S2F49 message
        ret = API.DSH_EncodeS2F49(wbuf, BUFF_SIZE, tercmd_info, len)

        If ret = 0 Then
            ' If DSH_EncodeS2F49() succeed, 
            ' The smsg.length should be set
            ' The smsg.length variable should contains the data length
            ' after encode call success. This value is the number of
            ' bytes before the SML stream is sent to the share memory.
            ' If the smsg.length is not set correctly, data overflow
            ' may happend.
            smsg.length = len

            ' Send S2F49 to the equipment
            ret = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)

            If ret = 0 Then
                ' send succeed
                disp_S2F49("S2F49 sent", tercmd_info)
            Else

                formMain.OutLog("      S2F49 send request error")
            End If
        Else
            formMain.OutLog("    S2F49 Send - Encode Error")
        End If

        ' Free the output SML-2 buffer
        Runtime.InteropServices.Marshal.FreeCoTaskMem(wbuf)
        [LIB].DshFreeTERCMD_INFO(tercmd_info)

        send_req = ret

    End Function

    ''' <summary>
    ''' Always answers with S2F50 under the received trid. Only the overall ack depends on whether
    ''' decoding succeeded. Returns the D_SendResponse result; the encode result is not checked.
    ''' </summary>
    Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ret As Integer
        Dim achk As Integer
        Dim len As Integer = 0
        Dim tercmd_info As TERCMD_INFO = New TERCMD_INFO

        'An application should not process the request if the equipment is not in either the DSH_LOCAL or DSH_REMOTE
        'states ; it should simply throw away the message.

        ' Decode S2F49 message from device
        ret = API.DSH_DecodeS2F49(smsg.buffer, smsg.length, tercmd_info)

        If ret = 0 Then

            ' The Remote Command can be judged here or it can be done
            ' in the final command handler.
            ' For this example simply ACK all.
            disp_S2F49("S2F49 rcvd", tercmd_info)
            achk = ACK

        Else              ' Error

            ' Two possible errors when S2F49 is received.
            ' (1) Incorrect message structure For S2F49
            ' (2) Decode failure
            ' The user should be aware of the proper structure of S2F49 message, and
            ' should take proper error handling.
            formMain.OutLog("----- S2F49 rcvd")
            formMain.OutLog("      DSH_DecodeS2F49() error")

            ' Response S2F50 with the error code
            achk = NAK

        End If
        [LIB].DshFreeTERCMD_INFO(tercmd_info)

        Dim tercmd_err As TERCMD_ERR_INFO = New TERCMD_ERR_INFO
        Dim wmsg As DSHMSG = New DSHMSG
        Dim wbuf As IntPtr = Runtime.InteropServices.Marshal.AllocCoTaskMem(BUFF_SIZE)


        comm_lib.set_dshmsg(wmsg, 2, 50, 0, wbuf, BUFF_SIZE)
        ' 2 entries, filled at indices 0 and 1. The parameter names come from this class's
        ' constants, not from the decoded request.
        [LIB].DshInitTERCMD_ERR_INFO(tercmd_err, achk, 2)
        [LIB].DshPutTERCMD_ERR_PARA(tercmd_err, 0, CP_NAME_1, ACK1)
        [LIB].DshPutTERCMD_ERR_PARA(tercmd_err, 1, CP_NAME_2, ACK2)

        API.DSH_EncodeS2F50(wbuf, BUFF_SIZE, tercmd_err, len)

        ' Without this length, the send would not know how many encoded bytes are in wbuf.
        wmsg.length = len ' After the Encoding done, need to set the size for Sent function

        ' Response S2F50 with the error message, S2F50 sent can be move to inside Else clause
        ret = HSMS.D_SendResponse(wmsg, trid)

        disp_TERCMD_ERR("S2F50 sent", tercmd_err)

        ' Free the known working memory and error message structure
        Runtime.InteropServices.Marshal.FreeCoTaskMem(wbuf)
        [LIB].DshFreeTERCMD_ERR_INFO(tercmd_err)

        Return ret

    End Function

    ''' <summary>
    ''' Decodes and logs an S2F50. Nothing is sent back.
    ''' </summary>
    Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer

        Dim ret As Integer

        ' Declare the pointer of msg structure
        ' i.e. Raw Data in API
        Dim tercmd_err As TERCMD_ERR_INFO = New TERCMD_ERR_INFO

        ' Decode S2F50 message from device
        ret = API.DSH_DecodeS2F50(smsg.buffer, smsg.length, tercmd_err)

        If ret = 0 Then

            ' All return vlaue can be used to perform operation (such as updating the ui)
            ' In this example, the return values are simply being displayed.
            disp_TERCMD_ERR("S2F50 rcvd", tercmd_err)

        Else

            ' Two possible errors when S2F50 is received.
            ' (1) Incorrect message structure For S2F50
            ' (2) Decode failure
            ' The user should be aware of the proper structure of S2F50 message, and
            ' should take proper error handling.

            formMain.OutLog("----- S2F50 rcvd")
            formMain.OutLog("      DSH_DecodeS2F50()")

        End If
        [LIB].DshFreeTERCMD_ERR_INFO(tercmd_err)

        recv_rsp = ret

    End Function

    ' @ Utility Routines

    Private Shared Sub disp_S2F49(ByVal title As String, ByRef info As TERCMD_INFO)

        ' A 256-byte text buffer for dsh_edit_vdval, reused for each value and freed at the end.
        Dim str_vd As IntPtr = Runtime.InteropServices.Marshal.AllocCoTaskMem(256)

        formMain.OutLog(Convert.ToString("----- ") + title)

        Dim cp_idx As Integer
        Dim cpxlist_info As TERCMD_PARA = New TERCMD_PARA
        Dim tptr_cp As IntPtr() ' Pointer to CP address
        formMain.OutLog("    objspec   = " + Runtime.InteropServices.Marshal.PtrToStringAnsi(info.objspec))
        formMain.OutLog("    rcmd      = " + Runtime.InteropServices.Marshal.PtrToStringAnsi(info.rcmd))
        formMain.OutLog("    cp_count  = " + info.cp_count.ToString)

        If info.cp_count > 0 Then

            tptr_cp = New IntPtr(info.cp_count - 1) {}

            ' Copy from unmanaged to managed memory
            System.Runtime.InteropServices.Marshal.Copy(info.cp_list, tptr_cp, 0, info.cp_count)

            For cp_idx = 0 To info.cp_count - 1
                cpxlist_info = Runtime.InteropServices.Marshal.PtrToStructure(tptr_cp(cp_idx), GetType(TERCMD_PARA))

                formMain.OutLog("      " + (cp_idx + 1).ToString + ". cpname = " + Runtime.InteropServices.Marshal.PtrToStringAnsi(cpxlist_info.cpname))

                Dim cpx_count As Integer = cpxlist_info.cpx_count
                ' Values are printed only when cpx_count > 0 and cpx_list is zero. cpval_fmt,
                ' cpval_size and cpval are then each read as cpx_count entries.
                If cpx_count > 0 AndAlso cpxlist_info.cpx_list = IntPtr.Zero Then

                    Dim cpval_fmt() As Integer = New Integer(cpx_count - 1) {}
                    Runtime.InteropServices.Marshal.Copy(cpxlist_info.cpval_fmt, cpval_fmt, 0, cpx_count)

                    Dim cpval_size() As Integer = New Integer(cpx_count - 1) {}
                    Runtime.InteropServices.Marshal.Copy(cpxlist_info.cpval_size, cpval_size, 0, cpx_count)

                    Dim cpval() As IntPtr = New IntPtr(cpx_count - 1) {}
                    Runtime.InteropServices.Marshal.Copy(cpxlist_info.cpval, cpval, 0, cpx_count)

                    ' A single value is printed inline; two or more are printed under <list>.
                    If cpx_count = 1 Then
                        [LIB].dsh_edit_vdval(str_vd, cpval_fmt(0), cpval(0), 0)
                        formMain.OutLog("        val  =  " + Runtime.InteropServices.Marshal.PtrToStringAnsi(str_vd))
                    Else

                        formMain.OutLog("       <list>")
                        For cpx_no As Integer = 0 To cpx_count - 1

                            [LIB].dsh_edit_vdval(str_vd, cpval_fmt(cpx_no), cpval(cpx_no), 0)
                            formMain.OutLog("          val  =  " + Runtime.InteropServices.Marshal.PtrToStringAnsi(str_vd))
                        Next cpx_no

                    End If
                End If
            Next cp_idx
        Else
        End If

        ' Free the output buffer
        Runtime.InteropServices.Marshal.FreeCoTaskMem(str_vd)

    End Sub


    ''' <summary>
    ''' cpname_list (string pointers) and cepack_list (integers) are parallel arrays of err_count
    ''' entries, matched by index.
    ''' </summary>
    Private Shared Sub disp_TERCMD_ERR(ByVal title As String, ByRef erinfo As TERCMD_ERR_INFO)

        formMain.OutLog(Convert.ToString("----- ") + title)

        formMain.OutLog("    hack      = " + erinfo.hcack.ToString)
        formMain.OutLog("    err_count = " + erinfo.err_count.ToString)

        If erinfo.err_count > 0 Then

            Dim tptr_cpname() As IntPtr = New IntPtr(erinfo.err_count - 1) {}
            ' Copy from unmanaged to managed memory
            System.Runtime.InteropServices.Marshal.Copy(erinfo.cpname_list, tptr_cpname, 0, erinfo.err_count)

            Dim tptr_err() As Integer = New Integer(erinfo.err_count - 1) {}
            ' Copy from unmanaged to managed memory
            System.Runtime.InteropServices.Marshal.Copy(erinfo.cepack_list, tptr_err, 0, erinfo.err_count)

            For err_idx As Integer = 0 To erinfo.err_count - 1

                formMain.OutLog("      " + (err_idx + 1).ToString + ". cpname  = " + Runtime.InteropServices.Marshal.PtrToStringAnsi(tptr_cpname(err_idx)))
                formMain.OutLog("         cpack   = " + tptr_err(err_idx).ToString)
            Next err_idx

        End If

    End Sub


End Class
