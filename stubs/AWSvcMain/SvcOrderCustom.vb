' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: the customs part of an order.
' Only the members this project calls, stored as one row of table SvcOrderCustom.
Namespace Fennoza.AWSvcMain

    Public Class SvcOrderCustom
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcOrderCustom", "OrderCustomID")
        End Sub

        Public Property OrderCustomID As Integer
    End Class

End Namespace
