Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports HomeSeer.PluginSdk.Events
Imports Newtonsoft.Json
Imports VALNEVIA
Imports Xunit

''' <summary>
''' MQTT: the brokers the INI names (Debian's mosquitto, started here on a free port of 127.0.0.2),
''' the built-in broker on 127.0.0.1:1883, the subscriptions, and the statistics and status devices.
''' Broker settings are changed the way the MQTT page does: INI keys, then the broker list re-read.
''' Every test leaves the plugin with the built-in broker alone, as the fixture started it.
''' </summary>
<Collection("Plugin")>
Public Class MqttTests
    Implements IDisposable

    Private ReadOnly F As PluginFixture
    ''' <summary>
    ''' A temp folder of its own per test instance holds mosquitto's config and password file.
    ''' Dispose deletes it.
    ''' </summary>
    Private ReadOnly sMosquittoPath As String = Path.Combine(Path.GetTempPath(), "valnevia-mosquitto-" & Guid.NewGuid.ToString("N"))
    Private oMosquitto As Process
    ''' <summary>
    ''' 0 until mosquitto first starts. The port is then reused, so a restart listens where slot 1
    ''' already points.
    ''' </summary>
    Private iMosquittoPort As Integer

    Public Sub New(fixture As PluginFixture)
        F = fixture
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each test's cleanup: stop mosquitto, delete its folder, and start the built-in broker
        ' again if a test left its thread stopped.
        StopMosquitto()
        If Directory.Exists(sMosquittoPath) Then Directory.Delete(sMosquittoPath, True)
        If Not MqttAppModule.gInternalBrokerThreadActive Then StartBuiltInBroker()
        F.Hs.ClearTriggers()
        ' Resets the subscribe option of slots 0 to 5 to 0, which means subscribe to everything.
        For i As Integer = 0 To 5
            MqttAppModule.gSubscribeOption(i) = 0
        Next
        ' Leaves only the built-in broker in the slot list.
        SetBrokers({"127.0.0.1"}, {1883}, {""}, {""})
        ' the re-read clears the rejoin flag that a broker restart set
        MqttAppModule.gConnectToBroker(0) = True
        ' Slot 0's client must reconnect within 30 s, or the cleanup fails the test.
        Assert.True(PluginFixture.WaitFor(Function() Connected(0), 30000), "built-in broker not rejoined")
    End Sub

    <Fact>
    Public Sub ConnectsToTheBrokersOfTheIniAndRejoinsOneThatComesBack()
        StartMosquitto()
        ' Listens on mosquitto for slot 0's LWT topic and exits after one message (-C 1) or 40 s
        ' (-W 40).
        Dim oLwt As Process = StartClient("mosquitto_sub", MosquittoArgs() & " -C 1 -W 40 -t " & Quote(MqttAppModule.gLWTTopic(0)))
        ' Lets the subscriber connect before the plugin joins mosquitto, so it does not miss the
        ' "Online" message.
        Threading.Thread.Sleep(1000)
        ' Slot 0 stays the built-in broker, and slot 1 becomes mosquitto with user "user" and
        ' password "secret".
        SetBrokers({"127.0.0.1", "127.0.0.2"}, {1883, iMosquittoPort}, {"", "user"}, {"", "secret"})

        Assert.True(PluginFixture.WaitFor(Function() Connected(1), 30000), "not connected to mosquitto")
        Assert.True(oLwt.WaitForExit(20000))
        ' The LWT subscriber's single message is "Online".
        Assert.Equal("Online", oLwt.StandardOutput.ReadToEnd().Trim())
        ' "(2)" names the statistics topic of the second broker, slot 1.
        Assert.True(PluginFixture.WaitFor(Function() StatisticPayload("1A-Broker Connection Status(2)").Contains(":Online @"), 20000))
        Dim dSent As Date = Now
        Assert.Equal(0, Publish("valnevia/external", "1", False, MosquittoArgs()))
        ' gLastReceiveTime is indexed by slot, so index 1 is mosquitto. The message must be
        ' counted there, not on slot 0.
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.gLastReceiveTime(1) >= dSent), "not counted as broker 2's message")

        StopMosquitto()
        Assert.True(PluginFixture.WaitFor(Function() Not Connected(1), 20000), "loss of mosquitto not seen")
        ' Once mosquitto is killed, the status payload reports the disconnect.
        Assert.True(PluginFixture.WaitFor(Function() StatisticPayload("1A-Broker Connection Status(2)").Contains("Client Disconnected"), 20000))

        ' Starts mosquitto again on the saved port and config. The plugin must reconnect to it
        ' without any new settings.
        StartMosquitto()
        Assert.True(PluginFixture.WaitFor(Function() Connected(1), 30000), "not rejoined after mosquitto came back")
    End Sub

    <Fact>
    Public Sub WrongPasswordIsLoggedAsRefused()
        Dim bDebugLog As Boolean = MqttAppModule.gDebugLog
        ' Turns the debug log on so the connect responses are written to it. The old value is
        ' restored in Finally.
        MqttAppModule.gDebugLog = True
        Try
            StartMosquitto()
            ' Right user, wrong password for mosquitto.
            SetBrokers({"127.0.0.1", "127.0.0.2"}, {1883, iMosquittoPort}, {"", "user"}, {"", "wrong"})

            ' 5 is "Refused not authorized"; the MQTT thread names it in words only for its first five connects.
            Assert.True(PluginFixture.WaitFor(Function() DebugLog().Contains("Broker 2 127.0.0.2 Connect Response=5"), 30000), "refusal not logged")
            ' The refused slot stays disconnected.
            Assert.False(Connected(1))
        Finally
            MqttAppModule.gDebugLog = bDebugLog
        End Try
    End Sub

    <Fact>
    Public Sub SubscribesAsTheNoDiscoveryOptionSaysAndReSubscribes()
        ' Option 0 needs slot 0 connected first.
        Assert.True(PluginFixture.WaitFor(Function() Connected(0), 30000))
        ' 0: everything
        Assert.True(Receives("valnevia/any/topic"))

        ' 1: accepted topics and trigger topics; a "topic:payload" trigger subscribes its topic
        Dim oData As New HS4Plugin.TriggerData With {.Topic = "valnevia/trigger", .Payload = "on", .Seconds = 600}
        ' Registers a trigger of type 2 for event 900 with that JSON as its data, so option 1 has
        ' a trigger topic to subscribe.
        F.Hs.AddTrigger(PluginFixture.PluginName, 2, New TrigActInfo With {.UID = 1, .evRef = 900, .DataIn = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(oData))})
        ' Option 1 with no template: accepted topics and trigger topics only.
        SetOption(1, "")
        Assert.False(Receives("valnevia/any/topic"))
        ' The trigger topic is received when published with the trigger's payload.
        Assert.True(Receives("valnevia/trigger", "on"))

        ' 2: the template, with + and # filters
        SetOption(2, "valnevia/+/w,valnevia/all/#")
        ' Under option 2, the trigger topic is no longer subscribed.
        Assert.False(Receives("valnevia/trigger", "on"))
        Assert.True(Receives("valnevia/a/w"))
        ' "+" does not span two levels.
        Assert.False(Receives("valnevia/a/b/w"))
        ' "valnevia/all/#" also matches "valnevia/all" itself.
        Assert.True(Receives("valnevia/all"))
        Assert.True(Receives("valnevia/all/x/y"))
        Assert.False(Receives("valnevia/b/x"))
    End Sub

    <Fact>
    Public Sub BuiltInBrokerKeepsRetainedMessagesThroughAWatchdogRestart()
        ' Enables keeping retained messages in the retain file. Finally sets it back to "0".
        F.Hs.SaveINISetting("General", "MQTTBrokerRetain", "1", MqttAppModule.MQTT_INI_FILE)
        ' Re-reads the broker slots so the retain setting is picked up.
        SetBrokers({"127.0.0.1"}, {1883}, {""}, {""})
        Dim sFile As String = MqttAppModule.gDataPath & MqttAppModule.RETAINFILENAME
        Try
            Assert.Equal(0, Publish("valnevia/retained", "kept", True))
            Assert.Equal(0, Publish("valnevia/replaced", "first", True))
            Assert.Equal(0, Publish("valnevia/replaced", "second", True))
            Assert.Equal(0, Publish("valnevia/removed", "soon gone", True))
            ' An empty payload (-n) with retain clears the retained message of that topic.
            Assert.Equal(0, Publish("valnevia/removed", "", True))
            ' The file is written after the publishes, so the test waits for it. It holds only the
            ' latest retained topics.
            Assert.True(PluginFixture.WaitFor(Function() File.Exists(sFile) AndAlso File.ReadAllText(sFile).Contains("valnevia/replaced")))
            Assert.DoesNotContain("valnevia/removed", File.ReadAllText(sFile))

            ' The broker dies under the plugin. The heartbeat goes stale (set back here instead of
            ' waiting three minutes); the watchdog's first look stops the broker's thread, its next
            ' look starts a new broker.
            MqttAppModule.gMQTTInternalBroker.Stop()
            ' Sets the module's private heartbeat fields by reflection to make the heartbeat stale
            ' at once.
            SetPrivate("dLastHeartBeat", Now.AddMinutes(-10))
            SetPrivate("iHeartbeat", 5)
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.gMQTTInternalBroker Is Nothing, 30000), "watchdog did not stop the broker")
            ' Set again so the watchdog's next look also acts, this time starting the new broker.
            SetPrivate("iHeartbeat", 5)
            ' The new broker is running and slot 0 has reconnected to it.
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.gRestartBroker = MqttAppModule.BrokerStates.Running AndAlso Connected(0), 40000), "watchdog did not restart the broker")

            ' Waits for two messages, printed as "topic payload" lines (-v). Only the two retained
            ' topics that were kept should arrive.
            Dim sRetained As String = Subscribe("valnevia/#", 2)
            Assert.Contains("valnevia/retained kept", sRetained)
            Assert.Contains("valnevia/replaced second", sRetained)
            Assert.DoesNotContain("first", sRetained)
            Assert.DoesNotContain("valnevia/removed", sRetained)
        Finally
            ' Empty retained publishes clear both kept topics for later tests.
            Publish("valnevia/retained", "", True)
            Publish("valnevia/replaced", "", True)
            F.Hs.SaveINISetting("General", "MQTTBrokerRetain", "0", MqttAppModule.MQTT_INI_FILE)
        End Try
    End Sub

    <Fact>
    Public Sub BuiltInBrokerAsksForTheUserAndPasswordOfItsSlot()
        ' Gives slot 0 the user "hsuser" and password "hspass".
        SetBrokers({"127.0.0.1"}, {1883}, {"hsuser"}, {"hspass"})
        Try
            ' The new broker takes its credentials from slot 0's settings.
            RestartBuiltInBroker()
            ' An anonymous publish is refused, so mosquitto_pub exits with a nonzero code.
            Assert.NotEqual(0, Publish("valnevia/auth", "x", False))
            ' The same publish with slot 0's credentials succeeds.
            Assert.Equal(0, Publish("valnevia/auth", "x", False, "-h 127.0.0.1 -p 1883 -u hsuser -P hspass"))
            Assert.True(PluginFixture.WaitFor(Function() Connected(0), 30000), "plugin not rejoined with its slot's user")
        Finally
            ' Clears the credentials and restarts again, so the next test finds an open built-in
            ' broker.
            SetBrokers({"127.0.0.1"}, {1883}, {""}, {""})
            RestartBuiltInBroker()
        End Try
    End Sub

    <Fact>
    Public Sub StatusAndStatisticsDevicesFollowTheBrokerAndTheMessages()
        ' Each lookup makes the device if its statistics topic has none yet.
        Dim iStatus As Integer = StatisticsDevice("1A-Broker Connection Status")
        Dim iPublished As Integer = StatisticsDevice("2A-Publish Count")
        Dim iNotAssociated As Integer = StatisticsDevice("3B-Receive not-Associated Count")
        SetBrokers({"127.0.0.1"}, {1883}, {""}, {""})
        StopBuiltInBroker()
        ' While stopped, the status text reads "Last Online @".
        Assert.True(PluginFixture.WaitFor(Function() Text(iStatus).Contains("Last Online @"), 30000))
        StartBuiltInBroker()
        ' After the restart, the status value is 1 and the text shows ":Online @".
        Assert.True(PluginFixture.WaitFor(Function() Value(iStatus) = 1 AndAlso Text(iStatus).Contains(":Online @"), 30000))

        Dim lPublished As Long = MqttAppModule.gPublishCount
        ' Action 1 takes "topic=payload" and publishes it.
        Assert.True(F.Plugin.HandleAction(1, "valnevia/stat/out=1"))
        ' The publish count device must rise by at least one from the count read before.
        Assert.True(PluginFixture.WaitFor(Function() Value(iPublished) >= lPublished + 1))

        Dim dNotAssociated As Double = Value(iNotAssociated)
        ' This topic is associated with nothing, so receiving it raises the not-associated count.
        Assert.Equal(0, Publish("valnevia/stat/in", "1", False))
        Assert.True(PluginFixture.WaitFor(Function() Value(iNotAssociated) >= dNotAssociated + 1))
    End Sub

#Region "Helpers"

    ''' <summary>Points the broker slots at the given brokers and has the plugin re-read them; a client whose slot goes away is disconnected.</summary>
    Private Sub SetBrokers(aBroker As String(), aPort As Integer(), aUser As String(), aPassword As String())
        Dim sIni As String = MqttAppModule.MQTT_INI_FILE
        F.Hs.SaveINISetting("General", "MQTTBroker", """" & Join(aBroker, ";") & """", sIni)
        F.Hs.SaveINISetting("General", "MQTTBrokerPort", """" & String.Join(";", aPort) & """", sIni)
        F.Hs.SaveINISetting("General", "MQTTBrokerUsername", """" & Join(aUser, ";") & """", sIni)
        ' The joined passwords are encrypted with CryptVBS and the key "MQTT" before saving.
        F.Hs.SaveINISetting("General", "MQTTBrokerPassword", """" & hsCommon.CryptVBS(Join(aPassword, ";"), "MQTT") & """", sIni)
        ' Disconnects the clients of slots past the new broker count. Those slots are gone after
        ' the re-read.
        For i As Integer = aBroker.Length To MqttAppModule.oMQTTClient.Length - 1
            If MqttAppModule.oMQTTClient(i) IsNot Nothing Then MqttAppModule.oMQTTClient(i).Disconnect()
        Next
        ' GetBrokerInfo reads the INI keys into the module's arrays. ReDimBrokerInfo then sizes
        ' the per-broker arrays to the highest slot index, for example 1 for two brokers.
        MqttAppModule.GetBrokerInfo()
        MqttAppModule.ReDimBrokerInfo(MqttAppModule.gMQTTBroker.Length - 1)
    End Sub

    ''' <summary>Sets a subscribe option of the built-in broker's slot as the MQTT page does, then re-subscribes through HSPI.ReSubscribe.</summary>
    Private Sub SetOption(iOption As Integer, sTemplate As String)
        ' Only slot 0 is changed. The previous option is recorded before the new one is set.
        MqttAppModule.gSubscriptionTemplate(0) = sTemplate
        MqttAppModule.gPreviousSubscribeOption(0) = MqttAppModule.gSubscribeOption(0)
        MqttAppModule.gSubscribeOption(0) = iOption
        F.Plugin.RebuildTriggers()
        ' Gives the re-subscribe time to reach the broker before the next publish.
        Threading.Thread.Sleep(1000)
    End Sub

    ''' <summary>Stops the built-in broker's thread and starts a new broker with the slot's settings, as the watchdog does.</summary>
    Private Sub RestartBuiltInBroker()
        StopBuiltInBroker()
        StartBuiltInBroker()
    End Sub

    Private Sub StopBuiltInBroker()
        ' Setting the state to Restart makes the broker thread end. The wait holds until its
        ' active flag clears.
        MqttAppModule.gRestartBroker = MqttAppModule.BrokerStates.Restart
        Assert.True(PluginFixture.WaitFor(Function() Not MqttAppModule.gInternalBrokerThreadActive))
    End Sub

    Private Sub StartBuiltInBroker()
        ' Then waits for the state to become Running and asks slot 0 to connect again.
        MqttAppModule.StartMQTTBroker()
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.gRestartBroker = MqttAppModule.BrokerStates.Running))
        MqttAppModule.gConnectToBroker(0) = True
    End Sub

    ''' <summary>Publishes on the built-in broker and tells whether the plugin received it within 5 s.</summary>
    Private Function Receives(sTopic As String, Optional sPayload As String = "1") As Boolean
        ' Cleared first, so a topic received earlier cannot satisfy the wait.
        MqttAppModule.gLastReceiveTopic = ""
        Assert.Equal(0, Publish(sTopic, sPayload, False))
        Return PluginFixture.WaitFor(Function() MqttAppModule.gLastReceiveTopic = sTopic, 5000)
    End Function

    Private Shared Function Connected(iBroker As Integer) As Boolean
        Dim aClient = MqttAppModule.oMQTTClient
        ' Each check runs only if the one before it passed, so a shrunk client array or an empty
        ' slot returns False instead of failing.
        Return aClient IsNot Nothing AndAlso aClient.Length > iBroker AndAlso aClient(iBroker) IsNot Nothing AndAlso aClient(iBroker).isConnected
    End Function

    Private Shared Function StatisticPayload(sName As String) As String
        Dim oReport As MqttReport = Nothing
        ' Empty when the topic has not been received or its payload is Nothing.
        If MqttAppModule.MQTTReceiveDictionary.TryGetValue(MqttAppModule.STATISTICSTOPIC & sName, oReport) Then Return If(oReport.Payload, "")
        Return ""
    End Function

    ''' <summary>The device of a statistics topic; one is made as the MQTT page does when the topic is associated.</summary>
    Private Shared Function StatisticsDevice(sName As String) As Integer
        ' The statistics topic must already be in the receive dictionary, or the indexer throws.
        Dim oReport As MqttReport = MqttAppModule.MQTTReceiveDictionary(MqttAppModule.STATISTICSTOPIC & sName)
        ' With no device yet (Ref -1), InitNewSensor makes one. The Ref is then read from the same
        ' report.
        If oReport.Ref = -1 Then hsCommon.InitNewSensor(MqttAppModule.STATISTICSTOPIC & sName)
        Return oReport.Ref
    End Function

    Private Function Value(iRef As Integer) As Double
        Return CDbl(F.Hs.GetPropertyByRef(iRef, HomeSeer.PluginSdk.Devices.EProperty.Value))
    End Function

    Private Function Text(iRef As Integer) As String
        Return CStr(F.Hs.GetPropertyByRef(iRef, HomeSeer.PluginSdk.Devices.EProperty.StatusString))
    End Function

    Private Shared Function DebugLog() As String
        Dim sb As New StringBuilder
        ' Reads every debug file, since the log may span more than one.
        For Each sFile As String In Directory.GetFiles(MqttAppModule.gDataPath, "branelorMQTT Debug*.txt")
            ' FileShare.ReadWrite lets the file be read while the plugin still has it open for
            ' writing.
            Using oReader As New StreamReader(New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                sb.Append(oReader.ReadToEnd())
            End Using
        Next
        Return sb.ToString
    End Function

    Private Shared Sub SetPrivate(sField As String, oValue As Object)
        ' Static, non-public fields of MqttAppModule. GetField returns Nothing for an unknown
        ' name, so SetValue would throw.
        GetType(MqttAppModule).GetField(sField, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, oValue)
    End Sub

    Private Shared Function Publish(sTopic As String, sPayload As String, bRetain As Boolean, Optional sServer As String = "-h 127.0.0.1 -p 1883") As Integer
        Dim sArgs As String = sServer & " -q 1 -t " & Quote(sTopic) & If(sPayload = "", " -n", " -m " & Quote(sPayload)) & If(bRetain, " -r", "")
        Using oClient As Process = StartClient("mosquitto_pub", sArgs)
            oClient.WaitForExit(15000)
            ' mosquitto_pub exits with 0 when the publish succeeds.
            Return oClient.ExitCode
        End Using
    End Function

    Private Shared Function Subscribe(sFilter As String, iCount As Integer) As String
        ' -v prints "topic payload" per line, -C stops after iCount messages, and -W after 5 s.
        Using oClient As Process = StartClient("mosquitto_sub", "-h 127.0.0.1 -p 1883 -v -W 5 -C " & iCount.ToString & " -t " & Quote(sFilter))
            ' Reads all output before waiting, so a full output pipe cannot block the process.
            Dim sOut As String = oClient.StandardOutput.ReadToEnd()
            oClient.WaitForExit(10000)
            Return sOut
        End Using
    End Function

    Private Shared Function StartClient(sExe As String, sArgs As String) As Process
        ' UseShellExecute must be False for output to be redirected. Standard output is redirected
        ' so callers can read it.
        Return Process.Start(New ProcessStartInfo(sExe, sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
    End Function

    Private Shared Function Quote(s As String) As String
        Return """" & s & """"
    End Function

    Private Function MosquittoArgs() As String
        Return "-h 127.0.0.2 -p " & iMosquittoPort.ToString & " -u user -P secret"
    End Function

    ''' <summary>Starts Debian's mosquitto on 127.0.0.2 with user "user", password "secret"; again on the same port after a stop.</summary>
    Private Sub StartMosquitto()
        If iMosquittoPort = 0 Then
            ' Port 0 makes the OS pick a free port on 127.0.0.2. The listener is stopped at once
            ' so mosquitto can bind that port.
            Dim oListener As New TcpListener(IPAddress.Parse("127.0.0.2"), 0)
            oListener.Start()
            iMosquittoPort = CType(oListener.LocalEndpoint, IPEndPoint).Port
            oListener.Stop()
            Directory.CreateDirectory(sMosquittoPath)
            Dim sPasswords As String = Path.Combine(sMosquittoPath, "passwords")
            ' -c creates the password file, and -b takes user and password from the command line.
            StartClient("mosquitto_passwd", "-b -c " & Quote(sPasswords) & " user secret").WaitForExit(10000)
            ' mosquitto started as root reads it as its own user
            StartClient("chmod", "644 " & Quote(sPasswords)).WaitForExit(10000)
            File.WriteAllText(Path.Combine(sMosquittoPath, "mosquitto.conf"), "listener " & iMosquittoPort.ToString & " 127.0.0.2" & vbLf &
                              "allow_anonymous false" & vbLf & "password_file " & sPasswords & vbLf & "persistence false" & vbLf)
        End If
        oMosquitto = StartClient("mosquitto", "-c " & Quote(Path.Combine(sMosquittoPath, "mosquitto.conf")))
        ' Started means a TCP connect to the port succeeds within WaitFor's default time.
        Assert.True(PluginFixture.WaitFor(Function()
                                              Try
                                                  Using oTcp As New TcpClient("127.0.0.2", iMosquittoPort)
                                                      Return True
                                                  End Using
                                              Catch
                                                  Return False
                                              End Try
                                          End Function), "mosquitto did not start")
    End Sub

    Private Sub StopMosquitto()
        If oMosquitto Is Nothing Then Return
        ' Kill only if still running, then wait so the port is free for a restart.
        If Not oMosquitto.HasExited Then oMosquitto.Kill()
        oMosquitto.WaitForExit(10000)
        ' Cleared, so a second StopMosquitto, such as the one in Dispose, does nothing.
        oMosquitto = Nothing
    End Sub

#End Region

End Class
