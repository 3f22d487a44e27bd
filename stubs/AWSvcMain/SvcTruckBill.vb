' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: the truck bill of an order.
' Only the members this project calls, stored as one row of table SvcTruckBill.
Namespace Fennoza.AWSvcMain

    Public Class SvcTruckBill
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcTruckBill", "TruckBillID")
        End Sub

        Public Property TruckBillID As Integer
        Public Property HBillID As Integer
        Public Property OrderBillID As Integer
        Public Property TkContainerChar As String
        Public Property TkContainerCode As String
        Public Property TkSealCode As String
        Public Property TruckBillCode As String
        Public Property TruckCarType As Integer
        Public Property TruckCode As String
        Public Property TruckCompanyTel As String
        Public Property TruckDriverName As String
        Public Property TruckWholeType As Integer


        ''' <summary>Saves the truck bill as the transport side does; the stored row is the same.</summary>
        Public Function SaveToDBTMS() As Boolean
            Return SaveToDB()
        End Function
    End Class

End Namespace
