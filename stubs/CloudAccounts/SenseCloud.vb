' Stand-in for the Sense energy monitor cloud (api.sense.com and its realtime feed clientrt.sense.com), which can't be had here: one account with one monitor and a few detected devices.
Imports Newtonsoft.Json.Linq

''' <summary>
''' POST /apiservice/api/v1/authenticate with the account's email and password (form fields)
''' gives an access token and the monitor; the app requests need it as "Authorization: bearer".
''' The realtime feed /monitors/&lt;id&gt;/realtimefeed?access_token= sends a realtime_update with
''' the watts of every device each second, or an Unauthorized error for a wrong token.
''' </summary>
Public Class SenseCloud
    Inherits CloudAccount

    Public Const MONITOR As String = "98765"
    Public Const USER_ID As String = "5678"
    Public ReadOnly Property Email As String
    Public ReadOnly Property Password As String
    Private ReadOnly lTokens As New List(Of String)
    ''' <summary>Watts of each detected device, by name.</summary>
    Private ReadOnly dWatts As New Dictionary(Of String, Double) From {{"Fridge", 120.5}, {"Dryer", 0}, {"Always On", 85.25}}
    Private ReadOnly oTimer As Threading.Timer
    Private iFrame As Integer

    Public ReadOnly Property FeedPath As String = "/monitors/" & MONITOR & "/realtimefeed"

    Public Sub New(iPort As Integer, iWsPort As Integer, sEmail As String, sPassword As String)
        MyBase.New(iPort, iWsPort)
        Email = sEmail
        Password = sPassword
        AddSocketPath(FeedPath)
        oTimer = New Threading.Timer(Sub(o) Broadcast(FeedPath, Update().ToString(Newtonsoft.Json.Formatting.None)), Nothing, 1000, 1000)
    End Sub

    ''' <summary>A device is switched, as the monitor would see it.</summary>
    Public Sub SetWatts(sDevice As String, dValue As Double)
        SyncLock dWatts
            dWatts(sDevice) = dValue
        End SyncLock
    End Sub

    Private Function Update() As JObject
        Dim aDevices As New JArray
        Dim dTotal As Double = 0
        SyncLock dWatts
            For Each kv As KeyValuePair(Of String, Double) In dWatts
                dTotal += kv.Value
                aDevices.Add(New JObject From {{"id", kv.Key.ToLower.Replace(" ", "")}, {"name", kv.Key}, {"icon", "socket"}, {"w", kv.Value}})
            Next
            iFrame += 1
        End SyncLock
        ' The voltage and hz are fixed here, the two channels are just the total halved, and solar
        ' is always zero, where a real monitor reports what it measures on each leg.
        Return New JObject From {{"type", "realtime_update"}, {"payload", New JObject From {{"voltage", New JArray(120.1, 119.8)}, {"frame", iFrame},
            {"devices", aDevices}, {"channels", New JArray(dTotal / 2, dTotal / 2)}, {"hz", 60.0}, {"w", dTotal}, {"c", 2}, {"solar_w", 0}, {"solar_c", 0},
            {"d_w", CInt(dTotal)}, {"d_solar_w", 0}, {"grid_w", CInt(dTotal)}, {"solar_pct", 0}, {"epoch", CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds)}}}}
    End Function

    Private Function Authorized(sToken As String) As Boolean
        SyncLock lTokens
            Return lTokens.Contains(sToken)
        End SyncLock
    End Function

    Protected Overrides Function Answer(o As CloudRequest) As CloudReply
        If o.Method = "POST" AndAlso o.Path = "/apiservice/api/v1/authenticate" Then
            Dim oForm = o.Form()
            If oForm("email") <> Email OrElse oForm("password") <> Password Then Return New CloudReply(401, "{""status"":""error"",""error_reason"":""Unauthorized""}")
            Dim sToken As String = "t1." & NewId()
            SyncLock lTokens
                lTokens.Add(sToken)
            End SyncLock
            Return New CloudReply(New JObject From {{"authorized", True}, {"account_id", 1234}, {"user_id", CInt(USER_ID)}, {"access_token", sToken},
                {"monitors", New JArray(New JObject From {{"id", CInt(MONITOR)}, {"serial_number", "M123456789"}, {"time_zone", "Europe/Berlin"}, {"solar_configured", False}})},
                {"bridge_server", "wss://abc.sense.com"}, {"date_created", "2023-01-01T00:00:00.000Z"}})
        End If
        If Not Authorized((o.Headers("Authorization") & "").Replace("bearer ", "").Replace("Bearer ", "")) Then Return New CloudReply(401, "{""status"":""error"",""error_reason"":""Unauthorized""}")
        If o.Method <> "GET" Then Return Nothing
        Select Case o.Path
            Case "/apiservice/api/v1/app/monitors/" & MONITOR & "/devices"
                Dim a As New JArray
                SyncLock dWatts
                    For Each s As String In dWatts.Keys
                        a.Add(New JObject From {{"id", s.ToLower.Replace(" ", "")}, {"name", s}, {"icon", "socket"}, {"tags", New JObject From {{"DeviceListAllowed", "true"}}}})
                    Next
                End SyncLock
                Return New CloudReply(a)
            Case "/apiservice/api/v1/app/monitors/" & MONITOR & "/status"
                Return New CloudReply(New JObject From {{"monitor_info", New JObject From {{"serial", "M123456789"}, {"online", True}, {"wifi_strength", -55}}},
                    {"signals", New JObject From {{"progress", 100}, {"status", "OK"}}}})
            ' The timeline is always empty in this stub, unlike a real account, which lists events
            ' such as devices turning on and off.
            Case "/apiservice/api/v1/users/" & USER_ID & "/timeline"
                Return New CloudReply(New JObject From {{"items", New JArray}, {"mores", False}})
        End Select
        Return Nothing
    End Function

    Protected Overrides Sub SocketOpened(oChannel As Channel)
        If Not Authorized(oChannel.QueryString("access_token")) Then
            oChannel.SendText("{""type"":""error"",""payload"":{""error_reason"":""Unauthorized""}}")
            oChannel.CloseSocket()
        End If
    End Sub

    Public Overrides Sub Dispose()
        oTimer.Dispose()
        MyBase.Dispose()
    End Sub

End Class
