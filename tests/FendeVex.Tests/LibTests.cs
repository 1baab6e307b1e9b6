/*
 * Builds INFO lists through LIB the way the message classes do, reads them back with Marshal as
 * their display code does, and checks the values, the order, and that each Free resets the count
 * and list pointer to zero. A theory test feeds dsh_edit_vdval one raw value per format and
 * compares the text it writes.
 */
using System;
using System.Runtime.InteropServices;
using FendeVex;
using Xunit;

namespace FendeVex.Tests
{
    // LIB builds INFO structures that the message classes' display code reads back.
    public class LibTests
    {
        // As s1f3_class.recv_req builds S1F4 and disp_v_value_list reads it.
        [Fact]
        public void ValueListReadsBackAsDisplayed()
        {
            // tmp is a scratch value block reused for each numeric put. Reading back "5" after it
            // has been overwritten with 1 confirms that each put keeps its own copy.
            IntPtr tmp = Marshal.AllocCoTaskMem(256);
            IntPtr text = Marshal.AllocCoTaskMem(256);
            INFO.TV_VALUE_LIST list = new INFO.TV_VALUE_LIST();

            LIB.DshInitTV_VALUE_LIST(ref list, 3);
            // For an ASCII value, the size argument is the string's byte size.
            LIB.DshPutTV_VALUE_LIST(ref list, 8192, HSMS.ICODE_A, LIB.DshGetStrByteSize("2013070610000023"), "2013070610000023");
            LIB.DshPutTV_VALUE_LIST(ref list, 8194, HSMS.ICODE_U2, 1, comm_lib.copy_int_to_ptr(tmp, 5));
            LIB.DshPutTV_VALUE_LIST(ref list, 8193, HSMS.ICODE_U1, 1, comm_lib.copy_int_to_ptr(tmp, 1));

            Assert.Equal(3, list.count);
            IntPtr[] p = new IntPtr[list.count];
            // vv_list holds list.count pointers, each pointing to one TV_VALUE block.
            Marshal.Copy(list.vv_list, p, 0, list.count);
            string[] shown = new string[list.count];
            uint[] vids = new uint[list.count];
            for (int i = 0; i < list.count; i++)
            {
                INFO.TV_VALUE v = (INFO.TV_VALUE)Marshal.PtrToStructure(p[i], typeof(INFO.TV_VALUE));
                LIB.dsh_edit_vdval(text, v.format, v.value, 0);
                shown[i] = Marshal.PtrToStringAnsi(text);
                vids[i] = v.vid;
            }
            Assert.Equal(new[] { "2013070610000023", "5", "1" }, shown);
            // The order is the order of the puts, not sorted by ID: 8194 stays ahead of 8193.
            Assert.Equal(new uint[] { 8192, 8194, 8193 }, vids);

            LIB.DshFreeTV_VALUE_LIST(ref list);
            Assert.Equal(0, list.count);
            Assert.Equal(IntPtr.Zero, list.vv_list);
            Marshal.FreeCoTaskMem(tmp);
            Marshal.FreeCoTaskMem(text);
        }

        // As s2f33_class.send_req builds S2F33 and disp_TRP_LIST reads it.
        [Fact]
        public void ReportListReadsBackAsDisplayed()
        {
            INFO.TRP_LIST list = new INFO.TRP_LIST();
            LIB.DshInitTRP_LIST(ref list, 3);
            // The arguments are the slot index, the report ID and the number of variable IDs. The
            // rpid assertions below tie slot 0 to report 10.
            LIB.DshInitTRP_LINK(ref list, 0, 10, 1);
            LIB.DshPutTRP_LINK(ref list, 0, 8192);
            LIB.DshInitTRP_LINK(ref list, 1, 100, 2);
            LIB.DshPutTRP_LINK(ref list, 1, 8192);
            LIB.DshPutTRP_LINK(ref list, 1, 8194);
            LIB.DshInitTRP_LINK(ref list, 2, 15600, 2);
            LIB.DshPutTRP_LINK(ref list, 2, 8192);
            LIB.DshPutTRP_LINK(ref list, 2, 8198);

            uint[] rpids = { 10, 100, 15600 };
            int[][] vids = { new[] { 8192 }, new[] { 8192, 8194 }, new[] { 8192, 8198 } };
            Assert.Equal(3, list.count);
            IntPtr[] p = new IntPtr[list.count];
            Marshal.Copy(list.rp_list, p, 0, list.count);
            for (int i = 0; i < list.count; i++)
            {
                INFO.TRP_LINK link = (INFO.TRP_LINK)Marshal.PtrToStructure(p[i], typeof(INFO.TRP_LINK));
                Assert.Equal(rpids[i], link.rpid);
                int[] vid_list = new int[link.count];
                // vid_list holds plain ints, so it is copied straight into an int array.
                Marshal.Copy(link.vid_list, vid_list, 0, link.count);
                Assert.Equal(vids[i], vid_list);
            }

            LIB.DshFreeTRP_LIST(ref list);
            Assert.Equal(0, list.count);
            Assert.Equal(IntPtr.Zero, list.rp_list);
        }

        // One row per format group; values in host byte order as the INFO value blocks hold them.
        [Theory]
        [InlineData(HSMS.ICODE_A, new byte[] { 0x41, 0x42, 0x43, 0 }, "ABC")]
        [InlineData(HSMS.ICODE_B, new byte[] { 0x1F }, "0x1F")]
        [InlineData(HSMS.ICODE_BOOLEAN, new byte[] { 1 }, "TRUE")]
        [InlineData(HSMS.ICODE_I2, new byte[] { 0xFB, 0xFF }, "-5")]
        [InlineData(HSMS.ICODE_U4, new byte[] { 0x2C, 0x01, 0, 0 }, "300")]
        [InlineData(HSMS.ICODE_F4, new byte[] { 0, 0, 0xC0, 0x3F }, "1.5")]
        public void EditValueWritesText(int format, byte[] value, string expected)
        {
            IntPtr v = Marshal.AllocCoTaskMem(value.Length);
            IntPtr text = Marshal.AllocCoTaskMem(256);
            Marshal.Copy(value, 0, v, value.Length);

            LIB.dsh_edit_vdval(text, format, v, comm_lib.NO_LIMIT);

            Assert.Equal(expected, Marshal.PtrToStringAnsi(text));
            Marshal.FreeCoTaskMem(v);
            Marshal.FreeCoTaskMem(text);
        }
    }
}
