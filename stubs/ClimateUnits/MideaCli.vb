' Stand-in for midea-beautiful-air-cli, the command-line tool for Midea air conditioners (cloud discovery and LAN
' status/set): "discover --account A --password P [--address IP] --credentials", "status --ip IP --token T --key K",
' "set --ip IP --token T --key K --<option> <value>".
' The units are the lines of a state file ("addr=...;token=...;..."); discovering an address finds the unit there.
Imports System.IO
Imports System.Globalization

Public Module MideaCli

    Private ReadOnly asOptions() As String = {"running", "mode", "target-temperature", "fan-speed", "comfort-sleep", "eco-mode", "purifier"}
    Private ReadOnly asStatus() As String = {"running", "mode", "target", "fan", "sleep", "eco", "purify"}

    ''' <summary>Prints each unit as a block: a heading line, then "name = value" lines. Returns the exit code.</summary>
    Public Function Run(sStateFile As String, args As String()) As Integer
        Dim oArgs As New Dictionary(Of String, String)
        For i As Integer = 1 To args.Length - 1
            If args(i).StartsWith("--") Then oArgs(args(i).Substring(2)) = If(i + 1 < args.Length AndAlso Not args(i + 1).StartsWith("--"), args(i + 1), "")
        Next
        Dim oUnits As List(Of Dictionary(Of String, String)) = Load(sStateFile)
        Dim sIp As String = ""
        Select Case If(args.Length > 0, args(0), "")
            Case "discover"
                ' Any non-empty account and password pass here; the real tool signs in to the
                ' Midea cloud, so wrong credentials fail there.
                If Not oArgs.ContainsKey("account") OrElse oArgs("account") = "" OrElse Not oArgs.ContainsKey("password") OrElse oArgs("password") = "" Then Return Fail("account and password are required")
                ' A unit only comes into being once its address is given with --address; the real
                ' tool finds units on the network without one.
                If oArgs.TryGetValue("address", sIp) AndAlso Not oUnits.Any(Function(u) u("addr") = sIp) Then
                    Dim oRandom As New Random
                    ' Token and key are random hex made here rather than fetched from the cloud,
                    ' and the indoor and outdoor temperatures stay fixed because no option writes
                    ' them.
                    oUnits.Add(New Dictionary(Of String, String) From {
                        {"id", oRandom.Next(100000000, 999999999).ToString}, {"addr", sIp}, {"model", "Air conditioner"}, {"name", "Portable AC"},
                        {"token", Hex(oRandom, 64)}, {"key", Hex(oRandom, 32)}, {"running", "False"}, {"mode", "2"}, {"target", "24.0"},
                        {"fan", "102"}, {"sleep", "False"}, {"eco", "False"}, {"purify", "False"}, {"indoor", "26.5"}, {"outdoor", "30.0"}, {"F", "False"}})
                    Save(sStateFile, oUnits)
                End If
                For Each u In oUnits.Where(Function(x) sIp = "" OrElse x("addr") = sIp)
                    Print(u, True)
                Next
                Return 0
            Case "status", "set"
                Dim u = oUnits.FirstOrDefault(Function(x) oArgs.ContainsKey("ip") AndAlso x("addr") = oArgs("ip"))
                If u Is Nothing Then Return Fail("no unit at " & If(oArgs.ContainsKey("ip"), oArgs("ip"), "?"))
                If Not oArgs.ContainsKey("token") OrElse oArgs("token") <> u("token") OrElse Not oArgs.ContainsKey("key") OrElse oArgs("key") <> u("key") Then Return Fail("authentication failed")
                If args(0) = "set" Then
                    Dim iSet As Integer = 0
                    For i As Integer = 0 To asOptions.Length - 1
                        Dim sValue As String = ""
                        If Not oArgs.TryGetValue(asOptions(i), sValue) Then Continue For
                        Dim dValue As Double
                        Dim bFlag As Boolean = sValue = "1" OrElse sValue.ToLower = "true"
                        If asStatus(i) = "mode" Then
                            If Not Double.TryParse(sValue, NumberStyles.Float, CultureInfo.InvariantCulture, dValue) OrElse dValue < 1 OrElse dValue > 5 Then Return Fail("mode must be 1 to 5")
                            u("mode") = CInt(dValue).ToString
                        ElseIf asStatus(i) = "target" Then
                            If Not Double.TryParse(sValue, NumberStyles.Float, CultureInfo.InvariantCulture, dValue) OrElse dValue < 16 OrElse dValue > 31 Then Return Fail("target-temperature must be 16 to 31")
                            u("target") = (Math.Round(dValue * 2) / 2).ToString("0.0", CultureInfo.InvariantCulture)
                        ElseIf asStatus(i) = "fan" Then
                            If Not Double.TryParse(sValue, NumberStyles.Float, CultureInfo.InvariantCulture, dValue) OrElse dValue < 0 OrElse dValue > 102 Then Return Fail("fan-speed must be 0 to 102")
                            u("fan") = CInt(dValue).ToString
                        Else
                            If Not bFlag AndAlso sValue <> "0" AndAlso sValue.ToLower <> "false" Then Return Fail(asOptions(i) & " must be 0 or 1")
                            u(asStatus(i)) = If(bFlag, "True", "False")
                        End If
                        iSet += 1
                    Next
                    If iSet = 0 Then Return Fail("nothing to set")
                    Save(sStateFile, oUnits)
                End If
                Print(u, False)
                Return 0
        End Select
        Return Fail("usage: discover | status | set")
    End Function

    Private Function Fail(sText As String) As Integer
        Console.Error.WriteLine(sText)
        Return 1
    End Function

    Private Function Hex(oRandom As Random, iDigits As Integer) As String
        Return String.Concat(Enumerable.Range(0, iDigits).Select(Function(i) "0123456789ABCDEF"(oRandom.Next(16))))
    End Function

    Private Sub Print(u As Dictionary(Of String, String), bCredentials As Boolean)
        Console.WriteLine("id " & u("id"))
        For Each kv In u
            If bCredentials OrElse (kv.Key <> "token" AndAlso kv.Key <> "key") Then Console.WriteLine("  " & kv.Key & " = " & kv.Value)
        Next
    End Sub

    Private Function Load(sStateFile As String) As List(Of Dictionary(Of String, String))
        Dim oUnits As New List(Of Dictionary(Of String, String))
        If File.Exists(sStateFile) Then
            For Each sLine As String In File.ReadAllLines(sStateFile)
                If sLine.Trim = "" Then Continue For
                oUnits.Add(sLine.Split(";"c).Select(Function(p) p.Split({"="c}, 2)).ToDictionary(Function(p) p(0), Function(p) p(1)))
            Next
        End If
        Return oUnits
    End Function

    Private Sub Save(sStateFile As String, oUnits As List(Of Dictionary(Of String, String)))
        File.WriteAllLines(sStateFile, oUnits.Select(Function(u) String.Join(";", u.Select(Function(kv) kv.Key & "=" & kv.Value))))
    End Sub

End Module
