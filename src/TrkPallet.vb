' Records how many pieces of a cargo item go onto a pallet and keeps the pallet's summary columns
' in step with its detail rows. MakePallet checks the quantity against what is still unpalletised
' and creates a pallet when given a negative ID. It then inserts or tops up the single detail row
' for that pallet and cargo item. Saving a detail row through TrkPalletDtl.SaveToDB then calls
' MakeTotal, which rewrites the pallet's piece total and its cargo number and name lists from the
' detail rows.
Option Explicit On

Imports Fennoza.AWSysBase
Imports Fennoza.AWTruckBase

Public Class TrkPallet : Inherits AWTruckBase.TrkPallet
    Public Function SaveToDB() As Boolean
        ' The flow code call and the base save both run between DB_BeginTrans and the commit or
        ' rollback below.
        G_objService.DB_BeginTrans()

        ' Only a new object with an empty flow code gets one generated.
        If MyBase.ObjStatus = SysConst.SysObjStatusConstants.ObjNew Then
            If MyBase.PalletFlowCode.Length = 0 Then
                MyBase.PalletFlowCode = G_objService.FL_GenerateFlowNo(1005, "")
            End If
        End If

        If MyBase.SaveToDB() Then
            G_objService.DB_CommitTrans()
            Return True
        Else
            G_objService.DB_RollbackTrans()
            Return False
        End If
    End Function
    Public Function MakePallet(lMyTrkPalletID As Integer, lMyTrkCargoItemID As Integer, strPltBarCode As String, lQty As Decimal, strLocationNo As String) As Boolean
        If lQty <= 0 Then
            ErrorMessage = "件数不能为0!"
            Return False
        End If

        ''获取库存记录的对象
        Dim MyTrkCargoItem As New TrkCargoItem
        MyTrkCargoItem.SetService(G_objService)
        If Not MyTrkCargoItem.LoadFromDB(lMyTrkCargoItemID) Then
            ErrorMessage = "货物InItemID=" & lMyTrkCargoItemID & "未找到!"
            Return False
        End If
        ' lSum is the quantity of this cargo item already placed on any pallet, counted across all
        ' its detail rows.
        Dim lSum As Decimal
        lSum = SubTrkGetQtyPalletDtl(G_objService, " And TrkCargoItemID=" & lMyTrkCargoItemID.ToString)
        ' Example: CargoItemQty 10, lSum 7 and lQty 4 leaves 3 unpalletised, less than 4, so the
        ' call fails; lQty 3 would pass.
        If MyTrkCargoItem.CargoItemQty - lSum < lQty Then
            ErrorMessage = "装托件数不能大于此货物未装托件数!(InQty=" & MyTrkCargoItem.CargoItemQty & " PalletQty=" & lSum & " Qty=" & lQty & ")"
            Return False
        End If

        Dim MyTrkPallet As New TrkPallet
        MyTrkPallet.SetService(G_objService)
        Dim MyTrkPalletDtl As New TrkPalletDtl
        MyTrkPalletDtl.SetService(G_objService)
        ' A negative ID asks for a new pallet filled from the cargo item; a non-negative ID is
        ' used as given without loading that pallet.
        If lMyTrkPalletID < 0 Then ''自己提供托盘编号
            MyTrkPallet.ClearData(False)
            MyTrkPallet.OrderBillID = MyTrkCargoItem.OrderBillID
            MyTrkPallet.PalletCargoNos = MyTrkCargoItem.TrkCargoNo
            MyTrkPallet.PalletCargoNames = MyTrkCargoItem.TrkCargoName
            MyTrkPallet.PalletBarCode = strPltBarCode
            MyTrkPallet.LocationNo = strLocationNo
            MyTrkPallet.MakingDate = Now
            MyTrkPallet.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
            ' This derived SaveToDB commits on its own; if it fails, lMyTrkPalletID stays negative
            ' and the check below reports it.
            If MyTrkPallet.SaveToDB() Then
                lMyTrkPalletID = MyTrkPallet.TrkPalletID
            End If

        End If
        If lMyTrkPalletID < 0 Then
            ErrorMessage = "生成托盘错误!"
            Return False
        End If

        Dim strSQL As String
        ' One detail row is kept per pallet and cargo item, so a repeat call on the same pair adds
        ' to that row instead of inserting another.
        strSQL = "Select TrkPalletDtlID From TrkPalletDtl Where TrkPalletID=" & lMyTrkPalletID & " And TrkCargoItemID=" & lMyTrkCargoItemID
        Dim rsTemp As ADODB.Recordset
        rsTemp = G_objService.DB_ExecSelectSQL(strSQL, False)
        If rsTemp.EOF Then
            MyTrkPalletDtl.ClearData(False)
            MyTrkPalletDtl.TrkCargoItemID = MyTrkCargoItem.TrkCargoItemID
            MyTrkPalletDtl.TrkPalletID = lMyTrkPalletID
            MyTrkPalletDtl.PalletDtlQty = lQty
            MyTrkPalletDtl.MakingDate = Now
            MyTrkPalletDtl.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
            ' The guard avoids dividing by zero; packages are prorated and rounded up, e.g.
            ' CargoItemPkgQty 5, CargoItemQty 10, lQty 3 gives Math.Ceiling(1.5) = 2.
            If MyTrkCargoItem.CargoItemQty > 0 Then
                MyTrkPalletDtl.PalletDtlPkgQty = Math.Ceiling(MyTrkCargoItem.CargoItemPkgQty * (lQty / MyTrkCargoItem.CargoItemQty))
            End If
            ''保存
            If MyTrkPalletDtl.SaveToDB() = False Then
                ErrorMessage = MyTrkPalletDtl.ErrorMessage
                Return False
            End If
        Else
            ''已有记录,将件数相加
            If MyTrkPalletDtl.LoadFromDB(CInt(rsTemp.Fields("TrkPalletDtlID").Value)) Then
                MyTrkPalletDtl.PalletDtlQty = MyTrkPalletDtl.PalletDtlQty + lQty
                If MyTrkCargoItem.CargoItemQty > 0 Then
                    ' Packages are recomputed from the merged total, not added: stored 3 plus lQty
                    ' 4 gives Math.Ceiling(5 * 7 / 10) = 4.
                    MyTrkPalletDtl.PalletDtlPkgQty = Math.Ceiling(MyTrkCargoItem.CargoItemPkgQty * (MyTrkPalletDtl.PalletDtlQty / MyTrkCargoItem.CargoItemQty))
                End If
                If MyTrkPalletDtl.SaveToDB() = False Then
                    ErrorMessage = MyTrkPalletDtl.ErrorMessage
                    Return False
                End If
            End If
        End If
        ' The pallet and detail saves commit separately, so a failed detail save leaves a newly
        ' created pallet in place.
        Return True
    End Function

    '计算总件数
    Public Sub MakeTotal(lMyTrkPalletID As Integer)
        ''计算总件数及货物名称,代码

        Dim MyTrkPallet As New TrkPallet
        MyTrkPallet.SetService(G_objService)
        ' The load only confirms the pallet exists; an unknown ID changes nothing.
        If Not MyTrkPallet.LoadFromDB(lMyTrkPalletID) Then
            Exit Sub
        End If

        Dim strCargoNo As String = ""
        Dim strCargoName As String = ""
        Dim strSQL As String
        ' Pieces are rebuilt from all detail rows, 0 when there are none.
        strSQL = "Update TrkPallet Set PalletPcsQty=(Select ISNULL(SUM(PalletDtlQty),0) From TrkPalletDtl Where TrkPalletDtl.TrkPalletID=TrkPallet.TrkPalletID)"
        strSQL &= " Where TrkPallet.TrkPalletID=" & lMyTrkPalletID
        G_objService.DB_ExecUpdateSQL(strSQL, False)

        ' The left join lets a cargo number through with a null material name when no MTMaterial
        ' row matches.
        strSQL = "Select TrkCargoItem.TrkCargoNo,MTMaterial.MaterialNameC"

        strSQL &= " From TrkPalletDtl,TrkCargoItem LEFT JOIN MTMaterial ON TrkCargoItem.TrkCargoNo=MTMaterial.MaterialNo"

        strSQL &= " Where TrkPalletDtl.TrkCargoItemID=TrkCargoItem.TrkCargoItemID And TrkPalletDtl.TrkPalletID=" & lMyTrkPalletID
        Dim rsTemp As ADODB.Recordset
        rsTemp = G_objService.DB_ExecSelectSQL(strSQL, False)
        Do While Not rsTemp.EOF
            ' Each entry is prefixed with two spaces, so a non-empty list starts with them; with
            ' no detail rows both lists are written as empty strings.
            strCargoNo = strCargoNo & "  " & G_objService.SB_MyTrim(rsTemp.Fields("TrkCargoNo").Value)
            strCargoName = strCargoName & "  " & G_objService.SB_MyTrim(rsTemp.Fields("MaterialNameC").Value)
            rsTemp.MoveNext()
        Loop
        strCargoNo = Left(strCargoNo, 128)
        strCargoName = Left(strCargoName, 512)
        ' This replaces the PalletCargoNames set from TrkCargoName at creation with names from
        ' MTMaterial.
        strSQL = "Update TrkPallet Set PalletCargoNos='" & G_objService.SB_FormatSQLString(strCargoNo) & "',PalletCargoNames='" & G_objService.SB_FormatSQLString(strCargoName) & "' Where TrkPalletID=" & lMyTrkPalletID
        G_objService.DB_ExecUpdateSQL(strSQL, False)
    End Sub

    ''' <summary>
    ''' The parameter shadows the shared G_objService, so the caller picks the service; strAttSQL is
    ''' extra filter text joined on by SB_AddSQLString.
    ''' </summary>
    Public Function SubTrkGetQtyPalletDtl(ByVal G_objService As SysServer, ByVal strAttSQL As String) As Decimal
        Dim rsTemp As ADODB.Recordset
        rsTemp = G_objService.DB_ExecSelectSQL(G_objService.SB_AddSQLString("Select Sum(PalletDtlQty) from TrkPalletDtl", strAttSQL), False)
        If Not rsTemp.EOF Then
            ' An aggregate query returns a row even when nothing matches, so that case reaches
            ' SB_MyVal with a null sum rather than the EOF branch.
            Return G_objService.SB_MyVal(rsTemp.Fields(0).Value)
        Else
            Return 0
        End If
    End Function
End Class
