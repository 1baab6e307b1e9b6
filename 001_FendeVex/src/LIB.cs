using System;
using System.Windows.Forms;

namespace FendeVex
{
    public partial class LIB : INFO
    {
        public LIB() { }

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
