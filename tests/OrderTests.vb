Imports Fennoza.AWTruckMain.Tests.TestDb

Public Class OrderTests

    ''' <summary>A new order as a calling program makes it: customer, shipper, places and one cargo line.</summary>
    Friend Shared Function NewOrder(objSvc As SysServer, Optional strCustomer As String = "C001") As TrkOrderBill
        Dim objOrder As New TrkOrderBill
        Assert.True(objOrder.SetService(objSvc))
        objOrder.Obj_Customer.CustomerNo = strCustomer
        objOrder.Obj_Shipper.ShipperNo = "S001"
        objOrder.Obj_Shipper.ConsigneeNo = "R001"
        objOrder.Obj_Port.LoadCityNo = "SH"
        objOrder.Obj_Port.DestCityNo = "BJ"
        objOrder.Obj_OrderBill.OBLInnerType = 182
        Assert.True(objOrder.SaveToDB(), objOrder.ErrorMessage)
        Return objOrder
    End Function

    <Fact>
    Public Sub J05_NewOrderSavedWithItsPartsAndLoadsBack()
        Dim objSvc = NewService()
        objSvc.DB_ExecUpdateSQL("Insert Into MTCity (CityNo,ProvinceNo) Values ('SH','P31'),('BJ','P11')")
        Dim objOrder = NewOrder(objSvc)
        Dim lID As Integer = objOrder.Obj_OrderBill.OrderBillID
        Assert.True(lID > 0)

        Dim objLoaded As New TrkOrderBill
        objLoaded.SetService(objSvc)
        Assert.True(objLoaded.LoadFromDB(lID))
        Assert.StartsWith("TO" & Now.ToString("yyMMdd"), objLoaded.Obj_OrderBill.OrderBillCode)
        Assert.Equal(1, objLoaded.Obj_OrderBill.WholePartType)
        Assert.Equal(3, objLoaded.Obj_OrderBill.AirSeaType)
        Assert.Equal("C001", objLoaded.Obj_Customer.CustomerNo)
        Assert.Equal("S001", objLoaded.Obj_Shipper.ShipperNo)
        Assert.Equal("P31", objLoaded.Obj_Port.LoadProvinceNo)
        Assert.Equal("P11", objLoaded.Obj_Port.DestProvinceNo)
        Assert.True(objLoaded.Obj_Truck.TruckBillID > 0)
        Dim objSites = objSvc.DB_ExecSelectSQLTable("Select StockSiteNo,StockSiteType From TrkStock Where OrderBillID=" & lID & " Order By StockSiteIdx")
        Assert.Equal(2, objSites.Rows.Count)
        Assert.Equal("ScuShen", CStr(objSites.Rows(0)("StockSiteNo")))
        Assert.Equal("ScuShou", CStr(objSites.Rows(1)("StockSiteNo")))
        AssertNoSqlErrors(objSvc)
    End Sub
End Class
