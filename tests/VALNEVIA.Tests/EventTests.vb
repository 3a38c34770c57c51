Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Security.Authentication
Imports System.Text
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Events
Imports MQTTnet.Client
Imports MQTTnet.Formatter
Imports Newtonsoft.Json
Imports VALNEVIA
Imports Xunit

''' <summary>
''' Event actions (HandleAction 1 publish, 2 publication list, 3 WLED playlist), the three triggers
''' (message, timeout, broker connection) and the script API through PluginFunction, on the
''' fixture's internal broker at 127.0.0.1:1883.
''' </summary>
<Collection("Plugin")>
Public Class EventTests

    Private ReadOnly F As PluginFixture

    Public Sub New(fixture As PluginFixture)
        ' The fixture is the one xUnit shares across the "Plugin" collection, so the plugin, the
        ' host and the broker are shared with the other classes of that collection. For that
        ' reason each test here keeps to its own ev/ topics and its own event refs.
        F = fixture
    End Sub

    ''' <summary>A client of the internal broker that keeps every "topic payload" it receives on ev/#.</summary>
    Private Function Listen(oReceived As ConcurrentQueue(Of String)) As ClientSetup
        ' The client connects to the internal broker on loopback with SslProtocols.None and MQTT
        ' 3.1.1, the same broker the plugin publishes to.
        Dim oClient As New ClientSetup("127.0.0.1", 1883, False, Nothing, Nothing, SslProtocols.None, MqttProtocolVersion.V311, Nothing)
        ' Each payload is decoded as UTF-8 and joined to its topic with one space. For example,
        ' topic ev/act with payload on is stored as "ev/act on", the form the tests search for.
        AddHandler oClient.MqttMsgPublishReceived, Sub(s, e) oReceived.Enqueue(e.Topic & " " & Encoding.UTF8.GetString(e.Payload))
        ' A new random client id on every call keeps two listeners from taking over each other's
        ' session. The connect call must return 0.
        Assert.Equal(0, CInt(oClient.Connect("evtest" & Guid.NewGuid.ToString("N"), "", "", False, 0, False, "", "", True, 60)))
        oClient.Subscribe({"ev/#"}, {CByte(0)})
        ' The pause gives the subscription time to take effect before the caller publishes. A
        ' message sent earlier could go unseen.
        Threading.Thread.Sleep(300)
        Return oClient
    End Function

    ''' <summary>An HTTP endpoint on a free port that keeps every "METHOD path body" it is sent.</summary>
    Private Function Serve(oReceived As ConcurrentQueue(Of String), ByRef iPort As Integer) As HttpListener
        ' Binding to port 0 lets the system pick a free port. The port is read, then released, so
        ' the HttpListener can take it.
        Dim oProbe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oProbe.Start()
        iPort = CType(oProbe.LocalEndpoint, IPEndPoint).Port
        oProbe.Stop()
        Dim oListener As New HttpListener
        oListener.Prefixes.Add("http://127.0.0.1:" & iPort & "/")
        oListener.Start()
        ' Requests are served one at a time on a background thread, so a blocked GetContext does
        ' not keep the test process alive.
        Dim oThread As New Threading.Thread(Sub()
                                                While oListener.IsListening
                                                    ' The empty Catch takes the exception GetContext
                                                    ' raises once a test's Finally stops the listener,
                                                    ' and any failed request. The loop then checks
                                                    ' IsListening again and ends.
                                                    Try
                                                        Dim oContext As HttpListenerContext = oListener.GetContext()
                                                        Using oReader As New StreamReader(oContext.Request.InputStream)
                                                            oReceived.Enqueue(oContext.Request.HttpMethod & " " & oContext.Request.Url.AbsolutePath & " " & oReader.ReadToEnd())
                                                        End Using
                                                        ' Every request is answered with the JSON body {}
                                                        ' and the default status, whatever it asked for.
                                                        Dim aReply As Byte() = Encoding.UTF8.GetBytes("{}")
                                                        oContext.Response.OutputStream.Write(aReply, 0, aReply.Length)
                                                        oContext.Response.Close()
                                                    Catch
                                                    End Try
                                                End While
                                            End Sub) With {.IsBackground = True}
        oThread.Start()
        Return oListener
    End Function

    ''' <summary>The first value of a query on one of the plugin's SQLite files, read as the program stored it.</summary>
    Private Function Scalar(sFile As String, sSQL As String) As Object
        ' The SQLite connection type is found by reflection among the assemblies already loaded.
        ' First throws if no loaded assembly is named Mono.Data.Sqlite.
        Dim tConnection As Type = AppDomain.CurrentDomain.GetAssemblies().First(Function(a) a.GetName().Name = "Mono.Data.Sqlite").GetType("Mono.Data.Sqlite.SqliteConnection")
        Using oConnection As Common.DbConnection = CType(Activator.CreateInstance(tConnection, "Data Source=" & sFile & ";Version=3"), Common.DbConnection)
            oConnection.Open()
            Using oCommand As Common.DbCommand = oConnection.CreateCommand()
                oCommand.CommandText = sSQL
                ' ExecuteScalar gives the first column of the first row as the provider read it,
                ' so callers convert it, for example with CLng for an integer column. A query with
                ' no row gives Nothing.
                Return oCommand.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>Adds an event's trigger as HS keeps it and tells the plugin, as the host does.</summary>
    Private Function AddTrigger(iType As Integer, iEvRef As Integer, oData As HS4Plugin.TriggerData) As TrigActInfo
        ' The trigger data is serialized to JSON and kept as UTF-8 bytes in DataIn, with UID 1 on
        ' every trigger. Triggers are therefore told apart by evRef alone.
        Dim oTrigger As New TrigActInfo With {.evRef = iEvRef, .UID = 1, .DataIn = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(oData))}
        F.Hs.AddTrigger(PluginFixture.PluginName, iType, oTrigger)
        ' RebuildTriggers runs only after the host holds the new trigger, so the plugin's rebuild
        ' can find it among the host's triggers.
        F.Plugin.RebuildTriggers()
        Return oTrigger
    End Function

    Private Function Fired(iEvRef As Integer) As Integer
        ' Counts the host's fired-trigger records for one event ref. The host keeps these records
        ' across tests, so each test uses refs of its own (601–604, 610–615, 620).
        Return F.Hs.GetFiredTriggers().Where(Function(t) t.Trigger.evRef = iEvRef).Count
    End Function

    <Fact>
    Public Sub PublishActionReachesTheBroker()
        Dim oReceived As New ConcurrentQueue(Of String)
        Dim oClient As ClientSetup = Listen(oReceived)
        Try
            ' Action 1 takes "topic=payload". Here it publishes on to ev/act.
            Assert.True(F.Plugin.HandleAction(1, "ev/act=on"))
            Assert.True(PluginFixture.WaitFor(Function() oReceived.Contains("ev/act on")))
        Finally
            ' The client is disconnected in Finally, so a failed wait does not leave a listener
            ' subscribed for later tests.
            oClient.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub PublicationListActionSendsEachLine()
        ' A publication list is a .pub file in the data folder with one topic=payload line each.
        ' The action names the file without its extension.
        File.WriteAllText(MqttAppModule.gDataPath & "evlist.pub", "ev/pub1=one" & vbLf & "ev/pub2=two" & vbLf)
        Dim oReceived As New ConcurrentQueue(Of String)
        Dim oClient As ClientSetup = Listen(oReceived)
        Try
            Assert.True(F.Plugin.HandleAction(2, "evlist"))
            Assert.True(PluginFixture.WaitFor(Function() oReceived.Contains("ev/pub1 one") AndAlso oReceived.Contains("ev/pub2 two")))
            ' A list name with no file behind it makes the action return False.
            Assert.False(F.Plugin.HandleAction(2, "evmissing"))
        Finally
            oClient.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub PlaylistActionPostsToTheLight()
        Dim oReceived As New ConcurrentQueue(Of String)
        Dim iPort As Integer
        Dim oLight As HttpListener = Serve(oReceived, iPort)
        ' The .wled file holds the playlist JSON. The action wraps it as {"playlist": ...} and
        ' posts it to /json/state at the light's address, as the awaited request shows.
        File.WriteAllText(MqttAppModule.gDataPath & "evparty.wled", "{""ps"":[1,2]}" & vbLf)
        ' The light is looked up by its topic in WLEDIPDictionary. Here that topic points at this
        ' test's endpoint.
        MqttAppModule.WLEDIPDictionary("wled/evlight") = "127.0.0.1:" & iPort
        Try
            Assert.True(F.Plugin.HandleAction(3, "wled/evlight=evparty"))
            Assert.True(PluginFixture.WaitFor(Function() oReceived.Contains("POST /json/state {""playlist"":{""ps"":[1,2]}}")))
            ' A light the Local page does not know gets nothing.
            Assert.False(F.Plugin.HandleAction(3, "wled/unknown=evparty"))
        Finally
            ' Removing the entry and stopping the listener leaves the shared dictionary without a
            ' port that no longer answers.
            MqttAppModule.WLEDIPDictionary.Remove("wled/evlight")
            oLight.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub MessageTriggerFiresForAMatchingPayloadOnly()
        ' Type 1 is the message trigger: topic ev/door, payload filter "open".
        AddTrigger(1, 601, New HS4Plugin.TriggerData With {.Topic = "ev/door", .Payload = "open"})
        Dim oReceived As New ConcurrentQueue(Of String)
        Dim oClient As ClientSetup = Listen(oReceived)
        Try
            ' "closed" does not contain "open", so it must not fire. "now open" contains it, so it
            ' must fire once.
            oClient.Publish("ev/door", "closed", 0, False)
            oClient.Publish("ev/door", "now open", 0, False)
            Assert.True(PluginFixture.WaitFor(Function() Fired(601) = 1))
            ' The extra half second lets any late second firing show up before the count is
            ' checked again.
            Threading.Thread.Sleep(500)
            Assert.Equal(1, Fired(601))
        Finally
            oClient.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub TimeoutTriggerFiresWhenNothingComes()
        ' Type 2 fires when ev/quiet gets no message for Seconds = 1. The test allows up to 5 s
        ' and checks only for at least one firing.
        AddTrigger(2, 602, New HS4Plugin.TriggerData With {.Topic = "ev/quiet", .Seconds = 1})
        Assert.True(PluginFixture.WaitFor(Function() Fired(602) > 0, 5000))
    End Sub

    <Fact>
    Public Sub BrokerTriggersFireWhenTheBrokerStopsAndReturns()
        ' Type 3 triggers watch broker 0. One fires on Connected = False and the other on
        ' Connected = True.
        AddTrigger(3, 603, New HS4Plugin.TriggerData With {.Broker = 0, .Connected = False})
        AddTrigger(3, 604, New HS4Plugin.TriggerData With {.Broker = 0, .Connected = True})
        MqttAppModule.gMQTTInternalBroker.Stop()
        Try
            Assert.True(PluginFixture.WaitFor(Function() Fired(603) = 1, 20000))
        Finally
            ' The broker is restarted in Finally, so the other tests get it back even when the
            ' disconnect wait fails.
            MqttAppModule.gMQTTInternalBroker.Start()
        End Try
        Assert.True(PluginFixture.WaitFor(Function() Fired(604) = 1, 30000))
        ' The core reports "disconnected" again on every status pass; the trigger fired once.
        Assert.Equal(1, Fired(603))
    End Sub

    <Fact>
    Public Sub ScriptMessagingCalls()
        Directory.CreateDirectory(Path.Combine(F.AppPath, "scripts"))
        ' The script may be empty. Registering only checks that the file is in AppPath/scripts,
        ' and the host records the calls instead of running them, as GetScriptCalls shows below.
        File.WriteAllText(Path.Combine(F.AppPath, "scripts", "evscript.vb"), "")
        Dim oReceived As New ConcurrentQueue(Of String)
        Dim oClient As ClientSetup = Listen(oReceived)
        Try
            ' The arguments are topic, payload, QoS name and retain flag. The call returns 0 when
            ' the message was sent.
            Assert.Equal(0, F.Plugin.PluginFunction("SendMqttMessage", New String() {"ev/script", "hi", "AT_MOST_ONCE", "false"}))
            Assert.True(PluginFixture.WaitFor(Function() oReceived.Contains("ev/script hi")))
        Finally
            oClient.Disconnect()
        End Try
        ' Registering returns 1 for a file in scripts and -1 for a file that is not there.
        Assert.Equal(1, F.Plugin.PluginFunction("RegisterTopicReceivedScript", New String() {"evscript.vb", "Main", "ev/in/#"}))
        Assert.Equal(-1, F.Plugin.PluginFunction("RegisterTopicReceivedScript", New String() {"nofile.vb", "Main", "ev/in/#"}))
        ' ReceiveMqttMessage feeds a message as if it had arrived. ev/in/a matches ev/in/#, so the
        ' script's Main is called with topic and payload as its parameters.
        Assert.Equal(0, F.Plugin.PluginFunction("ReceiveMqttMessage", New String() {"ev/in/a", "42"}))
        Assert.True(PluginFixture.WaitFor(Function() F.Hs.GetScriptCalls().Any(Function(c) c.Script = "evscript.vb" AndAlso c.Func = "Main" AndAlso
                                                                               String.Join(",", CType(c.Param, String())) = "ev/in/a,42")))
        ' Replacement evaluates what lies between << and >>: 2*3 gives 6, so "x=<<2*3>>" becomes
        ' "x=6".
        Assert.Equal("x=6", F.Plugin.PluginFunction("Replacement", New String() {"x=<<2*3>>"}))
    End Sub

    <Fact>
    Public Sub ScriptPropertyCalls()
        Assert.Equal(0, F.Plugin.PluginFunction("ReceiveMqttMessage", New String() {"ev/lamp", "1"}))
        ' The first message of a topic adds it to MQTTReceiveDictionary. EditPropertyByTopic needs
        ' it there.
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.ContainsKey("ev/lamp")))
        Dim iRef As Integer = F.Hs.CreateDevice(DeviceFactory.CreateDevice("").WithName("Lamp").PrepareForHs())
        ' An empty string is the success reply. Setting Ref ties the topic to the new device,
        ' which lets the following calls find it by ref.
        Assert.Equal("", F.Plugin.PluginFunction("EditPropertyByTopic", New String() {"ev/lamp", "Ref", iRef.ToString}))
        Assert.Equal("", F.Plugin.PluginFunction("EditPropertyByRef", New String() {iRef.ToString, "History", "True"}))
        ' The same report object is kept, so the later checks see AddVSP and ClearVSP change it in
        ' place.
        Dim oReport As MqttReport = MqttAppModule.MQTTReceiveDictionary("ev/lamp")
        Assert.True(oReport.History)
        ' Kept for the next start: the association row of the ref holds the change.
        Assert.Equal(1L, CLng(Scalar(MqttAppModule.gDataPath & "zalreVex.db", "SELECT History FROM MQTT_MESSAGE WHERE Ref=" & iRef)))
        ' The arguments are the device ref, then the value-status pair fields. The pair is kept
        ' under its second argument, "on".
        Assert.Equal("", F.Plugin.PluginFunction("AddVSP", New String() {iRef.ToString, "on", "1", "On", "On"}))
        Assert.True(oReport.GetVGP.ContainsKey("on"))
        Assert.Equal("", F.Plugin.PluginFunction("ClearVSP", New String() {iRef.ToString}))
        Assert.Empty(oReport.GetVGP)
        ' An unknown topic is answered with an error text instead of "".
        Assert.Equal("ev/none not recognized as a subscribed topic", F.Plugin.PluginFunction("EditPropertyByTopic", New String() {"ev/none", "History", "True"}))
    End Sub

    <Fact>
    Public Sub ScriptCustomDatabaseCalls()
        ' The arguments name the custom table's columns, here Room and Reading.
        Assert.Equal("", F.Plugin.PluginFunction("CreateCustomDatabase", New String() {"Room", "Reading"}))
        ' Values go in column order. The second one holds an apostrophe, so the read-back checks
        ' that it is stored as text.
        Assert.Equal("", F.Plugin.PluginFunction("SaveToCustomDatabase", New String() {"Hall", "O'Neil 21"}))
        ' Too few values give a message starting with "List of values length" instead of "".
        Assert.StartsWith("List of values length", CStr(F.Plugin.PluginFunction("SaveToCustomDatabase", New String() {"Hall"})))
        ' The custom table lives in the history database in gHistoryPath, not in the data folder's
        ' database.
        Assert.Equal("O'Neil 21", CStr(Scalar(MqttAppModule.gHistoryPath & "zalreVexhistory.db", "SELECT Reading FROM MQTT_Custom WHERE Room='Hall'")))
    End Sub

    <Fact>
    Public Sub ScriptPluginCalls()
        Assert.Equal(PluginFixture.PluginName, F.Plugin.PluginFunction("Name", New String() {}))
        ' The property is expected to be True exactly when both module values are non-empty.
        Assert.Equal(VoiceMonkey.gMonkeySecret <> "" AndAlso VoiceMonkey.gMonkeyToken <> "", F.Plugin.PluginFunction("PluginPropertyGet", New String() {"VoiceMonkeyValid"}))
        Assert.Null(F.Plugin.PluginFunction("PluginPropertyGet", New String() {"NoSuchProperty"}))
        ' PluginPropertySet takes an Object array, so it can carry a value of any type. An unknown
        ' name only writes a log line.
        F.Plugin.PluginFunction("PluginPropertySet", New Object() {"NoSuchProperty", 1})
        Assert.Contains(F.Hs.GetLog(), Function(l) l.Contains("Property NoSuchProperty does Not exist in this plugin."))
        ' Shutdown returns "", then the plugin restarts itself, which shows in the host log.
        Assert.Equal("", F.Plugin.PluginFunction("Shutdown", New String() {}))
        Assert.True(PluginFixture.WaitFor(Function() F.Hs.GetLog().Any(Function(l) l.Contains(PluginFixture.PluginName & " restarted"))))
    End Sub

    ' The rules the jobs rest on.

    <Fact>
    Public Sub PayloadFilterForms()
        ' The filters cover case-insensitive containment ("on" rejects "off" and fires on "ON"),
        ' either of two ("ajar" fails, "is closed" fires) and both ("a" fails, "b a" fires). They
        ' also cover Regex (^\d+$ rejects "4x"), the same inside << >> (^x rejects "yx") and
        ' change, where three payloads give one firing, so the repeated 1 is not a change.
        Dim aFilters As String() = {"on", "open||closed", "a&&b", "Regex(^\d+$)", "<<Regex(^x)>>", "change"}
        For i As Integer = 0 To aFilters.Length - 1
            AddTrigger(1, 610 + i, New HS4Plugin.TriggerData With {.Topic = "ev/filter" & i, .Payload = aFilters(i)})
        Next
        ' Each filter: one payload that must not fire, then one that must.
        Dim aPayloads As String()() = {
            New String() {"off", "ON"},
            New String() {"ajar", "is closed"},
            New String() {"a", "b a"},
            New String() {"4x", "42"},
            New String() {"yx", "xy"},
            New String() {"1", "1", "2"}}
        For i As Integer = 0 To aPayloads.Length - 1
            For Each sPayload As String In aPayloads(i)
                ' The plugin's matcher is called directly, without the broker. The count is then
                ' checked at once, with no wait.
                MqttAppModule.ActOnMessageForTrigger("ev/filter" & i, sPayload)
            Next
            Assert.True(Fired(610 + i) = 1, aFilters(i) & " fired " & Fired(610 + i) & " times")
        Next
    End Sub

    <Fact>
    Public Sub WildcardTriggerMatchesOnlyItsOwnDepth()
        ' + stands for exactly one level. ev/kitchen/temp/raw has one level more than ev/+/temp
        ' and must not match.
        AddTrigger(1, 620, New HS4Plugin.TriggerData With {.Topic = "ev/+/temp"})
        MqttAppModule.ActOnMessageForTrigger("ev/kitchen/temp/raw", "21")
        Assert.Equal(0, Fired(620))
        MqttAppModule.ActOnMessageForTrigger("ev/kitchen/temp", "21")
        Assert.Equal(1, Fired(620))
    End Sub

    <Fact>
    Public Sub ActionEscapesExpressionsAndRoutes()
        Dim oReceived As New ConcurrentQueue(Of String)
        Dim oClient As ClientSetup = Listen(oReceived)
        Dim oPosted As New ConcurrentQueue(Of String)
        Dim iPort As Integer
        Dim oEndpoint As HttpListener = Serve(oPosted, iPort)
        Dim oHttpURL As New HttpURL
        ' The endpoint named evhttp is registered at the test listener with the POST method. This
        ' lets an action topic that starts with that address go out over HTTP.
        oHttpURL.Update({"evhttp", "http://127.0.0.1:" & iPort, "", MqttAppModule.HTTP_POST.ToString})
        MqttAppModule.HttpURLDictionary("evhttp") = oHttpURL
        Try
            ' "\=" is an "=" of the topic or payload; <<...>> is evaluated.
            Assert.True(F.Plugin.HandleAction(1, "ev/a\=b=x\=y <<2*3>>"))
            ' The escaped topic ev/a\=b becomes ev/a=b. The payload x\=y <<2*3>> becomes x=y 6.
            Assert.True(PluginFixture.WaitFor(Function() oReceived.Contains("ev/a=b x=y 6")))
            ' Without an "=" there is nothing to publish.
            Assert.False(F.Plugin.HandleAction(1, "ev/nothing"))
            ' An HTTP topic goes to the endpoint whose address it starts with.
            Assert.True(F.Plugin.HandleAction(1, "POST/127.0.0.1:" & iPort & "/set=v1"))
            ' The path after the address becomes the request path, and the payload becomes the
            ' body.
            Assert.True(PluginFixture.WaitFor(Function() oPosted.Contains("POST /set v1")))
        Finally
            ' Cleanup removes the shared dictionary entry and stops both the endpoint and the
            ' client, whatever the outcome.
            MqttAppModule.HttpURLDictionary.Remove("evhttp")
            oEndpoint.Stop()
            oClient.Disconnect()
        End Try
    End Sub

End Class
