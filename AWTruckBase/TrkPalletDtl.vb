''' <summary>
''' One cargo line's quantity on a pallet (table TrkPalletDtl).
''' </summary>
Public Class TrkPalletDtl
    Inherits SysBaseObject

    Public Sub New()
        MyBase.New("TrkPalletDtl", "TrkPalletDtlID")
    End Sub

    Public Property TrkPalletDtlID As Integer
    Public Property MakingDate As Date
    Public Property MakingPersonNo As String
    Public Property PalletDtlPkgQty As Decimal
    Public Property PalletDtlQty As Decimal
    Public Property TrkCargoItemID As Integer
    Public Property TrkPalletID As Integer
End Class
