''' <summary>
''' One stop on a waybill's route, numbered by LinerSiteIdx within its TrkCarBillID (table
''' TrkCarLiner).
''' </summary>
Public Class TrkCarLiner
    Inherits SysBaseObject

    Public Sub New()
        MyBase.New("TrkCarLiner", "TrkCarLinerID")
    End Sub

    Public Property TrkCarLinerID As Integer
    Public Property TrkCarBillID As Integer
    Public Property LinerSiteNo As String
    Public Property LinerSiteIdx As Integer
    Public Property LinerkSiteType As Integer
    Public Property MakingDate As Date
    Public Property MakingPersonNo As String
End Class
