''' <summary>
''' Drives cargo lines, stock sites, stock items, stock details and pallets through a fresh service
''' in each test, then checks the resulting rows with raw SQL. Small helpers read single figures
''' from TrkStock, TrkCargoItem and TrkStockItem. AssertStockAddsUp checks that details sum to their
''' item and items to their stock. Every scenario starts from an order made by OrderTests.NewOrder,
''' then alternates moves with assertions on quantities, weights, error messages and SysAccLog
''' notes. Refusal tests check each message in the order the validations fire.
''' </summary>
Public Class StockTests

    ''' <summary>A figure of the order's stock at a site (TrkStock column).</summary>
    Private Shared Function Stk(objSvc As SysServer, lOrderID As Integer, strSite As String, strColumn As String) As Decimal
        ' Column and site are spliced into the SQL as given, so only literal test values belong
        ' here; the figure comes from the order's TrkStock row for that site number.
        Return Num(objSvc, "Select " & strColumn & " From TrkStock Where OrderBillID=" & lOrderID & " And StockSiteNo='" & strSite & "'")
    End Function

    Private Shared Function Num(objSvc As SysServer, strSQL As String) As Decimal
        ' SB_MyVal turns the scalar into a Decimal, so every figure is compared as Decimal, which
        ' is why the expected values carry the D suffix.
        Return objSvc.SB_MyVal(Scalar(objSvc, strSQL))
    End Function

    Private Shared Function Line(objSvc As SysServer, lLineID As Integer, strColumn As String) As Decimal
        Return Num(objSvc, "Select " & strColumn & " From TrkCargoItem Where TrkCargoItemID=" & lLineID)
    End Function

    ''' <summary>The line's stock item of a type at a site.</summary>
    Private Shared Function StkItem(objSvc As SysServer, lLineID As Integer, strSite As String, Optional lType As Integer = 0) As Integer
        ' Picks the item by site and stock type; 0 is the normal stock the lines are booked into,
        ' and type 1 finds the damaged item that a type change creates.
        Return CInt(Scalar(objSvc, "Select TrkStockItemID From TrkStockItem i,TrkStock s Where i.TrkStockID=s.TrkStockID And s.StockSiteNo='" & strSite & "' And i.TrkCargoItemID=" & lLineID & " And i.StockItemStkType=" & lType))
    End Function

    ''' <summary>Every stock item sums its details, every stock its items; no SQL error on the way.</summary>
    Private Shared Sub AssertStockAddsUp(objSvc As SysServer)
        ' The template sums one detail column for an item, counting only details whose type
        ' matches the item's stock type; {0} picks Qty or WT and {1} the direction, 0 for in and 1
        ' for out. IFNULL lets an item without details compare against 0.
        Dim strDtl As String = "(Select IFNULL(SUM(StockDtl{0}),0) From TrkStockDetail d Where d.TrkStockItemID=i.TrkStockItemID And d.StockDtlType=i.StockItemStkType And d.StockDtlInOutType={1})"
        Dim strBad As String = "Select * From TrkStockItem i Where StockItemInQty<>" & String.Format(strDtl, "Qty", 0) & " Or StockItemOutQty<>" & String.Format(strDtl, "Qty", 1) &
            " Or StockItemInWT<>" & String.Format(strDtl, "WT", 0) & " Or StockItemOutWT<>" & String.Format(strDtl, "WT", 1)
        ' Every item whose in or out quantity or weight differs from its details is a failure row,
        ' so the count must be 0.
        Assert.Equal(0, Count(objSvc, strBad))
        ' Each stock's in and out quantity, in weight, bad-in quantity and small quantity must
        ' equal the sum over its items.
        Dim strItm As String = "(Select IFNULL(SUM(StockItem{0}),0) From TrkStockItem i Where i.TrkStockID=s.TrkStockID)"
        strBad = "Select * From TrkStock s Where StockInQty<>" & String.Format(strItm, "InQty") & " Or StockOutQty<>" & String.Format(strItm, "OutQty") &
            " Or StockInWT<>" & String.Format(strItm, "InWT") & " Or StockBadInQty<>" & String.Format(strItm, "BadInQty") & " Or StockSmallQty<>" & String.Format(strItm, "SmallQty")
        Assert.Equal(0, Count(objSvc, strBad))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub CargoLineBookedEditedRequantifiedAndDeleted()
        Dim objSvc = NewService()
        ' Material M7 sells at 12 and packs in cartons of weight 2.5 and size 50×40×50; the line
        ' below names only Chairs, yet MakeDefFromMaterial gives it M7 and these figures.
        objSvc.DB_ExecUpdateSQL("Insert Into MTMaterial (MaterialNo,MaterialNameC,PriceSale,ValidFlag) Values ('M7','Chairs',12,1);" &
                                "Insert Into MTPackage (MaterialNo,PackageStyle,WTCount,LenCount,WidCount,HeiCount) Values ('M7','CTN',2.5,50,40,50)")
        Dim objOrder = OrderTests.NewOrder(objSvc)
        Dim lID As Integer = objOrder.Obj_OrderBill.OrderBillID
        Dim objLine As New TrkCargoItem
        objLine.SetService(objSvc)
        objLine.OrderBillID = lID
        objLine.TrkCargoName = "Chairs"
        objLine.CargoItemQty = 4
        Assert.True(objLine.MakeDefFromMaterial())
        Assert.Equal("M7", objLine.TrkCargoNo)
        Assert.Equal("CTN", objLine.CargoItemPackage)
        ' 4 cartons × 2.5 = 10 weight; 4 × 50×40×50 = 400000, asserted as 0.4, which is that total
        ' divided by 1000000; 4 × 12 = 48 amount.
        Assert.Equal(10D, objLine.CargoItemWT)
        Assert.Equal(0.4D, objLine.CargoItemVol)
        Assert.Equal(48D, objLine.CargoItemAmount)
        Assert.True(objLine.SaveToDB(), objLine.ErrorMessage)
        Dim lLine As Integer = objLine.TrkCargoItemID
        ' Saving the new line puts its 4 pieces and 10 weight into the order's ScuShen stock and
        ' sets the order's QuantityCount to 4.
        Assert.Equal(4D, Stk(objSvc, lID, "ScuShen", "StockInQty"))
        Assert.Equal(10D, Stk(objSvc, lID, "ScuShen", "StockInWT"))
        Assert.Equal(4D, Num(objSvc, "Select QuantityCount From SvcOrderQuantity Where OrderQuantityID=" & objOrder.Obj_OrderBill.OrderQuantityID))

        ' A changed line carries its figures into its stock detail, bad and small ones too.
        objLine.CargoItemQty = 6
        ' Bad quantity 1 must reach StockBadInQty, and the new quantity 6 must reach both the
        ' stock and the order's QuantityCount.
        objLine.CargoItemWT = 15
        objLine.CargoItemBadQty = 1
        Assert.True(objLine.SaveToDB(), objLine.ErrorMessage)
        Assert.Equal(6D, Stk(objSvc, lID, "ScuShen", "StockInQty"))
        Assert.Equal(15D, Stk(objSvc, lID, "ScuShen", "StockInWT"))
        Assert.Equal(1D, Stk(objSvc, lID, "ScuShen", "StockBadInQty"))
        Assert.Equal(6D, Num(objSvc, "Select QuantityCount From SvcOrderQuantity Where OrderQuantityID=" & objOrder.Obj_OrderBill.OrderQuantityID))
        AssertStockAddsUp(objSvc)

        ' A quantity change writes through to the stock detail and the transport item.
        objSvc.DB_ExecUpdateSQL("Insert Into TrkTransItem (TrkCargoItemID,TransItemQty) Values (" & lLine & ",6)")
        ' The transport item holds 6, the same as the line, so the change to 5 is allowed and must
        ' carry through to it.
        Dim objCargo As New TrkCargoItem
        objCargo.SetService(objSvc)
        ' The -1 values for weight and volume keep them as they are: weight stays 15 while
        ' quantity drops from 6 to 5.
        Assert.True(objCargo.MakeUpdateQty(lLine, 5, -1, -1), objCargo.ErrorMessage)
        Assert.Equal(5D, Line(objSvc, lLine, "CargoItemQty"))
        Assert.Equal(15D, Line(objSvc, lLine, "CargoItemWT"))
        Assert.Equal(5D, Stk(objSvc, lID, "ScuShen", "StockInQty"))
        Assert.Equal(5D, Num(objSvc, "Select TransItemQty From TrkTransItem Where TrkCargoItemID=" & lLine))
        ' The log note records the old and new pieces, weight and volume in a single entry.
        Assert.Equal(1, Count(objSvc, "Select * From SysAccLog Where OperateNote='事后更新订单件重体,原来：件=6 重=15 体=0.4 更新为：件=5 重=15 体=0.4'"))
        objSvc.DB_ExecUpdateSQL("Update TrkTransItem Set TransItemSignQty=2")
        ' MakeTotal takes the signed quantity 2 from the transport item, keeps bad quantity 1 and
        ' leaves get quantity at 0.
        objCargo.MakeTotal(lLine)
        Assert.Equal(2D, Line(objSvc, lLine, "CargoItemSignQty"))
        Assert.Equal(1D, Line(objSvc, lLine, "CargoItemBadQty"))
        Assert.Equal(0D, Line(objSvc, lLine, "CargoItemGetQty"))
        AssertStockAddsUp(objSvc)

        ' Deleting the line removes its stock items and details and brings ScuShen's in quantity
        ' back to 0, and the totals still add up.
        Assert.True(objCargo.Delete(lLine), objCargo.ErrorMessage)
        Assert.Equal(0, Count(objSvc, "Select * From TrkCargoItem Where TrkCargoItemID=" & lLine))
        Assert.Equal(0, Count(objSvc, "Select * From TrkStockItem Where TrkCargoItemID=" & lLine))
        Assert.Equal(0D, Stk(objSvc, lID, "ScuShen", "StockInQty"))
        Assert.Equal(0, Count(objSvc, "Select * From TrkStockDetail Where TrkCargoItemID=" & lLine))
        AssertStockAddsUp(objSvc)
    End Sub

    <Fact>
    Public Sub LineRefusals()
        Dim objSvc = NewService()
        Dim lID As Integer = OrderTests.NewOrder(objSvc).Obj_OrderBill.OrderBillID
        Dim objLine As New TrkCargoItem
        objLine.SetService(objSvc)
        objLine.CargoItemQty = 1
        ' Order ID is checked before quantity: with quantity 1 and no order, the order message
        ' comes first.
        Assert.False(objLine.SaveToDB())
        Assert.Equal("订单ID不能为空!", objLine.ErrorMessage)
        objLine.OrderBillID = lID
        objLine.CargoItemQty = 0
        Assert.False(objLine.SaveToDB())
        Assert.Equal("数量不能为空!", objLine.ErrorMessage)

        ' AddLine gives 10 pieces, 100 weight and 1 volume, so asking for exactly those figures
        ' again is refused as no change.
        Dim lLine As Integer = OrderTests.AddLine(objSvc, lID, 10, 100, 1).TrkCargoItemID
        Dim objCargo As New TrkCargoItem
        objCargo.SetService(objSvc)
        Assert.False(objCargo.MakeUpdateQty(lLine, 10, 100, 1))
        Assert.Equal("数量没有改变!", objCargo.ErrorMessage)
        ' One barcode row against 10 pieces makes the change to 8 fail the barcode count check.
        objSvc.DB_ExecUpdateSQL("Insert Into TrkCargoBarCode (TrkCargoItemID) Values (" & lLine & ")")
        Assert.False(objCargo.MakeUpdateQty(lLine, 8, -1, -1))
        Assert.Equal("数量和条码数量不一致!", objCargo.ErrorMessage)
        ' With the detail quantity at 4 against the line's 10, the change is refused with the
        ' in/out split message.
        objSvc.DB_ExecUpdateSQL("Delete From TrkCargoBarCode; Update TrkStockDetail Set StockDtlQty=4 Where TrkCargoItemID=" & lLine)
        Assert.False(objCargo.MakeUpdateQty(lLine, 8, -1, -1))
        Assert.Equal("入库出库货物拆分，不可操作!", objCargo.ErrorMessage)
        ' Setting the detail back to 10 clears that check; a transport item of 4 against 10 then
        ' blocks the change as a transport split, and the line still has 10 after all refusals.
        objSvc.DB_ExecUpdateSQL("Update TrkStockDetail Set StockDtlQty=10; Insert Into TrkTransItem (TrkCargoItemID,TransItemQty) Values (" & lLine & ",4)")
        Assert.False(objCargo.MakeUpdateQty(lLine, 8, -1, -1))
        Assert.Equal("运输货物拆分，不可操作!", objCargo.ErrorMessage)
        Assert.Equal(10D, Line(objSvc, lLine, "CargoItemQty"))

        ' Any picked-up quantity on the line blocks deleting it.
        objSvc.DB_ExecUpdateSQL("Update TrkCargoItem Set CargoItemGetQty=1")
        Assert.False(objCargo.Delete(lLine))
        Assert.Equal("已提货，不可删除!", objCargo.ErrorMessage)
        ' Once a transport bill exists for the order, no new line can be saved on it; a count of 1
        ' shows the refused line was never inserted.
        objSvc.DB_ExecUpdateSQL("Insert Into TrkTransBill (OrderBillID) Values (" & lID & ")")
        objLine.ClearData()
        objLine.OrderBillID = lID
        objLine.CargoItemQty = 1
        Assert.False(objLine.SaveToDB())
        Assert.Equal("订单下货物已经配载!", objLine.ErrorMessage)
        Assert.Equal(1, Count(objSvc, "Select * From TrkCargoItem"))
        AssertStockAddsUp(objSvc)
    End Sub

    <Fact>
    Public Sub SelfDeliveryIntoStationThenSelfPickup()
        Dim objSvc = NewService()
        Dim lID As Integer = OrderTests.NewOrder(objSvc).Obj_OrderBill.OrderBillID
        Dim lLine As Integer = OrderTests.AddLine(objSvc, lID, 10, 100, 1).TrkCargoItemID
        ' The two lines, 10/100 and 5/50, give the order totals of 15 pieces and 150 weight
        ' asserted below.
        OrderTests.AddLine(objSvc, lID, 5, 50, 0.5D)
        objSvc.DB_ExecUpdateSQL("Update SvcOrderBill Set SubDepNo='ST-A' Where OrderBillID=" & lID)
        Dim objStock As New TrkStock
        objStock.SetService(objSvc)
        ' The empty site resolves to the order's SubDepNo ST-A, set just above, which is why
        ' asking for ST-A next returns the same stock ID; its flow number starts with ST and
        ' today's yyMMdd.
        Dim lStockID As Integer = objStock.SubMakeTrkStock(lID, "", 0)
        Assert.True(lStockID > 0, objStock.ErrorMessage)
        Assert.StartsWith("ST" & Now.ToString("yyMMdd"), CStr(Scalar(objSvc, "Select StockFlowNo From TrkStock Where TrkStockID=" & lStockID)))
        Assert.Equal(lStockID, objStock.SubMakeTrkStock(lID, "ST-A", 0))

        ' The customer brings the goods to station ST-A: out of the pick-up site, into the station.
        Assert.True(objStock.MakeStkInOrderBillSeft("ST-A", 0, lID), objStock.ErrorMessage)
        ' All 15 pieces leave ScuShen and enter ST-A with their 150 weight; the order status
        ' becomes 40 and the lines' get quantities sum to 15.
        Assert.Equal(15D, Stk(objSvc, lID, "ScuShen", "StockOutQty"))
        Assert.Equal(15D, Stk(objSvc, lID, "ST-A", "StockInQty"))
        Assert.Equal(150D, Stk(objSvc, lID, "ST-A", "StockInWT"))
        Assert.Equal(40, CInt(Scalar(objSvc, "Select StatusOrderBillType From SvcOrderBill Where OrderBillID=" & lID)))
        Assert.Equal(15D, Num(objSvc, "Select SUM(CargoItemGetQty) From TrkCargoItem Where OrderBillID=" & lID))
        Assert.Equal(1, Count(objSvc, "Select * From SysAccLog Where OrderBillID=" & lID & " And OperateNote='客户自送入库，入库站点ST-A'"))
        AssertStockAddsUp(objSvc)

        ' The customer fetches the whole order there: out of the station, into the return site.
        Assert.True(objStock.MakeStkOutOrderBillSeft(lID, "ST-A"), objStock.ErrorMessage)
        Assert.Equal(15D, Stk(objSvc, lID, "ST-A", "StockOutQty"))
        Assert.Equal(15D, Stk(objSvc, lID, "ScuShou", "StockInQty"))
        Assert.Equal(150D, Stk(objSvc, lID, "ScuShou", "StockInWT"))
        Assert.Equal(15D, Num(objSvc, "Select ConQtyCount From SvcOrderQuantity q,SvcOrderBill b Where q.OrderQuantityID=b.OrderQuantityID And b.OrderBillID=" & lID))
        ' There are two matching pickup notes, as many as the order has lines.
        Assert.Equal(2, Count(objSvc, "Select * From SysAccLog Where OrderBillID=" & lID & " And OperateNote Like '货物自提,件=%'"))
        ' What the customer holds (the return site, type 11) counts as over on the lines, and no waybill loads it.
        Assert.Equal(15D, Num(objSvc, "Select SUM(CargoItemOverQty) From TrkCargoItem Where OrderBillID=" & lID))
        Dim objCar As New TrkCarBill
        objCar.SetService(objSvc)
        ' Trying to stow the ScuShou item onto a car bill is refused with the order-not-found
        ' message.
        Assert.False(objCar.MakeStowageStockItem(SubMakeCarBillFromOBL(objSvc, -1, 0), StkItem(objSvc, lLine, "ScuShou"), "", -1, -1, -1))
        Assert.Equal("未找到对应订单，数据错误!", objCar.ErrorMessage)
        AssertStockAddsUp(objSvc)
    End Sub

    <Fact>
    Public Sub SiteRules()
        Dim objSvc = NewService()
        ' This order has no lines, so a self-delivery on it has no cargo to find.
        Dim lEmpty As Integer = OrderTests.NewOrder(objSvc).Obj_OrderBill.OrderBillID
        Dim lID As Integer = OrderTests.NewOrder(objSvc).Obj_OrderBill.OrderBillID
        OrderTests.AddLine(objSvc, lID, 10, 100, 1)
        Dim objStock As New TrkStock
        objStock.SetService(objSvc)
        ' ScuShen can't be the station of a self-delivery, and ScuShou can't be the station of a
        ' self-pickup.
        Assert.False(objStock.MakeStkInOrderBillSeft("ScuShen", 0, lID))
        Assert.Equal("站点不能是客户待提仓!", objStock.ErrorMessage)
        Assert.False(objStock.MakeStkOutOrderBillSeft(lID, "ScuShou"))
        Assert.Equal("站点不能是客户待送仓!", objStock.ErrorMessage)
        Assert.False(objStock.MakeStkInOrderBillSeft("ST-A", 0, lEmpty))
        Assert.Equal("未检索到货物信息！", objStock.ErrorMessage)
        ' Stock item 999 doesn't exist, so the part move reports a data error.
        Assert.False(objStock.MakeStkInStockItemSeft(999, 1, 1, 1, "ST-A", 0))
        Assert.Equal("数据错误!", objStock.ErrorMessage)
        ' SubMakeTrkStock returns -1 both for order ID 0 and for an empty site on this order.
        Assert.Equal(-1, objStock.SubMakeTrkStock(0, "ST-A", 0))
        Assert.Equal("OrderBillID错误！", objStock.ErrorMessage)
        Assert.Equal(-1, objStock.SubMakeTrkStock(lID, "", 0))
        Assert.Equal("站点不能为空！", objStock.ErrorMessage)
        ' With parameter 112 set empty, a self-delivery without a site is refused with the same
        ' message.
        objSvc.LG_SetParaStr(112, "")
        Assert.False(objStock.MakeStkInOrderBillSeft("", 0, lID))
        Assert.Equal("站点不能为空！", objStock.ErrorMessage)

        ' Built-in sites and sites with movements stay; an unused site goes.
        Assert.False(objStock.Delete(CInt(Scalar(objSvc, "Select TrkStockID From TrkStock Where StockSiteNo='ScuShou' And OrderBillID=" & lID))))
        Assert.Equal("系统内置站点，不可删除!", objStock.ErrorMessage)
        ' The order's ScuShou stock is refused as built in; after this self-delivery, ST-A has
        ' movements and is refused as well.
        Assert.True(objStock.MakeStkInOrderBillSeft("ST-A", 0, lID), objStock.ErrorMessage)
        Assert.False(objStock.Delete(CInt(Scalar(objSvc, "Select TrkStockID From TrkStock Where StockSiteNo='ST-A'"))))
        Assert.Equal("站点下有出入库，不可删除!", objStock.ErrorMessage)
        ' With system list value 26001 blanked, self-pickup fails with the settings error.
        objSvc.DB_ExecUpdateSQL("Update SysSystemList Set SystemValue='' Where SystemListID=26001")
        Assert.False(objStock.MakeStkOutOrderBillSeft(lID, "ST-A"))
        Assert.Equal("系统设置客户待送仓错误!", objStock.ErrorMessage)
        ' A fresh ST-B stock with no movements can be deleted, and its row is gone.
        Dim lFree As Integer = objStock.SubMakeTrkStock(lID, "ST-B", 0)
        Assert.True(objStock.Delete(lFree), objStock.ErrorMessage)
        Assert.Equal(0, Count(objSvc, "Select * From TrkStock Where TrkStockID=" & lFree))
        AssertStockAddsUp(objSvc)
    End Sub

    <Fact>
    Public Sub PartMovesAndQuantityRules()
        Dim objSvc = NewService()
        Dim lID As Integer = OrderTests.NewOrder(objSvc).Obj_OrderBill.OrderBillID
        Dim lLine As Integer = OrderTests.AddLine(objSvc, lID, 10, 100, 1).TrkCargoItemID
        Dim objStock As New TrkStock
        objStock.SetService(objSvc)
        ' Quantity 0 and quantity 11, over the line's 10, are both refused; a self-pickup from
        ' ST-B, where nothing has arrived, is refused too.
        Assert.False(objStock.SubMakeStkInCargoItem("ST-B", 0, lLine, 0, -1, -1, -1))
        Assert.Equal("入库数量错误！", objStock.ErrorMessage)
        Assert.False(objStock.SubMakeStkInCargoItem("ST-B", 0, lLine, 11, -1, -1, -1))
        Assert.Equal("入库数量不能大于货物数量！", objStock.ErrorMessage)
        Assert.False(objStock.MakeStkOutOrderBillSeft(lID, "ST-B"))
        Assert.Equal("没有货物，不可操作!", objStock.ErrorMessage)

        ' Four of ten brought in, weight pro-rated; the whole-order moves then stop.
        Dim lShen As Integer = StkItem(objSvc, lLine, "ScuShen")
        ' Bringing in 4 of 10 pieces at 100 weight pro-rates to 40 weight; the -1 values leave
        ' weight and volume to be derived.
        Assert.True(objStock.MakeStkInStockItemSeft(lShen, 4, -1, -1, "ST-B", 0), objStock.ErrorMessage)
        Assert.Equal(4D, Stk(objSvc, lID, "ST-B", "StockInQty"))
        Assert.Equal(40D, Stk(objSvc, lID, "ST-B", "StockInWT"))
        Assert.False(objStock.MakeStkOutOrderBillSeft(lID, "ST-B"))
        Assert.Equal("订单货物没有到全，不可操作!", objStock.ErrorMessage)
        Assert.False(objStock.MakeStkInOrderBillSeft("ST-B", 0, lID))
        Assert.Equal("已经有提货，不可操作!", objStock.ErrorMessage)
        ' With 4 already in, only 6 remain, so 7 is refused; -1 then brings in the remaining 6 for
        ' a total of 10, and a further -1 finds nothing left.
        Assert.False(objStock.SubMakeStkInCargoItem("ST-B", 0, lLine, 7, -1, -1, -1))
        Assert.Equal("数量超出可入库数量！", objStock.ErrorMessage)
        Assert.True(objStock.MakeStkInStockItemSeft(lShen, -1, -1, -1, "ST-B", 0), objStock.ErrorMessage)
        Assert.Equal(10D, Stk(objSvc, lID, "ST-B", "StockInQty"))
        Assert.False(objStock.SubMakeStkInCargoItem("ST-B", 0, lLine, -1, -1, -1, -1))
        Assert.Equal("入库已完成，不可操作！", objStock.ErrorMessage)

        Dim lStation As Integer = StkItem(objSvc, lLine, "ST-B")
        ' Moving the ST-B item to ST-C is refused because a part self-delivery must start from the
        ' pick-up site.
        Assert.False(objStock.MakeStkInStockItemSeft(lStation, 1, -1, -1, "ST-C", 0))
        Assert.Equal("来源站点必须是客户待提仓!", objStock.ErrorMessage)
        ' The out quantity must be above 0 and at most the 10 in stock; taking 3 out pro-rates to
        ' 30 weight in ScuShou.
        Assert.False(objStock.MakeStkOutStockItemSeft(lStation, 0, -1, -1))
        Assert.Equal("数量错误！", objStock.ErrorMessage)
        Assert.False(objStock.MakeStkOutStockItemSeft(lStation, 11, -1, -1))
        Assert.Equal("出库数量不能大于库存数量！", objStock.ErrorMessage)
        Assert.True(objStock.MakeStkOutStockItemSeft(lStation, 3, -1, -1), objStock.ErrorMessage)
        Assert.Equal(3D, Stk(objSvc, lID, "ScuShou", "StockInQty"))
        Assert.Equal(30D, Stk(objSvc, lID, "ScuShou", "StockInWT"))
        ' Once part of the order has gone out, the whole-order self-pickup is refused.
        Assert.False(objStock.MakeStkOutOrderBillSeft(lID, "ST-B"))
        Assert.Equal("订单货物已有出库，不可操作!", objStock.ErrorMessage)
        AssertStockAddsUp(objSvc)

        ' A self-delivery whose out detail the database won't delete keeps its in detail.
        objSvc.DB_ExecUpdateSQL("Create Trigger NoOutDelete Before Delete On TrkStockDetail When old.StockDtlInOutType=1 Begin Select Raise(Abort,'out locked'); End")
        ' Min picks the first in detail at ST-B, the 4-piece delivery; with the trigger aborting
        ' every out-detail delete, the cancel returns False and that in detail remains.
        Dim lIn As Integer = CInt(Scalar(objSvc, "Select Min(TrkStockDetailID) From TrkStockDetail Where StockDtlInOutType=0 And TrkStockItemID=" & lStation))
        Assert.False(objStock.SubMakeStkInStockDetailSeftCancel(lIn))
        Assert.Equal(1, Count(objSvc, "Select * From TrkStockDetail Where TrkStockDetailID=" & lIn))
    End Sub

    <Fact>
    Public Sub TypeChangeAndRailwayArrivalDamages()
        Dim objSvc = NewService()
        Dim lID As Integer = OrderTests.NewOrder(objSvc).Obj_OrderBill.OrderBillID
        Dim lLine As Integer = OrderTests.AddLine(objSvc, lID, 10, 500, 1).TrkCargoItemID
        ' Railway 3 carries arrival number ARR1 and the line a unit weight of 250; the arrival
        ' figures below are read from the ARR1 stock.
        objSvc.DB_ExecUpdateSQL("Update TrkCargoItem Set RailwayID=3,CargoItemPerWT=250; Insert Into WMSRailway (RailwayID,ArriveNo) Values (3,'ARR1')")
        Dim objStock As New TrkStock
        objStock.SetService(objSvc)
        ' The -1 brings all 10 pieces in at site RAIL.
        Assert.True(objStock.SubMakeStkInCargoItem("RAIL", 0, lLine, -1, -1, -1, -1), objStock.ErrorMessage)
        Dim lItem As Integer = StkItem(objSvc, lLine, "RAIL")

        ' Two pieces change from normal to damaged stock: out of one item, into another.
        Assert.Equal(-1, objStock.MakeStkChgStockItem(lItem, 1, 2, -1, -1))
        Dim lBadItem As Integer = StkItem(objSvc, lLine, "RAIL", 1)
        Assert.Equal(2D, Num(objSvc, "Select StockItemOutQty From TrkStockItem Where TrkStockItemID=" & lItem))
        Assert.Equal(100D, Num(objSvc, "Select StockItemInWT From TrkStockItem Where TrkStockItemID=" & lBadItem))
        Assert.Equal(1, Count(objSvc, "Select * From SysAccLog Where OrderBillID=" & lID & " And OperateNote Like '转换仓库类型，从正常到破损 件=2 重=100%'"))
        AssertStockAddsUp(objSvc)

        ' Arrival by rail: bad and small figures on the stock detail, cascading to item, stock and line.
        Dim objItem As New TrkStockItem
        objItem.SetService(objSvc)
        ' Small weight 100, bad-in 1 and small 2 reach the item, the ARR1 stock and the line, and
        ' the line gets wagon arrival type 1.
        Assert.True(objItem.MakeUpCargoItem(lItem, 10, 500, 1, 2, 1, 50, 0.1D), objItem.ErrorMessage)
        Assert.Equal(100D, Num(objSvc, "Select StockItemSmallWT From TrkStockItem Where TrkStockItemID=" & lItem))
        Assert.Equal(1D, Stk(objSvc, lID, "ARR1", "StockBadInQty"))
        Assert.Equal(2D, Stk(objSvc, lID, "ARR1", "StockSmallQty"))
        Assert.Equal(1D, Line(objSvc, lLine, "CargoItemBadQty"))
        Assert.Equal(2D, Line(objSvc, lLine, "CargoItemSmallQty"))
        Assert.Equal(1D, Line(objSvc, lLine, "CargoItemWagonArriveType"))
        ' The dated form takes small weight from the unit weight and bad pieces from bad weight.
        Assert.True(objItem.MakeUpCargoItem(lItem, 10, 500, 1, 3, 0, 0.5D, 0, #2026-03-04 08:00:00#), objItem.ErrorMessage)
        Assert.Equal(0.75D, Num(objSvc, "Select StockItemSmallWT From TrkStockItem Where TrkStockItemID=" & lItem))
        Assert.Equal(2D, Line(objSvc, lLine, "CargoItemBadQty"))
        Assert.Equal(#2026-03-04 08:00:00#, objSvc.DB_MyDate(Scalar(objSvc, "Select ArriveDate From SvcOrderBill Where OrderBillID=" & lID)))
        AssertStockAddsUp(objSvc)

        ' Deleting the change's in detail takes it out of every total.
        Dim objDtl As New TrkStockDetail
        objDtl.SetService(objSvc)
        ' The damaged item's only detail is the change's in detail; after deleting it, ARR1 reads
        ' 10 in, without the 2 changed pieces.
        Assert.True(objDtl.Delete(CInt(Scalar(objSvc, "Select TrkStockDetailID From TrkStockDetail Where TrkStockItemID=" & lBadItem))))
        Assert.Equal(10D, Stk(objSvc, lID, "ARR1", "StockInQty"))
        ' A piece more than booked arrives at an over-stock site (type 11).
        Assert.True(objStock.SubMakeTrkStock(lID, "OVR", 11) > 0)
        Assert.True(objStock.SubMakeStkInCargoItem("OVR", 0, lLine, 1, -1, -1, -1), objStock.ErrorMessage)
        Assert.Equal(1D, Line(objSvc, lLine, "CargoItemOverQty"))
        AssertStockAddsUp(objSvc)

        ' An out detail the database refuses stops the change before anything goes in.
        objSvc.DB_ExecUpdateSQL("Create Trigger NoOut Before Insert On TrkStockDetail When new.StockDtlInOutType=1 Begin Select Raise(Abort,'out locked'); End")
        ' The failed change returns 0, carries the trigger's message, and leaves the damaged item
        ' without any detail.
        Assert.Equal(0, objStock.MakeStkChgStockItem(lItem, 1, 1, -1, -1))
        Assert.Contains("out locked", objStock.ErrorMessage)
        Assert.Equal(0, Count(objSvc, "Select * From TrkStockDetail Where TrkStockItemID=" & lBadItem))
    End Sub

    <Fact>
    Public Sub ChangeArrivalAndDetailRefusals()
        Dim objSvc = NewService()
        Dim lID As Integer = OrderTests.NewOrder(objSvc).Obj_OrderBill.OrderBillID
        Dim lLine As Integer = OrderTests.AddLine(objSvc, lID, 10, 500, 1).TrkCargoItemID
        Dim lItem As Integer = StkItem(objSvc, lLine, "ScuShen")
        Dim objStock As New TrkStock
        objStock.SetService(objSvc)
        ' Quantity 0, unknown item 999, 11 against the item's 10, and type 0, the item's own type,
        ' are each refused with 0.
        Assert.Equal(0, objStock.MakeStkChgStockItem(lItem, 1, 0, -1, -1))
        Assert.Equal("数量错误！", objStock.ErrorMessage)
        Assert.Equal(0, objStock.MakeStkChgStockItem(999, 1, 1, -1, -1))
        Assert.Equal("装载StockItem数据错误!", objStock.ErrorMessage)
        Assert.Equal(0, objStock.MakeStkChgStockItem(lItem, 1, 11, -1, -1))
        Assert.Equal("转换数量错误！", objStock.ErrorMessage)
        Assert.Equal(0, objStock.MakeStkChgStockItem(lItem, 0, 1, -1, -1))
        Assert.Equal("仓库类型错误！", objStock.ErrorMessage)
        ' Type 2 with -1 moves all 10 out of ScuShen, so a further change finds no stock.
        Assert.Equal(-1, objStock.MakeStkChgStockItem(lItem, 2, -1, -1, -1))
        Assert.Equal(10D, Stk(objSvc, lID, "ScuShen", "StockOutQty"))
        Assert.Equal(0, objStock.MakeStkChgStockItem(lItem, 2, 1, -1, -1))
        Assert.Equal("无库存数量！", objStock.ErrorMessage)

        Dim objItem As New TrkStockItem
        objItem.SetService(objSvc)
        ' After the item-ID check, 6 and 5 against the line's 10 pieces are refused; this line has
        ' no railway, and the dated form stops instead at the zero cargo specification.
        Assert.False(objItem.MakeUpCargoItem(0, 10, 500, 1, 0, 0, 0, 0))
        Assert.Equal("lMyTrkStockItemID不能为空!", objItem.ErrorMessage)
        Assert.False(objItem.MakeUpCargoItem(lItem, 10, 500, 1, 6, 5, 0, 0))
        Assert.Equal("可配载件数不足！", objItem.ErrorMessage)
        Assert.False(objItem.MakeUpCargoItem(lItem, 10, 500, 1, 1, 0, 0, 0))
        Assert.Equal("未查询到WMSRailway 数据！", objItem.ErrorMessage)
        Assert.False(objItem.MakeUpCargoItem(lItem, 10, 500, 1, 1, 0, 0, 0, Now))
        Assert.Equal("货物规格为0，请检查订单货物规格数据！", objItem.ErrorMessage)
        objSvc.DB_ExecUpdateSQL("Delete From TrkStockDetail")
        ' With every detail gone, the same call now reports missing details, so the undated form
        ' checks details before the railway record.
        Assert.False(objItem.MakeUpCargoItem(lItem, 10, 500, 1, 1, 0, 0, 0))
        Assert.Equal("未查询到TrkStockDetail 数据！", objItem.ErrorMessage)

        Dim objDtl As New TrkStockDetail
        objDtl.SetService(objSvc)
        ' A detail's SaveToDB checks cargo item, stock item, stock and then quantity; each is
        ' filled in turn to reach the next message.
        Assert.False(objDtl.SaveToDB())
        Assert.Equal("TrkCargoItemID不能为空!", objDtl.ErrorMessage)
        objDtl.TrkCargoItemID = lLine
        Assert.False(objDtl.SaveToDB())
        Assert.Equal("TrkStockItemID不能为空!", objDtl.ErrorMessage)
        objDtl.TrkStockItemID = lItem
        Assert.False(objDtl.SaveToDB())
        Assert.Equal("TrkStockID不能为空!", objDtl.ErrorMessage)
        objDtl.TrkStockID = 1
        Assert.False(objDtl.SaveToDB())
        Assert.Equal("入库明细数量不能为空!", objDtl.ErrorMessage)
        ' Deleting an unknown detail fails, and none of these refusals logs an SQL error.
        Assert.False(objDtl.Delete(999))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub PalletsFilledWithFlowCodeLinesAndTotals()
        Dim objSvc = NewService()
        objSvc.DB_ExecUpdateSQL("Insert Into MTMaterial (MaterialNo,MaterialNameC,ValidFlag) Values ('M001','Boxes',1)")
        Dim lID As Integer = OrderTests.NewOrder(objSvc).Obj_OrderBill.OrderBillID
        Dim lLine As Integer = OrderTests.AddLine(objSvc, lID, 100, 500, 1).TrkCargoItemID
        ' With packages of 10, 25 pieces come out as 3 packages and 50 as 5.
        objSvc.DB_ExecUpdateSQL("Update TrkCargoItem Set CargoItemPkgQty=10")
        Dim objPallet As New TrkPallet
        objPallet.SetService(objSvc)
        ' Pallet ID -1 makes a new pallet with barcode BC1; its flow code starts with PL and
        ' today's yyMMdd, and cargo numbers and names are compared trimmed.
        Assert.True(objPallet.MakePallet(-1, lLine, "BC1", 25, "L1"), objPallet.ErrorMessage)
        Dim objRow As DataRow = objSvc.DB_ExecSelectSQLTable("Select * From TrkPallet").Rows(0)
        Dim lPallet As Integer = CInt(objRow("TrkPalletID"))
        Assert.StartsWith("PL" & Now.ToString("yyMMdd"), CStr(objRow("PalletFlowCode")))
        Assert.Equal("BC1", CStr(objRow("PalletBarCode")))
        Assert.Equal(25D, CDec(objRow("PalletPcsQty")))
        Assert.Equal("M001", CStr(objRow("PalletCargoNos")).Trim())
        Assert.Equal("Boxes", CStr(objRow("PalletCargoNames")).Trim())
        Assert.Equal(3D, Num(objSvc, "Select PalletDtlPkgQty From TrkPalletDtl"))

        ' More of the same line on the same pallet adds to its row.
        Assert.True(objPallet.MakePallet(lPallet, lLine, "", 25, ""), objPallet.ErrorMessage)
        ' The second 25 pieces add to the existing row: still one detail, 5 packages, and 50
        ' pieces both in the detail sum and on the pallet.
        Assert.Equal(1, Count(objSvc, "Select * From TrkPalletDtl"))
        Assert.Equal(5D, Num(objSvc, "Select PalletDtlPkgQty From TrkPalletDtl"))
        Assert.Equal(50D, objPallet.SubTrkGetQtyPalletDtl(objSvc, " And TrkCargoItemID=" & lLine))
        Assert.Equal(50D, Num(objSvc, "Select PalletPcsQty From TrkPallet"))

        ' A line saved or re-totalled on its own brings the pallet total with it.
        Dim objDtl As New TrkPalletDtl
        objDtl.SetService(objSvc)
        ' Saving the loaded detail with 40 sets the pallet to 40; after a raw update to 30,
        ' MakeTotal on that detail brings the pallet to 30.
        Assert.True(objDtl.LoadFromDB(CInt(Scalar(objSvc, "Select TrkPalletDtlID From TrkPalletDtl"))))
        objDtl.PalletDtlQty = 40
        Assert.True(objDtl.SaveToDB(), objDtl.ErrorMessage)
        Assert.Equal(40D, Num(objSvc, "Select PalletPcsQty From TrkPallet"))
        objSvc.DB_ExecUpdateSQL("Update TrkPalletDtl Set PalletDtlQty=30")
        objDtl.MakeTotal(objDtl.TrkPalletDtlID)
        Assert.Equal(30D, Num(objSvc, "Select PalletPcsQty From TrkPallet"))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub PalletRefusals()
        Dim objSvc = NewService()
        Dim lID As Integer = OrderTests.NewOrder(objSvc).Obj_OrderBill.OrderBillID
        Dim lLine As Integer = OrderTests.AddLine(objSvc, lID, 100, 500, 1).TrkCargoItemID
        Dim objPallet As New TrkPallet
        objPallet.SetService(objSvc)
        ' Zero pieces and the unknown item 999 are refused, and the message names the missing ID.
        Assert.False(objPallet.MakePallet(-1, lLine, "", 0, ""))
        Assert.Equal("件数不能为0!", objPallet.ErrorMessage)
        Assert.False(objPallet.MakePallet(-1, 999, "", 1, ""))
        Assert.Equal("货物InItemID=999未找到!", objPallet.ErrorMessage)
        ' 60 of 100 pieces go on a pallet, leaving 40, so 41 is refused with all three figures in
        ' the message, and only the first pallet exists.
        Assert.True(objPallet.MakePallet(-1, lLine, "", 60, ""), objPallet.ErrorMessage)
        Assert.False(objPallet.MakePallet(-1, lLine, "", 41, ""))
        Assert.Equal("装托件数不能大于此货物未装托件数!(InQty=100 PalletQty=60 Qty=41)", objPallet.ErrorMessage)
        Assert.Equal(1, Count(objSvc, "Select * From TrkPallet"))
        AssertNoSqlErrors(objSvc)
    End Sub
End Class
