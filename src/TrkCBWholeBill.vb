''' <summary>
''' Groups one order bill record with the part records it points to by ID (cargo name, customs,
''' customer, two quantities, profit, shipper, air, sea, port, danger, stock, discharge voyage,
''' house bill and truck bill), so that they load, clear, report status and save as one unit.
''' SetService must be called first. It keeps the connected server in G_objService and hands that
''' server to every part, and LoadFromDB, SaveToDB and SetDefaultNew all work through it. Loading
''' reads the order bill, then reads each part by the ID that the order bill holds. Saving writes
''' the order bill first, then each part whose ID on the order bill is above 0.
''' </summary>
Public Class TrkCBWholeBill
    Inherits AWSysBase.SysBaseCargo

    '一般情况下只能有一笔, 这些Class 可以满足货物, 报关, 订舱
    Private objOrderBill As New AWSvcMain.SvcOrderBill
    Private objCargoName As New AWSvcMain.SvcOrderCargoName
    Private objCustom As New AWSvcMain.SvcOrderCustom
    Private objCustomer As New AWSvcMain.SvcOrderCustomer
    Private objQuantity As New AWSvcMain.SvcOrderQuantity
    ''' <summary>
    ''' Has the same type as objQuantity. It is loaded from OrderSubQtyID and saved with a third
    ''' argument of 1 where objQuantity uses 0, so the two quantity records stay apart.
    ''' </summary>
    Private objSubQty As New AWSvcMain.SvcOrderQuantity
    Private objProfit As New AWSvcMain.SvcOrderProfit
    Private objShipper As New AWSvcMain.SvcOrderShipper
    Private objAir As New AWSvcMain.SvcOrderAir
    Private objSea As New AWSvcMain.SvcOrderSea
    Private objPort As New AWSvcMain.SvcOrderPort

    Private objDanger As New AWSvcMain.SvcOrderDanger
    Private objStock As New AWSvcMain.SvcOrderStock
    Private objDisVslvoyage As New AWSvcMain.SvcDisVslvoyage
    ''' <summary>
    ''' Loaded by HBillID and cleared when that ID is not above 0. On save, its link IDs are
    ''' replaced by those of the stored house bill.
    ''' </summary>
    Private objHBill As New AWSvcMain.SvcHBill
    Private objTruck As New AWSvcMain.SvcTruckBill

    '货物相关
    Public ReadOnly Property Obj_OrderBill() As AWSvcMain.SvcOrderBill
        Get
            Return objOrderBill
        End Get
    End Property

    '报关 
    Public ReadOnly Property Obj_CargoName() As AWSvcMain.SvcOrderCargoName
        Get
            Return objCargoName
        End Get
    End Property
    Public ReadOnly Property Obj_Custom() As AWSvcMain.SvcOrderCustom
        Get
            Return objCustom
        End Get
    End Property
    Public ReadOnly Property Obj_Customer() As AWSvcMain.SvcOrderCustomer
        Get
            Return objCustomer
        End Get
    End Property
    Public ReadOnly Property Obj_Quantity() As AWSvcMain.SvcOrderQuantity
        Get
            Return objQuantity
        End Get
    End Property
    Public ReadOnly Property Obj_SubQty() As AWSvcMain.SvcOrderQuantity
        Get
            Return objSubQty
        End Get
    End Property
    Public ReadOnly Property Obj_Profit() As AWSvcMain.SvcOrderProfit
        Get
            Return objProfit
        End Get
    End Property

    '订舱
    Public ReadOnly Property Obj_Shipper() As AWSvcMain.SvcOrderShipper
        Get
            Return objShipper
        End Get
    End Property
    Public ReadOnly Property Obj_Air() As AWSvcMain.SvcOrderAir
        Get
            Return objAir
        End Get
    End Property
    Public ReadOnly Property Obj_Sea() As AWSvcMain.SvcOrderSea
        Get
            Return objSea
        End Get
    End Property
    Public ReadOnly Property Obj_Port() As AWSvcMain.SvcOrderPort
        Get
            Return objPort
        End Get
    End Property

    Public ReadOnly Property Obj_Danger() As AWSvcMain.SvcOrderDanger
        Get
            Return objDanger
        End Get
    End Property
    Public ReadOnly Property Obj_Stock() As AWSvcMain.SvcOrderStock
        Get
            Return objStock
        End Get
    End Property
    Public ReadOnly Property Obj_DisVslvoyage() As AWSvcMain.SvcDisVslvoyage
        Get
            Return objDisVslvoyage
        End Get
    End Property
    Public ReadOnly Property Obj_HBill() As AWSvcMain.SvcHBill
        Get
            Return objHBill
        End Get
    End Property
    Public ReadOnly Property Obj_Truck() As AWSvcMain.SvcTruckBill
        Get
            Return objTruck
        End Get
    End Property

    ''' <summary>
    ''' Combined status of the group. For example, if the order bill is Loaded and only objPort is
    ''' Dirty, the getter returns Dirty; if no part is Dirty, it returns Loaded.
    ''' </summary>
    Public Overloads Property ObjStatus() As AWSysBase.SysConst.SysObjStatusConstants
        Get
            ' A new order bill decides the result alone, and the parts' statuses are not checked.
            If objOrderBill.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjNew Then Return objOrderBill.ObjStatus

            Dim blnDirty As Boolean = False
            If objOrderBill.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then blnDirty = True
            If objCargoName.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then blnDirty = True
            If objCustom.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then blnDirty = True
            If objCustomer.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then blnDirty = True
            If objQuantity.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then blnDirty = True
            If objSubQty.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then blnDirty = True
            If objProfit.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then blnDirty = True
            If objShipper.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then blnDirty = True
            If objAir.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then blnDirty = True
            If objSea.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then blnDirty = True
            If objPort.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then blnDirty = True

            If objDanger.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then blnDirty = True
            If objStock.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then blnDirty = True
            If objDisVslvoyage.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then blnDirty = True
            If objHBill.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then blnDirty = True
            If objTruck.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then blnDirty = True
            ' Whatever the order bill holds besides New (Loaded, Dirty or anything else), the
            ' result is only Dirty or Loaded, depending on the checks above.
            If blnDirty = True Then
                Return AWSysBase.SysConst.SysObjStatusConstants.ObjDirty
            Else
                Return AWSysBase.SysConst.SysObjStatusConstants.ObjLoaded
            End If
        End Get
        Set(ByVal value As AWSysBase.SysConst.SysObjStatusConstants)
            ' The status is passed to the parts only when the order bill's status differs from
            ' value. If it already equals value, each part keeps its own status, so setting Loaded
            ' then leaves a dirty part dirty.
            If objOrderBill.ObjStatus <> value Then
                objOrderBill.ObjStatus = value

                objCargoName.ObjStatus = value
                objCustom.ObjStatus = value
                objCustomer.ObjStatus = value
                objQuantity.ObjStatus = value
                objSubQty.ObjStatus = value
                objProfit.ObjStatus = value

                objShipper.ObjStatus = value
                objAir.ObjStatus = value
                objSea.ObjStatus = value
                objPort.ObjStatus = value

                objDanger.ObjStatus = value
                objStock.ObjStatus = value
                objDisVslvoyage.ObjStatus = value

                objHBill.ObjStatus = value
                objTruck.ObjStatus = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' The load paths append to this text with &amp;=, while the save paths replace it. Nothing
    ''' clears it between calls, so load messages can pile up.
    ''' </summary>
    Private strErrorMsg As String
    Public Property ErrorMessage() As String
        Get
            Return strErrorMsg
        End Get
        Set(ByVal Value As String)
            strErrorMsg = Value
        End Set
    End Property

    Public Sub New()
        ' Starts every part from cleared data, the same state that a failed load leaves behind.
        ClearData()
    End Sub
    Public Function SetService(ByRef objSvc As AWSysBase.SysServer) As Boolean
        ' When the server is not connected, nothing is stored, and G_objService and the parts keep
        ' whatever service they had before.
        If objSvc.DB_IsConnect = True Then
            G_objService = objSvc
            Call SetServiceOther()
            Return True
        Else
            Return False
        End If

    End Function

    Public Function LoadFromDB(ByVal lOrderBillKey As Integer) As Boolean
        On Error GoTo L1

        ' A negative key returns False at once, without clearing data or setting a message; a key
        ' of 0 goes on to the database read.
        If lOrderBillKey < 0 Then Return False

        Dim blnFind As Boolean = False

        ' Uses the service stored by SetService, which must have run first.
        If G_objService.DB_IsConnect = True Then
            If LoadDataFromDB(lOrderBillKey) = True Then
                blnFind = True
            Else
                GoTo L1
            End If
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If

        Return blnFind

L1:
        ClearData()                             '失败要清理, 防止用户继续使用
        ' Every failure path ends here: after a "no connection" message or a read that found
        ' nothing, the runtime error text is appended to the message already there.
        strErrorMsg &= ErrorToString()
        Return False
    End Function
    ''' <summary>
    ''' A new order bill is inserted; a stored one (loaded or changed) writes its changes. The
    ''' parts are saved after it in both cases.
    ''' </summary>
    Public Function SaveToDB() As Boolean

        ' Statuses are compared by their numeric value. A status ordered after ObjDirty skips all
        ' writing, and the method still returns True.
        If objOrderBill.ObjStatus <= AWSysBase.SysConst.SysObjStatusConstants.ObjDirty Then
            ' The order bill is written before any part, so AfterSaveNew can read the IDs and
            ' OrderBillID it holds after the save.
            If objOrderBill.SaveToDB(-1) = True Then
                ' The sales number is copied to the house bill only when a house bill is linked,
                ' the order bill has a sales number and the house bill has none yet, so an
                ' existing BLSalesNo is never overwritten here.
                If objOrderBill.HBillID > 0 And objOrderBill.SalesNo.Length > 0 And objHBill.BLSalesNo.Length = 0 Then
                    objHBill.BLSalesNo = objOrderBill.SalesNo
                End If
                ' A part that fails to save makes the whole save fail.
                If Not AfterSaveNew() Then
                    ' The failure text comes from the shared service, not from the part whose save
                    ' failed.
                    strErrorMsg = G_objService.ErrorMessage
                    Return False
                End If
                Return True
            Else
                strErrorMsg = objOrderBill.ErrorMessage
                Return False
            End If
        End If
        Return True

    End Function

    Private Function LoadDataFromDB(ByVal lOrderBillKey As Integer) As Boolean
        On Error GoTo L0

        Dim blnFind As Boolean = False

        ' When the order bill is not found, False is returned without a message. LoadFromDB then
        ' clears the data and appends the error text.
        If objOrderBill.LoadFromDB(lOrderBillKey) = True Then
            ' The results of the part loads are ignored. A part whose ID is 0 or missing does not
            ' make the whole load fail.
            objCargoName.LoadFromDB(objOrderBill.OrderCargoNameID)
            objCustom.LoadFromDB(objOrderBill.OrderCustomID)
            objCustomer.LoadFromDB(objOrderBill.OrderCustomerID)
            objQuantity.LoadFromDB(objOrderBill.OrderQuantityID)
            objSubQty.LoadFromDB(objOrderBill.OrderSubQtyID)
            objProfit.LoadFromDB(objOrderBill.OrderProfitID)

            objShipper.LoadFromDB(objOrderBill.OrderShipperID)
            objPort.LoadFromDB(objOrderBill.OrderPortID)

            objDanger.LoadFromDB(objOrderBill.OrderDangerID)
            objStock.LoadFromDB(objOrderBill.OrderStockID)
            objDisVslvoyage.LoadFromDB(objOrderBill.OrderDisVslvoyageID)

            objSea.LoadFromDB(objOrderBill.OrderSeaID)
            objAir.LoadFromDB(objOrderBill.OrderAirID)
            ' The house bill is loaded here and then handled again below by the HBillID check.
            objHBill.LoadFromDB(objOrderBill.HBillID)
            objTruck.LoadFromDB(objOrderBill.TruckBillID)

            '由提单生成时, HBillID 
            If objOrderBill.HBillID > 0 Then
                Call objHBill.LoadFromDB(objOrderBill.HBillID)
            Else
                objHBill.ClearData()
            End If

            blnFind = True
        Else
            Return blnFind
        End If

        Return blnFind

L0:
        strErrorMsg &= ErrorToString()
        Return False
    End Function

    ''' <summary>
    ''' Called by the constructor and by a failed LoadFromDB, so a failed load never leaves part of
    ''' an older bill in place.
    ''' </summary>
    Public Sub ClearData()

        objOrderBill.ClearData()
        objCargoName.ClearData()
        objCustom.ClearData()
        objCustomer.ClearData()
        objQuantity.ClearData()
        objSubQty.ClearData()
        objProfit.ClearData()

        objShipper.ClearData()
        objAir.ClearData()
        objSea.ClearData()
        objPort.ClearData()

        objDanger.ClearData()
        objStock.ClearData()
        objDisVslvoyage.ClearData()
        objHBill.ClearData()
        objTruck.ClearData()

    End Sub

    ''' <summary>
    ''' Needs the service set first. It fills default notes from system values read by their numeric
    ''' keys, then fills the pay-mode name. The lDefType argument is not read.
    ''' </summary>
    Public Sub SetDefaultNew(ByVal lDefType As Integer)

        '默认值
        objStock.StockNote = G_objService.DB_GetSystemValue(6120)  '出库, 入库注意事项
        objHBill.HBillNote = G_objService.DB_GetSystemValue(6110)
        ' Turns the pay-mode type already held on the order bill into its display name, so that
        ' type must be set before this call.
        objOrderBill.MstPayModeName = G_objService.CO_ConvertToString(AWSysBase.SysConst.AllConstants.PayMode_ID, objOrderBill.MstPayModeType)  '付费方式

    End Sub

    ''' <summary>
    ''' Every part gets the same server object, so they all share one connection.
    ''' </summary>
    Private Sub SetServiceOther()
        objOrderBill.SetService(G_objService)
        objCargoName.SetService(G_objService)
        objCustom.SetService(G_objService)
        objCustomer.SetService(G_objService)
        objQuantity.SetService(G_objService)
        objSubQty.SetService(G_objService)
        objProfit.SetService(G_objService)

        objShipper.SetService(G_objService)
        objAir.SetService(G_objService)
        objSea.SetService(G_objService)
        objPort.SetService(G_objService)

        objDanger.SetService(G_objService)
        objStock.SetService(G_objService)
        objDisVslvoyage.SetService(G_objService)

        objHBill.SetService(G_objService)
        objTruck.SetService(G_objService)

    End Sub

    ''' <summary>
    ''' Runs after the order bill has been saved, new or stored. Each part is saved only when the
    ''' order bill holds an ID above 0 for it, and that ID is copied onto the part first, so the
    ''' part writes the record the order bill points to. Returns False when any part fails to
    ''' save.
    ''' </summary>
    Private Function AfterSaveNew() As Boolean

        ' The results are combined with And, which does not short-circuit, and each save call is
        ' made before blnSave is read. Every part is therefore still saved after an earlier
        ' failure. For example, if the cargo name save fails, blnSave becomes False, the customs
        ' save still runs, and the method returns False.
        Dim blnSave As Boolean = True
        Dim objTrkBill As AWSvcMain.SvcTruckBill            '货代/车队操作单
        If objOrderBill.OrderCargoNameID > 0 Then
            objCargoName.OrderCargoNameID = objOrderBill.OrderCargoNameID
            ' Each part is forced to Dirty before its save, so it is written even if it was not
            ' changed.
            objCargoName.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty
            blnSave = objCargoName.SaveToDB(0, objOrderBill.OrderBillID) And blnSave
        End If
        If objOrderBill.OrderCustomID > 0 Then
            objCustom.OrderCustomID = objOrderBill.OrderCustomID
            objCustom.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty
            blnSave = objCustom.SaveToDB(0, objOrderBill.OrderBillID) And blnSave
        End If
        If objOrderBill.OrderCustomerID > 0 Then
            objCustomer.OrderCustomerID = objOrderBill.OrderCustomerID
            objCustomer.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty
            blnSave = objCustomer.SaveToDB(0, objOrderBill.OrderBillID) And blnSave
        End If
        If objOrderBill.OrderQuantityID > 0 Then
            objQuantity.OrderQuantityID = objOrderBill.OrderQuantityID
            objQuantity.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty
            ' The third argument is 0 here and 1 for objSubQty, which tells the two quantity
            ' records apart when they are saved.
            blnSave = objQuantity.SaveToDB(0, objOrderBill.OrderBillID, 0) And blnSave
        End If
        If objOrderBill.OrderSubQtyID > 0 Then
            objSubQty.OrderQuantityID = objOrderBill.OrderSubQtyID
            objSubQty.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty
            blnSave = objSubQty.SaveToDB(0, objOrderBill.OrderBillID, 1) And blnSave
        End If

        '订舱
        If objOrderBill.OrderShipperID > 0 Then
            objShipper.OrderShipperID = objOrderBill.OrderShipperID
            objShipper.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty
            blnSave = objShipper.SaveToDB(0, objOrderBill.OrderBillID) And blnSave
        End If

        If objOrderBill.OrderAirID > 0 Then
            objAir.OrderAirID = objOrderBill.OrderAirID
            objAir.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty
            ' When AirSeaType is 1, the master bill weight is taken from the quantity part's
            ' in-memory FeeWeightCount.
            If objOrderBill.AirSeaType = 1 Then
                objAir.MBLWeightCount = objQuantity.FeeWeightCount
            End If
            blnSave = objAir.SaveToDB(0, objOrderBill.OrderBillID) And blnSave
        End If
        If objOrderBill.OrderPortID > 0 Then
            objPort.OrderPortID = objOrderBill.OrderPortID
            objPort.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty
            blnSave = objPort.SaveToDB(0, objOrderBill.OrderBillID) And blnSave
        End If

        If objOrderBill.OrderDangerID > 0 Then
            objDanger.OrderDangerID = objOrderBill.OrderDangerID
            objDanger.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty
            blnSave = objDanger.SaveToDB(0, objOrderBill.OrderBillID) And blnSave
        End If
        If objOrderBill.OrderStockID > 0 Then
            objStock.OrderStockID = objOrderBill.OrderStockID
            objStock.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty
            blnSave = objStock.SaveToDB(0, objOrderBill.OrderBillID) And blnSave
        End If
        If objOrderBill.OrderDisVslvoyageID > 0 Then
            objDisVslvoyage.OrderDisVslvoyageID = objOrderBill.OrderDisVslvoyageID
            objDisVslvoyage.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty
            blnSave = objDisVslvoyage.SaveToDB(0, objOrderBill.OrderBillID) And blnSave
        End If

        If objOrderBill.OrderSeaID > 0 Then
            objSea.OrderSeaID = objOrderBill.OrderSeaID
            objSea.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty
            blnSave = objSea.SaveToDB(0, objOrderBill.OrderBillID) And blnSave
        End If
        If objOrderBill.OrderProfitID > 0 Then
            objProfit.OrderProfitID = objOrderBill.OrderProfitID
            objProfit.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty
            blnSave = objProfit.SaveToDB(0, objOrderBill.OrderBillID) And blnSave
        End If

        If objOrderBill.TruckBillID > 0 Then

            '更新车队操作单数据
            objTrkBill = New AWSvcMain.SvcTruckBill
            objTrkBill.SetService(G_objService)
            ' The truck bill is read again from the database, and its stored code, container and
            ' seal values overwrite the ones in objTruck. If the read finds nothing, the values in
            ' memory are kept.
            If objTrkBill.LoadFromDB(objOrderBill.TruckBillID) = True Then
                objTruck.TruckBillCode = objTrkBill.TruckBillCode  '车队编码
                objTruck.TkContainerChar = objTrkBill.TkContainerChar
                objTruck.TkContainerCode = objTrkBill.TkContainerCode
                objTruck.TkSealCode = objTrkBill.TkSealCode
            End If

            ' The truck bill is linked to the current order bill and house bill IDs before it is
            ' saved.
            objTruck.TruckBillID = objOrderBill.TruckBillID
            objTruck.OrderBillID = objOrderBill.OrderBillID '货对象
            objTruck.HBillID = objOrderBill.HBillID '提单
            objTruck.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty
            blnSave = objTruck.SaveToDB(0, objOrderBill.OrderBillID) And blnSave
        End If

        ' This local variable hides the objHBill field. In this method, Obj_HBill refers to the
        ' field and objHBill refers to the stored copy read from the database.
        Dim objHBill As New AWSvcMain.SvcHBill
        objHBill.SetService(G_objService)
        If objOrderBill.HBillID > 0 Then
            ' The result of this second SetService call is folded into blnSave, so it can make the
            ' whole save fail.
            blnSave = objHBill.SetService(G_objService) And blnSave
            ' When the stored house bill is not found, the house bill is not saved and blnSave is
            ' unchanged.
            If objHBill.LoadFromDB(objOrderBill.HBillID) = True Then
                Obj_HBill.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ObjDirty
                '重新生成情况
                Obj_HBill.HBillID = objOrderBill.HBillID
                Obj_HBill.OrderBillID = objHBill.OrderBillID
                Obj_HBill.OrderCargoNameID = objHBill.OrderCargoNameID
                Obj_HBill.OrderCustomID = objHBill.OrderCustomID
                Obj_HBill.OrderProfitID = objHBill.OrderProfitID
                Obj_HBill.OrderCustomerID = objHBill.OrderCustomerID
                Obj_HBill.OrderQuantityID = objHBill.OrderQuantityID
                Obj_HBill.OrderSubQtyID = objHBill.OrderSubQtyID
                Obj_HBill.OrderAirID = objHBill.OrderAirID
                Obj_HBill.OrderShipperID = objHBill.OrderShipperID
                Obj_HBill.OrderPortID = objHBill.OrderPortID
                Obj_HBill.TruckBillID = objHBill.TruckBillID
                Obj_HBill.OrderDangerID = objHBill.OrderDangerID
                Obj_HBill.OrderStockID = objHBill.OrderStockID
                Obj_HBill.OrderDisVslvoyageID = objHBill.OrderDisVslvoyageID
                Obj_HBill.OrderVslvoyageID = objHBill.OrderVslvoyageID
                Obj_HBill.OrderHBLOpID = objHBill.OrderHBLOpID
                Obj_HBill.TruckBillID = objHBill.TruckBillID
                ' The bill code, department number, master code and bar code are filled from the
                ' stored record only when they are empty in memory, so values the user entered
                ' win.
                If Obj_HBill.BLCode = "" Then
                    Obj_HBill.BLCode = objHBill.BLCode
                End If

                If Obj_HBill.HDepNo.Length = 0 Then
                    Obj_HBill.HDepNo = objHBill.HDepNo
                End If

                If Obj_HBill.MasterCode = "" Then Obj_HBill.MasterCode = objHBill.MasterCode
                If Obj_HBill.HBarCode.Length = 0 Then Obj_HBill.HBarCode = objHBill.HBarCode

                ' Like the order bill, the house bill is saved with -1 and its result is folded
                ' into blnSave.
                blnSave = Obj_HBill.SaveToDB(-1) And blnSave

            End If
        End If

        ' True only when every save attempted above succeeded. When no part ID is above 0 and no
        ' house bill is found, nothing is saved and the result is True.
        Return blnSave
    End Function

End Class
