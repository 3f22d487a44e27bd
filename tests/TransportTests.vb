''' <summary>
''' Checks transport bills and their items against the waybill they ride on. Loaded builds the
''' shared fixture: an order booked into pick-up stock, then loaded whole onto a new waybill, which
''' creates one bill and one item. Each test edits rows directly to reach guard cases. The test then
''' checks that deletion undoes the loading in the items, stock, waybill totals and order status.
''' Each test ends with AssertNoSqlErrors, because database errors go to the debug log instead of
''' failing the call.
''' </summary>
Public Class TransportTests

    ''' <summary>
    ''' Returns the waybill ID and passes back the order, bill and item IDs through ByRef. The bill
    ''' and item are found through the waybill, because MakeCarStock returns only the waybill ID.
    ''' </summary>
    Private Shared Function Loaded(objSvc As SysServer, ByRef lOrderID As Integer, ByRef lTransBillID As Integer, ByRef lTransItemID As Integer) As Integer
        Dim lStockID, lItemID As Integer
        lOrderID = WaybillTests.OrderInStock(objSvc, lStockID, lItemID)
        Dim objCar As New TrkCarBill
        objCar.SetService(objSvc)
        Dim lCarID = objCar.MakeCarStock(CStr(lStockID))
        lTransBillID = CInt(Scalar(objSvc, "Select TrkTransBillID From TrkTransBill Where TrkCarBillID=" & lCarID))
        lTransItemID = CInt(Scalar(objSvc, "Select TrkTransItemID From TrkTransItem Where TrkTransBillID=" & lTransBillID))
        Return lCarID
    End Function

    <Fact>
    Public Sub TransportBillDepartsAndIsDeletedWithItsItems()
        Dim objSvc = NewService()
        Dim lOrderID, lBillID, lItemID As Integer
        Dim lCarID = Loaded(objSvc, lOrderID, lBillID, lItemID)
        ' The bill takes the order's 10 pieces and a flow number that starts with TB.
        Assert.StartsWith("TB", CStr(Scalar(objSvc, "Select TransBillFlowNo From TrkTransBill Where TrkTransBillID=" & lBillID)))
        Assert.Equal(10D, CDec(Scalar(objSvc, "Select TransBillQty From TrkTransBill Where TrkTransBillID=" & lBillID)))
        Dim objBill As New TrkTransBill
        objBill.SetService(objSvc)
        ' Departure moves the bill to status 1. A second departure is refused with the
        ' wrong-status message, and cancelling the departure can likewise only happen once.
        Assert.True(objBill.MakeDepart(lBillID))
        Assert.Equal(1, CInt(Scalar(objSvc, "Select TransBillStatus From TrkTransBill Where TrkTransBillID=" & lBillID)))
        Assert.False(objBill.MakeDepart(lBillID))
        Assert.Equal("当前状态错误!", objBill.ErrorMessage)
        Assert.True(objBill.MakeDepartCancel(lBillID))
        Assert.False(objBill.MakeDepartCancel(lBillID))

        ' Waybill status 35 blocks deletion with the loading-finished message. CarAirSeaType 2
        ' blocks it as a pushed waybill. Only status 5 with type 0 lets it through.
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set CarBillStatus=35 Where TrkCarBillID=" & lCarID)
        Assert.False(objBill.SubJudge(lBillID))
        Assert.Equal("已经装货完成，不可删除!", objBill.ErrorMessage)
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set CarBillStatus=5,CarAirSeaType=2 Where TrkCarBillID=" & lCarID)
        Assert.False(objBill.SubJudge(lBillID))
        Assert.Equal("运单推送联塑。不可取消配载", objBill.ErrorMessage)
        objSvc.DB_ExecUpdateSQL("Update TrkCarBill Set CarAirSeaType=0 Where TrkCarBillID=" & lCarID)
        Assert.True(objBill.SubJudge(lBillID), objBill.ErrorMessage)
        ' Deleting the bill undoes the loading. Items are gone, the stock's out quantity is back
        ' to 0, the waybill returns to status 0 with a total of 0, and the order falls back to
        ' status 5.
        Assert.Equal(0, Count(objSvc, "Select * From TrkTransItem"))
        Assert.Equal(0D, CDec(Scalar(objSvc, "Select Sum(StockItemOutQty) From TrkStockItem")))
        Dim objCarRow = objSvc.DB_ExecSelectSQLTable("Select CarBillStatus,CarTotalQty From TrkCarBill Where TrkCarBillID=" & lCarID).Rows(0)
        Assert.Equal(0, CInt(objCarRow("CarBillStatus")))
        Assert.Equal(0D, CDec(objCarRow("CarTotalQty")))
        Assert.Equal(5, OrderTests.Status(objSvc, lOrderID))

        ' A bill not on a waybill yet is deleted as well.
        objSvc.DB_ExecUpdateSQL("Insert Into TrkTransBill (OrderBillID) Values (" & lOrderID & ")")
        ' This bill has no TrkCarBillID, and SubJudge still removes it.
        Assert.True(objBill.SubJudge(CInt(Scalar(objSvc, "Select TrkTransBillID From TrkTransBill"))), objBill.ErrorMessage)
        Assert.Equal(0, Count(objSvc, "Select * From TrkTransBill"))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub TransportItemTotalsUnpackingAndDelete()
        Dim objSvc = NewService()
        ' ST02 must exist as a site before cargo can be stocked into it there.
        objSvc.DB_ExecUpdateSQL("Insert Into MTSite (SiteNo,SiteNameC) Values ('ST02','Beijing station')")
        Dim lOrderID, lBillID, lItemID As Integer
        Loaded(objSvc, lOrderID, lBillID, lItemID)
        Dim objItem As New TrkTransItem
        objItem.SetService(objSvc)
        ' Unpacking is refused while the item is not yet stocked in at a site.
        Assert.False(objItem.MakeUnpacking(lItemID, 3, 30, 0.6D))
        Assert.Equal("该运输零件存在多条入库或未入库，不可进行退包操作！", objItem.ErrorMessage)
        Dim objStk As New TrkStock
        objStk.SetService(objSvc)
        Assert.True(objStk.MakeStkInTransBill("ST02", 12, lBillID), objStk.ErrorMessage)
        ' Taking 3 pieces, 30 kg and 0.6 m3 back out leaves the item at 10 − 3 = 7 pieces and 100
        ' − 30 = 70 kg. Its arrived quantity and the bill quantity follow to 7.
        Assert.True(objItem.MakeUnpacking(lItemID, 3, 30, 0.6D), objItem.ErrorMessage)
        Dim objRow = objSvc.DB_ExecSelectSQLTable("Select * From TrkTransItem Where TrkTransItemID=" & lItemID).Rows(0)
        Assert.Equal(7D, CDec(objRow("TransItemQty")))
        Assert.Equal(7D, CDec(objRow("TransArriQty")))
        Assert.Equal(70D, CDec(objRow("TransItemWT")))
        Assert.Equal(7D, CDec(Scalar(objSvc, "Select TransBillQty From TrkTransBill Where TrkTransBillID=" & lBillID)))
        ' The 3 unpacked pieces return to the pick-up site stock, where in minus out gives 10 − 7
        ' = 3.
        Assert.Equal(3D, CDec(Scalar(objSvc, "Select StockItemInQty-StockItemOutQty From TrkStockItem,TrkStock Where TrkStockItem.TrkStockID=TrkStock.TrkStockID And StockSiteNo='ScuShen'")))

        Dim objNew As New TrkTransItem
        objNew.SetService(objSvc)
        ' An item with no bill ID is refused on save.
        Assert.False(objNew.SaveToDB())
        Assert.Equal("TransBillID不能为空!", objNew.ErrorMessage)
        ' Deleting the last item also deletes its bill and returns the stock's out quantity to 0.
        Assert.True(objItem.SubJudge(lItemID), objItem.ErrorMessage)
        Assert.Equal(0, Count(objSvc, "Select * From TrkTransItem"))
        Assert.Equal(0, Count(objSvc, "Select * From TrkTransBill"))
        Assert.Equal(0D, CDec(Scalar(objSvc, "Select Sum(StockItemOutQty) From TrkStockItem")))

        ' An item whose bill is not on a waybill yet is deleted as well.
        objSvc.DB_ExecUpdateSQL("Insert Into TrkTransBill (OrderBillID) Values (" & lOrderID & ");Insert Into TrkTransItem (TrkTransBillID) Values (last_insert_rowid())")
        Assert.True(objItem.SubJudge(CInt(Scalar(objSvc, "Select TrkTransItemID From TrkTransItem"))), objItem.ErrorMessage)
        Assert.Equal(0, Count(objSvc, "Select * From TrkTransItem"))
        AssertNoSqlErrors(objSvc)
    End Sub
End Class
