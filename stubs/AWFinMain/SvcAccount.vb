' Stand-in for the maker's finance module (Fennoza.AWFinMain), which lies outside this repository: an account (fee header) of an order.
' Only the members this project calls, stored as one row of table SvcAccount.
Namespace Fennoza.AWFinMain

    Public Class SvcAccount
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcAccount", "AccountID")
        End Sub

        Public Property AccountID As Integer
        Public Property FeeObjectNo As String
        Public Property FeeTypeNo As String
        Public Property MakingPersonNo As String
        Public Property OrderBillID As Integer
        Public Property UnitPrice As Decimal
        Public Property ConfirmDate As Date
        Public Property ConfirmFlag As Integer
        Public Property ConfirmPersonNo As String
        Public Property FinCloseFlag As Integer
        Public Property AccountNote As String
        Public Property AccountType As Integer
        Public Property CarBillID As Integer
        Public Property Costcenter As String
        Public Property CreditDebitType As Integer
        Public Property CurrencyType As Integer
        Public Property DepartmentNo As String
        Public Property ExchangeRate As Decimal
        Public Property ExternalAuthority As Integer
        Public Property FinClosePersonNo As String
        Public Property InnerType As Integer
        Public Property LatestDate As Date
        Public Property LatestPersonNo As String
        Public Property MakingDate As Date
        Public Property SectionNo As String
        Public Property TaxAmount As Decimal
        Public Property TaxRateType As Decimal
        Public Property TotalFeeAmount As Decimal
        Public Property TotalTaxAmount As Decimal
        Public Property Unit As Decimal
        Public Property UnitType As Integer
    End Class

End Namespace
