''' <summary>
''' A transport bill: one order's part of a waybill (table TrkTransBill).
''' </summary>
Public Class TrkTransBill
    Inherits SysBaseObject

    Public Sub New()
        ' TrkCarBillID and OrderBillID make this the join row that the example uses to read a
        ' waybill's status beside the statuses of its orders, and TrkTransItem points here by
        ' TrkTransBillID.
        MyBase.New("TrkTransBill", "TrkTransBillID")
    End Sub

    Public Property TrkTransBillID As Integer
    Public Property MakingDate As Date
    Public Property MakingPersonNo As String
    Public Property OrderBillID As Integer
    Public Property TransBillFlowNo As String
    Public Property TransBillQty As Decimal
    Public Property TransBillStatus As Integer
    Public Property TransBillType As Integer
    Public Property TransBillVol As Decimal
    Public Property TransBillWT As Decimal
    Public Property TransSiteNo As String
    Public Property TrkCarBillID As Integer
End Class
