/*
 * Declares managed bindings to the native dshdr2.dll HSMS driver, plus a few helpers built on
 * them. A caller starts the driver with D_StartDriver and then starts its ports and devices.
 * Messages are exchanged as DSHMSG values whose buffer holds the encoded body, and item reads and
 * writes go through D_GetItem and D_PutItem on the DSHMSG passed by ref. The helpers find an
 * item's type code by probing, add a zero terminator to text items, and read the next item by the
 * code the message reports in its next field. init_icode_name fills a static code-to-name table
 * and must run before get_ic_name.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace FendeVex
{
// HSMS.cs : DsHSMS DLL 사용 class
public class HSMS {

/* 공통정의 */

// ICODE value (reference DSH_E50.pdf)
public const int    ICODE_L       = 0;
/// <summary>
/// ICODE_A and ICODE_J are the two codes that D_GetItemExtA treats as text and zero-terminates
/// after reading.
/// </summary>
public const int    ICODE_A       =16;
public const int    ICODE_J       =17;
public const int    ICODE_B       = 8;
public const int    ICODE_I1      =25;
public const int    ICODE_I2      =26;
public const int    ICODE_I4      =28;
public const int    ICODE_I8      =24;
public const int    ICODE_U1      =41;
public const int    ICODE_U2      =42;
public const int    ICODE_U4      =44;
public const int    ICODE_U8      =40;
public const int    ICODE_F4      =36;
public const int    ICODE_F8      =32;
public const int    ICODE_BOOLEAN = 9;
/// <summary>
/// ICODE_END is not a data type: D_GetItemNext stops when the message's next code equals it, and
/// GetItemCodeSize never probes it.
/// </summary>
public const int    ICODE_END     =61;

// Engine Error Code (reference DSH_E50.pdf)
public const int    EI_NORMAL                =  0;
/// <summary>
/// Non-negative codes report success or a status and negative ones an error; -1, the value of
/// EI_ERROR, is also what GetItemCodeSize and D_GetItemNext return on failure.
/// </summary>
public const int    EI_POLL_TRUE             =  1;

public const int    EI_SEND_OK               =  2;
public const int    EI_SEND_W2_OK            =  3;

public const int    EI_ERROR                 = -1;

public const int    EI_DVR_NOT_OPENED        = -2;
public const int    EI_DVR_ALREADY_OPENED    = -3;
public const int    EI_DEVICE_NOT_OPENED     = -4;
public const int    EI_DEVICE_ALREADY_OPENED = -5;
public const int    EI_DEVICE_UNDEFINED      = -6;
public const int    EI_PORT_NOT_OPENED       = -7;
public const int    EI_PORT_ALREADY_OPENED   = -8;
public const int    EI_PORT_UNDEFINED        = -9;
public const int    EI_POLL_FALSE            =-10;
public const int    EI_SEND_FAIL             =-11;
public const int    EI_TRID_BUSY             =-12;
public const int    EI_TRID_NOT_FOUND        =-13;
public const int    EI_TR_TIMEOUT            =-14;
public const int    EI_ABORT                 =-15;

public const int    EI_DATA_ITEM_ERR         =-16;
public const int    EI_TYPE_ERR              =-17;
public const int    EI_ITEM_POS_ERR          =-18;
public const int    EI_ARRAY_SIZE_ERR        =-19;
public const int    EI_MSG_FORMAT_ERR        =-20;
public const int    EI_MSG_SIZE_ERR          =-21;
public const int    EI_SEND_W2_FAIL          =-22;

// Results of DSH_CheckReady 
public const int    EI_NOT_READY          = 1;
public const int    TCPIP_NOT_CONNECTED   = 0;
public const int    HSMS_NOT_SELECTED     = 1;
public const int    HSMS_SELECTED         = 2;

// Protocol type of DSH
public const int    DSH_P_SECS   = 0;
public const int    DSH_P_HSMS   = 1;

// Equipment type of DSH
public const int    DSH_P_EQUPMENT = 0;
public const int    DSH_P_HOST     = 1;

// Comm-State of HSMS, for port
public const int    DSH_P_ACTIVE = 0;
public const int    DSH_P_PASSIVE= 1;


/* DSH-HSMS 엔진 함수 */

// HSMS - Protocol Driver 관리 Interface

[DllImport("dshdr2.dll",EntryPoint="_D_DshEng3@0",CharSet=CharSet.Ansi)]
public static extern void D_DshEng3();

/// <summary>
/// Entry points use stdcall-decorated names, where the number after @ is the byte count of the
/// arguments, e.g. _D_StartPort@4 takes one 4-byte int; changing a parameter list means changing
/// that suffix too.
/// </summary>
[DllImport("dshdr2.dll",EntryPoint="_D_DshEng3Port@0",CharSet=CharSet.Ansi)]
public static extern void D_DshEng3Port();

/// <summary>
/// This overload and the string one below bind the same entry point; this one passes the address of
/// a byte the caller supplies, while the string overload is converted to ANSI by the marshaller.
/// </summary>
[DllImport("dshdr2.dll",EntryPoint="_D_StartDriver@4",CharSet=CharSet.Ansi)]
public static extern int D_StartDriver(ref byte ConfigFile);

[DllImport("dshdr2.dll",EntryPoint="_D_StartDriver@4",CharSet=CharSet.Ansi)]
public static extern int D_StartDriver(string ConfigFile);

[DllImport("dshdr2.dll",EntryPoint="_D_StopDriver@0",CharSet=CharSet.Ansi)]
public static extern int D_StopDriver();

[DllImport("dshdr2.dll",EntryPoint="_D_StartPort@4",CharSet=CharSet.Ansi)]
public static extern int D_StartPort(int ptno);

[DllImport("dshdr2.dll",EntryPoint="_D_StopPort@4",CharSet=CharSet.Ansi)]
public static extern int D_StopPort(int ptno);

[DllImport("dshdr2.dll",EntryPoint="_D_StartDevice@4",CharSet=CharSet.Ansi)]
public static extern int D_StartDevice(int dvno);

[DllImport("dshdr2.dll",EntryPoint="_D_StopDevice@4",CharSet=CharSet.Ansi)]
public static extern int D_StopDevice(int dvno);


// HSMS - Message TR 함수 Interface

[DllImport("dshdr2.dll",EntryPoint="_D_SendRequest@12",CharSet=CharSet.Ansi)]
public static extern int D_SendRequest(int dvno,ref DSHMSG msg,ref int tridptr);

/// <summary>
/// D_SendRequest writes the new transaction id through tridptr; a response goes back with the trid
/// that came with the received request, as the s5f5 and s7f3 classes do with the trid handed to
/// recv_req.
/// </summary>
[DllImport("dshdr2.dll",EntryPoint="_D_SendResponse@8",CharSet=CharSet.Ansi)]
public static extern int D_SendResponse(ref DSHMSG msg,int trid);

[DllImport("dshdr2.dll",EntryPoint="_D_Receive@8",CharSet=CharSet.Ansi)]
public static extern int D_Receive(int trid,ref DSHMSG msg);

[DllImport("dshdr2.dll",EntryPoint="_D_PollPort@16",CharSet=CharSet.Ansi)]
public static extern int D_PollPort(int ptno,ref int dvno,ref DSHMSG msg,ref int trid);

[DllImport("dshdr2.dll",EntryPoint="_D_PollDevice@12",CharSet=CharSet.Ansi)]
public static extern int D_PollDevice(int dvno,ref DSHMSG msg,ref int trid);

[DllImport("dshdr2.dll",EntryPoint="_D_FreeTrid@4",CharSet=CharSet.Ansi)]
public static extern int D_FreeTrid(int trid);

[DllImport("dshdr2.dll",EntryPoint="_D_CheckTridBusy@4",CharSet=CharSet.Ansi)]
public static extern int D_CheckTridBusy(UInt32 trid);


// HSMS - DsH message의 Item 읽기, 쓰기 Interface

[DllImport("dshdr2.dll",EntryPoint="_D_InitItemGet@4",CharSet=CharSet.Ansi)]
public static extern int D_InitItemGet(ref DSHMSG msg);

/// <summary>
/// All GetItem overloads bind one entry point and differ only in how the destination is marshalled;
/// size is passed through exactly as given.
/// </summary>
[DllImport("dshdr2.dll",EntryPoint="_D_GetItem@16",CharSet=CharSet.Ansi)]
public static extern int D_GetItem(ref DSHMSG msg,int icode,byte[] data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_GetItem@16",CharSet=CharSet.Ansi)]
public static extern int D_GetItem(ref DSHMSG msg,int icode,ref byte data,int size);

/// <summary>
/// With [In, Out] the marshaller copies the array back after the call, and with CharSet.Ansi each
/// char travels as one byte.
/// </summary>
[DllImport("dshdr2.dll",EntryPoint="_D_GetItem@16",CharSet=CharSet.Ansi)]
public static extern int D_GetItem(ref DSHMSG msg,int icode,[In, Out] char[] data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_GetItem@16",CharSet=CharSet.Ansi)]
public static extern int D_GetItem(ref DSHMSG msg,int icode,ref Int16 data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_GetItem@16",CharSet=CharSet.Ansi)]
public static extern int D_GetItem(ref DSHMSG msg,int icode,ref UInt16 data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_GetItem@16",CharSet=CharSet.Ansi)]
public static extern int D_GetItem(ref DSHMSG msg,int icode,ref Int32 data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_GetItem@16",CharSet=CharSet.Ansi)]
public static extern int D_GetItem(ref DSHMSG msg,int icode,ref UInt32 data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_GetItem@16",CharSet=CharSet.Ansi)]
public static extern int D_GetItem(ref DSHMSG msg,int icode,ref Int64 data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_GetItem@16",CharSet=CharSet.Ansi)]
public static extern int D_GetItem(ref DSHMSG msg,int icode,ref UInt64 data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_GetItem@16",CharSet=CharSet.Ansi)]
public static extern int D_GetItem(ref DSHMSG msg,int icode,ref float data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_GetItem@16",CharSet=CharSet.Ansi)]
public static extern int D_GetItem(ref DSHMSG msg,int icode,ref double data,int size);

/// <summary>
/// The marshaller passes a buffer sized to the builder's capacity and copies the ANSI text back
/// into the builder.
/// </summary>
[DllImport("dshdr2.dll",EntryPoint="_D_GetItem@16",CharSet=CharSet.Ansi)]
public static extern int D_GetItem(ref DSHMSG msg,int icode,StringBuilder data,int size);

/// <summary>
/// This is the overload the Ext helpers use; the caller owns the unmanaged memory behind data and
/// must give at least size bytes.
/// </summary>
[DllImport("dshdr2.dll",EntryPoint="_D_GetItem@16",CharSet=CharSet.Ansi)]
public static extern int D_GetItem(ref DSHMSG msg,int icode,IntPtr data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_InitItemPut@4",CharSet=CharSet.Ansi)]
public static extern int D_InitItemPut(ref DSHMSG msg);

/// <summary>
/// The PutItem overloads mirror the GetItem ones on a single entry point; the String overload is
/// converted to ANSI before the call.
/// </summary>
[DllImport("dshdr2.dll",EntryPoint="_D_PutItem@16",CharSet=CharSet.Ansi)]
public static extern int D_PutItem(ref DSHMSG msg,int icode,byte[] data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_PutItem@16",CharSet=CharSet.Ansi)]
public static extern int D_PutItem(ref DSHMSG msg,int icode,ref byte data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_PutItem@16",CharSet=CharSet.Ansi)]
public static extern int D_PutItem(ref DSHMSG msg,int icode,ref Int16 data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_PutItem@16",CharSet=CharSet.Ansi)]
public static extern int D_PutItem(ref DSHMSG msg,int icode,ref UInt16 data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_PutItem@16",CharSet=CharSet.Ansi)]
public static extern int D_PutItem(ref DSHMSG msg,int icode,ref int data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_PutItem@16",CharSet=CharSet.Ansi)]
public static extern int D_PutItem(ref DSHMSG msg,int icode,ref UInt32 data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_PutItem@16",CharSet=CharSet.Ansi)]
public static extern int D_PutItem(ref DSHMSG msg,int icode,ref Int64 data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_PutItem@16",CharSet=CharSet.Ansi)]
public static extern int D_PutItem(ref DSHMSG msg,int icode,ref UInt64 data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_PutItem@16",CharSet=CharSet.Ansi)]
public static extern int D_PutItem(ref DSHMSG msg,int icode,ref float data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_PutItem@16",CharSet=CharSet.Ansi)]
public static extern int D_PutItem(ref DSHMSG msg,int icode,ref double data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_PutItem@16",CharSet=CharSet.Ansi)]
public static extern int D_PutItem(ref DSHMSG msg,int icode,String data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_PutItem@16",CharSet=CharSet.Ansi)]
public static extern int D_PutItem(ref DSHMSG msg,int icode,IntPtr data,int size);

[DllImport("dshdr2.dll",EntryPoint="_D_GetItemCodeSize@4",CharSet=CharSet.Ansi)]
public static extern int D_GetItemCodeSize(int icode);

/// <summary>
/// GetItemCodeSize calls this once per candidate code with maxcount 10000 and treats a non-negative
/// result as a match.
/// </summary>
[DllImport("dshdr2.dll",EntryPoint="_D_GetItemSize@12",CharSet=CharSet.Ansi)]
public static extern int D_GetItemSize(ref DSHMSG msg,int icode,int maxcount);


// HSMS - Driver Information 접근 Interface

[DllImport("dshdr2.dll",EntryPoint="_D_CheckReady@4",CharSet=CharSet.Ansi)]
public static extern int D_CheckReady(int dvno);

[DllImport("dshdr2.dll",EntryPoint="_D_ChangePortInfo@12",CharSet=CharSet.Ansi)]
public static extern int D_ChangePortInfo(int ptno,int PortParaId,int para);

[DllImport("dshdr2.dll",EntryPoint="_D_ChangeDeviceInfo@12",CharSet=CharSet.Ansi)]
public static extern int D_ChangeDeviceInfo(int dvno,int DeviceParaId,int para);

[DllImport("dshdr2.dll",EntryPoint="_D_SetPortEvent@8",CharSet=CharSet.Ansi)]
public static extern int D_SetPortEvent(int ptno,UInt32 Evt);

[DllImport("dshdr2.dll",EntryPoint="_D_SetDeviceEvent@8",CharSet=CharSet.Ansi)]
public static extern int D_SetDeviceEvent(int dvno,UInt32 Evt);


// Timer 관련 함수 (주의: 1개의 timer만 지원)
[DllImport("dshdr2.dll",EntryPoint="_D_StartTimer@8",CharSet=CharSet.Ansi)]
public static extern int D_StartTimer(int tvalue,UInt32 Evt);

[DllImport("dshdr2.dll",EntryPoint="_D_StopTimer@4",CharSet=CharSet.Ansi)]
public static extern int D_StopTimer(UInt32 Evt);


// Debug information
[DllImport("dshdr2.dll",EntryPoint="_D_GetDebugInfo@8",CharSet=CharSet.Ansi)]
public static extern int D_GetDebugInfo(int item_info, byte[] value);


[DllImport("dshdr2.dll",EntryPoint="_D_SetLogFile@8",CharSet=CharSet.Ansi)]
public static extern void D_SetLogFile(byte[] NewFileName, byte[] OldFileName);

[DllImport("dshdr2.dll",EntryPoint="_D_SetLogPara@8",CharSet=CharSet.Ansi)]
public static extern void D_SetLogPara(int max_line, int margine);

[DllImport("dshdr2.dll",EntryPoint="_D_PrintLog@4",CharSet=CharSet.Ansi)]
public static extern void D_PrintLog(byte[] s);

[DllImport("dshdr2.dll",EntryPoint="_D_LogFormat@4",CharSet=CharSet.Ansi)]
public static extern void D_LogFormat(int dsh_fmt);

[DllImport("dshdr2.dll",EntryPoint="_D_GetSerialNo@4",CharSet=CharSet.Ansi)]
public static extern void D_GetSerialNo(byte[] buff);

[DllImport("dshdr2.dll",EntryPoint="_D_SetDebugMode@4",CharSet=CharSet.Ansi)]
public static extern void D_SetDebugMode(int flag);

[DllImport("dshdr2.dll",EntryPoint="_D_set_fpt_flag@4",CharSet=CharSet.Ansi)]
public static extern void D_set_fpt_flag(int flag);

/// <summary>
/// Holds 16 entries, one per ICODE constant including END; they stay at their default values until
/// init_icode_name runs.
/// </summary>
private static T_ICODE_NAME[] ic_name_tab = new T_ICODE_NAME[16];

/// <summary>
/// Fills all 16 slots by fixed index, so calling it again rewrites the same values.
/// </summary>
public static void init_icode_name() {
    ic_name_tab[0].icode=ICODE_L;
    ic_name_tab[0].iname="L";
    ic_name_tab[1].icode=ICODE_A;
    ic_name_tab[1].iname="A";
    ic_name_tab[2].icode=ICODE_J;
    ic_name_tab[2].iname="J";
    ic_name_tab[3].icode=ICODE_B;
    ic_name_tab[3].iname="B";
    ic_name_tab[4].icode=ICODE_BOOLEAN;
    ic_name_tab[4].iname="BOOL";
    ic_name_tab[5].icode=ICODE_I1;
    ic_name_tab[5].iname="I1";
    ic_name_tab[6].icode=ICODE_I2;
    ic_name_tab[6].iname="I2";
    ic_name_tab[7].icode=ICODE_I4;
    ic_name_tab[7].iname="I4";
    ic_name_tab[8].icode=ICODE_I8;
    ic_name_tab[8].iname="I8";
    ic_name_tab[9].icode=ICODE_U1;
    ic_name_tab[9].iname="U1";
    ic_name_tab[10].icode=ICODE_U2;
    ic_name_tab[10].iname="U2";
    ic_name_tab[11].icode=ICODE_U4;
    ic_name_tab[11].iname="U4";
    ic_name_tab[12].icode=ICODE_U8;
    ic_name_tab[12].iname="U8";
    ic_name_tab[13].icode=ICODE_F4;
    ic_name_tab[13].iname="F4";
    ic_name_tab[14].icode=ICODE_F8;
    ic_name_tab[14].iname="F8";
    ic_name_tab[15].icode=ICODE_END;
    ic_name_tab[15].iname="END";
}

/// <summary>
/// Does a linear search over the table; the bound ICODE_A equals 16, the table length, so every
/// entry is checked, and an unknown code yields "???".
/// </summary>
public static string get_ic_name(int icode) {
    int i;
    for (i=0;i<ICODE_A;i++) {
      if (ic_name_tab[i].icode == icode)
        return ic_name_tab[i].iname;
    }
    return "???";
}

// message의 Item의 icode 구하기
public static int GetItemCodeSize(ref DSHMSG smsg, ref int icode)
{
    // Codes are probed in this order and the first one for which D_GetItemSize returns a
    // non-negative size wins. For example, if L fails and A returns 12, icode becomes 16 and 12 is
    // returned. If every probe fails, the method returns EI_ERROR and icode is left unchanged.
    int[] tbl=new int[] {
        ICODE_L , ICODE_A , ICODE_J , ICODE_B , ICODE_BOOLEAN,
        ICODE_I1, ICODE_I2, ICODE_I4, ICODE_I8,
        ICODE_U1, ICODE_U2, ICODE_U4, ICODE_U8, 
        ICODE_F4, ICODE_F8};
    int rv;
    int i;
    for (i=0;i<tbl.Length;i++) {
        rv=D_GetItemSize(ref smsg, tbl[i], 10000);
        if (rv >= 0) {
            icode=tbl[i];
            return rv;
        }
    }  
    return EI_ERROR;
}

// _D_GetItem 함수에 문자열 정보 읽을 때 발생하는 문제 처리
public static int D_GetItemExtA(ref DSHMSG smsg, int icode, IntPtr buff, int bfsize)
{
    int rv;

    rv=D_GetItem(ref smsg, icode, buff, bfsize);
    // Text items get a zero byte written right after the rv bytes returned, so the buffer reads as
    // a C string. For example, with rv 5 and bfsize 64, bytes 0 to 4 are copied back unchanged and
    // byte 5 becomes 0.
    if (icode==ICODE_A || icode==ICODE_J) {
        // The terminator is written only when rv is below bfsize, which keeps it inside the
        // buffer; when rv reaches bfsize, no terminator is added.
        if (rv>0 && rv<bfsize) {
            byte[] bb=new byte[rv+1];
            Marshal.Copy(buff,bb,0,rv);
            bb[rv]=0;
            Marshal.Copy(bb,0,buff,rv+1);        
        }
        else if (rv==0) {
            byte[] bb=new byte[1];
            bb[0]=0;
            Marshal.Copy(bb,0,buff,1);
        }
    }
    // Negative results and non-text codes leave the buffer as D_GetItem left it; rv is returned
    // unchanged in every case.
    return rv;
}

// _D_GetItem 함수에 문자열 정보 읽을 때 발생하는 문제 처리
public static int D_GetItemExt(ref DSHMSG smsg, int icode, IntPtr buff, int bfsize)
{
    // Forwards to D_GetItemExtA with the same arguments.
    return D_GetItemExtA(ref smsg, icode, buff, bfsize);
}

/// <summary>
/// Reads the item whose code the message reports in smsg.next; at ICODE_END it returns -1 without
/// calling the driver or touching buff.
/// </summary>
public static int D_GetItemNext(ref DSHMSG smsg, IntPtr buff, int bfsize)
{
    int icode=smsg.next;
    if (icode==HSMS.ICODE_END)
        return -1;
    else
        return D_GetItemExtA(ref smsg, icode, buff, bfsize);
}


}
}
