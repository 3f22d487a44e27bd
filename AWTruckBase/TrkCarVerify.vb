''' <summary>
''' A check made on a waybill's vehicle (table TrkCarVerify).
''' </summary>
Public Class TrkCarVerify
    Inherits SysBaseObject

    Public Sub New()
        MyBase.New("TrkCarVerify", "TrkCarVerifyID")
    End Sub

    Public Property TrkCarVerifyID As Integer
    Public Property TrkCarBillID As Integer
End Class
