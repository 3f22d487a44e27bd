''' <summary>
''' One cargo line's stock at a site (table TrkStockItem).
''' </summary>
Public Class TrkStockItem
    Inherits SysBaseObject

    Public Sub New()
        ' Each row pairs one TrkStock (TrkStockID) with one TrkCargoItem (TrkCargoItemID), and
        ' TrkStockDetail rows point back to it by TrkStockItemID.
        MyBase.New("TrkStockItem", "TrkStockItemID")
    End Sub

    Public Property TrkStockItemID As Integer
    Public Property MakingDate As Date
    Public Property MakingPersonNo As String
    Public Property StockItemBadInQWT As Decimal
    Public Property StockItemBadInQty As Decimal
    Public Property StockItemBadInVol As Decimal
    Public Property StockItemInQty As Decimal
    Public Property StockItemInVol As Decimal
    Public Property StockItemInWT As Decimal
    ''' <summary>
    ''' The out side has only StockItemOutQty and StockItemOutWT, with no volume, while the in side
    ''' has quantity, volume and weight.
    ''' </summary>
    Public Property StockItemOutQty As Decimal
    Public Property StockItemOutWT As Decimal
    Public Property StockItemSmallQty As Decimal
    Public Property StockItemSmallVol As Decimal
    Public Property StockItemSmallWT As Decimal
    Public Property StockItemStkType As Integer
    Public Property TrkCargoItemID As Integer
    Public Property TrkStockID As Integer
End Class
