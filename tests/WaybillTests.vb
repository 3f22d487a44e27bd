''' <summary>
''' Drives the waybill (TrkCarBill) through its life on a fresh database per test. The tests cover
''' loading whole stocks, stock lines, direct orders and bar-coded cargo, then saving, deleting and
''' note building. They also cover the liner route copy, the status chain to closed, unloading into
''' a next site and the push to a warehouse outbound plan. OrderInStock provides the shared starting
''' point, and TransportTests uses it too. Most tests read results back with direct SQL and end with
''' AssertNoSqlErrors, because database errors are logged instead of raised.
''' </summary>
Public Class WaybillTests

    ''' <summary>A TMS order with one cargo line of 10 pieces, 100 kg, 2 m3 booked into the pick-up site.</summary>
    Friend Shared Function OrderInStock(objSvc As SysServer, ByRef lStockID As Integer, ByRef lStockItemID As Integer) As Integer
        ' NewOrder creates the order, and AddLine adds the cargo line that gets booked into stock.
        Dim lOrderID = OrderTests.NewOrder(objSvc).Obj_OrderBill.OrderBillID
        OrderTests.AddLine(objSvc, lOrderID, 10, 100, 2)
        ' The stock row at ScuShen is the pick-up site booking that adding the line produced. Its
        ' single stock item is what tests load or split.
        lStockID = CInt(Scalar(objSvc, "Select TrkStockID From TrkStock Where StockSiteNo='ScuShen' And OrderBillID=" & lOrderID))
        lStockItemID = CInt(Scalar(objSvc, "Select TrkStockItemID From TrkStockItem Where TrkStockID=" & lStockID))
        Return lOrderID
    End Function

    ''' <summary>
    ''' Each caller gets its own instance bound to the service. ErrorMessage is read from the same
    ''' instance that made the failing call.
    ''' </summary>
    Private Shared Function NewCarBill(objSvc As SysServer) As TrkCarBill
        Dim objCar As New TrkCarBill
        objCar.SetService(objSvc)
        Return objCar
    End Function

    <Fact>
    Public Sub WholeStockLoadedOntoNewWaybill()
        Dim objSvc = NewService()
        Dim lStockID, lItemID As Integer
        Dim lOrderID = OrderInStock(objSvc, lStockID, lItemID)
        Dim objCar = NewCarBill(objSvc)
        ' MakeCarStock takes the stock ID as a string and returns the new waybill ID. A value of 0
        ' or less means failure, with the reason in ErrorMessage.
        Dim lCarID = objCar.MakeCarStock(CStr(lStockID))
        Assert.True(lCarID > 0, objCar.ErrorMessage)
        Dim objBill = objSvc.DB_ExecSelectSQLTable("Select * From TrkCarBill Where TrkCarBillID=" & lCarID).Rows(0)
        ' The flow number starts with CB and the bar code with BC. The totals copy the stock's 10
        ' pieces, 100 kg and 2 m3.
        Assert.StartsWith("CB", CStr(objBill("CarBillFlowNo")))
        Assert.StartsWith("BC", CStr(objBill("CarBillBarCode")))
        Assert.Equal(10D, CDec(objBill("CarTotalQty")))
        Assert.Equal(100D, CDec(objBill("CarTotalWT")))
        Assert.Equal(2D, CDec(objBill("CarTotalVol")))
        Assert.Equal(lOrderID, CInt(Scalar(objSvc, "Select OrderBillID From TrkTransBill Where TrkCarBillID=" & lCarID)))
        ' The whole stock item is marked out, and one transport item carries all 10 pieces.
        Assert.Equal(10D, CDec(Scalar(objSvc, "Select StockItemOutQty From TrkStockItem Where TrkStockItemID=" & lItemID)))
        Assert.Equal(10D, CDec(Scalar(objSvc, "Select TransItemQty From TrkTransItem")))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub PartLoadsAndOverStockRefused()
        Dim objSvc = NewService()
        Dim lStockID, lItemID As Integer
        OrderInStock(objSvc, lStockID, lItemID)
        Dim objCar = NewCarBill(objSvc)
        ' Item IDs and amounts go in as strings. This loads 4 of the 10 pieces with 40 kg and
        ' volume "0".
        Dim lCarID = objCar.MakeCarStockItems(CStr(lItemID), "4", "40", "0")
        Assert.True(lCarID > 0, objCar.ErrorMessage)
        ' The outbound detail shows volume 0.8, which equals the item's 2 m3 × 4/10.
        Assert.Equal(0.8D, CDec(Scalar(objSvc, "Select StockDtlVol From TrkStockDetail Where StockDtlInOutType=1")))
        ' Only 10 − 4 = 6 pieces remain, so asking for 7 is refused, while 6 in the next call is
        ' accepted.
        Assert.False(objCar.MakeStowageStockItem(lCarID, lItemID, "", 7, 70, 1))
        Assert.Equal("配车数量不能大于库存数量！", objCar.ErrorMessage)
        Assert.True(objCar.MakeStowageStockItem(lCarID, lItemID, "", 6, 60, 1.2))
        ' The second stowage still leaves a single outbound detail row.
        Assert.Equal(1, Count(objSvc, "Select * From TrkStockDetail Where StockDtlInOutType=1"))
        ' The waybill total reaches 4 + 6 = 10.
        Assert.Equal(10D, CDec(Scalar(objSvc, "Select CarTotalQty From TrkCarBill Where TrkCarBillID=" & lCarID)))
        ' A zero quantity makes MakeCarStockItems return 0 instead of a waybill ID.
        Assert.Equal(0, objCar.MakeCarStockItems(CStr(lItemID), "0", "0", "0"))
        Assert.Equal("数量不能为零!", objCar.ErrorMessage)
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub OrderSentDirectlyAndCargoItemLoadedByBarCode()
        Dim objSvc = NewService()
        Dim lStockID, lItemID As Integer
        Dim lOrderID = OrderInStock(objSvc, lStockID, lItemID)
        Dim objCar = NewCarBill(objSvc)
        ' Sending the order directly puts it at status 30. A second attempt returns −1, because
        ' the stock already has an outbound entry.
        Dim lCarID = objCar.MakeCarOrderBillDirect(lOrderID, 0, "")
        Assert.True(lCarID > 0, objCar.ErrorMessage)
        Assert.Equal(30, OrderTests.Status(objSvc, lOrderID))
        Assert.Equal(-1, objCar.MakeCarOrderBillDirect(lOrderID, 0, ""))
        Assert.Equal("已经有出库，不可操作!", objCar.ErrorMessage)

        ' This adds a second order and overwrites lStockID and lItemID with its stock.
        Dim lOrder2 = OrderInStock(objSvc, lStockID, lItemID)
        ' The setup ties the second order to sub-order code SUB1 and its cargo to material M1 with
        ' bar code 690001. It sets the shipper's Notifier2 to L-SH and the waybill carrier to
        ' CAR1. It also adds fee group FG1 of type 3 for customer CAR1 and liner L-SH.
        objSvc.DB_ExecUpdateSQL("Update SvcOrderBill Set SubOrderBillCode='SUB1' Where OrderBillID=" & lOrder2 & ";Update TrkCargoItem Set TrkCargoNo='M1' Where OrderBillID=" & lOrder2 &
                                ";Insert Into MTMaterial (MaterialNo,MaterialBarCode) Values ('M1','690001');Update SvcOrderShipper Set Notifier2='L-SH' Where OrderShipperID=(Select OrderShipperID From SvcOrderBill Where OrderBillID=" & lOrder2 & ")" &
                                ";Update TrkCarBill Set TruckCarrierNo='CAR1' Where TrkCarBillID=" & lCarID & ";Insert Into MTFeeGroup (FeeGroupNo,CustomerNo,LinerNo,FeeGroupType,CreditDebitType) Values ('FG1','CAR1','L-SH',3,0)")
        ' A cargo stowage with weight 0 is refused, and with 20 it is accepted.
        Assert.False(objCar.MakeStowageCargoItem(lCarID, "SUB1", "690001", 2, 0, 0))
        Assert.Equal("运输重量不能为空！", objCar.ErrorMessage)
        Assert.True(objCar.MakeStowageCargoItem(lCarID, "SUB1", "690001", 2, 20, 0), objCar.ErrorMessage)
        Dim objBill = objSvc.DB_ExecSelectSQLTable("Select * From TrkCarBill Where TrkCarBillID=" & lCarID).Rows(0)
        ' The 2 bar-coded pieces are added to the 10 already on the waybill, giving 12.
        Assert.Equal(12D, CDec(objBill("CarTotalQty")))
        ' The liner number comes from the shipper's Notifier2. OPNote gets the fee group that
        ' matches carrier CAR1 and liner L-SH.
        Assert.Equal("L-SH", CStr(objBill("CarBillLinerNo")))
        Assert.Equal("FG1", CStr(objBill("OPNote")))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub WaybillSaveDeleteNoteAndLookups()
        Dim objSvc = NewService()
        Dim lStockID, lItemID As Integer
        Dim lOrderID = OrderInStock(objSvc, lStockID, lItemID)
        ' This makes an empty waybill from the order. Its site comes from login parameter 112,
        ' SITE01.
        Dim lEmpty = SubMakeCarBillFromOBL(objSvc, lOrderID, 1)
        Assert.True(lEmpty > 0)
        Assert.Equal("SITE01", CStr(Scalar(objSvc, "Select CarBillSiteNo From TrkCarBill Where TrkCarBillID=" & lEmpty)))
        ' Order nodes, liner stops and verify rows point at the empty waybill. Delete must remove
        ' all three along with it.
        objSvc.DB_ExecUpdateSQL("Insert Into SvcOrderNode (TrkCarBillID) Values (" & lEmpty & ");Insert Into TrkCarLiner (TrkCarBillID) Values (" & lEmpty & ");Insert Into TrkCarVerify (TrkCarBillID) Values (" & lEmpty & ")")
        Dim objCar = NewCarBill(objSvc)
        Assert.True(objCar.Delete(lEmpty), objCar.ErrorMessage)
        Assert.Equal(0, Count(objSvc, "Select * From SvcOrderNode Where TrkCarBillID=" & lEmpty))
        Assert.Equal(0, Count(objSvc, "Select * From TrkCarLiner Where TrkCarBillID=" & lEmpty))
        Assert.Equal(0, Count(objSvc, "Select * From TrkCarVerify Where TrkCarBillID=" & lEmpty))

        ' The stock note is the pick-up requirement that MakeCarStock appends to the waybill note.
        ' The note starts with the order code, which begins with TO.
        objSvc.DB_ExecUpdateSQL("Update SvcOrderStock Set StockNote='call first' Where OrderStockID=(Select OrderStockID From SvcOrderBill Where OrderBillID=" & lOrderID & ")")
        Dim lCarID = objCar.MakeCarStock(CStr(lStockID))
        Assert.StartsWith("委托单号为：TO", CStr(Scalar(objSvc, "Select CarBillNote From TrkCarBill Where TrkCarBillID=" & lCarID)))
        Assert.EndsWith(" 提货要求:call first", CStr(Scalar(objSvc, "Select CarBillNote From TrkCarBill Where TrkCarBillID=" & lCarID)))
        ' The lookups map a stock item to its order and a transport item to its waybill. An
        ' unknown stock item gives −1.
        Assert.Equal(lOrderID, SubGetStockItemOBLID(objSvc, lItemID))
        Dim lTransItemID = CInt(Scalar(objSvc, "Select TrkTransItemID From TrkTransItem"))
        Assert.Equal(lCarID, SubGetTransItemCarBillID(objSvc, lTransItemID))
        Assert.Equal(-1, SubGetStockItemOBLID(objSvc, 9999))
        ' A second order on the waybill: the note, made again, names both orders.
        Dim lStock2, lItem2 As Integer
        Dim lOrder2 = OrderInStock(objSvc, lStock2, lItem2)
        objSvc.DB_ExecUpdateSQL("Update SvcOrderBill Set MBLNote='ring' Where OrderBillID=" & lOrder2)
        ' MakeStowageStock adds the second order's whole stock to the existing waybill.
        Assert.True(objCar.MakeStowageStock(lCarID, lStock2, ""), objCar.ErrorMessage)
        ' Clearing the note makes MakeCarBillNote rebuild it from every order on the waybill.
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set CarBillNote='' Where TrkCarBillID=" & lCarID)
        objCar.MakeCarBillNote(lCarID)
        ' The rebuilt note has one part per order. The first order's part carries its pick-up
        ' requirement. After a CR-LF and a slash, the second order's part carries its delivery
        ' requirement taken from MBLNote.
        Assert.Equal("委托单号为：" & CStr(Scalar(objSvc, "Select OrderBillCode From SvcOrderBill Where OrderBillID=" & lOrderID)) & " 提货要求:call first" & vbCrLf &
                     "/委托单号为：" & CStr(Scalar(objSvc, "Select OrderBillCode From SvcOrderBill Where OrderBillID=" & lOrder2)) & " 送货货要求:ring",
                     CStr(Scalar(objSvc, "Select CarBillNote From TrkCarBill Where TrkCarBillID=" & lCarID)))

        ' A waybill with goods is refused deletion.
        Assert.False(objCar.Delete(lCarID))
        Assert.Equal("此运单下有货物，不可删除!", objCar.ErrorMessage)
        ' A second empty waybill with a fee row is refused deletion. After CarAirSeaType 1 and a
        ' code are set, it is refused as already pushed.
        Dim lFeeCar = SubMakeCarBillFromOBL(objSvc, lOrderID, 1)
        objSvc.DB_ExecUpdateSQL("Insert Into SvcOrderFee (TrkCarBillID) Values (" & lFeeCar & ")")
        Assert.False(objCar.Delete(lFeeCar))
        Assert.Equal("此运单下有费用，不可删除!", objCar.ErrorMessage)
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set CarAirSeaType=1,CarBillCode='P1' Where TrkCarBillID=" & lFeeCar)
        Assert.False(objCar.Delete(lFeeCar))
        Assert.StartsWith("运单已推送", objCar.ErrorMessage)
        ' An ID of 0 is also refused.
        Assert.False(objCar.Delete(0))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub WaybillRouteCopiedFromLiner()
        Dim objSvc = NewService()
        ' Liner L1 has two stops, SH at index 1 with type 10 and BJ at index 2 with type 11. L2 is
        ' there only to show that other liners are not copied.
        objSvc.DB_ExecUpdateSQL("Insert Into TsLinerSite (LinerNo,LinerSiteNo,LinerSiteIdx,LinerSiteType) Values ('L1','BJ',2,11),('L1','SH',1,10),('L2','GZ',1,10)")
        ' This makes a waybill with no order, to which the liner is assigned next.
        Dim lCarID = SubMakeCarBillFromOBL(objSvc, -1, 0)
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set CarBillLinerNo='L1' Where TrkCarBillID=" & lCarID)
        Dim objCar = NewCarBill(objSvc)
        ' Running the copy twice still leaves 2 rows, so a repeat call does not add duplicate
        ' stops.
        Assert.True(objCar.MakeDefLiner(lCarID, 0))
        Assert.True(objCar.MakeDefLiner(lCarID, 0))
        Dim objRows = objSvc.DB_ExecSelectSQLTable("Select LinerSiteNo,LinerSiteIdx,LinerkSiteType From TrkCarLiner Where TrkCarBillID=" & lCarID & " Order By LinerSiteIdx").Rows
        Assert.Equal(2, objRows.Count)
        ' In index order SH comes first, and BJ keeps its type 11.
        Assert.Equal("SH", CStr(objRows(0)("LinerSiteNo")))
        Assert.Equal(11, CInt(objRows(1)("LinerkSiteType")))
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set CarBillLinerNo='' Where TrkCarBillID=" & lCarID)
        ' Without a liner number the copy fails with the data-error message.
        Assert.False(objCar.MakeDefLiner(lCarID, 0))
        Assert.Equal("数据错误，请检查!", objCar.ErrorMessage)
    End Sub

    ''' <summary>
    ''' Returns the ID of a waybill loaded with one whole stock and passes back the order ID through
    ''' ByRef.
    ''' </summary>
    Private Shared Function LoadedWaybill(objSvc As SysServer, ByRef lOrderID As Integer) As Integer
        Dim lStockID, lItemID As Integer
        lOrderID = OrderInStock(objSvc, lStockID, lItemID)
        Return NewCarBill(objSvc).MakeCarStock(CStr(lStockID))
    End Function

    Private Shared Function CarStatus(objSvc As SysServer, lCarID As Integer) As Integer
        Return CInt(Scalar(objSvc, "Select CarBillStatus From TrkCarBill Where TrkCarBillID=" & lCarID))
    End Function

    <Fact>
    Public Sub WaybillStatusFlowToClosedWithOrdersFollowing()
        Dim objSvc = NewService()
        Dim lOrderID As Integer
        Dim lCarID = LoadedWaybill(objSvc, lOrderID)
        Dim objCar = NewCarBill(objSvc)
        ' Stowage moves the order to status 25. The calls that follow walk the waybill through
        ' ready, end load, verify, begin load and depart in that order.
        Assert.True(objCar.MakeStatusStowage(lCarID))
        Assert.Equal(25, OrderTests.Status(objSvc, lOrderID))
        Assert.True(objCar.MakeStatusReady(lCarID))
        Assert.True(objCar.MakeStatusEndLoad(lCarID))
        Assert.True(objCar.MakeStatusVerify(lCarID))
        Assert.True(objCar.MakeStatusBeginLoad(lCarID))
        Dim objTrace As New TrkTrace
        objTrace.TraceAddress = "Shanghai depot"
        ' The trace is used here only as data for departure. The trace row it produces records
        ' waybill status 30.
        Assert.True(objCar.MakeStatusDepart(lCarID, objTrace))
        Assert.Equal(30, CInt(Scalar(objSvc, "Select CurrCBLStatus From TrkTrace Where TrkCarBillID=" & lCarID)))
        ' Once the waybill has departed, it cannot go back to ready.
        Assert.False(objCar.MakeStatusReady(lCarID))
        Assert.Equal("当前状态为发车,不可操作!", objCar.ErrorMessage)
        ' In transit moves the order to status 50.
        Assert.True(objCar.MakeStatusInTransit(lCarID))
        Assert.Equal(50, OrderTests.Status(objSvc, lOrderID))
        Assert.True(objCar.MakeStatusTransit(lCarID))
        ' Arrival is refused until the order itself has a trip trace.
        Assert.False(objCar.MakeStatusArrive(lCarID))
        Assert.Equal("运单下存在无行程跟踪信息的订单，不可操作!", objCar.ErrorMessage)
        ' The trace needs the service only when it writes its own records.
        objTrace.SetService(objSvc)
        objTrace.MakeTrace(lOrderID, lCarID, "", 50, 510, 2, "Tianjin", "on the road", 0, 0, Now, 1, 0)
        Assert.True(objCar.MakeStatusArrive(lCarID))
        Assert.True(objCar.MakeStatusUnload(lCarID))
        ' Closing is refused before signing.
        Assert.False(objCar.SubCarBillClose(lCarID, 1))
        Assert.Equal("当前状态不为签收，不能修改为已完成", objCar.ErrorMessage)
        ' This trace with status 200 lets sending for signature succeed and move both the waybill
        ' and the order to 200.
        objTrace.MakeTrace(lOrderID, lCarID, "", 200, 90, 2, "Beijing", "signed", 0, 0, Now, 1, 0)
        Assert.True(objCar.MakeStatusSendSign(lCarID))
        Assert.Equal(200, CarStatus(objSvc, lCarID))
        Assert.Equal(200, OrderTests.Status(objSvc, lOrderID))
        ' With flag 0, closing stops when no payable fee exists, and the message asks for
        ' confirmation. Flag 1 goes ahead and reaches 215, sets CarOverFlag, moves the order to
        ' 215 and writes one access-log entry.
        Assert.False(objCar.SubCarBillClose(lCarID, 0))
        Assert.Equal("当前运单应付未存在费用记录，是否要继续完成操作？！", objCar.ErrorMessage)
        Assert.True(objCar.SubCarBillClose(lCarID, 1), objCar.ErrorMessage)
        Assert.Equal(215, CarStatus(objSvc, lCarID))
        Assert.Equal(1, CInt(Scalar(objSvc, "Select CarOverFlag From TrkCarBill Where TrkCarBillID=" & lCarID)))
        Assert.Equal(215, OrderTests.Status(objSvc, lOrderID))
        Assert.Equal(1, Count(objSvc, "Select * From SysAccLog Where TrkCarBillID=" & lCarID & " And OperateNote='运单状态操作至完成'"))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub UnloadIntoNextSiteAndCancel()
        Dim objSvc = NewService()
        ' An older waybill first, so that the new one's ID is not the order's.
        objSvc.DB_ExecUpdateSQL("Insert Into MTSite (SiteNo,SiteNameC) Values ('ST02','Beijing station');Insert Into TrkCarBill (CarBillCode) Values ('OLD')")
        Dim lOrderID As Integer
        Dim lCarID = LoadedWaybill(objSvc, lOrderID)
        ' CarBillType 1 is set on the waybill before it is unloaded into storage.
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set CarBillType=1 Where TrkCarBillID=" & lCarID)
        Dim objCar = NewCarBill(objSvc)
        ' The one-row selection supplies VANTYPE and FixDocIndex to MakeInStorage. The call
        ' unloads the waybill's cargo for the order into ST02.
        objCar.MakeInStorage(objSvc.DB_ExecSelectSQL("Select 1 As VANTYPE, 0 As FixDocIndex"), lCarID, "ST02", lOrderID)
        Dim objStock = objSvc.DB_ExecSelectSQLTable("Select * From TrkStock Where StockSiteNo='ST02'").Rows(0)
        ' The new ST02 stock has site type 12 and takes all 10 pieces and 100 kg. The transport
        ' item shows 10 arrived.
        Assert.Equal(12, CInt(objStock("StockSiteType")))
        Assert.Equal(10D, CDec(objStock("StockInQty")))
        Assert.Equal(100D, CDec(objStock("StockInWT")))
        Dim lTransBillID = CInt(Scalar(objSvc, "Select TrkTransBillID From TrkTransBill Where TrkCarBillID=" & lCarID))
        Dim lTransItemID = CInt(Scalar(objSvc, "Select TrkTransItemID From TrkTransItem Where TrkTransBillID=" & lTransBillID))
        Assert.Equal(10D, CDec(Scalar(objSvc, "Select TransArriQty From TrkTransItem Where TrkTransItemID=" & lTransItemID)))

        Dim objStk As New TrkStock
        objStk.SetService(objSvc)
        ' The bill is already fully unloaded, so stocking it in again is refused.
        Assert.False(objStk.MakeStkInTransBill("ST02", 12, lTransBillID))
        Assert.Equal("订单都已经卸车!", objStk.ErrorMessage)
        ' Cancelling the stock-in zeroes ST02 and puts the order back to in transit, status 50.
        Assert.True(objStk.MakeStkInStockCancel(CInt(objStock("TrkStockID"))), objStk.ErrorMessage)
        Assert.Equal(0D, CDec(Scalar(objSvc, "Select StockInQty From TrkStock Where StockSiteNo='ST02'")))
        Assert.Equal(50, OrderTests.Status(objSvc, lOrderID))

        ' This stocks in 4 of the 10 pieces, and the ST02 weight becomes 40.
        Assert.True(objStk.MakeStkInTransItem("ST02", 12, lTransItemID, 4, -1, -1, 1, 10, 0, 0, 0, 0), objStk.ErrorMessage)
        Assert.Equal(40D, CDec(Scalar(objSvc, "Select StockInWT From TrkStock Where StockSiteNo='ST02'")))
        ' Only 10 − 4 = 6 pieces are still in transit, so 7 is refused.
        Assert.False(objStk.MakeStkInTransItem("ST02", 12, lTransItemID, 7, -1, -1))
        Assert.Equal("入库数量不能大于在途数量！", objStk.ErrorMessage)
        ' Cancelling the item stock-in sets its arrived quantity back to 0.
        Assert.True(objStk.MakeStkInTransItemCancel(lTransItemID), objStk.ErrorMessage)
        Assert.Equal(0D, CDec(Scalar(objSvc, "Select TransArriQty From TrkTransItem Where TrkTransItemID=" & lTransItemID)))
        ' The arrival and cancellation steps so far leave 3 log rows with these notes.
        Assert.Equal(3, Count(objSvc, "Select * From SysAccLog Where TrkCarBillID=" & lCarID & " And (OperateNote Like '运单货物到达入库%' Or OperateNote Like '货物取消配载%')"))
        ' A second cancellation is refused because nothing is stocked in.
        Assert.False(objStk.MakeStkInTransItemCancel(lTransItemID))
        Assert.Equal("未入库，不可操作！", objStk.ErrorMessage)
        ' Stocking in the whole waybill brings all 10 pieces into ST02 again.
        Assert.True(objStk.MakeStkInCarBill("ST02", 12, lCarID, 0), objStk.ErrorMessage)
        Assert.Equal(10D, CDec(Scalar(objSvc, "Select StockInQty From TrkStock Where StockSiteNo='ST02'")))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub VehiclePushedToOutboundPlan()
        Dim objSvc = NewService()
        ' This makes a bare waybill whose CarBillCode is matched against the outbound plan flow
        ' number.
        Dim lCarID = SubMakeCarBillFromOBL(objSvc, -1, 0)
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set CarBillCode='OUT-7',CarCode='沪A12345',DriverNo='D01',DriverMobile='139' Where TrkCarBillID=" & lCarID)
        Dim objCar = NewCarBill(objSvc)
        ' Without a plan carrying flow number OUT-7, the push is refused.
        Assert.False(objCar.MakeWMSCarCode(lCarID))
        Assert.Equal("为查询到出库计划！", objCar.ErrorMessage)
        objSvc.DB_ExecUpdateSQL("Insert Into WMSOutPreMain (OutPreMainFlowNo) Values ('OUT-7')")
        ' The push copies the car number, DriverNo and DriverMobile into the plan's car,
        ' driver-name and driver-phone fields.
        Assert.True(objCar.MakeWMSCarCode(lCarID))
        Dim objRow = objSvc.DB_ExecSelectSQLTable("Select * From WMSOutPreMain").Rows(0)
        Assert.Equal("沪A12345", CStr(objRow("OutPreMainCarNum")))
        Assert.Equal("D01", CStr(objRow("OutPreMainDriverName")))
        Assert.Equal("139", CStr(objRow("OutPreMainDriverTel")))
        ' An unknown waybill ID returns False.
        Assert.False(objCar.MakeWMSCarCode(9999))
    End Sub
End Class
