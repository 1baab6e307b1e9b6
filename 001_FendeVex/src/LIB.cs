/*
 * Builds and releases the unmanaged structures that carry SECS-II message contents. Init methods
 * reset a structure, Put methods copy caller values into newly allocated CoTaskMem blocks, and
 * Free methods release those blocks and zero the counts. Lists are arrays of IntPtr slots, each
 * pointing at a marshalled structure; DshAddListItem grows them one slot per append, while
 * DshNewList pre-sizes the lists that Put fills by index. Numeric lists are flat int arrays grown
 * by DshAddInt, and the caller raises the owning count after each append. DshFreeList reads each
 * slot back as a managed copy so a per-type callback can release nested blocks, then frees the
 * slot and the list; dsh_edit_vdval turns one value into display text.
 */
using System;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;

namespace FendeVex
{
    public partial class LIB : INFO
    {
        /// <summary>
        /// Carries no state; every helper below is static, so an instance is never needed to call
        /// them.
        /// </summary>
        public LIB() { }

        /// <summary>
        /// Alias of the inherited EI_OK result code, so callers can test results against one name.
        /// </summary>
        public const int SUCCESS = EI_OK;

        // Shared helpers of the DshInit/DshPut/DshFree members: every IntPtr of an INFO structure
        // is zero or its own block (AllocCoTaskMem is malloc under Mono, so the stand-in's malloc'd
        // lists are released here too).

        /// byte size of one element of a SECS-II format code
        public static int DshItemSize(int format)
        {
            // Every format not listed here, including the one-byte and text codes and any unknown
            // code, counts as 1 byte, so for those codes a byte count equals the element count.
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
            // Example: 3 elements of F8 give size 24, and the block is 25 bytes; the spare zero
            // byte is what NUL-terminates A and J text.
            int size = count * DshItemSize(format);
            IntPtr p = Marshal.AllocCoTaskMem(size + 1);
            byte[] b = new byte[size + 1];
            // The managed buffer starts zeroed, so a zero src or a count of 0 still yields an
            // allocated, all-zero block that must be freed later.
            if (src != IntPtr.Zero && size > 0) Marshal.Copy(src, b, 0, size);
            Marshal.Copy(b, 0, p, size + 1);
            return p;
        }

        /// a new ANSI string block (zero for null)
        public static IntPtr DshCopyStr(string str)
        {
            // Null becomes IntPtr.Zero, which DshFreePtr skips, so optional strings need no
            // special handling in the Free methods.
            return str == null ? IntPtr.Zero : Marshal.StringToCoTaskMemAnsi(str);
        }

        /// frees one block and zeroes the field
        public static void DshFreePtr(ref IntPtr p)
        {
            if (p != IntPtr.Zero) Marshal.FreeCoTaskMem(p);
            // Zeroing through ref makes a second free of the same field harmless, and lets Free
            // run on a structure that was already cleared.
            p = IntPtr.Zero;
        }

        /// a list block of n IntPtr slots, all zero
        public static IntPtr DshNewList(int n)
        {
            // At least one slot is allocated even for n = 0, so the returned block is never zero
            // and must be freed. Slots start zeroed so DshSetListItem and DshFreeList can tell
            // unused ones apart.
            IntPtr list = Marshal.AllocCoTaskMem(Math.Max(n, 1) * IntPtr.Size);
            for (int i = 0; i < Math.Max(n, 1); i++) Marshal.WriteIntPtr(list, i * IntPtr.Size, IntPtr.Zero);
            return list;
        }

        /// writes a copy of item into slot index of list (a slot already used is replaced)
        public static void DshSetListItem<T>(IntPtr list, int index, T item) where T : struct
        {
            // index must lie within the slots allocated for list; nothing checks it. An element
            // block already in the slot is reused in place.
            IntPtr p = Marshal.ReadIntPtr(list, index * IntPtr.Size);
            if (p == IntPtr.Zero) p = Marshal.AllocCoTaskMem(Marshal.SizeOf(typeof(T)));
            // With fDeleteOld false the old contents are overwritten without releasing anything
            // they pointed at, so blocks owned by the old element must already be freed or be
            // carried over in item.
            Marshal.StructureToPtr(item, p, false);
            Marshal.WriteIntPtr(list, index * IntPtr.Size, p);
        }

        /// appends a copy of item to the list of count entries, growing the block by one slot
        public static void DshAddListItem<T>(ref int count, ref IntPtr list, T item) where T : struct
        {
            // Each append allocates count + 1 slots and copies the old pointers; the element
            // blocks themselves are not moved. Example: count 2 gives a 3-slot block, slots 0 and
            // 1 are copied, the old list is freed, item goes into slot 2 and count becomes 3. With
            // count 0 the old list is never read.
            IntPtr grown = DshNewList(count + 1);
            for (int i = 0; i < count; i++)
                Marshal.WriteIntPtr(grown, i * IntPtr.Size, Marshal.ReadIntPtr(list, i * IntPtr.Size));
            DshFreePtr(ref list);
            list = grown;
            // The new last slot is zero, so DshSetListItem allocates a fresh element block for the
            // copy.
            DshSetListItem(list, count, item);
            count++;
        }

        /// frees each element (after free_item released what it holds) and the list block
        public static void DshFreeList<T>(ref int count, ref IntPtr list, FreeItem<T> free_item) where T : struct
        {
            // A zero list with a non-zero count is tolerated: the loop ends at once and only count
            // is reset.
            for (int i = 0; list != IntPtr.Zero && i < count; i++)
            {
                IntPtr p = Marshal.ReadIntPtr(list, i * IntPtr.Size);
                // Empty slots are skipped, such as pre-sized slots that were never set by index.
                if (p == IntPtr.Zero) continue;
                if (free_item != null)
                {
                    // The callback works on a managed copy and frees the blocks it points at. The
                    // copy's zeroed fields are not written back because the element block itself
                    // is freed on the next line.
                    T item = (T)Marshal.PtrToStructure(p, typeof(T));
                    free_item(ref item);
                }
                Marshal.FreeCoTaskMem(p);
            }
            DshFreePtr(ref list);
            count = 0;
        }

        /// <summary>
        /// Releases the blocks held by one list element. It is passed as null for lists whose slots
        /// hold plain string blocks rather than structures.
        /// </summary>
        public delegate void FreeItem<T>(ref T item);

        // ---- text of values

        /// ANSI byte size of a string without its NUL (as DshCopyStr stores it)
        public static int DshStrLen(string str)
        {
            if (str == null) return 0;
            // Measures with the same ANSI marshaller that DshCopyStr uses, so multibyte code-page
            // characters count by their encoded bytes rather than by char count. The temporary
            // block is freed before returning.
            IntPtr p = Marshal.StringToCoTaskMemAnsi(str);
            int n = 0;
            while (Marshal.ReadByte(p, n) != 0) n++;
            Marshal.FreeCoTaskMem(p);
            return n;
        }

        public static int DshGetStrByteSize(string str)
        {
            // Same result as DshStrLen, with 0 for null.
            return DshStrLen(str);
        }

        /// SECS-II symbol of a format code
        public static string DshGetItemSymbol(int format)
        {
            // An unknown code gives "???" instead of failing, so display code can always show
            // something.
            switch (format)
            {
                case HSMS.ICODE_L: return "L";
                case HSMS.ICODE_B: return "B";
                case HSMS.ICODE_BOOLEAN: return "BOOLEAN";
                case HSMS.ICODE_A: return "A";
                case HSMS.ICODE_J: return "J";
                case HSMS.ICODE_I1: return "I1";
                case HSMS.ICODE_I2: return "I2";
                case HSMS.ICODE_I4: return "I4";
                case HSMS.ICODE_I8: return "I8";
                case HSMS.ICODE_U1: return "U1";
                case HSMS.ICODE_U2: return "U2";
                case HSMS.ICODE_U4: return "U4";
                case HSMS.ICODE_U8: return "U8";
                case HSMS.ICODE_F4: return "F4";
                case HSMS.ICODE_F8: return "F8";
                default: return "???";
            }
        }

        /// writes the (first) value of format at value into buf as NUL-terminated ANSI text;
        /// limit > 0 is the size of buf, 0 means no limit
        public static void dsh_edit_vdval(IntPtr buf, int format, IntPtr value, int limit)
        {
            byte[] text;
            // A zero value pointer writes an empty string, which is a single NUL byte.
            if (value == IntPtr.Zero)
                text = new byte[0];
            else if (format == HSMS.ICODE_A || format == HSMS.ICODE_J)
            {
                // A and J text is copied byte for byte up to its NUL, so it relies on the
                // terminator that DshCopyValue and DshCopyStr add.
                int n = 0;
                while (Marshal.ReadByte(value, n) != 0) n++;
                text = new byte[n];
                Marshal.Copy(value, text, 0, n);
            }
            else
                text = Encoding.ASCII.GetBytes(DshValueText(format, value));

            int len = text.Length;
            // Truncation keeps room for the terminator. With limit 8 and 12 bytes of text, 7 bytes
            // are copied and byte 7 is set to 0; limit 1 writes only the NUL. A limit of 0 or less
            // truncates nothing, so buf must then be large enough for the whole text.
            if (limit > 0 && len > limit - 1) len = Math.Max(limit - 1, 0);
            Marshal.Copy(text, 0, buf, len);
            Marshal.WriteByte(buf, len, 0);
        }

        private static string DshValueText(int format, IntPtr v)
        {
            // The invariant culture keeps digits and the decimal point the same whatever the
            // user's locale is.
            CultureInfo ic = CultureInfo.InvariantCulture;
            switch (format)
            {
                // B shows only the first byte, as two uppercase hex digits, for example 0x0A.
                case HSMS.ICODE_B: return "0x" + Marshal.ReadByte(v).ToString("X2");
                case HSMS.ICODE_BOOLEAN: return Marshal.ReadByte(v) != 0 ? "TRUE" : "FALSE";
                // The raw byte is reinterpreted: a stored 0xFF prints -1 as I1 but 255 as U1.
                case HSMS.ICODE_I1: return ((sbyte)Marshal.ReadByte(v)).ToString(ic);
                case HSMS.ICODE_I2: return Marshal.ReadInt16(v).ToString(ic);
                case HSMS.ICODE_I4: return Marshal.ReadInt32(v).ToString(ic);
                case HSMS.ICODE_I8: return Marshal.ReadInt64(v).ToString(ic);
                case HSMS.ICODE_U1: return Marshal.ReadByte(v).ToString(ic);
                // The signed reads are cast so the same bits print without a sign; for example
                // 0xFFFF prints 65535 as U2 and -1 as I2.
                case HSMS.ICODE_U2: return ((ushort)Marshal.ReadInt16(v)).ToString(ic);
                case HSMS.ICODE_U4: return ((uint)Marshal.ReadInt32(v)).ToString(ic);
                case HSMS.ICODE_U8: return ((ulong)Marshal.ReadInt64(v)).ToString(ic);
                // F4 reads the 32 bits as an int and reinterprets them as a float through a byte
                // conversion, and F8 reinterprets 64 bits directly. Both print with the invariant
                // culture.
                case HSMS.ICODE_F4: return BitConverter.ToSingle(BitConverter.GetBytes(Marshal.ReadInt32(v)), 0).ToString(ic);
                case HSMS.ICODE_F8: return BitConverter.Int64BitsToDouble(Marshal.ReadInt64(v)).ToString(ic);
                // An unknown format yields empty text.
                default: return "";
            }
        }

        // ---- S1, S2 structures.
        // Where Put takes no index, Init's count is only the number the caller means to put:
        // the list starts empty and Put appends. Where Put takes an index, Init allocates that
        // many slots. Where Put takes a whole structure (ref), the list takes over its blocks
        // and the structure is cleared, so freeing it afterwards is harmless.
        // Lists of numbers (vid_list, func_list, ack lists, ...) are flat int arrays, as the
        // display code reads them.

        /// grows a flat block of count elements of size bytes by one zeroed element
        private static void DshGrowArray(ref IntPtr arr, int count, int size)
        {
            // The grown array is built in a zeroed managed buffer before it replaces the old
            // block. Example: count 2 and size 4 give 12 bytes, of which the first 8 are copied. A
            // zero arr with count 0 simply gets one zeroed element.
            byte[] b = new byte[(count + 1) * size];
            if (arr != IntPtr.Zero && count > 0) Marshal.Copy(arr, b, 0, count * size);
            IntPtr grown = Marshal.AllocCoTaskMem(b.Length);
            Marshal.Copy(b, 0, grown, b.Length);
            DshFreePtr(ref arr);
            arr = grown;
        }

        /// appends one int to a flat int array of count elements (count is not changed)
        private static void DshAddInt(ref IntPtr arr, int count, int value)
        {
            // The caller must raise its count afterwards. If the count and the array fall out of
            // step, the next append writes at the wrong place.
            DshGrowArray(ref arr, count, 4);
            Marshal.WriteInt32(arr, count * 4, value);
        }

        /// replaces the string in slot index of a list of strings
        private static void DshSetListStr(IntPtr list, int index, string str)
        {
            // The old string block in the slot is freed first, so setting the same index twice
            // does not leak. Only the local copy of the pointer is zeroed, but the slot is
            // overwritten right after.
            IntPtr p = Marshal.ReadIntPtr(list, index * IntPtr.Size);
            DshFreePtr(ref p);
            Marshal.WriteIntPtr(list, index * IntPtr.Size, DshCopyStr(str));
        }

        // TV_VALUE_LIST (S1F4, S2F14, S2F15)

        public static void DshInitTV_VALUE_LIST(ref TV_VALUE_LIST list, int count)
        {
            // Assigning a new structure drops the old field values without freeing them, so Init
            // is meant for a fresh structure or one already freed.
            list = new TV_VALUE_LIST();
        }

        public static void DshPutTV_VALUE_LIST(ref TV_VALUE_LIST list, uint vid, int format, int asize, string value)
        {
            // This overload stores value as an ANSI block and keeps the caller's asize unchanged,
            // whatever format says.
            TV_VALUE v = new TV_VALUE { vid = vid, format = format, asize = asize, value = DshCopyStr(value) };
            DshAddListItem(ref list.count, ref list.vv_list, v);
        }

        public static void DshPutTV_VALUE_LIST(ref TV_VALUE_LIST list, uint vid, int format, int asize, IntPtr value)
        {
            // Copies asize elements sized by format from the caller's memory, so value must cover
            // that many bytes. For example, U2 with asize 3 copies 6 bytes plus a NUL.
            TV_VALUE v = new TV_VALUE { vid = vid, format = format, asize = asize, value = DshCopyValue(format, asize, value) };
            DshAddListItem(ref list.count, ref list.vv_list, v);
        }

        /// <summary>
        /// Callback for DshFreeList; it releases only the value block, and DshFreeList frees the
        /// element block itself.
        /// </summary>
        private static void DshFreeTV_VALUE(ref TV_VALUE v)
        {
            DshFreePtr(ref v.value);
        }

        public static void DshFreeTV_VALUE_LIST(ref TV_VALUE_LIST list)
        {
            DshFreeList<TV_VALUE>(ref list.count, ref list.vv_list, DshFreeTV_VALUE);
        }

        // TSV_NAME_LIST (S1F12)

        public static void DshInitTSV_NAME_LIST(ref TSV_NAME_LIST list, int count)
        {
            list = new TSV_NAME_LIST();
        }

        public static void DshPutTSV_NANE_LIST(ref TSV_NAME_LIST list, uint svid, string name, string units)
        {
            // name and units each get their own block, and DshFreeTSV_NAME releases both.
            TSV_NAME n = new TSV_NAME { svid = svid, name = DshCopyStr(name), units = DshCopyStr(units) };
            DshAddListItem(ref list.count, ref list.name_list, n);
        }

        private static void DshFreeTSV_NAME(ref TSV_NAME n)
        {
            DshFreePtr(ref n.name);
            DshFreePtr(ref n.units);
        }

        public static void DshFreeTSV_NAME_LIST(ref TSV_NAME_LIST list)
        {
            DshFreeList<TSV_NAME>(ref list.count, ref list.name_list, DshFreeTSV_NAME);
        }

        // TEC_NAME_LIST (S2F30)

        public static void DshInitTEC_NAME_LIST(ref TEC_NAME_LIST list, int count)
        {
            list = new TEC_NAME_LIST();
        }

        /// string values (A): each its own NUL-terminated block, asize is the default's length
        public static void DshPutTEC_NAME_LIST(ref TEC_NAME_LIST list, uint ecid, string name, int format,
            string ecmin, string ecmax, string ecdef, string units)
        {
            // A null default gives a zero pointer and asize 0; ecmin and ecmax may differ in
            // length from the default.
            TEC_NAME n = new TEC_NAME
            {
                ecid = ecid, name = DshCopyStr(name), format = format, asize = DshStrLen(ecdef),
                ecmin = DshCopyStr(ecmin), ecmax = DshCopyStr(ecmax), ecdef = DshCopyStr(ecdef), units = DshCopyStr(units)
            };
            DshAddListItem(ref list.count, ref list.name_list, n);
        }

        /// one value each of format
        public static void DshPutTEC_NAME_LIST(ref TEC_NAME_LIST list, uint ecid, string name, int format,
            IntPtr ecmin, IntPtr ecmax, IntPtr ecdef, string units)
        {
            // asize is fixed at 1, so each of the three bounds copies one element of format. A
            // zero source gives a zeroed element.
            TEC_NAME n = new TEC_NAME
            {
                ecid = ecid, name = DshCopyStr(name), format = format, asize = 1,
                ecmin = DshCopyValue(format, 1, ecmin), ecmax = DshCopyValue(format, 1, ecmax),
                ecdef = DshCopyValue(format, 1, ecdef), units = DshCopyStr(units)
            };
            DshAddListItem(ref list.count, ref list.name_list, n);
        }

        private static void DshFreeTEC_NAME(ref TEC_NAME n)
        {
            DshFreePtr(ref n.name);
            DshFreePtr(ref n.ecmin);
            DshFreePtr(ref n.ecmax);
            DshFreePtr(ref n.ecdef);
            DshFreePtr(ref n.units);
        }

        public static void DshFreeTEC_NAME_LIST(ref TEC_NAME_LIST list)
        {
            DshFreeList<TEC_NAME>(ref list.count, ref list.name_list, DshFreeTEC_NAME);
        }

        // TRP_LIST / TRP_LINK (S2F33): Init allocates count reports, each set by index

        public static void DshInitTRP_LIST(ref TRP_LIST list, int count)
        {
            // count is stored now and the slots are pre-allocated. Slots never set by
            // DshInitTRP_LINK stay zero and are skipped when the list is freed.
            list = new TRP_LIST();
            list.count = count;
            list.rp_list = DshNewList(count);
        }

        public static void DshInitTRP_LINK(ref TRP_LIST list, int index, uint rpid, int count)
        {
            // The link starts with no vids and the count argument is not used; vids are added
            // later by DshPutTRP_LINK.
            DshSetListItem(list.rp_list, index, new TRP_LINK { rpid = rpid });
        }

        public static void DshPutTRP_LINK(ref TRP_LIST list, int index, uint vid)
        {
            // This is a read-modify-write, so the slot must have been set by DshInitTRP_LINK
            // first. The link is copied out, its vid array grown and its count raised, and the
            // copy is written back into the same block.
            IntPtr p = Marshal.ReadIntPtr(list.rp_list, index * IntPtr.Size);
            TRP_LINK link = (TRP_LINK)Marshal.PtrToStructure(p, typeof(TRP_LINK));
            // vid is stored as its 32-bit pattern, so values above int.MaxValue keep their bits.
            DshAddInt(ref link.vid_list, link.count, (int)vid);
            link.count++;
            DshSetListItem(list.rp_list, index, link);
        }

        private static void DshFreeTRP_LINK(ref TRP_LINK link)
        {
            DshFreePtr(ref link.vid_list);
            link.count = 0;
        }

        public static void DshFreeTRP_LIST(ref TRP_LIST list)
        {
            DshFreeList<TRP_LINK>(ref list.count, ref list.rp_list, DshFreeTRP_LINK);
        }

        // TCE_LIST / TCE_LINK (S2F35): as TRP_LIST

        public static void DshInitTCE_LIST(ref TCE_LIST list, int count)
        {
            list = new TCE_LIST();
            list.count = count;
            // Same shape as TRP_LIST: the slots are pre-allocated and each link is set by index.
            list.ce_list = DshNewList(count);
        }

        public static void DshInitTCE_LINK(ref TCE_LIST list, int index, uint ceid, int count)
        {
            DshSetListItem(list.ce_list, index, new TCE_LINK { ceid = ceid });
        }

        public static void DshPutTCE_LINK(ref TCE_LIST list, int index, uint rpid)
        {
            // The slot must have been set by DshInitTCE_LINK first. The copy of the link gets the
            // rpid appended, and then it replaces the old contents of the same block.
            IntPtr p = Marshal.ReadIntPtr(list.ce_list, index * IntPtr.Size);
            TCE_LINK link = (TCE_LINK)Marshal.PtrToStructure(p, typeof(TCE_LINK));
            DshAddInt(ref link.rpid_list, link.count, (int)rpid);
            link.count++;
            DshSetListItem(list.ce_list, index, link);
        }

        private static void DshFreeTCE_LINK(ref TCE_LINK link)
        {
            DshFreePtr(ref link.rpid_list);
            link.count = 0;
        }

        public static void DshFreeTCE_LIST(ref TCE_LIST list)
        {
            DshFreeList<TCE_LINK>(ref list.count, ref list.ce_list, DshFreeTCE_LINK);
        }

        // TRCMD_INFO (S2F41), TRCMD_HERR_INFO (S2F42)

        public static void DshInitTRCMD_INFO(ref TRCMD_INFO info, string rcmd, int count)
        {
            info = new TRCMD_INFO();
            // The count argument is not used; parameters are appended by DshPutTRCMD_INFO.
            info.rcmd = DshCopyStr(rcmd);
        }

        public static void DshPutTRCMD_INFO(ref TRCMD_INFO info, string cpname, int format, int size, string value)
        {
            // value is always stored as an ANSI string block whatever format is, and size is kept
            // as given.
            TRCMD_PARA para = new TRCMD_PARA
            {
                cpname = DshCopyStr(cpname), cpval_fmt = format, cpval_size = size, cpval = DshCopyStr(value)
            };
            DshAddListItem(ref info.cp_count, ref info.cp_list, para);
        }

        private static void DshFreeTRCMD_PARA(ref TRCMD_PARA para)
        {
            DshFreePtr(ref para.cpname);
            DshFreePtr(ref para.cpval);
        }

        public static void DshFreeTRCMD_INFO(ref TRCMD_INFO info)
        {
            // rcmd is freed separately from the parameter list, and the list callback frees each
            // parameter's name and value.
            DshFreePtr(ref info.rcmd);
            DshFreeList<TRCMD_PARA>(ref info.cp_count, ref info.cp_list, DshFreeTRCMD_PARA);
        }

        public static void DshInitTRCMD_HERR_INFO(ref TRCMD_HERR_INFO erinfo, int hcack, int count)
        {
            erinfo = new TRCMD_HERR_INFO();
            erinfo.hcack = hcack;
            erinfo.err_count = count;
            // Both parallel lists are sized now: cpname_list gets count string slots, and
            // cpack_list gets count zeroed 4-byte ints.
            erinfo.cpname_list = DshNewList(count);
            erinfo.cpack_list = DshCopyValue(HSMS.ICODE_I4, count, IntPtr.Zero);
        }

        public static void DshPutTRCMD_HERR_PARA(ref TRCMD_HERR_INFO erinfo, int index, string cpname, int cpack)
        {
            // index must be below the count given to Init. The name replaces any string already in
            // that slot, and the ack is written at byte offset index * 4.
            DshSetListStr(erinfo.cpname_list, index, cpname);
            Marshal.WriteInt32(erinfo.cpack_list, index * 4, cpack);
        }

        public static void DshFreeTRCMD_HERR_INFO(ref TRCMD_HERR_INFO erinfo)
        {
            DshFreePtr(ref erinfo.cpack_list);
            // The name slots hold plain string blocks, so DshFreeList gets no callback and only
            // frees each slot; the byte type argument is never read.
            DshFreeList<byte>(ref erinfo.err_count, ref erinfo.cpname_list, null);
        }

        // TSPOOL_INFO / TSTRE_INFO (S2F43), TSPOOL_ERR_INFO / TSTRE_ERR_INFO (S2F44)

        public static void DshInitTSPOOL_INFO(ref TSPOOL_INFO info, int count)
        {
            info = new TSPOOL_INFO();
        }

        public static void DshPutTSPOOL_INFO(ref TSPOOL_INFO info, ref TSTRE_INFO stre)
        {
            DshAddListItem(ref info.s_count, ref info.stre_list, stre);
            // The whole structure is reset, its stream included, so each further stream starts
            // with DshInitTSTRE_INFO.
            stre = new TSTRE_INFO();
        }

        public static void DshFreeTSPOOL_INFO(ref TSPOOL_INFO info)
        {
            // Each stream's func_list is released by DshFreeTSTRE_INFO, which runs as the
            // callback.
            DshFreeList<TSTRE_INFO>(ref info.s_count, ref info.stre_list, DshFreeTSTRE_INFO);
        }

        public static void DshInitTSTRE_INFO(ref TSTRE_INFO stre, int stream, int count)
        {
            stre = new TSTRE_INFO();
            stre.stream = stream;
        }

        public static void DshPutTSTRE_INFO(ref TSTRE_INFO stre, int function)
        {
            // Functions are kept as a flat int array whose length is f_count.
            DshAddInt(ref stre.func_list, stre.f_count, function);
            stre.f_count++;
        }

        public static void DshFreeTSTRE_INFO(ref TSTRE_INFO stre)
        {
            DshFreePtr(ref stre.func_list);
            stre.f_count = 0;
        }

        public static void DshInitTSPOOL_ERR_INFO(ref TSPOOL_ERR_INFO erinfo, int rsack, int count)
        {
            erinfo = new TSPOOL_ERR_INFO();
            erinfo.rsack = rsack;
        }

        public static void DshPutTSPOOL_ERR_INFO(ref TSPOOL_ERR_INFO erinfo, ref TSTRE_ERR_INFO stre)
        {
            DshAddListItem(ref erinfo.err_count, ref erinfo.stre_list, stre);
            // The reset clears strack and stream too, so the next entry starts with
            // DshInitTSTRE_ERR_INFO.
            stre = new TSTRE_ERR_INFO();
        }

        public static void DshFreeTSPOOL_ERR_INFO(ref TSPOOL_ERR_INFO erinfo)
        {
            DshFreeList<TSTRE_ERR_INFO>(ref erinfo.err_count, ref erinfo.stre_list, DshFreeTSTRE_ERR_INFO);
        }

        public static void DshInitTSTRE_ERR_INFO(ref TSTRE_ERR_INFO stre, int strack, int stream, int count)
        {
            stre = new TSTRE_ERR_INFO();
            stre.strack = strack;
            stre.stream = stream;
        }

        public static void DshPutTSTRE_ERR_INFO(ref TSTRE_ERR_INFO stre, int function, int err)
        {
            DshAddInt(ref stre.func_list, stre.f_count, function);
            // func_list and func_err are parallel arrays grown together, so entry i of each
            // belongs to the same function. Both are appended before f_count rises.
            DshAddInt(ref stre.func_err, stre.f_count, err);
            stre.f_count++;
        }

        public static void DshFreeTSTRE_ERR_INFO(ref TSTRE_ERR_INFO stre)
        {
            DshFreePtr(ref stre.func_list);
            DshFreePtr(ref stre.func_err);
            stre.f_count = 0;
        }

        // TLIMIT_LIST / TLIMIT_INFO (S2F45), TLIMIT_ERR_LIST / TLIMIT_ERR_INFO (S2F46)

        public static void DshInitTLIMIT_LIST(ref TLIMIT_LIST list, int count)
        {
            list = new TLIMIT_LIST();
        }

        public static void DshPutTLIMIT_LIST(ref TLIMIT_LIST list, ref TLIMIT_INFO info)
        {
            DshAddListItem(ref list.vid_count, ref list.limit_list, info);
            // The list now owns the limit_id entries of info, so only the element in the list
            // frees them.
            info = new TLIMIT_INFO();
        }

        public static void DshFreeTLIMIT_LIST(ref TLIMIT_LIST list)
        {
            DshFreeList<TLIMIT_INFO>(ref list.vid_count, ref list.limit_list, DshFreeTLIMIT_INFO);
        }

        public static void DshInitTLIMIT_INFO(ref TLIMIT_INFO info, uint vid, int format, int asize, int count)
        {
            info = new TLIMIT_INFO();
            info.vid = vid;
            info.format = format;
            info.asize = asize;
        }

        /// upper and lower hold asize values of the format given to Init
        public static void DshPutTLIMIT_INFO(ref TLIMIT_INFO info, int limit_id, IntPtr upper, IntPtr lower)
        {
            // Both bounds use the format and asize set by DshInitTLIMIT_INFO, so Init must run
            // first. With asize 0 each bound is a single NUL byte.
            TLIMIT_ID_INFO id = new TLIMIT_ID_INFO
            {
                limit_id = limit_id,
                upperdb = DshCopyValue(info.format, info.asize, upper),
                lowerdb = DshCopyValue(info.format, info.asize, lower)
            };
            DshAddListItem(ref info.limit_count, ref info.limitid_list, id);
        }

        private static void DshFreeTLIMIT_ID_INFO(ref TLIMIT_ID_INFO id)
        {
            DshFreePtr(ref id.upperdb);
            DshFreePtr(ref id.lowerdb);
        }

        public static void DshFreeTLIMIT_INFO(ref TLIMIT_INFO info)
        {
            // Releases each limit's upper and lower blocks and then the list itself.
            DshFreeList<TLIMIT_ID_INFO>(ref info.limit_count, ref info.limitid_list, DshFreeTLIMIT_ID_INFO);
        }

        public static void DshInitTLIMIT_ERR_LIST(ref TLIMIT_ERR_LIST list, int vlaack, int count)
        {
            list = new TLIMIT_ERR_LIST();
            list.vlaack = vlaack;
        }

        public static void DshPutTLIMIT_ERR_LIST(ref TLIMIT_ERR_LIST list, ref TLIMIT_ERR_INFO erinfo)
        {
            DshAddListItem(ref list.err_count, ref list.limit_list, erinfo);
            erinfo = new TLIMIT_ERR_INFO();
        }

        public static void DshFreeTLIMIT_ERR_LIST(ref TLIMIT_ERR_LIST list)
        {
            DshFreeList<TLIMIT_ERR_INFO>(ref list.err_count, ref list.limit_list, DshFreeTLIMIT_ERR_INFO);
        }

        public static void DshInitTLIMIT_ERR_INFO(ref TLIMIT_ERR_INFO erinfo, uint vid, int lvack, int count)
        {
            erinfo = new TLIMIT_ERR_INFO();
            erinfo.vid = vid;
            erinfo.lvack = lvack;
        }

        public static void DshPutTLIMIT_ERR_ID(ref TLIMIT_ERR_INFO erinfo, int limit_id, int limitack)
        {
            DshAddInt(ref erinfo.limit_id, erinfo.lmt_count, limit_id);
            // limit_id and limitack are parallel arrays kept at lmt_count entries.
            DshAddInt(ref erinfo.limitack, erinfo.lmt_count, limitack);
            erinfo.lmt_count++;
        }

        public static void DshFreeTLIMIT_ERR_INFO(ref TLIMIT_ERR_INFO erinfo)
        {
            DshFreePtr(ref erinfo.limit_id);
            DshFreePtr(ref erinfo.limitack);
            erinfo.lmt_count = 0;
        }

        // TLIMIT_RSP_LIST / TLIMIT_RSP_INFO (S2F48)

        public static void DshInitTLIMIT_RSP_LIST(ref TLIMIT_RSP_LIST list, int count)
        {
            list = new TLIMIT_RSP_LIST();
        }

        public static void DshPutTLIMIT_RSP_LIST(ref TLIMIT_RSP_LIST list, ref TLIMIT_RSP_INFO rinfo)
        {
            DshAddListItem(ref list.vid_count, ref list.limit_list, rinfo);
            rinfo = new TLIMIT_RSP_INFO();
        }

        public static void DshFreeTLIMIT_RSP_LIST(ref TLIMIT_RSP_LIST list)
        {
            DshFreeList<TLIMIT_RSP_INFO>(ref list.vid_count, ref list.limit_list, DshFreeTLIMIT_RSP_INFO);
        }

        /// limit_min and limit_max hold one value of format
        public static void DshInitTLIMIT_RSP_INFO(ref TLIMIT_RSP_INFO rinfo, uint vid, string units, int format,
            IntPtr limit_min, IntPtr limit_max, int count)
        {
            rinfo = new TLIMIT_RSP_INFO();
            rinfo.vid = vid;
            rinfo.units = DshCopyStr(units);
            rinfo.format = format;
            // asize is fixed at 1, so the bounds added later by DshPutTLIMIT_RSP_INFO copy one
            // element each.
            rinfo.asize = 1;
            rinfo.limit_min = DshCopyValue(format, 1, limit_min);
            rinfo.limit_max = DshCopyValue(format, 1, limit_max);
        }

        public static void DshPutTLIMIT_RSP_INFO(ref TLIMIT_RSP_INFO rinfo, int limit_id, IntPtr upper, IntPtr lower)
        {
            // Same copying as DshPutTLIMIT_INFO, using the format set by DshInitTLIMIT_RSP_INFO.
            TLIMIT_ID_INFO id = new TLIMIT_ID_INFO
            {
                limit_id = limit_id,
                upperdb = DshCopyValue(rinfo.format, rinfo.asize, upper),
                lowerdb = DshCopyValue(rinfo.format, rinfo.asize, lower)
            };
            DshAddListItem(ref rinfo.limit_count, ref rinfo.limitid_list, id);
        }

        public static void DshFreeTLIMIT_RSP_INFO(ref TLIMIT_RSP_INFO rinfo)
        {
            // units and the min and max blocks belong to the entry itself, apart from the
            // per-limit list freed last.
            DshFreePtr(ref rinfo.units);
            DshFreePtr(ref rinfo.limit_min);
            DshFreePtr(ref rinfo.limit_max);
            DshFreeList<TLIMIT_ID_INFO>(ref rinfo.limit_count, ref rinfo.limitid_list, DshFreeTLIMIT_ID_INFO);
        }

        // TERCMD_INFO (S2F49), TERCMD_ERR_INFO (S2F50)

        public static void DshInitTERCMD_INFO(ref TERCMD_INFO info, string objspec, string rcmd, int count)
        {
            info = new TERCMD_INFO();
            info.objspec = DshCopyStr(objspec);
            info.rcmd = DshCopyStr(rcmd);
        }

        /// one value: cpx_list zero, cpval_fmt/cpval_size/cpval arrays of cpx_count = 1
        public static void DshPutTERCMD_INFO_PARA(ref TERCMD_INFO info, string cpname, int format, int size, string value)
        {
            TERCMD_PARA para = new TERCMD_PARA { cpname = DshCopyStr(cpname), cpx_count = 1 };
            // DshCopyValue with a zero source only allocates a zeroed block large enough for one
            // int, which WriteInt32 then fills.
            para.cpval_fmt = DshCopyValue(HSMS.ICODE_I4, 1, IntPtr.Zero);
            Marshal.WriteInt32(para.cpval_fmt, format);
            para.cpval_size = DshCopyValue(HSMS.ICODE_I4, 1, IntPtr.Zero);
            Marshal.WriteInt32(para.cpval_size, size);
            para.cpval = DshNewList(1);
            // Writing at offset 0 fills slot 0 of the one-slot list with the string block.
            Marshal.WriteIntPtr(para.cpval, DshCopyStr(value));
            DshAddListItem(ref info.cp_count, ref info.cp_list, para);
        }

        /// cpval holds cpx_count value blocks; a non-zero cpx_list holds cpx_count nested TERCMD_PARA
        private static void DshFreeTERCMD_PARA(ref TERCMD_PARA para)
        {
            // cpx_count sizes both the cpval slot list and the nested cpx_list. Freeing cpx_list
            // through DshFreeList sets it to 0.
            int count = para.cpx_count;
            DshFreePtr(ref para.cpname);
            for (int i = 0; para.cpval != IntPtr.Zero && i < count; i++)
            {
                IntPtr p = Marshal.ReadIntPtr(para.cpval, i * IntPtr.Size);
                // Freeing the local copy releases the value block; the slot itself goes with the
                // whole cpval list next.
                DshFreePtr(ref p);
            }
            DshFreePtr(ref para.cpval);
            DshFreePtr(ref para.cpval_fmt);
            DshFreePtr(ref para.cpval_size);
            // Nested parameters are freed by recursion through this same callback, and a zero
            // cpx_list ends the recursion at once.
            DshFreeList<TERCMD_PARA>(ref para.cpx_count, ref para.cpx_list, DshFreeTERCMD_PARA);
            para.cpx_count = 0;
        }

        public static void DshFreeTERCMD_INFO(ref TERCMD_INFO info)
        {
            DshFreePtr(ref info.objspec);
            DshFreePtr(ref info.rcmd);
            DshFreeList<TERCMD_PARA>(ref info.cp_count, ref info.cp_list, DshFreeTERCMD_PARA);
        }

        public static void DshInitTERCMD_ERR_INFO(ref TERCMD_ERR_INFO erinfo, int hcack, int count)
        {
            erinfo = new TERCMD_ERR_INFO();
            erinfo.hcack = hcack;
            erinfo.err_count = count;
            erinfo.cpname_list = DshNewList(count);
            // As in TRCMD_HERR_INFO, names and acks are two parallel lists sized now and filled by
            // index.
            erinfo.cepack_list = DshCopyValue(HSMS.ICODE_I4, count, IntPtr.Zero);
        }

        public static void DshPutTERCMD_ERR_PARA(ref TERCMD_ERR_INFO erinfo, int index, string cpname, int cepack)
        {
            DshSetListStr(erinfo.cpname_list, index, cpname);
            Marshal.WriteInt32(erinfo.cepack_list, index * 4, cepack);
        }

        public static void DshFreeTERCMD_ERR_INFO(ref TERCMD_ERR_INFO erinfo)
        {
            DshFreePtr(ref erinfo.cepack_list);
            // Name slots hold only string blocks, so no callback is needed.
            DshFreeList<byte>(ref erinfo.err_count, ref erinfo.cpname_list, null);
        }

        // TTRACE_INFO (S2F23): TRID as A, TOTSMP and REPGSZ as U4; svid_list of count, set by index

        public static void DshInitTTRACE_INFO(ref TTRACE_INFO info, string trid, string dsper, int totsmp, int repgsz, int count)
        {
            info = new TTRACE_INFO();
            info.trid = DshCopyStr(trid);
            info.format = HSMS.ICODE_A;
            // asize is the ANSI byte length of trid, matching the A format of its block.
            info.asize = DshStrLen(trid);
            info.dsper = DshCopyStr(dsper);
            info.totsmp = totsmp;
            // TOTSMP and REPGSZ are kept as plain ints with a format and a count of 1. Only the
            // svid list is a separate block.
            info.tot_fmt = HSMS.ICODE_U4;
            info.tot_asize = 1;
            info.repgsz = repgsz;
            info.gsz_fmt = HSMS.ICODE_U4;
            info.gsz_asize = 1;
            info.svid_count = count;
            // The svid list is pre-sized to count zeroed U4 slots of 4 bytes each, for
            // DshPutTTRACE_INFO to fill by index.
            info.svid_list = DshCopyValue(HSMS.ICODE_U4, count, IntPtr.Zero);
        }

        public static void DshPutTTRACE_INFO(ref TTRACE_INFO info, int index, uint svid)
        {
            // index must be below the count from Init, and svid is written as its 32-bit pattern.
            Marshal.WriteInt32(info.svid_list, index * 4, (int)svid);
        }

        public static void DshFreeTTRACE_INFO(ref TTRACE_INFO info)
        {
            // name is freed as well; a zero field is skipped.
            DshFreePtr(ref info.name);
            DshFreePtr(ref info.trid);
            DshFreePtr(ref info.dsper);
            DshFreePtr(ref info.svid_list);
            info.svid_count = 0;
        }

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
