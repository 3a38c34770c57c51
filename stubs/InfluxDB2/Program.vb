' Stand-in for an InfluxDB 2 server, which can't run here: the parts of its HTTP API that VALNEVIA calls
' (write of line protocol, the bucket list and bucket creation, and Flux queries of the one shape the
' plugin sends), answered from the points it was given, kept in memory.
' Usage: mono InfluxDB2.exe <port>
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("Usage: InfluxDB2 <port>")
            Return 1
        End If
        Dim oServer As New InfluxServer(CInt(args(0)))
        oServer.Start()
        Console.WriteLine("InfluxDB 2 stand-in listening on http://127.0.0.1:" & args(0) & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function

End Module
