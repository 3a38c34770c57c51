Imports System.Net
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports MqttDevices
Imports VALNEVIA
Imports Xunit

''' <summary>
''' Devices found over MQTT with auto device creation on (set as the MQTT page's General tab does):
''' the stand-ins of stubs/MqttDevices announce themselves on the internal broker, the plugin makes
''' their devices, and a control in HomeSeer reaches the stand-in, whose next state shows it.
''' </summary>
<Collection("Plugin")>
Public Class DiscoveryTests
    Implements IDisposable

    Private ReadOnly F As PluginFixture
    Private ReadOnly lDevices As New List(Of MqttDevice)

    Public Sub New(fixture As PluginFixture)
        F = fixture
        ' xUnit builds a new instance of this class for every test, so auto creation is switched
        ' on before each one. Tests that switch it off must switch it back on themselves.
        AutoCreation("true")
        ' The devices announce themselves once, so the plugin must be listening first.
        Dim oProbe As New MQTTnet.Client.ClientSetup("127.0.0.1", 1883, False, Nothing, Nothing, System.Security.Authentication.SslProtocols.None, MQTTnet.Formatter.MqttProtocolVersion.V311, Nothing)
        ' A new GUID per instance makes each probe topic unique, so a key left in the receive
        ' dictionary by an earlier test can't satisfy this wait. The client id is the same text
        ' with the slash removed.
        Dim sProbe As String = "discoverytests/" & Guid.NewGuid.ToString("N")
        oProbe.Connect(sProbe.Replace("/", ""), "", "", False, 0, False, "", "", True, 60)
        ' The probe publishes again on every check rather than once. A message sent before the
        ' plugin has subscribed would be lost, so the wait only ends once one of them has reached
        ' the receive dictionary.
        Assert.True(PluginFixture.WaitFor(Function()
                                              oProbe.Publish(sProbe, "1", 0, False)
                                              Return MqttAppModule.MQTTReceiveDictionary.ContainsKey(sProbe)
                                          End Function, 20000), "the plugin does not receive")
        oProbe.Disconnect()
    End Sub

    ''' <summary>
    ''' Every device registered through Add is disposed after each test. Devices created without Add
    ''' stay connected for the rest of the collection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each o As MqttDevice In lDevices
            o.Dispose()
        Next
    End Sub

    ''' <summary>A control of the MQTT page, posted as the browser does.</summary>
    Private Sub Post(sControl As String, sValue As String)
        ' The page is rendered first because each postback must start with the page id found in
        ' its HTML.
        Dim sHtml As String = CStr(F.Plugin.PluginFunction("PagePreLoad", {"MQTT", ""}))
        ' The regular expression takes the value of the hidden input that follows id='pageId'. For
        ' example, a page id of p1 and a control of EnableAutoDeviceCreation give the posted data
        ' "p1EnableAutoDeviceCreation=true".
        Dim sId As String = System.Text.RegularExpressions.Regex.Match(sHtml, "id='pageId'><input type='hidden' value='([^']*)'").Groups(1).Value
        F.Plugin.PostBackProc("MQTT.html", sId & sControl & "=" & sValue, "", 0)
    End Sub

    ''' <summary>The General tab's "Auto-create Recognized Topics" checkbox.</summary>
    Private Sub AutoCreation(sChecked As String)
        Post("EnableAutoDeviceCreation", sChecked)
        ' The post is not assumed to take effect at once: the global flag is waited on until it
        ' equals the requested state, with "true" giving True and anything else giving False.
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.gEnableAutoDeviceCreation = (sChecked = "true")))
    End Sub

    ''' <summary>
    ''' Generic so the caller keeps the device's own type, for example ShellyGen1 with its On and
    ''' Brightness, while the list holds it only for disposal.
    ''' </summary>
    Private Function Add(Of T As MqttDevice)(o As T) As T
        lDevices.Add(o)
        Return o
    End Function

    ''' <summary>An address on 127.0.0.1 with a free port, for a device's HTTP API.</summary>
    Private Shared Function FreeAddress() As String
        ' Port 0 lets the operating system pick an unused port. The listener is stopped straight
        ' away so the device can bind that port itself.
        Dim oListener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Dim iPort As Integer = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
        Return "127.0.0.1:" & iPort
    End Function

    ''' <summary>The device of a receive key, once it has one.</summary>
    Private Function Ref(sSource As String) As Integer
        Dim o As MqttReport = Nothing
        ' A receive entry can exist before it has a device. Its Ref stays at -1 while it has none,
        ' as the auto-creation test checks, so only a ref above zero ends the wait.
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.TryGetValue(sSource, o) AndAlso o.Ref > 0), sSource & " has no device")
        Return o.Ref
    End Function

    Private Sub ExpectValue(sSource As String, dValue As Double)
        Dim iRef As Integer = Ref(sSource)
        ' The wait's result is ignored on purpose. The following Assert.Equal then fails with both
        ' the expected value and the actual one instead of a bare timeout.
        PluginFixture.WaitFor(Function() CDbl(F.Hs.GetPropertyByRef(iRef, EProperty.Value)) = dValue)
        Assert.Equal(dValue, CDbl(F.Hs.GetPropertyByRef(iRef, EProperty.Value)))
    End Sub

    ''' <summary>
    ''' A click in HS: the control at that value, as the example host sends it, once shown (a
    ''' feature's controls are set just after it gets its ref).
    ''' </summary>
    Private Sub Control(sSource As String, dValue As Double)
        Dim iRef As Integer = Ref(sSource)
        ' If no status control shows up within the wait, the event is still sent, but it carries
        ' only the value, without the control type, use or label.
        PluginFixture.WaitFor(Function() F.Hs.GetStatusControlForValue(iRef, dValue) IsNot Nothing, 5000)
        Dim oControl As New ControlEvent(iRef) With {.ControlValue = dValue}
        Dim oStatus As StatusControl = F.Hs.GetStatusControlForValue(iRef, dValue)
        If oStatus IsNot Nothing Then
            oControl.ControlType = oStatus.ControlType
            oControl.ControlUse = oStatus.ControlUse
            oControl.Label = oStatus.Label
        End If
        ' The event goes in through SetIOMulti, the same entry point a HomeSeer control uses, so
        ' the plugin's whole path to the MQTT command is exercised.
        F.Plugin.SetIOMulti(New List(Of ControlEvent) From {oControl})
    End Sub

    Private Shared Sub Expect(condition As Func(Of Boolean), o As MqttDevice)
        ' On failure the message lists the device's received commands joined by " | ", then "=>"
        ' and its current state, showing what actually reached the device.
        Assert.True(PluginFixture.WaitFor(condition), String.Join(" | ", o.Commands) & " => " & o.State())
    End Sub

    <Fact>
    Public Sub ShellyGen1RelayAndDimmerBecomeDevicesAndTakeCommands()
        Dim oRelay = Add(New ShellyGen1("127.0.0.1", 1883, "shelly1", "A4CF12000001", ""))
        Dim oDimmer = Add(New ShellyGen1("127.0.0.1", 1883, "shellydimmer2", "A4CF12000002", ""))
        Dim sRelay As String = "shellies/" & oRelay.Id & "/relay/0"
        Dim sLight As String = "shellies/" & oDimmer.Id & "/light/0/status:"
        ExpectValue("shellies/" & oRelay.Id & "/online", 1)
        ' The relay's feature ref is mapped to the ref of the device that holds it. That ref must
        ' be a device, so the feature was created under a parent device.
        Assert.True(F.Hs.IsRefDevice(hsCommon.GetDeviceRefWithFeature(Ref(sRelay))))
        ' 40 is the dimmer's first reported brightness, seen before any control is sent.
        ExpectValue(sLight & "brightness", 40)

        Control(sRelay, 1)
        Expect(Function() oRelay.On, oRelay)
        ExpectValue(sRelay, 1)

        Control(sLight & "ison", 1)
        Expect(Function() oDimmer.On, oDimmer)
        ExpectValue(sLight & "ison", 1)
        ' Brightness is sent after the light is already on. The check at 122 confirms that
        ' changing brightness left it on.
        Control(sLight & "brightness", 75)
        Expect(Function() oDimmer.Brightness = 75, oDimmer)
        Assert.True(oDimmer.On)
        ExpectValue(sLight & "brightness", 75)
    End Sub

    <Fact>
    Public Sub ShellyGen2SwitchTakesRpcAndGetsTheBluetoothScript()
        Dim oSwitch = Add(New ShellyGen2("127.0.0.1", 1883, "shellyplus1pm", "a8032a000004", FreeAddress()))
        Dim sOutput As String = "shellies/" & oSwitch.Id & ":switch.0:output"
        ' The switch's first report gives aenergy total 1520.3. Seeing it shows the
        ' colon-separated RPC status keys were created before the output is controlled.
        ExpectValue("shellies/" & oSwitch.Id & ":switch.0:aenergy:total", 1520.3)
        Control(sOutput, 1)
        Expect(Function() oSwitch.Output, oSwitch)
        ExpectValue(sOutput, 1)

        ' The gateway announces its address in status/wifi and gets the BLE script, running.
        Dim sCode As String = Newtonsoft.Json.JsonConvert.DeserializeObject(Of String)("""" & String.Join("", ShellyModule.arrBLUScript) & """")
        Expect(Function() oSwitch.Scripts.Exists(Function(s) s.Name = "BLU2MQTT" AndAlso s.Running AndAlso s.Enable AndAlso s.Code = sCode), oSwitch)
    End Sub

    <Fact>
    Public Sub ShellyRgbw2TakesColourCommandsAndItsInputIsPolledOverHttp()
        Dim oLight = Add(New ShellyGen1("127.0.0.1", 1883, "shellyrgbw2", "A4CF12000003", FreeAddress()))
        Dim sColour As String = "shellies/" & oLight.Id & "/color/0/status:"
        ExpectValue(sColour & "gain", 60)
        ' The ison feature is sent the value -3 from its control, and the light is expected to end
        ' up on.
        Control(sColour & "ison", -3)
        Expect(Function() oLight.On, oLight)
        Control(sColour & "gain", 80)
        ' Raising the gain must leave the light on, so both conditions are checked together.
        Expect(Function() oLight.Gain = 80 AndAlso oLight.On, oLight)
        ExpectValue(sColour & "gain", 80)

        ' The input is read from the device's /status page at the address it announced.
        oLight.SetInput(1)
        ExpectValue(sColour & "input", 1)
        Assert.Contains(oLight.Commands, Function(s) s = "http GET /status")
    End Sub

    <Fact>
    Public Sub TasmotaPlugFromItsDiscoveryTakesPowerCommands()
        Dim oPlug = Add(New TasmotaPlug("127.0.0.1", 1883, "A4CF12000005", "127.0.0.1"))
        Dim sPower As String = "tele/" & oPlug.Topic & "/STATE:POWER"
        ' The plug's energy sensor is waited on first, which means its discovery has been turned
        ' into features. Power starts at 0.
        ExpectValue("tele/" & oPlug.Topic & "/SENSOR:ENERGY:Voltage", 230)
        ExpectValue(sPower, 0)
        Control(sPower, 1)
        Expect(Function() oPlug.Power, oPlug)
        ExpectValue(sPower, 1)
        ' After switching on, the plug reports 35 W on its ENERGY Power key.
        ExpectValue("tele/" & oPlug.Topic & "/SENSOR:ENERGY:Power", 35)
    End Sub

    <Fact>
    Public Sub HomeAssistantSensorAndSwitchFromTheirDiscovery()
        Dim oNode = Add(New HomeAssistantNode("127.0.0.1", 1883, "gardentest"))
        ' 21.5 is the node's first published temperature. Measure then publishes new values for
        ' both temperature and humidity.
        ExpectValue("gardentest/state:temperature", 21.5)
        oNode.Measure(23.5, 40)
        ExpectValue("gardentest/state:temperature", 23.5)
        ExpectValue("gardentest/state:humidity", 40)
        Control("gardentest/pump", 1)
        Expect(Function() oNode.Pump, oNode)
        ExpectValue("gardentest/pump", 1)
    End Sub

    <Fact>
    Public Sub PoolControllerBecomesDevicesAndTakesCommands()
        Dim oPool = Add(New PoolController("127.0.0.1", 1883))
        ' The pool steps are in their own method so the Finally block below runs even when one of
        ' their assertions fails.
        Try
            PoolTakesCommands(oPool)
        Finally
            ' The first pool message narrows broker 0 to the pool's topics; as the user would,
            ' "Discover All Published MQTT Topics" is chosen again.
            Post("NoDiscovery0", "0")
        End Try
    End Sub

    ''' <summary>
    ''' The example host under the Shelly name, its client on this broker (under that name): the
    ''' relay appears in its devices and its control reaches the relay.
    ''' </summary>
    <Fact>
    Public Sub ShellyModeMakesAndControlsAShellyRelay()
        ' The host executable is expected next to the test assembly, and it is started with its
        ' own directory as the working directory.
        Dim sExe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ExampleHost.exe")
        Dim sApp As String = F.AppPath & "-shellymode"
        Dim sUrl As String = "http://" & FreeAddress() & "/"
        Using oHost As Process = Process.Start(New ProcessStartInfo("mono", """" & sExe & """ " & sUrl.Split(":"c)(2).TrimEnd("/"c) & " """ & sApp & """ mcsShelly") With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = IO.Path.GetDirectoryName(sExe)})
            Try
                ' fDevices treats a WebException as an empty list, so polling can begin before the
                ' host's web server is listening.
                Dim oWeb As New WebClient
                Dim fDevices = Function()
                                   Try
                                       Return Newtonsoft.Json.Linq.JArray.Parse(oWeb.DownloadString(sUrl & "devices"))
                                   Catch ex As WebException
                                       Return New Newtonsoft.Json.Linq.JArray
                                   End Try
                               End Function
                ' Two things must both be true before the relay is created: the host's device list
                ' has entries, and a broker client whose id starts with mcsShelly is connected.
                Assert.True(PluginFixture.WaitFor(Function() fDevices().Count > 0 AndAlso MqttAppModule.gMQTTInternalBroker.GetClientList().Exists(Function(c) c.Id.StartsWith("mcsShelly")), 60000), "Shelly mode is not on the broker")
                Threading.Thread.Sleep(1000)
                Dim oRelay = Add(New ShellyGen1("127.0.0.1", 1883, "shelly1", "A4CF120000F6", ""))
                Dim iRef As Integer = -1
                Assert.True(PluginFixture.WaitFor(Function()
                                                      ' In Shelly mode the relay appears under its device
                                                      ' id followed by "-relay", and its ref is kept for
                                                      ' the control call.
                                                      Dim o = fDevices().FirstOrDefault(Function(t) CStr(t("name")) = oRelay.Id & "-relay")
                                                      If o IsNot Nothing Then iRef = CInt(o("ref"))
                                                      Return o IsNot Nothing
                                                  End Function, 20000), "no relay in Shelly mode")
                ' The relay's buttons are set just after its device appears, and a click before
                ' them has no label to send, so the click is repeated until the relay is on.
                Expect(Function()
                           oWeb.UploadString(sUrl & "control", "{""ref"":" & iRef & ",""value"":1}")
                           Return PluginFixture.WaitFor(Function() oRelay.On, 2000)
                       End Function, oRelay)
                ' The host is asked to shut down and must exit within 30 seconds. The Finally
                ' block kills it if it is still running, for example after a failed assertion.
                oWeb.UploadString(sUrl & "shutdown", "")
                Assert.True(oHost.WaitForExit(30000))
            Finally
                If Not oHost.HasExited Then oHost.Kill()
            End Try
        End Using
    End Sub

    Private Sub Receive(sTopic As String, sPayload As String)
        ' ReceiveMqttMessage hands the topic and payload to the plugin directly, without the
        ' broker, and must return 0.
        Assert.Equal(0, F.Plugin.PluginFunction("ReceiveMqttMessage", New String() {sTopic, sPayload}))
    End Sub

    <Fact>
    Public Sub ShellyTopicsMakeShellyDevicesOnlyWithAutoCreationAndFromTheAnnouncement()
        AutoCreation("false")
        Try
            Receive("shellies/shelly1-A4CF120000F0/relay/0", "on")
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.ContainsKey("shellies/shelly1-A4CF120000F0/relay/0")))
            Assert.False(MqttAppModule.ParentDictionary.ContainsKey("shellies/shelly1-A4CF120000F0"))
            Assert.Equal(-1, MqttAppModule.MQTTReceiveDictionary("shellies/shelly1-A4CF120000F0/relay/0").Ref)
        Finally
            ' Auto creation is restored in Finally because later tests in the same collection
            ' depend on it.
            AutoCreation("true")
        End Try

        ' The announcement on shellies/announce alone makes the device and keeps its address.
        Receive("shellies/announce", "{""id"":""shelly1-A4CF120000F1"",""model"":""SHSW-1"",""mac"":""A4CF120000F1"",""ip"":""10.0.0.7"",""new_fw"":false}")
        ' Ref fails the test unless the relay feature gets a device from the announcement alone,
        ' with no relay message received.
        Ref("shellies/shelly1-A4CF120000F1/relay/0")
        ' The announcement's ip field is stored under a key made of the announce topic, the device
        ' id and ":ip".
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.ContainsKey("shellies/announce/shelly1-A4CF120000F1:ip")))
        Assert.Equal("10.0.0.7", MqttAppModule.MQTTReceiveDictionary("shellies/announce/shelly1-A4CF120000F1:ip").Payload)
    End Sub

    <Fact>
    Public Sub ShellyBulbCommandCarriesItsOnOffStateAndTransition()
        Dim sBulb As String = "shellies/shellybulb-A4CF120000E1/color/0/"
        Dim qSeen As New Collections.Concurrent.ConcurrentQueue(Of String)
        Dim oProbe As New MQTTnet.Client.ClientSetup("127.0.0.1", 1883, False, Nothing, Nothing, System.Security.Authentication.SslProtocols.None, MQTTnet.Formatter.MqttProtocolVersion.V311, Nothing)
        ' The handler collects every payload published on the subscribed topic, so the command the
        ' plugin sends for the bulb can be read back.
        AddHandler oProbe.MqttMsgPublishReceived, Sub(s, e) qSeen.Enqueue(System.Text.Encoding.UTF8.GetString(e.Payload))
        oProbe.Connect("DiscoveryTestsE1", "", "", False, 0, False, "", "", True, 60)
        Try
            ' The subscription is made before the bulb's status is received, so the command sent
            ' by the control cannot be missed.
            oProbe.Subscribe({sBulb & "set"}, {CByte(0)})
            Receive(sBulb & "status", "{""ison"":true,""mode"":""color"",""red"":255,""green"":120,""blue"":0,""white"":0,""gain"":60,""temp"":4750,""brightness"":50,""effect"":0}")
            ExpectValue(sBulb & "status:gain", 60)
            Control(sBulb & "status:gain", 80)
            Assert.True(PluginFixture.WaitFor(Function() qSeen.Count > 0), "no command sent")
            ' Only the first command is read. Besides the new gain of 80, it must carry turn "on"
            ' and a transition field, so a gain change also states the on/off state.
            Dim o = Newtonsoft.Json.Linq.JObject.Parse(qSeen.First)
            Assert.Equal("on", CStr(o("turn")))
            Assert.Equal(80, CInt(o("gain")))
            Assert.NotNull(o("transition"))
        Finally
            oProbe.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub ShellyRelayShowsTheStateOfItsFirstMessage()
        ' The message that makes the relay's device also gives the relay its state.
        Receive("shellies/shelly1-A4CF120000F8/relay/0", "on")
        ' Only this one message is received, and it must set the value to 1 as well as create the
        ' device.
        ExpectValue("shellies/shelly1-A4CF120000F8/relay/0", 1)
    End Sub

    <Fact>
    Public Sub DiscoveryConfigsKeepEachEntrysTopicsAndUnits()
        ' Tasmota: POWER and POWER1 of the first relay are two entries; power is in watts.
        Receive("tasmota/discovery/A4CF120000F2/config", "{""dn"":""Plug"",""hn"":""plug-f2"",""mac"":""A4CF120000F2"",""ofln"":""Offline"",""onln"":""Online"",""state"":[""OFF"",""ON"",""TOGGLE"",""HOLD""],""t"":""plug_f2"",""ft"":""%prefix%/%topic%/"",""rl"":[1,0],""ver"":1}")
        Receive("tasmota/discovery/A4CF120000F2/sensors", "{""sn"":{""Time"":""2024-01-01T00:00:00"",""SolaxX1"":{""Power"":1200}},""ver"":1}")
        Dim d As Dictionary(Of String, HomeAssistantDefinition) = MqttAppModule.TasmotaDictionary
        ' Only the sensor entry is waited on. The relay entries are then read directly, and each
        ' must publish to its own POWER or POWER1 command topic.
        Assert.True(PluginFixture.WaitFor(Function() d.ContainsKey("tele/plug_f2/SENSOR:SolaxX1:Power")))
        Assert.Equal("cmnd/plug_f2/POWER", d("tele/plug_f2/STATE:POWER").PubTopic)
        Assert.Equal("cmnd/plug_f2/POWER1", d("tele/plug_f2/STATE:POWER1").PubTopic)
        ' The sensor message gives no unit, yet the Power key of the sensor entry gets "W".
        Assert.Equal("W", d("tele/plug_f2/SENSOR:SolaxX1:Power").Suffix)

        ' Home Assistant: a binary sensor's off state is its payload_off, or the opposite of a
        ' payload_on of true; a fan's speeds are its speed list, not its value template.
        Receive("homeassistant/binary_sensor/doorf3/contact/config", "{""name"":""Door"",""state_topic"":""doorf3/contact"",""payload_on"":""open"",""payload_off"":""closed"",""device_class"":""door""}")
        Receive("homeassistant/binary_sensor/leakf6/leak/config", "{""name"":""Leak"",""state_topic"":""leakf6/wet"",""payload_on"":""true""}")
        Receive("homeassistant/fan/fanf7/fan/config", "{""name"":""Fan"",""spd_stat_t"":""fanf7/speed"",""spd_cmd_t"":""fanf7/speed/set"",""spd_val_tpl"":""{{ value_json.speed }}"",""speeds"":[""low"",""high""]}")
        Assert.True(PluginFixture.WaitFor(Function() d.ContainsKey("doorf3/contact") AndAlso d.ContainsKey("leakf6/wet") AndAlso d.ContainsKey("fanf7/speed")))
        ' VSPlist holds the off state first and the on state second. Here that is closed then
        ' open, and for the leak sensor with only payload_on "true" the off state is "false".
        Assert.Equal({"closed", "open"}, d("doorf3/contact").VSPlist.ToArray)
        Assert.Equal("false", d("leakf6/wet").VSPlist(0))
        ' The fan's states are its speeds list, low then high, not anything derived from its value
        ' template.
        Assert.Equal({"low", "high"}, d("fanf7/speed").VSPlist.ToArray)

        ' A JSON light on one state topic keeps its colour temperature slider; a lock's unlock
        ' payload defaults to "unlock".
        Receive("homeassistant/light/lampf4/light/config", "{""name"":""Lamp"",""schema"":""json"",""state_topic"":""lampf4/state"",""brightness"":true,""color_temp"":true,""command_topic"":""lampf4/set""}")
        Receive("homeassistant/lock/lockf5/lock/config", "{""name"":""Lock"",""state_topic"":""lockf5/state"",""command_topic"":""lockf5/set"",""payload_lock"":""lock""}")
        ' The JSON-schema light is split into keys under its one state topic, such as ":state" and
        ' ":color_temp". The colour temperature key must be a slider.
        Assert.True(PluginFixture.WaitFor(Function() d.ContainsKey("lampf4/state:state") AndAlso d.ContainsKey("lockf5/state")))
        Assert.Equal(MqttAppModule.StatusTypes.Slider, d("lampf4/state:color_temp").DeviceType)
        ' The lock gave only payload_lock, so the unlock state comes from the default.
        Assert.Equal({"lock", "unlock"}, d("lockf5/state").VSPlist.ToArray)
    End Sub

    <Fact>
    Public Sub GatewayScriptIsRestartedAndDimmerRampsAtItsRate()
        ' A stopped BLU2MQTT script gets its code again and runs when the gateway next reports.
        Dim oGateway = Add(New ShellyGen2("127.0.0.1", 1883, "shellyplus1pm", "a8032a0000f4", FreeAddress()))
        Expect(Function() oGateway.Scripts.Count = 1 AndAlso oGateway.Scripts(0).Running, oGateway)
        oGateway.Scripts(0).Running = False
        oGateway.Scripts(0).Code = ""
        Dim oProbe As New MQTTnet.Client.ClientSetup("127.0.0.1", 1883, False, Nothing, Nothing, System.Security.Authentication.SslProtocols.None, MQTTnet.Formatter.MqttProtocolVersion.V311, Nothing)
        oProbe.Connect("DiscoveryTestsF4", "", "", False, 0, False, "", "", True, 60)
        oProbe.Publish(oGateway.Id & "/command", "status_update", 0, False)
        oProbe.Disconnect()
        Expect(Function() oGateway.Scripts.Count = 1 AndAlso oGateway.Scripts(0).Running AndAlso oGateway.Scripts(0).Code <> "", oGateway)

        ' With a ramp rate the dimmer steps to the new brightness one percent at a time.
        Dim oDimmer = Add(New ShellyGen1("127.0.0.1", 1883, "shellydimmer2", "A4CF120000F5", ""))
        Dim sLight As String = "shellies/" & oDimmer.Id & "/light/0/status:"
        Control(sLight & "ison", 1)
        Expect(Function() oDimmer.On, oDimmer)
        ExpectValue(sLight & "ison", 1)
        ' A ramp rate of 1 is set before the brightness change, so the move to 30 happens in
        ' one-percent steps.
        Control(sLight & "ramprate", 1)
        Control(sLight & "brightness", 30)
        Expect(Function() oDimmer.Brightness = 30 AndAlso oDimmer.On, oDimmer)
        ' A single jump would send about one set command, so more than ten set commands on the
        ' light show that the brightness was stepped.
        Assert.True(oDimmer.Commands.Where(Function(s) s.Contains("/light/0/set")).Count > 10, String.Join(" | ", oDimmer.Commands))
    End Sub

    Private Sub PoolTakesCommands(oPool As PoolController)
        Dim sChlor As String = "pool/state/chlorinators/1/intellichlor--40/"
        ExpectValue("pool/state/circuits/6/pool:isOn", 1)
        ExpectValue("pool/state/temps/air:temp", 72)
        ExpectValue(sChlor & "saltLevel:saltLevel", 3300)

        Control("pool/state/circuits/2/aux1:isOn", 1)
        ' The circuit published as circuits/2 is read at index 1 of the controller's Circuits.
        Expect(Function() oPool.Circuits(1).IsOn, oPool)
        ExpectValue("pool/state/circuits/2/aux1:isOn", 1)
        Control("pool/state/temps/bodies/1/pool/setPoint:setPoint", 85)
        Expect(Function() oPool.SetPoint(1) = 85, oPool)
        Control("pool/state/chemControllers/1/chemcontroller1/alarms/ph:setpoint", 7.2)
        ' A pH setpoint command must change only pH, so the ORP setpoint has to stay at 700.
        Expect(Function() oPool.PhSetpoint = 7.2 AndAlso oPool.OrpSetpoint = 700, oPool)

        ' Super-chlorination: hours in the number box switch it on, the Off button switches it off.
        Control(sChlor & "superChlorHours:superChlorHours", 4)
        Expect(Function() oPool.SuperChlor AndAlso oPool.SuperChlorHours = 4, oPool)
        ExpectValue(sChlor & "superChlor:superChlor", 1)
        Assert.Contains(F.Hs.GetStatusControlCollectionByRef(Ref(sChlor & "superChlorHours:superChlorHours")).Values, Function(c) c.Label = "Off" AndAlso c.TargetValue = 0)
        Control(sChlor & "superChlorHours:superChlorHours", 0)
        Expect(Function() Not oPool.SuperChlor, oPool)
        Expect(Function() oPool.SuperChlorHours = 0, oPool)
        ExpectValue(sChlor & "superChlor:superChlor", 0)
    End Sub

End Class
