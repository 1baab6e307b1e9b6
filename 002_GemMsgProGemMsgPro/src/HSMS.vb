' Binds a managed class to the native dshdr2.dll SECS/HSMS message driver and adds a few helpers
' over it. The constants are item type codes, result codes and setting values that callers pass to
' or compare with the driver calls. Each Declare maps a managed signature onto a stdcall-decorated
' export, and overloads of one export differ only in how the data argument is marshaled.
' init_icode_name must run before get_ic_name can turn a type code into a name. GetItemCodeSize,
' D_GetItemExtA and D_GetItemNext sit on D_GetItemSize and D_GetItem: they probe the type of the
' current item, or read it into an unmanaged buffer and NUL-terminate text items.
Imports System.Runtime.InteropServices.Marshal
Public Class HSMS
    ''' <summary>
    ''' Item type codes passed as icode to the item get, put and size calls, and used as keys by the
    ''' name table below.
    ''' </summary>
    Public Const ICODE_L As Integer = 0
    Public Const ICODE_A As Integer = &H10
    Public Const ICODE_J As Integer = &H11
    Public Const ICODE_B As Integer = 8
    Public Const ICODE_I1 As Integer = &H19
    Public Const ICODE_I2 As Integer = &H1A
    Public Const ICODE_I4 As Integer = &H1C
    Public Const ICODE_I8 As Integer = &H18
    Public Const ICODE_U1 As Integer = &H29
    Public Const ICODE_U2 As Integer = &H2A
    Public Const ICODE_U4 As Integer = &H2C
    Public Const ICODE_U8 As Integer = &H28
    Public Const ICODE_F4 As Integer = &H24
    Public Const ICODE_F8 As Integer = &H20
    Public Const ICODE_BOOLEAN As Integer = 9
    ''' <summary>
    ''' Terminating code: D_GetItemNext stops when the message reports it as the next code, and
    ''' get_ic_name maps it to "END".
    ''' </summary>
    Public Const ICODE_END As Integer = 61
    ''' <summary>
    ''' Driver results: zero and positive values are successes and negative values are failures, so
    ''' callers can test the sign before checking a specific code.
    ''' </summary>
    Public Const EI_NORMAL As Integer = 0
    Public Const EI_POLL_TRUE As Integer = 1
    Public Const EI_SEND_OK As Integer = 2
    Public Const EI_SEND_W2_OK As Integer = 3
    Public Const EI_ERROR As Integer = -1
    Public Const EI_DVR_NOT_OPENED As Integer = -2
    Public Const EI_DVR_ALREADY_OPENED As Integer = -3
    Public Const EI_DEVICE_NOT_OPENED As Integer = -4
    Public Const EI_DEVICE_ALREADY_OPENED As Integer = -5
    Public Const EI_DEVICE_UNDEFINED As Integer = -6
    Public Const EI_PORT_NOT_OPENED As Integer = -7
    Public Const EI_PORT_ALREADY_OPENED As Integer = -8
    Public Const EI_PORT_UNDEFINED As Integer = -9
    Public Const EI_POLL_FALSE As Integer = -10
    Public Const EI_SEND_FAIL As Integer = -11
    Public Const EI_TRID_BUSY As Integer = -12
    Public Const EI_TRID_NOT_FOUND As Integer = -13
    Public Const EI_TR_TIMEOUT As Integer = -14
    Public Const EI_ABORT As Integer = -15
    Public Const EI_DATA_ITEM_ERR As Integer = -16
    Public Const EI_TYPE_ERR As Integer = -17
    Public Const EI_ITEM_POS_ERR As Integer = -18
    Public Const EI_ARRAY_SIZE_ERR As Integer = -19
    Public Const EI_MSG_FORMAT_ERR As Integer = -20
    Public Const EI_MSG_SIZE_ERR As Integer = -21
    Public Const EI_SEND_W2_FAIL As Integer = -22
    ''' <summary>
    ''' Shares the value 1 with EI_POLL_TRUE, so a result of 1 can only be read by knowing which
    ''' call returned it.
    ''' </summary>
    Public Const EI_NOT_READY As Integer = 1
    ''' <summary>
    ''' Connection states, ordered from no TCP link, through connected but not selected, to
    ''' selected.
    ''' </summary>
    Public Const TCPIP_NOT_CONNECTED As Integer = 0
    Public Const HSMS_NOT_SELECTED As Integer = 1
    Public Const HSMS_SELECTED As Integer = 2
    ''' <summary>
    ''' These settings come in pairs that reuse the values 0 and 1, so a constant only has meaning
    ''' next to the setting its prefix names.
    ''' </summary>
    Public Const DSH_P_SECS As Integer = 0
    Public Const DSH_P_HSMS As Integer = 1
    Public Const DSH_P_EQUPMENT As Integer = 0
    Public Const DSH_P_HOST As Integer = 1
    Public Const DSH_P_ACTIVE As Integer = 0
    Public Const DSH_P_PASSIVE As Integer = 1
    Public Declare Sub D_DshEng3 Lib "dshdr2.dll" Alias "_D_DshEng3@0" ()
    Public Declare Sub D_DshEng3Port Lib "dshdr2.dll" Alias "_D_DshEng3Port@0" ()
    ''' <summary>
    ''' Two overloads of one export: the first passes the address of a Byte, normally the first
    ''' element of a caller-built byte array, and the second marshals a String.
    ''' </summary>
    Public Declare Function D_StartDriver Lib "dshdr2.dll" Alias "_D_StartDriver@4" (ByRef ConfigFile As Byte) As Integer
    Public Declare Function D_StartDriver Lib "dshdr2.dll" Alias "_D_StartDriver@4" (ByVal ConfigFile As String) As Integer
    Public Declare Function D_StopDriver Lib "dshdr2.dll" Alias "_D_StopDriver@0" () As Integer
    Public Declare Function D_StartPort Lib "dshdr2.dll" Alias "_D_StartPort@4" (ByVal ptno As Integer) As Integer
    Public Declare Function D_StopPort Lib "dshdr2.dll" Alias "_D_StopPort@4" (ByVal ptno As Integer) As Integer
    Public Declare Function D_StartDevice Lib "dshdr2.dll" Alias "_D_StartDevice@4" (ByVal dvno As Integer) As Integer
    Public Declare Function D_StopDevice Lib "dshdr2.dll" Alias "_D_StopDevice@4" (ByVal dvno As Integer) As Integer
    ''' <summary>
    ''' ByRef passes the addresses of msg and tridptr, so the driver can write into both.
    ''' </summary>
    Public Declare Function D_SendRequest Lib "dshdr2.dll" Alias "_D_SendRequest@12" (ByVal dvno As Integer, ByRef msg As DSHMSG, ByRef tridptr As Integer) As Integer
    Public Declare Function D_SendResponse Lib "dshdr2.dll" Alias "_D_SendResponse@8" (ByRef msg As DSHMSG, ByVal trid As Integer) As Integer
    Public Declare Function D_Receive Lib "dshdr2.dll" Alias "_D_Receive@8" (ByVal trid As Integer, ByRef msg As DSHMSG) As Integer
    ''' <summary>
    ''' ByRef dvno, msg and trid let a single port poll report which device a message came from, the
    ''' message itself and its transaction id.
    ''' </summary>
    Public Declare Function D_PollPort Lib "dshdr2.dll" Alias "_D_PollPort@16" (ByVal ptno As Integer, ByRef dvno As Integer, ByRef msg As DSHMSG, ByRef trid As Integer) As Integer
    Public Declare Function D_PollDevice Lib "dshdr2.dll" Alias "_D_PollDevice@12" (ByVal dvno As Integer, ByRef msg As DSHMSG, ByRef trid As Integer) As Integer
    Public Declare Function D_FreeTrid Lib "dshdr2.dll" Alias "_D_FreeTrid@4" (ByVal trid As Integer) As Integer
    Public Declare Function D_CheckTridBusy Lib "dshdr2.dll" Alias "_D_CheckTridBusy@4" (ByVal trid As UInteger) As Integer
    Public Declare Function D_InitItemGet Lib "dshdr2.dll" Alias "_D_InitItemGet@4" (ByRef msg As DSHMSG) As Integer
    ''' <summary>
    ''' Every D_GetItem overload calls the same export: ByRef scalars pass the address of one
    ''' variable, arrays pass their element data, and the IntPtr form passes an unmanaged buffer,
    ''' which the helpers below rely on.
    ''' </summary>
    Public Declare Function D_GetItem Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByVal data As Byte(), ByVal size As Integer) As Integer
    Public Declare Function D_GetItem Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As Byte, ByVal size As Integer) As Integer
    Public Declare Function D_GetItem Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByVal data As Char(), ByVal size As Integer) As Integer
    Public Declare Function D_GetItem Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As Short, ByVal size As Integer) As Integer
    Public Declare Function D_GetItem Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As UShort, ByVal size As Integer) As Integer
    Public Declare Function D_GetItem Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As Integer, ByVal size As Integer) As Integer
    Public Declare Function D_GetItem Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As UInteger, ByVal size As Integer) As Integer
    Public Declare Function D_GetItem Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As Long, ByVal size As Integer) As Integer
    Public Declare Function D_GetItem Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As ULong, ByVal size As Integer) As Integer
    Public Declare Function D_GetItem Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As Single, ByVal size As Integer) As Integer
    Public Declare Function D_GetItem Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As Double, ByVal size As Integer) As Integer
    Public Declare Function D_GetItem Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByVal data As String, ByVal size As Integer) As Integer
    Public Declare Function D_GetItem Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByVal data As IntPtr, ByVal size As Integer) As Integer
    ''' <summary>
    ''' D_InitItemPut precedes the D_PutItem calls that fill a message, and the D_PutItem overloads
    ''' pass data the same ways as the D_GetItem overloads.
    ''' </summary>
    Public Declare Function D_InitItemPut Lib "dshdr2.dll" Alias "_D_InitItemPut@4" (ByRef msg As DSHMSG) As Integer
    Public Declare Function D_PutItem Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByVal data As Byte(), ByVal size As Integer) As Integer
    Public Declare Function D_PutItem Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As Byte, ByVal size As Integer) As Integer
    Public Declare Function D_PutItem Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As Short, ByVal size As Integer) As Integer
    Public Declare Function D_PutItem Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As UShort, ByVal size As Integer) As Integer
    Public Declare Function D_PutItem Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As Integer, ByVal size As Integer) As Integer
    Public Declare Function D_PutItem Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As UInteger, ByVal size As Integer) As Integer
    Public Declare Function D_PutItem Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As Long, ByVal size As Integer) As Integer
    Public Declare Function D_PutItem Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As ULong, ByVal size As Integer) As Integer
    Public Declare Function D_PutItem Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As Single, ByVal size As Integer) As Integer
    Public Declare Function D_PutItem Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByRef data As Double, ByVal size As Integer) As Integer
    Public Declare Function D_PutItem Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByVal data As String, ByVal size As Integer) As Integer
    Public Declare Function D_PutItem Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Integer, ByVal data As IntPtr, ByVal size As Integer) As Integer
    Public Declare Function D_GetItemCodeSize Lib "dshdr2.dll" Alias "_D_GetItemCodeSize@4" (ByVal icode As Integer) As Integer
    ''' <summary>
    ''' GetItemCodeSize below treats a negative result from this call as meaning the item does not
    ''' have the tested type code.
    ''' </summary>
    Public Declare Function D_GetItemSize Lib "dshdr2.dll" Alias "_D_GetItemSize@12" (ByRef msg As DSHMSG, ByVal icode As Integer, ByVal maxcount As Integer) As Integer
    Public Declare Function D_CheckReady Lib "dshdr2.dll" Alias "_D_CheckReady@4" (ByVal dvno As Integer) As Integer
    Public Declare Function D_ChangePortInfo Lib "dshdr2.dll" Alias "_D_ChangePortInfo@12" (ByVal ptno As Integer, ByVal PortParaId As Integer, ByVal para As Integer) As Integer
    Public Declare Function D_ChangeDeviceInfo Lib "dshdr2.dll" Alias "_D_ChangeDeviceInfo@12" (ByVal dvno As Integer, ByVal DeviceParaId As Integer, ByVal para As Integer) As Integer
    Public Declare Function D_SetPortEvent Lib "dshdr2.dll" Alias "_D_SetPortEvent@8" (ByVal ptno As Integer, ByVal Evt As UInteger) As Integer
    Public Declare Function D_SetDeviceEvent Lib "dshdr2.dll" Alias "_D_SetDeviceEvent@8" (ByVal dvno As Integer, ByVal Evt As UInteger) As Integer
    Public Declare Function D_StartTimer Lib "dshdr2.dll" Alias "_D_StartTimer@8" (ByVal tvalue As Integer, ByVal Evt As UInteger) As Integer
    Public Declare Function D_StopTimer Lib "dshdr2.dll" Alias "_D_StopTimer@4" (ByVal Evt As UInteger) As Integer
    ''' <summary>
    ''' These debug and log calls take Byte arrays rather than Strings, so callers must supply their
    ''' own encoded bytes and buffers.
    ''' </summary>
    Public Declare Function D_GetDebugInfo Lib "dshdr2.dll" Alias "_D_GetDebugInfo@8" (ByVal item_info As Integer, ByVal value As Byte()) As Integer
    Public Declare Sub D_SetLogFile Lib "dshdr2.dll" Alias "_D_SetLogFile@8" (ByVal NewFileName As Byte(), ByVal OldFileName As Byte())
    Public Declare Sub D_SetLogPara Lib "dshdr2.dll" Alias "_D_SetLogPara@8" (ByVal max_line As Integer, ByVal margine As Integer)
    Public Declare Sub D_PrintLog Lib "dshdr2.dll" Alias "_D_PrintLog@4" (ByVal s As Byte())
    Public Declare Sub D_LogFormat Lib "dshdr2.dll" Alias "_D_LogFormat@4" (ByVal dsh_fmt As Integer)
    Public Declare Sub D_GetSerialNo Lib "dshdr2.dll" Alias "_D_GetSerialNo@4" (ByVal buff As Byte())
    Public Declare Sub D_SetDebugMode Lib "dshdr2.dll" Alias "_D_SetDebugMode@4" (ByVal flag As Integer)
    Public Declare Sub D_set_fpt_flag Lib "dshdr2.dll" Alias "_D_set_fpt_flag@4" (ByVal flag As Integer)

    ''' <summary>
    ''' Sixteen entries pairing each type code with a display name; the array stays unset until
    ''' init_icode_name fills it.
    ''' </summary>
    Private Shared ic_name_tab(15) As T_ICODE_NAME
    Public Shared Sub init_icode_name()
        ic_name_tab(0).icode = ICODE_L : ic_name_tab(0).iname = "L"
        ic_name_tab(1).icode = ICODE_A : ic_name_tab(1).iname = "A"
        ic_name_tab(2).icode = ICODE_J : ic_name_tab(2).iname = "J"
        ic_name_tab(3).icode = ICODE_B : ic_name_tab(3).iname = "B"
        ic_name_tab(4).icode = ICODE_BOOLEAN : ic_name_tab(4).iname = "BOOL"
        ic_name_tab(5).icode = ICODE_I1 : ic_name_tab(5).iname = "I1"
        ic_name_tab(6).icode = ICODE_I2 : ic_name_tab(6).iname = "I2"
        ic_name_tab(7).icode = ICODE_I4 : ic_name_tab(7).iname = "I4"
        ic_name_tab(8).icode = ICODE_I8 : ic_name_tab(8).iname = "I8"
        ic_name_tab(9).icode = ICODE_U1 : ic_name_tab(9).iname = "U1"
        ic_name_tab(10).icode = ICODE_U2 : ic_name_tab(10).iname = "U2"
        ic_name_tab(11).icode = ICODE_U4 : ic_name_tab(11).iname = "U4"
        ic_name_tab(12).icode = ICODE_U8 : ic_name_tab(12).iname = "U8"
        ic_name_tab(13).icode = ICODE_F4 : ic_name_tab(13).iname = "F4"
        ic_name_tab(14).icode = ICODE_F8 : ic_name_tab(14).iname = "F8"
        ic_name_tab(15).icode = ICODE_END : ic_name_tab(15).iname = "END"
    End Sub
    ''' <summary>
    ''' Linear search over all 16 entries, so it returns the name of the first match.
    ''' </summary>
    Public Shared Function get_ic_name(ByVal icode As Integer) As String
        Dim i As Integer
        For i = 0 To 15
            If ic_name_tab(i).icode = icode Then Return ic_name_tab(i).iname
        Next
        ' Returned for any code that is not in the table.
        get_ic_name = "???"
    End Function

    ''' <summary>
    ''' The icode argument is output only: it is set on success and left as it was on failure.
    ''' </summary>
    Public Shared Function GetItemCodeSize(ByRef smsg As DSHMSG, ByRef icode As Integer) As Integer
        Dim sz As Integer
        ' Holds the 15 type codes to probe, in the same order as the name table minus END; the
        ' first code the driver accepts wins, so the order matters.
        Dim a_ics(14) As Integer
        Dim p As Integer

        a_ics(0) = ICODE_L
        a_ics(1) = ICODE_A
        a_ics(2) = ICODE_J
        a_ics(3) = ICODE_B
        a_ics(4) = ICODE_BOOLEAN
        a_ics(5) = ICODE_I1
        a_ics(6) = ICODE_I2
        a_ics(7) = ICODE_I4
        a_ics(8) = ICODE_I8
        a_ics(9) = ICODE_U1
        a_ics(10) = ICODE_U2
        a_ics(11) = ICODE_U4
        a_ics(12) = ICODE_U8
        a_ics(13) = ICODE_F4
        a_ics(14) = ICODE_F8

        For p = 0 To 14
            ' The maximum count of 10000 is passed the same way for every code, so only the sign
            ' of the result chooses the type.
            sz = D_GetItemSize(smsg, a_ics(p), 10000)
            ' A zero size counts as a match, so an empty item of a given type still returns that
            ' type, with a size of 0.
            If sz >= 0 Then
                icode = a_ics(p)
                Return sz
            End If
        Next
        ' Reached when all 15 probes return a negative size; the result is EI_ERROR (-1).
        Return EI_ERROR
    End Function

    ''' <summary>
    ''' Reads the current item into the unmanaged buffer and returns the driver's result unchanged;
    ''' text items (ICODE_A or ICODE_J) also get a NUL byte written after the data when there is
    ''' room.
    ''' </summary>
    Public Shared Function D_GetItemExtA(ByRef smsg As DSHMSG, ByVal icode As Integer, ByVal buff As IntPtr, ByVal bfsize As Integer) As Integer
        Dim sz As Integer
        sz = D_GetItem(smsg, icode, buff, bfsize)
        ' Or and And here do not short-circuit, which does no harm because both sides are plain
        ' comparisons.
        If icode = ICODE_A Or icode = ICODE_J Then
            ' Termination needs sz < bfsize so the extra byte fits: with sz = 5 and bfsize = 16,
            ' bytes 0 to 4 hold text and byte 5 becomes 0; with sz = 16 the item fills the buffer
            ' and no terminator is written.
            If sz > 0 And sz < bfsize Then
                Dim a() As Byte
                ' ReDim a(sz) creates sz + 1 elements (indices 0 to sz), one more than the text,
                ' leaving room for the terminator.
                ReDim a(sz)
                Copy(buff, a, 0, sz)
                a(sz) = 0
                ' Writes all sz + 1 bytes back, so the buffer now holds the text followed by a 0
                ' byte.
                Copy(a, 0, buff, sz + 1)
            ElseIf sz = 0 Then
                Dim a(0) As Byte
                a(0) = 0
                Copy(a, 0, buff, 1)
            End If
        End If
        ' Negative error results fall through untouched, and the buffer is not modified by this
        ' helper in that case.
        Return sz
    End Function

    ''' <summary>
    ''' Same behaviour as D_GetItemExtA; it only delegates.
    ''' </summary>
    Public Shared Function D_GetItemExt(ByRef smsg As DSHMSG, ByVal icode As Integer, ByVal buff As IntPtr, ByVal bfsize As Integer) As Integer
        Return D_GetItemExtA(smsg, icode, buff, bfsize)
    End Function

    ''' <summary>
    ''' Reads the item that the message itself says comes next, so the caller does not need to know
    ''' its type in advance.
    ''' </summary>
    Public Shared Function D_GetItemNext(ByRef smsg As DSHMSG, ByVal buff As IntPtr, ByVal bfsize As Integer) As Integer
        Dim ic As Integer
        ' The type code comes from the message's next field, which D_GetItemExtA then passes to
        ' D_GetItem as the icode.
        ic = smsg.next
        ' At ICODE_END there is no item left, so EI_ERROR (-1) is returned and the buffer is left
        ' untouched.
        If ic = ICODE_END Then Return EI_ERROR
        Return D_GetItemExtA(smsg, ic, buff, bfsize)
    End Function
End Class
