' Stand-in for apcaccess, the APC UPS daemon's status tool: "apcaccess status" prints the UPS status as "KEY : value" lines.
' The UPS itself is the file apcupsd.status beside the program ("KEY=value" lines that change the status), when there is one.
Imports System.IO

Module Program

    Function Main(args As String()) As Integer
        If args.Length = 0 OrElse args(0) <> "status" Then
            Console.Error.WriteLine("usage: apcaccess status")
            Return 1
        End If
        Dim oStatus As New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("APC", "001,027,0652"),
            New KeyValuePair(Of String, String)("DATE", Now.ToString("yyyy-MM-dd HH:mm:ss zz00")),
            New KeyValuePair(Of String, String)("HOSTNAME", Environment.MachineName),
            New KeyValuePair(Of String, String)("UPSNAME", "ups"),
            New KeyValuePair(Of String, String)("MODEL", "Back-UPS"),
            New KeyValuePair(Of String, String)("STATUS", "ONLINE"),
            New KeyValuePair(Of String, String)("LINEV", "230.0 Volts"),
            New KeyValuePair(Of String, String)("LOADPCT", "10.0 Percent"),
            New KeyValuePair(Of String, String)("BCHARGE", "100.0 Percent"),
            New KeyValuePair(Of String, String)("TIMELEFT", "60.0 Minutes")}
        Dim sFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "apcupsd.status")
        If File.Exists(sFile) Then
            For Each sLine As String In File.ReadAllLines(sFile)
                Dim i As Integer = sLine.IndexOf("="c)
                If i <= 0 Then Continue For
                Dim sKey As String = sLine.Substring(0, i).Trim
                oStatus.RemoveAll(Function(kv) kv.Key = sKey)
                oStatus.Add(New KeyValuePair(Of String, String)(sKey, sLine.Substring(i + 1).Trim))
            Next
        End If
        For Each kv In oStatus
            Console.WriteLine(kv.Key.PadRight(9) & ": " & kv.Value)
        Next
        Return 0
    End Function

End Module
