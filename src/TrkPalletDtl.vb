' Saves pallet detail rows and then refreshes the owning pallet's totals through
' TrkPallet.MakeTotal.
Imports Fennoza.AWSysBase
Imports Fennoza.AWTruckBase

Public Class TrkPalletDtl : Inherits AWTruckBase.TrkPalletDtl
    Public Function SaveToDB() As Boolean
        G_objService.DB_BeginTrans()
        If MyBase.SaveToDB Then
            ' Totals are recalculated only after the commit, outside the transaction, and are
            ' skipped when the pallet ID is below 1.
            G_objService.DB_CommitTrans()

            If MyBase.TrkPalletID >= 1 Then
                Dim MyTrkPallet As New TrkPallet
                MyTrkPallet.SetService(G_objService)
                MyTrkPallet.MakeTotal(MyBase.TrkPalletID)
            End If
            Return True
        Else
            G_objService.DB_RollbackTrans()
            Return False
        End If

    End Function

    Public Sub MakeTotal(ByVal lMyTrkPalltDtlID As Integer)
        If lMyTrkPalltDtlID < 1 Then Exit Sub
        ' Loading replaces this object's own data with the given detail row before its pallet is
        ' recalculated.
        If MyBase.LoadFromDB(lMyTrkPalltDtlID) Then
            ''重计算总个数
            If MyBase.TrkPalletID > 0 Then
                Dim MyTrkPallet As New TrkPallet
                MyTrkPallet.SetService(G_objService)
                MyTrkPallet.MakeTotal(MyBase.TrkPalletID)
            End If

        End If
    End Sub
End Class
