' Stand-in for the maker's forwarding module base (Fennoza.AWFMSMainBase), which lies outside this
' repository: a log row. It is the same row of table SysAccLog as Fennoza.AWSysPrevlige.SysAccLog.
Namespace Fennoza.AWFMSMainBase

    Public Class SysAccLog
        Inherits Fennoza.AWSysPrevlige.SysAccLog
    End Class

End Namespace
