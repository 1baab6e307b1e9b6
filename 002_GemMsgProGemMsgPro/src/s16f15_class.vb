' Builds, sends, answers and logs the stream 16 function 15 message and its function 16 reply,
' using the API encoders and decoders and the HSMS send calls. send_req fills one TPRJ_LIST
' through setup_prj_info, encodes it into a 4096-byte unmanaged buffer and sends it as a request.
' recv_req decodes an incoming one and always answers with a function 16 reply built from the
' received ids plus two fixed error entries. recv_rsp only decodes and logs that reply. The shared
' fields are the fixed values the outgoing message carries, and the two disp_ routines walk the
' native pointer lists to write them to formMain's log.
Imports System.Runtime.InteropServices

Class s16f15_class
	Private Const BUFF_SIZE As Integer = 4096
	''' <summary>
	''' Handed to D_SendRequest on each send; it starts at 0 and nothing else in this class assigns
	''' it.
	''' </summary>
	Private Shared trid_send As Integer = 0
	Private Shared PRJID As String = "PJ1000"
	Private Shared MF As Integer = 13
	Private Shared CARID As String = "CARID001"
	Private Shared PRRECIPEMETHOD As Integer = 1
	Private Shared PRPROCSSSTART As Integer = 1
	Private Shared PRPAUSEEVENT As UInteger = 100
	Private Shared RCPSPEC As String = "RCP100"
	Private Shared RCPBODY As String = "RCPBODY100020003000"
	Private Shared PARA_ATTR_1 As String = "RCPPARA_1"
	Private Shared PARA_DATA_1 As String = "PARAVAL-10000"
	Private Shared PARA_ATTR_2 As String = "RCPPARA_2"
	Private Shared PARA_DATA_2 As String = "PARAVAL-20000"
	Private Shared ACK As Integer = 0
	Private Shared NAK As Integer = 1
	Private Shared ERR1_CODE As Integer = 3
	Private Shared ERR1_TEXT As String = "ERROR-100"
	Private Shared ERR2_CODE As Integer = 3
	Private Shared ERR2_TEXT As String = "ERROR-200"

	'****************************************************************************
	' NAME:		SEND S16F15
	' INPUT:	
	' OUTPUT:	Response 
	' RETURN:	Response result
	' DESC:		Procees Program Send
	'
	' HISTORY   
	' Date			Who		Comment
	'****************************************************************************
	Public Shared Function send_req() As Integer
		Dim buff As IntPtr
		Dim ret As Integer
		Dim prj_list As TPRJ_LIST
		Dim info As TPRJ_INFO
		Dim bufflen As Integer = 0

		Dim smsg As New DSHMSG

		' smsg points into this buffer, so it must stay allocated until D_SendRequest returns; it
		' is released only at the end, on every path, together with prj_list.
		buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
		' Every request built in these classes passes 1 as the third argument, and every reply
		' passes 0.
		set_dshmsg(smsg, 16, 15, 1, buff, BUFF_SIZE)	' make header
		prj_list = New TPRJ_LIST()
		' The list is initialised for one entry, matching the single TPRJ_INFO put into it below.
		[LIB].DshInitTPRJ_LIST(prj_list, 1)

		info = New TPRJ_INFO()
		setup_prj_info(info)
		' info is freed right after it is put into the list, and only the list is used from here
		' on, so the free has to stay after the put.
		[LIB].DshPutTPRJ_LIST(prj_list, info)
		[LIB].DshFreeTPRJ_INFO(info)

		' On success bufflen receives the encoded size, which becomes the message length. ret is 0
		' only when encoding worked, and it then carries the send result back to the caller.
		ret = API.DSH_EncodeS16F15(buff, BUFF_SIZE, prj_list, bufflen)
		If (ret = 0) Then
			' encode success
			smsg.length = bufflen
			ret = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)
			If (ret = 0) Then
				' Logging happens only once the send has succeeded, so a failed send never prints
				' the message contents.
				disp_S16F15("S16F15 sent", prj_list)
			Else
				formMain.OutLog("      S16F15 send request error")
			End If
		Else
			' encode error
			Call formMain.OutLog("    S16F15 Send - Encode Error")
		End If

		' Both frees run whatever the encode or send outcome was.
		[LIB].DshFreeTPRJ_LIST(prj_list)
		Marshal.FreeCoTaskMem(buff)
		Return ret
	End Function

	'****************************************************************************
	' NAME:		RECV S16F15
	' INPUT:	S16F15 
	' OUTPUT:	Response 
	' RETURN:	Response result
	' DESC:		XFER_API
	'
	' HISTORY   
	' Date			Who		Comment
	'****************************************************************************
	Public Shared Function recv_req(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
		Dim ret As Integer
		Dim prj_list As TPRJ_LIST
		Dim err_info As TPRJ_ERR_INFO
		Dim bufflen As Integer = 0
		Dim ack_code As Integer
		Dim buff As IntPtr

		' Decode Received S16F15
		prj_list = New TPRJ_LIST()
		' The decode result only chooses the ack code: 0 gives ACK (0), anything else gives NAK
		' (1). The reply is sent in both cases.
		ret = API.DSH_DecodeS16F15(smsg.buffer, smsg.length, prj_list)
		If (ret = 0) Then
			disp_S16F15("S16F15 rcvd", prj_list)
			ack_code = s16f15_class.ACK
		Else
			Call formMain.OutLog("----- S16F15 rcvd")
			Call formMain.OutLog("      DSH_DecodeS16F15() error")
			ack_code = s16f15_class.NAK
		End If

		' Make S16F16
		err_info = New TPRJ_ERR_INFO()
		Dim res_smsg As New DSHMSG()
		buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
		set_dshmsg(res_smsg, 16, 16, 0, buff, BUFF_SIZE)
		' The reply carries ack_code and the same two fixed error entries, ERR1 and ERR2, both
		' with code 3, whether decoding worked or not.
		[LIB].DshInitTPRJ_ERR_INFO(err_info, 1, ack_code, 2)
		[LIB].DshPutTPRJ_ERR_INFO(err_info, ERR1_CODE, ERR1_TEXT)
		[LIB].DshPutTPRJ_ERR_INFO(err_info, s16f15_class.ERR2_CODE, ERR2_TEXT)

		' The decoded list is a native array of TPRJ_INFO pointers. It is copied into a managed
		' IntPtr array, and each entry is read as a structure only to take its prjobid. With
		' prj_count 2, two ids are added to the reply.
		If (prj_list.prj_count > 0) Then
			Dim list(prj_list.prj_count - 1) As IntPtr
			Marshal.Copy(prj_list.prj_list, list, 0, prj_list.prj_count)
			Dim ix As Integer
			For ix = 0 To prj_list.prj_count - 1
				[LIB].DshPutTPRJ_ERR_PRJID(err_info, CType(Marshal.PtrToStructure(list(ix), GetType(TPRJ_INFO)), TPRJ_INFO).prjobid)
			Next
		End If
		' The encode result is not checked here; bufflen from this call sets the reply length.
		API.DSH_EncodeS16F16(buff, BUFF_SIZE, err_info, bufflen)
		res_smsg.length = bufflen
		' ret now holds the send result, so the decode outcome reaches the caller only through the
		' ack code inside the reply.
		ret = HSMS.D_SendResponse(res_smsg, trid)
		disp_TPRJ_ERR_INFO("S16F16 sent", err_info)

		' These frees run after the reply has been logged, because disp_TPRJ_ERR_INFO still reads
		' err_info.
		[LIB].DshFreeTPRJ_LIST(prj_list)
		Marshal.FreeCoTaskMem(buff)
		[LIB].DshFreeTPRJ_ERR_INFO(err_info)
		Return ret
	End Function

	'****************************************************************************
	' NAME:		RECV S16F16
	' INPUT:	S16F16 
	' OUTPUT:	
	' RETURN:	Response result
	' DESC:		XFER_API
	'
	' HISTORY   
	' Date			Who		Comment
	'****************************************************************************
	Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
		Dim ret As Integer
		Dim err_info As TPRJ_ERR_INFO
		err_info = New TPRJ_ERR_INFO()

		' The decode status is the return value; err_info is only logged.
		ret = API.DSH_DecodeS16F16(smsg.buffer, smsg.length, err_info)
		If (ret = 0) Then
			disp_TPRJ_ERR_INFO("S16F16 rcvd", err_info)
		Else
			Call formMain.OutLog("----- S16F16 rcvd")
			Call formMain.OutLog("      DSH_DecodeS16F15()")
		End If

		Return ret
	End Function

	'****************************************************************************
	' NAME:		Display S16F15
	' INPUT:	S16F15
	' OUTPUT:	print 
	' RETURN:	
	' DESC:		Display ProcessPrograms Information Send
	'
	' HISTORY   
	' Date			Who		Comment
	'****************************************************************************
	Private Shared Sub disp_S16F15(ByVal title As String, ByRef list As TPRJ_LIST)
		Dim ix_prj As Integer
		Dim ix_car As Integer
		Dim ix_slot As Integer
		Dim ix_par As Integer
		Dim ix_ce As Integer

		Dim cpval As New IntPtr
		' Scratch buffer that dsh_edit_vdval fills with each parameter value as text. It is reused
		' for every parameter and freed once after all projects are printed.
		cpval = Marshal.AllocCoTaskMem(2156)

		formMain.OutLog(Convert.ToString("----- ") & title)

		' With prj_count 0 this is an empty array, nothing is copied, and the loop below does not run.
		Dim prj_ary(list.prj_count - 1) As IntPtr
		If (list.prj_count > 0) Then Marshal.Copy(list.prj_list, prj_ary, 0, list.prj_count)
		For ix_prj = 0 To list.prj_count - 1

			' Each level is reached the same way: a count plus a native array of pointers, copied
			' into a managed array, with each pointer read by PtrToStructure. Every count is
			' checked to be above zero before its array is sized.
			Dim prj_info As TPRJ_INFO = CType(Marshal.PtrToStructure(prj_ary(ix_prj), GetType(TPRJ_INFO)), TPRJ_INFO)
			formMain.OutLog("     prjobid      = " & Marshal.PtrToStringAnsi(prj_info.prjobid))
			formMain.OutLog("     mf           = " & prj_info.mf.ToString)
			formMain.OutLog("     car_count    = " & prj_info.car_count.ToString)

			If (prj_info.car_count > 0) Then
				Dim car_ary(prj_info.car_count - 1) As IntPtr
				Marshal.Copy(prj_info.car_list, car_ary, 0, prj_info.car_count)

				For ix_car = 0 To prj_info.car_count - 1
					Dim car_info As TCAR_INFO = CType(Marshal.PtrToStructure(car_ary(ix_car), GetType(TCAR_INFO)), TCAR_INFO)
					formMain.OutLog("        " & CStr((ix_car + 1)) & ". carid      = " & Marshal.PtrToStringAnsi(car_info.carid))
					formMain.OutLog("           slot_count = " & car_info.slot_count.ToString)

					If (car_info.slot_count > 0) Then
						Dim slot_ary(car_info.slot_count - 1) As IntPtr
						Marshal.Copy(car_info.slot_list, slot_ary, 0, car_info.slot_count)

						For ix_slot = 0 To car_info.slot_count - 1
							Dim slot_info As TSLOT_INFO = CType(Marshal.PtrToStructure(slot_ary(ix_slot), GetType(TSLOT_INFO)), TSLOT_INFO)
							' For messages built by setup_prj_info, these ids run from 1 to 25.
							formMain.OutLog("             " & CStr((ix_slot + 1)) & ". slot_id = " & slot_info.slotid.ToString)
						Next

					End If

				Next

			End If

			formMain.OutLog("      prrecipemethod = " & prj_info.prrecipemethod.ToString)

			' A zero pointer means the project has no recipe, so that whole block is skipped.
			If (prj_info.rcp_info <> IntPtr.Zero) Then
				Dim rcp_info As TRCP_INFO
				rcp_info = New TRCP_INFO()
				rcp_info = CType(Marshal.PtrToStructure(prj_info.rcp_info, GetType(TRCP_INFO)), TRCP_INFO)

				formMain.OutLog("      rcpspec        = " & Marshal.PtrToStringAnsi(rcp_info.rcpspec))
				formMain.OutLog("      rcp para count = " & rcp_info.para_count.ToString)

				If (rcp_info.para_count > 0) Then
						Dim rcppara(rcp_info.para_count - 1) As IntPtr
						Marshal.Copy(rcp_info.para_list, rcppara, 0, rcp_info.para_count)

						For ix_par = 0 To rcp_info.para_count - 1
							Dim para As TRCP_PARA = CType(Marshal.PtrToStructure(rcppara(ix_par), GetType(TRCP_PARA)), TRCP_PARA)
							formMain.OutLog("        " & CStr((ix_par + 1)) & ". rcpparnm  = " & Marshal.PtrToStringAnsi(para.rcpparnm))

							' par_fmt tells dsh_edit_vdval how to read rcpparval before it writes
							' the text into cpval.
							[LIB].dsh_edit_vdval(cpval, para.par_fmt, para.rcpparval, 0)
							formMain.OutLog("           cpval     = " & Marshal.PtrToStringAnsi(cpval))
						Next

				End If

			End If

			formMain.OutLog("      prprocessstart   = " & prj_info.prprocessstart.ToString)
			formMain.OutLog("      pauseevent count = " & prj_info.ceid_count.ToString)

			If (prj_info.ceid_count > 0) Then
				' Pause event ids are stored as plain integers rather than pointers, so they are
				' copied straight into an Integer array.
				Dim ceid(prj_info.ceid_count - 1) As Integer
				Marshal.Copy(prj_info.pause_ceid_list, ceid, 0, prj_info.ceid_count)

				For ix_ce = 0 To prj_info.ceid_count - 1
					formMain.OutLog("        " & CStr((ix_ce + 1)) & ". ceid   = " & ceid(ix_ce).ToString)
				Next

			End If

		Next ix_prj

		Marshal.FreeCoTaskMem(cpval)

	End Sub

	'*********************************************************
	' name:		dsp_TPRJ_ERR_INFO()
	' input:	
	' output:	nune
	' return:	
	' desc:		
	'---------------------------------------------------------
	' history
	' date		   who    comment
	'*********************************************************
	Private Shared Sub disp_TPRJ_ERR_INFO(ByVal title As String, ByRef erinfo As TPRJ_ERR_INFO)

		formMain.OutLog(Convert.ToString("----- ") & title)

		If (erinfo.prj_count > 0) Then
			Dim p_prjlst(erinfo.prj_count - 1) As IntPtr
			' Here prj_list holds string pointers directly, unlike TPRJ_LIST, so each entry is
			' read with PtrToStringAnsi.
			Marshal.Copy(erinfo.prj_list, p_prjlst, 0, erinfo.prj_count)
			For i As Integer = 0 To erinfo.prj_count - 1
				formMain.OutLog("    prjobid   = " & Marshal.PtrToStringAnsi(p_prjlst(i)))
			Next
		End If


		formMain.OutLog("    acka      = " & erinfo.acka.ToString)
		formMain.OutLog("    err_count = " & erinfo.err_count.ToString)

		If (erinfo.err_count > 0) Then
			Dim p_errlst(erinfo.err_count - 1) As IntPtr
			Marshal.Copy(erinfo.err_list, p_errlst, 0, erinfo.err_count)
			' A single TERR_INFO is overwritten for each error entry.
			Dim erinfo_tmp As TERR_INFO = New TERR_INFO()
			For i As Integer = 0 To erinfo.err_count - 1
				erinfo_tmp = CType(Marshal.PtrToStructure(p_errlst(i), GetType(TERR_INFO)), TERR_INFO)
				formMain.OutLog("      " & CStr((i + 1)) & ". errcode  = " & erinfo_tmp.errcode.ToString)
				formMain.OutLog("         errtext  = " & Marshal.PtrToStringAnsi(erinfo_tmp.errtext))
			Next
		End If
	End Sub

	''' <summary>
	''' Fills info with one project: id PRJID, a recipe with two text parameters, one carrier with
	''' 25 slots and one pause event id. Each part is built in a local structure, put into info and
	''' then freed, so every put has to come before its free.
	''' </summary>
	Private Shared Sub setup_prj_info(ByRef info As TPRJ_INFO)
		Dim car_info As TCAR_INFO
		Dim cnt As Integer
		Dim rcp_info As TRCP_INFO
		rcp_info = New TRCP_INFO()
		car_info = New TCAR_INFO()
		Dim slot_info As New TSLOT_INFO()

		[LIB].DshInitTPRJ_INFO(info, PRJID, MF, 1, PRRECIPEMETHOD, PRPROCSSSTART, 1)

		' かならず作成する
		[LIB].DshInitTRCP_INFO(rcp_info, RCPSPEC, RCPBODY, 2)
		' Each parameter is given as name, format code HSMS.ICODE_A, the length from DshStrLen,
		' and the value. The count 2 passed to DshInitTRCP_INFO matches these two puts.
		[LIB].DshPutTRCP_PARA(rcp_info, PARA_ATTR_1, HSMS.ICODE_A, [LIB].DshStrLen(PARA_DATA_1), PARA_DATA_1)
		[LIB].DshPutTRCP_PARA(rcp_info, PARA_ATTR_2, HSMS.ICODE_A, [LIB].DshStrLen(PARA_DATA_2), PARA_DATA_2)

		[LIB].DshPutPrjRcpInfo(info, rcp_info)
		[LIB].DshFreeTRCP_INFO(rcp_info)

		'++++++++++++++++++++++++++++++++++++++++++++++++
		' TCAR_INFO
		'------------------------------------------------
		[LIB].DshInitTCAR_INFO(car_info, CARID, "", 0, 0, 0, "", 25)
		' cnt runs from 0 to 24, giving slot ids 1 to 25. slot_info is reused and freed after each
		' put.
		For cnt = 0 To 24
			[LIB].DshInitTCAR_SLOT_INFO(slot_info, cnt + 1, "", "", "")
			[LIB].DshPutTCAR_SLOT_INFO(car_info, slot_info)
			[LIB].DshFreeTSLOT_INFO(slot_info)
		Next
		[LIB].DshPutPrjCarInfo(info, car_info)

		[LIB].DshFreeTCAR_INFO(car_info)

		'++++++++++++++++++++++++++++++++++++++++++++++++
		' pauseevent ceid
		'------------------------------------------------
		[LIB].DshPutPrjPauseCeid(info, CInt(PRPAUSEEVENT))

	End Sub
End Class
