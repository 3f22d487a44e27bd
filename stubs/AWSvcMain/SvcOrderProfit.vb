' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: the profit part of an order.
' Only the members this project calls, stored as one row of table SvcOrderProfit.
Namespace Fennoza.AWSvcMain

    Public Class SvcOrderProfit
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcOrderProfit", "OrderProfitID")
        End Sub

        Public Property OrderProfitID As Integer
    End Class

End Namespace
