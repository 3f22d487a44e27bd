' Moves goods between per-order, per-site stock records and undoes those moves. The records are
' TrkStock headers, one TrkStockItem per cargo item and stock type, and TrkStockDetail in/out
' rows. Transport arrivals write in details, and headers and items are created on demand when
' missing. Self-delivery and self-pickup write an out detail on the source item plus an in detail
' at the target site, linked through FromStockDetailID; stock-type conversion writes a similar
' out/in pair on the same header. The cancel methods check that nothing has left stock, then
' delete in details (and any paired out detail). All SQL, settings and logging go through the
' shared G_objService, and most batch loops only log a failed row to debug and carry on.
Imports ADODB
Imports Fennoza.AWSysBase.SysConst

Partial Public Class TrkStock
    Inherits Fennoza.AWTruckBase.TrkStock

    '保存到数据库
    Public Function SaveToDB() As Boolean
        '检查新增对象，生成StockFlowNo
        If Me.ObjStatus = SysObjStatusConstants.emObjStatusNew Then
            ' Only new objects with no StockFlowNo get one, so a number the caller already set is
            ' kept, and existing rows never get a new one.
            If Me.StockFlowNo.Length = 0 Then
                ' The number is assigned before the base save, so it is written with the insert.
                Me.StockFlowNo = Me.G_objService.FL_GenerateFlowNo(1303, "")
            End If
        End If

        ' The result is exactly the base save's result; nothing else changes here.
        If MyBase.SaveToDB Then
            SaveToDB = True
        Else
            SaveToDB = False
        End If
    End Function

    '删除一个站点;
    Public Function Delete(ByVal lMyTrkStockID As Integer) As Boolean

        ' Loading fills Me's fields, including the StockSiteNo checked next. If the load fails the
        ' method drops to the final False and sets no ErrorMessage of its own.
        If MyBase.LoadFromDB(lMyTrkStockID) = True Then

            ' The pending-pickup site (sys_StockSiteNoScuShen) and the pending-delivery site
            ' (sys_StockSiteNoScuShou) come from system values and are protected from deletion.
            If Me.StockSiteNo = Me.G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShen) Or Me.StockSiteNo = Me.G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShou) Then
                Me.ErrorMessage = "系统内置站点，不可删除!"
                Return False
            End If

            Dim strSql As String
            Dim rsMy As Recordset

            ' Any TrkStockItem row under this header blocks deletion, whatever its quantities, so
            ' only a header with no items can be removed.
            strSql = "Select TrkStockItemID From TrkStockItem Where TrkStockID=" & lMyTrkStockID
            rsMy = Me.G_objService.DB_ExecSelectSQL(strSql, False)

            ' One row is enough to refuse the delete.
            If rsMy.EOF = False Then
                Me.ErrorMessage = "站点下有出入库，不可删除!"
                Return False
            End If

            '调MyBase.Delete(lMyTrkStockID)删除
            If MyBase.Delete(lMyTrkStockID) Then
                ' Deletion itself is left to the base class.
                Return True
            End If
        End If
        ' Reached when the load fails or the base delete returns False.
        Return False

    End Function

    '20190110 生成客户自送订单入库
    '   入库数量取订单数量
    Public Function MakeStkInOrderBillSeft(ByVal strMySiteNo As String, ByVal lMyStockType As Integer, ByVal lMyOrderBillID As Integer) As Boolean
        '站点确认 开始-----
        If strMySiteNo = Me.G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShen) Then
            ' The goods are taken out of the pending-pickup site into strMySiteNo, so neither
            ' system site is accepted as the target.
            Me.ErrorMessage = "站点不能是客户待提仓!"
            Return False
        ElseIf strMySiteNo = Me.G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShou) Then
            Me.ErrorMessage = "站点不能是客户待送仓!"
            Return False
        End If

        If strMySiteNo.Length = 0 Then
            ' An empty site falls back to a session parameter read through LG_GetParaStr.
            strMySiteNo = Me.G_objService.LG_GetParaStr(112)
        End If

        If strMySiteNo.Length = 0 Then
            ' The call fails only if the fallback is also empty.
            Me.ErrorMessage = "站点不能为空！"
            Return False
        End If
        '站点确认 结束-----

        '检查一下是否有出库;
        Dim strTempSQL As String

        '若有出库不可删除！
        strTempSQL = "Select TrkStockItem.TrkStockItemID From TrkStockItem,TrkStock,TrkCargoItem where TrkStockItem.TrkCargoItemID=TrkCargoItem.TrkCargoItemID "
        ' This finds any stock item of this order at the pending-pickup site whose StockItemOutQty
        ' is above zero. A single such row blocks the whole order.
        strTempSQL = strTempSQL & " And TrkStockItem.TrkStockID=TrkStock.TrkStockID And TrkStockItem.StockItemOutQty>0 And TrkCargoItem.OrderBillID=" & lMyOrderBillID
        strTempSQL = strTempSQL & " And TrkStock.StockSiteNo='" & Me.G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShen) & "'"

        Dim rsMyCheck As ADODB.Recordset
        rsMyCheck = Me.G_objService.DB_ExecSelectSQL(strTempSQL, False)
        ' EOF false means something of this order has already been taken out of the pending-pickup
        ' site.
        If rsMyCheck.EOF = False Then '有数据，有出库;
            Me.ErrorMessage = "已经有提货，不可操作!"
            Return False
        End If

        Dim strMySQL As String
        Dim rsMy As ADODB.Recordset


        '获取所有需要自提的数量;
        strMySQL = "Select TrkStockItem.TrkStockItemID,CargoItemQty,CargoItemWT,CargoItemVol From TrkStockItem,TrkStock,TrkCargoItem where TrkStockItem.TrkCargoItemID=TrkCargoItem.TrkCargoItemID "
        ' Every stock item of the order at the pending-pickup site is listed. The cargo item's
        ' full quantity, weight and volume from TrkCargoItem become the amounts moved for that
        ' item.
        strMySQL = strMySQL & " And TrkStockItem.TrkStockID=TrkStock.TrkStockID And TrkCargoItem.OrderBillID=" & lMyOrderBillID
        strMySQL = strMySQL & " And TrkStock.StockSiteNo='" & Me.G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShen) & "'"
        rsMy = Me.G_objService.DB_ExecSelectSQL(strMySQL, False)

        '没有入库数据，返回;
        If rsMy.EOF Then
            ' With no stock at the pending-pickup site there is nothing to move.
            Me.ErrorMessage = "未检索到货物信息！"
            Return False
        End If

        Dim lOneStockItemID As Integer

        While rsMy.EOF = False
            ' SB_MyVal turns the field value into a number before it is used as an id.
            lOneStockItemID = Me.G_objService.SB_MyVal(rsMy.Fields("TrkStockItemID").Value)

            '20190110 入库数量取订单数量
            If MakeStkInStockItemSeft(lOneStockItemID,
                            Me.G_objService.SB_MyVal(rsMy.Fields("CargoItemQty").Value),
                            Me.G_objService.SB_MyVal(rsMy.Fields("CargoItemWT").Value),
                            Me.G_objService.SB_MyVal(rsMy.Fields("CargoItemVol").Value),
                            strMySiteNo, lMyStockType) = False Then
                ' A failed item is only written to the debug log with its ErrorMessage and item
                ' id. The loop goes on and the method still returns True, so some items may be
                ' moved and others not.
                Me.G_objService.Sys_WriteDebug("MakeStkInOrderBillSeft",
                                               Me.ErrorMessage & " TrkStockItemID=" & rsMy.Fields("TrkStockItemID").Value)
            End If

            ' The loop stops at EOF after every listed item has been tried.
            rsMy.MoveNext()
        End While

        '系统日志 开始---
        modSysLog.G_MakeLogTMS(Me.G_objService, modSysLog.SysLogType.Log_TMS_OrderBill, "客户自送入库，入库站点" & strMySiteNo,
                               lMyOrderBillID, -1, -1, -1)
        '系统日志 开始---

        Return True
    End Function

    '生成自送入库;
    '  入库与出库完全相同
    Public Function MakeStkInStockItemSeft(ByVal lMyTrkStockItemID As Integer,
            ByVal dQty As Double, ByVal dWT As Double, ByVal dVol As Double,
            ByVal strMySiteNo As String, ByVal lMyStockType As Integer) As Boolean

        Dim strMySQL As String
        Dim rsMy As Recordset

        ' This reads the site of the header that owns the item, to confirm where the goods come
        ' from.
        strMySQL = "Select TrkStock.StockSiteNo From TrkStockItem,TrkStock where TrkStockItem.TrkStockID=TrkStock.TrkStockID And (TrkStockItem.TrkStockItemID=" & lMyTrkStockItemID & ")"
        rsMy = Me.G_objService.DB_ExecSelectSQL(strMySQL, False)
        If rsMy.EOF = False Then
            ' The stored site code is trimmed by SB_MyTrim before it is compared with the
            ' pending-pickup setting.
            If Me.G_objService.SB_MyTrim(rsMy.Fields("StockSiteNo").Value) <> Me.G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShen) Then
                Me.ErrorMessage = "来源站点必须是客户待提仓!"
                Return False
            End If
        Else
            ' No row means the item id does not exist or has no header.
            Me.ErrorMessage = "数据错误!"
            Return False
        End If

        ' The work is done by the shared out-then-in helper. It writes an out detail on this item,
        ' then an in detail at strMySiteNo with stock type lMyStockType.
        Return SubMakeStkOutStockItemSeft(lMyTrkStockItemID, dQty, dWT, dVol, strMySiteNo, lMyStockType)

    End Function

    '自提或自送入库
    Public Function SubMakeStkInCargoItem(ByVal strMySiteNo As String, ByVal lMyStockType As Integer,
                                          ByVal lMyStkCargoItemID As Integer, ByVal dQty As Double, ByVal dWT As Double, ByVal dVol As Double,
                                          ByVal lMyFromStockDetailID As Integer) As Boolean
        Dim strMySQL As String
        Dim rsMy As ADODB.Recordset
        ' -1 marks ids that have not been resolved yet.
        Dim lMyStkStockID As Integer = -1, lMyStkStockItemID As Integer = -1
        Dim lOrderBillID As Integer
        Dim lMyStkCarGoItemStkID As Integer


        '数据检查及赋值 开始---------
        If dQty = 0 Then
            ' Zero is refused. A negative dQty means "use the default amount" and is resolved
            ' further down.
            Me.ErrorMessage = "入库数量错误！"
            Return False
        End If

        If strMySiteNo.Length = 0 Then
            ' An empty site falls back to the same session parameter used by the other entry
            ' points.
            strMySiteNo = Me.G_objService.LG_GetParaStr(112)
        End If

        If strMySiteNo.Length = 0 Then
            ' With no site from the caller or the session, nothing is created.
            Me.ErrorMessage = "站点不能为空！"
            Return False
        End If

        Dim objStkCargoItem As New Fennoza.AWTruckMain.TrkCargoItem
        ' The cargo item works through the same service object as this instance.
        objStkCargoItem.SetService(Me.G_objService)

        If objStkCargoItem.LoadFromDB(lMyStkCargoItemID) = True Then
            ' The upper bound here is the whole cargo quantity. The tighter bound on the remaining
            ' quantity is applied only when the header already exists.
            If dQty > objStkCargoItem.CargoItemQty Then
                Me.ErrorMessage = "入库数量不能大于货物数量！"
                Return False
            End If

            lOrderBillID = objStkCargoItem.OrderBillID
            lMyStkCarGoItemStkID = objStkCargoItem.TrkCargoItemID

            '仓库不存在，则创建
            strMySQL = "Select TrkStockID From TrkStock Where OrderBillID=" & lOrderBillID & " And StockSiteNo='" & Replace(strMySiteNo, "'", "''") & "'"
            rsMy = Me.G_objService.DB_ExecSelectSQL(strMySQL, False)
            If rsMy.EOF Then
                Dim objStkStock As New Fennoza.AWTruckMain.TrkStock
                objStkStock.SetService(Me.G_objService)

                objStkStock.OrderBillID = lOrderBillID
                objStkStock.StockSiteIdx = 0
                objStkStock.StockSiteNo = strMySiteNo
                ' New headers from this path get site type 0 whatever lMyStockType is.
                ' MakeStkInTransItem instead stores lMyStockType here.
                objStkStock.StockSiteType = 0 '调度站
                objStkStock.StockCompanyNo = ""
                objStkStock.MakingPersonNo = Me.G_objService.LG_GetParaStr(SysGlobalSettings.LG_HESID)
                objStkStock.MakingDate = Now()

                '创建时间即入库时间;
                objStkStock.StockInDate = Now()
                ' The save result is not checked; TrkStockID is read straight after it.
                objStkStock.SaveToDB()

                lMyStkStockID = objStkStock.TrkStockID

                '自送时数量赋值为订单数量;
                If dQty < 0 Then
                    dQty = objStkCargoItem.CargoItemQty
                End If
            Else
                '仓库已经存在
                lMyStkStockID = Me.G_objService.SB_MyVal(rsMy.Fields("TrkStockID").Value)

                '查询已生成订单入库数量;
                strMySQL = "Select SUM((CASE StockDtlInOutType WHEN 0 THEN StockDtlQty ELSE -StockDtlQty END)) AS TotalQty From TrkStockDetail Where TrkStockID=" & lMyStkStockID
                ' TotalQty is the net amount stored for this cargo item under this header: rows
                ' with StockDtlInOutType 0 add and all other rows subtract. For example, in 6 and
                ' out 2 gives 4.
                strMySQL = strMySQL & " And TrkCargoItemID=" & lMyStkCargoItemID
                rsMy = Me.G_objService.DB_ExecSelectSQL(strMySQL, False)

                '数量大于0时，检查是否大于订单剩余数量;
                If dQty > 0 Then
                    If rsMy.EOF = False Then
                        ' Example: CargoItemQty 10 with TotalQty 6 leaves 4. A dQty of 5 is
                        ' refused and 4 is accepted. A zero or negative dQty is replaced by that
                        ' same remainder in the Else branch.
                        If dQty > objStkCargoItem.CargoItemQty - Me.G_objService.SB_MyVal(rsMy.Fields("TotalQty").Value) Then
                            Me.ErrorMessage = "数量超出可入库数量！"
                            Return False
                        End If
                    End If
                Else
                    '数量为小于等于0时，默认为入库剩余数量;
                    dQty = objStkCargoItem.CargoItemQty - Me.G_objService.SB_MyVal(rsMy.Fields("TotalQty").Value)
                End If
            End If

            '仓库存在，检查Item;
            strMySQL = "Select TrkStockItemID From TrkStockItem Where StockItemStkType=" & lMyStockType & " And TrkCargoItemID=" & lMyStkCarGoItemStkID & " And TrkStockID=" & lMyStkStockID
            ' Items are matched on stock type, cargo item and header. One header can therefore
            ' hold separate items for the same cargo under different stock types.
            rsMy = Me.G_objService.DB_ExecSelectSQL(strMySQL, False)
            If rsMy.EOF Then
                Dim objStkItem As New Fennoza.AWTruckMain.TrkStockItem
                objStkItem.SetService(Me.G_objService)
                objStkItem.TrkStockID = lMyStkStockID
                objStkItem.TrkCargoItemID = lMyStkCarGoItemStkID
                objStkItem.StockItemStkType = lMyStockType

                objStkItem.MakingDate = Now()
                objStkItem.MakingPersonNo = Me.G_objService.LG_GetParaStr(SysGlobalSettings.LG_HESID)

                ' The item is saved without quantities. Only the detail written below carries the
                ' amounts.
                objStkItem.SaveToDB()
                lMyStkStockItemID = objStkItem.TrkStockItemID
            Else
                lMyStkStockItemID = Me.G_objService.SB_MyVal(rsMy.Fields("TrkStockItemID").Value)
            End If

            ' After defaulting, a value of zero or less means everything has already been stored.
            ' This check comes after the item row is found or created, so that row stays in place.
            If dQty <= 0 Then
                Me.ErrorMessage = "入库已完成，不可操作！"
                Return False
            End If

            '重量赋值;
            If dWT < 0 And objStkCargoItem.CargoItemQty > 0 Then
                ' The weight is the cargo weight in proportion to the quantity. Example:
                ' CargoItemWT 500, CargoItemQty 10, dQty 4 gives 200. The CargoItemQty > 0 guard
                ' prevents a division by zero; without it the weight falls to 0 below.
                dWT = objStkCargoItem.CargoItemWT * dQty / objStkCargoItem.CargoItemQty
            End If
            If dWT < 0 Then
                ' A weight still negative after the proportional step is stored as 0.
                dWT = 0
            End If

            '体积赋值;
            If dVol < 0 And objStkCargoItem.CargoItemQty > 0 Then
                ' Same proportional rule for volume. Example: CargoItemVol 2, CargoItemQty 10,
                ' dQty 4 gives 0.8.
                dVol = objStkCargoItem.CargoItemVol * dQty / objStkCargoItem.CargoItemQty
            End If
            If dVol < 0 Then
                dVol = 0
            End If

            '创建入库Detail;
            If dQty <= 0 Then
                Me.ErrorMessage = "入库数量不能为空！"
                Return False
            End If


            '创建入库明细
            Dim objStkStockDetail As New Fennoza.AWTruckMain.TrkStockDetail
            objStkStockDetail.SetService(Me.G_objService)
            ' A TrkTransItemID of -1 marks this detail as not coming from a transport item. The
            ' cancel code uses TrkTransItemID > 0 to tell transport arrivals apart from
            ' self-delivery or self-pickup entries.
            objStkStockDetail.TrkTransItemID = -1
            objStkStockDetail.TrkCargoItemID = lMyStkCarGoItemStkID
            objStkStockDetail.TrkStockItemID = lMyStkStockItemID
            objStkStockDetail.TrkStockID = lMyStkStockID

            objStkStockDetail.StockDtlInOutType = SysStkDetailInOutTypeConstants.emStkDtlInType '入库;
            objStkStockDetail.StockDtlType = lMyStockType

            ' This is not a conversion; only MakeStkChgStockItem writes the YES flag.
            objStkStockDetail.StockCvtFlag = SysStkCvtFlagConstants.Stk_CVT_FLAG_NO

            ' The amounts stored are the values after defaulting and proportional scaling above.
            objStkStockDetail.StockDtlQty = dQty
            objStkStockDetail.StockDtlWT = dWT
            objStkStockDetail.StockDtlVol = dVol

            objStkStockDetail.MakingDate = Now()
            ' After the maker fields, FromStockDetailID links this in detail to the out detail
            ' that fed it. SubMakeStkInStockDetailSeftCancel follows that link to delete both. The
            ' result of the detail save is returned as the method's result.
            objStkStockDetail.MakingPersonNo = Me.G_objService.LG_GetParaStr(SysGlobalSettings.LG_HESID)

            '自提出库数量;
            objStkStockDetail.FromStockDetailID = lMyFromStockDetailID

            '入库
            Return objStkStockDetail.SaveToDB()
            '明细删除
            '   19.12.09不删除Detail; 
            '   1、自送、自提入库不弃审
            '   2、库存盘点调整清除
        Else
            ' The cargo item id could not be loaded.
            Me.ErrorMessage = "装载CargoItem数据错误!"
            Return False
        End If

    End Function

    '生成明细EmptyCarBills
    Public Function MakeStkInCarBill(ByVal strMySiteNo As String, ByVal lMyStockType As Integer,
                                     ByVal lMyTrkCarBillID As Integer, ByVal lOpType As Integer) As Boolean
        If strMySiteNo.Length = 0 Then
            ' An empty site falls back to the session parameter, as in the other entry points.
            strMySiteNo = Me.G_objService.LG_GetParaStr(112)
        End If

        If strMySiteNo.Length = 0 Then
            ' Without a site no transport bill is processed.
            Me.ErrorMessage = "站点不能为空！"
            Return False
        End If

        Dim objStkCarBill As New Fennoza.AWTruckMain.TrkCarBill
        objStkCarBill.SetService(Me.G_objService)

        ' The car bill is loaded only to confirm it exists; none of its fields are read
        ' afterwards.
        If objStkCarBill.LoadFromDB(lMyTrkCarBillID) = True Then
            '检查待卸车订单;
            Dim strMySQL As String
            Dim rsMy As ADODB.Recordset

            '检查待卸车订单;
            strMySQL = "Select Distinct TrkTransBill.TrkTransBillID From TrkTransBill,SvcOrderBill,TrkStock Where TrkTransBill.OrderBillID=SvcOrderBill.OrderBillID"
            ' This selects the distinct transport bills on this car whose order already has at
            ' least one stock header, through the join to TrkStock.
            strMySQL = strMySQL & " And SvcOrderBill.OrderBillID=TrkStock.OrderBillID And (TrkTransBill.TrkCarBillID=" & lMyTrkCarBillID & ")"

            '入库不检查卸货站点;
            '出库不检查卸货站点;
            If lOpType = Fennoza.AWTruckMain.TrkStock.SysStkInType.Stk_InType_Common Then
                ' Only the common in-type limits the match to headers at strMySiteNo; any other
                ' lOpType accepts headers at any site.
                strMySQL = strMySQL & " And TrkStock.StockSiteNo='" & Replace(strMySiteNo, "'", "''") & "'"
            End If

            rsMy = Me.G_objService.DB_ExecSelectSQL(strMySQL, False)

            While rsMy.EOF = False
                ' Each transport bill is handled by MakeStkInTransBill. A failure is written to
                ' the debug log and the loop continues.
                If MakeStkInTransBill(strMySiteNo, lMyStockType, rsMy.Fields("TrkTransBillID").Value) = False Then
                    Me.G_objService.Sys_WriteDebug("MakeStkInCarBill",
                                                   Me.ErrorMessage & " TrkCarBillID=" & lMyTrkCarBillID)
                End If

                rsMy.MoveNext()
            End While

            ' Returns True once the car bill has loaded, even if every transport bill failed.
            Return True
        Else
            ' The car bill id could not be loaded.
            Me.ErrorMessage = "装载TransItem数据错误!"
            Return False
        End If

    End Function

    '获取一个待卸货运单，生成入库
    Public Function MakeStkInTransBill(ByVal strMySiteNo As String, ByVal lMyStockType As Integer,
                                     ByVal lMyTrkTransBillID As Integer) As Boolean
        Dim objStkTransBill As New Fennoza.AWTruckMain.TrkTransBill
        objStkTransBill.SetService(Me.G_objService)

        ' If the transport bill does not load, the method returns False below.
        If objStkTransBill.LoadFromDB(lMyTrkTransBillID) = True Then
            Dim strMySQL As String
            Dim rsMy As ADODB.Recordset

            ' Only transport items with quantity still in transit are listed (TransItemQty minus
            ' TransArriQty above zero). The order's SubDepNo is read as a possible default site.
            strMySQL = "Select TrkTransItemID,SubDepNo From TrkTransItem,TrkTransBill,SvcOrderBill Where (TransItemQty-TransArriQty)>0 And TrkTransItem.TrkTransBillID=" & lMyTrkTransBillID
            strMySQL = strMySQL & " And TrkTransItem.TrkTransBillID=TrkTransBill.TrkTransBillID And TrkTransBill.OrderBillID=SvcOrderBill.OrderBillID"

            rsMy = Me.G_objService.DB_ExecSelectSQL(strMySQL, False)

            If rsMy.EOF Then
                ' Nothing is left in transit on this bill.
                Me.ErrorMessage = "订单都已经卸车!"
                Return False
            End If

            If strMySiteNo.Length = 0 Then
                ' An empty site takes the first row's SubDepNo. Every row shares this bill's
                ' single OrderBillID, so any row gives the same value.
                strMySiteNo = Me.G_objService.SB_MyTrim(rsMy.Fields("SubDepNo").Value)
            End If

            If strMySiteNo.Length = 0 Then
                ' Neither the caller nor the order gave a site.
                Me.ErrorMessage = "站点不能为空！"
                Return False
            End If

            '自动生成入库时，不分好坏;
            While rsMy.EOF = False
                ' The -1 amounts tell MakeStkInTransItem to store the whole in-transit quantity
                ' with proportional weight and volume. The bad and small amounts are passed as
                ' zeros.
                If MakeStkInTransItem(strMySiteNo, lMyStockType,
                                      rsMy.Fields("TrkTransItemID").Value, -1, -1, -1,
                                      0, 0, 0, 0, 0, 0) = False Then
                    ' A failed item is written to the debug log and the remaining items are still
                    ' processed.
                    Me.G_objService.Sys_WriteDebug("MakeStkInTransBill",
                                                   Me.ErrorMessage & " TransBillID=" & lMyTrkTransBillID)
                End If

                ' The loop ends at EOF after every in-transit item has been tried.
                rsMy.MoveNext()
            End While
            ' Returns True even when some or all items failed.
            Return True
        Else
            Me.ErrorMessage = "装载TransItem数据错误!"
            Return False
        End If

    End Function

    '生成自动入库：针对一条TransItem，入库数量=在途数量;
    Public Function MakeStkInTransItem(ByVal strMySiteNo As String, ByVal lMyStockType As Integer,
                                     ByVal lMyTrkTransItemID As Integer,
                                     ByVal dQty As Double, ByVal dWT As Double, ByVal dVol As Double,
                                     Optional ByVal BadQty As Double = 0, Optional ByVal BadWT As Double = 0, Optional ByVal BadVol As Double = 0,
                                     Optional ByVal SmallQty As Decimal = 0, Optional ByVal SmallWT As Decimal = 0, Optional ByVal SmallVol As Decimal = 0) As Boolean
        Dim strMySQL As String
        Dim rsMy As ADODB.Recordset
        Dim lMyStkStockID, lMyStkStockItemID As Integer
        Dim lOrderBillID As Integer


        ' Zero is refused. A negative dQty means "store the whole in-transit amount" and is
        ' resolved below.
        If dQty = 0 Then
            Me.ErrorMessage = "入库数量错误！"
            Return False
        End If

        If strMySiteNo.Length = 0 Then
            ' An empty site falls back to the session parameter.
            strMySiteNo = Me.G_objService.LG_GetParaStr(112)
        End If

        If strMySiteNo.Length = 0 Then
            ' Without a site nothing is created.
            Me.ErrorMessage = "站点不能为空！"
            Return False
        End If

        Dim objStkTransItem As New Fennoza.AWTruckMain.TrkTransItem
        objStkTransItem.SetService(Me.G_objService)

        If objStkTransItem.LoadFromDB(lMyTrkTransItemID) = True Then
            ' The first bound is the total transported quantity.
            If dQty > objStkTransItem.TransItemQty Then
                Me.ErrorMessage = "入库数量不能大于运输数量！"
                Return False
            End If

            Dim dYiTouQty As Decimal
            ' The in-transit remainder is rounded to four decimal places before the comparison.
            ' Example: TransItemQty 10 and TransArriQty 7 give 3.0000, so dQty 3 passes and 3.5 is
            ' refused.
            dYiTouQty = Format(objStkTransItem.TransItemQty - objStkTransItem.TransArriQty, "0.0000")
            If dQty > dYiTouQty Then
                Me.ErrorMessage = "入库数量不能大于在途数量！"
                Return False
            End If

            '自动生成入库时，所有良品;
            strMySQL = "Select TrkCargoItem.OrderBillID,TrkCargoItem.TrkCargoItemID,CargoItemPerWT,CargoItemPerVol,SvcOrderBill.ClassNo,SvcOrderBill.SubDepNo From TrkCargoItem,SvcOrderBill Where TrkCargoItem.OrderBillID=SvcOrderBill.OrderBillID And TrkCargoItemID=" & objStkTransItem.TrkCargoItemID
            ' The join confirms the cargo item belongs to an order. Only OrderBillID and
            ' TrkCargoItemID are used further on.
            rsMy = Me.G_objService.DB_ExecSelectSQL(strMySQL, False)

            If rsMy.EOF Then
                ' The cargo item has no matching order.
                Me.ErrorMessage = "未找到对应订单，数据错误!"
                Return False
            End If

            '自动生成入库数量小于0时，则生成入库为总数;
            If dQty < 0 Then
                ' The default is the in-transit difference, taken directly rather than from the
                ' rounded value.
                dQty = objStkTransItem.TransItemQty - objStkTransItem.TransArriQty
            End If

            ' The order id is used to find or create the header and for the log entry.
            lOrderBillID = Me.G_objService.SB_MyVal(rsMy.Fields("OrderBillID").Value)
            Dim lCargoID As Integer = Me.G_objService.SB_MyVal(rsMy.Fields("TrkCargoItemID").Value)

            '创建仓库
            lMyStkStockID = -1
            ' Both ids start unresolved and are filled from a lookup or a new row.
            lMyStkStockItemID = -1

            ' Unlike SubMakeStkInCargoItem, this lookup also matches StockSiteType to
            ' lMyStockType. The same order and site can therefore get one header per stock type.
            strMySQL = "Select TrkStockID From TrkStock Where OrderBillID=" & lOrderBillID & " And StockSiteNo='" & Replace(strMySiteNo, "'", "''") & "' And StockSiteType=" & lMyStockType


            rsMy = Me.G_objService.DB_ExecSelectSQL(strMySQL, False)
            If rsMy.EOF Then
                Dim objStkStock As New Fennoza.AWTruckMain.TrkStock
                objStkStock.SetService(Me.G_objService)

                objStkStock.OrderBillID = lOrderBillID
                objStkStock.StockSiteIdx = 0
                objStkStock.StockSiteNo = strMySiteNo
                objStkStock.StockSiteType = lMyStockType
                objStkStock.StockCompanyNo = ""
                objStkStock.MakingPersonNo = Me.G_objService.LG_GetParaStr(SysGlobalSettings.LG_HESID)

                objStkStock.MakingDate = Now()

                '创建时间即入库时间;
                objStkStock.StockInDate = Now()
                ' The save result is not checked; TrkStockID is read straight after it.
                objStkStock.SaveToDB()

                lMyStkStockID = objStkStock.TrkStockID

            Else
                lMyStkStockID = Me.G_objService.SB_MyVal(rsMy.Fields("TrkStockID").Value)
            End If

            '创建Item
            strMySQL = "Select TrkStockItemID From TrkStockItem Where StockItemStkType=" & lMyStockType & " And TrkCargoItemID=" & lCargoID & " And TrkStockID=" & lMyStkStockID
            ' The item is matched on stock type, cargo item and the header just resolved.
            rsMy = Me.G_objService.DB_ExecSelectSQL(strMySQL, False)
            If rsMy.EOF Then
                Dim objStkItem As New Fennoza.AWTruckMain.TrkStockItem
                objStkItem.SetService(Me.G_objService)
                objStkItem.TrkStockID = lMyStkStockID
                objStkItem.TrkCargoItemID = lCargoID
                objStkItem.StockItemStkType = lMyStockType

                objStkItem.MakingDate = Now()
                objStkItem.MakingPersonNo = Me.G_objService.LG_GetParaStr(SysGlobalSettings.LG_HESID)

                ' The new item carries no quantities; the detail below holds the amounts.
                objStkItem.SaveToDB()
                lMyStkStockItemID = objStkItem.TrkStockItemID
            Else
                lMyStkStockItemID = Me.G_objService.SB_MyVal(rsMy.Fields("TrkStockItemID").Value)
            End If

            '重量赋值;
            If dWT < 0 And objStkTransItem.TransItemQty > 0 Then
                ' The weight is the transport item's weight in proportion to the quantity.
                ' Example: TransItemWT 300, TransItemQty 6, dQty 2 gives 100.
                dWT = objStkTransItem.TransItemWT * dQty / objStkTransItem.TransItemQty
            End If
            If dWT < 0 Then
                dWT = 0
            End If

            '体积赋值;
            If dVol < 0 And objStkTransItem.TransItemQty > 0 Then
                ' Same rule for volume. Example: TransItemVol 3, TransItemQty 6, dQty 2 gives 1.
                dVol = objStkTransItem.TransItemVol * dQty / objStkTransItem.TransItemQty
            End If
            If dVol < 0 Then
                dVol = 0
            End If

            '创建入库Detail;
            If dQty <= 0 Then
                ' This can only trigger when dQty was defaulted from an in-transit difference of
                ' zero or less.
                Me.ErrorMessage = "入库数量为空！"
                Return False
            End If

            '已分好坏，创建不好;
            Dim objStkStockDetail As New Fennoza.AWTruckMain.TrkStockDetail
            objStkStockDetail.SetService(Me.G_objService)
            ' Recording the transport item marks this as an arrival. Both transport cancel methods
            ' find their details through this id.
            objStkStockDetail.TrkTransItemID = lMyTrkTransItemID
            objStkStockDetail.TrkCargoItemID = lCargoID
            objStkStockDetail.TrkStockItemID = lMyStkStockItemID
            objStkStockDetail.TrkStockID = lMyStkStockID

            objStkStockDetail.StockDtlInOutType = SysStkDetailInOutTypeConstants.emStkDtlInType '入库;
            objStkStockDetail.StockDtlType = lMyStockType

            ' This is not a conversion.
            objStkStockDetail.StockCvtFlag = SysStkCvtFlagConstants.Stk_CVT_FLAG_NO

            objStkStockDetail.StockDtlQty = dQty
            objStkStockDetail.StockDtlWT = dWT
            objStkStockDetail.StockDtlVol = dVol

            objStkStockDetail.MakingDate = Now()
            objStkStockDetail.MakingPersonNo = Me.G_objService.LG_GetParaStr(SysGlobalSettings.LG_HESID)

            '好坏件;
            objStkStockDetail.StockDtlBadQty = BadQty
            ' The bad and small amounts are stored as passed in. The automatic path through
            ' MakeStkInTransBill passes zeros.
            objStkStockDetail.StockDtlBadWT = BadWT
            objStkStockDetail.StockDtlBadVol = BadVol
            objStkStockDetail.StickDtlSmallQty = SmallQty
            objStkStockDetail.StockDtlSmallWT = SmallWT
            objStkStockDetail.StockDtlSmallVol = SmallVol

            ' After a successful save, the site's display name is read for the log text. The log
            ' also records the order, the car bill id from modTMS.SubGetTransItemCarBillID, and
            ' the transport bill id.
            If objStkStockDetail.SaveToDB Then
                strMySQL = "select SiteNameC  from MTSite where SiteNo ='" & Replace(strMySiteNo, "'", "''") & "'"
                rsMy = Me.G_objService.DB_ExecSelectSQL(strMySQL, False)
                '系统日志 开始---
                modSysLog.G_MakeLogTMS(Me.G_objService, modSysLog.SysLogType.Log_TMS_OrderBill, "运单货物到达入库，入库站点" & Me.G_objService.SB_MyTrim(rsMy.Fields("SiteNameC").Value) & "件：" & dQty & ",重量：" & dWT,
                                       lOrderBillID, modTMS.SubGetTransItemCarBillID(Me.G_objService, lMyTrkTransItemID), -1, objStkTransItem.TrkTransBillID)
                '系统日志 开始---
                Return True
            Else
                ' The detail's own error text is appended to the message.
                Me.ErrorMessage = "保存数据错误!" & objStkStockDetail.ErrorMessage
                Return False
            End If

        Else
            ' The transport item id could not be loaded.
            Me.ErrorMessage = "装载TransItem数据错误!"
            Return False
        End If
    End Function

    ''' <summary>
    ''' Removes the arrival in details of a whole transport bill at one site, after checking that
    ''' nothing has been taken out. It then writes a log entry and sets the order's status with a
    ''' direct UPDATE.
    ''' </summary>
    Public Function MakeStkInTransBillCancel(ByVal lMyStkTransBillID As Integer) As Boolean

        ' Ids below 1 are refused before any query runs.
        If lMyStkTransBillID < 1 Then
            Me.ErrorMessage = "ID错误！"
            Return False
        End If

        Dim strSQLCJE As String
        strSQLCJE = ""
        ' The query looks for this bill's car bill with CarAirSeaType 1 and a non-empty
        ' CarBillCode. Any such row blocks cancellation, and the message says the bill must first
        ' be withdrawn.
        strSQLCJE += vbCrLf & "Select"
        strSQLCJE += vbCrLf & vbTab & "TrkCarBill.TrkCarBillID"
        strSQLCJE += vbCrLf & "From "
        strSQLCJE += vbCrLf & vbTab & "TrkTransBill Inner Join TrkCarBill On TrkTransBill.TrkCarBillID = TrkCarBill.TrkCarBillID"
        strSQLCJE += vbCrLf & "Where "
        strSQLCJE += vbCrLf & vbTab & "TrkTransBill.TrkTransBillID=" & lMyStkTransBillID
        strSQLCJE += vbCrLf & vbTab & "And CarAirSeaType=1"
        strSQLCJE += vbCrLf & vbTab & "And CarBillCode<>''"
        ' This check uses the DataTable form of the select, so it counts rows instead of testing
        ' EOF.
        Dim rsCJE As DataTable = Me.G_objService.DB_ExecSelectSQLTable(strSQLCJE, False)
        If rsCJE.Rows.Count > 0 Then
            Me.ErrorMessage = "运单已推送至远拓，前先弃审运单！！"
            Return False
        End If

        Dim objStkTransBill As New Fennoza.AWTruckMain.TrkTransBill
        Dim strSiteNo As String = ""
        objStkTransBill.SetService(Me.G_objService)
        ' If the load fails, False is returned without setting ErrorMessage.
        If objStkTransBill.LoadFromDB(lMyStkTransBillID) = True Then
            '检查站点，必须一样;
            Dim strSQL As String
            strSQL = "Select TrkStockDetail.TrkStockDetailID,TrkStock.StockSiteNo,TrkTransItem.TransArriQty,(TrkStockItem.StockItemInQty-TrkStockItem.StockItemOutQty) AS StkQty From TrkStockItem,TrkStock,TrkStockDetail,TrkTransItem Where TrkStockItem.TrkStockID=TrkStock.TrkStockID "
            ' For each in detail (type 0) linked to any transport item of this bill, this reads
            ' the header's site, the item's arrived quantity and the current balance of its stock
            ' item.
            strSQL = strSQL & " And TrkStockItem.TrkStockItemID=TrkStockDetail.TrkStockItemID And TrkStockDetail.TrkTransItemID=TrkTransItem.TrkTransItemID And TrkStockDetail.StockDtlInOutType=0 And (TrkTransItem.TrkTransBillID=" & lMyStkTransBillID & ")"

            Dim rsMy As ADODB.Recordset
            rsMy = New Recordset
            rsMy = Me.G_objService.DB_ExecSelectSQL(strSQL, False)

            If rsMy.EOF = False Then
                ' The first row's site is the reference for the check below.
                strSiteNo = Me.G_objService.SB_MyTrim(rsMy.Fields("StockSiteNo").Value)
            Else
                Me.ErrorMessage = "未入库，不可操作！"
                Return False
            End If

            '检查出库数;
            While rsMy.EOF = False

                ' All details must be at one site; for mixed sites the per-item cancel has to be
                ' used.
                If strSiteNo <> Me.G_objService.SB_MyTrim(rsMy.Fields("StockSiteNo").Value) Then
                    Me.ErrorMessage = "订单在多个站点卸货，请从明细进行操作！"
                    Return False
                End If

                ' If the arrived quantity exceeds what is still in stock, some of it has left.
                ' Example: TransArriQty 5 with StkQty 3 blocks the cancel.
                If Me.G_objService.SB_MyVal(rsMy.Fields("TransArriQty").Value) > Me.G_objService.SB_MyVal(rsMy.Fields("StkQty").Value) Then
                    Me.ErrorMessage = "订单货物已有出库，不可操作！"
                    Return False
                End If

                rsMy.MoveNext()
            End While

            ' Deletion is a second pass, so nothing is deleted unless every row passed the checks
            ' above.
            rsMy.MoveFirst()

            Dim objTrkStockDetail As New Fennoza.AWTruckMain.TrkStockDetail
            objTrkStockDetail.SetService(G_objService)
            '删除Detail
            While rsMy.EOF = False
                ' A failed delete is only logged and the loop continues. After the loop the
                ' order's StatusOrderBillType is written by a direct UPDATE and True is returned.
                If objTrkStockDetail.Delete(G_objService.SB_MyVal(rsMy.Fields("TrkStockDetailID").Value)) = False Then
                    Me.G_objService.Sys_WriteDebug("MakeStkInTransBillCancel",
                                                       objTrkStockDetail.ErrorMessage & " TrkStockDetailID=" & Me.G_objService.SB_MyVal(rsMy.Fields("TrkStockDetailID").Value))
                End If

                rsMy.MoveNext()
            End While

            '系统日志 开始---
            modSysLog.G_MakeLogTMS(Me.G_objService, modSysLog.SysLogType.Log_TMS_OrderBill, "订单取消到达入库,件=" & objStkTransBill.TransBillQty & " 重=" & objStkTransBill.TransBillWT & " 体=" & objStkTransBill.TransBillVol,
                                   objStkTransBill.OrderBillID, objStkTransBill.TrkCarBillID, -1, -1)
            '系统日志 开始---
            Me.G_objService.DB_ExecUpdateSQL("UpDate SvcOrderBill Set StatusOrderBillType=50 Where OrderBillID=" & objStkTransBill.OrderBillID, False)
            ' Returns True even when some detail deletes failed.
            Return True
        Else
            ' Reached only when the transport bill id cannot be loaded.
            Return False
        End If


    End Function

    ''' <summary>
    ''' Removes the arrival in details of one transport item, using the same checks as the
    ''' whole-bill cancel. Unlike that method, it does not write the order's status.
    ''' </summary>
    Public Function MakeStkInTransItemCancel(ByVal lMyStkTransItemID As Integer) As Boolean

        ' Ids below 1 are refused.
        If lMyStkTransItemID < 1 Then
            Me.ErrorMessage = "ID错误！"
            Return False
        End If

        Dim objStkTransItem As New Fennoza.AWTruckMain.TrkTransItem
        objStkTransItem.SetService(G_objService)

        '检查站点，必须一样;
        Dim strSiteNo As String = ""
        ' Filled from the first row's stock item balance and compared once with TransArriQty
        ' below.
        Dim dTotalStkInOutQty As Decimal = 0
        Dim lOrderBillID As Integer = -1
        '已经对应入库，不可取消
        If objStkTransItem.LoadFromDB(lMyStkTransItemID) = True Then
            Dim strSQL As String
            strSQL = "Select TrkStock.OrderBillID,TrkStockDetail.TrkStockDetailID,TrkStock.StockSiteNo,(TrkStockItem.StockItemInQty-TrkStockItem.StockItemOutQty) AS StkQty From TrkStockItem,TrkStock,TrkStockDetail Where TrkStockItem.TrkStockID=TrkStock.TrkStockID "
            ' This selects every in detail (type 0) that points at this transport item, with the
            ' header's order, its site and the item's current balance.
            strSQL = strSQL & " And TrkStockItem.TrkStockItemID=TrkStockDetail.TrkStockItemID And TrkStockDetail.StockDtlInOutType=0 And (TrkStockDetail.TrkTransItemID=" & lMyStkTransItemID & ")"

            Dim rsMy As ADODB.Recordset
            rsMy = New Recordset

            ' A static, read-only cursor is opened, so the scan can be rewound with MoveFirst
            ' before the deletes.
            Me.G_objService.DB_GetRecordSet(rsMy, strSQL, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, -1)

            If rsMy.EOF = False Then
                strSiteNo = Me.G_objService.SB_MyTrim(rsMy.Fields("StockSiteNo").Value)
                ' Only the first row's StkQty is used for the outbound check.
                dTotalStkInOutQty = Me.G_objService.SB_MyVal(rsMy.Fields("StkQty").Value)
                lOrderBillID = Me.G_objService.SB_MyVal(rsMy.Fields("OrderBillID").Value)
            Else
                Me.ErrorMessage = "未入库，不可操作！"
                Return False
            End If

            '检查出库数;
            While rsMy.EOF = False
                ' Details at different sites send the user to the per-detail path.
                If strSiteNo <> Me.G_objService.SB_MyTrim(rsMy.Fields("StockSiteNo").Value) Then
                    Me.ErrorMessage = "货物在多个站点卸货，请从明细进行操作！"
                    Return False
                End If

                rsMy.MoveNext()
            End While

            ' Example: TransArriQty 8 with a balance of 5 means 3 have left, so the cancel is
            ' refused.
            If objStkTransItem.TransArriQty > dTotalStkInOutQty Then
                Me.ErrorMessage = "货物已有出库，不可操作！"
                Return False
            End If
            ' The checks are done; the same rows are now walked again to delete.
            rsMy.MoveFirst()


            Dim objTrkStockDetail As New Fennoza.AWTruckMain.TrkStockDetail
            objTrkStockDetail.SetService(Me.G_objService)
            '删除Detail
            While rsMy.EOF = False
                ' A failed delete is written to the debug log and the loop continues. The method
                ' still returns True.
                If objTrkStockDetail.Delete(Me.G_objService.SB_MyVal(rsMy.Fields("TrkStockDetailID").Value)) = False Then
                    Me.G_objService.Sys_WriteDebug("MakeStkInTransItemCancel",
                                                       objTrkStockDetail.ErrorMessage & " TrkStockDetailID=" & Me.G_objService.SB_MyVal(rsMy.Fields("TrkStockDetailID").Value))
                End If

                rsMy.MoveNext()
            End While

            '系统日志 开始---
            modSysLog.G_MakeLogTMS(Me.G_objService, modSysLog.SysLogType.Log_TMS_OrderBill, "货物取消配载,件=" & objStkTransItem.TransItemQty & " 重=" & objStkTransItem.TransItemWT & " 体=" & objStkTransItem.TransItemVol,
                                   lOrderBillID, modTMS.SubGetTransItemCarBillID(Me.G_objService, lMyStkTransItemID), -1, -1)
            '系统日志 开始---

            Return True
        Else
            ' The transport item id could not be loaded.
            Return False
        End If

    End Function

    ''' <summary>
    ''' Recomputes a header's in, out, bad-in and small totals from its TrkStockItem rows, then has
    ''' the order recompute its own totals.
    ''' </summary>
    Public Sub MakeTotal(ByVal lMyTrkStockID As Integer)
        ' Ids below 1 are ignored without any message.
        If lMyTrkStockID < 1 Then
            Return
        End If

        Dim objStkStock As New Fennoza.AWTruckMain.TrkStock
        objStkStock.SetService(Me.G_objService)

        Dim strSQL As String = ""

        ' The header is loaded so its OrderBillID is known once the update is done.
        If objStkStock.LoadFromDB(lMyTrkStockID) = True Then
            strSQL = "Update TrkStock Set "

            ' Each column is set from a SUM over this header's item rows. ISNULL turns an empty
            ' set into 0, so a header with no items gets zero totals.
            strSQL = strSQL & "StockInQty=(Select ISNULL(SUM(StockItemInQty),0) From TrkStockItem Where TrkStockItem.TrkStockID=" & lMyTrkStockID & "),"
            strSQL = strSQL & "StockInWT=(Select ISNULL(SUM(StockItemInWT),0) From TrkStockItem Where TrkStockItem.TrkStockID=" & lMyTrkStockID & "),"
            strSQL = strSQL & "StockInVol=(Select ISNULL(SUM(StockItemInVol),0) From TrkStockItem Where TrkStockItem.TrkStockID=" & lMyTrkStockID & "),"

            strSQL = strSQL & "StockOutQty=(Select ISNULL(SUM(StockItemOutQty),0) From TrkStockItem Where TrkStockItem.TrkStockID=" & lMyTrkStockID & "),"
            strSQL = strSQL & "StockOutWT=(Select ISNULL(SUM(StockItemOutWT),0) From TrkStockItem Where TrkStockItem.TrkStockID=" & lMyTrkStockID & "),"
            strSQL = strSQL & "StockOutVol=(Select ISNULL(SUM(StockItemOutVol),0) From TrkStockItem Where TrkStockItem.TrkStockID=" & lMyTrkStockID & "),"

            ' Bad-in totals are summed from the item-level bad-in columns.
            strSQL = strSQL & "StockBadInQty=(Select ISNULL(SUM(StockItemBadInQty),0) From TrkStockItem Where TrkStockItem.TrkStockID=" & lMyTrkStockID & "),"
            strSQL = strSQL & "StockBadInWT=(Select ISNULL(SUM(StockItemBadInQWT),0) From TrkStockItem Where TrkStockItem.TrkStockID=" & lMyTrkStockID & "),"
            strSQL = strSQL & "StockBadInVol=(Select ISNULL(SUM(StockItemBadInVol),0) From TrkStockItem Where TrkStockItem.TrkStockID=" & lMyTrkStockID & "),"

            ' Small-piece totals are summed last; the final assignment has no trailing comma, and
            ' the WHERE clause follows.
            strSQL = strSQL & "StockSmallQty=(Select ISNULL(SUM(StockItemSmallQty),0) From TrkStockItem Where TrkStockItem.TrkStockID=" & lMyTrkStockID & "),"
            strSQL = strSQL & "StockSmallWT=(Select ISNULL(SUM(StockItemSmallWT),0) From TrkStockItem Where TrkStockItem.TrkStockID=" & lMyTrkStockID & "),"
            strSQL = strSQL & "StockSmallVol=(Select ISNULL(SUM(StockItemSmallVol),0) From TrkStockItem Where TrkStockItem.TrkStockID=" & lMyTrkStockID & ")"

            strSQL = strSQL & " Where TrkStockID=" & lMyTrkStockID
            Me.G_objService.DB_ExecUpdateSQL(strSQL, False)

            ' Order totals are recomputed only after the header update, so the order sees the new
            ' header figures; headers without an order are skipped.
            If objStkStock.OrderBillID > 0 Then
                Dim objStkOrderBill As New Fennoza.AWTruckMain.TrkOrderBill
                objStkOrderBill.SetService(Me.G_objService)
                objStkOrderBill.MakeTotal(objStkStock.OrderBillID)
            End If

        End If

    End Sub

    '功能:转换库存
    '入库detail, 出库detail, 一定有出库的;
    Public Function MakeStkChgStockItem(ByVal lMyTrkStockItemID As Integer, ByVal lNewStkType As Integer, ByVal dQty As Double, ByVal dWT As Double, ByVal dVol As Double) As Integer
        ' Returns -1 on success and 0 on failure; most failure paths set ErrorMessage first. Zero
        ' is refused, while negative and small values are defaulted below.
        If dQty = 0 Then
            Me.ErrorMessage = "数量错误！"
            Return 0
        End If

        Dim objStkItem As New Fennoza.AWTruckMain.TrkStockItem
        objStkItem.SetService(Me.G_objService)

        If objStkItem.LoadFromDB(lMyTrkStockItemID) Then
            ' An item with no balance has nothing to convert.
            If objStkItem.StockItemInQty - objStkItem.StockItemOutQty = 0 Then
                Me.ErrorMessage = "无库存数量！"
                Return 0
            End If

            '转换数量不能大于库存数量;
            If dQty > objStkItem.StockItemInQty - objStkItem.StockItemOutQty Then
                Me.ErrorMessage = "转换数量错误！"
                Return 0
            End If

            ' Converting to the item's current type is refused.
            If objStkItem.StockItemStkType = lNewStkType Then
                Me.ErrorMessage = "仓库类型错误！"
                Return 0
            End If

            '参数检查与赋值;
            If dQty < 1 Then
                ' Any dQty below 1, including negatives and fractions such as 0.5, becomes the
                ' full balance. Example: with a balance of 6, a dQty of -1 becomes 6.
                dQty = objStkItem.StockItemInQty - objStkItem.StockItemOutQty
            End If

            If dWT < 0 And objStkItem.StockItemInQty > 0 Then
                ' The weight is scaled from the item's in totals. Example: StockItemInWT 400,
                ' StockItemInQty 10, dQty 6 gives 240. Volume uses the same rule.
                dWT = objStkItem.StockItemInWT * dQty / objStkItem.StockItemInQty
            End If

            If dVol < 0 And objStkItem.StockItemInQty > 0 Then
                dVol = objStkItem.StockItemInVol * dQty / objStkItem.StockItemInQty
            End If

            '生成入库、出库数据;
            If dQty <= 0 Then
                Me.ErrorMessage = "入库数量不能为空！"
                Return 0
            End If

            Dim objStkDtl As New Fennoza.AWTruckMain.TrkStockDetail
            objStkDtl.SetService(Me.G_objService)
            objStkDtl.TrkTransItemID = -1
            objStkDtl.TrkCargoItemID = objStkItem.TrkCargoItemID
            objStkDtl.TrkStockItemID = objStkItem.TrkStockItemID
            objStkDtl.TrkStockID = objStkItem.TrkStockID

            ' The first half of the pair is an out detail on the source item, of the item's
            ' current type, with the conversion flag set.
            objStkDtl.StockDtlInOutType = SysStkDetailInOutTypeConstants.emStkDtlOutType '出库;
            objStkDtl.StockDtlType = objStkItem.StockItemStkType

            objStkDtl.StockCvtFlag = SysStkCvtFlagConstants.Stk_CVT_FLAG_YES


            objStkDtl.StockDtlQty = dQty
            objStkDtl.StockDtlWT = dWT
            objStkDtl.StockDtlVol = dVol

            objStkDtl.MakingDate = Now()
            objStkDtl.MakingPersonNo = Me.G_objService.LG_GetParaStr(SysGlobalSettings.LG_HESID)

            ' If the out detail fails to save, nothing else is written.
            If Not objStkDtl.SaveToDB() Then
                Me.ErrorMessage = objStkDtl.ErrorMessage
                Return 0
            End If
            ' The out detail's id links the in half back to it.
            Dim lFromStockDetailID As Integer = objStkDtl.TrkStockDetailID

            '入库 Item
            Dim lMytoTrkStockItemID As Integer = -1
            Dim objStkNewItem As New Fennoza.AWTruckMain.TrkStockItem
            objStkNewItem.SetService(Me.G_objService)

            Dim strMySQL As String
            Dim rsMy As ADODB.Recordset

            ' The target item has the same header and cargo item with the new stock type; it is
            ' created if none exists.
            strMySQL = "Select TrkStockItemID From TrkStockItem Where StockItemStkType=" & lNewStkType & " And TrkCargoItemID=" & objStkItem.TrkCargoItemID & " And TrkStockID=" & objStkItem.TrkStockID
            rsMy = Me.G_objService.DB_ExecSelectSQL(strMySQL, False)

            If rsMy.EOF = True Then
                '如果没有货物明细，则创建;
                objStkNewItem.TrkStockID = objStkItem.TrkStockID
                objStkNewItem.TrkCargoItemID = objStkItem.TrkCargoItemID
                objStkNewItem.StockItemStkType = lNewStkType

                objStkNewItem.MakingDate = Now()
                objStkNewItem.MakingPersonNo = Me.G_objService.LG_GetParaStr(SysGlobalSettings.LG_HESID)

                ' The new item is saved without quantities; the in detail carries them.
                objStkNewItem.SaveToDB()

                lMytoTrkStockItemID = objStkNewItem.TrkStockItemID
            Else
                lMytoTrkStockItemID = Me.G_objService.SB_MyVal(rsMy.Fields("TrkStockItemID").Value)
            End If

            '记录日志
            '系统日志 开始---
            modSysLog.G_MakeLogTMS(Me.G_objService, modSysLog.SysLogType.Log_TMS_OrderBill, "转换仓库类型，从" & Me.G_objService.CO_ConvertToString(AllConstants.all_TrkStockItem_StockItemStkType, objStkItem.StockItemStkType) & "到" & Me.G_objService.CO_ConvertToString(AllConstants.all_TrkStockItem_StockItemStkType, lNewStkType) & " 件=" & dQty & " 重=" & dWT & " 体=" & dVol & "(TrkStockItemID=" & lMyTrkStockItemID & ")",
                                   modTMS.SubGetStockItemOBLID(Me.G_objService, lMyTrkStockItemID), -1, -1, -1)
            '系统日志 开始---

            '转换入库
            objStkDtl.ClearData(False)
            ' The same detail object is cleared and filled again for the in half. It goes to the
            ' target item with the new type and carries the same amounts.
            objStkDtl.TrkTransItemID = -1
            objStkDtl.FromStockDetailID = lFromStockDetailID
            objStkDtl.TrkCargoItemID = objStkItem.TrkCargoItemID
            objStkDtl.TrkStockItemID = lMytoTrkStockItemID
            objStkDtl.TrkStockID = objStkItem.TrkStockID

            ' In direction, on the target item.
            objStkDtl.StockDtlInOutType = SysStkDetailInOutTypeConstants.emStkDtlInType '入库;
            objStkDtl.StockDtlType = lNewStkType

            objStkDtl.StockCvtFlag = SysStkCvtFlagConstants.Stk_CVT_FLAG_YES

            objStkDtl.StockDtlQty = dQty
            objStkDtl.StockDtlWT = dWT
            objStkDtl.StockDtlVol = dVol

            objStkDtl.MakingDate = Now()
            objStkDtl.MakingPersonNo = Me.G_objService.LG_GetParaStr(SysGlobalSettings.LG_HESID)

            '入库
            If objStkDtl.SaveToDB Then
                ' -1 means both halves were saved.
                Return -1
            Else
                Return 0
            End If
        Else
            ' The stock item id could not be loaded.
            Me.ErrorMessage = "装载StockItem数据错误!"
            Return 0
        End If

    End Function

    '整单自提;
    Public Function MakeStkOutOrderBillSeft(ByVal lMyOrderBillID As Integer, ByVal strMySiteNo As String) As Boolean
        '站点确认 开始-----
        If strMySiteNo = Me.G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShen) Then
            ' The goods are moved into the pending-delivery site, so neither system site is
            ' accepted as the operating site.
            Me.ErrorMessage = "站点不能是客户待提仓!"
            Return False
        ElseIf strMySiteNo = Me.G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShou) Then
            ' Same refusal for the pending-delivery site itself.
            Me.ErrorMessage = "站点不能是客户待送仓!"
            Return False
        End If

        If strMySiteNo.Length = 0 Then
            ' An empty site falls back to the session parameter.
            strMySiteNo = Me.G_objService.LG_GetParaStr(112)
        End If

        If strMySiteNo.Length = 0 Then
            ' Without a site no stock can be matched.
            Me.ErrorMessage = "站点不能为空！"
            Return False
        End If
        '站点确认 结束-----

        '提货自提、入库数量；订单可提货数量;
        Dim strMySQL As String = ""
        ' A new Recordset is filled by DB_GetRecordSet below.
        Dim rsMy As New Recordset

        '获取所有需要自提的数量;
        strMySQL = "Select TrkStockItem.TrkStockItemID,CargoItemQty,CargoItemWT,CargoItemVol,"
        ' Correlated subqueries read, for each cargo item, the in and out quantities of its stock
        ' item under this order's header at strMySiteNo.
        strMySQL = strMySQL & "(Select StockItemInQty From TrkStockItem,TrkStock where TrkStockItem.TrkStockID=TrkStock.TrkStockID And TrkStock.OrderBillID =" & lMyOrderBillID & " And TrkStock.StockSiteNo='" & Replace(strMySiteNo, "'", "''") & "' And TrkStockItem.TrkCargoItemID=TrkCargoItem.TrkCargoItemID) AS InQty,"
        strMySQL = strMySQL & "(Select StockItemOutQty From TrkStockItem,TrkStock where TrkStockItem.TrkStockID=TrkStock.TrkStockID And TrkStock.OrderBillID =" & lMyOrderBillID & " And TrkStock.StockSiteNo='" & Replace(strMySiteNo, "'", "''") & "' And TrkStockItem.TrkCargoItemID=TrkCargoItem.TrkCargoItemID) AS OutQty"

        ' The main rows are the order's cargo items that have a stock item under a header at
        ' strMySiteNo.
        strMySQL = strMySQL & " From TrkCargoItem,TrkStockItem,TrkStock Where TrkCargoItem.OrderBillID=" & lMyOrderBillID & " And TrkStock.StockSiteNo='" & Replace(strMySiteNo, "'", "''") & "'"
        strMySQL = strMySQL & " And TrkCargoItem.TrkCargoItemID=TrkStockItem.TrkCargoItemID And TrkStockItem.TrkStockID=TrkStock.TrkStockID"
        ' A static, read-only cursor lets the checked rows be rewound with MoveFirst for the
        ' second pass.
        Me.G_objService.DB_GetRecordSet(rsMy, strMySQL, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, -1)

        '没有入库数据，返回;
        If rsMy.EOF Then
            ' No stock of this order at this site.
            Me.ErrorMessage = "没有货物，不可操作!"
            Return False
        End If

        While rsMy.EOF = False
            '只有全部入库，才可自提;
            If Me.G_objService.SB_MyVal(rsMy.Fields("CargoItemQty").Value) <> Me.G_objService.SB_MyVal(rsMy.Fields("InQty").Value) Then
                Me.ErrorMessage = "订单货物没有到全，不可操作!"
                Return False
            End If
            '检查是否已经出库
            If Me.G_objService.SB_MyVal(rsMy.Fields("OutQty").Value) > 0 Then
                Me.ErrorMessage = "订单货物已有出库，不可操作!"
                Return False
            End If
            rsMy.MoveNext()
        End While

        ' The pending-delivery site must be configured, because each item is moved into it.
        If Me.G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShou).Length = 0 Then
            Me.ErrorMessage = "系统设置客户待送仓错误!"
            Return False
        End If

        ' Every row passed the checks; this second pass does the moves.
        rsMy.MoveFirst()
        While rsMy.EOF = False
            ' Each item is moved with its cargo item's full quantity, weight and volume.
            If MakeStkOutStockItemSeft(Me.G_objService.SB_MyVal(rsMy.Fields("TrkStockItemID").Value),
                                      Me.G_objService.SB_MyVal(rsMy.Fields("CargoItemQty").Value),
                                      Me.G_objService.SB_MyVal(rsMy.Fields("CargoItemWT").Value),
                                      Me.G_objService.SB_MyVal(rsMy.Fields("CargoItemVol").Value)) = False Then
                ' A failed item is logged and the rest are still processed; the method returns
                ' True.
                Me.G_objService.Sys_WriteDebug("MakeStkOutOrderBillSeft",
                                               Me.ErrorMessage & " TrkStockItemID=" & Me.G_objService.SB_MyVal(rsMy.Fields("TrkStockItemID").Value))
            End If
            rsMy.MoveNext()
        End While

        '系统日志 开始---
        modSysLog.G_MakeLogTMS(Me.G_objService, modSysLog.SysLogType.Log_TMS_OrderBill, "整单自提，操作站点" & strMySiteNo,
                               lMyOrderBillID, -1, -1, -1)
        '系统日志 开始---

        Return True
    End Function

    '生成自提;
    Public Function MakeStkOutStockItemSeft(ByVal lMyTrkStockItemID As Integer, ByVal dQty As Double, ByVal dWT As Double, ByVal dVol As Double) As Boolean
        ' The target is the pending-delivery site with the common in type. A log entry is written
        ' only on success, with the order id from modTMS.SubGetStockItemOBLID.
        If SubMakeStkOutStockItemSeft(lMyTrkStockItemID, dQty, dWT, dVol,
                                     Me.G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShou),
                                     SysStkInType.Stk_InType_Common) Then
            '系统日志 开始---
            modSysLog.G_MakeLogTMS(Me.G_objService, modSysLog.SysLogType.Log_TMS_OrderBill, "货物自提,件=" & dQty & " 重=" & dWT & " 体=" & dVol,
                                   modTMS.SubGetStockItemOBLID(Me.G_objService, lMyTrkStockItemID), -1, -1, -1)
            '系统日志 开始---

            Return True
        Else
            ' The helper has already set ErrorMessage.
            Return False
        End If
    End Function

    '生成自提或自送订单出库;
    '   返回入库成功与否
    Private Function SubMakeStkOutStockItemSeft(ByVal lMyTrkStockItemID As Integer, ByVal dQty As Double, ByVal dWT As Double, ByVal dVol As Double, ByVal strMySiteNo As String, ByVal lMyStockType As Integer) As Boolean
        ' Zero is refused; a negative dQty means "the whole balance".
        If dQty = 0 Then
            Me.ErrorMessage = "数量错误！"
            Return False
        End If

        '处理一个StockItem的所有出库数量，直接增加DTL，影响Item;
        Dim objStkItem As New Fennoza.AWTruckMain.TrkStockItem
        objStkItem.SetService(Me.G_objService)

        If objStkItem.LoadFromDB(lMyTrkStockItemID) Then
            ' Example: in 10 and out 3 leave 7, so dQty 8 is refused.
            If dQty > objStkItem.StockItemInQty - objStkItem.StockItemOutQty Then
                Me.ErrorMessage = "出库数量不能大于库存数量！"
                Return False
            End If

            Dim strMySQL As String
            ' The join confirms the item has a header and cargo item. Only OrderBillID is used
            ' afterwards.
            strMySQL = "Select TrkStock.OrderBillID,TrkStock.StockSiteNo,TrkCargoItem.TrkCargoNo,CargoItemPerWT,CargoItemPerVol From TrkStockItem,TrkStock,TrkCargoItem Where TrkStockItem.TrkStockID=TrkStock.TrkStockID And TrkStockItem.TrkCargoItemID=TrkCargoItem.TrkCargoItemID And TrkStockItem.TrkStockItemID=" & lMyTrkStockItemID

            Dim rsMy As ADODB.Recordset
            rsMy = Me.G_objService.DB_ExecSelectSQL(strMySQL, False)

            If rsMy.EOF Then
                Me.ErrorMessage = "未找到对应订单，数据错误!"
                Return False
            End If

            Dim lMyOrderBillID As Integer

            ' The order id is needed for the status update after the out detail is saved.
            lMyOrderBillID = Me.G_objService.SB_MyTrim(rsMy.Fields("OrderBillID").Value)

            '设置公共参数;
            Dim objStkDtl As New Fennoza.AWTruckMain.TrkStockDetail
            objStkDtl.SetService(Me.G_objService)

            objStkDtl.TrkTransItemID = -1
            objStkDtl.TrkCargoItemID = objStkItem.TrkCargoItemID
            objStkDtl.TrkStockItemID = lMyTrkStockItemID
            objStkDtl.TrkStockID = objStkItem.TrkStockID

            ' Out direction, on the source item, keeping the item's own stock type.
            objStkDtl.StockDtlInOutType = SysStkDetailInOutTypeConstants.emStkDtlOutType '出库;
            objStkDtl.StockDtlType = objStkItem.StockItemStkType

            ' This is not a conversion.
            objStkDtl.StockCvtFlag = SysStkCvtFlagConstants.Stk_CVT_FLAG_NO

            objStkDtl.MakingDate = Now()
            objStkDtl.MakingPersonNo = Me.G_objService.LG_GetParaStr(SysGlobalSettings.LG_HESID)

            '数量赋值;
            '如果数量小于0，默认出库全部
            If dQty < 0 Then
                ' A negative dQty becomes the full balance of the source item.
                dQty = objStkItem.StockItemInQty - objStkItem.StockItemOutQty
            End If
            objStkDtl.StockDtlQty = dQty

            '重量赋值;
            If dWT < 0 And objStkItem.StockItemInQty > 0 Then
                ' The weight is scaled from the source item's in totals, and volume uses the same
                ' rule below. Example: StockItemInWT 200, StockItemInQty 10, dQty 5 gives 100.
                dWT = objStkItem.StockItemInWT * dQty / objStkItem.StockItemInQty
            End If
            If dWT < 0 Then
                dWT = 0
            End If

            '体积赋值;
            If dVol < 0 And objStkItem.StockItemInQty > 0 Then
                dVol = objStkItem.StockItemInVol * dQty / objStkItem.StockItemInQty
            End If
            If dVol < 0 Then
                dVol = 0
            End If

            objStkDtl.StockDtlWT = dWT
            objStkDtl.StockDtlVol = dVol
            '设置结束;

            If dQty <= 0 Then
                ' Only a defaulted balance of zero or less reaches this check.
                Me.ErrorMessage = "出库数量不能为空！"
                Return False
            End If

            ' Once the out detail is saved, the order status is updated through
            ' MakeStatusPickStkIn. The in detail is then created at the target, passing the out
            ' detail's id as FromStockDetailID, and its result is returned.
            If objStkDtl.SaveToDB() Then
                '订单自提或送仓
                Dim objStkOrderBill As New Fennoza.AWTruckMain.TrkOrderBill
                objStkOrderBill.SetService(Me.G_objService)
                objStkOrderBill.MakeStatusPickStkIn(lMyOrderBillID, Nothing)

                '生成入库
                Return SubMakeStkInCargoItem(strMySiteNo, lMyStockType,
                                             objStkDtl.TrkCargoItemID, objStkDtl.StockDtlQty, objStkDtl.StockDtlWT, objStkDtl.StockDtlVol,
                                             objStkDtl.TrkStockDetailID)

            Else
                ' The out detail failed to save, so no status update or in detail is written.
                Return False
            End If

        Else
            ' The stock item id could not be loaded.
            Me.ErrorMessage = "装载StockItem数据错误!"
            Return False
        End If

    End Function

    '20190618
    '从运单发生仓库;
    '❒ 检查运单、订单、货物是否都在入库状态;
    '❒ 若是客户自提，仓库=目的站点;
    Public Function SubMakeTrkStock(ByVal lMyOrderBillID As Integer, ByVal strMySiteNo As String, ByVal lMyStockType As Integer) As Integer
        ' Returns -1 on failure, otherwise the id of the existing or new header.
        If lMyOrderBillID < 1 Then
            Me.ErrorMessage = "OrderBillID错误！"
            Return -1
        End If

        Dim strMySQL As String
        Dim rsMy As ADODB.Recordset

        If strMySiteNo.Length = 0 Then
            ' An empty site takes the order's SubDepNo.
            strMySQL = "Select SubDepNo From SvcOrderBill Where SvcOrderBill.OrderBillID=" & lMyOrderBillID

            rsMy = Me.G_objService.DB_ExecSelectSQL(strMySQL, False)
            If rsMy.EOF = False Then
                strMySiteNo = Me.G_objService.SB_MyTrim(rsMy.Fields("SubDepNo").Value)
                ' Me.StockSiteNo is changed only in this branch.
                Me.StockSiteNo = strMySiteNo
            End If
        End If

        If strMySiteNo.Length = 0 Then
            ' Neither the caller nor the order gave a site.
            Me.ErrorMessage = "站点不能为空！"
            Return -1
        End If

        ' An existing header is matched on site and order only, so lMyStockType is used only
        ' when a header is created.
        strMySQL = "Select TrkStock.TrkStockID From TrkStock Where TrkStock.StockSiteNo='" & Replace(strMySiteNo, "'", "''") & "' And TrkStock.OrderBillID=" & lMyOrderBillID
        rsMy = Me.G_objService.DB_ExecSelectSQL(strMySQL, False)
        If rsMy.EOF Then
            Dim objStkStock As New Fennoza.AWTruckMain.TrkStock
            objStkStock.SetService(Me.G_objService)

            objStkStock.OrderBillID = lMyOrderBillID
            objStkStock.StockSiteIdx = 0
            objStkStock.StockSiteNo = strMySiteNo
            objStkStock.StockSiteType = lMyStockType
            objStkStock.StockCompanyNo = ""
            objStkStock.MakingPersonNo = Me.G_objService.LG_GetParaStr(SysGlobalSettings.LG_HESID)
            objStkStock.MakingDate = Now()

            '创建时间即入库时间;
            objStkStock.StockInDate = Now()
            ' The save result is not checked; the new TrkStockID is returned as it is.
            objStkStock.SaveToDB()

            Return objStkStock.TrkStockID
        Else
            ' Returns the existing header's id.
            Return Me.G_objService.SB_MyVal(rsMy.Fields("TrkStockID").Value)
        End If

    End Function

    '取消对stkOrderBillID的入库操作
    Public Function MakeStkInStockCancel(ByVal lMyStkStockID As Integer) As Boolean

        ' Ids below 1 are refused.
        If lMyStkStockID < 1 Then
            Me.ErrorMessage = "ID错误！"
            Return False
        End If

        '检查入库状态;
        Dim lMyTransBillCount As Integer = 1
        Dim lMyTransBillID As Integer = -1

        Dim lMyCargoCount As Integer = 1
        Dim lMyTransItemID As Integer = -1

        Dim objStkStock As New Fennoza.AWTruckMain.TrkStock
        objStkStock.SetService(Me.G_objService)

        ' Load failure is handled at the end with the header's own message.
        If objStkStock.LoadFromDB(lMyStkStockID) Then
            '站点是客户待提仓，不能取消
            If objStkStock.StockSiteNo = Me.G_objService.DB_GetSystemValue(SysGlobalSettings.sys_StockSiteNoScuShen) Then
                Me.ErrorMessage = "客户待提仓不能取消！"
                Return False
            End If

            '没有库存，不可取消入库;
            If objStkStock.StockInQty - objStkStock.StockOutQty <= 0 Then
                Me.ErrorMessage = "没有库存，不能取消！"
                Return False
            End If

            Dim strSQL As String
            strSQL = "Select TrkTransItem.TrkTransBillID,TrkStockDetail.TrkTransItemID,TrkStockDetail.TrkStockDetailID,FromStockDetailID,(StockItemInQty-StockItemOutQty) AS StkQty,StockDtlQty "
            strSQL = strSQL & " From TrkStockDetail LEFT JOIN TrkTransItem ON TrkStockDetail.TrkTransItemID=TrkTransItem.TrkTransItemID,TrkStockItem"
            ' The LEFT JOIN keeps in details that have no transport item, so self-delivery and
            ' self-pickup entries are listed too.
            strSQL = strSQL & " Where TrkStockDetail.TrkStockItemID=TrkStockItem.TrkStockItemID And StockDtlInOutType=0 And (TrkStockDetail.TrkStockID=" & lMyStkStockID & ") Order By TrkTransItem.TrkTransBillID"

            Dim rsMy As New Recordset
            rsMy = Me.G_objService.DB_ExecSelectSQL(strSQL, False)

            If rsMy.EOF Then
                Me.ErrorMessage = "未入库，不可操作！"
                Return False
            Else
                ' The first row's bill and transport item ids are the reference values for the
                ' loop.
                lMyTransBillID = Me.G_objService.SB_MyVal(rsMy.Fields("TrkTransBillID").Value)
                lMyTransItemID = Me.G_objService.SB_MyVal(rsMy.Fields("TrkTransItemID").Value)
            End If

            '检查出库数;
            While rsMy.EOF = False

                '检查出库数;
                If Me.G_objService.SB_MyVal(rsMy.Fields("StockDtlQty").Value) > Me.G_objService.SB_MyVal(rsMy.Fields("StkQty").Value) Then
                    Me.ErrorMessage = "货物库存不足，不可操作！"
                    Return False
                End If

                '检查运单数;
                If Me.G_objService.SB_MyVal(rsMy.Fields("TrkTransBillID").Value) <> lMyTransBillID Then
                    lMyTransBillCount = lMyTransBillCount + 1
                End If

                '检查TransItemID
                If Me.G_objService.SB_MyVal(rsMy.Fields("TrkTransItemID").Value) <> lMyTransItemID Then
                    lMyCargoCount = lMyCargoCount + 1
                End If

                rsMy.MoveNext()
            End While

            '运单入库，订单数据库>1
            If lMyTransBillID > 0 Then
                If lMyTransBillCount > 1 Then
                    Me.ErrorMessage = "多个运单入库，请从运单取消入库！"
                    Return False
                Else
                    ' The whole-bill cancel does its own site and outbound checks.
                    Return MakeStkInTransBillCancel(lMyTransBillID)
                End If
            Else '自提自送越库
                '货物入库方式数
                If lMyCargoCount > 1 Then
                    Me.ErrorMessage = "多种方式入库，请从明细取消入库！"
                    Return False
                Else '自提自送取消入库
                    rsMy.MoveFirst()
                    While rsMy.EOF = False
                        ' Each detail is cancelled on its own. The first failure stops the loop,
                        ' and details already cancelled stay deleted.
                        If SubMakeStkInStockDetailSeftCancel(Me.G_objService.SB_MyVal(rsMy.Fields("TrkStockDetailID").Value)) = False Then
                            Return False
                        End If
                        rsMy.MoveNext()
                    End While
                    ' Every listed detail was cancelled.
                    Return True
                End If
            End If
        Else
            ' Passes on the header's load error.
            Me.ErrorMessage = objStkStock.ErrorMessage
            Return False
        End If

    End Function

    '自提自送货物入库取消
    Public Function SubMakeStkInStockDetailSeftCancel(ByVal lMyStkStockDetailID As Integer) As Boolean

        Dim strSQL As String
        ' This loads the detail with its item balance, amounts, direction and the header's order
        ' id.
        strSQL = "Select TrkStockDetail.TrkTransItemID,TrkStockDetail.TrkStockDetailID,FromStockDetailID,(StockItemInQty-StockItemOutQty) AS StkQty,StockDtlQty,StockDtlWT,StockDtlVol,StockDtlInOutType,TrkStock.OrderBillID" &
                 " From TrkStockDetail,TrkStockItem,TrkStock" &
                 " Where TrkStockDetail.TrkStockItemID=TrkStockItem.TrkStockItemID And TrkStockItem.TrkStockID=TrkStock.TrkStockID And (TrkStockDetail.TrkStockDetailID=" & lMyStkStockDetailID & ")"

        Dim rsMy As New Recordset
        rsMy = Me.G_objService.DB_ExecSelectSQL(strSQL, False)

        ' The detail id was not found.
        If rsMy.EOF Then
            Me.ErrorMessage = "数据错误！"
            Return False
        End If

        '入库;
        If Me.G_objService.SB_MyVal(rsMy.Fields("StockDtlInOutType").Value) <> SysStkDetailInOutTypeConstants.emStkDtlInType Then
            Me.ErrorMessage = "必须是入库！"
            Return False
        End If

        '自提、自送;
        If Me.G_objService.SB_MyVal(rsMy.Fields("TrkTransItemID").Value) > 0 Then
            Me.ErrorMessage = "必须是自送/自提！"
            Return False
        End If

        ' The amount must still be held. Example: StockDtlQty 5 with a balance of 4 is refused.
        If Me.G_objService.SB_MyVal(rsMy.Fields("StockDtlQty").Value) > Me.G_objService.SB_MyVal(rsMy.Fields("StkQty").Value) Then
            Me.ErrorMessage = "库存不足，不可以取消！"
            Return False
        End If

        '删除入库;
        Dim objTrkStockDetail As New Fennoza.AWTruckMain.TrkStockDetail
        ' One detail object is used for both deletes.
        objTrkStockDetail.SetService(Me.G_objService)

        '删除自提存放数据
        If Me.G_objService.SB_MyVal(rsMy.Fields("FromStockDetailID").Value) > 0 Then
            ' The paired out detail is deleted first, which returns the quantity to the source
            ' item; if that fails the in detail stays. Without a link only a debug entry is
            ' written, and the in detail is still deleted.
            If Not objTrkStockDetail.Delete(Me.G_objService.SB_MyVal(rsMy.Fields("FromStockDetailID").Value)) Then
                ' The in detail is kept when the paired out delete fails.
                Me.ErrorMessage = objTrkStockDetail.ErrorMessage
                Return False
            End If
        Else
            ' A missing link is only recorded in the debug log.
            Me.G_objService.Sys_WriteDebug("MakeStkInStockDetailSeftCancel",
                                                      "删除TrkStockDetail对应的FromStockDetailID错误，StkStockDetailID=" & lMyStkStockDetailID)
        End If

        ' On success a log entry records the detail's amounts and the header's order.
        If objTrkStockDetail.Delete(Me.G_objService.SB_MyVal(rsMy.Fields("TrkStockDetailID").Value)) Then
            '系统日志 开始---
            modSysLog.G_MakeLogTMS(Me.G_objService, modSysLog.SysLogType.Log_TMS_OrderBill, "自送/自提货物入库取消,件=" & Me.G_objService.SB_MyVal(rsMy.Fields("StockDtlQty").Value) & " 重=" & Me.G_objService.SB_MyVal(rsMy.Fields("StockDtlWT").Value) & " 体=" & Me.G_objService.SB_MyVal(rsMy.Fields("StockDtlVol").Value),
                                   Me.G_objService.SB_MyVal(rsMy.Fields("OrderBillID").Value), -1, -1, -1)
            '系统日志 开始---
            Return True
        Else
            ' Passes on the detail's delete error.
            Me.ErrorMessage = objTrkStockDetail.ErrorMessage
            Return False
        End If


    End Function

End Class
