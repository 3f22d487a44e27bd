''' <summary>
''' One stop of a route template, numbered by LinerSiteIdx within its LinerNo (table TsLinerSite).
''' </summary>
Public Class TsLinerSite
    Inherits SysBaseObject

    Public Sub New()
        MyBase.New("TsLinerSite", "LinerSiteID")
    End Sub

    Public Property LinerSiteID As Integer
    Public Property LinerNo As String
    Public Property LinerSiteNo As String
    Public Property LinerSiteIdx As Integer
    Public Property LinerSiteType As Integer
End Class
