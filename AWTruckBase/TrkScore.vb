''' <summary>
''' A score given to a waybill's carrier (table TrkScore).
''' </summary>
Public Class TrkScore
    Inherits SysBaseObject

    Public Sub New()
        MyBase.New("TrkScore", "TrkScoreID")
    End Sub

    Public Property TrkScoreID As Integer
    Public Property TrkCarBillID As Integer
End Class
