''' <summary>
''' A transport item: one cargo line's load on a transport bill (table TrkTransItem).
''' </summary>
Public Class TrkTransItem
    Inherits SysBaseObject

    Public Sub New()
        ' Ties one TrkCargoItem to one TrkTransBill, and TrkStockDetail can point to it by
        ' TrkTransItemID.
        MyBase.New("TrkTransItem", "TrkTransItemID")
    End Sub

    Public Property TrkTransItemID As Integer
    Public Property MakingDate As Date
    Public Property MakingPersonNo As String
    ''' <summary>
    ''' The arrival triple (TransArri) is kept apart from the loaded TransItemQty, TransItemVol and
    ''' TransItemWT, and the bad and small triples are separate again.
    ''' </summary>
    Public Property TransArriQty As Decimal
    Public Property TransArriVol As Decimal
    Public Property TransArriWT As Decimal
    Public Property TransItemBadQty As Decimal
    Public Property TransItemBadVol As Decimal
    Public Property TransItemBadWT As Decimal
    Public Property TransItemQty As Decimal
    Public Property TransItemSmallQty As Decimal
    Public Property TransItemSmallVol As Decimal
    Public Property TransItemSmallWT As Decimal
    Public Property TransItemVol As Decimal
    Public Property TransItemWT As Decimal
    Public Property TrkCargoItemID As Integer
    Public Property TrkTransBillID As Integer
End Class
