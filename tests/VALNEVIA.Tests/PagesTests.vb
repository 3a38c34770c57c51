Imports System.Collections.Concurrent
Imports HomeSeer.PluginSdk.Devices
Imports VALNEVIA
Imports Xunit

''' <summary>
''' The Interactive and StreetMap pages, used through their postbacks and polls as their views do,
''' with a test client on the internal broker.
''' </summary>
<Collection("Plugin")>
Public Class PagesTests
    Implements IDisposable

    Private ReadOnly F As PluginFixture
    Private ReadOnly oClient As MQTTnet.Client.ClientSetup
    ''' <summary>
    ''' Each message the test client receives is queued as topic, "=", then the UTF-8 payload, so
    ''' publishes can be checked as whole strings.
    ''' </summary>
    Private ReadOnly qSeen As New ConcurrentQueue(Of String)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own connected client, and
    ''' Dispose disconnects it.
    ''' </summary>
    Public Sub New(fixture As PluginFixture)
        F = fixture
        oClient = New MQTTnet.Client.ClientSetup("127.0.0.1", 1883, False, Nothing, Nothing, Security.Authentication.SslProtocols.None, MQTTnet.Formatter.MqttProtocolVersion.V311, Nothing)
        AddHandler oClient.MqttMsgPublishReceived, Sub(s, e) qSeen.Enqueue(e.Topic & "=" & System.Text.Encoding.UTF8.GetString(e.Payload))
        ' Connect must return 0, which the test treats as success; the GUID suffix keeps the
        ' client id unique, since an MQTT broker drops an older session that has the same id.
        Assert.Equal(0, CInt(oClient.Connect("PagesTests" & Guid.NewGuid.ToString("N"), "", "", False, 0, False, "", "", True, 60)))
        oClient.Subscribe({"pages/#"}, {0})
        ' Gives the subscription time to take effect before any test publishes.
        Threading.Thread.Sleep(300)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oClient.Disconnect()
    End Sub

    ''' <summary>The page id of a fresh page.</summary>
    Private Function PageId(sPage As String) As String
        Dim sHtml As String = CStr(F.Plugin.PluginFunction("PagePreLoad", {sPage, ""}))
        ' If the markup has no match, the regex group is empty and an empty string is returned.
        Return System.Text.RegularExpressions.Regex.Match(sHtml, "id='pageId'><input type='hidden' value='([^']*)'").Groups(1).Value
    End Function

    ''' <summary>Polls the page as its view does until a reply holds sExpected.</summary>
    Private Function Polled(sPage As String, sId As String, sExpected As String) As Boolean
        ' Each poll posts the page id followed by updatecounts=1. WaitFor retries every 100 ms for
        ' up to 30 s.
        Return PluginFixture.WaitFor(Function() CStr(F.Plugin.PostBackProc(sPage, sId & "updatecounts=1", "", 0)).Contains(sExpected))
    End Function

    <Fact>
    Public Sub InteractivePageExpandsSendsAndAnswers()
        Dim sId As String = PageId("Interactive")
        F.Plugin.PostBackProc("Interactive.html", sId & "A=On $$COMPUTER: <b>", "", 0)
        ' "On $$COMPUTER: <b>" should come back with the computer name in place of the token and
        ' with the tag HTML-escaped, as "On <name> &lt;b&gt;".
        Assert.True(Polled("Interactive.html", sId, """InteractiveReplacementDiv"",""On " & MqttAppModule.gThisComputer & " &lt;b&gt;"""))

        ' The line is split at its first "=" only, and the payload is expanded too.
        F.Plugin.PostBackProc("Interactive.html", sId & "B=pages/hello=a=$$COMPUTER:", "", 0)
        ' "pages/hello=a=$$COMPUTER:" becomes topic pages/hello with payload "a=<name>". The
        ' queued entry joins them again, and the pages/# subscription receives it.
        Assert.True(PluginFixture.WaitFor(Function() qSeen.Contains("pages/hello=a=" & MqttAppModule.gThisComputer)))

        ' D is posted before C on the same page id. The reply for C is then expected in the script
        ' div.
        F.Plugin.PostBackProc("Interactive.html", sId & "D=Replacement", "", 0)
        F.Plugin.PostBackProc("Interactive.html", sId & "C=year $$YEAR:", "", 0)
        Assert.True(Polled("Interactive.html", sId, """InteractiveScriptDiv"",""year " & Now.Year & """"))
    End Sub

    <Fact>
    Public Sub StreetMapMarksTwoDevicesAroundACloudGeofence()
        ' Entry 0 of the template is swapped for owntracks/# so the topics published below match
        ' it. The finally block restores it because module state is shared by the whole
        ' collection.
        Dim asTemplate As String() = MqttAppModule.gAutoAssociateTemplate(0)
        MqttAppModule.gAutoAssociateTemplate(0) = {"owntracks/#"}
        Try
            Dim sCloud As String = PageId("Cloud")
            ' Row 8 gets the fields Park, 48.0, 11.0 and 300.
            For Each s As String In {"G8=Park", "H8=48.0", "I8=11.0", "J8=300"}
                F.Plugin.PostBackProc("Cloud.html", sCloud & s, "", 0)
            Next
            ' The geofence is in place once GeoFenceList has key "8" with Distance 300.
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.GeoFenceList.ContainsKey("8") AndAlso MqttAppModule.GeoFenceList("8").Distance = 300))
            ' Only the watch latitude changes between sends; the car stays at 48.05.
            Dim Send = Sub(sLatWatch As String)
                           oClient.Publish("owntracks/cat/watch", "{""lat"":" & sLatWatch & ",""lon"":11.0}", 0, False)
                           oClient.Publish("owntracks/dan/car", "{""lat"":48.05,""lon"":11.0}", 0, False)
                       End Sub
            Dim Text = Function(sTopic As String)
                           Dim o As MqttReport = Nothing
                           ' Returns Nothing until the topic is known and has a device (Ref > 0),
                           ' so WaitFor keeps polling.
                           If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sTopic, o) OrElse o.Ref <= 0 Then Return Nothing
                           Return CStr(F.Hs.GetPropertyByRef(o.Ref, EProperty.StatusString))
                       End Function
            Send("48.0005")
            ' 0.0005° of latitude is about 56 m and 0.05° is about 5.6 km. With distance 300, the
            ' watch should read Here and the car Away.
            Assert.True(PluginFixture.WaitFor(Function() Text("owntracks/cat/watch:Park:HereAway") = "Here" AndAlso Text("owntracks/dan/car:Park:HereAway") = "Away"), "geofence devices: " & Text("owntracks/cat/watch:Park:HereAway") & "/" & Text("owntracks/dan/car:Park:HereAway"))

            ' With the geofence devices in place the markers follow; an open map is told to refresh.
            Dim sMap As String = PageId("StreetMap")
            ' A new latitude, 48.0006, makes the marker update distinguishable from the first
            ' send.
            Send("48.0006")
            ' Markers are keyed by the last topic segment, car and watch.
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.markerList.ContainsKey("car") AndAlso MqttAppModule.markerList.ContainsKey("watch") AndAlso MqttAppModule.markerList("watch").Lat = "48.0006"), "markers: " & String.Join(",", MqttAppModule.markerList.Keys))
            Assert.True(Polled("StreetMap.html", sMap, "[""PAGE_refresh"",""true""]"))
            Dim sScript As String = IO.File.ReadAllText(IO.Path.Combine(F.AppPath, "html", PluginFixture.PluginName, "OwnTracks.js"))
            ' Coordinates appear in longitude, latitude order.
            Assert.Contains("fromLonLat([11.0,48.0006])", sScript)
            Assert.Contains("fromLonLat([11.0,48.05])", sScript)
        Finally
            MqttAppModule.gAutoAssociateTemplate(0) = asTemplate
        End Try
    End Sub

End Class
