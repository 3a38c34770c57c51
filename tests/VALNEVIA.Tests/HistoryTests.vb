Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports RX = System.Text.RegularExpressions.Regex
Imports HomeSeer.PluginSdk.Devices
Imports VALNEVIA
Imports Xunit

''' <summary>
''' History, external databases, charts and backups, driven through the MQTT page's History and
''' Chart tabs, received messages, device value changes and the script API. Debian's MariaDB and
''' influxdb are started here on free ports (their packages are installed by .ci/run); InfluxDB 2
''' is its stand-in in stubs/InfluxDB2. Topics under "hst/" belong to these tests.
''' </summary>
<Collection("Plugin")>
Public Class HistoryTests

    Private ReadOnly F As PluginFixture

    Public Sub New(fixture As PluginFixture)
        F = fixture
    End Sub

    Private Function Open(Optional sPage As String = "MQTT", Optional sQuery As String = "") As String
        ' PagePreLoad renders the page. By default it renders the MQTT page with no query.
        Dim sHtml As String = CStr(F.Plugin.PluginFunction("PagePreLoad", {sPage, sQuery}))
        ' The page id sits in a hidden input and is put in front of every postback after it.
        Return RX.Match(sHtml, "id='pageId'><input type='hidden' value='([^']*)'").Groups(1).Value
    End Function

    Private Function Post(sId As String, sControl As String, sValue As String) As String
        ' A postback is sent as "pageId + control=value" to MQTT.html. The reply text is returned.
        Return CStr(F.Plugin.PostBackProc("MQTT.html", sId & sControl & "=" & sValue, "", 0))
    End Function

    ''' <summary>Posts a control, then polls as the page does until a reply holds the text.</summary>
    Private Function PostFor(sId As String, sControl As String, sValue As String, sText As String) As String
        Dim sReply As String = ""
        Post(sId, sControl, sValue)
        Assert.True(PluginFixture.WaitFor(Function()
                                              ' "updatecounts" is the page's own poll. Its reply
                                              ' carries any pending output, so it is repeated for
                                              ' up to 15 s.
                                              sReply = Post(sId, "updatecounts", "1")
                                              Return sReply.Contains(sText)
                                          End Function, 15000), sControl & ": no reply with " & sText)
        Return sReply
    End Function

    Private Sub Receive(sTopic As String, ParamArray aPayloads() As String)
        ' The first message of a new topic registers it; the history starts with the next.
        For Each sPayload As String In {aPayloads(0)}.Concat(aPayloads)
            F.Plugin.PluginFunction("ReceiveMqttMessage", New String() {sTopic, sPayload})
            Threading.Thread.Sleep(1100)
        Next
    End Sub

    Private Function NewFeature(sName As String) As Integer
        Dim iDevice As Integer = F.Hs.CreateDevice(DeviceFactory.CreateDevice("Test").WithName(sName).PrepareForHs())
        ' The feature is made under a new device with the same name. Its ref, which takes the
        ' values, is returned.
        Return F.Hs.CreateFeatureForDevice(FeatureFactory.CreateFeature("Test").WithName(sName).PrepareForHsDevice(iDevice))
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a port, which is read and released for a server to take.
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Dim iPort As Integer = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
        Return iPort
    End Function

    ''' <summary>Starts a served program and waits until its port answers.</summary>
    Private Shared Function Serve(sFile As String, sArguments As String, iPort As Integer) As Process
        Dim oProcess As Process = Process.Start(New ProcessStartInfo(sFile, sArguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Assert.True(PluginFixture.WaitFor(Function()
                                              Try
                                                  ' The port counts as answering once a TCP connect to
                                                  ' it succeeds. Failures return False, so WaitFor
                                                  ' tries again for up to 30 s.
                                                  Using oClient As New TcpClient("127.0.0.1", iPort)
                                                      Return True
                                                  End Using
                                              Catch
                                                  Return False
                                              End Try
                                          End Function, 30000), sFile & " did not start")
        Return oProcess
    End Function

    <Fact>
    Public Sub MessageHistoryIsSavedAndShownOnHistoryTab()
        Dim sId As String = Open()
        Post(sId, "DaysOfHistory", "10")
        Post(sId, "RetainSubscribeHistory", "true")
        Post(sId, "RetainPublishHistory", "true")
        ' The wait ensures the postbacks have been applied before messages are received.
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.gDaysOfHistory = 10 AndAlso MqttAppModule.gRetainPublishHistory))
        Receive("hst/msg", "41", "42")
        ' A publish action is made so that the publish history also holds a row.
        Assert.True(F.Plugin.HandleAction(1, "hst/out=sent"))
        Post(sId, "SearchFilter1", "hst/")
        Dim sTable As String = PostFor(sId, "ShowHistory", "", "hst/out")
        Assert.Contains("hst/msg", sTable)
        Assert.Contains("sent", sTable)
    End Sub

    <Fact>
    Public Sub HistoryIsPrunedToDaysOfHistoryAndTopicsToTheTableLimit()
        MqttAppModule.gDaysOfHistory = 10
        ' Rows dated 2000 are inserted straight into the history tables. -777 is a ref with no
        ' device behind it.
        Database.ExecuteHistoryCommand("INSERT INTO MQTT_HISTORY (Sequence,Publish,LastDate,Topic,Payload) VALUES (0,0,'2000-01-01 00:00:00','hst/old','1')")
        Database.ExecuteHistoryCommand("INSERT INTO tblRef (Ref,LastDate,Value) VALUES (-777,'2000-01-01 00:00:00',1)")
        Database.SaveHistory("0", "hst/new", "2")
        ' The cut-off is gDaysOfHistory days before now, so the 2000 rows go and the row just
        ' saved stays.
        Database.PruneHistory(DateAdd("d", -MqttAppModule.gDaysOfHistory, Now))
        Database.PruneRef(DateAdd("d", -MqttAppModule.gDaysOfHistory, Now))
        Dim sId As String = Open()
        Post(sId, "SearchFilter1", "hst/")
        Dim sTable As String = PostFor(sId, "ShowHistory", "", "hst/new")
        Assert.DoesNotContain("hst/old", sTable)
        Assert.DoesNotContain("-777", PostFor(sId, "ShowDeviceHistory", "", "HistWindowDiv"))

        ' Over the topic limit the oldest topics without a device go, down to 3/4 of the limit:
        ' here one, this test's own topic, dated back to be the oldest.
        Receive("hst/limit", "1")
        ' The topic is dated 2000 and saved, which makes it the oldest topic in the database.
        MqttAppModule.MQTTReceiveDictionary("hst/limit").LastDate = #1/1/2000#
        Database.SaveReceive(MqttAppModule.MQTTReceiveDictionary("hst/limit"))
        Dim iCount As Integer = Database.TopicRecordCount()
        ' With N topics the limit becomes ceil((N − 1) / 0.75), whose three quarters is just at or
        ' above N − 1. For example, N = 300 gives 399, and 0.75 × 399 = 299.25.
        MqttAppModule.gTopicLimit = CInt(Math.Ceiling((MqttAppModule.MQTTReceiveDictionary.Count - 1) / 0.75))
        ' The trimming is called directly and finishes before the counts are checked.
        Database.RemoveRecordsThread()
        Assert.True(Database.TopicRecordCount() < iCount)
        Assert.False(MqttAppModule.MQTTReceiveDictionary.ContainsKey("hst/limit"))
        ' The limit is put back high, so later tests keep their topics.
        MqttAppModule.gTopicLimit = 10000
    End Sub

    <Fact>
    Public Sub DeviceValuesGoToSQLiteHistory()
        Dim iRef As Integer = NewFeature("hst device")
        Dim sId As String = Open()
        ' "1" puts every device into SQLite history, and "0" takes them out again.
        Post(sId, "DeviceHistoryAll", "1")
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.SQLiteDeviceList.Contains(iRef)))
        F.Hs.UpdateFeatureValueByRef(iRef, 17.25)
        ' Waits until the host has delivered the value change to the plugin.
        Assert.True(F.Hs.WaitForEvents(10000))
        Assert.Contains("17.25", PostFor(sId, "ShowDeviceHistory", "", iRef.ToString))
        Post(sId, "DeviceHistoryAll", "0")
        Assert.True(PluginFixture.WaitFor(Function() Not MqttAppModule.SQLiteDeviceList.Contains(iRef)))
    End Sub

    <Fact>
    Public Sub ExternalDatabasesAreWrittenAndReadBack()
        Dim sData As String = Path.Combine(F.AppPath, "services")
        ' Three free ports: MariaDB, InfluxDB 1 HTTP and InfluxDB 2. Another one is taken later
        ' for influxd's other bind address.
        Dim iMySQL As Integer = FreePort(), iInflux As Integer = FreePort(), iInflux2 As Integer = FreePort()
        Directory.CreateDirectory(Path.Combine(sData, "influx"))
        ' Creates a new data folder in which root logs in by password authentication rather than
        ' by socket.
        Process.Start(New ProcessStartInfo("mariadb-install-db", "--no-defaults --datadir=" & sData & "/mysql --user=root --auth-root-authentication-method=normal") With {.UseShellExecute = False, .RedirectStandardOutput = True}).WaitForExit()
        File.WriteAllText(Path.Combine(sData, "influx.conf"), "reporting-enabled = false" & vbLf & "bind-address = ""127.0.0.1:" & FreePort() & """" & vbLf &
                          "[meta]" & vbLf & "dir = """ & sData & "/influx/meta""" & vbLf & "[data]" & vbLf & "dir = """ & sData & "/influx/data""" & vbLf & "wal-dir = """ & sData & "/influx/wal""" & vbLf & "query-log-enabled = false" & vbLf &
                          "[http]" & vbLf & "bind-address = ""127.0.0.1:" & iInflux & """" & vbLf & "log-enabled = false" & vbLf & "[logging]" & vbLf & "level = ""error""" & vbLf)
        Dim aServed As Process() = {
            Serve("mariadbd", "--user=root --pid-file=" & sData & "/mysql.pid --datadir=" & sData & "/mysql --socket=" & sData & "/mysql.sock --port=" & iMySQL & " --bind-address=127.0.0.1", iMySQL),
            Serve("influxd", "-config " & sData & "/influx.conf", iInflux)}
        ' Adds user hst with no password from any host and every privilege. The anonymous local
        ' user is dropped so that it does not take precedence over hst on loopback logins.
        Process.Start(New ProcessStartInfo("mariadb", "-S " & sData & "/mysql.sock -uroot -e ""CREATE USER 'hst'@'%'; GRANT ALL ON *.* TO 'hst'@'%'; DROP USER IF EXISTS ''@'localhost'""") With {.UseShellExecute = False}).WaitForExit()
        Dim oInflux2 As New InfluxDB2.InfluxServer(iInflux2)
        oInflux2.Start()
        Dim sId As String = Open()
        Try
            ' Every device goes to the external database; its first change names its field.
            Dim iRef As Integer = NewFeature("hst outside")
            Post(sId, "DeviceHistoryAll", "2")
            ' Postbacks are handled in turn: once the page has answered the next one, the setting has
            ' rebuilt its list of fields, which would drop a field named before.
            PostFor(sId, "HistPageNum", "0", "HistPageNumDiv")
            Assert.Equal(2, MqttAppModule.gDeviceHistoryAll)
            F.Hs.UpdateFeatureValueByRef(iRef, 1)
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.InfluxFieldNameDictionary.ContainsKey(iRef)))
            Dim sField As String = MqttAppModule.InfluxFieldNameDictionary(iRef)
            ' Reads run from one second before now to one second after the moment of reading.
            Dim dStart As Date = Now.AddSeconds(-1)
            Dim Read As Func(Of String) = Function() CStr(F.Plugin.PluginFunction("ReadDatabase", New String() {iRef.ToString, dStart.ToString, Now.AddSeconds(1).ToString}))

            ' ExternalDatabase 2, 0, 1: MySQL, InfluxDB 1, InfluxDB 2, each given its address. The
            ' script's WriteDatabase is repeated until the database made for the new setting takes
            ' it; then a device change goes through the write queue.
            For Each aEngine As String() In New String()() {New String() {"2", "127.0.0.1;Port=" & iMySQL, "hst"}, New String() {"0", "127.0.0.1:" & iInflux, ""}, New String() {"1", "127.0.0.1:" & iInflux2, "org"}}
                ' Each entry holds the engine number, the address and the organisation.
                Dim iEngine As Integer = CInt(aEngine(0))
                Post(sId, "ExternalDatabase", aEngine(0))
                Post(sId, "InfluxOrg", aEngine(2))
                Post(sId, "InfluxIP", aEngine(1))
                Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.gExternalDatabase = iEngine AndAlso MqttAppModule.gInfluxIP = aEngine(1)))
                Assert.True(PluginFixture.WaitFor(Function()
                                                      ' The write is repeated on every poll, so it
                                                      ' succeeds once the new database connection is
                                                      ' ready.
                                                      F.Plugin.PluginFunction("WriteDatabase", New String() {iRef.ToString, sField, (5300 + iEngine).ToString})
                                                      Return Read().Contains((5300 + iEngine).ToString)
                                                  End Function), "engine " & iEngine & " script write: " & Read())
                ' The values are distinct per engine, for example 4302 for MySQL, so a read cannot
                ' match an earlier engine's row.
                F.Hs.UpdateFeatureValueByRef(iRef, 4300 + iEngine)
                Assert.True(PluginFixture.WaitFor(Function() Read().Contains((4300 + iEngine).ToString)), "engine " & iEngine & " device write: " & Read())
            Next

            ' SQL Server can't be reached here: the write is logged and the plugin goes on.
            Post(sId, "InfluxIP", "127.0.0.1,1;Connect Timeout=1")
            Post(sId, "ExternalDatabase", "3")
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.gExternalDatabase = 3))
            ' The call still returns "0" even though the write failed.
            Assert.Equal("0", F.Plugin.PluginFunction("WriteDatabase", New String() {iRef.ToString, sField, "1"}))
            Assert.Contains(F.Hs.GetLog(), Function(s) s.Contains("SQLServerExecuteCommand"))
        Finally
            ' Stops both servers and resets the settings, so later tests find no external
            ' database.
            oInflux2.Stop()
            For Each oProcess As Process In aServed
                oProcess.Kill()
            Next
            Post(sId, "InfluxIP", "")
            Post(sId, "ExternalDatabase", "0")
            Post(sId, "DeviceHistoryAll", "0")
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.gExternalDatabase = 0 AndAlso MqttAppModule.gDeviceHistoryAll = 0 AndAlso MqttAppModule.gInfluxIP = "", 30000))
        End Try
    End Sub
    <Fact>
    Public Sub InfluxLinesEscapeTagsAndAWriteWithoutAddressIsSkipped()
        Dim iPort As Integer = FreePort()
        Dim oInflux2 As New InfluxDB2.InfluxServer(iPort)
        oInflux2.Start()
        Try
            MqttAppModule.gExternalDatabase = ExternalDatabaseOption.InfluxDB2
            MqttAppModule.gInfluxIP = "127.0.0.1:" & iPort
            ' "room=Big Hall" gives a tag with a space, and "x=a=b" splits at the first "=".
            ' "plain", with no "=", is stored as Unknown2, the third entry. "empty=" gets the
            ' value Unknown.
            MqttAppModule.gInfluxFields = "room=Big Hall,x=a=b,plain,empty="
            MqttAppModule.MakeInfluxURI()
            ' The comma is replaced by gDecimal so the value is in the local decimal form. It is
            ' still stored as 21.5.
            Assert.Equal("", MqttAppModule.WriteInflux({"1", "Living Room", "21,5".Replace(",", MqttAppModule.gDecimal)}))
            ' Single requires exactly one point for that device.
            Dim oPoint As InfluxDB2.InfluxServer.Point = oInflux2.Points.Single(Function(p) p.Tags("device") = "Living Room")
            Assert.Equal("Living Room", oPoint.Tags("device"))
            Assert.Equal("Big Hall", oPoint.Tags("room"))
            Assert.Equal("a=b", oPoint.Tags("x"))
            Assert.Equal("plain", oPoint.Tags("Unknown2"))
            Assert.Equal("Unknown", oPoint.Tags("empty"))
            Assert.Equal("21.5", oPoint.Fields("value"))

            ' InfluxDB 1 or 2 with no address writes nothing and goes on.
            MqttAppModule.gInfluxIP = ""
            MqttAppModule.MakeInfluxURI()
            For Each eOption As ExternalDatabaseOption In {ExternalDatabaseOption.InfluxDB, ExternalDatabaseOption.InfluxDB2}
                MqttAppModule.gExternalDatabase = eOption
                ' With no address, each engine writes nothing and returns "".
                Assert.Equal("", MqttAppModule.WriteInflux({"1", "a", "1"}))
            Next
        Finally
            oInflux2.Stop()
            MqttAppModule.gExternalDatabase = 0
            MqttAppModule.gInfluxIP = ""
            MqttAppModule.gInfluxFields = ""
            ' The URI is rebuilt from the cleared settings.
            MqttAppModule.MakeInfluxURI()
        End Try
    End Sub

    <Fact>
    Public Sub ChartsAreDrawnForPopupsAndSavedOnTheChartTab()
        MqttAppModule.gDaysOfHistory = 10
        MqttAppModule.gRetainSubscribeHistory = True
        Receive("hst/chart", "3", "7", "5")
        ' A Popup with Payload= draws a chart of the topic into a PNG under html/VALNEVIA.
        Dim sHtml As String = CStr(F.Plugin.PluginFunction("PagePreLoad", {"Popup", "Popup?Payload=hst/chart"}))
        Dim sPlot As String = RX.Match(sHtml, "<img src='/VALNEVIA/(plot\d+\.png)'>").Groups(1).Value
        Assert.NotEqual("", sPlot)
        Dim sFile As String = Path.Combine(F.AppPath, "html", "VALNEVIA", sPlot)
        ' &H89 is the first byte of the PNG signature.
        Assert.Equal(&H89, File.ReadAllBytes(sFile)(0))

        ' The Chart tab: pick the topic, save the chart, show it, and open it as a Chart= popup.
        MqttAppModule.MQTTReceiveDictionary("hst/chart").Chart = True      'the X (chart) box of its row
        ' The chart list is rebuilt so the marked topic is offered.
        MqttAppModule.BuildChartList()
        Dim sId As String = Open()
        ' Reads the option texts of the ChartTopic10 select and finds the index of hst/chart,
        ' which is then posted as the choice.
        Dim iTopic As Integer = Array.IndexOf(RX.Matches(RX.Match(PostFor(sId, "ChartTopic10", "0", "ChartSelectDiv"), "ChartTopic10.*?</select>").Value, "<option[^>]*>([^<]*)<").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray, "hst/chart")
        Assert.True(iTopic > 0, "topic not offered")
        PostFor(sId, "ChartTopic10", iTopic.ToString, "hst/chart")
        Post(sId, "ChartSaveName", "hstchart")
        ' The chart covers yesterday through today, in ISO form.
        MqttAppModule.gChartDates = Now.AddDays(-1).ToString("yyyy-MM-dd") & "," & Now.ToString("yyyy-MM-dd")
        Post(sId, "ChartSave", "")
        ' Saved charts are kept in the INI's CHART section under their name.
        Assert.True(PluginFixture.WaitFor(Function() F.Hs.GetINISetting("CHART", "hstchart", "", MqttAppModule.MQTT_INI_FILE).Contains("ChartTopic1:hst/chart")), String.Join(";", F.Hs.GetIniSection("CHART", MqttAppModule.MQTT_INI_FILE).Values))
        ' ISO dates come back as the two dates they were.
        Assert.Contains("ChartDates:" & Now.AddDays(-1).ToString("yyyy/MM/dd") & "-" & Now.ToString("yyyy/MM/dd") & ",", F.Hs.GetINISetting("CHART", "hstchart", "", MqttAppModule.MQTT_INI_FILE))
        ' Backslashes are removed because the reply holds the markup escaped.
        Assert.Matches("<img src='/VALNEVIA/plot\d+\.png'>", PostFor(sId, "ShowChart", "", "ChartWindowDiv").Replace("\", ""))
        Dim sName As String = CStr(F.Plugin.PluginFunction("PagePreLoad", {"Popup", "Popup?Chart=hstchart"}))
        ' The plot file name is taken from the popup's markup.
        Dim sChart As String = Path.Combine(F.AppPath, "html", "VALNEVIA", RX.Match(sName, "plot\d+\.png").Value)
        Assert.True(PluginFixture.WaitFor(Function() File.Exists(sChart)), "no file " & sName)
        Post(sId, "ChartDelete", "")
        ' Deleting removes the chart's key from the INI.
        Assert.True(PluginFixture.WaitFor(Function() F.Hs.GetINISetting("CHART", "hstchart", "", MqttAppModule.MQTT_INI_FILE) = ""))
    End Sub

    <Fact>
    Public Sub BackupZipsTrimsAndRestoresTheIni()
        Dim sBackup As String = Path.Combine(F.AppPath, "backup")
        ' A dated folder far older than the 7 days set below, which the backup must remove.
        Dim sOld As String = Path.Combine(sBackup, "2000-1-1")
        Directory.CreateDirectory(sOld)
        File.WriteAllText(Path.Combine(sOld, "old.zip"), "x")
        Directory.CreateDirectory(Path.Combine(F.AppPath, "Data"))
        ' A host data file, so HSData.zip has something to hold.
        File.WriteAllText(Path.Combine(F.AppPath, "Data", "HomeSeerData.json"), "{}")
        Dim sId As String = Open()
        Post(sId, "BackupDatabase", sBackup)
        Post(sId, "BackupDuration", "7")
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.gBackupDatabase = sBackup AndAlso MqttAppModule.gBackupDuration = 7))
        ' BackupFiles is a private shared method, so it is called by reflection.
        GetType(MqttAppModule).GetMethod("BackupFiles", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing)
        ' The folder name is year-month-day without leading zeros, the same form as the old
        ' folder.
        Dim sToday As String = Path.Combine(sBackup, Now.Year & "-" & Now.Month & "-" & Now.Day)
        For Each sZip As String In {"Config.zip", "Data.zip", "HSData.zip"}
            Assert.True(File.Exists(Path.Combine(sToday, sZip)), sZip)
        Next
        Assert.False(Directory.Exists(sOld))

        ' At the next start an INI without its Version key is taken back from the latest backup.
        Dim oInitialInit As Reflection.MethodInfo = GetType(hsCommon).GetMethod("InitialInit", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' The first run, with the INI still whole, sets up the later restore.
        oInitialInit.Invoke(Nothing, Nothing)
        Dim sIni As String = Path.Combine(F.AppPath, "Config", MqttAppModule.MQTT_INI_FILE)
        Dim sSaved As String = File.ReadAllText(sIni)
        ' Both the INI and its .bak lose the Version key, so only the backup can restore it.
        File.WriteAllText(sIni, "[General]" & vbLf)
        File.WriteAllText(sIni & ".bak", "[General]" & vbLf)                 'HS's copy, no better
        oInitialInit.Invoke(Nothing, Nothing)
        ' The restored INI must equal the one saved before it was cut down.
        Assert.Equal(sSaved, File.ReadAllText(sIni))
    End Sub

End Class
