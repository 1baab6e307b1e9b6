' Sends, answers and logs the stream 16 function 17 request, which carries a list of id strings,
' and its function 18 reply. send_req puts the two fixed ids into a TPRJ_DEQ_INFO, encodes it and
' sends it. recv_req decodes an incoming request and always replies with the received ids, an ack
' or nak code and two fixed error entries. recv_rsp decodes and logs that reply. Both display
' routines read the ids as native arrays of string pointers.
Imports System.Runtime.InteropServices

Class s16f17_class
	Private Const BUFF_SIZE As Integer = 4096
	''' <summary>
	''' Handed to D_SendRequest on each send; it starts at 0 and nothing else here assigns it.
	''' </summary>
	Private Shared trid_send As Integer = 0
	Private Shared PRJID1 As String = "PJ1000"
	Private Shared PRJID2 As String = "PJ2000"
	Private Shared PJACK As Integer = 0
	Private Shared PJNAK As Integer = 1
	Private Shared ERR1_CODE As Integer = 2
	Private Shared ERR1_TEXT As String = "ERROR-100"
	Private Shared ERR2_CODE As Integer = 3
	Private Shared ERR2_TEXT As String = "ERROR-200"

	'****************************************************************************
	' NAME:		SEND S16F17
	' INPUT:	
	' OUTPUT:	Response 
	' RETURN:	Response result
	' DESC:		Procees Program Send
	'
	' HISTORY   
	' Date			Who		Comment
	'****************************************************************************
	Shared Function send_req() As Integer
		Dim buff As IntPtr
		Dim ret As Integer
		Dim bufflen As Integer = 0
		Dim deq_info As TPRJ_DEQ_INFO
		Dim smsg As New DSHMSG

		buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
		set_dshmsg(smsg, 16, 17, 1, buff, BUFF_SIZE)	' make header

		' Make OUT Message
		deq_info = New TPRJ_DEQ_INFO()
		' Initialised for two entries, matching the two puts that follow.
		[LIB].DshInitTPRJ_DEQ_INFO(deq_info, 2)
		[LIB].DshPutTPRJ_DEQ_INFO(deq_info, PRJID1)
		[LIB].DshPutTPRJ_DEQ_INFO(deq_info, PRJID2)

		' Encode S16F17
		ret = API.DSH_EncodeS16F17(buff, BUFF_SIZE, deq_info, bufflen)
		If (ret = 0) Then
			smsg.length = bufflen
			ret = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)
			If (ret = 0) Then
				disp_S16F17("S16F17 sent", deq_info)
			Else
				formMain.OutLog("      S16F17 send request error")
			End If
		Else
			Call formMain.OutLog("    S16F17 Send - Encode Error")
		End If

		' The buffer is freed on every path, and only after the send call that reads it through
		' smsg.
		Marshal.FreeCoTaskMem(buff)
		Return ret
	End Function

	'****************************************************************************
	' NAME:		RECV S16F17
	' INPUT:	S16F17 
	' OUTPUT:	Response 
	' RETURN:	Response result
	' DESC:		XFER_API
	'
	' HISTORY   
	' Date			Who		Comment
	'****************************************************************************
	Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
		Dim ack As Integer
		Dim buff As IntPtr
		Dim ret As Integer
		Dim err_info As TPRJ_ERR_INFO
		Dim bufflen As Integer = 0
		Dim deq_info As TPRJ_DEQ_INFO

		' Decode Received S16F17
		deq_info = New TPRJ_DEQ_INFO()
		' A decode of 0 gives PJACK (0); anything else gives PJNAK (1). The reply is sent in
		' either case.
		ret = API.DSH_DecodeS16F17(smsg.buffer, smsg.length, deq_info)
		If (ret = 0) Then
			disp_S16F17("S16F17 rcvd", deq_info)
			ack = PJACK
		Else
			Call formMain.OutLog("----- S16F17 rcvd")
			Call formMain.OutLog("      DSH_DecodeS16F17() error")
			ack = PJNAK
		End If

		' Make S16F18
		err_info = New TPRJ_ERR_INFO()
		Dim res_smsg As New DSHMSG()
		buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
		set_dshmsg(res_smsg, 16, 18, 0, buff, BUFF_SIZE)
		' The reply is initialised with the request's own project count. With two decoded ids, the
		' loop below adds both, and the two fixed error entries are added whatever the count.
		[LIB].DshInitTPRJ_ERR_INFO(err_info, deq_info.prj_count, ack, 2)
		[LIB].DshPutTPRJ_ERR_INFO(err_info, ERR1_CODE, ERR1_TEXT)
		[LIB].DshPutTPRJ_ERR_INFO(err_info, ERR2_CODE, ERR2_TEXT)

		If (deq_info.prj_count > 0) Then
			Dim list(deq_info.prj_count - 1) As IntPtr
			Marshal.Copy(deq_info.prj_list, list, 0, deq_info.prj_count)
			Dim ix As Integer
			For ix = 0 To deq_info.prj_count - 1
				' The request's entries are already string pointers, so they are passed straight
				' through, with no structure read as in S16F15.
				[LIB].DshPutTPRJ_ERR_PRJID(err_info, list(ix))
			Next
		End If

		' The encode result is not checked; bufflen sets the reply length.
		API.DSH_EncodeS16F18(buff, BUFF_SIZE, err_info, bufflen)
		res_smsg.length = bufflen
		' The return value is the send result, not the decode result.
		ret = HSMS.D_SendResponse(res_smsg, trid)
		disp_TPRJ_ERR_INFO("S16F18 sent", err_info)

		Marshal.FreeCoTaskMem(buff)
		[LIB].DshFreeTPRJ_ERR_INFO(err_info)
		Return ret
	End Function

	'****************************************************************************
	' NAME:		RECV S16F18
	' INPUT:	S16F18 
	' OUTPUT:	
	' RETURN:	Response result
	' DESC:		XFER_API
	'
	' HISTORY   
	' Date			Who		Comment
	'****************************************************************************
	Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
		Dim AckCode As Integer
		Dim err_info As TPRJ_ERR_INFO

		' Decode Received S16F18
		err_info = New TPRJ_ERR_INFO()
		' The decode status is returned as is; err_info is only logged.
		AckCode = API.DSH_DecodeS16F18(smsg.buffer, smsg.length, err_info)
		If (AckCode = 0) Then
			disp_TPRJ_ERR_INFO("S16F18 rcvd", err_info)
		Else
			Call formMain.OutLog("----- S16F18 rcvd")
			Call formMain.OutLog("      DSH_DecodeS16F17()")
		End If

		Return AckCode
	End Function

	'****************************************************************************
	' NAME:		Display S16F17
	' INPUT:	S16F17
	' OUTPUT:	print 
	' RETURN:	
	' DESC:		Display ProcessPrograms Information Send
	'
	' HISTORY   
	' Date			Who		Comment
	'****************************************************************************
	Private Shared Sub disp_S16F17(ByVal title As String, ByRef info As TPRJ_DEQ_INFO)
		formMain.OutLog(Convert.ToString("----- ") & title)

		'++++++++++++++++++++++++++++++++++++++++++++++++
		' prjid  
		'------------------------------------------------
		formMain.OutLog("     prjid count  = " & info.prj_count.ToString)
		If (info.prj_count > 0) Then
			Dim ptr(info.prj_count - 1) As IntPtr
			' prj_count pointers are copied from the native array before each one is read as an
			' ANSI string.
			Marshal.Copy(info.prj_list, ptr, 0, info.prj_count)
			Dim ix As Integer
			For ix = 0 To info.prj_count - 1
				formMain.OutLog("       " & CStr((ix + 1)) & ". prjobid  = " & Marshal.PtrToStringAnsi(ptr(ix)))
			Next
		End If
	End Sub

	Private Shared Sub disp_TPRJ_ERR_INFO(ByVal title As String, ByRef erinfo As TPRJ_ERR_INFO)

		formMain.OutLog(Convert.ToString("----- ") & title)

		formMain.OutLog("     prjid count  = " & erinfo.prj_count.ToString)

		If (erinfo.prj_count > 0) Then
			Dim p_prjlst(erinfo.prj_count - 1) As IntPtr
			Marshal.Copy(erinfo.prj_list, p_prjlst, 0, erinfo.prj_count)
			Dim i As Integer
			For i = 0 To erinfo.prj_count - 1
				formMain.OutLog("       " & CStr((i + 1)) & ". prjobid  = " & Marshal.PtrToStringAnsi(p_prjlst(i)))
			Next
		End If

		formMain.OutLog("    acka      = " & erinfo.acka.ToString)
		formMain.OutLog("    err_count = " & erinfo.err_count.ToString)

		If (erinfo.err_count > 0) Then
			Dim p_errlst(erinfo.err_count - 1) As IntPtr
			' Each error entry is a pointer to a TERR_INFO, read into one reused structure.
			Marshal.Copy(erinfo.err_list, p_errlst, 0, erinfo.err_count)
			Dim erinfo_tmp As TERR_INFO = New TERR_INFO()
			Dim i As Integer
			For i = 0 To erinfo.err_count - 1
				erinfo_tmp = CType(Marshal.PtrToStructure(p_errlst(i), GetType(TERR_INFO)), TERR_INFO)
				formMain.OutLog("      " & CStr((i + 1)) & ". errcode  = " & erinfo_tmp.errcode.ToString)
				formMain.OutLog("         errtext  = " & Marshal.PtrToStringAnsi(erinfo_tmp.errtext))
			Next
		End If
	End Sub

End Class
