' Stand-in for the framework's SysBaseCargo (Fennoza.AWSysBase): the root of every business class,
' holding the connected SysServer the class works through.
Namespace Fennoza.AWSysBase

    Public Class SysBaseCargo
        Public G_objService As SysServer
    End Class

End Namespace
