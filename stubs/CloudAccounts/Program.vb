' Stand-ins for the cloud accounts of the Cloud page (Switchbot, Orbit B-hyve, Abode, Sense, TankUtility, NuHeat, Solcast and a Solar Assistant), run from the command line.
' Usage: mono CloudAccounts.exe switchbot <port> <token> <secret>
'        mono CloudAccounts.exe orbit <port> <ws port> <email> <password>
'        mono CloudAccounts.exe abode <port> <ws port> <user> <password>
'        mono CloudAccounts.exe sense <port> <ws port> <email> <password>
'        mono CloudAccounts.exe tankutility <port> <user> <password>
'        mono CloudAccounts.exe nuheat <port> <email> <password>
'        mono CloudAccounts.exe solcast <port> <resource id> <api key>
'        mono CloudAccounts.exe solarassistant <broker host> <broker port>
' Each line read from stdin afterwards is a command to the account (see Command).
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("Usage: CloudAccounts switchbot|orbit|abode|sense|tankutility|nuheat|solcast <port> ... | solarassistant <host> <port>")
            Return 1
        End If
        Dim o As CloudAccount = Nothing
        CloudAccount.Echo = True
        Select Case args(0)
            Case "switchbot"
                o = New SwitchbotCloud(CInt(args(1)), args(2), args(3))
            Case "orbit"
                o = New OrbitCloud(CInt(args(1)), CInt(args(2)), args(3), args(4))
            Case "abode"
                o = New AbodeCloud(CInt(args(1)), CInt(args(2)), args(3), args(4))
            Case "sense"
                o = New SenseCloud(CInt(args(1)), CInt(args(2)), args(3), args(4))
            Case "tankutility"
                o = New TankUtilityCloud(CInt(args(1)), args(2), args(3))
            Case "nuheat"
                o = New NuHeatCloud(CInt(args(1)), args(2), args(3))
            Case "solcast"
                o = New SolcastCloud(CInt(args(1)), args(2), args(3))
            Case "solarassistant"
                Dim oSolar As New SolarAssistant(args(1), CInt(args(2)))
                Console.WriteLine("solar assistant publishing to " & args(1) & ":" & args(2))
                Dim sLine As String = Console.ReadLine()
                While sLine IsNot Nothing
                    Dim a As String() = sLine.Split(" "c)
                    If a.Length = 3 AndAlso a(0) = "reading" Then oSolar.SetReading(a(1), a(2))
                    sLine = Console.ReadLine()
                End While
                Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Select
        If o Is Nothing Then Return 1
        Console.WriteLine(args(0) & " on " & o.Url & If(o.WsPort > 0, " and " & o.WsUrl, ""))
        Dim s As String = Console.ReadLine()
        While s IsNot Nothing
            Command(o, s)
            s = Console.ReadLine()
        End While
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function

    ''' <summary>
    ''' "finish &lt;device id&gt;" and "connected|disconnected &lt;device id&gt;" for Orbit;
    ''' "door open|closed" and "endsession" for Abode; "watts &lt;device&gt; &lt;w&gt;" for Sense;
    ''' "tank &lt;id&gt; &lt;percent&gt; &lt;temperature&gt;" for TankUtility; "reading &lt;device id&gt;
    ''' &lt;name&gt; &lt;value&gt;" for Switchbot ("reading &lt;name&gt; &lt;value&gt;" for Solar Assistant).
    ''' </summary>
    Private Sub Command(o As CloudAccount, s As String)
        Dim a As String() = s.Split(" "c)
        Try
            Select Case a(0)
                Case "finish"
                    CType(o, OrbitCloud).FinishWatering(a(1))
                Case "connected", "disconnected"
                    CType(o, OrbitCloud).SetConnected(a(1), a(0) = "connected")
                Case "door"
                    CType(o, AbodeCloud).SetDoor(a(1) = "open")
                Case "endsession"
                    CType(o, AbodeCloud).EndSession()
                Case "watts"
                    CType(o, SenseCloud).SetWatts(a(1), CDbl(a(2)))
                Case "tank"
                    CType(o, TankUtilityCloud).Report(a(1), CDbl(a(2)), CDbl(a(3)))
                Case "reading"
                    CType(o, SwitchbotCloud).SetReading(a(1), a(2), Newtonsoft.Json.Linq.JToken.Parse(a(3)))
            End Select
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

End Module
