''' <summary>
''' A pallet with its flow code and totals (table TrkPallet).
''' </summary>
Public Class TrkPallet
    Inherits SysBaseObject

    Public Sub New()
        MyBase.New("TrkPallet", "TrkPalletID")
    End Sub

    Public Property TrkPalletID As Integer
    Public Property LocationNo As String
    Public Property MakingDate As Date
    Public Property MakingPersonNo As String
    Public Property OrderBillID As Integer
    Public Property PalletBarCode As String
    Public Property PalletCargoNames As String
    Public Property PalletCargoNos As String
    Public Property PalletFlowCode As String
End Class
