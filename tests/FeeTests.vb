Imports Fennoza.AWTruckMain.Tests.TestDb

Public Class FeeTests

    Private Shared Function Fees(objSvc As SysServer, strWhere As String) As DataRowCollection
        Return objSvc.DB_ExecSelectSQLTable("Select SvcAccount.*,FeeAmount,TrkCarBillID,OrderFeeID From SvcOrderFee Inner Join SvcAccount On SvcOrderFee.AccountID=SvcAccount.AccountID Where " & strWhere & " Order By SvcOrderFee.OrderFeeID").Rows
    End Function

    <Fact>
    Public Sub J24_OrderFeesFromCustomersTemplate()
        Dim objSvc = NewService()
        Dim lID = OrderTests.NewOrder(objSvc).Obj_OrderBill.OrderBillID
        ' Template FGC: a flat item in US dollars (tax factor 1060), a per-kg item inside its
        ' bracket and one outside it.
        objSvc.DB_ExecUpdateSQL("Update SvcOrderBill Set CusAgentNo='FGC' Where OrderBillID=" & lID &
            ";Insert Into MTFeeGroup (FeeGroupNo,CustomerNo) Values ('FGC','C001');Insert Into MTExchRate (CurrencyType,RateDate,ExchRate) Values (2,'2020-01-01',7.1)" &
            ";Insert Into TsInputFee (FeeGroupNo,FeeObjectNo,FeeTypeNo,UnitPrice,Unit,FeeAmount,UnitType,StkFromDayCount,StkToDayCount,TaxAmount,CurrencyType,ProfitCenterNo) Values " &
            "('FGC',1001,11,3.5,1,40,0,0,0,1060,2,'PC1'),('FGC',1001,12,2,50,10,1,0,100,0,0,''),('FGC',1001,13,2,150,30,1,0,100,0,0,'')")
        Dim objOrder As New TrkOrderBill
        objOrder.SetService(objSvc)
        Assert.True(objOrder.GenerateOrderBillFee(lID, 12), objOrder.ErrorMessage)
        Dim objRows = Fees(objSvc, "SvcOrderFee.OrderBillID=" & lID)
        Assert.Equal(2, objRows.Count)
        Assert.Equal("1001", CStr(objRows(0)("FeeObjectNo")))
        Assert.Equal("11", CStr(objRows(0)("FeeTypeNo")))
        Assert.Equal(42D, CDec(objRows(0)("FeeAmount")))
        Assert.Equal(39.62D, CDec(objRows(0)("TotalTaxAmount")))
        Assert.Equal(2.38D, CDec(objRows(0)("TaxAmount")))
        Assert.Equal(7.1D, CDec(objRows(0)("ExchangeRate")))
        Assert.Equal("PC1", CStr(objRows(0)("Costcenter")))
        Assert.Equal(24D, CDec(objRows(1)("TotalFeeAmount")))
        Assert.Equal(12D, CDec(objRows(1)("Unit")))

        ' Without a unit every item keeps its template amount; a sub-customer is billed instead.
        objSvc.DB_ExecUpdateSQL("Update SvcOrderCustomer Set SubCustomerNo='2002'")
        Assert.False(objOrder.CancelOrderSpell(lID & ",99999"))
        Assert.Equal("找不到订单", objOrder.ErrorMessage)
        objRows = Fees(objSvc, "SvcOrderFee.OrderFeeID>2")
        Assert.Equal({40D, 10D, 30D}, objRows.Cast(Of DataRow).Select(Function(r) CDec(r("FeeAmount"))).ToArray())
        Assert.Equal("2002", CStr(objRows(2)("FeeObjectNo")))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub J24_OrderWithoutTemplateOrWithAnUnsetItemRefused()
        Dim objSvc = NewService()
        Dim lID = OrderTests.NewOrder(objSvc).Obj_OrderBill.OrderBillID
        Dim objOrder As New TrkOrderBill
        objOrder.SetService(objSvc)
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
        Assert.Equal(0, Count(objSvc, "Select * From SvcOrderFee"))
    End Sub
End Class
