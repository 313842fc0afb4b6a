' Stand-in for SQL Server: starts the TDS listener (TdsServer.vb) on 127.0.0.1.

Module Program

    ''' <summary>
    ''' Arguments: the port, and the folder whose NAME.db files are the databases. Runs until it
    ''' is stopped.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: mono SystemInfoReporter.Stubs.SqlServer.exe PORT FOLDER")
            Return 2
        End If
        Dim server As New TdsServer(Convert.ToInt32(args(0)), args(1))
        server.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & server.Port & " over " & args(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function

End Module
