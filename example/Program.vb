Imports System.IO

''' <summary>
''' Plays the calling program's part: opens (or creates from db/schema.sql) the database file named
''' on the command line, sets the login parameters, runs jobs of the library and prints what they
''' return and what the database then holds.
''' </summary>
Module Program
    Private objSvc As New SysServer

    Function Main(args As String()) As Integer
        Dim strFile As String = If(args.Length > 0, args(0), "example.db")
        Dim bNew As Boolean = Not File.Exists(strFile)
        If Not objSvc.DB_Connect(strFile) Then
            Console.WriteLine("Cannot open " & strFile & ": " & objSvc.ErrorMessage)
            Return 1
        End If
        If bNew Then objSvc.DB_ExecUpdateSQL(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")))
        objSvc.LG_SetParaStr(100, "DEP01")
        objSvc.LG_SetParaStr(101, "P001")
        objSvc.LG_SetParaStr(110, "WH01")
        objSvc.LG_SetParaStr(111, "SEC01")
        objSvc.LG_SetParaStr(112, "SITE01")
        Console.WriteLine("Database: " & Path.GetFullPath(strFile) & If(bNew, " (created)", ""))

        ' J01 address contact
        Dim objContact As New TsObjAddressContact
        objContact.SetService(objSvc)
        objContact.TsObjAddressID = 1
        objContact.ContactName = "Li Lei"
        objContact.ContactMobile = "13800000000"
        objContact.MakingDate = Now
        Console.WriteLine("Contact saved: " & objContact.SaveToDB() & ", ID " & objContact.TsObjAddressContactID)

        ' J02 route template: three stops, the last moved up
        Dim strLiner As String = "SH-BJ-" & Now.ToString("HHmmss")
        Dim lLast As Integer
        For Each strSite As String In {"SH", "NJ", "BJ"}
            Dim objSite As New TsLinerSite
            objSite.SetService(objSvc)
            objSite.LinerNo = strLiner
            objSite.LinerSiteNo = strSite
            Console.WriteLine("Stop " & strSite & " saved: " & objSite.SaveToDB() & ", index " & objSite.LinerSiteIdx)
            lLast = objSite.LinerSiteID
        Next
        Dim objMove As New TsLinerSite
        objMove.SetService(objSvc)
        Console.WriteLine("Move BJ up: " & objMove.MakeUp(lLast))
        PrintRows("Select LinerSiteIdx,LinerSiteNo From TsLinerSite Where LinerNo='" & strLiner & "' Order By LinerSiteIdx")

        ' J04 trace point
        Dim objTrace As New TrkTrace
        objTrace.SetService(objSvc)
        Console.WriteLine("Trace saved: " & objTrace.MakeTrace(1, -1, "", 75, 0, 0, "Nanjing", "arrived at station", 118.8D, 32.06D, Now, 1, 0))
        PrintRows("Select TrkTraceID,OrderBillID,CurrOBLStatus,TraceAddress,TraceNote,MakingPersonNo From TrkTrace Order By TrkTraceID Desc Limit 1")

        ' J29 carrier reservation: the SRM stand-in on this machine holds an appointment for a new waybill
        Using objSrm As New Fennoza.Stubs.SrmServer
            objSrm.Start()
            Dim strCarBill As String = "CB-EX-" & Now.ToString("HHmmss")
            objSrm.AddAppointment(strCarBill)
            objSvc.DB_ExecUpdateSQL("Insert Or Replace Into SysSystemList Values (9130,'" & objSrm.BaseAddress & "');" &
                "Insert Or Replace Into SysMember Values ('P001','Li Lei');" &
                "Insert Into MTObject (ObjectNo,LSCustomerCode,LSCustomerName) Values ('" & strCarBill & "','S01','Supplier One');" &
                "Insert Into SvcOrderCustomer (CustomerNo,FixConsigneeNo,CustomerCode) Values ('" & strCarBill & "','" & strCarBill & "','PO-1');" &
                "Insert Into SvcOrderBill (OrderCustomerID) Values (last_insert_rowid());" &
                "Insert Into TrkCarBill (CarBillCode,CarCode,DriverNo,DriverMobile,CarTotalWT) Values ('" & strCarBill & "','A12345','D01','13900000000',12.5);" &
                "Insert Into TrkTransBill (TrkCarBillID,OrderBillID) Values (last_insert_rowid(),(Select Max(OrderBillID) From SvcOrderBill))")
            Dim strCarID As String = objSvc.DB_ExecSelectSQLTable("Select TrkCarBillID From TrkCarBill Where CarBillCode='" & strCarBill & "'").Rows(0)(0).ToString()
            Dim objEDI As New EDIReserve
            objEDI.SetService(objSvc)
            Console.WriteLine("Reserve " & strCarBill & " at " & objSrm.BaseAddress & ": " & objEDI.MakeEDIReserver(strCarID, "Demo Chemicals", "K01", "08:00-10:00", "Plant 1", Today.ToString("yyyy-MM-dd")) & " " & objEDI.ErrorMessage)
            PrintRows("Select CarBillCode,ReserveFlag,ReserveCode,ReserveNum,ReserveNote From TrkCarBill Where TrkCarBillID=" & strCarID)
            Console.WriteLine("Cancel: " & objEDI.MakeEDICanReserverBatch(strCarID) & ", still booked at the SRM stand-in: " & (objSrm.Appointments(strCarBill).Booking IsNot Nothing))
            PrintRows("Select CarBillCode,ReserveFlag,ReserveCode,ReserveNum From TrkCarBill Where TrkCarBillID=" & strCarID)
        End Using
        Return 0
    End Function

    Private Sub PrintRows(strSQL As String)
        Dim objTable As DataTable = objSvc.DB_ExecSelectSQLTable(strSQL)
        Console.WriteLine("  " & String.Join(" | ", objTable.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)))
        For Each objRow As DataRow In objTable.Rows
            Console.WriteLine("  " & String.Join(" | ", objRow.ItemArray.Select(Function(o) Convert.ToString(o))))
        Next
    End Sub
End Module
