' Saves and deletes stock detail rows through the base class, then keeps dependent totals current.
' After a base save or delete succeeds, the linked TrkTransItem and TrkStockItem rows have their
' totals recomputed through their MakeTotal methods, each given the shared G_objService first.
' TrkStockItem.MakeTotal in turn recomputes its TrkStock and TrkCargoItem totals, so one detail
' change ripples upward. The base operation must succeed before any recalculation runs, so the
' sums read the changed rows.
Option Strict Off

Public Class TrkStockDetail
    Inherits Fennoza.AWTruckBase.TrkStockDetail
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Checks run only for new records: all three IDs must be at least 1 and the quantity nonzero,
    ''' otherwise ErrorMessage is set and False is returned before anything is written. Existing
    ''' records skip these checks.
    ''' </summary>
    Public Function SaveToDB() As Boolean
        If Me.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.OBJSTAT_NEWREC Then
            If Me.TrkCargoItemID < 1 Then
                Me.ErrorMessage = "TrkCargoItemID不能为空!"
                Return False
            End If
            If Me.TrkStockItemID < 1 Then
                Me.ErrorMessage = "TrkStockItemID不能为空!"
                Return False
            End If
            If Me.TrkStockID < 1 Then
                Me.ErrorMessage = "TrkStockID不能为空!"
                Return False
            End If
            If Me.StockDtlQty = 0 Then
                Me.ErrorMessage = "入库明细数量不能为空!"
                Return False
            End If
        End If
        Dim lTransItemID As Int32 = 0
        Dim lStockItemID As Int32 = 0
        ' The IDs are read after the base save, so the recalculation uses the values as saved; an
        ' ID below 1 means there is no linked row, and that recalculation is skipped.
        If MyBase.SaveToDB() Then
            lTransItemID = Me.TrkTransItemID
            lStockItemID = Me.TrkStockItemID

            If lTransItemID > 0 Then
                Dim oTrkTransItem As New TrkTransItem
                oTrkTransItem.SetService(G_objService)
                oTrkTransItem.MakeTotal(lTransItemID)
            End If


            If lStockItemID >= 1 Then
                Dim oTrkStockItem As New TrkStockItem
                oTrkStockItem.SetService(G_objService)
                oTrkStockItem.MakeTotal(lStockItemID)
            End If


            If lTransItemID > 0 Then
                Dim oTrkTransItem As New TrkTransItem
                oTrkTransItem.SetService(G_objService)
                oTrkTransItem.MakeTotal(lTransItemID)
            End If


            Return True
        Else
            Return False
        End If

    End Function

    Public Function Delete(ByVal lMyTrkStockDetailID As Int32) As Boolean
        ' The record is loaded first because its linked IDs can no longer be read once the row is
        ' deleted; if loading or deleting fails, False is returned and no totals change.
        If Me.LoadFromDB(lMyTrkStockDetailID) Then
            Dim lTransItemID As Int32 = Me.TrkTransItemID
            Dim lStockItemID As Int32 = Me.TrkStockItemID
            If MyBase.Delete(lMyTrkStockDetailID) Then
                If lTransItemID > 0 Then
                    Dim oTrkTransItem As New TrkTransItem
                    oTrkTransItem.SetService(G_objService)
                    oTrkTransItem.MakeTotal(lTransItemID)
                End If
                If lStockItemID >= 1 Then
                    Dim oTrkStockItem As New TrkStockItem
                    oTrkStockItem.SetService(G_objService)
                    oTrkStockItem.MakeTotal(lStockItemID)
                End If
                Return True
            End If
        End If
        Return False
    End Function
End Class
