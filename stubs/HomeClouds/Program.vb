' Stand-ins for the cloud accounts of the Cloud page (YoLink, Hydrawise, Nexia), run from the command line.
' Usage: mono HomeClouds.exe yolink <port> <uaid> <secret> <broker host> <broker port> <Type>=<name>[=<state json>] ...
'        mono HomeClouds.exe hydrawise <port> <user> <password> <controller> <zone>[,<zone>...] [<flow sensor>]
'        mono HomeClouds.exe nexia <port> <user> <password> <house id> <thermostat> <zone>[,<zone>...]
' Each line read from stdin then changes the account as its devices would:
'        yolink: <device id or name> <key>=<json value>     e.g. Door state="open"
'        hydrawise: <flow sensor name> <flow>               e.g. Meter 3.5
'        nexia: <zone or thermostat id or name> <key>=<json value>   e.g. Upstairs temperature=70
Imports Newtonsoft.Json.Linq

Module Program

    Function Main(args As String()) As Integer
        If args.Length < 4 Then
            Console.WriteLine("Usage: HomeClouds yolink|hydrawise|nexia <port> ...")
            Return 1
        End If
        Dim iPort As Integer = CInt(args(1))
        Select Case args(0)
            Case "yolink"
                Dim o As New YoLinkCloud(iPort, args(2), args(3), args(4), CInt(args(5)))
                For Each s As String In args.Skip(6)
                    Dim a() As String = s.Split(New Char() {"="c}, 3)
                    Dim d As YoLinkCloud.Device = o.AddDevice(a(0), a(1), If(a.Length > 2, a(2), "{""state"":""closed"",""battery"":4}"))
                    Console.WriteLine(d.Type & " " & d.Name & ": deviceId " & d.DeviceId & ", UDID " & d.DeviceUDID)
                Next
                Console.WriteLine("YoLink cloud on 127.0.0.1:" & iPort & ", home " & o.HomeId)
                Wait(Sub(sLine)
                         Dim i As Integer = sLine.IndexOf(" "c)
                         Dim j As Integer = sLine.IndexOf("="c)
                         o.Change(sLine.Substring(0, i), sLine.Substring(i + 1, j - i - 1), JToken.Parse(sLine.Substring(j + 1)))
                     End Sub)
            Case "hydrawise"
                Dim o As New HydrawiseCloud(iPort, args(2), args(3))
                Dim iController As Integer = o.AddController(args(4))
                For Each s As String In args(5).Split(","c)
                    Console.WriteLine("zone " & s & ": " & o.AddZone(iController, s))
                Next
                If args.Length > 6 Then Console.WriteLine("sensor " & args(6) & ": " & o.AddSensor(iController, args(6)))
                Console.WriteLine("Hydrawise cloud on 127.0.0.1:" & iPort)
                Wait(Sub(sLine)
                         Dim a() As String = sLine.Split(" "c)
                         o.SetFlow(o.FindId(a(0)), CDbl(a(1)))
                     End Sub)
            Case "nexia"
                Dim o As New NexiaCloud(iPort, args(2), args(3))
                Dim iId As Integer = o.AddThermostat(args(4), args(5), args(6).Split(","c))
                Console.WriteLine("thermostat " & args(5) & ": " & iId & " " & o.Item(iId.ToString).ToString(Newtonsoft.Json.Formatting.None))
                Console.WriteLine("Nexia cloud on 127.0.0.1:" & iPort)
                Wait(Sub(sLine)
                         Dim i As Integer = sLine.IndexOf(" "c)
                         Dim j As Integer = sLine.IndexOf("="c)
                         o.Change(sLine.Substring(0, i), sLine.Substring(i + 1, j - i - 1), JToken.Parse(sLine.Substring(j + 1)))
                     End Sub)
        End Select
        Return 0
    End Function

    ''' <summary>Runs until stopped; each line read from stdin goes to oLine.</summary>
    Private Sub Wait(oLine As Action(Of String))
        Dim s As String = Console.ReadLine()
        While s IsNot Nothing
            Try
                oLine(s)
            Catch ex As Exception
                Console.WriteLine("not understood: " & s & " (" & ex.Message & ")")
            End Try
            s = Console.ReadLine()
        End While
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
