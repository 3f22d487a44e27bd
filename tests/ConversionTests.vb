Imports WMSConst = Fennoza.AWWMSMain.SysConst

Public Class ConversionTests

    ''' <summary>
    ''' Builds the converter on the given service, and fails the test if SetService refuses, so no
    ''' conversion runs on an unbound object.
    ''' </summary>
    Private Shared Function NewFunMain(objSvc As SysServer) As TrkFunMain
        Dim objFun As New TrkFunMain
        Assert.True(objFun.SetService(objSvc))
        Return objFun
    End Function

    ''' <summary>
    ''' The lID &gt; 0 guard fails the test on the -1 that every Make method returns on refusal,
    ''' before LoadFromDB is tried.
    ''' </summary>
    Private Shared Function LoadOrder(objSvc As SysServer, lID As Integer) As TrkCBWholeBill
        Dim objBill As New TrkCBWholeBill
        objBill.SetService(objSvc)
        Assert.True(lID > 0 AndAlso objBill.LoadFromDB(lID))
        Return objBill
    End Function

    <Fact>
    Public Sub OutboundRequestBecomesTransportOrder()
        Dim objSvc = NewService()
        ' Each of these request columns is checked on the converted order below: customer number,
        ' phone, consignee name, warehouse, flow number and car number.
        objSvc.DB_ExecUpdateSQL("Insert Into WMSOutPreMain (PreOutCustomerNo,CustomerTel,BuyAgentNo,BuyAgentName,WareHouseNo,OutPreMainFlowNo,OutPreMainCarNum) Values ('C001','021-1','R001','收货公司','WH09','OP0001','沪A1234')")
        Dim lPreID = CInt(Scalar(objSvc, "Select OutPreMainID From WMSOutPreMain"))
        objSvc.DB_ExecUpdateSQL("Insert Into WMSOutPreItem (OutPreMainID,OutPreItemCargoNo,OutPreItemCargoName,OutPreItemQty,OutPreItemPri,OutPreItemTolWt) Values (" & lPreID & ",'M01','螺丝',40,2.5,80)")
        ' MakeOrderWMS2TMS takes the outbound pre-main ID and returns the new order's OrderBillID.
        Dim lID = NewFunMain(objSvc).MakeOrderWMS2TMS(lPreID)

        Dim objBill = LoadOrder(objSvc, lID)
        Assert.Equal("C001", objBill.Obj_Customer.CustomerNo)
        Assert.Equal("021-1", objBill.Obj_Customer.Tel)
        Assert.Equal("收货公司", objBill.Obj_Shipper.Consignee)
        Assert.Equal("WH09", objBill.Obj_Stock.StockCompanyNo)
        Assert.Equal("沪A1234", objBill.Obj_Truck.TruckCode)
        ' The request's flow number is kept as SubOrderBillCode, while the order gets a code of
        ' its own that starts with EO.
        Assert.Equal("OP0001", objBill.Obj_OrderBill.SubOrderBillCode)
        Assert.StartsWith("EO", objBill.Obj_OrderBill.OrderBillCode)
        Dim objLines = objSvc.DB_ExecSelectSQLTable("Select TrkCargoName,CargoItemQty,CargoItemWT,CargoItemAmount From TrkCargoItem Where OrderBillID=" & lID)
        Assert.Equal(1, objLines.Rows.Count)
        Assert.Equal("螺丝", CStr(objLines.Rows(0)(0)))
        ' Column 3 is CargoItemAmount: 40 pieces at a price of 2.5 gives 100.
        Assert.Equal(100D, CDec(objLines.Rows(0)(3)))
        ' One EDI result row of type 500 records the conversion, keyed by both the source ID and
        ' the request's flow number.
        Assert.Equal(1, Count(objSvc, "Select * From SysEDIResult Where EDIType=500 And KeyID=" & lPreID & " And KeyNo='OP0001'"))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub TransportOrderBecomesWarehouseOrder()
        Dim objSvc = NewService()
        ' M01 has a package weight of 2, but the expected line weight below is the cargo line's
        ' own 85, not 40 × 2 = 80.
        objSvc.DB_ExecUpdateSQL("Insert Into MTMaterial (MaterialNo,MaterialNameC) Values ('M01','螺丝'); Insert Into MTPackage (MaterialNo,PackageStyle,WTCount) Values ('M01','箱',2)")
        Dim objSource = OrderTests.NewOrder(objSvc)
        Dim lSource = objSource.Obj_OrderBill.OrderBillID
        objSvc.DB_ExecUpdateSQL("Insert Into TrkCargoItem (OrderBillID,TrkCargoNo,TrkCargoName,CargoItemQty,CargoItemWT,CargoItemPri) Values (" & lSource & ",'M01','螺丝钉',40,85,2.5)")
        Dim lID = NewFunMain(objSvc).MakeOrderTMS2WMS(lSource)

        Dim objBill = LoadOrder(objSvc, lID)
        Assert.Equal("C001", objBill.Obj_Customer.CustomerNo)
        Assert.Equal("R001", objBill.Obj_Shipper.ConsigneeNo)
        Assert.Equal("WH01", objBill.Obj_Stock.StockCompanyNo)
        ' The source order's code becomes the warehouse order's SubOrderBillCode, which links the
        ' two orders.
        Assert.Equal(objSource.Obj_OrderBill.OrderBillCode, objBill.Obj_OrderBill.SubOrderBillCode)
        Dim objLines = objSvc.DB_ExecSelectSQLTable("Select InPreItemCargoName,InPreItemTolWt,InPreItemAmount From WMSInPreItem Where OrderBillID=" & lID)
        Assert.Equal(1, objLines.Rows.Count)
        Assert.Equal("螺丝钉", CStr(objLines.Rows(0)(0)))
        Assert.Equal(85D, CDec(objLines.Rows(0)(1)))
        ' The amount is again 40 × 2.5 = 100.
        Assert.Equal(100D, CDec(objLines.Rows(0)(2)))
        Assert.Equal(1, Count(objSvc, "Select * From SysEDIResult Where EDIType=500 And KeyID=" & lSource))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub LogisticsOrderBecomesInboundOutboundAndTransportOrders()
        Dim objSvc = NewService()
        ' As the first row, this logistics order gets ID 1, which the item rows and every Make
        ' call below refer to.
        objSvc.DB_ExecUpdateSQL("Insert Into OMSLSOrder (PLTCustomerNo,PONO,ShipmentNO,WWLNO) Values ('C002','PO9','SH9','WW9')")
        objSvc.DB_ExecUpdateSQL("Insert Into TsObjAddress (AddressContact,AddressTel,CityNo,DeliverAddress) Values ('张三','021-2','SH','上海路1号'),('李四','010-3','BJ','北京路2号')")
        ' The first item loads at address 1 and delivers to address 2, and the second the other
        ' way round; their package quantities are 2 and 1, and the first is priced 10 × 3.
        objSvc.DB_ExecUpdateSQL("Insert Into OMSLogiItem (LogiOrderID,LoadingAddrNo,DeliveryAddrNo,LogiItemCargoName,LogiItemQty,LogiItemPri,LogiPkgQty,LogiQtyPerPkg) Values (1,'1','2','纸箱',10,3,2,5),(1,'2','1','木箱',5,1,1,5)")
        Dim objFun = NewFunMain(objSvc)

        ' MOut3ID keeps the source logistics order ID, and the PO number becomes the customer
        ' code.
        Dim lIn = objFun.MakeOrderOMS2WMSIn(1, WMSConst.SysOBLInnerType.OBLOutPreMain)
        Dim objIn = LoadOrder(objSvc, lIn)
        Assert.Equal("C002", objIn.Obj_Customer.CustomerNo)
        Assert.Equal("PO9", objIn.Obj_Customer.CustomerCode)
        Assert.Equal("WH01", objIn.Obj_Stock.StockCompanyNo)
        Assert.Equal(1, objIn.Obj_OrderBill.MOut3ID)
        Assert.Equal(2, Count(objSvc, "Select * From WMSInPreItem Where OrderBillID=" & lIn & " And InPrePackageQty>0"))

        Dim lOut = objFun.MakeOrderOMS2WMSOut(1, WMSConst.SysOBLInnerType.OBLOutPreMain)
        Assert.Equal("WW9", LoadOrder(objSvc, lOut).Obj_OrderBill.SubOrderBillCode)
        ' 30 is the first item's 10 pieces at a price of 3.
        Assert.Equal(30D, CDec(Scalar(objSvc, "Select OutPreItemAmount From WMSOutPreItem Where OrderBillID=" & lOut & " And OutPreItemCargoName='纸箱'")))

        Dim lTms = objFun.MakeOrderOMS2TMS(1, WMSConst.SysOBLInnerType.OrderTMSOrder)
        Dim objTms = LoadOrder(objSvc, lTms)
        ' The shipper comes from address 1 and the consignee from address 2 (number, address text,
        ' contact and city), as the first item's loading and delivery numbers give them.
        Assert.Equal("1", objTms.Obj_Shipper.ShipperNo)
        Assert.Equal("上海路1号", objTms.Obj_Shipper.Shipper)
        Assert.Equal("张三", objTms.Obj_Shipper.ShipperPersonNo)
        Assert.Equal("SH", objTms.Obj_Port.LoadCityNo)
        Assert.Equal("2", objTms.Obj_Shipper.ConsigneeNo)
        Assert.Equal("北京路2号", objTms.Obj_Shipper.Consignee)
        Assert.Equal("BJ", objTms.Obj_Port.DestCityNo)
        ' 3 is the package quantities 2 + 1 summed over both transport lines.
        Assert.Equal(3D, CDec(Scalar(objSvc, "Select Sum(CargoItemPkgQty) From TrkCargoItem Where OrderBillID=" & lTms)))
        ' Each of the three conversions from logistics order 1 leaves one EDI result of its own
        ' type (510, 511, 520), all keyed by source ID 1.
        Assert.Equal("510,511,520", String.Join(",", objSvc.DB_ExecSelectSQLTable("Select EDIType From SysEDIResult Where KeyID=1 Order By EDIType").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0)))))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub BadSourceIDsAreRefused()
        Dim objSvc = NewService()
        Dim objFun = NewFunMain(objSvc)
        Assert.Equal(-1, objFun.MakeOrderWMS2TMS(99))
        Assert.Equal(-1, objFun.MakeOrderTMS2WMS(99))
        Assert.Equal(-1, objFun.MakeOrderOMS2WMSIn(99, WMSConst.SysOBLInnerType.OBLOutPreMain))
        Assert.Equal(-1, objFun.MakeOrderOMS2WMSOut(99, WMSConst.SysOBLInnerType.OBLOutPreMain))
        Assert.Equal(-1, objFun.MakeOrderOMS2TMS(99, WMSConst.SysOBLInnerType.OrderTMSOrder))
        ' Only the message of the last refusal is checked.
        Assert.Equal("请检查数据是否正确!", objFun.ErrorMessage)
        ' A refused conversion writes neither an order nor an EDI result.
        Assert.Equal(0, Count(objSvc, "Select * From SvcOrderBill"))
        Assert.Equal(0, Count(objSvc, "Select * From SysEDIResult"))
    End Sub

    <Fact>
    Public Sub ContainerBillsTotalledUpToTheTruckBill()
        Dim objSvc = NewService()
        ' Both details belong to container bill 1, giving quantity 2 + 3 = 5, weight 100 + 50 =
        ' 150 and volume 3 + 1 = 4.
        objSvc.DB_ExecUpdateSQL("Insert Into SvcConBill (OrderBillID) Values (5),(5); Insert Into SvcConDetail (ConBillID,ConDetailID,ConQty,ConWt,ConVol) Values (1,11,2,100,3),(1,12,3,50,1)")
        Dim objTruck As New SvcTruckBill
        objTruck.SetService(objSvc)
        ' Saving a new truck bill assigns its ID and a code of CB plus today's yyMMdd.
        Assert.True(objTruck.SaveToDBTMS())
        Assert.StartsWith("CB" & Now.ToString("yyMMdd"), objTruck.TruckBillCode)

        Dim objConBill As New SvcTruckConBill
        objConBill.SetService(objSvc)
        Assert.True(objConBill.MakeConBill(objTruck.TruckBillID, 1), objConBill.ErrorMessage)
        ' Two item rows, both on order 5, are written under the new container bill.
        Assert.Equal(2, Count(objSvc, "Select * From SvcTruckConBillItem Where OrderbillID=5 And SvcTruckConBillID=" & objConBill.SvcTruckConBillID))
        Assert.Equal(150D, CDec(Scalar(objSvc, "Select TruckConBillWt From SvcTruckConBill Where SvcTruckConBillID=" & objConBill.SvcTruckConBillID)))
        ' The container totals 5, 150 and 4 are rolled up onto the truck bill; || is SQLite string
        ' concatenation.
        Assert.Equal("5,150,4", CStr(Scalar(objSvc, "Select TrkQtyCount||','||TrkWeightCount||','||TrkVolumnCount From SvcTruckBill Where TruckBillID=" & objTruck.TruckBillID)))

        ' With a truck bill ID of 0, MakeConBill creates a new truck bill and exposes its ID
        ' through TruckBillID.
        Assert.True(objConBill.MakeConBill(0, 1), objConBill.ErrorMessage)
        Dim lNewTruck = objConBill.TruckBillID
        Assert.NotEqual(objTruck.TruckBillID, lNewTruck)
        ' The new truck bill gets TruckWholeType 182 and the same quantity total of 5.
        Assert.Equal("182,5", CStr(Scalar(objSvc, "Select TruckWholeType||','||TrkQtyCount From SvcTruckBill Where TruckBillID=" & lNewTruck)))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub ContainerBillRefusals()
        Dim objSvc = NewService()
        objSvc.DB_ExecUpdateSQL("Insert Into SvcConBill (OrderBillID) Values (5)")
        Dim objConBill As New SvcTruckConBill
        objConBill.SetService(objSvc)
        ' Refusals come in this order: a zero container bill ID, then a bill that cannot be
        ' loaded, then bill 1, which loads but has no SvcConDetail rows seeded.
        Assert.False(objConBill.MakeConBill(1, 0))
        Assert.Equal("ConBillID 错误！", objConBill.ErrorMessage)
        Assert.False(objConBill.MakeConBill(1, 99))
        Assert.Equal("数据加载错误！", objConBill.ErrorMessage)
        ' Neither of the first two refusals writes a container bill.
        Assert.Equal(0, Count(objSvc, "Select * From SvcTruckConBill"))
        Assert.False(objConBill.MakeConBill(1, 1))
        Assert.Equal("获取集装箱下的车皮号错误！！", objConBill.ErrorMessage)
    End Sub

    <Fact>
    Public Sub AccidentClosedAndRefusals()
        Dim objSvc = NewService()
        ' As the first row, this accident gets ID 1 and starts at status 10.
        objSvc.DB_ExecUpdateSQL("Insert Into TrkAccident (AcdStatusType) Values (10)")
        Dim objAcd As New TrkAccident
        objAcd.SetService(objSvc)
        Assert.True(objAcd.MakeCloseAccident(1), objAcd.ErrorMessage)
        Assert.True(objAcd.MakeSendAccidentMail(1), objAcd.ErrorMessage)
        Dim objRow = objSvc.DB_ExecSelectSQLTable("Select * From TrkAccident Where TrkAccidentID=1").Rows(0)
        ' Closing sets the over flag, records P001 (a person the test never passes in), moves the
        ' status from 10 to 30 and stamps today's date.
        Assert.Equal(1, CInt(objRow("AcdOverFlag")))
        Assert.Equal("P001", CStr(objRow("AcdOverPersonNo")))
        Assert.Equal(30, CInt(objRow("AcdStatusType")))
        Assert.Equal(Today, objSvc.DB_MyDate(objRow("AcdOverDate")).Date)

        ' ID 0 and an unknown ID are refused with different messages, by both the close and the
        ' mail method.
        For Each lID In {0, 99}
            Assert.False(objAcd.MakeCloseAccident(lID))
            Assert.Equal(If(lID = 0, "异常ID不能为空！", "未查询到异常记录！"), objAcd.ErrorMessage)
            Assert.False(objAcd.MakeSendAccidentMail(lID))
            Assert.Equal(If(lID = 0, "异常ID不能为空！", "为查询到异常记录！"), objAcd.ErrorMessage)
        Next
        AssertNoSqlErrors(objSvc)
    End Sub
End Class
