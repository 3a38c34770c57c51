Imports System.Collections.Concurrent
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports VALNEVIA
Imports Xunit

''' <summary>
''' MQTT messages to and from HomeSeer devices: received topics becoming devices, the express path,
''' controls published as the association says, and devices published when they change. Topics
''' under "mt/" are accepted by the auto-association template, as the AutoAssociateTemplate
''' setting does; a topic's type is chosen the way the MQTT page does it (StatusType, Topic, then
''' UpdateDeviceProperties). Commands and publications go to "mtcmd/" and "mtpub/", which a test
''' client subscribes to on the internal broker.
''' </summary>
<Collection("Plugin")>
Public Class MessageTests
    Implements IDisposable

    Private ReadOnly F As PluginFixture
    Private ReadOnly oClient As MQTTnet.Client.ClientSetup
    Private ReadOnly qSeen As New ConcurrentQueue(Of String)

    Public Sub New(fixture As PluginFixture)
        F = fixture
        MqttAppModule.gAutoAssociateTemplate(0) = {"mt/#"}
        oClient = New MQTTnet.Client.ClientSetup("127.0.0.1", 1883, False, Nothing, Nothing, Security.Authentication.SslProtocols.None, MQTTnet.Formatter.MqttProtocolVersion.V311, Nothing)
        AddHandler oClient.MqttMsgPublishReceived, Sub(s, e) qSeen.Enqueue(e.Topic & "=" & System.Text.Encoding.UTF8.GetString(e.Payload))
        Assert.Equal(0, CInt(oClient.Connect("MessageTests" & Guid.NewGuid.ToString("N"), "", "", False, 0, False, "", "", True, 60)))
        oClient.Subscribe({"mtcmd/#", "mtpub/#"}, {0, 0})
        Threading.Thread.Sleep(300)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oClient.Disconnect()
    End Sub

    Private Sub Receive(sTopic As String, sPayload As String)
        Assert.Equal(0, F.Plugin.PluginFunction("ReceiveMqttMessage", New String() {sTopic, sPayload}))
    End Sub

    ''' <summary>The receive entry of the topic once it has a device.</summary>
    Private Function Report(sTopic As String) As MqttReport
        Dim o As MqttReport = Nothing
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.TryGetValue(sTopic, o) AndAlso o.Ref > 0), sTopic & " has no device")
        Return o
    End Function

    Private Function Associate(sTopic As String, sPayload As String, eType As StatusTypes, Optional sCommand As String = "", Optional sTemplate As String = "") As MqttReport
        Receive(sTopic, sPayload)
        Dim o As MqttReport = Report(sTopic)
        o.StatusType = eType
        o.Topic = sCommand
        o.Template = sTemplate
        hsCommon.UpdateDeviceProperties(o, False)
        Return o
    End Function

    Private Function Value(iRef As Integer) As Double
        Return CDbl(F.Hs.GetPropertyByRef(iRef, EProperty.Value))
    End Function

    Private Function Text(iRef As Integer) As String
        Return CStr(F.Hs.GetPropertyByRef(iRef, EProperty.StatusString))
    End Function

    Private Sub ExpectText(sTopic As String, sText As String)
        Dim iRef As Integer = Report(sTopic).Ref
        PluginFixture.WaitFor(Function() Text(iRef) = sText)
        Assert.Equal(sText, Text(iRef))
    End Sub

    Private Sub Control(iRef As Integer, dValue As Double, Optional sString As String = "")
        F.Plugin.SetIOMulti(New List(Of ControlEvent) From {New ControlEvent(iRef) With {.ControlValue = dValue, .ControlString = sString}})
    End Sub

    ''' <summary>Waits for the message and takes it, with every one before it, off the queue.</summary>
    Private Sub Expect(sMessage As String)
        Dim bFound As Boolean = PluginFixture.WaitFor(Function() qSeen.Contains(sMessage), 5000)
        Dim sAll As String = String.Join(" | ", qSeen)
        Assert.True(bFound, "expected " & sMessage & ", seen " & sAll)
        Dim s As String = Nothing
        Do While qSeen.TryDequeue(s) AndAlso s <> sMessage
        Loop
    End Sub

    <Fact>
    Public Sub ReceivedTopicsBecomeDevicesThatFollowThePayload()
        ' A topic outside the template is recorded without a device.
        oClient.Publish("mx/seen", "1", 0, False)
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.MQTTReceiveDictionary.ContainsKey("mx/seen")))
        Assert.Equal(-1, MqttAppModule.MQTTReceiveDictionary("mx/seen").Ref)

        oClient.Publish("mt/a/text", "hello", 0, False)
        oClient.Publish("mt/a/json", "{""temp"":21.5,""sub"":{""on"":true}}", 0, False)
        oClient.Publish("mt/a/num", "42", 0, False)
        ExpectText("mt/a/text", "hello")
        ExpectText("mt/a/json:temp", "21.5")
        ExpectText("mt/a/json:sub:on", "true")
        Dim oNum As MqttReport = Report("mt/a/num")
        Assert.True(F.Hs.IsRefDevice(hsCommon.GetDeviceRefWithFeature(oNum.Ref)))

        ' Made a number, the device value follows the next payload.
        oNum.StatusType = StatusTypes.Number
        hsCommon.UpdateDeviceProperties(oNum, False)
        oClient.Publish("mt/a/num", "43.5", 0, False)
        Assert.True(PluginFixture.WaitFor(Function() Value(oNum.Ref) = 43.5))
    End Sub

    <Fact>
    Public Sub ExpressTopicUpdatesItsDeviceDirectly()
        Dim o As MqttReport = Associate("mt/express", "1", StatusTypes.Number)
        o.Express = True
        MqttAppModule.ExpressDictionary.Add(o.Source, {o.Ref, o.PluginDevice})
        Receive("mt/other", "1")
        Report("mt/other")
        Receive("mt/express", "7")
        Assert.True(PluginFixture.WaitFor(Function() Value(o.Ref) = 7))
        ' The express path bypasses the discovery path, which records the last topic received.
        Assert.NotEqual("mt/express", MqttAppModule.gLastReceiveTopic)
        ' A JSON key's number sets its device's value.
        Receive("mt/expjson", "{""level"":1}")
        Dim oKey As MqttReport = Report("mt/expjson:level")
        oKey.StatusType = StatusTypes.Number
        MqttAppModule.ExpressDictionary.Add("mt/expjson", {oKey.Ref, oKey.PluginDevice})
        Receive("mt/expjson", "{""level"":72}")
        Assert.True(PluginFixture.WaitFor(Function() Value(oKey.Ref) = 72))
    End Sub

    <Fact>
    Public Sub ControllingALinkedDevicePublishesItsCommand()
        ' On/off: the button pair puts OFF at 0 and ON at 1.
        Dim oSwitch As MqttReport = Associate("mt/switch", "ON", StatusTypes.Button, "mtcmd/switch")
        Receive("mt/switch", "OFF")
        Receive("mt/switch", "ON")
        Assert.True(PluginFixture.WaitFor(Function() oSwitch.Payload = "ON" AndAlso Value(oSwitch.Ref) = 1))
        Control(oSwitch.Ref, 0)
        Expect("mtcmd/switch=OFF")
        Control(oSwitch.Ref, 1)
        Expect("mtcmd/switch=ON")

        Dim oDimmer As MqttReport = Associate("mt/dimmer", "10", StatusTypes.Slider, "mtcmd/dimmer", "{""level"":$$VALUE:}")
        Control(oDimmer.Ref, 55)
        Expect("mtcmd/dimmer={""level"":55}")
    End Sub

    <Fact>
    Public Sub ChangedDevicesSetToPublishArePublished()
        Dim iRef As Integer = F.Hs.CreateDevice(DeviceFactory.CreateDevice("Other").WithName("lamp").PrepareForHs())
        Dim o As MqttReport = Database.AddToMQTTSend(iRef)
        o.Topic = "mtpub/$$NAME:"
        o.Template = "$$VALUE: was $$PREVIOUS:"
        o.ChangeType = MyChange.evValue
        o.Accept = True
        o.StorePayload = 2
        MqttAppModule.RegisterEvents(1)

        F.Hs.UpdateFeatureValueByRef(iRef, 3)
        Expect("mtpub/lamp=3 was 0")
        ' Periodically every accepted entry is published again with its template.
        o.Template = "v=$$VALUE:"
        MqttAppModule.ReportStatus()
        Expect("mtpub/lamp=v=3")
        ' An empty payload on its topic (a cleared retained message) is answered with the value.
        o.Template = "$$VALUE:"
        o.Topic = "mtpub/lamp"
        Receive("mtpub/lamp", "")
        Expect("mtpub/lamp=3")
        Assert.True(PluginFixture.WaitFor(Function() MqttAppModule.gSendProtected.Count = 0, 5000), "send dictionary left held")
        ' String changes, and controls that HomeSeer logs, are published when their bit is set.
        o.ChangeType = MyChange.evString
        o.Template = "$$STRING:"
        MqttAppModule.RegisterEvents(2)
        F.Hs.UpdateFeatureValueStringByRef(iRef, "bright")
        Expect("mtpub/lamp=bright")
        o.ChangeType = MyChange.evLog
        o.Template = "$$VALUE:"
        MqttAppModule.LogDeviceDictionary.Add("lamp", iRef)
        MqttAppModule.RegisterEvents(3)
        F.Hs.SendControlForFeatureByValue(iRef, 9)
        Expect("mtpub/lamp=9")
    End Sub

    <Fact>
    Public Sub JsonIsFlattenedOneSourcePerKey()
        Receive("mt/flat", "{""a"":{""b"":1},""c"":[5,6],""d"":[{""e"":""x""}],""n"":null,""t"":false}")
        Assert.Equal("1", Report("mt/flat:a:b").Payload)
        Assert.Equal("5", Report("mt/flat:c:00").Payload)
        Assert.Equal("6", Report("mt/flat:c:01").Payload)
        Assert.Equal("x", Report("mt/flat:d:00:e").Payload)
        Assert.Equal("", Report("mt/flat:n").Payload)
        Assert.Equal("false", Report("mt/flat:t").Payload)
        ' An array nested in an array keys floats, strings and booleans by position too, and the keys
        ' after it are kept.
        Receive("mt/nest", "{""m"":[[1.5,""a"",true]],""z"":2}")
        Assert.Equal("1.5", Report("mt/nest:m:00:00").Payload)
        Assert.Equal("a", Report("mt/nest:m:00:01").Payload)
        Assert.Equal("true", Report("mt/nest:m:00:02").Payload)
        Assert.Equal("2", Report("mt/nest:z").Payload)
        ' Colour keys also give an rgb source.
        Receive("mt/colour", "{""color"":{""r"":255,""g"":128,""b"":0}}")
        Assert.Equal("FF8000", Report("mt/colour:rgb").Payload)
    End Sub

    <Fact>
    Public Sub TransformsAndExpressionsAreEvaluated()
        Dim o As MqttReport = Associate("mt/scaled", "1", StatusTypes.Number)
        Dim oTransform As Transform = o.Transform
        oTransform.Expression = "$$PAYLOAD:*2"
        o.Transform = oTransform
        Receive("mt/scaled", "21")
        Assert.True(PluginFixture.WaitFor(Function() Value(o.Ref) = 42))
        ' A rate device per hour: 100 to 110 over an hour is 10 an hour.
        Dim oRate As MqttReport = Associate("mt/rate", "100", StatusTypes.Number)
        Receive("mt/rate", "100")
        Assert.True(PluginFixture.WaitFor(Function() Value(oRate.Ref) = 100))
        Dim iRate As Integer = F.Hs.CreateDevice(DeviceFactory.CreateDevice("Other").WithName("rate").PrepareForHs())
        oTransform = oRate.Transform
        oTransform.RateDevice = iRate
        oTransform.RateInterval = RateIntervals.PerHour
        oTransform.RateSensitivity = 1
        oRate.Transform = oTransform
        F.Hs.UpdatePropertyByRef(oRate.Ref, EProperty.LastChange, Now.AddHours(-1))
        Receive("mt/rate", "110")
        Assert.True(PluginFixture.WaitFor(Function() Math.Round(Value(iRate), 1) = 10), "rate " & Value(iRate))

        ' GW1000's on/off transform calls Mod as a function; the Mod operator still works.
        Assert.Equal("100", MqttAppModule.ApplyExpression("LIMIT(MOD(0+1,2)*100/1,0,100)").ToString)
        Assert.Equal("0", MqttAppModule.ApplyExpression("LIMIT(MOD(1+1,2)*100/1,0,100)").ToString)
        Assert.Equal("1", MqttAppModule.ApplyExpression("7 Mod (3*2)").ToString)
        Assert.Equal("t=6 on", MqttAppModule.ExpandedPayload("t=<<2*3>> <<IIf(1>0,""on"",""off"")>>"))
    End Sub

    <Fact>
    Public Sub TemplatesExpandDeviceTokens()
        Dim o As MqttReport = Associate("mt/tokens", "5", StatusTypes.Number)
        F.Hs.UpdatePropertyByRef(o.Ref, EProperty.Name, "kitchen")
        F.Hs.UpdateFeatureValueByRef(o.Ref, 5)
        Assert.Equal("kitchen/5", MqttAppModule.ExpandedPayload("$$NAME:/$$VALUE:", o))
        ' Topics lose the "//" an empty tag leaves, URLs keep theirs.
        o.Topic = "a/$$PARENTNAME:/$$NAME:"
        F.Hs.UpdatePropertyByRef(hsCommon.GetDeviceRefWithFeature(o.Ref), EProperty.Name, "")
        Assert.Equal("a/kitchen", MqttAppModule.ExpandSendTopic(o))
        Assert.Equal("URL/http://h/x", MqttAppModule.ExpandedTopic("URL/http://h/x", o))
    End Sub

    <Fact>
    Public Sub ListValuesPickTheirPayloadByTemplate()
        Dim o As MqttReport = Associate("mt/mode", "heat", StatusTypes.List, "mtcmd/mode", "$$STATUS:")
        o.ClearVGP()
        o.AddVGP(New VGPItem With {.MQTTKey = "heat", .HSValue = 1, .HSStatus = "Heating", .HSControl = "warm"})
        o.AddVGP(New VGPItem With {.MQTTKey = "cool", .HSValue = 2, .HSStatus = "Cooling", .HSControl = "chill"})
        hsCommon.UpdateDeviceProperties(o, False)
        Receive("mt/mode", "cool")
        Assert.True(PluginFixture.WaitFor(Function() Value(o.Ref) = 2))
        Control(o.Ref, 1)
        Expect("mtcmd/mode=Heating")
        o.Template = "$$CONTROL:"
        Control(o.Ref, 2)
        Expect("mtcmd/mode=chill")
        o.Template = ""
        Control(o.Ref, 1)
        Expect("mtcmd/mode=heat")
    End Sub

    <Fact>
    Public Sub ColourControlsPublishTheirPayloadForms()
        Dim oRGB As MqttReport = Associate("mt/rgb", "000000", StatusTypes.RGBW, "mtcmd/rgb")
        Control(oRGB.Ref, &HFF8000)
        Expect("mtcmd/rgb={""r"":255,""g"":128,""b"":0}")
        Dim oDim As MqttReport = Associate("mt/rgbdim", "000000", StatusTypes.ColorXY, "mtcmd/rgbdim")
        Control(oDim.Ref, 0, "204080")
        Expect("mtcmd/rgbdim={""color"":{""r"":32,""g"":64,""b"":128},""brightness"":128}")
        Dim oHSB As MqttReport = Associate("mt/hsb", "0,0,0", StatusTypes.ColorHSB, "mtcmd/hsb")
        Control(oHSB.Ref, &HFF0000)
        Expect("mtcmd/hsb=0,100,100")
        Dim oCIE As MqttReport = Associate("mt/cie", "000000", StatusTypes.ColorPicker, "mtcmd/cie")
        Control(oCIE.Ref, 0, "00FF00")
        Expect("mtcmd/cie=#00FF00")

        ' Received colours become the device value in each form.
        Receive("mt/rgb", "#FF8000")
        Receive("mt/hsb", "120,100,100")
        Assert.True(PluginFixture.WaitFor(Function() Value(oRGB.Ref) = &HFF8000 AndAlso Value(oHSB.Ref) = &HFF00))
        Assert.Equal(CDbl(&HFF), MqttAppModule.HSBtoRGB("240,100,100"))
        ' A payload that is no colour leaves the value as it was.
        oHSB.Payload = "dark"
        MqttAppModule.SetDeviceValueString(oHSB)
        Assert.Equal(CDbl(&HFF00), Value(oHSB.Ref))
        ' So does such a payload when its topic is set to HSB.
        Receive("mt/hsbtext", "dark")
        MqttAppModule.UpdateCommandType("mt/hsbtext", "10")
        Assert.Equal(0.0, Value(Report("mt/hsbtext").Ref))
    End Sub

    ''' <summary>A brightness ramp from mt/NAME, sent to mtcmd/NAME one step a second (its rate device holds 1).</summary>
    Private Function Ramp(sName As String) As MqttReport
        Receive("mt/" & sName, "{""brightness"":0}")
        Dim o As MqttReport = Report("mt/" & sName & ":brightness")
        Dim iRate As Integer = F.Hs.CreateDevice(DeviceFactory.CreateDevice("Other").WithName("rate").PrepareForHs())
        F.Hs.UpdateFeatureValueByRef(iRate, 1)
        o.StatusType = StatusTypes.Ramp
        o.Topic = "mtcmd/" & sName
        o.Template = "$$VALUE:"
        o.RefList = iRate.ToString
        Return o
    End Function

    <Fact>
    Public Sub RampStepsToTheTargetAtTheRateDevicesPace()
        Dim o As MqttReport = Ramp("ramp")
        Control(o.Ref, 3)
        Expect("mtcmd/ramp=0")
        Expect("mtcmd/ramp=1")
        Expect("mtcmd/ramp=2")
        Expect("mtcmd/ramp=3")
    End Sub

    <Fact>
    Public Sub GroupMemberControlPublishesTheWholeGroup()
        Dim o As MqttReport = Associate("mt/group", "0,0,0", StatusTypes.ColorHSB, "mtcmd/group")
        Dim iDevice As Integer = hsCommon.GetDeviceRefWithFeature(o.Ref)
        Dim aMembers(2) As Integer
        For i As Integer = 0 To 2
            aMembers(i) = F.Hs.CreateFeatureForDevice(FeatureFactory.CreateFeature("Other").WithName("part" & i).PrepareForHsDevice(iDevice))
            Dim oExtra As New PlugExtraData
            oExtra.AddNamed("hsb", o.Ref.ToString)
            F.Hs.UpdatePropertyByRef(aMembers(i), EProperty.PlugExtraData, oExtra)
            F.Hs.UpdateFeatureValueByRef(aMembers(i), 100)
        Next
        o.RefList = String.Join(",", aMembers)
        Control(aMembers(0), 120)
        Expect("mtcmd/group=120,100,100")
    End Sub

    <Fact>
    Public Sub CommandsPickTheirTopicAndRoute()
        ' A CSV topic list is indexed by the control value, the first topic when out of range.
        Dim o As MqttReport = Associate("mt/scene", "0", StatusTypes.CSV, "mtcmd/scene/a;mtcmd/scene/b", "$$VALUE:")
        MqttAppModule.CommandControllableDevice(o, "go", 1)
        Expect("mtcmd/scene/b=go")
        MqttAppModule.CommandControllableDevice(o, "go", 5)
        Expect("mtcmd/scene/a=go")
        ' A sign gets its row, colour, duration and text as one JSON message.
        Dim oSign As MqttReport = Associate("mt/sign", "x", StatusTypes.Sign, "mtcmd/sign")
        Dim uSign As Sign = oSign.Sign
        uSign.Text = "Hi"
        oSign.Sign = uSign
        MqttAppModule.CommandControllableDevice(oSign, "2")
        Expect("mtcmd/sign={""row"":2,""color"":""FFFFFF"",""duration"":65535,""text"":""Hi""}")
    End Sub

    ''' <summary>Topics mt/NAME/FIRST and mt/NAME/SECOND of one type and a level topic mt/NAME/level, all on the first one's device.</summary>
    Private Function JoinedToALevel(sName As String, sFirst As String, sSecond As String, eType As StatusTypes) As MqttReport()
        Dim aReports As MqttReport() = {Associate("mt/" & sName & "/" & sFirst, "ON", eType, "mtcmd/" & sName & "/" & sFirst),
            Associate("mt/" & sName & "/" & sSecond, "ON", eType, "mtcmd/" & sName & "/" & sSecond),
            Associate("mt/" & sName & "/level", "50", StatusTypes.Slider, "mtcmd/" & sName & "/level")}
        For Each o As MqttReport In {aReports(1), aReports(2)}
            MqttAppModule.RemoveFromMQTTRefDictionary(o.Ref, o.Source)
            o.Ref = aReports(0).Ref
            MqttAppModule.AddToMQTTRefDictionary(o.Ref, o.Source)
        Next
        Return aReports
    End Function

    <Fact>
    Public Sub ButtonTopicsJoinedToALevelTopicEachGetTheirPairs()
        ' Two button topics and a level topic on one device: each button gets its own off/on pair,
        ' its on value from 101 up.
        Dim aReports As MqttReport() = JoinedToALevel("joined", "one", "two", StatusTypes.Button)
        Dim oOne As MqttReport = aReports(0), oTwo As MqttReport = aReports(1), oLevel As MqttReport = aReports(2)
        MqttAppModule.SliderType(oOne.Ref, True, oLevel, 100)
        Assert.Contains(oOne.GetVGP.Values, Function(v) v.HSValue = 101)
        Assert.Contains(oTwo.GetVGP.Values, Function(v) v.HSValue = 101)
        ' The off control the device already had is kept, and the on value gets a control of its own.
        Assert.Contains(F.Hs.GetStatusControlsByRef(oOne.Ref), Function(c) c.TargetValue = 101)
    End Sub

    <Fact>
    Public Sub ContactTopicsJoinedToALevelTopicKeepTheirGraphicsOnce()
        ' Two contact topics and a level topic on one device, which has button graphics but no
        ' range: the closed graphic keeps its image and label, and each garage value gets one graphic.
        Dim aReports As MqttReport() = JoinedToALevel("garage", "open", "close", StatusTypes.Toggle)
        Dim oOpen As MqttReport = aReports(0), oLevel As MqttReport = aReports(2)
        F.Hs.ClearStatusGraphicsByRef(oOpen.Ref)
        F.Hs.AddStatusGraphicToFeature(oOpen.Ref, New StatusGraphic("images/shut.png", 0, "Shut"))
        F.Hs.AddStatusGraphicToFeature(oOpen.Ref, New StatusGraphic("images/up.png", 101, "Up"))
        MqttAppModule.SliderType(oOpen.Ref, True, oLevel, 100)
        Dim lGraphics As List(Of StatusGraphic) = F.Hs.GetStatusGraphicsByRef(oOpen.Ref)
        For Each dValue As Double In {0, 100, 103}
            Assert.Single(lGraphics, Function(g) Not g.IsRange AndAlso g.Value = dValue)
        Next
        Dim oShut As StatusGraphic = lGraphics.First(Function(g) Not g.IsRange AndAlso g.Value = 0)
        Assert.Equal("images/shut.png|Shut", oShut.Graphic & "|" & oShut.Label)
    End Sub

    <Fact>
    Public Sub TagOfARefPassesAnEmptyTopicEntry()
        Dim o As MqttReport = Associate("mt/tagged", "1", StatusTypes.Number)
        o.Tag = "unit=W"
        MqttAppModule.RemoveFromMQTTRefDictionary(o.Ref, o.Source)
        MqttAppModule.AddToMQTTRefDictionary(o.Ref, "")
        MqttAppModule.AddToMQTTRefDictionary(o.Ref, o.Source)
        Assert.Equal("unit=W", MqttAppModule.TagForRef(o.Ref))
    End Sub

    <Fact>
    Public Sub CsvPayloadLongerThanItsRefListIsStillRecorded()
        ' Elements past the extra refs are left over; the refs and the change are still recorded.
        Dim o As MqttReport = Associate("mt/csv", "0", StatusTypes.CSV)
        Dim iPart As Integer = F.Hs.CreateDevice(DeviceFactory.CreateDevice("Other").WithName("csv part").PrepareForHs())
        o.RefList = iPart.ToString
        o.History = True
        Dim bHistory As Boolean = MqttAppModule.gLogCheckedHistory
        MqttAppModule.gLogCheckedHistory = True
        Try
            o.Payload = "3,4"
            MqttAppModule.SetDeviceValueString(o)
            Assert.Equal(3.0, Value(iPart))
            Assert.Contains(F.Hs.GetLog(), Function(l) l.Contains("Device " & o.Ref & "(") AndAlso l.Contains("Changed from"))
        Finally
            MqttAppModule.gLogCheckedHistory = bHistory
        End Try
    End Sub

    <Fact>
    Public Sub EveryControlOfOneCallIsCarriedOut()
        ' A ramp that starts ends its own entry, not the call: the switch after it is still sent.
        Dim oRamp As MqttReport = Ramp("multi")
        Dim oSwitch As MqttReport = Associate("mt/multiswitch", "ON", StatusTypes.Button, "mtcmd/multiswitch")
        F.Plugin.SetIOMulti(New List(Of ControlEvent) From {New ControlEvent(oRamp.Ref) With {.ControlValue = 1}, New ControlEvent(oSwitch.Ref) With {.ControlValue = 0}})
        Expect("mtcmd/multiswitch=OFF")
    End Sub

    <Fact>
    Public Sub ResendOfOneControlIsNotCarriedToTheNext()
        ' A level whose template names brightness is sent again 2 seconds later; the switch
        ' controlled after it in the same call is sent once.
        Dim oLevel As MqttReport = Associate("mt/resend/level", "10", StatusTypes.Slider, "mtcmd/resend/level", "{""brightness"":$$VALUE:}")
        Dim oSwitch As MqttReport = Associate("mt/resend/switch", "ON", StatusTypes.Button, "mtcmd/resend/switch")
        F.Plugin.SetIOMulti(New List(Of ControlEvent) From {New ControlEvent(oLevel.Ref) With {.ControlValue = 55}, New ControlEvent(oSwitch.Ref) With {.ControlValue = 0}})
        Expect("mtcmd/resend/switch=OFF")
        Assert.False(PluginFixture.WaitFor(Function() qSeen.Contains("mtcmd/resend/switch=OFF"), 4000))
    End Sub

End Class
