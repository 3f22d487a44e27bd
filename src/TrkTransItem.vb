' Saves, deletes and re-totals transport item records, and creates freight fee records for car
' bills. SaveToDB and MakeTotal push changes upward: after an item is written, its cargo item and
' transport bill are re-totalled, and MakeTotal first rebuilds the item's own figures from its
' stock detail rows. SubJudge checks the car bill status before handing over to Delete, which
' cancels the stock-in, removes the item's stock details, deletes the item and then deletes its
' transport bill once the bill has no items left. MakeUnpacking lowers the item's single type-0
' and single type-1 stock detail by the same amounts. MakeOrderCarBillFee walks an order's car
' bills and calls MakeCarBillFee for each, which prices each item against a weight-banded fee
' group and saves one fee per matching rule. Database access goes through the shared G_objService,
' and failures come back as False with ErrorMessage set.
Imports ADODB
Imports Fennoza.AWFMSMainBase

Public Class TrkTransItem
    Inherits AWTruckBase.TrkTransItem

    ''' <summary>
    ''' 保存数据，并重新计算货物零件和派车单的合计
    ''' </summary>
    Public Shadows Function SaveToDB() As Boolean
        Dim lTrkCargoItemID As Integer
        Dim lTrkTransBillID As Integer

        ' The bill ID is checked only for new objects; an existing item is saved even when its
        ' bill ID is below 1.
        If Me.ObjStatus = SysObjStatusConstants.SysObjStatusIsNew Then
            If Me.TrkTransBillID < 1 Then
                Me.ErrorMessage = "TransBillID不能为空!"
                Return False
            End If
        End If

        ' Because this method Shadows rather than Overrides, the re-totalling below runs only when
        ' the call goes through a reference typed as this class; a call through the base type
        ' reaches the base save alone.
        If MyBase.SaveToDB() Then

            '货物 Trktransitem的情况
            lTrkCargoItemID = Me.TrkCargoItemID
            ' Both IDs are read after the base save, so the re-totals use the values that were
            ' just written.
            lTrkTransBillID = Me.TrkTransBillID

            ' A cargo item ID of 0 or below means no cargo item is linked, so that re-total is
            ' skipped.
            If lTrkCargoItemID > 0 Then
                Dim trkObj As New TrkCargoItem
                trkObj.SetService(G_objService)
                '重新按追加的总数重新整理货物零件数据
                trkObj.MakeTotal(lTrkCargoItemID)
            End If

            If lTrkTransBillID > 0 Then
                Dim trkCarTot As New TrkTransBill
                trkCarTot.SetService(G_objService)
                trkCarTot.MakeTotal(lTrkTransBillID)
            End If

            ' True is returned once the base save succeeds; the outcome of the two MakeTotal calls
            ' is not checked.
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' 减分段
    ''' </summary>
    ''' <param name="lMyTrkTransItemID"></param>
    ''' <returns></returns>
    Public Function SubJudge(lMyTrkTransItemID As Integer) As Boolean
        '查询单件所在的派车单是否已经完成，完成的单件不可删除
        Dim lSQL As String = "select TrkCarBill.CarBillStatus  from TrkTransItem "
        ' The joins run from item to transport bill to car bill, so the status read is the one on
        ' the car bill that carries this item's transport bill.
        lSQL = lSQL & " inner join TrkTransBill on TrkTransBill.TrkTransBillID=TrkTransItem.TrkTransBillID"
        lSQL = lSQL & " inner join TrkCarBill on TrkCarBill.TrkCarBillID=trktransbill.TrkCarBillID"
        lSQL = lSQL & " where TrkTransItem.TrkTransItemID=" & lMyTrkTransItemID

        Dim rsCarBill As DataTable = G_objService.DB_ExecSelectSQLTable(lSQL, False)
        ' A car bill status of 35 or above blocks deletion. An item whose bill has no car bill
        ' yet goes on to the delete.
        If rsCarBill.Rows.Count > 0 AndAlso G_objService.SB_MyVal(rsCarBill.Rows(0)("CarBillStatus")) >= SysConst.TMSCarBillStatus.CarDepart Then
            MyBase.ErrorMessage = "已经装货完成，不可删除!"
            Return False
        End If

        ' Delete's result and its ErrorMessage are passed back unchanged.
        Return Delete(lMyTrkTransItemID)
    End Function

    ''' <summary>
    ''' 删除数据
    ''' </summary>
    Public Shadows Function Delete(lMyTrkTransItemID As Integer) As Boolean
        Dim lSQL As String = ""
        Dim rs As New ADODB.Recordset

        '#0 检查数据是否已入库，如果已入库，返回已入库，不可删除。
        lSQL = "Select"
        lSQL &= vbCrLf & "    TrkStock.TrkStockID"
        lSQL &= vbCrLf & "From"
        lSQL &= vbCrLf & "    TrkStockDetail Inner Join TrkStockItem On TrkStockDetail.TrkStockItemID=TrkStockItem.TrkStockItemID"
        ' Only stock details of in/out type 0 are matched here, tied to this item by the Where
        ' filter.
        lSQL &= vbCrLf & "    And TrkStockDetail.StockDtlInOutType=0"
        lSQL &= vbCrLf & "    Inner Join TrkStock On TrkStockItem.TrkStockID=TrkStock.TrkStockID"
        lSQL &= vbCrLf & "Where TrkTransItemID=" & lMyTrkTransItemID

        rs = G_objService.DB_ExecSelectSQL(lSQL, False)

        ' Only the first matching stock is cancelled. This happens before the item is loaded or
        ' its arrival quantity is checked, so it runs even when a later step stops the delete.
        If Not rs.EOF Then
            Dim objTrkStock As New TrkStock
            objTrkStock.SetService(G_objService)
            Call objTrkStock.MakeStkInStockCancel(rs.Fields("TrkStockID").Value)
        End If

        '#1) 待留下一条零件的情况，删除所在派车单
        If MyBase.LoadFromDB(lMyTrkTransItemID) Then

            ' TransArriQty is the sum MakeTotal builds from the item's in-type stock detail rows,
            ' so any arrived quantity blocks the delete.
            If MyBase.TransArriQty > 0 Then
                MyBase.ErrorMessage = "已经站点卸货，请先取消入库!"
                Return False
            End If

            Dim lOldTrkTransBillID As Integer

            ' Kept while the item is loaded, for the re-total and the empty-bill check that follow
            ' the item's deletion.
            lOldTrkTransBillID = MyBase.TrkTransBillID

            '先删除库存明细的数据
            '之前的删除时检查是否已经出库，因为以版打印已进行出库操作，所需要删除出库数据。
            Dim objTrkStockDtl As New TrkStockDetail
            objTrkStockDtl.SetService(G_objService)
            Dim rsDtl As ADODB.Recordset

            ' Every stock detail of this item is deleted whatever its in/out type. The first
            ' failure returns False with that detail's message, leaving earlier deletions in place
            ' and the item itself undeleted.
            lSQL = "Select TrkStockDetailID From TrkStockDetail Where TrkTransItemID=" & lMyTrkTransItemID

            rsDtl = G_objService.DB_ExecSelectSQL(lSQL, False)
            Do While Not rsDtl.EOF
                If Not objTrkStockDtl.Delete(rsDtl.Fields("TrkStockDetailID").Value) Then
                    MyBase.ErrorMessage = objTrkStockDtl.ErrorMessage
                    Return False
                End If
                rsDtl.MoveNext()
            Loop

            If MyBase.Delete(lMyTrkTransItemID) Then

                ' Only bill IDs above 1 are re-totalled and checked for removal.
                If lOldTrkTransBillID > 1 Then
                    Dim trkCarTot As New TrkTransBill
                    trkCarTot.SetService(G_objService)
                    trkCarTot.MakeTotal(lOldTrkTransBillID)

                    '如果派车单没有子件，还需要删除派车单
                    rsDtl = G_objService.DB_ExecSelectSQL("Select TrkTransItemID From TrkTransItem Where TrkTransBillID=" & lOldTrkTransBillID, False)
                    If rsDtl.EOF Then
                        trkCarTot.Delete(lOldTrkTransBillID)
                    End If
                End If

                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' 重新计算零件值
    ''' </summary>
    Public Sub MakeTotal(lMyTrkTransItemID As Integer)
        ' IDs below 1 return at once and nothing is changed.
        If lMyTrkTransItemID < 1 Then Return
        ' A separate instance is loaded, so this object's own fields are left as they are. It is
        ' this derived type, so its SaveToDB below is the shadowing one that also re-totals the
        ' cargo item and the transport bill.
        Dim objNew As New TrkTransItem
        objNew.SetService(G_objService)

        Dim lSQL As String = ""

        If objNew.LoadFromDB(lMyTrkTransItemID) Then
            Dim lSumQty As Double = 0
            Dim lSumWT As Double = 0
            Dim lSumVol As Double = 0
            Dim lSumActQty As Double = 0
            Dim lSumActWT As Double = 0
            Dim lSumActVol As Double = 0
            Dim lSumBadQty As Double = 0
            Dim lSumBadWT As Double = 0
            Dim lSumBadVol As Double = 0
            Dim lSumSmallQty As Double = 0
            Dim lSumSmallWT As Double = 0
            Dim lSumSmallVol As Double = 0

            ' The implicit join with TrkStock keeps only details that have a stock header. Rows
            ' are ordered by in/out type, but the sums do not depend on that order.
            lSQL = "Select"
            lSQL &= vbCrLf & "    StockDtlQty,StockDtlWT,StockDtlVol"
            lSQL &= vbCrLf & "    ,StockDtlBadQty,StockDtlBadWT,StockDtlBadVol"
            lSQL &= vbCrLf & "    ,StickDtlSmallQty,StockDtlSmallWT,StockDtlSmallVol"
            lSQL &= vbCrLf & "    ,StockDtlInOutType"
            lSQL &= vbCrLf & "From"
            lSQL &= vbCrLf & "     TrkStockDetail,TrkStock"
            lSQL &= vbCrLf & "Where"
            lSQL &= vbCrLf & "    TrkStockDetail.TrkStockID=TrkStock.TrkStockID And"
            lSQL &= vbCrLf & "    TrkStockDetail.TrkTransItemID=" & lMyTrkTransItemID
            lSQL &= vbCrLf & "Order By "
            lSQL &= vbCrLf & "    StockDtlInOutType"

            Dim lstk As ADODB.Recordset = G_objService.DB_ExecSelectSQL(lSQL, False)
            Do While Not lstk.EOF
                '零件总数量和归到派车单Item上
                If G_objService.SB_MyVal(lstk.Fields("StockDtlInOutType").Value) = SysStkDetailInOutTypeConstants.emStkDtlInType Then
                    lSumActQty += G_objService.SB_MyVal(lstk.Fields("StockDtlQty").Value)
                    lSumActWT += G_objService.SB_MyVal(lstk.Fields("StockDtlWT").Value)
                    lSumActVol += G_objService.SB_MyVal(lstk.Fields("StockDtlVol").Value)

                    lSumBadQty += G_objService.SB_MyVal(lstk.Fields("StockDtlBadQty").Value)
                    lSumBadWT += G_objService.SB_MyVal(lstk.Fields("StockDtlBadWT").Value)
                    lSumBadVol += G_objService.SB_MyVal(lstk.Fields("StockDtlBadVol").Value)

                    lSumSmallQty += G_objService.SB_MyVal(lstk.Fields("StickDtlSmallQty").Value)
                    lSumSmallWT += G_objService.SB_MyVal(lstk.Fields("StockDtlSmallWT").Value)
                    lSumSmallVol += G_objService.SB_MyVal(lstk.Fields("StockDtlSmallVol").Value)
                Else
                    lSumQty += G_objService.SB_MyVal(lstk.Fields("StockDtlQty").Value)
                    lSumWT += G_objService.SB_MyVal(lstk.Fields("StockDtlWT").Value)
                    lSumVol += G_objService.SB_MyVal(lstk.Fields("StockDtlVol").Value)
                End If

                lstk.MoveNext()
            Loop

            '总数量和归到派车单Item上
            objNew.TransItemQty = lSumQty
            objNew.TransItemWT = lSumWT
            objNew.TransItemVol = lSumVol

            objNew.TransArriQty = lSumActQty
            objNew.TransArriWT = lSumActWT
            objNew.TransArriVol = lSumActVol

            objNew.TransItemBadQty = lSumBadQty
            objNew.TransItemBadWT = lSumBadWT
            objNew.TransItemBadVol = lSumBadVol

            objNew.TransItemSmallQty = lSumSmallQty
            objNew.TransItemSmallWT = lSumSmallWT
            objNew.TransItemSmallVol = lSumSmallVol

            ' The save result is not checked, and the save itself already re-totals the item's
            ' transport bill.
            objNew.SaveToDB()

            ' The transport bill is re-totalled once more after the save.
            If objNew.TrkTransBillID > 0 Then
                Dim trkCarTot As New TrkTransBill
                trkCarTot.SetService(G_objService)
                trkCarTot.MakeTotal(objNew.TrkTransBillID)
            End If

        End If

    End Sub


    ''' <summary>
    ''' 解拆包
    ''' </summary>
    ''' <param name="lMyTrkTransItemID"></param>
    ''' <param name="lMyUnQty"></param>
    ''' <param name="lMyUnWT"></param>
    ''' <param name="lMyUnVol"></param>
    ''' <returns></returns>
    Public Function MakeUnpacking(lMyTrkTransItemID As Integer,
                        lMyUnQty As Decimal,
                        lMyUnWT As Decimal,
                        lMyUnVol As Decimal) As Boolean

        ' Zero or negative IDs are rejected before any query runs.
        If lMyTrkTransItemID <= 0 Then
            MyBase.ErrorMessage = "TrkTransItemID不能为空!"
            Return False
        End If

        Dim objStockDtl As New TrkStockDetail
        objStockDtl.SetService(G_objService)

        Dim lInStockDtlID As Integer = 0
        Dim lOutStockDtlID As Integer = 0
        Dim lSQL As String = ""

        ' Each row joins one of this item's stock details to its stock item and stock.
        ' StockItemOutQty is the value the first guard reads.
        lSQL &= vbCrLf & "Select"
        lSQL &= vbCrLf & "	TrkStock.OrderBillID,"
        lSQL &= vbCrLf & "	TrkStockDetail.TrkStockDetailID,"
        lSQL &= vbCrLf & "	TrkStock.StockSiteNo,"
        lSQL &= vbCrLf & "	TrkStockDetail.StockDtlInOutType,"
        lSQL &= vbCrLf & "	(TrkStockItem.StockItemInQty-TrkStockItem.StockItemOutQty) AS StkQty "
        lSQL &= vbCrLf & "	,TrkStockItem.StockItemOutQty"
        lSQL &= vbCrLf & "From  "
        lSQL &= vbCrLf & "	TrkStockDetail Inner Join TrkStockItem On TrkStockDetail.TrkStockItemID=TrkStockItem.TrkStockItemID"
        lSQL &= vbCrLf & "	Inner Join  TrkStock On TrkStock.TrkStockID = TrkStockItem.TrkStockID"
        lSQL &= vbCrLf & "Where  "
        lSQL &= vbCrLf & "	TrkStockDetail.TrkTransItemID=" & lMyTrkTransItemID

        Dim rsTable As DataTable = Nothing
        rsTable = G_objService.DB_ExecSelectSQLTable(lSQL, False)

        If rsTable.Rows.Count > 0 Then

            ' Any type-0 detail whose stock item already has a positive out quantity blocks the
            ' unpacking.
            Dim rowOut() As DataRow = rsTable.Select("StockDtlInOutType=0 And StockItemOutQty>0")

            If rowOut.Length > 0 Then
                MyBase.ErrorMessage = "该运输零件已存在出库，不可进行退包操作！"
                Return False
            End If

            Dim rowIn() As DataRow = rsTable.Select("StockDtlInOutType=0")

            ' Exactly one type-0 detail must exist. None, or more than one, falls through to the
            ' error at the end of this branch.
            If rowIn.Length = 1 Then

                Dim rowOut2() As DataRow = rsTable.Select("StockDtlInOutType=1  ")

                lInStockDtlID = rowIn(0).Item("TrkStockDetailID")
                ' Exactly one type-1 detail must exist as well, and its ID becomes the outbound
                ' detail.
                If rowOut2.Length = 1 Then
                    lOutStockDtlID = rowOut2(0).Item("TrkStockDetailID")

                    ' Both details drop by the same quantity, weight and volume. Example: qty 10
                    ' on each, unpacking 3, leaves both at 7. Values below zero are not rejected
                    ' here, and negative arguments raise the figures instead.
                    If objStockDtl.LoadFromDB(lInStockDtlID) Then
                        objStockDtl.StockDtlQty -= lMyUnQty
                        objStockDtl.StockDtlWT -= lMyUnWT
                        objStockDtl.StockDtlVol -= lMyUnVol

                        ' The type-0 change is saved before the type-1 detail is loaded, so if
                        ' that load or save fails, the first change stays saved.
                        If objStockDtl.SaveToDB Then
                            If objStockDtl.LoadFromDB(lOutStockDtlID) Then
                                objStockDtl.StockDtlQty -= lMyUnQty
                                objStockDtl.StockDtlWT -= lMyUnWT
                                objStockDtl.StockDtlVol -= lMyUnVol

                                If Not objStockDtl.SaveToDB Then
                                    MyBase.ErrorMessage = "修改出库数据失败！" & objStockDtl.ErrorMessage
                                    Return False
                                Else
                                    Return True
                                End If
                            Else
                                MyBase.ErrorMessage = "出库库存数据失败！" & objStockDtl.ErrorMessage
                                Return False
                            End If
                        Else
                            MyBase.ErrorMessage = "修改入库数据失败！" & objStockDtl.ErrorMessage
                            Return False
                        End If
                    Else
                        MyBase.ErrorMessage = "货物入库库存数据失败！" & objStockDtl.ErrorMessage
                        Return False
                    End If
                Else
                    MyBase.ErrorMessage = "该运输零件存在多条出库，不可进行退包操作！"
                    Return False
                End If
            Else
                MyBase.ErrorMessage = "该运输零件存在多条入库或未入库，不可进行退包操作！"
                Return False
            End If
        Else
            MyBase.ErrorMessage = "获取零件数据失败！"
            Return False
        End If

    End Function

    ''' <summary>
    ''' 调度完成后统一生成运输运费
    ''' </summary>
    ''' <param name="lMyOrderBillID">运输单ID</param>
    ''' <param name="lMyCreditDebitType">默认应收类型</param>
    ''' <returns></returns>
    Public Function MakeOrderCarBillFee(lMyOrderBillID As Integer, lMyCreditDebitType As Integer) As Object

        '### 根据运输单获取派车单ID 
        Dim lSQL As String = ""
        Dim lrsTable As DataTable = Nothing

        ' Only car bills with a status of at least 200 are priced. The query has no DISTINCT, so a
        ' car bill reached through two transport bills of this order appears twice and is priced
        ' twice.
        lSQL = "Select"
        lSQL &= vbCrLf & "	TrkCarBill.TrkCarBillID "
        lSQL &= vbCrLf & "From "
        lSQL &= vbCrLf & "	TrkTransBill Inner Join TrkCarBill On TrkTransBill.TrkCarBillID=TrkCarBill.TrkCarBillID"
        lSQL &= vbCrLf & " Where "
        lSQL &= vbCrLf & "	TrkCarBill.CarBillStatus>=200 And TrkTransBill.OrderBillID=" & lMyOrderBillID

        lrsTable = G_objService.DB_ExecSelectSQLTable(lSQL, False)

        ' Car bills are handled in row order. The first failure returns False with
        ' MakeCarBillFee's message, and fees already saved for earlier car bills stay. The results
        ' are Booleans returned as Object.
        If lrsTable.Rows.Count > 0 Then
            For lRow As Integer = 0 To lrsTable.Rows.Count - 1
                If Not MakeCarBillFee(lrsTable.Rows(lRow).Item("TrkCarBillID"), lMyCreditDebitType) Then
                    Return False
                End If
            Next
        Else
            ' Finding no qualifying car bill is treated as an error, not as an empty success.
            MyBase.ErrorMessage = "未查询到派车单数据！"
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' 生成费用分摊数据，可以重新计算
    ''' </summary>
    ''' <param name="lMyTrkCarBillID"></param>
    Public Function MakeCarBillFee(lMyTrkCarBillID As Integer, lMyCreditDebitType As Integer) As Boolean
        ' One fee object is reused for every record; ClearData and the new-object status are reset
        ' before each save.
        Dim objFee As New Fennoza.AWFinMain.FinFee
        objFee.SetService(G_objService)

        Dim objTrkCarBill As New TrkCarBill
        objTrkCarBill.SetService(G_objService)

        ' The car bill is loaded only to confirm that it exists; its fields are not read below.
        If Not objTrkCarBill.LoadFromDB(lMyTrkCarBillID) Then
            MyBase.ErrorMessage = "TrkCarBill数据加载失败！" & objTrkCarBill.ErrorMessage
            Return False
        End If


        Dim lSQLC As String = ""
        Dim rs As DataTable
        Dim rsRule As DataTable

        Try
            Dim ldTransItemSignWT As Decimal = 0

            Dim ldFeeWait As Decimal = 0

            Dim ldFeeFreight As Decimal = 0

            Dim lOrderBillID As Integer = 0
            Dim lFeeObjectNo As String = ""
            Dim lFeeGroupNo As String = ""

            lSQLC = ""
            lSQLC &= vbCrLf & "Select"
            lSQLC &= vbCrLf & "	TrkCarBill.TrkCarBillID"
            lSQLC &= vbCrLf & "	,TrkTransBill.OrderBillID"
            lSQLC &= vbCrLf & "	,TrkTransItem.TrkTransItemID"
            lSQLC &= vbCrLf & "	,TrkTransItem.TrkCargoItemID"
            ' Each item's net weight is its weight less its bad and small weight. Grouping
            ' includes TrkTransItemID, so each row is one transport item. Example: 1000 − 50 − 20
            ' = 930.
            lSQLC &= vbCrLf & "	,sum(TrkTransItem.TransItemWT-TransItemBadWT-TransItemSmallWT) As 'TransItemWT'"
            lSQLC &= vbCrLf & "	,TrkTransItem.TransItemSignWT"
            lSQLC &= vbCrLf & "	,TrkCarBill.TruckCarrierNo"
            lSQLC &= vbCrLf & "	,SvcOrderCustomer.CustomerNo"
            lSQLC &= vbCrLf & "	,SvcOrderCustomer.SubCustomerNo"
            lSQLC &= vbCrLf & "	,TrkCarBill.OPNote"
            lSQLC &= vbCrLf & "	,SvcOrderBill.CusAgentNo"
            lSQLC &= vbCrLf & "From "
            lSQLC &= vbCrLf & "	TrkCarBill Inner Join TrkTransBill On TrkCarBill.TrkCarBillID = TrkTransBill.TrkCarBillID"
            lSQLC &= vbCrLf & "	Inner Join TrkTransItem On TrkTransBill.TrkTransBillID = TrkTransItem.TrkTransBillID"
            lSQLC &= vbCrLf & "	Inner Join SvcOrderBill On TrkTransBill.OrderBillID = SvcOrderBill.OrderBillID"
            lSQLC &= vbCrLf & "	Inner Join SvcOrderCustomer On SvcOrderBill.OrderCustomerID = SvcOrderCustomer.OrderCustomerID"
            lSQLC &= vbCrLf & "Where"
            lSQLC &= vbCrLf & "	TrkCarBill.TrkCarBillID=" & lMyTrkCarBillID
            lSQLC &= vbCrLf & "Group by "
            lSQLC &= vbCrLf & "	TrkCarBill.TrkCarBillID"
            lSQLC &= vbCrLf & "	,TrkTransItem.TrkTransItemID"
            lSQLC &= vbCrLf & "	,TrkTransItem.TransItemSignWT"
            lSQLC &= vbCrLf & "	,TrkTransBill.OrderBillID"
            lSQLC &= vbCrLf & "	,TrkCarBill.CarTotalWT"
            lSQLC &= vbCrLf & "	,TrkCarBill.TruckCarrierNo"
            lSQLC &= vbCrLf & "	,SvcOrderCustomer.CustomerNo"
            lSQLC &= vbCrLf & "	,TrkCarBill.OPNote"
            lSQLC &= vbCrLf & "	,SvcOrderBill.CusAgentNo"
            lSQLC &= vbCrLf & "	,TrkTransItem.TrkCargoItemID"
            lSQLC &= vbCrLf & "	,SvcOrderCustomer.SubCustomerNo"

            rs = G_objService.DB_ExecSelectSQLTable(lSQLC, False)
            If rs.Rows.Count > 0 Then
                For lRow1 As Integer = 0 To rs.Rows.Count - 1
                    '过机费 
                    ldFeeFreight = G_objService.SB_MyVal(rs.Rows(lRow1).Item("TransItemWT"))
                    ldTransItemSignWT = G_objService.SB_MyVal(rs.Rows(lRow1).Item("TransItemSignWT"))
                    lOrderBillID = G_objService.SB_MyVal(rs.Rows(lRow1).Item("OrderBillID"))
                    ' Type 0 takes the fee object from the carrier and the fee group from OPNote.
                    ' Any other type uses the sub-customer and the customer agent number.
                    If lMyCreditDebitType = 0 Then  '应收
                        lFeeObjectNo = G_objService.SB_MyTrim(rs.Rows(lRow1).Item("TruckCarrierNo"))
                        lFeeGroupNo = G_objService.SB_MyTrim(rs.Rows(lRow1).Item("OPNote"))

                    Else                                        '应付
                        lFeeObjectNo = G_objService.SB_MyTrim(rs.Rows(lRow1).Item("SubCustomerNo"))
                        lFeeGroupNo = G_objService.SB_MyTrim(rs.Rows(lRow1).Item("CusAgentNo"))

                    End If
                    ' One item without a fee group stops the whole car bill, and fees already
                    ' saved for earlier items stay.
                    If Not (lFeeGroupNo.Length > 0) Then           '没有查询到对应的费用模板
                        MyBase.ErrorMessage = "未查询到费用模板信息，请核对数据！"
                        Return False
                    End If

                    ' The signed weight is used when it is positive; otherwise the net weight is
                    ' used. Example: sign weight 0 with net 930 gives 930, while sign weight 950
                    ' gives 950.
                    If ldTransItemSignWT > 0 Then
                        ldFeeWait = ldTransItemSignWT
                    Else
                        ldFeeWait = ldFeeFreight
                    End If


                    lSQLC = ""
                    lSQLC &= vbCrLf & "Select DISTINCT"
                    lSQLC &= vbCrLf & "	MTFeeGroup.CustomerNo"
                    lSQLC &= vbCrLf & "	,TsInputFee.FeeTypeNo"
                    lSQLC &= vbCrLf & "	,TsInputFee.UnitType"
                    lSQLC &= vbCrLf & "    ,TsInputFee.UnitPrice"
                    lSQLC &= vbCrLf & "    ,TsInputFee.UnitPriceCC"
                    lSQLC &= vbCrLf & "    ,TsInputFee.MinFee"
                    lSQLC &= vbCrLf & "    ,TsInputFee.TaxAmount"
                    lSQLC &= vbCrLf & "From "
                    lSQLC &= vbCrLf & "	MTFeeGroup Inner Join TsInputFee On MTFeeGroup.FeeGroupNo=TsInputFee.FeeGroupNo"
                    lSQLC &= vbCrLf & "Where "
                    lSQLC &= vbCrLf & "    FeeGroupType=3 "
                    ' Single quotes in the group number are doubled, so the value stays one SQL
                    ' string literal.
                    lSQLC &= vbCrLf & "    And MTFeeGroup.FeeGroupNo='" & lFeeGroupNo.Replace("'", "''") & "'"
                    ' A rule band matches when StkFromDayCount < weight ≤ StkToDayCount. Example:
                    ' a weight of 930 matches a 500–1000 band but not a 1000–2000 band, and a
                    ' weight of exactly 1000 matches only the 500–1000 band.
                    lSQLC &= vbCrLf & "	And (StkToDayCount >=  " & ldFeeWait & " and StkFromDayCount <  " & ldFeeWait & ")"

                    rsRule = G_objService.DB_ExecSelectSQLTable(lSQLC, False)

                    ' When no rule matches, the item gets no fee and no error is raised.
                    If rsRule.Rows.Count > 0 Then
                        For lRow As Integer = 0 To rsRule.Rows.Count - 1

                            objFee.SetService(G_objService)
                            objFee.ClearData()
                            objFee.ObjStatus = SysObjStatusConstants.SysObjStatusIsNew  '设置新对象标志
                            objFee.Obj_Fee.OrderBillID = lOrderBillID
                            objFee.Obj_Acc.OrderBillID = lOrderBillID '默认订单号，使用系统默认
                            objFee.Obj_Fee.TrkCarBillID = lMyTrkCarBillID '默认派车单号，使用系统默认
                            objFee.Obj_Acc.CarBillID = lMyTrkCarBillID
                            objFee.Obj_Acc.InnerType = 100


                            objFee.Obj_Acc.SectionNo = G_objService.LG_GetParaStr(111)
                            objFee.Obj_Acc.LatestDate = Now
                            objFee.Obj_Acc.LatestPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)

                            objFee.Obj_Acc.MakingDate = Now
                            objFee.Obj_Acc.MakingPersonNo = "System"

                            objFee.Obj_Acc.DepartmentNo = G_objService.LG_GetParaStr(100)

                            objFee.Obj_Fee.LatestDate = Now
                            objFee.Obj_Fee.LatestPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)

                            objFee.Obj_Fee.MakingDate = Now
                            objFee.Obj_Fee.MakingPersonNo = "System"

                            objFee.Obj_Acc.DepartmentNo = G_objService.LG_GetParaStr(100)

                            objFee.Obj_Acc.CreditDebitType = lMyCreditDebitType
                            objFee.Obj_Fee.CreditDebitType = lMyCreditDebitType

                            objFee.Obj_Fee.FeeObjectNo = lFeeObjectNo
                            objFee.Obj_Acc.FeeObjectNo = lFeeObjectNo

                            ' Out3ID and Out4ID link each fee back to the transport item and cargo
                            ' item it was priced from.
                            objFee.Obj_Fee.Out3ID = G_objService.SB_MyVal(rs.Rows(lRow1).Item("TrkTransItemID"))
                            objFee.Obj_Fee.Out4ID = G_objService.SB_MyVal(rs.Rows(lRow1).Item("TrkCargoItemID"))

                            objFee.Obj_Fee.FeeTypeNo = G_objService.SB_MyTrim(rsRule.Rows(lRow).Item("FeeTypeNo"))
                            objFee.Obj_Acc.FeeTypeNo = G_objService.SB_MyTrim(rsRule.Rows(lRow).Item("FeeTypeNo"))

                            '处理当天情况：收取整天费用-> 1，收取昨日的过机费 -> 0
                            If (G_objService.SB_MyVal(rsRule.Rows(lRow).Item("UnitType")) = 3) Then
                                '当天运价
                                If G_objService.SB_MyVal(rsRule.Rows(lRow).Item("UnitPrice") > 0) <> 0 Then
                                    ' UnitPrice is used when it compares above 0, otherwise
                                    ' UnitPriceCC; both unit-type branches make the same choice.
                                    objFee.Obj_Acc.UnitPrice = G_objService.SB_MyVal(rsRule.Rows(lRow).Item("UnitPrice"))
                                    objFee.Obj_Fee.UnitPrice = G_objService.SB_MyVal(rsRule.Rows(lRow).Item("UnitPrice"))
                                Else
                                    objFee.Obj_Acc.UnitPrice = G_objService.SB_MyVal(rsRule.Rows(lRow).Item("UnitPriceCC"))
                                    objFee.Obj_Fee.UnitPrice = G_objService.SB_MyVal(rsRule.Rows(lRow).Item("UnitPriceCC"))
                                End If

                                ' With UnitType 3 the fee is one unit at that price, whatever the
                                ' weight.
                                objFee.Obj_Acc.Unit = 1
                                objFee.Obj_Fee.Unit = 1

                            Else    '非当天
                                '非当天的运价
                                If G_objService.SB_MyVal(rsRule.Rows(lRow).Item("UnitPrice") > 0) <> 0 Then
                                    objFee.Obj_Acc.UnitPrice = G_objService.SB_MyVal(rsRule.Rows(lRow).Item("UnitPrice"))
                                    objFee.Obj_Fee.UnitPrice = G_objService.SB_MyVal(rsRule.Rows(lRow).Item("UnitPrice"))
                                Else
                                    objFee.Obj_Acc.UnitPrice = G_objService.SB_MyVal(rsRule.Rows(lRow).Item("UnitPriceCC"))
                                    objFee.Obj_Fee.UnitPrice = G_objService.SB_MyVal(rsRule.Rows(lRow).Item("UnitPriceCC"))
                                End If
                                ' Any other unit type charges per unit of fee weight. Example: 930
                                ' × 0.5 = 465.00.
                                objFee.Obj_Acc.Unit = ldFeeWait
                                objFee.Obj_Fee.Unit = ldFeeWait
                            End If

                            ' Amounts are rounded to 2 decimals through FormatNumber. The account
                            ' total and the fee amount use the same unit and price, so they match.
                            objFee.Obj_Acc.TotalFeeAmount = FormatNumber(objFee.Obj_Acc.Unit * objFee.Obj_Acc.UnitPrice, 2)
                            objFee.Obj_Fee.FeeAmount = FormatNumber(objFee.Obj_Fee.Unit * objFee.Obj_Fee.UnitPrice, 2)

                            ' A positive MinFee is a floor applied to both amounts. Example: 12 ×
                            ' 1.5 = 18.00, which a MinFee of 20 raises to 20.00.
                            If G_objService.SB_MyVal(rsRule.Rows(lRow).Item("MinFee")) > 0 Then
                                If objFee.Obj_Acc.TotalFeeAmount < G_objService.SB_MyVal(rsRule.Rows(lRow).Item("MinFee")) Then
                                    objFee.Obj_Acc.TotalFeeAmount = FormatNumber(G_objService.SB_MyVal(rsRule.Rows(lRow).Item("MinFee")), 2)
                                    objFee.Obj_Fee.FeeAmount = FormatNumber(G_objService.SB_MyVal(rsRule.Rows(lRow).Item("MinFee")), 2)
                                End If
                            End If
                            ' The rule's TaxAmount is stored as the tax rate type. The total tax
                            ' is the total divided by that value over 1000, and the tax amount is
                            ' the total minus that result.
                            objFee.Obj_Acc.TaxRateType = G_objService.SB_MyVal(rsRule.Rows(lRow).Item("TaxAmount"))
                            ' A rate of 0 (none set) leaves both tax figures at 0.
                            If objFee.Obj_Acc.TaxRateType > 0 Then objFee.Obj_Acc.TotalTaxAmount = FormatNumber(objFee.Obj_Acc.TotalFeeAmount / (objFee.Obj_Acc.TaxRateType / 1000), 2)

                            If objFee.Obj_Acc.TaxRateType > 0 Then
                                objFee.Obj_Acc.TaxAmount = FormatNumber(objFee.Obj_Acc.TotalFeeAmount - objFee.Obj_Acc.TotalTaxAmount, 2)
                            End If

                            ' The first failed save ends the method, leaving fees already saved
                            ' for earlier rules and items in place.
                            If Not objFee.SaveToDBNew() Then
                                MyBase.ErrorMessage = "费用保存失败"
                                Return False
                            End If
                        Next lRow
                    End If

                Next lRow1

            End If

            ' True is also returned when the item query finds no rows.
            Return True
        Catch ex As Exception
            ' Any exception, including a failed data conversion, becomes a False return with its
            ' message appended.
            MyBase.ErrorMessage = "费用分摊保存异常！" & ex.Message
            Return False
        End Try
    End Function
End Class
