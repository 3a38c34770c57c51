Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeClouds
Imports VALNEVIA
Imports Xunit

''' <summary>
''' The cloud accounts of the Cloud page whose classes were missing: YoLink (through its broker, a
''' mosquitto started here), Hydrawise and Nexia, set up through the page's postbacks against the
''' stand-ins of stubs/HomeClouds.
''' </summary>
<Collection("Plugin")>
Public Class CloudAccountTests
    Implements IDisposable

    Private ReadOnly F As PluginFixture
    ''' <summary>
    ''' Postback fields that undo what a test set up. xUnit makes a new instance for each test, so
    ''' this list belongs to one test, and Dispose posts it.
    ''' </summary>
    Private ReadOnly lStop As New List(Of String)
    Private oMosquitto As Process
    ''' <summary>
    ''' Set on the first Post and reused for every later postback of the same instance.
    ''' </summary>
    Private sPageId As String

    Public Sub New(fixture As PluginFixture)
        F = fixture
    End Sub

    Private Shared Function FreePort() As Integer
        Dim o As New TcpListener(IPAddress.Loopback, 0)
        o.Start()
        Dim i As Integer = CType(o.LocalEndpoint, IPEndPoint).Port
        o.Stop()
        Return i
    End Function

    ''' <summary>Posts "name=value" fields as the Cloud view does; the answer of the last one.</summary>
    Private Function Post(ParamArray asFields() As String) As String
        ' The Cloud page is loaded once per instance, and the id is taken from its hidden pageId
        ' input.
        If sPageId Is Nothing Then
            Dim sPage As String = CStr(F.Plugin.PluginFunction("PagePreLoad", {"Cloud", ""}))
            sPageId = System.Text.RegularExpressions.Regex.Match(sPage, "id='pageId'><input type='hidden' value='([^']*)'").Groups(1).Value
        End If
        Dim sAnswer As String = ""
        For Each s As String In asFields
            sAnswer = F.Plugin.PostBackProc("Cloud.html", sPageId & s, "", 0)
        Next
        ' Only the last answer is returned; the updatecounts polls below search it for page
        ' commands and markup.
        Return sAnswer
    End Function

    Private Sub Setting(sKey As String, sValue As String)
        F.Hs.SaveINISetting("General", sKey, sValue, MqttAppModule.MQTT_INI_FILE)
    End Sub

    ''' <summary>
    ''' Gives Nothing for a source with no report yet, so a wait condition can test it without
    ''' catching an exception.
    ''' </summary>
    Private Shared Function Payload(sSource As String) As String
        Dim o As MqttReport = Nothing
        If MqttAppModule.MQTTReceiveDictionary.TryGetValue(sSource, o) Then Return o.Payload
        Return Nothing
    End Function

    Private Shared Function Ref(sSource As String) As Integer
        ' Indexes directly, so an unknown source throws KeyNotFoundException.
        Return MqttAppModule.MQTTReceiveDictionary(sSource).Ref
    End Function

    Private Sub Control(sSource As String, dValue As Double)
        F.Plugin.SetIOMulti(New List(Of ControlEvent) From {New ControlEvent(Ref(sSource)) With {.ControlValue = dValue}})
    End Sub

    ''' <summary>Debian's mosquitto on a free port of 127.0.0.1, as YoLink's broker.</summary>
    Private Function StartMosquitto() As Integer
        Dim iPort As Integer = FreePort()
        Dim sConf As String = Path.Combine(F.AppPath, "yolink-mosquitto.conf")
        File.WriteAllText(sConf, "listener " & iPort & " 127.0.0.1" & vbLf & "allow_anonymous true" & vbLf & "persistence false" & vbLf)
        oMosquitto = Process.Start(New ProcessStartInfo("mosquitto", "-c " & sConf) With {.UseShellExecute = False, .RedirectStandardError = True})
        ' The broker counts as started once a TCP connection to its port succeeds. Each refused
        ' attempt returns False, and WaitFor tries again.
        Assert.True(PluginFixture.WaitFor(Function()
                                              Try
                                                  Using o As New TcpClient("127.0.0.1", iPort)
                                                      Return True
                                                  End Using
                                              Catch
                                                  Return False
                                              End Try
                                          End Function), "mosquitto did not start")
        Return iPort
    End Function

    ''' <summary>The accounts a test set up are disconnected on the page again.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The undo fields go out in the order the test added them.
        If lStop.Count > 0 Then Post(lStop.ToArray)
        ' The broker is killed only when this test started one that is still running.
        If oMosquitto IsNot Nothing AndAlso Not oMosquitto.HasExited Then oMosquitto.Kill()
    End Sub

    Private Function YoLinkCloud(Optional sUaid As String = "uaid-7", Optional sSecret As String = "key-7") As YoLinkCloud
        Dim iPort As Integer = FreePort()
        Dim iBroker As Integer = StartMosquitto()
        Setting("YoLinkURL", "http://127.0.0.1:" & iPort)
        Setting("YoLinkMQTTHost", "127.0.0.1")
        Setting("YoLinkMQTTPort", iBroker.ToString)
        ' A new account has no token yet.
        For Each sKey As String In {MqttAppModule.YOLINKACCESS, MqttAppModule.YOLINKREFRESH, MqttAppModule.YOLINKEXPIRES}
            Setting(sKey, "")
        Next
        ' Every test starts from a new client, as the first start with these settings would.
        If MqttAppModule.oYoLink IsNot Nothing Then MqttAppModule.oYoLink.Shutdown()
        ' With oYoLink set to Nothing after Shutdown, no client from an earlier test is left for
        ' the next start.
        MqttAppModule.oYoLink = Nothing
        ' B5=1 is queued so that Dispose disconnects the account after the test.
        lStop.Add("B5=1")
        Return New YoLinkCloud(iPort, sUaid, sSecret, "127.0.0.1", iBroker)
    End Function

    <Fact>
    Public Sub YoLinkAccountSyncsReportsAndTakesControls()
        Using oCloud As YoLinkCloud = YoLinkCloud()
            Dim oLamp As YoLinkCloud.Device = oCloud.AddDevice("Outlet", "Lamp", "{""state"":""closed""}")
            Dim oDoor As YoLinkCloud.Device = oCloud.AddDevice("DoorSensor", "Door", "{""state"":""closed"",""battery"":4}")
            Dim sLamp As String = "YoLink/" & oLamp.DeviceId & "/report:data:state"
            Dim sDoor As String = "YoLink/" & oDoor.DeviceId & "/report:data:state"
            ' B5=0 is the opposite of the queued B5=1. B3 and B4 carry the credentials and B8=1
            ' presses the button, one postback each.
            Post("B5=0", "B3=uaid-7", "B4=key-7", "B8=1")
            ' Each field of a device's report becomes its own source, named by device id, report
            ' and field path.
            Assert.True(PluginFixture.WaitFor(Function() Payload(sLamp) = "closed" AndAlso Payload("YoLink/" & oDoor.DeviceId & "/report:data:battery") = "4"))
            ' YoLinkList maps each device's UDID to its device id.
            Assert.Equal(oDoor.DeviceId, MqttAppModule.YoLinkList(oDoor.DeviceUDID))
            ' The door opens: its report comes through the broker.
            oCloud.Change(oDoor.DeviceId, "state", "open")
            ' The door's open state gives the HomeSeer device the value 1.
            Assert.True(PluginFixture.WaitFor(Function() Payload(sDoor) = "open" AndAlso F.Hs.GetPropertyByRef(Ref(sDoor), HomeSeer.PluginSdk.Devices.EProperty.Value) = 1))
            Control(sLamp, 1)
            ' Control value 1 sets the outlet's state to open in the cloud, and the report of that
            ' change comes back as payload open.
            Assert.True(PluginFixture.WaitFor(Function() CStr(oCloud.State(oLamp.DeviceId)("state")) = "open" AndAlso Payload(sLamp) = "open"))
        End Using
    End Sub

    <Fact>
    Public Sub YoLinkAuthorizationCodeAuthorizesWithoutCredentials()
        Using oCloud As YoLinkCloud = YoLinkCloud("", "")
            Dim oSiren As YoLinkCloud.Device = oCloud.AddDevice("Siren", "Bell", "{""state"":""closed""}")
            ' Without credentials the button sends the browser to the authorization page.
            Post("B5=0", "B3=", "B4=", "B8=1")
            Dim sReply As String = ""
            ' updatecounts is polled until an answer carries a PAGE_newpage command, which is kept
            ' in sReply.
            Assert.True(PluginFixture.WaitFor(Function()
                                                  sReply = Post("updatecounts=1")
                                                  Return sReply.Contains("PAGE_newpage")
                                              End Function))
            ' The authorization URL is built on the configured YoLinkURL.
            Assert.Contains(F.Hs.GetINISetting("General", "YoLinkURL", "", MqttAppModule.MQTT_INI_FILE) & "/oauth/v2/authorization.htm?", sReply)
            Assert.False(MqttAppModule.oYoLink.Authorized)
            ' Its redirect brings the code back to the MQTT page behind two marker characters.
            F.Plugin.PluginFunction("PagePreLoad", {"MQTT", "?Payload=" & Chr(12) & Chr(11) & oCloud.AuthorizationCode()})
            ' Reports start arriving once the code has been taken, and Authorized then confirms
            ' it.
            Assert.True(PluginFixture.WaitFor(Function() Payload("YoLink/" & oSiren.DeviceId & "/report:data:state") = "closed"))
            Assert.True(MqttAppModule.oYoLink.Authorized)
        End Using
    End Sub

    <Fact>
    Public Sub HydrawiseAccountPollsRunsZonesAndDrawsItsChart()
        Dim iPort As Integer = FreePort()
        Using oCloud As New HydrawiseCloud(iPort, "gardener@example.org", "pw-h")
            Dim iController As Integer = oCloud.AddController("Back")
            Dim iLawn As Integer = oCloud.AddZone(iController, "Lawn")
            Dim iMeter As Integer = oCloud.AddSensor(iController, "Meter")
            Setting("HydrawiseURL", "http://127.0.0.1:" & iPort)
            ' A 10 s poll, which the 15 s wait for the flow change below outlasts.
            Setting("HydrawisePollRate", "10000")
            ' f3=1 is queued to stop the account when the test ends.
            lStop.Add("f3=1")
            ' Row 0's name and password go in f00 and f10, and f3=0, the opposite of the queued
            ' f3=1, comes last.
            Post("f00=gardener@example.org", "f10=pw-h", "f3=0")
            Assert.True(PluginFixture.WaitFor(Function() Payload("Hydrawise/Back/Lawn:Schedule") = "Every day at 6:00" AndAlso Payload("Hydrawise/Back/Meter:Flow") = "0"))
            oCloud.SetFlow(iMeter, 2.5)
            Assert.True(PluginFixture.WaitFor(Function() Payload("Hydrawise/Back/Meter:Flow") = "2.5", 15000))
            Control("Hydrawise/Back/Lawn:Run", 10)
            Assert.True(PluginFixture.WaitFor(Function() oCloud.Item(iLawn)("scheduledRuns")("currentRun").HasValues AndAlso Payload("Hydrawise/Back/Lawn:Run") = "10"))
            ' Run 10 reaches the cloud as a current run of duration 600, that is 10 × 60.
            Assert.Equal(600, CInt(oCloud.Item(iLawn)("scheduledRuns")("currentRun")("duration")))
            ' f8=1 asks for the chart. Its div name shows up in a later updatecounts answer, and
            ' plot files are written under html and the plugin name.
            Post("f8=1")
            Assert.True(PluginFixture.WaitFor(Function() Post("updatecounts=1").Contains("HydrawsieChartDiv")))
            Assert.True(Directory.GetFiles(Path.Combine(F.AppPath, "html", PluginFixture.PluginName), "plot*.*").Length > 0)
        End Using
    End Sub

    <Fact>
    Public Sub HydrawiseZeroStopsTheRunAndResumesTheZone()
        Dim iPort As Integer = FreePort()
        Using oCloud As New HydrawiseCloud(iPort, "second@example.org", "pw-2")
            Dim iBeds As Integer = oCloud.AddZone(oCloud.AddController("Front"), "Beds")
            Setting("HydrawiseURL", "http://127.0.0.1:" & iPort)
            lStop.Add("f3=1")
            Post("f00=second@example.org", "f10=pw-2", "f3=0")
            Assert.True(PluginFixture.WaitFor(Function() Payload("Hydrawise/Front/Beds:Run") = "0"))
            Control("Hydrawise/Front/Beds:Run", 5)
            Control("Hydrawise/Front/Beds:Suspend", 3)
            Assert.True(PluginFixture.WaitFor(Function() Payload("Hydrawise/Front/Beds:Run") = "5" AndAlso Payload("Hydrawise/Front/Beds:Suspend") = "3"))
            ' Zero on Run ends the current run and zero on Suspend resumes the zone, as the
            ' emptied currentRun and suspendedUntil in the cloud show.
            Control("Hydrawise/Front/Beds:Run", 0)
            Control("Hydrawise/Front/Beds:Suspend", 0)
            Assert.True(PluginFixture.WaitFor(Function() Payload("Hydrawise/Front/Beds:Run") = "0" AndAlso Payload("Hydrawise/Front/Beds:Suspend") = "0"))
            Assert.False(oCloud.Item(iBeds)("scheduledRuns")("currentRun").HasValues)
            Assert.False(oCloud.Item(iBeds)("status")("suspendedUntil").HasValues)
        End Using
    End Sub

    ''' <summary>The Hydrawise passwords the INI keeps, decrypted and ";"-joined.</summary>
    Private Function HydrawisePasswords() As String
        ' Each ';'-separated entry is decrypted on its own with the key MQTT and the results are
        ' rejoined, so the checks see plain passwords in row order.
        Return String.Join(";", F.Hs.GetINISetting("General", MqttAppModule.HYDRAWISEPASSWORD, "", MqttAppModule.MQTT_INI_FILE).Split(";"c).Select(Function(s) hsCommon.DeCryptVBS(s, "MQTT")))
    End Function

    Private Function HydrawiseNames() As String
        Return F.Hs.GetINISetting("General", MqttAppModule.HYDRAWISEUSERNAME, "", MqttAppModule.MQTT_INI_FILE)
    End Function

    <Fact>
    Public Sub HydrawisePasswordEditKeepsTheLaterPasswords()
        ' Row 1 is cleared before row 0 at the end, so the first clear cannot shift the other
        ' row's index.
        lStop.AddRange({"f01=", "f00="})
        ' f3=1 comes first, so the accounts are never started. The last field edits row 0's
        ' password after row 1's has been added.
        Post("f3=1", "f00=one@example.org", "f10=pw-1", "f01=two@example.org", "f11=pw-2", "f10=pw-1b")
        ' Waits until the edited password is saved, then checks that row 1 still has pw-2.
        Assert.True(PluginFixture.WaitFor(Function() HydrawisePasswords().StartsWith("pw-1b")))
        Assert.Equal("pw-1b;pw-2", HydrawisePasswords())
    End Sub

    <Fact>
    Public Sub HydrawiseClearedAccountLeavesTheLaterPasswordsWithTheirNames()
        lStop.AddRange({"f01=", "f00="})
        ' Three rows are set, then row 1's name is cleared.
        Post("f3=1", "f00=one@example.org", "f10=pw-1", "f01=two@example.org", "f11=pw-2", "f02=three@example.org", "f12=pw-3", "f01=")
        Assert.True(PluginFixture.WaitFor(Function() HydrawiseNames() = "one@example.org;three@example.org"))
        Assert.Equal({"pw-1", "pw-3"}, MqttAppModule.gArrHydrawisePassword)
        Assert.Equal("pw-1;pw-3", HydrawisePasswords())
    End Sub

    <Fact>
    Public Sub HydrawiseClearedAccountStopsPolling()
        Dim iPort As Integer = FreePort()
        Using oCloud As New HydrawiseCloud(iPort, "gardener@example.org", "pw-h")
            oCloud.AddZone(oCloud.AddController("Side"), "Hedge")
            Setting("HydrawiseURL", "http://127.0.0.1:" & iPort)
            Setting("HydrawisePollRate", "10000")
            lStop.AddRange({"f3=1", "f00="})
            Post("f3=1", "f00=other@example.org", "f10=pw-o", "f01=gardener@example.org", "f11=pw-h", "f3=0")
            Assert.True(PluginFixture.WaitFor(Function() Payload("Hydrawise/Side/Hedge:Run") = "0"))
            Post("f01=")
            ' The second account's client asked the cloud every 10 s; once cleared it asks no more.
            Assert.True(PluginFixture.WaitFor(Function() HydrawiseNames() = "other@example.org"))
            ' A one-second pause lets a query already under way land before counting starts.
            Threading.Thread.Sleep(1000)
            Dim Queries = Function() oCloud.Received.Where(Function(o) o.Path = "/graph").Count
            Dim iQueries As Integer = Queries()
            ' 12 s is longer than the 10 s poll, so a client still polling would add at least one
            ' query.
            Threading.Thread.Sleep(12000)
            Assert.Equal(iQueries, Queries())
        End Using
    End Sub

    <Fact>
    Public Sub NexiaAccountPollsAndSetsThermostat()
        Dim iPort As Integer = FreePort()
        Using oCloud As New NexiaCloud(iPort, "home@example.org", "pw-n")
            ' AddThermostat returns the id that names the thermostat's sources; a zone adds its
            ' own id after a slash.
            Dim sThermostat As String = "Nexia/" & oCloud.AddThermostat("4242", "Hall", "Upstairs")
            Dim sZone As String = sThermostat & "/" & CStr(oCloud.Item("Upstairs")("id"))
            Setting("NexiaURL", "http://127.0.0.1:" & iPort)
            lStop.Add("h3=1")
            ' Name, password, thermostat id 4242, h5=0, a 10 s poll and h3=0, the opposite of the
            ' queued h3=1, in that order.
            Post("h0=home@example.org", "h1=pw-n", "h4=4242", "h5=0", "h2=10000", "h3=0")
            Assert.True(PluginFixture.WaitFor(Function() Payload(sZone & ":Temperature") = "72" AndAlso Payload(sZone & ":Mode") = "AUTO" AndAlso Payload(sThermostat & ":FanMode") = "auto"))
            oCloud.Change("Upstairs", "temperature", 70)
            ' 15 s allows one 10 s poll to bring in the new temperature.
            Assert.True(PluginFixture.WaitFor(Function() Payload(sZone & ":Temperature") = "70", 15000))
            Control(sZone & ":HeatSetpoint", 66)
            ' The list's value 2 is the zone's third mode.
            Control(sZone & ":Mode", 2)
            Assert.True(PluginFixture.WaitFor(Function() CInt(oCloud.Item("Upstairs")("heating_setpoint")) = 66 AndAlso CStr(oCloud.Item("Upstairs")("current_zone_mode")) = "HEAT"))
            ' Setting the heat setpoint leaves the cooling setpoint at 76.
            Assert.Equal(76, CInt(oCloud.Item("Upstairs")("cooling_setpoint")))
            ' The payloads show the setpoint as 66 and the mode by its name, HEAT.
            Assert.True(PluginFixture.WaitFor(Function() Payload(sZone & ":HeatSetpoint") = "66" AndAlso Payload(sZone & ":Mode") = "HEAT"))
        End Using
    End Sub

End Class
