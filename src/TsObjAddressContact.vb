''' <summary>
''' Holds one contact of an address and reads and writes its row in the TsObjAddressContact table,
''' with one private field per column. lObjStatus decides what SaveToDB does: NewIdle inserts the
''' row and takes the new identity, Alter updates by ID, and Idle writes nothing. LoadFromDB and a
''' successful save leave the object Idle, while ClearData and Delete return it to NewIdle defaults
''' with ID -1. All database work goes through G_objService, which SetService sets only when it is
''' connected. Failures append runtime error text to ErrorMessage and return False instead of
''' throwing.
''' </summary>
Public Class TsObjAddressContact
    Inherits SysBaseCargo

    ''' <summary>
    ''' SaveToDB reads this to choose between insert, update or no work.
    ''' </summary>
    Private lObjStatus As SysConst.SysObjStatusConstants    '对象状态
    ''' <summary>
    ''' Failure paths append to this text and nothing here resets it, so messages from earlier
    ''' failed calls stay in front of later ones.
    ''' </summary>
    Private strErrorMsg As String                   '操作错误
    '字段列表
    Private lTsObjAddressContactID As Integer         '编号
    ''' <summary>
    ''' Key of the address this contact belongs to; ClearData sets it to -1.
    ''' </summary>
    Private lTsObjAddressID As Integer         '编号
    Private strContactNo As String
    Private strContactName As String
    Private strContactTel As String
    Private strContactMail As String
    Private strContactMobile As String
    ''' <summary>
    ''' ClearData gives ContactType and DeleteFlag -1 and ValidFlag 1 as defaults.
    ''' </summary>
    Private lContactType As Integer
    Private dtMakingDate As Date
    Private strMakingPersonNo As String
    Private lValidFlag As Integer
    Private lDeleteFlag As Integer

    Public Sub New()
        Call SetDefaultNew()
    End Sub

    ''' <summary>
    ''' A service that is not connected is refused and any service set earlier stays in use; returns
    ''' whether the new one was taken.
    ''' </summary>
    Public Function SetService(objSvc As SysServer) As Boolean
        If objSvc.DB_IsConnect Then
            G_objService = objSvc
            Return True
        Else
            Return False
        End If
    End Function

    Public Property ObjStatus As SysConst.SysObjStatusConstants
        Get
            Return lObjStatus
        End Get
        Set(ByVal lValue As SysConst.SysObjStatusConstants)
            ' None of the property setters below change the status, so a caller who edits a loaded
            ' record must set Alter here, or SaveToDB sees Idle and writes nothing.
            If lObjStatus = lValue Then Exit Property
            lObjStatus = lValue
        End Set
    End Property
    Public Property ErrorMessage As String
        Get
            Return strErrorMsg
        End Get
        Set(ByVal strValue As String)
            strErrorMsg = strValue
        End Set
    End Property

    '实现类属性
    Public Property TsObjAddressContactID As Integer
        Get
            Return lTsObjAddressContactID
        End Get
        Set(lValue As Integer)
            lTsObjAddressContactID = lValue
        End Set
    End Property
    Public Property TsObjAddressID As Integer
        Get
            Return lTsObjAddressID
        End Get
        Set(lValue As Integer)
            lTsObjAddressID = lValue
        End Set
    End Property
    Public Property ContactNo As String
        Get
            Return strContactNo
        End Get
        Set(strValue As String)
            strContactNo = strValue
        End Set
    End Property

    Public Property ContactName As String
        Get
            Return strContactName
        End Get
        Set(strValue As String)
            strContactName = strValue
        End Set
    End Property
    Public Property ContactTel As String
        Get
            Return strContactTel
        End Get
        Set(strValue As String)
            strContactTel = strValue
        End Set
    End Property

    Public Property ContactMail As String
        Get
            Return strContactMail
        End Get
        Set(strValue As String)
            strContactMail = strValue
        End Set
    End Property

    Public Property ContactMobile As String
        Get
            Return strContactMobile
        End Get
        Set(strValue As String)
            strContactMobile = strValue
        End Set
    End Property

    Public Property ContactType As Integer
        Get
            Return lContactType
        End Get
        Set(lValue As Integer)
            lContactType = lValue
        End Set
    End Property
    Public Property MakingDate As Date
        Get
            Return dtMakingDate
        End Get
        Set(dtValue As Date)
            dtMakingDate = dtValue
        End Set
    End Property

    Public Property MakingPersonNo As String
        Get
            Return strMakingPersonNo
        End Get
        Set(strValue As String)
            strMakingPersonNo = strValue
        End Set
    End Property

    Public Property ValidFlag As Integer
        Get
            Return lValidFlag
        End Get
        Set(lValue As Integer)
            lValidFlag = lValue
        End Set
    End Property
    Public Property DeleteFlag As Integer
        Get
            Return lDeleteFlag
        End Get
        Set(lValue As Integer)
            lDeleteFlag = lValue
        End Set
    End Property


    ''' <summary>
    ''' With no argument this reloads the current ID; if the key is still negative it returns False
    ''' and leaves the object untouched. Success stores the key and marks the object Idle. A missing
    ''' row, a lost connection or a runtime error all end at L1, which clears every field back to
    ''' NewIdle defaults.
    ''' </summary>
    Public Function LoadFromDB(Optional lKey As Integer = -1) As Boolean
        On Error GoTo L1
        If lKey < 0 Then lKey = lTsObjAddressContactID
        If lKey < 0 Then Return False
        Dim bolValue As Boolean = False

        If G_objService.DB_IsConnect() Then
            If LoadDataFromDB(lKey) Then
                lTsObjAddressContactID = lKey
                bolValue = True
            Else
                GoTo L1
            End If
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If

        lObjStatus = SysConst.SysObjStatusConstants.sysStatus_Idle
        Return bolValue
' Reached by GoTo or by On Error; the fields are reset before the error text is appended.
L1:
        ClearData(False)
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function
    ''' <summary>
    ''' Turns a stored contact into an unsaved copy that the next SaveToDB inserts as a new row. If
    ''' the object already holds this key unchanged (Idle), only the status changes; its ID is left
    ''' as is because GetInsertSQL does not use it and the insert overwrites it.
    ''' </summary>
    Public Function CopyFromDB(Optional lKey As Integer = -1) As Boolean
        If lKey < 0 Then lKey = lTsObjAddressContactID
        If lKey < 0 Then Return False
        If lKey = lTsObjAddressContactID And lObjStatus = SysConst.SysObjStatusConstants.sysStatus_Idle Then
            lObjStatus = SysConst.SysObjStatusConstants.sysStatus_NewIdle
            Return True
        End If

        If LoadFromDB(lKey) Then
            ' Clearing the ID after the load keeps the data but detaches it from the source row.
            lTsObjAddressContactID = -1
            lObjStatus = SysConst.SysObjStatusConstants.sysStatus_NewIdle
            Return True
        Else
            Return False
        End If
    End Function

    Public Function SaveToDB() As Boolean
        On Error GoTo L1
        If G_objService.DB_IsConnect() Then
            Select Case lObjStatus
                Case SysConst.SysObjStatusConstants.sysStatus_NewIdle
                    Dim strSQL As String

                    strSQL = GetInsertSQL()
                    ' A key of 0 or less counts as failure; the status then stays NewIdle, so
                    ' calling SaveToDB again tries another insert.
                    lTsObjAddressContactID = G_objService.DB_GetInsertID(strSQL, False)
                    If lTsObjAddressContactID > 0 Then
                        lObjStatus = SysConst.SysObjStatusConstants.sysStatus_Idle
                        Return True
                    Else
                        strErrorMsg = "新增数据错误!"
                        GoTo L1
                    End If

                Case SysConst.SysObjStatusConstants.sysStatus_Alter
                    Dim strSQL As String

                    strSQL = GetUpdateSQL()
                    ' The update writes every column and finds the row by the current ID.
                    If G_objService.DB_ExecUpdateSQL(strSQL, False) Then
                        lObjStatus = SysConst.SysObjStatusConstants.sysStatus_Idle
                        Return True
                    Else
                        strErrorMsg = "更新数据错误!"
                        GoTo L1
                    End If

                ' Nothing is pending, so this succeeds without touching the database.
                Case SysConst.SysObjStatusConstants.sysStatus_Idle
                    Return True
                ' Any other status, such as NewAlter, is refused.
                Case Else
                    strErrorMsg = "当前对象状态错误!"
                    GoTo L1
            End Select
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If

        Return True
L1:
        ' Appends the text of the current runtime error to whatever message the failing branch
        ' set.
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    ''' <summary>
    ''' Removes the row for the key, or for the current ID when none is given. On success the object
    ''' is cleared to NewIdle defaults with ID -1.
    ''' </summary>
    Public Function Delete(Optional lKey As Integer = -1) As Boolean
        On Error GoTo L1
        If lKey < 0 Then lKey = lTsObjAddressContactID
        If lKey < 0 Then
            ' A negative key returns through the function name without reaching L1, so no runtime
            ' error text is appended.
            Delete = False
            strErrorMsg = "请输入编号!"
            Exit Function
        End If

        Dim bolValue As Boolean = False
        If G_objService.DB_IsConnect() Then
            Dim strSQL As String
            strSQL = "Delete From TsObjAddressContact Where TsObjAddressContactID= " & CStr(lKey)
            If G_objService.DB_ExecUpdateSQL(strSQL, False) Then
                lObjStatus = SysConst.SysObjStatusConstants.sysStatus_NewIdle
                bolValue = True
            Else
                strErrorMsg = "删除数据错误!"
                GoTo L1
            End If
            bolValue = True
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If

        '清空所有数据
        ClearData(False)
        Return bolValue
L1:
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    '实现类方法
    Private Function LoadDataFromDB(lKey As Integer) As Boolean
        On Error GoTo L0

        Dim strSQL As String
        Dim bolValue As Boolean
        strSQL = "Select * From TsObjAddressContact Where TsObjAddressContactID = " & CStr(lKey)

        Dim objRs As ADODB.Recordset
        objRs = G_objService.DB_ExecSelectSQL(strSQL, False)

        If objRs.EOF Then
            bolValue = False
            Exit Function
        Else
            bolValue = True
        End If

        lTsObjAddressContactID = G_objService.SB_MyVal(objRs.Fields("TsObjAddressContactID").Value)
        lTsObjAddressID = G_objService.SB_MyVal(objRs.Fields("TsObjAddressID").Value)
        strContactNo = G_objService.SB_MyTrim(objRs.Fields("ContactNo").Value)
        strContactName = G_objService.SB_MyTrim(objRs.Fields("ContactName").Value)
        strContactTel = G_objService.SB_MyTrim(objRs.Fields("ContactTel").Value)
        strContactMail = G_objService.SB_MyTrim(objRs.Fields("ContactMail").Value)
        strContactMobile = G_objService.SB_MyTrim(objRs.Fields("ContactMobile").Value)
        lContactType = G_objService.SB_MyVal(objRs.Fields("ContactType").Value)
        dtMakingDate = G_objService.DB_MyDate(objRs.Fields("MakingDate").Value)
        strMakingPersonNo = G_objService.SB_MyTrim(objRs.Fields("MakingPersonNo").Value)
        lValidFlag = G_objService.SB_MyVal(objRs.Fields("ValidFlag").Value)
        lDeleteFlag = G_objService.SB_MyVal(objRs.Fields("DeleteFlag").Value)

        Return bolValue
L0:
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function
    ''' <summary>
    ''' Builds an update that sets every column except the identity, which selects the row in the
    ''' Where clause. Numbers are also passed through SB_FormatSQLString and written inside quotes.
    ''' </summary>
    Friend Function GetUpdateSQL() As String
        Dim strSQL As String
        strSQL = "Update TsObjAddressContact Set "

        strSQL += "TsObjAddressID='" & G_objService.SB_FormatSQLString(lTsObjAddressID) & "',"
        strSQL += "ContactNo='" & G_objService.SB_FormatSQLString(strContactNo) & "',"
        strSQL += "ContactName='" & G_objService.SB_FormatSQLString(strContactName) & "',"
        strSQL += "ContactTel='" & G_objService.SB_FormatSQLString(strContactTel) & "',"
        strSQL += "ContactMail='" & G_objService.SB_FormatSQLString(strContactMail) & "',"
        strSQL += "ContactMobile='" & G_objService.SB_FormatSQLString(strContactMobile) & "',"
        strSQL += "ContactType='" & G_objService.SB_FormatSQLString(lContactType) & "',"
        ' HH gives a 24-hour clock, so the stored time keeps afternoon hours distinct without an
        ' AM/PM marker.
        strSQL += "MakingDate='" & Format(dtMakingDate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL += "MakingPersonNo='" & G_objService.SB_FormatSQLString(strMakingPersonNo) & "',"
        strSQL += "ValidFlag='" & G_objService.SB_FormatSQLString(lValidFlag) & "',"
        strSQL += "DeleteFlag='" & G_objService.SB_FormatSQLString(lDeleteFlag) & "'"

        strSQL = strSQL & " Where TsObjAddressContactID=" & lTsObjAddressContactID

        Return strSQL
    End Function
    ''' <summary>
    ''' Builds an insert without the identity column, so the database assigns the key that SaveToDB
    ''' reads back. The column list and the value list must stay in the same order, because values
    ''' are matched to columns by position.
    ''' </summary>
    Friend Function GetInsertSQL() As String
        Dim strSQL As String
        strSQL = "Insert Into TsObjAddressContact ("
        strSQL = strSQL & "TsObjAddressID,"
        strSQL = strSQL & "ContactNo,"
        strSQL = strSQL & "ContactName,"
        strSQL = strSQL & "ContactTel,"
        strSQL = strSQL & "ContactMail,"
        strSQL = strSQL & "ContactMobile,"
        strSQL = strSQL & "ContactType,"
        strSQL = strSQL & "MakingDate,"
        strSQL = strSQL & "MakingPersonNo,"
        strSQL = strSQL & "ValidFlag,"
        strSQL = strSQL & "DeleteFlag"
        strSQL = strSQL & ") Values("


        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(lTsObjAddressID) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strContactNo) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strContactName) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strContactTel) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strContactMail) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strContactMobile) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(lContactType) & "',"
        strSQL = strSQL & "'" & Format(dtMakingDate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strMakingPersonNo) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(lValidFlag) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(lDeleteFlag) & "'"
        strSQL = strSQL & ")"

        Return strSQL
    End Function
    ''' <summary>
    ''' Restores every field to its default and the status to NewIdle; ErrorMessage is left
    ''' unchanged.
    ''' </summary>
    Public Sub ClearData(Optional bCopy As Boolean = False)
        lObjStatus = SysConst.SysObjStatusConstants.sysStatus_NewIdle
        lTsObjAddressContactID = -1
        lTsObjAddressID = -1
        strContactNo = ""
        strContactName = ""
        strContactTel = ""
        strContactMail = ""
        strContactMobile = ""
        lContactType = -1
        ' The text is converted to a Date by implicit conversion and serves as the empty
        ' MakingDate.
        dtMakingDate = "1900-01-01"
        strMakingPersonNo = ""
        lValidFlag = 1
        lDeleteFlag = -1
    End Sub
    Private Sub SetDefaultNew()
        Call ClearData(False)

    End Sub
    ''' <summary>
    ''' Only an Idle record moves to Alter; every other status returns early and stays as it was.
    ''' </summary>
    Private Sub ChangeObjStatus()
        Select Case lObjStatus
            Case SysConst.SysObjStatusConstants.sysStatus_NewIdle
                Exit Sub
            Case SysConst.SysObjStatusConstants.sysStatus_Alter
                Exit Sub
            Case SysConst.SysObjStatusConstants.sysStatus_Idle

            Case SysConst.SysObjStatusConstants.sysStatus_NewAlter
                Exit Sub
            Case Else
                Exit Sub
        End Select

        lObjStatus = SysConst.SysObjStatusConstants.sysStatus_Alter

    End Sub

End Class
