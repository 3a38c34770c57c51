' Stand-in for the TankUtility cloud (data.tankutility.com/api), which can't be had here: one account with two propane tank monitors.
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' GET /api/getToken with the account's Basic authorization gives a token; /api/devices?token= lists
''' the monitors and /api/devices/&lt;id&gt;?token= gives one with its last reading. An unknown
''' token is answered 401. Readings change only when the monitor reports (Report).
''' </summary>
Public Class TankUtilityCloud
    Inherits CloudAccount

    Public Const TANK1 As String = "003a001d3136510b33333937"
    Public Const TANK2 As String = "003a001d3136510b33333938"
    Public ReadOnly Property User As String
    Public ReadOnly Property Password As String
    Private ReadOnly lTokens As New List(Of String)
    Private ReadOnly dTanks As New Dictionary(Of String, JObject)

    Public Sub New(iPort As Integer, sUser As String, sPassword As String)
        MyBase.New(iPort)
        User = sUser
        Password = sPassword
        dTanks(TANK1) = NewTank(TANK1, "House", 500, 62.5, 14.2)
        dTanks(TANK2) = NewTank(TANK2, "Barn", 250, 31.0, 9.8)
    End Sub

    Private Shared Function NewTank(sId As String, sName As String, iCapacity As Integer, dPercent As Double, dTemperature As Double) As JObject
        Return New JObject From {{"device_id", sId}, {"short_device_id", sId.Substring(sId.Length - 6)}, {"name", sName}, {"address", "1 Main Street"},
            {"fuel_type", "propane"}, {"capacity", iCapacity}, {"orientation", "horizontal"}, {"status", "active"}, {"battery_warn", False}, {"battery_crit", False},
            {"battery_level", "good"}, {"average_consumption", 1.25}, {"estimated_fill_date", Nothing}, {"Room", sName},
            {"consumption_type", New JObject From {{"heating", True}, {"cooking", True}}},
            {"lastReading", Reading(dPercent, dTemperature)},
            {"telemetry", New JArray(New JObject From {{"rssi", -67}, {"ssid", "HomeNet"}, {"time_to_conn", 4.2}, {"type", "wifi"}})}}
    End Function

    Private Shared Function Reading(dPercent As Double, dTemperature As Double) As JObject
        Dim dNow As DateTime = DateTime.UtcNow
        Return New JObject From {{"tank", dPercent}, {"temperature", dTemperature}, {"time", CLng((dNow - New DateTime(1970, 1, 1)).TotalMilliseconds)},
            {"time_iso", dNow.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'")}}
    End Function

    ''' <summary>A monitor reports a new level (percent) and temperature.</summary>
    Public Sub Report(sId As String, dPercent As Double, dTemperature As Double)
        SyncLock dTanks
            ' Report replaces only lastReading and stamps it with the current UTC time. The
            ' battery fields, average_consumption and estimated_fill_date keep the values NewTank
            ' gave them, unlike a real monitor, whose battery level falls over time.
            dTanks(sId)("lastReading") = Reading(dPercent, dTemperature)
        End SyncLock
    End Sub

    Protected Overrides Function Answer(o As CloudRequest) As CloudReply
        If o.Method <> "GET" Then Return Nothing
        If o.Path = "/api/getToken" Then
            If o.Headers("Authorization") <> "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(User & ":" & Password)) Then
                Return New CloudReply(401, "{""error"":""invalid credentials""}")
            End If
            Dim sToken As String = NewId()
            SyncLock lTokens
                lTokens.Add(sToken)
            End SyncLock
            Return New CloudReply(New JObject From {{"token", sToken}})
        End If
        SyncLock lTokens
            If Not lTokens.Contains(o.Query("token")) Then Return New CloudReply(401, "{""error"":""invalid token""}")
        End SyncLock
        SyncLock dTanks
            If o.Path = "/api/devices" Then Return New CloudReply(New JObject From {{"devices", New JArray(dTanks.Keys.ToArray)}})
            If o.Path.StartsWith("/api/devices/") AndAlso dTanks.ContainsKey(o.Path.Substring(13)) Then
                Return New CloudReply(New JObject From {{"device", dTanks(o.Path.Substring(13))}})
            End If
        End SyncLock
        Return Nothing
    End Function

End Class
