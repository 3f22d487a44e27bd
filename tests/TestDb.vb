Imports System.IO

''' <summary>
''' A fresh in-memory database made from db/schema.sql for each test, with the login parameters
''' a calling program sets.
''' </summary>
Public Module TestDb
    Public Function NewService() As SysServer
        Dim objSvc As New SysServer
        Assert.True(objSvc.DB_Connect("Data Source=:memory:"))
        Assert.True(objSvc.DB_ExecUpdateSQL(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql"))), objSvc.ErrorMessage)
        objSvc.LG_SetParaStr(100, "DEP01")
        objSvc.LG_SetParaStr(101, "P001")
        objSvc.LG_SetParaStr(110, "WH01")
        objSvc.LG_SetParaStr(111, "SEC01")
        objSvc.LG_SetParaStr(112, "SITE01")
        Return objSvc
    End Function

    ''' <summary>The first column of the first row, or Nothing.</summary>
    Public Function Scalar(objSvc As SysServer, strSQL As String) As Object
        Dim objTable As DataTable = objSvc.DB_ExecSelectSQLTable(strSQL)
        If objTable.Rows.Count = 0 Then Return Nothing
        Return objTable.Rows(0)(0)
    End Function

    ''' <summary>Fails when a query of the test ran into a database error (they go to the debug log).</summary>
    Public Sub AssertNoSqlErrors(objSvc As SysServer)
        Dim objTable As DataTable = objSvc.DB_ExecSelectSQLTable("Select DebugNote From SysDebugLog Where DebugTitle Like 'DB%'")
        Assert.True(objTable.Rows.Count = 0, String.Join(Environment.NewLine, objTable.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0)))))
    End Sub

    Public Function Count(objSvc As SysServer, strSQL As String) As Integer
        Return objSvc.DB_ExecSelectSQLTable(strSQL).Rows.Count
    End Function
End Module
