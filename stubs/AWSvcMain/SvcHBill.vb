' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: the house bill of an order.
' Only the members this project calls, stored as one row of table SvcHBill.
Namespace Fennoza.AWSvcMain

    Public Class SvcHBill
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcHBill", "HBillID")
        End Sub

        Public Property HBillID As Integer
        Public Property BLCode As String
        Public Property BLSalesNo As String
        Public Property HBarCode As String
        Public Property HBillNote As String
        Public Property HDepNo As String
        Public Property MasterCode As String
        Public Property OrderAirID As Integer
        Public Property OrderBillID As Integer
        Public Property OrderCargoNameID As Integer
        Public Property OrderCustomID As Integer
        Public Property OrderCustomerID As Integer
        Public Property OrderDangerID As Integer
        Public Property OrderDisVslvoyageID As Integer
        Public Property OrderHBLOpID As Integer
        Public Property OrderPortID As Integer
        Public Property OrderProfitID As Integer
        Public Property OrderQuantityID As Integer
        Public Property OrderShipperID As Integer
        Public Property OrderStockID As Integer
        Public Property OrderSubQtyID As Integer
        Public Property OrderVslvoyageID As Integer
        Public Property TruckBillID As Integer
    End Class

End Namespace
