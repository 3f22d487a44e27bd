''' <summary>
''' A driver of the carriers (table MTDriver).
''' </summary>
Public Class MTDriver
    Inherits SysBaseObject

    Public Sub New()
        MyBase.New("MTDriver", "DriverID")
    End Sub

    Public Property DriverID As Integer
End Class
