' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: the milestone row of an order or a waybill.
' Only the members this project calls, stored as one row of table SvcOrderNode.
Namespace Fennoza.AWSvcMain

    Public Class SvcOrderNode
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcOrderNode", "OrderNodeID")
        End Sub

        Public Property OrderNodeID As Integer
        Public Property OrderBillID As Integer
        Public Property TrkCarBillID As Integer
    End Class

End Namespace
