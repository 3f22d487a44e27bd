''' <summary>
''' Stores server-side button scripts as VB source in SysFormListBtn rows keyed by InnerIdx, then
''' runs them through SubExecScript on a fresh service. One test checks that a script gets the
''' call's parameters and arguments and can write rows. The other checks that an unknown button and
''' an uncompilable body both return False.
''' </summary>
Public Class ScriptTests

    Private Shared Sub AddButton(objSvc As SysServer, lInnerIdx As Integer, strBody As String)
        ' Single quotes are doubled so that a body holding VB string literals survives inside the
        ' SQL literal; if the insert fails, the test stops here.
        Assert.True(objSvc.DB_ExecUpdateSQL("Insert Into SysFormListBtn (InnerIdx, ServerBody) Values (" & lInnerIdx & ",'" & strBody.Replace("'", "''") & "')"))
    End Sub

    <Fact>
    Public Sub ButtonScriptRunsWithItsParameters()
        Dim objSvc = NewService()
        objSvc.DB_ExecUpdateSQL("Insert Into SysSystemList Values (9105, 'Newtonsoft.Json.dll')")
        AddButton(objSvc, 7,
            "Public Class Script" & vbCrLf &
            "    Public Shared Function Main(objSvc As Fennoza.AWSysBase.SysServer, oParas() As Object, oArgs() As Object) As Object" & vbCrLf &
            "        Return objSvc.DB_ExecUpdateSQL(""Insert Into SysSystemList Values ("" & oParas(0) & "",'"" & oParas(1) & ""/"" & oParas(2) & ""/"" & oArgs(0).GetType().Name & ""')"")" & vbCrLf &
            "    End Function" & vbCrLf &
            "End Class")
        ' The extra values 500, A and B arrive as oParas(0) to oParas(2); if the call fails, the
        ' debug log's note becomes the assertion message.
        Assert.True(SubExecScript(objSvc, 7, 500, "A", "B"), CStr(Scalar(objSvc, "Select DebugNote From SysDebugLog")))
        ' The row the script wrote shows that oArgs(0) is a SysBaseAjax instance.
        Assert.Equal("A/B/SysBaseAjax", CStr(Scalar(objSvc, "Select SystemValue From SysSystemList Where SystemListID=500")))
        AssertNoSqlErrors(objSvc)
    End Sub

    <Fact>
    Public Sub MissingButtonAndBrokenBodyAreReported()
        Dim objSvc = NewService()
        Assert.False(SubExecScript(objSvc, 99, 1, 2, 3))
        ' A body with a syntax error fails just as a missing button does, and it leaves a
        ' SubExecScript debug note naming InnerIdx 8.
        AddButton(objSvc, 8, "Public Class Script : Public Shared Function Main() As Object : Return Nothing+ : End Function : End Class")
        Assert.False(SubExecScript(objSvc, 8, 1, 2, 3))
        Assert.StartsWith(" ExecScript Error! --InnerIdx=8 ", CStr(Scalar(objSvc, "Select DebugNote From SysDebugLog Where DebugTitle='SubExecScript'")))
    End Sub
End Class
