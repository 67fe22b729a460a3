' Stand-in for SQL Server (the Optima database): mono SqlServer.exe [port], 127.0.0.1 only.
Module Program

    Sub Main(ByVal args As String())
        Dim pSerwer As New Serwer_TDS(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dane.txt"))
        pSerwer.Start(IIf(args.Length > 0, CInt(args(0)), 1433))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & pSerwer.Port)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
