''' <summary>
''' Checks the address-contact, route-stop, waybill-stop and trace objects, each test on a new
''' service from NewService. The tests save, reload, alter, copy and delete rows through the
''' objects, then read the stored columns back with direct SQL. The route and waybill tests build
''' stops in order and trace how LinerSiteIdx changes as stops are moved up, moved down or deleted.
''' They also check which moves and saves are refused, and with which ErrorMessage. AddStop creates
''' a route stop that must save, and Stops reads a route's stop numbers back in index order.
''' </summary>
Public Class AddressAndRouteTests

    <Fact>
    Public Sub AddressContactInsertUpdateCopyDelete()
        Dim objSvc = NewService()
        Dim objContact As New TsObjAddressContact
        Assert.True(objContact.SetService(objSvc))
        objContact.TsObjAddressID = 7
        ' The apostrophe in the name and the fixed MakingDate are both checked after the reload
        ' below, so a quote in text and the date-time must survive a save and load unchanged.
        objContact.ContactName = "Wang's"
        objContact.ContactTel = "021-555"
        objContact.MakingDate = #2026-12-15 15:30:00#
        Assert.True(objContact.SaveToDB(), objContact.ErrorMessage)
        Dim lID As Integer = objContact.TsObjAddressContactID
        Assert.True(lID > 0)

        Dim objLoaded As New TsObjAddressContact
        objLoaded.SetService(objSvc)
        Assert.True(objLoaded.LoadFromDB(lID))
        Assert.Equal("Wang's", objLoaded.ContactName)
        Assert.Equal(#2026-12-15 15:30:00#, objLoaded.MakingDate)
        objLoaded.ContactTel = "021-666"
        ' The reloaded object is marked as altered before saving, and the new ContactTel is then
        ' read straight from the table.
        objLoaded.ObjStatus = SysConst.SysObjStatusConstants.sysStatus_Alter
        Assert.True(objLoaded.SaveToDB())
        Assert.Equal("021-666", CStr(Scalar(objSvc, "Select ContactTel From TsObjAddressContact Where TsObjAddressContactID=" & lID)))

        Dim objCopy As New TsObjAddressContact
        objCopy.SetService(objSvc)
        ' Saving a copy gives it a new TsObjAddressContactID, so two rows now carry 021-666.
        Assert.True(objCopy.CopyFromDB(lID))
        Assert.True(objCopy.SaveToDB())
        Assert.NotEqual(lID, objCopy.TsObjAddressContactID)
        Assert.Equal(2, Count(objSvc, "Select * From TsObjAddressContact Where ContactTel='021-666'"))

        ' Deleting the original by ID leaves only the copy, which makes the table count 1.
        Assert.True(objLoaded.Delete(lID))
        Assert.Equal(1, Count(objSvc, "Select * From TsObjAddressContact"))
        Dim objEmpty As New TsObjAddressContact
        objEmpty.SetService(objSvc)
        ' Delete with no ID loaded fails, and ErrorMessage tells which ID is missing.
        Assert.False(objEmpty.Delete())
        Assert.Equal("请输入编号!", objEmpty.ErrorMessage)
    End Sub

    Private Shared Function AddStop(objSvc As SysServer, strLiner As String, strSite As String, Optional lType As Integer = 0) As TsLinerSite
        Dim objSite As New TsLinerSite
        objSite.SetService(objSvc)
        objSite.LinerNo = strLiner
        objSite.LinerSiteNo = strSite
        objSite.LinerSiteType = lType
        Assert.True(objSite.SaveToDB(), objSite.ErrorMessage)
        Return objSite
    End Function

    Private Shared Function Stops(objSvc As SysServer, strLiner As String) As String
        ' Stop numbers of one route joined in LinerSiteIdx order, for example "A,C,B".
        Dim objTable = objSvc.DB_ExecSelectSQLTable("Select LinerSiteNo From TsLinerSite Where LinerNo='" & strLiner & "' Order By LinerSiteIdx")
        Return String.Join(",", objTable.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
    End Function

    <Fact>
    Public Sub RouteStopsNumberedMovedAndDeleted()
        Dim objSvc = NewService()
        Dim lA = AddStop(objSvc, "L1", "A").LinerSiteID
        Dim lB = AddStop(objSvc, "L1", "B").LinerSiteID
        Dim lC = AddStop(objSvc, "L1", "C").LinerSiteID
        ' Stop A on route L2 shares a site number with L1's stop A. L1's indexes still run 1,2,3
        ' in insert order, and L1's stop list later stays A,C,B and so on, so one route's
        ' numbering does not count another route's stops.
        AddStop(objSvc, "L2", "A")
        Assert.Equal("1,2,3", String.Join(",", objSvc.DB_ExecSelectSQLTable("Select LinerSiteIdx From TsLinerSite Where LinerNo='L1' Order By LinerSiteID").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0)))))

        Dim objSite As New TsLinerSite
        objSite.SetService(objSvc)
        objSite.LinerNo = "L1"
        ' Lower-case "b" against the existing "B" on the same route is refused as a duplicate, so
        ' this check ignores case.
        objSite.LinerSiteNo = "b"
        Assert.False(objSite.SaveToDB())
        Assert.Equal("站点不能重复!", objSite.ErrorMessage)

        ' Start A1,B2,C3. MakeUp(C) swaps C with B, giving A,C,B. MakeDown(A) swaps A with C,
        ' giving C1,A2,B3. Deleting C leaves A,B, and B's index drops from 3 to 2, so a deletion
        ' renumbers the stops after it.
        Assert.True(objSite.MakeUp(lC))
        Assert.Equal("A,C,B", Stops(objSvc, "L1"))
        Assert.True(objSite.MakeDown(lA))
        Assert.Equal("C,A,B", Stops(objSvc, "L1"))
        Assert.True(objSite.Delete(lC))
        Assert.Equal("A,B", Stops(objSvc, "L1"))
        Assert.Equal(2, CInt(Scalar(objSvc, "Select LinerSiteIdx From TsLinerSite Where LinerSiteID=" & lB)))
    End Sub

    <Fact>
    Public Sub RouteStopRefusals()
        Dim objSvc = NewService()
        Dim lA = AddStop(objSvc, "L1", "A").LinerSiteID
        Dim lB = AddStop(objSvc, "L1", "B").LinerSiteID
        Dim objSite As New TsLinerSite
        objSite.SetService(objSvc)
        ' The first stop can't move up and the last can't move down, each with its own message.
        Assert.False(objSite.MakeUp(lA))
        Assert.Equal("不可上移!", objSite.ErrorMessage)
        Assert.False(objSite.MakeDown(lB))
        Assert.Equal("不可下移!", objSite.ErrorMessage)
        ' After ClearData, LinerNo is empty, so the save is refused before the site number
        ' matters.
        objSite.ClearData()
        objSite.LinerSiteNo = "C"
        Assert.False(objSite.SaveToDB())
        Assert.Equal("线路编号不能为空!", objSite.ErrorMessage)
        ' An ID with no row fails with a general data error.
        Assert.False(objSite.Delete(999))
        Assert.Equal("操作数据错误!", objSite.ErrorMessage)
    End Sub

    <Fact>
    Public Sub WaybillStopsSwapUpAndDown()
        Dim objSvc = NewService()
        ' Bill 5 gets stops S1..S3 with indexes 1..3 on a fresh table. The calls below pass
        ' TrkCarLinerID values 1 to 3, taken to be these rows in insert order.
        For i As Integer = 1 To 3
            objSvc.DB_ExecUpdateSQL("Insert Into TrkCarLiner (TrkCarBillID,LinerSiteNo,LinerSiteIdx) Values (5,'S" & i & "'," & i & ")")
        Next
        Dim objLiner As New TrkCarLiner
        objLiner.SetService(objSvc)
        Assert.False(objLiner.MakeUp(1))
        Assert.Equal("不可上移!", objLiner.ErrorMessage)
        ' MakeUp(3) gives S1,S3,S2, and MakeDown(1) then gives S3,S1,S2. S2 is now last, so
        ' MakeDown(2) below is refused.
        Assert.True(objLiner.MakeUp(3))
        Assert.True(objLiner.MakeDown(1))
        Dim objRows = objSvc.DB_ExecSelectSQLTable("Select LinerSiteNo From TrkCarLiner Where TrkCarBillID=5 Order By LinerSiteIdx")
        Assert.Equal("S3,S1,S2", String.Join(",", objRows.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0)))))
        Assert.False(objLiner.MakeDown(2))
        Assert.Equal("不可下移!", objLiner.ErrorMessage)

        ' Past a gap left by a deletion the two stops swap their indexes.
        objSvc.DB_ExecUpdateSQL("Insert Into TrkCarLiner (TrkCarBillID,LinerSiteNo,LinerSiteIdx) Values (6,'G1',1),(6,'G3',3)")
        Assert.True(objLiner.MakeDown(CInt(Scalar(objSvc, "Select TrkCarLinerID From TrkCarLiner Where LinerSiteNo='G1'"))))
        objRows = objSvc.DB_ExecSelectSQLTable("Select LinerSiteNo||LinerSiteIdx From TrkCarLiner Where TrkCarBillID=6 Order By LinerSiteIdx")
        ' Each value is the stop number followed by its index, so G3 now holds 1 and G1 holds 3.
        ' Bill 5's rows are left out of the swap, so the swap stays within one bill.
        Assert.Equal("G31,G13", String.Join(",", objRows.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0)))))
    End Sub

    <Fact>
    Public Sub TraceSavedWithLoginPersonAndCopied()
        Dim objSvc = NewService()
        Dim objTrace As New TrkTrace
        objTrace.SetService(objSvc)
        ' P001 is in none of the arguments, so MakingPersonNo is checked as coming from the
        ' service's login person. The other asserted columns map to the first, fourth, seventh and
        ' ninth arguments.
        Assert.True(objTrace.MakeTrace(11, 22, "wx1", 75, 85, 3, "Shanghai", "arrived", 121.47D, 31.23D, #2026-12-01 08:00:00#, 1, 2))
        Dim objRow = objSvc.DB_ExecSelectSQLTable("Select * From TrkTrace").Rows(0)
        Assert.Equal(11, CInt(objRow("OrderBillID")))
        Assert.Equal(75, CInt(objRow("CurrOBLStatus")))
        Assert.Equal("Shanghai", CStr(objRow("TraceAddress")))
        Assert.Equal(121.47D, CDec(objRow("TrcLongitude")))
        Assert.Equal("P001", CStr(objRow("MakingPersonNo")))

        Dim objCopy As New TrkTrace
        ' The copy is checked on TraceNote, the eighth argument given to MakeTrace.
        objCopy.MakeCopy(objTrace, objCopy)
        Assert.Equal("arrived", objCopy.TraceNote)
    End Sub
End Class
