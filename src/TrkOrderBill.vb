Imports Fennoza.AWSysBase
Imports Fennoza.AWSysBase.SysConst
Imports Fennoza.AWTruckBase
Imports Fennoza.AWSvcMain
Imports Newtonsoft.Json
Imports Fennoza.AWFinMain
Imports Fennoza.AWFMSMainBase

''' <summary>
''' Truck transport order bill built on TrkCBWholeBill. It adds default outbound and return stock
''' sites when a new bill is saved, guarded deletion, fee generation from the customer's fee
''' template, quantity totals, status moves with optional trace records, lock and unlock, and
''' creation from a vehicle bill.
''' </summary>
Public Class TrkOrderBill
    Inherits TrkCBWholeBill
#Region "1.0 保存修改"
    ''' <summary>
    ''' Runs in three steps: new-bill defaults and the province fill-in are applied to the in-memory
    ''' objects, MyBase.SaveToDB writes them, and only after that are the two stock-site rows added.
    ''' Callers such as MakeOrderBill read the saved ID from Obj_OrderBill.OrderBillID once this
    ''' returns True, so anything that has to reach the order row must be set before the base save.
    ''' </summary>
    Public Function SaveToDB() As Boolean
        Dim lOrderObjStatus As SysObjStatusConstants
        lOrderObjStatus = ObjStatus
        ' The status is captured before the base save. This way the stock sites below are created
        ' only for a bill that was new when this call started.
        If ObjStatus = SysObjStatusConstants.AWOBJ_STATUS_NEW Then
            ' A code supplied by the caller is kept; MakeOrderBill relies on this to use the
            ' vehicle bill's flow number. A flow number is generated only when the code is empty.
            If Obj_OrderBill.OrderBillCode.Length = 0 Then
                Obj_OrderBill.OrderBillCode = G_objService.FL_GenerateFlowNo(SysFlowControlType.FL_OrderType_OrderBill)
            End If
            ' Every new bill is forced to part-load truck mode, whatever the caller set.
            Obj_OrderBill.WholePartType = SvcOBLWholePartTypeConstants.AWOBL_WHOLEPART_PART
            Obj_OrderBill.AirSeaType = SvcTransModeConstants.AWTRANSMODE_TRUCK
        End If
        '修正省份
        If Obj_Port.LoadProvinceNo.Length = 0 Then
            ' The province fill-in runs for new and existing bills alike. A lookup happens only
            ' when the province is empty and a city is set. A province that is already filled is
            ' never overwritten, even if it does not match the city. When both are empty, nothing
            ' is looked up and the bill is saved with both empty.
            If Obj_Port.LoadCityNo.Length > 0 Then
                Dim objRS As ADODB.Recordset
                ' The city number goes into the SQL with single quotes doubled, so a value such as
                ' O'X becomes 'O''X'. When MTCity has no row for the city, EOF is true and the
                ' province stays empty. The save still goes ahead, because a failed lookup never
                ' stops it.
                objRS = G_objService.DB_ExecSelectSQL("Select ProvinceNo From MTCity Where CityNo='" & Obj_Port.LoadCityNo.Replace("'", "''") & "'")
                If Not objRS.EOF Then
                    ' The province is trimmed with SB_MyTrim before it is stored. It is set here,
                    ' before the base save, so it is written in the same save as the rest of the
                    ' bill.
                    Obj_Port.LoadProvinceNo = G_objService.SB_MyTrim(objRS.Fields("ProvinceNo").Value)
                End If
            End If
        End If
        ' The destination side is looked up independently of the load side. A bill can therefore
        ' end up with its load province filled and its destination province empty, or the other
        ' way round, depending on which cities are set and found.
        If Obj_Port.DestProvinceNo.Length = 0 Then
            If Obj_Port.DestCityNo.Length > 0 Then
                Dim objRS As ADODB.Recordset
                objRS = G_objService.DB_ExecSelectSQL("Select ProvinceNo From MTCity Where CityNo='" & Obj_Port.DestCityNo.Replace("'", "''") & "'")
                If Not objRS.EOF Then
                    Obj_Port.DestProvinceNo = G_objService.SB_MyTrim(objRS.Fields("ProvinceNo").Value)
                End If
            End If
        End If
        ' The stock sites are written only after the base save succeeds, so that OrderBillID
        ' already holds the saved ID. If a stock site save fails, this method still returns True.
        If MyBase.SaveToDB = True Then
            ' The decision uses the status captured at the start, not ObjStatus. So the outcome
            ' does not depend on what the base save has done to ObjStatus. An existing bill saved
            ' again never gets a second pair of stock sites from this block.
            If lOrderObjStatus = SysObjStatusConstants.AWOBJ_STATUS_NEW Then
                '出入地点
                Dim objStock As New TrkStock
                objStock.SetService(Me.G_objService)
                objStock.OrderBillID = Obj_OrderBill.OrderBillID
                objStock.StockSiteIdx = -1
                ' MakeTotal finds these two rows by comparing StockSiteNo with the same system
                ' values 26000 and 26001. A site saved here under any other number is left out of
                ' those totals.
                objStock.StockSiteNo = G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShen) '出仓库
                objStock.StockSiteType = AWSysBase.SysConst.SysStockSiteTypeConstants.AWSTOCK_TYPE_STKOUT
                objStock.StockCompanyNo = ""
                ' The maker is the logged-in member, read from the login parameters. Both stock
                ' rows and the order get their maker from this same lookup.
                objStock.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
                objStock.MakingDate = Now()
                objStock.StockInDate = Now()
                ' The result of this save is not checked. The return-site row below is written
                ' even when this outbound row failed, so a bill can end up with only one of the
                ' two sites.
                objStock.SaveToDB()
                ' ClearData also wipes the order ID, so it is set again before the second row. The
                ' return site gets no StockInDate.
                objStock.ClearData()
                objStock.OrderBillID = Obj_OrderBill.OrderBillID
                objStock.StockSiteIdx = 1000
                objStock.StockSiteNo = G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShou) '回仓库
                objStock.StockSiteType = AWSysBase.SysConst.SysStockSiteTypeConstants.AWSTOCK_TYPE_STKIN
                objStock.StockCompanyNo = ""
                objStock.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
                objStock.MakingDate = Now()
                objStock.SaveToDB()

            End If
            Return True
        Else
            ' When the base save fails, nothing is written to TrkStock and the province values
            ' found above are only in memory. The caller sees False.
            Return False
        End If
    End Function
#End Region
#Region "2.0 删除"
    ''' <summary>
    ''' The order is refused if it is already on a transport bill or any cargo item has a picked
    ''' quantity. Otherwise its cargo items are deleted, then the order, its order nodes, references
    ''' to it and its quote flag. IDs below 1 are rejected.
    ''' </summary>
    Public Function Delete(ByVal lMyOrderBillID As Integer) As Boolean
        '先删除所有货物
        '删除订单
        If lMyOrderBillID < 1 Then
            ErrorMessage = "OrderBillID错误!"
            Return False
        End If
        '已配载不能删除
        Dim strSQL As String
        Dim dt As DataTable
        ' Any TrkTransBill row that carries this OrderBillID blocks the delete, whatever state
        ' that transport bill is in. The ID is an Integer and is checked to be at least 1 above,
        ' so it is joined into the SQL without quoting.
        strSQL = "Select TrkTransBill.TrkTransBillID From TrkTransBill where OrderBillID=" & lMyOrderBillID
        dt = G_objService.DB_ExecSelectSQLTable(strSQL)
        If dt.Rows.Count > 0 Then
            ErrorMessage = "此订单已配载运输，不可删除!"
            Return False
        End If
        '先查询所有货物,如果有提货数量则不允许删除订单
        strSQL = "Select TrkCargoItemID,CargoItemGetQty From TrkCargoItem Where OrderBillID=" & lMyOrderBillID
        Dim objRS As New ADODB.Recordset
        ' DB_GetRecordSet fills the recordset passed in. The same recordset is walked twice, once
        ' to check and once to delete, so it has to allow moving back to its first row.
        G_objService.DB_GetRecordSet(objRS, strSQL)
        ' The first pass only checks picked quantities, so nothing is deleted unless no item has
        ' been picked at all.
        If objRS.EOF = False Then
            Do While objRS.EOF = False
                ' One item with any picked quantity above zero is enough to refuse the whole
                ' order. At that point nothing has been deleted yet, because the delete loop
                ' starts only after this loop has finished.
                If G_objService.SB_MyVal(objRS.Fields("CargoItemGetQty").Value) > 0 Then
                    ErrorMessage = "此订单已有提货，不可删除!"
                    Return False
                End If
                objRS.MoveNext()
            Loop
            ' The check loop left the recordset at EOF; it is rewound so the delete loop starts
            ' from the first item.
            objRS.MoveFirst()
            ' One TrkCargoItem object handles every item delete. After a failed call, its
            ' ErrorMessage is what goes into the debug line, together with the order and item IDs.
            Dim objCargoItem As New TrkCargoItem
            objCargoItem.SetService(Me.G_objService)

            Do While objRS.EOF = False
                ' A failed item delete is only written to the debug log and does not stop the
                ' order from being deleted.
                If objCargoItem.Delete(G_objService.SB_MyVal(objRS.Fields("TrkCargoItemID").Value)) = False Then
                    G_objService.Sys_WriteDebug("OrderBill Delete TrkCargoItem Error", objCargoItem.ErrorMessage & " OrderBillID=" & lMyOrderBillID & " TrkCargoItemID=" & G_objService.SB_MyVal(objRS.Fields("TrkCargoItemID").Value))
                End If
                objRS.MoveNext()
            Loop
        End If
        '删除托单
        Dim objOrderBill As SvcOrderBill
        objOrderBill = New SvcOrderBill
        objOrderBill.SetService(Me.G_objService)
        ' The order is loaded before it is deleted, so its code, OMS link and quote number are
        ' still there for the logging and clean-up steps. If the load fails, nothing below runs.
        ' The function then ends with its default False and leaves ErrorMessage unchanged, while
        ' the cargo items removed above stay deleted.
        If objOrderBill.LoadFromDB(lMyOrderBillID) Then
            Dim lOMSOrderID As Integer
            Dim strOrderBillCode As String
            Dim strQuoteNo As String
            ' These values are read before Delete so they can still be used for the OMS log and
            ' the quote reset afterwards.
            lOMSOrderID = objOrderBill.OMSLSOrderID
            strOrderBillCode = objOrderBill.OrderBillCode
            strQuoteNo = objOrderBill.QuotoNo
            ' SvcOrderBill.Delete removes the order itself. The node delete, the back-reference
            ' reset, the logs and the quote reset follow only when it reports success. None of
            ' their own results are checked.
            If objOrderBill.Delete(lMyOrderBillID) = True Then
                ' Every SvcOrderNode row for the order is removed in one SQL statement, matched by
                ' OrderBillID alone.
                G_objService.DB_ExecUpdateSQL("Delete SvcOrderNode Where OrderBillID=" & lMyOrderBillID)
                ' Other orders whose MOut3ID points at this one are reset to -1. This happens only
                ' when the ID is greater than 1.
                G_objService.DB_ExecUpdateSQL("Update SvcOrderBill Set MOut3ID=-1 where MOut3ID>1 And  MOut3ID=" & lMyOrderBillID)
                ' The TMS log keeps the order code and ID even though the order row is gone,
                ' because both were read before the delete.
                G_MakeLogTMS(G_objService, SysLogType.Log_TMS_OrderBill, "订单删除！订单流水=" & strOrderBillCode & "(ID=" & lMyOrderBillID & ")", lMyOrderBillID)
                ' The OMS log is written only for an order linked to an OMS order, that is, one
                ' whose OMSLSOrderID was above zero when it was loaded.
                If lOMSOrderID > 0 Then
                    OMSLog(G_objService, lOMSOrderID, "托单编号:" & strOrderBillCode & "被删除！")
                End If
                If strQuoteNo.Length > 0 Then
                    ' Sets BidFlag back to 0 on the quote the order came from, matched by QuoteNo
                    ' with single quotes doubled.
                    G_objService.DB_ExecUpdateSQL("Update FRMQuote set BidFlag=0 where QuoteNo='" & strQuoteNo.Replace("'", "''") & "'")
                End If
                Delete = True
            Else
                ' The order's own delete failed, so its ErrorMessage is passed up. The cargo items
                ' deleted earlier are not restored, and the nodes, references and quote are left
                ' as they were.
                ErrorMessage = objOrderBill.ErrorMessage
                Delete = False
            End If
        Else
        End If

    End Function
#End Region
    ''' <summary>
    ''' The process and truck bill IDs are not passed on; -1 goes to the log in their place.
    ''' </summary>
    Sub MakeG_MakeLogTMSOrderBill(ByVal G_objService As SysServer, ByVal strMsg As String, ByVal lMyOrderBillID As Integer,
                     ByVal lMyTrkCarBillID As Integer, ByVal lTrkProcessID As Integer, ByVal lTrkTruckBillID As Integer)
        ' The G_objService parameter hides the instance member of the same name. The log therefore
        ' goes through the service object the caller passes, not through this bill's own service.
        ' lMyTrkCarBillID is the only ID besides the order ID that reaches the log.
        G_MakeLogTMS(G_objService, SysLogType.Log_TMS_OrderBill, strMsg, lMyOrderBillID, lMyTrkCarBillID, -1, -1)
    End Sub
#Region "12. 下单生成报价费用"
    ''' <summary>
    ''' Creates one fee record per price item in the fee template of the order's CusAgentNo. A
    ''' positive lMyUnit replaces each item's unit, and its amount becomes UnitPrice times lMyUnit.
    ''' A negative or zero lMyUnit keeps the template's amounts.
    ''' </summary>
    Public Function GenerateOrderBillFee(ByVal lMyOrderBillID As Integer, ByVal lMyUnit As Decimal) As Boolean
        '原下单生成费用
        Dim strSQL As String
        strSQL = ""
        ' FunMakeFee loads the fee template and exposes its lines as PriceFeeItems. This method
        ' only reads those items and builds one FinFee per item from them.
        Dim objFee As New FunMakeFee
        objFee.SetService(Me.G_objService)
        Dim strCustomerNo As String
        Dim strSubCustomerNo As String
        strCustomerNo = ""
        strSubCustomerNo = ""
        ' The order is joined to its order customer to get the template key, CusAgentNo, and the
        ' optional SubCustomerNo. Because the join is inner, an order with no matching
        ' SvcOrderCustomer row returns no row and is reported as not found.
        strSQL = "select     "
        strSQL = strSQL & vbCrLf & "    CusAgentNo"
        strSQL = strSQL & vbCrLf & "    ,SubCustomerNo"
        strSQL = strSQL & vbCrLf & "From"
        strSQL = strSQL & vbCrLf & "    SvcOrderBill Inner Join SvcOrderCustomer On SvcOrderBill.OrderCustomerID = SvcOrderCustomer.OrderCustomerID"
        strSQL = strSQL & vbCrLf & "where"
        strSQL = strSQL & vbCrLf & "    OrderBillID=" & lMyOrderBillID
        Dim objDT As DataTable
        objDT = G_objService.DB_ExecSelectSQLTable(strSQL)
        If objDT.Rows.Count > 0 Then
            strCustomerNo = G_objService.SB_MyTrim(objDT.Rows(0).Item("CusAgentNo"))
            ' Both values are trimmed. An empty SubCustomerNo means each fee keeps the fee object
            ' from its template item.
            strSubCustomerNo = G_objService.SB_MyTrim(objDT.Rows(0).Item("SubCustomerNo"))
        Else
            ErrorMessage = "找不到订单"
            Return False
        End If
        ' With no CusAgentNo on the order customer there is no template to load, so the method
        ' stops before writing any fee.
        If strCustomerNo = "" Then
            ErrorMessage = "未找到订单下费用模板"
            Return False
        End If
        ' The template comes from the private fee group of CusAgentNo, with the order ID and 0
        ' passed along. If the load fails, the method returns False with FunMakeFee's message, and
        ' no fee is written.
        If objFee.LoadFromFMSFeeGroup(strCustomerNo, AWSysBase.SysConst.SvcTabShareTypeConstants.CONTROL_SHARE_PRIVATE, lMyOrderBillID, 0) = False Then
            ErrorMessage = objFee.ErrorMessage
            Return False
        End If
        ' One FinFee object serves every template item. ClearData at the top of each pass wipes
        ' the previous item's values, so nothing carries over from one fee to the next, not even
        ' after an item is skipped with Continue For.
        Dim objFinFeeMain As FinFee
        objFinFeeMain = New FinFee
        objFinFeeMain.SetService(G_objService)
        Dim iPos As Integer
        ' An empty template, with a Count of 0, runs no pass. The method then returns True without
        ' writing any fee.
        For iPos = 0 To objFee.PriceFeeItems.Count - 1
            objFinFeeMain.ClearData()
            objFinFeeMain.Obj_Acc.OrderBillID = lMyOrderBillID
            objFinFeeMain.Obj_Fee.OrderBillID = lMyOrderBillID
            ' Each fee is built in two parts, Obj_Acc and Obj_Fee. Most template fields below are
            ' copied into both so that they match. A few go to only one side: FeePayType and
            ' ClassNo go to Obj_Fee, while the tax figures, UnitType and Costcenter go to Obj_Acc.
            objFinFeeMain.Obj_Acc.InnerType = 100 'AWFEE_ACC_OBL
            ' A negative value on a template item means not set, and the FinFee default is kept.
            ' The same rule applies to every >= 0 check below.
            If objFee.PriceFeeItems(iPos).FeeObjectNo >= 0 Then
                ' A sub-customer on the order takes the place of the template's fee object for
                ' every item.
                If strSubCustomerNo.Length > 0 Then
                    objFinFeeMain.Obj_Acc.FeeObjectNo = strSubCustomerNo
                    objFinFeeMain.Obj_Fee.FeeObjectNo = strSubCustomerNo
                Else
                    objFinFeeMain.Obj_Acc.FeeObjectNo = objFee.PriceFeeItems(iPos).FeeObjectNo
                    objFinFeeMain.Obj_Fee.FeeObjectNo = objFee.PriceFeeItems(iPos).FeeObjectNo
                End If
            End If
            If objFee.PriceFeeItems(iPos).FeeTypeNo >= 0 Then
                objFinFeeMain.Obj_Acc.FeeTypeNo = objFee.PriceFeeItems(iPos).FeeTypeNo
                objFinFeeMain.Obj_Fee.FeeTypeNo = objFee.PriceFeeItems(iPos).FeeTypeNo
            End If
            If objFee.PriceFeeItems(iPos).UnitPrice >= 0 Then
                objFinFeeMain.Obj_Acc.UnitPrice = objFee.PriceFeeItems(iPos).UnitPrice
                objFinFeeMain.Obj_Fee.UnitPrice = objFee.PriceFeeItems(iPos).UnitPrice
            End If
            If objFee.PriceFeeItems(iPos).Unit >= 0 Then
                objFinFeeMain.Obj_Acc.Unit = objFee.PriceFeeItems(iPos).Unit
                objFinFeeMain.Obj_Fee.Unit = objFee.PriceFeeItems(iPos).Unit
            End If
            If objFee.PriceFeeItems(iPos).FeeAmount >= 0 Then
                ' FormatNumber produces a two-decimal value that is assigned to the amount fields.
                ' For example, a template amount of 7 is stored as 7.00.
                objFinFeeMain.Obj_Acc.TotalFeeAmount = FormatNumber(objFee.PriceFeeItems(iPos).FeeAmount, 2)
                objFinFeeMain.Obj_Fee.FeeAmount = FormatNumber(objFee.PriceFeeItems(iPos).FeeAmount, 2)
            End If
            ' Example: UnitPrice 3.5 and lMyUnit 12 give a unit of 12 and an amount of 42.00,
            ' replacing the template amount set above.
            If lMyUnit > 0 Then '手工输入重量
                ' For per-kilogram items, the item is skipped unless the template's own Unit lies
                ' from StkFromDayCount up to, but not including, StkToDayCount. lMyUnit itself is
                ' not tested against that range.
                If objFee.PriceFeeItems(iPos).UnitType = AWSysBase.SysConst.SvcUnitTypeConstants.AWUNIT_KG Then
                    ' Continue For moves on to the next item without saving, so a skipped
                    ' per-kilogram item produces no fee. For example, with a range of 0 to 100, a
                    ' template Unit of 100 is skipped because the upper bound is excluded, while a
                    ' Unit of 99 goes ahead with lMyUnit.
                    If objFee.PriceFeeItems(iPos).Unit < objFee.PriceFeeItems(iPos).StkFromDayCount Then Continue For
                    If objFee.PriceFeeItems(iPos).Unit >= objFee.PriceFeeItems(iPos).StkToDayCount Then Continue For
                End If
                ' Only the unit and the amount are replaced. Unit price, fee type and fee object
                ' keep the values copied from the template, and the tax step below works from this
                ' new amount.
                objFinFeeMain.Obj_Acc.Unit = lMyUnit
                objFinFeeMain.Obj_Fee.Unit = lMyUnit
                objFinFeeMain.Obj_Acc.TotalFeeAmount = FormatNumber(objFee.PriceFeeItems(iPos).UnitPrice * lMyUnit, 2)
                objFinFeeMain.Obj_Fee.FeeAmount = FormatNumber(objFee.PriceFeeItems(iPos).UnitPrice * lMyUnit, 2)
            End If
            If objFee.PriceFeeItems(iPos).CurrencyType >= 0 Then
                objFinFeeMain.Obj_Acc.CurrencyType = objFee.PriceFeeItems(iPos).CurrencyType
                objFinFeeMain.Obj_Fee.CurrencyType = objFee.PriceFeeItems(iPos).CurrencyType
            End If
            If objFee.PriceFeeItems(iPos).AccountType >= 0 Then
                objFinFeeMain.Obj_Acc.AccountType = objFee.PriceFeeItems(iPos).AccountType
                objFinFeeMain.Obj_Fee.AccountType = objFee.PriceFeeItems(iPos).AccountType
            End If
            ' A string's Length is never negative, so the template note is copied for every item,
            ' including an empty note.
            If objFee.PriceFeeItems(iPos).FeeNote.Length >= 0 Then
                objFinFeeMain.Obj_Acc.AccountNote = objFee.PriceFeeItems(iPos).FeeNote
                objFinFeeMain.Obj_Fee.FeeNote = objFee.PriceFeeItems(iPos).FeeNote
            End If
            If objFee.PriceFeeItems(iPos).FeePayType >= 0 Then
                objFinFeeMain.Obj_Fee.FeePayType = objFee.PriceFeeItems(iPos).FeePayType
            End If
            ' The same holds for ClassNo, which is copied to Obj_Fee only.
            If objFee.PriceFeeItems(iPos).ClassNo.Length >= 0 Then
                objFinFeeMain.Obj_Fee.ClassNo = objFee.PriceFeeItems(iPos).ClassNo
            End If

            ' Tax is taken out of the gross amount, with the item's TaxAmount used as a rate in
            ' thousandths. For example, TaxAmount 1060 and a fee of 106.00 give TotalTaxAmount 106
            ' / 1.06 = 100.00 and Obj_Acc.TaxAmount 106.00 - 100.00 = 6.00. The same field is also
            ' stored as TaxRateType. A TaxAmount of zero or below leaves all tax fields at their
            ' FinFee defaults.
            If objFee.PriceFeeItems(iPos).TaxAmount > 0 Then
                objFinFeeMain.Obj_Acc.TaxRateType = objFee.PriceFeeItems(iPos).TaxAmount
                objFinFeeMain.Obj_Acc.TotalTaxAmount = FormatNumber(objFinFeeMain.Obj_Acc.TotalFeeAmount / (objFee.PriceFeeItems(iPos).TaxAmount / 1000), 2)
                If objFee.PriceFeeItems(iPos).TaxAmount >= 0 Then
                    objFinFeeMain.Obj_Acc.TaxAmount = FormatNumber(objFinFeeMain.Obj_Acc.TotalFeeAmount - objFinFeeMain.Obj_Acc.TotalTaxAmount, 2)
                End If
            End If
            ' UnitType is copied only when it is above zero, and only to Obj_Acc.
            If objFee.PriceFeeItems(iPos).UnitType > 0 Then
                objFinFeeMain.Obj_Acc.UnitType = objFee.PriceFeeItems(iPos).UnitType
            End If
            If objFee.PriceFeeItems(iPos).CreditDebitType >= 0 Then
                objFinFeeMain.Obj_Acc.CreditDebitType = objFee.PriceFeeItems(iPos).CreditDebitType
                objFinFeeMain.Obj_Fee.CreditDebitType = objFee.PriceFeeItems(iPos).CreditDebitType
            End If
            If objFee.PriceFeeItems(iPos).ProfitCenterNo.Length >= 0 Then
                objFinFeeMain.Obj_Acc.Costcenter = objFee.PriceFeeItems(iPos).ProfitCenterNo
            End If
            ' ExternalAuthority is set to 1 on every account record made by this method, whatever
            ' the template says.
            objFinFeeMain.Obj_Acc.ExternalAuthority = 1 'AWFIN_SET_ExternalYes
            '取汇率
            If FinFee.GetExchRate(G_objService, 0, objFee.PriceFeeItems(iPos).CurrencyType, Now(), G_objService.LG_GetParaStr(100)) >= 0 Then
                objFinFeeMain.Obj_Acc.ExchangeRate = FinFee.GetExchRate(G_objService, 0, objFee.PriceFeeItems(iPos).CurrencyType, Now(), G_objService.LG_GetParaStr(100))
            End If
            ' Costcenter is given the same template value a second time, so the result equals the
            ' assignment above.
            If objFee.PriceFeeItems(iPos).ProfitCenterNo.Length >= 0 Then
                objFinFeeMain.Obj_Acc.Costcenter = objFee.PriceFeeItems(iPos).ProfitCenterNo
            End If
            ' Only a FinFee still in the new state gets the audit stamps and the completeness
            ' check. In any other state it is saved as it stands, and a failed save there is
            ' ignored, so the loop goes on to the next item.
            If objFinFeeMain.Obj_Acc.ObjStatus <> SysObjStatusConstants.AWOBJ_STATUS_NEW Then
                If objFinFeeMain.SaveToDBNew = True Then
                Else

                End If
            Else
                '修正
                objFinFeeMain.Obj_Acc.LatestDate = Now()
                objFinFeeMain.Obj_Acc.LatestPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
                objFinFeeMain.Obj_Acc.MakingDate = Now()
                ' MakingPersonNo gets the fixed text System on both parts, while LatestPersonNo
                ' holds the logged-in member.
                objFinFeeMain.Obj_Acc.MakingPersonNo = "System"
                objFinFeeMain.Obj_Acc.DepartmentNo = G_objService.LG_GetParaStr(100)

                objFinFeeMain.Obj_Fee.LatestDate = Now()
                objFinFeeMain.Obj_Fee.LatestPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
                objFinFeeMain.Obj_Fee.MakingDate = Now()
                objFinFeeMain.Obj_Fee.MakingPersonNo = "System"
                objFinFeeMain.Obj_Fee.DepartmentNo = G_objService.LG_GetParaStr(100)
                ' An item with a zero amount, no fee object or no fee type stops the whole run and
                ' returns False. Fees already saved for earlier items stay saved.
                If objFinFeeMain.Obj_Acc.TotalFeeAmount <> 0 And Len(objFinFeeMain.Obj_Acc.FeeObjectNo) > 0 And Len(objFinFeeMain.Obj_Acc.FeeTypeNo) > 0 Then
                    If objFinFeeMain.SaveToDBNew = True Then
                    Else
                        ErrorMessage = objFinFeeMain.ErrorMessage
                        Return False
                    End If
                Else
                    ErrorMessage = "费用生成失败。"
                    Return False
                End If
            End If
        Next
        ' This point is reached only when every item was saved, skipped as out of range, or saved
        ' in the non-new branch.
        Return True
    End Function

#End Region
    '12.0 汇总计数
    Sub MakeTotal(ByVal lMyOrderBillID As Integer)
        ' IDs below 1, or an order that cannot be loaded, are ignored with no error.
        If lMyOrderBillID < 1 Then Exit Sub
        ' Recomputes the quantity figures. Cargo sums go to the order's main quantity row.
        ' Stock-site figures go to its sub quantity row and to ConQtyCount. For an OMS-linked
        ' order, totals over all orders of that OMS order go to OMSLSOrder. Nothing is returned,
        ' and no update result is checked.
        Dim objOrderBill As New SvcOrderBill
        objOrderBill.SetService(Me.G_objService)
        Dim strSQL As String
        strSQL = ""
        If objOrderBill.LoadFromDB(lMyOrderBillID) = True Then
            ' SUM with no GROUP BY always returns one row, so the EOF test below always passes.
            ' When the order has no cargo, the sums come back empty and are passed through
            ' SB_MyVal before they are written.
            strSQL = "Select SUM(CargoItemQty) AS TotalQty,SUM(CargoItemWT) AS TotalWT, SUM(CargoItemVol) AS TotalVol From TrkCargoItem Where TrkCargoItem.OrderBillID=" & lMyOrderBillID
            Dim objRS As ADODB.Recordset
            objRS = G_objService.DB_ExecSelectSQL(strSQL)
            If objRS.EOF = False Then
                ' The three sums overwrite QuantityCount, WeightCount and VolumnCount on the main
                ' quantity row, found by OrderQuantityID. For example, two items of 10 and 15
                ' pieces give a QuantityCount of 25.
                strSQL = "Update SvcOrderQuantity Set QuantityCount=" & G_objService.SB_MyVal(objRS.Fields("TotalQty").Value) & ",WeightCount=" & G_objService.SB_MyVal(objRS.Fields("TotalWT").Value) & ",VolumnCount=" & G_objService.SB_MyVal(objRS.Fields("TotalVol").Value) & " Where OrderQuantityID=" & objOrderBill.OrderQuantityID

                G_objService.DB_ExecUpdateSQL(strSQL)
            End If
            '-所有出库
            strSQL = "Select * From TrkStock Where (OrderBillID=" & lMyOrderBillID & ") And (TrkStock.StockSiteNo='" & G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShen) & "' Or TrkStock.StockSiteNo='" & G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShou) & "')"
            objRS = G_objService.DB_ExecSelectSQL(strSQL)
            Do While objRS.EOF = False
                If G_objService.SB_MyTrim(objRS.Fields("StockSiteNo").Value) = G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShen) Then
                    strSQL = "Update SvcOrderQuantity Set QuantityCount=" & G_objService.SB_MyVal(objRS.Fields("StockOutQty").Value) & ",WeightCount=" & G_objService.SB_MyVal(objRS.Fields("StockOutWT").Value) & ",VolumnCount=" & G_objService.SB_MyVal(objRS.Fields("StockOutVol").Value) & " Where OrderQuantityID=" & objOrderBill.OrderSubQtyID
                    G_objService.DB_ExecUpdateSQL(strSQL)
                End If
                ' The two tests are separate Ifs. If the two system settings held the same value,
                ' one row would match both and run both updates.
                If G_objService.SB_MyTrim(objRS.Fields("StockSiteNo").Value) = G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShou) Then
                    strSQL = "Update SvcOrderQuantity Set ConQtyCount=" & G_objService.SB_MyVal(objRS.Fields("StockInQty").Value) & " Where OrderQuantityID=" & objOrderBill.OrderQuantityID
                    G_objService.DB_ExecUpdateSQL(strSQL)
                End If

                objRS.MoveNext()
            Loop
            ' This runs after the stock-out update and writes to the same sub quantity row. When
            ' an inbound row exists, its net figures are the ones left.
            strSQL = "Select * From TrkStock Where  StockSiteType=" & SysStockSiteTypeConstants.AWSTOCK_TYPE_STKIN & " And OrderBillID= " & objOrderBill.OrderBillID
            Dim objDTStock As DataTable
            objDTStock = G_objService.DB_ExecSelectSQLTable(strSQL)
            If objDTStock.Rows.Count > 0 Then
                ' This repeats the type test of the query on the trimmed column value before the
                ' net update is built.
                If G_objService.SB_MyTrim(objDTStock.Rows(0).Item("StockSiteType")) = SysStockSiteTypeConstants.AWSTOCK_TYPE_STKIN Then
                    strSQL = ""
                    strSQL = strSQL & vbCrLf & "Update "
                    strSQL = strSQL & vbCrLf & "	SvcOrderQuantity "
                    strSQL = strSQL & vbCrLf & "Set"
                    ' Net figure = in minus bad minus small. Example: StockInQty 100,
                    ' StockBadInQty 3 and StockSmallQty 2 give a QuantityCount of 97. Only the
                    ' first inbound row is used.
                    strSQL = strSQL & vbCrLf & "	QuantityCount=" & G_objService.SB_MyVal(objDTStock.Rows(0).Item("StockInQty")) - G_objService.SB_MyVal(objDTStock.Rows(0).Item("StockBadInQty")) - G_objService.SB_MyVal(objDTStock.Rows(0).Item("StockSmallQty"))
                    strSQL = strSQL & vbCrLf & "	,WeightCount=" & G_objService.SB_MyVal(objDTStock.Rows(0).Item("StockInWT")) - G_objService.SB_MyVal(objDTStock.Rows(0).Item("StockBadInWT")) - G_objService.SB_MyVal(objDTStock.Rows(0).Item("StockSmallWT"))
                    strSQL = strSQL & vbCrLf & "	,VolumnCount=" & G_objService.SB_MyVal(objDTStock.Rows(0).Item("StockInVol")) - G_objService.SB_MyVal(objDTStock.Rows(0).Item("StockBadInVol")) - G_objService.SB_MyVal(objDTStock.Rows(0).Item("StockSmallVol"))
                    strSQL = strSQL & vbCrLf & "Where "
                    strSQL = strSQL & vbCrLf & "	SvcOrderQuantity.OrderQuantityID=" & objOrderBill.OrderSubQtyID
                    G_objService.DB_ExecUpdateSQL(strSQL)
                End If
            End If

            '-OMSLSOrder汇总同步更新
            If objOrderBill.OMSLSOrderID > 0 Then
                Dim strSQLU As String = ""
                Dim dtOMSLSOrder As DataTable = Nothing
                '-总件数以提货单为准总托数,总重量，总方
                strSQL = ""
                strSQL += vbCrLf & " Select "
                ' ISNULL turns the empty-set SUM into 0, and an aggregate with no GROUP BY always
                ' returns one row. So the update runs even when no cargo exists.
                strSQL += vbCrLf & " 	ISNULL(SUM(TrkCargoItem.CargoItemQty),0) As 'CargoItemQty',"
                strSQL += vbCrLf & " 	ISNULL(SUM(TrkCargoItem.CargoItemWT),0) As 'CargoItemWT',"
                strSQL += vbCrLf & " 	ISNULL(SUM(TrkCargoItem.CargoItemVol),0) As 'CargoItemVol',"
                strSQL += vbCrLf & " 	ISNULL(SUM(TrkCargoItem.CargoItemSignQty),0) As 'CargoItemSignQty',"
                strSQL += vbCrLf & " 	ISNULL(SUM(TrkCargoItem.CargoItemSignWT),0) As 'CargoItemSignWT',"
                strSQL += vbCrLf & " 	ISNULL(SUM(TrkCargoItem.CargoItemSignVol),0) As 'CargoItemSignVol'"
                strSQL += vbCrLf & " From "
                strSQL += vbCrLf & " 	SvcOrderBill Inner Join TrkCargoItem On SvcOrderBill.OrderBillID = TrkCargoItem.OrderBillID"
                strSQL += vbCrLf & " Where "
                strSQL += vbCrLf & " 	SvcOrderBill.OMSLSOrderID=" & objOrderBill.OMSLSOrderID
                dtOMSLSOrder = G_objService.DB_ExecSelectSQLTable(strSQL)
                If dtOMSLSOrder.Rows.Count > 0 Then
                    strSQLU = ""
                    strSQLU += vbCrLf & "Update "
                    strSQLU += vbCrLf & "	OMSLSOrder"
                    strSQLU += vbCrLf & "Set"
                    ' QtyCount, WtCount and VolCount take the summed cargo figures. RcvQtyCount
                    ' takes the summed signed quantity.
                    strSQLU += vbCrLf & "	QtyCount=" & G_objService.SB_MyVal(dtOMSLSOrder.Rows(0).Item("CargoItemQty"))
                    strSQLU += vbCrLf & "	,WtCount=" & G_objService.SB_MyVal(dtOMSLSOrder.Rows(0).Item("CargoItemWT"))
                    strSQLU += vbCrLf & "	,VolCount=" & G_objService.SB_MyVal(dtOMSLSOrder.Rows(0).Item("CargoItemVol"))
                    strSQLU += vbCrLf & "	,RcvQtyCount=" & G_objService.SB_MyVal(dtOMSLSOrder.Rows(0).Item("CargoItemSignQty"))
                    strSQLU += vbCrLf & "Where "
                    strSQLU += vbCrLf & "	OMSLSOrderID=" & objOrderBill.OMSLSOrderID

                    G_objService.DB_ExecUpdateSQL(strSQLU)
                End If
            End If


        End If
    End Sub
#Region "12.0 单据状态-1 订单受理"
    ''' <summary>
    ''' Acceptance needs at least one cargo row, whatever its quantity, and a non-empty ShipperNo on
    ''' the order's shipper. It is refused once the order has reached pickup packing.
    ''' </summary>
    Public Function MakeStatusCommit(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select"
        strSQL = strSQL & vbCrLf & vbTab & "SvcOrderBill.OrderBillID,SvcOrderBill.StatusOrderBillType,SvcOrderShipper.ShipperNo"
        strSQL = strSQL & vbCrLf & "From "
        strSQL = strSQL & vbCrLf & vbTab & "SvcOrderBill Inner Join SvcOrderShipper on SvcOrderBill.OrderShipperID=SvcOrderShipper.OrderShipperID"
        ' The order ID sits in the join condition, so no row comes back when the order or its
        ' shipper record is missing.
        strSQL = strSQL & vbCrLf & vbTab & "And SvcOrderBill.OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        ' The shipper row is fetched first but checked only after the cargo test. An order with no
        ' cargo therefore gets the no-cargo message, even when the order itself does not exist.
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        '检查是否含有提货件数
        strSQL = "select TrkCargoItem.CargoItemQty,TrkCargoItem.TrkCargoItemID fr from TrkCargoItem where OrderBillID=" & lMyOrderBillID
        Dim dt As DataTable
        dt = G_objService.DB_ExecSelectSQLTable(strSQL)
        If dt.Rows.Count <= 0 Then
            ErrorMessage = "订单下无货物，无法受理"
            Return False
        End If

        If objRS.EOF = False Then
            If G_objService.SB_MyTrim(objRS.Fields("ShipperNo").Value) = "" Then

                ErrorMessage = "订单错误，提货地址为空，无法受理"
                Return False
            End If
            ' Acceptance stays open for any status below OrderPickStowage. Accepting an order that
            ' is already accepted is allowed, and it writes another order node and, when given,
            ' another trace.
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderPickStowage Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Dim objOrderNode As New SvcOrderNode
            objOrderNode.SetService(G_objService)
            ' The order node is saved before the status update, so it stays even if the update
            ' fails.
            objOrderNode.MakeEachSave(lMyOrderBillID, -1, 2, Now(), "")
            ' Like every status step, the new status goes through SubMakeOrderBillStatusChg, which
            ' writes the status and the TMS log. Its result becomes the result of this method.
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderAcptCommit, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
#Region "12.0 单据状态-5 提货装车"
    ''' <summary>
    ''' Unlike the other status steps, this one takes no trace argument and writes no trace.
    ''' </summary>
    Public Function MakeStatusPickStowage(ByVal lMyOrderBillID As Integer) As Boolean
        Dim strSQL As String
        ' Only StatusOrderBillType is read. If no row matches the ID, the method returns False
        ' with the load-error message.
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            ' Pattern shared by every status step: the move is refused once the current status has
            ' reached the next status after the target. Re-applying the target status, or jumping
            ' to it from any earlier status, is allowed.
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderPickDepart Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderPickStowage, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
#Region "12.0 单据状态-10 提货发车"
    ''' <summary>
    ''' Pickup departure is allowed from any status below OrderPickArri. When a trace is given, it
    ''' is saved with the status read before the change, then the status moves to OrderPickDepart.
    ''' </summary>
    Public Function MakeStatusPickDepart(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderPickArri Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderPickDepart, "", False)

        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
#Region "12.0 单据状态-15  提货到达"
    ''' <summary>
    ''' Pickup arrival is refused once the status reaches OrderPickLoad. A missing order row gives
    ''' the same load-error message as every other step.
    ''' </summary>
    Public Function MakeStatusPickArri(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderPickLoad Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderPickArri, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If

    End Function
#End Region
#Region "12.0 单据状态-20 提货装货"
    ''' <summary>
    ''' Pickup loading is refused from OrderPickOver on. The trace, when given, is written before
    ''' the status update, so it stays even if the update fails.
    ''' </summary>
    Public Function MakeStatusPickLoad(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderPickOver Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderPickLoad, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If

    End Function
#End Region
#Region "12.0 单据状态-25 完成提货"
    ''' <summary>
    ''' Finishing pickup is refused from OrderPickStkIn on. Unlike the steps around it, this step
    ''' also writes to SvcOrderStock before changing the status.
    ''' </summary>
    Public Function MakeStatusPickOver(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderPickStkIn Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            ' StockDate is stamped with the server's current time before the status changes. It
            ' stays set even if the status update fails.
            strSQL = "Update SvcOrderStock Set StockDate='" & G_objService.SB_GetTimeNow & "' From SvcOrderBill,SvcOrderStock Where SvcOrderBill.OrderStockID=SvcOrderStock.OrderStockID And SvcOrderBill.OrderBillID=" & lMyOrderBillID
            ' The update joins SvcOrderBill to SvcOrderStock through OrderStockID. An order with
            ' no stock row updates nothing, and the step still goes on.
            G_objService.DB_ExecUpdateSQL(strSQL)
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderPickOver, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If

    End Function
#End Region
#Region "12.0 单据状态-30 入提货库"
    ''' <summary>
    ''' Entering the pickup store is refused from OrderLongStowage on. No stock or quantity figure
    ''' is checked before the move; only the current status matters.
    ''' </summary>
    Public Function MakeStatusPickStkIn(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderLongStowage Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderPickStkIn, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If

    End Function
#End Region
#Region "12.0 单据状态-35 长途装车"
    ''' <summary>
    ''' Long-haul loading is refused once OrderLongDepart is reached. A trace, when given, records
    ''' the status the order had before loading.
    ''' </summary>
    Public Function MakeStatusLongStowage(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderLongDepart Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderLongStowage, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
#Region "12.0 单据状态-40 长途发车"
    ''' <summary>
    ''' Long-haul departure is refused from OrderTransArri on, not from any long-haul arrival
    ''' status.
    ''' </summary>
    Public Function MakeStatusLongDepart(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderTransArri Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderLongDepart, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
#Region "12.0 单据状态-45 中转到达"
    ''' <summary>
    ''' Transit arrival is refused once OrderTransStowage is reached. In SubMakeOrderBillStatusChg
    ''' it is the last status with its own case value before the transit loading and departure
    ''' cases.
    ''' </summary>
    Public Function MakeStatusTransArri(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderTransStowage Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderTransArri, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If

    End Function
#End Region
#Region "12.0 单据状态-50 中转装货"
    ''' <summary>
    ''' Transit loading is refused from OrderTransDepart on.
    ''' </summary>
    Public Function MakeStatusTransStowage(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderTransDepart Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderTransStowage, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
#Region "12.0 单据状态-55 中转发车"
    ''' <summary>
    ''' Transit departure is refused from OrderLongArriPart on.
    ''' </summary>
    Public Function MakeStatusTransDepart(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderLongArriPart Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderTransDepart, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If

    End Function
#End Region
#Region "12.0 单据状态-63 长途部分到达"
    ''' <summary>
    ''' Partial long-haul arrival is refused from OrderSendStkIn on. This is the same bound that
    ''' MakeStatusSendStkIn uses for itself.
    ''' </summary>
    Public Function MakeStatusLongArriPart(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderSendStkIn Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderLongArriPart, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If

    End Function
#End Region
#Region "12.0 单据状态-65 长途全部到达"
    ''' <summary>
    ''' Full long-haul arrival is refused from OrderSendStowage on, a later bound than the
    ''' OrderSendStkIn used by MakeStatusLongArriPart.
    ''' </summary>
    Public Function MakeStatusLongArriAll(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderSendStowage Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderLongArriAll, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
#Region "12.0 单据状态-70 入配送库"
    ''' <summary>
    ''' Unlike most steps, the bound here is the target status itself. An order already at
    ''' OrderSendStkIn is refused a second time, and so is any later status.
    ''' </summary>
    Public Function MakeStatusSendStkIn(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean

        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderSendStkIn Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderSendStkIn, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
#Region "12.0 单据状态-75 派送装车"
    Public Function MakeStatusSendStowage(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)

        '查询是否有跟踪经过运抵站，如下无，则不可装车
        strSQL = "select TrkTraceID from TrkTrace where CurrOBLStatus=" & SysConst.TMSOrderStatus.OrderArriStn & " and OrderBillID=" & lMyOrderBillID
        Dim dtTrackning As DataTable
        dtTrackning = G_objService.DB_ExecSelectSQLTable(strSQL)
        If dtTrackning.Rows.Count < 1 Then
            ErrorMessage = "订单跟踪信息中未查询到跟踪,不可操作!"
            Return False
        End If

        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderSendDepart Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderSendStowage, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
#Region "12.0 单据状态-80 派送发车"
    ''' <summary>
    ''' Delivery departure is refused from OrderSendArri on.
    ''' </summary>
    Public Function MakeStatusSendDepart(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderSendArri Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderSendDepart, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
#Region "12.0 单据状态-85 派送到达"
    ''' <summary>
    ''' Delivery arrival is refused once OrderSendUnload is reached.
    ''' </summary>
    Public Function MakeStatusSendArri(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderSendUnload Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderSendArri, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
#Region "12.0 单据状态-90 派送卸货"
    ''' <summary>
    ''' Delivery unloading is refused from OrderSendUnloadOver on.
    ''' </summary>
    Public Function MakeStatusSendUnload(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderSendUnloadOver Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderSendUnload, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
#Region "12.0 单据状态-100 完成送货"
    ''' <summary>
    ''' Finishing delivery is refused from OrderSendSignPart on. Like finishing pickup, it stamps
    ''' SvcOrderStock before the status update.
    ''' </summary>
    Public Function MakeStatusSendUnloadOver(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderSendSignPart Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            ' StockOutDate is stamped before the status changes and stays set even if the status
            ' update fails.
            strSQL = "Update SvcOrderStock Set StockOutDate='" & G_objService.SB_GetTimeNow & "' From SvcOrderBill,SvcOrderStock Where SvcOrderBill.OrderStockID=SvcOrderStock.OrderStockID And SvcOrderBill.OrderBillID=" & lMyOrderBillID
            ' The update is joined through OrderStockID in the same way as the StockDate update,
            ' so an order with no stock row leaves nothing stamped.
            G_objService.DB_ExecUpdateSQL(strSQL)
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderSendUnloadOver, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
#Region "12.0 单据状态-105 部分签收"
    ''' <summary>
    ''' The bound is the target status itself. An order already partly signed is refused, so partial
    ''' signing can be recorded only once.
    ''' </summary>
    Public Function MakeStatusSendSignPart(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderSendSignPart Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderSendSignPart, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
#Region "12.0 单据状态-110 完全签收"
    ''' <summary>
    ''' Full signing runs three checks in this order: the urgent-fee query, the trace, then the
    ''' status. The first one that fails sets the message.
    ''' </summary>
    Public Function MakeStatusSendSignAll(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String, strSQL1 As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)

        '查询是否有跟踪经过签收，如下无，则不可操作
        strSQL = "select TrkTraceID from TrkTrace where CurrOBLStatus=" & SysConst.TMSOrderStatus.OrderSendSignAll & " and OrderBillID=" & lMyOrderBillID
        Dim dtTrackning As DataTable
        dtTrackning = G_objService.DB_ExecSelectSQLTable(strSQL)
        ' Rows come back only when the order has SingleType 0, or SingleType 2 with a fee whose
        ' type name contains 加急. An order with any other SingleType is always refused here. The
        ' left joins let a SingleType 0 order pass even with no fees.
        strSQL1 = "select SvcOrderBill.OrderBillID from SvcOrderBill"
        strSQL1 += " left join SvcAccount on SvcOrderBill.OrderBillID=SvcAccount.OrderBillID "
        strSQL1 += " left join MTFeeType on SvcAccount.FeeTypeNo=MTFeeType.FeeTypeNo "
        strSQL1 += " where ((MTFeeType.FeeTypeNameC like '%加急%' and SingleType=2) or SingleType=0) and SvcOrderBill.orderbillid= " & lMyOrderBillID
        Dim dtUrgent As DataTable
        dtUrgent = G_objService.DB_ExecSelectSQLTable(strSQL1)
        ' This urgent-fee check runs before the trace check, so its message is the one shown when
        ' both fail.
        If dtUrgent.Rows.Count <= 0 Then
            ErrorMessage = "加急订单未添加加急费用，不能签收"
            Return False
        End If
        ' A trace carrying OrderSendSignAll must already exist for the order. Traces from
        ' SubMakeTrace carry the status held before a change, so the trace has to come from an
        ' earlier step or from elsewhere.
        If dtTrackning.Rows.Count < 1 Then
            ErrorMessage = "订单跟踪信息中未查询到跟踪,不可操作!"
            Return False
        End If
        If objRS.EOF = False Then
            ' The bound is the target status itself, so a fully signed order cannot be signed
            ' again.
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderSendSignAll Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderSendSignAll, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
#Region "12.0 单据状态-115 完成业务"
    ''' <summary>
    ''' Business completion is refused once OrderEndFin is reached, so it can be repeated while the
    ''' order is at OrderEndBiz.
    ''' </summary>
    Public Function MakeStatusEndBiz(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderEndFin Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderEndBiz, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If

    End Function
#End Region
#Region "12.0 单据状态-120 完成财务"
    ''' <summary>
    ''' Financial completion is refused from OrderEndOver on.
    ''' </summary>
    Public Function MakeStatusEndFin(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderEndOver Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderEndFin, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
#Region "12.0 单据状态-125 完成订单"
    ''' <summary>
    ''' Finishing the order is the last normal step. Its trace, when given, is written with the
    ''' status before completion.
    ''' </summary>
    Public Function MakeStatusEndOver(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            ' Finishing the order is refused only once the status has reached the cancel status.
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderEndCancel Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderEndOver, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function


    ''' <summary>
    ''' Cancelling is refused once the status has reached the finished-order status.
    ''' </summary>
    Public Function MakeStatusOrderEndCancel(ByVal lMyOrderBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSQL As String
        strSQL = "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lMyOrderBillID
        Dim objRS As ADODB.Recordset
        objRS = G_objService.DB_ExecSelectSQL(strSQL)
        If objRS.EOF = False Then
            ' The order can still be cancelled from any status below OrderEndOver, including after
            ' business or financial completion.
            If G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value) >= SysConst.TMSOrderStatus.OrderEndOver Then
                ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value)) & ",不可操作!"
                Return False
            End If
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyOrderBillID, G_objService.SB_MyVal(objRS.Fields("StatusOrderBillType").Value))
            End If
            Return SubMakeOrderBillStatusChg(lMyOrderBillID, SysConst.TMSOrderStatus.OrderEndCancel, "", False)
        Else
            ErrorMessage = "装载数据错误!"
            Return False
        End If
    End Function
#End Region
    ''' <summary>
    ''' The status is written straight to SvcOrderBill with no check of the order of steps; the
    ''' callers do that. The log entry is written only when the update succeeds. strDate and
    ''' bMakeTrace are not read here, and every caller passes "" and False.
    ''' </summary>
    Private Function SubMakeOrderBillStatusChg(ByVal lMyOrderBillID As Integer, ByVal lMyStatus As SysConst.TMSOrderStatus, ByVal strDate As String, ByVal bMakeTrace As Boolean) As Boolean
        Dim strSQL As String
        ' lMyStatus is an enum, so it goes into the SQL as its number. No other column of
        ' SvcOrderBill is touched.
        strSQL = "Update SvcOrderBill Set StatusOrderBillType=" & lMyStatus & " Where OrderBillID=" & lMyOrderBillID
        ' When the update fails, the service's ErrorMessage is copied, and no log is written.
        If G_objService.DB_ExecUpdateSQL(strSQL) = True Then
            ' The log text uses the display name of the new status, not of the old one.
            G_MakeLogTMS(G_objService, SysLogType.Log_TMS_OrderBill, "订单状态操作至" & G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.AWALLCONSTANTS_SVC_OrderBillStatus, lMyStatus), lMyOrderBillID, -1, -1, -1)
            Dim lOBLLastOpeStatus As Integer = -1
            Select Case lMyStatus
                Case SysConst.TMSOrderStatus.OrderAcptInit
                    '订单新建
                Case SysConst.TMSOrderStatus.OrderAcptCommit
                    '订单受理
                    lOBLLastOpeStatus = 1
                Case SysConst.TMSOrderStatus.OrderPickStowage
                    '提货装车
                    lOBLLastOpeStatus = 2
                Case SysConst.TMSOrderStatus.OrderPickDepart
                    '提货发车
                    lOBLLastOpeStatus = 3
                Case SysConst.TMSOrderStatus.OrderPickArri
                    '提货到达
                    lOBLLastOpeStatus = 4
                Case SysConst.TMSOrderStatus.OrderPickLoad
                    '提货装货
                    lOBLLastOpeStatus = 5
                Case SysConst.TMSOrderStatus.OrderPickOver
                    '完成提货
                    lOBLLastOpeStatus = 6
                Case SysConst.TMSOrderStatus.OrderPickStkIn
                    '入提货库
                    lOBLLastOpeStatus = 7
                Case SysConst.TMSOrderStatus.OrderLongStowage
                    '长途装车
                    lOBLLastOpeStatus = 8
                Case SysConst.TMSOrderStatus.OrderLongDepart
                    '长途发车
                    lOBLLastOpeStatus = 9
                Case SysConst.TMSOrderStatus.OrderTransArri
                    '中转到达
                    lOBLLastOpeStatus = 10
                Case SysConst.TMSOrderStatus.OrderTransStowage
                    '中转装货
                Case SysConst.TMSOrderStatus.OrderTransDepart
                    '中转发车
                Case SysConst.TMSOrderStatus.OrderLongArriPart
                    '长途部分到达
                    lOBLLastOpeStatus = 11
                Case SysConst.TMSOrderStatus.OrderLongArriAll
                    '长途全部到达
                    lOBLLastOpeStatus = 12
                Case SysConst.TMSOrderStatus.OrderSendStkIn
                    '入配送库
                    lOBLLastOpeStatus = 13
                Case SysConst.TMSOrderStatus.OrderSendStowage
                    '派送装车
                    lOBLLastOpeStatus = 14
                Case SysConst.TMSOrderStatus.OrderSendDepart
                    '派送发车
                    lOBLLastOpeStatus = 15
                Case SysConst.TMSOrderStatus.OrderSendArri
                    '派送到达
                    lOBLLastOpeStatus = 16
                Case SysConst.TMSOrderStatus.OrderSendUnload
                    '派送卸货
                    lOBLLastOpeStatus = 17
                Case SysConst.TMSOrderStatus.OrderSendUnloadOver
                    '完成送货
                    lOBLLastOpeStatus = 18
                Case SysConst.TMSOrderStatus.OrderSendSignPart
                    '部分签收
                    lOBLLastOpeStatus = 19
                Case SysConst.TMSOrderStatus.OrderSendSignAll
                    '完全签收
                    lOBLLastOpeStatus = 20
                Case SysConst.TMSOrderStatus.OrderEndOver
                    '完成订单
                    lOBLLastOpeStatus = 20
                Case SysConst.TMSOrderStatus.OrderEndCancel

            End Select
            If lOBLLastOpeStatus >= 1 Then


            End If
            Return True
        Else
            ' The caller's trace has already been saved by this point, so a failed status update
            ' can leave a trace without a matching status.
            ErrorMessage = G_objService.ErrorMessage
            Return False
        End If
    End Function
    ''' <summary>
    ''' Traces written here carry the status the order had before the change, because every caller
    ''' passes the status it read before updating. The passed object is cast to TrkTrace. Any
    ''' exception, including a wrong type, is only written to the debug log, and the caller still
    ''' goes on to change the status.
    ''' </summary>
    Private Sub SubMakeTrace(ByVal oTrace As Object, ByVal lMyOrderBillID As Integer, ByVal lMyOrderBillStatus As Integer)
        Dim objTrace As TrkTrace
        Dim objTraceMake As TrkTrace
        Try
            objTrace = oTrace
            ' A fresh TrkTrace is filled from the passed one and then given this order's ID,
            ' status and TraceFromType 0. This lets one trace template be reused across several
            ' orders.
            objTraceMake = New TrkTrace
            objTraceMake.SetService(G_objService)
            ' MakeCopy copies the passed trace into the new one. Only OrderBillID, CurrOBLStatus
            ' and TraceFromType are changed afterwards; every other field comes from the template.
            objTraceMake.MakeCopy(objTrace, objTraceMake)
            objTraceMake.OrderBillID = lMyOrderBillID
            objTraceMake.CurrOBLStatus = lMyOrderBillStatus
            objTraceMake.TraceFromType = 0
            ' The save result is not checked. A save that returns False without throwing is not
            ' logged.
            objTraceMake.SaveToDB()
        Catch ex As Exception
            G_objService.Sys_WriteDebug("OrderBill_SubMakeTrace", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Regenerates fees for each ID in the separated list with no manual unit, so template amounts
    ''' are used. Every ID is tried even after a failure. The result is False if any failed, and
    ''' ErrorMessage then holds the last failure.
    ''' </summary>
    Public Function CancelOrderSpell(ByVal strMyOrderBillID As String) As Boolean
        Dim lCounter As Integer
        Dim bOK As Boolean
        Dim lOrderBillID As Integer
        bOK = True
        ' Items are numbered from 1 to the count from SB_SeperateGetCount. An empty list runs no
        ' pass and returns True.
        For lCounter = 1 To G_objService.SB_SeperateGetCount(strMyOrderBillID)
            lOrderBillID = G_objService.SB_SeperateGetItem(strMyOrderBillID, lCounter)
            ' Each call writes new fee rows from the template. This method removes none of the
            ' fees the order already has.
            If GenerateOrderBillFee(lOrderBillID, -1) = False Then
                bOK = False
            End If
        Next
        CancelOrderSpell = bOK
    End Function
#Region "订单锁单"
    ''' <summary>
    ''' 订单锁单
    ''' </summary>
    ''' <param name="lMyOrderBillID">订单ID</param>
    ''' <param name="lMyCreditDebitType">贷借</param>
    Public Function SubMakeOrderBlockade(ByVal lMyOrderBillID As Integer, ByVal lMyCreditDebitType As Integer) As Boolean
        ' lMyCreditDebitType is not read. The whole body sits inside Try, so an exception from
        ' loading or saving comes back as False, with the exception text in ErrorMessage.
        Dim objOrderBill As New SvcOrderBill
        objOrderBill.SetService(G_objService)
        Try
            If objOrderBill.LoadFromDB(lMyOrderBillID) = True Then
                '校验是否是EDI订单
                If objOrderBill.OBLInnerType = SvcOrderInnerTypeConstants.AW_ORDER_OBL_TRANSPORT Or objOrderBill.OBLInnerType = SvcOrderInnerTypeConstants.AW_ORDER_TMS Then
                    '新增关账标示已关账操作不可操作
                    If objOrderBill.MBLCloseFlag = 1 Then
                        ErrorMessage = "订单已锁单，不可重复操作！"
                        Return False
                    End If
                    objOrderBill.MBLCloseFlag = 1
                    ' The lock time and person are kept on the order together with the flag.
                    objOrderBill.MBLCloseDate = Now()
                    objOrderBill.MBLClosePersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
                    ' SaveToDB(-1) saves the loaded SvcOrderBill. The log entry is written only
                    ' after a successful save.
                    If objOrderBill.SaveToDB(-1) = True Then
                        G_MakeLogTMS(G_objService, SysLogType.Log_TMS_OrderBill, "订单已锁单", lMyOrderBillID)
                        Return True
                    Else
                        ErrorMessage = "订单锁单失败！"
                        Return False
                    End If
                Else
                    ErrorMessage = "订单不为TMS订单！"
                    Return False
                End If
            Else
                ErrorMessage = "查无订单信息！"
                Return False
            End If
        Catch ex As Exception
            ErrorMessage = "执行方法异常！" & ex.Message
            Return False
        End Try
    End Function
#End Region
#Region "订单解锁"
    ''' <summary>
    ''' 订单解锁
    ''' </summary>
    ''' <param name="lMyOrderBillID">订单ID</param>
    ''' <param name="lMyCreditDebitType">贷借</param>
    Public Function SubMakeOrderUnlock(ByVal lMyOrderBillID As Integer, ByVal lMyCreditDebitType As Integer) As Boolean
        ' Works like the lock method, except that it has no Try block, so exceptions reach the
        ' caller. lMyCreditDebitType is not read here either.
        Dim objOrderBill As New SvcOrderBill
        objOrderBill.SetService(G_objService)
        If objOrderBill.LoadFromDB(lMyOrderBillID) = True Then
            '校验是否是EDI订单
            If objOrderBill.OBLInnerType = SvcOrderInnerTypeConstants.AW_ORDER_OBL_TRANSPORT Or objOrderBill.OBLInnerType = SvcOrderInnerTypeConstants.AW_ORDER_TMS Then
                '新增关账标示已关账操作不可操作
                If objOrderBill.MBLCloseFlag = 0 Then
                    ErrorMessage = "订单已解锁，不可重复操作！"
                    Return False
                End If
                objOrderBill.MBLCloseFlag = 0
                ' The close date is overwritten with the unlock time, so the original lock time is
                ' not kept.
                objOrderBill.MBLCloseDate = Now()
                objOrderBill.MBLClosePersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
                If objOrderBill.SaveToDB(-1) = True Then
                    G_MakeLogTMS(G_objService, SysLogType.Log_TMS_OrderBill, "订单已解锁", lMyOrderBillID)
                    Return True
                Else
                    ErrorMessage = "订单解锁失败！"
                    Return False
                End If
            Else
                ErrorMessage = "订单不为TMS订单！"
                Return False
            End If
        Else
            ErrorMessage = "查无订单信息！"
            Return False
        End If
    End Function
#End Region

#Region "车单生成托单"
    ''' <summary>
    ''' Returns the order ID, or -1 when the save fails. An existing linked order is reloaded and
    ''' updated; otherwise a new TMS order is created, and it gets its default stock sites through
    ''' SaveToDB.
    ''' </summary>
    Public Function MakeOrderBill(ByVal oMyTrkCarBill As AWTruckBase.TrkCarBill) As Integer
        '车单生成托单

        Dim objOrderBill As New TrkOrderBill
        ' A TrkOrderBill is used instead of a SvcOrderBill, so the save goes through this class's
        ' SaveToDB with its new-bill defaults, province fill-in and stock sites.
        objOrderBill.SetService(G_objService)
        If oMyTrkCarBill.OrderBillID > 0 Then
            ' If the linked order cannot be loaded, none of the vehicle bill's values are copied,
            ' and the save below still runs on the untouched instance.
            If objOrderBill.LoadFromDB(oMyTrkCarBill.OrderBillID) = True Then
                '存在修改
                objOrderBill.Obj_Customer.CustomerNo = oMyTrkCarBill.TruckCarrierNo
                objOrderBill.Obj_OrderBill.DepartmentNo = oMyTrkCarBill.DepartmentNo
                objOrderBill.Obj_OrderBill.SectionNo = oMyTrkCarBill.CostFeeGrpNo

                objOrderBill.Obj_OrderBill.LatestDate = Now()
                objOrderBill.Obj_OrderBill.LatestPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
            End If
        Else
            ' ClearData empties the fresh instance before it is filled from the vehicle bill.
            objOrderBill.ClearData()
            '不存在新增
            objOrderBill.Obj_Customer.CustomerNo = oMyTrkCarBill.TruckCarrierNo
            ' New orders made here are always of the TMS inner type, which the lock and unlock
            ' methods accept.
            objOrderBill.Obj_OrderBill.OBLInnerType = SvcOrderInnerTypeConstants.AW_ORDER_TMS
            objOrderBill.Obj_OrderBill.DepartmentNo = oMyTrkCarBill.DepartmentNo
            objOrderBill.Obj_OrderBill.SectionNo = oMyTrkCarBill.CostFeeGrpNo
            objOrderBill.Obj_OrderBill.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
            objOrderBill.Obj_OrderBill.MakingDate = Now()
            ' Setting the code here means SaveToDB keeps the vehicle bill flow number instead of
            ' generating a new one.
            objOrderBill.Obj_OrderBill.OrderBillCode = oMyTrkCarBill.CarBillFlowNo
        End If
        If objOrderBill.SaveToDB = False Then
            Return -1
        Else
            ' After a successful save, the ID is read back from Obj_OrderBill. For a new order,
            ' this is the ID the base save produced.
            Return objOrderBill.Obj_OrderBill.OrderBillID
        End If

    End Function
#End Region


End Class
