' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: the sea part of an order.
' Only the members this project calls, stored as one row of table SvcOrderSea.
Namespace Fennoza.AWSvcMain

    Public Class SvcOrderSea
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcOrderSea", "OrderSeaID")
        End Sub

        Public Property OrderSeaID As Integer
    End Class

End Namespace
