''' <summary>
''' One trace point of an order or a waybill: where it was, what was noted, and the statuses the
''' order and the waybill had then (table TrkTrace).
''' </summary>
Public Class TrkTrace
    Inherits SysBaseObject

    Public Sub New()
        MyBase.New("TrkTrace", "TrkTraceID")
    End Sub

    Public Property TrkTraceID As Integer
    Public Property OrderBillID As Integer
    Public Property TrkCarBillID As Integer
    Public Property CurrOBLStatus As Integer
    Public Property CurrCBLStatus As Integer
    Public Property TraceFromType As Integer
    Public Property TraceAddress As String
    Public Property TraceNote As String
    Public Property TrcLongitude As Decimal
    Public Property TrcLatitude As Decimal
    Public Property ShowDate As Date
    Public Property TraceVisType As Integer
    Public Property GPSFromType As Integer
    Public Property MakingWX As String
    Public Property MakingDate As Date
    Public Property MakingPersonNo As String
End Class
