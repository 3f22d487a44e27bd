''' <summary>
''' Tests fee generation on a fresh database from NewService. Order fees come from a customer's
''' template, and waybill fees come from a route-and-carrier template. Fees shared by weight go
''' through a cycle of confirm, delete and unlock, and transport-item fees are charged either to the
''' customer or to the carrier. Each test seeds its own MTFeeGroup and TsInputFee rows before
''' calling, then reads the results through Fees. Fees joins SvcOrderFee to SvcAccount and sorts by
''' OrderFeeID, so row indexes follow creation order. Waybill builds orders in stock and loads them
''' onto one car bill with carrier 1001 and liner L1, which the templates and the later name lookups
''' need.
''' </summary>
Public Class FeeTests

    Private Shared Function Fees(objSvc As SysServer, strWhere As String) As DataRowCollection
        ' strWhere is pasted into the SQL as it stands and must name columns without ambiguity,
        ' for example SvcOrderFee.OrderBillID.
        Return objSvc.DB_ExecSelectSQLTable("Select SvcAccount.*,FeeAmount,TrkCarBillID,OrderFeeID From SvcOrderFee Inner Join SvcAccount On SvcOrderFee.AccountID=SvcAccount.AccountID Where " & strWhere & " Order By SvcOrderFee.OrderFeeID").Rows
    End Function

    <Fact>
    Public Sub OrderFeesFromCustomersTemplate()
        Dim objSvc = NewService()
        Dim lID = OrderTests.NewOrder(objSvc).Obj_OrderBill.OrderBillID
        ' Template FGC: an item in currency 2 (rate 7.1, tax factor 1060), a per-kg item inside its
        ' bracket and one outside it.
        objSvc.DB_ExecUpdateSQL("Update SvcOrderBill Set CusAgentNo='FGC' Where OrderBillID=" & lID &
            ";Insert Into MTFeeGroup (FeeGroupNo,CustomerNo) Values ('FGC','C001');Insert Into MTExchRate (CurrencyType,RateDate,ExchRate) Values (2,'2020-01-01',7.1)" &
            ";Insert Into TsInputFee (FeeGroupNo,FeeObjectNo,FeeTypeNo,UnitPrice,Unit,FeeAmount,UnitType,StkFromDayCount,StkToDayCount,TaxAmount,CurrencyType,ProfitCenterNo) Values " &
            "('FGC',1001,11,3.5,1,40,0,0,0,1060,2,'PC1'),('FGC',1001,12,2,50,10,1,0,100,0,0,''),('FGC',1001,13,2,150,30,1,0,100,0,0,'')")
        Dim objOrder As New TrkOrderBill
        objOrder.SetService(objSvc)
        ' 12 is the unit passed in for the per-unit items.
        Assert.True(objOrder.GenerateOrderBillFee(lID, 12), objOrder.ErrorMessage)
        Dim objRows = Fees(objSvc, "SvcOrderFee.OrderBillID=" & lID)
        Assert.Equal(2, objRows.Count)
        Assert.Equal("1001", CStr(objRows(0)("FeeObjectNo")))
        Assert.Equal("11", CStr(objRows(0)("FeeTypeNo")))
        ' 42 is the unit price 3.5 × 12.
        Assert.Equal(42D, CDec(objRows(0)("FeeAmount")))
        ' These fit 42 / 1.06 = 39.6226, rounded to 39.62, with the other 2.38 as tax.
        Assert.Equal(39.62D, CDec(objRows(0)("TotalTaxAmount")))
        Assert.Equal(2.38D, CDec(objRows(0)("TaxAmount")))
        ' The fee keeps the rate 7.1 seeded in MTExchRate for currency 2.
        Assert.Equal(7.1D, CDec(objRows(0)("ExchangeRate")))
        Assert.Equal("PC1", CStr(objRows(0)("Costcenter")))
        ' The second fee comes from item 12: 2 × 12 = 24. Item 13 yields no fee, which is why
        ' there are two rows.
        Assert.Equal(24D, CDec(objRows(1)("TotalFeeAmount")))
        Assert.Equal(12D, CDec(objRows(1)("Unit")))

        ' Without a unit every item keeps its template amount; a sub-customer is billed instead.
        objSvc.DB_ExecUpdateSQL("Update SvcOrderCustomer Set SubCustomerNo='2002'")
        ' CancelOrderSpell takes comma-separated IDs. The first order's fees are written again
        ' (fees 3 to 5) before 99999 is not found and the call returns False.
        Assert.False(objOrder.CancelOrderSpell(lID & ",99999"))
        Assert.Equal("找不到订单", objOrder.ErrorMessage)
        objRows = Fees(objSvc, "SvcOrderFee.OrderFeeID>2")
        ' These are the three template FeeAmount values, item 13 included.
        Assert.Equal({40D, 10D, 30D}, objRows.Cast(Of DataRow).Select(Function(r) CDec(r("FeeAmount"))).ToArray())
        Assert.Equal("2002", CStr(objRows(2)("FeeObjectNo")))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub OrderWithoutTemplateOrWithAnUnsetItemRefused()
        Dim objSvc = NewService()
        Dim lID = OrderTests.NewOrder(objSvc).Obj_OrderBill.OrderBillID
        Dim objOrder As New TrkOrderBill
        objOrder.SetService(objSvc)
        ' Refusals come in this order: an order with no template code, a code with no MTFeeGroup
        ' row, an item lacking fee type and price, and then an unknown order.
        Assert.False(objOrder.GenerateOrderBillFee(lID, 0))
        Assert.Equal("未找到订单下费用模板", objOrder.ErrorMessage)
        objSvc.DB_ExecUpdateSQL("Update SvcOrderBill Set CusAgentNo='FGX' Where OrderBillID=" & lID)
        Assert.False(objOrder.GenerateOrderBillFee(lID, 0))
        Assert.Equal("未找到费用模板!", objOrder.ErrorMessage)
        objSvc.DB_ExecUpdateSQL("Insert Into MTFeeGroup (FeeGroupNo) Values ('FGX');Insert Into TsInputFee (FeeGroupNo,FeeObjectNo,FeeAmount) Values ('FGX',1001,5)")
        Assert.False(objOrder.GenerateOrderBillFee(lID, 0))
        Assert.Equal("费用生成失败。", objOrder.ErrorMessage)
        Assert.False(objOrder.GenerateOrderBillFee(99999, 0))
        Assert.Equal("找不到订单", objOrder.ErrorMessage)
        ' None of the refusals writes a fee.
        Assert.Equal(0, Count(objSvc, "Select * From SvcOrderFee"))
    End Sub

    ''' <summary>A waybill loaded from the stock of n orders of 100 kg each, carried by 1001 on liner L1.</summary>
    Private Shared Function Waybill(objSvc As SysServer, n As Integer, ByRef lStockID As Integer) As Integer
        ' Each stock ID is added with a leading comma, which Substring(1) strips before
        ' MakeCarStock.
        Dim strStocks As String = ""
        Dim lItemID As Integer
        For i As Integer = 1 To n
            ' lStockID is ByRef, so the caller gets the last stock made, and tests with one order
            ' use it as the waybill's only stock.
            WaybillTests.OrderInStock(objSvc, lStockID, lItemID)
            strStocks &= "," & lStockID
        Next
        Dim objCar As New TrkCarBill
        objCar.SetService(objSvc)
        Dim lCarID = objCar.MakeCarStock(strStocks.Substring(1))
        Assert.True(lCarID > 0, objCar.ErrorMessage)
        ' Carrier 1001 and liner L1 match the templates' CustomerNo and LinerNo. The object and
        ' fee type 21 rows carry the names that CarBillChangeConfirmFlag looks up later.
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set TruckCarrierNo='1001',CarBillLinerNo='L1' Where TrkCarBillID=" & lCarID &
            ";Insert Into MTObject (ObjectNo,ObjectNameC,ValidFlag) Values ('1001','承运商A',1);Insert Into MTFeeType (FeeTypeNo,FeeTypeNameC,ValidFlag) Values ('21','运费',1)")
        Return lCarID
    End Function

    <Fact>
    Public Sub WaybillFeeFromRouteAndCarrierTemplate()
        Dim objSvc = NewService()
        objSvc.DB_ExecUpdateSQL("Insert Into MTCity (CityNo,ProvinceNo) Values ('SH','P31'),('BJ','P11');Insert Into MTProvince (ProvinceNo,ProvinceNameC) Values ('P31','上海'),('P11','北京')" &
            ";Insert Into MTLiner (LinerNo,LinerNameC) Values ('L1','上海-北京');Insert Into MTFeeGroup (FeeGroupNo,CustomerNo,LinerNo) Values ('FGR','1001','L1')" &
            ";Insert Into TsInputFee (FeeGroupNo,FeeObjectNo,FeeTypeNo,UnitPrice,Unit,FeeAmount,ProfitCenterNo) Values ('FGR',1001,21,300,1,300,'PC1'),('FGR',1001,22,5,1,5,'')")
        Dim lStockID As Integer
        Dim lCarID = Waybill(objSvc, 1, lStockID)
        Dim objCar As New TrkCarBill
        objCar.SetService(objSvc)
        ' Only item 21 yields a fee: 300, booked on the stock's order. Fee type 21 is also the
        ' only one seeded in MTFeeType.
        Assert.True(objCar.GenerateFee(lCarID, lStockID), objCar.ErrorMessage)
        Dim objRows = Fees(objSvc, "1=1")
        Assert.Equal(1, objRows.Count)
        Assert.Equal(CInt(Scalar(objSvc, "Select OrderBillID From TrkStock Where TrkStockID=" & lStockID)), CInt(objRows(0)("OrderBillID")))
        Assert.Equal(300D, CDec(objRows(0)("FeeAmount")))
        Assert.Equal("21", CStr(objRows(0)("FeeTypeNo")))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub WaybillFeeSharedByWeightCopiedConfirmedDeletedAndUnlocked()
        Dim objSvc = NewService()
        Dim lStockID As Integer
        Dim lCarID = Waybill(objSvc, 3, lStockID)
        ' 300 kg at 0.3 gives 90, raised to the minimum fee of 100 and shared by weight; no tax rate.
        objSvc.DB_ExecUpdateSQL("Insert Into MTFeeGroup (FeeGroupNo,CustomerNo,LinerNo,FeeGroupType) Values ('FGW','1001','L1',3)" &
            ";Insert Into TsInputFee (FeeGroupNo,FeeTypeNo,UnitPrice,MinFee,TaxAmount,StkFromDayCount,StkToDayCount) Values ('FGW',21,0.3,100,0,0,1000)")
        Dim objCar As New TrkCarBill
        objCar.SetService(objSvc)
        Assert.True(objCar.ShareCarBillFee(lCarID), objCar.ErrorMessage)
        Dim objRows = Fees(objSvc, "TrkCarBillID=" & lCarID)
        ' 300 kg × 0.3 = 90 is raised to 100. Each order's 100 kg gets a third, so 33.33 twice and
        ' then 100 − 66.66 = 33.34.
        Assert.Equal({33.33D, 33.33D, 33.34D}, objRows.Cast(Of DataRow).Select(Function(r) CDec(r("FeeAmount"))).ToArray())
        ' Unit holds that order's 100 kg share of the weight.
        Assert.Equal(100D, CDec(objRows(2)("Unit")))
        Assert.Equal("1001", CStr(objRows(2)("FeeObjectNo")))
        Assert.Equal(0D, CDec(objRows(2)("TaxAmount")))

        ' The waybill gets its own order (coded with its flow number) holding the fees' sum.
        Assert.True(objCar.MakeCarBillFee(lCarID), objCar.ErrorMessage)
        Dim lOwnID = CInt(Scalar(objSvc, "Select OrderBillID From TrkCarBill Where TrkCarBillID=" & lCarID))
        Assert.Equal(Scalar(objSvc, "Select CarBillFlowNo From TrkCarBill Where TrkCarBillID=" & lCarID), Scalar(objSvc, "Select OrderBillCode From SvcOrderBill Where OrderBillID=" & lOwnID))
        objRows = Fees(objSvc, "SvcOrderFee.OrderBillID=" & lOwnID)
        Assert.Equal(1, objRows.Count)
        Assert.Equal(100D, CDec(objRows(0)("FeeAmount")))
        ' The waybill's own fee carries the summed 100 and the total weight of 300 as its unit.
        Assert.Equal(300D, CDec(objRows(0)("Unit")))
        Assert.True(objCar.MakeCarBillFee(lCarID))
        ' A second MakeCarBillFee adds nothing: 3 shared fees + 1 own fee = 4.
        Assert.Equal(4, Count(objSvc, "Select * From SvcOrderFee"))

        ' The last argument selects the action: 1 confirms, 0 withdraws the confirmation and 3
        ' deletes. A confirm covers all 4 accounts and records P001.
        Assert.True(objCar.CarBillChangeConfirmFlag(lCarID, "运费", "承运商A", 1), objCar.ErrorMessage)
        Assert.Equal(4, Count(objSvc, "Select * From SvcAccount Where ConfirmFlag=1 And ConfirmPersonNo='P001'"))
        Assert.False(objCar.CarBillChangeConfirmFlag(lCarID, "运费", "承运商A", 1))
        Assert.EndsWith("费用信息已确认。无法重复确认！", objCar.ErrorMessage)
        ' Deleting is refused while confirmed. After 0 withdraws the confirmation, 3 removes every
        ' fee and account of the waybill.
        Assert.False(objCar.CarBillChangeConfirmFlag(lCarID, "运费", "承运商A", 3))
        Assert.Equal("费用删除 费用信息已确认，无法删除！", objCar.ErrorMessage)
        Assert.True(objCar.CarBillChangeConfirmFlag(lCarID, "运费", "承运商A", 0))
        Assert.True(objCar.CarBillChangeConfirmFlag(lCarID, "运费", "承运商A", 3), objCar.ErrorMessage)
        Assert.Equal(0, Count(objSvc, "Select * From SvcOrderFee") + Count(objSvc, "Select * From SvcAccount"))

        ' Unlocking the waybill order's fee takes it and the waybill fees it came from away.
        Assert.True(objCar.ShareCarBillFee(lCarID))
        Assert.True(objCar.MakeCarBillFee(lCarID))
        ' The account of the waybill order's own fee is the one to unlock.
        Dim lAccID = CInt(Scalar(objSvc, "Select AccountID From SvcOrderFee Where OrderBillID=" & lOwnID))
        Assert.True(objCar.UnlockCarBillFee(lCarID, lAccID), objCar.ErrorMessage)
        Assert.Equal(0, Count(objSvc, "Select * From SvcOrderFee") + Count(objSvc, "Select * From SvcAccount"))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub TransportItemsChargedByWeightOrPerRun()
        Dim objSvc = NewService()
        Dim lStockID As Integer
        Dim lCarID = Waybill(objSvc, 1, lStockID)
        Dim lOrderID = CInt(Scalar(objSvc, "Select OrderBillID From TrkStock Where TrkStockID=" & lStockID))
        ' 100 kg at 0.5 gives 50, raised to 60, with no tax rate; the per-run item (unit type 3) charges 20 with tax factor 1060.
        objSvc.DB_ExecUpdateSQL("Update SvcOrderBill Set CusAgentNo='FGT';Update SvcOrderCustomer Set SubCustomerNo='2002';Insert Into MTFeeGroup (FeeGroupNo,FeeGroupType) Values ('FGT',3)" &
            ";Insert Into TsInputFee (FeeGroupNo,FeeTypeNo,UnitType,UnitPrice,MinFee,TaxAmount,StkFromDayCount,StkToDayCount) Values ('FGT',31,0,0.5,60,0,0,1000),('FGT',32,3,20,0,1060,0,1000)")
        Dim objItem As New TrkTransItem
        objItem.SetService(objSvc)
        ' Refused until the car bill reaches status 200.
        Assert.False(objItem.MakeOrderCarBillFee(lOrderID, 1))
        Assert.Equal("未查询到派车单数据！", objItem.ErrorMessage)
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set CarBillStatus=200")
        Assert.True(objItem.MakeOrderCarBillFee(lOrderID, 1), objItem.ErrorMessage)
        Dim objRows = Fees(objSvc, "1=1")
        ' 100 kg × 0.5 = 50 is raised to the minimum of 60. The per-run item charges 20.
        Assert.Equal({60D, 20D}, objRows.Cast(Of DataRow).Select(Function(r) CDec(r("FeeAmount"))).ToArray())
        ' The sub-customer 2002 is billed in place of the customer.
        Assert.Equal("2002", CStr(objRows(0)("FeeObjectNo")))
        Assert.Equal(100D, CDec(objRows(0)("Unit")))
        Assert.Equal(0D, CDec(objRows(0)("TaxAmount")))
        Assert.Equal(1D, CDec(objRows(1)("Unit")))
        ' 20 / 1.06 = 18.87 before tax.
        Assert.Equal(18.87D, CDec(objRows(1)("TotalTaxAmount")))
        Assert.Equal(lCarID, CInt(objRows(1)("TrkCarBillID")))
        ' The fee's Out3ID holds the transport item ID it came from.
        Assert.Equal(Scalar(objSvc, "Select TrkTransItemID From TrkTransItem"), Scalar(objSvc, "Select Out3ID From SvcOrderFee Limit 1"))

        ' Type 0 bills the carrier from the waybill's own template (OPNote).
        Assert.False(objItem.MakeCarBillFee(lCarID, 0))
        Assert.Equal("未查询到费用模板信息，请核对数据！", objItem.ErrorMessage)
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set OPNote='FGT'")
        Assert.True(objItem.MakeOrderCarBillFee(lOrderID, 0), objItem.ErrorMessage)
        ' Type 0 writes the carrier's side: two accounts for 1001 with CreditDebitType 0, one for
        ' each FGT item.
        Assert.Equal(2, Count(objSvc, "Select * From SvcAccount Where FeeObjectNo='1001' And CreditDebitType=0"))
        Assert.False(objItem.MakeCarBillFee(99999, 0))
        Assert.StartsWith("TrkCarBill数据加载失败！", objItem.ErrorMessage)
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub WaybillFeeRefusals()
        Dim objSvc = NewService()
        Dim lStockID As Integer
        Dim lCarID = Waybill(objSvc, 1, lStockID)
        Dim objCar As New TrkCarBill
        objCar.SetService(objSvc)
        ' A stock that does not exist is refused before any template is looked for.
        Assert.False(objCar.GenerateFee(lCarID, 99999))
        Assert.Equal("未找到对应订单，数据错误!", objCar.ErrorMessage)
        Assert.False(objCar.GenerateFee(lCarID, lStockID))
        Assert.Equal("没有合适的费用模板", objCar.ErrorMessage)

        ' Each refusal below needs the previous cause removed, because the checks run in this
        ' order: no ID, no template, no liner, no carrier, then no weight.
        Assert.False(objCar.ShareCarBillFee(0))
        Assert.Equal("费用分摊失败，请指定运单号！", objCar.ErrorMessage)
        Assert.False(objCar.ShareCarBillFee(lCarID))
        Assert.Equal("费用分摊失败，未找到对应的费用模板！", objCar.ErrorMessage)
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set CarBillLinerNo=''")
        Assert.False(objCar.ShareCarBillFee(lCarID))
        Assert.Equal("费用分摊失败，请指定运单线路！", objCar.ErrorMessage)
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set OPNote='FGW',TruckCarrierNo=''")
        Assert.False(objCar.ShareCarBillFee(lCarID))
        Assert.Equal("费用分摊失败，请指定运单物流商信息！", objCar.ErrorMessage)
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set TruckCarrierNo='1001';Update TrkTransBill Set TransBillWT=0")
        Assert.False(objCar.ShareCarBillFee(lCarID))
        Assert.Equal("费用分摊失败，运单下无货物明细！不可分摊费用信息", objCar.ErrorMessage)

        ' The fee object is found by name: an unknown name is refused first, and then the known
        ' carrier with no confirmable fees is refused.
        Assert.False(objCar.CarBillChangeConfirmFlag(lCarID, "运费", "nobody", 1))
        Assert.EndsWith("未查询到费用对象信息，请联系系统管理员！", objCar.ErrorMessage)
        Assert.False(objCar.CarBillChangeConfirmFlag(lCarID, "运费", "承运商A", 1))
        Assert.EndsWith("未查询到费用信息！", objCar.ErrorMessage)
        Assert.False(objCar.MakeCarBillFee(99999))
        Assert.Equal("数据加载失败！", objCar.ErrorMessage)
        ' A zero waybill ID is refused before an unknown account.
        Assert.False(objCar.UnlockCarBillFee(0, 1))
        Assert.Equal("运单ID异常，请刷新页面！", objCar.ErrorMessage)
        Assert.False(objCar.UnlockCarBillFee(lCarID, 99999))
        Assert.Equal("未查询到账单信息！", objCar.ErrorMessage)
        AssertNoSqlErrors(objSvc)
    End Sub
End Class
