/*
 * Declares P/Invoke bindings to SyvoLinMsgPro.dll, so managed code can build and parse numbered
 * stream/function messages held in an unmanaged byte buffer. The caller supplies and owns that
 * buffer as an IntPtr; none of these declarations allocates or frees it. Every Encode binding
 * takes the buffer and its capacity, buff_size, and reports the encoded length through ref
 * msg_len. Every Decode binding reads the buffer with an int length and returns its results
 * through ref scalars, arrays, StringBuilders or ref structs, plus an int result. Where a binding
 * is declared twice, both overloads reach one export and differ only in how text or id lists are
 * marshaled.
 */
using INFO = FendeVex.INFO;
using API = FendeVex.API;

using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Text;

namespace FendeVex
{
	/// <summary>
	/// Holds no fields or per-instance state: apart from two int constants, every member is a
	/// public static extern, so callers write API.DSH_EncodeS1F1(...) without creating an instance.
	/// Binding is lazy. The runtime loads SyvoLinMsgPro.dll and resolves an export the first time
	/// that member is called. A missing library surfaces then as DllNotFoundException, and a
	/// missing decorated name as EntryPointNotFoundException, not at startup.
	/// </summary>
	public class API : INFO
	{
		// DLL interface

		// StartGemMsgPro
		public const int MSG_HEADER_AND_TEXT = 0;
		/// <summary>
		/// Together with MSG_HEADER_AND_TEXT above, this is one of the two named values for the
		/// buff_mode argument of DSH_StartGemMsgPro. buff_mode is a plain int rather than an enum,
		/// so the compiler accepts any number and passes it through unchanged; only 0 and 1 are
		/// named here. DSH_GetBufferMode also returns a plain int, which can be compared with these
		/// constants.
		/// </summary>
		public const int MSG_TEXT_ONLY = 1;
		/// <summary>
		/// EntryPoint spells the export exactly as the library names it. That is a leading
		/// underscore, the function name, then, after the at sign, the number of argument bytes the
		/// callee removes under stdcall, the DllImport default on 32-bit Windows. Here the single
		/// int buff_mode makes 4. Every count in this class assumes 4-byte ints and pointers, so
		/// these names match a 32-bit build of the library, and the managed process must run as
		/// 32-bit to load it. CharSet.Ansi affects only the string and StringBuilder overloads
		/// further down.
		/// </summary>
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_StartGemMsgPro@4", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_StartGemMsgPro (int buff_mode);

		// GetVersion
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_GetVersion@8", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_GetVersion (IntPtr version, IntPtr sn);

		// GetBufferMode
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_GetBufferMode@0", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_GetBufferMode ();

		// SetSFW
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_SetSFW@16", CharSet = CharSet.Ansi)]
		public static extern void
			DSH_SetSFW (IntPtr buffer, int s, int f, int w);

		// EncodeS1F1
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F1@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F1 (IntPtr buffer, int buff_size, ref int msg_len);

		// DecodeS1F1
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F1@8", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F1 (IntPtr buffer, int msg_len);

		// EncodeS1F2_ToHost
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F2_ToHost@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F2_ToHost (IntPtr buffer, int buff_size, IntPtr mdln, IntPtr softrev, ref int msg_len);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F2_ToHost@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F2_ToHost (IntPtr buffer, int buff_size, string mdln, string softrev, ref int msg_len);

		// EncodeS1F2_ToEQ
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F2_ToEQ@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F2_ToEQ (IntPtr buffer, int buff_size, ref int msg_len);

		// DecodeS1F2_FromHost
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F2_FromHost@8", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F2_FromHost (IntPtr buffer, int msg_len);

		// DecodeS1F2_FromEQ
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F2_FromEQ@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F2_FromEQ (IntPtr buffer, int msg_len, IntPtr mdln, IntPtr softrev);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F2_FromEQ@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F2_FromEQ (IntPtr buffer, int msg_len, StringBuilder mdln, StringBuilder softrev);

		// EncodeS1F3
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F3@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F3 (IntPtr buffer, int buff_size, ref UInt32 vid_list, int count, ref int msg_len);
		/// <summary>
		/// This is the array form of EncodeS1F3; the ref UInt32 form above receives the same kind
		/// of pointer. A UInt32[] is blittable, so the marshaler pins it and passes the address of
		/// element 0 without copying; passing ref ids[0] to the other overload yields that same
		/// address. Only the pointer crosses, so count is the native side's only indication of how
		/// many values follow. For a three-element array, count 3 covers all of it and count 2
		/// leaves the last element outside the described range. Keep count at or below ids.Length.
		/// </summary>
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F3@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F3 (IntPtr buffer, int buff_size, UInt32[] vid_list, int count, ref int msg_len);

		// DecodeS1F3
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F3@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F3 (IntPtr buffer, int msg_len, ref UInt32 vid_list, int max_count, ref int vid_count);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F3@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F3 (IntPtr buffer, int msg_len, UInt32[] vid_list, int max_count, ref int vid_count);

		// EncodeS1F4
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F4@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F4 (IntPtr buffer, int buff_size, ref TV_VALUE_LIST val_list, ref int msg_len);

		// DecodeS1F4
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F4@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F4 (IntPtr buffer, int msg_len, ref TV_VALUE_LIST val_list);

		// EncodeS1F11
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F11@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F11 (IntPtr buffer, int buff_size, UInt32[] vid_list, int count, ref int msg_len);

		// DecodeS1F11
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F11@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F11 (IntPtr buffer, int msg_len, UInt32[] vid_list, int max_count, ref int vid_count);

		// EncodeS1F11Ext
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F11Ext@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F11Ext (IntPtr buffer, int buff_size, ref TVID_LIST list, ref int msg_len);

		// DecodeS1F11Ext
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F11Ext@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F11Ext (IntPtr buffer, int msg_len, ref TVID_LIST list);

		// EncodeS1F12
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F12@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F12 (IntPtr buffer, int buff_size, ref TSV_NAME_LIST list, ref int msg_len);

		// DecodeS1F12
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F12@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F12 (IntPtr buffer, int msg_len, ref TSV_NAME_LIST list);

		// EncodeS1F13_ToHost
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F13_ToHost@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F13_ToHost (IntPtr buffer, int buff_size, IntPtr mdln, IntPtr softrev, ref int msg_len);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F13_ToHost@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F13_ToHost (IntPtr buffer, int buff_size, string mdln, string softrev, ref int msg_len);

		// EncodeS1F13_ToEQ
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F13_ToEQ@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F13_ToEQ (IntPtr buffer, int buff_size, ref int msg_len);

		// DecodeS1F13_FromHost
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F13_FromHost@8", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F13_FromHost (IntPtr buffer, int msg_len);

		// DecodeS1F13_FromEQ
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F13_FromEQ@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F13_FromEQ (IntPtr buffer, int msg_len, IntPtr mdln, IntPtr softrev);
		/// <summary>
		/// Unlike the other FromEQ decodes, this second overload turns only softrev into a
		/// StringBuilder; mdln stays an IntPtr. A caller of this form therefore still supplies raw
		/// native memory for mdln, for example from Marshal.AllocHGlobal, reads it with
		/// Marshal.PtrToStringAnsi and frees it afterwards. softrev follows the usual StringBuilder
		/// rule: its Capacity is the only bound, since no length travels with it.
		/// </summary>
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F13_FromEQ@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F13_FromEQ (IntPtr buffer, int msg_len, IntPtr mdln, StringBuilder softrev);

		// EncodeS1F14_ToHost
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F14_ToHost@24", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F14_ToHost (IntPtr buffer, int buff_size, int ack, IntPtr mdln, IntPtr softrev, ref int msg_len);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F14_ToHost@24", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F14_ToHost (IntPtr buffer, int buff_size, int ack, string mdln, string softrev, ref int msg_len);

		// EncodeS1F14_ToEQ
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F14_ToEQ@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F14_ToEQ (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS1F14_FromHost
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F14_FromHost@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F14_FromHost (IntPtr buffer, int msg_len, ref int ack);

		// DecodeS1F14_FromEQ
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F14_FromEQ@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F14_FromEQ (IntPtr buffer, int msg_len, ref int ack, IntPtr mdln, IntPtr softrev);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F14_FromEQ@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F14_FromEQ (IntPtr buffer, int msg_len, ref int ack, StringBuilder mdln, StringBuilder softrev);

		// EncodeS1F15
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F15@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F15 (IntPtr buffer, int buff_size, ref int msg_len);

		// DecodeS1F15
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F15@8", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F15 (IntPtr buffer, int msg_len);

		// EncodeS1F16
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F16@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F16 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS1F16
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F16@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F16 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS1F17
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F17@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F17 (IntPtr buffer, int buff_size, ref int msg_len);

		// DecodeS1F17
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F17@8", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F17 (IntPtr buffer, int msg_len);

		// EncodeS1F18
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS1F18@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS1F18 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS1F18
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS1F18@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS1F18 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS2F13Ext
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F13Ext@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F13Ext (IntPtr buffer, int buff_size, UInt32[] vid_list, int count, ref int msg_len);

		// DecodeS2F13Ext
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F13Ext@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F13Ext (IntPtr buffer, int msg_len, UInt32[] vid_list, int max_count, ref int vid_count);

		// EncodeS2F13
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F13@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F13 (IntPtr buffer, int buff_size, ref TVID_LIST list, ref int msg_len);

		// DecodeS2F13
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F13@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F13 (IntPtr buffer, int msg_len, ref TVID_LIST list);

		// EncodeS2F14
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F14@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F14 (IntPtr buffer, int buff_size, ref TV_VALUE_LIST val_list, ref int msg_len);

		// DecodeS2F14
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F14@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F14 (IntPtr buffer, int msg_len, ref TV_VALUE_LIST val_list);

		// EncodeS2F15
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F15@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F15 (IntPtr buffer, int buff_size, ref TV_VALUE_LIST list, ref int msg_len);

		// DecodeS2F15
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F15@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F15 (IntPtr buffer, int msg_len, ref TV_VALUE_LIST list);

		// EncodeS2F16
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F16@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F16 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS2F16
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F16@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F16 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS2F23
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F23@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F23 (IntPtr buffer, int buff_size, ref TTRACE_INFO info, ref int msg_len);

		// DecodeS2F23
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F23@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F23 (IntPtr buffer, int msg_len, ref TTRACE_INFO info);

		// EncodeS2F24
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F24@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F24 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS2F24
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F24@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F24 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS2F29
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F29@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F29 (IntPtr buffer, int buff_size, UInt32[] vid_list, int count, ref int msg_len);

		// DecodeS2F29
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F29@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F29 (IntPtr buffer, int msg_len, UInt32[] vid_list, int max_count, ref int vid_count);

		// EncodeS2F30
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F30@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F30 (IntPtr buffer, int buff_size, ref TEC_NAME_LIST list, ref int msg_len);

		// DecodeS2F30
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F30@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F30 (IntPtr buffer, int msg_len, ref TEC_NAME_LIST list);

		// EncodeS2F31
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F31@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F31 (IntPtr buffer, int buff_size, IntPtr datime, ref int msg_len);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F31@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F31 (IntPtr buffer, int buff_size, string datime, ref int msg_len);

		// DecodeS2F31
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F31@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F31 (IntPtr buffer, int msg_len, IntPtr datime);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F31@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F31 (IntPtr buffer, int msg_len, StringBuilder datime);

		// EncodeS2F32
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F32@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F32 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS2F32
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F32@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F32 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS2F33
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F33@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F33 (IntPtr buffer, int buff_size, ref TRP_LIST list, ref int msg_len);

		// DecodeS2F33
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F33@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F33 (IntPtr buffer, int msg_len, ref TRP_LIST list);

		// EncodeS2F34
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F34@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F34 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS2F34
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F34@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F34 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS2F35
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F35@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F35 (IntPtr buffer, int buff_size, ref TCE_LIST list, ref int msg_len);

		// DecodeS2F35
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F35@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F35 (IntPtr buffer, int msg_len, ref TCE_LIST list);

		// EncodeS2F36
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F36@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F36 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS2F36
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F36@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F36 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS2F37
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F37@24", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F37 (IntPtr buffer, int buff_size, ref UInt32 list, int count, int ceed, ref int msg_len);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F37@24", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F37 (IntPtr buffer, int buff_size, UInt32[] list, int count, int ceed, ref int msg_len);

		// DecodeS2F37
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F37@24", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F37 (IntPtr buffer, int msg_len, ref UInt32 list, int max_count, ref int count, ref int ceed);
		/// <summary>
		/// This is the array form of DecodeS2F37, the only decode in this class that returns two
		/// scalars alongside an array: count and ceed both come back through refs. max_count must
		/// match the room in list; for new UInt32[100], pass 100, then read list[0] through
		/// list[count - 1]. When count comes back as 0, that range is empty and no entry of list is
		/// a result of this call.
		/// </summary>
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F37@24", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F37 (IntPtr buffer, int msg_len, UInt32[] list, int max_count, ref int count, ref int ceed);

		// EncodeS2F38
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F38@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F38 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS2F38
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F38@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F38 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS2F41
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F41@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F41 (IntPtr buffer, int buff_size, ref TRCMD_INFO info, ref int msg_len);

		// DecodeS2F41
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F41@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F41 (IntPtr buffer, int msg_len, ref TRCMD_INFO info);

		// EncodeS2F42
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F42@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F42 (IntPtr buffer, int buff_size, ref TRCMD_HERR_INFO erinfo, ref int msg_len);

		// DecodeS2F42
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F42@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F42 (IntPtr buffer, int msg_len, ref TRCMD_HERR_INFO info);

		// EncodeS2F43
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F43@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F43 (IntPtr buffer, int buff_size, ref TSPOOL_INFO info, ref int msg_len);

		// DecodeS2F43
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F43@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F43 (IntPtr buffer, int msg_len, ref TSPOOL_INFO info);

		// EncodeS2F44
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F44@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F44 (IntPtr buffer, int buff_size, ref TSPOOL_ERR_INFO erinfo, ref int msg_len);

		// DecodeS2F44
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F44@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F44 (IntPtr buffer, int msg_len, ref TSPOOL_ERR_INFO info);

		// EncodeS2F45
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F45@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F45 (IntPtr buffer, int buff_size, ref TLIMIT_LIST list, ref int msg_len);

		// DecodeS2F45
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F45@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F45 (IntPtr buffer, int msg_len, ref TLIMIT_LIST list);

		// EncodeS2F46
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F46@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F46 (IntPtr buffer, int buff_size, ref TLIMIT_ERR_LIST erlist, ref int msg_len);

		// DecodeS2F46
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F46@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F46 (IntPtr buffer, int msg_len, ref TLIMIT_ERR_LIST info);

		// EncodeS2F47
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F47@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F47 (IntPtr buffer, int buff_size, UInt32[] vid_list, int count, ref int msg_len);

		// DecodeS2F47
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F47@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F47 (IntPtr buffer, int msg_len, UInt32[] vid_list, int max_count, ref int vid_count);

		// EncodeS2F48
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F48@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F48 (IntPtr buffer, int buff_size, ref TLIMIT_RSP_LIST list, ref int msg_len);

		// DecodeS2F48
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F48@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F48 (IntPtr buffer, int msg_len, ref TLIMIT_RSP_LIST list);

		// EncodeS2F49
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F49@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F49 (IntPtr buffer, int buff_size, ref TERCMD_INFO info, ref int msg_len);

		// DecodeS2F49
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F49@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F49 (IntPtr buffer, int msg_len, ref TERCMD_INFO info);

		// EncodeS2F50
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS2F50@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS2F50 (IntPtr buffer, int buff_size, ref TERCMD_ERR_INFO erinfo, ref int msg_len);

		// DecodeS2F50
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS2F50@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS2F50 (IntPtr buffer, int msg_len, ref TERCMD_ERR_INFO info);

		// EncodeS3F17
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS3F17@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS3F17 (IntPtr buffer, int buff_size, ref TCACT_INFO info, ref int msg_len);

		// DecodeS3F17
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS3F17@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS3F17 (IntPtr buffer, int msg_len, ref TCACT_INFO info);

		// EncodeS3F18
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS3F18@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS3F18 (IntPtr buffer, int buff_size, ref TCACT_ERR_INFO erinfo, ref int msg_len);

		// DecodeS3F18
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS3F18@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS3F18 (IntPtr buffer, int msg_len, ref TCACT_ERR_INFO info);

		// EncodeS3F23
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS3F23@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS3F23 (IntPtr buffer, int buff_size, ref TPORTG_INFO info, ref int msg_len);

		// DecodeS3F23
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS3F23@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS3F23 (IntPtr buffer, int msg_len, ref TPORTG_INFO info);

		// EncodeS3F24
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS3F24@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS3F24 (IntPtr buffer, int buff_size, ref TCACT_ERR_INFO erinfo, ref int msg_len);

		// DecodeS3F24
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS3F24@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS3F24 (IntPtr buffer, int msg_len, ref TCACT_ERR_INFO info);

		// EncodeS3F25
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS3F25@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS3F25 (IntPtr buffer, int buff_size, ref TPORT_INFO info, ref int msg_len);

		// DecodeS3F25
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS3F25@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS3F25 (IntPtr buffer, int msg_len, ref TPORT_INFO info);

		// EncodeS3F26
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS3F26@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS3F26 (IntPtr buffer, int buff_size, ref TCACT_ERR_INFO erinfo, ref int msg_len);

		// DecodeS3F26
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS3F26@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS3F26 (IntPtr buffer, int msg_len, ref TCACT_ERR_INFO info);

		// EncodeS3F27
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS3F27@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS3F27 (IntPtr buffer, int buff_size, ref TACCESS_INFO info, ref int msg_len);

		// DecodeS3F27
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS3F27@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS3F27 (IntPtr buffer, int msg_len, ref TACCESS_INFO info);

		// EncodeS3F28
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS3F28@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS3F28 (IntPtr buffer, int buff_size, ref TACCESS_ERR_INFO erinfo, ref int msg_len);

		// DecodeS3F28
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS3F28@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS3F28 (IntPtr buffer, int msg_len, ref TACCESS_ERR_INFO info);

		// EncodeS5F1
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS5F1@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS5F1 (IntPtr buffer, int buff_size, ref TAL_S5F1_INFO info, ref int msg_len);

		// DecodeS5F1
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS5F1@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS5F1 (IntPtr buffer, int msg_len, ref TAL_S5F1_INFO info);

		// EncodeS5F2
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS5F2@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS5F2 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS5F2
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS5F2@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS5F2 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS5F3
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS5F3@24", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS5F3 (IntPtr buffer, int buff_size, UInt32 alid, int aled, int all_flag, ref int msg_len);

		// DecodeS5F3
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS5F3@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS5F3 (IntPtr buffer, int msg_len, ref UInt32 alid, ref int aled, ref int all_flag);

		// EncodeS5F4
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS5F4@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS5F4 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS5F4
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS5F4@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS5F4 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS5F5
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS5F5@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS5F5 (IntPtr buffer, int buff_size, UInt32[] list, int count, ref int msg_len);

		// DecodeS5F5
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS5F5@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS5F5 (IntPtr buffer, int msg_len, UInt32[] list, int max_count, ref int count);

		// EncodeS5F6
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS5F6@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS5F6 (IntPtr buffer, int buff_size, ref TAL_S5F6_LIST list, ref int msg_len);

		// DecodeS5F6
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS5F6@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS5F6 (IntPtr buffer, int msg_len, ref TAL_S5F6_LIST list);

		// EncodeS6F1
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS6F1@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS6F1 (IntPtr buffer, int buff_size, ref TTRACE_DATA info, ref int msg_len);

		// DecodeS6F1
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS6F1@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS6F1 (IntPtr buffer, int msg_len, ref TTRACE_DATA info);

		// EncodeS6F2
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS6F2@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS6F2 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS6F2
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS6F2@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS6F2 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS6F11
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS6F11@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS6F11 (IntPtr buffer, int buff_size, ref TS6F11_CE_INFO info, ref int msg_len);

		// DecodeS6F11
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS6F11@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS6F11 (IntPtr buffer, int msg_len, ref TS6F11_CE_INFO info);

		// EncodeS6F12
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS6F12@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS6F12 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS6F12
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS6F12@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS6F12 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS6F15
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS6F15@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS6F15 (IntPtr buffer, int buff_size, UInt32 ceid, ref int msg_len);

		// DecodeS6F15
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS6F15@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS6F15 (IntPtr buffer, int msg_len, ref UInt32 ceid);

		// EncodeS6F16
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS6F16@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS6F16 (IntPtr buffer, int buff_size, ref TS6F11_CE_INFO info, ref int msg_len);

		// DecodeS6F16
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS6F16@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS6F16 (IntPtr buffer, int msg_len, ref TS6F11_CE_INFO info);

		// EncodeS6F19
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS6F19@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS6F19 (IntPtr buffer, int buff_size, UInt32 rpid, ref int msg_len);

		// DecodeS6F19
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS6F19@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS6F19 (IntPtr buffer, int msg_len, ref UInt32 rpid);

		// EncodeS6F20
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS6F20@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS6F20 (IntPtr buffer, int buff_size, ref TS6F11_RP_INFO info, ref int msg_len);

		// DecodeS6F20
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS6F20@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS6F20 (IntPtr buffer, int msg_len, ref TS6F11_RP_INFO info);

		// EncodeS6F23
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS6F23@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS6F23 (IntPtr buffer, int buff_size, int rsdc, ref int msg_len);

		// DecodeS6F23
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS6F23@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS6F23 (IntPtr buffer, int msg_len, ref int rsdc);

		// EncodeS6F24
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS6F24@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS6F24 (IntPtr buffer, int buff_size, int rsda, ref int msg_len);

		// DecodeS6F24
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS6F24@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS6F24 (IntPtr buffer, int msg_len, ref int rsda);

		// EncodeS7F1
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F1@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F1 (IntPtr buffer, int buff_size, IntPtr ppid, int length, ref int msg_len);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F1@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F1 (IntPtr buffer, int buff_size, string ppid, int length, ref int msg_len);

		// DecodeS7F1
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F1@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F1 (IntPtr buffer, int msg_len, IntPtr ppid, ref UInt32 length);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F1@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F1 (IntPtr buffer, int msg_len, StringBuilder ppid, ref UInt32 length);

		// EncodeS7F2
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F2@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F2 (IntPtr buffer, int buff_size, int ppgnt, ref int msg_len);

		// DecodeS7F2
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F2@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F2 (IntPtr buffer, int msg_len, ref int ppgnt);

		// EncodeS7F3
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F3@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F3 (IntPtr buffer, int buff_size, IntPtr ppid, IntPtr ppbody, ref int msg_len);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F3@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F3 (IntPtr buffer, int buff_size, string ppid, string ppbody, ref int msg_len);

		// DecodeS7F3
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F3@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F3 (IntPtr buffer, int msg_len, IntPtr ppid, IntPtr ppbody);
		/// <summary>
		/// This is the StringBuilder form of DecodeS7F3, with two builders. Each gets its own
		/// native buffer of its Capacity and is copied back only up to the first null byte. Any
		/// text after an embedded null in the decoded data therefore never reaches the builder, so
		/// the IntPtr overload is the route for reading such content raw. Size the ppbody builder
		/// for the largest body expected.
		/// </summary>
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F3@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F3 (IntPtr buffer, int msg_len, StringBuilder ppid, StringBuilder ppbody);

		// EncodeS7F3Ext
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F3Ext@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F3Ext (IntPtr buffer, int buff_size, ref TPP_INFO info, ref int msg_len);

		// DecodeS7F3Ext
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F3Ext@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F3Ext (IntPtr buffer, int msg_len, ref TPP_INFO info);

		// EncodeS7F4
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F4@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F4 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS7F4
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F4@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F4 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS7F5
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F5@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F5 (IntPtr buffer, int buff_size, IntPtr ppid, ref int msg_len);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F5@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F5 (IntPtr buffer, int buff_size, string ppid, ref int msg_len);

		// DecodeS7F5
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F5@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F5 (IntPtr buffer, int msg_len, IntPtr ppid);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F5@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F5 (IntPtr buffer, int msg_len, StringBuilder ppid);

		// EncodeS7F6
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F6@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F6 (IntPtr buffer, int buff_size, IntPtr ppid, IntPtr ppbody, ref int msg_len);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F6@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F6 (IntPtr buffer, int buff_size, string ppid, string ppbody, ref int msg_len);

		// DecodeS7F6
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F6@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F6 (IntPtr buffer, int msg_len, IntPtr ppid, IntPtr ppbody);
		/// <summary>
		/// This is the StringBuilder form of DecodeS7F6. One builder can be reused across calls,
		/// because after each return the marshaler replaces its contents with the text copied back
		/// from the native buffer. The replacement happens only after the call completes, so each
		/// builder's capacity has to be adequate before every call.
		/// </summary>
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F6@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F6 (IntPtr buffer, int msg_len, StringBuilder ppid, StringBuilder ppbody);

		// EncodeS7F6Ext
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F6Ext@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F6Ext (IntPtr buffer, int buff_size, ref TPP_INFO info, ref int msg_len);

		// DecodeS7F6Ext
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F6Ext@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F6Ext (IntPtr buffer, int msg_len, ref TPP_INFO info);

		// EncodeS7F17
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F17@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F17 (IntPtr buffer, int buff_size, ref TPPID_LIST list, ref int msg_len);

		// DecodeS7F17
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F17@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F17 (IntPtr buffer, int msg_len, ref TPPID_LIST list);

		// EncodeS7F18
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F18@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F18 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS7F18
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F18@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F18 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS7F19
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F19@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F19 (IntPtr buffer, int buff_size, ref int msg_len);

		// DecodeS7F19
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F19@8", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F19 (IntPtr buffer, int msg_len);

		// EncodeS7F20
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F20@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F20 (IntPtr buffer, int buff_size, ref TPPID_LIST list, ref int msg_len);

		// DecodeS7F20
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F20@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F20 (IntPtr buffer, int msg_len, ref TPPID_LIST list);

		// EncodeS7F23
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F23@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F23 (IntPtr buffer, int buff_size, ref TS7F23_INFO info, ref int msg_len);

		// DecodeS7F23
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F23@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F23 (IntPtr buffer, int msg_len, ref TS7F23_INFO info);

		// EncodeS7F24
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F24@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F24 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS7F24
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F24@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F24 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS7F25
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F25@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F25 (IntPtr buffer, int buff_size, IntPtr ppid, ref int msg_len);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F25@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F25 (IntPtr buffer, int buff_size, string ppid, ref int msg_len);

		// DecodeS7F25
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F25@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F25 (IntPtr buffer, int msg_len, IntPtr ppid);
		/// <summary>
		/// This is the StringBuilder form of DecodeS7F25. After the call, ppid.ToString() yields
		/// the text up to the first null, and ppid.Length reflects that text, not the Capacity set
		/// beforehand. For example, a builder of capacity 64 holding a 10-character id reports
		/// Length 10.
		/// </summary>
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F25@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F25 (IntPtr buffer, int msg_len, StringBuilder ppid);

		// EncodeS7F26
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F26@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F26 (IntPtr buffer, int buff_size, ref TS7F23_INFO info, ref int msg_len);

		// DecodeS7F26
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F26@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F26 (IntPtr buffer, int msg_len, ref TS7F23_INFO info);

		// EncodeS7F27
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F27@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F27 (IntPtr buffer, int buff_size, ref TPP_PVS_LIST list, ref int msg_len);

		// DecodeS7F27
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F27@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F27 (IntPtr buffer, int msg_len, ref TPP_PVS_LIST list);

		// EncodeS7F28
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F28@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F28 (IntPtr buffer, int buff_size, ref int msg_len);

		// DecodeS7F28
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F28@8", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F28 (IntPtr buffer, int msg_len);

		// EncodeS7F29
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F29@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F29 (IntPtr buffer, int buff_size, UInt32 length, ref int msg_len);

		// DecodeS7F29
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F29@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F29 (IntPtr buffer, int msg_len, ref UInt32 length);

		// EncodeS7F30
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS7F30@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS7F30 (IntPtr buffer, int buff_size, int ppgnt, ref int msg_len);

		// DecodeS7F30
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS7F30@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS7F30 (IntPtr buffer, int msg_len, ref int ppgnt);

		// EncodeS10F1
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS10F1@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS10F1 (IntPtr buffer, int buff_size, int tid, IntPtr text, ref int msg_len);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS10F1@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS10F1 (IntPtr buffer, int buff_size, int tid, string text, ref int msg_len);

		// DecodeS10F1
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS10F1@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS10F1 (IntPtr buffer, int msg_len, ref int tid, IntPtr text, int text_len);
		/// <summary>
		/// This is the StringBuilder form of DecodeS10F1, the first text decode in this class that
		/// passes a capacity: text_len travels with the builder. Create the builder and pass the
		/// same figure, for example new StringBuilder(256) with text_len 256. That way the number
		/// the native side relies on never exceeds the room the marshaler allocated. tid comes back
		/// through its ref.
		/// </summary>
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS10F1@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS10F1 (IntPtr buffer, int msg_len, ref int tid, StringBuilder text, int text_len);

		// EncodeS10F2
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS10F2@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS10F2 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS10F2
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS10F2@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS10F2 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS10F3
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS10F3@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS10F3 (IntPtr buffer, int buff_size, int tid, IntPtr text, ref int msg_len);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS10F3@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS10F3 (IntPtr buffer, int buff_size, int tid, string text, ref int msg_len);

		// DecodeS10F3
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS10F3@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS10F3 (IntPtr buffer, int msg_len, ref int tid, IntPtr text, int text_len);
		/// <summary>
		/// This is the StringBuilder form of DecodeS10F3, which pairs the builder with text_len as
		/// DecodeS10F1 does. Keep text_len at or below the builder's Capacity. A larger figure
		/// tells the native side about room that the marshaler never allocated.
		/// </summary>
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS10F3@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS10F3 (IntPtr buffer, int msg_len, ref int tid, StringBuilder text, int text_len);

		// EncodeS10F4
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS10F4@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS10F4 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS10F4
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS10F4@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS10F4 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS10F5
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS10F5@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS10F5 (IntPtr buffer, int buff_size, ref TTERMTEXT_INFO info, ref int msg_len);

		// DecodeS10F5
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS10F5@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS10F5 (IntPtr buffer, int buff_size, ref TTERMTEXT_INFO info);

		// EncodeS10F6
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS10F6@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS10F6 (IntPtr buffer, int buff_size, int ack, ref int msg_len);

		// DecodeS10F6
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS10F6@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS10F6 (IntPtr buffer, int msg_len, ref int ack);

		// EncodeS14F9
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS14F9@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS14F9 (IntPtr buffer, int buff_size, ref TCJ_INFO info, ref int msg_len);

		// DecodeS14F9
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS14F9@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS14F9 (IntPtr buffer, int msg_len, ref TCJ_INFO info);

		// EncodeS14F10
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS14F10@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS14F10 (IntPtr buffer, int buff_size, ref TCJ_INFO info, ref TOBJ_ERR_INFO erinfo, ref int msg_len);

		// DecodeS14F10
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS14F10@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS14F10 (IntPtr buffer, int msg_len, ref TOBJ_S14_ERR_INFO erinfo);

		// EncodeS14F11
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS14F11@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS14F11 (IntPtr buffer, int buff_size, ref TCJ_INFO info, ref int msg_len);

		// DecodeS14F11
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS14F11@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS14F11 (IntPtr buffer, int msg_len, ref TCJ_INFO info);

		// EncodeS14F12
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS14F12@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS14F12 (IntPtr buffer, int buff_size, ref TCJ_INFO info, ref TOBJ_ERR_INFO erinfo, ref int msg_len);

		// DecodeS14F12
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS14F12@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS14F12 (IntPtr buffer, int msg_len, ref TOBJ_S14_ERR_INFO erinfo);

		// EncodeS15F3Ext
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F3Ext@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F3Ext (IntPtr buffer, int buff_size, string rmnsspec, int rmnscmd, ref int msg_len);

		// EncodeS15F3
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F3@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F3 (IntPtr buffer, int buff_size, ref TRCP_ACT_INFO info, ref int msg_len);

		// DecodeS15F3Ext
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F3Ext@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F3Ext (IntPtr buffer, int msg_len, IntPtr rmnsspec, ref int rmnscmd);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F3Ext@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F3Ext (IntPtr buffer, int msg_len, StringBuilder rmnsspec, ref int rmnscmd);

		// DecodeS15F3
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F3@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F3 (IntPtr buffer, int msg_len, ref TRCP_ACT_INFO info);

		// EncodeS15F4
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F4@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F4 (IntPtr buffer, int buff_size, ref TRCP_ERR_INFO erinfo, ref int msg_len);

		// DecodeS15F4
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F4@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F4 (IntPtr buffer, int msg_len, ref TRCP_ERR_INFO erinfo);

		// EncodeS15F5
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F5@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F5 (IntPtr buffer, int buff_size, ref TRCP_RENAME_INFO info, ref int msg_len);

		// DecodeS15F5
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F5@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F5 (IntPtr buffer, int msg_len, ref TRCP_RENAME_INFO info);

		// EncodeS15F5Ext
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F5Ext@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F5Ext (IntPtr buffer, int buff_size, IntPtr rmnsspec, IntPtr rmnewns, ref int msg_len);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F5Ext@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F5Ext (IntPtr buffer, int buff_size, string rmnsspec, string rmnewns, ref int msg_len);

		// DecodeS15F5Ext
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F5Ext@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F5Ext (IntPtr buffer, int msg_len, IntPtr rmnsspec, IntPtr rmnewns);
		/// <summary>
		/// This is the StringBuilder form of DecodeS15F5Ext. Set both builders' capacities before
		/// the call. rmnsspec and rmnewns each get a separate native buffer, and each is copied
		/// back into its own builder after return.
		/// </summary>
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F5Ext@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F5Ext (IntPtr buffer, int msg_len, StringBuilder rmnsspec, StringBuilder rmnewns);

		// EncodeS15F6
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F6@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F6 (IntPtr buffer, int buff_size, ref TRCP_ERR_INFO erinfo, ref int msg_len);

		// DecodeS15F6
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F6@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F6 (IntPtr buffer, int msg_len, ref TRCP_ERR_INFO erinfo);

		// EncodeS15F7
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F7@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F7 (IntPtr buffer, int buff_size, IntPtr objspec, ref int msg_len);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F7@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F7 (IntPtr buffer, int buff_size, string objspec, ref int msg_len);

		// DecodeS15F7
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F7@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F7 (IntPtr buffer, int msg_len, IntPtr objspec);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F7@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F7 (IntPtr buffer, int msg_len, StringBuilder objspec);

		// EncodeS15F8
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F8@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F8 (IntPtr buffer, int buff_size, ref TRCP_S15F8_INFO erinfo, ref int msg_len);

		// DecodeS15F8
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F8@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F8 (IntPtr buffer, int msg_len, ref TRCP_S15F8_INFO erinfo);

		// EncodeS15F9
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F9@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F9 (IntPtr buffer, int buff_size, IntPtr rcpspec, ref int msg_len);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F9@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F9 (IntPtr buffer, int buff_size, string rcpspec, ref int msg_len);

		// DecodeS15F9
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F9@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F9 (IntPtr buffer, int msg_len, IntPtr rcpspec);
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F9@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F9 (IntPtr buffer, int msg_len, StringBuilder rcpspec);

		// EncodeS15F10
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F10@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F10 (IntPtr buffer, int buff_size, ref TRCP_S15F10_INFO erinfo, ref int msg_len);

		// DecodeS15F10
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F10@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F10 (IntPtr buffer, int msg_len, ref TRCP_S15F10_INFO erinfo);

		// EncodeS15F13
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F13@20", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F13 (IntPtr buffer, int buff_size, ref TRCP_INFO info, int updt_flag, ref int msg_len);

		// DecodeS15F13
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F13@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F13 (IntPtr buffer, int msg_len, ref TRCP_INFO info, ref int updt_flag);

		// EncodeS15F14
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F14@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F14 (IntPtr buffer, int buff_size, ref TRCP_ERR_INFO erinfo, ref int msg_len);

		// DecodeS15F14
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F14@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F14 (IntPtr buffer, int msg_len, ref TRCP_ERR_INFO erinfo);

		// EncodeS15F17
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F17@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F17 (IntPtr buffer, int buff_size, ref TRCP_RETRIEVE_INFO info, ref int msg_len);

		// DecodeS15F17
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F17@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F17 (IntPtr buffer, int msg_len, ref TRCP_RETRIEVE_INFO info);

		// EncodeS15F18
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS15F18@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS15F18 (IntPtr buffer, int buff_size, ref TRCP_S15F18_INFO erinfo, ref int msg_len);

		// DecodeS15F18
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS15F18@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS15F18 (IntPtr buffer, int msg_len, ref TRCP_S15F18_INFO erinfo);

		// EncodeS16F11
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS16F11@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS16F11 (IntPtr buffer, int buff_size, ref TPRJ_INFO info, ref int msg_len);

		// DecodeS16F11
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS16F11@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS16F11 (IntPtr buffer, int msg_len, ref TPRJ_INFO info);

		// EncodeS16F12
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS16F12@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS16F12 (IntPtr buffer, int buff_size, ref TPRJ_ERR_INFO erinfo, ref int msg_len);

		// DecodeS16F12
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS16F12@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS16F12 (IntPtr buffer, int msg_len, ref TPRJ_ERR_INFO erinfo);

		// EncodeS16F5
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS16F5@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS16F5 (IntPtr buffer, int buff_size, ref TPRJ_CMD_INFO info, ref int msg_len);

		// DecodeS16F5
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS16F5@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS16F5 (IntPtr buffer, int msg_len, ref TPRJ_CMD_INFO info);

		// EncodeS16F6
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS16F6@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS16F6 (IntPtr buffer, int buff_size, ref TPRJ_CMD_ERR_INFO erinfo, ref int msg_len);

		// DecodeS16F6
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS16F6@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS16F6 (IntPtr buffer, int msg_len, ref TPRJ_CMD_ERR_INFO erinfo);

		// EncodeS16F15
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS16F15@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS16F15 (IntPtr buffer, int buff_size, ref TPRJ_LIST list, ref int msg_len);

		// DecodeS16F15
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS16F15@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS16F15 (IntPtr buffer, int msg_len, ref TPRJ_LIST list);

		// EncodeS16F16
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS16F16@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS16F16 (IntPtr buffer, int buff_size, ref TPRJ_ERR_INFO erinfo, ref int msg_len);

		// DecodeS16F16
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS16F16@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS16F16 (IntPtr buffer, int msg_len, ref TPRJ_ERR_INFO erinfo);

		// EncodeS16F17
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS16F17@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS16F17 (IntPtr buffer, int buff_size, ref TPRJ_DEQ_INFO info, ref int msg_len);

		// DecodeS16F17
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS16F17@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS16F17 (IntPtr buffer, int msg_len, ref TPRJ_DEQ_INFO info);

		// EncodeS16F18
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS16F18@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS16F18 (IntPtr buffer, int buff_size, ref TPRJ_ERR_INFO erinfo, ref int msg_len);

		// DecodeS16F18
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS16F18@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS16F18 (IntPtr buffer, int msg_len, ref TPRJ_ERR_INFO erinfo);

		// EncodeS16F19
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS16F19@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS16F19 (IntPtr buffer, int buff_size, ref int msg_len);

		// DecodeS16F19
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS16F19@8", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS16F19 (IntPtr buffer, int msg_len);

		// EncodeS16F20
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS16F20@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS16F20 (IntPtr buffer, int buff_size, ref TPRJ_STATE_LIST erinfo, ref int msg_len);

		// DecodeS16F20
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS16F20@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS16F20 (IntPtr buffer, int msg_len, ref TPRJ_STATE_LIST erinfo);

		// EncodeS16F21
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS16F21@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS16F21 (IntPtr buffer, int buff_size, ref int msg_len);

		// DecodeS16F21
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS16F21@8", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS16F21 (IntPtr buffer, int msg_len);

		// EncodeS16F22
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS16F22@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS16F22 (IntPtr buffer, int buff_size, int prjobspace, ref int msg_len);

		// DecodeS16F22
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS16F22@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS16F22 (IntPtr buffer, int msg_len, ref int prjobspace);

		// EncodeS16F27
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS16F27@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS16F27 (IntPtr buffer, int buff_size, ref TCJ_CMD_INFO info, ref int msg_len);

		// DecodeS16F27
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS16F27@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS16F27 (IntPtr buffer, int msg_len, ref TCJ_CMD_INFO info);

		// EncodeS16F28
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_EncodeS16F28@16", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_EncodeS16F28 (IntPtr buffer, int buff_size, ref TCJ_CMD_ERR_INFO erinfo, ref int msg_len);

		// DecodeS16F28
		[DllImport("SyvoLinMsgPro.dll", EntryPoint = "_DSH_DecodeS16F28@12", CharSet = CharSet.Ansi)]
		public static extern int
			DSH_DecodeS16F28 (IntPtr buffer, int msg_len, ref TCJ_CMD_ERR_INFO erinfo);
	};
}
