' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: the cargo-name part of an order.
' Only the members this project calls, stored as one row of table SvcOrderCargoName.
Namespace Fennoza.AWSvcMain

    Public Class SvcOrderCargoName
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcOrderCargoName", "OrderCargoNameID")
        End Sub

        Public Property OrderCargoNameID As Integer
    End Class

End Namespace
