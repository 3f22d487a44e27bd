' Stand-in for the maker's warehouse module (Fennoza.AWWMSMain), which lies outside this repository: a warehouse outbound request (plan).
' Only the members this project calls, stored as one row of table WMSOutPreMain.
Namespace Fennoza.AWWMSMain

    Public Class WMSOutPreMain
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("WMSOutPreMain", "OutPreMainID")
        End Sub

        Public Property OutPreMainID As Integer
        Public Property BuyAgentContactorName As String
        Public Property BuyAgentFax As String
        Public Property BuyAgentName As String
        Public Property BuyAgentNo As String
        Public Property BuyAgentTel As String
        Public Property CustomerCode As String
        Public Property CustomerContactor As String
        Public Property CustomerFax As String
        Public Property CustomerTel As String
        Public Property OutPreMainCarNum As String
        Public Property OutPreMainCarType As Integer
        Public Property OutPreMainDriverName As String
        Public Property OutPreMainDriverTel As String
        Public Property OutPreMainFlowNo As String
        Public Property PreOutCustomerNo As String
        Public Property TransportCode As String
        Public Property WareHouseNo As String
    End Class

End Namespace
