Imports Fennoza.SysScript

Public Module modScript

    Public Function SubExecScript(ByVal G_objService As SysServer, ByVal lInnerIdx As Integer, ByVal oPara1 As Object, ByVal oPara2 As Object, ByVal oPara3 As Object) As Boolean
        Dim sSQL As String = ""
        Dim lBtnID As Integer = -1
        ' The button is found by its InnerIdx; the number is concatenated straight into the SQL.
        sSQL = "Select FormListBtnID From SysFormListBtn Where InnerIdx=" & lInnerIdx
        Dim rsMyRec As ADODB.Recordset = G_objService.DB_ExecSelectSQL(sSQL, False)
        If Not rsMyRec.EOF Then
            lBtnID = G_objService.SB_MyVal(rsMyRec.Fields("FormListBtnID").Value)
        End If
        ' A missing record or an id below 1 returns False before anything is loaded.
        If lBtnID < 1 Then
            Return False
        End If
        Dim objBTR As New Fennoza.AWSysPrevlige.SysFormListBtn
        objBTR.SetService(G_objService)
        ' Load failure and an empty server body are only logged, and the function then ends
        ' without a Return, yielding False, the Boolean default.
        If objBTR.LoadFromDB(lBtnID) Then
            If objBTR.ServerBody.Length > 0 Then
                ' The three caller parameters are passed to the script as a three-element array in
                ' order.
                Dim Paras(2) As Object
                Paras(0) = oPara1
                Paras(1) = oPara2
                Paras(2) = oPara3

                Dim objAjax As SysBaseAjax = New SysBaseAjax()
                ' The script also receives a new SysBaseAjax instance as its single extra
                ' argument.
                Dim args() As Object = {objAjax}
                Dim objScript As New Fennoza.SysScript.SysScript(True)
                objScript.SourceCode = objBTR.ServerBody

                If objBTR.ServerBody.Length > 0 Then
                    Try
                        If G_objService.DB_GetSystemValue(SysSystemListConst.s_lADDINIPMSSP5).Length > 0 Then
                            Dim strBinPath As String = AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "bin\"
                            ' Each comma-separated item of the add-in setting is added as a
                            ' reference resolved under the application's bin folder before
                            ' running.
                            For i As Integer = 1 To G_objService.SB_SeperateGetCount(G_objService.DB_GetSystemValue(SysSystemListConst.s_lADDINIPMSSP5), ",")
                                objScript.AddReference(strBinPath + G_objService.SB_SeperateGetItem(G_objService.DB_GetSystemValue(SysSystemListConst.s_lADDINIPMSSP5), i, ","))
                            Next
                        End If
                        ' True is returned only after Running completes without throwing.
                        objScript.Running(G_objService, Paras, args)
                        Return True
                    Catch ex As Exception
                        ' A script failure is logged with its InnerIdx and yields False as well.
                        G_objService.Sys_WriteDebug("SubExecScript", " ExecScript Error! --InnerIdx=" & lInnerIdx & "  " + ex.Message)
                    End Try

                End If

            Else
                G_objService.Sys_WriteDebug("SubExecScript", "服务器端代码为空! InnerIdx=" & lInnerIdx)
            End If
        Else
            G_objService.Sys_WriteDebug("SubExecScript", "未找到Ajax按钮设置InnerIdx=" & lInnerIdx)
        End If
    End Function

End Module
