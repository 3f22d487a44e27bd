' Stand-in for the maker's finance module (Fennoza.AWFinMain), which lies outside this repository:
' a fee as an account (Obj_Acc, table SvcAccount) with its fee line (Obj_Fee, table SvcOrderFee).
' Only the members this project calls.
Namespace Fennoza.AWFinMain

    Public Class FinFee
        Inherits SysBaseCargo

        Private ReadOnly objAcc As New SvcAccount
        Private ReadOnly objFee As New SvcOrderFee
        Private strErrorMsg As String = ""

        Public ReadOnly Property Obj_Acc As SvcAccount
            Get
                Return objAcc
            End Get
        End Property

        Public ReadOnly Property Obj_Fee As SvcOrderFee
            Get
                Return objFee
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

        ''' <summary>The account's status; setting it sets both parts.</summary>
        Public Property ObjStatus As SysConst.SysObjStatusConstants
            Get
                Return objAcc.ObjStatus
            End Get
            Set(value As SysConst.SysObjStatusConstants)
                objAcc.ObjStatus = value
                objFee.ObjStatus = value
            End Set
        End Property

        Public Function SetService(objSvc As SysServer) As Boolean
            If Not objSvc.DB_IsConnect() Then Return False
            G_objService = objSvc
            objAcc.SetService(objSvc)
            objFee.SetService(objSvc)
            Return True
        End Function

        Public Sub ClearData()
            objAcc.ClearData()
            objFee.ClearData()
        End Sub

        ''' <summary>Saves the account, then the fee line under it, in one transaction.</summary>
        Public Function SaveToDBNew() As Boolean
            G_objService.DB_BeginTrans()
            If objAcc.SaveToDB() Then
                objFee.AccountID = objAcc.AccountID
                If objFee.SaveToDB() Then
                    G_objService.DB_CommitTrans()
                    Return True
                End If
                strErrorMsg = objFee.ErrorMessage
            Else
                strErrorMsg = objAcc.ErrorMessage
            End If
            G_objService.DB_RollbackTrans()
            Return False
        End Function

        ''' <summary>Deletes a fee line and its account; a confirmed or closed account is refused.</summary>
        Public Function Delete(lOrderFeeID As Integer) As Boolean
            If Not objFee.LoadFromDB(lOrderFeeID) Then
                strErrorMsg = "费用不存在!"
                Return False
            End If
            If objAcc.LoadFromDB(objFee.AccountID) AndAlso (objAcc.ConfirmFlag = 1 OrElse objAcc.FinCloseFlag = 1) Then
                strErrorMsg = "费用已确认，不可删除!"
                Return False
            End If
            Dim lAccountID As Integer = objFee.AccountID
            If Not objFee.Delete(lOrderFeeID) Then
                strErrorMsg = objFee.ErrorMessage
                Return False
            End If
            If lAccountID > 0 Then objAcc.Delete(lAccountID)
            Return True
        End Function

        ''' <summary>Sets the confirm flag of a fee line's account (1 confirmed, 0 not), with person and date.</summary>
        Public Function ChangeConfirmFlag(lOrderFeeID As Integer, lConfirmFlag As Integer) As Boolean
            If Not objFee.LoadFromDB(lOrderFeeID) OrElse Not objAcc.LoadFromDB(objFee.AccountID) Then
                strErrorMsg = "费用不存在!"
                Return False
            End If
            objAcc.ConfirmFlag = lConfirmFlag
            objAcc.ConfirmPersonNo = If(lConfirmFlag = 1, G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID), "")
            objAcc.ConfirmDate = If(lConfirmFlag = 1, Now, #1/1/1900#)
            If objAcc.SaveToDB() Then Return True
            strErrorMsg = objAcc.ErrorMessage
            Return False
        End Function

        ''' <summary>
        ''' The exchange rate of a currency on a date from MTExchRate (the latest rate from that date
        ''' back); 1 for the local currency (type 0), -1 when no rate is kept.
        ''' </summary>
        Public Shared Function GetExchRate(objSvc As SysServer, lRateType As Integer, lCurrencyType As Integer, dtDate As Date, strDepartmentNo As String) As Decimal
            If lCurrencyType = 0 Then Return 1
            Dim objTable As DataTable = objSvc.DB_ExecParamSelect("Select ExchRate From MTExchRate Where CurrencyType=@p0 And RateDate<=@p1 Order By RateDate Desc Limit 1", {lCurrencyType, dtDate})
            If objTable.Rows.Count = 0 Then Return -1
            Return objSvc.SB_MyVal(objTable.Rows(0)(0))
        End Function
    End Class

End Namespace
