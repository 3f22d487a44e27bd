''' <summary>
''' Keeps the stops of each line in order by LinerSiteIdx and builds that on the base record's load,
''' save and delete. SaveToDB requires LinerNo and LinerSiteNo. A new stop is rejected if the same
''' LinerSiteNo already exists on its line, and is otherwise given the next index before the base
''' save runs. Delete renumbers the remaining stops of the line from 1. MakeUp and MakeDown swap a
''' stop's index with a neighbour's by loading and saving the two records in turn on this same
''' instance, so afterwards the object holds the neighbour's data rather than the stop that was
''' asked for.
''' </summary>
Public Class TsLinerSite
    Inherits Fennoza.AWTruckBase.TsLinerSite

    Public Function SaveToDB() As Boolean
        ' Both keys are checked before any database work; a failed check sets ErrorMessage, saves
        ' nothing and returns False.
        If Me.LinerNo.Length = 0 Then
            Me.ErrorMessage = "线路编号不能为空!"
            Return False
        End If
        If Me.LinerSiteNo.Length = 0 Then
            Me.ErrorMessage = "站点不能为空!"
            Return False
        End If

        ' Only a new record gets the duplicate check and an index, so editing an existing stop
        ' never changes its position.
        If Me.ObjStatus = SysConst.SysObjStatusConstants.sysStatus_NewIdle Then
            Dim objRs As ADODB.Recordset
            objRs = G_objService.DB_ExecSelectSQL("Select LinerSiteID From TsLinerSite Where LinerNo='" & G_objService.SB_FormatSQLString(Me.LinerNo) & "' And LinerSiteNo='" & G_objService.SB_FormatSQLString(Me.LinerSiteNo) & "'", False)
            If Not objRs.EOF Then
                Me.ErrorMessage = "站点不能重复!"
                Return False
            End If

            ' New stops go after the existing ones on the same line; SubMakeNextIdx never returns
            ' less than 1.
            Me.LinerSiteIdx = Me.SubMakeNextIdx(Me.LinerNo)
        End If

        Return MyBase.SaveToDB()
    End Function

    Public Function Delete(lMyLinerSiteID As Integer) As Boolean
        If MyBase.LoadFromDB(lMyLinerSiteID) Then
            ' The line number is read before the base Delete so the stops left on that line can
            ' still be found afterwards.
            Dim strMyLinerNo As String = MyBase.LinerNo
            If MyBase.Delete(lMyLinerSiteID) Then
                Dim objRs As ADODB.Recordset
                Dim strSQL As String = ""
                Dim iLoop As Integer = 0

                ' The remaining stops are read in index order and given 1, 2, 3… in one batch of
                ' semicolon-separated updates, so indexes 1, 2, 4 left by deleting stop 3 become
                ' 1, 2, 3.
                objRs = G_objService.DB_ExecSelectSQL("Select LinerSiteID From TsLinerSite Where LinerNo='" & G_objService.SB_FormatSQLString(strMyLinerNo) & "' Order By LinerSiteIdx", False)
                Do While Not objRs.EOF
                    iLoop += 1
                    strSQL = strSQL & "Update TsLinerSite Set LinerSiteIdx=" & CStr(iLoop) & " Where LinerSiteID=" & objRs.Fields("LinerSiteID").Value & ";"

                    objRs.MoveNext()
                Loop
                If strSQL.Length > 0 Then
                    G_objService.DB_ExecUpdateSQL(strSQL, False)
                End If
                Return True
            End If
        End If

        Me.ErrorMessage = "操作数据错误!"
        Return False
    End Function

    Public Function MakeUp(lMyLinerSiteID As Integer) As Boolean
        If MyBase.LoadFromDB(lMyLinerSiteID) Then
            ' Index 1 is the first stop, so there is nothing above it.
            If Me.LinerSiteIdx <= 1 Then
                Me.ErrorMessage = "不可上移!"
                Return False
            End If

            Dim objRs As ADODB.Recordset

            ' This needs a stop at exactly LinerSiteIdx-1; a gap in the numbering ends in the "not
            ' found" error rather than a move.
            objRs = G_objService.DB_ExecSelectSQL("Select LinerSiteID From TsLinerSite Where LinerNo='" & G_objService.SB_FormatSQLString(Me.LinerNo) & "' And LinerSiteIdx=" & CStr(Me.LinerSiteIdx - 1), False)
            If objRs.EOF Then
                Me.ErrorMessage = "未找到上一个站点!"
                Return False
            End If

            ' This record is saved one place higher, then the instance is reloaded as the
            ' neighbour and saved one place lower, which swaps the two indexes.
            Me.LinerSiteIdx = Me.LinerSiteIdx - 1
            MyBase.SaveToDB()

            MyBase.LoadFromDB(objRs.Fields("LinerSiteID").Value)
            Me.LinerSiteIdx = Me.LinerSiteIdx + 1
            MyBase.SaveToDB()
            Return True
        End If

        Me.ErrorMessage = "操作数据错误!"
        Return False
    End Function

    Public Function MakeDown(lMyLinerSiteID As Integer) As Boolean
        If MyBase.LoadFromDB(lMyLinerSiteID) Then

            Dim objRs As ADODB.Recordset

            ' Any later stop allows the move, and the ordering makes the first row the nearest one
            ' below.
            objRs = G_objService.DB_ExecSelectSQL("Select LinerSiteID From TsLinerSite Where LinerNo='" & G_objService.SB_FormatSQLString(Me.LinerNo) & "' And LinerSiteIdx>" & CStr(Me.LinerSiteIdx) & " Order By LinerSiteIdx", False)
            If objRs.EOF Then
                Me.ErrorMessage = "不可下移!"
                Return False
            End If

            ' With adjacent indexes such as 2 and 3, this record goes to 3 and the stop found goes
            ' to 2.
            Me.LinerSiteIdx = Me.LinerSiteIdx + 1
            MyBase.SaveToDB()

            MyBase.LoadFromDB(objRs.Fields("LinerSiteID").Value)
            Me.LinerSiteIdx = Me.LinerSiteIdx - 1
            MyBase.SaveToDB()
            Return True
        End If

        Me.ErrorMessage = "操作数据错误!"
        Return False
    End Function

    Private Function SubMakeNextIdx(strMyLinerNo As String) As Integer
        Dim iValue As Integer
        ' Asks the service for the next LinerSiteIdx among rows of this line only, passing "1" as
        ' the starting value, then clamps the number so a stop never gets 0 or a negative index.
        iValue = G_objService.SB_MyVal(G_objService.SB_GetNextIndex("TsLinerSite", "LinerSiteIdx", " And (TsLinerSite.LinerNo='" & G_objService.SB_FormatSQLString(strMyLinerNo) & "')", "1"))
        If iValue < 1 Then iValue = 1
        Return iValue
    End Function
End Class
