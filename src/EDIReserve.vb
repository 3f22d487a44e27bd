Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Text


''' <summary>
''' 预约对接EDI
''' </summary>
Public Class EDIReserve

    Inherits SysBaseCargo

    Private lObjStatus As SysConst.SysObjStatusConstants
    ''' <summary>
    ''' Holds the last outcome text from any method in this class: error text on failure, and on
    ''' success the message left by the reply parser (for example the success text or collected
    ''' per-bill messages). Callers read it through ErrorMessage.
    ''' </summary>
    Private strErrorMsg As String

    ''' <summary>
    ''' 设置服务器
    ''' </summary>
    Public Function SetService(ByVal objSvc As SysServer) As Boolean
        ' The service is stored only when its database connection is up; on False the previous
        ' G_objService stays in place, and the other methods all use G_objService for queries and
        ' helpers.
        If objSvc.DB_IsConnect() Then
            G_objService = objSvc
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' 错误信息
    ''' </summary>
    Public Property ErrorMessage() As String
        Get

            Return Me.strErrorMsg
        End Get
        Set(ByVal value As String)
            Me.strErrorMsg = value
        End Set
    End Property

    ''' <summary>
    ''' 生成EDI
    ''' </summary>
    Public Function MakeEDIReserver(ByVal strMyTrkCarBillID As String, ByVal strMyCustomerName As String, ByVal strMyCustomerCode As String, ByVal strMyPeriodTime As String, ByVal strMyFactory As String, ByVal strMyAppointment As String) As Boolean
        Dim strMyNote As String = ""
        Dim strMyNote1 As String = ""
        ' Readable note saved into ReserveNote once the remote reservation succeeds; it is built
        ' before the query so the same text applies to every bill in the batch.
        strMyNote = "客户编号：" + strMyCustomerCode + "，客户名称：" + strMyCustomerName + "，预约时段：" + strMyPeriodTime + "，预约厂区：" + strMyFactory
        ' Comma-joined copy of the same inputs saved into DestAddress; the doubled comma leaves an
        ' empty field between customer name and period, e.g. "C01,Name,,08-10,F1".
        strMyNote1 = strMyCustomerCode + "," + strMyCustomerName + ",," + strMyPeriodTime + "," + strMyFactory
        Dim strWriter As StringWriter = New StringWriter()
        Dim jsonWriter As JsonTextWriter = New JsonTextWriter(strWriter)
        Dim sSQL As String = ""

        sSQL = ""
        sSQL += vbCrLf + "Select "
        sSQL += vbCrLf + vbTab + "TrkCarBill.CarCode"
        sSQL += vbCrLf + vbTab + ",TrkCarBill.DriverNo"
        sSQL += vbCrLf + vbTab + ",TrkCarBill.DriverMobile"
        sSQL += vbCrLf + vbTab + ",TrkCarBill.CarBillCode"
        sSQL += vbCrLf + vbTab + ",SvcOrderCustomer.CustomerCode"
        sSQL += vbCrLf + vbTab + ",TrkTransBill.TransBillQty"
        sSQL += vbCrLf + vbTab + ",MTObject.ObjectNameC"
        sSQL += vbCrLf + vbTab + ",MTObject.StandarCode"
        sSQL += vbCrLf + vbTab + ",TrkTransBill.TrkTransBillID"
        sSQL += vbCrLf + vbTab + ",TrkCarBill.ReserveFlag"
        sSQL += vbCrLf + vbTab + ",MTObject.LSCustomerCode"
        sSQL += vbCrLf + vbTab + ",MTObject.LSCustomerName"
        sSQL += vbCrLf + vbTab + ",TrkCarBill.ReceiptType"
        sSQL += vbCrLf + vbTab + ",TrkCarBill.CarTotalWT"
        sSQL += vbCrLf + vbTab + ",TrkCarBill.CarSealCode"
        sSQL += vbCrLf + "From "
        sSQL += vbCrLf + vbTab + "TrkCarBill Inner Join TrkTransBill On TrkCarBill.TrkCarBillID= TrkTransBill.TrkCarBillID"
        sSQL += vbCrLf + vbTab + "Inner Join SvcOrderBill On TrkTransBill.OrderBillID = SvcOrderBill.OrderBillID"
        sSQL += vbCrLf + vbTab + "Inner Join SvcOrderCustomer On SvcOrderBill.OrderCustomerID  = SvcOrderCustomer.OrderCustomerID"
        sSQL += vbCrLf + vbTab + "Inner Join MTObject On SvcOrderCustomer.CustomerNo = MTObject.ObjectNo"
        sSQL += vbCrLf + "Where "
        ' The raw ID list is filtered to digits, commas and spaces before being spliced into the
        ' In clause, so "12,a3" becomes "12,3".
        sSQL += vbCrLf + vbTab + "TrkCarBill.TrkCarBillID In (" + SubSafeIDList(strMyTrkCarBillID) + ")"

        ' Inner joins drop any bill with no transport bill, order, order customer or matching
        ' MTObject row, so such bills never reach the payload.
        Dim rsLSData As DataTable = G_objService.DB_ExecSelectSQLTable(sSQL, False)
        Try
            ' An empty result, whether from bad IDs or failed joins, ends with a query-failure
            ' message and no remote call.
            If rsLSData.Rows.Count > 0 Then
                ' The whole batch is rejected if even one selected bill already has ReserveFlag=1,
                ' so a bill cannot be reserved twice.
                Dim rowsCar As DataRow() = rsLSData.Select(" ReserveFlag=1") '获取所有为预约过的车辆
                If rowsCar.Count > 0 Then
                    Me.strErrorMsg = "该车辆已经预约！！"
                    Return False
                End If
                jsonWriter.WriteStartArray()
                For i As Integer = 0 To rsLSData.Rows.Count - 1
                    '根据运单号查询EDI的预约ID
                    Dim strMyID As String = MakeEDIID(G_objService.SB_MyTrim(rsLSData.Rows(i).Item("CarBillCode")))
                    jsonWriter.WriteStartObject()
                    jsonWriter.WritePropertyName("cancelTag")
                    jsonWriter.WriteValue("")
                    jsonWriter.WritePropertyName("cancelNumber")
                    jsonWriter.WriteValue("3")
                    jsonWriter.WritePropertyName("srmTblAppointmentId")
                    ' The looked-up id fills both srmTblAppointmentId and id.
                    jsonWriter.WriteValue(strMyID)
                    jsonWriter.WritePropertyName("driver")
                    jsonWriter.WriteValue(G_objService.SB_MyTrim(rsLSData.Rows(i).Item("DriverNo")))
                    jsonWriter.WritePropertyName("driverPhone")
                    jsonWriter.WriteValue(G_objService.SB_MyTrim(rsLSData.Rows(i).Item("DriverMobile")))
                    jsonWriter.WritePropertyName("id")
                    jsonWriter.WriteValue(strMyID)
                    jsonWriter.WritePropertyName("deliveryNo")
                    jsonWriter.WriteValue(G_objService.SB_MyTrim(rsLSData.Rows(i).Item("CarBillCode")))
                    jsonWriter.WritePropertyName("state")
                    jsonWriter.WriteValue("4")
                    jsonWriter.WritePropertyName("companyCode")
                    jsonWriter.WriteValue(strMyCustomerCode)
                    jsonWriter.WritePropertyName("companyName")
                    jsonWriter.WriteValue(strMyCustomerName)
                    jsonWriter.WritePropertyName("createDate")
                    jsonWriter.WriteValue("")
                    jsonWriter.WritePropertyName("purchaseOrderNo")
                    jsonWriter.WriteValue(G_objService.SB_MyTrim(rsLSData.Rows(i).Item("CustomerCode")))
                    jsonWriter.WritePropertyName("supplierName")
                    jsonWriter.WriteValue(G_objService.SB_MyTrim(rsLSData.Rows(i).Item("LSCustomerName")))
                    jsonWriter.WritePropertyName("supplierCode")
                    jsonWriter.WriteValue(G_objService.SB_MyTrim(rsLSData.Rows(i).Item("LSCustomerCode")))
                    jsonWriter.WritePropertyName("address")
                    jsonWriter.WriteValue("")
                    jsonWriter.WritePropertyName("carNum")
                    jsonWriter.WriteValue(G_objService.SB_MyTrim(rsLSData.Rows(i).Item("CarCode")))
                    jsonWriter.WritePropertyName("appointmentDate")
                    '预约时间，传入到这个接口中
                    jsonWriter.WriteValue(strMyAppointment)
                    jsonWriter.WritePropertyName("unloadingPlace")
                    '卸货地点
                    jsonWriter.WriteValue(strMyFactory)
                    jsonWriter.WritePropertyName("appointmentPeriod")
                    '预约时段
                    jsonWriter.WriteValue(strMyPeriodTime)
                    jsonWriter.WritePropertyName("quantity")
                    '通过运输车辆运单的物资
                    jsonWriter.WriteValue(G_objService.SB_MyTrim(rsLSData.Rows(i).Item("CarTotalWT")) * 1000)
                    jsonWriter.WritePropertyName("creatorId")
                    jsonWriter.WriteValue(G_objService.SB_MyVal("105802"))
                    jsonWriter.WritePropertyName("creator")
                    jsonWriter.WriteValue("示例化工有限公司")
                    jsonWriter.WritePropertyName("transport")
                    ' ReceiptType chooses the transport label and appointmentMode together: 6
                    ' gives the rail pair, 7 the container pair, and 0 or any other value the
                    ' road-vehicle pair with mode "car".
                    Select Case G_objService.SB_MyVal(rsLSData.Rows(i).Item("ReceiptType"))
                        Case 0
                            jsonWriter.WriteValue("汽车")
                        Case 7
                            jsonWriter.WriteValue("集装箱")
                        Case 6
                            jsonWriter.WriteValue("铁路")
                        Case Else
                            jsonWriter.WriteValue("汽车")
                    End Select
                    jsonWriter.WritePropertyName("appointmentMode")
                    Select Case G_objService.SB_MyVal(rsLSData.Rows(i).Item("ReceiptType"))
                        Case 0
                            jsonWriter.WriteValue("car")
                        Case 7
                            jsonWriter.WriteValue("cabinet")
                        Case 6
                            jsonWriter.WriteValue("card")
                        Case Else
                            jsonWriter.WriteValue("car")
                    End Select
                    jsonWriter.WritePropertyName("cabinet")
                    jsonWriter.WriteStartArray()
                    ' The seal code is sent as a one-element array, written untrimmed.
                    jsonWriter.WriteValue(rsLSData.Rows(i).Item("CarSealCode"))
                    jsonWriter.WriteEndArray()
                    jsonWriter.WriteEndObject()
                Next
                jsonWriter.WriteEndArray()
                jsonWriter.Flush()
                ' The whole batch is one JSON array with one object per joined row, posted in a
                ' single request.
                Dim strMyJSON1 As String = strWriter.GetStringBuilder().ToString()
                Dim strMyMsg As String = ""
                Try
                    ' SubHTTPData returns False both for transport errors and for replies that
                    ' MakeParseJson rejects; its message becomes ErrorMessage.
                    If Not SubHTTPData(SubSRMURL("srm/srmMstAppointmentPeriod/batchDriverSaveAppointment"), strMyJSON1, strMyMsg) Then

                        Me.strErrorMsg = strMyMsg
                        Return False
                    End If
                    '如果成功，修改运单状态
                    Dim strLSSQL As String = ""
                    strLSSQL = ""
                    strLSSQL += vbCrLf + "Update"
                    strLSSQL += vbCrLf + "    TrkCarBill"
                    strLSSQL += vbCrLf + "Set"
                    strLSSQL += vbCrLf + "    ReserveFlag=1"
                    strLSSQL += vbCrLf + "    ,ReserveDate=GETDATE()"
                    strLSSQL += vbCrLf + "    ,ReservePersonNo='" + G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID) + "'"
                    strLSSQL += vbCrLf + "    ,ReserveNote='" + strMyNote.Replace("'", "''") + "'"
                    strLSSQL += vbCrLf + "    ,DestAddress='" + strMyNote1.Replace("'", "''") + "'"
                    ' The flow number is generated once while the SQL text is built, so every bill
                    ' in this update shares one ReserveCode; batch cancel relies on that to spot
                    ' bills from different reservations.
                    strLSSQL += vbCrLf + "    ,ReserveCode='" + G_objService.FL_GenerateFlowNo(SysConst.SysFlowCodeConstants.s_iPBTrkReserve, "") + "'"
                    ' ReserveNum is the count of comma-separated items in the unfiltered input,
                    ' e.g. "5,6,7" stores 3 on each of the three bills; batch cancel compares it
                    ' with the number of rows found.
                    strLSSQL += vbCrLf + "    ,ReserveNum= " & G_objService.SB_SeperateGetCount(strMyTrkCarBillID, ",")
                    strLSSQL += vbCrLf + "Where"
                    strLSSQL += vbCrLf + "    TrkCarBillID in (" + SubSafeIDList(strMyTrkCarBillID) + ")"

                    ' Local rows are marked reserved only after the remote call has succeeded, so
                    ' a failed remote call leaves them untouched.
                    G_objService.DB_ExecUpdateSQL(strLSSQL, False)
                    ' On success ErrorMessage carries the parser's message rather than an empty
                    ' string.
                    Me.strErrorMsg = strMyMsg
                    Return True
                Catch ex As Exception
                    Me.strErrorMsg = "接口发送数据异常，" + ex.Message
                    Return False
                End Try
            Else
                Me.strErrorMsg = "查询数据失败！！"
                Return False
            End If
        Catch ex As Exception
            Me.strErrorMsg = "数据异常，" + ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 生成取消预约EDI发送ID
    ''' </summary>
    ''' <param name="lMyTrkCarBillID">被取消的运单ID</param>
    Public Function MakeEDICanReserver(ByVal lMyTrkCarBillID As Integer) As Boolean
        '构建接口发送数据
        Dim strWriter As StringWriter = New StringWriter()
        Dim jsonWriter As JsonTextWriter = New JsonTextWriter(strWriter)
        Dim sSQL As String = ""
        Dim rsMyCarBill As DataTable = Nothing   '运单数据

        sSQL = ""
        ' Top 1 means the loop below runs at most once and the payload is a single JSON object,
        ' not an array.
        sSQL += vbCrLf + "Select Top 1 "
        sSQL += vbCrLf + vbTab + "TrkCarBill.TrkCarBillID"
        sSQL += vbCrLf + vbTab + ",TrkCarBill.CarBillCode"
        sSQL += vbCrLf + vbTab + ",TrkCarBill.DestAddress"
        sSQL += vbCrLf + vbTab + ",TrkCarBill.ReserveDate"
        sSQL += vbCrLf + "    ,MTObject.LSCustomerCode"
        sSQL += vbCrLf + "From "
        sSQL += vbCrLf + vbTab + "TrkCarBill "
        sSQL += vbCrLf + vbTab + "Inner Join TrkTransBill On TrkCarBill.TrkCarBillID= TrkTransBill.TrkCarBillID"
        sSQL += vbCrLf + vbTab + "Inner Join SvcOrderBill On TrkTransBill.OrderBillID = SvcOrderBill.OrderBillID"
        sSQL += vbCrLf + vbTab + "Inner Join SvcOrderCustomer On SvcOrderBill.OrderCustomerID  = SvcOrderCustomer.OrderCustomerID"
        ' This join matches MTObject through FixConsigneeNo, not the CustomerNo used when
        ' reserving; a bill without that match is reported as having no reservation record.
        sSQL += vbCrLf + vbTab + "Inner Join MTObject On SvcOrderCustomer.FixConsigneeNo = MTObject.ObjectNo"
        sSQL += vbCrLf + "Where "
        sSQL += vbCrLf + vbTab + "TrkCarBill.TrkCarBillID = (" & lMyTrkCarBillID & ")"
        ' Only bills currently flagged as reserved qualify, so cancelling an unreserved bill fails
        ' before any remote call.
        sSQL += vbCrLf + vbTab + "And TrkCarBill.ReserveFlag = 1 "
        rsMyCarBill = G_objService.DB_ExecSelectSQLTable(sSQL, False)
        If rsMyCarBill.Rows.Count > 0 Then
            For i As Integer = 0 To rsMyCarBill.Rows.Count - 1
                jsonWriter.WriteStartObject()
                jsonWriter.WritePropertyName("modifyer")
                ' The modifier name is looked up from the logged-in member id; modifyerId is a
                ' fixed value.
                jsonWriter.WriteValue(G_objService.MT_GetFieldContent(SysConst.MaintainTypeConstants.s_iMaintainTypeID, G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)))
                jsonWriter.WritePropertyName("modifyerId")
                jsonWriter.WriteValue("101013")
                jsonWriter.WritePropertyName("deliveryNo")
                jsonWriter.WriteValue(G_objService.SB_MyTrim(rsMyCarBill.Rows(i).Item("CarBillCode")))
                jsonWriter.WriteEndObject()
            Next i
        Else
            Me.strErrorMsg = "未查询到运单预约记录！"
            Return False
        End If

        jsonWriter.Flush()
        Dim strMyJSON1 As String = strWriter.GetStringBuilder().ToString()
        Try

            Dim strMyMsg As String = ""
            ' The remote cancel must succeed before the local reservation columns are cleared.
            If Not SubHTTPData(SubSRMURL("srm/srmTblAppointment/cancelDriverAppointment"), strMyJSON1, strMyMsg) Then
                Me.strErrorMsg = strMyMsg
                Return False
            End If
            '成功之后需要将预约数据清空
            Dim strLSSQL As String = ""
            strLSSQL = ""
            strLSSQL += vbCrLf + "Update"
            strLSSQL += vbCrLf + "    TrkCarBill"
            strLSSQL += vbCrLf + "Set"
            strLSSQL += vbCrLf + "    ReserveFlag=0"
            ' Every reservation column is reset to its empty state (flag 0, placeholder date,
            ' blank texts, count 0), which lets the bill pass the reserve-time ReserveFlag check
            ' again.
            strLSSQL += vbCrLf + "    ,ReserveDate='1900-01-01'"
            strLSSQL += vbCrLf + "    ,ReservePersonNo=''"
            strLSSQL += vbCrLf + "    ,ReserveNote=''"
            strLSSQL += vbCrLf + "    ,DestAddress=''"
            strLSSQL += vbCrLf + "    ,ReserveCode=''"
            strLSSQL += vbCrLf + "    ,ReserveNum='0'"
            strLSSQL += vbCrLf + "Where"
            strLSSQL += vbCrLf + "    TrkCarBillID = (" & lMyTrkCarBillID & ")"

            G_objService.DB_ExecUpdateSQL(strLSSQL, False)
            Me.strErrorMsg = strMyMsg
            Return True
        Catch ex As Exception
            Me.strErrorMsg = "取消预约异常，" + ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 生成取消预约EDI发送ID 批量
    ''' </summary>
    Public Function MakeEDICanReserverBatch(ByVal strMyTrkCarBillID As String) As Boolean
        '构建接口发送数据
        Dim strWriter As StringWriter = New StringWriter()
        Dim jsonWriter As JsonTextWriter = New JsonTextWriter(strWriter)
        Dim sSQL As String = ""
        Dim rsMyCarBill As DataTable = Nothing '查询并不是所有运单，用于校验数据有效性
        Dim strMyErr As String = ""

        sSQL = "Select"
        sSQL += vbCrLf + "    CarBillCode"
        sSQL += vbCrLf + "    ,ReserveFlag"
        sSQL += vbCrLf + "    ,ReserveCode"
        sSQL += vbCrLf + "    ,ReserveNum"
        sSQL += vbCrLf + "    ,TrkCarBillID"
        sSQL += vbCrLf + "From"
        sSQL += vbCrLf + "    TrkCarBill"
        sSQL += vbCrLf + "Where"
        ' This plain query needs no joins; it only checks that the selected bills form one
        ' complete reservation before cancelling each.
        sSQL += vbCrLf + "    TrkCarBillID In (" + SubSafeIDList(strMyTrkCarBillID) + ")"
        rsMyCarBill = G_objService.DB_ExecSelectSQLTable(sSQL, False)
        jsonWriter.WriteStartArray()
        If rsMyCarBill.Rows.Count > 0 Then
            ' The first row's ReserveNum must equal the number of bills found, e.g. a reservation
            ' of 3 bills cancelled with only 2 IDs fails here, so a reservation is cancelled as a
            ' whole.
            If rsMyCarBill.Rows(0).Item("ReserveNum") <> rsMyCarBill.Rows.Count Then
                strErrorMsg = "取消数量:" & rsMyCarBill.Rows.Count & "与预约数量:" & rsMyCarBill.Rows(0).Item("ReserveNum") & "不一致!"
                Return False
            End If

            ' Any bill not currently reserved stops the whole batch before any remote call.
            Dim rowsCar As DataRow() = rsMyCarBill.Select(" ReserveFlag=0") '获取所有未预约过的车辆
            If rowsCar.Length > 0 Then
                strErrorMsg = "存在未预约的运输单信息！" & rowsCar(0).Item("CarBillCode")
                Return False
            End If
            '是否有不同时间段的，这种情况也不行
            Dim rowsCar1 As DataRow() = rsMyCarBill.Select(" ReserveCode <> '" & rsMyCarBill.Rows(0).Item("ReserveCode") & "'")
            If rowsCar1.Length > 0 Then
                strErrorMsg = "存在不同预约时间段的运单数据！" & rowsCar1(0).Item("CarBillCode")
                Return False
            End If

            For i As Integer = 0 To rsMyCarBill.Rows.Count - 1
                ' Bills are cancelled one at a time through the single-bill method, each with its
                ' own remote call; earlier successes stay cancelled even if a later bill fails.
                If Not MakeEDICanReserver(G_objService.SB_MyVal(rsMyCarBill.Rows(i).Item("TrkCarBillID"))) Then
                    ' Each failure is placed in front of the earlier ones, so the most recent
                    ' failure appears first in the combined message.
                    strMyErr = "运输单号：" & rsMyCarBill.Rows(i).Item("CarBillCode") & "取消预约失败，" & Me.strErrorMsg & "," & strMyErr
                End If
            Next
            If strMyErr.Length > 0 Then
                Me.strErrorMsg = strMyErr
                Return False
            End If
        Else
            Me.strErrorMsg = "运单数据查询失败！"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' 过滤运单ID列表，只保留数字、逗号和空格
    ''' </summary>
    Private Function SubSafeIDList(ByVal strIDs As String) As String
        ' Nothing yields an empty list, which makes the In clause empty.
        If strIDs Is Nothing Then Return ""
        Dim sb As New StringBuilder()
        For Each c As Char In strIDs
            ' Every character other than a digit, comma or space is dropped, e.g. "1, 2;3" becomes
            ' "1, 23".
            If (c >= "0"c AndAlso c <= "9"c) OrElse c = ","c OrElse c = " "c Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' 预约接口地址：基础地址取系统参数（SRM服务器地址），未设置时为对方服务器地址
    ''' </summary>
    Private Function SubSRMURL(ByVal strMyPath As String) As String
        Dim strMyBase As String = G_objService.DB_GetSystemValue(SysSystemListConst.s_lSRMServerURL)
        ' The base address comes from a system setting; an empty setting falls back to a fixed
        ' default address.
        If strMyBase.Length = 0 Then strMyBase = "https://srmapi.partner.example/"
        ' Trailing slashes are trimmed before joining, so the base gives exactly one slash before
        ' the path whether or not it ended with one.
        Return strMyBase.TrimEnd("/"c) + "/" + strMyPath
    End Function


    ''' <summary>
    ''' 针对预约接口
    ''' </summary>
    Public Function SubHTTPData(ByVal strURL As String, ByVal strEDI As String, ByRef strMyMsg As String) As Boolean
        Try
            Dim uriString As Uri = New Uri(strURL)
            '这里设置了协议类型。
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

            Dim objReq As HttpWebRequest = WebRequest.Create(uriString)
            '设置超时
            objReq.Timeout = 60000

            objReq.Method = "Post"
            objReq.ContentType = "application/json"

            Dim bt As Byte() = Encoding.UTF8.GetBytes(strEDI)
            ' ContentLength is the UTF-8 byte count, not the character count; each Chinese
            ' character in the payload takes 3 bytes.
            objReq.ContentLength = CLng(bt.Length)
            Dim reqStream As Stream = objReq.GetRequestStream()
            reqStream.Write(bt, 0, bt.Length)
            reqStream.Close()

            ' HttpWebRequest throws a WebException for error HTTP statuses, so those replies go to
            ' the Catch and never reach MakeParseJson.
            Dim rsp As HttpWebResponse = objReq.GetResponse()
            Dim sr As StreamReader = New StreamReader(rsp.GetResponseStream(), Encoding.GetEncoding("UTF-8"))
            Dim strRet As String = sr.ReadToEnd()
            sr.Close()
            rsp.Close()

            ' The HTTP status alone does not count as success; the body's code and per-row flags
            ' decide.
            If Not MakeParseJson(strRet) Then
                strMyMsg = Me.strErrorMsg
                Return False
            End If
            strMyMsg = Me.strErrorMsg
            Return True
        Catch ex As Exception
            strMyMsg = "接口发生异常：" + ex.Message
            ' The URL and the full request body are written to the debug log, together with the
            ' exception text.
            G_objService.Sys_WriteDebug("strURL", strURL)
            G_objService.Sys_WriteDebug("strEDI", strEDI)
            G_objService.Sys_WriteDebug("接口发生异常", ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' 预约接口，get
    ''' </summary>
    Public Function SubGetHTTPData(ByVal strURL As String) As String
        Try
            Dim uriString As Uri = New Uri(strURL)
            '这里设置了协议类型。
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

            Dim objReq As HttpWebRequest = WebRequest.Create(uriString)
            '设置超时
            objReq.Timeout = 60000

            objReq.Method = "Get"
            objReq.ContentType = "application/x-www-form-urlencoded"

            Dim rsp As HttpWebResponse = objReq.GetResponse()
            Dim sr As StreamReader = New StreamReader(rsp.GetResponseStream(), Encoding.GetEncoding("UTF-8"))
            Dim strRet As String = sr.ReadToEnd()
            sr.Close()
            rsp.Close()
            Return strRet
        Catch ex As Exception
            ' Any failure yields an empty string, which MakeEDIID then cannot parse into an
            ' object.
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' 解析返回的json数据
    ''' </summary>
    ''' <param name="strMyJSONRet">网络返回接收到的数据</param>
    Public Function MakeParseJson(ByVal strMyJSONRet As String) As Boolean
        Try
            ' A reply that is a JSON array rather than an object fails the JObject conversion and
            ' is reported through the Catch.
            Dim res As JObject = JsonConvert.DeserializeObject(strMyJSONRet)
            If res Is Nothing Then
                Me.strErrorMsg = "解析Json错误！"
                Return False
            End If
            Dim ResultCode As String = res(SubMakeInKeyWord("code"))
            ' The code value is compared numerically through late binding, so "0" counts as
            ' failure and the info text becomes the message.
            If ResultCode = 0 Then
                Dim ResultMess As String = res(SubMakeInKeyWord("info"))
                Me.strErrorMsg = ResultMess
                Return False
            End If
            Dim rows As JArray = res("rows")
            Dim bMyAllOK As Boolean = True
            ' 只可以为后期多层调用，所以暂时返回到第二层
            If rows IsNot Nothing Then
                For i As Integer = 0 To rows.Count() - 1
                    Dim row1 As JObject = rows.Item(i)
                    Dim ResultFlag As String = SubMakeInKeyWord(row1("successFlag"))
                    ' A row counts as successful only when successFlag converts to 1.
                    If ResultFlag = 1 Then
                        ' The success text is set only while no row has failed, so one failure
                        ' keeps failure text as the final message.
                        If bMyAllOK Then Me.strErrorMsg = "预约成功！"
                    Else
                        If bMyAllOK Then
                            ' The first failing row replaces any earlier message; later failures
                            ' are appended, e.g. two failed bills A and B give the texts for A
                            ' then B joined with no separator.
                            Me.strErrorMsg = "单号：" + SubMakeInKeyWord(row1("deliveryNo")) + ",消息：" + SubMakeInKeyWord(row1("message"))
                        Else
                            Me.strErrorMsg += "单号：" + SubMakeInKeyWord(row1("deliveryNo")) + ",消息：" + SubMakeInKeyWord(row1("message"))
                        End If
                        bMyAllOK = False
                    End If
                Next
            End If

            ' True only if every row succeeded or there were no rows.
            Return bMyAllOK
        Catch ex As Exception
            Me.strErrorMsg = "解析Json异常！" + ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' MakeEDI针对预约接口的ID
    ''' </summary>
    Public Function MakeEDIID(ByVal strCode As String) As String
        Dim strURL As String = ""

        '构建接口发送数据
        strURL = SubSRMURL("srm/srmTblAppointment/driverList?current=1&pageSize=30&deliveryNo=") + strCode
        Dim strRet As String = SubGetHTTPData(strURL)

        ' An empty or unparsable reply sets the parse-error message and returns an empty id;
        ' MakeEDIReserver still continues with that empty id.
        Dim res As JObject = JsonConvert.DeserializeObject(strRet)
        If res Is Nothing Then
            Me.strErrorMsg = "解析Json错误！"
            Return ""
        Else
            Dim rows As JArray = res("rows")
            ' 只可以为后期多层调用，所以暂时返回到第二层
            If rows IsNot Nothing Then
                For i As Integer = 0 To rows.Count() - 1
                    Dim row1 As JObject = rows.Item(i)
                    Dim mID As String = SubMakeInKeyWord(row1("id"))
                    ' The loop returns on its first row, so the id of the first match is used and
                    ' the rest are ignored.
                    Return mID
                Next
            End If
        End If
        Return ""
    End Function


    ''' <summary>
    ''' 关键字处理（原样返回）
    ''' </summary>
    Public Function SubMakeInKeyWord(ByVal strKey As String) As String
        ' Returns its input unchanged; callers pass JSON tokens, which are converted to String on
        ' the way in.
        SubMakeInKeyWord = strKey
    End Function


End Class
