Imports System.Runtime.InteropServices

''' <summary>
''' Sends S16F21, answers it with S16F22 reporting PRJOBSPACE (128), and logs both.
''' </summary>
Class s16f21_class
	Private Const BUFF_SIZE As Integer = 4096
	Private Shared trid_send As Integer = 0
	Private Shared PRJOBSPACE As Integer = 128


	'****************************************************************************
	' NAME:		SEND S16F21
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

		' No buffer is allocated. The encoder gets a null buffer of size 0 and sets bufflen.
		set_dshmsg(smsg, 16, 21, 1, IntPtr.Zero, 0)	' make header

		' Encode S16F21
		ret = API.DSH_EncodeS16F21(IntPtr.Zero, 0, bufflen)
		If (ret = 0) Then
			smsg.length = bufflen
			ret = HSMS.D_SendRequest(comm_lib.dvno, smsg, trid_send)
			If (ret = 0) Then
				formMain.OutLog("----- S16F21 sent")
			Else
				formMain.OutLog("      S16F21 send request error")
			End If
		Else
			Call formMain.OutLog("    S16F21 Send - Encode Error")
		End If

		Return ret
	End Function

	'****************************************************************************
	' NAME:		RECV S16F21
	' INPUT:	S16F21 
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

		' Decode Received S16F21
		ret = API.DSH_DecodeS16F21(smsg.buffer, smsg.length)
		If (ret = 0) Then
			formMain.OutLog("----- S16F21 rcvd")
		Else
			formMain.OutLog("----- S16F21 rcvd")
			formMain.OutLog("      DSH_DecodeS16F21() error")
		End If

		' Make S16F22
		Dim res_smsg As New DSHMSG()
		buff = Marshal.AllocCoTaskMem(BUFF_SIZE)
		set_dshmsg(res_smsg, 16, 22, 0, buff, BUFF_SIZE)	' make header

		' Reports the fixed space value. The bufflen set here becomes the reply length.
		API.DSH_EncodeS16F22(buff, BUFF_SIZE, PRJOBSPACE, bufflen)
		res_smsg.length = bufflen
		' This send result is what gets returned, not the decode result.
		ret = HSMS.D_SendResponse(res_smsg, trid)
		formMain.OutLog("----- S16F22 sent")
		formMain.OutLog("      space  = " & PRJOBSPACE.ToString)

		Marshal.FreeCoTaskMem(buff)

		Return ret
	End Function
	'****************************************************************************
	' NAME:		RECV S16F22
	' INPUT:	S16F22 
	' OUTPUT:	
	' RETURN:	Response result
	' DESC:		XFER_API
	'
	' HISTORY   
	' Date			Who		Comment
	'****************************************************************************
	Public Shared Function recv_rsp(ByRef smsg As DSHMSG, ByVal trid As Integer) As Integer
		' space stays 0 unless the decode sets it, and it is logged only when ret is 0.
		Dim space As Integer = 0
		Dim ret As Integer

		' Decode Received S16F22
		ret = API.DSH_DecodeS16F22(smsg.buffer, smsg.length, space)
		' Display Recevied S16F22
		If (ret = 0) Then
			formMain.OutLog("----- S16F22 rcvd")
			formMain.OutLog("      space = " & space.ToString)
		Else
			formMain.OutLog("----- S16F22 rcvd")
			formMain.OutLog("      DSH_DecodeS16F21()")
		End If

		Return ret
	End Function
End Class
