' Stand-in for the maker's privilege and system module (Fennoza.AWSysPrevlige), which lies outside
' this repository: writes the result of an EDI exchange as a row of table SysEDIResult.
' Only the members this project calls.
Namespace Fennoza.AWSysPrevlige

    Public Class SysEDIOpMain
        Inherits SysBaseCargo

        Public Function SetService(objSvc As SysServer) As Boolean
            If Not objSvc.DB_IsConnect() Then Return False
            G_objService = objSvc
            Return True
        End Function

        ''' <summary>Records one EDI exchange: its type, outcome, the document it made and a note.</summary>
        Public Function MakeEDIResult(lEDIType As Integer, bSuccess As Boolean, lDirection As Integer, strFileName As String, lKeyID As Integer, lSubKeyID As Integer, strKeyNo As String, strSubKeyNo As String, strMessage As String, strNote As String) As Boolean
            Return G_objService.DB_ExecParamSQL("Insert Into SysEDIResult (EDIType,SuccessFlag,EDIDirection,EDIFileName,KeyID,SubKeyID,KeyNo,SubKeyNo,EDIMessage,EDINote,MakingDate,MakingPersonNo) Values (@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10,@p11)",
                                                {lEDIType, bSuccess, lDirection, strFileName, lKeyID, lSubKeyID, strKeyNo, strSubKeyNo, strMessage, strNote, Now, G_objService.LG_GetParaStr(SysConst.SysILongParaConstants.s_iLLoginMemberID)})
        End Function
    End Class

End Namespace
