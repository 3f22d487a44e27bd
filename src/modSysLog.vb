' Records operation log entries for the NVOCC, WMS, MT, MMS, TMS, B2C and OMS areas. GetAccLogSQL
' only returns an insert statement for SysAccLog that the caller must execute, while the G_MakeLog
' routines and OMSLog fill a log object and save it at once. Each stamps the operator with the
' logged-in member number. GetAccLogSQL takes its time from SB_GetTimeNow, the others from the
' local clock through Now. The saving routines are Subs and ignore SaveToDB's result, so callers
' get no indication of whether an entry was written.
Imports System.Runtime.CompilerServices
Imports System.Data.SqlClient

Public Module modSysLog
    ''' <summary>
    ''' Codes are grouped in numeric bands per area: 100s and 200s for NVOCC, 1100 to 2500 for WMS,
    ''' 3000 for B2C, 4000s for MMS and 5000s for TMS. Log_MT_Maintain and Log_WMS_InPreMain are
    ''' both 1100, and Log_WMS_MovePallet and Log_WMS_Inventory are both 1800, so a stored code
    ''' cannot tell those pairs apart.
    ''' </summary>
    Public Enum SysLogType
        '==========================================
        '==========================================
        '==========================================
        Log_NVOCC_AccCheck = 100
        Log_NVOCC_AccReceive = 101
        Log_NVOCC_AccPrint = 103
        Log_NVOCC_AccOver = 102
        Log_NVOCC_AccCanCel = 104
        Log_NVOCC_AccUpdate = 105
        Log_NVOCC_AccAddFee = 106    '追加费用
        Log_NVOCC_AccEditFlag = 107  '切换标记
        Log_NVOCC_InvoCheck = 200
        Log_NVOCC_InvoReceive = 201
        Log_NVOCC_InvoPrint = 203
        Log_NVOCC_InvoOver = 202
        Log_NVOCC_InvoCanCel = 204
        '==========================================
        Log_MT_Maintain = 1100           '基础
        '==========================================
        Log_WMS_InPreMain = 1100
        Log_WMS_InMain = 1200
        Log_WMS_OutPreMain = 1300
        Log_WMS_OutMain = 1400
        Log_WMS_Handle = 1500
        Log_WMS_OutSale = 1600
        Log_WMS_Pallet = 1700
        Log_WMS_MovePallet = 1800
        Log_WMS_Inventory = 1800
        Log_WMS_Process = 1900
        Log_WMS_StkFeeMake = 2000
        Log_WMS_Mortgage = 2100
        Log_WMS_MortRelease = 2101
        Log_WMS_Location = 2500
        '==========================================
        '==========================================
        Log_MMS_InMain = 4000      '大宗入库
        Log_MMS_OutPreMain = 4010  '大宗出库预约
        Log_MMS_OutMain = 4020     '大宗出库确认
        '==========================================
        '==========================================
        Log_TMS_OrderBill = 5000   '托运单(主单)
        Log_TMS_CarBill = 5010     '车辆运输通知单
        Log_TMS_Process = 5020     '车辆运输过程
        '==========================================
        Log_B2C_Express = 3000     '电商快递

    End Enum
    ''' <summary>
    ''' Builds, but does not run, an insert into SysAccLog; lInvoID goes into AccountID and lLogType
    ''' into AccLogType.
    ''' </summary>
    Public Function GetAccLogSQL(G_objService As AWSysBase.SysServer, lInvoID As Integer, lLogType As Integer, strNote As String, strInvoiceCode As String, strCallCode As String, strCheckCode As String, strSubAccountCode As String, cOverFeeAmount As Decimal, lAccountPayType As Integer, strBankNo As String, strFeeTypeNo As String) As String
        Dim strSQL As String = ""

        ' The column list and the value list below are matched by position, so they must stay in
        ' the same order; BankNo comes before AccountPayType in both.
        strSQL = "Insert Into SysAccLog ("
        strSQL = strSQL & "AccLogType,"
        strSQL = strSQL & "AccountID,"
        strSQL = strSQL & "OperateDate,"
        strSQL = strSQL & "OperatePersonNo,"
        strSQL = strSQL & "InvoiceCode,"
        strSQL = strSQL & "CallCode,"
        strSQL = strSQL & "CheckCode,"
        strSQL = strSQL & "SubAccountCode,"
        strSQL = strSQL & "OverFeeAmount,"
        strSQL = strSQL & "OperateNote,"
        strSQL = strSQL & "BankNo,"
        strSQL = strSQL & "AccountPayType,"
        strSQL = strSQL & "FeeTypeNo"
        strSQL = strSQL & ") Values("

        ' Numeric arguments are appended unquoted in their text form, while every string argument
        ' goes through SB_FormatSQLString and is wrapped in single quotes.
        strSQL = strSQL & lLogType & ","
        strSQL = strSQL & lInvoID & ","
        strSQL = strSQL & "'" & G_objService.SB_GetTimeNow() & "',"
        ' The operator is always the logged-in member; no parameter overrides it.
        strSQL = strSQL & "'" & G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strInvoiceCode) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strCallCode) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strCheckCode) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strSubAccountCode) & "',"
        strSQL = strSQL & cOverFeeAmount & ","
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strNote) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strBankNo) & "',"
        strSQL = strSQL & lAccountPayType & ","
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strFeeTypeNo) & "'"
        strSQL = strSQL & ")"

        Return strSQL
    End Function

    ''' <summary>
    ''' Writes one WMS log entry, copying every document ID straight through whichever one the log
    ''' type concerns. All of them are required, so callers supply values for the unrelated IDs too.
    ''' </summary>
    Public Sub G_MakeLogWMS(G_objService As AWSysBase.SysServer, lLogType As SysLogType, strOperateNote As String, lOrderBillID As Integer, _
                            lWMSInPreMainID As Integer, lWMSInMainID As Integer, lWMSOutPreMainID As Integer, lWMSOutMainID As Integer, _
                            lWMSPalletID As Integer, lWMSInventoryID As Integer, lWMSMortgageID As Integer, lWMSOutSaleID As Integer, _
                            lWMSProcessID As Integer, lWMSStkFeeMakeID As Integer, Optional strInvoCode As String = "", Optional strCallCode As String = "", Optional strBankNo As String = "")
        Dim objLogClass As New Fennoza.AWSysPrevlige.SysAccLog

        objLogClass.SetService(G_objService)
        objLogClass.OperateDate = Now()
        objLogClass.OperatePersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
        objLogClass.AccLogType = lLogType
        objLogClass.OperateNote = strOperateNote
        objLogClass.OrderBillID = lOrderBillID
        ' The three optional strings default to empty, so entries without invoice, call or bank
        ' data carry empty strings.
        objLogClass.InvoiceCode = strInvoCode
        objLogClass.CallCode = strCallCode
        objLogClass.BankNo = strBankNo
        objLogClass.WMSInPreMainID = lWMSInPreMainID
        objLogClass.WMSInMainID = lWMSInMainID
        objLogClass.WMSOutPreMainID = lWMSOutPreMainID
        objLogClass.WMSOutMainID = lWMSOutMainID
        objLogClass.WMSPalletID = lWMSPalletID
        objLogClass.WMSInventoryID = lWMSInventoryID
        objLogClass.WMSMortgageID = lWMSMortgageID
        objLogClass.WMSOutSaleID = lWMSOutSaleID
        objLogClass.WMSProcessID = lWMSProcessID
        objLogClass.WMSStkFeeMakeID = lWMSStkFeeMakeID

        objLogClass.SaveToDB()

    End Sub

    ''' <summary>
    ''' MT entries are keyed by a type and a key number rather than a document ID; no order ID is
    ''' set.
    ''' </summary>
    Public Sub G_MakeLogMT(G_objService As AWSysBase.SysServer, lLogType As SysLogType, strOperateNote As String, lMTType As Integer, strMTKeyNo As String)
        Dim objLogClass As New Fennoza.AWSysPrevlige.SysAccLog

        objLogClass.SetService(G_objService)
        objLogClass.OperateDate = Now()
        objLogClass.OperatePersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
        objLogClass.AccLogType = lLogType
        objLogClass.OperateNote = strOperateNote
        objLogClass.MTKeyNo = strMTKeyNo
        objLogClass.MTType = lMTType

        objLogClass.SaveToDB()

    End Sub

    ''' <summary>
    ''' B2C entries link an express ID, an outbound pre-main ID and an order, with no WMS document
    ''' IDs beyond that.
    ''' </summary>
    Public Sub G_MakeLogB2C(G_objService As AWSysBase.SysServer, lLogType As SysLogType, strOperateNote As String, lB2CExpressID As Integer, _
                            lWMSOutPreMainID As Integer, lOrderBillID As Integer)
        Dim objLogClass As New Fennoza.AWSysPrevlige.SysAccLog

        objLogClass.SetService(G_objService)
        objLogClass.OperateDate = Now()
        objLogClass.OperatePersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
        objLogClass.AccLogType = lLogType
        objLogClass.OperateNote = strOperateNote
        objLogClass.OrderBillID = lOrderBillID
        objLogClass.B2CExpressID = lB2CExpressID
        objLogClass.WMSOutPreMainID = lWMSOutPreMainID

        objLogClass.SaveToDB()

    End Sub

    ''' <summary>
    ''' Unspecified car bill, process and truck bill IDs are set to -1 on the log object, while the
    ''' order ID is required.
    ''' </summary>
    Public Sub G_MakeLogTMS(G_objService As AWSysBase.SysServer, lLogType As SysLogType, strOperateNote As String, _
                            lOrderBillID As Integer, Optional lTrkCarBillID As Integer = -1, Optional lTrkProcessID As Integer = -1, Optional lTrkTruckBillID As Integer = -1)
        Dim objLogClass As New Fennoza.AWSysPrevlige.SysAccLog

        objLogClass.SetService(G_objService)
        objLogClass.OperateDate = Now()
        objLogClass.OperatePersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
        objLogClass.AccLogType = lLogType
        objLogClass.OperateNote = strOperateNote
        objLogClass.OrderBillID = lOrderBillID
        objLogClass.TrkCarBillID = lTrkCarBillID
        objLogClass.TrkProcessID = lTrkProcessID
        objLogClass.TrkTruckBillID = lTrkTruckBillID

        objLogClass.SaveToDB()

    End Sub


    ''' <summary>
    ''' Uses a different SysAccLog class from the routines above, clearing it and setting its status
    ''' to add-new before filling it. The OMS ID goes into Out1ID and no log type is assigned.
    ''' </summary>
    Public Sub OMSLog(G_objService As AWSysBase.SysServer, OMSID As Integer, strMyLogMsg As String)
        Dim SysAccLog As New AWFMSMainBase.SysAccLog
        SysAccLog.SetService(G_objService)
        SysAccLog.ClearData(False)
        SysAccLog.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysObjStatusAddNew
        SysAccLog.Out1ID = OMSID
        SysAccLog.OperateDate = Now
        SysAccLog.OperatePersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
        SysAccLog.OperateNote = strMyLogMsg
        SysAccLog.SaveToDB()
    End Sub

End Module
