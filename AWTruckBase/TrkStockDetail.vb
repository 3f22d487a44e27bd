''' <summary>
''' One movement into or out of a stock item (table TrkStockDetail).
''' </summary>
Public Class TrkStockDetail
    Inherits SysBaseObject

    Public Sub New()
        ' A movement ties to its stock (TrkStockID), its stock item (TrkStockItemID), its cargo
        ' line (TrkCargoItemID) and its transport item (TrkTransItemID) through those classes'
        ' Integer keys.
        MyBase.New("TrkStockDetail", "TrkStockDetailID")
    End Sub

    Public Property TrkStockDetailID As Integer
    Public Property FromStockDetailID As Integer
    Public Property MakingDate As Date
    Public Property MakingPersonNo As String
    ''' <summary>
    ''' The small-figure triple is StickDtlSmallQty, StockDtlSmallVol and StockDtlSmallWT, so a
    ''' search on StockDtlSmall misses the quantity; the bad triple sits beside them.
    ''' </summary>
    Public Property StickDtlSmallQty As Decimal
    Public Property StockCvtFlag As Integer
    Public Property StockDtlBadQty As Decimal
    Public Property StockDtlBadVol As Decimal
    Public Property StockDtlBadWT As Decimal
    Public Property StockDtlInOutType As Integer
    Public Property StockDtlQty As Decimal
    Public Property StockDtlSmallVol As Decimal
    Public Property StockDtlSmallWT As Decimal
    Public Property StockDtlType As Integer
    Public Property StockDtlVol As Decimal
    Public Property StockDtlWT As Decimal
    Public Property TrkCargoItemID As Integer
    Public Property TrkStockID As Integer
    Public Property TrkStockItemID As Integer
    Public Property TrkTransItemID As Integer
End Class
