' Stand-in for the Abode cloud (my.goabode.com, REST and its Socket.IO event socket), which can't be had here: one account with a panel, a door contact, a door lock and a motion sensor.
Imports Newtonsoft.Json.Linq

''' <summary>
''' POST /api/auth2/login with the account's id and password gives a session token (and a SESSION
''' cookie); GET /api/auth2/claims with that token as ABODE-API-KEY hands out a new access token
''' each time. Every /api/v1 request needs both (ABODE-API-KEY and "Authorization: Bearer"),
''' otherwise 401 "Not Authorized". The event socket speaks Engine.IO 3: an open packet, the
''' Socket.IO connect "40", "3" for each ping "2", and events as 42["name",data]. Mode and lock
''' commands change the panel and the devices and are announced on the socket as the cloud does.
''' </summary>
Public Class AbodeCloud
    Inherits CloudAccount

    Public Const SOCKET_PATH As String = "/socket.io/"
    Public Const DOOR As String = "RF:00000001"
    Public Const LOCK As String = "ZW:00000002"
    Public Const MOTION As String = "RF:00000003"

    Public ReadOnly Property User As String
    Public ReadOnly Property Password As String
    Private ReadOnly lSessions As New List(Of String)
    Private ReadOnly lAccessTokens As New List(Of String)
    Private ReadOnly lDevices As New List(Of JObject)
    Private ReadOnly oPanel As JObject
    ''' <summary>How many log-ins succeeded.</summary>
    Public Property Logins As Integer

    Public Sub New(iPort As Integer, iWsPort As Integer, sUser As String, sPassword As String)
        MyBase.New(iPort, iWsPort)
        User = sUser
        Password = sPassword
        Dim oModes As New JObject
        Dim asModes As String() = {"standby", "away", "home"}
        For i As Integer = 0 To asModes.Length - 1
            oModes(i.ToString) = New JObject From {{"area", "1"}, {"mode", asModes(i)}, {"read_only", "0"}, {"is_set", "1"}, {"name", asModes(i)},
                {"entry1", If(i = 0, 0, 30)}, {"entry2", If(i = 0, 0, 30)}, {"exit", If(i = 0, 0, 60)}}
        Next
        ' The panel's site id, firmware version, signal strength and address are fixed here and
        ' never change, unlike a real gateway's.
        oPanel = New JObject From {{"site_id", "12345"}, {"version", "ABGW 0.0.50.0"}, {"online", "1"}, {"initialized", "1"}, {"timezone", "Europe/Berlin"},
            {"ac_fail", "0"}, {"battery", "0"}, {"jam", "0"}, {"rssi", "-60"}, {"ip", "192.168.1.20"}, {"model", "L1"},
            {"mode", New JObject From {{"area_1", "standby"}, {"area_1_label", "Standby"}, {"area_2", "standby"}, {"area_2_label", "Standby"}}},
            {"areas", New JObject From {{"1", New JObject From {{"modes", oModes}}}, {"2", New JObject From {{"modes", oModes.DeepClone}}}}}}
        lDevices.Add(NewDevice(DOOR, "Front Door", "Door Contact", "device_type.door_contact", "Closed", Nothing))
        lDevices.Add(NewDevice(LOCK, "Front Lock", "Door Lock", "device_type.door_lock", "LockClosed", "api/v1/control/lock/" & LOCK))
        lDevices.Add(NewDevice(MOTION, "Hall Motion", "Occupancy", "device_type.povs", "Online", Nothing))
        ' Nothing here writes the motion status again, so this sensor never reports motion, unlike
        ' a real one.
        lDevices(2)("statuses") = New JObject From {{"motion", "0"}}
        AddSocketPath(SOCKET_PATH)
    End Sub

    Private Shared Function NewDevice(sId As String, sName As String, sType As String, sTag As String, sStatus As String, sControl As String) As JObject
        Return New JObject From {{"id", sId}, {"type_tag", sTag}, {"type", sType}, {"name", sName}, {"area", "1"}, {"zone", "1"}, {"is_window", "0"},
            {"bypass", "0"}, {"control_url", sControl}, {"status", sStatus}, {"status_display", sStatus}, {"statuses", New JObject},
            {"faults", New JObject From {{"low_battery", 0}, {"tempered", 0}, {"supervision", 0}, {"out_of_order", 0}, {"no_response", 0}, {"jammed", 0}, {"zwave_fault", 0}}}}
    End Function

    Public Function Device(sId As String) As JObject
        SyncLock lDevices
            Return CType(lDevices.First(Function(o) CStr(o("id")) = sId).DeepClone, JObject)
        End SyncLock
    End Function

    ''' <summary>The mode of area 1 or 2 ("standby", "away", "home").</summary>
    Public Function Mode(iArea As Integer) As String
        SyncLock lDevices
            Return CStr(oPanel("mode")("area_" & iArea))
        End SyncLock
    End Function

    ''' <summary>The door opens or closes: the timeline event and the device update go out.</summary>
    Public Sub SetDoor(bOpen As Boolean)
        SyncLock lDevices
            lDevices.First(Function(o) CStr(o("id")) = DOOR)("status") = If(bOpen, "Open", "Closed")
        End SyncLock
        Emit("com.goabode.gateway.timeline", New JObject From {{"id", NewId()}, {"device_id", DOOR}, {"device_type", "Door Contact"}, {"device_name", "Front Door"},
            {"event_type", If(bOpen, "Opened", "Closed")}, {"event_utc", CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds).ToString}, {"hasFaults", "0"}})
    End Sub

    ''' <summary>The session runs out: every token is dropped and the socket is told so.</summary>
    Public Sub EndSession()
        SyncLock lSessions
            lSessions.Clear()
            lAccessTokens.Clear()
        End SyncLock
        Broadcast(SOCKET_PATH, "44""Not Authorized""")
    End Sub

    Private Sub Emit(sName As String, oData As JToken)
        Broadcast(SOCKET_PATH, "42" & New JArray(sName, oData).ToString(Newtonsoft.Json.Formatting.None))
    End Sub

    Protected Overrides Function Answer(o As CloudRequest) As CloudReply
        If o.Method = "POST" AndAlso o.Path = "/api/auth2/login" Then
            Dim oLogin As JToken = If(o.Json(), New JObject)
            If CStr(oLogin("id")) <> User OrElse CStr(oLogin("password")) <> Password Then
                Return New CloudReply(400, "{""code"":400,""message"":""Username and password do not match""}")
            End If
            Dim sSession As String = NewId()
            SyncLock lSessions
                lSessions.Add(sSession)
                Logins += 1
            End SyncLock
            Dim oReply As New CloudReply(New JObject From {{"token", sSession}, {"expired_at", DateTime.UtcNow.AddDays(30).ToString("yyyy-MM-dd HH:mm:ss")},
                {"initiate_screen", "timeline"}, {"user", New JObject From {{"id", User}, {"email", User}, {"plan", "Basic"}, {"mfa_enabled", "0"}}},
                {"panel", New JObject From {{"id", "12345"}, {"online", "1"}}}})
            oReply.Headers.Add("Set-Cookie: SESSION=" & sSession & "; Path=/; HttpOnly")
            Return oReply
        End If
        Dim bSession As Boolean
        SyncLock lSessions
            bSession = lSessions.Contains(o.Headers("ABODE-API-KEY"))
        End SyncLock
        If Not bSession Then Return New CloudReply(401, "{""code"":401,""message"":""Not Authorized""}")
        If o.Method = "GET" AndAlso o.Path = "/api/auth2/claims" Then
            Dim sToken As String = NewId()
            SyncLock lSessions
                lAccessTokens.Add(sToken)
            End SyncLock
            ' expires_in says 3600, but tokens here stay valid until EndSession clears them,
            ' unlike the cloud's, which run out.
            Return New CloudReply(New JObject From {{"token_type", "Bearer"}, {"access_token", sToken}, {"expires_in", 3600}})
        End If
        SyncLock lSessions
            If Not lAccessTokens.Contains((o.Headers("Authorization") & "").Replace("Bearer ", "")) Then Return New CloudReply(401, "{""code"":401,""message"":""Not Authorized""}")
        End SyncLock
        Dim asPath As String() = o.Path.Trim("/"c).Split("/"c)
        SyncLock lDevices
            If o.Method = "GET" AndAlso o.Path = "/api/v1/panel" Then Return New CloudReply(oPanel)
            If o.Method = "GET" AndAlso o.Path = "/api/v1/devices" Then Return New CloudReply(New JArray(lDevices.ToArray))
            If o.Method = "GET" AndAlso o.Path = "/api/v1/user" Then Return New CloudReply(New JObject From {{"id", User}, {"email", User}, {"plan", "Basic"}, {"mfa_enabled", "0"}})
            If o.Method = "GET" AndAlso asPath.Length = 4 AndAlso o.Path.StartsWith("/api/v1/devices/") Then
                Dim oDevice As JObject = lDevices.FirstOrDefault(Function(x) CStr(x("id")) = asPath(3))
                If oDevice Is Nothing Then Return New CloudReply(404, "{""code"":404,""message"":""Device not found""}")
                Return New CloudReply(New JArray(oDevice))
            End If
            ' PUT /api/v1/panel/mode/<area>/<mode>
            If o.Method = "PUT" AndAlso asPath.Length = 6 AndAlso o.Path.StartsWith("/api/v1/panel/mode/") Then
                Dim sMode As String = asPath(5)
                If Not {"standby", "away", "home"}.Contains(sMode) OrElse Not {"1", "2"}.Contains(asPath(4)) Then Return New CloudReply(400, "{""code"":400,""message"":""Invalid mode""}")
                oPanel("mode")("area_" & asPath(4)) = sMode
                oPanel("mode")("area_" & asPath(4) & "_label") = Char.ToUpper(sMode(0)) & sMode.Substring(1)
                ' The gateway announces the new mode once it has taken it, after the answer.
                If asPath(4) = "1" Then Threading.Tasks.Task.Delay(500).ContinueWith(Sub(t) Emit("com.goabode.gateway.mode", sMode))
                Return New CloudReply(New JObject From {{"area", asPath(4)}, {"mode", sMode}})
            End If
            ' PUT /api/v1/control/lock/<id> {"status":0|1}
            If o.Method = "PUT" AndAlso asPath.Length = 5 AndAlso o.Path.StartsWith("/api/v1/control/lock/") Then
                Dim oDevice As JObject = lDevices.FirstOrDefault(Function(x) CStr(x("id")) = asPath(4) AndAlso CStr(x("type")) = "Door Lock")
                Dim oBody As JToken = o.Json()
                If oDevice Is Nothing OrElse oBody Is Nothing OrElse oBody("status") Is Nothing Then Return New CloudReply(400, "{""code"":400,""message"":""Invalid request""}")
                Dim bLocked As Boolean = CInt(oBody("status")) = 1
                oDevice("status") = If(bLocked, "LockClosed", "LockOpen")
                oDevice("status_display") = oDevice("status")
                Emit("com.goabode.device.update", CStr(oDevice("id")))
                Return New CloudReply(New JObject From {{"id", oDevice("id")}, {"status", If(bLocked, "1", "0")}})
            End If
        End SyncLock
        Return Nothing
    End Function

    Protected Overrides Sub SocketOpened(oChannel As Channel)
        SyncLock lSessions
            If Not lSessions.Contains(oChannel.Cookie("SESSION")) Then
                oChannel.SendText("44""Not Authorized""")
                Exit Sub
            End If
        End SyncLock
        oChannel.SendText("0{""sid"":""" & NewId() & """,""upgrades"":[],""pingInterval"":25000,""pingTimeout"":60000}")
        oChannel.SendText("40")
    End Sub

    Protected Overrides Sub SocketMessage(oChannel As Channel, sText As String)
        If sText = "2" Then oChannel.SendText("3")
    End Sub

End Class
