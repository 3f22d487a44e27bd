' Subclasses the base type of the same name and adds nothing beyond a constructor that forwards to
' the base one.
Option Strict Off

Public Class TrkStockBarCode
    Inherits Fennoza.AWTruckBase.TrkStockBarCode
    Public Sub New()
        MyBase.New()

    End Sub

End Class
