Imports System.IO

''' <summary>
''' Plays the calling program's part: opens (or creates from db/schema.sql) the database file named
''' on the command line, sets the login parameters, runs jobs of the library and prints what they
''' return and what the database then holds.
''' </summary>
Module Program
    ''' <summary>
    ''' One service connection serves the whole run: each entity gets it through SetService before
    ''' use, and PrintRows queries through it.
    ''' </summary>
    Private objSvc As New SysServer

    ''' <summary>
    ''' Returns 1 only when the database cannot be opened, otherwise 0; the sections run in order
    ''' because later ones use rows made earlier, such as lOrderID, the order's stock row and
    ''' lCarID.
    ''' </summary>
    Function Main(args As String()) As Integer
        Dim strFile As String = If(args.Length > 0, args(0), "example.db")
        ' This is checked before connecting and gates both the schema script and the seed row for
        ' button 30, so a reused file keeps its own schema and script.
        Dim bNew As Boolean = Not File.Exists(strFile)
        If Not objSvc.DB_Connect(strFile) Then
            Console.WriteLine("Cannot open " & strFile & ": " & objSvc.ErrorMessage)
            Return 1
        End If
        ' The schema is read from the program's own directory, not the working directory, and sent
        ' whole as one SQL batch.
        If bNew Then objSvc.DB_ExecUpdateSQL(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")))
        ' The login parameters are set before any job runs; P001 is the person code that the
        ' SysMember row in the reservation section later pairs with a name.
        objSvc.LG_SetParaStr(100, "DEP01")
        objSvc.LG_SetParaStr(101, "P001")
        objSvc.LG_SetParaStr(110, "WH01")
        objSvc.LG_SetParaStr(111, "SEC01")
        objSvc.LG_SetParaStr(112, "SITE01")
        Console.WriteLine("Database: " & Path.GetFullPath(strFile) & If(bNew, " (created)", ""))

        ' Address contact
        Dim objContact As New TsObjAddressContact
        ' SetService comes before the fields and SaveToDB, and the ID is printed after the save so
        ' it shows what the save left in the key.
        objContact.SetService(objSvc)
        objContact.TsObjAddressID = 1
        objContact.ContactName = "Li Lei"
        objContact.ContactMobile = "13800000000"
        objContact.MakingDate = Now
        Console.WriteLine("Contact saved: " & objContact.SaveToDB() & ", ID " & objContact.TsObjAddressContactID)

        ' Route template: three stops, the last moved up
        Dim strLiner As String = "SH-BJ-" & Now.ToString("HHmmss")
        ' Ends holding the ID of the last stop saved, BJ, which is the stop MakeUp moves.
        Dim lLast As Integer
        ' LinerSiteIdx is never set here; the index printed is whatever SaveToDB left on each
        ' object.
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
        ' strLiner carries the time to the second, for example SH-BJ-142305, so a run in a new
        ' second builds its own route and this query shows only that route, by index.
        PrintRows("Select LinerSiteIdx,LinerSiteNo From TsLinerSite Where LinerNo='" & strLiner & "' Order By LinerSiteIdx")

        ' Trace point
        Dim objTrace As New TrkTrace
        objTrace.SetService(objSvc)
        Console.WriteLine("Trace saved: " & objTrace.MakeTrace(1, -1, "", 75, 0, 0, "Nanjing", "arrived at station", 118.8D, 32.06D, Now, 1, 0))
        ' Shows the newest trace row by key, so the output is what MakeTrace just wrote,
        ' MakingPersonNo included.
        PrintRows("Select TrkTraceID,OrderBillID,CurrOBLStatus,TraceAddress,TraceNote,MakingPersonNo From TrkTrace Order By TrkTraceID Desc Limit 1")
        ' A new order with a cargo line, moved through its first statuses
        Dim objOrder As New TrkOrderBill
        objOrder.SetService(objSvc)
        objOrder.Obj_Customer.CustomerNo = "C001"
        objOrder.Obj_Shipper.ShipperNo = "S001"
        objOrder.Obj_Shipper.ConsigneeNo = "R001"
        objOrder.Obj_Port.LoadCityNo = "SH"
        objOrder.Obj_Port.DestCityNo = "BJ"
        objOrder.Obj_OrderBill.OBLInnerType = 182
        Console.WriteLine("Order saved: " & objOrder.SaveToDB() & ", " & objOrder.Obj_OrderBill.OrderBillCode)
        ' The order's key is reused by the cargo line, by every status call and by the queries
        ' below.
        Dim lOrderID As Integer = objOrder.Obj_OrderBill.OrderBillID
        Dim objLine As New TrkCargoItem
        objLine.SetService(objSvc)
        objLine.OrderBillID = lOrderID
        objLine.TrkCargoName = "Boxes"
        objLine.CargoItemQty = 10
        objLine.CargoItemWT = 250
        objLine.CargoItemVol = 1.2D
        Console.WriteLine("Cargo line saved: " & objLine.SaveToDB() & If(objLine.ErrorMessage = "", "", " " & objLine.ErrorMessage))
        ' The status calls run in the order commit, pick-up loading, pick-up departure, and each
        ' call prints its Boolean result.
        Console.WriteLine("Commit: " & objOrder.MakeStatusCommit(lOrderID))
        Console.WriteLine("Pick-up loading: " & objOrder.MakeStatusPickStowage(lOrderID))
        Console.WriteLine("Pick-up departure: " & objOrder.MakeStatusPickDepart(lOrderID))
        ' Repeats pick-up loading after departure and prints ErrorMessage whatever the result, to
        ' show how the order answers a step back.
        Console.WriteLine("Back to pick-up loading: " & objOrder.MakeStatusPickStowage(lOrderID) & " " & objOrder.ErrorMessage)
        PrintRows("Select OrderBillCode,StatusOrderBillType,WholePartType From SvcOrderBill Where OrderBillID=" & lOrderID)
        PrintRows("Select QuantityCount,WeightCount,VolumnCount From SvcOrderQuantity Where OrderQuantityID=" & objOrder.Obj_OrderBill.OrderQuantityID)
        PrintRows("Select StockSiteNo,StockSiteType,StockInQty From TrkStock Where OrderBillID=" & lOrderID)
        PrintRows("Select OperateNote From SysAccLog Where OrderBillID=" & lOrderID)

        ' The order's stock loaded onto a new waybill, departed, arrived and unloaded
        Dim objCar As New TrkCarBill
        objCar.SetService(objSvc)
        ' Rows(0) throws when the order has no TrkStock row at site ScuShen, so this step depends
        ' on such a row existing by now.
        Dim lStockID As Integer = CInt(objSvc.DB_ExecSelectSQLTable("Select TrkStockID From TrkStock Where StockSiteNo='ScuShen' And OrderBillID=" & lOrderID).Rows(0)(0))
        objCar.CarBillType = 1
        Dim lCarID As Integer = objCar.MakeCarStock(CStr(lStockID))
        Console.WriteLine("Waybill made from the stock: " & lCarID & " " & objCar.ErrorMessage)
        ' Each name becomes a method name such as MakeStatusStowage, called in this order through
        ' CallByName; a misspelt name fails only at run time, with MissingMemberException.
        For Each strStep As String In {"Stowage", "Ready", "EndLoad", "Verify", "BeginLoad", "Depart", "InTransit", "Transit", "Arrive", "Unload"}
            ' Arrival needs a trip trace point (status above 500) of the order on the way.
            If strStep = "Arrive" Then objTrace.MakeTrace(lOrderID, lCarID, "", 80, 510, 2, "Tianjin", "on the road", 117.2D, 39.08D, Now, 1, 0)
            Dim bDone As Boolean = CallByName(objCar, "MakeStatus" & strStep, CallType.Method, lCarID)
            Console.WriteLine("  " & strStep & ": " & bDone & If(bDone, "", " " & objCar.ErrorMessage))
            ' The join runs through TrkTransBill, so it prints one row for each transport bill on
            ' the waybill.
            PrintRows("Select TrkCarBill.CarBillStatus,SvcOrderBill.StatusOrderBillType From TrkCarBill,TrkTransBill,SvcOrderBill Where TrkCarBill.TrkCarBillID=TrkTransBill.TrkCarBillID And TrkTransBill.OrderBillID=SvcOrderBill.OrderBillID And TrkCarBill.TrkCarBillID=" & lCarID)
        Next
        ' Adds site BJ01 only when it is missing, so reruns on the same file do not duplicate it.
        If objSvc.DB_ExecSelectSQLTable("Select * From MTSite Where SiteNo='BJ01'").Rows.Count = 0 Then objSvc.DB_ExecUpdateSQL("Insert Into MTSite (SiteNo,SiteNameC) Values ('BJ01','Beijing station')")
        ' MakeInStorage gets a one-row result holding VANTYPE 1 and FixDocIndex 0, then the
        ' waybill, site BJ01 and the order.
        objCar.MakeInStorage(objSvc.DB_ExecSelectSQL("Select 1 As VANTYPE, 0 As FixDocIndex"), lCarID, "BJ01", lOrderID)
        PrintRows("Select CarBillFlowNo,CarTotalQty,CarTotalWT,CarTotalVol From TrkCarBill Where TrkCarBillID=" & lCarID)
        PrintRows("Select StockSiteNo,StockSiteType,StockInQty,StockOutQty From TrkStock Where OrderBillID=" & lOrderID)

        ' A button's server script (the contract is at the top of stubs/SysScript/SysScript.vb), run with three parameters
        If bNew Then objSvc.DB_ExecUpdateSQL("Insert Into SysFormListBtn (InnerIdx, ServerBody) Values (30, 'Public Class Script" & vbLf &
            "    Public Shared Function Main(objSvc As Fennoza.AWSysBase.SysServer, oParas() As Object, oArgs() As Object) As Object" & vbLf &
            "        objSvc.Sys_WriteDebug(""Script"", ""button 30: "" & String.Join("","", oParas))" & vbLf &
            "        Return Nothing" & vbLf &
            "    End Function" & vbLf &
            "End Class')")
        ' When SH-BJ, 3 and the time arrive as oParas, the script's note reads like button 30:
        ' SH-BJ,3,14:23:05, and the next query shows the newest debug row.
        Console.WriteLine("Script of button 30 ran: " & SubExecScript(objSvc, 30, "SH-BJ", 3, Now.ToString("HH:mm:ss")))
        PrintRows("Select DebugTitle,DebugNote From SysDebugLog Order By DebugLogID Desc Limit 1")

        ' Carrier reservation: the SRM stand-in on this machine holds an appointment for a new waybill
        Using objSrm As New Fennoza.Stubs.SrmServer
            ' The server is started before any appointment is added, and leaving the Using block
            ' disposes of it after the cancel check.
            objSrm.Start()
            Dim strCarBill As String = "CB-EX-" & Now.ToString("HHmmss")
            objSrm.AddAppointment(strCarBill)
            ' The statement order matters: last_insert_rowid() is the SvcOrderCustomer row in the
            ' SvcOrderBill insert and the new TrkCarBill row in the TrkTransBill insert, while
            ' Max(OrderBillID) picks the order just added; Insert Or Replace lets reruns overwrite
            ' row 9130 and member P001.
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
            ' After the cancel, this reports whether the server's appointment still has a Booking.
            Console.WriteLine("Cancel: " & objEDI.MakeEDICanReserverBatch(strCarID) & ", still booked at the SRM stand-in: " & (objSrm.Appointments(strCarBill).Booking IsNot Nothing))
            PrintRows("Select CarBillCode,ReserveFlag,ReserveCode,ReserveNum From TrkCarBill Where TrkCarBillID=" & strCarID)
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' Prints a header of column names, then one line per row; Convert.ToString turns DBNull into
    ''' an empty string, and an empty result prints only the header.
    ''' </summary>
    Private Sub PrintRows(strSQL As String)
        Dim objTable As DataTable = objSvc.DB_ExecSelectSQLTable(strSQL)
        Console.WriteLine("  " & String.Join(" | ", objTable.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)))
        For Each objRow As DataRow In objTable.Rows
            Console.WriteLine("  " & String.Join(" | ", objRow.ItemArray.Select(Function(o) Convert.ToString(o))))
        Next
    End Sub
End Module
