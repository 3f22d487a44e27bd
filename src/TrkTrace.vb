' Creates and saves trace records and copies trace fields between instances. MakeTrace resets the
' current instance and fills it from its arguments. It then stamps the current time and the login
' member ID read from the shared service, and saves through the base SaveToDB. MakeCopy works only
' on the two instances passed to it and leaves this one unchanged.
Imports Fennoza.AWSysBase.SysConst
Public Class TrkTrace
    Inherits Fennoza.AWTruckBase.TrkTrace

    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Public Sub New()
        MyBase.new()
    End Sub

    ''' <summary>
    ''' Copies nine fields from oSource to oDest. The order bill, car bill, status, ShowDate and
    ''' GPSFromType values are not copied, so oDest keeps whatever it held for them.
    ''' </summary>
    Public Sub MakeCopy(ByVal oSource As TrkTrace, ByVal oDest As TrkTrace)
        oDest.TraceFromType = oSource.TraceFromType
        oDest.TraceNote = oSource.TraceNote
        oDest.TrcLongitude = oSource.TrcLongitude
        oDest.TrcLatitude = oSource.TrcLatitude
        oDest.TraceAddress = oSource.TraceAddress
        oDest.MakingDate = oSource.MakingDate
        oDest.MakingPersonNo = oSource.MakingPersonNo
        oDest.MakingWX = oSource.MakingWX
        oDest.TraceVisType = oSource.TraceVisType
    End Sub

    Public Function MakeTrace(ByVal lMyOrderBillID As Int32, ByVal lMyTrkCarBillID As Int32, ByVal strMyMakingWX As String, ByVal lMyCurrOBLStatus As Int32, ByVal lMyCurrCBLStatus As Int32, ByVal lMyTraceFromType As Int32, ByVal strMyTraceAddress As String, ByVal strMyTraceNote As String, ByVal lMyTrcLongitude As Decimal, ByVal lMyTrcLatitude As Decimal, ByVal dtMyShowDate As DateTime, ByVal lMyTraceVisType As Int32, ByVal lMyGPSFromType As Int32) As Boolean

        Me.ClearData(False)
        Me.OrderBillID = lMyOrderBillID
        Me.TrkCarBillID = lMyTrkCarBillID
        Me.MakingWX = strMyMakingWX
        Me.CurrOBLStatus = lMyCurrOBLStatus
        Me.CurrCBLStatus = lMyCurrCBLStatus
        Me.TraceFromType = lMyTraceFromType
        Me.TraceAddress = strMyTraceAddress
        Me.TraceNote = strMyTraceNote
        Me.TrcLongitude = lMyTrcLongitude
        Me.TrcLatitude = lMyTrcLatitude
        Me.ShowDate = dtMyShowDate
        Me.TraceVisType = lMyTraceVisType
        Me.GPSFromType = lMyGPSFromType
        ' MakingDate is the local time of saving, kept separate from the caller's ShowDate.
        Me.MakingDate = Now
        Me.MakingPersonNo = Me.G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
        ' The result of the base save is returned unchanged.
        Return Me.SaveToDB

    End Function


End Class
