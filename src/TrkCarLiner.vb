''' <summary>
''' Reorders the stops that share a TrkCarBillID by swapping LinerSiteIdx values between two
''' neighbouring TrkCarLiner rows. MakeUp and MakeDown each load the chosen row into this same
''' object and save it with its new index. They then reload the instance with the neighbour and save
''' that too, so after a successful call the object holds the neighbour, not the row that was passed
''' in. A private helper turns a route number into an index of at least 1.
''' </summary>
Public Class TrkCarLiner
    Inherits AWTruckBase.TrkCarLiner
    ''----------------------------------------------------------------------------------
    '' 功　能: 上移
    ''----------------------------------------------------------------------------------
    Public Function MakeUp(lMyTrkCarLinerID As Integer) As Boolean
        Dim objMyRS As ADODB.Recordset

        If Me.LoadFromDB(lMyTrkCarLinerID) Then
            ' A row whose index cannot be loaded falls through to the generic error at the end; an
            ' index of 1 or below is already the top.
            If Me.LinerSiteIdx <= 1 Then
                ErrorMessage = "不可上移!"
                Return False
            End If

            '查找上一个
            objMyRS = G_objService.DB_ExecSelectSQL("Select TrkCarLinerID From TrkCarLiner Where TrkCarBillID=" & Me.TrkCarBillID & " And LinerSiteIdx=" & CStr((Me.LinerSiteIdx - 1)), False)
            ' Only the row with exactly this index minus one counts. A gap in the numbering, such
            ' as 3 with no 2, stops the move here, whereas MakeDown takes the next greater index.
            If objMyRS.EOF Then
                errormessage = "未找到上一个站点!"
                Return False
            End If

            '修改,放到上一个

            Me.LinerSiteIdx = Me.LinerSiteIdx - 1
            ' The neighbour's ID was read before this save, so the lookup cannot match this row at
            ' its new index. Example: this row at 3 and the neighbour at 2 end as 2 and 3.
            Me.SaveToDB()

            '加入到下一个

            Me.LoadFromDB(objMyRS.Fields("TrkCarLinerID").Value)

            Me.LinerSiteIdx = Me.LinerSiteIdx + 1


            Me.SaveToDB()

            Return True

        End If
        ErrorMessage = "操作数据错误!"
        Return False
    End Function
    ''----------------------------------------------------------------------------------
    '' 功　能: 下移
    ''----------------------------------------------------------------------------------
    Public Function MakeDown(lMyTrkCarLinerID As Integer) As Boolean
        Dim objMyRS As ADODB.Recordset

        ' Moves the stop one place down. The neighbour is the stop with the next greater index,
        ' and the two swap indexes, so a gap left by a deletion stays. Afterwards this object
        ' holds the neighbour.
        If Me.LoadFromDB(lMyTrkCarLinerID) Then
            ' Kept because LinerSiteIdx is overwritten below before the neighbour receives the
            ' original value. Example: this row at 2 with the next greater at 5 ends with this row
            ' at 5 and the neighbour at 2.
            Dim lMyIdx As Integer = Me.LinerSiteIdx

            '查找下一个
            objMyRS = G_objService.DB_ExecSelectSQL("Select TrkCarLinerID,LinerSiteIdx From TrkCarLiner Where TrkCarBillID=" & Me.TrkCarBillID & " And LinerSiteIdx>" & CStr(Me.LinerSiteIdx) & " Order By LinerSiteIdx", False)
            ' The rows are sorted ascending, so the first row is the nearest greater index; an
            ' empty result means this is the last stop.
            If objMyRS.EOF Then
                errormessage = "不可下移!"
                Return False
            End If

            '修改,放到下一个


            Me.LinerSiteIdx = G_objService.SB_MyVal(objMyRS.Fields("LinerSiteIdx").Value)

            Me.SaveToDB()

            '加入到上一个

            Me.LoadFromDB(objMyRS.Fields("TrkCarLinerID").Value)

            Me.LinerSiteIdx = lMyIdx


            Me.SaveToDB()

            Return True

        End If
        ErrorMessage = "操作数据错误!"
        Return False
    End Function
    ''-----------------------------------------------------------------------------------
    ''功能:    自动生成下一个idx
    ''参数:
    ''strMyLinerNo   --路线编号

    ''返回:   lidx为计算的idx
    ''-----------------------------------------------------------------------------------
    Private Function SubMakeNextIdx(strMyLinerNo As String) As Integer
        Dim lIdx As Integer
        ' Single quotes in the route number are doubled before the number goes into the filter.
        ' The returned value passes through SB_MyVal, and anything below 1 becomes 1.
        lIdx = Me.G_objService.SB_MyVal(Me.G_objService.SB_GetNextIndex("TsLinerSite", "LinerSiteIdx", _
                                        " And (TsLinerSite.LinerNo='" & Replace(strMyLinerNo, "'", "''") & "')", "1"))
        If lIdx < 1 Then
            lIdx = 1
        End If
        Return lIdx
    End Function
End Class
