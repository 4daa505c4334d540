' Part of the stand-in for Mixcloud's web API (see MixcloudServer.vb): the program that serves it.
''' <summary>
''' Runs the Mixcloud API stand-in: MixcloudApiStandIn.exe [/PORT=n] [/ACCOUNT=name] [/PRO] [/STORAGE=folder]
''' </summary>
Module Program

    Sub Main(args As String())
        Dim port = 8765
        Dim account = "Stand-in Radio"
        Dim pro = False
        Dim storage = IO.Path.Combine(IO.Path.GetTempPath(), "MixcloudApiStandIn")
        For Each arg In args
            Dim pair = arg.Split({"="c}, 2)
            Select Case pair(0).ToUpperInvariant()
                Case "/PORT" : port = CInt(pair(1))
                Case "/ACCOUNT" : account = pair(1)
                Case "/PRO" : pro = True
                Case "/STORAGE" : storage = pair(1)
            End Select
        Next
        Using server As New MixcloudServer(port, account, pro, storage)
            server.Start()
            Console.WriteLine($"Mixcloud API stand-in at {server.BaseAddress} (OAuth at {server.BaseAddress}oauth/), files in {storage}. Enter stops it.")
            ' Without a console to read, it serves until it is ended.
            If Console.ReadLine() Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub

End Module
