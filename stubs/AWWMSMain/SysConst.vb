' Stand-in for the constants of the maker's warehouse module (Fennoza.AWWMSMain.SysConst), which
' lies outside this repository: the order inner types its conversions are called with.
Namespace Fennoza.AWWMSMain

    Public Class SysConst
        Public Enum SysOBLInnerType
            OrderTMSOrder = 182
            OBLOutPreMain = 183
            OBLWMSCanbuAbroadGetOut = 184
            OrderTMSCarBill = 800
        End Enum
    End Class

End Namespace
