' Stand-in for the carrier's SRM reservation server (the partner's srmapi host, which can't be had
' here): a small HTTP server on the loopback address that keeps its unloading appointments (the
' delivery numbers it knows, their ids, which are booked) and serves the three paths EDIReserve calls:
'   GET  srm/srmTblAppointment/driverList?deliveryNo=..           the appointments of a delivery number
'   POST srm/srmMstAppointmentPeriod/batchDriverSaveAppointment   books a batch, all or none
'   POST srm/srmTblAppointment/cancelDriverAppointment            frees one booking
' Answers are JSON: code (1 handled, 0 request not readable), info, rows with id, deliveryNo,
' successFlag (1 done, 0 refused) and message.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Unicode

Namespace Fennoza.Stubs

    Public Class SrmAppointment
        Public Property Id As String
        Public Property DeliveryNo As String
        ''' <summary>The appointment as it was booked (driver, carNum, appointmentDate ...); Nothing while free.</summary>
        Public Property Booking As JsonObject
        ''' <summary>Who cancelled the last booking (the request's modifyer).</summary>
        Public Property CancelledBy As String = ""
    End Class

    Public Class SrmServer
        Implements IDisposable

        Private ReadOnly objListener As New HttpListener
        Private ReadOnly objLock As New Object
        Private lLastID As Integer = 1000
        Private Shared ReadOnly objJsonOptions As New JsonSerializerOptions With {.Encoder = JavaScriptEncoder.Create(UnicodeRanges.All)}

        ''' <summary>The appointments the partner holds, by delivery number.</summary>
        Public ReadOnly Property Appointments As New Dictionary(Of String, SrmAppointment)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>http://127.0.0.1:port/ (the port given, or a free one).</summary>
        Public ReadOnly Property BaseAddress As String

        Public Sub New(Optional lPort As Integer = 0)
            If lPort = 0 Then
                Dim objProbe As New TcpListener(IPAddress.Loopback, 0)
                objProbe.Start()
                lPort = CType(objProbe.LocalEndpoint, IPEndPoint).Port
                objProbe.Stop()
            End If
            BaseAddress = "http://127.0.0.1:" & lPort & "/"
            objListener.Prefixes.Add(BaseAddress)
        End Sub

        ''' <summary>Adds a free appointment for a delivery number and returns its id.</summary>
        Public Function AddAppointment(strDeliveryNo As String) As String
            SyncLock objLock
                lLastID += 1
                Appointments(strDeliveryNo) = New SrmAppointment With {.Id = CStr(lLastID), .DeliveryNo = strDeliveryNo}
                Return CStr(lLastID)
            End SyncLock
        End Function

        Public Sub Start()
            objListener.Start()
            Task.Run(AddressOf SubServe)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            objListener.Close()
        End Sub

        Private Async Function SubServe() As Task
            Do
                Dim objContext As HttpListenerContext
                Try
                    objContext = Await objListener.GetContextAsync()
                Catch ex As Exception
                    Exit Do ' closed
                End Try
                SubAnswer(objContext)
            Loop
        End Function

        Private Sub SubAnswer(objContext As HttpListenerContext)
            Dim objReq As HttpListenerRequest = objContext.Request
            Dim objAnswer As JsonObject = Nothing
            Try
                Dim strBody As String = New IO.StreamReader(objReq.InputStream, Encoding.UTF8).ReadToEnd()
                SyncLock objLock
                    Select Case objReq.HttpMethod.ToUpperInvariant() & " " & objReq.Url.AbsolutePath
                        Case "GET /srm/srmTblAppointment/driverList"
                            objAnswer = SubDriverList(objReq.QueryString)
                        Case "POST /srm/srmMstAppointmentPeriod/batchDriverSaveAppointment"
                            objAnswer = SubSaveBatch(CType(JsonNode.Parse(strBody), JsonArray))
                        Case "POST /srm/srmTblAppointment/cancelDriverAppointment"
                            objAnswer = SubCancel(CType(JsonNode.Parse(strBody), JsonObject))
                        Case Else
                            objContext.Response.StatusCode = 404
                    End Select
                End SyncLock
            Catch ex As Exception
                objAnswer = SubResult(0, "请求数据错误：" & ex.Message, New JsonArray)
            End Try
            Dim bt As Byte() = If(objAnswer Is Nothing, {}, Encoding.UTF8.GetBytes(objAnswer.ToJsonString(objJsonOptions)))
            objContext.Response.ContentType = "application/json; charset=utf-8"
            objContext.Response.ContentLength64 = bt.Length
            objContext.Response.OutputStream.Write(bt, 0, bt.Length)
            objContext.Response.Close()
        End Sub

        Private Function SubDriverList(colQuery As Specialized.NameValueCollection) As JsonObject
            Dim objRows As New JsonArray
            Dim objApp As SrmAppointment = Nothing
            If Appointments.TryGetValue(If(colQuery("deliveryNo"), ""), objApp) Then
                objRows.Add(New JsonObject From {{"id", objApp.Id}, {"deliveryNo", objApp.DeliveryNo}})
            End If
            Return SubResult(1, "", objRows)
        End Function

        ''' <summary>Books every appointment of the batch, or none when one of them can't be booked.</summary>
        Private Function SubSaveBatch(objItems As JsonArray) As JsonObject
            Dim colFound As New List(Of SrmAppointment)
            Dim colMsg As New List(Of String)
            For Each objItem As JsonNode In objItems
                Dim objApp As SrmAppointment = Nothing
                Appointments.TryGetValue(SubText(objItem, "deliveryNo"), objApp)
                If objApp Is Nothing OrElse objApp.Id <> SubText(objItem, "srmTblAppointmentId") Then
                    colMsg.Add("预约单不存在")
                ElseIf objApp.Booking IsNot Nothing Then
                    colMsg.Add("已预约，不能重复预约")
                Else
                    colMsg.Add("")
                End If
                colFound.Add(objApp)
            Next
            Dim bAll As Boolean = colMsg.All(Function(s) s = "")
            Dim objRows As New JsonArray
            For i As Integer = 0 To objItems.Count - 1
                If bAll Then colFound(i).Booking = objItems(i).DeepClone().AsObject()
                objRows.Add(SubRow(objItems(i), bAll, If(bAll, "预约成功", If(colMsg(i) = "", "同批预约有失败，未保存", colMsg(i)))))
            Next
            Return SubResult(1, If(bAll, "操作成功", "预约失败"), objRows)
        End Function

        Private Function SubCancel(objItem As JsonObject) As JsonObject
            Dim objApp As SrmAppointment = Nothing
            Appointments.TryGetValue(SubText(objItem, "deliveryNo"), objApp)
            Dim strMsg As String = If(objApp Is Nothing, "预约单不存在", If(objApp.Booking Is Nothing, "未预约，不能取消", ""))
            If strMsg = "" Then
                objApp.Booking = Nothing
                objApp.CancelledBy = SubText(objItem, "modifyer")
            End If
            Return SubResult(1, If(strMsg = "", "操作成功", "取消失败"), New JsonArray(SubRow(objItem, strMsg = "", If(strMsg = "", "取消成功", strMsg))))
        End Function

        Private Function SubRow(objItem As JsonNode, bOK As Boolean, strMsg As String) As JsonObject
            Dim objApp As SrmAppointment = Nothing
            Dim strNo As String = SubText(objItem, "deliveryNo")
            Appointments.TryGetValue(strNo, objApp)
            Return New JsonObject From {{"id", If(objApp Is Nothing, "", objApp.Id)}, {"deliveryNo", strNo}, {"successFlag", If(bOK, 1, 0)}, {"message", strMsg}}
        End Function

        Private Shared Function SubText(objItem As JsonNode, strName As String) As String
            Dim objValue As JsonNode = objItem(strName)
            Return If(objValue Is Nothing, "", objValue.ToString())
        End Function

        Private Shared Function SubResult(lCode As Integer, strInfo As String, objRows As JsonArray) As JsonObject
            Return New JsonObject From {{"code", lCode}, {"info", strInfo}, {"rows", objRows}}
        End Function
    End Class

End Namespace
