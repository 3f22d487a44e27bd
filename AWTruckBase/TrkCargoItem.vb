''' <summary>
''' A cargo line of an order with its booked, picked, signed, bad and small figures (table TrkCargoItem).
''' </summary>
Public Class TrkCargoItem
    Inherits SysBaseObject

    Public Sub New()
        ' TrkCargoItemID is the link that every per-line table here uses: TrkCargoBarCode,
        ' TrkPalletDtl, TrkStockItem, TrkStockDetail and TrkTransItem each carry it.
        MyBase.New("TrkCargoItem", "TrkCargoItemID")
    End Sub

    Public Property TrkCargoItemID As Integer
    Public Property CargoItemAmount As Decimal
    ''' <summary>
    ''' Bad and Small each come as a Qty, Vol and WT triple parallel to CargoItemQty, CargoItemVol
    ''' and CargoItemWT, so keep the three members of a triple together when adding or changing
    ''' figures.
    ''' </summary>
    Public Property CargoItemBadQty As Decimal
    Public Property CargoItemBadVol As Decimal
    Public Property CargoItemBadWT As Decimal
    Public Property CargoItemCodeNo As String
    Public Property CargoItemGetQty As Decimal
    Public Property CargoItemHei As Decimal
    Public Property CargoItemLen As Decimal
    Public Property CargoItemNote As String
    Public Property CargoItemPackage As String
    Public Property CargoItemPerVol As Decimal
    Public Property CargoItemPerWT As Decimal
    Public Property CargoItemPkgQty As Decimal
    Public Property CargoItemPri As Decimal
    ''' <summary>
    ''' The example saves a line with only Qty 10, WT 250 and Vol 1.2 set, leaving every other
    ''' figure unset, and then reads the order's quantity totals.
    ''' </summary>
    Public Property CargoItemQty As Decimal
    Public Property CargoItemRow As String
    Public Property CargoItemSmallQty As Decimal
    Public Property CargoItemSmallVol As Decimal
    Public Property CargoItemSmallWT As Decimal
    Public Property CargoItemStyleNo As String
    Public Property CargoItemVol As Decimal
    Public Property CargoItemWT As Decimal
    Public Property CargoItemWid As Decimal
    Public Property LatestDate As Date
    Public Property LatestPersonNo As String
    Public Property MakingDate As Date
    Public Property MakingPersonNo As String
    Public Property OrderBillID As Integer
    Public Property OutPreMainID As Integer
    Public Property RailwayID As Integer
    Public Property TrkCargoName As String
    Public Property TrkCargoNo As String
End Class
