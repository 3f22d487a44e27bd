''' <summary>
''' A bar code of a stock item (table TrkStockBarCode).
''' </summary>
Public Class TrkStockBarCode
    Inherits SysBaseObject

    Public Sub New()
        MyBase.New("TrkStockBarCode", "TrkStockBarCodeID")
    End Sub

    Public Property TrkStockBarCodeID As Integer
End Class
