' Stand-in for the framework's constants (Fennoza.AWSysBase.SysConst and the constant classes beside
' it): the enums and numbers the project names. Constant types (AllConstants) key the names in the
' SysConstant table; system-value and login-parameter numbers key SysSystemList and LG_GetParaStr.
Namespace Fennoza.AWSysBase

    Public Class SysConst
        ''' <summary>One status for every object: the names the libraries use for the same three states.</summary>
        Public Enum SysObjStatusConstants
            ObjNew = 0
            AWOBJ_STATUS_NEW = 0
            emObjStatusNew = 0
            OBJSTAT_NEWREC = 0
            Create = 0
            SysObjStatusIsNew = 0
            SysObjStatusAddNew = 0
            Obj_Init = 0
            sysStatus_NewIdle = 0
            ObjLoaded = 1
            sysStatus_Idle = 1
            ObjDirty = 2
            sysStatus_Alter = 2
            sysStatus_NewAlter = 3
        End Enum

        ''' <summary>Constant types: the ConstType of the names in SysConstant.</summary>
        Public Enum AllConstants
            PayMode_ID = 1010
            AWALLCONSTANTS_SVC_OrderBillStatus = 5000
            Constants_TMSCarBillStatus = 5010
            all_TrkStockItem_StockItemStkType = 5020
        End Enum

        Public Enum SysStockSiteTypeConstants
            AWSTOCK_TYPE_STKOUT = 10
            AWSTOCK_TYPE_STKIN = 11
        End Enum

        Public Enum SvcUnitTypeConstants
            AWUNIT_KG = 1
        End Enum

        Public Enum SvcTabShareTypeConstants
            CONTROL_SHARE_PRIVATE = 0
        End Enum

        Public Enum SysFlowCodeConstants
            s_iPBTrkReserve = 1330
        End Enum

        Public Enum MaintainTypeConstants
            s_iMaintainTypeID = 1
        End Enum

        Public Enum SysILongParaConstants
            s_iLLoginMemberID = 101
        End Enum

        Public Enum SysFlowControlType
            FL_OrderType_OrderBill = 1101
        End Enum

        Public Enum SvcOrderInnerTypeConstants
            AW_ORDER_OBL_TRANSPORT = 180
            AW_ORDER_TMS = 182
        End Enum

        Public Enum SvcOBLWholePartTypeConstants
            AWOBL_WHOLEPART_PART = 1
        End Enum

        Public Enum SysWPPartTrk
            CanbuAbroadLand = 3
        End Enum

        Public Enum SvcTransModeConstants
            AWTRANSMODE_TRUCK = 3
        End Enum

        Public Enum SysStkDetailInOutTypeConstants
            emStkDtlInType = 0
            emStkDtlOutType = 1
        End Enum

        Public Enum SysStkCvtFlagConstants
            Stk_CVT_FLAG_NO = 0
            Stk_CVT_FLAG_YES = 1
        End Enum
    End Class

    ''' <summary>Business document types: the flow-number types of documents.</summary>
    Public Enum SysBusDocConstants
        TrkTransBill = 1302
    End Enum

    ''' <summary>System values and login parameters named by purpose.</summary>
    Public Class SysGlobalSettings
        Public Const sys_StockSiteNoScuShen As Integer = 26000
        Public Const sys_StockSiteNoScuShou As Integer = 26001
        Public Const LG_HESID As Integer = 101
    End Class

    Public Class SysSystemListConst
        Public Const s_lADDINIPMSSP5 As Integer = 9105
        ''' <summary>Base address of the carrier's SRM reservation server (EDIReserve); unset: the partner's own.</summary>
        Public Const s_lSRMServerURL As Integer = 9130
    End Class

End Namespace
