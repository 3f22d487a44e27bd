''' <summary>
''' A waybill (car bill): one vehicle run with its carrier, route, loaded totals, statuses and fees (table TrkCarBill).
''' </summary>
Public Class TrkCarBill
    Inherits SysBaseObject

    Public Sub New()
        ' The second argument names the key column and matches the TrkCarBillID property;
        ' TrkTransBill, TrkCarLiner, TrkCarVerify, TrkScore and TrkTrace each hold a TrkCarBillID
        ' that points back at this row.
        MyBase.New("TrkCarBill", "TrkCarBillID")
    End Sub

    Public Property TrkCarBillID As Integer
    Public Property CarAirSeaType As Integer
    Public Property CarBillBarCode As String
    ''' <summary>
    ''' The example finds a raw-inserted waybill by this code and uses the same text as its
    ''' appointment key at the reservation server.
    ''' </summary>
    Public Property CarBillCode As String
    Public Property CarBillFlowNo As String
    Public Property CarBillInnerType As Integer
    Public Property CarBillLinerNo As String
    Public Property CarBillOpType As Integer
    Public Property CarBillSiteNo As String
    ''' <summary>
    ''' The example reads this back after each MakeStatus step, beside the order's
    ''' StatusOrderBillType.
    ''' </summary>
    Public Property CarBillStatus As Integer
    Public Property CarBillType As Integer
    Public Property CarCode As String
    Public Property CarTotalWT As Decimal
    Public Property CarTypeNo As Integer
    Public Property CostFeeGrpNo As String
    Public Property DepartmentNo As String
    Public Property DriverMobile As String
    Public Property DriverNo As String
    Public Property LocDestNo As String
    Public Property MakingDate As Date
    Public Property MakingPersonNo As String
    Public Property OPNote As String
    Public Property OrderBillID As Integer
    Public Property ReceiptType As Integer
    Public Property TruckCarrierNo As String
End Class
