' Stand-in for the maker's forwarding module base (Fennoza.AWFMSMainBase), which lies outside this repository: a log row.
' Only the members this project calls, stored as one row of table SysAccLog.
Namespace Fennoza.AWFMSMainBase

    Public Class SysAccLog
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SysAccLog", "AccLogID")
        End Sub

        Public Property AccLogID As Integer
        Public Property AccLogType As Integer
        Public Property B2CExpressID As Integer
        Public Property BankNo As String
        Public Property CallCode As String
        Public Property InvoiceCode As String
        Public Property MTKeyNo As String
        Public Property MTType As Integer
        Public Property OperateDate As Date
        Public Property OperateNote As String
        Public Property OperatePersonNo As String
        Public Property OrderBillID As Integer
        Public Property Out1ID As Integer
        Public Property TrkCarBillID As Integer
        Public Property TrkProcessID As Integer
        Public Property TrkTruckBillID As Integer
        Public Property WMSInMainID As Integer
        Public Property WMSInPreMainID As Integer
        Public Property WMSInventoryID As Integer
        Public Property WMSMortgageID As Integer
        Public Property WMSOutMainID As Integer
        Public Property WMSOutPreMainID As Integer
        Public Property WMSOutSaleID As Integer
        Public Property WMSPalletID As Integer
        Public Property WMSProcessID As Integer
        Public Property WMSStkFeeMakeID As Integer
    End Class

End Namespace
