' Stand-in for the maker's service module (Fennoza.AWSvcMain), which lies outside this repository: an address of a customer.
' Only the members this project calls, stored as one row of table TsObjAddress.
Namespace Fennoza.AWSvcMain

    Public Class TsObjAddress
        Inherits SysBaseObject

        Public Sub New()
            MyBase.New("TsObjAddress", "TsObjAddressID")
        End Sub

        Public Property TsObjAddressID As Integer
        Public Property AddressContact As String
        Public Property AddressMobile As String
        Public Property AddressTel As String
        Public Property AreaNo As String
        Public Property CityNo As String
        Public Property DeliverAddress As String
        Public Property ProvinceNo As String
    End Class

End Namespace
