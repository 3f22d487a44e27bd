' Extends the base service classes with transport logic: status and type codes, progress-node
' marking for orders and car bills, container-to-truck linking with rolled-up totals, small
' lookups and accident closing. MakeConBill makes a truck bill when none is given and saves one
' link row plus one item per container detail. SvcTruckConBill.MakeTotal then sums the items into
' the link and calls SvcTruckBill.MakeTotal to sum the links into the truck bill, so totals move
' from item to link to truck bill. The methods read and write through G_objService, building SQL
' as text with IDs appended as numbers. Most methods report failure by returning False or -1 and
' setting ErrorMessage.
Imports System.Runtime.CompilerServices
Imports System.Data.SqlClient
#Region "Lib"
Public Class SysConst
    Inherits AWSysBase.SysConst
    ''' <summary>
    ''' Order progress codes mostly step by five, with 74 and 199 for the partial arrival and
    ''' partial signing states and 300 for cancel. OrderLongArriAll and OrderArriStn both equal 75,
    ''' so they compare equal and a stored 75 cannot tell them apart.
    ''' </summary>
    Public Enum TMSOrderStatus
        OrderAcptInit = 0
        OrderAcptCommit = 5

        OrderPickStowage = 10
        OrderPickDepart = 15

        OrderPickArri = 20
        OrderPickLoad = 25
        OrderPickOver = 30
        OrderPickStkIn = 40

        OrderLongStowage = 45
        OrderLongDepart = 50

        OrderTransArri = 55
        OrderTransStowage = 60
        OrderTransDepart = 65

        OrderLongArriPart = 74
        OrderLongArriAll = 75
        OrderArriStn = 75

        OrderSendStkIn = 80
        OrderSendStowage = 85
        OrderSendDepart = 90

        OrderSendArri = 95
        OrderSendUnload = 100
        OrderSendUnloadOver = 105
        OrderSendSignPart = 199
        OrderSendSignAll = 200
        OrderEndBiz = 205
        OrderEndFin = 210

        OrderEndOver = 215
        OrderEndCancel = 300
    End Enum
    ''' <summary>
    ''' Values do not follow declaration order: CarEndLoad is 20, CarVerify is 25 and CarBeginLoad
    ''' is 30. Any size comparison of car bill statuses follows these numbers, not this listing.
    ''' </summary>
    Public Enum TMSCarBillStatus
        CarInit = 0
        CarStowage = 5
        CarReady = 10
        CarBeginLoad = 30
        CarEndLoad = 20
        CarVerify = 25
        CarDepart = 35
        CarInTransit = 50
        CarTransit = 80
        CarArrive = 85
        CarUnload = 90
        CarSendSign = 200   '签收且发送结算
        CarOver = 215
        CarCancel = 220
    End Enum
    ''' <summary>
    ''' Transport bill states run consecutively from 0 to 3 and are separate from the order and car
    ''' bill codes.
    ''' </summary>
    Public Enum TMSTransBillStatus
        StatusInit = 0
        StatusDepart = 1
        StatusUnloadPart = 2
        StatusUnloadAll = 3
    End Enum
    ''' <summary>
    ''' Two independent groups share this enum: 10 and 11 in one, and 0 to 2 in the other.
    ''' </summary>
    Public Enum TMSSiteType
        SiteSource = 10
        SiteDest = 11
        SiteMoveStart = 0
        SiteMoveEnd = 1
        SiteMoveTrans = 2
    End Enum
    Public Enum SysCarBillType
        CarBillCountry = 0
        CarBillCity = 1
        CarBillBoth = 2
    End Enum
    Public Enum SysOBLInnerType
        OrderTMSOrder = 182
        OrderTMSCarBill = 800
        OBLOutPreMain = 183
        OBLWMSCanbuAbroadGetOut = 184
    End Enum
End Class
Public Class SvcOrderNode
    Inherits AWSvcMain.SvcOrderNode

    ''' <summary>
    ''' Marks one milestone on the progress node row of an order, or of a car bill when
    ''' lMyOrderBillID is not positive. It looks for an existing node row first and creates one only
    ''' when none exists, so repeated calls update the same row. It returns False when the update
    ''' fails.
    ''' </summary>
    Public Function MakeEachSave(ByVal lMyOrderBillID As Integer, ByVal lMyTrkCarBillID As Integer, ByVal lMyNoteFlag As Integer, ByVal dtMyNoteDate As DateTime, Optional ByVal strPersonNo As String = "") As Boolean
        Dim blnResult As Boolean
        ' Resets the base object so that, if no node row exists, SaveToDB below inserts a row
        ' carrying only the order or car bill key set next.
        MyBase.ClearData(False)
        Dim strSQL As String = ""
        Dim NodeTable As DataTable
        Dim lOrderNodeID As Integer = -1
        strSQL = ""
        strSQL += vbCrLf & "Select OrderNodeID from SvcOrderNode where"
        ' A positive order ID wins; otherwise the car bill ID is the key, so passing both uses
        ' only the order.
        If lMyOrderBillID > 0 Then
            strSQL += vbCrLf & "     OrderBillID =" & lMyOrderBillID
            MyBase.OrderBillID = lMyOrderBillID
        Else
            strSQL += vbCrLf & "     TrkCarBillID =" & lMyTrkCarBillID
            MyBase.TrkCarBillID = lMyTrkCarBillID
        End If
        NodeTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
        ' Only the first matching row is used when several rows share the key.
        If NodeTable.Rows.Count > 0 Then
            lOrderNodeID = G_objService.SB_MyVal(NodeTable.Rows(0).Item("OrderNodeID"))
        Else
            blnResult = MyBase.SaveToDB
            If blnResult Then
                lOrderNodeID = MyBase.OrderNodeID
            End If
        End If
        Try
            strSQL = ""
            strSQL += vbCrLf & "update"
            strSQL += vbCrLf & "    SvcOrderNode"
            strSQL += vbCrLf & "set"
            ' Column names are built from the milestone number: for lMyNoteFlag = 3 the statement
            ' sets OrderNode3Flag, OrderNode3PersonNo, OrderNode3Date and OrderNode3ActualDate.
            strSQL += vbCrLf & "    OrderNode" & lMyNoteFlag & "Flag =1,"
            ' An empty strPersonNo falls back to the logged-in member number; a supplied one
            ' passes through SB_FormatSQLString before being quoted.
            strSQL += vbCrLf & "    OrderNode" & lMyNoteFlag & "PersonNo ='" & If(strPersonNo <> "", G_objService.SB_FormatSQLString(strPersonNo), G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)) & "',"
            ' The invariant culture keeps the literal in year-month-day 24-hour form regardless of
            ' regional settings. This is the caller's date, while the actual date below is the
            ' service's current time.
            strSQL += vbCrLf & "    OrderNode" & lMyNoteFlag & "Date ='" & dtMyNoteDate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "',"
            ' Milestone 1 writes the unnumbered OrderNodeActualDate column; every other milestone
            ' writes its numbered one.
            If lMyNoteFlag = 1 Then
                strSQL += vbCrLf & "    OrderNodeActualDate='" & G_objService.SB_GetTimeNow & "'"
            Else
                strSQL += vbCrLf & "    OrderNode" & lMyNoteFlag & "ActualDate='" & G_objService.SB_GetTimeNow & "'"
            End If
            strSQL += vbCrLf & "Where"
            strSQL += vbCrLf & "    OrderNodeID =" & lOrderNodeID
            blnResult = G_objService.DB_ExecUpdateSQL(strSQL, False)
            If blnResult = False Then
                MyBase.ErrorMessage = "节点保存失败！"
                Return False
            End If
        Catch ex As Exception
            MyBase.ErrorMessage = "节点保存异常，" & ex.Message
            Return False
        End Try
        Return True
    End Function
End Class
''' <summary>
''' Adds nothing to its base; MakeConBill creates it to write one item row per container detail
''' line.
''' </summary>
Public Class SvcTruckConBillItem
    Inherits AWSvcMain.SvcTruckConBillItem

End Class
Public Class SvcTruckConBill
    Inherits AWSvcMain.SvcTruckConBill
    ''' <summary>
    ''' 按车辆运输通知单明细附属车辆运输通知单
    ''' </summary>
    Public Function MakeConBill(ByVal lMyTruckBillID As Integer, ByVal lMyConBillID As Integer) As Boolean
        ' The container bill is checked first, so no truck bill is created for a bad container ID.
        If lMyConBillID <= 0 Then
            MyBase.ErrorMessage = "ConBillID 错误！"
            Return False
        End If
        ' Without a truck bill, a new one is saved through the base SvcTruckBill type. The
        ' SaveToDBTMS declared in this file, with its code numbering and totals, therefore does
        ' not run on this path.
        If lMyTruckBillID <= 0 Then
            Dim SvcTruckBil As New AWSvcMain.SvcTruckBill
            SvcTruckBil.SetService(G_objService)
            SvcTruckBil.TruckWholeType = 182
            If Not SvcTruckBil.SaveToDBTMS() Then
                MyBase.ErrorMessage = SvcTruckBil.ErrorMessage
                Return False
            End If
            ' The new truck bill's ID replaces the parameter for the link row below.
            lMyTruckBillID = SvcTruckBil.TruckBillID
        End If
        Dim SvcConBil As New AWSvcMain.SvcConBill
        SvcConBil.SetService(G_objService)
        Dim SvcTruckConBillItem As New SvcTruckConBillItem
        SvcTruckConBillItem.SetService(G_objService)
        Dim strSQL As String = ""
        Dim oTable As DataTable = Nothing
        ' The link takes its order ID from the loaded container bill, not from a parameter.
        If SvcConBil.LoadFromDB(lMyConBillID) Then
            MyBase.ClearData(False)
            MyBase.TruckBillID = lMyTruckBillID
            MyBase.OrderBillID = SvcConBil.OrderBillID
            MyBase.ConBillID = SvcConBil.ConBillID
            MyBase.MakingDate = Now
            MyBase.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
            ' Items are saved only after the link row, because each item uses the
            ' SvcTruckConBillID read back after this save.
            If MyBase.SaveToDB Then
                strSQL = ""
                strSQL += vbCrLf & "Select  "
                strSQL += vbCrLf & "	SvcConDetail.ConDetailID,"
                strSQL += vbCrLf & "	ConQty,"
                strSQL += vbCrLf & "	ConWt,"
                strSQL += vbCrLf & "	ConVol,"
                strSQL += vbCrLf & "	HSCode "
                strSQL += vbCrLf & "From "
                strSQL += vbCrLf & "	SvcConDetail "
                strSQL += vbCrLf & "where "
                strSQL += vbCrLf & "	ConBillID=" & SvcConBil.ConBillID
                oTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                If Not oTable Is Nothing Then
                    If oTable.Rows.Count > 0 Then
                        ' Writes one item per container detail, copying quantity, weight and
                        ' volume unchanged; arrival figures are not set here.
                        For index = 0 To oTable.Rows.Count - 1
                            ' The same item object is cleared and refilled for each row.
                            SvcTruckConBillItem.ClearData(False)
                            SvcTruckConBillItem.OrderbillID = MyBase.OrderBillID
                            SvcTruckConBillItem.SvcTruckConBillID = MyBase.SvcTruckConBillID
                            SvcTruckConBillItem.ConDetailID = G_objService.SB_MyVal(oTable.Rows(index)("ConDetailID"))
                            SvcTruckConBillItem.TruckConBillItemQty = G_objService.SB_MyVal(oTable.Rows(index)("ConQty"))
                            SvcTruckConBillItem.TruckConBillItemWt = G_objService.SB_MyVal(oTable.Rows(index)("ConWt"))
                            SvcTruckConBillItem.TruckConBillItemVol = G_objService.SB_MyVal(oTable.Rows(index)("ConVol"))
                            SvcTruckConBillItem.SaveToDB()
                        Next
                    Else
                        MyBase.ErrorMessage = "获取集装箱下的车皮号错误！！"
                        Return False
                    End If
                Else
                    MyBase.ErrorMessage = "集装箱数据加载错误！"
                    Return False
                End If
                ' Runs only after all items are written, so the sums include them.
                MakeTotal(MyBase.SvcTruckConBillID)
            Else
                MyBase.ErrorMessage = "集装箱运输失败！"
                Return False
            End If
        Else
            MyBase.ErrorMessage = "数据加载错误！"
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Recomputes a link's quantity, weight, volume and arrival totals from its items, then
    ''' refreshes the owning truck bill.
    ''' </summary>
    Public Sub MakeTotal(ByVal lMySvcTruckConBillID As Integer)
        ' IDs below 1 are ignored with no error message.
        If lMySvcTruckConBillID < 1 Then
            Exit Sub
        End If
        Dim strSQL As String = ""
        Dim oTable As DataTable = Nothing
        ' Loading the link first supplies its TruckBillID for the cascade at the end.
        If MyBase.LoadFromDB(lMySvcTruckConBillID) Then

            strSQL = ""
            strSQL += vbCrLf & "Select"
            ' ISNULL makes an empty item set produce zeros, and the aggregate always returns one
            ' row. For items with quantities 3 and 5, TruckConBillQty becomes 8.
            strSQL += vbCrLf & "	ISNULL(SUM(TruckConBillItemQty),0) As 'TruckConBillItemQty',"
            strSQL += vbCrLf & "	ISNULL(SUM(TruckConBillItemWt),0)  As 'TruckConBillItemWt',"
            strSQL += vbCrLf & "	ISNULL(SUM(TruckConBillItemVol),0) As 'TruckConBillItemVol',"
            strSQL += vbCrLf & "	ISNULL(SUM(TruckConBillItemArriQty),0) As 'TruckConBillItemArriQty',"
            strSQL += vbCrLf & "	ISNULL(SUM(TruckConBillItemArriWt),0)  As 'TruckConBillItemArriWt',"
            strSQL += vbCrLf & "	ISNULL(SUM(TruckConBillItemArriVol),0) As 'TruckConBillItemArriVol'"
            strSQL += vbCrLf & "From"
            strSQL += vbCrLf & "	SvcTruckConBillItem"
            strSQL += vbCrLf & "Where "
            strSQL += vbCrLf & "	SvcTruckConBillID =" & lMySvcTruckConBillID
            oTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            If Not oTable Is Nothing AndAlso oTable.Rows.Count > 0 Then
                strSQL = ""
                strSQL += vbCrLf & "UpDate "
                strSQL += vbCrLf & "	SvcTruckConBill"
                strSQL += vbCrLf & "Set "
                strSQL += vbCrLf & "	TruckConBillQty=" & G_objService.SB_MyVal(oTable.Rows(0)("TruckConBillItemQty")) & ","
                strSQL += vbCrLf & "	TruckConBillWt=" & G_objService.SB_MyVal(oTable.Rows(0)("TruckConBillItemWt")) & ","
                strSQL += vbCrLf & "	TruckConBillVol=" & G_objService.SB_MyVal(oTable.Rows(0)("TruckConBillItemVol")) & ","
                strSQL += vbCrLf & "	TruckConBillArriQty=" & G_objService.SB_MyVal(oTable.Rows(0)("TruckConBillItemArriQty")) & ","
                strSQL += vbCrLf & "	TruckConBillArriWt=" & G_objService.SB_MyVal(oTable.Rows(0)("TruckConBillItemArriWt")) & ","
                strSQL += vbCrLf & "	TruckConBillArriVol=" & G_objService.SB_MyVal(oTable.Rows(0)("TruckConBillItemArriVol")) & ""
                strSQL += vbCrLf & "Where "
                strSQL += vbCrLf & "	SvcTruckConBillID =" & lMySvcTruckConBillID

                ' The truck bill is refreshed only when the link update succeeded, using the
                ' SvcTruckBill class in this file so its MakeTotal is available.
                If G_objService.DB_ExecUpdateSQL(strSQL, False) = True Then
                    Dim SvcTruckBill As New SvcTruckBill
                    SvcTruckBill.SetService(G_objService)
                    SvcTruckBill.MakeTotal(MyBase.TruckBillID)
                End If
            End If
        End If
    End Sub
End Class
Public Class SvcTruckBill
    Inherits AWSvcMain.SvcTruckBill
    ''' <summary>
    ''' Hides the base save: gives a new truck bill a flow-generated code when it has none, saves
    ''' it, then recomputes its totals.
    ''' </summary>
    Public Function SaveToDBTMS() As Boolean
        Dim lStatus As AWSysBase.SysConst.SysObjStatusConstants
        lStatus = MyBase.ObjStatus
        ' Only new objects get a code, and an existing code is never overwritten.
        If lStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjNew Then
            If MyBase.TruckBillCode.Length() = 0 Then
                MyBase.TruckBillCode = G_objService.FL_GenerateFlowNo(1301, "")
            End If
        End If
        If MyBase.SaveToDBTMS() Then
            MakeTotal(MyBase.TruckBillID)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Sums the quantity, weight and volume of every link row of the truck bill into TrkQtyCount,
    ''' TrkWeightCount and TrkVolumnCount. This is the last step of the item-to-link-to-truck chain.
    ''' </summary>
    Public Sub MakeTotal(ByVal lMyTruckBillID As Integer)
        If lMyTruckBillID < 1 Then
            Exit Sub
        End If
        Dim strSQL As String = ""
        If MyBase.LoadFromDB(lMyTruckBillID) Then
            strSQL = ""
            strSQL += vbCrLf & "Select"
            strSQL += vbCrLf & "	isnull(SUM(SvcTruckConBill.TruckConBillQty),0)	As 'TruckConBillQty',"
            strSQL += vbCrLf & "	isnull(SUM(SvcTruckConBill.TruckConBillWt),0)	As 'TruckConBillWt',"
            strSQL += vbCrLf & "	isnull(SUM(SvcTruckConBill.TruckConBillVol),0)	As 'TruckConBillVol'"
            strSQL += vbCrLf & "From "
            strSQL += vbCrLf & "	SvcTruckConBill"
            strSQL += vbCrLf & "Where"
            strSQL += vbCrLf & "	SvcTruckConBill.TruckBillID=" & lMyTruckBillID
            Dim oTable As ADODB.Recordset
            oTable = G_objService.DB_ExecSelectSQL(strSQL, False)
            ' The aggregate query yields one row even when the bill has no links, giving zero
            ' totals.
            If Not oTable.EOF Then
                strSQL = ""
                strSQL += vbCrLf & "Update "
                strSQL += vbCrLf & "	SvcTruckBill "
                strSQL += vbCrLf & "Set "
                strSQL += vbCrLf & "	TrkQtyCount = " & G_objService.SB_MyVal(oTable.Fields("TruckConBillQty").Value) & ","
                strSQL += vbCrLf & "	TrkWeightCount = " & G_objService.SB_MyVal(oTable.Fields("TruckConBillWt").Value) & ","
                strSQL += vbCrLf & "	TrkVolumnCount = " & G_objService.SB_MyVal(oTable.Fields("TruckConBillVol").Value) & ""
                strSQL += vbCrLf & "Where "
                strSQL += vbCrLf & "	TruckBillID=" & lMyTruckBillID
                G_objService.DB_ExecUpdateSQL(strSQL, False)
            End If
        End If
    End Sub
End Class
''' <summary>
''' Module-level helpers that receive the service object as a parameter instead of using an
''' inherited one.
''' </summary>
Public Module modTMS
    ''' <summary>
    ''' 虚拟一个车辆运输通知单
    ''' </summary>
    Public Function SubMakeCarBillFromOBL(ByVal G_objService As AWSysBase.SysServer, ByVal lMyOrderBillID As Integer, ByVal lMyCarBillType As Integer) As Integer

        ' Stamps maker, date and site from the login parameters and takes the type from the
        ' caller. Inner type, air/sea type and operation type are fixed at 0. Returns the new
        ' TrkCarBillID, or -1 when the save fails.
        Dim objCarBill As New TrkCarBill
        objCarBill.SetService(G_objService)
        objCarBill.MakingDate = Now
        objCarBill.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
        objCarBill.CarBillSiteNo = G_objService.LG_GetParaStr(112)
        objCarBill.CarBillType = lMyCarBillType
        objCarBill.CarBillInnerType = 0
        objCarBill.CarAirSeaType = 0
        objCarBill.CarBillOpType = 0
        If objCarBill.SaveToDB Then
            Return objCarBill.TrkCarBillID
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Finds the order that owns a stock item by joining the item to its stock header; returns -1
    ''' when the item ID matches nothing.
    ''' </summary>
    Public Function SubGetStockItemOBLID(ByVal G_objService As AWSysBase.SysServer, ByVal lMyTrkStockItemID As Integer) As Integer
        Dim strSQL As String
        strSQL = "Select TrkStock.OrderBillID From TrkStock,TrkStockItem Where TrkStock.TrkStockID=TrkStockItem.TrkStockID And (TrkStockItem.TrkStockItemID=" & lMyTrkStockItemID & ")"
        Dim rsTemp As ADODB.Recordset

        rsTemp = G_objService.DB_ExecSelectSQL(strSQL, False)

        ' Only the first row is read.
        If rsTemp.EOF = False Then
            Return G_objService.SB_MyVal(rsTemp.Fields("OrderBillID").Value)
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Returns the TrkCarBillID of the transport bill that owns the transport item, or -1 when no
    ''' item matches.
    ''' </summary>
    Public Function SubGetTransItemCarBillID(ByVal G_objService As AWSysBase.SysServer, ByVal lMyTrkTransItemID As Integer) As Integer
        Dim strSQL As String
        strSQL = "Select TrkTransBill.TrkCarBillID From TrkTransItem,TrkTransBill Where TrkTransItem.TrkTransBillID=TrkTransBill.TrkTransBillID And (TrkTransItem.TrkTransItemID=" & lMyTrkTransItemID & ")"
        Dim rsTemp As ADODB.Recordset

        rsTemp = G_objService.DB_ExecSelectSQL(strSQL, False)

        If rsTemp.EOF = False Then
            Return G_objService.SB_MyVal(rsTemp.Fields("TrkCarBillID").Value)
        Else
            Return -1
        End If
    End Function

End Module

Public Class TrkAccident
    Inherits Fennoza.AWTruckBase.TrkAccident

    ''' <summary>
    ''' Closes an accident after confirming it exists, stamping close date, flag, closing person and
    ''' status 30 in one update.
    ''' </summary>
    Public Function MakeCloseAccident(lMyAccidentID As Integer) As Boolean
        If lMyAccidentID <= 0 Then
            MyBase.ErrorMessage = "异常ID不能为空！"
            Return False
        End If
        ' The load serves as an existence check; the update works on the table directly, so this
        ' object's loaded fields still hold the pre-close values afterwards.
        If MyBase.LoadFromDB(lMyAccidentID) Then
            Dim strSQL As String = ""
            strSQL = ""
            strSQL += vbCrLf & "Update"
            strSQL += vbCrLf & "	TrkAccident"
            strSQL += vbCrLf & "Set "
            ' GETDATE() takes the database server's clock, unlike methods above that use
            ' SB_GetTimeNow or Now.
            strSQL += vbCrLf & "	AcdOverDate=GETDATE()"
            strSQL += vbCrLf & "	,AcdOverFlag=1"
            strSQL += vbCrLf & "	,AcdOverPersonNo='" & G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID) & "'"
            strSQL += vbCrLf & "	,AcdStatusType=30"
            strSQL += vbCrLf & "Where "
            strSQL += vbCrLf & "	TrkAccident.TrkAccidentID=" & lMyAccidentID
            strSQL += vbCrLf & ""
            If G_objService.DB_ExecUpdateSQL(strSQL, False) = False Then
                MyBase.ErrorMessage = "提交异常关闭失败！"
                Return False
            End If
        Else
            MyBase.ErrorMessage = "未查询到异常记录！"
            Return False
        End If
        Return True
    End Function
    Public Function MakeSendAccidentMail(ByVal lMyAccidentID As Integer) As Boolean

        If lMyAccidentID <= 0 Then
            MyBase.ErrorMessage = "异常ID不能为空！"
            Return False
        End If
        If MyBase.LoadFromDB(lMyAccidentID) = False Then
            MyBase.ErrorMessage = "为查询到异常记录！"
            Return False
        End If

        Return True
    End Function
End Class


''' <summary>
''' Adds nothing to its base driver class.
''' </summary>
Public Class MTDriver
    Inherits Fennoza.AWTruckBase.MTDriver
End Class
#End Region
