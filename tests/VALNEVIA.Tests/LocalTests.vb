Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports HomeSeer.PluginSdk.Devices.Controls
Imports LocalDevices
Imports VALNEVIA
Imports Xunit

''' <summary>
''' The Local page: TCP relays, WLED, serial ports, computer resources and the APC UPS, set up through
''' the page's postbacks against the stand-ins of stubs/LocalDevices, stubs/Apcaccess, a socat
''' pseudo-terminal pair and Debian's sshd.
''' </summary>
<Collection("Plugin")>
Public Class LocalTests

    ''' <summary>
    ''' Shared fixture holding the plugin and the HomeSeer host; tests in the "Plugin" collection
    ''' share it and, under xUnit, do not run in parallel with each other.
    ''' </summary>
    Private ReadOnly F As PluginFixture

    Public Sub New(fixture As PluginFixture)
        F = fixture
    End Sub

    Private Shared Function FreePort() As Integer
        ' Binding to port 0 lets the system choose an unused loopback port. The port is read and
        ' the listener stopped, so nothing holds the port afterwards; it is only likely to still
        ' be free when used.
        Dim o As New TcpListener(IPAddress.Loopback, 0)
        o.Start()
        Dim i As Integer = CType(o.LocalEndpoint, IPEndPoint).Port
        o.Stop()
        Return i
    End Function

    ''' <summary>Posts "name=value" pairs as the Local view does, with the page id of a fresh page.</summary>
    Private Sub Post(ParamArray asFields() As String)
        ' Every Post renders the Local page afresh, so the page id sent with the fields belongs to
        ' the current page.
        Dim sPage As String = CStr(F.Plugin.PluginFunction("PagePreLoad", {"Local", ""}))
        ' This takes the value of the hidden input inside the element with id pageId.
        Dim sId As String = System.Text.RegularExpressions.Regex.Match(sPage, "id='pageId'><input type='hidden' value='([^']*)'").Groups(1).Value
        For Each s As String In asFields
            ' Fields go one per postback, in the order given, so a later field sees the effect of
            ' an earlier one, as the row delete in the last test needs.
            F.Plugin.PostBackProc("Local.html", sId & s, "", 0)
        Next
    End Sub

    ''' <summary>The report of a source once it has a device.</summary>
    Private Shared Function Report(sSource As String) As MqttReport
        Dim o As MqttReport = Nothing
        ' The source must be in MQTTReceiveDictionary and also have a positive Ref, meaning a
        ' device exists. If WaitFor gives False, the assert fails with the source named.
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.TryGetValue(sSource, o) AndAlso o.Ref > 0), sSource & " has no device")
        Return o
    End Function

    Private Function Value(sSource As String) As Double
        Return F.Hs.GetFeatureByRef(Report(sSource).Ref).Value
    End Function

    Private Sub Control(sSource As String, dValue As Double, Optional sString As String = "", Optional eUse As EControlUse = EControlUse.NotSpecified)
        ' One ControlEvent through SetIOMulti, as HomeSeer sends when a feature is controlled.
        ' ControlString carries text, such as a serial line, and ControlUse carries intents such
        ' as Off.
        F.Plugin.SetIOMulti(New List(Of ControlEvent) From {New ControlEvent(Report(sSource).Ref) With {.ControlValue = dValue, .ControlString = sString, .ControlUse = eUse}})
    End Sub

    <Fact>
    Public Sub RelayBoardsSwitchOverHttpAndTcpAndReportTheirState()
        Dim iTcp As Integer = FreePort()
        ' One board answers HTTP and one answers TCP, on two loopback addresses so their sources
        ' differ.
        Using oHttpBoard As New RelayBoard("127.0.0.1", 80, FreePort()), oTcpBoard As New RelayBoard("127.0.0.2", FreePort(), iTcp)
            ' Columns A and B give each row's address and port: row 0 uses 80 and row 1 uses iTcp,
            ' the TCP board's second port.
            Post("A0=127.0.0.1", "B0=80", "C0=300", "A1=127.0.0.2", "B1=" & iTcp, "C1=300")
            ' Polled states coming back show the relays' workers running.
            Assert.True(PluginFixture.WaitFor(Function() Report("127.0.0.1/INPUT1").Payload = "Off" AndAlso Report("127.0.0.2/INPUT1").Payload = "Off"))
            ' Relay sources count from 1 while the board arrays count from 0: RELAY3 is Relays(2)
            ' and sends "relayon3=on", and RELAY2 below is Relays(1) and sends "L2".
            Control("127.0.0.1/RELAY3", 1)
            Control("127.0.0.2/RELAY2", 1)
            Assert.True(PluginFixture.WaitFor(Function() oHttpBoard.Relays(2) AndAlso oTcpBoard.Relays(1)))
            Assert.Contains("http relayon3=on", oHttpBoard.Commands)
            Assert.Contains("tcp L2", oTcpBoard.Commands)
            Assert.True(PluginFixture.WaitFor(Function() Value("127.0.0.1/RELAY3") = 1 AndAlso Value("127.0.0.2/RELAY2") = 1))
            ' Inputs(4) is reported as INPUT5, by the same offset of one.
            oTcpBoard.Inputs(4) = True
            Assert.True(PluginFixture.WaitFor(Function() Value("127.0.0.2/INPUT5") = 1))
            ' The on state of relays and inputs reads On.
            Assert.Equal("On", F.Hs.GetFeatureByRef(Report("127.0.0.1/RELAY3").Ref).DisplayedStatus)
            Assert.Equal("On", F.Hs.GetFeatureByRef(Report("127.0.0.2/INPUT5").Ref).DisplayedStatus)
            ' Blanking the addresses removes both rows before the boards close at End Using.
            Post("A0=", "A1=")
        End Using
    End Sub

    <Fact>
    Public Sub WledLightGetsDevicesSegmentsAndPlaylistsAndReportsBack()
        Dim iHttp As Integer = FreePort()
        Using oLight As New WLEDLight("127.0.0.1", 1883, "wled/desk", iHttp)
            ' The light announces itself under wled/desk on the broker at 1883; its device is
            ' ready once the global brightness reads 128.
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.ParentDictionary.ContainsKey("wled/desk") AndAlso Value("wled/desk/g:Brightness") = 128))
            Dim iRow As Integer = MqttAppModule.ParentDictionary.Keys.Where(Function(k) k.StartsWith("wled/")).ToList.IndexOf("wled/desk")
            Post("I" & iRow & "=127.0.0.1:" & iHttp, "J" & iRow & "=2", "P=evening", "R={""ps"":[2,3],""dur"":[5,5]}")
            Control("wled/desk/g:Brightness", 40)
            Control("wled/desk/2/g:Brightness", 70)
            Control("wled/desk/ScrollingText", 0, "Hi")
            ' "wled/desk/2/..." addresses Segments(2), and scrolling text ends up as segment 0's
            ' name.
            Assert.True(PluginFixture.WaitFor(Function() oLight.Bri = 40 AndAlso oLight.Segments(2).Bri = 70 AndAlso oLight.Segments(0).Name = "Hi"))
            Assert.True(PluginFixture.WaitFor(Function() Value("wled/desk/g:Brightness") = 40 AndAlso Value("wled/desk/2/g:Brightness") = 70))
            ' The palettes load though the segments filled the effect list first.
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary("wled/desk/v:fp").GetVGP.Count > 0))
            ' A control value of 7 on v:fp becomes the palette number of segment 0.
            Control("wled/desk/v:fp", 7)
            Assert.True(PluginFixture.WaitFor(Function() oLight.Segments(0).Pal = 7))
            ' The playlist and topic dropdowns post their index (blank first).
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.GetPlaylists().Contains("evening")))
            ' Q adds 1 for the blank entry ahead of the WLEDIPDictionary keys, while O uses the
            ' index in GetPlaylists as it stands.
            Post("O=" & (MqttAppModule.GetPlaylists().ToList.IndexOf("evening")), "Q=" & (MqttAppModule.WLEDIPDictionary.Keys.ToList.IndexOf("wled/desk") + 1))
            ' ps reads 2, the first preset of the playlist [2,3] posted as R.
            Assert.True(PluginFixture.WaitFor(Function() oLight.Playlist.Contains("""ps"":[2,3]") AndAlso Value("wled/desk/v:ps") = 2))
        End Using
    End Sub

    <Fact>
    Public Sub SerialPortSendsReceivesAndCloses()
        Dim sFolder As String = Path.Combine(F.AppPath, "tty")
        Directory.CreateDirectory(sFolder)
        ' socat joins two pseudo-terminals: line0 is opened by the plugin and peer0 by the test.
        Using oSocat As Process = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & sFolder & "/line0 pty,raw,echo=0,link=" & sFolder & "/peer0") With {.UseShellExecute = False})
            Assert.True(PluginFixture.WaitFor(Function() File.Exists(sFolder & "/peer0")))
            ' With this prefix, port 0 posted as E0 resolves to the line0 link.
            F.Hs.SaveINISetting("General", "SerialPortPrefix", sFolder & "/line", MqttAppModule.MQTT_INI_FILE)
            Post("E0=0", "G0=10", "H0=100", "F0=9600")
            Assert.True(PluginFixture.WaitFor(Function() Value("Serial/0") = MqttAppModule.SERIALOPEN))
            ' A one-byte buffer makes each write reach the terminal at once, with no buffered
            ' bytes held back.
            Using oPeer As New FileStream(sFolder & "/peer0", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
                Control("Serial/0", 0, "hello")
                ' Six bytes hold "hello" and the line feed sent after it.
                Dim aRead(5) As Byte
                Dim iRead As Integer = 0
                ' The first send after opening keeps to the Rate too.
                Assert.True(Task.Run(Sub()
                                         ' A terminal read may return fewer bytes than asked, so
                                         ' reads repeat until all six have arrived, within 30
                                         ' seconds.
                                         While iRead < 6
                                             iRead += oPeer.Read(aRead, iRead, 6 - iRead)
                                         End While
                                     End Sub).Wait(30000))
                Assert.Equal("hello" & vbLf, System.Text.Encoding.ASCII.GetString(aRead))
                ' The line feed ends the line; the text before it, "world", becomes the status
                ' string.
                oPeer.Write(System.Text.Encoding.ASCII.GetBytes("world" & vbLf), 0, 6)
                oPeer.Flush()
                Assert.True(PluginFixture.WaitFor(Function() F.Hs.GetFeatureByRef(Report("Serial/0").Ref).StatusString = "world"))
                ' SERIALCLOSE together with EControlUse.Off closes the port, and the device value
                ' then reads SERIALCLOSE.
                Control("Serial/0", MqttAppModule.SERIALCLOSE, "", EControlUse.Off)
                Assert.True(PluginFixture.WaitFor(Function() Value("Serial/0") = MqttAppModule.SERIALCLOSE))
                ' A closed line reads nothing.
                oPeer.Write(System.Text.Encoding.ASCII.GetBytes("late" & vbLf), 0, 5)
                oPeer.Flush()
                ' One second gives a reader time to pick up "late"; the status still reading
                ' "world" shows nothing was read.
                Threading.Thread.Sleep(1000)
                Assert.Equal("world", F.Hs.GetFeatureByRef(Report("Serial/0").Ref).StatusString)
            End Using
            ' The saved row keeps the posted values 0, 9600, 10 and 100 among its
            ' semicolon-separated fields.
            Assert.StartsWith("0;0;9600;10;100;False;0;", F.Hs.GetINISetting("SERIAL", "0", "", MqttAppModule.MQTT_INI_FILE))
            ' An SSH row logs in with its credentials; its lines go and come as on a serial line.
            Dim iSsh As Integer = FreePort(), sSsh As String = "Serial/127.0.0.1_" & iSsh, oSsh As SerialDevice = Nothing
            ' Creates a login without a home folder and sets its password. /run/sshd is needed
            ' before sshd starts, and errors from a user that already exists are silenced, so
            ' reruns still work.
            Process.Start("sh", "-c ""useradd -M -s /bin/sh valnevia 2>/dev/null; echo valnevia:Ssh-test1 | chpasswd; mkdir -p /run/sshd""").WaitForExit()
            ' -D keeps sshd in the foreground, so this Process handle is the server and Kill stops
            ' it.
            Using oSshd As Process = Process.Start(New ProcessStartInfo("/usr/sbin/sshd", "-D -p " & iSsh & " -o ListenAddress=127.0.0.1") With {.UseShellExecute = False})
                Assert.True(PluginFixture.WaitFor(Function() NetworkInformation.IPGlobalProperties.GetIPGlobalProperties.GetActiveTcpListeners.Any(Function(e) e.Port = iSsh)))
                Post("E1=127.0.0.1:" & iSsh, "G1=10", "g1=2", "h1=valnevia:Ssh-test1")
                Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.SerialDictionary.TryGetValue("127.0.0.1:" & iSsh, oSsh) AndAlso oSsh.Credentials <> "" AndAlso Value(sSsh) = MqttAppModule.SERIALOPEN))
                ' The remote shell turns $((6*7)) into 42, so an echo of the sent text would not
                ' end in "ssh-42".
                Control(sSsh, 0, "echo ssh-$((6*7))")
                ' A line sent before the shell prints its prompt comes back after the prompt, "$ ssh-42".
                Assert.True(PluginFixture.WaitFor(Function() F.Hs.GetFeatureByRef(Report(sSsh).Ref).StatusString.EndsWith("ssh-42")))
                ' Both rows are cleared before their processes are killed.
                Post("E1=")
                oSshd.Kill()
            End Using
            Post("E0=")
            oSocat.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub ResourcesOfNamedProcessesArePublished()
        Dim sName As String = Process.GetCurrentProcess.ProcessName
        Post("j0=true", "k0=" & sName)
        Dim iInterval As Double = CPU.CpuTimer.Interval
        ' A 300 ms timer makes the publication come quickly. The Finally block restores the
        ' interval and clears the row even when the assert fails, so later tests see the old
        ' settings.
        CPU.CpuTimer.Interval = 300
        Try
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.ContainsKey("HS:proc." & sName)))
        Finally
            CPU.CpuTimer.Interval = iInterval
            Post("j0=false", "k0=")
        End Try
    End Sub

    <Fact>
    Public Sub ResourcesWithoutCpuArePublishedAsJson()
        Dim sName As String = Process.GetCurrentProcess.ProcessName
        ' With j0 off and j1 on, the source gets the handle count key, "HS:HandleCount:proc.NAME".
        Post("j0=false", "j1=true", "k0=" & sName)
        Dim iInterval As Double = CPU.CpuTimer.Interval
        CPU.CpuTimer.Interval = 300
        Try
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.ContainsKey("HS:HandleCount:proc." & sName)))
        Finally
            CPU.CpuTimer.Interval = iInterval
            Post("j1=false", "k0=")
        End Try
    End Sub

    <Fact>
    Public Sub ApcaccessStatusIsPublishedAsJson()
        Dim sBin As String = Path.Combine(F.AppPath, "bin", PluginFixture.PluginName)
        Directory.CreateDirectory(sBin)
        ' The program is copied into bin/PLUGINNAME under the app path, and n0 names it there.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "apcaccess.exe"), Path.Combine(sBin, "apcaccess.exe"), True)
        Post("n0=apcaccess.exe", "n1=300")
        Try
            Dim o As MqttReport = Nothing
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.TryGetValue("apcaccess/status:STATUS", o) AndAlso o.Payload = "ONLINE"))
            ' The test expects the status file beside the program to change the STATUS it reports.
            File.WriteAllText(Path.Combine(sBin, "apcupsd.status"), "STATUS=ONBATT")
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary("apcaccess/status:STATUS").Payload = "ONBATT"))
        Finally
            ' n1=0 is posted last, even when an assert fails.
            Post("n1=0")
        End Try
    End Sub

    <Fact>
    Public Sub DropdownsPostTheirIndexAndRowDeleteKeepsTheOthers()
        Dim sPort As String = "127.0.0.1:" & FreePort()
        Post("E7=" & sPort)
        Dim oSerial As SerialDevice = Nothing
        ' The rows are numbered anew when they are saved.
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.SerialDictionary.TryGetValue(sPort, oSerial) AndAlso F.Hs.GetINISetting("SERIAL", oSerial.Row, "", MqttAppModule.MQTT_INI_FILE).Contains(sPort)))
        ' The row found after saving is used, not 7. Index 1 of g gives Protocol "1", and index 3
        ' of q gives the decoder checked by name.
        Post("g" & oSerial.Row & "=1", "q" & oSerial.Row & "=3")
        Assert.True(PluginFixture.WaitFor(Function() oSerial.Protocol = "1" AndAlso oSerial.Decoder = "Jacuzzi"))
        Post("E" & oSerial.Row & "=")

        Dim n As Integer = MqttAppModule.gGW1000_IP.Length
        Post("S" & n & "=10.0.0.1", "S" & (n + 1) & "=10.0.0.2", "S" & n & "=")
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.gGW1000_IP.Length = n + 1))
        Assert.Equal("10.0.0.2", MqttAppModule.gGW1000_IP.Last)
        Post("S" & n & "=")
    End Sub

End Class
