/*
 * Shared helpers for the message classes: the device number passed to HSMS.D_SendRequest by each
 * send_req shown, numeric stream, function and W-bit constants, a routine that fills a DSHMSG
 * header and hands it to HSMS.D_InitItemPut, and two routines that move a single int between
 * managed code and unmanaged memory through Marshal.Copy.
 */
using System;
using FendeVex;
using System.Runtime.InteropServices;

namespace FendeVex
{
    public class comm_lib
    {
        public static int dvno = 1;

        public const int STREAM_S1 = 1, STREAM_S2 = 2, STREAM_S3 = 3;
        public const int FUNCTION_F1 = 1, FUNCTION_F2 = 2, FUNCTION_F13 = 13, FUNCTION_F14 = 14;
        public const int FUNCTION_F23 = 23, FUNCTION_F24 = 24, FUNCTION_F43 = 43, FUNCTION_F44 = 44;
        public const int PRIMARY_MSG = 0, SECONDARY_MSG = 1; // W-bit: 1 = a request that waits for its reply
        public const int NO_LIMIT = 0;

        /// <summary>
        /// Stores the buffer and its full capacity before D_InitItemPut runs. Callers that encode
        /// afterwards overwrite length with the encoded size, so the capacity is only what goes out
        /// when nothing replaces it.
        /// </summary>
        public static void set_dshmsg(ref DSHMSG smsg, int s, int f, int w, IntPtr buff, int len)
        {
            smsg.stream = s;
            smsg.function = f;
            smsg.wbit = w;
            smsg.buffer = buff;
            smsg.length = len;
            HSMS.D_InitItemPut(ref smsg);
        }

        /// <summary>
        /// Writes d into the first four bytes at ptr and hands back the same pointer, so ptr must
        /// have at least four writable bytes.
        /// </summary>
        public static IntPtr copy_int_to_ptr(IntPtr ptr, int d)
        {
            int[] temp = new int[1];
            temp[0] = d;
            Marshal.Copy(temp, 0, ptr, 1);
            return ptr;
        }

        /// <summary>
        /// Reads the first four bytes at ptr as an int; it is the reverse of copy_int_to_ptr.
        /// </summary>
        public static int copy_ptr_to_int(IntPtr ptr)
        {
            int[] temp = new int[1];
            Marshal.Copy(ptr, temp, 0, 1);
            return temp[0];
        }
    }
}
