Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text.RegularExpressions
Imports HomeSeer.PluginSdk.Devices
Imports VALNEVIA
Imports Xunit

''' <summary>
''' The MQTT page as the browser drives it: the page id from the page's html (PagePreLoad), each
''' control posted as "&lt;page id&gt;&lt;control&gt;=&lt;value&gt;" to PostBackProc, and the element updates
''' fetched by the page's poll. Topics under "mpt" belong to these tests; a test client on the
''' internal broker watches "mptout/" and "mptret/".
''' </summary>
<Collection("Plugin")>
Public Class MqttPageTests
    Implements IDisposable

    Private ReadOnly F As PluginFixture
    Private ReadOnly oClient As MQTTnet.Client.ClientSetup
    ''' <summary>
    ''' Each test instance connects under its own id, so two instances never share a client id on
    ''' the broker, and the broker tab test can find exactly this id in its client list.
    ''' </summary>
    Private ReadOnly sClientId As String = "MqttPageTests" & Guid.NewGuid.ToString("N")
    ''' <summary>
    ''' Holds "topic=payload" strings. The receive handler adds to it on the client's thread while
    ''' the tests read it on theirs, which is why it is a concurrent queue.
    ''' </summary>
    Private ReadOnly qSeen As New ConcurrentQueue(Of String)

    Public Sub New(fixture As PluginFixture)
        F = fixture
        oClient = New MQTTnet.Client.ClientSetup("127.0.0.1", 1883, False, Nothing, Nothing, Security.Authentication.SslProtocols.None, MQTTnet.Formatter.MqttProtocolVersion.V311, Nothing)
        ' Each message is stored as topic, "=", then the UTF-8 payload, for example
        ' "mptout/a=hello world", which is the form the publish tests look for.
        AddHandler oClient.MqttMsgPublishReceived, Sub(s, e) qSeen.Enqueue(e.Topic & "=" & System.Text.Encoding.UTF8.GetString(e.Payload))
        ' A connect result of 0 is an accepted connection. Any other code fails the test before it
        ' starts.
        Assert.Equal(0, CInt(oClient.Connect(sClientId, "", "", False, 0, False, "", "", True, 60)))
        ' Filters and QoS values pair up by position, so both filters are subscribed at QoS 0.
        oClient.Subscribe({"mptout/#", "mptret/#"}, {0, 0})
        ' Gives the broker time to register the subscriptions before a test publishes anything
        ' this client must see.
        Threading.Thread.Sleep(300)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ends this test's watching client. The plugin's own client and the broker stay up for the
        ' next test in the collection.
        oClient.Disconnect()
    End Sub

    ''' <summary>Opens a page as the browser does and returns its page id.</summary>
    Private Function Open(Optional sPage As String = "MQTT", Optional sQuery As String = "") As String
        ' PagePreLoad returns the page's html for the page name and query, the same html the
        ' browser would load.
        Dim sHtml As String = CStr(F.Plugin.PluginFunction("PagePreLoad", {sPage, sQuery}))
        ' Captures the value of the hidden input inside the element with id 'pageId'. If nothing
        ' matches, the capture is empty and the next assert fails.
        Dim sId As String = System.Text.RegularExpressions.Regex.Match(sHtml, "id='pageId'><input type='hidden' value='([^']*)'").Groups(1).Value
        Assert.NotEqual("", sId)
        Return sId
    End Function

    Private Function Post(sId As String, sControl As String, sValue As String) As String
        ' The body joins page id and control name with no separator, then "=" and the value. For
        ' example, id "p7" with control "Q0" and value "x" posts "p7Q0=x".
        Return CStr(F.Plugin.PostBackProc("MQTT.html", sId & sControl & "=" & sValue, "", 0))
    End Function

    ''' <summary>Polls as the page does until a reply holds the text; returns that reply.</summary>
    Private Function PollFor(sId As String, sText As String) As String
        Dim sReply As String = ""
        ' WaitFor re-runs the lambda until it returns true or 10 s pass. sReply keeps the latest
        ' reply, so the caller gets the reply that matched.
        Assert.True(PluginFixture.WaitFor(Function()
                                              ' "updatecounts=1" is the page's poll post. Its
                                              ' reply carries the element updates waiting for this
                                              ' page id.
                                              sReply = Post(sId, "updatecounts", "1")
                                              Return sReply.Contains(sText)
                                          End Function, 10000), "no reply with " & sText)
        Return sReply
    End Function

    ''' <summary>Row number of each topic in the association table of a reply.</summary>
    Private Shared Function Rows(sReply As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        ' The html sits inside a JSON string, so its quotes arrive as \" and the pattern matches a
        ' backslash before each quote. Group 1 is the digits after the "A" closing the name, group
        ' 2 the text after "Sub: " up to the next "<". For example, name=\"xA3\" followed by Sub:
        ' mpta/one yields "mpta/one" → "3".
        For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(sReply, "name=\\""\w+?A(\d+)\\"".*?Sub: ([^<]*)")
            ' Keyed by topic. The value is the row number that the "A" and "R" controls take as a
            ' suffix.
            d(m.Groups(2).Value) = m.Groups(1).Value
        Next
        Return d
    End Function

    Private Sub Receive(sTopic As String, sPayload As String)
        ' Hands the plugin a message as if it had come from a broker. The call must return 0.
        Assert.Equal(0, F.Plugin.PluginFunction("ReceiveMqttMessage", New String() {sTopic, sPayload}))
        ' The topic then has to appear in the receive dictionary before the caller uses the
        ' report. The wait allows for the plugin storing it after the call has returned.
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.ContainsKey(sTopic)), sTopic)
    End Sub

    ''' <summary>A field of the topic's row in the plugin's SQLite database.</summary>
    Private Shared Function Stored(sSource As String, sField As String) As String
        ' Finds the already loaded Mono.Data.Sqlite assembly by name and takes its connection type
        ' by reflection, so the test needs no reference to it. First throws if no such assembly is
        ' loaded.
        Dim tConnection As Type = AppDomain.CurrentDomain.GetAssemblies().First(Function(a) a.GetName().Name = "Mono.Data.Sqlite").GetType("Mono.Data.Sqlite.SqliteConnection")
        ' The file path is gDataPath and the database name joined with no separator between them.
        Using cn As System.Data.IDbConnection = CType(Activator.CreateInstance(tConnection, "Data Source=" & MqttAppModule.gDataPath & MqttAppModule.MQTT_DATABASE), System.Data.IDbConnection)
            cn.Open()
            Using cmd As System.Data.IDbCommand = cn.CreateCommand()
                ' sField goes into the SQL as an expression, which lets the edit test select a
                ' "||" concatenation of three columns. The source is bound as a parameter.
                cmd.CommandText = "SELECT " & sField & " FROM MQTT_MESSAGE WHERE Source=@s"
                Dim p As System.Data.IDbDataParameter = cmd.CreateParameter()
                p.ParameterName = "@s"
                p.Value = sSource
                cmd.Parameters.Add(p)
                Return CStr(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Private Function Ini(sKey As String) As String
        ' INI values may be saved wrapped in double quotes. Removing them lets callers compare
        ' plain text such as "R" or "1".
        Return F.Hs.GetINISetting("General", sKey, "", MqttAppModule.MQTT_INI_FILE).Replace("""", "")
    End Function

    <Fact>
    Public Sub AssociationsTabFiltersSortsAcceptsAndRejects()
        ' Two topics under the test's own "mpta/" prefix give the table exactly two rows once the
        ' filter is set.
        Receive("mpta/one", "1")
        Receive("mpta/two", "2")
        Dim sId As String = Open()
        ' The filter limits the association table to this test's topics. It is set back to empty
        ' at the end because the page state outlives the test.
        Post(sId, "SearchFilter0", "mpta/")
        Post(sId, "ShowAssociations", "")
        ' Polling until the second topic shows up means the reply holds both rows.
        Dim d = Rows(PollFor(sId, "Sub: mpta/two"))
        ' Before any sort press, the rows come in ascending topic order.
        Assert.Equal({"mpta/one", "mpta/two"}, d.Keys.ToArray)

        ' The topic header sorts; pressed again it turns the order.
        Post(sId, "SortTopic", "")
        Post(sId, "SortTopic", "")
        ' The sort direction is saved in the INI, and after the second press it reads "R".
        Assert.True(PluginFixture.WaitFor(Function() Ini("MQTTSortDirection") = "R"), "sort direction")
        ' Fresh poll replies are read until the rows come back in reversed order, two before one.
        Assert.True(PluginFixture.WaitFor(Function()
                                              d = Rows(Post(sId, "updatecounts", "1"))
                                              Return d.Keys.SequenceEqual({"mpta/two", "mpta/one"})
                                          End Function), "not sorted back")

        ' Accepting a row makes its device; rejecting the other hides it.
        Post(sId, "A" & d("mpta/one"), "true")
        ' The same report instance is held, so the waits below see its Accept and Ref change in
        ' place.
        Dim o As MqttReport = MqttAppModule.MQTTReceiveDictionary("mpta/one")
        ' Accepting sets Accept and gives the report a Ref that exists as a HomeSeer device.
        Assert.True(PluginFixture.WaitFor(Function() o.Accept AndAlso F.Hs.DoesRefExist(o.Ref)), "accept made no device")
        ' "R" with the row number is the reject checkbox of the second topic's row.
        Post(sId, "R" & d("mpta/two"), "true")
        ' A reply carrying AssocWindowDiv holds the rebuilt table after the reject.
        Dim sTable As String = PollFor(sId, "AssocWindowDiv")
        Assert.True(MqttAppModule.MQTTReceiveDictionary("mpta/two").Reject)
        Assert.DoesNotContain("Sub: mpta/two", sTable)

        ' Clearing the association removes the device again.
        Dim iRef As Integer = o.Ref
        ' The row number is taken from the table fetched after the reject, not from the earlier d.
        Post(sId, "A" & Rows(sTable)("mpta/one"), "false")
        ' Clearing the accept deletes the device, sets Ref back to -1 and clears Accept. The
        ' failure message prints all three to show which one did not change.
        Assert.True(PluginFixture.WaitFor(Function() Not F.Hs.DoesRefExist(iRef) AndAlso o.Ref = -1 AndAlso Not o.Accept), "device kept " & o.Ref & " " & o.Accept & " " & F.Hs.DoesRefExist(iRef))
        Post(sId, "SearchFilter0", "")
        ' Clears the filter and presses the topic header once more, changing the shared page state
        ' this test altered.
        Post(sId, "SortTopic", "")
    End Sub

    <Fact>
    Public Sub EditPopupChangesTheTopicAndSavesIt()
        ' A numeric payload for the topic whose device the popup edits.
        Receive("mpte/temp", "21")
        Dim sMain As String = Open()
        Post(sMain, "ManSource", "mpte/temp")                  'the Edit tab makes the device
        ' The same report instance is read again after the popup posts, so its fields show the
        ' edits.
        Dim o As MqttReport = MqttAppModule.MQTTReceiveDictionary("mpte/temp")
        ' Posting ManSource with the topic is how the main page makes the device. The popup needs
        ' the device to exist.
        Assert.True(PluginFixture.WaitFor(Function() F.Hs.DoesRefExist(o.Ref)))

        ' The popup is a separate page with its own page id, and the topic to edit goes in its
        ' query.
        Dim sId As String = Open("Popup", "Popup?Edit=mpte/temp")
        Post(sId, "SubName", "Page Temp")
        Post(sId, "SubTopic", "mptout/temp/set")
        Post(sId, "SubQOS", "1")
        Post(sId, "SubType", "2")                               'Number
        Post(sId, "IS_LIGHT", "true")
        ' Waits for the last two posts to take effect. The earlier posts are checked right after.
        Assert.True(PluginFixture.WaitFor(Function() o.StatusType = StatusTypes.Number AndAlso (o.Misc And EMiscFlag.IsLight) <> 0))
        ' The name goes onto the HomeSeer device itself, not only onto the report.
        Assert.Equal("Page Temp", F.Hs.GetPropertyByRef(o.Ref, EProperty.Name))
        Assert.Equal("mptout/temp/set", o.Topic)
        Assert.Equal(1, CInt(o.QOS))
        ' The light flag is set both on the report's Misc and on the device's Misc property.
        Assert.NotEqual(0, CInt(F.Hs.GetPropertyByRef(o.Ref, EProperty.Misc)) And EMiscFlag.IsLight)

        ' What the popup changed is in the row the plugin reads at its next start.
        Assert.Equal("mptout/temp/set|2|1", Stored("mpte/temp", "Topic || '|' || StatusType || '|' || QOS"))
    End Sub

    <Fact>
    Public Sub BackslashInAPayloadIsEscapedInThePollReply()
        ' The payload holds backslashes, which the JSON poll reply has to escape.
        Receive("mptb/path", "C:\data\")
        Dim sId As String = Open()
        Post(sId, "SearchFilter0", "mptb/")
        Post(sId, "ShowAssociations", "")
        Dim sReply As String = PollFor(sId, "Sub: mptb/path")
        ' In VB this literal is plain text, so it checks for each backslash doubled as JSON writes
        ' it.
        Assert.Contains("C:\\data\\", sReply)
        ' Restores the shared filter.
        Post(sId, "SearchFilter0", "")
    End Sub

    <Fact>
    Public Sub EditTabRefusesWhatIsNoDevice()
        Dim sId As String = Open()
        ' ManRef takes a device reference, and text that is not a number is refused with a popup
        ' message.
        Post(sId, "ManRef", "abc")
        Assert.Contains("abc is not a number", PollFor(sId, "PAGE_popmessage"))
        ' A number with no device behind it is refused with a different message.
        Post(sId, "ManRef", "987654")
        Assert.Contains("987654 is not an existing HS device", PollFor(sId, "PAGE_popmessage"))
        ' A row the table never had, an unknown control and a post with no "=" change nothing.
        Post(sId, "A9999", "true")
        Post(sId, "NoSuchControl", "1")
        ' Posted directly, without the "=" that Post always adds.
        F.Plugin.PostBackProc("MQTT.html", sId & "PublistNew", "", 0)
        ' A name with a slash is refused as a publication list name.
        Post(sId, "PublistNew", "bad/name")
        Assert.Contains("bad/name is not a valid publication list name", PollFor(sId, "PAGE_popmessage"))
    End Sub

    <Fact>
    Public Sub GeneralTabAnnouncesAPublishedDeviceAsItsKind()
        ' A thermostat of another interface whose state is published is announced as a climate,
        ' available as its broker's LWT topic says.
        Dim iRef As Integer = F.Hs.CreateDevice(DeviceFactory.CreateDevice("Other").WithName("mpt stat").AsType(Identification.EDeviceType.Thermostat, 0).PrepareForHs())
        ' Registers the thermostat for publishing and returns its report. Topic and Accept are set
        ' on that report directly, not through the page.
        Dim o As MqttReport = Database.AddToMQTTSend(iRef)
        o.Topic = "mptout/stat"
        o.Accept = True
        ' The "+" level catches whichever component kind the plugin picks, so the assert can check
        ' that it chose climate.
        oClient.Subscribe({"homeassistant/+/HomeSeer/HSDevice_" & iRef & "/config"}, {0})
        Post(Open(), "HomeAssistantDiscovery", "")
        ' "avty_t" in the config payload must equal the LWT topic of the report's broker. On
        ' failure, every message seen is printed.
        Assert.True(PluginFixture.WaitFor(Function() qSeen.Any(Function(s) s.StartsWith("homeassistant/climate/HomeSeer/HSDevice_" & iRef & "/config=") AndAlso s.Contains("""avty_t"":""" & MqttAppModule.gLWTTopic(o.Broker) & """")), 5000), String.Join(" | ", qSeen))
        ' Stops the device from being published once the test ends.
        o.Accept = False
    End Sub

    <Fact>
    Public Sub PublishTabMakesSavesAndSendsAPublicationList()
        Dim sId As String = Open()
        ' A random six-character suffix gives the list a name, and a .pub file name, that no
        ' earlier run has used.
        Dim sName As String = "mptlist" & Guid.NewGuid.ToString("N").Substring(0, 6)
        Post(sId, "PublistNew", sName)
        Assert.Contains("Q0", PollFor(sId, "PublistWindowDiv"))     'a blank row takes the first message
        ' A message is "topic=payload", and "$$1:" is a placeholder that substitution 1 fills in.
        Post(sId, "Q0", "mptout/a=hello $$1:")
        ' A second row Q1 appears once Q0 holds a message.
        PollFor(sId, "Q1")
        ' "\=" keeps an "=" inside the payload. The file stores it escaped, and it is published as
        ' "x=y".
        Post(sId, "Q1", "mptout/b=x\=y")
        ' Substitution 1 is "world", so the first message goes out as "hello world".
        Post(sId, "PublistSubstitution1", "world")
        ' The list is saved as its name plus ".pub" in the plugin's data folder.
        Dim sFile As String = Path.Combine(MqttAppModule.gDataPath, sName & ".pub")
        ' Each change deletes the file and writes it anew, so a read may find it missing.
        Assert.True(PluginFixture.WaitFor(Function()
                                              Try
                                                  Return File.ReadAllText(sFile).Contains("$$1:=world")
                                              Catch ex As IOException
                                                  Return False
                                              End Try
                                          End Function))
        ' The escaped "=" is written to the file as typed.
        Assert.Contains("mptout/b=x\=y", File.ReadAllText(sFile))

        Post(sId, "ExecutePublist", "")
        ' Both messages must reach the test client. On failure, everything seen is listed.
        Assert.True(PluginFixture.WaitFor(Function() qSeen.Contains("mptout/a=hello world") AndAlso qSeen.Contains("mptout/b=x=y"), 5000), String.Join(" | ", qSeen))
    End Sub

    <Fact>
    Public Sub ClientTabSettingReconnectsTheBroker()
        ' The current client ids, joined with ";", are kept so the finally block can post them
        ' back.
        Dim sOld As String = Join(MqttAppModule.gMQTTClientID, ";")
        Dim sId As String = Open()
        Try
            Post(sId, "MQTTCLIENTID", "mpt-client")
            ' The new id is saved under the INI key of the same name.
            Assert.True(PluginFixture.WaitFor(Function() Ini("MQTTCLIENTID") = "mpt-client"))
            ' The plugin's client is back on the internal broker under the new id.
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.gMQTTInternalBroker.GetClientList().Any(Function(c) c.Id = "mpt-client"), 30000))
        Finally
            ' Posts the old ids back and waits for the client to reconnect under them, so later
            ' tests see the broker as the fixture left it.
            Post(sId, "MQTTCLIENTID", sOld)
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.gMQTTInternalBroker.GetClientList().Any(Function(c) c.Id = sOld), 30000))
        End Try
    End Sub

    <Fact>
    Public Sub BrokerTabListsTheClientsOfTheInternalBroker()
        Dim sId As String = Open()
        ' Asks the page for the internal broker's client list.
        Post(sId, "MQTTInternalBrokerStats", "")
        ' This class's own watching client must be in that list under its id.
        Assert.Contains(sClientId, PollFor(sId, "MQTTInternalBrokerDiv"))
    End Sub

    <Fact>
    Public Sub GeneralTabSavesItsOptionsAndRemovesRetainedTopics()
        Dim sId As String = Open()
        Post(sId, "TopicLimit", "4321")
        Post(sId, "DebugExcludeCloud", "true")
        ' A boolean option is saved in the INI as "1".
        Assert.True(PluginFixture.WaitFor(Function() Ini("TopicLimit") = "4321" AndAlso Ini("DebugExcludeCloud") = "1"))
        ' The module fields follow the saved options.
        Assert.Equal(4321, MqttAppModule.gTopicLimit)
        Assert.True(MqttAppModule.gDebugExcludeCloud)
        ' Turns the cloud option off again for later tests.
        Post(sId, "DebugExcludeCloud", "false")

        ' A retained topic that is not associated goes from the broker and from the table.
        oClient.Publish("mptret/x", "keep", 0, True)
        ' Not retained. Accepting it below makes it an associated topic.
        oClient.Publish("mptret/y", "7", 0, False)
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.ContainsKey("mptret/x") AndAlso MqttAppModule.MQTTReceiveDictionary.ContainsKey("mptret/y")))
        ' Accept is set and saved to the database, so the cleanup treats this topic as associated.
        MqttAppModule.MQTTReceiveDictionary("mptret/y").Accept = True
        Database.SaveReceive(MqttAppModule.MQTTReceiveDictionary("mptret/y"))
        ' The template is a topic filter. Retained topics matching it that are not associated are
        ' cleared.
        Post(sId, "RetainTemplate", "mptret/#")
        ' The unassociated topic leaves the receive dictionary, which takes up to 15 s.
        Assert.True(PluginFixture.WaitFor(Function() Not MqttAppModule.MQTTReceiveDictionary.ContainsKey("mptret/x"), 15000))
        ' An associated topic keeps its row.
        Assert.Equal("mptret/y", Stored("mptret/y", "Source"))
        ' A new client that subscribes now would get any retained message still held under
        ' "mptret/". Since y was never retained, an empty queue shows that x's retained message is
        ' gone from the broker.
        Dim qLater As New ConcurrentQueue(Of String)
        Dim oLater As New MQTTnet.Client.ClientSetup("127.0.0.1", 1883, False, Nothing, Nothing, Security.Authentication.SslProtocols.None, MQTTnet.Formatter.MqttProtocolVersion.V311, Nothing)
        AddHandler oLater.MqttMsgPublishReceived, Sub(s, e) qLater.Enqueue(e.Topic)
        oLater.Connect(sClientId & "b", "", "", False, 0, False, "", "", True, 60)
        oLater.Subscribe({"mptret/#"}, {0})
        ' Leaves time for the broker to deliver retained messages on subscribe.
        Threading.Thread.Sleep(1000)
        oLater.Disconnect()
        Assert.Empty(qLater)
    End Sub

    <Fact>
    Public Sub ParentListLeftShortUnlinksTheFeatureLeftOut()
        ' A root of another interface with two features, given only the first as its features.
        Dim iRoot As Integer = F.Hs.CreateDevice(DeviceFactory.CreateDevice("Other").WithName("mpt root").PrepareForHs())
        ' Both features are made under the same root, so each one starts linked to it.
        Dim iKept As Integer = F.Hs.CreateFeatureForDevice(FeatureFactory.CreateFeature("Other").WithName("mpt kept").PrepareForHsDevice(iRoot))
        Dim iDropped As Integer = F.Hs.CreateFeatureForDevice(FeatureFactory.CreateFeature("Other").WithName("mpt dropped").PrepareForHsDevice(iRoot))
        ' The root is registered for publishing, which gives the popup something to edit for it.
        Database.AddToMQTTSend(iRoot)
        ' PubParent lists only the kept feature, so the dropped one is unlinked from the root.
        Post(Open("Popup", "Popup?Edit=" & iRoot), "PubParent", iKept.ToString)
        Assert.True(PluginFixture.WaitFor(Function() Not CType(F.Hs.GetPropertyByRef(iRoot, EProperty.AssociatedDevices), HashSet(Of Integer)).Contains(iDropped)), "root keeps the feature")
        ' The unlink goes both ways: the dropped feature no longer points to the root.
        Assert.DoesNotContain(iRoot, CType(F.Hs.GetPropertyByRef(iDropped, EProperty.AssociatedDevices), HashSet(Of Integer)))
        ' The kept feature still points to the root.
        Assert.Contains(iRoot, CType(F.Hs.GetPropertyByRef(iKept, EProperty.AssociatedDevices), HashSet(Of Integer)))
    End Sub

    <Fact>
    Public Sub SourceSavedTwiceWithASingleDigitIndexDoesNotEndTheLoad()
        ' Two devices of another plugin on one source numbered as older versions did: the load
        ' renames it once, and the topics after it are still loaded.
        Dim o As New MqttReport
        ' Init gives the report its starting field values before a source and Ref are set.
        o.Init()
        ' A source ending in ":1", the single-digit index form this test covers.
        o.Source = "mptd/list:1"
        For i As Integer = 1 To 2
            o.Ref = F.Hs.CreateDevice(DeviceFactory.CreateDevice("Other").WithName("mptd" & i).PrepareForHs())
            ' Saved twice under the same source, once for each new device.
            Database.SaveNonPlugin(o)
        Next
        ' Ref -1 means no device. The report is then saved as a plain received topic under a new
        ' source.
        o.Ref = -1
        o.Source = "mptd/after"
        Database.SaveReceive(o)
        ' With the option "false", the load performs the single-digit rename.
        F.Hs.SaveINISetting("General", "FixSingleDigitJSONarray", "false", MqttAppModule.MQTT_INI_FILE)
        ' Reloads the dictionary from the database as the plugin does at start.
        Database.PopulateMqttReceiveDictionary(False)
        ' The source is found under its renamed key.
        Assert.True(MqttAppModule.MQTTReceiveDictionary.ContainsKey("mptd/list:00"))
        ' Loading goes on past the renamed source, so the topic saved after it is loaded.
        Assert.True(MqttAppModule.MQTTReceiveDictionary.ContainsKey("mptd/after"))
    End Sub

End Class
