' Stand-in for the framework's SysServer (Fennoza.AWSysBase), the connected service every class
' of the project is handed. SQL Server is replaced by a SQLite database opened through
' Microsoft.Data.Sqlite: the given T-SQL is rewritten to SQLite's forms before it runs. System
' values, constant names and flow-number rules are read from their tables (db/schema.sql); login
' parameters are set by the calling program with LG_SetParaStr.
Imports System.Data
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace Fennoza.AWSysBase

    Public Class SysServer
        Private objConn As SqliteConnection
        Private objTrans As SqliteTransaction
        Private lTransLevel As Integer
        Private ReadOnly colPara As New Dictionary(Of Integer, String)
        Private ReadOnly colColumns As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        Private strErrorMsg As String = ""

        Public Property ErrorMessage As String
            Get
                Return strErrorMsg
            End Get
            Set(value As String)
                strErrorMsg = value
            End Set
        End Property

#Region "Connection"
        ''' <summary>Opens the SQLite database file (or a full connection string); True when connected.</summary>
        Public Function DB_Connect(strDataSource As String) As Boolean
            Try
                DB_Close()
                Dim strConn As String = If(strDataSource.Contains("="), strDataSource, "Data Source=" & strDataSource)
                objConn = New SqliteConnection(strConn)
                objConn.Open()
                ' GETDATE here returns text to the whole second, unlike SQL Server, whose GETDATE
                ' returns a datetime with fractions of a second.
                objConn.CreateFunction("GETDATE", Function() SB_GetTimeNow())
                ' The unit argument strPart is ignored, so DATEDIFF(DAY, ...) or DATEDIFF(MINUTE,
                ' ...) also returns hours in this stub, unlike SQL Server, which counts in the
                ' datepart it is given.
                objConn.CreateFunction("DATEDIFF", Function(strPart As String, oFrom As Object, oTo As Object) SubDateDiff(oFrom, oTo))
                Return True
            Catch ex As Exception
                strErrorMsg = ex.Message
                objConn = Nothing
                Return False
            End Try
        End Function

        Private Sub DB_Close()
            If objConn IsNot Nothing Then objConn.Dispose()
            objConn = Nothing
            objTrans = Nothing
            lTransLevel = 0
            colColumns.Clear()
        End Sub

        Public Function DB_IsConnect() As Boolean
            Return objConn IsNot Nothing AndAlso objConn.State = ConnectionState.Open
        End Function

        Public Sub DB_BeginTrans()
            If lTransLevel = 0 Then objTrans = objConn.BeginTransaction()
            lTransLevel += 1
        End Sub

        Public Sub DB_CommitTrans()
            If lTransLevel = 0 Then Exit Sub
            lTransLevel -= 1
            If lTransLevel = 0 Then
                objTrans.Commit()
                objTrans = Nothing
            End If
        End Sub

        Public Sub DB_RollbackTrans()
            If lTransLevel = 0 Then Exit Sub
            lTransLevel = 0
            objTrans.Rollback()
            objTrans = Nothing
        End Sub
#End Region

#Region "Queries"
        Public Function DB_ExecSelectSQLTable(strSQL As String, Optional bShowError As Boolean = True) As DataTable
            Try
                Return SubFillTable(SubCommand(DB_TranslateSQL(strSQL), Nothing))
            Catch ex As Exception
                SubSQLError("DB_ExecSelectSQLTable", strSQL, ex)
                Return New DataTable
            End Try
        End Function

        Public Function DB_ExecSelectSQL(strSQL As String, Optional bShowError As Boolean = True) As ADODB.Recordset
            Return New ADODB.Recordset(DB_ExecSelectSQLTable(strSQL, bShowError))
        End Function

        Public Sub DB_GetRecordSet(ByRef objRs As ADODB.Recordset, strSQL As String, Optional lCursorType As ADODB.CursorTypeEnum = ADODB.CursorTypeEnum.adOpenStatic, Optional lLockType As ADODB.LockTypeEnum = ADODB.LockTypeEnum.adLockReadOnly, Optional lOptions As Integer = -1)
            If objRs Is Nothing Then objRs = New ADODB.Recordset
            objRs.Open(DB_ExecSelectSQLTable(strSQL))
        End Sub

        Public Function DB_ExecUpdateSQL(strSQL As String, Optional bShowError As Boolean = True) As Boolean
            Try
                SubCommand(DB_TranslateSQL(strSQL), Nothing).ExecuteNonQuery()
                Return True
            Catch ex As Exception
                SubSQLError("DB_ExecUpdateSQL", strSQL, ex)
                Return False
            End Try
        End Function

        ''' <summary>Runs an insert and returns the new row's ID, or -1 when it fails.</summary>
        Public Function DB_GetInsertID(strSQL As String, Optional bShowError As Boolean = True) As Integer
            Try
                SubCommand(DB_TranslateSQL(strSQL), Nothing).ExecuteNonQuery()
                Return CInt(SubCommand("Select last_insert_rowid()", Nothing).ExecuteScalar())
            Catch ex As Exception
                SubSQLError("DB_GetInsertID", strSQL, ex)
                Return -1
            End Try
        End Function

        ''' <summary>Runs new SQL whose values come as parameters (@p0, @p1 ...); used by SysBaseObject.</summary>
        Friend Function DB_ExecParamSQL(strSQL As String, colValues As IList(Of Object)) As Boolean
            Try
                SubCommand(strSQL, colValues).ExecuteNonQuery()
                Return True
            Catch ex As Exception
                SubSQLError("DB_ExecParamSQL", strSQL, ex)
                Return False
            End Try
        End Function

        Friend Function DB_ExecParamSelect(strSQL As String, colValues As IList(Of Object)) As DataTable
            Try
                Return SubFillTable(SubCommand(strSQL, colValues))
            Catch ex As Exception
                SubSQLError("DB_ExecParamSelect", strSQL, ex)
                Return New DataTable
            End Try
        End Function

        Friend Function DB_LastInsertID() As Integer
            Return CInt(SubCommand("Select last_insert_rowid()", Nothing).ExecuteScalar())
        End Function

        ''' <summary>The columns of a table, read once per connection.</summary>
        Friend Function DB_GetColumns(strTable As String) As HashSet(Of String)
            Dim colNames As HashSet(Of String) = Nothing
            If colColumns.TryGetValue(strTable, colNames) Then Return colNames
            colNames = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each objRow As DataRow In DB_ExecParamSelect("Select name From pragma_table_info(@p0)", {strTable}).Rows
                colNames.Add(CStr(objRow(0)))
            Next
            colColumns(strTable) = colNames
            Return colNames
        End Function

        Private Function SubCommand(strSQL As String, colValues As IList(Of Object)) As SqliteCommand
            Dim objCmd As SqliteCommand = objConn.CreateCommand()
            objCmd.CommandText = strSQL
            objCmd.Transaction = objTrans
            If colValues IsNot Nothing Then
                For i As Integer = 0 To colValues.Count - 1
                    objCmd.Parameters.AddWithValue("@p" & i, SubParamValue(colValues(i)))
                Next
            End If
            Return objCmd
        End Function

        Private Shared Function SubParamValue(oValue As Object) As Object
            If oValue Is Nothing Then Return DBNull.Value
            If TypeOf oValue Is Date Then Return CDate(oValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            If TypeOf oValue Is Decimal Then Return CDbl(oValue)
            If TypeOf oValue Is Boolean Then Return If(CBool(oValue), 1, 0)
            Return oValue
        End Function

        ''' <summary>
        ''' Reads every row; values follow the column's declared type as SQL Server would give them,
        ''' and a column whose values share one type is typed with it (DataTable.Select needs that).
        ''' </summary>
        Private Shared Function SubFillTable(objCmd As SqliteCommand) As DataTable
            Dim objTable As New DataTable
            Dim colRows As New List(Of Object())
            Using objReader As SqliteDataReader = objCmd.ExecuteReader()
                Do While objReader.Read()
                    Dim oValues(objReader.FieldCount - 1) As Object
                    For i As Integer = 0 To objReader.FieldCount - 1
                        oValues(i) = SubTypedValue(objReader.GetValue(i), objReader.GetDataTypeName(i))
                    Next
                    colRows.Add(oValues)
                Loop
                For i As Integer = 0 To objReader.FieldCount - 1
                    Dim strName As String = objReader.GetName(i)
                    Dim strUnique As String = strName
                    Dim n As Integer = 1
                    Do While objTable.Columns.Contains(strUnique)
                        n += 1
                        strUnique = strName & n
                    Loop
                    Dim objType As Type = Nothing
                    For Each oValues As Object() In colRows
                        If IsDBNull(oValues(i)) Then Continue For
                        If objType Is Nothing Then
                            objType = oValues(i).GetType()
                        ElseIf objType IsNot oValues(i).GetType() Then
                            objType = GetType(Object)
                            Exit For
                        End If
                    Next
                    objTable.Columns.Add(strUnique, If(objType, GetType(Object)))
                Next
            End Using
            For Each oValues As Object() In colRows
                objTable.Rows.Add(oValues)
            Next
            Return objTable
        End Function

        Private Shared Function SubTypedValue(oValue As Object, strType As String) As Object
            If IsDBNull(oValue) OrElse String.IsNullOrEmpty(strType) Then Return oValue
            strType = strType.ToUpperInvariant()
            Try
                If strType.Contains("DATE") AndAlso TypeOf oValue Is String Then
                    Dim dtValue As Date
                    If Date.TryParse(CStr(oValue), CultureInfo.InvariantCulture, DateTimeStyles.None, dtValue) OrElse Date.TryParse(CStr(oValue), dtValue) Then Return dtValue
                ElseIf strType.Contains("DEC") OrElse strType.Contains("NUM") OrElse strType.Contains("MONEY") Then
                    Return Convert.ToDecimal(oValue, CultureInfo.InvariantCulture)
                ElseIf strType.Contains("INT") AndAlso TypeOf oValue Is Long Then
                    Dim lValue As Long = CLng(oValue)
                    If lValue >= Integer.MinValue AndAlso lValue <= Integer.MaxValue Then Return CInt(lValue)
                End If
            Catch ex As Exception
            End Try
            Return oValue
        End Function

        Private Sub SubSQLError(strWhere As String, strSQL As String, ex As Exception)
            strErrorMsg = ex.Message
            Sys_WriteDebug(strWhere, ex.Message & " SQL=" & strSQL)
        End Sub

        ''' <summary>DATEDIFF in hours, the one unit the code asks for (HH).</summary>
        Private Shared Function SubDateDiff(oFrom As Object, oTo As Object) As Object
            Dim dtFrom, dtTo As Date
            If Not Date.TryParse(Convert.ToString(oFrom, CultureInfo.InvariantCulture), dtFrom) Then Return Nothing
            If Not Date.TryParse(Convert.ToString(oTo, CultureInfo.InvariantCulture), dtTo) Then Return Nothing
            Return DateDiff(DateInterval.Hour, dtFrom, dtTo)
        End Function

        ''' <summary>
        ''' Rewrites the T-SQL forms the project uses into SQLite's: ISNULL, DATEDIFF's unit, TOP n,
        ''' Delete without From, Update .. From with the target repeated, + between strings and
        ''' FOR XML PATH('') concatenation. GETDATE and DATEDIFF are functions of the connection.
        ''' </summary>
        Private Shared Function DB_TranslateSQL(strSQL As String) As String
            Const O As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            Dim strValue As String = strSQL
            ' group_concat joins the values as they are, unlike SQL Server's FOR XML PATH(''),
            ' which escapes characters such as & and < in the joined text.
            Dim objXml As Match = Regex.Match(strValue, "^\s*select\s+(.+?)\s+from\s+(.+?)\s*for\s+xml\s+path\s*\(\s*''\s*\)\s*$", O)
            If objXml.Success Then strValue = "Select group_concat(" & objXml.Groups(1).Value & ", '') From " & objXml.Groups(2).Value
            strValue = Regex.Replace(strValue, "\bISNULL\s*\(", "IFNULL(", O)
            strValue = Regex.Replace(strValue, "\bDATEDIFF\s*\(\s*(\w+)\s*,", "DATEDIFF('$1',", O)
            ' + becomes || only beside a quote or between ) and char(; a + between two string
            ' columns stays arithmetic in SQLite, unlike SQL Server, where + joins strings.
            strValue = Regex.Replace(strValue, "'\s*\+", "'||")
            strValue = Regex.Replace(strValue, "\+\s*'", "||'")
            strValue = Regex.Replace(strValue, "\)\s*\+\s*char\s*\(", ")||char(", O)
            strValue = Regex.Replace(strValue, "\bDelete\s+(?!From\b)(\w+)\s+Where\b", "Delete From $1 Where", O)
            ' Only a TOP at the very start of the statement becomes LIMIT; a TOP in a subquery
            ' passes through unchanged, unlike SQL Server, which accepts TOP in any select.
            Dim objTop As Match = Regex.Match(strValue, "^(\s*select\s+)top\s+(\d+)\s+(.*?)\s*;?\s*$", O)
            If objTop.Success Then strValue = objTop.Groups(1).Value & objTop.Groups(3).Value & " LIMIT " & objTop.Groups(2).Value
            Dim objUpd As Match = Regex.Match(strValue, "^(\s*Update\s+(\w+)\s+Set\s+.+?\s+From\s+)([\w\s,]+?)(\s+Where\s+.*)$", O)
            If objUpd.Success Then
                Dim strTarget As String = objUpd.Groups(2).Value
                Dim colFrom As New List(Of String)
                For Each strItem As String In objUpd.Groups(3).Value.Split(","c)
                    If Not String.Equals(strItem.Trim(), strTarget, StringComparison.OrdinalIgnoreCase) Then colFrom.Add(strItem.Trim())
                Next
                If colFrom.Count > 0 Then strValue = objUpd.Groups(1).Value & String.Join(",", colFrom) & objUpd.Groups(4).Value
            End If
            Return strValue
        End Function
#End Region

#Region "Settings"
        ''' <summary>Set by the calling program after login: 100 department, 101 person, 110 warehouse, 111 section, 112 site.</summary>
        Public Sub LG_SetParaStr(lIndex As Integer, strValue As String)
            colPara(lIndex) = strValue
        End Sub

        Public Function LG_GetParaStr(lIndex As Integer) As String
            Dim strValue As String = Nothing
            If colPara.TryGetValue(lIndex, strValue) Then Return strValue
            Return ""
        End Function

        ''' <summary>A system value from SysSystemList; empty when it is not set.</summary>
        Public Function DB_GetSystemValue(lIndex As Integer) As String
            Dim objTable As DataTable = DB_ExecParamSelect("Select SystemValue From SysSystemList Where SystemListID=@p0", {lIndex})
            If objTable.Rows.Count = 0 Then Return ""
            Return SB_MyTrim(objTable.Rows(0)(0))
        End Function

        ''' <summary>The name of a constant value from SysConstant; empty when there is none.</summary>
        Public Function CO_ConvertToString(lConstType As Integer, oValue As Object) As String
            Dim objTable As DataTable = DB_ExecParamSelect("Select ConstName From SysConstant Where ConstType=@p0 And ConstValue=@p1", {lConstType, CInt(SB_MyVal(oValue))})
            If objTable.Rows.Count = 0 Then Return ""
            Return SB_MyTrim(objTable.Rows(0)(0))
        End Function

        ''' <summary>
        ''' The next number of a flow type from SysFlowControl: prefix, then the date when the rule
        ''' asks for it, then the counter padded to its length. Empty when the type has no rule.
        ''' </summary>
        Public Function FL_GenerateFlowNo(lFlowType As Integer, Optional strPara As String = "") As String
            Dim objTable As DataTable = DB_ExecParamSelect("Select FlowPrefix,FlowDateFormat,FlowLength From SysFlowControl Where FlowType=@p0", {lFlowType})
            If objTable.Rows.Count = 0 Then
                strErrorMsg = "流水号规则未设置! FlowType=" & lFlowType
                Return ""
            End If
            If Not DB_ExecParamSQL("Update SysFlowControl Set FlowCurrentNo=FlowCurrentNo+1 Where FlowType=@p0", {lFlowType}) Then Return ""
            Dim lNo As Long = CLng(DB_ExecParamSelect("Select FlowCurrentNo From SysFlowControl Where FlowType=@p0", {lFlowType}).Rows(0)(0))
            Dim strDate As String = SB_MyTrim(objTable.Rows(0)("FlowDateFormat"))
            If strDate.Length > 0 Then strDate = Now.ToString(strDate, CultureInfo.InvariantCulture)
            Return SB_MyTrim(objTable.Rows(0)("FlowPrefix")) & strPara & strDate & lNo.ToString().PadLeft(CInt(SB_MyVal(objTable.Rows(0)("FlowLength"))), "0"c)
        End Function

        ''' <summary>The name of a maintained record of the member type (s_iMaintainTypeID, the one the code asks for): the member's name from SysMember; empty when there is none.</summary>
        Public Function MT_GetFieldContent(lMaintainType As Integer, strKeyNo As String) As String
            Dim objTable As DataTable = DB_ExecParamSelect("Select MemberNameC From SysMember Where MemberNo=@p0", {strKeyNo})
            If objTable.Rows.Count = 0 Then Return ""
            Return SB_MyTrim(objTable.Rows(0)(0))
        End Function

        ''' <summary>Writes a line to the debug log table SysDebugLog.</summary>
        Public Sub Sys_WriteDebug(strTitle As String, strMessage As String)
            Diagnostics.Debug.WriteLine(strTitle & ": " & strMessage)
            If Not DB_IsConnect() Then Exit Sub
            Try
                SubCommand("Insert Into SysDebugLog (DebugDate,DebugTitle,DebugNote) Values (@p0,@p1,@p2)", {Now, strTitle, strMessage}).ExecuteNonQuery()
            Catch ex As Exception
            End Try
        End Sub
#End Region

#Region "Helpers"
        Public Function SB_MyVal(oValue As Object) As Decimal
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
            If TypeOf oValue Is Boolean Then Return If(CBool(oValue), 1, 0)
            If TypeOf oValue Is String Then
                Dim dValue As Decimal
                If Decimal.TryParse(CStr(oValue).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, dValue) Then Return dValue
                Return CDec(Val(CStr(oValue)))
            End If
            Try
                Return Convert.ToDecimal(oValue, CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return 0
            End Try
        End Function

        Public Function SB_MyTrim(oValue As Object) As String
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
            Return Convert.ToString(oValue, CultureInfo.InvariantCulture).Trim()
        End Function

        Public Function DB_MyDate(oValue As Object) As Date
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return #1/1/1900#
            If TypeOf oValue Is Date Then Return CDate(oValue)
            Dim dtValue As Date
            If Date.TryParse(CStr(oValue), CultureInfo.InvariantCulture, DateTimeStyles.None, dtValue) OrElse Date.TryParse(CStr(oValue), dtValue) Then Return dtValue
            Return #1/1/1900#
        End Function

        ''' <summary>Doubles single quotes so the value can stand inside a SQL string literal.</summary>
        Public Function SB_FormatSQLString(oValue As Object) As String
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
            Return Convert.ToString(oValue, CultureInfo.InvariantCulture).Replace("'", "''")
        End Function

        Public Function SB_GetTimeNow() As String
            Return Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        Public Function SB_SeperateGetCount(strValue As String, Optional strSep As String = ",") As Integer
            If String.IsNullOrEmpty(strValue) Then Return 0
            Return strValue.Split({strSep}, StringSplitOptions.None).Length
        End Function

        ''' <summary>Item lIndex (from 1) of a separated list; empty past its end.</summary>
        Public Function SB_SeperateGetItem(strValue As String, lIndex As Integer, Optional strSep As String = ",") As String
            If String.IsNullOrEmpty(strValue) Then Return ""
            Dim strItems() As String = strValue.Split({strSep}, StringSplitOptions.None)
            If lIndex < 1 OrElse lIndex > strItems.Length Then Return ""
            Return strItems(lIndex - 1).Trim()
        End Function

        ''' <summary>Max(column)+1 over the rows the extra condition (" And ...") keeps, or the default when there are none.</summary>
        Public Function SB_GetNextIndex(strTable As String, strColumn As String, strAttSQL As String, strDefault As String) As String
            Dim objTable As DataTable = DB_ExecSelectSQLTable("Select Max(" & strColumn & ") From " & strTable & " Where 1=1 " & strAttSQL, False)
            If objTable.Rows.Count = 0 OrElse IsDBNull(objTable.Rows(0)(0)) Then Return strDefault
            Return CStr(SB_MyVal(objTable.Rows(0)(0)) + 1)
        End Function

        ''' <summary>Adds an extra condition (" And ...") to a query, with a Where when it has none.</summary>
        Public Function SB_AddSQLString(strSQL As String, strAttSQL As String) As String
            If String.IsNullOrWhiteSpace(strAttSQL) Then Return strSQL
            If Regex.IsMatch(strSQL, "\bWhere\b", RegexOptions.IgnoreCase) Then Return strSQL & " " & strAttSQL
            Return strSQL & " Where 1=1 " & strAttSQL
        End Function
#End Region
    End Class

End Namespace
