' Stand-in for the constants of the maker's forwarding module (Fennoza.AWFMSMainBase.SysFMSConst),
' which lies outside this repository: the flow-number type of orders made by conversion.
Namespace Fennoza.AWFMSMainBase

    Public Class SysFMSConst
        Public Enum DicFlowCodeType
            ClearanceOrderBill = 1102
        End Enum
    End Class

End Namespace
