' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: the customer part of an order.
' Only the members this project calls, stored as one row of table SvcOrderCustomer.
Namespace Fennoza.AWSvcMain

    Public Class SvcOrderCustomer
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcOrderCustomer", "OrderCustomerID")
        End Sub

        Public Property OrderCustomerID As Integer
        Public Property ContactorNo As String
        Public Property CustomerCode As String
        Public Property CustomerNo As String
        Public Property Fax As String
        Public Property Tel As String
    End Class

End Namespace
