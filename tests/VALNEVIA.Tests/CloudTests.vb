Imports System.Net
Imports System.Net.Sockets
Imports CloudServers
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports VALNEVIA
Imports Xunit

''' <summary>
''' The Cloud page: HTTP/UDP/WebSocket/TCP rows, OAuth2, the Emporia outlet, Voice Monkey and
''' geofences, set up through the page's postbacks against the stand-ins of stubs/CloudServers.
''' </summary>
<Collection("Plugin")>
Public Class CloudTests
    Implements IDisposable

    Private ReadOnly F As PluginFixture
    ''' <summary>
    ''' Addresses of the HTTP rows the current test added, in the order added, so that Dispose can
    ''' clear exactly those rows from the page again.
    ''' </summary>
    Private ReadOnly lAdded As New List(Of String)

    Public Sub New(fixture As PluginFixture)
        F = fixture
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the system pick an unused loopback port. The listener is stopped at
    ''' once, so the server under test can bind that port itself.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim o As New TcpListener(IPAddress.Loopback, 0)
        o.Start()
        Dim i As Integer = CType(o.LocalEndpoint, IPEndPoint).Port
        o.Stop()
        Return i
    End Function

    ''' <summary>Posts "name=value" pairs as the Cloud view does, with the page id of a fresh page.</summary>
    Private Sub Post(ParamArray asFields() As String)
        ' The page is rendered afresh for each call. Its hidden pageId value prefixes every posted
        ' field, and if no match is found the prefix is empty.
        Dim sPage As String = CStr(F.Plugin.PluginFunction("PagePreLoad", {"Cloud", ""}))
        Dim sId As String = System.Text.RegularExpressions.Regex.Match(sPage, "id='pageId'><input type='hidden' value='([^']*)'").Groups(1).Value
        For Each s As String In asFields
            ' Fields go out one postback each, in the order given, so a later field is applied
            ' after the earlier ones.
            F.Plugin.PostBackProc("Cloud.html", sId & s, "", 0)
        Next
    End Sub

    ''' <summary>Adds an HTTP row for sAddress with the page's fields (letter + row = value) and waits until it exists.</summary>
    Private Function AddRow(sAddress As String, ParamArray asFields() As String) As String
        ' The new row's key is the current count. With rows "0" and "1" present, the new row
        ' becomes "2". This holds only while rows are numbered 0 to Count-1, which Dispose waits
        ' for after each delete.
        Dim sRow As String = MqttAppModule.HttpURLDictionary.Count.ToString
        lAdded.Add(sAddress)
        ' The address field C goes first so the row exists before its settings. Each other field's
        ' first character is its letter and the rest follows the row number, so "D=500" for row 2
        ' posts as "D2=500".
        Post({"C" & sRow & "=" & sAddress}.Concat(asFields.Select(Function(s) s.Substring(0, 1) & sRow & s.Substring(1))).ToArray)
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.HttpURLDictionary.ContainsKey(sRow) AndAlso MqttAppModule.HttpURLDictionary(sRow).HttpIPRaw = sAddress))
        Return sRow
    End Function

    ''' <summary>
    ''' The rows a test added are cleared on the page again, which stops them. The page numbers the
    ''' rows anew after each delete, so the next row is looked up once that is done.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each sAddress As String In lAdded
            Dim sRow As String = Nothing
            ' Rows are renumbered after every delete, so each row is found again by its address. A
            ' row not found within a second is skipped.
            If Not PluginFixture.WaitFor(Function() RowOf(sAddress, sRow), 1000) Then Continue For
            ' The count expected once this row is gone, passed to RowGone.
            Dim iLeft As Integer = MqttAppModule.HttpURLDictionary.Count - 1
            ' An empty address clears the row on the page.
            Post("C" & sRow & "=")
            ' The result is ignored. The wait only lets the renumbering finish before the next
            ' address is looked up.
            PluginFixture.WaitFor(Function() RowGone(sAddress, iLeft))
        Next
    End Sub

    Private Shared Function RowOf(sAddress As String, ByRef sRow As String) As Boolean
        Try
            ' With no match, FirstOrDefault yields a pair whose key is Nothing, so the result is
            ' False. An InvalidOperationException while the page changes the dictionary also gives
            ' False, and WaitFor tries again.
            sRow = MqttAppModule.HttpURLDictionary.FirstOrDefault(Function(kv) kv.Value.HttpIPRaw = sAddress).Key
            Return sRow IsNot Nothing
        Catch ex As InvalidOperationException
            Return False
        End Try
    End Function

    ''' <summary>Whether the address's row is gone and the rest are numbered 0 to iCount - 1 (False while the page changes them).</summary>
    Private Shared Function RowGone(sAddress As String, iCount As Integer) As Boolean
        Try
            ' For iCount 2 the keys must be exactly "0" and "1", and no remaining row may hold the
            ' address.
            Return MqttAppModule.HttpURLDictionary.Count = iCount AndAlso Enumerable.Range(0, iCount).All(Function(i) MqttAppModule.HttpURLDictionary.ContainsKey(i.ToString)) AndAlso
                Not MqttAppModule.HttpURLDictionary.Values.Any(Function(o) o.HttpIPRaw = sAddress)
        Catch ex As InvalidOperationException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Nothing until a message for the source has arrived, so a comparison inside WaitFor stays
    ''' False until then.
    ''' </summary>
    Private Shared Function Payload(sSource As String) As String
        Dim o As MqttReport = Nothing
        If MqttAppModule.MQTTReceiveDictionary.TryGetValue(sSource, o) Then Return o.Payload
        Return Nothing
    End Function

    Private Sub Control(iRef As Integer, dValue As Double, Optional sString As String = "")
        ' One control event as HS would send it; ControlString carries text for rows that take it.
        F.Plugin.SetIOMulti(New List(Of ControlEvent) From {New ControlEvent(iRef) With {.ControlValue = dValue, .ControlString = sString}})
    End Sub

    <Fact>
    Public Sub PolledReplyBecomesMessages()
        Dim iPort As Integer = FreePort()
        Using oServer As New HttpEndpoint(iPort)
            oServer.Hold("/state", "{""temperature"":21.5,""mode"":""auto""}")
            ' The polled JSON reply is expected to split into one message per top-level key, named
            ' "URL/host-port.GET:key".
            AddRow("http://127.0.0.1:" & iPort, "D=500", "T=/state")
            Assert.True(PluginFixture.WaitFor(Function() Payload("URL/127.0.0.1-" & iPort & ".GET:temperature") = "21.5" AndAlso Payload("URL/127.0.0.1-" & iPort & ".GET:mode") = "auto"))
            ' The row also gets a Control feature whose key has no ".GET" suffix.
            Assert.True(MqttAppModule.MQTTReceiveDictionary.ContainsKey("URL/127.0.0.1-" & iPort & ":Control"))
        End Using
    End Sub

    <Fact>
    Public Sub ControlAndActionReachTheServer()
        Dim iPort As Integer = FreePort()
        Dim sAddress As String = "http://127.0.0.1:" & iPort
        Using oServer As New HttpEndpoint(iPort)
            AddRow(sAddress, "E=1")
            Dim oControl As MqttReport = Nothing
            ' Waits for both the Control feature and the row's protocol of 1, which the field E=1
            ' set.
            Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.TryGetValue("URL/127.0.0.1-" & iPort & ":Control", oControl) AndAlso MqttAppModule.HttpURLDictionary.Values.Any(Function(o) o.HttpIPRaw = sAddress AndAlso o.HttpProtocol = 1)))
            ' "$$REF:" in the control string goes out replaced by the feature's own ref, as the
            ' POST body check below expects.
            Control(oControl.Ref, 1, "mode=heat&ref=$$REF:")
            Assert.True(PluginFixture.WaitFor(Function() oServer.Received.Any(Function(r) r.Method = "POST" AndAlso r.Body = "mode=heat&ref=" & oControl.Ref)))
            ' The action string names host, port, path and value. The server then holds {"on":""}
            ' at /lamp, so the text after "=" arrives as a key with an empty value.
            Assert.True(F.Plugin.HandleAction(1, "URL/127.0.0.1:" & iPort & "/lamp=on"))
            Assert.True(PluginFixture.WaitFor(Function() oServer.Held("/lamp") = "{""on"":""""}"))
        End Using
    End Sub

    <Fact>
    Public Sub UdpTcpAndWebSocketArriveAsMessages()
        Dim iUdp As Integer = FreePort()
        Dim iTcp As Integer = FreePort()
        Dim iWs As Integer = FreePort()
        Using oPeer As New WebSocketPeer(iWs)
            ' E=2, E=4 and E=3 give UDP, TCP and WebSocket rows, as the ".UDP", ".TCP" and ".WS"
            ' suffixes of the messages below show.
            AddRow("127.0.0.1:" & iUdp, "E=2")
            AddRow("127.0.0.1:" & iTcp, "E=4", "F=reply.vb")
            ' For reply.vb the script answers "ack " plus the second element of its parameter
            ' array, which the assertion shows is the received line.
            F.Hs.ScriptFunction = Function(sScript, sFunc, oParm) If(sScript = "reply.vb", "ack " & CType(oParm, String())(1), Nothing)
            AddRow("ws://127.0.0.1:" & iWs, "E=3")
            Assert.True(PluginFixture.WaitFor(Function() oPeer.Clients = 1))
            ' A UDP datagram sent before the row listens is lost, so a short pause comes first.
            Threading.Thread.Sleep(500)
            Peer.SendUdp("127.0.0.1", iUdp, "door=open")
            ' The row's response script answers on the same stream.
            Assert.Equal("ack {""window"":""closed""}", Peer.SendTcpLine("127.0.0.1", iTcp, "{""window"":""closed""}"))
            ' Cleared so later tests get no script reply.
            F.Hs.ScriptFunction = Nothing
            oPeer.Send("{""alarm"":""armed""}")
            ' The UDP payload is kept whole, while the TCP and WebSocket JSON are split into one
            ' message per key.
            Assert.True(PluginFixture.WaitFor(Function() Payload("URL/127.0.0.1-" & iUdp & ".UDP") = "door=open"))
            Assert.True(PluginFixture.WaitFor(Function() Payload("URL/127.0.0.1-" & iTcp & ".TCP:window") = "closed"))
            Assert.True(PluginFixture.WaitFor(Function() Payload("URL/127.0.0.1-" & iWs & ".WS:alarm") = "armed"))
        End Using
    End Sub

    <Fact>
    Public Sub WebSocketClientCallsBackAsAbodeAndOrbitExpect()
        Dim iPort As Integer = FreePort()
        Using oPeer As New WebSocketPeer(iPort)
            Dim lEvents As New Concurrent.ConcurrentQueue(Of String)
            Dim o As New HttpURL
            ' Headers are given as "name=value" pairs. The peer records what the handshake carried
            ' as the Origin and the uuid joined by "|".
            o.CreateWebSocket("ws://127.0.0.1:" & iPort & "/", {"Origin=https://example.test", "uuid=42"},
                              Sub(s) lEvents.Enqueue("message " & s),
                              Sub() lEvents.Enqueue("open"),
                              Sub() lEvents.Enqueue("close"),
                              Sub() lEvents.Enqueue("error"))
            ' Sent at once, before the socket is open: it waits for the open.
            o.wsSendText("2")
            Assert.True(PluginFixture.WaitFor(Function() oPeer.Received.Contains("2")))
            Assert.Equal("https://example.test|uuid=42", oPeer.Openings.Single)
            oPeer.Send("3")
            Assert.True(PluginFixture.WaitFor(Function() lEvents.Contains("message 3")))
            o.StopWebSocket()
            Threading.Thread.Sleep(300)
            ' After StopWebSocket, neither the close nor the error callback has fired within 300
            ' ms; only the open and the one message were queued.
            Assert.Equal({"open", "message 3"}, lEvents.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub OAuth2RowGetsItsTokenAndUsesIt()
        Dim iPort As Integer = FreePort()
        ' The endpoint issues tokens only for this client id and secret.
        Using oServer As New HttpEndpoint(iPort) With {.ClientId = "abc", .ClientSecret = "s3cret"}
            oServer.Hold("/api", "{""level"":7}")
            ' R=5 with the token URL in Z and the token request body in a. The poll fields then
            ' fetch /api with the token.
            Dim sRow As String = AddRow("http://127.0.0.1:" & iPort, "R=5", "Z=http://127.0.0.1:" & iPort & "/token", "a={""grant_type"":""client_credentials"",""client_id"":""abc"",""client_secret"":""s3cret""}", "D=500", "T=/api")
            Assert.True(PluginFixture.WaitFor(Function() Payload("URL/127.0.0.1-" & iPort & ".GET:level") = "7"))
            Dim oRow As HttpURL = MqttAppModule.HttpURLDictionary(sRow)
            ' The row keeps the last token issued, and each /api request carries it as a Bearer
            ' header.
            Assert.Equal(oServer.Tokens.Last, oRow.JWT)
            Assert.Contains(oServer.Received, Function(r) r.Path = "/api" AndAlso r.Headers("Authorization") = "Bearer " & oRow.JWT)
            ' The page's "New JWT" button takes another token.
            Post("b" & sRow & "=")
            ' A second token is issued and replaces the row's JWT.
            Assert.True(PluginFixture.WaitFor(Function() oServer.Tokens.Count = 2 AndAlso oRow.JWT = oServer.Tokens.Last))
        End Using
    End Sub

    <Fact>
    Public Sub EmporiaOutletIsSwitched()
        Dim iPort As Integer = FreePort()
        ' Set before the row is added, so the outlet command reaches the local server at
        ' /devices/outlet.
        F.Hs.SaveINISetting("General", "EmporiaURL", "http://127.0.0.1:" & iPort, MqttAppModule.MQTT_INI_FILE)
        Using oServer As New HttpEndpoint(iPort)
            oServer.Hold("/outlets", "{""outlet"":{""deviceGid"":4711,""outletOn"":false}}")
            AddRow("http://127.0.0.1:" & iPort, "D=500", "T=/outlets")
            Dim sOutlet As String = "URL/127.0.0.1-" & iPort & ".GET:outlet:outletOn"
            Assert.True(PluginFixture.WaitFor(Function() Payload(sOutlet) = "false"))
            ' Makes a feature for the outletOn message and returns its ref, which the control
            ' below uses.
            Dim iRef As Integer = hsCommon.AddAssociatedDevice(MqttAppModule.MQTTReceiveDictionary(sOutlet), sOutlet)
            Control(iRef, 1)
            Assert.True(PluginFixture.WaitFor(Function() oServer.Received.Any(Function(r) r.Method = "PUT" AndAlso r.Path = "/devices/outlet")))
            ' The PUT body reuses the deviceGid from the polled reply, with outletOn flipped to
            ' true.
            Assert.StartsWith("{""deviceGid"":4711,""outletOn"":true", oServer.Received.Last(Function(r) r.Method = "PUT").Body)
        End Using
    End Sub

    <Fact>
    Public Sub VoiceMonkeyAnnouncesFromEachStart()
        Dim iPort As Integer = FreePort()
        F.Hs.SaveINISetting("General", "MonkeyURL", "http://127.0.0.1:" & iPort, MqttAppModule.MQTT_INI_FILE)
        Using oApi As New VoiceMonkeyApi(iPort) With {.Authorization = "tok_sec"}
            ' One Voice Monkey tab on the page.
            Assert.Single(System.Text.RegularExpressions.Regex.Matches(CStr(F.Plugin.PluginFunction("PagePreLoad", {"Cloud", ""})), "id='settings-page3'"))
            ' K and L are the token and secret; the API's expected Authorization "tok_sec" shows
            ' they are joined by "_".
            Post("K=tok", "L=sec")
            Assert.True(PluginFixture.WaitFor(Function() VoiceMonkey.gVoiceMonkeyThreadActive))
            ' Three routes are used: a plugin function, an action string
            ' "voicemonkey/device=text", and an MQTT topic whose JSON carries the text and
            ' language. The "&" must arrive intact.
            F.Plugin.PluginFunction("SendVoiceMonkey", New String() {"kitchen", "Dinner is ready"})
            F.Plugin.HandleAction(1, "voicemonkey/hall=Door open")
            MqttAppModule.SendMQTTInternal("voicemonkey/porch", "{""announcement"":""Tom & Jerry"",""language"":""en-GB""}")
            Assert.True(PluginFixture.WaitFor(Function() oApi.Announcements.Count = 3, 30000))
            Dim l = oApi.Announcements
            Assert.Contains(l, Function(a) a.Device = "kitchen" AndAlso a.Text = "Dinner is ready")
            Assert.Contains(l, Function(a) a.Device = "hall" AndAlso a.Text = "Door open")
            Assert.Contains(l, Function(a) a.Device = "porch" AndAlso a.Text = "Tom & Jerry" AndAlso a.Language = "en-GB")
        End Using
    End Sub

    <Fact>
    Public Sub GeofenceFromThePageMarksHereAwayAndTheMap()
        ' Row 7 gets name, latitude, longitude and radius.
        Post("G7=Office", "H7=51.5", "I7=-0.12", "J7=200")
        ' Waiting on the radius shows all four fields were applied, since each is a separate
        ' postback.
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.GeoFenceList.ContainsKey("7") AndAlso MqttAppModule.GeoFenceList("7").Distance = 200))
        ' A latitude that is not a number leaves the fence as it was.
        Post("H7=north")
        Assert.True(MqttAppModule.GeoFenceList.ContainsKey("7") AndAlso MqttAppModule.GeoFenceList("7").Lat = 51.5, "the fence was lost")
        ' Latitude n radii north of the fence (radius 200 in the page's unit, ft or m).
        Dim Lat = Function(n As Double) (51.5 + n * 200 * If(MqttAppModule.gGlobalTempScaleF, 0.3048, 1) / 111194.9).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)
        Dim sKey As String = "owntracks/ann/phone:Office:HereAway"
        MqttAppModule.SendMQTTInternal("owntracks/ann/phone", "{""lat"":" & Lat(0.1) & ",""lon"":-0.12}")
        Assert.True(PluginFixture.WaitFor(Function() Payload(sKey) = "Here"))
        MqttAppModule.MQTTReceiveDictionary(sKey).Accept = True
        ' Inside the 20% margin the state stays Here; beyond it, it turns Away.
        MqttAppModule.SendMQTTInternal("owntracks/ann/phone", "{""lat"":" & Lat(1.1) & ",""lon"":-0.12}")
        ' Waiting on the map marker proves the 1.1-radius message was handled before the state is
        ' checked.
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.markerList.ContainsKey("phone") AndAlso MqttAppModule.markerList("phone").Lat = Lat(1.1)))
        Assert.Equal("Here", Payload(sKey))
        ' At 1.3 radii the phone is past the 1.2-radius margin.
        MqttAppModule.SendMQTTInternal("owntracks/ann/phone", "{""lat"":" & Lat(1.3) & ",""lon"":-0.12}")
        Assert.True(PluginFixture.WaitFor(Function() Payload(sKey) = "Away"))
        ' Loading the map page writes OwnTracks.js with each marker, longitude first.
        F.Plugin.PluginFunction("PagePreLoad", {"StreetMap", ""})
        Assert.Contains("fromLonLat([-0.12," & Lat(1.3) & "])", IO.File.ReadAllText(IO.Path.Combine(F.AppPath, "html", PluginFixture.PluginName, "OwnTracks.js")))
    End Sub

    <Fact>
    Public Sub SendTextRules()
        Dim iPort As Integer = FreePort()
        Using oServer As New HttpEndpoint(iPort) With {.BasicUserPass = "me:pw"}
            oServer.Hold("/q", "{""ok"":1}")
            Dim o As New HttpURL
            ' The address is the second element and the headers the fifth, as "name:value" pairs
            ' joined by "|". "$$COMPUTER:" becomes gThisComputer, and the seventh element holds
            ' user:password.
            o.Update({"", "http://127.0.0.1:" & iPort & "/q", "", "0", "X-Site:$$COMPUTER:|Accept:application/json", "1", "me:pw", "", "", ""})
            ' GET puts the payload in the query, with the row's headers and Basic authorization.
            Assert.Equal("{""ok"":1}", o.SendText("a=1"))
            Dim r = oServer.Received.Last
            Assert.Equal("a=1", r.Query)
            Assert.Equal("application/json", r.Headers("Accept"))
            Assert.Equal(MqttAppModule.gThisComputer, r.Headers("X-Site"))
            ' POST and PUT send it in the body; a refused request answers "~" and its status.
            Assert.Equal("{""ok"":1,""b"":""2""}", o.SendText("b=2", , 5))
            o.Update({"", "http://127.0.0.1:" & iPort & "/q", "", "0", "", "1", "me:wrong", "", "", ""})
            ' Wrong credentials answer "~401". A port with no server answers with a leading "~",
            ' the second argument overriding the row's URL.
            Assert.StartsWith("~401", o.SendText(""))
            Assert.StartsWith("~", o.SendText("", "http://127.0.0.1:" & FreePort() & "/"))
        End Using
    End Sub

    <Fact>
    Public Sub StopPollingHoldsTheRowStopped()
        Dim iPort As Integer = FreePort()
        Using oServer As New HttpEndpoint(iPort)
            oServer.Hold("/s", "{""n"":1}")
            AddRow("http://127.0.0.1:" & iPort, "D=300", "T=/s")
            Assert.True(PluginFixture.WaitFor(Function() oServer.Received.Count > 0))
            Dim iRef As Integer = MqttAppModule.MQTTReceiveDictionary("URL/127.0.0.1-" & iPort & ":Control").Ref
            ' Int32.MinValue stops the row's polling and Int32.MaxValue starts it again. The pause
            ' lets a request already under way finish before counting.
            Control(iRef, Int32.MinValue)
            Threading.Thread.Sleep(700)
            Dim iCount As Integer = oServer.Received.Count
            ' A settings change does not restart a stopped row; Start Polling does.
            Post("T" & MqttAppModule.HttpURLDictionary.First(Function(kv) kv.Value.HttpIPRaw = "http://127.0.0.1:" & iPort).Key & "=/s")
            Threading.Thread.Sleep(1000)
            Assert.Equal(iCount, oServer.Received.Count)
            Control(iRef, Int32.MaxValue)
            Assert.True(PluginFixture.WaitFor(Function() oServer.Received.Count > iCount))
        End Using
    End Sub

    <Fact>
    Public Sub EmporiaScaleTurnsKwhIntoWatts()
        Dim o As New HttpURL
        ' The factor turns energy per interval into watts. One minute of kWh is 60 × 1000 = 60000,
        ' one hour is 1000, and Dollars or no scale gives 1.
        Assert.Equal("60000", o.EmporiaScale("https://api.emporiaenergy.com/AppAPI?apiMethod=getDeviceListUsages&scale=1MIN&energyUnit=KilowattHours"))
        Assert.Equal("1000", o.EmporiaScale("https://x/AppAPI?scale=1H"))
        Assert.Equal("1", o.EmporiaScale("https://x/AppAPI?scale=1MIN&energyUnit=Dollars"))
        Assert.Equal("1", o.EmporiaScale("https://x/AppAPI"))
    End Sub

End Class
