Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports VALNEVIA
Imports Xunit

<Collection("Plugin")>
Public Class StartTests

    Private ReadOnly F As PluginFixture

    Public Sub New(fixture As PluginFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub StartRunsToItsEndAndServesItsPages()
        ' Version is the last setting BackgroundInitialization saves, after the CPU timer has read
        ' HomeSeer's plugin list.
        Assert.True(PluginFixture.WaitFor(Function() F.Hs.GetINISetting("General", "Version", "", MqttAppModule.MQTT_INI_FILE) <> ""), "start-up stopped before its end")
        Assert.Equal("1", F.Hs.GetINISetting("General", "FirstPass", "", MqttAppModule.MQTT_INI_FILE))
        Assert.True(CPU.PluginIndex.ContainsKey(PluginFixture.PluginName))
        Assert.Equal(PluginFixture.PluginName, F.Plugin.PluginFunction("Name", {}))

        ' The status and statistics topics are there for the MQTT page, waiting to be accepted as devices.
        For Each sName As String In MqttAppModule.arrStatisticsDeviceName
            Assert.True(MqttAppModule.MQTTReceiveDictionary.ContainsKey(MqttAppModule.STATISTICSTOPIC & sName), sName)
        Next

        Dim oPages = F.Hs.GetFeaturePages().Select(Function(p) p.PageFilename).ToList
        For Each sPage As String In {"MQTT", "Local", "Cloud", "StreetMap"}
            Assert.Contains(sPage & ".html", oPages)
            Assert.Contains("tab-pane", CStr(F.Plugin.PluginFunction("PagePreLoad", {sPage, ""})))
        Next
    End Sub

    ''' <summary>
    ''' The example host under the Shelly name on a new folder: its own INI file and page; POST
    ''' /shutdown runs OnShutdown, the process ends and the INI keeps what was saved, and HomeSeer
    ''' keeps a device made through the host under its ref.
    ''' </summary>
    <Fact>
    Public Sub ShellyModeStartsWithItsOwnIniAndStops()
        Dim sExe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ExampleHost.exe")
        If Not File.Exists(sExe) Then sExe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/ExampleHost/bin/Debug/net48/ExampleHost.exe"))
        Assert.True(File.Exists(sExe), "ExampleHost is not built: " & sExe)
        Dim sApp As String = F.AppPath & "-shelly"
        Dim sIni As String = Path.Combine(sApp, "Config", "branelorShelly.ini")
        Dim oFree As New TcpListener(IPAddress.Loopback, 0)
        oFree.Start()
        Dim iPort As Integer = CType(oFree.LocalEndpoint, IPEndPoint).Port
        Dim sUrl As String = "http://127.0.0.1:" & iPort & "/"
        oFree.Stop()

        Using oHost As Process = Process.Start(New ProcessStartInfo("mono", """" & sExe & """ " & iPort & " """ & sApp & """ mcsShelly") With {
                .UseShellExecute = False, .WorkingDirectory = Path.GetDirectoryName(sExe)})
            Try
                Assert.True(PluginFixture.WaitFor(Function() File.Exists(sIni) AndAlso File.ReadAllText(sIni).Contains("Version="), 60000), "Shelly start-up did not complete")
                Assert.False(File.Exists(Path.Combine(sApp, "Config", "zalreVex.ini")))
                Assert.DoesNotContain("LASTTRIGGERS=", File.ReadAllText(sIni))
                Dim iRef As Integer
                Using oWeb As New WebClient
                    Assert.Contains("tab-pane", oWeb.DownloadString(sUrl & "mcsShelly/-MQTT.html"))
                    iRef = CInt(oWeb.UploadString(sUrl & "device", "{""name"":""lamp"",""value"":3}"))
                    oWeb.UploadString(sUrl & "shutdown", "")
                End Using
                Assert.True(oHost.WaitForExit(30000), "the host process did not end")
                Dim sSaved As String = File.ReadAllText(sIni)
                Assert.Contains("LASTTRIGGERS=", sSaved)
                Assert.Contains("FirstPass=1", sSaved)
                Assert.Equal(3.0, CDbl(New HsController(sApp).GetPropertyByRef(iRef, EProperty.Value)))
            Finally
                If Not oHost.HasExited Then oHost.Kill()
            End Try
        End Using
    End Sub

End Class
