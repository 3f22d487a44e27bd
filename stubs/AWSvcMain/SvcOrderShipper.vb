' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: the shipper and consignee part of an order.
' Only the members this project calls, stored as one row of table SvcOrderShipper.
Namespace Fennoza.AWSvcMain

    Public Class SvcOrderShipper
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcOrderShipper", "OrderShipperID")
        End Sub

        Public Property OrderShipperID As Integer
        Public Property Consignee As String
        Public Property ConsigneeNo As String
        Public Property ConsigneePerson As String
        Public Property ConsigneeTax As String
        Public Property ConsigneeTel As String
        Public Property Shipper As String
        Public Property ShipperFax As String
        Public Property ShipperNo As String
        Public Property ShipperPersonNo As String
        Public Property Shippertel As String
    End Class

End Namespace
