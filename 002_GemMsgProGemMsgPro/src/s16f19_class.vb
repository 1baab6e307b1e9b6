' Sends, answers and logs the stream 16 function 19 request, which has no body, and its function
' 20 reply listing ids with states. send_req encodes with no buffer and a zero size, then sends
' the header with the length the encoder reports. recv_req decodes the request and, whatever the
' result, replies with the two fixed ids PJ1000 and PJ2000 and their states 2 and 3. recv_rsp
' decodes such a reply and logs it through disp_TPRJ_STATE.
Imports System.Runtime.InteropServices

Class s16f19_class
	Private Const BUFF_SIZE As Integer = 4096
	Private Shared trid_send As Integer = 0
	Private Shared PRJID1 As String = "PJ1000"
	Private Shared PRJ_STAT1 As Integer = 2
	Private Shared PRJID2 As String = "PJ2000"
	Private Shared PRJ_STAT2 As Integer = 3


	'****************************************************************************
	' NAME:		SEND S16F19
	' INPUT:	
	' OUTPUT:	Response 
	' RETURN:	Response result
	' DESC:		Procees Program Send
	'
	' HISTORY   
	' Date			Who		Comment
	'****************************************************************************
	Public Shared Function send_req() As Integer
		Dim ret As Integer
		Dim bufflen As Integer = 0
		Dim smsg As New DSHMSG

		' No buffer is allocated because the request carries no body; bufflen still comes from the
		' encoder.
		set_dshmsg(smsg, 16, 19, 1, IntPtr.Zero, 0)	' make header

		' Encode S16F19
		ret = API.DSH_EncodeS16F19(IntPtr.Zero, 0, bufflen)
		If (ret = 0) Then
			smsg.length = bufflen
			ret = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)
			If (ret = 0) Then
				Call formMain.OutLog("----- S16F19 sent")
			Else
				formMain.OutLog("      S16F19 send request error")
			End If
		Else
			Call formMain.OutLog("    S16F19 Send - Encode Error")
		End If

		Return ret
	End Function

	'****************************************************************************
	' NAME:		RECV S16F19
	' INPUT:	S16F19 
	' OUTPUT:	Response 
	' RETURN:	Response result
	' DESC:		XFER_API
	'
	' HISTORY   
	' Date			Who		Comment
	'****************************************************************************
	Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
		Dim buff As IntPtr
		Dim ret As Integer
		Dim bufflen As Integer = 0

		' Decode Received S16F19
		ret = API.DSH_DecodeS16F19(smsg.buffer, smsg.length)
		If (ret = 0) Then
			Call formMain.OutLog("----- S16F19 rcvd")
		Else
			Call formMain.OutLog("----- S16F19 rcvd")
			Call formMain.OutLog("      DSH_DecodeS16F19() error")
		End If

		' Make S16F20
		Dim list As TPRJ_STATE_LIST = New TPRJ_STATE_LIST()
		Dim res_smsg As New DSHMSG()
		buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
		set_dshmsg(res_smsg, 16, 20, 0, buff, BUFF_SIZE)	' make header
		' Initialised for two entries, matching the two id and state pairs put next.
		[LIB].DshInitTPRJ_STATE_LIST(list, 2)
		[LIB].DshPutTPRJ_STATE_LIST(list, PRJID1, PRJ_STAT1)
		[LIB].DshPutTPRJ_STATE_LIST(list, PRJID2, PRJ_STAT2)

		' The encode result is not checked; bufflen sets the reply length.
		API.DSH_EncodeS16F20(buff, BUFF_SIZE, list, bufflen)
		res_smsg.length = bufflen
		' ret becomes the send result, which is what the caller receives.
		ret = HSMS.D_SendResponse(res_smsg, trid)
		disp_TPRJ_STATE("S16F20 sent", list)

		' The list is freed only after disp_TPRJ_STATE has read it.
		Marshal.FreeCoTaskMem(buff)
		[LIB].DshFreeTPRJ_STATE_LIST(list)

		Return ret
	End Function

	'****************************************************************************
	' NAME:		RECV S16F20
	' INPUT:	S16F20 
	' OUTPUT:	
	' RETURN:	Response result
	' DESC:		XFER_API
	'
	' HISTORY   
	' Date			Who		Comment
	'****************************************************************************
	Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
		Dim AckCode As Integer
		Dim list As TPRJ_STATE_LIST

		' Decode Received S16F20
		list = New TPRJ_STATE_LIST()
		' The decode status is returned unchanged.
		AckCode = API.DSH_DecodeS16F20(smsg.buffer, smsg.length, list)
		If (AckCode = 0) Then
			disp_TPRJ_STATE("S16F20 rcvd", list)
		Else
			Call formMain.OutLog("----- S16F20 rcvd")
			Call formMain.OutLog("      DSH_DecodeS16F19()")
		End If

		Return AckCode
	End Function

	'****************************************************************************
	' NAME:		Display S16F20
	' INPUT:	S16F20
	' OUTPUT:	print 
	' RETURN:	
	' DESC:		Display ProcessPrograms Information Send
	'
	' HISTORY   
	' Date			Who		Comment
	'****************************************************************************
	Private Shared Sub disp_TPRJ_STATE(ByVal title As String, ByRef rspinfo As TPRJ_STATE_LIST)
		formMain.OutLog(Convert.ToString("----- ") & title)

		formMain.OutLog("      prj count  = " & rspinfo.prj_count.ToString)
		If (rspinfo.prj_count > 0) Then
			Dim prj_lst(rspinfo.prj_count - 1) As IntPtr
			' state_list is a native integer array that runs parallel to prj_list: index ix in
			' both belongs to the same id. For the reply sent here, ix 0 prints PJ1000 with state
			' 2 and ix 1 prints PJ2000 with state 3.
			Marshal.Copy(rspinfo.prj_list, prj_lst, 0, rspinfo.prj_count)
			Dim ix As Integer
			Dim stat_lst(rspinfo.prj_count - 1) As Integer
			Marshal.Copy(rspinfo.state_list, stat_lst, 0, rspinfo.prj_count)
			For ix = 0 To rspinfo.prj_count - 1
				formMain.OutLog("      " & CStr((ix + 1)) & ".  prjid = " & Marshal.PtrToStringAnsi(prj_lst(ix)))
				formMain.OutLog("          state = " & stat_lst(ix).ToString)
			Next
		End If
	End Sub
End Class
