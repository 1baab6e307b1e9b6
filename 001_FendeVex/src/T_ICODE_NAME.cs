/*
 * Pairs an integer item code with its display name string.
 */
namespace FendeVex
{
    public struct T_ICODE_NAME
    {
        public int icode;
        public string iname;
    }
}
