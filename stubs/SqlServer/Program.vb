' Stand-in for the childcare product's SQL Server, which can't be had here: a small TDS server on
' 127.0.0.1 that runs the stored procedures CDD801A calls over data loaded from an XML file.
Module Program
    ''' <summary>
    ''' Arguments: port, data file, user, password.
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim server As New TdsServer(CInt(args(0)), New Database(args(1)), args(2), args(3))
        server.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
