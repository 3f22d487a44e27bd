' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: the air part of an order.
' Only the members this project calls, stored as one row of table SvcOrderAir.
Namespace Fennoza.AWSvcMain

    Public Class SvcOrderAir
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcOrderAir", "OrderAirID")
        End Sub

        Public Property OrderAirID As Integer
        Public Property MBLWeightCount As Decimal
    End Class

End Namespace
