' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: a container bill.
' Only the members this project calls, stored as one row of table SvcConBill.
Namespace Fennoza.AWSvcMain

    Public Class SvcConBill
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcConBill", "ConBillID")
        End Sub

        Public Property ConBillID As Integer
        Public Property OrderBillID As Integer
    End Class

End Namespace
