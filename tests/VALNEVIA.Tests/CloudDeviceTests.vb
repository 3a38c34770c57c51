Imports System.Net
Imports System.Net.Sockets
Imports CloudAccounts
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports VALNEVIA
Imports Xunit

''' <summary>
''' The cloud accounts of the Cloud page (Switchbot, Orbit B-hyve, Abode, Sense, TankUtility, NuHeat,
''' Solcast and Solar Assistant), set up through the page's postbacks against the stand-ins of
''' stubs/CloudAccounts, whose URLs the INI settings point at.
''' </summary>
<Collection("Plugin")>
Public Class CloudDeviceTests

    Private ReadOnly F As PluginFixture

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

    Private Sub Setting(sKey As String, sValue As String)
        F.Hs.SaveINISetting("General", sKey, sValue, MqttAppModule.MQTT_INI_FILE)
    End Sub

    ''' <summary>Posts "name=value" pairs as the Cloud view does, with the page id of a fresh page.</summary>
    Private Sub Post(ParamArray asFields() As String)
        Dim sPage As String = CStr(F.Plugin.PluginFunction("PagePreLoad", {"Cloud", ""}))
        Dim sId As String = System.Text.RegularExpressions.Regex.Match(sPage, "id='pageId'><input type='hidden' value='([^']*)'").Groups(1).Value
        For Each s As String In asFields
            F.Plugin.PostBackProc("Cloud.html", sId & s, "", 0)
        Next
    End Sub

    Private Shared Function Payload(sSource As String) As String
        Dim o As MqttReport = Nothing
        If MqttAppModule.MQTTReceiveDictionary.TryGetValue(sSource, o) Then Return o.Payload
        Return Nothing
    End Function

    Private Shared Function Ref(sSource As String) As Integer
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.ContainsKey(sSource) AndAlso MqttAppModule.MQTTReceiveDictionary(sSource).Ref > 0, 20000), sSource)
        Return MqttAppModule.MQTTReceiveDictionary(sSource).Ref
    End Function

    Private Function Value(sSource As String) As Double
        Return CDbl(F.Hs.GetPropertyByRef(Ref(sSource), EProperty.Value))
    End Function

    ''' <summary>A click on a feature's control, as HS sends it (label of the control at that value).</summary>
    Private Sub Control(sSource As String, dValue As Double)
        Dim iRef As Integer = Ref(sSource)
        Dim oStatus As StatusControl = F.Hs.GetStatusControlForValue(iRef, dValue)
        F.Plugin.SetIOMulti(New List(Of ControlEvent) From {New ControlEvent(iRef) With {.ControlValue = dValue, .Label = If(oStatus Is Nothing, "", oStatus.Label)}})
    End Sub

    <Fact>
    Public Sub SwitchbotDevicesPollAndSignedCommands()
        Using oCloud As New SwitchbotCloud(FreePort(), "tok-1", "sec-1")
            Setting("SwitchbotURL", oCloud.Url & "/v1.1/")
            ' The page's floor is 100 s a poll; a short rate lets the first poll come at once.
            MqttAppModule.gSwitchbotPollrate = 1000
            ' A start on a day whose request limit was reached reads no device list, and still connects.
            Setting("SwitchbotRequestLimit", "True")
            Setting("SwitchBotDay", CStr(Now.Day))
            Post("O0=tok-1", "O1=sec-1", "O5=0")
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.oSwitchbot IsNot Nothing, 10000), "not connected at the limit")
            Post("O5=1")
            Setting("SwitchbotRequestLimit", "False")
            Post("O5=0")
            Try
                Assert.True(PluginFixture.WaitFor(Function() Payload("Switchbot/" & SwitchbotCloud.METER & "/Meter:temperature") = "21.4", 20000))
                Control("Switchbot/" & SwitchbotCloud.PLUG & "/Plug Mini (US):power", 1)
                Assert.True(PluginFixture.WaitFor(Function() CStr(oCloud.Status(SwitchbotCloud.PLUG)("power")) = "on"))
                ' The lights report kelvin, shown as a percentage of 2700..6500 K, and a percentage set goes out in kelvin.
                Dim sCeiling As String = "Switchbot/" & SwitchbotCloud.CEILING & "/Ceiling Light:colorTemperature"
                Dim sBulb As String = "Switchbot/" & SwitchbotCloud.BULB & "/Color Bulb:colorTemperature"
                Assert.True(PluginFixture.WaitFor(Function() Value(sCeiling) = 50 AndAlso Value(sBulb) = 25, 20000), "color temperature " & Value(sCeiling) & "/" & Value(sBulb))
                Control(sCeiling, 75)
                Assert.True(PluginFixture.WaitFor(Function() CInt(oCloud.Status(SwitchbotCloud.CEILING)("colorTemperature")) = 5550), "ceiling light at " & CStr(oCloud.Status(SwitchbotCloud.CEILING)("colorTemperature")))
                ' The curtain moves to the slider's position, and the strip light turns on.
                Control("Switchbot/" & SwitchbotCloud.CURTAIN & "/Curtain:slidePosition", 40)
                Assert.True(PluginFixture.WaitFor(Function() CInt(oCloud.Status(SwitchbotCloud.CURTAIN)("slidePosition")) = 40), "curtain did not move")
                Control("Switchbot/" & SwitchbotCloud.STRIP & "/Strip Light:power", 1)
                Assert.True(PluginFixture.WaitFor(Function() CStr(oCloud.Status(SwitchbotCloud.STRIP)("power")) = "on"), "strip light did not turn on")
                ' The lock's unlocked button sends the cloud's unlock command.
                Control("Switchbot/" & SwitchbotCloud.LOCK & "/Lock:lockState", 1)
                Assert.True(PluginFixture.WaitFor(Function() CStr(oCloud.Status(SwitchbotCloud.LOCK)("lockState")) = "unlocked"), "lock did not unlock")
                ' The minimum set hides the lock's calibrate though the Hub 2 before it has no attribute list.
                Dim sCalibrate As String = "Switchbot/" & SwitchbotCloud.LOCK & "/Lock:calibrate"
                Ref(sCalibrate)
                Post("O4=0")
                Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary(sCalibrate).Ref = -1, 10000), "lock calibrate not hidden")
            Finally
                Post("O4=1", "O5=1")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub OrbitPanelsZonesProgramsAndEvents()
        Using oCloud As New OrbitCloud(FreePort(), FreePort(), "o@example.org", "pw")
            Setting("OrbitURL", oCloud.Url)
            Setting("OrbitWSURL", oCloud.WsUrl & OrbitCloud.EVENTS_PATH)
            Post("d0=o@example.org", "d1=pw", "d3=0")
            Try
                ' Run mode goes out on the event socket once the socket has sent its session token
                ' (the cloud drops commands before it); the second timer's features are "Panel1".
                Ref("Orbit/1/Panel1:Run Mode")
                Assert.True(PluginFixture.WaitFor(Function() oCloud.Received.Any(Function(s) s.Contains("""app_connection"""))))
                Control("Orbit/1/Panel1:Run Mode", 0)
                Assert.True(PluginFixture.WaitFor(Function() Payload("Orbit/1/Panel1:Run Mode") = "off"))
                Assert.Equal("off", CStr(oCloud.Device(OrbitCloud.BACK)("status")("run_mode")))

                ' Zone names with "/" are keyed sanitised, and events find them by the same key.
                Control("Orbit/0/Beds-Roses:Zone2:Manual", 5)
                Assert.True(PluginFixture.WaitFor(Function() Payload("Orbit/0/Beds-Roses:Zone2:Zone Status") = "watering_in_progress"))

                ' Watering complete walks the zones of the timer it names (three here, two on the first).
                Control("Orbit/1/Drip:Zone3:Manual", 2)
                Assert.True(PluginFixture.WaitFor(Function() Payload("Orbit/1/Drip:Zone3:Zone Status") = "watering_in_progress"))
                oCloud.FinishWatering(OrbitCloud.BACK)
                Assert.True(PluginFixture.WaitFor(Function() Payload("Orbit/1/Drip:Zone3:Zone Status") = "watering_complete"))

                ' A program whose first members are null still goes out as valid JSON.
                Control("Orbit/0/Panel:Morning", 0)
                Assert.True(PluginFixture.WaitFor(Function() Not CBool(oCloud.Program("Morning")("enabled"))))
            Finally
                Post("d3=1")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub OrbitMonitorRestartLeavesOneEventSocket()
        Using oCloud As New OrbitCloud(FreePort(), FreePort(), "o@example.org", "pw")
            Setting("OrbitURL", oCloud.Url)
            Setting("OrbitWSURL", oCloud.WsUrl & OrbitCloud.EVENTS_PATH)
            Post("d0=o@example.org", "d1=pw", "d3=0")
            Try
                Dim Opened = Function() oCloud.Received.Where(Function(s) s = "WS open " & OrbitCloud.EVENTS_PATH).Count
                Ref("Orbit/0/Panel:Monitor")
                ' The client opens its socket before its constructor returns and it becomes oOrbit.
                Assert.True(PluginFixture.WaitFor(Function() Opened() = 1 AndAlso MqttAppModule.oOrbit IsNot Nothing))
                Control("Orbit/0/Panel:Monitor", 0)
                ' The new instance opens its socket; the old one's 25 s ping must not open another.
                Threading.Thread.Sleep(30000)
                Assert.Equal(2, Opened())
            Finally
                Post("d3=1")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AbodePanelModeLockAndSessionRenewal()
        Using oCloud As New AbodeCloud(FreePort(), FreePort(), "a@example.org", "pw")
            Setting("AbodeURL", oCloud.Url)
            Setting("AbodeWSURL", oCloud.WsUrl & AbodeCloud.SOCKET_PATH & "?EIO=3&transport=websocket")
            Post("Q0=a@example.org", "Q1=pw", "Q2=0")
            Try
                ' The mode's buttons are set just after its feature gets its ref.
                Dim iMode As Integer = Ref("Abode/Panel:Area1 Mode")
                Assert.True(PluginFixture.WaitFor(Function() If(F.Hs.GetStatusControlForValue(iMode, 1)?.Label, "") = "away"))
                Assert.True(PluginFixture.WaitFor(Function() oCloud.Clients(AbodeCloud.SOCKET_PATH) > 0))
                Control("Abode/Panel:Area1 Mode", 1)
                Assert.True(PluginFixture.WaitFor(Function() Payload("Abode/Panel:Area1 Mode") = "Armed - Away"))
                Assert.Equal("away", oCloud.Mode(1))
                Control("Abode/ZW^00000002:open", 0)
                Assert.True(PluginFixture.WaitFor(Function() Payload("Abode/ZW^00000002:open") = "LockOpen"))

                ' The motion sensor's states are listed once.
                Assert.Equal(2, MqttAppModule.MQTTReceiveDictionary("Abode/RF^00000003:event_type").GetVGP.Count)

                ' A session the cloud has ended is logged in again, and events come in again on a
                ' new socket; the old one may still count among the clients while it closes.
                Dim Opened = Function() oCloud.Received.Where(Function(s) s = "WS open " & AbodeCloud.SOCKET_PATH).Count
                Dim iOpened As Integer = Opened()
                oCloud.EndSession()
                Assert.True(PluginFixture.WaitFor(Function() oCloud.Logins = 2 AndAlso Opened() > iOpened, 20000))
                oCloud.SetDoor(True)
                Assert.True(PluginFixture.WaitFor(Function() Payload("Abode/RF^00000001:event_type") = "Open"))
            Finally
                Post("Q2=1")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AbodeLogsInWithAQuoteAndBackslashInThePassword()
        Using oCloud As New AbodeCloud(FreePort(), FreePort(), "a@example.org", "p""w\1")
            Setting("AbodeURL", oCloud.Url)
            Setting("AbodeWSURL", oCloud.WsUrl & AbodeCloud.SOCKET_PATH & "?EIO=3&transport=websocket")
            Post("Q0=a@example.org", "Q1=p""w\1", "Q2=0")
            Try
                Assert.True(PluginFixture.WaitFor(Function() oCloud.Logins = 1, 20000))
            Finally
                Post("Q2=1")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SenseRealtimeWatts()
        Using oCloud As New SenseCloud(FreePort(), FreePort(), "s@example.org", "pw")
            Setting("SenseURL", oCloud.Url)
            Setting("SenseRealtimeURL", oCloud.WsUrl)
            Post("M2=10", "M0=s@example.org", "M1=pw", "M3=0")
            Try
                Assert.True(PluginFixture.WaitFor(Function() Payload("sense/realtime/" & SenseCloud.MONITOR & ":Fridge Watts") = "120.5", 30000))
                Assert.Equal("205.75", Payload("sense/realtime/" & SenseCloud.MONITOR & ":Total Watts"))
            Finally
                Post("M3=1")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TankUtilityTankLevels()
        Using oCloud As New TankUtilityCloud(FreePort(), "t@example.org", "pw")
            Setting("TankUtilityURL", oCloud.Url & "/api")
            Post("P0=t@example.org", "P1=pw", "P3=0")
            Try
                Assert.True(PluginFixture.WaitFor(Function() Payload("TankUtility/" & TankUtilityCloud.TANK2 & ":lastReading-tank-percent") = "31", 20000))
                Assert.Equal("312.5", Payload("TankUtility/" & TankUtilityCloud.TANK1 & ":lastReading-tank"))
            Finally
                Post("P3=1")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub NuHeatThermostatsAndSetpoint()
        Using oCloud As New NuHeatCloud(FreePort(), "n@example.org", "pw")
            Setting("NuHeatURL", oCloud.Url & "/api")
            Post("c2=10", "c4=" & NuHeatCloud.BATH & ";" & NuHeatCloud.KITCHEN, "c0=n@example.org", "c1=pw", "c3=0")
            Try
                Dim sPre As String = "NuHeat/" & NuHeatCloud.BATH & ":"
                Assert.True(PluginFixture.WaitFor(Function() Payload(sPre & "Temperature") = "2150", 30000))
                ' 25 °C is 77 °F; the cloud takes hundredths of a degree Celsius.
                Control(sPre & "SetPointTemp", If(MqttAppModule.gGlobalTempScaleF, 77, 25))
                Assert.True(PluginFixture.WaitFor(Function() CInt(oCloud.Thermostat(NuHeatCloud.BATH)("SetPointTemp")) = 2500 AndAlso CInt(oCloud.Thermostat(NuHeatCloud.BATH)("ScheduleMode")) = 2))
                ' The schedule mode's three graphics are there once each.
                Dim lGraphics = CType(F.Hs.GetPropertyByRef(Ref(sPre & "ScheduleMode"), EProperty.StatusGraphics), List(Of StatusGraphic))
                Assert.Equal(3, lGraphics.Count)
            Finally
                Post("c3=1")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SolcastForecastAndSolarAssistantMessages()
        Dim iBroker As Integer = FreePort()
        Using oMosquitto As Process = Process.Start(New ProcessStartInfo("mosquitto", "-p " & iBroker) With {.UseShellExecute = False, .RedirectStandardError = True})
            Try
                Threading.Thread.Sleep(500)
                Using oSolar As New SolarAssistant("127.0.0.1", iBroker), oCloud As New SolcastCloud(FreePort(), "site-1", "key-1")
                    Setting("SolcastURL", oCloud.Url & "/rooftop_sites/~1/forecasts?format=json&api_key=~2")
                    Setting("SolarMQTTPort", iBroker.ToString)
                    Post("e1=127.0.0.1", "e3=key-1", "e0=site-1")
                    Assert.True(PluginFixture.WaitFor(Function() Payload("solar_assistant/battery_1/state_of_charge/state") = "87", 30000))
                    ' The eight periods add up to the next 24 hours of the forecast.
                    Dim asPeriods As String() = {"Early morning", "Late morning", "Early afternoon", "Late afternoon", "Early evening", "Late evening", "Early night", "Last night"}
                    Assert.True(PluginFixture.WaitFor(Function() oCloud.Received.Any(Function(s) s.StartsWith("GET /rooftop_sites/site-1/")) AndAlso
                                                          asPeriods.All(Function(s) IsNumeric(Payload("Solcast:" & s))), 45000))
                    Dim dExpected As Double = 0
                    Dim dEnd As DateTime = DateTime.UtcNow.Date.AddHours(DateTime.UtcNow.Hour).AddMinutes(If(DateTime.UtcNow.Minute < 30, 30, 60))
                    For i As Integer = 0 To 47
                        dExpected += oCloud.Estimate(dEnd.AddMinutes(30 * i))
                    Next
                    Assert.Equal(dExpected, asPeriods.Sum(Function(s) CDbl(Payload("Solcast:" & s))), 2)
                End Using
            Finally
                Post("e2=1")
                oMosquitto.Kill()
            End Try
        End Using
    End Sub

End Class
