/*
 * Gathers the numeric identifiers used in this program's messages as const ints, grouped as
 * equipment constants, status variables, data variables, collection events, report IDs and alarm
 * IDs. Other code refers to them by name: s1f11_class builds its status variable namelist table
 * from SV_Clock, SV_CommunicationState and SV_ControlState. Within each group most values run
 * consecutively. Some numbers appear in more than one group, so a bare value alone does not show
 * which constant it came from. For example, 254 is SV_List1, CE_TestList and RP_TestList, and 100
 * is both CE_ControlState and RP_ControlState.
 */
namespace FendeVex {
    /// <summary>
    /// Only constants live here, so callers use them through the class name and never need an
    /// instance; const int values are substituted at each use when the program is built.
    /// </summary>
    class eng_id
    {
        // Equipment Constant<ECID>
        public const int EC_Mdln = 1;
        public const int EC_SoftRev = 2;
        public const int EC_InitCommState = 4;
        public const int EC_InitControlState = 5;
        public const int EC_InitOfflineSubState = 6;
        public const int EC_SpoolEnable = 7;
        public const int EC_ControlMode = 80;
        /// <summary>
        /// The per-port access modes follow the shared one at 256 + port number, so port 1 is 257
        /// and port 3 is 259; the collection events further down use the same pattern from 2200.
        /// </summary>
        public const int EC_PortAccessMode = 256;
        public const int EC_Port1AccessMode = 257;
        public const int EC_Port2AccessMode = 258;
        public const int EC_Port3AccessMode = 259;
        public const int EC_UndockStyle = 272;
        public const int EC_UnClampStyle = 274;
        public const int EC_ManualTimer = 275;
        public const int EC_ManualInType = 276;
        public const int EC_ManualOutType = 278;
        public const int EC_MaxSpoolTransmit = 512;
        public const int EC_OverWriteSpool = 513;
        /// <summary>
        /// The six test constants occupy 1024 through 1029 in order, from BinTest to DoubleTest.
        /// </summary>
        public const int EC_BinTest = 1024;
        public const int EC_Int1Test = 1025;
        public const int EC_Int2Test = 1026;
        public const int EC_Int4Test = 1027;
        public const int EC_SingleTest = 1028;
        public const int EC_DoubleTest = 1029;

        // System Variable<SVID>
        public const int SV_Clock = 8192;
        /// <summary>
        /// s1f11_class copies this value and its neighbours SV_Clock and SV_ControlState into a
        /// uint array. That compiles only because each is a non-negative constant that fits in
        /// uint.
        /// </summary>
        public const int SV_CommunicationState = 8193;
        public const int SV_ControlState = 8194;
        /// <summary>
        /// The three CJExecName variables are numbered 1 to 3 by suffix at consecutive values, 8195
        /// to 8197.
        /// </summary>
        public const int SV_CJExecName1 = 8195;
        public const int SV_CJExecName2 = 8196;
        public const int SV_CJExecName3 = 8197;
        public const int SV_ReadyToLoad = 8198;
        public const int SV_LoadPortTransferStatus = 8199;
        public const int SV_LoadPortId = 8200;
        public const int SV_LoadCarId = 8201;
        public const int SV_LoadCarIdStatus = 8202;
        public const int SV_LoadSlotMapStatus = 8203;
        public const int SV_LoadPortAssociationStatus = 8204;
        public const int SV_LoadCarAccessStatus = 8205;
        public const int SV_TransferStatus = 8206;
        public const int SV_LotId = 8207;
        public const int SV_SubstID = 8208;
        public const int SV_SubstProcState = 8209;
        public const int SV_SubstState = 8210;
        public const int SV_CarUsage = 8211;
        public const int SV_CarLocation = 8212;
        public const int SV_SubstList = 8213;
        public const int SV_UnloadPortId = 8214;
        public const int SV_UnloadCarId = 8215;
        public const int SV_UnloadCarIdStatus = 8216;
        public const int SV_UnloadSlotMapStatus = 8217;
        public const int SV_UnloadPortAssociationStatus = 8218;
        public const int SV_UnloadCarAccessStatus = 8219;
        public const int SV_AccessModeStatus = 8220;
        /// <summary>
        /// The numbered access mode status variables mirror the per-port equipment constants, with
        /// suffix 1 to 3 at 8221 to 8223.
        /// </summary>
        public const int SV_Access1ModeStatus = 8221;
        public const int SV_Access2ModeStatus = 8222;
        public const int SV_Access3ModeStatus = 8223;
        public const int SV_Port1ReservedStatus = 8224;
        public const int SV_Port2ReservedStatus = 8225;
        public const int SV_PPID = 8226;
        public const int SV_PrjID = 8227;
        public const int SV_PrjState = 8228;
        public const int SV_CJID = 8229;
        public const int SV_CjState = 8230;
        public const int SV_SpoolState = 823;
        public const int SV_SpoolCountActual = 8232;
        public const int SV_SpoolCountTotal = 8233;
        public const int SV_SpoolFullTime = 8234;
        public const int SV_ControlJobStatus = 8235;
        public const int SV_ProcessJobStatus = 8236;
        public const int SV_WaferTransportState = 8237;
        public const int SV_WaferProcesStatus = 8238;
        public const int SV_WaferLocationStatus = 8239;
        public const int SV_SpoolStartTime = 824;
        /// <summary>
        /// The limit variables form their own block from 8250 to 8253.
        /// </summary>
        public const int SV_LimitVid = 8250;
        public const int SV_LimitDir = 8251;
        public const int SV_LimitDVVal = 8252;
        public const int SV_LimitLimitid = 8253;
        /// <summary>
        /// These list markers are small values in 251 to 255, outside the 8192-and-up range of the
        /// other status variables. SV_List1 and SV_List1_End are 254 and 255, and the List2 pair is
        /// 252 and 253.
        /// </summary>
        public const int SV_List1 = 254;
        public const int SV_List1_End = 255;
        public const int SV_List2 = 252;
        public const int SV_List2_End = 253;
        public const int SV_ListEnd  = 251;

        // Data Varible<DDVID>
        public const int DV_StartTime = 8300;
        /// <summary>
        /// Each temperature has a _bin companion at the next value: Temp1 is 8302 with Temp1_bin at
        /// 8303, and Temp2 is 8304 with Temp2_bin at 8305.
        /// </summary>
        public const int DV_EndTime = 8301;
        public const int DV_Temp1 = 8302;
        public const int DV_Temp1_bin = 8303;
        public const int DV_Temp2 = 8304;
        public const int DV_Temp2_bin = 8305;

        // Collection Event<CEID>
        public const int CE_Communicating = 2;
        public const int CE_SpoolDeactivated = 999;
        public const int CE_ControlState = 100;
        /// <summary>
        /// The alarm on and off events are adjacent, at 200 and 201.
        /// </summary>
        public const int CE_AlarmOn = 200;
        public const int CE_AlarmOff = 201;
        public const int CE_PortAccessMode = 2200;
        public const int CE_Port1AccessMode = 2201;
        public const int CE_Port2AccessMode = 2202;
        public const int CE_Port3AccessMode = 2203;
        /// <summary>
        /// Load-side events begin at 15600 and continue from 15792, and unload-side events start at
        /// 15856.
        /// </summary>
        public const int CE_ReadyToLoad = 15600;
        public const int CE_LoadTransferBlocked = 15792;
        public const int CE_LoadMaterialArrived = 15793;
        public const int CE_LoadWaitingForHost = 15794;
        public const int CE_LoadAssociated = 15795;
        public const int CE_IdVerifyOK = 15796;
        public const int CE_OpenFoup = 15797;
        public const int CE_SlotMapVerifyOK = 15798;
        public const int CE_SubstAtSource = 15799;
        public const int CE_SubstOccupied = 15800;
        public const int CE_PrJobPooled = 15801;
        public const int CE_CJobQueued = 15808;
        public const int CE_CJobSelected = 15809;
        public const int CE_ExecBegan = 15810;
        public const int CE_PrJobSetup = 15811;
        public const int CE_CarInAccess = 15812;
        public const int CE_SubstAtWork = 15813;
        public const int CE_SubstInProcess = 15814;
        public const int CE_PrJobProcessing = 15815;
        public const int CE_SubstProcessingComplete = 15816;
        public const int CE_ProcessingComplete = 15817;
        public const int CE_SubstAtDestination = 15824;
        public const int CE_PrJobComplete = 15825;
        public const int CE_CJobComplete = 15826;
        public const int CE_CJobDeleted = 15827;
        public const int CE_CloseFoup = 15828;
        public const int CE_CarComplete = 15829;
        public const int CE_ReadyToUnload = 15856;
        public const int CE_UnLoadTransferBlocked = 15857;
        public const int CE_MaterialRemoved = 15858;
        public const int CE_CarDeleted = 15859;
        public const int CE_LoadNotAssociated = 15861;
        public const int CE_LimitChange = 15862;
        /// <summary>
        /// This value is shared with SV_List1 and RP_TestList.
        /// </summary>
        public const int CE_TestList = 254;

        // Report ID
        public const int RP_Communicating = 10;
        /// <summary>
        /// Some report IDs equal the event of the same name, such as ControlState at 100 and
        /// ReadyToLoad at 15600, but others do not. Communicating is 10 here against event 2, and
        /// the port reports run from 1200 instead of 2200.
        /// </summary>
        public const int RP_ControlState = 100;
        public const int RP_PortAccessMode = 1200;
        public const int RP_Port1AccessMode = 1201;
        public const int RP_Port2AccessMode = 1202;
        public const int RP_Port3AccessMode = 1203;
        public const int RP_ReadyToLoad = 15600;
        public const int RP_LoadPort = 15792;
        public const int RP_SubstAtSource = 15856;
        public const int RP_SubstReport = 15857;
        public const int RP_PrJobReport = 15870;
        public const int RP_CJobReport = 15871;
        public const int RP_LimitChange = 15872;
        /// <summary>
        /// Listed after 15872, this value 15808 equals CE_CJobQueued rather than falling in order
        /// with the other reports.
        /// </summary>
        public const int RP_UnloadPort = 15808;
        public const int RP_TestList = 254;

        // Alarm ID
        public const int AL_AlarmTempOver = 1;
        /// <summary>
        /// The three pressure alarms are numbered 101 to 103 by their suffix.
        /// </summary>
        public const int AL_AlarmPressure_1_Low = 101;
        public const int AL_AlarmPressure_2_Low = 102;
        public const int AL_AlarmPressure_3_Low = 103;
    }
}
