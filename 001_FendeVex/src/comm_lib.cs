using System;
using FendeVex;
using System.Runtime.InteropServices;

namespace FendeVex
{
    class comm_lib
    {
        public static int dvno = 1;

        public static void set_dshmsg(ref DSHMSG smsg, int s, int f, int w, IntPtr buff, int len)
        {
            smsg.stream = s;
            smsg.function = f;
            smsg.wbit = w;
            smsg.buffer = buff;
            smsg.length = len;
            HSMS.D_InitItemPut(ref smsg);
        }

        public static IntPtr copy_int_to_ptr(IntPtr ptr, int d)
        {
            int[] temp = new int[1];
            temp[0] = d;
            Marshal.Copy(temp, 0, ptr, 1);
            return ptr;
        }

        public static int copy_ptr_to_int(IntPtr ptr)
        {
            int[] temp = new int[1];
            Marshal.Copy(ptr, temp, 0, 1);
            return temp[0];
        }
    }
}
