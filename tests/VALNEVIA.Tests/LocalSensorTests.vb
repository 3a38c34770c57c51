Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Broadlink.NET
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports LocalSensors
Imports VALNEVIA
Imports Xunit

''' <summary>
''' The Local page's sensor hubs and gateways: PowerView, an Ecowitt gateway, a Broadlink remote,
''' OpenMQTTGateway, ESPresense and BLE beacons, each set up through the page's postbacks against
''' the stand-ins of stubs/LocalSensors, stubs/BLEMQTTHS4 and stubs/Broadlink.NET; the MQTT ones
''' publish to the plugin's internal broker.
''' </summary>
<Collection("Plugin")>
Public Class LocalSensorTests

    ''' <summary>
    ''' The one fixture shared by the "Plugin" collection. Every test here drives the same plugin
    ''' and host, so settings posted by one test stay in effect for the others unless that test
    ''' resets them.
    ''' </summary>
    Private ReadOnly F As PluginFixture

    Public Sub New(fixture As PluginFixture)
        F = fixture
    End Sub

    ''' <summary>
    ''' Binding to port 0 makes the OS choose an unused loopback port, which is read and then
    ''' released. The port is only likely to stay free, because another process could take it before
    ''' the plugin binds it.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim o As New TcpListener(IPAddress.Loopback, 0)
        o.Start()
        Dim i As Integer = CType(o.LocalEndpoint, IPEndPoint).Port
        o.Stop()
        Return i
    End Function

    ''' <summary>Posts "name=value" pairs as a page's view does, with the page id of a fresh page.</summary>
    Private Sub Post(sPage As String, ParamArray asFields() As String)
        ' PagePreLoad renders the page HTML, and the hidden pageId input is scraped from it. If
        ' the markup stops matching the regex, Groups(1).Value is empty and the postbacks below
        ' carry no id.
        Dim sHtml As String = CStr(F.Plugin.PluginFunction("PagePreLoad", {sPage, ""}))
        Dim sId As String = System.Text.RegularExpressions.Regex.Match(sHtml, "id='pageId'><input type='hidden' value='([^']*)'").Groups(1).Value
        For Each s As String In asFields
            ' Each field becomes its own postback of the page id followed directly by
            ' "name=value". Fields are applied one at a time in the given order, and tests depend
            ' on that, for example clearing S0 before setting it again.
            F.Plugin.PostBackProc(sPage & ".html", sId & s, "", 0)
        Next
    End Sub

    Private Function Report(sSource As String) As MqttReport
        Dim o As MqttReport = Nothing
        ' The source counts as ready only when it has a receive entry whose Ref is positive,
        ' meaning the plugin has made a device for it. TryGetValue inside the lambda fills o, so
        ' the last successful lookup is returned.
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.TryGetValue(sSource, o) AndAlso o.Ref > 0), sSource & " has no device")
        Return o
    End Function

    Private Function Value(sSource As String) As Double
        ' This goes through Report, so it also waits for the device to exist before reading its
        ' feature value.
        Return F.Hs.GetFeatureByRef(Report(sSource).Ref).Value
    End Function

    Private Sub Control(sSource As String, dValue As Double)
        ' A single ControlEvent against the source's feature, as the host sends when a user
        ' operates the device.
        F.Plugin.SetIOMulti(New List(Of ControlEvent) From {New ControlEvent(Report(sSource).Ref) With {.ControlValue = dValue}})
    End Sub

    <Fact>
    Public Sub PowerViewShadesAndScenesBecomeDevicesAndControlsMoveThem()
        Dim iPort As Integer = FreePort()
        Using oHub As New PowerViewHub("127.0.0.1", iPort)
            Dim oRoom = oHub.AddRoom("Living")
            Dim oShade = oHub.AddShade("Window", oRoom, 0.4)
            Dim oScene = oHub.AddScene("Evening", oRoom)
            ' The scene drives the shade to 0, which differs from both the start value 0.4 and the
            ' 0.75 set earlier. That way a run of the scene is visible.
            oScene.Positions(oShade.Id) = 0
            Dim sShade As String = "PowerView/Shade" & oShade.Id & ":position"
            Try
                ' Gen2 is the second choice of the generation radio.
                Post("Local", "p2=1", "p0=127.0.0.1:" & iPort, "p1=1000")
                ' The hub holds 0.4 as a fraction, and the device shows it as the percentage 40.
                ' The 30 s wait leaves time for the first poll after the link is enabled.
                Assert.True(PluginFixture.WaitFor(Function() Value(sShade) = 40, 30000), "shade not read")
                ' The shade's parent device is named after the hub's shade, "Window".
                Assert.Equal("Window", CStr(F.Hs.GetPropertyByRef(MqttAppModule.ParentDictionary("PowerView/Shade" & oShade.Id), EProperty.Name)))
                Control(sShade, 75)
                ' Both sides must agree: the control value 75 becomes 0.75 on the hub and is then
                ' read back as 75.
                Assert.True(PluginFixture.WaitFor(Function() Math.Abs(oShade.Position - 0.75) < 0.001 AndAlso Value(sShade) = 75), "not moved")
                ' The exact request the hub recorded pins down the Gen2 URL and body format.
                Assert.Contains("PUT /api/shades/" & oShade.Id & " {""shade"":{""positions"":{""posKind1"":1,""position1"":49151}}}", oHub.Commands)
                ' Scene devices are keyed by scene id under "PowerView/Scenes", and the value 1
                ' runs the scene.
                Control("PowerView/Scenes:" & oScene.Id, 1)
                Assert.True(PluginFixture.WaitFor(Function() oShade.Position = 0 AndAlso Value(sShade) = 0), "scene not run")
                ' Gen3 moves by a fraction; the page makes a new link for it.
                Dim oGen2 As PowerView = MqttAppModule.oPowerView
                Post("Local", "p2=0")
                ' Waiting for a different instance than the one saved proves that posting p2=0
                ' replaced the link instead of reusing it.
                Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.oPowerView IsNot oGen2))
                Control(sShade, 50)
                ' On Gen3 the control value 50 becomes the fraction 0.5. The failure message lists
                ' every command the hub received.
                Assert.True(PluginFixture.WaitFor(Function() oHub.Commands.Contains("PUT /home/shades/positions?ids=" & oShade.Id & " {""positions"":{""primary"":0.5}}")), String.Join(" | ", oHub.Commands))
                Assert.True(PluginFixture.WaitFor(Function() Value(sShade) = 50))
            Finally
                Post("Local", "p1=0")
                ' The shared module field is shut down and cleared so later tests start without a
                ' PowerView link.
                If MqttAppModule.oPowerView IsNot Nothing Then MqttAppModule.oPowerView.Shutdown()
                MqttAppModule.oPowerView = Nothing
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub EcowittUploadsBecomeWeatherDevicesWithDewPointAndFeelsLike()
        Dim iPort As Integer = FreePort()
        ' Row 0 gets an address and port. U0=0 turns its receiver on and U0=1 turns it off, as the
        ' "still listening" check after the test shows.
        Post("Local", "S0=127.0.0.1", "T0=" & iPort, "U0=0")
        Using oGateway As New EcowittGateway("127.0.0.1", iPort, "EA:51:00:00:00:01")
            oGateway.SetReading("tempf", "86.0")
            oGateway.SetReading("humidity", "70")
            oGateway.SetReading("windspeedmph", "2.0")
            Try
                ' Upload returns whether the receiver accepted the post, so retrying it covers the
                ' time the listener needs to start.
                Assert.True(PluginFixture.WaitFor(Function() oGateway.Upload(), 30000), "the receiver did not take the upload")
                oGateway.Upload()
                ' The PASSKEY, cleaned of ":", is the topic.
                Assert.True(PluginFixture.WaitFor(Function() Value("EA5100000001:tempf") = 86))
                Assert.Equal(70, Value("EA5100000001:humidity"))
                ' Here 86 °F at 70 % gives a dew point of 75.1 and a feels-like of 95.1, the heat
                ' index because it is hot. The same figures are checked directly in
                ' WeatherRulesDewPointFeelsLikeAndHeatIndex.
                Assert.Equal(75.1, Value("EA5100000001:dewpoint"))
                Assert.Equal(95.1, Value("EA5100000001:feelslike"))
            Finally
                Post("Local", "U0=1")
            End Try
        End Using
        ' After U0=1 a fresh gateway's upload must fail, which proves the listener closed. Its
        ' passkey plays no part.
        Assert.True(PluginFixture.WaitFor(Function() Not New EcowittGateway("127.0.0.1", iPort, "x").Upload()), "still listening")
    End Sub

    <Fact>
    Public Sub EcowittUploadsOnADecimalCommaSystemKeepTheirDecimalsAndLightningTime()
        Dim iPort As Integer = FreePort()
        ' The thread culture and the plugin's decimal separator are saved so the Finally block can
        ' restore them for the other tests.
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Dim sDecimal As String = MqttAppModule.gDecimal
        ' Setting both the default culture and the current thread's culture means threads started
        ' from now on also parse with "," as the decimal mark.
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("de-DE")
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.DefaultThreadCurrentCulture
        MqttAppModule.gDecimal = ","
        ' Row 0 is made anew, so its receiver starts under this culture.
        Post("Local", "S0=", "S0=127.0.0.1", "T0=" & iPort, "U0=0")
        Using oGateway As New EcowittGateway("127.0.0.1", iPort, "EA:51:00:00:00:04")
            oGateway.SetReading("tempf", "86.0")
            oGateway.SetReading("humidity", "70")
            oGateway.SetReading("windspeedmph", "2.0")
            ' 3 November 2023 08:26:40 UTC, a day that is also a month.
            oGateway.SetReading("lightning_time", "1699000000")
            Try
                Assert.True(PluginFixture.WaitFor(Function() oGateway.Upload(), 30000), "the receiver did not take the upload")
                oGateway.Upload()
                Assert.True(PluginFixture.WaitFor(Function() Value("EA5100000004:tempf") = 86))
                Assert.Equal(75.1, Value("EA5100000004:dewpoint"))
                Assert.Equal(95.1, Value("EA5100000004:feelslike"))
                ' The expected time is the local time written in invariant format. The payload
                ' must match it exactly, not the de-DE rendering.
                Assert.Equal(DateTimeOffset.FromUnixTimeSeconds(1699000000).LocalDateTime.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture), Report("EA5100000004:lightning_time").Payload)
            Finally
                Post("Local", "U0=1")
                ' Nothing sends new threads back to the system default culture.
                Globalization.CultureInfo.DefaultThreadCurrentCulture = Nothing
                Threading.Thread.CurrentThread.CurrentCulture = oCulture
                MqttAppModule.gDecimal = sDecimal
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub EcowittReceiverMovedFromABusyPortListensOnTheNewOne()
        ' Another program holds the first port, so the receiver can't bind there.
        Dim oBusy As New TcpListener(IPAddress.Any, 0)
        oBusy.Start()
        Dim iPort As Integer = FreePort()
        Try
            Post("Local", "S0=127.0.0.1", "T0=" & CType(oBusy.LocalEndpoint, IPEndPoint).Port, "U0=0")
            ' Only the port changes here, so the receiver has to rebind on its own after its first
            ' bind failed.
            Post("Local", "T0=" & iPort)
            ' A new gateway object is made on each attempt until the new port accepts the upload.
            Assert.True(PluginFixture.WaitFor(Function() New EcowittGateway("127.0.0.1", iPort, "EA:51:00:00:00:02").Upload(), 30000), "not listening on the new port")
        Finally
            Post("Local", "U0=1")
            oBusy.Stop()
        End Try
        Assert.True(PluginFixture.WaitFor(Function() Not New EcowittGateway("127.0.0.1", iPort, "x").Upload()), "still listening")
    End Sub

    <Fact>
    Public Sub EcowittReceiverOfANewRowWithPortAndEnableBeforeItsAddressListens()
        Dim iPort As Integer = FreePort()
        ' n equals the current row count, so the fields with index n describe a new row after the
        ' existing ones.
        Dim n As Integer = MqttAppModule.gGW1000_IP.Length
        ' Row 0 has no receiver, as after a start with it disabled; the new row's uploads still
        ' become devices.
        Dim oRow0 As GW1000 = MqttAppModule.oGW1000(0)
        MqttAppModule.oGW1000(0) = Nothing
        Try
            ' Port and enable arrive before the address. The row must still start listening once
            ' the address is set.
            Post("Local", "T" & n & "=" & iPort, "U" & n & "=0", "S" & n & "=127.0.0.1")
            Using oGateway As New EcowittGateway("127.0.0.1", iPort, "EA:51:00:00:00:03")
                oGateway.SetReading("tempf", "86.0")
                Assert.True(PluginFixture.WaitFor(Function() oGateway.Upload(), 30000), "not listening")
                oGateway.Upload()
                Assert.True(PluginFixture.WaitFor(Function() Value("EA5100000003:tempf") = 86))
            End Using
        Finally
            ' Row 0's receiver is restored before the new row is disabled and its address cleared,
            ' which removes the row again.
            MqttAppModule.oGW1000(0) = oRow0
            Post("Local", "U" & n & "=1", "S" & n & "=")
        End Try
        Assert.True(PluginFixture.WaitFor(Function() Not New EcowittGateway("127.0.0.1", iPort, "x").Upload()), "still listening")
    End Sub

    <Fact>
    Public Sub EcowittReceiverMovedUpByARowDeleteKeepsTakingUploads()
        Dim iPort As Integer = FreePort()
        Dim n As Integer = MqttAppModule.gGW1000_IP.Length
        ' Two new rows are added. Row n has a different free port and is not enabled; only row n+1
        ' is enabled and listens on iPort.
        Post("Local", "S" & n & "=127.0.0.1", "T" & n & "=" & FreePort(), "S" & (n + 1) & "=127.0.0.1", "T" & (n + 1) & "=" & iPort, "U" & (n + 1) & "=0")
        Using oGateway As New EcowittGateway("127.0.0.1", iPort, "EA:51:00:00:00:05")
            oGateway.SetReading("tempf", "86.0")
            Try
                Assert.True(PluginFixture.WaitFor(Function() oGateway.Upload(), 30000), "not listening")
                ' The row above is deleted, so the receiver is row n now.
                Post("Local", "S" & n & "=")
                ' Each of the three uploads, sent 500 ms apart, must succeed immediately without
                ' WaitFor. The shift of the row after the delete must not leave a gap in
                ' listening.
                For i As Integer = 1 To 3
                    Threading.Thread.Sleep(500)
                    Assert.True(oGateway.Upload(), "upload " & i & " not taken")
                Next
            Finally
                ' Cleanup uses index n because the receiver's row has moved up.
                Post("Local", "U" & n & "=1", "S" & n & "=")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub BroadlinkIsFoundLearnsAnIrCodeReplaysItAndReportsItsSensors()
        Dim oRemote As New RMDevice(2) With {.EndPoint = New IPEndPoint(IPAddress.Parse("127.0.0.7"), 80), .DeviceType = &H2737,
            .MacAddress = {&H34, &HEA, &H34, 1, 2, 3}, .DeviceId = {1, 0, 0, 0}, .Temperature = 21.5, .Humidity = 48}
        ' Registering the device with Client makes it discoverable by the scan. Finally removes it
        ' so other tests do not find it.
        Client.AddDevice(oRemote)
        Try
            ' A hub that is not on the network does not answer authorization.
            Dim oAbsent As New RMDevice(2) With {.EndPoint = New IPEndPoint(IPAddress.Parse("127.0.0.8"), 80)}
            ' This device is never registered with Client, so its OnDeviceReady handler must never
            ' run.
            AddHandler oAbsent.OnDeviceReady, Sub() Assert.Fail("127.0.0.8 was authorized")
            oAbsent.AuthorizeAsync()
            Post("Local", "BroadlinkIP=127.0.0.7", "Broadlink_Scan=1")
            ' The MAC is expected as uppercase hex pairs joined by ":", in the first slot of the
            ' found-device array.
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.gArrBroadlinkMACstr(0) = "34:EA:34:01:02:03", 30000), "not found")
            Post("Local", "Broadlink_Appliance=TV", "Broadlink_Filename=Power", "Broadlink_Learn_IR=1")
            Assert.True(PluginFixture.WaitFor(Function() oRemote.Mode = RMDevice.LearningMode.IR), "not learning")
            Dim aCode As Byte() = {&H26, 0, 6, 0, &H12, &H34}
            ' ReceiveCode hands over the code as if the remote had learned it. It is stored as hex
            ' in BROADLINK.ini, section IR, under the key "appliance|filename".
            Assert.True(oRemote.ReceiveCode(aCode))
            Assert.Equal("260006001234", F.Hs.GetINISetting("IR", "TV|Power", "", "BROADLINK.ini"))
            ' Learned codes are assigned to the appliance's device, one value per code.
            Dim o As MqttReport = Report("Broadlink/127.0.0.7/IR/TV")
            ' GetVGP finds the value assigned to "TV|Power" on the appliance device. Setting that
            ' value replays the code.
            Control("Broadlink/127.0.0.7/IR/TV", o.GetVGP("TV|Power").HSValue)
            Assert.True(PluginFixture.WaitFor(Function() oRemote.SentCommands.Count = 1))
            ' The replayed bytes must be identical to the learned code.
            Assert.Equal(aCode, oRemote.SentCommands(0))
            ' The sensor poll of the 150 s timer.
            oRemote.GetTemperatureAsync()
            Assert.True(PluginFixture.WaitFor(Function() Value("Broadlink/127.0.0.7/temperature") = 21.5 AndAlso Value("Broadlink/127.0.0.7/humidity") = 48))
        Finally
            Client.RemoveDevice(oRemote)
        End Try
    End Sub

    <Fact>
    Public Sub BroadlinkProntoCodeWithALongPulseCountsItsThreeBytes()
        ' The import value is URL-encoded, with %20 standing for spaces. The converted code is
        ' compared exactly once it has been stored.
        Post("Local", "Broadlink_Appliance=TV", "Broadlink_Filename=Long", "Broadlink_Import=0000%20006D%200001%200000%200155%200016")
        Assert.True(PluginFixture.WaitFor(Function() F.Hs.GetINISetting("IR", "TV|Long", "", "BROADLINK.ini") <> ""))
        Assert.Equal("26000800000126130D050000", F.Hs.GetINISetting("IR", "TV|Long", "", "BROADLINK.ini"))
    End Sub

    <Fact>
    Public Sub OpenMqttGatewayShellyBluDevicesAndItsConfiguration()
        Post("Local", "L0=omgt")
        ' The gateway is ready only when the OMG object exists and the topic "omgt" is recorded in
        ' slot 0.
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.oOMG IsNot Nothing AndAlso MqttAppModule.gArrOMGTopic(0) = "omgt", 30000))
        Using oGateway As New OmgGateway("127.0.0.1", 1883, "omgt/OMG_BLE")
            Dim sButton As String = "omgt/OMG_BLE/BTtoMQTT/3C2EF5000001"
            ' The advertisement is repeated on every poll, because messages sent before the plugin
            ' subscribes are lost.
            Assert.True(PluginFixture.WaitFor(Function()
                                                  oGateway.Advertise("3C:2E:F5:00:00:01", "{""brand"":""Shelly"",""model"":""BLU Button1"",""button"":1,""batt"":90}")
                                                  Return MqttAppModule.MQTTReceiveDictionary.ContainsKey(sButton & ":batt")
                                              End Function), "no button device")
            ' A battery value of 85 instead of 90 shows that an existing device is updated, not
            ' merely created.
            oGateway.Advertise("3C:2E:F5:00:00:01", "{""brand"":""Shelly"",""model"":""BLU Button1"",""button"":1,""batt"":85}")
            Assert.True(PluginFixture.WaitFor(Function() Value(sButton & ":batt") = 85 AndAlso Value(sButton & ":button") = 1))
            ' A press reads "press" for about a second.
            Assert.True(PluginFixture.WaitFor(Function() Value(sButton & ":button") = 0, 5000), "button not reset")
            ' Black list mode: the accepted devices are sent as the white list, the lists applied.
            Post("Local", "L1=1")
            Assert.True(PluginFixture.WaitFor(Function() oGateway.WhiteList.Contains("3C:2E:F5:00:00:01") AndAlso Not oGateway.IgnoreWBlist AndAlso oGateway.Enabled))
            Post("Local", "L1=2")
            ' L1=2 disables the gateway itself.
            Assert.True(PluginFixture.WaitFor(Function() Not oGateway.Enabled))
            ' Resetting the mode and clearing the topic undoes this test's OMG settings.
            Post("Local", "L1=0", "L0=")
        End Using
    End Sub

    <Fact>
    Public Sub EspresenseDevicesAreAssignedToTheNearestRoom()
        Using oOffice As New EspresenseNode("127.0.0.1", 1883, "office")
            ' Measurements are repeated until the plugin learns the device from the node's MQTT
            ' messages.
            Assert.True(PluginFixture.WaitFor(Function()
                                                  oOffice.Measure("tag7", 1.0)
                                                  Return Espresense.EspresenseDeviceList.ContainsKey("tag7")
                                              End Function), "device not learned")
            ' The room's index is the value the device feature takes when the device is nearest
            ' that room.
            Dim iRoom As Integer = Espresense.EspresenseRoomList("office").Index
            ' Posting the device's X field as true creates its device.
            Post("Local", "X" & Espresense.EspresenseDeviceList("tag7").Index & "=true")
            Assert.True(PluginFixture.WaitFor(Function() Espresense.EspresenseDeviceList("tag7").Ref > 0, 30000))
            Dim iRef As Integer = Espresense.EspresenseDeviceList("tag7").Ref
            ' Measuring continues so that a reading arriving after the device exists sets its
            ' room.
            Assert.True(PluginFixture.WaitFor(Function()
                                                  oOffice.Measure("tag7", 1.0)
                                                  Return F.Hs.GetFeatureByRef(iRef).Value = iRoom
                                              End Function), "not assigned to the office")
        End Using
    End Sub

    <Fact>
    Public Sub BeaconScannerHelperReportsRssiPresence()
        ' Installed where the plugin runs it: <HS>/bin/branelorMQTT/BLEMQTTHS4 <broker>.
        Dim sHelper As String = Path.Combine(F.AppPath, "bin", "branelorMQTT")
        Directory.CreateDirectory(sHelper)
        For Each sFile As String In {"BLEMQTTHS4", "BLEMQTTHS4.exe", "MQTTnet.dll"}
            ' The helper and its MQTT library are copied from the test output, overwriting any
            ' earlier copy.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sFile), Path.Combine(sHelper, sFile), True)
        Next
        ' This sets the execute bit on the helper so it can be run.
        Process.Start("chmod", "+x " & Path.Combine(sHelper, "BLEMQTTHS4")).WaitForExit()
        ' The test feeds readings through this file: -60 here should show up as the payload "60".
        File.WriteAllText(Path.Combine(sHelper, "beacons.txt"), "C0:FF:EE:00:00:01 -60")
        ' The beacon's topic writes the MAC with "." instead of ":".
        Dim sBeacon As String = "Beacon/C0.FF.EE.00.00.01"
        ' K0=2 starts the beacon helper, and K0=0 in Finally stops it.
        Post("Local", "K0=2")
        Try
            Dim o As MqttReport = Nothing
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.TryGetValue(sBeacon, o), 20000), "no beacon heard")
            ' The RSSI is kept as a positive magnitude and smoothed 90/10 towards each reading.
            Assert.Equal("60", o.Payload)
            File.WriteAllText(Path.Combine(sHelper, "beacons.txt"), "C0:FF:EE:00:00:01 -80")
            ' With 90/10 smoothing, starting from 60, one reading of -80 gives 62 and a second
            ' gives 63.8. So several readings must arrive before the payload reaches 64.
            Assert.True(PluginFixture.WaitFor(Function() CInt(o.Payload) >= 64))
        Finally
            Post("Local", "K0=0")
        End Try
        ' Stopping the mode must also end the helper process.
        Assert.True(PluginFixture.WaitFor(Function() Process.GetProcessesByName("BLEMQTTHS4").Length = 0, 20000), "helper still running")
    End Sub

    <Fact>
    Public Sub WeatherRulesDewPointFeelsLikeAndHeatIndex()
        ' A row 0 object is built only to call its weather formulas.
        Dim o As New GW1000(0)
        Assert.Equal(75.1, Math.Round(o.Dewpoint(86, 70), 1))
        ' At 100 % humidity the dew point equals the temperature.
        Assert.Equal(32.0, Math.Round(o.Dewpoint(32, 100), 1))
        ' Feels-like is the wind chill when cold and windy, the heat index when hot, else the temperature.
        Assert.Equal(33.64, o.FeelsLike(40, 50, 10))
        Assert.Equal(40.0, o.FeelsLike(40, 50, 2))
        Assert.Equal(65.0, o.FeelsLike(65, 50, 10))
        Assert.Equal(100.0, Math.Round(o.HeatIndex(90, 60)))
        ' Below 80 the simple formula stands; very dry and very humid air are adjusted.
        Assert.Equal(69.05, Math.Round(o.HeatIndex(70, 50), 2))
        Assert.Equal(89.4, Math.Round(o.HeatIndex(95, 10), 1))
        Assert.Equal(101.8, Math.Round(o.HeatIndex(85, 90), 1))
    End Sub

End Class
