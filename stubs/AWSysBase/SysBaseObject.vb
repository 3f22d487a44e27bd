' Part of the framework stand-in (Fennoza.AWSysBase): the shared base of the data classes that the
' missing libraries supply (the module's own AWTruckBase and the stand-ins of the other modules).
' A class names its table and key column and declares its columns as properties; this base loads
' and saves them by name as one table row, with parameters, after the conventions of
' TsObjAddressContact: SetService, ObjStatus, ErrorMessage, LoadFromDB, SaveToDB (insert when new,
' update when changed), Delete and ClearData (ID -1, status new).
Imports System.Data
Imports System.Reflection

Namespace Fennoza.AWSysBase

    Public MustInherit Class SysBaseObject
        Inherits SysBaseCargo

        Private ReadOnly strTable As String
        Private ReadOnly strKey As String
        Private lObjStatus As SysConst.SysObjStatusConstants
        Private strErrorMsg As String = ""
        Private colLoaded As Dictionary(Of String, Object)

        Protected Sub New(strTableName As String, strKeyName As String)
            strTable = strTableName
            strKey = strKeyName
            ClearData()
        End Sub

        Public Function SetService(objSvc As SysServer) As Boolean
            If objSvc IsNot Nothing AndAlso objSvc.DB_IsConnect Then
                G_objService = objSvc
                Return True
            End If
            Return False
        End Function

        Public Property ObjStatus As SysConst.SysObjStatusConstants
            Get
                Return lObjStatus
            End Get
            Set(value As SysConst.SysObjStatusConstants)
                lObjStatus = value
            End Set
        End Property

        Public Property ErrorMessage As String
            Get
                Return strErrorMsg
            End Get
            Set(value As String)
                strErrorMsg = value
            End Set
        End Property

        ''' <summary>The current ID, for the stand-ins that link rows.</summary>
        Friend ReadOnly Property KeyID As Integer
            Get
                Return KeyValue
            End Get
        End Property

        Private Property KeyValue As Integer
            Get
                Return CInt(ColumnProperties()(strKey).GetValue(Me))
            End Get
            Set(value As Integer)
                ColumnProperties()(strKey).SetValue(Me, value)
            End Set
        End Property

        ''' <summary>Loads the row with this key (or the current ID); on failure the fields are cleared.</summary>
        Public Function LoadFromDB(Optional lKey As Integer = -1) As Boolean
            If lKey < 0 Then lKey = KeyValue
            If lKey < 0 Then Return False
            If G_objService Is Nothing OrElse Not G_objService.DB_IsConnect() Then
                strErrorMsg = "没有数据库联结!"
                Return False
            End If
            Dim objTable As DataTable = G_objService.DB_ExecParamSelect("Select * From " & strTable & " Where " & strKey & "=@p0", {lKey})
            If objTable.Rows.Count = 0 Then
                ClearData()
                strErrorMsg = "数据不存在!"
                Return False
            End If
            Dim objRow As DataRow = objTable.Rows(0)
            For Each objProp As PropertyInfo In ColumnProperties().Values
                If objTable.Columns.Contains(objProp.Name) Then objProp.SetValue(Me, SubFromDB(objRow(objProp.Name), objProp.PropertyType))
            Next
            colLoaded = SubSnapshot()
            lObjStatus = SysConst.SysObjStatusConstants.ObjLoaded
            Return True
        End Function

        ''' <summary>Inserts a new object, updates a changed one (ObjDirty, or fields set since the load), else writes nothing.</summary>
        Public Overridable Function SaveToDB() As Boolean
            If G_objService Is Nothing OrElse Not G_objService.DB_IsConnect() Then
                strErrorMsg = "没有数据库联结!"
                Return False
            End If
            Dim colColumns As HashSet(Of String) = G_objService.DB_GetColumns(strTable)
            Dim colNames As New List(Of String)
            Dim colValues As New List(Of Object)
            For Each objProp As PropertyInfo In ColumnProperties().Values
                If objProp.Name <> strKey AndAlso colColumns.Contains(objProp.Name) Then
                    colNames.Add(objProp.Name)
                    colValues.Add(objProp.GetValue(Me))
                End If
            Next
            Select Case lObjStatus
                Case SysConst.SysObjStatusConstants.ObjNew, SysConst.SysObjStatusConstants.sysStatus_NewAlter
                    Dim strParams As New List(Of String)
                    For i As Integer = 0 To colNames.Count - 1
                        strParams.Add("@p" & i)
                    Next
                    Dim strInsert As String = If(colNames.Count = 0, " Default Values", " (" & String.Join(",", colNames) & ") Values (" & String.Join(",", strParams) & ")")
                    If Not G_objService.DB_ExecParamSQL("Insert Into " & strTable & strInsert, colValues) Then
                        strErrorMsg = "新增数据错误!" & G_objService.ErrorMessage
                        Return False
                    End If
                    KeyValue = G_objService.DB_LastInsertID()
                Case SysConst.SysObjStatusConstants.ObjLoaded, SysConst.SysObjStatusConstants.ObjDirty
                    If colNames.Count = 0 OrElse (lObjStatus = SysConst.SysObjStatusConstants.ObjLoaded AndAlso Not SubChanged()) Then Return True
                    Dim strSets As New List(Of String)
                    For i As Integer = 0 To colNames.Count - 1
                        strSets.Add(colNames(i) & "=@p" & i)
                    Next
                    colValues.Add(KeyValue)
                    If Not G_objService.DB_ExecParamSQL("Update " & strTable & " Set " & String.Join(",", strSets) & " Where " & strKey & "=@p" & colNames.Count, colValues) Then
                        strErrorMsg = "更新数据错误!" & G_objService.ErrorMessage
                        Return False
                    End If
                Case Else
                    strErrorMsg = "当前对象状态错误!"
                    Return False
            End Select
            colLoaded = SubSnapshot()
            lObjStatus = SysConst.SysObjStatusConstants.ObjLoaded
            Return True
        End Function

        ''' <summary>The save the order parts are called with: the row is saved as SaveToDB() saves it.</summary>
        Public Function SaveToDB(lSaveType As Integer, Optional lOrderBillID As Integer = -1, Optional lQtyType As Integer = 0) As Boolean
            Return SaveToDB()
        End Function

        ''' <summary>Deletes the row with this key (or the current ID) and clears the fields.</summary>
        Public Function Delete(Optional lKey As Integer = -1) As Boolean
            If lKey < 0 Then lKey = KeyValue
            If lKey < 0 Then
                strErrorMsg = "请输入编号!"
                Return False
            End If
            If G_objService Is Nothing OrElse Not G_objService.DB_IsConnect() Then
                strErrorMsg = "没有数据库联结!"
                Return False
            End If
            If Not G_objService.DB_ExecParamSQL("Delete From " & strTable & " Where " & strKey & "=@p0", {lKey}) Then
                strErrorMsg = "删除数据错误!" & G_objService.ErrorMessage
                Return False
            End If
            ClearData()
            Return True
        End Function

        ''' <summary>Empties every field: IDs -1 (its own and the links), numbers 0, texts empty, dates 1900-01-01, status new.</summary>
        Public Sub ClearData(Optional bCopy As Boolean = False)
            For Each objProp As PropertyInfo In ColumnProperties().Values
                If objProp.PropertyType Is GetType(Integer) AndAlso objProp.Name.EndsWith("ID", StringComparison.Ordinal) Then
                    objProp.SetValue(Me, -1)
                Else
                    objProp.SetValue(Me, SubDefault(objProp.PropertyType))
                End If
            Next
            colLoaded = Nothing
            lObjStatus = SysConst.SysObjStatusConstants.ObjNew
        End Sub

        Private Function SubChanged() As Boolean
            If colLoaded Is Nothing Then Return True
            Dim colNow As Dictionary(Of String, Object) = SubSnapshot()
            For Each strName As String In colNow.Keys
                If Not Object.Equals(colNow(strName), colLoaded(strName)) Then Return True
            Next
            Return False
        End Function

        Private Function SubSnapshot() As Dictionary(Of String, Object)
            Dim colValues As New Dictionary(Of String, Object)
            For Each objProp As PropertyInfo In ColumnProperties().Values
                colValues(objProp.Name) = objProp.GetValue(Me)
            Next
            Return colValues
        End Function

        Private Shared ReadOnly colCache As New Dictionary(Of Type, Dictionary(Of String, PropertyInfo))

        ''' <summary>The column properties: public, readable and writable, of a plain type, declared below this class.</summary>
        Private Function ColumnProperties() As Dictionary(Of String, PropertyInfo)
            Dim colProps As Dictionary(Of String, PropertyInfo) = Nothing
            SyncLock colCache
                If colCache.TryGetValue(Me.GetType(), colProps) Then Return colProps
                colProps = New Dictionary(Of String, PropertyInfo)(StringComparer.OrdinalIgnoreCase)
                For Each objProp As PropertyInfo In Me.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                    If objProp.DeclaringType Is GetType(SysBaseObject) OrElse Not objProp.CanRead OrElse Not objProp.CanWrite Then Continue For
                    If objProp.GetIndexParameters().Length > 0 OrElse SubDefault(objProp.PropertyType) Is Nothing Then Continue For
                    If Not colProps.ContainsKey(objProp.Name) Then colProps.Add(objProp.Name, objProp)
                Next
                colCache(Me.GetType()) = colProps
            End SyncLock
            Return colProps
        End Function

        Private Shared Function SubDefault(objType As Type) As Object
            If objType.IsEnum Then Return [Enum].ToObject(objType, 0)
            Select Case Type.GetTypeCode(objType)
                Case TypeCode.String : Return ""
                Case TypeCode.DateTime : Return #1/1/1900#
                Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Decimal, TypeCode.Double, TypeCode.Single, TypeCode.Byte, TypeCode.Boolean
                    Return Convert.ChangeType(0, objType)
            End Select
            Return Nothing
        End Function

        Private Shared Function SubFromDB(oValue As Object, objType As Type) As Object
            If IsDBNull(oValue) OrElse oValue Is Nothing Then Return SubDefault(objType)
            If objType Is GetType(Date) AndAlso TypeOf oValue Is String Then
                Dim dtValue As Date
                If Date.TryParse(CStr(oValue), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtValue) OrElse Date.TryParse(CStr(oValue), dtValue) Then Return dtValue
                Return SubDefault(objType)
            End If
            Try
                If objType.IsEnum Then Return [Enum].ToObject(objType, Convert.ToInt32(oValue))
                Return Convert.ChangeType(oValue, objType, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return SubDefault(objType)
            End Try
        End Function
    End Class

End Namespace
