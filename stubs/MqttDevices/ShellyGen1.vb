' Stand-in for Shelly Gen1 devices (the relay shelly1, the dimmer shellydimmer2 and the RGBW2 in colour
' mode): their MQTT topics under shellies/<id>/ and the HTTP /status page.
Imports Newtonsoft.Json.Linq

''' <summary>
''' A Gen1 Shelly "shellies/&lt;type&gt;-&lt;mac&gt;". On connecting it publishes online (retained, its will
''' is "false"), its announcement on shellies/announce and shellies/&lt;id&gt;/announce, then its state:
''' the relay on relay/0, the dimmer on light/0 and light/0/status, the RGBW2 on color/0 and
''' color/0/status, each with its inputs. It takes on, off and toggle on .../command, JSON on
''' .../set (turn, brightness; red, green, blue, white, gain, effect) and "announce" or "update" on
''' shellies/command and shellies/&lt;id&gt;/command, and publishes its state again after a change.
''' Over HTTP, GET /status gives the same state with the inputs.
''' </summary>
Public Class ShellyGen1
    Inherits MqttDevice

    Public ReadOnly Type As String
    Public ReadOnly Id As String
    Public ReadOnly Mac As String
    Public ReadOnly Ip As String
    Public [On] As Boolean
    Public Brightness As Integer = 40
    Public Red As Integer = 255
    Public Green As Integer = 120
    Public Blue As Integer = 0
    Public White As Integer = 0
    Public Gain As Integer = 60
    Public Effect As Integer = 0
    Public Input As Integer = 0

    Private ReadOnly sBase As String
    Private ReadOnly sChannel As String

    ''' <summary>sType is shelly1, shellydimmer2 or shellyrgbw2; sIp, when not empty, is announced and served.</summary>
    Public Sub New(sBroker As String, iBrokerPort As Integer, sType As String, sMac As String, sIp As String)
        MyBase.New(sBroker, iBrokerPort, sType & "-" & sMac.ToUpper, "shellies/" & sType & "-" & sMac.ToUpper & "/online", "false")
        Type = sType
        Mac = sMac.ToUpper
        Id = sType & "-" & Mac
        Ip = sIp
        sBase = "shellies/" & Id
        Select Case sType
            Case "shelly1" : sChannel = "relay/0"
            Case "shellydimmer2" : sChannel = "light/0"
            Case "shellyrgbw2" : sChannel = "color/0"
            Case Else : Throw New ArgumentException("not a Gen1 type this stand-in knows: " & sType)
        End Select
        If Ip <> "" Then ServeHttp(Ip)
        Subscribe(sBase & "/" & sChannel & "/command", sBase & "/" & sChannel & "/set", "shellies/command", sBase & "/command")
        Publish(sBase & "/online", "true", True)
        Announce()
        PublishState()
    End Sub

    Private Sub Announce()
        Dim sModel As String = If(Type = "shelly1", "SHSW-1", If(Type = "shellydimmer2", "SHDM-2", "SHRGBW2"))
        Dim sAnnounce As String = "{""id"":""" & Id & """,""model"":""" & sModel & """,""mac"":""" & Mac & """,""ip"":""" & Ip &
            """,""new_fw"":false,""fw_ver"":""20230913-112003/v1.14.0-gcb84623""" & If(Type = "shellyrgbw2", ",""mode"":""color""", "") & "}"
        Publish("shellies/announce", sAnnounce)
        Publish(sBase & "/announce", sAnnounce)
    End Sub

    Private Function LightStatus() As String
        If Type = "shellydimmer2" Then
            Return "{""ison"":" & Lower([On]) & ",""source"":""mqtt"",""has_timer"":false,""timer_started"":0,""timer_duration"":0,""timer_remaining"":0,""mode"":""white"",""brightness"":" & Brightness & ",""transition"":0}"
        End If
        Return "{""ison"":" & Lower([On]) & ",""mode"":""color"",""red"":" & Red & ",""green"":" & Green & ",""blue"":" & Blue & ",""white"":" & White &
            ",""gain"":" & Gain & ",""effect"":" & Effect & ",""power"":" & Power() & ",""overpower"":false}"
    End Function

    Private Function Power() As String
        If Not [On] Then Return "0.00"
        Return (If(Type = "shellyrgbw2", Gain, Brightness) * 0.4).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub PublishState()
        Publish(sBase & "/" & sChannel, If([On], "on", "off"))
        If Type <> "shelly1" Then
            Publish(sBase & "/" & sChannel & "/status", LightStatus())
            Publish(sBase & "/" & sChannel & "/power", Power())
        End If
        Publish(sBase & "/input/0", Input.ToString)
        If Type = "shellydimmer2" Then
            Publish(sBase & "/light/0/energy", "120")
            Publish(sBase & "/temperature", "41.50")
            Publish(sBase & "/overtemperature", "0")
            Publish(sBase & "/input/1", "0")
        End If
    End Sub

    ''' <summary>Pressing the input switch wired to the device.</summary>
    Public Sub SetInput(iInput As Integer)
        SyncLock Commands
            Input = iInput
        End SyncLock
        Publish(sBase & "/input/0", Input.ToString)
    End Sub

    Protected Overrides Function OnMessage(sTopic As String, sPayload As String) As Boolean
        If sTopic = "shellies/command" OrElse sTopic = sBase & "/command" Then
            If sPayload = "announce" Then Announce()
            If sPayload = "update" Then PublishState()
            Return False
        ElseIf sTopic.EndsWith("/command") Then
            [On] = OnOff(sPayload, [On])
        ElseIf sPayload.StartsWith("{") Then
            Dim o As JObject = JObject.Parse(sPayload)
            If o("turn") IsNot Nothing Then [On] = OnOff(CStr(o("turn")), [On])
            If o("brightness") IsNot Nothing Then Brightness = CInt(o("brightness"))
            If o("red") IsNot Nothing Then Red = CInt(o("red"))
            If o("green") IsNot Nothing Then Green = CInt(o("green"))
            If o("blue") IsNot Nothing Then Blue = CInt(o("blue"))
            If o("white") IsNot Nothing Then White = CInt(o("white"))
            If o("gain") IsNot Nothing Then Gain = CInt(o("gain"))
            If o("effect") IsNot Nothing Then Effect = CInt(o("effect"))
        Else
            Return False
        End If
        PublishState()
        Return True
    End Function

    Protected Overrides Function OnHttp(sMethod As String, sPath As String, dQuery As Dictionary(Of String, String), sBody As String) As String
        If sMethod <> "GET" OrElse sPath <> "/status" Then Return Nothing
        Return "{""wifi_sta"":{""connected"":true,""ssid"":""home"",""ip"":""" & Ip & """,""rssi"":-58},""mac"":""" & Mac & """," &
            If(Type = "shelly1", """relays"":[{""ison"":" & Lower([On]) & ",""has_timer"":false,""source"":""mqtt""}]", """lights"":[" & LightStatus() & "]") &
            ",""inputs"":[{""input"":" & Input & ",""event"":"""",""event_cnt"":0}]}"
    End Function

    Public Overrides Function State() As String
        Return "{""id"":""" & Id & """,""on"":" & Lower([On]) & If(Type = "shelly1", "", ",""light"":" & LightStatus()) & ",""input"":" & Input & "}"
    End Function

End Class
