Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Net
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The Nexia thermostat account (also the AsAir and Trane brands, whose servers differ). A thread
''' signs in and reads each house of the Cloud page at the poll rate; each thermostat of a house
''' becomes a parent "Nexia/&lt;thermostat id&gt;" (fan mode, outdoor temperature, humidity, status) and
''' each of its zones a parent "Nexia/&lt;thermostat id&gt;/&lt;zone id&gt;" (temperature, heat and cool
''' setpoints, mode, status), kept by messages on those topics. Setpoints, modes and the fan are sent
''' to the links the house's answer gives for them.
''' </summary>
Public Class Nexia

    Private sMobileId As String = ""
    Private sApiKey As String = ""
    Private bThreadActive As Boolean = False
    Private ReadOnly oWake As New AutoResetEvent(False)
    Private ReadOnly dThermostats As New Dictionary(Of String, NexiaItems)
    Private ReadOnly dZones As New Dictionary(Of String, NexiaZones)
    ''' <summary>
    ''' The servers of the brands, in the order of gArrNexiaBrand; the INI key NexiaURL overrides
    ''' them so that another server can stand in.
    ''' </summary>
    Private ReadOnly arrNexiaURL() As String = New String() {"https://www.mynexiahome.com", "https://asairhome.com", "https://www.tranehome.com"}
    Const NEXIA_APP_VERSION As String = "6.0.0"

    Public Sub New()
        ' InitSettings has no Nexia block, so the keys are read here, as NuHeat reads its own.
        gNexiaPassword = DeCryptVBS(hs.GetINISetting("General", "NexiaPassword", "", MQTT_INI_FILE), "MQTT")
        gNexiaUsername = hs.GetINISetting("General", "NexiaUsername", "", MQTT_INI_FILE)
        gNexiaSerialNumber = hs.GetINISetting("General", "NexiaSerialNumber", "", MQTT_INI_FILE)
        ' Several houses are listed separated by semicolons.
        If gNexiaSerialNumber <> "" Then gArrNexiaSerialNumber = gNexiaSerialNumber.Split(New Char() {";"c})
        Dim pr As String = hs.GetINISetting("General", "NexiaPollRate", "", MQTT_INI_FILE)
        If IsNumeric(pr) Then gNexiaPollrate = CInt(pr) Else gNexiaPollrate = 0
        If hs.GetINISetting("General", "NexiaDisconnect", "0", MQTT_INI_FILE) = "1" Then gNexiaDisconnect = 1 Else gNexiaDisconnect = 0
        gNexiaBrand = hs.GetINISetting("General", "NexiaBrand", "0", MQTT_INI_FILE)
        ActivateNexia()
    End Sub

    ''' <summary>
    ''' Polls only when credentials, houses and a positive poll rate are set and the link is not
    ''' marked disconnected. Run after every edit of the Cloud page: a running poll signs in again
    ''' at once with the settings as they are now.
    ''' </summary>
    Public Sub ActivateNexia()
        If gNexiaPassword <> "" AndAlso gNexiaUsername <> "" AndAlso gNexiaPollrate > 0 AndAlso gNexiaSerialNumber <> "" AndAlso gNexiaDisconnect = 0 Then
            sApiKey = ""
            If bThreadActive Then
                oWake.Set()
            Else
                bThreadActive = True
                Dim t As New Thread(AddressOf NexiaThread) With {.IsBackground = True}
                t.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' sSource is "Nexia/&lt;thermostat id&gt;:FanMode" or "Nexia/&lt;thermostat id&gt;/&lt;zone id&gt;:" with
    ''' HeatSetpoint, CoolSetpoint or Mode. A mode is the value of the list item. The house is read
    ''' again at once, so the features show the answer.
    ''' </summary>
    Public Sub SendNexiaCommand(ByVal sSource As String, ByVal nValue As Double)
        Try
            Dim arr() As String = sSource.Split(":"c)
            Dim sHref As String = ""
            Dim oBody As New JObject
            Select Case arr(1)
                Case "HeatSetpoint", "CoolSetpoint"
                    Dim oZone As NexiaZones = Nothing
                    If Not dZones.TryGetValue(arr(0), oZone) Then Exit Select
                    Dim oActions As JObject = ZoneActions(oZone)
                    Dim sAction As String = If(arr(1) = "HeatSetpoint", "set_heat_setpoint", "set_cool_setpoint")
                    If oActions Is Nothing OrElse oActions(sAction) Is Nothing Then Exit Select
                    sHref = CStr(oActions(sAction)("href"))
                    ' Both setpoints are sent, the other one as last read.
                    oBody("heat") = If(arr(1) = "HeatSetpoint", nValue, ToDouble(oZone.Heating_setpoint))
                    oBody("cool") = If(arr(1) = "CoolSetpoint", nValue, ToDouble(oZone.Cooling_setpoint))
                Case "Mode"
                    Dim oZone As NexiaZones = Nothing
                    If dZones.TryGetValue(arr(0), oZone) Then sHref = SettingCommand(oZone.Settings, "zone_mode", sSource, nValue, oBody)
                Case "FanMode"
                    Dim oItem As NexiaItems = Nothing
                    If dThermostats.TryGetValue(arr(0), oItem) Then sHref = SettingCommand(oItem.Settings, "fan_mode", sSource, nValue, oBody)
            End Select
            If sHref = "" Then
                hsWritelog("branelorMQTT Debug", "Nexia no command for " & sSource & "=" & nValue.ToString)
                Exit Sub
            End If
            Dim iStatus As Integer
            Dim sReply As String = Request("POST", sHref, oBody.ToString(Formatting.None), iStatus)
            If iStatus <> 200 Then hsWritelog("branelorMQTT Debug", "Nexia " & sSource & " answered " & iStatus.ToString & " " & sReply)
            oWake.Set()
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "Nexia Command " & sSource, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The link of the setting of that type, with the option whose list value is nValue as
    ''' {"value":..}; "" when there is none.
    ''' </summary>
    Private Function SettingCommand(ByVal aSettings() As NexiaSetting, ByVal sType As String, ByVal sSource As String, ByVal nValue As Double, ByVal oBody As JObject) As String
        Dim oSetting As NexiaSetting = FindSetting(aSettings, sType)
        If oSetting Is Nothing OrElse oSetting.Links Is Nothing Then Return ""
        Dim oReport As MqttReport = Nothing
        If Not MQTTReceiveDictionary.TryGetValue(sSource, oReport) Then Return ""
        For Each kvp As KeyValuePair(Of String, VGPItem) In oReport.GetVGP
            If kvp.Value.HSValue = CInt(nValue) Then
                oBody("value") = kvp.Value.MQTTKey
                Return CStr(CType(oSetting.Links, JObject)("self")("href"))
            End If
        Next
        Return ""
    End Function

    Private Sub NexiaThread()
        Try
            While Not gShutdown AndAlso gNexiaDisconnect = 0 AndAlso gNexiaPollrate > 0
                GetStatus()
                ' The poll rate is in milliseconds.
                oWake.WaitOne(gNexiaPollrate)
            End While
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "Nexia thread exit on error", ex)
        End Try
        bThreadActive = False
    End Sub

    ''' <summary>
    ''' The server of the chosen brand.
    ''' </summary>
    Private Function NexiaURL() As String
        Dim iBrand As Integer = 0
        If IsNumeric(gNexiaBrand) Then iBrand = Math.Max(0, Math.Min(arrNexiaURL.Length - 1, CInt(gNexiaBrand)))
        Return hs.GetINISetting("General", "NexiaURL", arrNexiaURL(iBrand), MQTT_INI_FILE)
    End Function

    Private Function Brand() As String
        If IsNumeric(gNexiaBrand) AndAlso CInt(gNexiaBrand) >= 0 AndAlso CInt(gNexiaBrand) < gArrNexiaBrand.Length Then Return gArrNexiaBrand(CInt(gNexiaBrand))
        Return gArrNexiaBrand(0)
    End Function

    Private Function SignIn() As Boolean
        Dim oBody As New JObject From {{"login", gNexiaUsername}, {"password", gNexiaPassword}, {"children", New JArray}, {"childSchema", "house"},
            {"commitModel", False}, {"nestedAttributesForUnknownParents", False}, {"application_version", NEXIA_APP_VERSION},
            {"device_name", PLUGIN_NAME}, {"device_uuid", Guid.NewGuid.ToString}}
        sMobileId = ""
        sApiKey = ""
        Dim iStatus As Integer
        Dim sReply As String = Request("POST", NexiaURL() & "/mobile/accounts/sign_in", oBody.ToString(Formatting.None), iStatus)
        If iStatus = 200 AndAlso sReply.StartsWith("{") Then
            Dim o As JObject = JObject.Parse(sReply)
            If o("success") IsNot Nothing AndAlso CBool(o("success")) AndAlso o("result") IsNot Nothing Then
                sMobileId = CStr(o("result")("mobile_id"))
                sApiKey = CStr(o("result")("api_key"))
            End If
        End If
        If sApiKey = "" Then hsWritelog("branelorMQTT Debug", "Nexia sign-in refused: " & iStatus.ToString & " " & sReply)
        Return sApiKey <> ""
    End Function

    Private Sub GetStatus()
        If gArrNexiaSerialNumber Is Nothing Then Exit Sub
        If sApiKey = "" AndAlso Not SignIn() Then Exit Sub
        For Each sHouse As String In gArrNexiaSerialNumber
            If sHouse.Trim = "" Then Continue For
            Dim iStatus As Integer
            Dim sReply As String = Request("GET", NexiaURL() & "/mobile/houses/" & sHouse.Trim, "", iStatus)
            If iStatus = 401 Then
                ' The next pass signs in again.
                sApiKey = ""
                Exit Sub
            End If
            If iStatus <> 200 OrElse Not sReply.StartsWith("{") Then
                hsWritelog("branelorMQTT Debug", "Nexia house " & sHouse & " answered " & iStatus.ToString)
                Continue For
            End If
            Dim oHouse As NexiaHouse = JsonConvert.DeserializeObject(Of NexiaHouse)(sReply)
            If Not oHouse.Success OrElse oHouse.Result Is Nothing OrElse oHouse.Result.Links Is Nothing OrElse oHouse.Result.Links.Child Is Nothing Then Continue For
            For Each oChild As NexiaChild In oHouse.Result.Links.Child
                If oChild.Data Is Nothing OrElse oChild.Data.Items Is Nothing Then Continue For
                For Each oItem As NexiaItems In oChild.Data.Items
                    ' Only thermostats have zones.
                    If oItem.Zones IsNot Nothing Then UpdateThermostat(oItem)
                Next
            Next
        Next
    End Sub

    Private Sub UpdateThermostat(ByVal oItem As NexiaItems)
        Dim sPre As String = "Nexia/" & oItem.Id
        dThermostats(sPre) = oItem
        CloudParent(sPre, "Nexia " & oItem.Name, "Nexia")
        Dim oPayload As New JObject
        Dim oFan As NexiaSetting = FindSetting(oItem.Settings, "fan_mode")
        If oFan IsNot Nothing Then
            CloudFeature(sPre & ":FanMode", "Fan Mode", "Nexia", StatusTypes.List, True, Options(oFan))
            oPayload("FanMode") = CStr(oFan.Current_value)
        End If
        If oItem.Has_outdoor_temperature Then
            CloudFeature(sPre & ":OutdoorTemperature", "Outdoor Temperature", "Nexia", StatusTypes.Number, False)
            oPayload("OutdoorTemperature") = oItem.Outdoor_temperature
        End If
        If oItem.Has_indoor_humidity Then
            CloudFeature(sPre & ":IndoorHumidity", "Indoor Humidity", "Nexia", StatusTypes.Number, False)
            oPayload("IndoorHumidity") = oItem.Indoor_humidity
        End If
        CloudFeature(sPre & ":SystemStatus", "System Status", "Nexia", StatusTypes.Text, False)
        oPayload("SystemStatus") = If(oItem.System_status, "")
        SendMQTTInternal(sPre, oPayload.ToString(Formatting.None))

        For Each oZone As NexiaZones In oItem.Zones
            Dim sZone As String = sPre & "/" & oZone.Id
            dZones(sZone) = oZone
            CloudParent(sZone, "Nexia " & oItem.Name & " " & oZone.Name, "Nexia")
            Dim oZonePayload As New JObject
            Dim nMin As Double = 40
            Dim nMax As Double = 99
            Dim oThermostat As NexiaFeature = FindFeature(oZone)
            If oThermostat IsNot Nothing AndAlso oThermostat.Setpoint_heat_max > 0 Then
                nMin = oThermostat.Setpoint_heat_min
                nMax = Math.Max(oThermostat.Setpoint_heat_max, oThermostat.Setpoint_cool_max)
            End If
            CloudFeature(sZone & ":Temperature", "Temperature", "Nexia", StatusTypes.Number, False)
            CloudFeature(sZone & ":HeatSetpoint", "Heat Setpoint", "Nexia", StatusTypes.Number, True, Nothing, nMin, nMax)
            CloudFeature(sZone & ":CoolSetpoint", "Cool Setpoint", "Nexia", StatusTypes.Number, True, Nothing, nMin, nMax)
            CloudFeature(sZone & ":Status", "Status", "Nexia", StatusTypes.Text, False)
            oZonePayload("Temperature") = oZone.Temperature
            oZonePayload("HeatSetpoint") = ToDouble(oZone.Heating_setpoint)
            oZonePayload("CoolSetpoint") = ToDouble(oZone.Cooling_setpoint)
            oZonePayload("Status") = If(oZone.Zone_status, "")
            Dim oMode As NexiaSetting = FindSetting(oZone.Settings, "zone_mode")
            If oMode IsNot Nothing Then
                CloudFeature(sZone & ":Mode", "Mode", "Nexia", StatusTypes.List, True, Options(oMode))
                oZonePayload("Mode") = CStr(oMode.Current_value)
            End If
            SendMQTTInternal(sZone, oZonePayload.ToString(Formatting.None))
        Next
    End Sub

    Private Function FindSetting(ByVal aSettings() As NexiaSetting, ByVal sType As String) As NexiaSetting
        If aSettings Is Nothing Then Return Nothing
        For Each oSetting As NexiaSetting In aSettings
            If oSetting.TypeX = sType Then Return oSetting
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The zone's "thermostat" feature, which holds the setpoint limits and actions.
    ''' </summary>
    Private Function FindFeature(ByVal oZone As NexiaZones) As NexiaFeature
        If oZone.Features Is Nothing Then Return Nothing
        For Each oFeature As NexiaFeature In oZone.Features
            If oFeature.Name = "thermostat" Then Return oFeature
        Next
        Return Nothing
    End Function

    Private Function ZoneActions(ByVal oZone As NexiaZones) As JObject
        Dim oFeature As NexiaFeature = FindFeature(oZone)
        If oFeature Is Nothing Then Return Nothing
        Return TryCast(oFeature.Actions, JObject)
    End Function

    ''' <summary>
    ''' The options of a setting as list items: the option's value is sent and received, its label
    ''' shown.
    ''' </summary>
    Private Function Options(ByVal oSetting As NexiaSetting) As List(Of VGPItem)
        Dim lItems As New List(Of VGPItem)
        If oSetting.Options Is Nothing Then Return lItems
        For i As Integer = 0 To oSetting.Options.Length - 1
            Dim sValue As String = CStr(oSetting.Options(i).Value)
            Dim sLabel As String = If(oSetting.Options(i).Label, sValue)
            lItems.Add(New VGPItem With {.MQTTKey = sValue, .HSValue = i, .HSStatus = sLabel, .HSControl = sLabel})
        Next
        Return lItems
    End Function

    Private Function ToDouble(ByVal oValue As Object) As Double
        Dim n As Double = 0
        If oValue IsNot Nothing Then Double.TryParse(oValue.ToString, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, n)
        Return n
    End Function

    ''' <summary>
    ''' One request with the session's headers; returns the body ("" when none), iStatus the HTTP
    ''' status or 0 when the server was not reached.
    ''' </summary>
    Private Function Request(ByVal sMethod As String, ByVal sEndPoint As String, ByVal sBody As String, ByRef iStatus As Integer) As String
        iStatus = 0
        Try
            Dim oRequest As HttpWebRequest = DirectCast(WebRequest.Create(sEndPoint), HttpWebRequest)
            oRequest.Method = sMethod
            oRequest.Accept = "application/json"
            oRequest.Headers.Add("X-AppVersion", NEXIA_APP_VERSION)
            oRequest.Headers.Add("X-AssociatedBrand", Brand())
            If sApiKey <> "" Then
                oRequest.Headers.Add("X-MobileId", sMobileId)
                oRequest.Headers.Add("X-ApiKey", sApiKey)
            End If
            If sMethod = "POST" Then
                oRequest.ContentType = "application/json"
                Dim ab() As Byte = System.Text.Encoding.UTF8.GetBytes(sBody)
                oRequest.ContentLength = ab.Length
                Using oStream As Stream = oRequest.GetRequestStream()
                    oStream.Write(ab, 0, ab.Length)
                End Using
            End If
            Using oResponse As HttpWebResponse = DirectCast(oRequest.GetResponse(), HttpWebResponse)
                iStatus = CInt(oResponse.StatusCode)
                Using oReader As New StreamReader(oResponse.GetResponseStream())
                    Return oReader.ReadToEnd()
                End Using
            End Using
        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                iStatus = CInt(CType(ex.Response, HttpWebResponse).StatusCode)
                Using oReader As New StreamReader(ex.Response.GetResponseStream())
                    Return oReader.ReadToEnd()
                End Using
            End If
            hsWritelogEx("branelorMQTT Debug", "Nexia " & sEndPoint, ex)
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "Nexia " & sEndPoint, ex)
        End Try
        Return ""
    End Function

End Class
