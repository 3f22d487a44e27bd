Imports Fennoza.AWTruckMain.Tests.TestDb

Public Class WaybillTests

    ''' <summary>A TMS order with one cargo line of 10 pieces, 100 kg, 2 m3 booked into the pick-up site.</summary>
    Friend Shared Function OrderInStock(objSvc As SysServer, ByRef lStockID As Integer, ByRef lStockItemID As Integer) As Integer
        ' The loaders take IDs above 1 only, as a database in use has them.
        For Each strTable In {"TrkStock", "TrkStockItem", "TrkCarBill", "TrkTransBill", "TrkTransItem"}
            objSvc.DB_ExecUpdateSQL("Insert Into sqlite_sequence (name, seq) Values ('" & strTable & "', 100)")
        Next
        Dim lOrderID = OrderTests.NewOrder(objSvc).Obj_OrderBill.OrderBillID
        OrderTests.AddLine(objSvc, lOrderID, 10, 100, 2)
        lStockID = CInt(Scalar(objSvc, "Select TrkStockID From TrkStock Where StockSiteNo='ScuShen' And OrderBillID=" & lOrderID))
        lStockItemID = CInt(Scalar(objSvc, "Select TrkStockItemID From TrkStockItem Where TrkStockID=" & lStockID))
        Return lOrderID
    End Function

    Private Shared Function NewCarBill(objSvc As SysServer) As TrkCarBill
        Dim objCar As New TrkCarBill
        objCar.SetService(objSvc)
        Return objCar
    End Function

    <Fact>
    Public Sub J18_WholeStockLoadedOntoNewWaybill()
        Dim objSvc = NewService()
        Dim lStockID, lItemID As Integer
        Dim lOrderID = OrderInStock(objSvc, lStockID, lItemID)
        Dim objCar = NewCarBill(objSvc)
        Dim lCarID = objCar.MakeCarStock(CStr(lStockID))
        Assert.True(lCarID > 0, objCar.ErrorMessage)
        Dim objBill = objSvc.DB_ExecSelectSQLTable("Select * From TrkCarBill Where TrkCarBillID=" & lCarID).Rows(0)
        Assert.StartsWith("CB", CStr(objBill("CarBillFlowNo")))
        Assert.StartsWith("BC", CStr(objBill("CarBillBarCode")))
        Assert.Equal(10D, CDec(objBill("CarTotalQty")))
        Assert.Equal(100D, CDec(objBill("CarTotalWT")))
        Assert.Equal(2D, CDec(objBill("CarTotalVol")))
        Assert.Equal(lOrderID, CInt(Scalar(objSvc, "Select OrderBillID From TrkTransBill Where TrkCarBillID=" & lCarID)))
        Assert.Equal(10D, CDec(Scalar(objSvc, "Select StockItemOutQty From TrkStockItem Where TrkStockItemID=" & lItemID)))
        Assert.Equal(10D, CDec(Scalar(objSvc, "Select TransItemQty From TrkTransItem")))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub J18_PartLoadsAndOverStockRefused()
        Dim objSvc = NewService()
        Dim lStockID, lItemID As Integer
        OrderInStock(objSvc, lStockID, lItemID)
        Dim objCar = NewCarBill(objSvc)
        Dim lCarID = objCar.MakeCarStockItems(CStr(lItemID), "4", "40", "0")
        Assert.True(lCarID > 0, objCar.ErrorMessage)
        Assert.Equal(0.8D, CDec(Scalar(objSvc, "Select StockDtlVol From TrkStockDetail Where StockDtlInOutType=1")))
        Assert.False(objCar.MakeStowageStockItem(lCarID, lItemID, "", 7, 70, 1))
        Assert.Equal("配车数量不能大于库存数量！", objCar.ErrorMessage)
        Assert.True(objCar.MakeStowageStockItem(lCarID, lItemID, "", 6, 60, 1.2))
        Assert.Equal(1, Count(objSvc, "Select * From TrkStockDetail Where StockDtlInOutType=1"))
        Assert.Equal(10D, CDec(Scalar(objSvc, "Select CarTotalQty From TrkCarBill Where TrkCarBillID=" & lCarID)))
        Assert.Equal(0, objCar.MakeCarStockItems(CStr(lItemID), "0", "0", "0"))
        Assert.Equal("数量不能为零!", objCar.ErrorMessage)
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub J18_OrderSentDirectlyAndCargoItemLoadedByBarCode()
        Dim objSvc = NewService()
        Dim lStockID, lItemID As Integer
        Dim lOrderID = OrderInStock(objSvc, lStockID, lItemID)
        Dim objCar = NewCarBill(objSvc)
        Dim lCarID = objCar.MakeCarOrderBillDirect(lOrderID, 0, "")
        Assert.True(lCarID > 0, objCar.ErrorMessage)
        Assert.Equal(30, CInt(Scalar(objSvc, "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lOrderID)))
        Assert.Equal(-1, objCar.MakeCarOrderBillDirect(lOrderID, 0, ""))
        Assert.Equal("已经有出库，不可操作!", objCar.ErrorMessage)

        Dim lOrder2 = OrderInStock(objSvc, lStockID, lItemID)
        objSvc.DB_ExecUpdateSQL("Update SvcOrderBill Set SubOrderBillCode='SUB1' Where OrderBillID=" & lOrder2 & ";Update TrkCargoItem Set TrkCargoNo='M1' Where OrderBillID=" & lOrder2 &
                                ";Insert Into MTMaterial (MaterialNo,MaterialBarCode) Values ('M1','690001');Update SvcOrderShipper Set Notifier2='L-SH' Where OrderShipperID=(Select OrderShipperID From SvcOrderBill Where OrderBillID=" & lOrder2 & ")" &
                                ";Update TrkCarBill Set TruckCarrierNo='CAR1' Where TrkCarBillID=" & lCarID & ";Insert Into MTFeeGroup (FeeGroupNo,CustomerNo,LinerNo,FeeGroupType,CreditDebitType) Values ('FG1','CAR1','L-SH',3,0)")
        Assert.False(objCar.MakeStowageCargoItem(lCarID, "SUB1", "690001", 2, 0, 0))
        Assert.Equal("运输重量不能为空！", objCar.ErrorMessage)
        Assert.True(objCar.MakeStowageCargoItem(lCarID, "SUB1", "690001", 2, 20, 0), objCar.ErrorMessage)
        Dim objBill = objSvc.DB_ExecSelectSQLTable("Select * From TrkCarBill Where TrkCarBillID=" & lCarID).Rows(0)
        Assert.Equal(12D, CDec(objBill("CarTotalQty")))
        Assert.Equal("L-SH", CStr(objBill("CarBillLinerNo")))
        Assert.Equal("FG1", CStr(objBill("OPNote")))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub J17_WaybillSaveDeleteNoteAndLookups()
        Dim objSvc = NewService()
        Dim lStockID, lItemID As Integer
        Dim lOrderID = OrderInStock(objSvc, lStockID, lItemID)
        Dim lEmpty = SubMakeCarBillFromOBL(objSvc, lOrderID, 1)
        Assert.True(lEmpty > 0)
        Assert.Equal("SITE01", CStr(Scalar(objSvc, "Select CarBillSiteNo From TrkCarBill Where TrkCarBillID=" & lEmpty)))
        objSvc.DB_ExecUpdateSQL("Insert Into SvcOrderNode (TrkCarBillID) Values (" & lEmpty & ");Insert Into TrkCarLiner (TrkCarBillID) Values (" & lEmpty & ");Insert Into TrkCarVerify (TrkCarBillID) Values (" & lEmpty & ")")
        Dim objCar = NewCarBill(objSvc)
        Assert.True(objCar.Delete(lEmpty), objCar.ErrorMessage)
        Assert.Equal(0, Count(objSvc, "Select * From SvcOrderNode Where TrkCarBillID=" & lEmpty))
        Assert.Equal(0, Count(objSvc, "Select * From TrkCarLiner Where TrkCarBillID=" & lEmpty))
        Assert.Equal(0, Count(objSvc, "Select * From TrkCarVerify Where TrkCarBillID=" & lEmpty))

        objSvc.DB_ExecUpdateSQL("Update SvcOrderStock Set StockNote='call first' Where OrderStockID=(Select OrderStockID From SvcOrderBill Where OrderBillID=" & lOrderID & ")")
        Dim lCarID = objCar.MakeCarStock(CStr(lStockID))
        Assert.StartsWith("委托单号为：TO", CStr(Scalar(objSvc, "Select CarBillNote From TrkCarBill Where TrkCarBillID=" & lCarID)))
        Assert.EndsWith(" 提货要求:call first", CStr(Scalar(objSvc, "Select CarBillNote From TrkCarBill Where TrkCarBillID=" & lCarID)))
        Assert.Equal(lOrderID, SubGetStockItemOBLID(objSvc, lItemID))
        Dim lTransItemID = CInt(Scalar(objSvc, "Select TrkTransItemID From TrkTransItem"))
        Assert.Equal(lOrderID, SubGetTransItemCarBillID(objSvc, lTransItemID))
        Assert.Equal(-1, SubGetStockItemOBLID(objSvc, 9999))

        Assert.False(objCar.Delete(lCarID))
        Assert.Equal("此运单下有货物，不可删除!", objCar.ErrorMessage)
        Dim lFeeCar = SubMakeCarBillFromOBL(objSvc, lOrderID, 1)
        objSvc.DB_ExecUpdateSQL("Insert Into SvcOrderFee (TrkCarBillID) Values (" & lFeeCar & ")")
        Assert.False(objCar.Delete(lFeeCar))
        Assert.Equal("此运单下有费用，不可删除!", objCar.ErrorMessage)
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set CarAirSeaType=1,CarBillCode='P1' Where TrkCarBillID=" & lFeeCar)
        Assert.False(objCar.Delete(lFeeCar))
        Assert.StartsWith("运单已推送", objCar.ErrorMessage)
        Assert.False(objCar.Delete(0))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub J03_WaybillRouteCopiedFromLiner()
        Dim objSvc = NewService()
        objSvc.DB_ExecUpdateSQL("Insert Into TsLinerSite (LinerNo,LinerSiteNo,LinerSiteIdx,LinerSiteType) Values ('L1','BJ',2,11),('L1','SH',1,10),('L2','GZ',1,10)")
        Dim lCarID = SubMakeCarBillFromOBL(objSvc, -1, 0)
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set CarBillLinerNo='L1' Where TrkCarBillID=" & lCarID)
        Dim objCar = NewCarBill(objSvc)
        Assert.True(objCar.MakeDefLiner(lCarID, 0))
        Assert.True(objCar.MakeDefLiner(lCarID, 0))
        Dim objRows = objSvc.DB_ExecSelectSQLTable("Select LinerSiteNo,LinerSiteIdx,LinerkSiteType From TrkCarLiner Where TrkCarBillID=" & lCarID & " Order By LinerSiteIdx").Rows
        Assert.Equal(2, objRows.Count)
        Assert.Equal("SH", CStr(objRows(0)("LinerSiteNo")))
        Assert.Equal(11, CInt(objRows(1)("LinerkSiteType")))
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set CarBillLinerNo='' Where TrkCarBillID=" & lCarID)
        Assert.False(objCar.MakeDefLiner(lCarID, 0))
        Assert.Equal("数据错误，请检查!", objCar.ErrorMessage)
    End Sub
End Class
