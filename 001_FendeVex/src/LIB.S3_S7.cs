/*
 * Builds and releases the unmanaged structures that the S3, S5, S6 and S7 messages carry. Each
 * Init allocates a structure's strings and a list block, and each Put copies caller data into new
 * unmanaged blocks and adds it to a list, either at the end or at a given slot. Each Free walks
 * the same structure and releases what Init and Put allocated, calling the element type's own Free
 * for nested lists (for example S6F11 event, then report, then value). Calls on one structure go
 * Init, then Puts, then one Free, and a child structure is built fully before it is put into its
 * parent.
 */
using System;
using System.Runtime.InteropServices;

namespace FendeVex
{
    // DshInit/DshPut/DshFree members for the S3, S5, S6 and S7 structures.
    // Where Put takes no index, Init's count only sizes the first list block and Put appends.
    // Where Put takes a whole structure (ref), the list takes over that structure's blocks
    // and the structure is cleared, so freeing it afterwards is harmless.
    public partial class LIB
    {
        // SEMI E87 carrier action names, indexed as INFO.CA_Bind .. CA_ProceedWithCarrier
        private static readonly string[] cact_action_names =
        {
            "Bind", "CancelBind", "CancelCarrier", "CancelCarrierAtPort", "CancelCarrierNotification",
            "CancelCarrierOut", "CarrierIn", "CarrierNotification", "CarrierOut", "CarrierReCreate",
            "CarrierRelease", "ProceedWithCarrier"
        };

        // SEMI E87 carrier attribute names, indexed as INFO.CA_ObjType .. CA_Usage
        private static readonly string[] cact_attr_names =
        {
            "ObjType", "ObjID", "Capacity", "CarrierAccessingStatus", "CarrierIDStatus", "ContentMap",
            "LocationID", "SlotMap", "SlotMapStatus", "SubstrateCount", "Usage"
        };

        /// <summary>
        /// Out-of-range indexes give "" rather than throwing, so the name field is then a copy of
        /// an empty string: for actions, -1 or 12 both give "".
        /// </summary>
        private static string DshTabName(string[] tab, int index)
        {
            return index >= 0 && index < tab.Length ? tab[index] : "";
        }

        /// appends one pointer p to a list of count pointers, growing the block by one slot
        private static void DshAddListPtr(ref int count, ref IntPtr list, IntPtr p)
        {
            // Each append copies every existing slot into a block one slot larger. For example,
            // with count 2 the new block has 3 slots, the two old pointers are copied, and p goes
            // into slot 2 at offset 2 * IntPtr.Size.
            IntPtr grown = DshNewList(count + 1);
            for (int i = 0; i < count; i++)
                Marshal.WriteIntPtr(grown, i * IntPtr.Size, Marshal.ReadIntPtr(list, i * IntPtr.Size));
            // Only the old pointer block is released; the strings its slots point at now belong to
            // the grown block. The copy has to run before this free because it reads from the old
            // block.
            DshFreePtr(ref list);
            list = grown;
            Marshal.WriteIntPtr(list, count * IntPtr.Size, p);
            count++;
        }

        /// frees a list of string blocks (no element structure, so no free_item)
        private static void DshFreeStrList(ref int count, ref IntPtr list)
        {
            // No per-element free routine is passed, because each slot points at a plain string
            // block with no inner pointers of its own.
            DshFreeList<byte>(ref count, ref list, null);
        }

        /// <summary>
        /// Serves as the element free routine for TCACT_ERR_INFO error lists, which hold TERR_INFO
        /// items whose only owned block is errtext.
        /// </summary>
        private static void DshFreeTERR_INFO(ref TERR_INFO e)
        {
            DshFreePtr(ref e.errtext);
        }

        // ---- S3F17/S3F18: TCACT_INFO, TCACT_PARA, TCACT_ERR_INFO

        public static void DshInitTCACT_INFO(ref TCACT_INFO info, int action_index, string carid, int ptn, int count)
        {
            // The structure starts out zeroed, so cp_count is 0 and count only sizes cp_list;
            // DshPutTCACT_INFO appends from slot 0.
            info = new TCACT_INFO();
            info.action_index = action_index;
            // The action name comes from the table by index, so caction and action_index always
            // agree; an unknown index stores an empty name.
            info.caction = DshCopyStr(DshTabName(cact_action_names, action_index));
            info.carspec = DshCopyStr(carid);
            info.ptn = ptn;
            info.cp_list = DshNewList(count);
        }

        public static void DshPutTCACT_INFO(ref TCACT_INFO info, ref TCACT_PARA para)
        {
            DshAddListItem(ref info.cp_count, ref info.cp_list, para);
            para = new TCACT_PARA();
        }

        public static void DshFreeTCACT_INFO(ref TCACT_INFO info)
        {
            DshFreePtr(ref info.caction);
            DshFreePtr(ref info.carspec);
            // Each parameter goes through DshFreeTCACT_PARA, which also releases the Content
            // attribute's lot and substrate lists.
            DshFreeList<TCACT_PARA>(ref info.cp_count, ref info.cp_list, DshFreeTCACT_PARA);
        }

        /// data: for Content, the slot count (as the callers pass it); other attributes carry no data here
        public static void DshInitTCACT_PARA(ref TCACT_PARA para, int attr_index, IntPtr data)
        {
            para = new TCACT_PARA();
            para.attr_index = attr_index;
            para.cattrid = DshCopyStr(DshTabName(cact_attr_names, attr_index));
            // Only the Content attribute gets an attached data block; every other attribute leaves
            // cattrdata zero, and DshFreeTCACT_PARA relies on that.
            if (attr_index == CA_ContentMap)
            {
                TCACT_CONTENT content = new TCACT_CONTENT();
                // data is read as a number rather than followed as a pointer: a caller passing new
                // IntPtr(25) gets 25 slots in each of the two ID lists.
                content.count = data.ToInt32();
                content.lotid = DshNewList(content.count);
                content.substid = DshNewList(content.count);
                // The TCACT_CONTENT is marshaled into its own unmanaged block. false is passed
                // because the fresh block holds no earlier structure whose fields would need
                // freeing.
                para.cattrdata = Marshal.AllocCoTaskMem(Marshal.SizeOf(typeof(TCACT_CONTENT)));
                Marshal.StructureToPtr(content, para.cattrdata, false);
            }
        }

        /// sets slot index of the Content attribute's lot and substrate ID lists
        public static void DshPutTCACT_CONTENT(ref TCACT_PARA para, int index, string lotid, string substid)
        {
            // Works on a managed copy of TCACT_CONTENT. Nothing has to be written back, because
            // the writes below go straight into the lists' memory and the list pointers themselves
            // do not change. para must come from DshInitTCACT_PARA with the Content attribute, and
            // index must be below the slot count, since nothing here checks either.
            TCACT_CONTENT content = (TCACT_CONTENT)Marshal.PtrToStructure(para.cattrdata, typeof(TCACT_CONTENT));
            IntPtr old = Marshal.ReadIntPtr(content.lotid, index * IntPtr.Size);
            // Whatever string the slot already holds is released first, so putting the same slot
            // twice replaces its IDs instead of leaking them.
            DshFreePtr(ref old);
            old = Marshal.ReadIntPtr(content.substid, index * IntPtr.Size);
            DshFreePtr(ref old);
            Marshal.WriteIntPtr(content.lotid, index * IntPtr.Size, DshCopyStr(lotid));
            Marshal.WriteIntPtr(content.substid, index * IntPtr.Size, DshCopyStr(substid));
        }

        public static void DshFreeTCACT_PARA(ref TCACT_PARA para)
        {
            DshFreePtr(ref para.cattrid);
            // The attribute index is checked as well as the pointer, so a data block is decoded as
            // TCACT_CONTENT only when Init created one for Content.
            if (para.cattrdata != IntPtr.Zero && para.attr_index == CA_ContentMap)
            {
                TCACT_CONTENT content = (TCACT_CONTENT)Marshal.PtrToStructure(para.cattrdata, typeof(TCACT_CONTENT));
                // The free takes the count by reference. Passing content.count to both calls would
                // let the first call alter the count the second call needs for substid, so lotid
                // gets this copy instead.
                int n = content.count;
                DshFreeStrList(ref n, ref content.lotid);
                DshFreeStrList(ref content.count, ref content.substid);
            }
            // The TCACT_CONTENT block itself is released last, after both ID lists it points to.
            DshFreePtr(ref para.cattrdata);
        }

        public static void DshInitTCACT_ERR_INFO(ref TCACT_ERR_INFO erinfo, int caack, int count)
        {
            erinfo = new TCACT_ERR_INFO();
            erinfo.caack = caack;
            // Unlike the appending lists, err_count is set to the full count at Init.
            // DshPutTCACT_ERR_INFO fills slots by index and does not change the count, and the
            // free walks all err_count entries.
            erinfo.err_count = count;
            erinfo.err_list = DshNewList(count);
        }

        public static void DshPutTCACT_ERR_INFO(ref TCACT_ERR_INFO erinfo, int index, int errcode, string errtext)
        {
            TERR_INFO e = new TERR_INFO();
            e.errcode = errcode;
            e.errtext = DshCopyStr(errtext);
            // The index must be below the count given to Init; the item is stored at that slot
            // instead of being appended.
            DshSetListItem(erinfo.err_list, index, e);
        }

        public static void DshFreeTCACT_ERR_INFO(ref TCACT_ERR_INFO erinfo)
        {
            DshFreeList<TERR_INFO>(ref erinfo.err_count, ref erinfo.err_list, DshFreeTERR_INFO);
        }

        // ---- S3F23: TPORTG_INFO

        public static void DshInitTPORTG_INFO(ref TPORTG_INFO info, string action, string group, int count)
        {
            info = new TPORTG_INFO();
            info.portgrpaction = DshCopyStr(action);
            info.portgrpname = DshCopyStr(group);
            info.pn_list = DshNewList(count);
        }

        /// appends a parameter; value is the string of size bytes (format A)
        public static void DshPutTPORTG_INFO(ref TPORTG_INFO info, string name, int format, int size, string value)
        {
            TPORTG_PARA para = new TPORTG_PARA();
            para.paramname = DshCopyStr(name);
            para.pval_fmt = format;
            // The size is stored as the caller gives it and is not worked out from value, so the
            // caller keeps pval_size consistent with the string.
            para.pval_size = size;
            para.paramval = DshCopyStr(value);
            DshAddListItem(ref info.pn_count, ref info.pn_list, para);
        }

        public static void DshFreeTPORTG_INFO(ref TPORTG_INFO info)
        {
            DshFreePtr(ref info.portgrpaction);
            DshFreePtr(ref info.portgrpname);
            // Each parameter owns two string blocks, paramname and paramval, and the inline free
            // routine releases both.
            DshFreeList(ref info.pn_count, ref info.pn_list,
                (ref TPORTG_PARA p) => { DshFreePtr(ref p.paramname); DshFreePtr(ref p.paramval); });
        }

        // ---- S3F25: TPORT_INFO

        public static void DshInitTPORT_INFO(ref TPORT_INFO info, string action, int ptn, int count)
        {
            info = new TPORT_INFO();
            info.portaction = DshCopyStr(action);
            info.ptn = ptn;
            info.pn_list = DshNewList(count);
        }

        /// appends a parameter; value is the string of size bytes (format A)
        public static void DshPutTPORT_INFO(ref TPORT_INFO info, string name, int format, int size, string value)
        {
            TPORT_PARA para = new TPORT_PARA();
            para.paramname = DshCopyStr(name);
            para.pval_fmt = format;
            para.pval_size = size;
            para.paramval = DshCopyStr(value);
            DshAddListItem(ref info.pn_count, ref info.pn_list, para);
        }

        public static void DshFreeTPORT_INFO(ref TPORT_INFO info)
        {
            DshFreePtr(ref info.portaction);
            DshFreeList(ref info.pn_count, ref info.pn_list,
                (ref TPORT_PARA p) => { DshFreePtr(ref p.paramname); DshFreePtr(ref p.paramval); });
        }

        // ---- S3F27/S3F28: TACCESS_INFO, TACCESS_ERR_INFO

        /// port_list is a block of port_count ints (the port numbers themselves)
        public static void DshInitTACCESS_INFO(ref TACCESS_INFO info, int accessmode, int count)
        {
            info = new TACCESS_INFO();
            info.accessmode = accessmode;
            // This block holds ints, not pointers, at 4 bytes each. Math.Max keeps the allocation
            // non-zero when count is 0. port_count stays 0 until a port is put.
            info.port_list = Marshal.AllocCoTaskMem(Math.Max(count, 1) * 4);
        }

        public static void DshPutTACCESS_INFO(ref TACCESS_INFO info, int port)
        {
            // Grows by one int per put: with port_count 2, a 12-byte block is allocated, bytes 0–7
            // are copied, and port is written at offset 8 before the count becomes 3.
            IntPtr grown = Marshal.AllocCoTaskMem((info.port_count + 1) * 4);
            for (int i = 0; i < info.port_count; i++)
                Marshal.WriteInt32(grown, i * 4, Marshal.ReadInt32(info.port_list, i * 4));
            Marshal.WriteInt32(grown, info.port_count * 4, port);
            // The old block is freed only after its ints have been copied out.
            DshFreePtr(ref info.port_list);
            info.port_list = grown;
            info.port_count++;
        }

        public static void DshFreeTACCESS_INFO(ref TACCESS_INFO info)
        {
            DshFreePtr(ref info.port_list);
            // DshFreePtr only clears the pointer, so the count is reset here so that a later Put
            // starts from an empty list.
            info.port_count = 0;
        }

        public static void DshInitTACCESS_ERR_INFO(ref TACCESS_ERR_INFO erinfo, int caack, int count)
        {
            erinfo = new TACCESS_ERR_INFO();
            erinfo.caack = caack;
            erinfo.err_list = DshNewList(count);
        }

        /// the reply to a decoded S3F27 request; the request adds nothing to the reply
        public static void DshInitTACCESS_ERR_INFO(ref TACCESS_ERR_INFO erinfo, ref TACCESS_INFO request, int caack, int count)
        {
            DshInitTACCESS_ERR_INFO(ref erinfo, caack, count);
        }

        /// appends the error of one port
        public static void DshPutTACCESS_ERR_INFO(ref TACCESS_ERR_INFO erinfo, int port, int errcode, string errtext)
        {
            TACCESS_ERR_PORT e = new TACCESS_ERR_PORT();
            e.port = port;
            e.errcode = errcode;
            e.errtext = DshCopyStr(errtext);
            // Unlike TCACT_ERR_INFO, this error list is appended to, so err_count grows with each
            // put port.
            DshAddListItem(ref erinfo.err_count, ref erinfo.err_list, e);
        }

        /// as DshPutTACCESS_ERR_INFO (the VB caller's name)
        public static void DshPutTACCESS_ERR_INFO_Ext(ref TACCESS_ERR_INFO erinfo, int port, int errcode, string errtext)
        {
            DshPutTACCESS_ERR_INFO(ref erinfo, port, errcode, errtext);
        }

        public static void DshFreeTACCESS_ERR_INFO(ref TACCESS_ERR_INFO erinfo)
        {
            DshFreeList(ref erinfo.err_count, ref erinfo.err_list,
                (ref TACCESS_ERR_PORT e) => DshFreePtr(ref e.errtext));
        }

        // ---- S5F1/S5F6: TAL_S5F1_INFO, TAL_S5F6_LIST

        public static void DshInitTAL_S5F1_INFO(ref TAL_S5F1_INFO info, uint alid, int alcd, string altx, int on_off)
        {
            info = new TAL_S5F1_INFO();
            info.alid = alid;
            // Only the low 8 bits survive the cast outside a checked context: 0x180 is stored as
            // 0x80.
            info.alcd = (byte)alcd;
            info.altx = DshCopyStr(altx);
            info.on_off = on_off;
        }

        public static void DshFreeTAL_S5F1_INFO(ref TAL_S5F1_INFO info)
        {
            DshFreePtr(ref info.altx);
        }

        public static void DshInitTAL_S5F6_LIST(ref TAL_S5F6_LIST list, int count)
        {
            list = new TAL_S5F6_LIST();
            list.al_list = DshNewList(count);
        }

        public static void DshPutTAL_S5F6_LIST(ref TAL_S5F6_LIST list, ref TAL_S5F1_INFO info)
        {
            DshAddListItem(ref list.count, ref list.al_list, info);
            info = new TAL_S5F1_INFO();
        }

        public static void DshFreeTAL_S5F6_LIST(ref TAL_S5F6_LIST list)
        {
            DshFreeList<TAL_S5F1_INFO>(ref list.count, ref list.al_list, DshFreeTAL_S5F1_INFO);
        }

        // ---- S6F1: TTRACE_DATA, TTRACE_SV

        /// trid is sent as format A
        public static void DshInitTTRACE_DATA(ref TTRACE_DATA info, string trid, int smpln, string stime, int count)
        {
            info = new TTRACE_DATA();
            info.trid = DshCopyStr(trid);
            // The trace ID is always sent as ASCII, so asize is the byte size of trid rather than
            // an element count.
            info.format = HSMS.ICODE_A;
            info.asize = DshGetStrByteSize(trid);
            info.smpln = smpln;
            info.stime = DshCopyStr(stime);
            info.sv_list = DshNewList(count);
        }

        public static void DshPutTTRACE_DATA(ref TTRACE_DATA info, ref TTRACE_SV sv)
        {
            DshAddListItem(ref info.count, ref info.sv_list, sv);
            sv = new TTRACE_SV();
        }

        public static void DshFreeTTRACE_DATA(ref TTRACE_DATA info)
        {
            DshFreePtr(ref info.trid);
            DshFreePtr(ref info.stime);
            DshFreeList<TTRACE_SV>(ref info.count, ref info.sv_list, DshFreeTTRACE_SV);
        }

        /// value holds asize elements of format
        public static void DshInitTTRACE_SV(ref TTRACE_SV sv, int format, int asize, IntPtr value)
        {
            sv = new TTRACE_SV();
            sv.format = format;
            sv.asize = asize;
            // The value is copied, so the caller's buffer can be reused or freed once this
            // returns.
            sv.sv = DshCopyValue(format, asize, value);
        }

        public static void DshFreeTTRACE_SV(ref TTRACE_SV sv)
        {
            DshFreePtr(ref sv.sv);
        }

        // ---- S6F11/S6F16/S6F20: TS6F11_CE_INFO, TS6F11_RP_INFO, TS6F11_V_INFO

        public static void DshInitTS6F11_CE_INFO(ref TS6F11_CE_INFO info, uint ceid, int count)
        {
            info = new TS6F11_CE_INFO();
            info.ceid = ceid;
            info.rp_list = DshNewList(count);
        }

        public static void DshPutTS6F11_CE_INFO(ref TS6F11_CE_INFO info, ref TS6F11_RP_INFO rp)
        {
            DshAddListItem(ref info.rp_count, ref info.rp_list, rp);
            rp = new TS6F11_RP_INFO();
        }

        public static void DshFreeTS6F11_CE_INFO(ref TS6F11_CE_INFO info)
        {
            DshFreeList<TS6F11_RP_INFO>(ref info.rp_count, ref info.rp_list, DshFreeTS6F11_RP_INFO);
        }

        public static void DshInitTS6F11_RP_INFO(ref TS6F11_RP_INFO info, uint rpid, int count)
        {
            info = new TS6F11_RP_INFO();
            info.rpid = rpid;
            info.v_list = DshNewList(count);
        }

        public static void DshPutTS6F11_RP_INFO(ref TS6F11_RP_INFO info, ref TS6F11_V_INFO v)
        {
            DshAddListItem(ref info.v_count, ref info.v_list, v);
            v = new TS6F11_V_INFO();
        }

        public static void DshFreeTS6F11_RP_INFO(ref TS6F11_RP_INFO info)
        {
            DshFreeList<TS6F11_V_INFO>(ref info.v_count, ref info.v_list, DshFreeTS6F11_V_INFO);
        }

        /// value: asize elements of format
        public static void DshInitTS6F11_V_INFO(ref TS6F11_V_INFO v, uint vid, int format, int asize, IntPtr value)
        {
            v = new TS6F11_V_INFO();
            v.vid = vid;
            v.format = format;
            v.asize = asize;
            v.value = DshCopyValue(format, asize, value);
        }

        /// value: a string of asize bytes (format A or J)
        public static void DshInitTS6F11_V_INFO(ref TS6F11_V_INFO v, uint vid, int format, int asize, string value)
        {
            v = new TS6F11_V_INFO();
            v.vid = vid;
            v.format = format;
            v.asize = asize;
            // The value is copied as a string block, and asize is stored as given, so the caller
            // supplies the byte size that matches value.
            v.value = DshCopyStr(value);
        }

        /// for format L, asize is the count of link
        public static void DshFreeTS6F11_V_INFO(ref TS6F11_V_INFO v)
        {
            // The value block is released for every format; for format L the elements sit in link
            // instead.
            DshFreePtr(ref v.value);
            if (v.format == HSMS.ICODE_L)
                DshFreeList<TS6F11_V_INFO>(ref v.asize, ref v.link, DshFreeTS6F11_V_INFO);
            // This release of link runs whatever the format.
            DshFreePtr(ref v.link);
        }

        // ---- S7F17/S7F20: TPPID_LIST

        public static void DshInitTPPID_LIST(ref TPPID_LIST list, int count)
        {
            list = new TPPID_LIST();
            list.ppid_list = DshNewList(count);
        }

        public static void DshPutTPPID_LIST(ref TPPID_LIST list, string ppid)
        {
            // Stores a pointer to a copied string rather than a structure, so the list is freed as
            // a plain string list.
            DshAddListPtr(ref list.count, ref list.ppid_list, DshCopyStr(ppid));
        }

        public static void DshFreeTPPID_LIST(ref TPPID_LIST list)
        {
            DshFreeStrList(ref list.count, ref list.ppid_list);
        }

        // ---- S7F23/S7F26: TS7F23_INFO, TFPP_CCODE

        public static void DshInitTS7F23_INFO(ref TS7F23_INFO info, string ppid, string mdln, string softrev, int count)
        {
            info = new TS7F23_INFO();
            info.ppid = DshCopyStr(ppid);
            info.mdln = DshCopyStr(mdln);
            info.softrev = DshCopyStr(softrev);
            info.ccode_list = DshNewList(count);
        }

        public static void DshPutTS7F23_INFO(ref TS7F23_INFO info, ref TFPP_CCODE ccode)
        {
            DshAddListItem(ref info.ccode_count, ref info.ccode_list, ccode);
            ccode = new TFPP_CCODE();
        }

        public static void DshFreeTS7F23_INFO(ref TS7F23_INFO info)
        {
            DshFreePtr(ref info.ppid);
            DshFreePtr(ref info.mdln);
            DshFreePtr(ref info.softrev);
            DshFreeList<TFPP_CCODE>(ref info.ccode_count, ref info.ccode_list, DshFreeTFPP_CCODE);
        }

        /// ccode is a string (format A)
        public static void DshInitTFPP_CCODE(ref TFPP_CCODE ccode, int format, string code, int count)
        {
            ccode = new TFPP_CCODE();
            ccode.ccode_fmt = format;
            // The current and maximum sizes both start at the code's byte size.
            ccode.ccode_size = DshGetStrByteSize(code);
            ccode.max_ccode_size = ccode.ccode_size;
            ccode.ccode = DshCopyStr(code);
            ccode.ppara_list = DshNewList(count);
        }

        /// appends a parameter given as a string (format A)
        public static void DshPutTFPP_CCODE(ref TFPP_CCODE ccode, int format, string value)
        {
            TFPP_PARA para = new TFPP_PARA();
            para.ppara_fmt = format;
            // A string parameter's size is its byte size, not a count of one.
            para.ppara_size = DshGetStrByteSize(value);
            para.max_ppara_size = para.ppara_size;
            para.ppara = DshCopyStr(value);
            DshAddListItem(ref ccode.ppara_count, ref ccode.ppara_list, para);
        }

        /// appends a parameter of one element of format read from value
        public static void DshPutTFPP_CCODE(ref TFPP_CCODE ccode, int format, IntPtr value)
        {
            TFPP_PARA para = new TFPP_PARA();
            para.ppara_fmt = format;
            // The numeric form always holds exactly one element read from value, whatever the
            // format.
            para.ppara_size = 1;
            para.max_ppara_size = 1;
            para.ppara = DshCopyValue(format, 1, value);
            DshAddListItem(ref ccode.ppara_count, ref ccode.ppara_list, para);
        }

        public static void DshFreeTFPP_CCODE(ref TFPP_CCODE ccode)
        {
            DshFreePtr(ref ccode.ccode);
            DshFreeList(ref ccode.ppara_count, ref ccode.ppara_list,
                (ref TFPP_PARA p) => DshFreePtr(ref p.ppara));
        }

        // ---- S7F27: TPP_PVS_LIST

        public static void DshInitTPP_PVS_LIST(ref TPP_PVS_LIST list, string ppid, int count)
        {
            list = new TPP_PVS_LIST();
            list.ppid = DshCopyStr(ppid);
            list.err_list = DshNewList(count);
        }

        public static void DshPutTPP_PVS_LIST(ref TPP_PVS_LIST list, int ackc7a, int seqnum, string errw7)
        {
            TPP_PVS_INFO e = new TPP_PVS_INFO();
            e.ackc7a = ackc7a;
            e.seqnum = seqnum;
            e.errw7 = DshCopyStr(errw7);
            DshAddListItem(ref list.err_count, ref list.err_list, e);
        }

        public static void DshFreeTPP_PVS_LIST(ref TPP_PVS_LIST list)
        {
            DshFreePtr(ref list.ppid);
            // Each error item owns only its errw7 text block.
            DshFreeList(ref list.err_count, ref list.err_list,
                (ref TPP_PVS_INFO e) => DshFreePtr(ref e.errw7));
        }
    }
}
