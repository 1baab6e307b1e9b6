''' <summary>
''' Holds the integer codes the program shares: success and error return values, carrier service and
''' attribute indexes, carrier state values, packet and substrate attribute indexes, substrate and
''' control job command numbers, and process job states. Every member is a Public Const, so callers
''' read each one as DCONST.NAME without an instance, and its value is compiled into each caller.
''' Several groups reuse the same numbers, so a code has meaning only when compared against the
''' group it belongs to.
''' </summary>
Public Class DCONST

    ''' <summary>
    ''' NUL has the same value as EI_OK and ERC_OK (0), and NIL has the same value as EI_NG (-1), so
    ''' a comparison against either name in a pair gives the same result.
    ''' </summary>
    Public Const NUL As Integer = 0
    Public Const NIL As Integer = -1

    ''' <summary>
    ''' EI_ results have only two values, 0 for success and -1 for failure, unlike the ERC_ codes
    ''' below, which give each error its own positive number.
    ''' </summary>
    Public Const EI_OK As Integer = 0
    Public Const EI_NG As Integer = -1


    ' Define ERROR Return Code ' 20030611
    Public Const ERC_OK As Integer = 0
    ''' <summary>
    ''' Error codes run from 1 to 11 with no gaps after ERC_OK, so any nonzero result means failure,
    ''' and a new code would take 12.
    ''' </summary>
    Public Const ERC_OBJ_ERROR As Integer = 1
    Public Const ERC_TARGET_OBJ_ERROR As Integer = 2
    Public Const ERC_OBJ_INSTANCE_ERROR As Integer = 3
    Public Const ERC_OBJ_ATTR_ERROR As Integer = 4
    Public Const ERC_OBJ_RO_ERROR As Integer = 5
    Public Const ERC_OBJ_TYPE_ERROR As Integer = 6
    Public Const ERC_OBJ_ATTRVAL_ERROR As Integer = 7
    Public Const ERC_SYNTAX_ERROR As Integer = 8
    Public Const ERC_OBJ_CHECK_ERROR As Integer = 9
    Public Const ERC_INVALID As Integer = 10
    Public Const ERC_OBJ_BUSY_ERROR As Integer = 11

    '20031214 Add 
    ' these followings value must be same as those in AppLib

    Public Const CA_Bind As Integer = 0
    ''' <summary>
    ''' Service codes run from 0 (CA_Bind) to 11. The attribute indexes at CA_ObjType reuse 0 to 10
    ''' under the same prefix, so 3 is both CancelCarrierAtPort and CarrierAccessingStatus.
    ''' </summary>
    Public Const CA_CancelBind As Integer = 1
    Public Const CA_CancelCarrier As Integer = 2
    Public Const CA_CancelCarrierAtPort As Integer = 3
    Public Const CA_CancelCarrierNotification As Integer = 4
    Public Const CA_CancelCarrierOut As Integer = 5
    Public Const CA_CarrierIn As Integer = 6
    Public Const CA_CarrierNotification As Integer = 7
    Public Const CA_CarrierOut As Integer = 8
    Public Const CA_CarrierReCreate As Integer = 9
    Public Const CA_CarrierRelease As Integer = 10
    Public Const CA_ProceedWithCarrier As Integer = 11

    Public Const CA_ObjType As Integer = 0
    Public Const CA_ObjId As Integer = 1
    Public Const CA_Capacity As Integer = 2
    Public Const CA_CarrierAccessingStatus As Integer = 3
    Public Const CA_CarrierIDStatus As Integer = 4
    Public Const CA_ContentMap As Integer = 5
    Public Const CA_LocationID As Integer = 6
    Public Const CA_SlotMap As Integer = 7
    Public Const CA_SlotMapStatus As Integer = 8
    Public Const CA_SubStrateCount As Integer = 9
    Public Const CA_Usage As Integer = 10

    ''' <summary>
    ''' Four carrier value sets each use 0 to 3 on their own: usage type, ID status, accessing
    ''' status and slot map status. For example, 2 reads as CAR_DUMMY, CAR_ID_VER_OK, CAR_COMPLETE
    ''' or CAR_SMAP_VER_OK, depending on the attribute.
    ''' </summary>
    Public Const CAR_PRODUCT As Integer = 0
    Public Const CAR_TEST As Integer = 1
    Public Const CAR_DUMMY As Integer = 2
    Public Const CAR_FILLER As Integer = 3

    Public Const CAR_ID_NOT_READ As Integer = 0
    Public Const CAR_ID_READ As Integer = 1
    Public Const CAR_ID_VER_OK As Integer = 2
    Public Const CAR_ID_VER_FAIL As Integer = 3

    Public Const CAR_NOT_ACCESSED As Integer = 0
    Public Const CAR_IN_ACCESS As Integer = 1
    Public Const CAR_COMPLETE As Integer = 2
    Public Const CAR_STOPPED As Integer = 3

    Public Const CAR_SMAP_NOTREAD As Integer = 0
    Public Const CAR_SMAP_READ As Integer = 1
    Public Const CAR_SMAP_VER_OK As Integer = 2
    Public Const CAR_SMAP_VER_FAILED As Integer = 3

    '20031223 Modify Packet Name indexes
    Public Const EN_ControlJob As Integer = 0
    Public Const EN_Substrate As Integer = 1
    Public Const EN_xxx2 As Integer = 2

    '20031214 Add 
    Public Const EN_ObjID As Integer = 0
    ''' <summary>
    ''' These packet indexes start again at 0 with EN_ObjID and overlap the three above, so
    ''' EN_ControlJob and EN_ObjID are both 0.
    ''' </summary>
    Public Const EN_CarrierInputSpec As Integer = 1
    Public Const EN_CurrentPRJob As Integer = 2
    Public Const EN_DataCollectionPlan As Integer = 3
    Public Const EN_MtrlOutByStatus As Integer = 4
    Public Const EN_MtrlOutSpec As Integer = 5
    Public Const EN_PauseEvent As Integer = 6
    Public Const EN_ProcessingCtrlSpec As Integer = 7
    Public Const EN_ProcessingOrderMgmt As Integer = 8
    Public Const EN_PRJobStatusList As Integer = 9
    Public Const EN_StartMethod As Integer = 10
    Public Const EN_State As Integer = 11

    ''' <summary>
    ''' Substrate indexes start at 16, not 0, and run without gaps to SO_SubstUsage at 29. An array
    ''' indexed directly by them needs 30 slots, or each index must be shifted down by 16.
    ''' </summary>
    Public Const SO_ObjID As Integer = 16

    ' Substrate Host Attr
    Public Const SO_AcquiredID As Integer = 17
    Public Const SO_BatchLocID As Integer = 18
    Public Const SO_LotID As Integer = 19
    Public Const SO_MaterialStatus As Integer = 20
    Public Const SO_SubstDestination As Integer = 21
    Public Const SO_SubstHistory As Integer = 22
    Public Const SO_SubstIDStatus As Integer = 23
    Public Const SO_SubstLocID As Integer = 24
    Public Const SO_SubstProcState As Integer = 25
    Public Const SO_SubstSource As Integer = 26
    Public Const SO_SubstState As Integer = 27
    Public Const SO_SubstType As Integer = 28
    Public Const SO_SubstUsage As Integer = 29

    ''' <summary>
    ''' Substrate commands start at 1 and leave 0 unassigned, so a command code of zero matches none
    ''' of them.
    ''' </summary>
    Public Const SC_CancelSubstrate As Integer = 1
    Public Const SC_ChangeSubstrateState As Integer = 2
    Public Const SC_ProceedWithSubstrate As Integer = 3
    Public Const SC_UpdateSubstrateObject As Integer = 4

    ' Control Job Define Host Command 
    Public Const CJ_Start As Integer = 1
    ''' <summary>
    ''' Like the substrate commands, control job commands run from 1 (CJ_Start) to 8 and have no
    ''' entry for 0.
    ''' </summary>
    Public Const CJ_Pause As Integer = 2
    Public Const CJ_Resume As Integer = 3
    Public Const CJ_Cancel As Integer = 4
    Public Const CJ_Deselect As Integer = 5
    Public Const CJ_Stop As Integer = 6
    Public Const CJ_Abort As Integer = 7
    Public Const CJ_CJHOQ As Integer = 8

    ' F16 Event Define
    ' PRStatus ProcessJobState
    Public Const PRST_QUEUED As Integer = 0
    ''' <summary>
    ''' Process job states run from 0 (PRST_QUEUED) to 9 with no gaps, and PRST_RESERVED takes 5, so
    ''' a table of 10 entries covers every state.
    ''' </summary>
    Public Const PRST_SETTING_UP As Integer = 1
    Public Const PRST_WAITING_FOR_START As Integer = 2
    Public Const PRST_PROCESSING As Integer = 3
    Public Const PRST_PROCESS_COMPLETE As Integer = 4
    Public Const PRST_RESERVED As Integer = 5
    Public Const PRST_PAUSING As Integer = 6
    Public Const PRST_PAUSED As Integer = 7
    Public Const PRST_STOPPING As Integer = 8 'SEMI E interim spec 102897
    Public Const PRST_ABORTING As Integer = 9 'SEMI E interim spec 102897

End Class
