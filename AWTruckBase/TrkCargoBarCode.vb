''' <summary>
''' A bar code printed for a cargo line (table TrkCargoBarCode).
''' </summary>
Public Class TrkCargoBarCode
    Inherits SysBaseObject

    Public Sub New()
        MyBase.New("TrkCargoBarCode", "TrkCargoBarCodeID")
    End Sub

    Public Property TrkCargoBarCodeID As Integer
    Public Property TrkCargoItemID As Integer
End Class
