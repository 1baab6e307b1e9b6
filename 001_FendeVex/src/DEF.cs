/*
 * Defines integer constants 0 through 10, nested two classes deep, that name positions in a
 * carrier attribute list.
 */
namespace FendeVex
{
    public class DEF
    {
        // attr_index of TCACT_PARA (S3F17 carrier attributes)
        public class CACT_ATTR
        {
            public const int Transfer_State = 0, Enable_Flag = 1, Port_Count = 2, Slot_Count = 3, Cur_Port = 4, Content = 5;
            public const int Carrier_Type = 6, Substrate_Type = 7, Substrate_Size = 8, Substrate_Thickness = 9, Substrate_Notch = 10;
        }
    }
}
