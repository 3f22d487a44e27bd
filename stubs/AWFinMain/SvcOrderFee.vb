' Stand-in for the maker's finance module (Fennoza.AWFinMain), which lies outside this repository: a fee line of an order or a waybill, under its account.
' Only the members this project calls, stored as one row of table SvcOrderFee.
Namespace Fennoza.AWFinMain

    Public Class SvcOrderFee
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcOrderFee", "OrderFeeID")
        End Sub

        Public Property OrderFeeID As Integer
        Public Property AccountID As Integer
        Public Property AccountType As Integer
        Public Property ClassNo As String
        Public Property CreditDebitType As Integer
        Public Property CurrencyType As Integer
        Public Property DepartmentNo As String
        Public Property ExchangeRate As Decimal
        Public Property FeeAmount As Decimal
        Public Property FeeNote As String
        Public Property FeeObjectNo As String
        Public Property FeePayType As Integer
        Public Property FeeTypeNo As String
        Public Property InitAmount As Decimal
        Public Property LatestDate As Date
        Public Property LatestPersonNo As String
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String
        Public Property OrderBillID As Integer
        Public Property Out3ID As Integer
        Public Property Out4ID As Integer
        Public Property TrkCarBillID As Integer
        Public Property Unit As Decimal
        Public Property UnitPrice As Decimal
    End Class

End Namespace
