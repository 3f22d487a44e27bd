' Validates and saves stock item rows, recomputes their aggregate columns from detail rows, and
' writes bad and small quantities for a stock item into its detail. MakeTotal rewrites twelve sum
' columns with one SQL update and then calls MakeTotal on the owning TrkStock and TrkCargoItem.
' Both MakeUpCargoItem overloads load the stock item, its cargo item and a detail row, write the
' quantities to the detail and save it. That save goes through TrkStockDetail.SaveToDB, which
' calls back into MakeTotal here. They then set CargoItemWagonArriveType to 1 in one SQL batch,
' and the overload taking ArriveDate also updates the order bill.
Option Strict Off

Public Class TrkStockItem
    Inherits Fennoza.AWTruckBase.TrkStockItem
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' New records need a TrkStockID and a TrkCargoItemID of at least 1. Existing records go
    ''' straight to the base save, and its result is returned.
    ''' </summary>
    Public Function SaveToDB() As Boolean

        If Me.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.OBJSTAT_NEWREC Then
            If Me.TrkStockID < 1 Then
                Me.ErrorMessage = "TrkStockID不能为空!"
                Return False
            End If

            If Me.TrkCargoItemID < 1 Then
                Me.ErrorMessage = "TrkCargoItemID不能为空!"
                Return False
            End If
        End If

        If MyBase.SaveToDB() Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub MakeTotal(ByVal lMyTrkStockItemID As Int32)
        ' An ID below 1, or an ID that fails to load, leaves every table untouched.
        If lMyTrkStockItemID < 1 Then
            Exit Sub
        End If
        ' A separate instance is loaded, so this object's own fields are not overwritten. The
        ' loaded StockItemStkType and parent IDs drive the rest of the method.
        Dim oTrkStockItem As New TrkStockItem '声明变量
        oTrkStockItem.SetService(G_objService)
        Dim strMySQL As String = ""
        If oTrkStockItem.LoadFromDB(lMyTrkStockItemID) Then

            strMySQL = "Update TrkStockItem Set "


            ' Each subquery sums only the detail rows of this item whose StockDtlType equals the
            ' item's StockItemStkType, and ISNULL turns an empty set into 0 instead of NULL.
            ' InOutType 0 rows feed the In columns and InOutType 1 rows feed the Out columns. For
            ' example, in-rows of 5 and 3 with one out-row of 2 give StockItemInQty 8 and
            ' StockItemOutQty 2.
            strMySQL = strMySQL & vbCrLf & "StockItemInQty=(Select ISNULL(SUM(StockDtlQty),0) From TrkStockDetail Where StockDtlInOutType=0 And StockDtlType=" & oTrkStockItem.StockItemStkType & " And TrkStockDetail.TrkStockItemID=" & lMyTrkStockItemID & "),"
            strMySQL = strMySQL & vbCrLf & "StockItemInWT=(Select ISNULL(SUM(StockDtlWT),0) From TrkStockDetail Where StockDtlInOutType=0 And StockDtlType=" & oTrkStockItem.StockItemStkType & " And TrkStockDetail.TrkStockItemID=" & lMyTrkStockItemID & "),"
            strMySQL = strMySQL & vbCrLf & "StockItemInVol=(Select ISNULL(SUM(StockDtlVol),0) From TrkStockDetail Where StockDtlInOutType=0 And StockDtlType=" & oTrkStockItem.StockItemStkType & " And TrkStockDetail.TrkStockItemID=" & lMyTrkStockItemID & "),"
            strMySQL = strMySQL & vbCrLf & "StockItemOutQty=(Select ISNULL(SUM(StockDtlQty),0) From TrkStockDetail Where StockDtlInOutType=1 And StockDtlType=" & oTrkStockItem.StockItemStkType & " And TrkStockDetail.TrkStockItemID=" & lMyTrkStockItemID & "),"
            strMySQL = strMySQL & vbCrLf & "StockItemOutWT=(Select ISNULL(SUM(StockDtlWT),0) From TrkStockDetail Where StockDtlInOutType=1 And StockDtlType=" & oTrkStockItem.StockItemStkType & " And TrkStockDetail.TrkStockItemID=" & lMyTrkStockItemID & "),"
            strMySQL = strMySQL & vbCrLf & "StockItemOutVol=(Select ISNULL(SUM(StockDtlVol),0) From TrkStockDetail Where StockDtlInOutType=1 And StockDtlType=" & oTrkStockItem.StockItemStkType & " And TrkStockDetail.TrkStockItemID=" & lMyTrkStockItemID & "),"
            ' The bad and small columns from here down sum only InOutType 0 rows, so out rows
            ' never contribute to them.
            strMySQL = strMySQL & vbCrLf & "StockItemBadInQty=(Select ISNULL(SUM(StockDtlBadQty),0) From TrkStockDetail Where StockDtlInOutType=0 And StockDtlType=" & oTrkStockItem.StockItemStkType & " And TrkStockDetail.TrkStockItemID=" & lMyTrkStockItemID & "),"
            strMySQL = strMySQL & vbCrLf & "StockItemBadInQWT=(Select ISNULL(SUM(StockDtlBadWT),0) From TrkStockDetail Where StockDtlInOutType=0 And StockDtlType=" & oTrkStockItem.StockItemStkType & " And TrkStockDetail.TrkStockItemID=" & lMyTrkStockItemID & "),"
            strMySQL = strMySQL & vbCrLf & "StockItemBadInVol=(Select ISNULL(SUM(StockDtlBadVol),0) From TrkStockDetail Where StockDtlInOutType=0 And StockDtlType=" & oTrkStockItem.StockItemStkType & " And TrkStockDetail.TrkStockItemID=" & lMyTrkStockItemID & "),"
            strMySQL = strMySQL & vbCrLf & "StockItemSmallQty=(Select ISNULL(SUM(StickDtlSmallQty),0) From TrkStockDetail Where StockDtlInOutType=0 And StockDtlType=" & oTrkStockItem.StockItemStkType & " And TrkStockDetail.TrkStockItemID=" & lMyTrkStockItemID & "),"
            strMySQL = strMySQL & vbCrLf & "StockItemSmallWT=(Select ISNULL(SUM(StockDtlSmallWT),0) From TrkStockDetail Where StockDtlInOutType=0 And StockDtlType=" & oTrkStockItem.StockItemStkType & " And TrkStockDetail.TrkStockItemID=" & lMyTrkStockItemID & "),"
            ' As the last column it has no trailing comma, because the WHERE clause follows.
            ' Adding a column after it means adding that comma.
            strMySQL = strMySQL & vbCrLf & "StockItemSmallVol=(Select ISNULL(SUM(StockDtlSmallVol),0) From TrkStockDetail Where StockDtlInOutType=0 And StockDtlType=" & oTrkStockItem.StockItemStkType & " And TrkStockDetail.TrkStockItemID=" & lMyTrkStockItemID & ")"


            strMySQL = strMySQL & vbCrLf & " Where TrkStockItemID=" & lMyTrkStockItemID

            ' All twelve columns change in one statement, so they are computed from the same set
            ' of detail rows.
            G_objService.DB_ExecUpdateSQL(strMySQL, False)

            ' The parent stock and cargo item are recalculated after this item's sums are written,
            ' each only when its ID is positive.
            If oTrkStockItem.TrkStockID > 0 Then

                Dim oTrkStock As New TrkStock
                oTrkStock.SetService(G_objService)

                oTrkStock.MakeTotal(oTrkStockItem.TrkStockID)
            End If

            If oTrkStockItem.TrkCargoItemID >= 1 Then

                Dim oTrkCargoItem As New TrkCargoItem
                oTrkCargoItem.SetService(G_objService)

                oTrkCargoItem.MakeTotal(oTrkStockItem.TrkCargoItemID)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns False with ErrorMessage set on any failure, and otherwise the result of the final
    ''' SQL batch. The first quantity check rejects, for example, a stock quantity of 10 with small
    ''' 4 and bad 7, since 11 exceeds 10.
    ''' </summary>
    Public Function MakeUpCargoItem(ByVal lMyTrkStockItemID As Int32, ByRef lMyItemStkQty As Decimal, ByVal lMyItemStkWT As Decimal, ByVal lMyItemStkVol As Decimal, ByVal lMyCargoItemSmallQty As Decimal, ByVal lMyCargoItemBadQty As Decimal, ByVal lMyCargoItemBadWT As Decimal, ByVal lMyCargoItemBadVol As Decimal)

        If lMyTrkStockItemID <= 0 Then
            Me.ErrorMessage = "lMyTrkStockItemID不能为空!"
            Return False
        End If

        If lMyItemStkQty < lMyCargoItemSmallQty + lMyCargoItemBadQty Then
            Me.ErrorMessage = "可配载件数不足！"
            Return False
        End If

        Dim o_TrkStockItem As New TrkStockItem
        o_TrkStockItem.SetService(G_objService)

        Dim o_TrkStockDetail As New TrkStockDetail
        o_TrkStockDetail.SetService(G_objService)

        Dim o_TrkCargoItem As New TrkCargoItem
        o_TrkCargoItem.SetService(G_objService)

        Dim dMyNewSmallWT As Decimal = 0 '小件重量
        Dim dMyNewSmallVol As Decimal = 0 '小件体积


        ' Small weight and volume are prorated by count. For example, small 4 of stock 10, with
        ' weight 500 and volume 2, gives a ratio of 0.4 and so 200 and 0.8. With a nonnegative bad
        ' count, the check above makes the stock quantity at least the small count, so the divisor
        ' is nonzero here.
        If lMyCargoItemSmallQty > 0 Then
            Dim dMarkValue As Decimal = 0

            dMarkValue = lMyCargoItemSmallQty / lMyItemStkQty '实发件数占比例
            dMyNewSmallWT = lMyItemStkWT * dMarkValue
            dMyNewSmallVol = lMyItemStkVol * dMarkValue

        End If

        Dim strMySQL As String
        Dim iMyTrkCargoItemID As Int32 = 0
        strMySQL = ""
        Dim dsMyData As DataTable = Nothing

        ' The cargo item comes from the stock item's TrkCargoItemID, so both must load before any
        ' detail is touched.
        If o_TrkStockItem.LoadFromDB(lMyTrkStockItemID) Then
            iMyTrkCargoItemID = o_TrkStockItem.TrkCargoItemID
            If o_TrkCargoItem.LoadFromDB(iMyTrkCargoItemID) Then

                strMySQL = "Select TrkStockDetail.TrkStockDetailID from TrkStockDetail Where TrkStockItemID=" & lMyTrkStockItemID

                dsMyData = G_objService.DB_ExecSelectSQLTable(strMySQL, False)
                ' Only the first detail row returned for this stock item is updated, and any other
                ' rows keep their values.
                If dsMyData.Rows.Count > 0 Then
                    If o_TrkStockDetail.LoadFromDB(Me.G_objService.SB_MyVal(dsMyData.Rows(0)("TrkStockDetailID"))) Then
                        o_TrkStockDetail.StockDtlBadQty = lMyCargoItemBadQty
                        o_TrkStockDetail.StockDtlBadWT = lMyCargoItemBadWT
                        o_TrkStockDetail.StockDtlBadVol = lMyCargoItemBadVol
                        o_TrkStockDetail.StickDtlSmallQty = lMyCargoItemSmallQty
                        o_TrkStockDetail.StockDtlSmallWT = dMyNewSmallWT
                        o_TrkStockDetail.StockDtlSmallVol = dMyNewSmallVol

                        ' This save runs TrkStockDetail.SaveToDB, which skips the new-record
                        ' checks for a loaded row and recomputes the linked item totals after
                        ' writing.
                        If o_TrkStockDetail.SaveToDB Then

                            '更新状态
                            strMySQL = "Select ArriveNo from WMSRailway where RailwayID=" & o_TrkCargoItem.RailwayID
                            ' The railway row is the one linked to the cargo item. If none is
                            ' found, the detail has already been saved, but neither status update
                            ' runs.
                            dsMyData = G_objService.DB_ExecSelectSQLTable(strMySQL, False)
                            If dsMyData.Rows.Count > 0 Then
                                ' Single quotes in ArriveNo are doubled so the value stays inside
                                ' the SQL string literal.
                                strMySQL = "Update TrkStock Set StockSiteNo='" & Replace(G_objService.SB_MyTrim(dsMyData.Rows(0)("ArriveNo")), "'", "''") & "' Where TrkStockID=" & o_TrkStockItem.TrkStockID
                                ' Both updates go to the database as one batch joined by a
                                ' semicolon, and the result of that call becomes the return value.
                                strMySQL = strMySQL & vbCrLf & ";Update TrkCargoItem Set CargoItemWagonArriveType=1 Where TrkCargoItemID=" & iMyTrkCargoItemID
                                Return G_objService.DB_ExecUpdateSQL(strMySQL, False)
                            Else
                                Me.ErrorMessage = "未查询到WMSRailway 数据！"
                                Return False
                            End If

                        Else
                            Me.ErrorMessage = "oTrkStockDetail保存失败！" & o_TrkStockDetail.ErrorMessage
                            Return False
                        End If

                    Else

                        Me.ErrorMessage = "oTrkStockDetail加载失败！" & o_TrkStockDetail.ErrorMessage
                        Return False
                    End If
                Else

                    Me.ErrorMessage = "未查询到TrkStockDetail 数据！"
                    Return False
                End If
            Else
                Me.ErrorMessage = "oTrkCargoItem加载失败！" & o_TrkCargoItem.ErrorMessage
                Return False
            End If
        Else
            Me.ErrorMessage = "oTrkStockItem加载失败！" & o_TrkStockItem.ErrorMessage
            Return False
        End If

    End Function
    ''' <summary>
    ''' 添加到站日期
    ''' </summary>
    Public Function MakeUpCargoItem(ByVal lMyTrkStockItemID As Int32, ByRef lMyItemStkQty As Decimal, ByVal lMyItemStkWT As Decimal, ByVal lMyItemStkVol As Decimal, ByVal lMyCargoItemSmallQty As Decimal, ByVal lMyCargoItemBadQty As Decimal, ByVal lMyCargoItemBadWT As Decimal, ByVal lMyCargoItemBadVol As Decimal, ByVal ArriveDate As Date)

        ' Follows the same flow as the other overload, with three differences. Small weight comes
        ' from the cargo item's per-item weight, small volume stays 0, and a bad count can be
        ' derived from bad weight. ArriveDate is also written to the order bill.
        If lMyTrkStockItemID <= 0 Then
            Me.ErrorMessage = "lMyTrkStockItemID不能为空!"
            Return False
        End If

        If lMyItemStkQty < lMyCargoItemSmallQty + lMyCargoItemBadQty Then
            Me.ErrorMessage = "可配载件数不足！"
            Return False
        End If

        Dim o_TrkStockItem As New TrkStockItem
        o_TrkStockItem.SetService(G_objService)

        Dim o_TrkStockDetail As New TrkStockDetail
        o_TrkStockDetail.SetService(G_objService)

        Dim o_TrkCargoItem As New TrkCargoItem
        o_TrkCargoItem.SetService(G_objService)

        Dim strMySQL As String
        Dim iMyTrkCargoItemID As Int32 = 0
        strMySQL = ""
        Dim dsMyData As DataTable = Nothing

        If o_TrkStockItem.LoadFromDB(lMyTrkStockItemID) Then
            iMyTrkCargoItemID = o_TrkStockItem.TrkCargoItemID
            If o_TrkCargoItem.LoadFromDB(iMyTrkCargoItemID) Then
                Dim perwt As Decimal = 0
                ' A per-item weight of 0 is rejected; this keeps the division below nonzero.
                perwt = o_TrkCargoItem.CargoItemPerWT
                If perwt <= 0 Then
                    Me.ErrorMessage = "货物规格为0，请检查订单货物规格数据！"
                    Return False
                End If

                Dim dMyNewSmallWT As Decimal = 0 '小件重量
                Dim dMyNewSmallVol As Decimal = 0 '小件体积

                ' Small weight is the count times the per-item weight divided by 1000, so 4 items
                ' at 250 give 1.
                If lMyCargoItemSmallQty > 0 Then
                    dMyNewSmallWT = lMyCargoItemSmallQty * perwt / 1000
                End If
                If lMyCargoItemBadQty = 0 And lMyCargoItemBadWT > 0 Then
                    ' This applies only when no damaged count is given: damaged weight 0.5 with
                    ' per-item weight 250 gives 0.5 × 1000 / 250 = 2. The derived count goes
                    ' through the same quantity check as above.
                    lMyCargoItemBadQty = lMyCargoItemBadWT * 1000 / perwt
                    If lMyItemStkQty < lMyCargoItemSmallQty + lMyCargoItemBadQty Then
                        Me.ErrorMessage = "可配载件数不足！"
                        Return False
                    End If
                End If
                ' As in the other overload, only the first detail row returned is loaded and
                ' updated.
                strMySQL = "Select TrkStockDetail.TrkStockDetailID from TrkStockDetail Where TrkStockItemID=" & lMyTrkStockItemID

                dsMyData = G_objService.DB_ExecSelectSQLTable(strMySQL, False)
                If dsMyData.Rows.Count > 0 Then
                    If o_TrkStockDetail.LoadFromDB(Me.G_objService.SB_MyVal(dsMyData.Rows(0)("TrkStockDetailID"))) Then
                        o_TrkStockDetail.StockDtlBadQty = lMyCargoItemBadQty
                        o_TrkStockDetail.StockDtlBadWT = lMyCargoItemBadWT
                        o_TrkStockDetail.StockDtlBadVol = lMyCargoItemBadVol
                        o_TrkStockDetail.StickDtlSmallQty = lMyCargoItemSmallQty
                        o_TrkStockDetail.StockDtlSmallWT = dMyNewSmallWT
                        o_TrkStockDetail.StockDtlSmallVol = dMyNewSmallVol

                        If o_TrkStockDetail.SaveToDB Then

                            '更新状态
                            strMySQL = "Select ArriveNo from WMSRailway where RailwayID=" & o_TrkCargoItem.RailwayID
                            dsMyData = G_objService.DB_ExecSelectSQLTable(strMySQL, False)
                            ' Unlike the other overload, a missing railway row does not stop the
                            ' method. Only the TrkStock update is left out, while the later
                            ' statements are still appended to strMySQL.
                            If dsMyData.Rows.Count > 0 Then
                                strMySQL = "Update TrkStock Set StockSiteNo='" & Replace(G_objService.SB_MyTrim(dsMyData.Rows(0)("ArriveNo")), "'", "''") & "' Where TrkStockID=" & o_TrkStockItem.TrkStockID
                            End If
                            ' Sets CargoItemWagonArriveType to 1 for the cargo item, as the other
                            ' overload does.
                            strMySQL = strMySQL & vbCrLf & ";Update TrkCargoItem Set CargoItemWagonArriveType=1 Where TrkCargoItemID=" & iMyTrkCargoItemID
                            ' ArriveDate is placed into the SQL as text in a fixed format,
                            ' whatever the culture. The order bill is found through the stock's
                            ' OrderBillID.
                            strMySQL = strMySQL & vbCrLf & ";update SvcOrderBill set ArriveDate='" & ArriveDate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' where OrderBillID in(select OrderBillID from TrkStock where TrkStock.TrkStockID=" & o_TrkStockItem.TrkStockID & ")"
                            ' All statements run in one call, and the result of that call is
                            ' returned.
                            Return G_objService.DB_ExecUpdateSQL(strMySQL, False)

                        Else
                            Me.ErrorMessage = "oTrkStockDetail保存失败！" & o_TrkStockDetail.ErrorMessage
                            Return False
                        End If

                    Else

                        Me.ErrorMessage = "oTrkStockDetail加载失败！" & o_TrkStockDetail.ErrorMessage
                        Return False
                    End If
                Else

                    Me.ErrorMessage = "未查询到TrkStockDetail 数据！"
                    Return False
                End If
            Else
                Me.ErrorMessage = "oTrkCargoItem加载失败！" & o_TrkCargoItem.ErrorMessage
                Return False
            End If
        Else
            Me.ErrorMessage = "oTrkStockItem加载失败！" & o_TrkStockItem.ErrorMessage
            Return False
        End If

    End Function
End Class
