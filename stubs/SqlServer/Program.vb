' Stands in for Microsoft SQL Server: mono SqlServerStandIn.exe --port 14330 --db file.sqlite [--init script.sql ...]
Module Program
    Sub Main(args As String())
        Dim port = 14330, db = ":memory:", init As New List(Of String)
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--db" : db = args(i + 1)
                Case "--init" : init.Add(args(i + 1))
            End Select
        Next
        Dim s As New SqlServerStandIn()
        s.Start(port, db, init.ToArray())
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{s.Port}, database {db}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
