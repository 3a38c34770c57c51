' Stand-in for the Nexia / AsAir / Trane thermostat cloud (sign-in, houses, setpoint, mode and fan links), which can't be reached here.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' One Nexia account on 127.0.0.1. POST /mobile/accounts/sign_in checks login and password and
''' gives a mobile id and api key, which GET /mobile/houses/&lt;house id&gt; asks for in X-MobileId and
''' X-ApiKey; the house's answer holds its thermostats with their zones, settings and the links
''' their changes are POSTed to: /mobile/xxl_zones/&lt;id&gt;/setpoints {"heat","cool"},
''' /mobile/xxl_zones/&lt;id&gt;/zone_mode and /mobile/xxl_thermostats/&lt;id&gt;/fan_mode {"value"}.
''' </summary>
Public Class NexiaCloud
    Inherits JsonServer

    Private ReadOnly sUser As String
    Private ReadOnly sPassword As String
    Private ReadOnly dHouses As New Dictionary(Of String, List(Of JObject))
    Private ReadOnly dSessions As New Dictionary(Of String, String)
    Private iNextId As Integer = 700000

    Public Sub New(iPort As Integer, sUser As String, sPassword As String)
        MyBase.New(iPort)
        Me.sUser = sUser
        Me.sPassword = sPassword
    End Sub

    ''' <summary>A thermostat of the house with its zones (72°F, heat 68, cool 76, auto); returns its id.</summary>
    Public Function AddThermostat(sHouseId As String, sName As String, ParamArray asZones() As String) As Integer
        SyncLock Lock
            iNextId += 1
            Dim iId As Integer = iNextId
            Dim aZones As New JArray
            For Each sZone As String In asZones
                iNextId += 1
                Dim sZoneURL As String = BaseURL & "/mobile/xxl_zones/" & iNextId
                ' Each zone starts at 72°F with heat 68, cool 76 and AUTO, and its temperature,
                ' operating_state and zone_status move only through Change; a posted setpoint or
                ' mode never makes the zone heat or cool as a real system would.
                aZones.Add(New JObject From {{"type", "xxl_zone"}, {"id", iNextId.ToString}, {"name", sZone}, {"current_zone_mode", "AUTO"}, {"temperature", 72},
                    {"setpoints", New JObject From {{"heat", 68}, {"cool", 76}}}, {"heating_setpoint", 68}, {"cooling_setpoint", 76}, {"operating_state", ""}, {"zone_status", "Idle"},
                    {"settings", New JArray(Setting("zone_mode", "Zone Mode", "AUTO", {"AUTO", "COOL", "HEAT", "OFF"}, sZoneURL & "/zone_mode"))},
                    {"features", New JArray(New JObject From {{"name", "thermostat"}, {"temperature", 72}, {"scale", "f"}, {"setpoint_increment", 1.0},
                        {"setpoint_heat_min", 55}, {"setpoint_heat_max", 90}, {"setpoint_cool_min", 60}, {"setpoint_cool_max", 99},
                        {"actions", New JObject From {{"set_heat_setpoint", Link(sZoneURL & "/setpoints")}, {"set_cool_setpoint", Link(sZoneURL & "/setpoints")}}}})},
                    {"_links", New JObject From {{"self", Link(sZoneURL)}}}})
            Next
            Dim sURL As String = BaseURL & "/mobile/xxl_thermostats/" & iId
            ' Outdoor temperature 51, humidity 40, connected True and System Idle are fixed here
            ' and change only through Change, while a real thermostat reports them as the weather,
            ' the house and its equipment change.
            Dim oItem As New JObject From {{"id", iId.ToString}, {"name", sName}, {"type", "xxl_thermostat"}, {"manufacturer", "Trane"}, {"connected", True},
                {"has_outdoor_temperature", True}, {"outdoor_temperature", "51"}, {"has_indoor_humidity", True}, {"indoor_humidity", "40"}, {"system_status", "System Idle"},
                {"settings", New JArray(Setting("fan_mode", "Fan Mode", "auto", {"auto", "on", "circulate"}, sURL & "/fan_mode"))},
                {"zones", aZones}, {"_links", New JObject From {{"self", Link(sURL)}}}}
            If Not dHouses.ContainsKey(sHouseId) Then dHouses(sHouseId) = New List(Of JObject)
            dHouses(sHouseId).Add(oItem)
            Return iId
        End SyncLock
    End Function

    ''' <summary>A copy of a thermostat or zone (by id or name).</summary>
    Public Function Item(sId As String) As JObject
        SyncLock Lock
            Return CType(FindItem(sId).DeepClone, JObject)
        End SyncLock
    End Function

    ''' <summary>The zone or thermostat changes by itself, e.g. its temperature.</summary>
    Public Sub Change(sId As String, sKey As String, oValue As JToken)
        SyncLock Lock
            FindItem(sId)(sKey) = oValue
        End SyncLock
    End Sub

    Private Shared Function Link(sHref As String) As JObject
        Return New JObject From {{"href", sHref}, {"method", "POST"}}
    End Function

    Private Shared Function Setting(sType As String, sTitle As String, sValue As String, asOptions() As String, sHref As String) As JObject
        Return New JObject From {{"type", sType}, {"title", sTitle}, {"current_value", sValue},
            {"options", New JArray(asOptions.Select(Function(s) New JObject From {{"id", s.ToLower}, {"value", s}, {"label", StrConv(s, VbStrConv.ProperCase)}}))},
            {"labels", New JArray(asOptions.Select(Function(s) StrConv(s, VbStrConv.ProperCase)))}, {"values", New JArray(asOptions)}, {"_links", New JObject From {{"self", Link(sHref)}}}}
    End Function

    Private Function FindItem(sId As String) As JObject
        For Each lItems As List(Of JObject) In dHouses.Values
            For Each oItem As JObject In lItems
                If CStr(oItem("id")) = sId OrElse CStr(oItem("name")) = sId Then Return oItem
                For Each oZone As JObject In CType(oItem("zones"), JArray)
                    If CStr(oZone("id")) = sId OrElse CStr(oZone("name")) = sId Then Return oZone
                Next
            Next
        Next
        Return Nothing
    End Function

    Protected Overrides Function Answer(oRequest As Request, ByRef iStatus As Integer, ByRef sLocation As String) As String
        If oRequest.Method = "POST" AndAlso oRequest.Path = "/mobile/accounts/sign_in" Then
            Dim oBody As JObject = JObject.Parse(oRequest.Body)
            If CStr(oBody("login")) <> sUser OrElse CStr(oBody("password")) <> sPassword Then
                iStatus = 401
                Return "{""success"":false,""error"":""Invalid login""}"
            End If
            iNextId += 1
            Dim sKey As String = Guid.NewGuid.ToString("N")
            dSessions(iNextId.ToString) = sKey
            Return New JObject From {{"success", True}, {"error", Nothing}, {"result", New JObject From {{"mobile_id", iNextId}, {"api_key", sKey}, {"setup_step", "done"}}}}.ToString(Formatting.None)
        End If
        Dim sKeyHeld As String = Nothing
        If Not (dSessions.TryGetValue(If(oRequest.Headers("X-MobileId"), ""), sKeyHeld) AndAlso sKeyHeld = oRequest.Headers("X-ApiKey")) Then
            iStatus = 401
            Return "{""success"":false,""error"":""Unauthorized""}"
        End If
        Dim asPath() As String = oRequest.Path.Trim("/"c).Split("/"c)
        If oRequest.Method = "GET" AndAlso asPath.Length = 3 AndAlso asPath(1) = "houses" AndAlso dHouses.ContainsKey(asPath(2)) Then
            Dim sURL As String = BaseURL & "/mobile/houses/" & asPath(2)
            Return New JObject From {{"success", True}, {"error", Nothing}, {"result", New JObject From {{"id", CInt(asPath(2))}, {"name", "House " & asPath(2)},
                {"_links", New JObject From {{"self", New JObject From {{"href", sURL}}}, {"child", New JArray(New JObject From {{"href", sURL & "/xxl_thermostats"},
                    {"type", "application/vnd.nexia.collection+json"}, {"data", New JObject From {{"items", New JArray(dHouses(asPath(2)).Select(Function(o) o.DeepClone))},
                    {"item_type", "application/vnd.nexia.xxl_thermostat+json"}}}})}}}}}}.ToString(Formatting.None)
        ElseIf oRequest.Method = "POST" AndAlso asPath.Length = 4 Then
            Dim oItem As JObject = FindItem(asPath(2))
            Dim oBody As JObject = JObject.Parse(oRequest.Body)
            If oItem IsNot Nothing Then
                If asPath(1) = "xxl_zones" AndAlso asPath(3) = "setpoints" Then
                    ' Heat and cool are stored as sent, without the limits the zone's own features
                    ' state (heat 55 to 90, cool 60 to 99), which a real thermostat keeps its
                    ' setpoints within.
                    oItem("heating_setpoint") = oBody("heat")
                    oItem("cooling_setpoint") = oBody("cool")
                    oItem("setpoints") = New JObject From {{"heat", oBody("heat")}, {"cool", oBody("cool")}}
                    Return New JObject From {{"success", True}, {"result", oItem.DeepClone}}.ToString(Formatting.None)
                ElseIf (asPath(1) = "xxl_zones" AndAlso asPath(3) = "zone_mode") OrElse (asPath(1) = "xxl_thermostats" AndAlso asPath(3) = "fan_mode") Then
                    Dim oSetting As JObject = CType(oItem("settings"), JArray).Cast(Of JObject).First(Function(o) CStr(o("type")) = asPath(3))
                    If Not CType(oSetting("values"), JArray).Any(Function(v) CStr(v) = CStr(oBody("value"))) Then
                        iStatus = 422
                        Return "{""success"":false,""error"":""Invalid value""}"
                    End If
                    oSetting("current_value") = oBody("value")
                    If asPath(3) = "zone_mode" Then oItem("current_zone_mode") = oBody("value")
                    Return New JObject From {{"success", True}, {"result", oItem.DeepClone}}.ToString(Formatting.None)
                End If
            End If
        End If
        iStatus = 404
        Return "{""success"":false,""error"":""Not found""}"
    End Function

End Class
