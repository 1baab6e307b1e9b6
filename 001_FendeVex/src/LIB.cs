using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace FendeVex
{
    public partial class LIB : INFO
    {
        public LIB() { }

        public const int SUCCESS = EI_OK;

        // Shared helpers of the DshInit/DshPut/DshFree members: every IntPtr of an INFO structure
        // is zero or its own block (AllocCoTaskMem is malloc under Mono, so the stand-in's malloc'd
        // lists are released here too).

        /// byte size of one element of a SECS-II format code
        public static int DshItemSize(int format)
        {
            switch (format)
            {
                case HSMS.ICODE_I2: case HSMS.ICODE_U2: return 2;
                case HSMS.ICODE_I4: case HSMS.ICODE_U4: case HSMS.ICODE_F4: return 4;
                case HSMS.ICODE_I8: case HSMS.ICODE_U8: case HSMS.ICODE_F8: return 8;
                default: return 1;
            }
        }

        /// copies count elements of format from src into a new block (A and J get a NUL after them)
        public static IntPtr DshCopyValue(int format, int count, IntPtr src)
        {
            int size = count * DshItemSize(format);
            IntPtr p = Marshal.AllocCoTaskMem(size + 1);
            byte[] b = new byte[size + 1];
            if (src != IntPtr.Zero && size > 0) Marshal.Copy(src, b, 0, size);
            Marshal.Copy(b, 0, p, size + 1);
            return p;
        }

        /// a new ANSI string block (zero for null)
        public static IntPtr DshCopyStr(string str)
        {
            return str == null ? IntPtr.Zero : Marshal.StringToCoTaskMemAnsi(str);
        }

        /// frees one block and zeroes the field
        public static void DshFreePtr(ref IntPtr p)
        {
            if (p != IntPtr.Zero) Marshal.FreeCoTaskMem(p);
            p = IntPtr.Zero;
        }

        /// a list block of n IntPtr slots, all zero
        public static IntPtr DshNewList(int n)
        {
            IntPtr list = Marshal.AllocCoTaskMem(Math.Max(n, 1) * IntPtr.Size);
            for (int i = 0; i < Math.Max(n, 1); i++) Marshal.WriteIntPtr(list, i * IntPtr.Size, IntPtr.Zero);
            return list;
        }

        /// writes a copy of item into slot index of list (a slot already used is replaced)
        public static void DshSetListItem<T>(IntPtr list, int index, T item) where T : struct
        {
            IntPtr p = Marshal.ReadIntPtr(list, index * IntPtr.Size);
            if (p == IntPtr.Zero) p = Marshal.AllocCoTaskMem(Marshal.SizeOf(typeof(T)));
            Marshal.StructureToPtr(item, p, false);
            Marshal.WriteIntPtr(list, index * IntPtr.Size, p);
        }

        /// appends a copy of item to the list of count entries, growing the block by one slot
        public static void DshAddListItem<T>(ref int count, ref IntPtr list, T item) where T : struct
        {
            IntPtr grown = DshNewList(count + 1);
            for (int i = 0; i < count; i++)
                Marshal.WriteIntPtr(grown, i * IntPtr.Size, Marshal.ReadIntPtr(list, i * IntPtr.Size));
            DshFreePtr(ref list);
            list = grown;
            DshSetListItem(list, count, item);
            count++;
        }

        /// frees each element (after free_item released what it holds) and the list block
        public static void DshFreeList<T>(ref int count, ref IntPtr list, FreeItem<T> free_item) where T : struct
        {
            for (int i = 0; list != IntPtr.Zero && i < count; i++)
            {
                IntPtr p = Marshal.ReadIntPtr(list, i * IntPtr.Size);
                if (p == IntPtr.Zero) continue;
                if (free_item != null)
                {
                    T item = (T)Marshal.PtrToStructure(p, typeof(T));
                    free_item(ref item);
                }
                Marshal.FreeCoTaskMem(p);
            }
            DshFreePtr(ref list);
            count = 0;
        }

        public delegate void FreeItem<T>(ref T item);

        /// <summary>
        /// ITEM_LIST 構造体
        /// </summary>
        public struct TITEM_LIST
        {
            public int format;      /// Format Code
            public int count;       /// 要素数
            public int byte_size;   /// 要素単位のサイズ,Formatにより変化する
            public IntPtr val;      /// byte配列の先頭アドレスを保持する領域のポインタ                
        }
    }
}
