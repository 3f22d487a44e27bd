' Stand-in for the maker's finance module (Fennoza.AWFinMain), which lies outside this repository: a price item of a fee template (fee group).
' Only the members this project calls, stored as one row of table TsInputFee. The fee object and fee
' type are numbers, as the callers compare them with 0: a negative value means not set.
Namespace Fennoza.AWFinMain

    Public Class TsInputFee
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("TsInputFee", "InputFeeID")
        End Sub

        Public Property InputFeeID As Integer
        Public Property AccountType As Integer
        Public Property ClassNo As String
        Public Property CreditDebitType As Integer
        Public Property CurrencyType As Integer
        Public Property FeeAmount As Decimal
        Public Property FeeNote As String
        Public Property FeeObjectNo As Integer
        Public Property FeePayType As Integer
        Public Property FeeTypeNo As Integer
        Public Property ProfitCenterNo As String
        Public Property StkFromDayCount As Decimal
        Public Property StkToDayCount As Decimal
        Public Property TaxAmount As Decimal
        Public Property Unit As Decimal
        Public Property UnitPrice As Decimal
        Public Property UnitType As Integer
    End Class

End Namespace
