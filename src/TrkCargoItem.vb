''' <summary>
''' Keeps a cargo line of an order in step with the stock and transport rows that refer to it.
''' Saving validates new items, stores the row through the base class, and refreshes the order
''' totals. It then either creates a stock-in record or copies the quantities onto the existing
''' stock detail. Deleting removes the linked stock rows first and afterwards re-sums the order and
''' the railway weight. MakeTotal rebuilds the item's derived quantities from stock and transport
''' rows, and MakeUpdateQty pushes corrected figures down to them. Every helper object is given this
''' item's service through SetService before use.
''' </summary>
Public Class TrkCargoItem
    Inherits AWTruckBase.TrkCargoItem

    ''---------------------------------------------------------------------------------
    ''---------------------------------------------------------------------------------
    ''说明: 保存数据库
    ''---------------------------------------------------------------------------------
    ''---------------------------------------------------------------------------------
    Public Function SaveToDB() As Boolean
        Dim strSQL As String
        Dim objRs As ADODB.Recordset
        Dim iPreStatus As AWSysBase.SysConst.SysObjStatusConstants

        ' Recorded before the base save so the stock step below can branch on the status the item
        ' had when the call began, whatever ObjStatus holds afterwards.
        iPreStatus = ObjStatus

        '-----------------------------------
        '检查
        '-----------------------------------
        If Me.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjNew Then
            ' Only new items are checked here: they need an order ID of at least 1 and a quantity
            ' above zero. Edits to existing items skip straight to the save.
            If Me.OrderBillID < 1 Then
                Me.ErrorMessage = "订单ID不能为空!"
                Return False
            End If

            If Me.CargoItemQty <= 0 Then
                Me.ErrorMessage = "数量不能为空!"
                Return False
            End If

            ' A new item is refused once any TrkTransBill row exists for its order, so items
            ' cannot be added to an order whose goods are already loaded.
            strSQL = "select * from TrkTransBill where OrderBillID=" & Me.OrderBillID
            objRs = Me.G_objService.DB_ExecSelectSQL(strSQL, False)
            If Not objRs.EOF Then
                Me.ErrorMessage = "订单下货物已经配载!"
                Return False
            End If

        End If

        '-----------------------------------
        '保存
        '-----------------------------------
        If MyBase.SaveToDB = True Then
            '-----------------------------------
            '刷新主表总数
            '-----------------------------------
            If Me.OrderBillID > 0 Then
                ' Order totals are refreshed as soon as the item row is saved and has an order.
                ' This happens before the stock step, so the totals are updated even if that step
                ' then fails.
                Dim objMy As New TrkOrderBill
                objMy.SetService(G_objService)
                objMy.MakeTotal(Me.OrderBillID)
            End If

            '-----------------------------------
            '增加入库记录
            '-----------------------------------
            Dim objDtlMy As New TrkStock
            objDtlMy.SetService(Me.G_objService)

            '装载,添加
            If iPreStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjNew Then
                ' A new item gets a stock-in record at the site held in the setting
                ' sys_StockSiteNoScuShen, and the method returns whatever SubMakeStkInCargoItem
                ' returns.
                Return objDtlMy.SubMakeStkInCargoItem(Me.G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShen), 0, Me.TrkCargoItemID, -1, -1, -1, -1)
            Else
                Dim objDtlSub As New TrkStockDetail
                Dim objMyRS As ADODB.Recordset

                objDtlSub.SetService(Me.G_objService)

                ' For an existing item, the detail row is found through its stock header, limited
                ' to StockSiteType 0 or 10 and to this order; only the first row returned is
                ' updated.
                strSQL = "Select TrkStockDetail.TrkStockDetailID,TrkStockDetail.TrkStockID "
                strSQL = strSQL & "From TrkStockDetail,TrkStock "
                strSQL = strSQL & "Where TrkStockDetail.TrkStockID=TrkStock.TrkStockID And TrkStock.StockSiteType in (0,10) "
                strSQL = strSQL & "And TrkStock.OrderBillID=" & Me.OrderBillID & " And TrkStockDetail.TrkCargoItemID=" & Me.TrkCargoItemID


                objMyRS = Me.G_objService.DB_ExecSelectSQL(strSQL, False)

                If objMyRS.EOF = False Then
                    If objDtlSub.LoadFromDB(objMyRS.Fields("TrkStockDetailID").Value) Then
                        ' Normal, bad and small quantity, weight and volume are copied one to one
                        ' from the item, replacing whatever the detail held.
                        objDtlSub.StockDtlQty = Me.CargoItemQty
                        objDtlSub.StockDtlWT = Me.CargoItemWT
                        objDtlSub.StockDtlVol = Me.CargoItemVol

                        objDtlSub.StockDtlBadQty = Me.CargoItemBadQty
                        objDtlSub.StockDtlBadWT = Me.CargoItemBadWT
                        objDtlSub.StockDtlBadVol = Me.CargoItemBadVol

                        objDtlSub.StickDtlSmallQty = Me.CargoItemSmallQty
                        objDtlSub.StockDtlSmallWT = Me.CargoItemSmallWT
                        objDtlSub.StockDtlSmallVol = Me.CargoItemSmallVol
                        If objDtlSub.SaveToDB = False Then
                            Me.ErrorMessage = "Dtl数据保存失败!" & objDtlSub.ErrorMessage
                            Return False
                        Else
                            Return True
                        End If
                    Else
                        Me.ErrorMessage = "Dtl数据查询错误!" & objDtlSub.ErrorMessage
                        Return False
                    End If
                Else
                    ' The item row has already been saved at this point, so False here does not
                    ' mean that nothing was written.
                    Me.ErrorMessage = "Dtl数据查询失败!"
                    Return False
                End If
            End If
        Else
            Me.ErrorMessage = "货物信息保存失败!"
            Return False
        End If

    End Function

    Public Function Delete(lMyTrkCargoItemID As Integer) As Boolean
        Dim intOrderBillID, intRailwayID As Integer
        Dim lOutPreMainID As Decimal

        If MyBase.LoadFromDB(lMyTrkCargoItemID) Then
            ' An item with any picked-up quantity cannot be deleted; that quantity is the one
            ' MakeTotal fills from stock-out rows.
            If Me.CargoItemGetQty > 0 Then
                ErrorMessage = "已提货，不可删除!"
                Return False
            Else
                ' The order, railway and OutPreMain IDs are copied before the base delete, because
                ' the follow-up updates still need them once the row is gone.
                intOrderBillID = Me.OrderBillID
                intRailwayID = Me.RailwayID
                lOutPreMainID = Me.OutPreMainID

                ' Runs before the item row is deleted; its Boolean result does not gate the delete
                ' that follows.
                Me.DeleteStock(lMyTrkCargoItemID)

                If MyBase.Delete(lMyTrkCargoItemID) Then
                    If intOrderBillID > 0 Then
                        Dim objMy As New TrkOrderBill
                        objMy.SetService(Me.G_objService)
                        objMy.MakeTotal(intOrderBillID)
                    End If

                    '更新铁路累加
                    If intRailwayID > 1 Then
                        Dim strSQL As String
                        ' Re-sums the weight of the railway's remaining items that have
                        ' OutPreMainID <= 0, 0 when there are none.
                        strSQL = "Update WMSRailway Set CumCarBillWeight=(Select ISNULL(SUM(CargoItemWT),0) From TrkCargoItem Where OutPreMainID<=0 And " _
                               & " RailwayID=" & intRailwayID & ") Where RailwayID=" & intRailwayID
                        Me.G_objService.DB_ExecUpdateSQL(strSQL, False)
                    End If

                    ' As with the railway check, only IDs above 1 qualify, so an ID of exactly 1
                    ' is left alone.
                    If lOutPreMainID > 1 Then
                        Me.G_objService.DB_ExecUpdateSQL("Update WMSOutPreMain set MaxBillCount=0 Where OutPreMainID=" & lOutPreMainID, False)
                    End If
                    Return True
                End If
            End If
        End If
        ' Reached when the load fails, when the item has picked-up quantity, or when the base
        ' delete fails; only the picked-up case sets ErrorMessage.
        Return False
    End Function


    '-------------------------------------------------------------------------------------------
    '手动输入名称、单位获取编号,参数
    '用单位、货名找编号
    '-------------------------------------------------------------------------------------------
    Public Function MakeDefFromMaterial() As Boolean
        ' With no cargo number, the number is taken from the first material with ValidFlag 1 whose
        ' MaterialNameC equals TrkCargoName exactly. If several materials match, the database
        ' decides which one comes first.
        If Me.TrkCargoNo.Length = 0 Then
            '没有编号
            If Me.TrkCargoName.Length > 0 Then
                '有名称，先查有一个，拿出来
                Dim objMyRS As ADODB.Recordset
                Dim sSQL As String
                sSQL = "Select MaterialNo From MTMaterial Where ValidFlag=1 And MaterialNameC='" & Replace(Me.TrkCargoName, "'", "''") & "'"
                objMyRS = Me.G_objService.DB_ExecSelectSQL(sSQL, False)
                If objMyRS.EOF = False Then
                    Me.TrkCargoNo = G_objService.SB_MyTrim(objMyRS.Fields("MaterialNo").Value)
                End If
            End If


        End If

        ' Runs for a number typed in or one just found. If the material cannot be loaded, the item
        ' is left unchanged and the method still returns True.
        If Me.TrkCargoNo.Length > 0 Then

            ' 只要有编号就检查和刷新
            Dim objMTMaterial As New Fennoza.AWWMSMain.MTMaterial
            objMTMaterial.SetService(Me.G_objService)
            If objMTMaterial.LoadFromDB(Me.TrkCargoNo) Then
                Me.TrkCargoName = objMTMaterial.MaterialNameC
                Me.CargoItemPackage = objMTMaterial.Obj_Package.PackageStyle

                Me.CargoItemPerWT = objMTMaterial.Obj_Package.WTCount
                Me.CargoItemLen = objMTMaterial.Obj_Package.LenCount
                Me.CargoItemWid = objMTMaterial.Obj_Package.WidCount
                Me.CargoItemHei = objMTMaterial.Obj_Package.HeiCount
                Me.CargoItemPerVol = objMTMaterial.Obj_Package.VOLCount
                Me.CargoItemPri = objMTMaterial.PriceSale

                If Me.CargoItemPerVol = 0 Then
                    If Me.CargoItemLen > 0 And Me.CargoItemWid > 0 And Me.CargoItemHei > 0 Then
                        ' When the package gives no volume, its three dimensions are multiplied
                        ' and divided by 1,000,000. Example: 100 x 50 x 40 gives 200000 / 1000000
                        ' = 0.2. Any dimension of zero or less leaves the volume at 0.
                        Me.CargoItemPerVol = Me.CargoItemLen * Me.CargoItemWid * Me.CargoItemHei / 1000000
                    End If
                End If

                ' Totals are per-unit values times CargoItemQty, so the quantity must be set
                ' before this call. Example: 2.5 per unit and 4 items give a weight of 10.
                Me.CargoItemWT = Me.CargoItemPerWT * Me.CargoItemQty
                Me.CargoItemVol = Me.CargoItemPerVol * Me.CargoItemQty

                Me.CargoItemAmount = Me.CargoItemPri * Me.CargoItemQty

            End If

        End If

        Return True
    End Function


    Public Function DeleteStock(lMyTrkCargoItemID As Integer) As Boolean
        Dim strSQL As String
        strSQL = ""
        ' Only the first detail row linked to the item is handled, together with the stock item
        ' and stock header that row points to.
        strSQL = "select TrkStockDetailID,TrkStockItemID,TrkStockID from TrkStockDetail where TrkCargoItemID =" & lMyTrkCargoItemID

        Dim objRs As New ADODB.Recordset

        Dim lTrkStockItemID As Integer

        lTrkStockItemID = -1

        Try
            objRs = Me.G_objService.DB_ExecSelectSQL(strSQL, False)

            If objRs.EOF = False Then
                Dim objTrkStockDetailMy As New TrkStockDetail
                objTrkStockDetailMy.SetService(G_objService)
                objTrkStockDetailMy.Delete(objRs.Fields("TrkStockDetailID").Value)

                lTrkStockItemID = objRs.Fields("TrkStockItemID").Value
            End If

            ' If no detail row was found, lTrkStockItemID stays at -1 and nothing further is
            ' deleted.
            If lTrkStockItemID > 0 Then
                Dim objTrkStockItemMy As New TrkStockItem
                objTrkStockItemMy.SetService(G_objService)
                objTrkStockItemMy.Delete(lTrkStockItemID)

                Dim objMy As New TrkStock
                objMy.SetService(G_objService)
                ' The stock header totals are refreshed after its item is removed, using the
                ' header ID taken from the same fetched row.
                objMy.MakeTotal(objRs.Fields("TrkStockID").Value)
            End If

        Catch ex As Exception
            ' Any exception in the queries or deletes ends the method with False; nothing here
            ' undoes the steps already taken.
            Return False
        End Try

        Return True
    End Function


    Public Sub MakeTotal(lMyTrkCargoItemID As Integer)
        ' IDs below 1 are ignored. The item is loaded only to confirm that it exists; the update
        ' itself is a single SQL statement keyed on the ID.
        If lMyTrkCargoItemID < 1 Then
            Exit Sub
        End If
        Dim CargoItemMy As New TrkCargoItem
        CargoItemMy.SetService(Me.G_objService)

        Dim strSQL As String
        strSQL = ""

        If CargoItemMy.LoadFromDB(lMyTrkCargoItemID) Then
            strSQL = "Update TrkCargoItem Set "
            ' Picked-up quantity sums StockItemOutQty under headers with StockSiteType 0 or 10,
            ' and the over quantity sums StockItemInQty under type 11. Each ISNULL gives 0 when no
            ' rows match.
            strSQL = strSQL & "CargoItemGetQty=(Select ISNULL(SUM(StockItemOutQty),0) From TrkStockItem,TrkStock Where TrkStockItem.TrkStockID=TrkStock.TrkStockID " & _
                " And TrkStock.StockSiteType in (0,10)  " & _
                " And (TrkStockItem.TrkCargoItemID=" & lMyTrkCargoItemID & ")),"
            strSQL = strSQL & "CargoItemOverQty=(Select ISNULL(SUM(StockItemInQty),0) From TrkStockItem,TrkStock Where TrkStockItem.TrkStockID=TrkStock.TrkStockID And StockSiteType=11 And (TrkStockItem.TrkCargoItemID=" & lMyTrkCargoItemID & ")),"

            ' Bad and small quantity, weight and volume are summed over stock rows of every type,
            ' with no StockSiteType filter.
            strSQL = strSQL & "CargoItemBadQty=(Select ISNULL(SUM(StockItemBadInQty),0) From TrkStockItem,TrkStock Where TrkStockItem.TrkStockID=TrkStock.TrkStockID And (TrkStockItem.TrkCargoItemID=" & lMyTrkCargoItemID & ")),"
            strSQL = strSQL & "CargoItemBadWT=(Select ISNULL(SUM(StockItemBadInQWT),0) From TrkStockItem,TrkStock Where TrkStockItem.TrkStockID=TrkStock.TrkStockID " _
                            & " And (TrkStockItem.TrkCargoItemID=" & lMyTrkCargoItemID & ")),"
            strSQL = strSQL & "CargoItemBadVol=(Select ISNULL(SUM(StockItemBadInVol),0) From TrkStockItem,TrkStock Where TrkStockItem.TrkStockID=TrkStock.TrkStockID " _
                            & " And (TrkStockItem.TrkCargoItemID=" & lMyTrkCargoItemID & ")),"

            strSQL = strSQL & "CargoItemSmallQty=(Select ISNULL(SUM(StockItemSmallQty),0) From TrkStockItem,TrkStock Where TrkStockItem.TrkStockID=TrkStock.TrkStockID And (TrkStockItem.TrkCargoItemID=" & lMyTrkCargoItemID & ")),"
            strSQL = strSQL & "CargoItemSmallWT=(Select ISNULL(SUM(StockItemSmallWT),0) From TrkStockItem,TrkStock Where TrkStockItem.TrkStockID=TrkStock.TrkStockID " _
                              & " And (TrkStockItem.TrkCargoItemID=" & lMyTrkCargoItemID & ")),"
            strSQL = strSQL & "CargoItemSmallVol=(Select ISNULL(SUM(StockItemSmallVol),0) From TrkStockItem,TrkStock Where TrkStockItem.TrkStockID=TrkStock.TrkStockID " _
                            & " And (TrkStockItem.TrkCargoItemID=" & lMyTrkCargoItemID & ")),"

            ' Sign figures come from TrkTransItem rows alone, so they stay at 0 until the item
            ' appears on a transport item.
            strSQL = strSQL & "CargoItemSignQty=(Select ISNULL(SUM(TransItemSignQty),0) From TrkTransItem Where TrkCargoItemID=" & lMyTrkCargoItemID & "),"
            strSQL = strSQL & "CargoItemSignWT =(Select ISNULL(SUM(TransItemSignWT),0) From TrkTransItem Where TrkCargoItemID= " & lMyTrkCargoItemID & "),"
            strSQL = strSQL & "CargoItemSignVol=(Select ISNULL(SUM(TransItemSignVol),0) From TrkTransItem Where TrkCargoItemID=" & lMyTrkCargoItemID & ")"

            strSQL = strSQL & " Where TrkCargoItemID=" & lMyTrkCargoItemID
            Me.G_objService.DB_ExecUpdateSQL(strSQL, False)
        End If

    End Sub
    '根据入出库详细情况，更新货物详细和运输详细
    Public Function MakeUpdateQty(lMyTrkCargoItemID As Integer, lMyQty As Decimal, lMyWT As Decimal, lMyVol As Decimal) As Boolean
        Dim bNeedCheckQty, bNeedCheckWT, bNeedCheckVol As Boolean
        Dim strCheckMsg As String
        Dim strSQL As String
        bNeedCheckQty = False
        bNeedCheckWT = False
        bNeedCheckVol = False

        strSQL = ""

        If MyBase.LoadFromDB(lMyTrkCargoItemID) Then
            ' A negative argument means keep the stored value. Example: passing -1 for weight
            ' leaves CargoItemWT as it is while quantity and volume may still change.
            If lMyQty < 0 Then
                lMyQty = Me.CargoItemQty
            End If
            If lMyWT < 0 Then
                lMyWT = Me.CargoItemWT
            End If
            If lMyVol < 0 Then
                lMyVol = Me.CargoItemVol
            End If

            '需要修改的时候，才检查，否则不检查
            If Me.CargoItemQty <> lMyQty Then
                bNeedCheckQty = True
            End If

            If Me.CargoItemWT <> lMyWT Then
                bNeedCheckWT = True
            End If

            If Me.CargoItemVol <> lMyVol Then
                bNeedCheckVol = True
            End If

            '都一样，不修改--04=07
            If bNeedCheckQty = False And bNeedCheckWT = False And bNeedCheckVol = False Then
                ErrorMessage = "数量没有改变!"
                Return False
            End If
            Dim strSqlRs As String
            Dim objMyRS1, objMyRS As ADODB.Recordset
            Dim intOrderBillID As Integer
            '数量修改的时候，检查条码数量和现在的是否一致
            intOrderBillID = Me.OrderBillID

            If bNeedCheckQty Then
                ' When the quantity changes and the item has barcodes, the new quantity must equal
                ' the barcode count. Example: 10 barcodes with a new quantity of 12 is refused;
                ' with no barcodes the check is skipped.
                strSqlRs = "Select Count(*) From TrkCargoBarCode Where TrkCargoItemID=" & lMyTrkCargoItemID
                objMyRS1 = Me.G_objService.DB_ExecSelectSQL(strSqlRs, False)
                If objMyRS1.EOF = False Then
                    If Me.G_objService.SB_MyVal(objMyRS1.Fields(0).Value) > 0 Then
                        If lMyQty <> Me.G_objService.SB_MyVal(objMyRS1.Fields(0).Value) Then
                            '不一致
                            Me.ErrorMessage = "数量和条码数量不一致!"
                            Return False
                        End If
                    End If
                End If
            End If
            '查入库出库货物
            objMyRS = New ADODB.Recordset()
            strSqlRs = "Select * From TrkStockDetail Where TrkCargoItemID=" & lMyTrkCargoItemID
            ' Static read-only recordsets are used so that both can be walked again with MoveFirst
            ' after the save.
            Me.G_objService.DB_GetRecordSet(objMyRS, strSqlRs, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, -1)

            While objMyRS.EOF = False

                ' Every stock detail and transport item must still carry the item's full current
                ' quantity. A row with any other quantity means the goods were split, and the
                ' method stops before anything is written.
                If Me.G_objService.SB_MyVal(objMyRS.Fields("StockDtlQty").Value) <> Me.CargoItemQty Then
                    ErrorMessage = "入库出库货物拆分，不可操作!"
                    Return False
                End If

                objMyRS.MoveNext()
            End While

            Dim objMyRS2 As ADODB.Recordset

            '查系统运单
            strSqlRs = "Select * From TrkTransItem Where TrkCargoItemID=" & lMyTrkCargoItemID
            objMyRS2 = New ADODB.Recordset()
            Me.G_objService.DB_GetRecordSet(objMyRS2, strSqlRs, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, -1)

            While objMyRS2.EOF = False
                If Me.G_objService.SB_MyVal(objMyRS2.Fields("TransItemQty").Value) <> Me.CargoItemQty Then
                    ErrorMessage = "运输货物拆分，不可操作!"
                    Return False
                End If
                objMyRS2.MoveNext()
            End While

            ' The old values are captured here and the new ones after the assignments, giving a
            ' single before-and-after line for the log.
            strCheckMsg = "原来：件=" & Me.CargoItemQty & " 重=" & Me.CargoItemWT & " 体=" & Me.CargoItemVol

            Me.CargoItemQty = lMyQty
            Me.CargoItemWT = lMyWT
            Me.CargoItemVol = lMyVol

            strCheckMsg = strCheckMsg & " 更新为：件=" & Me.CargoItemQty & " 重=" & Me.CargoItemWT & " 体=" & Me.CargoItemVol

            ' Detail and transport rows are rewritten only after the item saves. Their own
            ' SaveToDB results do not affect the log entry or the True that follow.
            If MyBase.SaveToDB Then
                Dim objDtlMy As New TrkStockDetail
                objDtlMy.SetService(Me.G_objService)
                objMyRS.MoveFirst()


                While objMyRS.EOF = False

                    If objDtlMy.LoadFromDB(objMyRS.Fields("TrkStockDetailID").Value) Then
                        objDtlMy.StockDtlQty = lMyQty
                        objDtlMy.StockDtlWT = lMyWT
                        objDtlMy.StockDtlVol = lMyVol

                        objDtlMy.SaveToDB()
                    End If

                    objMyRS.MoveNext()
                End While

                Dim objOrderItemMy As New TrkTransItem
                objOrderItemMy.SetService(Me.G_objService)

                objMyRS2.MoveFirst()
                While objMyRS2.EOF = False
                    If objOrderItemMy.LoadFromDB(objMyRS2.Fields("TrkTransItemID").Value) Then
                        objOrderItemMy.TransItemQty = lMyQty
                        objOrderItemMy.TransItemWT = lMyWT
                        objOrderItemMy.TransItemVol = lMyVol
                        objOrderItemMy.SaveToDB()
                    End If

                    objMyRS2.MoveNext()
                End While

                ' The log entry is filed under the order ID read before the change.
                G_MakeLogTMS(Me.G_objService, SysLogType.Log_TMS_OrderBill, "事后更新订单件重体," & strCheckMsg, intOrderBillID, -1, -1, -1)
                Return True
            End If

        End If

        ' Reached both when the item cannot be loaded and when the base save fails, so both cases
        ' report the same message.
        Me.ErrorMessage = "装载数据错误!"
        Return False

    End Function

    ''' <summary>
    ''' Compares an old and a new copy of the item and writes one log line against the new copy's
    ''' OrderBillID, naming each changed field. It logs nothing when no field differs and returns
    ''' True in every case.
    ''' </summary>
    Function AddLog1(TrkCargoItem1 As TrkCargoItem, TrkCargoItem2 As TrkCargoItem) As Boolean
        Dim strLog As String
        strLog = ""
        ' The name entry is triggered by a different TrkCargoNo but shows the names, so a name
        ' change under the same number is not logged.
        If TrkCargoItem1.TrkCargoNo <> TrkCargoItem2.TrkCargoNo Then
            strLog = strLog & "货物名称由" & TrkCargoItem1.TrkCargoName & "修改成了" & TrkCargoItem2.TrkCargoName & ","
        End If
        If TrkCargoItem1.CargoItemQty <> TrkCargoItem2.CargoItemQty Then
            strLog = strLog & "货物件数由" & TrkCargoItem1.CargoItemQty & "修改成了" & TrkCargoItem2.CargoItemQty & ","
        End If
        If TrkCargoItem1.CargoItemWT <> TrkCargoItem2.CargoItemWT Then
            strLog = strLog & "货物重量由" & TrkCargoItem1.CargoItemWT & "修改成了" & TrkCargoItem2.CargoItemWT & ","
        End If
        If TrkCargoItem1.CargoItemVol <> TrkCargoItem2.CargoItemVol Then
            strLog = strLog & "货物体积由" & TrkCargoItem1.CargoItemVol & "修改成了" & TrkCargoItem2.CargoItemVol & ","
        End If
        If strLog <> "" Then
            G_MakeLogTMS(Me.G_objService, SysLogType.Log_TMS_OrderBill, strLog, TrkCargoItem2.OrderBillID, -1, -1, -1)
        End If
        Return True
    End Function
End Class
