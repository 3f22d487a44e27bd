' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: the order header. A new order also gets its part rows, whose IDs it keeps.
' Only the members this project calls, stored as one row of table SvcOrderBill.
Namespace Fennoza.AWSvcMain

    Public Class SvcOrderBill
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcOrderBill", "OrderBillID")
        End Sub

        Public Property OrderBillID As Integer
        Public Property AirSeaType As Integer
        Public Property DRCode As String
        Public Property DepartmentNo As String
        Public Property HBillID As Integer
        Public Property ImExType As Integer
        Public Property LatestDate As Date
        Public Property LatestPersonNo As String
        Public Property MBLCloseDate As Date
        Public Property MBLCloseFlag As Integer
        Public Property MBLClosePersonNo As String
        Public Property MOut3ID As Integer
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String
        Public Property MstPayModeName As String
        Public Property MstPayModeType As Integer
        Public Property OBLInnerType As Integer
        Public Property OMSLSOrderID As Integer
        Public Property OPNo As String
        Public Property OrderAirID As Integer
        Public Property OrderBillCode As String
        Public Property OrderCargoNameID As Integer
        Public Property OrderCustomID As Integer
        Public Property OrderCustomerID As Integer
        Public Property OrderDangerID As Integer
        Public Property OrderDisVslvoyageID As Integer
        Public Property OrderPortID As Integer
        Public Property OrderProfitID As Integer
        Public Property OrderQuantityID As Integer
        Public Property OrderSeaID As Integer
        Public Property OrderShipperID As Integer
        Public Property OrderStockID As Integer
        Public Property OrderSubQtyID As Integer
        Public Property QuotoNo As String
        Public Property SalesNo As String
        Public Property SectionNo As String
        Public Property ShippingDate As Date
        Public Property SubOrderBillCode As String
        Public Property TruckBillID As Integer
        Public Property WholePartType As Integer

        ''' <summary>A new order first gets an empty row of each of its parts and keeps their IDs.</summary>
        Public Overrides Function SaveToDB() As Boolean
            If ObjStatus = SysConst.SysObjStatusConstants.ObjNew Then
                OrderCargoNameID = SubNewPart(New SvcOrderCargoName)
                OrderCustomID = SubNewPart(New SvcOrderCustom)
                OrderCustomerID = SubNewPart(New SvcOrderCustomer)
                OrderQuantityID = SubNewPart(New SvcOrderQuantity)
                OrderSubQtyID = SubNewPart(New SvcOrderQuantity)
                OrderProfitID = SubNewPart(New SvcOrderProfit)
                OrderShipperID = SubNewPart(New SvcOrderShipper)
                OrderAirID = SubNewPart(New SvcOrderAir)
                OrderSeaID = SubNewPart(New SvcOrderSea)
                OrderPortID = SubNewPart(New SvcOrderPort)
                OrderDangerID = SubNewPart(New SvcOrderDanger)
                OrderStockID = SubNewPart(New SvcOrderStock)
                OrderDisVslvoyageID = SubNewPart(New SvcDisVslvoyage)
                TruckBillID = SubNewPart(New SvcTruckBill)
            End If
            Return MyBase.SaveToDB()
        End Function

        Private Function SubNewPart(objPart As SysBaseObject) As Integer
            objPart.SetService(G_objService)
            If objPart.SaveToDB() Then Return objPart.KeyID
            Return -1
        End Function
    End Class

End Namespace
