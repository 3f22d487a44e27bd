''' <summary>
''' Adds nothing to AWTruckBase.TrkCargoBarCode, whose behaviour it inherits unchanged.
''' </summary>
Public Class TrkCargoBarCode
    Inherits AWTruckBase.TrkCargoBarCode
End Class
