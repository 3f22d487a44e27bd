''' <summary>
''' Adds nothing to AWTruckBase.TrkCarVerify; every member comes from the base class.
''' </summary>
Public Class TrkCarVerify
    Inherits AWTruckBase.TrkCarVerify

End Class
