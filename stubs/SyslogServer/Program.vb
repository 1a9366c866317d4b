' Plain stand-in for the Evtelin Security Server, which manages the devices and commands them over
' WMI and PowerShell, and is not rebuilt. It serves ISyslogServerManager over .NET Remoting from a
' data file: SyslogServer <data file>.
Module Program
    Sub Main(ByVal args As String())
        If args.Length < 1 Then
            Console.WriteLine("SyslogServer <data file>")
            Exit Sub
        End If
        Dim Manager As New SyslogServerManager(XDocument.Load(args(0)))
        ChannelServices.RegisterChannel(New TcpChannel(3897), False)
        RemotingServices.Marshal(Manager, "FGSyslogServer.soap", GetType(FGGeneral.ISyslogServerManager))
        Console.WriteLine("Listening on tcp://localhost:3897/FGSyslogServer.soap")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
