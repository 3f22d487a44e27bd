''' <summary>
''' A container type of a material (table TsMatContainer).
''' </summary>
Public Class TsMatContainer
    Inherits SysBaseObject

    Public Sub New()
        MyBase.New("TsMatContainer", "TsMatContainerID")
    End Sub

    Public Property TsMatContainerID As Integer
End Class
