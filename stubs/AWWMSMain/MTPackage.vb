' Stand-in for the maker's warehouse module (Fennoza.AWWMSMain), which lies outside this repository: the package of a material: style, unit weight, size and volume.
' Only the members this project calls, stored as one row of table MTPackage.
Namespace Fennoza.AWWMSMain

    Public Class MTPackage
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("MTPackage", "PackageID")
        End Sub

        Public Property PackageID As Integer
        Public Property MaterialNo As String
        Public Property PackageStyle As String
        Public Property WTCount As Decimal
        Public Property LenCount As Decimal
        Public Property WidCount As Decimal
        Public Property HeiCount As Decimal
        Public Property VOLCount As Decimal
    End Class

End Namespace
