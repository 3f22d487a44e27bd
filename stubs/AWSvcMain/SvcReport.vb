' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: the logistics (OMS) order.
' Only the members this project calls, stored as one row of table OMSLSOrder.
Namespace Fennoza.AWSvcMain

    Public Class SvcReport
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("OMSLSOrder", "OMSLSOrderID")
        End Sub

        Public Property OMSLSOrderID As Integer
        Public Property PLTCustomerNo As String
        Public Property PLTWareHouseNo As String
        Public Property PONO As String
        Public Property ShipmentNO As String
        Public Property WWLNO As String
    End Class

End Namespace
