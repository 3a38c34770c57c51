' Stand-in for the Orbit B-hyve cloud (api.orbitbhyve.com, REST and its /v1/events WebSocket), which can't be had here: one account with two sprinkler timers, their zones, a program and landscapes.
Imports Newtonsoft.Json.Linq

''' <summary>
''' POST /v1/session with the account's email and password hands out a session token; every other
''' request needs it as Orbit-Session-Token, and a WebSocket client on /v1/events must send it in an
''' app_connection event before its events count. Events the app sends (change_mode, rain_delay)
''' change the timer and are sent back to every client as the cloud does; REST updates of programs,
''' devices and landscapes are kept and read back.
''' </summary>
Public Class OrbitCloud
    Inherits CloudAccount

    Public Const EVENTS_PATH As String = "/v1/events"
    Public Const FRONT As String = "4a1b2c3d4e5f60718293a4b5"
    Public Const BACK As String = "4b1b2c3d4e5f60718293a4b6"

    Public ReadOnly Property Email As String
    Public ReadOnly Property Password As String
    Private ReadOnly lTokens As New List(Of String)
    Private ReadOnly lDevices As New List(Of JObject)
    Private ReadOnly lPrograms As New List(Of JObject)
    Private ReadOnly lLandscapes As New List(Of JObject)
    Private ReadOnly lAuthenticated As New List(Of String)

    Public Sub New(iPort As Integer, iWsPort As Integer, sEmail As String, sPassword As String)
        MyBase.New(iPort, iWsPort)
        Email = sEmail
        Password = sPassword
        lDevices.Add(NewDevice(FRONT, "Front Yard", {"Lawn", "Beds/Roses"}))
        lDevices.Add(NewDevice(BACK, "Back Yard", {"Garden", "Hedge", "Drip"}))
        lPrograms.Add(New JObject From {{"id", "5c1d2e3f4a5b6c7d8e9f0a1b"}, {"device_id", FRONT}, {"name", "Morning"}, {"program", "a"}, {"enabled", True},
            {"budget", 100}, {"frequency", New JObject From {{"type", "days"}, {"days", New JArray(1, 3, 5)}}}, {"start_times", New JArray("06:00")},
            {"run_times", New JArray(New JObject From {{"run_time", 10}, {"station", 1}}, New JObject From {{"run_time", 5}, {"station", 2}})},
            {"created_at", "2023-04-01T10:00:00.000Z"}, {"updated_at", "2023-04-01T10:00:00.000Z"}})
        For Each oDevice As JObject In lDevices
            For Each oZone As JObject In oDevice("zones")
                lLandscapes.Add(New JObject From {{"id", NewId().Substring(0, 24)}, {"device_id", oDevice("id")}, {"station", oZone("station")},
                    {"replenishment_point", 1.0}, {"field_capacity_depth", 3.0}, {"current_water_level", 2.0}, {"root_depth", 6}, {"efficiency", 0.7}})
            Next
        Next
        AddSocketPath(EVENTS_PATH)
    End Sub

    Private Shared Function NewDevice(sId As String, sName As String, asZones As String()) As JObject
        Dim aZones As New JArray
        For i As Integer = 0 To asZones.Length - 1
            aZones.Add(New JObject From {{"station", i + 1}, {"name", asZones(i)}, {"smart_watering_enabled", False}, {"num_sprinklers", 4}, {"sprinkler_type", "spray_head"}})
        Next
        ' next_start_time is fixed once, when the stub starts, at 06:00 UTC on the next day and is
        ' never updated. A real timer derives it from its programs' days and start times and its
        ' own time zone.
        Return New JObject From {{"id", sId}, {"name", sName}, {"type", "sprinkler_timer"}, {"hardware_version", "WT25-0001"}, {"firmware_version", "0095"},
            {"mac_address", sId.Substring(0, 12)}, {"is_connected", True}, {"num_stations", asZones.Length}, {"last_connected_at", "2024-05-01T08:00:00.000Z"},
            {"timezone", New JObject From {{"timezone_id", "Europe/Berlin"}, {"timezone_name", "Central European Time"}, {"raw_offset", 3600}, {"dst_offset", 0}}},
            {"status", New JObject From {{"run_mode", "auto"}, {"rain_delay", 0}, {"next_start_time", DateTime.UtcNow.Date.AddDays(1).AddHours(6).ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'")},
                {"watering_status", Nothing}}}, {"zones", aZones}}
    End Function

    ''' <summary>A copy of a timer as the cloud holds it.</summary>
    Public Function Device(sId As String) As JObject
        SyncLock lDevices
            Return CType(lDevices.First(Function(o) CStr(o("id")) = sId).DeepClone, JObject)
        End SyncLock
    End Function

    Public Function Program(sName As String) As JObject
        SyncLock lDevices
            Return CType(lPrograms.First(Function(o) CStr(o("name")) = sName).DeepClone, JObject)
        End SyncLock
    End Function

    Public Function Landscape(sDeviceId As String, iStation As Integer) As JObject
        SyncLock lDevices
            Return CType(lLandscapes.First(Function(o) CStr(o("device_id")) = sDeviceId AndAlso CInt(o("station")) = iStation).DeepClone, JObject)
        End SyncLock
    End Function

    ''' <summary>The timer finishes watering: watering_complete goes to the clients.</summary>
    Public Sub FinishWatering(sDeviceId As String)
        SyncLock lDevices
            lDevices.First(Function(o) CStr(o("id")) = sDeviceId)("status")("watering_status") = Nothing
        End SyncLock
        Send(New JObject From {{"event", "watering_complete"}, {"device_id", sDeviceId}})
    End Sub

    ''' <summary>The timer goes off line or comes back.</summary>
    Public Sub SetConnected(sDeviceId As String, bConnected As Boolean)
        SyncLock lDevices
            lDevices.First(Function(o) CStr(o("id")) = sDeviceId)("is_connected") = bConnected
        End SyncLock
        Send(New JObject From {{"event", If(bConnected, "device_connected", "device_disconnected")}, {"device_id", sDeviceId}})
    End Sub

    Private Sub Send(oEvent As JObject)
        oEvent("timestamp") = DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'")
        Broadcast(EVENTS_PATH, oEvent.ToString(Newtonsoft.Json.Formatting.None))
    End Sub

    ''' <summary>The cloud answers gzip-compressed to a client that accepts it.</summary>
    Protected Overrides ReadOnly Property Compresses As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function Answer(o As CloudRequest) As CloudReply
        If o.Method = "POST" AndAlso o.Path = "/v1/session" Then
            Dim oSession As JToken = If(o.Json(), New JObject)("session")
            If oSession Is Nothing OrElse CStr(oSession("email")) <> Email OrElse CStr(oSession("password")) <> Password Then
                Return New CloudReply(400, "{""code"":""session_invalid"",""message"":""Invalid email or password""}")
            End If
            Dim sToken As String = NewId()
            SyncLock lTokens
                lTokens.Add(sToken)
            End SyncLock
            Return New CloudReply(New JObject From {{"orbit_session_token", sToken}, {"user_id", "5a0b0c0d0e0f101112131415"}, {"user_name", Email}})
        End If
        SyncLock lTokens
            If Not lTokens.Contains(o.Headers("Orbit-Session-Token")) Then Return New CloudReply(401, "{""code"":""unauthorized"",""message"":""Unauthorized""}")
        End SyncLock
        Dim asPath As String() = o.Path.Trim("/"c).Split("/"c)
        If asPath.Length < 2 OrElse asPath(0) <> "v1" Then Return Nothing
        SyncLock lDevices
            Select Case o.Method & " " & asPath(1) & If(asPath.Length > 2, "/", "")
                Case "GET devices"
                    Return New CloudReply(New JArray(lDevices.ToArray))
                Case "GET sprinkler_timer_programs"
                    Return New CloudReply(New JArray(lPrograms.ToArray))
                Case "GET landscape_descriptions/"
                    Return New CloudReply(New JArray(lLandscapes.Where(Function(x) CStr(x("device_id")) = asPath(2)).ToArray))
                Case "PUT sprinkler_timer_programs/"
                    Return Update(lPrograms, asPath(2), If(o.Json(), New JObject)("sprinkler_timer_program"), "program_changed")
                Case "PUT devices/"
                    Return Update(lDevices, asPath(2), If(o.Json(), New JObject)("device"), Nothing)
                Case "PUT landscape_descriptions/"
                    Return Update(lLandscapes, asPath(2), If(o.Json(), New JObject)("landscape_description"), Nothing)
            End Select
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>Merges what a PUT sends into the item with that id and answers with the item.</summary>
    Private Function Update(lItems As List(Of JObject), sId As String, oSent As JToken, sEvent As String) As CloudReply
        Dim oItem As JObject = lItems.FirstOrDefault(Function(x) CStr(x("id")) = sId)
        If oItem Is Nothing Then Return New CloudReply(404, "{""message"":""Not Found""}")
        If TypeOf oSent Is JObject Then
            oItem.Merge(oSent, New JsonMergeSettings With {.MergeArrayHandling = MergeArrayHandling.Merge})
            oItem("id") = sId
        End If
        If sEvent IsNot Nothing Then Send(New JObject From {{"event", sEvent}, {"device_id", oItem("device_id")}, {"program", oItem("program")}})
        Return New CloudReply(oItem)
    End Function

    Protected Overrides Sub SocketMessage(oChannel As Channel, sText As String)
        Dim oEvent As JObject
        Try
            oEvent = JObject.Parse(sText)
        Catch ex As Exception
            Exit Sub
        End Try
        Dim sEvent As String = CStr(oEvent("event"))
        If sEvent = "app_connection" Then
            SyncLock lTokens
                If lTokens.Contains(CStr(oEvent("orbit_session_token"))) Then
                    lAuthenticated.Add(oChannel.ID)
                Else
                    oChannel.CloseSocket()
                End If
            End SyncLock
            Exit Sub
        End If
        SyncLock lTokens
            If Not lAuthenticated.Contains(oChannel.ID) Then Exit Sub
        End SyncLock
        Dim sDeviceId As String = CStr(oEvent("device_id"))
        Dim oDevice As JObject
        SyncLock lDevices
            oDevice = lDevices.FirstOrDefault(Function(x) CStr(x("id")) = sDeviceId)
            If oDevice Is Nothing Then Exit Sub
            Select Case sEvent
                Case "change_mode"
                    Dim sMode As String = CStr(oEvent("mode"))
                    Dim aStations As JArray = TryCast(oEvent("stations"), JArray)
                    If sMode = "manual" AndAlso aStations IsNot Nothing AndAlso aStations.Count > 0 Then
                        ' Manual watering is only recorded here. The watering_status stays set
                        ' until FinishWatering is called, whereas a real timer stops by itself
                        ' once the run time is over. The notification below reads run_time as
                        ' minutes, so a run_time of 10 gives total_run_time_sec 600.
                        oDevice("status")("watering_status") = New JObject From {{"current_station", aStations(0)("station")}, {"program", "manual"}, {"run_time", aStations(0)("run_time")}}
                    Else
                        oDevice("status")("run_mode") = sMode
                    End If
                    Send(New JObject From {{"event", "change_mode"}, {"device_id", sDeviceId}, {"mode", sMode}, {"program", Nothing}, {"stations", If(aStations, New JArray)}})
                    If sMode = "manual" AndAlso aStations IsNot Nothing AndAlso aStations.Count > 0 Then
                        Send(New JObject From {{"event", "watering_in_progress_notification"}, {"device_id", sDeviceId}, {"status", "watering_in_progress"},
                            {"program", "manual"}, {"current_station", aStations(0)("station")}, {"run_time", aStations(0)("run_time")}, {"rain_sensor_hold", False},
                            {"started_watering_station_at", DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'")}, {"total_run_time_sec", CInt(aStations(0)("run_time")) * 60}})
                    End If
                Case "rain_delay"
                    oDevice("status")("rain_delay") = oEvent("delay")
                    Send(New JObject From {{"event", "rain_delay"}, {"device_id", sDeviceId}, {"delay", oEvent("delay")}})
            End Select
        End SyncLock
    End Sub

End Class
