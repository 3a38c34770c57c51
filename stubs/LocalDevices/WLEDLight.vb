' Stand-in for a WLED light: its MQTT topics on a broker and its HTTP JSON API.
Imports System.Text
Imports MQTTnet
Imports Newtonsoft.Json.Linq

''' <summary>
''' A WLED light with segments. On MQTT it takes ON, OFF, T or a brightness on its topic, "#RRGGBB" on
''' /col and JSON on /api, and after every change publishes the brightness on /g, the colour on /c and
''' its state as XML on /v. Over HTTP it answers GET /json/state, /json/effects, /json/palettes and
''' takes POST /json/state. JSON sets on, bri, ps, playlist and seg (an object for every segment, an
''' array by id or position).
''' </summary>
Public Class WLEDLight
    Implements IDisposable

    Public Class Segment
        Public Id As Integer
        Public [On] As Boolean = True
        Public Bri As Integer = 255
        Public Col As Integer() = {255, 160, 0}
        Public Fx As Integer = 0
        Public Sx As Integer = 128
        Public Ix As Integer = 128
        Public Pal As Integer = 0
        Public Name As String = ""
    End Class

    Public [On] As Boolean = True
    Public Bri As Integer = 128
    Public Ps As Integer = -1
    Public Pl As Integer = -1
    ''' <summary>The last playlist received, as JSON.</summary>
    Public Playlist As String = ""
    Public ReadOnly Segments As New List(Of Segment)
    ''' <summary>The commands received, in order, as "&lt;topic&gt; &lt;payload&gt;" or "http &lt;body&gt;".</summary>
    Public ReadOnly Commands As New List(Of String)

    Public Shared ReadOnly Effects As String() = MakeEffects()
    ''' <summary>
    ''' Only WLED's first twelve palettes are listed, so /json/palettes is much shorter than a real
    ''' light's.
    ''' </summary>
    Public Shared ReadOnly Palettes As String() = {"Default", "* Random Cycle", "* Color 1", "* Colors 1&2", "* Color Gradient", "* Colors Only", "Party", "Cloud", "Lava", "Ocean", "Forest", "Rainbow"}

    Private ReadOnly sTopic As String
    Private ReadOnly oClient As MQTTnet.Client.ClientSetup
    Private ReadOnly oHttp As SmallHttp

    Public Sub New(sBroker As String, iBrokerPort As Integer, sLightTopic As String, iHttpPort As Integer)
        sTopic = sLightTopic
        For i As Integer = 0 To 2
            Segments.Add(New Segment With {.Id = i})
        Next
        oHttp = New SmallHttp("127.0.0.1", iHttpPort, AddressOf Http)
        oClient = New MQTTnet.Client.ClientSetup(sBroker, iBrokerPort, False, Nothing, Nothing, Security.Authentication.SslProtocols.None, MQTTnet.Formatter.MqttProtocolVersion.V311, Nothing)
        AddHandler oClient.MqttMsgPublishReceived, AddressOf Received
        oClient.Connect("wled-" & sLightTopic.Replace("/", "-"), "", "", True, 0, True, sTopic & "/status", "offline", True, 60)
        oClient.Subscribe({sTopic, sTopic & "/col", sTopic & "/api"}, {0, 0, 0})
        oClient.Publish(sTopic & "/status", "online", 0, True)
        Publish()
    End Sub

    Private Shared Function MakeEffects() As String()
        Dim a(122) As String
        Dim aNamed() As String = {"Solid", "Blink", "Breathe", "Wipe", "Wipe Random", "Random Colors", "Sweep", "Dynamic", "Colorloop", "Rainbow"}
        For i As Integer = 0 To a.Length - 1
            ' Effects past the first ten get generic names, where WLED gives each effect its own
            ' name.
            a(i) = If(i < aNamed.Length, aNamed(i), "Effect " & i)
        Next
        a(122) = "Scrolling Text"
        Return a
    End Function

    Private Sub Received(sender As Object, e As MqttApplicationMessage)
        Dim sPayload As String = Encoding.UTF8.GetString(e.Payload)
        SyncLock Segments
            Commands.Add(e.Topic & " " & sPayload)
            If e.Topic = sTopic Then
                Select Case sPayload.ToUpper
                    Case "ON" : [On] = True
                    Case "OFF" : [On] = False
                    Case "T" : [On] = Not [On]
                    Case Else
                        If IsNumeric(sPayload) Then Bri = CInt(sPayload) : [On] = Bri > 0
                End Select
            ElseIf e.Topic = sTopic & "/col" AndAlso sPayload.StartsWith("#") AndAlso sPayload.Length >= 7 Then
                Dim sHex As String = sPayload.Substring(sPayload.Length - 6)
                Segments(0).Col = {Convert.ToInt32(sHex.Substring(0, 2), 16), Convert.ToInt32(sHex.Substring(2, 2), 16), Convert.ToInt32(sHex.Substring(4, 2), 16)}
            ElseIf e.Topic = sTopic & "/api" AndAlso sPayload.StartsWith("{") Then
                Apply(JObject.Parse(sPayload))
            Else
                Return
            End If
        End SyncLock
        Publish()
    End Sub

    Private Function Http(sMethod As String, sPath As String, sBody As String) As String
        SyncLock Segments
            Select Case sMethod & " " & sPath
                Case "GET /json/effects"
                    Return Newtonsoft.Json.JsonConvert.SerializeObject(Effects)
                Case "GET /json/palettes"
                    Return Newtonsoft.Json.JsonConvert.SerializeObject(Palettes)
                Case "GET /json/state"
                    Return State()
                Case "POST /json/state"
                    Commands.Add("http " & sBody)
                    ' A body with "v":true still gets only {"success":true}, where WLED answers
                    ' with the full state.
                    Apply(JObject.Parse(sBody))
                Case Else
                    Return Nothing
            End Select
        End SyncLock
        Publish()
        Return "{""success"":true}"
    End Function

    Private Sub Apply(o As JObject)
        If o("on") IsNot Nothing Then [On] = CBool(o("on"))
        If o("bri") IsNot Nothing Then Bri = CInt(o("bri"))
        ' The preset number is only stored; WLED would also load that preset's settings, and here
        ' nothing else changes.
        If o("ps") IsNot Nothing Then Ps = CInt(o("ps"))
        If o("playlist") IsNot Nothing Then
            Playlist = o("playlist").ToString(Newtonsoft.Json.Formatting.None)
            Pl = 0
            Dim aPresets = TryCast(o("playlist")("ps"), JArray)
            If aPresets IsNot Nothing AndAlso aPresets.Count > 0 Then Ps = CInt(aPresets(0))
        End If
        Dim oSeg As JToken = o("seg")
        If TypeOf oSeg Is JObject Then
            For Each s As Segment In Segments
                ApplySegment(s, CType(oSeg, JObject))
            Next
        ElseIf TypeOf oSeg Is JArray Then
            Dim i As Integer = 0
            For Each oOne As JObject In CType(oSeg, JArray)
                Dim iId As Integer = If(oOne("id") Is Nothing, i, CInt(oOne("id")))
                If iId >= 0 AndAlso iId < Segments.Count Then ApplySegment(Segments(iId), oOne)
                i += 1
            Next
        End If
    End Sub

    Private Shared Sub ApplySegment(s As Segment, o As JObject)
        If o("on") IsNot Nothing Then s.On = CBool(o("on"))
        If o("bri") IsNot Nothing Then s.Bri = CInt(o("bri"))
        If o("fx") IsNot Nothing Then s.Fx = CInt(o("fx"))
        If o("sx") IsNot Nothing Then s.Sx = CInt(o("sx"))
        If o("ix") IsNot Nothing Then s.Ix = CInt(o("ix"))
        If o("pal") IsNot Nothing Then s.Pal = CInt(o("pal"))
        If o("n") IsNot Nothing Then s.Name = CStr(o("n"))
        ' Only the first colour of col is kept; WLED also keeps the second and third.
        If o("col") IsNot Nothing Then s.Col = o("col")(0).Select(Function(t) CInt(t)).ToArray
    End Sub

    ''' <summary>/json/state, its keys in WLED's order.</summary>
    Private Function State() As String
        Dim sb As New StringBuilder
        ' The transition is always 7 and one sent is ignored, and each segment is shown as ten
        ' LEDs placed by its id, where WLED reports the real values.
        sb.Append("{""on"":" & [On].ToString.ToLower & ",""bri"":" & Bri & ",""transition"":7,""ps"":" & Ps & ",""pl"":" & Pl & ",""seg"":[")
        For Each s As Segment In Segments
            If s.Id > 0 Then sb.Append(",")
            sb.Append("{""id"":" & s.Id & ",""start"":" & s.Id * 10 & ",""stop"":" & (s.Id + 1) * 10 & ",""len"":10,""on"":" & s.On.ToString.ToLower & ",""bri"":" & s.Bri &
                      ",""n"":" & Newtonsoft.Json.JsonConvert.ToString(s.Name) & ",""col"":[[" & String.Join(",", s.Col) & "],[0,0,0],[0,0,0]],""fx"":" & s.Fx & ",""sx"":" & s.Sx & ",""ix"":" & s.Ix & ",""pal"":" & s.Pal & ",""sel"":true}")
        Next
        sb.Append("]}")
        Return sb.ToString
    End Function

    ''' <summary>What the light publishes after a change: /g, /c and the XML state on /v.</summary>
    Private Sub Publish()
        Dim s As Segment = Segments(0)
        Dim sColour As String = "#" & s.Col(0).ToString("X2") & s.Col(1).ToString("X2") & s.Col(2).ToString("X2")
        Dim iBri As Integer = If([On], Bri, 0)
        oClient.Publish(sTopic & "/g", iBri.ToString, 0, False)
        oClient.Publish(sTopic & "/c", sColour, 0, False)
        oClient.Publish(sTopic & "/v", "<?xml version=""1.0"" ?><vs><ac>" & iBri & "</ac><cl>" & s.Col(0) & "</cl><cl>" & s.Col(1) & "</cl><cl>" & s.Col(2) & "</cl><fx>" & s.Fx &
                        "</fx><sx>" & s.Sx & "</sx><ix>" & s.Ix & "</ix><fp>" & s.Pal & "</fp><ps>" & Ps & "</ps><pl>" & Pl & "</pl><ds>" & sTopic & "</ds></vs>", 0, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            oClient.Disconnect()
        Catch
        End Try
        oHttp.Dispose()
    End Sub

End Class
