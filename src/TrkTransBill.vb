' Extends the base transport bill with a flow number on create, guarded deletion, total rebuilding
' and depart or cancel-depart status changes. SubJudge checks the linked vehicle load and then
' hands off to Delete. Delete re-checks the push condition, removes each item, deletes the bill
' through the base class, and then updates the vehicle load and the order. MakeTotal sums the item
' columns into the bill and cascades to the load and order totals. MakeDepart and MakeDepartCancel
' load the bill first, because their status checks and log entries read the loaded fields.
Imports ADODB

Imports Fennoza.AWSysBase
Imports Fennoza.AWFMSMainBase
Imports Fennoza.AWTruckBase


Public Class TrkTransBill
    Inherits AWTruckBase.TrkTransBill

    ''' <summary>
    ''' A flow number is generated only for a new object whose number is still empty. A number that
    ''' is already set is kept, and saving an existing bill never regenerates it.
    ''' </summary>
    Public Function SaveToDB() As Boolean
        If Me.ObjStatus = SysConst.SysObjStatusConstants.Create Then
            If Me.TransBillFlowNo.Length = 0 Then Me.TransBillFlowNo = G_objService.FL_GenerateFlowNo(SysBusDocConstants.TrkTransBill, "")
        End If

        If Not MyBase.SaveToDB Then Return False
        Return True
    End Function

    '目的：判断能否删除订单
    Public Function SubJudge(ByVal lMyTrkTransBillID As Integer) As Boolean
        Dim dt As DataTable
        Dim lsql As String

        lsql = "select TrkCarBill.CarBillStatus,CarAirSeaType from TrkCarBill"
        lsql = lsql & " inner join TrkTransBill on TrkCarBill.TrkCarBillID=TrkTransBill.TrkCarBillID"
        lsql = lsql & " where TrkTransBill.TrkTransBillID =" & lMyTrkTransBillID
        dt = Me.G_objService.DB_ExecSelectSQLTable(lsql, False)
        ' Only the first joined row is read. A vehicle load status of 35 or more blocks the
        ' delete. A bill with no vehicle load yet goes on to the delete.
        If dt.Rows.Count > 0 AndAlso Me.G_objService.SB_MyVal(dt.Rows(0)("CarBillStatus")) >= SysConst.TMSCarBillStatus.CarDepart Then
            ErrorMessage = "已经装货完成，不可删除!"
            Return False
        End If

        ' This check blocks on any CarAirSeaType of 1 or more. Delete alone blocks only on exactly
        ' 1 together with a non-blank CarBillCode, so calling Delete directly is looser than going
        ' through here.
        If dt.Rows.Count > 0 AndAlso Me.G_objService.SB_MyVal(dt.Rows(0)("CarAirSeaType")) >= 1 Then
            ErrorMessage = "运单推送联塑。不可取消配载"
            Return False
        End If
        Return Me.Delete(lMyTrkTransBillID)
    End Function
    '目的：删除一个TrkTransBill
    Public Function Delete(ByVal lMyTrkTransBillID As Integer) As Boolean
        Dim lsql As String = ""
        Dim dt As DataTable = Nothing

        lsql = ""
        lsql += vbCrLf + "Select"
        lsql += vbCrLf + vbTab + "TrkCarBill.TrkCarBillID"
        lsql += vbCrLf + "From "
        lsql += vbCrLf + vbTab + "TrkTransBill Inner Join TrkCarBill On TrkTransBill.TrkCarBillID = TrkCarBill.TrkCarBillID"
        lsql += vbCrLf + "Where "
        lsql += vbCrLf + vbTab + "TrkTransBill.TrkTransBillID=" & lMyTrkTransBillID
        lsql += vbCrLf + vbTab + "And CarAirSeaType=1"
        lsql += vbCrLf + vbTab + "And CarBillCode<>''"
        dt = G_objService.DB_ExecSelectSQLTable(lsql, False)
        If dt.Rows.Count > 0 Then
            ErrorMessage = "运单已推送至联塑，前先弃审运单！！"
            Return False
        End If

        ' Loads the bill into this object. The TrkCarBillID and OrderBillID read below come from
        ' this load.
        If Not MyBase.LoadFromDB(lMyTrkTransBillID) Then Return False

        Dim lsql1 As String
        Dim rsTrkTransItem As New Recordset
        lsql1 = "Select TrkTransItemID,TransArriQty From TrkTransItem Where (TrkTransBillID=" & lMyTrkTransBillID & ")"
        rsTrkTransItem = G_objService.DB_ExecSelectSQL(lsql1, False)
        ' Items are deleted one at a time through TrkTransItem.Delete. The first failure returns
        ' False with that item's message. Items already removed stay deleted, and the bill row is
        ' left in place.
        If Not rsTrkTransItem.EOF Then
            Dim objTrkTransItem As New TrkTransItem
            objTrkTransItem.SetService(Me.G_objService)
            While Not rsTrkTransItem.EOF
                If objTrkTransItem.Delete(G_objService.SB_MyVal(rsTrkTransItem.Fields("TrkTransItemID").Value)) = False Then
                    ErrorMessage = "删除TransItem错误!  " & objTrkTransItem.ErrorMessage
                    Return False
                End If
                rsTrkTransItem.MoveNext()
            End While
        End If


        ' Both ids are kept in locals for the updates that follow the base delete.
        Dim iTrkCarBillID As Integer = Me.TrkCarBillID
        Dim iOrderBillID As Integer = Me.OrderBillID

        If MyBase.Delete(lMyTrkTransBillID) Then
            ' Load totals are rebuilt only for ids above 1. The empty-load status reset below is
            ' not limited by this test.
            If iTrkCarBillID > 1 Then
                Dim objTrkCarBill As New TrkCarBill
                objTrkCarBill.SetService(Me.G_objService)
                objTrkCarBill.MakeTotal(iTrkCarBillID)
            End If


            Dim strsql As String
            Dim dt2 As DataTable

            strsql = "select TrkTransBillID from TrkTransBill where TrkCarBillID=" & iTrkCarBillID

            dt2 = Nothing
            dt2 = Me.G_objService.DB_ExecSelectSQLTable(strsql, False)
            ' When no bill still points at this load, the load's CarBillStatus is set back to 0.
            If dt2.Rows.Count = 0 Then
                G_objService.DB_ExecUpdateSQL("update TrkCarBill set CarBillStatus=0 where TrkCarBillID=" & iTrkCarBillID, False)
            End If
            ' The order status is set to 5 in every successful delete. The results of these
            ' follow-up updates are not checked, and the method returns True regardless.
            G_objService.DB_ExecUpdateSQL("UpDate SvcOrderBill Set StatusOrderBillType=5 Where OrderBillID=" & iOrderBillID, False)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Ids below 1 are ignored. A separate instance is loaded, so this object's own fields are left
    ''' untouched. If that load fails, nothing is updated.
    ''' </summary>
    Public Sub MakeTotal(ByVal lMyTrkTransBillID As Integer)
        If lMyTrkTransBillID < 1 Then Exit Sub
        Dim tmpTrkTransBill As New TrkTransBill

        tmpTrkTransBill.SetService(G_objService)
        Dim lsql As String = ""
        If tmpTrkTransBill.LoadFromDB(lMyTrkTransBillID) Then
            lsql = "Update TrkTransBill Set "
            ' Each column is the sum of the matching item column for this bill. ISNULL turns an
            ' empty set into 0. For example, items with TransItemQty 3 and 5 give TransBillQty 8,
            ' and a bill with no items gets zeros throughout.
            lsql += vbCrLf + "TransBillQty=(Select ISNULL(SUM(TransItemQty),0) From TrkTransItem Where TrkTransItem.TrkTransBillID=" & lMyTrkTransBillID & "),"
            lsql += vbCrLf + "TransBillWT=(Select ISNULL(SUM(TransItemWT),0) From TrkTransItem Where TrkTransItem.TrkTransBillID=" & lMyTrkTransBillID & "),"
            lsql += vbCrLf + "TransBillVol=(Select ISNULL(SUM(TransItemVol),0) From TrkTransItem Where TrkTransItem.TrkTransBillID=" & lMyTrkTransBillID & "),"

            lsql += vbCrLf + "TransBillArriQty=(Select ISNULL(SUM(TransArriQty),0) From TrkTransItem Where TrkTransItem.TrkTransBillID=" & lMyTrkTransBillID & "),"
            lsql += vbCrLf + "TransBillArriWT=(Select ISNULL(SUM(TransArriWT),0) From TrkTransItem Where TrkTransItem.TrkTransBillID=" & lMyTrkTransBillID & "),"
            lsql += vbCrLf + "TransBillArriVol=(Select ISNULL(SUM(TransArriVol),0) From TrkTransItem Where TrkTransItem.TrkTransBillID=" & lMyTrkTransBillID & "),"

            lsql += vbCrLf + "TansBillBadQty=(Select ISNULL(SUM(TransItemBadQty),0) From TrkTransItem Where TrkTransItem.TrkTransBillID=" & lMyTrkTransBillID & "),"
            lsql += vbCrLf + "TansBillBadWT=(Select ISNULL(SUM(TransItemBadWT),0) From TrkTransItem Where TrkTransItem.TrkTransBillID=" & lMyTrkTransBillID & "),"
            lsql += vbCrLf + "TansBillBadVol=(Select ISNULL(SUM(TransItemBadVol),0) From TrkTransItem Where TrkTransItem.TrkTransBillID=" & lMyTrkTransBillID & "),"

            lsql += vbCrLf + "TransBillSmallQty=(Select ISNULL(SUM(TransItemSmallQty),0) From TrkTransItem Where TrkTransItem.TrkTransBillID=" & lMyTrkTransBillID & "),"
            lsql += vbCrLf + "TransBillSmallWT=(Select ISNULL(SUM(TransItemSmallWT),0) From TrkTransItem Where TrkTransItem.TrkTransBillID=" & lMyTrkTransBillID & "),"
            lsql += vbCrLf + "TransBillSmallVol=(Select ISNULL(SUM(TransItemSmallVol),0) From TrkTransItem Where TrkTransItem.TrkTransBillID=" & lMyTrkTransBillID & "),"

            lsql += vbCrLf + "TransBillSignQty=(Select ISNULL(SUM(TransItemSignQty),0) From TrkTransItem Where TrkTransItem.TrkTransBillID=" & lMyTrkTransBillID & "),"
            lsql += vbCrLf + "TransBillSignWT=(Select ISNULL(SUM(TransItemSignWT),0) From TrkTransItem Where TrkTransItem.TrkTransBillID=" & lMyTrkTransBillID & "),"
            lsql += vbCrLf + "TransBillSignVol=(Select ISNULL(SUM(TransItemSignVol),0) From TrkTransItem Where TrkTransItem.TrkTransBillID=" & lMyTrkTransBillID & ")"

            lsql += " Where TrkTransBillID=" & lMyTrkTransBillID

            G_objService.DB_ExecUpdateSQL(lsql, False)

            ' The vehicle load is re-totalled for any id above 0. The order is re-totalled only
            ' for ids above 1.
            If tmpTrkTransBill.TrkCarBillID > 0 Then
                Dim tmpTrkCarBill As New TrkCarBill
                tmpTrkCarBill.SetService(G_objService)
                tmpTrkCarBill.MakeTotal(tmpTrkTransBill.TrkCarBillID)
            End If

            If tmpTrkTransBill.OrderBillID > 1 Then
                Dim objTrkOrderBill As New TrkOrderBill
                objTrkOrderBill.SetService(Me.G_objService)
                objTrkOrderBill.MakeTotal(tmpTrkTransBill.OrderBillID)
            End If

        End If


    End Sub

    ''' <summary>
    ''' Allowed only while the loaded status is below StatusDepart. Departure writes the status and
    ''' the current service time in one SQL update. A log entry is written only on success, and on
    ''' failure the service's error message is copied over.
    ''' </summary>
    Public Function MakeDepart(ByVal lMyTrkTransBillID As Integer) As Boolean
        If MyBase.LoadFromDB(lMyTrkTransBillID) = False Then Return False


        If Me.TransBillStatus >= SysConst.TMSTransBillStatus.StatusDepart Then
            Me.ErrorMessage = "当前状态错误!"
            Return False
        End If
        Dim lsql As String
        ' The row is changed by SQL only, so this object's TransBillStatus still holds the status
        ' from before the update.
        lsql = "Update TrkTransBill Set TransBillStatus=" & SysConst.TMSTransBillStatus.StatusDepart & ",TransDepartDate='" & G_objService.SB_GetTimeNow() & "' Where TrkTransBillID=" & lMyTrkTransBillID
        Dim lFlag As Boolean
        lFlag = Me.G_objService.DB_ExecUpdateSQL(lsql, False)
        If lFlag Then
            G_MakeLogTMS(G_objService, SysLogType.Log_TMS_OrderBill, "订单运输发车!", Me.OrderBillID, Me.TrkCarBillID, -1, Me.TrkTransBillID)
            Return True
        Else
            Me.ErrorMessage = G_objService.ErrorMessage
            Return False
        End If
    End Function

    ''' <summary>
    ''' Allowed only when the status is exactly StatusDepart. It moves the bill back to StatusInit
    ''' and sets TransDepartDate to 1900-01-01. Logging and error handling mirror MakeDepart.
    ''' </summary>
    Public Function MakeDepartCancel(ByVal lMyTrkTransBillID As Integer) As Boolean
        If MyBase.LoadFromDB(lMyTrkTransBillID) = False Then Return False


        If Me.TransBillStatus <> SysConst.TMSTransBillStatus.StatusDepart Then
            Me.ErrorMessage = "当前状态错误!"
            Return False
        End If
        Dim lsql As String
        lsql = "Update TrkTransBill Set TransBillStatus=" & SysConst.TMSTransBillStatus.StatusInit & ",TransDepartDate='1900-01-01' Where TrkTransBillID=" & lMyTrkTransBillID
        Dim lFlag As Boolean
        lFlag = Me.G_objService.DB_ExecUpdateSQL(lsql, False)
        If lFlag Then
            G_MakeLogTMS(G_objService, SysLogType.Log_TMS_OrderBill, "订单运输取消发车!", Me.OrderBillID, Me.TrkCarBillID, -1, Me.TrkTransBillID)
            Return True
        Else
            Me.ErrorMessage = G_objService.ErrorMessage
            Return False
        End If
    End Function

End Class
