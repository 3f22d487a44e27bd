' Stand-in for the maker's finance module (Fennoza.AWFinMain), which lies outside this repository:
' reads a fee template (fee group, table MTFeeGroup) into its price items (table TsInputFee).
' Only the members this project calls.
Namespace Fennoza.AWFinMain

    Public Class FunMakeFee
        Inherits SysBaseCargo

        Private ReadOnly colItems As New List(Of TsInputFee)
        Private strErrorMsg As String = ""

        Public ReadOnly Property PriceFeeItems As List(Of TsInputFee)
            Get
                Return colItems
            End Get
        End Property

        Public Property ErrorMessage As String
            Get
                Return strErrorMsg
            End Get
            Set(value As String)
                strErrorMsg = value
            End Set
        End Property

        Public Function SetService(objSvc As SysServer) As Boolean
            If Not objSvc.DB_IsConnect() Then Return False
            G_objService = objSvc
            Return True
        End Function

        ''' <summary>
        ''' Loads the price items of a fee group, named by its number or by the customer it belongs to,
        ''' in their order. False when there is no such group or it has no items.
        ''' </summary>
        Public Function LoadFromFMSFeeGroup(strFeeGroupNo As String, lShareType As Integer, lOrderBillID As Integer, lFeeType As Integer) As Boolean
            colItems.Clear()
            Dim objTable As DataTable = G_objService.DB_ExecParamSelect("Select TsInputFee.InputFeeID From MTFeeGroup Inner Join TsInputFee On MTFeeGroup.FeeGroupNo=TsInputFee.FeeGroupNo Where MTFeeGroup.FeeGroupNo=@p0 Or (MTFeeGroup.CustomerNo=@p0 And Not Exists (Select 1 From MTFeeGroup Where FeeGroupNo=@p0)) Order By TsInputFee.InputFeeID", {strFeeGroupNo})
            For Each objRow As DataRow In objTable.Rows
                Dim objItem As New TsInputFee
                objItem.SetService(G_objService)
                If objItem.LoadFromDB(CInt(objRow(0))) Then colItems.Add(objItem)
            Next
            If colItems.Count = 0 Then
                strErrorMsg = "未找到费用模板!"
                Return False
            End If
            Return True
        End Function
    End Class

End Namespace
