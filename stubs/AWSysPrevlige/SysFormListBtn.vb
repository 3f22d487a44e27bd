' Stand-in for the maker's privilege and system module (Fennoza.AWSysPrevlige), which lies outside this repository: a configured button of a form list with its server script.
' Only the members this project calls, stored as one row of table SysFormListBtn.
Namespace Fennoza.AWSysPrevlige

    Public Class SysFormListBtn
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SysFormListBtn", "FormListBtnID")
        End Sub

        Public Property FormListBtnID As Integer
        Public Property ServerBody As String
    End Class

End Namespace
