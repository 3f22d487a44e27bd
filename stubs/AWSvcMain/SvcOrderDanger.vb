' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: the dangerous-goods part of an order.
' Only the members this project calls, stored as one row of table SvcOrderDanger.
Namespace Fennoza.AWSvcMain

    Public Class SvcOrderDanger
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcOrderDanger", "OrderDangerID")
        End Sub

        Public Property OrderDangerID As Integer
    End Class

End Namespace
