' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: the places part of an order (load and destination).
' Only the members this project calls, stored as one row of table SvcOrderPort.
Namespace Fennoza.AWSvcMain

    Public Class SvcOrderPort
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("SvcOrderPort", "OrderPortID")
        End Sub

        Public Property OrderPortID As Integer
        Public Property DestAreaNo As String
        Public Property DestCityNo As String
        Public Property DestProvinceNo As String
        Public Property LoadAreaNo As String
        Public Property LoadCityNo As String
        Public Property LoadProvinceNo As String
    End Class

End Namespace
