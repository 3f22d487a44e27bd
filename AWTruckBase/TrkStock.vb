''' <summary>
''' An order's stock at one site: what came in and went out there (table TrkStock).
''' </summary>
Public Class TrkStock
    Inherits SysBaseObject

    Public Sub New()
        MyBase.New("TrkStock", "TrkStockID")
    End Sub

    Public Property TrkStockID As Integer
    Public Property MakingDate As Date
    Public Property MakingPersonNo As String
    Public Property OrderBillID As Integer
    Public Property StockCompanyNo As String
    Public Property StockFlowNo As String
    Public Property StockInDate As Date
    Public Property StockInQty As Decimal
    Public Property StockOutQty As Decimal
    Public Property StockSiteIdx As Integer
    Public Property StockSiteNo As String
    Public Property StockSiteType As Integer

    ''' <summary>How goods come into a stock.</summary>
    Public Enum SysStkInType
        Stk_InType_Common = 0
    End Enum
End Class
