''' <summary>
''' An accident reported on a waybill and its closing (table TrkAccident).
''' </summary>
Public Class TrkAccident
    Inherits SysBaseObject

    Public Sub New()
        MyBase.New("TrkAccident", "TrkAccidentID")
    End Sub

    Public Property TrkAccidentID As Integer
End Class
