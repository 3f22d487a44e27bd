Imports Fennoza.Stubs

''' <summary>Reservations sent to the SRM stand-in, which the setting 9130 points at.</summary>
Public Class EDIReserveTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own server, database and
    ''' EDIReserve, and Dispose stops the server.
    ''' </summary>
    Private ReadOnly objSrm As New SrmServer
    Private ReadOnly objSvc As SysServer = NewService()
    Private ReadOnly objEDI As New EDIReserve

    Public Sub New()
        objSrm.Start()
        ' Setting 9130 holds the server's base address, which EDIReserve sends to. SysMember P001
        ' gives the name later seen as CancelledBy, and MTObject C001 gives the customer's partner
        ' code.
        objSvc.DB_ExecUpdateSQL("Insert Into SysSystemList Values (9130,'" & objSrm.BaseAddress & "');Insert Into SysMember Values ('P001','张三');" &
            "Insert Into MTObject (ObjectNo,LSCustomerCode,LSCustomerName) Values ('C001','S01','供应商甲')")
        Assert.True(objEDI.SetService(objSvc))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objSrm.Dispose()
    End Sub

    ''' <summary>A waybill on a transport bill of an order of customer C001; the partner holds an appointment for it when bKnown.</summary>
    Private Function AddWaybill(strCode As String, Optional bKnown As Boolean = True) As Integer
        ' When bKnown is False the partner holds no appointment for the code, so reserving that
        ' waybill fails there.
        If bKnown Then objSrm.AddAppointment(strCode)
        ' One batch adds a customer, an order, a car bill and a transport bill.
        ' last_insert_rowid() chains each new ID into the next insert, and Max(OrderBillID) picks
        ' the order just added.
        objSvc.DB_ExecUpdateSQL("Insert Into SvcOrderCustomer (CustomerNo,FixConsigneeNo,CustomerCode) Values ('C001','C001','PO-1');" &
            "Insert Into SvcOrderBill (OrderCustomerID) Values (last_insert_rowid());" &
            "Insert Into TrkCarBill (CarBillCode,CarCode,DriverNo,DriverMobile,CarTotalWT) Values ('" & strCode & "','沪A12345','D01','139',12.5);" &
            "Insert Into TrkTransBill (TrkCarBillID,OrderBillID) Values (last_insert_rowid(),(Select Max(OrderBillID) From SvcOrderBill))")
        ' Looks the car bill up by its code, so each call in a test needs a distinct code.
        Return CInt(Scalar(objSvc, "Select TrkCarBillID From TrkCarBill Where CarBillCode='" & strCode & "'"))
    End Function

    Private Function Reserve(strIDs As String) As Boolean
        Return objEDI.MakeEDIReserver(strIDs, "示例化工", "K01", "08:00-10:00", "一厂", "2026-12-15")
    End Function

    <Fact>
    Public Sub ReserveTwoWaybillsThenCancelOneAndABatch()
        Dim lA = AddWaybill("CB001"), lB = AddWaybill("CB002")
        Assert.True(Reserve(lA & "," & lB), objEDI.ErrorMessage)
        Dim objRows = objSvc.DB_ExecSelectSQLTable("Select ReserveFlag,ReserveCode,ReserveNum,ReserveNote,ReservePersonNo From TrkCarBill")
        Assert.All(objRows.Rows.Cast(Of DataRow), Sub(r)
                                                     ' One reserve call gives every waybill in it the
                                                     ' same code (RS, yyMMdd, 0001), ReserveNum 2 for the
                                                     ' two waybills, and a note built from the customer
                                                     ' arguments.
                                                     Assert.Equal("1|RS" & Now.ToString("yyMMdd") & "0001|2|客户编号：K01，客户名称：示例化工，预约时段：08:00-10:00，预约厂区：一厂|P001", String.Join("|", r.ItemArray))
                                                 End Sub)
        Assert.Equal("D01", objSrm.Appointments("CB001").Booking("driver").ToString())
        ' 12500 is CarTotalWT 12.5 × 1000.
        Assert.Equal(12500, objSrm.Appointments("CB002").Booking("quantity").GetValue(Of Double)())

        ' Waybill A also carries B's order: its cancel still names it once.
        objSvc.DB_ExecUpdateSQL("Insert Into TrkTransBill (TrkCarBillID,OrderBillID) Values (" & lA & ",(Select Max(OrderBillID) From SvcOrderBill))")
        Assert.True(objEDI.MakeEDICanReserver(lA), objEDI.ErrorMessage)
        Assert.Equal(0, CInt(Scalar(objSvc, "Select ReserveFlag From TrkCarBill Where TrkCarBillID=" & lA)))
        Assert.Null(objSrm.Appointments("CB001").Booking)
        Assert.Equal("张三", objSrm.Appointments("CB001").CancelledBy)

        Dim lC = AddWaybill("CB003")
        Assert.True(Reserve(lA & "," & lC), objEDI.ErrorMessage)
        ' Cancelling A and C as a batch leaves only B reserved, both locally and at the partner.
        Assert.True(objEDI.MakeEDICanReserverBatch(lA & "," & lC), objEDI.ErrorMessage)
        Assert.Equal(1, Count(objSvc, "Select * From TrkCarBill Where ReserveFlag=1"))
        Assert.Equal(1, objSrm.Appointments.Values.Where(Function(a) a.Booking IsNot Nothing).Count())
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub RefusedAgainMismatchedBatchAndPartnerFailure()
        Dim lA = AddWaybill("CB001"), lB = AddWaybill("CB002"), lX = AddWaybill("CB009", False)
        Assert.True(Reserve(lA & "," & lB), objEDI.ErrorMessage)
        ' A waybill that is already reserved is refused a second reservation.
        Assert.False(Reserve(CStr(lA)))
        Assert.Equal("该车辆已经预约！！", objEDI.ErrorMessage)
        ' A batch cancel must name every waybill of its reservation. A alone is 1 of 2, so it is
        ' refused and the partner booking stays.
        Assert.False(objEDI.MakeEDICanReserverBatch(CStr(lA)))
        Assert.Equal("取消数量:1与预约数量:2不一致!", objEDI.ErrorMessage)
        Assert.NotNull(objSrm.Appointments("CB001").Booking)

        Dim lC = AddWaybill("CB003")
        ' The partner has no appointment for CB009, so the error names it. Neither waybill is
        ' flagged, and CB003 is left unbooked too.
        Assert.False(Reserve(lC & "," & lX))
        Assert.Contains("单号：CB009,消息：预约单不存在", objEDI.ErrorMessage)
        Assert.Equal(0, Count(objSvc, "Select * From TrkCarBill Where ReserveFlag=1 And CarBillCode In ('CB003','CB009')"))
        Assert.Null(objSrm.Appointments("CB003").Booking)
        ' A partner that books the first and refuses the second has not booked the batch.
        Assert.False(objEDI.MakeParseJson("{""code"":1,""rows"":[{""deliveryNo"":""CB003"",""successFlag"":1},{""deliveryNo"":""CB009"",""successFlag"":0,""message"":""满""}]}"))
        Assert.Equal("单号：CB009,消息：满", objEDI.ErrorMessage)
        AssertNoSqlErrors(objSvc)
    End Sub
End Class
