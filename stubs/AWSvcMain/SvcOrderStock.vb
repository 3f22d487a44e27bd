' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: the warehouse part of an order.
' Only the members this project calls, stored as one row of table SvcOrderStock.
Namespace Fennoza.AWSvcMain

    Public Class SvcOrderStock
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcOrderStock", "OrderStockID")
        End Sub

        Public Property OrderStockID As Integer
        Public Property StockCompanyNo As String
        Public Property StockNote As String
    End Class

End Namespace
