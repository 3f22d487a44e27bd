' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: a line of a logistics (OMS) order.
' Only the members this project calls, stored as one row of table OMSLogiItem.
Namespace Fennoza.AWSvcMain

    Public Class OMSLogiItem
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("OMSLogiItem", "LogiItemID")
        End Sub

        Public Property LogiItemID As Integer
        Public Property DeliveryAddrNo As String
        Public Property LoadingAddrNo As String
        Public Property LogiItemCargoName As String
        Public Property LogiItemCargoNo As String
        Public Property LogiItemCodeNo As String
        Public Property LogiItemHei As Decimal
        Public Property LogiItemLen As Decimal
        Public Property LogiItemNote As String
        Public Property LogiItemPackage As String
        Public Property LogiItemPerVol As Decimal
        Public Property LogiItemPerWT As Decimal
        Public Property LogiItemPri As Decimal
        Public Property LogiItemQty As Decimal
        Public Property LogiItemStyleNo As String
        Public Property LogiItemVol As Decimal
        Public Property LogiItemWT As Decimal
        Public Property LogiItemWid As Decimal
        Public Property LogiPkgQty As Decimal
        Public Property LogiQtyPerPkg As Decimal
    End Class

End Namespace
