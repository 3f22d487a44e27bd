' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: the discharge-voyage part of an order.
' Only the members this project calls, stored as one row of table SvcDisVslvoyage.
Namespace Fennoza.AWSvcMain

    Public Class SvcDisVslvoyage
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcDisVslvoyage", "OrderDisVslvoyageID")
        End Sub

        Public Property OrderDisVslvoyageID As Integer
    End Class

End Namespace
