' Stand-in for the SwitchBot cloud API v1.1 (api.switch-bot.com), which can't be had here: one account with a hub, a Bot, a Meter, a Plug Mini, a Curtain, a Ceiling Light, a Strip Light, a Color Bulb, a Lock on a Hub 2 and an IR TV remote.
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' Every request must carry the account's token as Authorization and the HMAC-SHA256 signature of
''' token + t + nonce keyed by the secret (Base64, upper case) as "sign", with "t" within five
''' minutes; otherwise the answer is 401 "Unauthorized". Requests past DailyLimit a day get "Requests
''' reached the daily limit". Commands need a JSON body (Content-Type application/json) and change
''' the device's state, which the status requests then report. Command names are taken in any
''' case. Lights report their color temperature in kelvin (2700 to 6500).
''' </summary>
Public Class SwitchbotCloud
    Inherits CloudAccount

    Public ReadOnly Property Token As String
    Public ReadOnly Property Secret As String
    Public Property DailyLimit As Integer = 10000
    Private iToday As Integer
    Private iCount As Integer

    Private ReadOnly lDevices As New List(Of JObject)
    Private ReadOnly lRemotes As New List(Of JObject)
    ''' <summary>Status body of each device, keyed by device id.</summary>
    Private ReadOnly dStatus As New Dictionary(Of String, JObject)
    ''' <summary>Commands accepted, as "deviceId command parameter".</summary>
    Public ReadOnly Property Commands As New List(Of String)

    Public Const HUB As String = "C0A1B2C3D4E5"
    Public Const BOT As String = "D1E2F3A4B5C6"
    Public Const METER As String = "E1F2A3B4C5D6"
    Public Const PLUG As String = "F1A2B3C4D5E6"
    Public Const CURTAIN As String = "A1C2E3B4D5F6"
    Public Const CEILING As String = "B1D2F3A4C5E6"
    Public Const STRIP As String = "C1E2A3B4D5F7"
    Public Const BULB As String = "D1F2B3C4E5A7"
    Public Const HUB2 As String = "E1A2C3B4F5D7"
    Public Const LOCK As String = "F1B2D3A4C5E7"
    Public Const REMOTE As String = "02-202301011200-11112222"

    Public Sub New(iPort As Integer, sToken As String, sSecret As String)
        MyBase.New(iPort)
        Token = sToken
        Secret = sSecret
        AddDevice(HUB, "Hub Mini 1", "Hub Mini", "000000000000", Nothing)
        AddDevice(BOT, "Kettle", "Bot", HUB, New JObject From {{"power", "off"}, {"battery", 90}, {"version", "V6.3"}, {"deviceMode", "pressMode"}})
        AddDevice(METER, "Bedroom Meter", "Meter", HUB, New JObject From {{"temperature", 21.4}, {"humidity", 48}, {"battery", 77}, {"version", "V2.1"}})
        AddDevice(PLUG, "Desk Lamp", "Plug Mini (US)", HUB, New JObject From {{"power", "off"}, {"voltage", 120.1}, {"weight", 0}, {"electricityOfDay", 0}, {"electricCurrent", 0}, {"version", "V1.4"}})
        AddDevice(CURTAIN, "Bay Window", "Curtain", HUB, New JObject From {{"calibrate", True}, {"group", False}, {"moving", False}, {"battery", 85}, {"slidePosition", 0}, {"version", "V4.2"}})
        AddDevice(CEILING, "Lounge Light", "Ceiling Light", HUB, New JObject From {{"power", "on"}, {"brightness", 40}, {"colorTemperature", 4600}, {"version", "V1.1"}})
        AddDevice(STRIP, "Shelf Strip", "Strip Light", HUB, New JObject From {{"power", "off"}, {"brightness", 50}, {"color", "255:255:255"}, {"version", "V1.0"}})
        AddDevice(BULB, "Reading Bulb", "Color Bulb", HUB, New JObject From {{"power", "on"}, {"brightness", 80}, {"color", "255:0:0"}, {"colorTemperature", 3650}, {"version", "V1.2"}})
        AddDevice(HUB2, "Hub 2 1", "Hub 2", "000000000000", Nothing)
        AddDevice(LOCK, "Front Door", "Lock", HUB2, New JObject From {{"lockState", "locked"}, {"doorState", "close"}, {"calibrate", True}, {"battery", 95}, {"version", "V3.1"}})
        lRemotes.Add(New JObject From {{"deviceId", REMOTE}, {"deviceName", "Living TV"}, {"remoteType", "TV"}, {"hubDeviceId", HUB}})
    End Sub

    Private Sub AddDevice(sId As String, sName As String, sType As String, sHub As String, oStatus As JObject)
        lDevices.Add(New JObject From {{"deviceId", sId}, {"deviceName", sName}, {"deviceType", sType}, {"enableCloudService", True}, {"hubDeviceId", sHub}})
        If oStatus IsNot Nothing Then
            oStatus.AddFirst(New JProperty("hubDeviceId", sHub))
            oStatus.AddFirst(New JProperty("deviceType", sType))
            oStatus.AddFirst(New JProperty("deviceId", sId))
            dStatus(sId) = oStatus
        End If
    End Sub

    ''' <summary>A copy of a device's status body.</summary>
    Public Function Status(sDeviceId As String) As JObject
        SyncLock dStatus
            Return CType(dStatus(sDeviceId).DeepClone, JObject)
        End SyncLock
    End Function

    ''' <summary>Sets a reading, as the device would report it.</summary>
    Public Sub SetReading(sDeviceId As String, sName As String, oValue As JToken)
        SyncLock dStatus
            dStatus(sDeviceId)(sName) = oValue
        End SyncLock
    End Sub

    Private Function Signed(o As CloudRequest) As Boolean
        If o.Headers("Authorization") <> Token Then Return False
        Dim sT As String = o.Headers("t") & ""
        Dim lT As Long
        If Not Long.TryParse(sT, lT) Then Return False
        Dim lNow As Long = CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalMilliseconds)
        If Math.Abs(lNow - lT) > 300000 Then Return False
        Using oHmac As New HMACSHA256(Encoding.UTF8.GetBytes(Secret))
            Dim sSign As String = Convert.ToBase64String(oHmac.ComputeHash(Encoding.UTF8.GetBytes(Token & sT & o.Headers("nonce")))).ToUpper
            Return sSign = o.Headers("sign")
        End Using
    End Function

    Private Shared Function Reply(iCode As Integer, oBody As JToken, sMessage As String) As CloudReply
        Return New CloudReply(New JObject From {{"statusCode", iCode}, {"body", If(oBody, New JObject)}, {"message", sMessage}})
    End Function

    Protected Overrides Function Answer(o As CloudRequest) As CloudReply
        If Not Signed(o) Then Return New CloudReply(401, "{""message"":""Unauthorized""}")
        SyncLock Commands
            If iToday <> Now.Day Then
                iToday = Now.Day
                iCount = 0
            End If
            iCount += 1
            If iCount > DailyLimit Then Return New CloudReply(200, "{""message"":""Requests reached the daily limit""}")
        End SyncLock
        Dim asPath As String() = o.Path.Trim("/"c).Split("/"c)
        If asPath.Length < 2 OrElse asPath(0) <> "v1.1" OrElse asPath(1) <> "devices" Then Return Nothing
        If asPath.Length = 2 AndAlso o.Method = "GET" Then
            Return Reply(100, New JObject From {{"deviceList", New JArray(lDevices.ToArray)}, {"infraredRemoteList", New JArray(lRemotes.ToArray)}}, "success")
        End If
        If asPath.Length <> 4 Then Return Nothing
        Dim sId As String = asPath(2)
        If asPath(3) = "status" AndAlso o.Method = "GET" Then
            If Not dStatus.ContainsKey(sId) Then Return Reply(152, Nothing, "device not found")
            Return Reply(100, Status(sId), "success")
        End If
        If asPath(3) = "commands" AndAlso o.Method = "POST" Then
            If Not (o.Headers("Content-Type") & "").StartsWith("application/json") Then Return New CloudReply(415, "{""message"":""Unsupported Media Type""}")
            Dim oCommand As JObject = TryCast(o.Json(), JObject)
            If oCommand Is Nothing Then Return Reply(190, Nothing, "invalid request")
            Return Command(sId, CStr(oCommand("commandType")), CStr(oCommand("command")), CStr(oCommand("parameter")))
        End If
        Return Nothing
    End Function

    Private Function Command(sId As String, sType As String, sCommand As String, sParameter As String) As CloudReply
        Dim oRemote As JObject = lRemotes.FirstOrDefault(Function(x) CStr(x("deviceId")) = sId)
        If oRemote IsNot Nothing Then
            ' IR remotes keep no state the API reports; the command is only sent on.
            SyncLock Commands
                Commands.Add(sId & " " & sCommand & " " & sParameter)
            End SyncLock
            Return Reply(100, New JObject, "success")
        End If
        If Not dStatus.ContainsKey(sId) Then Return Reply(152, Nothing, "device not found")
        SyncLock dStatus
            Dim oStatus As JObject = dStatus(sId)
            Select Case (CStr(oStatus("deviceType")) & "/" & sCommand).ToLowerInvariant
                Case "bot/turnon", "plug mini (us)/turnon", "strip light/turnon"
                    oStatus("power") = "on"
                Case "bot/turnoff", "plug mini (us)/turnoff", "strip light/turnoff"
                    oStatus("power") = "off"
                Case "bot/press"
                    ' Counting presses in a "presses" field belongs to this stub only; a real
                    ' Bot's status has no such field.
                    oStatus("presses") = CInt(If(oStatus("presses"), 0)) + 1
                Case "plug mini (us)/toggle"
                    oStatus("power") = If(CStr(oStatus("power")) = "on", "off", "on")
                Case "curtain/setposition"
                    ' "index,mode,position", e.g. "0,ff,50".
                    Dim asParameter As String() = (sParameter & "").Split(","c)
                    Dim iPosition As Integer
                    If asParameter.Length <> 3 OrElse Not Integer.TryParse(asParameter(2), iPosition) OrElse iPosition < 0 OrElse iPosition > 100 Then Return Reply(190, Nothing, "invalid parameter")
                    oStatus("slidePosition") = iPosition
                Case "lock/lock", "lock/unlock"
                    oStatus("lockState") = sCommand.ToLowerInvariant & "ed"
                Case "ceiling light/setcolortemperature"
                    Dim iKelvin As Integer
                    If Not Integer.TryParse(sParameter, iKelvin) OrElse iKelvin < 2700 OrElse iKelvin > 6500 Then Return Reply(190, Nothing, "invalid parameter")
                    oStatus("colorTemperature") = iKelvin
                ' Only the commands matched above are taken here. Other commands a real device
                ' accepts get 160 "unknown command" in this stub, such as turnOn and turnOff for
                ' the Curtain and Ceiling Light, toggle or setBrightness for the Strip Light, and
                ' any command for the Color Bulb.
                Case Else
                    Return Reply(160, Nothing, "unknown command")
            End Select
            ' The plug's weight and electricCurrent are fixed values in this stub, 45 and 0.37
            ' while on and 0 while off, unlike a real Plug Mini, which reports what it measures.
            If CStr(oStatus("deviceType")).StartsWith("Plug") Then
                Dim bOn As Boolean = CStr(oStatus("power")) = "on"
                oStatus("weight") = If(bOn, 45, 0)
                oStatus("electricCurrent") = If(bOn, 0.37, 0)
            End If
            SyncLock Commands
                Commands.Add(sId & " " & sCommand & " " & sParameter)
            End SyncLock
            Dim oItem As New JObject From {{"deviceId", sId}, {"code", 100},
                {"status", New JObject From {{"battery", If(oStatus("battery"), 100)}, {"online", "on"}, {"power", oStatus("power")}}}, {"message", "success"}}
            Return Reply(100, New JObject From {{"items", New JArray(oItem)}}, "success")
        End SyncLock
    End Function

End Class
