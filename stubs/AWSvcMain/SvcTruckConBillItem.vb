' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: one container detail of a container bill on a truck bill.
' Only the members this project calls, stored as one row of table SvcTruckConBillItem.
Namespace Fennoza.AWSvcMain

    Public Class SvcTruckConBillItem
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcTruckConBillItem", "SvcTruckConBillItemID")
        End Sub

        Public Property SvcTruckConBillItemID As Integer
        Public Property ConDetailID As Integer
        Public Property OrderbillID As Integer
        Public Property SvcTruckConBillID As Integer
        Public Property TruckConBillItemQty As Decimal
        Public Property TruckConBillItemVol As Decimal
        Public Property TruckConBillItemWt As Decimal
    End Class

End Namespace
