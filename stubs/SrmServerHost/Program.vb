' Runs the SRM reservation stand-in (stubs/SrmServer, in place of the carrier's SRM server) as its
' own process on this machine, with the delivery numbers it is to hold appointments for:
'   dotnet run --project stubs/SrmServerHost -- PORT DELIVERYNO ...
' It serves until the process is stopped (Ctrl+C).
Module Program
    Sub Main(args As String())
        Dim objSrm As New Fennoza.Stubs.SrmServer(If(args.Length > 0, CInt(args(0)), 0))
        For Each strNo As String In args.Skip(1)
            Console.WriteLine("Appointment " & objSrm.AddAppointment(strNo) & " for delivery number " & strNo)
        Next
        objSrm.Start()
        Console.WriteLine("SRM stand-in serving at " & objSrm.BaseAddress & " (Ctrl+C stops it)")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
