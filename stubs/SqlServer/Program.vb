' Stands in for Microsoft SQL Server on this machine (see TdsServer.vb). Usage:
'   mono SqlServerStandIn.exe [--port 1433] [--data <folder>] [--instance SQLEXPRESS]
Public Module Program
    Public Sub Main(args As String())
        Dim port = 1433, data = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SqlServerStandIn"), instance = "SQLEXPRESS"
        For i = 0 To args.Length - 2
            Select Case args(i).ToLowerInvariant()
                Case "--port" : port = CInt(args(i + 1))
                Case "--data" : data = args(i + 1)
                Case "--instance" : instance = args(i + 1)
            End Select
        Next
        Dim server As New TdsServer(data, port, instance)
        server.Start(True)
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1,{server.Port} (instance {instance}), data in {data}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
