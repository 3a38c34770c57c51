Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports ClimateUnits
Imports HomeSeer.PluginSdk.Devices.Controls
Imports VALNEVIA
Imports Xunit

''' <summary>
''' The Local page's air conditioners, thermostats and projector, set up through the page's postbacks
''' against the stand-ins of stubs/ClimateUnits, each on its own loopback address. Temperatures go to
''' HomeSeer in °F (the global scale here) and to the units in °C.
''' </summary>
<Collection("Plugin")>
Public Class ClimateTests

    ''' <summary>
    ''' The shared plugin fixture. The Plugin collection gives every test the same running plugin,
    ''' so each test takes its row indexes from the current dictionary sizes rather than from zero.
    ''' </summary>
    Private ReadOnly F As PluginFixture

    Public Sub New(fixture As PluginFixture)
        F = fixture
    End Sub

    ''' <summary>Posts "name=value" pairs as the Local view does, with the page id of a fresh page.</summary>
    Private Sub Post(ParamArray asFields() As String)
        ' A new Local page is loaded on each call to get a valid page id. Every postback body is
        ' that id followed directly by one field.
        Dim sPage As String = CStr(F.Plugin.PluginFunction("PagePreLoad", {"Local", ""}))
        ' The id is the value of the hidden input inside the element with id pageId; if the markup
        ' does not match, the id is empty.
        Dim sId As String = System.Text.RegularExpressions.Regex.Match(sPage, "id='pageId'><input type='hidden' value='([^']*)'").Groups(1).Value
        For Each s As String In asFields
            ' Each field is its own postback, sent in the given order, so a later field finds the
            ' state the earlier ones left.
            F.Plugin.PostBackProc("Local.html", sId & s, "", 0)
        Next
    End Sub

    ''' <summary>The report of a source once it has a device.</summary>
    Private Shared Function Report(sSource As String) As MqttReport
        Dim o As MqttReport = Nothing
        ' A report counts only once the plugin has made its HomeSeer device, shown by a Ref above
        ' zero. After 20 s the assertion fails and names the source.
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.TryGetValue(sSource, o) AndAlso o.Ref > 0, 20000), sSource & " has no device")
        Return o
    End Function

    Private Function Value(sSource As String) As Double
        ' This is the HomeSeer feature value, which is in °F for the temperatures of these units.
        Return F.Hs.GetFeatureByRef(Report(sSource).Ref).Value
    End Function

    Private Sub Control(sSource As String, dValue As Double)
        ' Drives the device as a HomeSeer control would, through SetIOMulti with one ControlEvent
        ' on the report's Ref.
        F.Plugin.SetIOMulti(New List(Of ControlEvent) From {New ControlEvent(Report(sSource).Ref) With {.ControlValue = dValue}})
    End Sub

    ''' <summary>
    ''' Takes seconds rather than milliseconds, 25 s by default.
    ''' </summary>
    Private Shared Function Until(condition As Func(Of Boolean), Optional iSeconds As Integer = 25) As Boolean
        Return PluginFixture.WaitFor(condition, iSeconds * 1000)
    End Function

    <Fact>
    Public Sub DaikinUnitOverHttpIsPolledAndSet()
        Using oUnit As New DaikinUnit("127.0.0.21")
            ' Posting to row index Count appends a new row holding the bare address.
            Post("D" & MqttAppModule.DaikinDictionary.Count & "=127.0.0.21")
            ' In °F, 76.1 and 71.6 match 24.5 °C and 22 °C on the unit, since 24.5 × 1.8 + 32 =
            ' 76.1.
            Assert.True(Until(Function() Value("Daikin/127.0.0.21:Mode") = 3 AndAlso Value("Daikin/127.0.0.21:InsideTemp") = 76.1 AndAlso Value("Daikin/127.0.0.21:TempSetpoint") = 71.6))
            Control("Daikin/127.0.0.21:Power", 1)
            ' 77 °F is (77 − 32) / 1.8 = 25 °C, which reaches the unit with one decimal as stemp
            ' 25.0.
            Control("Daikin/127.0.0.21:TempSetpoint", 77)
            Assert.True(Until(Function() oUnit.Setting("pow") = "1" AndAlso oUnit.Setting("stemp") = "25.0"))
            oUnit.OutsideTemperature = -5.5
            oUnit.InsideTemperature = 21.5
            Assert.True(Until(Function() Value("Daikin/127.0.0.21:Power") = 1 AndAlso Value("Daikin/127.0.0.21:InsideTemp") = 70.7))
            Assert.Equal(22.1, Value("Daikin/127.0.0.21:OutsideTemp"))
            ' The setpoint keeps the 77 °F sent earlier through the polls that follow.
            Assert.Equal(77.0, Value("Daikin/127.0.0.21:TempSetpoint"))
        End Using
    End Sub

    <Fact>
    Public Sub DaikinUnitWithAKeyAnswersOnceTheTerminalIsRegistered()
        Using oUnit As New DaikinUnit("127.0.0.22", 80, "0123456789abc")
            Post("D" & MqttAppModule.DaikinDictionary.Count & "=http://127.0.0.22")
            Assert.True(Until(Function() MqttAppModule.DaikinDictionary.ContainsKey("http://127.0.0.22")))
            ' The row index is the unit's position among the dictionary keys; the b field below
            ' needs it.
            Dim iRow As Integer = MqttAppModule.DaikinDictionary.Keys.ToList.IndexOf("http://127.0.0.22")
            ' 32 °F equals 0 °C, which is what the device holds before the key is registered.
            Assert.Equal(32.0, Value("Daikin/127.0.0.22:InsideTemp"))
            ' The key posted to the row's b field makes the plugin register a terminal with the
            ' unit, and Terminals counts it.
            Post("b" & iRow & "=0123456789abc")
            Assert.True(Until(Function() oUnit.Terminals = 1))
            ' The INI entry under DAIKIN for this address starts with 0, then the key, then the
            ' uuid header.
            Assert.StartsWith("0;0123456789abc;X-Daikin-uuid: ", F.Hs.GetINISetting("DAIKIN", "http://127.0.0.22", "", MqttAppModule.MQTT_INI_FILE))
            ' Once the terminal is registered, polls bring in the unit's real inside reading.
            Assert.True(Until(Function() Value("Daikin/127.0.0.22:InsideTemp") = 76.1))
        End Using
    End Sub

    <Fact>
    Public Sub IntesisWmpUnitIsPolledAndSetOverTcp()
        ' The unit stays up for the run: a WMP link that loses its unit reconnects without pause.
        Dim oUnit As New IntesisUnit("127.0.0.23")
        ' The unit is added as a plain address row, like an HTTP unit.
        Post("D" & MqttAppModule.DaikinDictionary.Count & "=127.0.0.23")
        Assert.True(Until(Function() MqttAppModule.DaikinDictionary.ContainsKey("127.0.0.23")))
        ' Setting the row's N field to true marks the unit for WMP.
        Post("N" & MqttAppModule.DaikinDictionary.Keys.ToList.IndexOf("127.0.0.23") & "=true")
        ' A unit added on the page is taken as HTTP until its next poll, 15 s on, switches it to WMP.
        Assert.True(Until(Function() Report("Daikin/127.0.0.23:InsideTemp").Payload = "74.3" AndAlso Value("Daikin/127.0.0.23:InsideTemp") = 74.3 AndAlso Report("Daikin/127.0.0.23:Power").Payload = "Off", 50))
        Control("Daikin/127.0.0.23:Power", 1)
        Control("Daikin/127.0.0.23:TempSetpoint", 77)
        ' WMP carries the setpoint in tenths of °C: 77 °F is 25 °C, sent as 250.
        Assert.True(Until(Function() oUnit.Function("ONOFF") = "ON" AndAlso oUnit.Function("SETPTEMP") = "250"))
        ' The power payload is On or Off text while the value is 1; the setpoint payload is the
        ' whole °F number.
        Assert.True(Until(Function() Report("Daikin/127.0.0.23:Power").Payload = "On" AndAlso Value("Daikin/127.0.0.23:Power") = 1 AndAlso Report("Daikin/127.0.0.23:TempSetpoint").Payload = "77" AndAlso Value("Daikin/127.0.0.23:TempSetpoint") = 77))
    End Sub

    <Fact>
    Public Sub AirTouchUnitsAreNamedPolledAndSet()
        Using oUnit As New AirTouchUnit("127.0.0.24", {"Living", "Bedroom"})
            ' MP is posted before row M0 gets the unit's address.
            Post("MP=10", "M0=127.0.0.24")
            Assert.True(Until(Function() Value("AirTouch/127.0.0.24/Bedroom:ACmode") = 4 AndAlso Value("AirTouch/127.0.0.24/Bedroom:Temperature") = 73))
            Control("AirTouch/127.0.0.24/Bedroom:ACmode", 1)
            Control("AirTouch/127.0.0.24/Bedroom:Power", 3)
            Control("AirTouch/127.0.0.24/Bedroom:Setpoint", 79)
            ' The check also requires Units(0), Living, to have power 0 while Bedroom is
            ' controlled.
            Assert.True(Until(Function() oUnit.Units(1).Mode = 1 AndAlso oUnit.Units(1).Power = 1 AndAlso oUnit.Units(1).Setpoint = 160 AndAlso oUnit.Units(0).Power = 0))
            ' HomeSeer shows the read-back values, including Power 1 after a control value of 3.
            Assert.True(Until(Function() Value("AirTouch/127.0.0.24/Bedroom:ACmode") = 1 AndAlso Value("AirTouch/127.0.0.24/Bedroom:Power") = 1 AndAlso Value("AirTouch/127.0.0.24/Bedroom:Setpoint") = 79))
            Post("M0=")
        End Using
    End Sub

    <Fact>
    Public Sub EpsonProjectorOnItsOwnPortIsPolledAndSet()
        Dim oFree As New TcpListener(IPAddress.Parse("127.0.0.25"), 0)
        oFree.Start()
        Dim iPort As Integer = CType(oFree.LocalEndpoint, IPEndPoint).Port
        oFree.Stop()
        Using oProjector As New EpsonProjector("127.0.0.25", iPort)
            ' The new row's index, taken as for the Daikin rows.
            Dim iRow As Integer = MqttAppModule.EpsonDictionary.Count
            ' A poll queues seven queries of about a second each, and a queue of more than 15 is
            ' dropped whole, so a 30 s poll keeps the controls below clear of the next one.
            Post("d" & iRow & "=127.0.0.25:" & iPort, "e" & iRow & "=30")
            ' 60 s leaves room for a full first poll of seven queries.
            Assert.True(Until(Function() Value("Epson/127.0.0.25:Power") = 4 AndAlso Value("Epson/127.0.0.25:Source") = &H30, 60))
            ' Integer.MaxValue as the power value still ends with PWR 01 on the projector and a
            ' read-back of 1.
            Control("Epson/127.0.0.25:Power", Integer.MaxValue)
            Control("Epson/127.0.0.25:Source", &HA0)
            ' The source goes out as two hex digits, so &HA0 is sent as A0.
            Assert.True(Until(Function() oProjector.Setting("PWR") = "01" AndAlso oProjector.Setting("SOURCE") = "A0"))
            Assert.True(Until(Function() Value("Epson/127.0.0.25:Power") = 1 AndAlso Value("Epson/127.0.0.25:Source") = &HA0))
            ' Mute is sent and read back by its entry's label.
            Control("Epson/127.0.0.25:Mute", 1)
            Assert.True(Until(Function() oProjector.Setting("MUTE") = "ON" AndAlso Value("Epson/127.0.0.25:Mute") = 1))
            ' Deleting the row removes its devices, kept under the host.
            Post("d" & iRow & "=")
            ' Removal shows in the report dictionary, where the Mute source no longer exists.
            Assert.True(Until(Function() Not MqttAppModule.MQTTReceiveDictionary.ContainsKey("Epson/127.0.0.25:Mute")))
        End Using
    End Sub

    <Fact>
    Public Sub VenstarThermostatIsPolledAndSet()
        Using oThermostat As New VenstarThermostat("127.0.0.26")
            ' The new row index is the number of configured addresses, or 0 while there is no
            ' Venstar object or it has no address array.
            Dim iRow As Integer = If(MqttAppModule.oVenstar?.IP?.Length, 0)
            Post("lP=1000", "l" & iRow & "=127.0.0.26")
            Assert.True(Until(Function() Value("Venstar/127.0.0.26:HeatTemp") = 68 AndAlso Value("Venstar/127.0.0.26:SpaceTemp") = 72))
            Control("Venstar/127.0.0.26:HeatTemp", 65)
            ' The thermostat takes the same °F number as HomeSeer, so 65 arrives unchanged.
            Assert.True(Until(Function() oThermostat.Value("heattemp") = 65 AndAlso Value("Venstar/127.0.0.26:HeatTemp") = 65))
            ' The setpoint delta of 2 is the least gap from the cool setpoint of 75, so 74 is
            ' refused and a one-degree raise to 66 is sent.
            Control("Venstar/127.0.0.26:HeatTemp", 74)
            Control("Venstar/127.0.0.26:HeatTemp", 66)
            Assert.True(Until(Function() oThermostat.Value("heattemp") = 66))
            ' The refused 74 leaves this entry in the HomeSeer log.
            Assert.Contains(F.Hs.GetLog(), Function(l) l.Contains("Heat Setpoint delta must be at least 2"))
            Control("Venstar/127.0.0.26:Mode", 1)
            Assert.True(Until(Function() oThermostat.Value("mode") = 1 AndAlso Value("Venstar/127.0.0.26:Mode") = 1))
            ' The row is found by address, since other Venstar rows may come before it.
            Post("l" & Array.IndexOf(MqttAppModule.oVenstar.IP, "127.0.0.26") & "=")
        End Using
    End Sub

    <Fact>
    Public Sub VenstarThermostatIsFoundBySsdp()
        ' The SSDP address is set only for this test; Finally clears it even when an assertion
        ' fails.
        F.Hs.SaveINISetting("General", "SSDPAddress", "127.0.0.27", MqttAppModule.MQTT_INI_FILE)
        Try
            Using oThermostat As New VenstarThermostat("127.0.0.27")
                ' An SSDP search for the venstar:thermostat:ecp type on loopback, which blocks on
                ' the task's Result.
                Dim oAnswers = New UPnPDevDiscovery().SearchDevicesAsync({IPAddress.Loopback}, "venstar:thermostat:ecp").Result
                Assert.Contains(oAnswers, Function(s) s.Contains("Location: http://127.0.0.27/"))
                Dim iRow As Integer = Array.IndexOf(MqttAppModule.oVenstar.IP, "127.0.0.27")
                ' Info for the thermostat's row holds the ';'-joined fields learned through
                ' discovery.
                Assert.Equal("colortouch;Hallway;r", MqttAppModule.oVenstar.Info(iRow))
                Post("l" & iRow & "=")
            End Using
        Finally
            F.Hs.SaveINISetting("General", "SSDPAddress", "", MqttAppModule.MQTT_INI_FILE)
        End Try
    End Sub

    <Fact>
    Public Sub VenstarDiscoveryKeepsEveryAddressItFinds()
        Post("l" & If(MqttAppModule.oVenstar?.IP?.Length, 0) & "=127.0.0.30")
        Assert.True(Until(Function() MqttAppModule.oVenstar?.IP IsNot Nothing AndAlso MqttAppModule.oVenstar.IP.SequenceEqual({"127.0.0.30"})))
        ' Two thermostats are found where one is configured: both are kept and saved.
        MqttAppModule.oVenstar.Discovery()
        ' Discovery replaces the single configured address with the two it finds, in that order,
        ' and the INI keeps them comma-joined under VenstarIP.
        Assert.Equal({"192.168.1.104", "192.168.1.102"}, MqttAppModule.oVenstar.IP)
        Assert.Equal("192.168.1.104,192.168.1.102", F.Hs.GetINISetting("General", "VenstarIP", "", MqttAppModule.MQTT_INI_FILE))
        ' Row 1 is cleared before row 0, so index 0 still names the remaining address when it is
        ' cleared.
        Post("l1=", "l0=")
        ' With no address left, the plugin drops its Venstar object entirely.
        Assert.True(Until(Function() MqttAppModule.oVenstar Is Nothing))
    End Sub

    <Fact>
    Public Sub MideaUnitIsDiscoveredPolledAndSetThroughTheTool()
        ' The tool's launcher as it is installed in the folder named on the page.
        Dim sFolder As String = Path.Combine(F.AppPath, "midea")
        Directory.CreateDirectory(sFolder)
        ' A shell script under the .exe name the plugin runs. It runs ClimateUnits.exe under mono
        ' in midea mode, uses the units file beside the script and passes on every argument.
        File.WriteAllText(Path.Combine(sFolder, "midea-beautiful-air-cli.exe"), "#!/bin/sh" & vbLf & "exec mono '" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ClimateUnits.exe") & "' midea ""$(dirname ""$0"")/midea-units.txt"" ""$@""" & vbLf)
        ' The script needs its execute bit to start as a program; WaitForExit makes sure the bit
        ' is set before the plugin first runs it.
        Process.Start("chmod", "+x " & Path.Combine(sFolder, "midea-beautiful-air-cli.exe")).WaitForExit()
        ' Folder, account, password, unit address and poll rate, posted in that order.
        Post("oF=" & sFolder, "oA=me@example.com", "oW=secret", "oI=127.0.0.28", "oP=1000")
        Try
            ' Midea devices carry °C, as the 22.5 °C label below shows, so indoor 26.5 is not
            ' converted.
            Assert.True(Until(Function() Value("Midea/127.0.0.28:mode") = 2 AndAlso Value("Midea/127.0.0.28:indoor") = 26.5))
            Control("Midea/127.0.0.28:mode", 4)
            Control("Midea/127.0.0.28:running", 1)
            Assert.True(Until(Function() File.ReadAllText(Path.Combine(sFolder, "midea-units.txt")).Contains(";running=True;mode=4;")))
            Assert.True(Until(Function() Value("Midea/127.0.0.28:mode") = 4 AndAlso Value("Midea/127.0.0.28:running") = 1))
            ' The setpoint list's half-degree button sends its half degree.
            Dim oHalf As StatusControl = F.Hs.GetStatusControlsByRef(Report("Midea/127.0.0.28:target").Ref).Single(Function(c) c.Label = "22.5" & Chr(176) & "C")
            Control("Midea/127.0.0.28:target", oHalf.TargetValue)
            Assert.True(Until(Function() File.ReadAllText(Path.Combine(sFolder, "midea-units.txt")).Contains(";target=22.5;")))
            Assert.True(Until(Function() Value("Midea/127.0.0.28:target") = 22.5))
            ' Another kind of unit is logged for the user to report, with its token and key masked,
            ' and the air conditioner listed after it is still set up.
            Dim sUnits As String = Path.Combine(sFolder, "midea-units.txt")
            ' The dehumidifier line goes first, and the air conditioner's own lines follow it.
            File.WriteAllText(sUnits, "id=7;addr=127.0.0.29;model=Dehumidifier;name=Cellar;token=5EC12E7;key=5EC12E8" & vbLf & File.ReadAllText(sUnits))
            ' With the address cleared, the log must name the dehumidifier's kind, and the air
            ' conditioner must still take controls.
            Post("oI=")
            Assert.True(Until(Function() F.Hs.GetLog().Any(Function(l) l.Contains("Midea equipment is Dehumidifier"))))
            ' The token and the key share the prefix 5EC12E, so a log without it shows both were
            ' masked.
            Assert.DoesNotContain(F.Hs.GetLog(), Function(l) l.Contains("5EC12E"))
            Control("Midea/127.0.0.28:mode", 3)
            Assert.True(Until(Function() File.ReadAllText(sUnits).Contains(";mode=3;")))
        Finally
            ' In Finally, the poll rate is posted as 0 even when an assertion fails.
            Post("oP=0")
        End Try
    End Sub

    <Fact>
    Public Sub MessageClientReportsConnectDataAndClose()
        ' A listener on a free loopback port plays the remote end of the connection.
        Dim oServer As New TcpListener(IPAddress.Loopback, 0)
        oServer.Start()
        Dim oEvents As New List(Of String)
        ' Nothing is passed as the last argument. The handlers record the events as strings, in
        ' the order they are raised.
        Using oClient As New MessageClient("127.0.0.1", CType(oServer.LocalEndpoint, IPEndPoint).Port, CObj(Nothing))
            AddHandler oClient.ConnectionAccepted, Sub(s, e) oEvents.Add("accepted " & e.Host.ToString)
            AddHandler oClient.MessageReceived, Sub(s, e) oEvents.Add("message " & BitConverter.ToString(e.Bytes) & " " & e.Message)
            AddHandler oClient.ConnectionClosed, Sub(s, e) oEvents.Add("closed")
            oClient.Connect()
            Using oPeer As TcpClient = oServer.AcceptTcpClient()
                Assert.True(PluginFixture.WaitFor(Function() oEvents.Contains("accepted 127.0.0.1:" & CType(oServer.LocalEndpoint, IPEndPoint).Port)))
                oClient.Send("PWR?" & vbCr)
                ' aRead(4) declares five bytes, one for each character of PWR? plus the carriage
                ' return.
                Dim aRead(4) As Byte
                Assert.Equal(5, oPeer.GetStream.Read(aRead, 0, 5))
                Assert.Equal("PWR?" & vbCr, System.Text.Encoding.ASCII.GetString(aRead))
                ' The three bytes come back as one message event that carries both the bytes,
                ' 55-55-41, and their text, UUA.
                oPeer.GetStream.Write({&H55, &H55, &H41}, 0, 3)
                Assert.True(PluginFixture.WaitFor(Function() oEvents.Contains("message 55-55-41 UUA")))
            End Using
            ' Disposing the peer closes the socket, which the client reports as ConnectionClosed.
            Assert.True(PluginFixture.WaitFor(Function() oEvents.Contains("closed")))
        End Using
        oServer.Stop()
    End Sub

End Class
