''' <summary>
''' Tests TrkOrderBill, which saves and loads an order with its parts, deletes orders, moves their
''' status, locks and unlocks them and keeps their totals, and also tests the milestone and log
''' helpers around it. NewOrder saves an order the way a calling program would, and the conversion
''' and fee tests reuse it through NewOrder and AddLine. Status moves have an order: commit needs
''' cargo lines, and some later steps need a trace written at a given status, either by an earlier
''' move or by TrkTrace.MakeTrace. Every test works on its own database from NewService, and most
''' end with AssertNoSqlErrors.
''' </summary>
Public Class OrderTests

    ''' <summary>A new order as a calling program makes it: customer, shipper, places and one cargo line.</summary>
    Friend Shared Function NewOrder(objSvc As SysServer, Optional strCustomer As String = "C001") As TrkOrderBill
        ' OBLInnerType 182 marks a TMS order, the type that LockAndUnlock and the container tests
        ' also use.
        Dim objOrder As New TrkOrderBill
        Assert.True(objOrder.SetService(objSvc))
        objOrder.Obj_Customer.CustomerNo = strCustomer
        objOrder.Obj_Shipper.ShipperNo = "S001"
        objOrder.Obj_Shipper.ConsigneeNo = "R001"
        objOrder.Obj_Port.LoadCityNo = "SH"
        objOrder.Obj_Port.DestCityNo = "BJ"
        ' Fields left unset here, such as WholePartType, AirSeaType and the provinces, are filled
        ' in by SaveToDB.
        objOrder.Obj_OrderBill.OBLInnerType = 182
        Assert.True(objOrder.SaveToDB(), objOrder.ErrorMessage)
        Return objOrder
    End Function

    <Fact>
    Public Sub NewOrderSavedWithItsPartsAndLoadsBack()
        Dim objSvc = NewService()
        ' The provinces filled in on save come from these city rows.
        objSvc.DB_ExecUpdateSQL("Insert Into MTCity (CityNo,ProvinceNo) Values ('SH','P31'),('BJ','P11')")
        Dim objOrder = NewOrder(objSvc)
        Dim lID As Integer = objOrder.Obj_OrderBill.OrderBillID
        Assert.True(lID > 0)

        Dim objLoaded As New TrkOrderBill
        objLoaded.SetService(objSvc)
        Assert.True(objLoaded.LoadFromDB(lID))
        ' A saved order gets a code of TO plus today's yyMMdd.
        Assert.StartsWith("TO" & Now.ToString("yyMMdd"), objLoaded.Obj_OrderBill.OrderBillCode)
        Assert.Equal(1, objLoaded.Obj_OrderBill.WholePartType)
        Assert.Equal(3, objLoaded.Obj_OrderBill.AirSeaType)
        Assert.Equal("C001", objLoaded.Obj_Customer.CustomerNo)
        Assert.Equal("S001", objLoaded.Obj_Shipper.ShipperNo)
        Assert.Equal("P31", objLoaded.Obj_Port.LoadProvinceNo)
        Assert.Equal("P11", objLoaded.Obj_Port.DestProvinceNo)
        ' Saving a new order also creates its truck bill.
        Assert.True(objLoaded.Obj_Truck.TruckBillID > 0)
        ' Save writes two stock sites, ordered by StockSiteIdx.
        Dim objSites = objSvc.DB_ExecSelectSQLTable("Select StockSiteNo,StockSiteType From TrkStock Where OrderBillID=" & lID & " Order By StockSiteIdx")
        Assert.Equal(2, objSites.Rows.Count)
        Assert.Equal("ScuShen", CStr(objSites.Rows(0)("StockSiteNo")))
        Assert.Equal("ScuShou", CStr(objSites.Rows(1)("StockSiteNo")))

        ' A stored order writes what changed, here the province filled again from its city.
        objLoaded.Obj_Port.LoadProvinceNo = ""
        objLoaded.Obj_Shipper.ShipperNo = "S002"
        Assert.True(objLoaded.SaveToDB())
        Assert.Equal("P31", CStr(Scalar(objSvc, "Select LoadProvinceNo From SvcOrderPort Where OrderPortID=" & objLoaded.Obj_OrderBill.OrderPortID)))
        Assert.Equal("S002", CStr(Scalar(objSvc, "Select ShipperNo From SvcOrderShipper Where OrderShipperID=" & objLoaded.Obj_OrderBill.OrderShipperID)))
        ' Saving again updates parts in place: still 2 stock rows, not 4.
        Assert.Equal(2, Count(objSvc, "Select * From TrkStock Where OrderBillID=" & lID))
        AssertNoSqlErrors(objSvc)

        ' A part the database refuses fails the save.
        objSvc.DB_ExecUpdateSQL("Create Trigger NoShipper Before Update On SvcOrderShipper Begin Select Raise(Abort,'shipper locked'); End")
        objLoaded.Obj_Shipper.ShipperNo = "S003"
        Assert.False(objLoaded.SaveToDB())
        Assert.Contains("shipper locked", objLoaded.ErrorMessage)
    End Sub

    ''' <summary>
    ''' Each saved line also updates the order's totals and its OMS order, as
    ''' TotalsSumLinesIntoQuantityAndOMSOrder shows.
    ''' </summary>
    Friend Shared Function AddLine(objSvc As SysServer, lOrderBillID As Integer, dQty As Decimal, dWT As Decimal, dVol As Decimal) As TrkCargoItem
        Dim objLine As New TrkCargoItem
        objLine.SetService(objSvc)
        objLine.OrderBillID = lOrderBillID
        objLine.TrkCargoNo = "M001"
        objLine.TrkCargoName = "Boxes"
        objLine.CargoItemQty = dQty
        objLine.CargoItemWT = dWT
        objLine.CargoItemVol = dVol
        Assert.True(objLine.SaveToDB(), objLine.ErrorMessage)
        Return objLine
    End Function

    Friend Shared Function Status(objSvc As SysServer, lID As Integer) As Integer
        Return CInt(Scalar(objSvc, "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lID))
    End Function

    <Fact>
    Public Sub OrderDeletedWithLinesAndNode()
        Dim objSvc = NewService()
        Dim objNew = NewOrder(objSvc)
        Dim lID = objNew.Obj_OrderBill.OrderBillID
        AddLine(objSvc, lID, 10, 100, 1)
        Dim objOrder As New TrkOrderBill
        objOrder.SetService(objSvc)
        ' The commit writes the SvcOrderNode row, so the delete has a node row to remove along
        ' with the lines.
        Assert.True(objOrder.MakeStatusCommit(lID))
        Assert.True(objOrder.Delete(lID), objOrder.ErrorMessage)
        Assert.Equal(0, Count(objSvc, "Select * From SvcOrderBill Where OrderBillID=" & lID))
        Assert.Equal(0, Count(objSvc, "Select * From TrkCargoItem Where OrderBillID=" & lID))
        Assert.Equal(0, Count(objSvc, "Select * From SvcOrderNode Where OrderBillID=" & lID))
        ' The log text holds both the order code and its ID.
        Assert.Equal(1, Count(objSvc, "Select * From SysAccLog Where OrderBillID=" & lID & " And OperateNote='订单删除！订单流水=" & objNew.Obj_OrderBill.OrderBillCode & "(ID=" & lID & ")'"))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub OrderDeleteRefusedWhenLoadedOrPicked()
        Dim objSvc = NewService()
        Dim objOrder As New TrkOrderBill
        objOrder.SetService(objSvc)
        ' The transport refusal comes while the line still has a picked quantity of 2, so the
        ' transport check runs before the pick check.
        Assert.False(objOrder.Delete(0))
        Assert.Equal("OrderBillID错误!", objOrder.ErrorMessage)
        Dim lID = NewOrder(objSvc).Obj_OrderBill.OrderBillID
        Dim objLine = AddLine(objSvc, lID, 10, 100, 1)
        objSvc.DB_ExecUpdateSQL("Update TrkCargoItem Set CargoItemGetQty=2 Where TrkCargoItemID=" & objLine.TrkCargoItemID)
        Assert.False(objOrder.Delete(lID))
        Assert.Equal("此订单已有提货，不可删除!", objOrder.ErrorMessage)
        objSvc.DB_ExecUpdateSQL("Insert Into TrkTransBill (OrderBillID) Values (" & lID & ")")
        Assert.False(objOrder.Delete(lID))
        Assert.Equal("此订单已配载运输，不可删除!", objOrder.ErrorMessage)
        Assert.Equal(1, Count(objSvc, "Select * From SvcOrderBill Where OrderBillID=" & lID))
    End Sub

    <Fact>
    Public Sub StatusFlowMovesForwardWithTraceMilestoneAndLog()
        Dim objSvc = NewService()
        Dim lID = NewOrder(objSvc).Obj_OrderBill.OrderBillID
        Dim objOrder As New TrkOrderBill
        objOrder.SetService(objSvc)
        Assert.False(objOrder.MakeStatusCommit(lID))
        Assert.Equal("订单下无货物，无法受理", objOrder.ErrorMessage)
        AddLine(objSvc, lID, 10, 100, 1)

        Dim objTrace As New TrkTrace
        objTrace.TraceAddress = "Shanghai"
        objTrace.TraceNote = "picked"
        Assert.True(objOrder.MakeStatusCommit(lID, objTrace))
        ' Commit moves the status to 5 and sets milestone flag 2.
        Assert.Equal(5, Status(objSvc, lID))
        Assert.Equal(1, CInt(Scalar(objSvc, "Select OrderNode2Flag From SvcOrderNode Where OrderBillID=" & lID)))
        Assert.True(objOrder.MakeStatusPickStowage(lID))
        Assert.True(objOrder.MakeStatusPickDepart(lID, objTrace))
        ' Stowage and departure take the status to 15, and the trace is stored with CurrOBLStatus
        ' 10, the status the order held after stowage.
        Assert.Equal(15, Status(objSvc, lID))
        Assert.Equal("Shanghai", CStr(Scalar(objSvc, "Select TraceAddress From TrkTrace Where OrderBillID=" & lID & " And CurrOBLStatus=10")))
        Assert.Equal(1, Count(objSvc, "Select * From SysAccLog Where OrderBillID=" & lID & " And OperateNote='订单状态操作至提货发车'"))

        ' Stowage cannot be repeated once the order has departed.
        Assert.False(objOrder.MakeStatusPickStowage(lID))
        Assert.Equal("当前状态为提货发车,不可操作!", objOrder.ErrorMessage)

        ' Delivery loading needs a trace taken at the arrival station, which the move into the
        ' delivery stock writes from the status the order then has.
        Assert.True(objOrder.MakeStatusLongArriAll(lID))
        Assert.False(objOrder.MakeStatusSendStowage(lID))
        Assert.Equal("订单跟踪信息中未查询到跟踪,不可操作!", objOrder.ErrorMessage)
        ' MakeStatusSendStkIn writes the arrival trace that makes delivery loading possible,
        ' giving status 85.
        Assert.True(objOrder.MakeStatusSendStkIn(lID, objTrace))
        Assert.True(objOrder.MakeStatusSendStowage(lID))
        Assert.Equal(85, Status(objSvc, lID))

        ' Signing needs a trace reported at status 200 (as the driver's app writes it).
        Assert.False(objOrder.MakeStatusSendSignAll(lID))
        Assert.True(objTrace.SetService(objSvc))
        ' Status 200 is the argument that lets the sign step below succeed.
        Assert.True(objTrace.MakeTrace(lID, -1, "", 200, 0, 2, "Beijing", "signed", 0, 0, Now, 1, 0))
        Assert.True(objOrder.MakeStatusSendSignAll(lID), objOrder.ErrorMessage)
        Assert.True(objOrder.MakeStatusEndOver(lID))
        ' Once finished, an order can no longer be cancelled.
        Assert.False(objOrder.MakeStatusOrderEndCancel(lID))
        Assert.Equal("当前状态为完成订单,不可操作!", objOrder.ErrorMessage)
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub LockAndUnlock()
        Dim objSvc = NewService()
        Dim objNew = NewOrder(objSvc)
        Dim lID = objNew.Obj_OrderBill.OrderBillID
        ' Type 180 locks, as does 182 below. Type 0 and an unknown order are refused.
        objSvc.DB_ExecUpdateSQL("Update SvcOrderBill Set OBLInnerType=180 Where OrderBillID=" & lID)
        Dim objOrder As New TrkOrderBill
        objOrder.SetService(objSvc)
        ' Locking sets MBLCloseFlag to 1 and records P001. Repeating a lock or an unlock is
        ' refused.
        Assert.True(objOrder.SubMakeOrderBlockade(lID, 0), objOrder.ErrorMessage)
        Assert.Equal(1, CInt(Scalar(objSvc, "Select MBLCloseFlag From SvcOrderBill Where OrderBillID=" & lID)))
        Assert.Equal("P001", CStr(Scalar(objSvc, "Select MBLClosePersonNo From SvcOrderBill Where OrderBillID=" & lID)))
        Assert.False(objOrder.SubMakeOrderBlockade(lID, 0))
        Assert.Equal("订单已锁单，不可重复操作！", objOrder.ErrorMessage)
        Assert.True(objOrder.SubMakeOrderUnlock(lID, 0), objOrder.ErrorMessage)
        Assert.Equal(0, CInt(Scalar(objSvc, "Select MBLCloseFlag From SvcOrderBill Where OrderBillID=" & lID)))
        Assert.False(objOrder.SubMakeOrderUnlock(lID, 0))
        Assert.Equal("订单已解锁，不可重复操作！", objOrder.ErrorMessage)
        ' A TMS order unlocks as it locks.
        objSvc.DB_ExecUpdateSQL("Update SvcOrderBill Set OBLInnerType=182 Where OrderBillID=" & lID)
        Assert.True(objOrder.SubMakeOrderBlockade(lID, 0), objOrder.ErrorMessage)
        Assert.True(objOrder.SubMakeOrderUnlock(lID, 0), objOrder.ErrorMessage)

        objSvc.DB_ExecUpdateSQL("Update SvcOrderBill Set OBLInnerType=0 Where OrderBillID=" & lID)
        Assert.False(objOrder.SubMakeOrderBlockade(lID, 0))
        Assert.Equal("订单不为TMS订单！", objOrder.ErrorMessage)
        Assert.False(objOrder.SubMakeOrderUnlock(999, 0))
        Assert.Equal("查无订单信息！", objOrder.ErrorMessage)
    End Sub

    <Fact>
    Public Sub TotalsSumLinesIntoQuantityAndOMSOrder()
        Dim objSvc = NewService()
        Dim objNew = NewOrder(objSvc)
        Dim lID = objNew.Obj_OrderBill.OrderBillID
        objSvc.DB_ExecUpdateSQL("Insert Into OMSLSOrder (OMSLSOrderID) Values (7); Update SvcOrderBill Set OMSLSOrderID=7 Where OrderBillID=" & lID)
        AddLine(objSvc, lID, 10, 100, 1.5D)
        ' Sign values go on the only line so far. The second line is unsigned, so RcvQtyCount
        ' becomes 6 once AddLine saves it.
        objSvc.DB_ExecUpdateSQL("Update TrkCargoItem Set CargoItemSignQty=6,CargoItemSignWT=90.3")
        AddLine(objSvc, lID, 5, 50, 0.5D)
        Dim objRow = objSvc.DB_ExecSelectSQLTable("Select * From SvcOrderQuantity Where OrderQuantityID=" & objNew.Obj_OrderBill.OrderQuantityID).Rows(0)
        ' The totals are 10 + 5, 100 + 50 and 1.5 + 0.5, and they are copied to OMS order 7.
        Assert.Equal(15D, CDec(objRow("QuantityCount")))
        Assert.Equal(150D, CDec(objRow("WeightCount")))
        Assert.Equal(2D, CDec(objRow("VolumnCount")))
        Assert.Equal(15D, CDec(Scalar(objSvc, "Select QtyCount From OMSLSOrder Where OMSLSOrderID=7")))
        Assert.Equal(150D, CDec(Scalar(objSvc, "Select WtCount From OMSLSOrder Where OMSLSOrderID=7")))
        Assert.Equal(6D, CDec(Scalar(objSvc, "Select RcvQtyCount From OMSLSOrder Where OMSLSOrderID=7")))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub MilestoneRowCreatedOnceThenFlagged()
        Dim objSvc = NewService()
        Dim objNode As New SvcOrderNode
        objNode.SetService(objSvc)
        ' The first call creates the row for order 12 with milestone 3 and its person. The second
        ' flags milestone 1 on the same row, with P001 when no person is given.
        Assert.True(objNode.MakeEachSave(12, -1, 3, #2026-12-01 10:00:00#, "P009"))
        Assert.True(objNode.MakeEachSave(12, -1, 1, #2026-12-02 10:00:00#))
        ' A call keyed only by car bill 44 makes a separate row, found by TrkCarBillID.
        Assert.True(objNode.MakeEachSave(-1, 44, 4, #2026-12-03 10:00:00#))
        Dim objRow = objSvc.DB_ExecSelectSQLTable("Select * From SvcOrderNode Where OrderBillID=12").Rows(0)
        Assert.Equal(1, Count(objSvc, "Select * From SvcOrderNode Where OrderBillID=12"))
        Assert.Equal(1, CInt(objRow("OrderNode3Flag")))
        Assert.Equal("P009", CStr(objRow("OrderNode3PersonNo")))
        Assert.Equal(#2026-12-01 10:00:00#, objSvc.DB_MyDate(objRow("OrderNode3Date")))
        Assert.Equal("P001", CStr(objRow("OrderNode1PersonNo")))
        Assert.True(objSvc.DB_MyDate(objRow("OrderNodeActualDate")) > #2026-01-01#)
        Assert.Equal(1, CInt(Scalar(objSvc, "Select OrderNode4Flag From SvcOrderNode Where TrkCarBillID=44")))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub LogsWrittenWithTheirLinks()
        Dim objSvc = NewService()
        ' Each helper writes its arguments into its own link column: the fourth TMS link is 4
        ' (TrkTruckBillID), the tenth WMS link is 20 (WMSStkFeeMakeID), the MT key is KEY1 and the
        ' first B2C link is 30.
        G_MakeLogTMS(objSvc, SysLogType.Log_TMS_CarBill, "tms", 1, 2, 3, 4)
        G_MakeLogWMS(objSvc, SysLogType.Log_WMS_OutPreMain, "wms", 1, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, "INV", "CALL", "BANK")
        G_MakeLogMT(objSvc, SysLogType.Log_MT_Maintain, "mt", 3, "KEY1")
        G_MakeLogB2C(objSvc, SysLogType.Log_B2C_Express, "b2c", 30, 31, 1)
        OMSLog(objSvc, 77, "oms")
        ' GetAccLogSQL returns SQL rather than writing, so the test runs it itself.
        Assert.True(objSvc.DB_ExecUpdateSQL(GetAccLogSQL(objSvc, 88, 101, "acc", "I1", "C1", "K1", "S1", 12.5D, 2, "B1", "F1")))
        Assert.Equal(4, CInt(Scalar(objSvc, "Select TrkTruckBillID From SysAccLog Where OperateNote='tms'")))
        Assert.Equal(20, CInt(Scalar(objSvc, "Select WMSStkFeeMakeID From SysAccLog Where OperateNote='wms'")))
        Assert.Equal("KEY1", CStr(Scalar(objSvc, "Select MTKeyNo From SysAccLog Where OperateNote='mt'")))
        Assert.Equal(30, CInt(Scalar(objSvc, "Select B2CExpressID From SysAccLog Where OperateNote='b2c'")))
        Assert.Equal(77, CInt(Scalar(objSvc, "Select Out1ID From SysAccLog Where OperateNote='oms'")))
        Assert.Equal(12.5D, CDec(Scalar(objSvc, "Select OverFeeAmount From SysAccLog Where AccountID=88")))
        ' Six rows, one for each helper, are all recorded under P001.
        Assert.Equal(6, Count(objSvc, "Select * From SysAccLog Where OperatePersonNo='P001'"))
        AssertNoSqlErrors(objSvc)
    End Sub
End Class
