' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: a container bill carried on a truck bill.
' Only the members this project calls, stored as one row of table SvcTruckConBill.
Namespace Fennoza.AWSvcMain

    Public Class SvcTruckConBill
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcTruckConBill", "SvcTruckConBillID")
        End Sub

        Public Property SvcTruckConBillID As Integer
        Public Property ConBillID As Integer
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String
        Public Property OrderBillID As Integer
        Public Property TruckBillID As Integer
    End Class

End Namespace
