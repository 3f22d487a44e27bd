' Extends the base waybill record with the operations that fill a waybill with stock, move it
' through its status workflow and derive its fees. All work goes through the member G_objService,
' and failures come back as False, 0 or -1 with the reason in ErrorMessage. Loading starts in
' MakeCarOrderBillDirect, MakeCarStock or MakeCarStockItems, which obtain a waybill id and call
' MakeStowageStock or MakeStowageStockItem; these validate each stock item and pass it to
' SubMakeCarStockItem, which creates or extends the trans bill, trans item and outbound stock
' detail. Each MakeStatus method refuses a waybill already at or past its target and then calls
' SubMakeCarBillStatusChg, which writes the status, asks UpdateNode to move the waybill's orders
' to a matching order status, and logs. Fee methods read and write fee rows keyed by the waybill
' id and by the waybill's own OrderBillID, and MakeCarBillLiner stores a fee group number in
' OPNote, where ShareCarBillFee later reads it.
Imports Fennoza.AWSysBase
Imports Fennoza.AWFMSMainBase
Imports Fennoza.AWWMSMain
Imports Fennoza.AWSysPrevlige

Imports Fennoza.AWTruckBase
''' <summary>
''' Most methods take the waybill id as a parameter rather than using this instance's key, so one
''' instance can act on any waybill. Methods that call MyBase.LoadFromDB then read this instance's
''' fields, so they work from the stored row rather than from unsaved values the caller set.
''' </summary>
Public Class TrkCarBill
    Inherits AWTruckBase.TrkCarBill

    ''' <summary>
    ''' Sets nothing up. Every method reaches the database through G_objService, so code in this
    ''' file follows each New TrkCarBill with SetService(G_objService) before using it.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Numbers a new waybill, saves it through the base class and then recomputes its totals from
    ''' its trans items. MakeTotal runs only after a successful base save and is keyed on
    ''' Me.TrkCarBillID; a failed save returns False with the totals untouched.
    ''' </summary>
    Public Function SaveToDB() As Boolean
        ' Only objects in the ObjNew state are numbered; an existing waybill keeps whatever flow
        ' number and barcode it has.
        If Me.ObjStatus = SysConst.SysObjStatusConstants.ObjNew Then
            ' A flow number the caller has already set is kept. Only an empty one is drawn from
            ' the service's generator, which is called with 1301 here and with 1321 for the
            ' barcode.
            If Me.CarBillFlowNo.Length = 0 Then
                Me.CarBillFlowNo = G_objService.FL_GenerateFlowNo(1301, "")
            End If
            If Me.CarBillBarCode.Length = 0 Then
                Me.CarBillBarCode = G_objService.FL_GenerateFlowNo(1321, "")
            End If
        End If

        If MyBase.SaveToDB() = True Then
            MakeTotal(Me.TrkCarBillID)
            Return True
        End If

        Return False
    End Function

    Private Function MakeOrderBill() As Integer
        Dim objOrderBill As New TrkOrderBill
        objOrderBill.SetService(G_objService)
        If Me.OrderBillID > 0 Then
            If objOrderBill.LoadFromDB(Me.OrderBillID) = True Then
                objOrderBill.Obj_Customer.CustomerNo = TruckCarrierNo
                objOrderBill.Obj_OrderBill.DepartmentNo = DepartmentNo
                objOrderBill.Obj_OrderBill.SectionNo = CostFeeGrpNo
                objOrderBill.Obj_OrderBill.LatestDate = Now.ToString("yyyy-MM-dd")
                objOrderBill.Obj_OrderBill.LatestPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
            End If
        Else
            objOrderBill.Obj_Customer.CustomerNo = TruckCarrierNo
            objOrderBill.Obj_OrderBill.OBLInnerType = SysConst.SysOBLInnerType.OrderTMSCarBill
            objOrderBill.Obj_OrderBill.DepartmentNo = DepartmentNo
            objOrderBill.Obj_OrderBill.SectionNo = CostFeeGrpNo
            objOrderBill.Obj_OrderBill.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
            objOrderBill.Obj_OrderBill.MakingDate = Now.ToString("yyyy-MM-dd")
            objOrderBill.Obj_OrderBill.OrderBillCode = Me.CarBillFlowNo
        End If

        If objOrderBill.SaveToDB() = False Then
            Return -1
        End If

        Return objOrderBill.Obj_OrderBill.OrderBillID


    End Function

    ''' <summary>
    ''' Deletes a waybill only when nothing still hangs off it. The id must be at least 1, the
    ''' waybill must not match the CarAirSeaType query below, and it must have no TrkTransBill rows
    ''' and no SvcOrderFee rows. Each failed check sets ErrorMessage and returns False before
    ''' anything is removed.
    ''' </summary>
    Public Function Delete(ByVal lMyTrkCarBillID As Integer) As Boolean
        If lMyTrkCarBillID < 1 Then
            Me.ErrorMessage = "TrkCarBillID错误!"
            Return False
        End If
        Dim strMySql As String
        Dim recLinked As ADODB.Recordset
        Dim dtCarBillCode As DataTable = Nothing


        '判断运单状态 已推送的运单，重新推送时，要求先弃审运单
        strMySql = ""
        ' Matches only when CarAirSeaType is 1 and CarBillCode holds text, and any returned row
        ' blocks the delete. Waybills of another CarAirSeaType pass this check.
        strMySql = strMySql + vbCrLf + "Select"
        strMySql = strMySql + vbCrLf + "	TrkCarBill.TrkCarBillID"
        strMySql = strMySql + vbCrLf + "From "
        strMySql = strMySql + vbCrLf + "	 TrkCarBill  "
        strMySql = strMySql + vbCrLf + "Where "
        strMySql = strMySql + vbCrLf + "	TrkCarBill.TrkCarBillID=" & lMyTrkCarBillID
        strMySql = strMySql + vbCrLf + "	And CarAirSeaType=1"
        strMySql = strMySql + vbCrLf + "	And CarBillCode<>''"


        dtCarBillCode = G_objService.DB_ExecSelectSQLTable(strMySql, False)
        If dtCarBillCode.Rows.Count > 0 Then
            Me.ErrorMessage = "运单已推送至示例仓储，前先弃审运单！！"
            Return False
        End If

        ' Goods are detected at trans bill level. A single TrkTransBill row is enough to block the
        ' delete, whether or not it has items.
        strMySql = "Select TrkTransBillID From TrkTransBill Where TrkCarBillID=" & lMyTrkCarBillID
        recLinked = G_objService.DB_ExecSelectSQL(strMySql, False)
        If recLinked.EOF = False Then
            MyBase.ErrorMessage = "此运单下有货物，不可删除!"
            Return False
        End If


        ' Any fee row linked to the waybill blocks deletion, whatever its confirm state. Fees must
        ' be removed first, for example through CarBillChangeConfirmFlag with flag 3.
        strMySql = "Select OrderFeeID From SvcOrderFee Where TrkCarBillID=" & lMyTrkCarBillID
        recLinked = G_objService.DB_ExecSelectSQL(strMySql, False)
        If recLinked.EOF = False Then
            MyBase.ErrorMessage = "此运单下有费用，不可删除!"
            Return False
        End If

        ' Dependent rows are cleared only after the base delete succeeds, so a failed base delete
        ' leaves nodes, liner sites and verify rows in place. The results of these cleanup
        ' statements are not checked, and True is returned after them.
        If MyBase.Delete(lMyTrkCarBillID) = True Then
            G_objService.DB_ExecUpdateSQL("Delete SvcOrderNode Where TrkCarBillID=" & lMyTrkCarBillID, False)
            G_objService.DB_ExecUpdateSQL("Delete TrkCarLiner Where TrkCarBillID=" & lMyTrkCarBillID, False)
            G_objService.DB_ExecUpdateSQL("Delete TrkCarVerify Where TrkCarBillID=" & lMyTrkCarBillID, False)

            ' Outbound plans that point at this waybill through HBillID are set to -1. Only
            ' HBillID values above 1 are touched, so plans pointing at a waybill with id 1 keep
            ' their value.
            G_objService.DB_ExecUpdateSQL("Update WMSOutPreMain Set HBillID =-1 where HBillID>1 And HBillID =" & lMyTrkCarBillID, False)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Recomputes the waybill's quantity, weight and volume totals, including the bad, small and
    ''' signed breakdowns, from the TrkTransItem rows reached through its trans bills. It then
    ''' rebuilds CarSealCode from the cargo item codes. Both writes go straight to the TrkCarBill
    ''' row by id, so this instance's own fields are not refreshed.
    ''' </summary>
    Public Sub MakeTotal(ByVal lMyTrkCarBillID As Integer)
        ' Ids below 1 end the method silently with nothing written.
        If lMyTrkCarBillID < 1 Then Exit Sub
        ' A separate instance is loaded only to confirm that the waybill row exists. None of its
        ' fields are used, and a failed load ends the method with nothing written.
        Dim objMyTrkCarBill As New TrkCarBill
        objMyTrkCarBill.SetService(G_objService)
        Dim strSql As String
        Dim rsData As ADODB.Recordset

        If objMyTrkCarBill.LoadFromDB(lMyTrkCarBillID) = False Then
            Exit Sub
        End If

        strSql = ""
        strSql = strSql & vbCrLf & "Select "
        strSql = strSql & vbCrLf & "	SUM(TrkTransItem.TransItemQty) AS TotalQty,"
        strSql = strSql & vbCrLf & "	SUM(TrkTransItem.TransItemWT) AS TotalWT, "
        strSql = strSql & vbCrLf & "	SUM(TrkTransItem.TransItemVol) AS TotalVol,"
        strSql = strSql & vbCrLf & "	SUM(TrkTransItem.TransItemBadQty) AS BadQty,"
        strSql = strSql & vbCrLf & "	SUM(TrkTransItem.TransItemBadWT) AS BadWT, "
        strSql = strSql & vbCrLf & "	SUM(TrkTransItem.TransItemBadVol) AS BadVol,"
        strSql = strSql & vbCrLf & "	SUM(TrkTransItem.TransItemSmallQty) AS SmallQty,"
        strSql = strSql & vbCrLf & "	SUM(TrkTransItem.TransItemSmallWT) AS SmallWT, "
        strSql = strSql & vbCrLf & "	SUM(TrkTransItem.TransItemSmallVol) AS SmallVol,"
        strSql = strSql & vbCrLf & "	SUM(TrkTransItem.TransItemSignQty) AS SignQty,"
        strSql = strSql & vbCrLf & "	SUM(TrkTransItem.TransItemSignWT) AS SignWT, "
        strSql = strSql & vbCrLf & "	SUM(TrkTransItem.TransItemSignVol) AS SignVol"
        strSql = strSql & vbCrLf & "From "
        strSql = strSql & vbCrLf & "	TrkTransItem,TrkTransBill "
        strSql = strSql & vbCrLf & "Where "
        strSql = strSql & vbCrLf & "	TrkTransItem.TrkTransBillID=TrkTransBill.TrkTransBillID"
        strSql = strSql & vbCrLf & "    And TrkTransBill.TrkCarBillID=" & lMyTrkCarBillID
        rsData = G_objService.DB_ExecSelectSQL(strSql, False)
        ' An aggregate query without GROUP BY returns exactly one row, so the update runs whenever
        ' the query succeeds. With no items, each SUM is NULL and is handed to SB_MyVal as such.
        ' Each total is a plain sum over all items; for example, items of 10 and 15 pieces give
        ' CarTotalQty 25.
        If rsData.EOF = False Then
            strSql = "Update TrkCarBill  "
            strSql = strSql & vbCrLf & "Set"
            ' Each total goes into the statement as a bare number from SB_MyVal, and all twelve
            ' columns are overwritten together, so no earlier figure survives a recompute.
            strSql = strSql & vbCrLf & "    CarTotalQty=" & G_objService.SB_MyVal(rsData.Fields("TotalQty").Value) & ""
            strSql = strSql & vbCrLf & "    ,CarTotalWT=" & G_objService.SB_MyVal(rsData.Fields("TotalWT").Value) & ""
            strSql = strSql & vbCrLf & "    ,CarTotalVol=" & G_objService.SB_MyVal(rsData.Fields("TotalVol").Value) & ""
            strSql = strSql & vbCrLf & "    ,CarBillBadQty=" & G_objService.SB_MyVal(rsData.Fields("BadQty").Value) & ""
            strSql = strSql & vbCrLf & "    ,CarBillBadWT=" & G_objService.SB_MyVal(rsData.Fields("BadWT").Value) & ""
            strSql = strSql & vbCrLf & "    ,CarBillBadVol=" & G_objService.SB_MyVal(rsData.Fields("BadVol").Value) & ""
            strSql = strSql & vbCrLf & "    ,CarBillSmallQty=" & G_objService.SB_MyVal(rsData.Fields("SmallQty").Value) & ""
            strSql = strSql & vbCrLf & "    ,CarBillSmallWT=" & G_objService.SB_MyVal(rsData.Fields("SmallWT").Value) & ""
            strSql = strSql & vbCrLf & "    ,CarBillSmallVol=" & G_objService.SB_MyVal(rsData.Fields("SmallVol").Value) & ""
            strSql = strSql & vbCrLf & "    ,CarBillSignQty=" & G_objService.SB_MyVal(rsData.Fields("SignQty").Value) & ""
            strSql = strSql & vbCrLf & "    ,CarBillSignWT=" & G_objService.SB_MyVal(rsData.Fields("SignWT").Value) & ""
            strSql = strSql & vbCrLf & "    ,CarBillSignVol=" & G_objService.SB_MyVal(rsData.Fields("SignVol").Value) & ""
            strSql = strSql & vbCrLf & "Where"
            strSql = strSql & vbCrLf & "    TrkCarBill.TrkCarBillID=" & lMyTrkCarBillID

            G_objService.DB_ExecUpdateSQL(strSql, False)
        End If

        ' On SQL Server, FOR XML PATH('') joins the selected values into one string. Each code
        ' carries a trailing space as separator, so codes A1 and B2 yield 'A1 B2 ', which passes
        ' through SB_MyTrim before it is stored.
        strSql = ""
        strSql = strSql & vbCrLf & "Select  "
        strSql = strSql & vbCrLf & "	TrkCargoItem.CargoItemCodeNo+' ' "
        strSql = strSql & vbCrLf & "From "
        strSql = strSql & vbCrLf & "	TrkCarBill Inner join TrkTransBill On TrkCarBill.TrkCarBillID=TrkTransBill.TrkCarBillID "
        strSql = strSql & vbCrLf & "	Inner join TrkTransItem On TrkTransBill.TrkTransBillID = TrkTransItem.TrkTransBillID"
        strSql = strSql & vbCrLf & "	Inner join TrkCargoItem On TrkTransItem.TrkCargoItemID = TrkCargoItem.TrkCargoItemID"
        ' This join condition drops empty codes. NULL codes are dropped too, because a comparison
        ' with NULL is never true, so neither adds a stray separator.
        strSql = strSql & vbCrLf & "	And TrkCargoItem.CargoItemCodeNo!=''"
        strSql = strSql & vbCrLf & "where "
        strSql = strSql & vbCrLf & "	TrkTransBill.TrkCarBillID=" & lMyTrkCarBillID
        strSql = strSql & vbCrLf & "for xml path ('')"

        Dim dtItem As DataTable = Nothing


        dtItem = G_objService.DB_ExecSelectSQLTable(strSql, False)
        If dtItem.Rows.Count > 0 Then
            ' Apostrophes in the joined codes are doubled so that the text stays one string
            ' literal inside the UPDATE.
            G_objService.DB_ExecUpdateSQL("Update TrkCarBill set CarSealCode='" & Replace(G_objService.SB_MyTrim(dtItem.Rows(0).Item(0)), "'", "''") & "' Where TrkCarBillID=" & lMyTrkCarBillID, False)
        End If

    End Sub

    ''' <summary>
    ''' Turns the stock that an order holds at the site named by a system setting into a new waybill
    ''' in one step. It finds that stock through its details, refuses if any detail there is already
    ''' outbound, moves the order to pick-over status, and lets MakeCarStock create the waybill and
    ''' load every remaining item. Returns the new waybill id, or -1 with ErrorMessage set.
    ''' </summary>
    Public Function MakeCarOrderBillDirect(ByVal lMyOrderBillID As Integer, ByVal lMyStockType As Integer, ByVal strLinerNo As String) As Integer
        Dim strDefSiteNo As String
        Dim lStockID As Integer

        strDefSiteNo = G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShen)
        ' Without that setting no stock can be located, so the call stops before touching any
        ' data.
        If strDefSiteNo.Length = 0 Then
            MyBase.ErrorMessage = "未设置标准提货站点!"
            Return -1
        End If

        lStockID = -1
        Dim strSql As String
        Dim objOrderBill As TrkOrderBill

        strSql = "Select TrkStockItem.TrkStockItemID,TrkStock.TrkStockID,StockDtlInOutType From TrkStockDetail,TrkStockItem,TrkStock where TrkStockDetail.TrkStockItemID=TrkStockItem.TrkStockItemID "
        strSql = strSql & " And TrkStockItem.TrkStockID=TrkStock.TrkStockID  And TrkStock.OrderBillID=" & lMyOrderBillID & " And TrkStock.StockSiteNo='" & Replace(strDefSiteNo, "'", "''") & "'"
        Dim recStk As ADODB.Recordset
        recStk = G_objService.DB_ExecSelectSQL(strSql, False)
        ' Every detail row is checked, so a single outbound detail rejects the whole order.
        ' lStockID ends as the TrkStockID of the last row read; if the rows span several stocks,
        ' only that last one is passed on.
        While recStk.EOF = False
            lStockID = System.Math.Round(G_objService.SB_MyVal(recStk.Fields("TrkStockID").Value))
            If G_objService.SB_MyVal(recStk.Fields("StockDtlInOutType").Value) = SysConst.SysStkDetailInOutTypeConstants.emStkDtlOutType Then
                MyBase.ErrorMessage = "已经有出库，不可操作!"
                Return -1
            End If
            recStk.MoveNext()
        End While

        ' When there are no detail rows at the site, lStockID stays at -1 and the call is refused
        ' here.
        If lStockID < 1 Then
            MyBase.ErrorMessage = "StockID错误!"
            Return -1
        End If
        '状态操作至提货完成
        objOrderBill = New TrkOrderBill
        objOrderBill.SetService(G_objService)
        ' The order status moves before the waybill exists, and the result of that call is not
        ' checked. If MakeCarStock then fails, the order keeps its new status while -1 is
        ' returned.
        objOrderBill.MakeStatusPickOver(lMyOrderBillID, Nothing)

        Dim lTrkCarBillID As Integer
        ' The Integer id is converted to the comma list that MakeCarStock expects. For example, 57
        ' becomes the one-item list 57.
        lTrkCarBillID = MakeCarStock(lStockID)
        ' Only ids above 1 count as success here, the same test MakeStowageStockItem applies to
        ' its loading result.
        If lTrkCarBillID > 1 Then
            G_MakeLogTMS(G_objService, SysLogType.Log_TMS_OrderBill, "上门整车直发，当前站点" & strDefSiteNo, lMyOrderBillID, lTrkCarBillID, -1, -1)
            Return lTrkCarBillID
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Writes an order-bill log entry for the waybill through the service passed in. That service
    ''' shadows the instance's G_objService inside this method.
    ''' </summary>
    Public Sub MakeG_MakeLogTMSOrderBill(ByVal G_objService As SysServer, ByVal strMsg As String, ByVal lMyOrderBillID As Integer, ByVal lMyTrkCarBillID As Integer, _
                                         ByVal lTrkProcessID As Integer, ByVal lTrkTruckBillID As Integer)
        G_MakeLogTMS(G_objService, SysLogType.Log_TMS_OrderBill, strMsg, lMyOrderBillID, lMyTrkCarBillID, -1, -1)
    End Sub

    ''' <summary>
    ''' Books one stock item onto a waybill as an outbound movement and returns the waybill id, or
    ''' -1 with ErrorMessage set. It finds or creates the TrkTransBill for the item's order on this
    ''' waybill, then the TrkTransItem for the cargo item under it, then the outbound TrkStockDetail
    ''' linking them, and adds the amounts to that detail. A negative dQty, dWT or dVol means the
    ''' figure is derived from the stock item.
    ''' </summary>
    Public Function SubMakeCarStockItem(ByVal lMyTrkCarBillID As Integer, ByVal lMyTrkStockItemID As Integer, ByVal dQty As Double, ByVal dWT As Double, ByVal dVol As Double) As Integer
        ' Zero is rejected, but a negative quantity is let through as the request to derive it.
        If dQty = 0 Then
            Me.ErrorMessage = "入库数量错误！" : Return -1
        End If

        If lMyTrkCarBillID < 1 Then
            Me.ErrorMessage = "TrkCarBillID错误！" : Return -1
        End If

        Dim objStockItem As New TrkStockItem
        objStockItem.SetService(G_objService)
        ' A stock item that cannot be loaded is refused before any trans bill or item is created.
        If objStockItem.LoadFromDB(lMyTrkStockItemID) = True Then
            ' The remainder is inbound minus outbound, bad and small. Example: 100 in, 30 out, 5
            ' bad and 5 small leave 60, so a request of 70 is refused and one of 60 passes. A
            ' negative request passes whenever the remainder is zero or more.
            If dQty > (objStockItem.StockItemInQty - objStockItem.StockItemOutQty - objStockItem.StockItemBadInQty - objStockItem.StockItemSmallQty) Then
                Me.ErrorMessage = "配车数量不能大于库存数量！" : Return -1
            End If
            ' Weight is checked the same way against the weight remainder; volume is not checked.
            If dWT > (objStockItem.StockItemInWT - objStockItem.StockItemOutWT - objStockItem.StockItemBadInQWT - objStockItem.StockItemSmallWT) Then
                Me.ErrorMessage = "配车重量不能大于库存重量！" : Return -1
            End If
        Else
            Me.ErrorMessage = "装载TransItem数据错误!" : Return -1
        End If

        Dim recStockItem As ADODB.Recordset
        Dim strMySql As String
        Dim lOrderID As Integer '订单号

        ' The inner join to SvcOrderBill means a stock item whose order row is absent is reported
        ' as not found. Only OrderBillID is read from this result.
        strMySql = "Select TrkStock.OrderBillID,TrkStock.StockSiteNo,TrkStock.StockSiteType,TrkCargoItem.TrkCargoNo,CargoItemPerWT,CargoItemPerVol,SvcOrderBill.ClassNo,SvcOrderBill.SubDepNo From TrkStockItem,TrkStock,TrkCargoItem,SvcOrderBill "
        strMySql = strMySql & " Where TrkStock.OrderBillID=SvcOrderBill.OrderBillID And TrkStockItem.TrkStockID = TrkStock.TrkStockID And TrkStockItem.TrkCargoItemID = TrkCargoItem.TrkCargoItemID And TrkStockItem.TrkStockItemID = " & lMyTrkStockItemID

        recStockItem = G_objService.DB_ExecSelectSQL(strMySql, False)
        If recStockItem.EOF = True Then
            Me.ErrorMessage = "未找到对应订单，数据错误!" : Return -1
        Else
            lOrderID = G_objService.SB_MyTrim(recStockItem.Fields("OrderBillID").Value)
        End If

        Dim lTrkTransBillID As Integer
        ' Placeholder; both branches below overwrite it.
        lTrkTransBillID = 1
        strMySql = "Select TrkTransBillID From TrkTransBill Where OrderBillID=" & lOrderID & " And TrkCarBillID=" & lMyTrkCarBillID
        recStockItem = G_objService.DB_ExecSelectSQL(strMySql, False)
        ' There is one trans bill per order per waybill, so a second stock item of the same order
        ' reuses the first item's trans bill.
        If recStockItem.EOF = True Then
            Dim objTrkTransBill As New TrkTransBill
            objTrkTransBill.SetService(G_objService)
            objTrkTransBill.OrderBillID = lOrderID
            objTrkTransBill.TrkCarBillID = lMyTrkCarBillID
            objTrkTransBill.TransBillType = 0
            ' The site comes from session parameter 112.
            objTrkTransBill.TransSiteNo = G_objService.LG_GetParaStr(112)
            objTrkTransBill.MakingDate = Now
            objTrkTransBill.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
            ' The save result is not checked. The id is read straight afterwards and used as the
            ' parent key for the trans item.
            objTrkTransBill.SaveToDB()
            lTrkTransBillID = objTrkTransBill.TrkTransBillID
        Else
            lTrkTransBillID = G_objService.SB_MyVal(recStockItem.Fields("TrkTransBillID").Value)
        End If
        Dim lTrkTransItemID As Integer
        lTrkTransItemID = 1
        ' There is one trans item per cargo item per trans bill, so repeated loads of the same
        ' cargo item share it.
        strMySql = "Select TrkTransItemID From TrkTransItem Where TrkTransBillID=" & lTrkTransBillID & " And TrkCargoItemID=" & objStockItem.TrkCargoItemID
        recStockItem = G_objService.DB_ExecSelectSQL(strMySql, False)
        If recStockItem.EOF = True Then
            Dim objTrkTransItem As New TrkTransItem
            objTrkTransItem.SetService(G_objService)
            objTrkTransItem.TrkTransBillID = lTrkTransBillID
            objTrkTransItem.TrkCargoItemID = objStockItem.TrkCargoItemID
            objTrkTransItem.MakingDate = Now
            objTrkTransItem.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
            objTrkTransItem.SaveToDB()
            lTrkTransItemID = objTrkTransItem.TrkTransItemID
        Else
            lTrkTransItemID = G_objService.SB_MyVal(recStockItem.Fields("TrkTransItemID").Value)
        End If
        Dim objStockDetail As TrkStockDetail
        objStockDetail = New TrkStockDetail
        objStockDetail.SetService(G_objService)
        ' The lookup matches StockDtlInOutType 1, while a new detail is given emStkDtlOutType.
        ' Repeat loads find the earlier row only while those two values agree.
        strMySql = "Select TrkStockDetailID From TrkStockDetail Where StockDtlInOutType=1 And TrkCargoItemID=" & objStockItem.TrkCargoItemID & " And TrkTransItemID=" & lTrkTransItemID & " And TrkStockItemID=" & lMyTrkStockItemID
        recStockItem = G_objService.DB_ExecSelectSQL(strMySql, False)
        If recStockItem.EOF = True Then
            objStockDetail.TrkTransItemID = lTrkTransItemID
            objStockDetail.TrkCargoItemID = objStockItem.TrkCargoItemID
            objStockDetail.TrkStockItemID = lMyTrkStockItemID
            objStockDetail.TrkStockID = objStockItem.TrkStockID
            ' New details are outbound movements; MakeCarOrderBillDirect refuses an order once any
            ' such detail exists at its site.
            objStockDetail.StockDtlInOutType = SysConst.SysStkDetailInOutTypeConstants.emStkDtlOutType
            objStockDetail.StockDtlType = objStockItem.StockItemStkType
            objStockDetail.StockCvtFlag = SysConst.SysStkCvtFlagConstants.Stk_CVT_FLAG_NO
            objStockDetail.MakingDate = Now
            objStockDetail.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
        Else
            ' An existing detail is loaded so that its stored amounts can be increased rather than
            ' replaced.
            objStockDetail.LoadFromDB(recStockItem.Fields("TrkStockDetailID").Value)
        End If

        ' The derived quantity scales the loadable quantity by the requested weight's share of
        ' the loadable weight. Loadable excludes bad and small goods but not what has already
        ' gone out. Example: 100 pieces and 2000 kg loadable with 500 kg requested gives 25
        ' pieces.
        ' With the weight not given either (a whole stock), what is left in stock is loaded.
        If dQty < 0 And dWT < 0 Then
            dQty = objStockItem.StockItemInQty - objStockItem.StockItemOutQty - objStockItem.StockItemBadInQty - objStockItem.StockItemSmallQty
        ElseIf dQty < 0 Then
            dQty = (objStockItem.StockItemInQty - objStockItem.StockItemBadInQty - objStockItem.StockItemSmallQty) * (dWT / (objStockItem.StockItemInWT - objStockItem.StockItemBadInQWT - objStockItem.StockItemSmallWT))
        End If
        ' A quantity derived from the remainder can come out negative when more has gone out than
        ' is loadable; it is set to 0 rather than refused.
        If dQty < 0 Then dQty = 0
        ' Weight is derived from the quantity share of the loadable amounts. Example: 100 pieces
        ' and 2000 kg loadable, with 25 pieces loaded, give 2000 * 25 / 100 = 500 kg. When nothing
        ' was ever received, the weight stays negative and is set to 0 below.
        If dWT < 0 And objStockItem.StockItemInQty > 0 Then
            dWT = (objStockItem.StockItemInWT - objStockItem.StockItemBadInQWT - objStockItem.StockItemSmallWT) * (dQty / (objStockItem.StockItemInQty - objStockItem.StockItemBadInQty - objStockItem.StockItemSmallQty))
        End If
        If dWT < 0 Then dWT = 0
        ' When loadable weight is positive, volume is taken from the weight share and overwrites
        ' the quantity-based figure. Example: 10 m3 loadable with 25 of 100 pieces and 500 of 2000
        ' kg gives 2.5 by either route. If only the quantity ratio can be used, 2.5 comes from the
        ' pieces.
        If dVol < 0 Then
            If (objStockItem.StockItemInQty - objStockItem.StockItemBadInQty - objStockItem.StockItemSmallQty) > 0 Then
                dVol = (objStockItem.StockItemInVol - objStockItem.StockItemBadInVol - objStockItem.StockItemSmallVol) * (dQty / (objStockItem.StockItemInQty - objStockItem.StockItemBadInQty - objStockItem.StockItemSmallQty))
            End If
            If (objStockItem.StockItemInWT - objStockItem.StockItemBadInQWT - objStockItem.StockItemSmallWT) > 0 Then
                dVol = (objStockItem.StockItemInVol - objStockItem.StockItemBadInVol - objStockItem.StockItemSmallVol) * (dWT / (objStockItem.StockItemInWT - objStockItem.StockItemBadInQWT - objStockItem.StockItemSmallWT))
            End If
        End If
        ' If neither loadable quantity nor loadable weight is positive, a requested negative
        ' volume becomes 0.
        If dVol < 0 Then dVol = 0
        ' Amounts are added to what the detail already holds, which is what makes repeat loads of
        ' the same item accumulate in one row.
        objStockDetail.StockDtlQty = objStockDetail.StockDtlQty + dQty
        objStockDetail.StockDtlWT = objStockDetail.StockDtlWT + dWT
        objStockDetail.StockDtlVol = objStockDetail.StockDtlVol + dVol


        ' Success returns the waybill id, which callers test with > 1. A failed save returns -1
        ' without setting ErrorMessage here.
        If objStockDetail.SaveToDB() = True Then
            Return lMyTrkCarBillID
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Copies the liner's stops from TsLinerSite into TrkCarLiner rows for the waybill, in
    ''' LinerSiteIdx order. An empty liner number returns at once with nothing written. Existing
    ''' TrkCarLiner rows are left alone, which is why MakeDefLiner deletes them first.
    ''' </summary>
    Private Sub SubMakeDefSite(ByVal lMyTrkCarBillID As Integer, ByVal strMyLinerNo As String)
        If strMyLinerNo.Length = 0 Then Exit Sub
        Dim strSql As String
        Dim recMySite As ADODB.Recordset
        Dim objCarSite As TrkCarLiner

        objCarSite = New TrkCarLiner
        objCarSite.SetService(G_objService)

        strSql = "Select * From TsLinerSite Where LinerNo='" & Replace(strMyLinerNo, "'", "''") & "' Order By LinerSiteIdx"
        recMySite = G_objService.DB_ExecSelectSQL(strSql, False)
        While recMySite.EOF = False
            ' The same object is reused for each stop and is cleared with ClearData(False) before
            ' its fields are filled. The save results are not checked.
            objCarSite.ClearData(False)
            objCarSite.TrkCarBillID = lMyTrkCarBillID
            objCarSite.LinerSiteNo = G_objService.SB_MyTrim(recMySite.Fields("LinerSiteNo").Value)
            objCarSite.LinerSiteIdx = G_objService.SB_MyVal(recMySite.Fields("LinerSiteIdx").Value)
            objCarSite.LinerkSiteType = G_objService.SB_MyVal(recMySite.Fields("LinerSiteType").Value)
            objCarSite.MakingDate = Now
            objCarSite.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
            objCarSite.SaveToDB()

            recMySite.MoveNext()
        End While

    End Sub

    ''' <summary>
    ''' Validates one stock item for loading onto a waybill, books it through SubMakeCarStockItem,
    ''' rebuilds the waybill note and logs the load. Returns True only when SubMakeCarStockItem
    ''' returns an id above 1. Any other path ends as False, because a Boolean function that reaches
    ''' its end without Return yields False.
    ''' </summary>
    Public Function MakeStowageStockItem(ByVal lMyTrkCarBillID As Integer, ByVal lMyTrkStockItemID As Integer, ByVal strMyNextSiteNo As String, ByVal dQty As Double, ByVal dWT As Double, ByVal dVol As Double) As Boolean
        If lMyTrkCarBillID < 1 Then
            Me.ErrorMessage = "TrkCarBillID不能为空！" : Return False
        End If

        Dim strSql As String
        Dim recTrk As ADODB.Recordset
        strSql = ""
        ' The item must still have stock left (in minus out above 0), its order must have
        ' OBLInnerType 182, and its stock must be at a site type other than 11. If any of these
        ' joins fails, no row comes back and the call is reported as not finding the order.
        strSql = strSql + vbCrLf + "Select"
        strSql = strSql + vbCrLf + "	SvcOrderBill.OrderBillID"
        strSql = strSql + vbCrLf + "	,SvcOrderBill.MakingDate"
        strSql = strSql + vbCrLf + "	,datediff(HH,SvcOrderBill.MakingDate,GETDATE()) As 'NowDate'"
        strSql += vbCrLf + "From	"
        strSql += vbCrLf + "	TrkStockItem Inner Join TrkCargoItem On TrkStockItem.TrkCargoItemID = TrkCargoItem.TrkCargoItemID"
        strSql += vbCrLf + "	And (StockItemInQty-StockItemOutQty)>0 "
        strSql += vbCrLf + "	And TrkStockItem.TrkStockItemID=" & lMyTrkStockItemID
        strSql += vbCrLf + "	Inner Join SvcOrderBill On TrkCargoItem.OrderBillID=SvcOrderBill.OrderBillID"
        strSql += vbCrLf + "	And SvcOrderBill.OBLInnerType=182"
        strSql += vbCrLf + "	Inner Join TrkStock On SvcOrderBill.OrderBillID = TrkStock.OrderBillID"
        strSql += vbCrLf + "	And TrkStockItem.TrkStockID = TrkStock.TrkStockID"
        strSql += vbCrLf + "	And TrkStock.StockSiteType!=11"
        recTrk = G_objService.DB_ExecSelectSQL(strSql, False)
        If recTrk.EOF = True Then
            Me.ErrorMessage = "未找到对应订单，数据错误!" : Return False
        Else
            Dim strSqlVerify = "select CarBillStatus from TrkCarBill where TrkCarBillID=" & lMyTrkCarBillID
            Dim dtVerify As DataTable = G_objService.DB_ExecSelectSQLTable(strSqlVerify, False)
            ' Loading is refused once the waybill's stored status is CarDepart or any value above
            ' it.
            If G_objService.SB_MyVal(dtVerify.Rows(0).Item("CarBillStatus")) >= SysConst.TMSCarBillStatus.CarDepart Then
                Me.ErrorMessage = "已经装货完成，不可配载!" : Return False
            End If

            If strMyNextSiteNo.Length = 0 Then strMyNextSiteNo = G_objService.LG_GetParaStr(112)

            Dim lLoadedCarBillID As Integer
            ' dQty, dWT and dVol are passed by value, so the figures SubMakeCarStockItem derives
            ' from negatives are not visible here.
            lLoadedCarBillID = SubMakeCarStockItem(lMyTrkCarBillID, lMyTrkStockItemID, dQty, dWT, dVol)
            If lLoadedCarBillID > 1 Then
                ' The note is rebuilt after every successful item, each time starting from the
                ' note already stored.
                MakeCarBillNote(lMyTrkCarBillID)

                ' The log reports a whole or partial load from the caller's own weight argument. A
                ' negative weight, such as the -1 that MakeStowageStock passes, is logged as a
                ' full load with weight -1.
                G_MakeLogTMS(G_objService, SysLogType.Log_TMS_CarBill, "库存货物配载," & IIf(dWT < 0, "全部数量配载  ", "部分数量配载  ") & "重量=" & dWT, SubGetStockItemOBLID(G_objService, lMyTrkStockItemID), lMyTrkCarBillID, -1, -1)
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Picks the site and site type for stocking the waybill's goods back in, then calls
    ''' MakeStkInCarBill once. VANTYPE 3 goes to site 0002 with type 11. Otherwise this instance is
    ''' reloaded with the waybill. Country waybills use type 13, at LocDestNo when FixDocIndex is 1
    ''' and LocDestNo is set, and at 0002 otherwise. Other waybills use type 12 at the given next
    ''' site, unless the order already has a type 12 stock there with both in and out quantities
    ''' above 0; in that case 0002 with type 11 is used.
    ''' </summary>
    Public Sub MakeInStorage(ByVal rs As ADODB.Recordset, ByVal lMyTrkCarBillID As Integer, ByVal strMyNextSiteNo As String, ByVal lMyOrderBillID As Integer)
        Dim objStockStower As New TrkStock
        objStockStower.SetService(G_objService)
        If G_objService.SB_MyVal(rs.Fields("VANTYPE").Value) = 3 Then
            strMyNextSiteNo = "0002"
            objStockStower.MakeStkInCarBill(strMyNextSiteNo, 11, lMyTrkCarBillID, 1)
        Else
            MyBase.SetService(G_objService)
            MyBase.LoadFromDB(lMyTrkCarBillID)
            If MyBase.CarBillType = SysConst.SysCarBillType.CarBillCountry Then
                If G_objService.SB_MyVal(rs.Fields("FixDocIndex").Value) = 1 Then
                    strMyNextSiteNo = MyBase.LocDestNo
                    If strMyNextSiteNo.Length > 0 Then
                        objStockStower.MakeStkInCarBill(strMyNextSiteNo, 13, lMyTrkCarBillID, 1)
                    Else
                        strMyNextSiteNo = "0002"
                        objStockStower.MakeStkInCarBill(strMyNextSiteNo, 13, lMyTrkCarBillID, 1)
                    End If
                Else
                    strMyNextSiteNo = "0002"
                    objStockStower.MakeStkInCarBill(strMyNextSiteNo, 13, lMyTrkCarBillID, 1)
                End If
            Else

                ' rs is replaced by this lookup. Because it was passed by value, the caller's
                ' recordset variable is unaffected.
                Dim sql As String = "Select TrkStockID From TrkStock Where OrderBillID=" & lMyOrderBillID & " And StockSiteNo='" & Replace(strMyNextSiteNo, "'", "''") & "' And StockSiteType=12 And TrkStock.StockInQty>0 And TrkStock.StockOutQty>0 "
                rs = G_objService.DB_ExecSelectSQL(sql, False)
                If rs.EOF = True Then
                    objStockStower.MakeStkInCarBill(strMyNextSiteNo, 12, lMyTrkCarBillID, 1)
                Else
                    strMyNextSiteNo = "0002"
                    objStockStower.MakeStkInCarBill(strMyNextSiteNo, 11, lMyTrkCarBillID, 1)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads every item of one stock that still has quantity left, each as a whole-item load, and
    ''' then logs a whole-ticket entry. The first item that fails stops the loop and returns False,
    ''' and items already loaded stay on the waybill.
    ''' </summary>
    Public Function MakeStowageStock(ByVal lMyTrkCarBillID As Integer, ByVal lMyTrkStockID As Integer, ByVal strMyNextSiteNo As String) As Boolean
        If lMyTrkCarBillID < 1 Then
            Me.ErrorMessage = "TrkCarBillID不能为空！" : Return False
        End If

        Dim strSql As String
        Dim recTrk As ADODB.Recordset
        Dim lOrderID As Integer = -1

        strSql = ""
        strSql = strSql + vbCrLf + "Select "
        strSql = strSql + vbCrLf + "	TrkStock.OrderBillID,"
        strSql = strSql + vbCrLf + "	TrkStockItemID "
        strSql = strSql + vbCrLf + "From "
        strSql = strSql + vbCrLf + "	TrkStockItem Inner Join TrkStock  on TrkStockItem.TrkStockID=TrkStock.TrkStockID"
        strSql = strSql + vbCrLf + "Where "
        ' Items that are fully shipped are skipped by this filter. A stock with nothing left is
        ' reported as not found.
        strSql = strSql + vbCrLf + "   (StockItemInQty-StockItemOutQty)>0"
        strSql = strSql + vbCrLf + "    And (TrkStock.TrkStockID=" & lMyTrkStockID & ")"

        recTrk = G_objService.DB_ExecSelectSQL(strSql, False)
        If recTrk.EOF = True Then
            Me.ErrorMessage = "未找到库存!" : Return False
        Else
            lOrderID = -1
            While recTrk.EOF = False
                lOrderID = G_objService.SB_MyVal(recTrk.Fields("OrderBillID").Value)

                ' Passing -1 for all three figures makes SubMakeCarStockItem load the whole
                ' remainder. Quantity becomes in minus out, bad and small; weight follows the
                ' quantity share, and volume follows the weight share.
                If Me.MakeStowageStockItem(lMyTrkCarBillID, G_objService.SB_MyVal(recTrk.Fields("TrkStockItemID").Value), strMyNextSiteNo, -1, -1, -1) = False Then
                    G_objService.Sys_WriteDebug("MakeStkInCargoItem", Me.ErrorMessage & " StockID=" & lMyTrkStockID & " StockItemID=" & G_objService.SB_MyVal(recTrk.Fields("TrkStockItemID").Value))
                    Return False
                End If
                recTrk.MoveNext()
            End While

            ' All items here come from the one TrkStock row named by lMyTrkStockID, so the last
            ' OrderBillID read is the order of every item.
            G_MakeLogTMS(G_objService, SysLogType.Log_TMS_CarBill, "整票配载", lOrderID, lMyTrkCarBillID, -1, -1)
            Return True
        End If


    End Function

    ''' <summary>
    ''' Moves the waybill to CarStowage. Like every MakeStatus method here, it reads the stored
    ''' status, refuses when that status is numerically at or above the target, and otherwise hands
    ''' over to SubMakeCarBillStatusChg. The check relies on TMSCarBillStatus values rising through
    ''' the workflow. If the waybill row is not found, the load-error message is returned.
    ''' </summary>
    Public Function MakeStatusStowage(ByVal lMyTrkCarBillID As Integer) As Boolean
        Dim strSql As String
        Dim recCarBill As ADODB.Recordset
        strSql = "Select CarBillStatus From TrkCarBill Where TrkCarBillID=" & lMyTrkCarBillID
        recCarBill = G_objService.DB_ExecSelectSQL(strSql, False)
        If recCarBill.EOF = False Then
            Dim lMyStatus As Integer = G_objService.SB_MyVal(recCarBill.Fields("CarBillStatus").Value)
            ' The refusal names the current status through CO_ConvertToString, so the user sees
            ' which stage blocks the change.
            If lMyStatus >= SysConst.TMSCarBillStatus.CarStowage Then
                Me.ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(SysConst.AllConstants.Constants_TMSCarBillStatus, lMyStatus) & ",不可操作!" : Return False
            End If

            Return SubMakeCarBillStatusChg(lMyTrkCarBillID, SysConst.TMSCarBillStatus.CarStowage, "", False)
        Else
            Me.ErrorMessage = "装载数据错误!" : Return False
        End If
    End Function

    ''' <summary>
    ''' Same pattern with CarVerify as the target. Only the status changes, and UpdateNode has no
    ''' case for CarVerify, so the orders keep their status.
    ''' </summary>
    Public Function MakeStatusVerify(ByVal lMyTrkCarBillID As Integer) As Boolean
        Dim strSql As String
        Dim recCarBill As ADODB.Recordset
        strSql = "Select CarBillStatus From TrkCarBill Where TrkCarBillID=" & lMyTrkCarBillID
        recCarBill = G_objService.DB_ExecSelectSQL(strSql, False)
        If recCarBill.EOF = False Then
            Dim lMyStatus As Integer = G_objService.SB_MyVal(recCarBill.Fields("CarBillStatus").Value)
            If lMyStatus >= SysConst.TMSCarBillStatus.CarVerify Then
                Me.ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(SysConst.AllConstants.Constants_TMSCarBillStatus, lMyStatus) & ",不可操作!" : Return False
            End If

            Return SubMakeCarBillStatusChg(lMyTrkCarBillID, SysConst.TMSCarBillStatus.CarVerify, "", False)
        Else
            Me.ErrorMessage = "装载数据错误!" : Return False
        End If
    End Function

    ''' <summary>
    ''' Moves the waybill to CarDepart after stamping CarActDepartDate with the service time. The
    ''' date is written before the status change and stays even if that change then fails.
    ''' </summary>
    Public Function MakeStatusDepart(ByVal lMyTrkCarBillID As Integer, Optional ByVal oTrace As Object = Nothing) As Boolean
        Dim strSql As String

        strSql = "Select CarBillStatus,CarBillType,CarBillSiteNo From TrkCarBill Where TrkCarBillID=" & lMyTrkCarBillID
        Dim recCarBill As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strSql, False)

        If recCarBill.EOF = False Then
            Dim lMyStatus As Integer = G_objService.SB_MyVal(recCarBill.Fields("CarBillStatus").Value)
            If lMyStatus >= SysConst.TMSCarBillStatus.CarDepart Then
                Me.ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(SysConst.AllConstants.Constants_TMSCarBillStatus, lMyStatus) & ",不可操作!" : Return False
            End If

            strSql = "Update TrkCarBill Set CarActDepartDate='" & G_objService.SB_GetTimeNow & "' Where TrkCarBillID=" & lMyTrkCarBillID
            G_objService.DB_ExecUpdateSQL(strSql, False)

            ' A trace is recorded only when the caller supplies one. It is stamped with the status
            ' the waybill had before departure, because lMyStatus was read before the change.
            If Not oTrace Is Nothing Then
                SubMakeTrace(oTrace, lMyTrkCarBillID, lMyStatus)
            End If

            Return SubMakeCarBillStatusChg(lMyTrkCarBillID, SysConst.TMSCarBillStatus.CarDepart, "", False)
        Else
            Me.ErrorMessage = "装载数据错误!" : Return False
        End If
    End Function

    ''' <summary>
    ''' Moves the waybill to CarInTransit. Before that, it sets CarOverFlag to 1 along with the over
    ''' date and person, the same fields MakeStatusOver writes.
    ''' </summary>
    Public Function MakeStatusInTransit(ByVal lMyTrkCarBillID As Integer) As Boolean
        Dim strSql As String
        Dim recCarBill As ADODB.Recordset
        strSql = "Select CarBillStatus From TrkCarBill Where TrkCarBillID=" & lMyTrkCarBillID
        recCarBill = G_objService.DB_ExecSelectSQL(strSql, False)
        If recCarBill.EOF = False Then
            Dim lMyStatus As Integer = G_objService.SB_MyVal(recCarBill.Fields("CarBillStatus").Value)
            If lMyStatus >= SysConst.TMSCarBillStatus.CarInTransit Then
                Me.ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(SysConst.AllConstants.Constants_TMSCarBillStatus, lMyStatus) & ",不可操作!" : Return False
            End If

            strSql = "Update TrkCarBill Set CarOverFlag=1,CarOverDate='" & G_objService.SB_GetTimeNow & "',CarOverPersonNo='" & G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID) & "' Where TrkCarBillID=" & lMyTrkCarBillID
            G_objService.DB_ExecUpdateSQL(strSql, False)

            Return SubMakeCarBillStatusChg(lMyTrkCarBillID, SysConst.TMSCarBillStatus.CarInTransit, "", False)
        Else
            Me.ErrorMessage = "装载数据错误!" : Return False
        End If
    End Function

    ''' <summary>
    ''' Moves the waybill to CarArrive, provided the count below finds at least one order on the
    ''' waybill's trans bills that has a TrkTrace row with CurrCBLStatus above 500.
    ''' </summary>
    Public Function MakeStatusArrive(ByVal lMyTrkCarBillID As Integer) As Boolean
        Dim strSql As String
        Dim lCarBillType As Integer = 0

        strSql = "Select CarBillStatus,CarBillType From TrkCarBill Where TrkCarBillID=" & lMyTrkCarBillID
        Dim recCarBill As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strSql, False)

        If recCarBill.EOF = False Then
            Dim lMyStatus As Integer = G_objService.SB_MyVal(recCarBill.Fields("CarBillStatus").Value)
            If lMyStatus >= SysConst.TMSCarBillStatus.CarArrive Then
                Me.ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(SysConst.AllConstants.Constants_TMSCarBillStatus, lMyStatus) & ",不可操作!" : Return False
            End If

            Dim sql As String = ""
            sql = " select count(distinct TrkTrace.OrderBillID) as num"
            sql &= " from TrkTransBill"
            sql &= " inner join TrkTrace on TrkTrace.OrderBillID=TrkTransBill.OrderBillID "
            sql &= " where TrkTransBill.TrkCarBillID=" & lMyTrkCarBillID
            sql &= " and CurrCBLStatus>500"
            Dim dt_Trec As DataTable = G_objService.DB_ExecSelectSQLTable(sql, False)

            ' COUNT returns one row even when nothing matches, so the num test does the work.
            ' Example: a waybill with three orders, one of which has such a trace, gives num 1 and
            ' passes; none gives num 0 and is refused.
            If dt_Trec.Rows.Count < 1 OrElse G_objService.SB_MyVal(dt_Trec.Rows(0)("num")) < 1 Then
                Me.ErrorMessage = "运单下存在无行程跟踪信息的订单，不可操作!"
                Return False
            End If

            lCarBillType = G_objService.SB_MyVal(recCarBill.Fields("CarBillType").Value)
            ' The arrival time is stamped before the status change, using the service's current
            ' time.
            strSql = "Update TrkCarBill Set CarActArrDate='" & G_objService.SB_GetTimeNow & "' Where TrkCarBillID=" & lMyTrkCarBillID
            recCarBill = G_objService.DB_ExecSelectSQL(strSql, False)

            If lCarBillType = SysConst.SysCarBillType.CarBillCountry Then
            Else
            End If

            Return SubMakeCarBillStatusChg(lMyTrkCarBillID, SysConst.TMSCarBillStatus.CarArrive, "", False)
        Else
            Me.ErrorMessage = "装载数据错误!" : Return False
        End If
    End Function

    ''' <summary>
    ''' Same pattern with CarUnload as the target. UpdateNode has no case for it, so only the
    ''' waybill status changes.
    ''' </summary>
    Public Function MakeStatusUnload(ByVal lMyTrkCarBillID As Integer) As Boolean

        Dim strSql As String
        Dim recCarBill As ADODB.Recordset
        strSql = "Select CarBillStatus From TrkCarBill Where TrkCarBillID=" & lMyTrkCarBillID
        recCarBill = G_objService.DB_ExecSelectSQL(strSql, False)
        If recCarBill.EOF = False Then
            Dim lMyStatus As Integer = G_objService.SB_MyVal(recCarBill.Fields("CarBillStatus").Value)
            If lMyStatus >= SysConst.TMSCarBillStatus.CarUnload Then
                Me.ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(SysConst.AllConstants.Constants_TMSCarBillStatus, lMyStatus) & ",不可操作!" : Return False
            End If

            Return SubMakeCarBillStatusChg(lMyTrkCarBillID, SysConst.TMSCarBillStatus.CarUnload, "", False)
        Else
            Me.ErrorMessage = "装载数据错误!" : Return False
        End If
    End Function


    ''' <summary>
    ''' Same pattern with CarSendSign as the target; UpdateNode then calls MakeStatusSendSignAll for
    ''' each order. SubCarBillClose requires this status before it completes the waybill.
    ''' </summary>
    Public Function MakeStatusSendSign(ByVal lMyTrkCarBillID As Integer) As Boolean
        Dim strSql As String
        Dim recCarBill As ADODB.Recordset
        strSql = "Select CarBillStatus From TrkCarBill Where TrkCarBillID=" & lMyTrkCarBillID
        recCarBill = G_objService.DB_ExecSelectSQL(strSql, False)
        If recCarBill.EOF = False Then
            Dim lMyStatus As Integer = G_objService.SB_MyVal(recCarBill.Fields("CarBillStatus").Value)
            If lMyStatus >= SysConst.TMSCarBillStatus.CarSendSign Then
                Me.ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(SysConst.AllConstants.Constants_TMSCarBillStatus, lMyStatus) & ",不可操作!" : Return False
            End If

            Return SubMakeCarBillStatusChg(lMyTrkCarBillID, SysConst.TMSCarBillStatus.CarSendSign, "", False)
        Else
            Me.ErrorMessage = "装载数据错误!" : Return False
        End If
    End Function


    ''' <summary>
    ''' Completes the waybill. The over flag, date and person are written first, then the status
    ''' moves to CarOver and each order is sent to MakeStatusEndOver.
    ''' </summary>
    Public Function MakeStatusOver(ByVal lMyTrkCarBillID As Integer) As Boolean
        Dim strSql As String
        Dim recCarBill As ADODB.Recordset
        strSql = "Select CarBillStatus From TrkCarBill Where TrkCarBillID=" & lMyTrkCarBillID
        recCarBill = G_objService.DB_ExecSelectSQL(strSql, False)
        If recCarBill.EOF = False Then
            Dim lMyStatus As Integer = G_objService.SB_MyVal(recCarBill.Fields("CarBillStatus").Value)
            If lMyStatus >= SysConst.TMSCarBillStatus.CarOver Then
                Me.ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(SysConst.AllConstants.Constants_TMSCarBillStatus, lMyStatus) & ",不可操作!" : Return False
            End If

            strSql = "Update TrkCarBill Set CarOverFlag=1,CarOverDate='" & G_objService.SB_GetTimeNow & "',CarOverPersonNo='" & G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID) & "' Where TrkCarBillID=" & lMyTrkCarBillID
            G_objService.DB_ExecUpdateSQL(strSql, False)

            Return SubMakeCarBillStatusChg(lMyTrkCarBillID, SysConst.TMSCarBillStatus.CarOver, "", False)
        Else
            Me.ErrorMessage = "装载数据错误!" : Return False
        End If
    End Function

    ''' <summary>
    ''' Creates one waybill for a comma-separated list of TrkStockID values and loads all their
    ''' remaining stock onto it, returning the waybill id or -1. Ids of 1 or less in the list are
    ''' dropped. The waybill is built from the order of the first matching stock row before any
    ''' loading, so a later loading failure returns -1 but leaves that waybill and any items already
    ''' loaded in place.
    ''' </summary>
    Public Function MakeCarStock(ByVal strTrkStockIDs As String) As Integer
        Dim strStockFilter As String = ""
        Dim strMySql As String
        Dim rsMyTrkStock As ADODB.Recordset
        Dim lMyTrkCarBillID As Integer
        For i As Integer = 1 To G_objService.SB_SeperateGetCount(strTrkStockIDs, ",")
            Dim lStockID As Integer = G_objService.SB_MyVal(G_objService.SB_SeperateGetItem(strTrkStockIDs, i, ","))
            If lStockID > 1 Then
                ' The filter is built as a chain of Or terms, and the leading ' Or ' is cut off
                ' below. Example: the list 12,15 gives ' And ( TrkStock.TrkStockID=12 Or
                ' TrkStock.TrkStockID=15)'.
                strStockFilter = strStockFilter + " Or  TrkStock.TrkStockID=" & lStockID
            End If
        Next

        If strStockFilter.Length > 0 Then
            strStockFilter = " And (" & Right(strStockFilter, strStockFilter.Length - 4) & ")"
        Else
            Me.ErrorMessage = "未找到对应的StockID!" : Return -1
        End If
        strMySql = "Select TrkStockItemID,TrkStock.TrkStockID,TrkStock.OrderBillID From TrkStockItem,TrkStock Where TrkStockItem.TrkStockID=TrkStock.TrkStockID And (StockItemInQty-StockItemOutQty)>0 " & strStockFilter
        rsMyTrkStock = G_objService.DB_ExecSelectSQL(strMySql, False)
        ' Only items with quantity left count. If none remain across all the listed stocks, no
        ' waybill is made.
        If rsMyTrkStock.EOF = True Then
            Me.ErrorMessage = "未找到库存!" : Return -1
        End If
        lMyTrkCarBillID = -1
        ' The query has no ORDER BY, so the database decides which row comes first and therefore
        ' which order the waybill is built from. A first row without a positive OrderBillID leaves
        ' the id at -1 and the call fails.
        If G_objService.SB_MyVal(rsMyTrkStock.Fields("OrderBillID").Value) > 0 Then
            lMyTrkCarBillID = SubMakeCarBillFromOBL(G_objService, G_objService.SB_MyVal(rsMyTrkStock.Fields("OrderBillID").Value), Me.CarBillType)
        End If
        If lMyTrkCarBillID < 1 Then
            Me.ErrorMessage = "生成运单错误!" : Return -1
        End If

        ' This second query is not limited to stocks with quantity left. A listed stock whose
        ' items are all shipped makes MakeStowageStock report no stock, and the whole call returns
        ' -1. Each stock's SubDepNo is passed as its next site.
        strMySql = "Select TrkStock.TrkStockID,SubDepNo,SvcOrderBill.OrderBillID,SvcOrderBill.StatusOrderBillType From TrkStock,SvcOrderBill Where TrkStock.OrderBillID=SvcOrderBill.OrderBillID " & strStockFilter
        rsMyTrkStock = G_objService.DB_ExecSelectSQL(strMySql, False)

        While rsMyTrkStock.EOF = False
            If MakeStowageStock(lMyTrkCarBillID, G_objService.SB_MyVal(rsMyTrkStock.Fields("TrkStockID").Value), G_objService.SB_MyTrim(rsMyTrkStock.Fields("SubDepNo").Value)) = False Then
                G_objService.Sys_WriteDebug("MakeCarStock", Me.ErrorMessage & " StockID=" & G_objService.SB_MyVal(rsMyTrkStock.Fields("TrkStockID").Value))
                Return -1
            End If
            rsMyTrkStock.MoveNext()
        End While
        G_MakeLogTMS(G_objService, SysLogType.Log_TMS_OrderBill, "多票订单生成新运单(TrkStockID=" & strTrkStockIDs & ")", -1, lMyTrkCarBillID, -1, -1)
        Return lMyTrkCarBillID
    End Function

    ''' <summary>
    ''' Creates one waybill for a list of stock items, with parallel comma lists of quantities,
    ''' weights and volumes matched by position, and loads each item with its own figures.
    ''' Validation failures return 0, while a failure to create the waybill returns -1, so callers
    ''' must treat both as failure.
    ''' </summary>
    Public Function MakeCarStockItems(ByVal strTrkStockItemIDs As String, ByVal strQtys As String, ByVal strWTs As String, ByVal strVols As String) As Integer
        Dim strStockItemFilter As String = ""
        Dim strMySql As String
        Dim rsMyTrkStock As ADODB.Recordset
        Dim lMyTrkCarBillID As Integer

        Dim n As Integer = G_objService.SB_SeperateGetCount(strTrkStockItemIDs, ",")
        ' Every position must carry a quantity above 0, including positions whose id is dropped
        ' for being 1 or less. Example: ids 8,9 with quantities 5,0 fail here before any waybill
        ' exists.
        For i As Integer = 1 To n
            Dim lStockItemID As Integer = G_objService.SB_MyVal(G_objService.SB_SeperateGetItem(strTrkStockItemIDs, i, ","))
            If lStockItemID > 1 Then
                strStockItemFilter = strStockItemFilter + " Or TrkStockItem.TrkStockItemID=" & lStockItemID
            End If
            Dim dNowQty As Decimal = G_objService.SB_MyVal(G_objService.SB_SeperateGetItem(strQtys, i, ","))
            If dNowQty <= 0 Then
                Me.ErrorMessage = "数量不能为零!" : Return 0
            End If
        Next

        If strStockItemFilter.Length > 0 Then
            strStockItemFilter = " And (" & Right(strStockItemFilter, strStockItemFilter.Length - 4) & ")"
        Else
            Me.ErrorMessage = "未找到对应的StockItemID!" : Return 0
        End If

        strMySql = "Select TrkStockItemID,TrkStock.TrkStockID,TrkStock.OrderBillID From TrkStockItem,TrkStock Where TrkStockItem.TrkStockID=TrkStock.TrkStockID And (StockItemInQty-StockItemOutQty)>0 " & strStockItemFilter
        rsMyTrkStock = G_objService.DB_ExecSelectSQL(strMySql, False)
        If rsMyTrkStock.EOF = True Then
            Me.ErrorMessage = "未找到库存!" : Return 0
        End If
        lMyTrkCarBillID = -1
        If G_objService.SB_MyVal(rsMyTrkStock.Fields("OrderBillID").Value) > 0 Then
            lMyTrkCarBillID = SubMakeCarBillFromOBL(G_objService, G_objService.SB_MyVal(rsMyTrkStock.Fields("OrderBillID").Value), Me.CarBillType)
        End If
        If lMyTrkCarBillID < 1 Then
            Me.ErrorMessage = "生成运单错误!" : Return -1
        End If

        Dim m = G_objService.SB_SeperateGetCount(strTrkStockItemIDs, ",")
        For i As Integer = 1 To m
            Dim lStockItemID As Integer = G_objService.SB_MyVal(G_objService.SB_SeperateGetItem(strTrkStockItemIDs, i, ","))
            If lStockItemID > 1 Then
                Dim dNowQty As Decimal = G_objService.SB_MyVal(G_objService.SB_SeperateGetItem(strQtys, i, ","))
                Dim dNowWT As Decimal = G_objService.SB_MyVal(G_objService.SB_SeperateGetItem(strWTs, i, ","))
                ' A zero weight or volume is turned into -1, which SubMakeCarStockItem reads as a
                ' request to derive it; the quantity is always used as given. Example: weights
                ' 0,40 derive the first item's weight from its quantity share and load the second
                ' at 40.
                If dNowWT = 0 Then
                    dNowWT = -1
                End If
                Dim dNowVol As Decimal = G_objService.SB_MyVal(G_objService.SB_SeperateGetItem(strVols, i, ","))
                If dNowVol = 0 Then
                    dNowVol = -1
                End If
                ' The Decimal figures are passed into Double parameters. The first failing item
                ' stops the loop with 0, and earlier items stay loaded on the new waybill.
                If MakeStowageStockItem(lMyTrkCarBillID, lStockItemID, "", dNowQty, dNowWT, dNowVol) = False Then   '将库存转载到运单
                    G_objService.Sys_WriteDebug("MakeCarStockItems", Me.ErrorMessage & " StockItemID=" & lStockItemID)
                    Return 0
                End If
            End If
        Next

        G_MakeLogTMS(G_objService, SysLogType.Log_TMS_OrderBill, "多个货物生成新运单(TrkStockItemID=" & strTrkStockItemIDs & ")", -1, lMyTrkCarBillID, -1, -1)
        Return lMyTrkCarBillID
    End Function

    '登记默认站点
    Public Function MakeDefLiner(ByVal lMyTrkCarBillID As Integer, ByVal lOpType As Integer) As Boolean
        ' Rebuilds the waybill's liner stops from its CarBillLinerNo: existing TrkCarLiner rows
        ' are deleted and SubMakeDefSite recreates them from TsLinerSite. A waybill that cannot be
        ' loaded, or one with an empty liner number, returns False with the same message. A liner
        ' with no sites still returns True and leaves the waybill with no stops.
        If MyBase.LoadFromDB(lMyTrkCarBillID) = True Then
            If Me.CarBillLinerNo.Length > 0 Then
                Dim strSql As String
                strSql = "Delete TrkCarLiner Where TrkCarBillID=" & lMyTrkCarBillID
                G_objService.DB_ExecUpdateSQL(strSql, False)
                SubMakeDefSite(lMyTrkCarBillID, Me.CarBillLinerNo)

                Return True
            Else
                Me.ErrorMessage = "数据错误，请检查!" : Return False
            End If
        End If

        Me.ErrorMessage = "数据错误，请检查!" : Return False
    End Function

    ''' <summary>
    ''' Writes the new status without checking the current one, so on its own it can move a waybill
    ''' backwards; the callers in this file do that check first. On success it updates the orders
    ''' through UpdateNode and logs the named status. On failure it copies the service's error.
    ''' </summary>
    Public Function SubMakeCarBillStatusChg(ByVal lMyTrkCarBillID As Integer, ByVal lMyStatus As SysConst.TMSCarBillStatus, ByVal strDate As String, ByVal bMakeTrace As Boolean) As Boolean
        Dim strSql As String
        strSql = "Update TrkCarBill Set CarBillStatus=" & lMyStatus & " Where TrkCarBillID=" & lMyTrkCarBillID
        If G_objService.DB_ExecUpdateSQL(strSql, False) = True Then
            ' UpdateNode's result is ignored, so order status failures do not turn a successful
            ' waybill change into False.
            UpdateNode(lMyTrkCarBillID, lMyStatus)
            G_MakeLogTMS(G_objService, SysLogType.Log_TMS_OrderBill, "运单状态操作至" & G_objService.CO_ConvertToString(SysConst.AllConstants.Constants_TMSCarBillStatus, lMyStatus), -1, lMyTrkCarBillID, -1, -1)
            Return True
        Else
            Me.ErrorMessage = G_objService.ErrorMessage : Return False
        End If
    End Function

    ''' <summary>
    ''' Maps a waybill status onto the order workflow and applies it to each order on the waybill's
    ''' trans bills. Statuses without a case here, such as CarReady, CarBeginLoad, CarEndLoad,
    ''' CarVerify and CarUnload, change no order. The order methods' results are ignored, and True
    ''' is returned in every case.
    ''' </summary>
    Private Function UpdateNode(ByVal lMyTrkCarBillID As Integer, ByVal lMyStatus As SysConst.TMSCarBillStatus) As Boolean
        Dim sql As String
        sql = "select OrderBillID from TrkTransBill where TrkCarBillID=" & lMyTrkCarBillID
        Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(sql, False)
        Dim oblBase As New TrkOrderBill
        oblBase.SetService(G_objService)
        ' An order with more than one trans bill on this waybill appears once per trans bill and
        ' is updated that many times.
        For Each dr As DataRow In dt.Rows
            ' The id is read into a string and handed to the order methods in that form.
            Dim strOrderBillID As String = dr.Item("OrderBillID")

            Select Case lMyStatus
                Case SysConst.TMSCarBillStatus.CarStowage   '配载中
                    oblBase.MakeStatusPickLoad(strOrderBillID, Nothing)
                Case SysConst.TMSCarBillStatus.CarDepart   '已出发
                    oblBase.MakeStatusPickOver(strOrderBillID, Nothing)
                Case SysConst.TMSCarBillStatus.CarInTransit '长途出发
                    oblBase.MakeStatusLongDepart(strOrderBillID, Nothing)
                Case SysConst.TMSCarBillStatus.CarTransit  '运输中
                    oblBase.MakeStatusSendStkIn(strOrderBillID, Nothing)
                Case SysConst.TMSCarBillStatus.CarArrive  '已到达
                    oblBase.MakeStatusSendStowage(strOrderBillID, Nothing)
                Case SysConst.TMSCarBillStatus.CarSendSign '已签收
                    oblBase.MakeStatusSendSignAll(strOrderBillID, Nothing)
                Case SysConst.TMSCarBillStatus.CarOver  '已完成
                    oblBase.MakeStatusEndOver(strOrderBillID, Nothing)
                Case Else
            End Select
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same pattern with CarReady as the target. Only the waybill status and the log change,
    ''' because UpdateNode has no case for it.
    ''' </summary>
    Public Function MakeStatusReady(ByVal lMyTrkCarBillID As Integer) As Boolean
        Dim strSql As String
        Dim recCarBill As ADODB.Recordset
        strSql = "Select CarBillStatus From TrkCarBill Where TrkCarBillID=" & lMyTrkCarBillID
        recCarBill = G_objService.DB_ExecSelectSQL(strSql, False)
        If recCarBill.EOF = False Then
            Dim lMyStatus As Integer = G_objService.SB_MyVal(recCarBill.Fields("CarBillStatus").Value)
            If lMyStatus >= SysConst.TMSCarBillStatus.CarReady Then
                Me.ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(SysConst.AllConstants.Constants_TMSCarBillStatus, lMyStatus) & ",不可操作!" : Return False
            End If

            Return SubMakeCarBillStatusChg(lMyTrkCarBillID, SysConst.TMSCarBillStatus.CarReady, "", False)
        Else
            Me.ErrorMessage = "装载数据错误!" : Return False
        End If
    End Function

    ''' <summary>
    ''' Same pattern with CarBeginLoad as the target. UpdateNode has no case for it, so the orders
    ''' are not touched.
    ''' </summary>
    Public Function MakeStatusBeginLoad(ByVal lMyTrkCarBillID As Integer) As Boolean
        Dim strSql As String
        Dim recCarBill As ADODB.Recordset
        strSql = "Select CarBillStatus From TrkCarBill Where TrkCarBillID=" & lMyTrkCarBillID
        recCarBill = G_objService.DB_ExecSelectSQL(strSql, False)
        If recCarBill.EOF = False Then
            Dim lMyStatus As Integer = G_objService.SB_MyVal(recCarBill.Fields("CarBillStatus").Value)
            If lMyStatus >= SysConst.TMSCarBillStatus.CarBeginLoad Then
                Me.ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(SysConst.AllConstants.Constants_TMSCarBillStatus, lMyStatus) & ",不可操作!" : Return False
            End If

            Return SubMakeCarBillStatusChg(lMyTrkCarBillID, SysConst.TMSCarBillStatus.CarBeginLoad, "", False)
        Else
            Me.ErrorMessage = "装载数据错误!" : Return False
        End If
    End Function

    ''' <summary>
    ''' Same pattern with CarEndLoad as the target. UpdateNode has no case for it, so the orders are
    ''' not touched.
    ''' </summary>
    Public Function MakeStatusEndLoad(ByVal lMyTrkCarBillID As Integer) As Boolean
        Dim strSql As String
        Dim recCarBill As ADODB.Recordset
        strSql = "Select CarBillStatus From TrkCarBill Where TrkCarBillID=" & lMyTrkCarBillID
        recCarBill = G_objService.DB_ExecSelectSQL(strSql, False)
        If recCarBill.EOF = False Then
            Dim lMyStatus As Integer = G_objService.SB_MyVal(recCarBill.Fields("CarBillStatus").Value)
            If lMyStatus >= SysConst.TMSCarBillStatus.CarEndLoad Then
                Me.ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(SysConst.AllConstants.Constants_TMSCarBillStatus, lMyStatus) & ",不可操作!" : Return False
            End If

            Return SubMakeCarBillStatusChg(lMyTrkCarBillID, SysConst.TMSCarBillStatus.CarEndLoad, "", False)
        Else
            Me.ErrorMessage = "装载数据错误!" : Return False
        End If
    End Function

    ''' <summary>
    ''' Same pattern with CarTransit as the target; UpdateNode then calls MakeStatusSendStkIn for
    ''' each order on the waybill.
    ''' </summary>
    Public Function MakeStatusTransit(ByVal lMyTrkCarBillID As Integer) As Boolean
        Dim strSql As String
        Dim recCarBill As ADODB.Recordset
        strSql = "Select CarBillStatus From TrkCarBill Where TrkCarBillID=" & lMyTrkCarBillID
        recCarBill = G_objService.DB_ExecSelectSQL(strSql, False)
        If recCarBill.EOF = False Then
            Dim lMyStatus As Integer = G_objService.SB_MyVal(recCarBill.Fields("CarBillStatus").Value)
            If lMyStatus >= SysConst.TMSCarBillStatus.CarTransit Then
                Me.ErrorMessage = "当前状态为" & G_objService.CO_ConvertToString(SysConst.AllConstants.Constants_TMSCarBillStatus, lMyStatus) & ",不可操作!" : Return False
            End If

            Return SubMakeCarBillStatusChg(lMyTrkCarBillID, SysConst.TMSCarBillStatus.CarTransit, "", False)
        Else
            Me.ErrorMessage = "装载数据错误!" : Return False
        End If
    End Function

    ''' <summary>
    ''' Saves a copy of the caller's trace against this waybill with the given status and
    ''' TraceFromType 1. Any exception, including an InvalidCastException when oTrace is not a
    ''' TrkTrace, is written to the debug log and swallowed, so departure goes ahead without the
    ''' trace.
    ''' </summary>
    Private Sub SubMakeTrace(ByVal oTrace As Object, ByVal lMyTrkCarBillID As Integer, ByVal lMyCarBillStatus As Integer)
        Try
            Dim mySrcTrkTrace As TrkTrace = oTrace
            Dim objTrkTrace As TrkTrace
            objTrkTrace = New TrkTrace
            objTrkTrace.SetService(G_objService)

            ' MakeCopy fills objTrkTrace from the source, and the fields set after it override
            ' what was copied.
            objTrkTrace.MakeCopy(mySrcTrkTrace, objTrkTrace)
            objTrkTrace.TrkCarBillID = lMyTrkCarBillID
            objTrkTrace.CurrCBLStatus = lMyCarBillStatus
            objTrkTrace.TraceFromType = 1
            objTrkTrace.SaveToDB()
        Catch oErr As Exception
            G_objService.Sys_WriteDebug("CarBill_SubMakeCarTrace", oErr.Message)
        End Try
    End Sub

    Public Function MakeLoading(ByVal lMyTrkCarBillID As Integer, ByVal lMyTrkStockItemID As Integer, ByVal strMyNextSiteNo As String, ByVal dQty As Double, ByVal dWT As Double, ByVal dVol As Double) As Integer
        Return -1
    End Function

    ''' <summary>
    ''' Creates fees for the order behind a stock from the first fee group that matches the order's
    ''' route and the waybill's carrier. The route is found by name: the load and destination
    ''' province names are joined as begin-end and looked up in MTLiner. Returns False when the
    ''' stock or the fee group is not found, and True otherwise, however many fees were saved.
    ''' </summary>
    Public Function GenerateFee(ByVal lMyTrkCarBillID As Integer, ByVal lMyTrkStockID As Integer) As Boolean
        Dim objFun As New AWFinMain.FunMakeFee
        objFun.SetService(G_objService)
        Dim lOrderBillID As Integer = -1
        Dim strSQL As String = "select OrderBillID from TrkStock where  TrkStock.TrkStockID=" & lMyTrkStockID
        Dim rsTrkStockItem As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strSQL, False)
        If rsTrkStockItem.EOF = True Then
            Me.ErrorMessage = "未找到对应订单，数据错误!" : Return False
        Else
            lOrderBillID = G_objService.SB_MyVal(rsTrkStockItem.Fields("OrderBillID").Value)
        End If

        '获取到线路，根据线路找到费用模板
        '拿到装卸货口和卸货目的地，找到相应的线路
        Dim sqlselectline As String
        ' Example: a load province named A and a destination province named B give the route name
        ' 'A-B', quoted for the subquery below.
        sqlselectline = "select destprovince.PROVINCENAMEC  as 'begin', DELIVERYPNO.PROVINCENAMEC as 'end'   from SvcOrderBill "
        sqlselectline &= " left join SvcOrderPort on SVCORDERBILL.ORDERPORTID=SVCORDERPORT.ORDERPORTID"
        sqlselectline &= " left join MTProvince as destprovince on SvcOrderPort.LoadProvinceNo   =destprovince .PROVINCENO"
        sqlselectline &= " left join MTPROVINCE AS DELIVERYPNO on SVCORDERPORT.DESTPROVINCENO = DELIVERYPNO.PROVINCENO where orderbillid='" & lOrderBillID & "'"
        Dim rsProvince As ADODB.Recordset
        rsProvince = G_objService.DB_ExecSelectSQL(sqlselectline, False)
        Dim strLinerName As String = ""
        If rsProvince.EOF = False Then
            strLinerName &= "'" & rsProvince.Fields("begin").Value & "-" & rsProvince.Fields("end").Value & "'"
        End If

        '获取到费用模板
        Dim sql_Group As String
        ' TOP 1 without ORDER BY leaves the choice among several matching groups to the database.
        sql_Group = "select top 1 FeeGroupNo from MTFeeGroup "
        sql_Group &= "where LinerNo=(select LinerNo from MTLiner where LinerNameC=" & strLinerName & ")"
        sql_Group &= "and MTFeeGroup.CustomerNo=(select TruckCarrierNo from TrkCarBill where TrkCarBillID='" & lMyTrkCarBillID & "')"

        Dim rs_Group As ADODB.Recordset
        rs_Group = G_objService.DB_ExecSelectSQL(sql_Group, False)
        If rs_Group.EOF = False Then
            Dim objDis As AWFinMain.FinFee
            objFun.LoadFromFMSFeeGroup(rs_Group.Fields("FeeGroupNo").Value, 0, lOrderBillID, 0)
            objDis = New AWFinMain.FinFee
            objDis.SetService(Me.G_objService)

            ' One object is cleared and refilled for each priced item. Numeric fields are copied
            ' only when the template value is not negative, so a negative value leaves the cleared
            ' default in place.
            For i As Integer = 0 To objFun.PriceFeeItems.Count - 1
                objDis.ClearData()
                objDis.Obj_Acc.OrderBillID = lOrderBillID
                objDis.Obj_Fee.OrderBillID = lOrderBillID
                If objFun.PriceFeeItems(i).FeeObjectNo >= 0 Then objDis.Obj_Acc.FeeObjectNo = objFun.PriceFeeItems(i).FeeObjectNo : objDis.Obj_Fee.FeeObjectNo = objFun.PriceFeeItems(i).FeeObjectNo
                If objFun.PriceFeeItems(i).FeeTypeNo >= 0 Then objDis.Obj_Acc.FeeTypeNo = objFun.PriceFeeItems(i).FeeTypeNo : objDis.Obj_Fee.FeeTypeNo = objFun.PriceFeeItems(i).FeeTypeNo
                If objFun.PriceFeeItems(i).UnitPrice >= 0 Then objDis.Obj_Acc.UnitPrice = objFun.PriceFeeItems(i).UnitPrice : objDis.Obj_Fee.UnitPrice = objFun.PriceFeeItems(i).UnitPrice
                If objFun.PriceFeeItems(i).Unit >= 0 Then objDis.Obj_Acc.Unit = objFun.PriceFeeItems(i).Unit : objDis.Obj_Fee.Unit = objFun.PriceFeeItems(i).Unit
                If objFun.PriceFeeItems(i).FeeAmount >= 0 Then objDis.Obj_Acc.TotalFeeAmount = objFun.PriceFeeItems(i).FeeAmount : objDis.Obj_Fee.FeeAmount = objFun.PriceFeeItems(i).FeeAmount
                If objFun.PriceFeeItems(i).CurrencyType >= 0 Then objDis.Obj_Acc.CurrencyType = objFun.PriceFeeItems(i).CurrencyType : objDis.Obj_Fee.CurrencyType = objFun.PriceFeeItems(i).CurrencyType
                If objFun.PriceFeeItems(i).AccountType >= 0 Then objDis.Obj_Acc.AccountType = objFun.PriceFeeItems(i).AccountType : objDis.Obj_Fee.AccountType = objFun.PriceFeeItems(i).AccountType
                If objFun.PriceFeeItems(i).FeeNote.Length >= 0 Then objDis.Obj_Acc.AccountNote = objFun.PriceFeeItems(i).FeeNote : objDis.Obj_Fee.FeeNote = objFun.PriceFeeItems(i).FeeNote
                If objFun.PriceFeeItems(i).FeePayType >= 0 Then objDis.Obj_Fee.FeePayType = objFun.PriceFeeItems(i).FeePayType
                If objFun.PriceFeeItems(i).ClassNo.Length >= 0 Then objDis.Obj_Fee.ClassNo = objFun.PriceFeeItems(i).ClassNo
                If objFun.PriceFeeItems(i).TaxAmount >= 0 Then objDis.Obj_Acc.TaxAmount = objFun.PriceFeeItems(i).TaxAmount
                If objFun.PriceFeeItems(i).UnitType <> 0 Then objDis.Obj_Acc.UnitType = objFun.PriceFeeItems(i).UnitType
                ' The exchange rate is looked up for the item's currency against session parameter
                ' 100 and is assigned only when it is not negative.
                If AWFinMain.FinFee.GetExchRate(Me.G_objService, 0, objFun.PriceFeeItems(i).CurrencyType, Now(), Me.G_objService.LG_GetParaStr(100)) >= 0 Then objDis.Obj_Acc.ExchangeRate = AWFinMain.FinFee.GetExchRate(Me.G_objService, 0, objFun.PriceFeeItems(i).CurrencyType, Now(), Me.G_objService.LG_GetParaStr(100))
                If objFun.PriceFeeItems(i).ProfitCenterNo.Length >= 0 Then objDis.Obj_Acc.Costcenter = objFun.PriceFeeItems(i).ProfitCenterNo
                ' ObjStatus is used as a Boolean, so any nonzero state is saved at once. A zero
                ' state first gets the making date, person and department, and is saved only with
                ' a nonzero amount and a non-empty fee object, fee type and cost centre. The save
                ' results are ignored.
                If objDis.Obj_Acc.ObjStatus Then
                    If objDis.SaveToDBNew() = True Then
                    End If
                Else
                    objDis.Obj_Acc.MakingDate = Now
                    objDis.Obj_Acc.MakingPersonNo = Me.G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
                    objDis.Obj_Acc.DepartmentNo = Me.G_objService.LG_GetParaStr(100)
                    If objDis.Obj_Acc.TotalFeeAmount <> 0 And Len(objDis.Obj_Acc.FeeObjectNo) > 0 And Len(objDis.Obj_Acc.FeeTypeNo) > 0 And Len(objDis.Obj_Acc.Costcenter) > 0 Then  '生成默认费用金额不为0 才能保存
                        If objDis.SaveToDBNew() = True Then
                        End If
                    End If
                End If
            Next
            Return True
        Else
            G_objService.Sys_WriteDebug("没有合适的费用模板", "没有合适的费用模板")
            Me.ErrorMessage = "没有合适的费用模板"
            Return False
        End If
    End Function

#Region "带添加的"
    '记录运单运输公司的修改
    Public Function AddLog1(ByVal lMyTrkCarBillID As Integer, ByVal TruckCarrierNo1 As Integer, ByVal TruckCarrierNo2 As Integer) As Boolean
        ' Logs a carrier change on every order carried by the waybill's trans bills, naming the
        ' old and new carrier by their MTObject names. A number with no MTObject row appears with
        ' an empty name. Returns True in every case.
        Dim sql As String

        Dim objectname1 As String = ""
        Dim objectname2 As String = ""

        ' The carrier numbers go into the SQL unquoted, as numbers.
        sql = "select ObjectNameC from MTObject where ObjectNo =" & TruckCarrierNo1
        Dim rs1 As ADODB.Recordset
        rs1 = G_objService.DB_ExecSelectSQL(sql, False)
        If rs1.EOF = False Then
            objectname1 = rs1.Fields("ObjectNameC").Value
        End If

        sql = "select ObjectNameC from MTObject where ObjectNo =" & TruckCarrierNo2
        Dim rs2 As ADODB.Recordset
        rs2 = G_objService.DB_ExecSelectSQL(sql, False)
        If rs2.EOF = False Then
            objectname2 = rs2.Fields("ObjectNameC").Value
        End If


        sql = "select OrderBillID from TrkTransBill where TrkCarBillID=" & lMyTrkCarBillID
        Dim dt_Order As DataTable = G_objService.DB_ExecSelectSQLTable(sql, False)
        If dt_Order.Rows.Count > 0 Then
            For j As Integer = 0 To dt_Order.Rows.Count - 1
                Dim lOrderBillID As Integer = dt_Order.Rows(j).Item(0)
                G_MakeLogTMS(G_objService, SysLogType.Log_TMS_OrderBill, "运单下运输公司已从" & objectname1 & "更改为" & objectname2, lOrderBillID, lMyTrkCarBillID, -1, -1)
            Next
        End If

        Return True

    End Function

#End Region
    '费用分摊生成运单收入费用
    Public Function ShareCarBillFee(ByVal lMyTrkCarBillID As Integer, Optional ByVal lMyUnit As Decimal = 0) As Boolean
        ' Splits one waybill fee across its orders in proportion to net weight, where net weight
        ' per trans bill is TransBillWT minus TansBillBadWT and TransBillSmallWT. The fee group is
        ' chosen by OPNote, or else by liner, carrier and receipt type, and the charged quantity
        ' picks the bracket. Each fee row of the group is priced, raised to its MinFee if lower,
        ' and shared out, with the rounding remainder going to the last order.
        Dim objFeeBase As New AWFinMain.FinFee
        objFeeBase.SetService(G_objService)
        '判断运单的有效性
        If lMyTrkCarBillID <= 0 Then
            Me.ErrorMessage = "费用分摊失败，请指定运单号！" : Return False
        End If

        Dim lMyRateUnit As Decimal = 0.0
        Dim strMyLinerNo As String = ""
        Dim strMyObjectNo As String = ""
        Dim lMyReceiptType As Integer = -1
        Dim strMyNote As String = ""

        ' Values come from the reloaded row. If the load fails they stay empty, and the checks
        ' below reject the call.
        If MyBase.LoadFromDB(lMyTrkCarBillID) = True Then
            lMyRateUnit = Me.CarTotalWT  '暂定重量分摊
            strMyLinerNo = Me.CarBillLinerNo
            strMyObjectNo = Me.TruckCarrierNo
            lMyReceiptType = Me.ReceiptType
            strMyNote = Me.OPNote
        End If

        '计算重量分摊
        Dim strMySql As String = ""
        Dim dtWeight As New DataTable
        ' This sum replaces CarTotalWT as the share base whenever the query succeeds, because an
        ' aggregate without GROUP BY returns one row.
        strMySql = "Select sum(TransBillWT-TansBillBadWT-TransBillSmallWT) As Wt From TrkTransBill Where TrkCarBillID= " & lMyTrkCarBillID
        dtWeight = G_objService.DB_ExecSelectSQLTable(strMySql, False)
        If dtWeight.Rows.Count > 0 Then
            lMyRateUnit = G_objService.SB_MyVal(dtWeight.Rows(0).Item("Wt"))
        End If

        ' A liner is needed only when OPNote is empty; a non-empty OPNote is used as the fee group
        ' number instead, in the form MakeCarBillLiner stores it.
        If strMyNote.Length <= 0 Then
            If strMyLinerNo.Length <= 0 Then
                Me.ErrorMessage = "费用分摊失败，请指定运单线路！" : Return False
            End If
        End If
        If strMyObjectNo.Length <= 0 Then
            Me.ErrorMessage = "费用分摊失败，请指定运单物流商信息！" : Return False
        End If

        '判断运单下货物明细
        If lMyRateUnit > 0 Then
        Else
            ' A net weight of 0 or less would make the share divisor zero, so it is refused here.
            Me.ErrorMessage = "费用分摊失败，运单下无货物明细！不可分摊费用信息" : Return False
        End If

        '计算每个订单的费用基于重量平均
        '1、获取费用模板
        strMySql = ""
        Dim rsDefGrp As DataTable
        Dim lMyOrderBillID As Integer = 0
        Dim dTotalunit As Decimal = 0           '建议总金额
        Dim dTotalFeeAmount As Decimal = 0      '实际总金额
        Dim strFeeTypeNo As String = ""         '费用名称
        Dim dFactUnitPrice As New Decimal
        Dim lTaxAmount As Integer = 0

        dTotalunit = lMyRateUnit
        ' A positive lMyUnit replaces the weight as the charged quantity and bracket key, but
        ' shares are still worked out against the net weight.
        If lMyUnit > 0 Then
            dTotalunit = lMyUnit
        End If

        strMySql = ""
        strMySql = strMySql & vbCrLf & "Select DISTINCT"
        strMySql = strMySql & vbCrLf & "	TsInputFee.FeeTypeNo"
        strMySql = strMySql & vbCrLf & "    ,TsInputFee.UnitPrice"
        strMySql = strMySql & vbCrLf & "    ,TsInputFee.UnitPriceCC"
        strMySql = strMySql & vbCrLf & "    ,TsInputFee.MinFee"
        strMySql = strMySql & vbCrLf & "    ,TsInputFee.TaxAmount"
        strMySql = strMySql & vbCrLf & "From "
        strMySql = strMySql & vbCrLf & "	MTFeeGroup Inner Join TsInputFee On MTFeeGroup.FeeGroupNo=TsInputFee.FeeGroupNo"
        strMySql = strMySql & vbCrLf & "Where "
        strMySql = strMySql & vbCrLf & "    FeeGroupType=3 "

        ' OPNote takes priority over the liner match: when it is set, only the group with that
        ' number is read.
        If strMyNote.Length > 0 Then
            strMySql = strMySql & vbCrLf & "   And MTFeeGroup.FeeGroupNo='" & Replace(strMyNote, "'", "''") & "'"
        Else
            strMySql = strMySql & vbCrLf & "	And MTFeeGroup.LinerNo='" & Replace(strMyLinerNo, "'", "''") & "' And MTFeeGroup.CustomerNo='" & Replace(strMyObjectNo, "'", "''") & "'"
            strMySql = strMySql & vbCrLf & "    And MTFeeGroup.InnerType=" & lMyReceiptType
        End If
        ' The bracket's lower bound is exclusive and its upper bound inclusive. Example: brackets
        ' 0-1000 and 1000-5000 put a quantity of exactly 1000 in the first.
        strMySql = strMySql & vbCrLf & "	And (StkToDayCount >=  " & dTotalunit & " and StkFromDayCount <  " & dTotalunit & ")"

        rsDefGrp = Me.G_objService.DB_ExecSelectSQLTable(strMySql, False)

        If Not rsDefGrp Is Nothing Then
            If rsDefGrp.Rows.Count > 0 Then
                For j As Integer = 0 To rsDefGrp.Rows.Count - 1
                    ' A positive UnitPrice is used, and otherwise UnitPriceCC is. Example: 1000 kg
                    ' at 2.5 gives 2500, and a MinFee of 3000 lifts the fee to 3000.
                    If rsDefGrp.Rows(j).Item("UnitPrice") > 0 Then      '费用单价值大于零的情况下即为标准计算
                        dTotalFeeAmount = dTotalunit * rsDefGrp.Rows(j).Item("UnitPrice")
                        dFactUnitPrice = rsDefGrp.Rows(j).Item("UnitPrice")
                    Else
                        dTotalFeeAmount = dTotalunit * rsDefGrp.Rows(j).Item("UnitPriceCC")
                        dFactUnitPrice = rsDefGrp.Rows(j).Item("UnitPriceCC")
                    End If
                    If dTotalFeeAmount < rsDefGrp.Rows(j).Item("MinFee") Then
                        dTotalFeeAmount = rsDefGrp.Rows(j).Item("MinFee")
                    End If
                    ' The group's TaxAmount column is carried into the fee's TaxRateType below.
                    lTaxAmount = rsDefGrp.Rows(j).Item("TaxAmount")
                    strFeeTypeNo = rsDefGrp.Rows(j).Item("FeeTypeNo")
                    '该运单默认费用可分摊到订单，将分摊后的尾差追加到最后一个订单的费用上
                    Dim dNewUnit As Decimal = 0
                    Dim dNewFeeAmount As Decimal = 0
                    Dim dShareFeeAmount As Decimal = 0

                    Dim strsql As String = ""
                    strsql = ""
                    strsql = strsql & vbCrLf & "Select"
                    strsql = strsql & vbCrLf & "	TrkTransBill.TransBillWT"
                    strsql = strsql & vbCrLf & "	,TrkTransBill.TansBillBadWT"
                    strsql = strsql & vbCrLf & "	,TrkTransBill.TransBillSmallWT"
                    strsql = strsql & vbCrLf & "	,TrkTransBill.OrderBillID"
                    strsql = strsql & vbCrLf & "From "
                    strsql = strsql & vbCrLf & "	TrkCarBill Inner Join TrkTransBill On TrkCarBill.TrkCarBillID=TrkTransBill.TrkCarBillID"
                    strsql = strsql & vbCrLf & "Where "
                    strsql = strsql & vbCrLf & "	TrkCarBill.TrkCarBillID=" & lMyTrkCarBillID
                    Dim dtCarBillStock As DataTable
                    dtCarBillStock = G_objService.DB_ExecSelectSQLTable(strsql, False)
                    If Not dtCarBillStock Is Nothing Then
                        If dtCarBillStock.Rows.Count > 0 Then
                            For k As Integer = 0 To dtCarBillStock.Rows.Count - 1    '执行订单金额注入
                                lMyOrderBillID = dtCarBillStock.Rows(k)("OrderBillID")
                                ' Each order's share is its net weight divided by the total.
                                ' Example: 600 kg and 400 kg out of 1000 kg, with a fee of 2500,
                                ' give 1500.00 and 1000.00.
                                dNewUnit = (dtCarBillStock.Rows(k)("TransBillWT") - dtCarBillStock.Rows(k)("TansBillBadWT") - dtCarBillStock.Rows(k)("TransBillSmallWT")) / lMyRateUnit
                                ' Shares are rounded to two decimals, and the running sum is
                                ' compared with the total at the last order. Example: 100 over
                                ' three equal weights gives 33.33 twice and then 33.34 for the
                                ' last order.
                                dNewFeeAmount = FormatNumber(dTotalFeeAmount * dNewUnit, 2)
                                dShareFeeAmount += dNewFeeAmount
                                If k = dtCarBillStock.Rows.Count - 1 Then
                                    If dShareFeeAmount <> dTotalFeeAmount Then
                                        dNewFeeAmount += dTotalFeeAmount - dShareFeeAmount
                                    End If
                                End If

                                ' The same fee object is cleared and set to Obj_Init for each
                                ' order, so each pass starts from an initial state.
                                objFeeBase.SetService(G_objService)
                                objFeeBase.ClearData()
                                objFeeBase.ObjStatus = SysConst.SysObjStatusConstants.Obj_Init

                                objFeeBase.Obj_Fee.OrderBillID = lMyOrderBillID
                                objFeeBase.Obj_Fee.TrkCarBillID = lMyTrkCarBillID
                                objFeeBase.Obj_Acc.OrderBillID = lMyOrderBillID
                                ' InnerType 100 is set on every shared fee account, the same value
                                ' MakeCarBillFee sets on its copies.
                                objFeeBase.Obj_Acc.InnerType = 100
                                objFeeBase.Obj_Acc.SectionNo = G_objService.LG_GetParaStr(111)
                                objFeeBase.Obj_Acc.FeeObjectNo = strMyObjectNo
                                objFeeBase.Obj_Acc.FeeTypeNo = strFeeTypeNo

                                objFeeBase.Obj_Fee.FeeObjectNo = strMyObjectNo
                                objFeeBase.Obj_Fee.FeeTypeNo = strFeeTypeNo

                                objFeeBase.Obj_Acc.LatestDate = Now
                                objFeeBase.Obj_Acc.LatestPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)

                                objFeeBase.Obj_Acc.MakingDate = Now
                                ' The making person is the literal System, while the latest person
                                ' is the logged-in member.
                                objFeeBase.Obj_Acc.MakingPersonNo = "System"
                                objFeeBase.Obj_Acc.DepartmentNo = G_objService.LG_GetParaStr(100)
                                objFeeBase.Obj_Fee.LatestDate = Now
                                objFeeBase.Obj_Fee.LatestPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
                                objFeeBase.Obj_Fee.MakingDate = Now
                                objFeeBase.Obj_Fee.MakingPersonNo = "System"
                                objFeeBase.Obj_Acc.DepartmentNo = G_objService.LG_GetParaStr(100)
                                objFeeBase.Obj_Acc.CreditDebitType = 0
                                objFeeBase.Obj_Acc.UnitPrice = dFactUnitPrice
                                ' Charged units follow the share as well: 1000 kg split 0.6 and
                                ' 0.4 records 600 and 400 units at the same unit price.
                                objFeeBase.Obj_Acc.Unit = dTotalunit * dNewUnit
                                objFeeBase.Obj_Acc.TotalFeeAmount = dNewFeeAmount

                                objFeeBase.Obj_Fee.CreditDebitType = 0
                                objFeeBase.Obj_Fee.UnitPrice = dFactUnitPrice
                                objFeeBase.Obj_Fee.Unit = dTotalunit * dNewUnit
                                objFeeBase.Obj_Fee.FeeAmount = dNewFeeAmount

                                objFeeBase.Obj_Acc.TaxRateType = lTaxAmount
                                ' TaxRateType is read as a per-mille factor on the gross
                                ' amount. Example: an amount of 106 with TaxRateType 1060
                                ' gives 106 / 1.06 = 100 net and 6 tax. A rate of 0 (none
                                ' set) leaves both tax figures at 0.
                                If objFeeBase.Obj_Acc.TaxRateType > 0 Then objFeeBase.Obj_Acc.TotalTaxAmount = objFeeBase.Obj_Acc.TotalFeeAmount / (objFeeBase.Obj_Acc.TaxRateType / 1000)
                                If objFeeBase.Obj_Acc.TaxRateType > 0 Then
                                    objFeeBase.Obj_Acc.TaxAmount = objFeeBase.Obj_Acc.TotalFeeAmount - objFeeBase.Obj_Acc.TotalTaxAmount
                                End If

                                ' InitAmount holds the full group amount on each order's fee row,
                                ' not that order's share.
                                objFeeBase.Obj_Fee.InitAmount = dTotalFeeAmount
                                ' A failed save stops at once, and rows already saved for earlier
                                ' orders or fee types stay.
                                If objFeeBase.SaveToDBNew() = False Then
                                    Me.ErrorMessage = "费用分摊保存失败" : Return False
                                End If
                            Next
                        End If
                    End If

                Next
            Else
                Me.ErrorMessage = "费用分摊失败，未找到对应的费用模板！" : Return False
            End If
        End If
        ' Also reached when the fee group query returns Nothing, in which case no fee is made.
        Return True
    End Function

    '运单费用取消确定
    Public Function CarBillChangeConfirmFlag(ByVal lMyTrkCarBillID As Integer, ByVal strMyFeeTypeName As String, ByVal strMyFeeObjName As String, ByVal lMyChangeConfirmFlag As Integer) As Boolean
        ' Flag 0, flag 3 and every other flag each get their own message prefix. The prefix stays
        ' in ErrorMessage, and each later failure appends to it. Flag 3 deletes the fees, flag 1
        ' requires that something is still unconfirmed, and any flag other than 3 is passed to
        ' ChangeConfirmFlag as given.
        If lMyChangeConfirmFlag = 0 Then
            Me.ErrorMessage = "费用确定 "
        ElseIf lMyChangeConfirmFlag = 3 Then
            Me.ErrorMessage = "费用删除 "
        Else
            Me.ErrorMessage = "费用取消确定 "
        End If

        If lMyTrkCarBillID <= 0 Then
            Me.ErrorMessage = Me.ErrorMessage & "，请确定运单ID！" : Return False
        End If
        Dim strMySql As String = ""
        Dim dtFee As DataTable = Nothing
        Dim objFinFee As New AWFinMain.FinFee

        objFinFee.SetService(G_objService)

        Dim strMyFeeTypeNo As String = ""
        Dim strMyFeeObjNo As String = ""
        '获取费用名称和代码
        strMySql = "Select ObjectNo From MTObject where ValidFlag=1 And replace(ObjectNameC,char(13)+char(10),'')='" & Replace(G_objService.SB_MyTrim(strMyFeeObjName), "'", "''") & "'"
        dtFee = G_objService.DB_ExecSelectSQLTable(strMySql, False)
        If dtFee Is Nothing = False Then
            If dtFee.Rows.Count > 0 Then
                strMyFeeObjNo = G_objService.SB_MyTrim(dtFee.Rows(0).Item("ObjectNo"))
            End If
        End If
        strMySql = "Select MTFeeType.FeeTypeNo From MTFeeType where ValidFlag=1  And replace(FeeTypeNameC,char(13)+char(10),'')='" & Replace(G_objService.SB_MyTrim(strMyFeeTypeName), "'", "''") & "'"
        dtFee = G_objService.DB_ExecSelectSQLTable(strMySql, False)
        If dtFee Is Nothing = False Then
            If dtFee.Rows.Count > 0 Then
                strMyFeeTypeNo = G_objService.SB_MyTrim(dtFee.Rows(0).Item("FeeTypeNo"))
            End If
        End If

        If strMyFeeObjNo.Length <= 0 Then
            Me.ErrorMessage = Me.ErrorMessage + "未查询到费用对象信息，请联系系统管理员！" : Return False
        End If

        If strMyFeeTypeNo.Length <= 0 Then
            Me.ErrorMessage = Me.ErrorMessage + "未查询到费用名称信息，请联系系统管理员！" : Return False
        End If

        '根据条件，查询运单下费用记录
        strMySql = "Select"
        ' Waybill-level fees are the SvcOrderFee rows that carry this TrkCarBillID, the resolved
        ' fee type and the resolved fee object.
        strMySql = strMySql & vbCrLf & "	SvcAccount.AccountID,"
        strMySql = strMySql & vbCrLf & "	SvcOrderFee.OrderFeeID,"
        strMySql = strMySql & vbCrLf & "	SvcAccount.FeeObjectNo,"
        strMySql = strMySql & vbCrLf & "	SvcAccount.FeeTypeNo,"
        strMySql = strMySql & vbCrLf & "	SvcAccount.ConfirmFlag"
        strMySql = strMySql & vbCrLf & "From "
        strMySql = strMySql & vbCrLf & "	SvcOrderFee inner join SvcAccount On SvcOrderFee.AccountID=SvcAccount.AccountID"
        strMySql = strMySql & vbCrLf & "    And SvcOrderFee.TrkCarBillID=" & lMyTrkCarBillID
        strMySql = strMySql & vbCrLf & "	And SvcAccount.FeeTypeNo='" & Replace(strMyFeeTypeNo, "'", "''") & "'"
        strMySql = strMySql & vbCrLf & "	And SvcAccount.FeeObjectNo='" & Replace(strMyFeeObjNo, "'", "''") & "'"
        dtFee = G_objService.DB_ExecSelectSQLTable(strMySql, False)
        If dtFee Is Nothing = False Then
            If dtFee.Rows.Count > 0 Then
                '删除
                If lMyChangeConfirmFlag = 3 Then
                    Dim drFlag() As DataRow
                    ' A single confirmed row blocks deletion of all the matching fees.
                    drFlag = dtFee.Select(" ConfirmFlag=1")
                    If drFlag.Length > 0 Then
                        Me.ErrorMessage = Me.ErrorMessage & "费用信息已确认，无法删除！" : Return False
                    End If

                    '根据所有信息删除运单下费用
                    For i As Integer = 0 To dtFee.Rows.Count - 1
                        ' Each waybill fee is deleted through FinFee.Delete. The first failure
                        ' stops the loop, and rows deleted before it stay deleted.
                        If objFinFee.Delete(G_objService.SB_MyVal(dtFee.Rows(i).Item("OrderFeeID"))) = False Then
                            Me.ErrorMessage = Me.ErrorMessage + objFinFee.ErrorMessage : Return False
                        End If
                    Next
                    '删除订单费用
                    strMySql = ""
                    Dim dtBillFee As DataTable = Nothing
                    ' The order-level copies are found through the waybill's own OrderBillID, the
                    ' order that MakeCarBillFee fills, and are deleted as well.
                    strMySql = "Select"
                    strMySql = strMySql & vbCrLf & "	SvcOrderFee.OrderFeeID"
                    strMySql = strMySql & vbCrLf & "From "
                    strMySql = strMySql & vbCrLf & "	TrkCarBill Inner Join SvcOrderBill On TrkCarBill.OrderBillID=SvcOrderBill.OrderBillID"
                    strMySql = strMySql & vbCrLf & "	Inner Join SvcOrderFee On SvcOrderBill.OrderBillID=SvcOrderFee.OrderBillID"
                    strMySql = strMySql & vbCrLf & "	Inner Join SvcAccount On SvcOrderFee.AccountID=SvcAccount.AccountID"
                    strMySql = strMySql & vbCrLf & "Where "
                    strMySql = strMySql & vbCrLf & "	TrkCarBill.TrkCarBillID=" & lMyTrkCarBillID
                    strMySql = strMySql & vbCrLf & "	And SvcAccount.FeeTypeNo='" & Replace(strMyFeeTypeNo, "'", "''") & "'"
                    strMySql = strMySql & vbCrLf & "	And SvcAccount.FeeObjectNo='" & Replace(strMyFeeObjNo, "'", "''") & "'"

                    dtBillFee = G_objService.DB_ExecSelectSQLTable(strMySql, False)
                    If dtBillFee Is Nothing = False Then
                        If dtBillFee.Rows.Count > 0 Then
                            For i As Integer = 0 To dtBillFee.Rows.Count - 1
                                If objFinFee.Delete(G_objService.SB_MyVal(dtBillFee.Rows(i).Item("OrderFeeID"))) = False Then
                                    Me.ErrorMessage = Me.ErrorMessage + objFinFee.ErrorMessage : Return False
                                End If
                            Next
                        End If
                    End If
                Else
                    '删除以外的情况
                    If lMyChangeConfirmFlag = 1 Then
                        Dim drFlag() As DataRow
                        ' For flag 1, the call is refused only when every row is already
                        ' confirmed. Example: ConfirmFlag values 1 and 1 are refused, while 1 and
                        ' 0 go ahead and the flag is applied to both rows.
                        drFlag = dtFee.Select(" ConfirmFlag=0")
                        If drFlag.Length = 0 Then
                            Me.ErrorMessage = Me.ErrorMessage & "费用信息已确认。无法重复确认！" : Return False
                        End If
                    End If

                    ' Every matching waybill fee gets the new flag first, followed by the matching
                    ' fees on the waybill's own order.
                    For i As Integer = 0 To dtFee.Rows.Count - 1
                        If objFinFee.ChangeConfirmFlag(G_objService.SB_MyVal(dtFee.Rows(i).Item("OrderFeeID")), lMyChangeConfirmFlag) = False Then
                            Me.ErrorMessage = Me.ErrorMessage + "ID " & G_objService.SB_MyVal(dtFee.Rows(i).Item("AccountID")) & "," & Me.ErrorMessage & "失败！" & objFinFee.ErrorMessage : Return False
                        End If
                    Next
                    strMySql = ""
                    Dim dtBillFee As DataTable = Nothing
                    strMySql = "Select"
                    strMySql = strMySql & vbCrLf & "	SvcOrderFee.OrderFeeID"
                    strMySql = strMySql & vbCrLf & "	,SvcAccount.AccountID"
                    strMySql = strMySql & vbCrLf & "From "
                    strMySql = strMySql & vbCrLf & "	TrkCarBill Inner Join SvcOrderBill On TrkCarBill.OrderBillID=SvcOrderBill.OrderBillID"
                    strMySql = strMySql & vbCrLf & "	Inner Join SvcOrderFee On SvcOrderBill.OrderBillID=SvcOrderFee.OrderBillID"
                    strMySql = strMySql & vbCrLf & "	Inner Join SvcAccount on SvcOrderFee.AccountID=SvcAccount.AccountID"
                    strMySql = strMySql & vbCrLf & "Where "
                    strMySql = strMySql & vbCrLf & "	TrkCarBill.TrkCarBillID=" & lMyTrkCarBillID
                    strMySql = strMySql & vbCrLf & "	And SvcAccount.FeeTypeNo='" & Replace(strMyFeeTypeNo, "'", "''") & "'"
                    strMySql = strMySql & vbCrLf & "	And SvcAccount.FeeObjectNo='" & Replace(strMyFeeObjNo, "'", "''") & "'"

                    dtBillFee = G_objService.DB_ExecSelectSQLTable(strMySql, False)
                    If dtBillFee Is Nothing = False Then
                        If dtBillFee.Rows.Count > 0 Then
                            For i As Integer = 0 To dtBillFee.Rows.Count - 1
                                If objFinFee.ChangeConfirmFlag(G_objService.SB_MyVal(dtBillFee.Rows(i).Item("OrderFeeID")), lMyChangeConfirmFlag) = False Then
                                    Me.ErrorMessage = Me.ErrorMessage + "ID " & G_objService.SB_MyVal(dtBillFee.Rows(i).Item("AccountID")) & "," & Me.ErrorMessage & "失败！" & objFinFee.ErrorMessage : Return False
                                End If
                            Next
                        End If
                    End If
                End If
            Else
                Me.ErrorMessage = Me.ErrorMessage + "未查询到费用信息！" : Return False
            End If
        Else
            Me.ErrorMessage = Me.ErrorMessage + "查询费用信息失败！" : Return False
        End If

        Return True
    End Function

    '完成运单下所有订单
    Public Function UpdateCarBillStatus(ByVal lMyTrkCarBillID As Integer, ByVal lMyStatus As Integer) As Boolean
        If lMyTrkCarBillID < 0 Then
            Me.ErrorMessage = "请指定运单号！" : Return False
        End If

        If MyBase.LoadFromDB(lMyTrkCarBillID) = True Then
            If MyBase.CarBillType = SysConst.SysCarBillType.CarBillCountry Then
            ElseIf MyBase.CarBillType = SysConst.SysCarBillType.CarBillCity Then
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the name for a site number, or an empty string when the number is empty or no MTSite
    ''' row matches.
    ''' </summary>
    Public Function SubSiteNamec(ByVal strMySiteNo As String) As String
        Dim strSiteName As String = ""
        Dim strsql As String = ""
        Dim dtSite As DataTable = Nothing

        If strMySiteNo.Length > 0 Then
            strsql = "Select	SiteNameC from MTSite where SiteNo='" & Replace(strMySiteNo, "'", "''") & "'"
            dtSite = Me.G_objService.DB_ExecSelectSQLTable(strsql, False)
            If dtSite Is Nothing = False Then
                If dtSite.Rows.Count > 0 Then
                    strSiteName = Me.G_objService.SB_MyTrim(dtSite.Rows(0).Item("SiteNameC"))
                End If
            End If
        End If

        Return strSiteName
    End Function

    '创建订单费用
    Public Function MakeCarBillFee(ByVal lMyTrkCarBillID As Integer) As Boolean
        ' Copies the waybill's fees onto the waybill's own order as grouped fee rows. Fees are
        ' grouped by object, type, price and the other listed columns, with Unit and
        ' TotalFeeAmount summed. A group is skipped when the order already has a fee with that
        ' object and type, so a second run adds nothing new.
        If MyBase.LoadFromDB(lMyTrkCarBillID) = False Then
            Me.ErrorMessage = "数据加载失败！" : Return False
        End If

        Dim objOrderBase As New TrkOrderBill
        objOrderBase.SetService(G_objService)
        '判断是否存在订单ID，不存在则生成订单
        If Me.OrderBillID = -1 Then
            Me.OrderBillID = objOrderBase.MakeOrderBill(Me) '保存订单，获取ID
            If Me.OrderBillID = -1 Then
                Me.ErrorMessage = "订单保存失败！" : Return False
            Else
                Me.G_objService.DB_ExecUpdateSQL("Update TrkCarBill set OrderBillID= " & Me.OrderBillID & " where TrkCarBillID=" & Me.TrkCarBillID, False)
            End If
        End If

        '查找运单下所有费用科目，以及对应订单ID
        Dim objFinFee As New AWFinMain.FinFee
        Dim strMySql As String = ""
        Dim dtFee As DataTable = Nothing
        Dim strMySql1 As String = ""
        Dim dtFee1 As DataTable = Nothing

        strMySql = ""
        strMySql = strMySql & vbCrLf & "Select "
        strMySql = strMySql & vbCrLf & "	TrkCarBill.OrderBillID,"
        strMySql = strMySql & vbCrLf & "	TrkCarBill.DepartmentNo,"
        strMySql = strMySql & vbCrLf & "	SvcAccount.FeeObjectNo,"
        strMySql = strMySql & vbCrLf & "	SvcAccount.FeeTypeNo,"
        strMySql = strMySql & vbCrLf & "	SvcAccount.AccountType,"
        strMySql = strMySql & vbCrLf & "	SvcAccount.CreditDebitType,"
        strMySql = strMySql & vbCrLf & "	SvcAccount.Costcenter,"
        strMySql = strMySql & vbCrLf & "	SvcAccount.CurrencyType,"
        strMySql = strMySql & vbCrLf & "	SvcAccount.ExchangeRate,"
        strMySql = strMySql & vbCrLf & "	SvcAccount.UnitPrice,"
        ' Example: two waybill fees with the same object, type and price, of 150 and 250 units,
        ' become one row of 400 units whose amount is the sum of both.
        strMySql = strMySql & vbCrLf & "	(sum(SvcAccount.Unit)) Unit,"
        strMySql = strMySql & vbCrLf & "	Sum(SVCACCOUNT.TotalFeeAmount) TotalFeeAmount,"
        strMySql = strMySql & vbCrLf & "	SvcOrderFee.InitAmount,"
        strMySql = strMySql & vbCrLf & "	SvcAccount.ConfirmFlag,"
        strMySql = strMySql & vbCrLf & "	SvcAccount.ConfirmPersonNo,"
        strMySql = strMySql & vbCrLf & "	SvcAccount.FinCloseFlag,"
        strMySql = strMySql & vbCrLf & "	SvcAccount.FinClosePersonNo"
        strMySql = strMySql & vbCrLf & "From "
        strMySql = strMySql & vbCrLf & "	SvcOrderFee   "
        strMySql = strMySql & vbCrLf & "	inner join SvcAccount on SvcAccount.AccountID = SvcOrderFee.AccountID   "
        strMySql = strMySql & vbCrLf & "	inner join svcorderbill on svcorderbill.orderbillid=svcorderfee.orderbillid "
        strMySql = strMySql & vbCrLf & "	inner join TrkCarBill on TrkCarBill .TrkCarBillID =SvcOrderFee .TrkCarBillID    "
        strMySql = strMySql & vbCrLf & "Where TrkCarBill.TrkCarBillID= " & lMyTrkCarBillID

        strMySql = strMySql & vbCrLf & "Group By "
        strMySql = strMySql & vbCrLf & "	TrkCarBill.OrderBillID,SvcAccount.FeeObjectNo,SvcAccount.FeeTypeNo,SvcAccount.AccountType,SvcAccount.CreditDebitType,SvcAccount.Costcenter,SvcAccount.CurrencyType,SvcAccount.ExchangeRate,SvcAccount.UnitPrice,SvcOrderFee.InitAmount,SvcAccount.ConfirmFlag,SvcAccount.ConfirmPersonNo,TrkCarBill.DepartmentNo,SvcAccount.FinCloseFlag,SvcAccount.FinClosePersonNo"

        dtFee = G_objService.DB_ExecSelectSQLTable(strMySql, False)
        If dtFee Is Nothing = False Then
            If dtFee.Rows.Count > 0 Then
                For i As Integer = 0 To dtFee.Rows.Count - 1
                    ' The duplicate test looks at object and fee type only, so a later fee for the
                    ' same pair at a different price is not copied.
                    strMySql1 = "Select SvcOrderFee.OrderFeeID From SvcOrderFee Where"
                    strMySql1 = strMySql1 & vbCrLf & "    OrderBillID =" & G_objService.SB_MyVal(dtFee.Rows(i).Item("OrderBillID"))
                    strMySql1 = strMySql1 & vbCrLf & "    And FeeObjectNo='" & Replace(G_objService.SB_MyTrim(dtFee.Rows(i).Item("FeeObjectNo")), "'", "''") & "'"
                    strMySql1 = strMySql1 & vbCrLf & "     And FeeTypeNo='" & Replace(G_objService.SB_MyTrim(dtFee.Rows(i).Item("FeeTypeNo")), "'", "''") & "'"
                    dtFee1 = G_objService.DB_ExecSelectSQLTable(strMySql1, False)
                    If dtFee1 Is Nothing = False Then
                        If dtFee1.Rows.Count > 0 Then
                            Continue For
                        End If
                    End If
                    objFinFee.SetService(Me.G_objService)
                    objFinFee.ClearData()

                    objFinFee.Obj_Acc.OrderBillID = G_objService.SB_MyVal(dtFee.Rows(i).Item("OrderBillID"))
                    objFinFee.Obj_Fee.OrderBillID = G_objService.SB_MyVal(dtFee.Rows(i).Item("OrderBillID"))
                    objFinFee.Obj_Acc.FeeObjectNo = G_objService.SB_MyTrim(dtFee.Rows(i).Item("FeeObjectNo"))
                    objFinFee.Obj_Acc.FeeTypeNo = G_objService.SB_MyTrim(dtFee.Rows(i).Item("FeeTypeNo"))
                    objFinFee.Obj_Acc.CreditDebitType = G_objService.SB_MyVal(dtFee.Rows(i).Item("CreditDebitType"))
                    objFinFee.Obj_Acc.Costcenter = G_objService.SB_MyTrim(dtFee.Rows(i).Item("Costcenter"))
                    objFinFee.Obj_Acc.ExchangeRate = G_objService.SB_MyVal(dtFee.Rows(i).Item("ExchangeRate"))
                    objFinFee.Obj_Acc.UnitPrice = G_objService.SB_MyVal(dtFee.Rows(i).Item("UnitPrice"))
                    objFinFee.Obj_Acc.Unit = G_objService.SB_MyVal(dtFee.Rows(i).Item("Unit"))
                    objFinFee.Obj_Acc.TotalFeeAmount = G_objService.SB_MyVal(dtFee.Rows(i).Item("TotalFeeAmount"))
                    objFinFee.Obj_Acc.ConfirmFlag = G_objService.SB_MyVal(dtFee.Rows(i).Item("ConfirmFlag"))
                    ' The department is the fixed value SGL and the confirm date is the current
                    ' time, whatever the source rows hold.
                    objFinFee.Obj_Acc.DepartmentNo = "SGL"
                    objFinFee.Obj_Acc.ConfirmDate = Now
                    objFinFee.Obj_Acc.ConfirmPersonNo = G_objService.SB_MyVal(dtFee.Rows(i).Item("ConfirmPersonNo"))
                    objFinFee.Obj_Acc.InnerType = 100
                    objFinFee.Obj_Acc.FinCloseFlag = G_objService.SB_MyVal(dtFee.Rows(i).Item("FinCloseFlag"))
                    objFinFee.Obj_Acc.FinClosePersonNo = G_objService.SB_MyVal(dtFee.Rows(i).Item("FinClosePersonNo"))

                    objFinFee.Obj_Fee.FeeObjectNo = G_objService.SB_MyTrim(dtFee.Rows(i).Item("FeeObjectNo"))
                    objFinFee.Obj_Fee.FeeTypeNo = G_objService.SB_MyTrim(dtFee.Rows(i).Item("FeeTypeNo"))
                    objFinFee.Obj_Fee.CreditDebitType = G_objService.SB_MyVal(dtFee.Rows(i).Item("CreditDebitType"))
                    objFinFee.Obj_Fee.ExchangeRate = G_objService.SB_MyVal(dtFee.Rows(i).Item("ExchangeRate"))
                    objFinFee.Obj_Fee.UnitPrice = G_objService.SB_MyVal(dtFee.Rows(i).Item("UnitPrice"))
                    objFinFee.Obj_Fee.Unit = G_objService.SB_MyVal(dtFee.Rows(i).Item("Unit"))
                    objFinFee.Obj_Fee.FeeAmount = G_objService.SB_MyVal(dtFee.Rows(i).Item("TotalFeeAmount"))
                    If objFinFee.SaveToDBNew() = False Then
                        Me.ErrorMessage = "费用保存失败！" : Return False
                    End If
                Next
            End If
        End If

        Return True
    End Function

    '运单费用解锁
    Public Function UnlockCarBillFee(ByVal lMyTrkCarBillID As Integer, ByVal lMyAccountID As Integer) As Boolean
        ' Unlocks one account and the matching fees on the waybill by setting FinCloseFlag and
        ' ConfirmFlag to 0 and deleting their order-fee links. Waybill fees match when they have
        ' the same object, fee type and unit price, and a ConfirmPersonNo equal to the account's
        ' MakingPersonNo.
        If lMyTrkCarBillID <= 0 Then
            Me.ErrorMessage = "运单ID异常，请刷新页面！" : Return False
        End If

        If lMyAccountID <= 0 Then
            Me.ErrorMessage = "账单ID异常，请刷新页面！" : Return False
        End If

        Dim objFeeFin As New AWFinMain.FinFee
        objFeeFin.SetService(Me.G_objService)

        Dim objAcc As New AWFinMain.SvcAccount
        objAcc.SetService(Me.G_objService)
        ' The account must exist. Its order, maker, object, unit price and fee type drive both
        ' searches below.
        If objAcc.LoadFromDB(lMyAccountID) = False Then
            Me.ErrorMessage = "未查询到账单信息！" : Return False
        End If
        Dim strSql As String = ""
        Dim dtFee As DataTable = Nothing
        Dim dtFeeCarBill As DataTable = Nothing

        strSql = ""
        strSql = strSql & vbCrLf & "Select "
        strSql = strSql & vbCrLf & "	SvcOrderFee.OrderFeeID"
        strSql = strSql & vbCrLf & "	,SvcAccount.AccountID"
        strSql = strSql & vbCrLf & "From "
        strSql = strSql & vbCrLf & "	SvcOrderFee Inner Join SvcAccount On SvcOrderFee.AccountID=SvcAccount.AccountID"
        strSql = strSql & vbCrLf & "Where "
        strSql = strSql & vbCrLf & "	SvcOrderFee.OrderBillID=" & objAcc.OrderBillID
        strSql = strSql & vbCrLf & "	And SvcAccount.MakingPersonNo='" & Replace(objAcc.MakingPersonNo, "'", "''") & "'"
        strSql = strSql & vbCrLf & "	And SvcAccount.FeeObjectNo='" & Replace(objAcc.FeeObjectNo, "'", "''") & "'"
        strSql = strSql & vbCrLf & "	And SvcAccount.UnitPrice=" & objAcc.UnitPrice
        strSql = strSql & vbCrLf & "	And SvcAccount.FeeTypeNo='" & Replace(objAcc.FeeTypeNo, "'", "''") & "'"
        Try
            dtFee = G_objService.DB_ExecSelectSQLTable(strSql, False)
            ' More than one row with the same order, maker, object, price and type is treated as
            ' duplicate data and stops the unlock before anything changes.
            If dtFee.Rows.Count > 1 Then
                Me.ErrorMessage = "账单存在重复数据，请联系管理员！"
                Return False
            End If
        Catch ex As Exception
            Me.ErrorMessage = "查询重复账单异常！" & ex.Message
            Return False
        End Try

        strSql = ""
        strSql = strSql & vbCrLf & "Select "
        strSql = strSql & vbCrLf & "	SvcOrderFee.OrderFeeID"
        strSql = strSql & vbCrLf & "	,SvcAccount.AccountID"
        strSql = strSql & vbCrLf & "From "
        strSql = strSql & vbCrLf & "	SvcOrderFee Inner Join SvcAccount On SvcOrderFee.AccountID=SvcAccount.AccountID"
        strSql = strSql & vbCrLf & "Where "
        strSql = strSql & vbCrLf & "	SvcOrderFee.TrkCarBillID=" & lMyTrkCarBillID
        strSql = strSql & vbCrLf & "	And SvcAccount.ConfirmPersonNo='" & Replace(objAcc.MakingPersonNo, "'", "''") & "'"
        strSql = strSql & vbCrLf & "	And SvcAccount.FeeObjectNo='" & Replace(objAcc.FeeObjectNo, "'", "''") & "'"
        strSql = strSql & vbCrLf & "	And SvcAccount.UnitPrice=" & objAcc.UnitPrice
        strSql = strSql & vbCrLf & "	And SvcAccount.FeeTypeNo='" & Replace(objAcc.FeeTypeNo, "'", "''") & "'"
        Try

            dtFee = G_objService.DB_ExecSelectSQLTable(strSql, False)
            If dtFee Is Nothing = False Then
                If dtFee.Rows.Count > 0 Then
                    For i As Integer = 0 To dtFee.Rows.Count - 1
                        ' Each matched waybill fee is unlocked before its link is deleted. The
                        ' first failure returns False, with earlier rows already changed.
                        If G_objService.DB_ExecUpdateSQL("Update SvcAccount set FinCloseFlag=0,ConfirmFlag=0 Where AccountID=" & G_objService.SB_MyVal(dtFee.Rows(i).Item("AccountID")), False) = False Then
                            Me.ErrorMessage = "订单账单解锁失败！" : Return False
                        End If

                        '删除订单账单关系
                        If objFeeFin.Delete(G_objService.SB_MyVal(dtFee.Rows(i).Item("OrderFeeID"))) = False Then
                            Me.ErrorMessage = "订单操作，" & objFeeFin.ErrorMessage : Return False
                        End If

                    Next

                    Try
                        ' The account itself is unlocked only while it still has an order-fee
                        ' link, and only its first link is removed.
                        strSql = "Select SvcOrderFee.OrderFeeID From SvcOrderFee Where AccountID=" & lMyAccountID
                        dtFeeCarBill = G_objService.DB_ExecSelectSQLTable(strSql, False)
                        If dtFeeCarBill.Rows.Count > 0 Then
                            If G_objService.DB_ExecUpdateSQL("Update SvcAccount set FinCloseFlag=0,ConfirmFlag=0 Where AccountID=" & lMyAccountID, False) = False Then
                                Me.ErrorMessage = "运单账单解锁失败！" : Return False
                            End If

                            '删除运单账单关系
                            If objFeeFin.Delete(G_objService.SB_MyVal(dtFeeCarBill.Rows(0).Item("OrderFeeID"))) = False Then
                                Me.ErrorMessage = "运单操作，" & objFeeFin.ErrorMessage : Return False
                            End If
                        End If
                    Catch ex As Exception
                        Me.ErrorMessage = "运单费用操作异常！" & ex.Message : Return False
                    End Try
                Else
                    Try
                        strSql = "Select SvcOrderFee.OrderFeeID From SvcOrderFee Where AccountID=" & lMyAccountID
                        dtFeeCarBill = G_objService.DB_ExecSelectSQLTable(strSql, False)
                        If dtFeeCarBill.Rows.Count > 0 Then
                            If G_objService.DB_ExecUpdateSQL("Update SvcAccount set FinCloseFlag=0,ConfirmFlag=0 Where AccountID=" & lMyAccountID, False) = False Then
                                Me.ErrorMessage = "运单账单解锁失败！" : Return False
                            End If


                            '删除运单账单关系
                            If objFeeFin.Delete(G_objService.SB_MyVal(dtFeeCarBill.Rows(0).Item("OrderFeeID"))) = False Then
                                Me.ErrorMessage = "运单操作，" & objFeeFin.ErrorMessage : Return False
                            End If
                        End If
                    Catch ex As Exception
                        Me.ErrorMessage = "运单费用操作异常！" & ex.Message : Return False
                    End Try
                    ' Reached after the account may already have been unlocked and unlinked just
                    ' above, so a False result here does not mean nothing changed.
                    Me.ErrorMessage = "未查询到订单账单信息！" : Return False
                End If
            Else
                Me.ErrorMessage = "查询订单账单信息失败！" : Return False
            End If
        Catch ex As Exception
            Me.ErrorMessage = "订单费用操作异常！" & ex.Message : Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Type 0 first requires fees to exist. Other types skip that check. Only a waybill at
    ''' status 200 goes on to be set to 215; one at 220 is set back to 215 directly.
    ''' </summary>
    Public Function SubCarBillClose(ByVal lTrkCarBillID As Integer, ByVal lMyType As Integer) As Boolean
        ' getCarbillChangeNew leaves its question in ErrorMessage, so a caller can show it and
        ' then call again with another type to skip the check.
        If lMyType = 0 Then
            If getCarbillChangeNew(lTrkCarBillID) = False Then
                Return False
            End If
        End If
        If MyBase.LoadFromDB(lTrkCarBillID) = True Then
            ' A stored 220 is written back to 215 in the database, which completes the close.
            If MyBase.CarBillStatus = SysConst.TMSCarBillStatus.CarCancel Then
                Dim sql As String = "update TrkCarBill set CarBillStatus=215 where TrkCarBillID=" & lTrkCarBillID
                If G_objService.DB_ExecUpdateSQL(sql, False) = False Then
                    MyBase.ErrorMessage = "运输完成失败！"
                    Return False
                End If
                Return True
            End If
            ' Every stored status other than CarCancel and CarSendSign is refused here.
            If MyBase.CarBillStatus <> SysConst.TMSCarBillStatus.CarSendSign Then
                MyBase.ErrorMessage = "当前状态不为签收，不能修改为已完成"
                Return False
            End If
        Else
            MyBase.ErrorMessage = "KeyID错误,请选择正确的数据！"
            Return False
        End If
        ' A fresh instance runs MakeStatusOver, and its ErrorMessage is copied back on failure.
        ' MakeStatusOver reads the status again and refuses a waybill already at CarOver or above.
        Dim objMyTrkCarBill As TrkCarBill
        objMyTrkCarBill = New TrkCarBill
        objMyTrkCarBill.SetService(G_objService)
        If objMyTrkCarBill.MakeStatusOver(lTrkCarBillID) = False Then
            Me.ErrorMessage = objMyTrkCarBill.ErrorMessage : Return False
        End If

        Return True
    End Function

    '运单完成时，先判断是否存在费用，不存在则提示用户，可跳过
    Public Function getCarbillChangeNew(ByVal lMyTrkCarBillID As Integer) As Boolean
        ' Returns True when at least one SvcAccount row exists for the waybill's own OrderBillID,
        ' and also when the query returns Nothing. A waybill whose order has no account rows gets
        ' False with a message phrased as a question.
        If lMyTrkCarBillID < 1 Then
            Me.ErrorMessage = "TrkCarBill错误！" : Return False
        End If
        Dim strMySql As String = ""
        Dim dtFee As DataTable = Nothing

        strMySql = ""
        strMySql = strMySql & vbCrLf & "Select"
        strMySql = strMySql & vbCrLf & "	TrkCarBill.TrkCarBillID"
        strMySql = strMySql & vbCrLf & "	,SvcAccount.AccountID"
        strMySql = strMySql & vbCrLf & "From "
        strMySql = strMySql & vbCrLf & "	TrkCarBill Inner join SvcAccount On TrkCarBill.OrderBillID=SvcAccount.OrderBillID"
        strMySql = strMySql & vbCrLf & "Where TrkCarBill.TrkCarBillID=" & lMyTrkCarBillID

        dtFee = G_objService.DB_ExecSelectSQLTable(strMySql, False)
        If dtFee Is Nothing = False Then
            If dtFee.Rows.Count <= 0 Then
                Me.ErrorMessage = "当前运单应付未存在费用记录，是否要继续完成操作？！" : Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Appends one line per order on the waybill that has a pick-up or delivery note, starting from
    ''' the stored CarBillNote, and writes the result back. There is no declared return type; it
    ''' returns the update result, or True when no rows match. Because it starts from the stored
    ''' note each time, calling it again, as MakeStowageStockItem does after every item, appends the
    ''' same order lines once more.
    ''' </summary>
    Public Function MakeCarBillNote(ByVal lMyTrkCarBillID As Integer)
        Dim strSql As String = ""
        Dim dtNote As DataTable = Nothing
        Dim strMyOrderNote As String = ""
        Dim strMyOrderNote1 As String = ""
        Dim strMyOrderNote2 As String = ""


        strSql = ""
        strSql = strSql & vbCrLf & "Select"
        strSql = strSql & vbCrLf & "	SvcOrderBill.OrderBillID"
        strSql = strSql & vbCrLf & "	,SvcOrderBill.OrderBillCode"
        strSql = strSql & vbCrLf & "	,SvcOrderStock.StockNote"
        strSql = strSql & vbCrLf & "	,SvcOrderBill.MBLNote"
        strSql = strSql & vbCrLf & "	,TrkCarBill.CarBillNote"
        strSql = strSql & vbCrLf & "From "
        strSql = strSql & vbCrLf & "	TrkTransBill Inner Join SvcOrderBill On TrkTransBill.OrderBillID = SvcOrderBill.OrderBillID"
        ' The inner joins drop orders without a SvcOrderStock row, so their notes never appear.
        strSql = strSql & vbCrLf & "	Inner join SvcOrderStock On SvcOrderBill.OrderStockID = SvcOrderStock.OrderStockID"
        strSql = strSql & vbCrLf & "	Inner join TrkCarBill On TrkTransBill.TrkCarBillID = TrkCarBill.TrkCarBillID"
        strSql = strSql & vbCrLf & "Where"
        strSql = strSql & vbCrLf & "    TrkTransBill.TrkCarBillID= " & lMyTrkCarBillID

        dtNote = Me.G_objService.DB_ExecSelectSQLTable(strSql, False)
        If dtNote.Rows.Count > 0 Then
            ' The stored note is read from the first row; every row belongs to this one waybill,
            ' so each carries the same note.
            strMyOrderNote = dtNote.Rows(0).Item("CarBillNote")
            For i As Integer = 0 To dtNote.Rows.Count - 1
                strMyOrderNote1 = dtNote.Rows(i).Item("StockNote")
                strMyOrderNote2 = dtNote.Rows(i).Item("MBLNote")

                If strMyOrderNote1.Length > 0 Then
                    strMyOrderNote1 = " 提货要求:" & strMyOrderNote1
                End If
                If strMyOrderNote2.Length > 0 Then
                    strMyOrderNote2 = " 送货货要求:" & strMyOrderNote2
                End If

                ' An order adds a line only when it has at least one of the two notes. With a
                ' non-empty running note, the line follows a line break and a slash; otherwise the
                ' order line alone becomes the note.
                If strMyOrderNote1.Length > 0 Or strMyOrderNote2.Length > 0 Then
                    If strMyOrderNote.Length > 0 Then
                        strMyOrderNote = strMyOrderNote & vbCrLf & "/委托单号为：" & G_objService.SB_MyTrim(dtNote.Rows(i).Item("OrderBillCode")) & strMyOrderNote1 & strMyOrderNote2
                    Else
                        strMyOrderNote = "委托单号为：" & G_objService.SB_MyTrim(dtNote.Rows(i).Item("OrderBillCode")) & strMyOrderNote1 & strMyOrderNote2
                    End If
                End If
            Next

            Return G_objService.DB_ExecUpdateSQL("Update TrkCarBill Set CarBillNote='" & Replace(strMyOrderNote, "'", "''") & "' Where TrkCarBillID=" & lMyTrkCarBillID, False)
        End If

        Return True
    End Function


    ''' <summary>
    ''' Loads the stock item found by sub-order code and material barcode onto the waybill, then
    ''' sets the waybill's liner from that sub-order. Weight must be positive here, so
    ''' SubMakeCarStockItem never derives the weight on this path, though a negative quantity is
    ''' still derived from the weight.
    ''' </summary>
    Public Function MakeStowageCargoItem(ByVal lMyTrkCarBillID As Integer, ByVal strSubOrderBillCode As String, ByVal strMaterialBarCode As String, ByVal dQty As Double, ByVal dWT As Double, ByVal dVol As Double) As Boolean
        If lMyTrkCarBillID < 1 Then
            Me.ErrorMessage = "TrkCarBillID不能为空！" : Return False
        End If
        If dWT <= 0 Then
            Me.ErrorMessage = "运输重量不能为空！" : Return False
        End If

        Dim strSql As String = ""
        Dim rsTrkStockItem As DataTable = Nothing

        strSql = ""
        strSql = strSql & vbCrLf & "Select "
        strSql = strSql & vbCrLf & "	TrkStockItem.TrkStockItemID"
        strSql = strSql & vbCrLf & "From "
        strSql = strSql & vbCrLf & "	SvcOrderBill  "
        strSql = strSql & vbCrLf & "	Inner Join TrkCargoItem On SvcOrderBill.OrderBillID = TrkCargoItem.OrderBillID"
        strSql = strSql & vbCrLf & "	Inner Join MTMaterial On TrkCargoItem.TrkCargoNo = MTMaterial.MaterialNo"
        strSql = strSql & vbCrLf & "	Inner Join TrkStockItem On TrkCargoItem.TrkCargoItemID = TrkStockItem.TrkCargoItemID"
        strSql = strSql & vbCrLf & "	Inner Join TrkStock On TrkStockItem.TrkStockID = TrkStock.TrkStockID"
        ' Only stock at site types 0 and 10 is searched, and the first row is used when several
        ' match.
        strSql = strSql & vbCrLf & "	And TrkStock.StockSiteType in (0,10)"
        strSql = strSql & vbCrLf & "Where "
        strSql = strSql & vbCrLf & "	SubOrderBillCode='" & Replace(strSubOrderBillCode, "'", "''") & "'"
        strSql = strSql & vbCrLf & "	And MTMaterial.MaterialBarCode='" & Replace(strMaterialBarCode, "'", "''") & "'"
        strSql = strSql & vbCrLf & ""

        Try
            rsTrkStockItem = G_objService.DB_ExecSelectSQLTable(strSql, False)
            If rsTrkStockItem.Rows.Count <= 0 Then
                Me.ErrorMessage = "查询数据失败。" : Return False
            End If

            '配载
            If Me.MakeStowageStockItem(lMyTrkCarBillID, G_objService.SB_MyVal(rsTrkStockItem.Rows(0).Item("TrkStockItemID")), "", dQty, dWT, dVol) = False Then
                ' The loading error is kept behind a prefix. An exception anywhere in the search
                ' or the loading becomes a message and a False result.
                Me.ErrorMessage = "出库失败！" & Me.ErrorMessage : Return False
            Else
                '添加线路
                Me.MakeCarBillLiner(lMyTrkCarBillID, strSubOrderBillCode)
            End If
        Catch ex As Exception
            Me.ErrorMessage = "数据操作异常！" & ex.Message : Return False
        End Try

        Return True
    End Function

    '运单车辆信息推送至出库计划
    Public Function MakeWMSCarCode(ByVal lMyTrkCarBillID As Integer) As Boolean
        ' Copies the waybill's vehicle number, DriverNo and driver mobile onto every outbound plan
        ' whose flow number equals the waybill's CarBillCode. Returns False when the waybill
        ' cannot be loaded, no plan matches or the update fails.
        If MyBase.LoadFromDB(lMyTrkCarBillID) = True Then
            Dim strSql As String = ""
            Dim dtCarBill As DataTable = Nothing

            strSql = ""
            strSql = strSql & vbCrLf & "Select "
            strSql = strSql & vbCrLf & "	OutPreMainID"
            strSql = strSql & vbCrLf & "	,OutPreMainCarNum"
            strSql = strSql & vbCrLf & "	,OutPreMainDriverName"
            strSql = strSql & vbCrLf & "	,OutPreMainDriverTel "
            strSql = strSql & vbCrLf & "From "
            strSql = strSql & vbCrLf & "	WMSOutPreMain "
            strSql = strSql & vbCrLf & "Where "
            strSql = strSql & vbCrLf & "	OutPreMainFlowNo='" & Replace(MyBase.CarBillCode, "'", "''") & "'"

            dtCarBill = G_objService.DB_ExecSelectSQLTable(strSql, False)
            If dtCarBill.Rows.Count > 0 Then
                Dim strSqlUpdate As String = ""

                strSqlUpdate = ""
                strSqlUpdate = strSqlUpdate & vbCrLf & "Update "
                strSqlUpdate = strSqlUpdate & vbCrLf & "	WMSOutPreMain "
                strSqlUpdate = strSqlUpdate & vbCrLf & "Set "
                strSqlUpdate = strSqlUpdate & vbCrLf & "	OutPreMainCarNum='" & Replace(MyBase.CarCode, "'", "''") & "'"
                ' The driver name column receives DriverNo as it stands.
                strSqlUpdate = strSqlUpdate & vbCrLf & "	,OutPreMainDriverName='" & Replace(MyBase.DriverNo, "'", "''") & "'"
                strSqlUpdate = strSqlUpdate & vbCrLf & "	,OutPreMainDriverTel='" & Replace(MyBase.DriverMobile, "'", "''") & "' "
                strSqlUpdate = strSqlUpdate & vbCrLf & "Where OutPreMainFlowNo='" & Replace(MyBase.CarBillCode, "'", "''") & "'"
                If G_objService.DB_ExecUpdateSQL(strSqlUpdate, False) = True Then
                    Return True
                Else
                    Me.ErrorMessage = "推送失败！" : Return False
                End If
            Else
                Me.ErrorMessage = "为查询到出库计划！" : Return False
            End If

        Else
            Me.ErrorMessage = "数据加载失败！" : Return False
        End If

    End Function

    '运单添加线路
    Public Sub MakeCarBillLiner(ByVal lMyTrkCarBillID As Integer, ByVal strSubOrderBillCode As String)
        ' Sets CarBillLinerNo from the sub-order's shipper Notifier2, and OPNote from the first
        ' fee group with type 3 and CreditDebitType 0 for the waybill's carrier and that liner;
        ' ShareCarBillFee later uses OPNote as its fee group. When the order or the fee group is
        ' not found, a TrkTrace row with the reason is written, and whatever liner and group were
        ' found are stored anyway.
        Dim strSql As String = ""
        Dim dtOrder As DataTable = Nothing
        Dim strNote As String = ""  '线路备注
        ' A waybill that cannot be loaded ends the method with nothing written.
        If MyBase.LoadFromDB(lMyTrkCarBillID) = False Then
            Exit Sub
        End If
        Dim strLinerNo As String = ""
        Dim strNodeFeeGrpNo As String = ""
        '获取订单线路
        strSql = ""
        strSql = strSql & vbCrLf & "Select "
        strSql = strSql & vbCrLf & "	Notifier2 "
        strSql = strSql & vbCrLf & "From "
        strSql = strSql & vbCrLf & "	SvcOrderBill Inner Join SvcOrderShipper On SvcOrderBill.OrderShipperID = SvcOrderShipper.OrderShipperID"
        strSql = strSql & vbCrLf & "Where "
        strSql = strSql & vbCrLf & "	SubOrderBillCode='" & Replace(strSubOrderBillCode, "'", "''") & "'"

        dtOrder = G_objService.DB_ExecSelectSQLTable(strSql, False)
        If dtOrder.Rows.Count <= 0 Then
            strNote = "未找到订单的运输线路信息"
        Else
            strLinerNo = G_objService.SB_MyTrim(dtOrder.Rows(0).Item("Notifier2"))
            '获取运单默认费用模板
            strSql = ""
            strSql = strSql & vbCrLf & "Select"
            strSql = strSql & vbCrLf & "    Top 1 FeeGroupNo "
            strSql = strSql & vbCrLf & "From "
            strSql = strSql & vbCrLf & "	MTFeeGroup "
            strSql = strSql & vbCrLf & "where "
            strSql = strSql & vbCrLf & "    CreditDebitType=0 and FeeGroupType=3 And "
            strSql = strSql & vbCrLf & "	CustomerNo='" & Replace(MyBase.TruckCarrierNo, "'", "''") & "'"
            strSql = strSql & vbCrLf & "	And LinerNo='" & Replace(strLinerNo, "'", "''") & "'"
            dtOrder = G_objService.DB_ExecSelectSQLTable(strSql, False)

            If dtOrder.Rows.Count <= 0 Then
                strNote = "未找运输线路下的费用模板信息！"
            Else
                strNodeFeeGrpNo = G_objService.SB_MyTrim(dtOrder.Rows(0).Item("FeeGroupNo"))
                ' On success the method returns here and no trace is written.
                If G_objService.DB_ExecUpdateSQL("Update TrkCarBill Set CarBillLinerNo='" & Replace(strLinerNo, "'", "''") & "',OPNote='" & Replace(strNodeFeeGrpNo, "'", "''") & "' Where TrkCarBillID=" & lMyTrkCarBillID, False) = True Then
                    Return
                End If
                ' Reached only when the update failed. strNote is still empty on this path, so the
                ' method returns without a trace or a second update.
                If strNote.Length <= 0 Then
                    Return
                End If
            End If
        End If

        '插入行程框记录
        Dim objTrace As New TrkTrace
        objTrace.SetService(Me.G_objService)
        objTrace.ClearData(False)
        objTrace.TrkCarBillID = lMyTrkCarBillID
        objTrace.TraceAddress = strNote
        objTrace.MakingDate = Now
        objTrace.ShowDate = Now
        objTrace.CurrOBLStatus = 0
        objTrace.CurrCBLStatus = 0
        objTrace.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
        objTrace.SaveToDB()

        ' Runs after the trace and stores whatever liner and fee group were found, empty ones
        ' included.
        G_objService.DB_ExecUpdateSQL("Update TrkCarBill Set CarBillLinerNo='" & Replace(strLinerNo, "'", "''") & "',OPNote='" & Replace(strNodeFeeGrpNo, "'", "''") & "' Where TrkCarBillID=" & lMyTrkCarBillID, False)
    End Sub


End Class
