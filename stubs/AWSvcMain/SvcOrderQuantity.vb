' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: a quantity part of an order (main or sub).
' Only the members this project calls, stored as one row of table SvcOrderQuantity.
Namespace Fennoza.AWSvcMain

    Public Class SvcOrderQuantity
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcOrderQuantity", "OrderQuantityID")
        End Sub

        Public Property OrderQuantityID As Integer
        Public Property FeeWeightCount As Decimal
    End Class

End Namespace
