' Turns a record from one module into a new TrkCBWholeBill header with line items: warehouse
' pre-out records become transport bills, transport bills become warehouse pre-in lines, and
' logistics orders become warehouse in, warehouse out or transport bills. Each Make method follows
' the same path. It checks the ID, loads the source and fills the header from the source and the
' login parameters. It then saves the header so it gets an OrderBillID, selects the source's line
' IDs and copies each line onto a reused item object tagged with that new ID, and finally records
' an EDI result. SetService must succeed first, because every method hands the shared G_objService
' to each object it creates. The transport conversion from logistics orders also collects distinct
' loading/delivery address pairs, fills shipper and consignee from the first pair and saves the
' header a second time.
Imports Fennoza.AWWMSMain
Imports Fennoza.AWSysPrevlige
''' <summary>
''' Each Make method builds one new TrkCBWholeBill from a source record and copies its lines. It
''' returns the new OrderBillID, or -1 with ErrorMessage set.
''' </summary>
Public Class TrkFunMain
    Inherits SysBaseCargo
    ''' <summary>
    ''' Holds the text of the most recent failed Make call. Success paths never reset it, so after a
    ''' later successful call it can still hold an earlier failure's message.
    ''' </summary>
    Private strErrorMsg As String = ""
    ''' <summary>
    ''' Stores the service in the shared G_objService only when DB_IsConnect reports a connection.
    ''' Otherwise it returns False and keeps whatever service was there before. Every Make method
    ''' passes G_objService on to the objects it builds, so this call has to succeed before any of
    ''' them runs.
    ''' </summary>
    Public Function SetService(ByVal objSvc As SysServer) As Boolean
        If (objSvc.DB_IsConnect()) Then
            G_objService = objSvc
            Return True
        Else
            Return False

        End If
    End Function
    ''' <summary>
    ''' Meant to be read after a Make method returns -1. It then holds either the header's own save
    ''' error or the fixed check-data text used when the ID is not positive or the source fails to
    ''' load.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            ErrorMessage = strErrorMsg
        End Get
    End Property
    ''' <summary>
    ''' Builds a transport bill from one WMSOutPreMain record and turns each of its WMSOutPreItem
    ''' rows into a TrkCargoItem. It returns the new OrderBillID, or -1 with the message set.
    ''' </summary>
    Public Function MakeOrderWMS2TMS(ByVal lMyOutPreMainID As Integer) As Integer
        Dim objOutPreMain As New Fennoza.AWWMSMain.WMSOutPreMain()
        Dim objOutPreItem As Fennoza.AWWMSMain.WMSOutPreItem
        Dim objCBWholeBill As New TrkCBWholeBill()
        Dim objTrkCargoItem As TrkCargoItem
        Dim strSQL As String
        Dim rstData As ADODB.Recordset

        ' Both objects need the service before their LoadFromDB and SaveToDB calls can reach the
        ' database.
        objOutPreMain.SetService(G_objService)
        objCBWholeBill.SetService(G_objService)

        ' A non-positive ID or a failed load falls through to the generic message at the end. Only
        ' a failed header save reports the bill's own error text.
        If (lMyOutPreMainID > 0) Then
            If (objOutPreMain.LoadFromDB(lMyOutPreMainID)) Then
                objCBWholeBill.Obj_OrderBill.MakingDate = Now
                ' The creator here and the operator (OPNo) below are both the logged-in member ID,
                ' read from the login parameters.
                objCBWholeBill.Obj_OrderBill.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)

                objCBWholeBill.Obj_Customer.CustomerNo = objOutPreMain.PreOutCustomerNo
                objCBWholeBill.Obj_Customer.ContactorNo = objOutPreMain.CustomerContactor
                objCBWholeBill.Obj_Customer.CustomerCode = objOutPreMain.CustomerCode
                objCBWholeBill.Obj_Customer.Tel = objOutPreMain.CustomerTel
                objCBWholeBill.Obj_Customer.Fax = objOutPreMain.CustomerFax


                ' SubOrderBillCode keeps the pre-out flow number, which links the new bill to its
                ' source. The same flow number is later passed to the EDI record.
                objCBWholeBill.Obj_OrderBill.DRCode = objOutPreMain.TransportCode
                objCBWholeBill.Obj_OrderBill.SubOrderBillCode = objOutPreMain.OutPreMainFlowNo
                objCBWholeBill.Obj_OrderBill.OPNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
                ' DepartmentNo comes from login parameter 100. AirSeaType 40 and ImExType 0 are
                ' fixed for this conversion; the transport-to-warehouse and the two
                ' logistics-to-warehouse conversions use AirSeaType 30 instead.
                objCBWholeBill.Obj_OrderBill.DepartmentNo = G_objService.LG_GetParaStr(100)
                objCBWholeBill.Obj_OrderBill.OBLInnerType = SysConst.SysOBLInnerType.OBLOutPreMain
                objCBWholeBill.Obj_OrderBill.AirSeaType = 40
                objCBWholeBill.Obj_OrderBill.ImExType = 0 ''内贸
                objCBWholeBill.Obj_OrderBill.WholePartType = SysConst.SysWPPartTrk.CanbuAbroadLand
                ' OrderBillCode is requested from the flow-number generator on every call rather
                ' than copied from the source, so the new bill gets its own code.
                objCBWholeBill.Obj_OrderBill.OrderBillCode = G_objService.FL_GenerateFlowNo(AWFMSMainBase.SysFMSConst.DicFlowCodeType.ClearanceOrderBill, "")
                objCBWholeBill.Obj_OrderBill.ShippingDate = Now

                ''往国内仓库
                objCBWholeBill.Obj_Shipper.ConsigneeNo = objOutPreMain.BuyAgentNo
                ' The buying agent becomes the consignee, and the agent's fax is stored in
                ' ConsigneeTax.
                objCBWholeBill.Obj_Shipper.Consignee = objOutPreMain.BuyAgentName
                objCBWholeBill.Obj_Shipper.ConsigneePerson = objOutPreMain.BuyAgentContactorName
                objCBWholeBill.Obj_Shipper.ConsigneeTel = objOutPreMain.BuyAgentTel
                objCBWholeBill.Obj_Shipper.ConsigneeTax = objOutPreMain.BuyAgentFax
                ' Unlike the other conversions, this one has no fallback to login parameter 110,
                ' so an empty WareHouseNo stays empty on the new bill.
                objCBWholeBill.Obj_Stock.StockCompanyNo = objOutPreMain.WareHouseNo
                objCBWholeBill.Obj_Truck.TruckCarType = objOutPreMain.OutPreMainCarType
                objCBWholeBill.Obj_Truck.TruckCode = objOutPreMain.OutPreMainCarNum
                objCBWholeBill.Obj_Truck.TruckDriverName = objOutPreMain.OutPreMainDriverName
                ' The driver's phone number is stored as TruckCompanyTel.
                objCBWholeBill.Obj_Truck.TruckCompanyTel = objOutPreMain.OutPreMainDriverTel
                ' The header has to be saved before any line, because each line is tagged with the
                ' OrderBillID that this save gives the bill.
                If (objCBWholeBill.SaveToDB()) Then

                    ' One object of each item type is created once and reused for every line. The
                    ' transport item is reset with ClearData(False) on each pass so no value
                    ' carries over from the previous line, while the source item is refilled by
                    ' LoadFromDB.
                    objOutPreItem = New Fennoza.AWWMSMain.WMSOutPreItem()
                    objOutPreItem.SetService(G_objService)
                    objTrkCargoItem = New TrkCargoItem()
                    objTrkCargoItem.SetService(G_objService)
                    ' Only the line IDs are selected here; each line is then loaded in full
                    ' through its own object.
                    strSQL = "Select OutPreItemID From WMSOutPreItem where OutPreMainID=" & lMyOutPreMainID
                    rstData = G_objService.DB_ExecSelectSQL(strSQL, False)
                    Do While (Not rstData.EOF)
                        ' SB_MyVal turns the field value into the number that LoadFromDB needs. A
                        ' line that fails to load is skipped without any message, and the loop
                        ' goes on.
                        If (objOutPreItem.LoadFromDB(G_objService.SB_MyVal(rstData.Fields("OutPreItemID").Value))) Then
                            objTrkCargoItem.ClearData(False)
                            objTrkCargoItem.OrderBillID = objCBWholeBill.Obj_OrderBill.OrderBillID
                            objTrkCargoItem.TrkCargoNo = objOutPreItem.OutPreItemCargoNo
                            objTrkCargoItem.TrkCargoName = objOutPreItem.OutPreItemCargoName
                            ' CargoItemRow is set to empty rather than copied from the source
                            ' line.
                            objTrkCargoItem.CargoItemRow = ""
                            objTrkCargoItem.CargoItemQty = objOutPreItem.OutPreItemQty
                            objTrkCargoItem.CargoItemWT = objOutPreItem.OutPreItemTolWt
                            objTrkCargoItem.CargoItemVol = objOutPreItem.OutPreItemTolVol
                            objTrkCargoItem.CargoItemPkgQty = objOutPreItem.OutPrePackageQty
                            objTrkCargoItem.CargoItemPackage = objOutPreItem.PackageName
                            objTrkCargoItem.CargoItemPerWT = objOutPreItem.OutPreItemWeight
                            objTrkCargoItem.CargoItemLen = objOutPreItem.OutPreItemLength
                            objTrkCargoItem.CargoItemWid = objOutPreItem.OutPreItemWidth
                            objTrkCargoItem.CargoItemHei = objOutPreItem.OutPreItemHeight
                            objTrkCargoItem.CargoItemPerVol = objOutPreItem.OutPreItemVolumn
                            objTrkCargoItem.CargoItemNote = objOutPreItem.OutPreItemNote
                            objTrkCargoItem.CargoItemStyleNo = objOutPreItem.OutPreItemStyleNo
                            objTrkCargoItem.CargoItemCodeNo = objOutPreItem.OutPreItemCodeNo
                            objTrkCargoItem.CargoItemPri = objOutPreItem.OutPreItemPri
                            ' The amount is recomputed from the copied unit price and quantity
                            ' instead of being copied. For example, a price of 2.5 and a quantity
                            ' of 4 give 10.
                            objTrkCargoItem.CargoItemAmount = objTrkCargoItem.CargoItemPri * objTrkCargoItem.CargoItemQty

                            objTrkCargoItem.MakingDate = Now
                            objTrkCargoItem.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)

                            ' The creation stamps and the last-change stamps use the same time
                            ' source and the same member, so a new line starts with matching
                            ' making and latest values.
                            objTrkCargoItem.LatestDate = Now
                            objTrkCargoItem.LatestPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)


                            ' The result of this save is not checked. A line that fails to save
                            ' does not stop the loop or change the returned ID.
                            objTrkCargoItem.SaveToDB()
                        End If
                        ' MoveNext runs whether or not the load succeeded; without it the loop
                        ' would never reach EOF.
                        rstData.MoveNext()
                    Loop

                    Dim objSysEDI As New SysEDIOpMain()
                    objSysEDI.SetService(G_objService)
                    ' Records EDI result code 500 against the source pre-out ID and its flow
                    ' number. This happens only after a successful header save, once all lines
                    ' have been processed.
                    objSysEDI.MakeEDIResult(500, True, 1, "", lMyOutPreMainID, -1, objOutPreMain.OutPreMainFlowNo, "", "", "内部EDI")
                    Return objCBWholeBill.Obj_OrderBill.OrderBillID
                Else
                    ' Passes on the header's own save error unchanged.
                    strErrorMsg = objCBWholeBill.ErrorMessage
                    Return -1
                End If
            End If
        End If
        ' Reached for a non-positive ID or for a source record that fails to load.
        strErrorMsg = "请检查数据是否正确!"
        Return -1
    End Function
    ''' <summary>
    ''' Copies one transport bill into a new bill with WMSInPreItem lines. objOrderBill holds the
    ''' loaded source and objCBWholeBill the new bill; swapping them would write the new values onto
    ''' the source.
    ''' </summary>
    Public Function MakeOrderTMS2WMS(ByVal lMyOrderBillID As Integer) As Integer
        Dim objOrderBill As New TrkCBWholeBill()
        Dim objCBWholeBill As New TrkCBWholeBill()
        Dim objInPreItem As Fennoza.AWWMSMain.WMSInPreItem
        Dim objTrkCargoItem As TrkCargoItem
        Dim strSQL As String
        Dim rstData As ADODB.Recordset
        objOrderBill.SetService(G_objService)
        objCBWholeBill.SetService(G_objService)
        If (lMyOrderBillID > 0) Then
            If (objOrderBill.LoadFromDB(lMyOrderBillID)) Then

                objCBWholeBill.Obj_OrderBill.MakingDate = Now
                objCBWholeBill.Obj_OrderBill.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)

                objCBWholeBill.Obj_Customer.CustomerNo = objOrderBill.Obj_Customer.CustomerNo
                objCBWholeBill.Obj_Customer.ContactorNo = objOrderBill.Obj_Customer.ContactorNo
                objCBWholeBill.Obj_Customer.CustomerCode = objOrderBill.Obj_Customer.CustomerCode
                objCBWholeBill.Obj_Customer.Tel = objOrderBill.Obj_Customer.Tel
                objCBWholeBill.Obj_Customer.Fax = objOrderBill.Obj_Customer.Fax

                objCBWholeBill.Obj_OrderBill.DRCode = objOrderBill.Obj_OrderBill.DRCode
                ' The source bill's OrderBillCode becomes the new bill's SubOrderBillCode, and the
                ' same code is passed to the EDI record.
                objCBWholeBill.Obj_OrderBill.SubOrderBillCode = objOrderBill.Obj_OrderBill.OrderBillCode
                objCBWholeBill.Obj_OrderBill.OPNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
                objCBWholeBill.Obj_OrderBill.DepartmentNo = G_objService.LG_GetParaStr(100)
                ' The inner type is fixed to OBLWMSCanbuAbroadGetOut and AirSeaType to 30 for this
                ' conversion.
                objCBWholeBill.Obj_OrderBill.OBLInnerType = SysConst.SysOBLInnerType.OBLWMSCanbuAbroadGetOut
                objCBWholeBill.Obj_OrderBill.AirSeaType = 30
                objCBWholeBill.Obj_OrderBill.ImExType = 0 ''内贸
                objCBWholeBill.Obj_OrderBill.WholePartType = SysConst.SysWPPartTrk.CanbuAbroadLand
                objCBWholeBill.Obj_OrderBill.OrderBillCode = G_objService.FL_GenerateFlowNo(AWFMSMainBase.SysFMSConst.DicFlowCodeType.ClearanceOrderBill, "")
                objCBWholeBill.Obj_OrderBill.ShippingDate = Now

                ''往国内仓库
                objCBWholeBill.Obj_Shipper.ConsigneeNo = objOrderBill.Obj_Shipper.ConsigneeNo
                objCBWholeBill.Obj_Shipper.Consignee = objOrderBill.Obj_Shipper.Consignee
                objCBWholeBill.Obj_Shipper.ConsigneePerson = objOrderBill.Obj_Shipper.ConsigneePerson
                objCBWholeBill.Obj_Shipper.ConsigneeTel = objOrderBill.Obj_Shipper.ConsigneeTel
                objCBWholeBill.Obj_Shipper.ConsigneeTax = objOrderBill.Obj_Shipper.ConsigneeTax

                objCBWholeBill.Obj_Stock.StockCompanyNo = objOrderBill.Obj_Stock.StockCompanyNo
                ' An empty source warehouse falls back to login parameter 110. A non-empty source
                ' value is kept as it is.
                If (objCBWholeBill.Obj_Stock.StockCompanyNo.Length = 0) Then
                    objCBWholeBill.Obj_Stock.StockCompanyNo = G_objService.LG_GetParaStr(110)
                End If
                objCBWholeBill.Obj_Truck.TruckCarType = objOrderBill.Obj_Truck.TruckCarType
                objCBWholeBill.Obj_Truck.TruckCode = objOrderBill.Obj_Truck.TruckCode
                objCBWholeBill.Obj_Truck.TruckDriverName = objOrderBill.Obj_Truck.TruckDriverName
                objCBWholeBill.Obj_Truck.TruckCompanyTel = objOrderBill.Obj_Truck.TruckCompanyTel

                ' Saving first gives the new bill its OrderBillID, which each pre-in line below
                ' takes as its owner.
                If (objCBWholeBill.SaveToDB()) Then

                    objInPreItem = New Fennoza.AWWMSMain.WMSInPreItem()
                    objInPreItem.SetService(G_objService)
                    objTrkCargoItem = New TrkCargoItem()
                    objTrkCargoItem.SetService(G_objService)
                    ' Lines are read from the TrkCargoItem rows of the source bill ID, not of the
                    ' new bill.
                    strSQL = "Select TrkCargoItemID From TrkCargoItem Where OrderBillID=" & lMyOrderBillID
                    rstData = G_objService.DB_ExecSelectSQL(strSQL, False)
                    Do While (Not rstData.EOF)
                        If (objTrkCargoItem.LoadFromDB(G_objService.SB_MyVal(rstData.Fields("TrkCargoItemID").Value))) Then
                            ' The pre-in item is cleared on each pass, and the transport item is
                            ' refilled by LoadFromDB, so one pair of objects serves every line.
                            objInPreItem.ClearData(False)
                            objInPreItem.OrderBillID = objCBWholeBill.Obj_OrderBill.OrderBillID
                            objInPreItem.InPreItemCargoNo = objTrkCargoItem.TrkCargoNo

                            objInPreItem.InPreItemQty = objTrkCargoItem.CargoItemQty
                            ' MakeDefFromMaterial runs once the cargo number and quantity are set.
                            ' Each field copied after it replaces whatever value it filled in, and
                            ' fields that are not copied afterwards keep its values; moving this
                            ' call lower would let it overwrite the copied data.
                            objInPreItem.MakeDefFromMaterial()
                            objInPreItem.InPreItemCargoName = objTrkCargoItem.TrkCargoName
                            objInPreItem.InPreItemTolWt = objTrkCargoItem.CargoItemWT
                            objInPreItem.InPreItemTolVol = objTrkCargoItem.CargoItemVol
                            objInPreItem.InPrePackageQty = objTrkCargoItem.CargoItemPkgQty
                            objInPreItem.PackageName = objTrkCargoItem.CargoItemPackage
                            objInPreItem.InPreItemWeight = objTrkCargoItem.CargoItemPerWT
                            objInPreItem.InPreItemLength = objTrkCargoItem.CargoItemLen
                            objInPreItem.InPreItemWidth = objTrkCargoItem.CargoItemWid
                            objInPreItem.InPreItemHeight = objTrkCargoItem.CargoItemHei
                            objInPreItem.InPreItemVolumn = objTrkCargoItem.CargoItemPerVol
                            objInPreItem.InPreItemNote = objTrkCargoItem.CargoItemNote
                            objInPreItem.InPreItemStyleNo = objTrkCargoItem.CargoItemStyleNo
                            objInPreItem.InPreItemCodeNo = objTrkCargoItem.CargoItemCodeNo
                            objInPreItem.InPreItemPri = objTrkCargoItem.CargoItemPri
                            ' The amount is recomputed from price and quantity. For example, a
                            ' price of 3 and a quantity of 5 give 15.
                            objInPreItem.InPreItemAmount = objInPreItem.InPreItemPri * objInPreItem.InPreItemQty

                            ' The save result is not checked, so the method still returns the new
                            ' ID if some lines were not written.
                            objInPreItem.SaveToDB()
                        End If
                        rstData.MoveNext()
                    Loop
                    Dim objSysEDI As New SysEDIOpMain()
                    objSysEDI.SetService(G_objService)
                    ' Records EDI code 500 against the source bill's ID and its OrderBillCode.
                    objSysEDI.MakeEDIResult(500, True, 1, "", lMyOrderBillID, -1, objOrderBill.Obj_OrderBill.OrderBillCode, "", "", "内部EDI")
                    Return objCBWholeBill.Obj_OrderBill.OrderBillID
                Else
                    strErrorMsg = objCBWholeBill.ErrorMessage
                    Return -1
                End If
            End If
        End If
        strErrorMsg = "请检查数据是否正确!"
        Return -1
    End Function
    ''' <summary>
    ''' Builds a bill with WMSInPreItem lines from a logistics order loaded through SvcReport. The
    ''' caller chooses the inner type. It returns the new OrderBillID, or -1 with the message set.
    ''' </summary>
    Public Function MakeOrderOMS2WMSIn(ByVal lMyLogiOrderID As Integer, ByVal lOBLInnerType As Fennoza.AWWMSMain.SysConst.SysOBLInnerType) As Integer
        Dim objLogiOrder As New AWSvcMain.SvcReport()
        Dim objCBWholeBill As New TrkCBWholeBill()
        Dim objInPreItem As Fennoza.AWWMSMain.WMSInPreItem
        Dim objLogiItem As AWSvcMain.OMSLogiItem
        Dim strSQL As String
        Dim rstData As ADODB.Recordset
        objLogiOrder.SetService(G_objService)
        objCBWholeBill.SetService(G_objService)
        If (lMyLogiOrderID > 0) Then
            If (objLogiOrder.LoadFromDB(lMyLogiOrderID)) Then
                ' MOut3ID keeps the logistics order ID on the new bill. The conversions above do
                ' not set it.
                objCBWholeBill.Obj_OrderBill.MOut3ID = lMyLogiOrderID
                objCBWholeBill.Obj_OrderBill.MakingDate = Now
                objCBWholeBill.Obj_OrderBill.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)

                ' Only the customer number and code are filled, with PONO used as the customer
                ' code. Contactor, phone and fax keep their default values.
                objCBWholeBill.Obj_Customer.CustomerNo = objLogiOrder.PLTCustomerNo
                objCBWholeBill.Obj_Customer.CustomerCode = objLogiOrder.PONO


                ' ShipmentNO goes to DRCode and WWLNO to SubOrderBillCode. WWLNO is also the
                ' reference passed to the EDI record.
                objCBWholeBill.Obj_OrderBill.DRCode = objLogiOrder.ShipmentNO
                objCBWholeBill.Obj_OrderBill.SubOrderBillCode = objLogiOrder.WWLNO
                objCBWholeBill.Obj_OrderBill.OPNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
                objCBWholeBill.Obj_OrderBill.DepartmentNo = G_objService.LG_GetParaStr(100)
                objCBWholeBill.Obj_OrderBill.OBLInnerType = lOBLInnerType
                objCBWholeBill.Obj_OrderBill.AirSeaType = 30
                objCBWholeBill.Obj_OrderBill.ImExType = 0 ''内贸
                objCBWholeBill.Obj_OrderBill.WholePartType = SysConst.SysWPPartTrk.CanbuAbroadLand
                objCBWholeBill.Obj_OrderBill.OrderBillCode = G_objService.FL_GenerateFlowNo(AWFMSMainBase.SysFMSConst.DicFlowCodeType.ClearanceOrderBill, "")
                objCBWholeBill.Obj_OrderBill.ShippingDate = Now

                ' An empty warehouse number falls back to login parameter 110, the same as in the
                ' transport-to-warehouse conversion.
                objCBWholeBill.Obj_Stock.StockCompanyNo = objLogiOrder.PLTWareHouseNo
                If (objCBWholeBill.Obj_Stock.StockCompanyNo.Length = 0) Then
                    objCBWholeBill.Obj_Stock.StockCompanyNo = G_objService.LG_GetParaStr(110)
                End If


                ' This conversion copies no shipper, consignee or truck data. Only the header
                ' fields above and the lines below are filled.
                If (objCBWholeBill.SaveToDB()) Then

                    objInPreItem = New Fennoza.AWWMSMain.WMSInPreItem()
                    objInPreItem.SetService(G_objService)
                    objLogiItem = New AWSvcMain.OMSLogiItem()
                    objLogiItem.SetService(G_objService)
                    ' The order's lines are selected by LogiOrderID. Each line is then loaded
                    ' through OMSLogiItem and copied onto the reused pre-in item.
                    strSQL = "Select LogiItemID From OMSLogiItem Where LogiOrderID=" & lMyLogiOrderID
                    rstData = G_objService.DB_ExecSelectSQL(strSQL, False)
                    Do While (Not rstData.EOF)
                        If (objLogiItem.LoadFromDB(G_objService.SB_MyVal(rstData.Fields("LogiItemID").Value))) Then
                            objInPreItem.ClearData(False)
                            objInPreItem.OrderBillID = objCBWholeBill.Obj_OrderBill.OrderBillID
                            objInPreItem.InPreItemCargoNo = objLogiItem.LogiItemCargoNo

                            ' The quantity is set before MakeDefFromMaterial for the same reason
                            ' as in the transport-to-warehouse conversion: the fields copied after
                            ' that call replace its values.
                            objInPreItem.InPreItemQty = objLogiItem.LogiItemQty
                            objInPreItem.MakeDefFromMaterial()
                            objInPreItem.InPreItemCargoName = objLogiItem.LogiItemCargoName
                            objInPreItem.InPreItemTolWt = objLogiItem.LogiItemWT
                            objInPreItem.InPreItemTolVol = objLogiItem.LogiItemVol
                            objInPreItem.InPrePackageQty = objLogiItem.LogiPkgQty
                            objInPreItem.PackageName = objLogiItem.LogiItemPackage
                            objInPreItem.InPreItemWeight = objLogiItem.LogiItemPerWT
                            objInPreItem.InPreItemLength = objLogiItem.LogiItemLen
                            objInPreItem.InPreItemWidth = objLogiItem.LogiItemWid
                            objInPreItem.InPreItemHeight = objLogiItem.LogiItemHei
                            objInPreItem.InPreItemVolumn = objLogiItem.LogiItemPerVol
                            objInPreItem.InPreItemNote = objLogiItem.LogiItemNote
                            objInPreItem.InPreItemStyleNo = objLogiItem.LogiItemStyleNo
                            objInPreItem.InPreItemCodeNo = objLogiItem.LogiItemCodeNo
                            objInPreItem.InPreItemPri = objLogiItem.LogiItemPri
                            ' The amount is recomputed as price times quantity, so the source's
                            ' own amount is not used.
                            objInPreItem.InPreItemAmount = objInPreItem.InPreItemPri * objInPreItem.InPreItemQty

                            ' The save result is not checked, and a failed line does not affect
                            ' the returned ID.
                            objInPreItem.SaveToDB()
                        End If
                        rstData.MoveNext()
                    Loop
                    Dim objSysEDI As New SysEDIOpMain()
                    objSysEDI.SetService(G_objService)
                    ' Records EDI code 510 with the logistics order ID and WWLNO.
                    objSysEDI.MakeEDIResult(510, True, 1, "", lMyLogiOrderID, -1, objLogiOrder.WWLNO, "", "", "内部EDI")
                    Return objCBWholeBill.Obj_OrderBill.OrderBillID
                Else
                    strErrorMsg = objCBWholeBill.ErrorMessage
                    Return -1
                End If
            End If
        End If
        strErrorMsg = "请检查数据是否正确!"
        Return -1
    End Function
    ''' <summary>
    ''' Same flow as the warehouse-in conversion, but it builds WMSOutPreItem lines and records EDI
    ''' code 511. It returns the new OrderBillID, or -1 with the message set.
    ''' </summary>
    Public Function MakeOrderOMS2WMSOut(ByVal lMyLogiOrderID As Integer, ByVal lOBLInnerType As Fennoza.AWWMSMain.SysConst.SysOBLInnerType) As Integer
        Dim objLogiOrder As New AWSvcMain.SvcReport()
        Dim objCBWholeBill As New TrkCBWholeBill()
        Dim objOutPreItem As Fennoza.AWWMSMain.WMSOutPreItem
        Dim objLogiItem As AWSvcMain.OMSLogiItem
        Dim strSQL As String
        Dim rstData As ADODB.Recordset
        objLogiOrder.SetService(G_objService)
        objCBWholeBill.SetService(G_objService)
        If (lMyLogiOrderID > 0) Then
            If (objLogiOrder.LoadFromDB(lMyLogiOrderID)) Then
                ' The logistics order ID is kept in MOut3ID, as in the warehouse-in conversion.
                objCBWholeBill.Obj_OrderBill.MOut3ID = lMyLogiOrderID
                objCBWholeBill.Obj_OrderBill.MakingDate = Now
                objCBWholeBill.Obj_OrderBill.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)

                objCBWholeBill.Obj_Customer.CustomerNo = objLogiOrder.PLTCustomerNo
                objCBWholeBill.Obj_Customer.CustomerCode = objLogiOrder.PONO


                objCBWholeBill.Obj_OrderBill.DRCode = objLogiOrder.ShipmentNO
                objCBWholeBill.Obj_OrderBill.SubOrderBillCode = objLogiOrder.WWLNO
                objCBWholeBill.Obj_OrderBill.OPNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
                objCBWholeBill.Obj_OrderBill.DepartmentNo = G_objService.LG_GetParaStr(100)
                objCBWholeBill.Obj_OrderBill.OBLInnerType = lOBLInnerType
                objCBWholeBill.Obj_OrderBill.AirSeaType = 30
                objCBWholeBill.Obj_OrderBill.ImExType = 0 ''内贸
                objCBWholeBill.Obj_OrderBill.WholePartType = SysConst.SysWPPartTrk.CanbuAbroadLand
                objCBWholeBill.Obj_OrderBill.OrderBillCode = G_objService.FL_GenerateFlowNo(AWFMSMainBase.SysFMSConst.DicFlowCodeType.ClearanceOrderBill, "")
                objCBWholeBill.Obj_OrderBill.ShippingDate = Now

                objCBWholeBill.Obj_Stock.StockCompanyNo = objLogiOrder.PLTWareHouseNo
                ' An empty warehouse number falls back to login parameter 110.
                If (objCBWholeBill.Obj_Stock.StockCompanyNo.Length = 0) Then
                    objCBWholeBill.Obj_Stock.StockCompanyNo = G_objService.LG_GetParaStr(110)
                End If


                If (objCBWholeBill.SaveToDB()) Then

                    objOutPreItem = New Fennoza.AWWMSMain.WMSOutPreItem()
                    objOutPreItem.SetService(G_objService)
                    objLogiItem = New AWSvcMain.OMSLogiItem()
                    objLogiItem.SetService(G_objService)
                    strSQL = "Select LogiItemID From OMSLogiItem Where LogiOrderID=" & lMyLogiOrderID
                    rstData = G_objService.DB_ExecSelectSQL(strSQL, False)
                    Do While (Not rstData.EOF)
                        If (objLogiItem.LoadFromDB(G_objService.SB_MyVal(rstData.Fields("LogiItemID").Value))) Then
                            ' The out-pre item is cleared on each pass so values from the previous
                            ' line do not remain.
                            objOutPreItem.ClearData(False)
                            objOutPreItem.OrderBillID = objCBWholeBill.Obj_OrderBill.OrderBillID
                            objOutPreItem.OutPreItemCargoNo = objLogiItem.LogiItemCargoNo

                            objOutPreItem.OutPreItemQty = objLogiItem.LogiItemQty
                            ' The cargo number and quantity are set before MakeDefFromMaterial,
                            ' and the copies that follow replace what it filled in.
                            objOutPreItem.MakeDefFromMaterial()
                            objOutPreItem.OutPreItemCargoName = objLogiItem.LogiItemCargoName
                            objOutPreItem.OutPreItemTolWt = objLogiItem.LogiItemWT
                            objOutPreItem.OutPreItemTolVol = objLogiItem.LogiItemVol
                            objOutPreItem.OutPrePackageQty = objLogiItem.LogiPkgQty
                            objOutPreItem.PackageName = objLogiItem.LogiItemPackage
                            objOutPreItem.OutPreItemWeight = objLogiItem.LogiItemPerWT
                            objOutPreItem.OutPreItemLength = objLogiItem.LogiItemLen
                            objOutPreItem.OutPreItemWidth = objLogiItem.LogiItemWid
                            objOutPreItem.OutPreItemHeight = objLogiItem.LogiItemHei
                            objOutPreItem.OutPreItemVolumn = objLogiItem.LogiItemPerVol
                            objOutPreItem.OutPreItemNote = objLogiItem.LogiItemNote
                            objOutPreItem.OutPreItemStyleNo = objLogiItem.LogiItemStyleNo
                            objOutPreItem.OutPreItemCodeNo = objLogiItem.LogiItemCodeNo
                            objOutPreItem.OutPreItemPri = objLogiItem.LogiItemPri
                            ' The amount is recomputed as price times quantity, for example 1.5
                            ' times 10 gives 15.
                            objOutPreItem.OutPreItemAmount = objOutPreItem.OutPreItemPri * objOutPreItem.OutPreItemQty

                            objOutPreItem.SaveToDB()
                        End If
                        rstData.MoveNext()
                    Loop
                    Dim objSysEDI As New SysEDIOpMain()
                    objSysEDI.SetService(G_objService)
                    ' Records EDI code 511 with the logistics order ID and WWLNO.
                    objSysEDI.MakeEDIResult(511, True, 1, "", lMyLogiOrderID, -1, objLogiOrder.WWLNO, "", "", "内部EDI")
                    Return objCBWholeBill.Obj_OrderBill.OrderBillID
                Else
                    strErrorMsg = objCBWholeBill.ErrorMessage
                    Return -1
                End If
            End If
        End If
        strErrorMsg = "请检查数据是否正确!"
        Return -1
    End Function
    ''' <summary>
    ''' Builds a transport bill with TrkCargoItem lines from a logistics order, with AirSeaType 40.
    ''' Unlike the warehouse conversions, it also fills shipper and consignee from the address
    ''' numbers on the order's lines.
    ''' </summary>
    Public Function MakeOrderOMS2TMS(ByVal lMyLogiOrderID As Integer, ByVal lOBLInnerType As Fennoza.AWWMSMain.SysConst.SysOBLInnerType) As Integer
        Dim objLogiOrder As New AWSvcMain.SvcReport()
        Dim objCBWholeBill As New TrkCBWholeBill()
        Dim objLogiItem As AWSvcMain.OMSLogiItem
        Dim objTrkCargoItem As TrkCargoItem
        Dim strSQL As String
        Dim rstData As ADODB.Recordset
        ' ArrAddr collects distinct "loading,delivery" strings in the order they are first seen,
        ' and lNum counts how many slots are in use. The declared upper bound of 100 gives 101
        ' slots.
        Dim ArrAddr(100) As String
        Dim lNum As Integer = 0
        Dim strAddr As String
        objLogiOrder.SetService(G_objService)
        objCBWholeBill.SetService(G_objService)
        If (lMyLogiOrderID > 0) Then
            If (objLogiOrder.LoadFromDB(lMyLogiOrderID)) Then
                objCBWholeBill.Obj_OrderBill.MOut3ID = lMyLogiOrderID
                objCBWholeBill.Obj_OrderBill.MakingDate = Now
                objCBWholeBill.Obj_OrderBill.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)

                objCBWholeBill.Obj_Customer.CustomerNo = objLogiOrder.PLTCustomerNo
                objCBWholeBill.Obj_Customer.CustomerCode = objLogiOrder.PONO


                objCBWholeBill.Obj_OrderBill.DRCode = objLogiOrder.ShipmentNO
                objCBWholeBill.Obj_OrderBill.SubOrderBillCode = objLogiOrder.WWLNO
                objCBWholeBill.Obj_OrderBill.OPNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)
                objCBWholeBill.Obj_OrderBill.DepartmentNo = G_objService.LG_GetParaStr(100)
                objCBWholeBill.Obj_OrderBill.OBLInnerType = lOBLInnerType
                objCBWholeBill.Obj_OrderBill.AirSeaType = 40
                objCBWholeBill.Obj_OrderBill.ImExType = 0 ''内贸
                objCBWholeBill.Obj_OrderBill.WholePartType = SysConst.SysWPPartTrk.CanbuAbroadLand
                objCBWholeBill.Obj_OrderBill.OrderBillCode = G_objService.FL_GenerateFlowNo(AWFMSMainBase.SysFMSConst.DicFlowCodeType.ClearanceOrderBill, "")
                objCBWholeBill.Obj_OrderBill.ShippingDate = Now

                objCBWholeBill.Obj_Stock.StockCompanyNo = objLogiOrder.PLTWareHouseNo
                If (objCBWholeBill.Obj_Stock.StockCompanyNo.Length = 0) Then
                    objCBWholeBill.Obj_Stock.StockCompanyNo = G_objService.LG_GetParaStr(110)
                End If


                If (objCBWholeBill.SaveToDB()) Then

                    objLogiItem = New AWSvcMain.OMSLogiItem()
                    objLogiItem.SetService(G_objService)
                    objTrkCargoItem = New TrkCargoItem()
                    objTrkCargoItem.SetService(G_objService)
                    strSQL = "Select LogiItemID From OMSLogiItem Where LogiOrderID=" & lMyLogiOrderID
                    rstData = G_objService.DB_ExecSelectSQL(strSQL, False)
                    Do While (Not rstData.EOF)
                        If (objLogiItem.LoadFromDB(G_objService.SB_MyVal(rstData.Fields("LogiItemID").Value))) Then
                            objTrkCargoItem.ClearData(False)
                            ' Each line is tagged with the OrderBillID that the first header save
                            ' produced.
                            objTrkCargoItem.OrderBillID = objCBWholeBill.Obj_OrderBill.OrderBillID
                            objTrkCargoItem.TrkCargoNo = objLogiItem.LogiItemCargoNo

                            objTrkCargoItem.TrkCargoName = objLogiItem.LogiItemCargoName
                            objTrkCargoItem.CargoItemRow = ""
                            objTrkCargoItem.CargoItemQty = objLogiItem.LogiItemQty
                            objTrkCargoItem.CargoItemWT = objLogiItem.LogiItemWT
                            objTrkCargoItem.CargoItemVol = objLogiItem.LogiItemVol
                            ' Package count for transport lines is taken from LogiPkgQty.
                            objTrkCargoItem.CargoItemPkgQty = objLogiItem.LogiPkgQty
                            objTrkCargoItem.CargoItemPackage = objLogiItem.LogiItemPackage
                            objTrkCargoItem.CargoItemPerWT = objLogiItem.LogiItemPerWT
                            objTrkCargoItem.CargoItemLen = objLogiItem.LogiItemLen
                            objTrkCargoItem.CargoItemWid = objLogiItem.LogiItemWid
                            objTrkCargoItem.CargoItemHei = objLogiItem.LogiItemHei
                            objTrkCargoItem.CargoItemPerVol = objLogiItem.LogiItemPerVol
                            objTrkCargoItem.CargoItemNote = objLogiItem.LogiItemNote
                            objTrkCargoItem.CargoItemStyleNo = objLogiItem.LogiItemStyleNo
                            objTrkCargoItem.CargoItemCodeNo = objLogiItem.LogiItemCodeNo
                            objTrkCargoItem.CargoItemPri = objLogiItem.LogiItemPri
                            objTrkCargoItem.CargoItemAmount = objTrkCargoItem.CargoItemPri * objTrkCargoItem.CargoItemQty

                            objTrkCargoItem.MakingDate = Now
                            objTrkCargoItem.MakingPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)

                            objTrkCargoItem.LatestDate = Now
                            objTrkCargoItem.LatestPersonNo = G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)


                            ' Builds the pair key from the line's two address numbers. For
                            ' example, loading 12 and delivery 34 give "12,34".
                            strAddr = objLogiItem.LoadingAddrNo & "," & objLogiItem.DeliveryAddrNo
                            ' The pair is appended only when it is not already recorded. With
                            ' ["12,34"] and lNum 1, a second "12,34" is found at index 0 and
                            ' skipped, while "12,56" goes into slot 1 and lNum becomes 2.
                            If (SubInAddrList(strAddr, ArrAddr, lNum) < 0) Then
                                ArrAddr(lNum) = strAddr
                                lNum = lNum + 1
                            End If
                            ' The pair is recorded even if this save later fails, because the
                            ' result of SaveToDB is not checked.
                            objTrkCargoItem.SaveToDB()
                        End If
                        rstData.MoveNext()
                    Loop

                    ' Only the first recorded pair, taken from the first line that loaded, sets
                    ' shipper and consignee. Item 1 of the pair is the loading address and item 2
                    ' the delivery address, matching the order in which the key was built. Any
                    ' further pairs are collected but not used here.
                    objCBWholeBill.Obj_Shipper.ShipperNo = G_objService.SB_SeperateGetItem(G_objService.SB_MyTrim(ArrAddr(0)), 1, ",")
                    ' The shipper number is assigned first, and the same value is handed to
                    ' MakeAddrShipper, which adds contact, phones, load region and address text.
                    MakeAddrShipper(objCBWholeBill, objCBWholeBill.Obj_Shipper.ShipperNo)
                    objCBWholeBill.Obj_Shipper.ConsigneeNo = G_objService.SB_SeperateGetItem(G_objService.SB_MyTrim(ArrAddr(0)), 2, ",")
                    ' MakeAddrConsignee fills the consignee side and the destination region from
                    ' the delivery address number in the same way.
                    MakeAddrConsignee(objCBWholeBill, objCBWholeBill.Obj_Shipper.ConsigneeNo)
                    ' A second save is needed because the shipper, consignee and port fields are
                    ' known only after the lines have been scanned. Its result is not checked, and
                    ' the returned ID is the one from the first save.
                    objCBWholeBill.SaveToDB()
                    Dim objSysEDI As New SysEDIOpMain()
                    objSysEDI.SetService(G_objService)
                    ' Records EDI code 520, using PONO as the reference where the warehouse
                    ' conversions use WWLNO.
                    objSysEDI.MakeEDIResult(520, True, 1, "", lMyLogiOrderID, -1, objLogiOrder.PONO, "", "", "内部EDI")
                    Return objCBWholeBill.Obj_OrderBill.OrderBillID
                Else
                    strErrorMsg = objCBWholeBill.ErrorMessage
                    Return -1
                End If
            End If
        End If
        strErrorMsg = "请检查数据是否正确!"
        Return -1
    End Function
    ''' <summary>
    ''' Runs a linear search over the first lCount entries only. It returns the index of the first
    ''' entry equal to strAddr, or -1; with lCount 0 the loop body never runs and the result is -1.
    ''' </summary>
    Private Function SubInAddrList(ByVal strAddr As String, ByVal ArrAddr() As String, ByVal lCount As Integer) As Integer
        Dim i As Integer
        For i = 0 To lCount - 1
            If (ArrAddr(i) = strAddr) Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Fills the shipper contact, phones, load province, city and area, and the Shipper text from
    ''' the address record. The bill must be a TrkCBWholeBill, or CType throws. When the address
    ''' fails to load the bill is left unchanged, and True is returned either way.
    ''' </summary>
    Public Function MakeAddrShipper(ByVal oOrderBill As Object, ByVal strAddressID As String) As Boolean
        Dim objAddress As New AWSvcMain.TsObjAddress()
        Dim objOrderBill As TrkCBWholeBill

        objAddress.SetService(G_objService)
        objOrderBill = CType(oOrderBill, TrkCBWholeBill)
        ' The address ID arrives as a string and is converted by SB_MyVal before the load.
        If (objAddress.LoadFromDB(G_objService.SB_MyVal(strAddressID))) Then
            ' The contact goes to ShipperPersonNo, and the address's mobile number lands in
            ' ShipperFax.
            objOrderBill.Obj_Shipper.ShipperPersonNo = objAddress.AddressContact
            objOrderBill.Obj_Shipper.Shippertel = objAddress.AddressTel
            objOrderBill.Obj_Shipper.ShipperFax = objAddress.AddressMobile
            ' The region numbers fill the load side of Obj_Port; MakeAddrConsignee fills the
            ' destination side instead.
            objOrderBill.Obj_Port.LoadProvinceNo = objAddress.ProvinceNo
            objOrderBill.Obj_Port.LoadCityNo = objAddress.CityNo
            objOrderBill.Obj_Port.LoadAreaNo = objAddress.AreaNo
            objOrderBill.Obj_Shipper.Shipper = objAddress.DeliverAddress

        End If
        Return True
    End Function
    ''' <summary>
    ''' Works like MakeAddrShipper, but for the consignee side. The bill must be a TrkCBWholeBill or
    ''' CType throws, and a failed address load leaves the bill unchanged.
    ''' </summary>
    Public Function MakeAddrConsignee(ByVal oOrderBill As Object, ByVal strAddressID As String) As Boolean
        Dim objAddress As New AWSvcMain.TsObjAddress()
        Dim objOrderBill As TrkCBWholeBill

        objAddress.SetService(G_objService)
        objOrderBill = CType(oOrderBill, TrkCBWholeBill)
        If (objAddress.LoadFromDB(G_objService.SB_MyVal(strAddressID))) Then
            ' The contact and phone go to the consignee fields, and the mobile number is stored in
            ' ConsigneeTax.
            objOrderBill.Obj_Shipper.ConsigneePerson = objAddress.AddressContact
            objOrderBill.Obj_Shipper.ConsigneeTel = objAddress.AddressTel
            objOrderBill.Obj_Shipper.ConsigneeTax = objAddress.AddressMobile
            ' The address's province, city and area become the destination region of Obj_Port.
            objOrderBill.Obj_Port.DestProvinceNo = objAddress.ProvinceNo
            objOrderBill.Obj_Port.DestCityNo = objAddress.CityNo
            objOrderBill.Obj_Port.DestAreaNo = objAddress.AreaNo
            objOrderBill.Obj_Shipper.Consignee = objAddress.DeliverAddress

        End If
        ' Always True, so a caller cannot tell from the return value whether the address loaded.
        Return True
    End Function
End Class
