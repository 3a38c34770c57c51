' Polls a cloud tank-monitoring web API and mirrors each tank's readings into HomeSeer features.
' ActivateTankUtility gets a token from the stored username and password, fetches the list of
' device ids and starts a pool thread that calls GetStatus once per poll interval. For each
' device, GetStatus renews the token when it is missing or old and requests the device's status at
' most once per 24 hours, counted from that device's last reading time. The first status for a
' device creates a parent device and one feature per entry of arrTankUtilityDevices, and every
' status then writes payloads to those features by the same index. The token, the device id list
' and the reading times in dTankUploadTime are read and written both by the calling thread and by
' the worker.
Imports System.IO
Imports System.Net
Imports System.Threading
Imports Newtonsoft.Json
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification

Public Class TankUtility
    Private sSessionId As String = ""
    Private bGetToken As Boolean = True
    Private Const TankUtilityURL As String = "data.tankutility.com/api"
    Private Const TankUtilityTokenEndpoint As String = "/getToken"
    Private Const TankUtilityDevicesEndpoint As String = "/devices"

    Private tblrestrictions(3) As String
    ''' <summary>
    ''' Sent with every request. It asks the server for an uncompressed body, because the responses
    ''' are read directly as text and no automatic decompression is set on the request.
    ''' </summary>
    Private TankUtilityHeaders() As String =
            {
            "Accept-Encoding: identity;q=1.0, *;q=0"
            }

    Private Const TANKUTILITY_SCHEDULE_RUN As Integer = 1
    Private Const TANKUTILITY_SCHEDULE_TEMPORARY_HOLD As Integer = 2
    Private Const TANKUTILITY_SCHEDULE_HOLD As Integer = 3

    ''' <summary>
    ''' Feature names, addressed by index in both AddTankUtilityDevice and UpdateHSStatus: entry n
    ''' is feature n, and its identifier is TankUtility/&lt;serial&gt;:&lt;entry&gt;. Reordering or
    ''' inserting entries means changing both Select Case blocks. The last three entries must stay
    ''' the telemetry ones, because CreateTankUtilityDevices drops the last three when a device
    ''' reports no telemetry.
    ''' </summary>
    Private arrTankUtilityDevices() As String = {
                                                "short_device_id",
                                                "name",
                                                "address",
                                                "fuel_type",
                                                "capacity",
                                                "orientation",
                                                "battery_warn",
                                                "battery_crit",
                                                "battery_level",
                                                "average_consumption",
                                                "estimated_fill_date",
                                                "lastReading-tank",
                                                "lastReading-tank-percent",
                                                "lastReading-temperature",
                                                "lastReading-time_iso",
                                                "telemetry-rssi",
                                                "telemetry-ssid",
                                                "telemetry-time_to_conn"
                                                }
    Private arrTankUtilityDecimals() As Integer = {
                                                1,
                                                0,
                                                1,
                                                0
                                                }

    ''' <summary>
    ''' An empty token, or a token more than 23 hours old, makes GetStatus request a new one. The
    ''' 1900 start date makes the token count as expired until the first successful request.
    ''' </summary>
    Private tankUtilityToken As String = ""
    Private tankUtilityTokenDate As Date = #1/1/1900#
    ''' <summary>
    ''' Device ids from the devices endpoint. The shown code only adds entries and never removes
    ''' them, so a device keeps its index, and that index keeps matching its slot in
    ''' dTankUploadTime.
    ''' </summary>
    Private tankUtilityDeviceList As New List(Of String)
    Private sLevelScale As String
    Private sTempScale As String


    ''' <summary>
    ''' Time of the last status reading for each device, by the same index as tankUtilityDeviceList.
    ''' The 2000 start date lies more than 24 hours back, so the first pass reads every device.
    ''' </summary>
    Dim dTankUploadTime() As Date = {#1/1/2000#}

    Public Sub New()
        ' The global scale flag sets both unit suffixes together: gallons go with Fahrenheit and
        ' litres with Celsius. They are fixed for the life of the object and are used only when
        ' features are created.
        If gGlobalTempScaleF Then
            sLevelScale = " gal"
            sTempScale = "F"
        Else
            sLevelScale = " ltr"
            sTempScale = "C"
        End If
        ' Network calls and the worker start therefore happen during construction whenever all
        ' settings are present.
        ActivateTankUtility()

    End Sub

    Public Sub ActivateTankUtility()
        ' All four settings must be set, and the poll rate must be positive. If any is missing,
        ' nothing happens and no worker is started. The device list is fetched only after a token
        ' has been stored.
        If gTankUtilityPassword <> "" AndAlso gTankUtilityUsername <> "" AndAlso gTankUtilityPollrate > 0 AndAlso gTankUtilitySerialNumber <> "" Then
            GetTankUtilityToken()
            If tankUtilityToken <> "" Then GetTankUtilityDeviceList()
            If Not gTankUtilityThreadActive AndAlso gTankUtilityDisconnect = 0 Then StartTankUtilityThread()
        End If
    End Sub

    Private Function TankUtilityRequest(ByVal sEndPoint As String, ByVal sHeaderIn As String()) As HttpWebRequest
        Try
            ' The base address can be overridden in the INI file. The endpoint, with any query
            ' string such as the token, is then appended unchanged.
            Dim baseUrl As String = hs.GetINISetting("General", "TankUtilityURL", "https://" & TankUtilityURL, MQTT_INI_FILE)
            Dim getUrl As String = baseUrl & sEndPoint
            Dim requestUri As New Uri(getUrl)

            ' ServicePointManager is process-wide, so this protocol choice also applies to every
            ' other request the process makes.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            Dim request As HttpWebRequest = WebRequest.Create(requestUri)
            If Not sHeaderIn Is Nothing Then
                Dim webHeaderCollection As New WebHeaderCollection()
                For Each item As String In sHeaderIn
                    webHeaderCollection.Add(item)
                Next
                ' The header array replaces the request's header collection. Callers therefore add
                ' headers such as Authorization after this method returns, not before.
                request.Headers = webHeaderCollection
            End If
            request.Accept = "application/json"
            request.UserAgent = "branelorMQTT"
            request.KeepAlive = True
            ' The Host header is fixed to the default service host even when the base address
            ' comes from the INI file.
            request.Host = "data.tankutility.com"
            request.Method = "GET"
            request.ContentType = "application/x-www-form-urlencoded"
            Return request
        Catch ex As Exception
            hsWritelogEx(MyName & " Debug", "TankUtilityRequest", ex)
            ' On any failure while building the request, the error is logged and Nothing is
            ' returned.
            Return Nothing
        End Try
    End Function

    Public Function GetTankUtilityToken() As String
        Dim response As WebResponse = Nothing
        Dim dataStream As Stream = Nothing
        Dim JSONResponse As String = ""
        Dim errmsg As String = ""
        ' The Basic credential is the UTF-8 bytes of username, a colon and password, encoded as
        ' Base64.
        Dim authHeader = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(gTankUtilityUsername & ":" & gTankUtilityPassword))
        Dim request As HttpWebRequest = TankUtilityRequest(TankUtilityTokenEndpoint, TankUtilityHeaders)
        request.ContentType = "application/json"
        request.Headers.Add("Authorization", "Basic " & authHeader)

        Try
            ' A non-success status makes GetResponse throw, so the catch block handles errors such
            ' as bad credentials and the existing token stays unchanged.
            response = request.GetResponse()
            Using reader = New StreamReader(response.GetResponseStream())
                JSONResponse = reader.ReadToEnd()
                Dim token = GetJSONItem("token", JSONResponse)
                ' The token and its timestamp are updated only when the reply contains a non-empty
                ' token item. Otherwise the previous token, even an expired one, is kept.
                If token <> "" Then
                    tankUtilityToken = token
                    tankUtilityTokenDate = Now
                End If
            End Using
        Catch ex As Exception
            errmsg = ex.Message
            hsWritelogEx(MyName & " Debug", "TankUtility Auth 2", ex)
        Finally
            If response IsNot Nothing Then
                response.Close()
                response.Dispose()
            End If
        End Try
        ' Only the length of the reply is logged, not its contents.
        hsWritelog(MyName & " Debug", "TankUtility Auth Response length: " & JSONResponse.Length.ToString)
        ' Returns the exception message, or an empty string when no exception occurred.
        Return errmsg
    End Function

    Private Sub GetTankUtilityDeviceList()
        Dim response As WebResponse = Nothing
        Dim dataStream As Stream = Nothing
        Dim JSONResponse As String = ""
        Dim errmsg As String = ""
        Dim request As HttpWebRequest = TankUtilityRequest("/devices?token=" & tankUtilityToken, TankUtilityHeaders)

        Try
            response = request.GetResponse()
            Using reader = New StreamReader(response.GetResponseStream())
                JSONResponse = reader.ReadToEnd()
                ' Parsed by text rather than with a JSON reader. For a reply of
                ' {"devices":["abc","def"]}, Substring(11) drops the leading {"devices": part,
                ' stripping quotes and brackets leaves abc,def, and splitting on commas gives the
                ' ids abc and def.
                If JSONResponse.StartsWith("{""devices"":") Then
                    Dim jsonResponses As String = JSONResponse.Substring(11)
                    jsonResponses = jsonResponses.Replace("""", "").Replace("{", "").Replace("[", "").Replace("]", "").Replace("}", "")
                    Dim responses As String() = jsonResponses.Split(","c)
                    For Each item As String In responses
                        ' Ids already listed are skipped, so fetching the list again keeps the
                        ' existing indexes and adds only new devices at the end.
                        If Not tankUtilityDeviceList.Contains(item) Then
                            tankUtilityDeviceList.Add(item)
                        End If
                    Next
                End If
            End Using
            ' ReDim without Preserve rebuilds the array with one slot per listed device, and at
            ' least one slot. The loop then sets every slot back to 2000, so every device is read
            ' on the next pass.
            ' dTankUploadTime must never be shorter than tankUtilityDeviceList.
            ReDim dTankUploadTime(Math.Max(tankUtilityDeviceList.Count - 1, 0))
            For idx As Integer = 0 To dTankUploadTime.Length - 1
                dTankUploadTime(idx) = #1/1/2000#
            Next
        Catch ex As Exception
            errmsg = ex.Message
            hsWritelogEx(MyName & " Debug", "TankUtility Auth 2", ex)
        Finally
            If response IsNot Nothing Then
                response.Close()
                response.Dispose()
            End If
        End Try
        hsWritelog(MyName & " Debug", "TankUtility Auth Response: " & JSONResponse)
    End Sub

    Private Function GetTankUtilityStatus(ByVal sSerialNumber As String) As String
        Dim response As WebResponse = Nothing
        Dim dataStream As Stream = Nothing
        Dim JSONResponse As String = ""
        Dim errmsg As String = ""
        ' The serial number and the current token are placed directly in the path and query
        ' string.
        Dim request As HttpWebRequest = TankUtilityRequest("/devices/" & sSerialNumber & "?token=" & tankUtilityToken, TankUtilityHeaders)

        Try

            response = request.GetResponse()
            If response IsNot Nothing Then
                Using reader = New StreamReader(response.GetResponseStream())
                    JSONResponse = reader.ReadToEnd()
                End Using
            Else
                errmsg = "TankUtility Status no Response"
                hsWritelog(MyName & " Debug", "TankUtility Get Status No Response")
            End If
        Catch ex As Exception
            errmsg = ex.Message
            ' A 401 in the message clears the token, so the next GetStatus pass requests a new one
            ' before reading any device.
            If InStr(errmsg, "401") > 0 Then
                tankUtilityToken = ""
            End If
            hsWritelogEx(MyName & " Debug", "TankUtility Get Status Response Error", ex)
        Finally
            If response Is Nothing Then
                errmsg = "TankUtility Get Status Finally no Response"
                hsWritelog(MyName & " Debug", errmsg)
            Else
                response.Close()
                response.Dispose()
            End If
        End Try
        hsWritelog(MyName & " Debug", "TankUtility Status Response: " & JSONResponse)
        ' Returns an empty string on any failure; GetStatus treats that as "skip this device for
        ' now".
        Return JSONResponse
    End Function

    Public Sub StartTankUtilityThread()
        ' The active flag is set before the worker is queued, so a second call (the constructor's
        ' ActivateTankUtility and then the Cloud page) does not start a second worker.
        If gTankUtilityThreadActive Then Return
        gTankUtilityThreadActive = True
        bGetToken = False
        ThreadPool.QueueUserWorkItem(AddressOf TankUtilityThread)
    End Sub
    Private Sub TankUtilityThread()
        gTankUtilityThreadActive = True
        Try
            ' The loop ends when the plugin shuts down, when the service is marked disconnected or
            ' when the poll rate drops to zero. Each pass reads all due devices and then sleeps
            ' for the poll rate.
            While Not gShutdown AndAlso gTankUtilityDisconnect = 0 AndAlso gTankUtilityPollrate > 0
                GetStatus()
                Thread.Sleep(gTankUtilityPollrate)
            End While
        Catch ex As Exception
            hsWritelogEx(MyName & " Debug", "TankUtility thread exit on error", ex)
        End Try
        ' Resetting every reading time to 2000 makes a restarted worker read all devices on its
        ' first pass. Clearing the active flag afterwards lets StartTankUtilityThread queue a new
        ' worker.
        For idx As Integer = 0 To dTankUploadTime.Length - 1
            dTankUploadTime(idx) = #1/1/2000#
        Next
        gTankUtilityThreadActive = False
    End Sub

    Private Sub GetStatus()
        hsWritelog(MyName & " Debug", "TankUtility TokenDate " & tankUtilityTokenDate.ToString & _
                   " TokenHours " & DateDiff(DateInterval.Hour, tankUtilityTokenDate, Now).ToString & _
                   " ReadingDate " & dTankUploadTime(0).ToString & _
                   " ReadingHours " & DateDiff(DateInterval.Hour, dTankUploadTime(0), Now).ToString)
        ' Token renewal happens before the device loop, so every status request in the same pass
        ' uses the same token.
        If tankUtilityToken = "" OrElse DateDiff(DateInterval.Hour, tankUtilityTokenDate, Now) > 23 Then
            GetTankUtilityToken()
        End If
        ' The list is fetched again only while it is empty, for example when activation stored no
        ' token. Devices added on the service later are not picked up while the list is non-empty.
        If tankUtilityDeviceList.Count = 0 Then GetTankUtilityDeviceList()
        Dim idx As Integer = 0
        Dim sJSONResponse As String = ""
        Dim errmsg As String = ""
        For Each objDevice In tankUtilityDeviceList
            Try
                ' limit the reading to 1 per 24 hours per device
                If DateDiff(DateInterval.Hour, dTankUploadTime(idx), Now) >= 24 Then
                    sJSONResponse = GetTankUtilityStatus(objDevice)
                    If sJSONResponse <> "" Then
                        Dim oData As TankUtilityDevice = hsCommon.ToClass(Of TankUtilityDevice)(sJSONResponse, Nothing)
                        ' The next read is timed from the device's own reading timestamp, not from
                        ' now. A reading taken at 06:00 therefore allows the next request from
                        ' 06:00 the following day, however late it was fetched.
                        dTankUploadTime(idx) = Date.Parse(oData.Device.LastReading.Time_Iso).ToLocalTime
                        Dim parentName As String = "TankUtility/" & objDevice
                        ' Features are created only for a device whose parent is not yet
                        ' registered. Later readings for that device go straight to
                        ' UpdateHSStatus.
                        If Not ParentDictionary.ContainsKey(parentName) Then
                            Dim sLocation As String = GetJSONItem("Room", sJSONResponse)
                            ' Whether the telemetry features are created depends on the first
                            ' status only. A device that first reports without telemetry gets no
                            ' telemetry features from this call.
                            CreateTankUtilityDevices(objDevice, sLocation, Not oData.Device.Telemetry Is Nothing)
                        End If

                        ' Runs after creation, so even the first reading fills the new features.
                        UpdateHSStatus(objDevice, oData.Device)
                    End If
                End If
            Catch ex As Exception
                hsWritelogEx(MyName & " Debug", "TankUtility GetStatus", ex)
            End Try
            idx += 1
        Next
    End Sub

    Public Sub CreateTankUtilityDevices(ByVal sSerialNumber As String, ByVal sRoom As String, ByVal bIncludeTelemetry As Boolean)
        Dim sParentIdentifier As String = "TankUtility/" & sSerialNumber
        Dim iParent As Integer
        ' An existing parent is left untouched, so its name, room and features are not changed by
        ' a second call.
        If Not ParentDictionary.TryGetValue(sParentIdentifier, iParent) Then
            iParent = hsCommon.NewParent(sParentIdentifier)
            hs.UpdatePropertyByRef(iParent, EProperty.Manufacturer, "TankUtility")
            hs.UpdatePropertyByRef(iParent, EProperty.Model, "TankUtility")
            hs.UpdatePropertyByRef(iParent, EProperty.Name, "TankUtility " & sSerialNumber & " " & sRoom)
            Dim dv As TypeInfo = hs.GetPropertyByRef(iParent, EProperty.DeviceType)
            dv.ApiType = EApiType.Device
            dv.Type = 0
            hs.UpdatePropertyByRef(iParent, EProperty.DeviceType, dv)
            Dim iMaxIndex As Integer = arrTankUtilityDevices.Length - 1
            ' Without telemetry, the top index drops from 17 to 14 and the three telemetry
            ' features are not created.
            If Not bIncludeTelemetry Then iMaxIndex -= 3
            For idx As Integer = 0 To iMaxIndex
                AddTankUtilityDevice(sSerialNumber, idx)
            Next
        End If
    End Sub

    Private Sub AddTankUtilityDevice(ByVal sSerialNumber As String, ByVal iDeviceIndex As Integer)
        ' Indexes 7 and 8 never get a feature. Their values appear only through the battery_level
        ' feature, which combines them.
        If iDeviceIndex = 7 OrElse iDeviceIndex = 8 Then Exit Sub
        Dim sParentIdentifier As String = "TankUtility/" & sSerialNumber
        Dim sSource As String = sParentIdentifier & ":" & arrTankUtilityDevices(iDeviceIndex)
        ' A feature already registered under this identifier is left as it is, so calling this
        ' twice for the same device and index does nothing.
        If MQTTReceiveDictionary.ContainsKey(sSource) Then
            Exit Sub
        End If
        Dim oReport As New MqttReport
        oReport.Init()
        oReport.Source = sSource
        ' The report is registered in the receive dictionary before its feature is created, and
        ' UpdateHSStatus looks reports up there by the same identifier.
        MQTTReceiveDictionaryAdd(sSource, oReport)
        oReport.Ref = hsCommon.AddAssociatedDevice(oReport, sSource)
        Dim iDecimals As Integer = 0
        Dim sImgDir = "/images/HomeSeer/status/"
        Dim sBranelorMQTTDir = "/" & MyName & "/"
        Dim sDefaultGraphic As String = ""
        Dim sStatusGraphics() As String = Nothing
        Dim sStatusLabels() As String = Nothing
        Dim sSuffix As String = ""
        With oReport
            ' Text is the default; only the cases that set a number or button type override it.
            .StatusType = StatusTypes.Text
            Select Case iDeviceIndex
                Case 0
                    ' short_device_id
                    sDefaultGraphic = sBranelorMQTTDir & "key.png"
                Case 1
                    ' name
                    sDefaultGraphic = sBranelorMQTTDir & "name.png"
                Case 2
                    ' address
                    sDefaultGraphic = sBranelorMQTTDir & "address.png"
                Case 3
                    ' fuel_type
                    sDefaultGraphic = sBranelorMQTTDir & "fueltype.png"
                Case 4
                    ' capacity
                    .StatusType = StatusTypes.Number
                    iDecimals = 0
                    sSuffix = sLevelScale
                    sDefaultGraphic = sBranelorMQTTDir & "tanklevelfullcapacity.jpg"
                Case 5
                    ' orientation
                    .StatusType = StatusTypes.Button
                    Dim vgp1 As VGPItem = New VGPItem
                    vgp1.HSControl = "Horizontal"
                    vgp1.HSStatus = "Horizontal"
                    vgp1.HSValue = 0
                    vgp1.MQTTKey = "horizontal"
                    oReport.AddVGP(vgp1)
                    vgp1 = New VGPItem
                    vgp1.HSControl = "Vertical"
                    vgp1.HSStatus = "Vertical"
                    vgp1.HSValue = 1
                    vgp1.MQTTKey = "vertical"
                    oReport.AddVGP(vgp1)
                    ' Graphic x and label x are added for value x, matching HSValue 0 and 1 above.
                    sStatusGraphics = {sImgDir & "slowforward.png", sImgDir & "eject.png"}
                    sStatusLabels = {"Horizontal", "Vertical"}
                Case 6
                    ' battery_level
                    .StatusType = StatusTypes.Button
                    Dim vgp1 As VGPItem = New VGPItem
                    vgp1.HSControl = "Good"
                    vgp1.HSStatus = "Good"
                    vgp1.HSValue = 0
                    ' The MQTT keys 0 to 3 match the payload strings that UpdateHSStatus produces
                    ' for battery_level: 2 for critical, 1 for warning, 0 for good and 3
                    ' otherwise.
                    vgp1.MQTTKey = "0"
                    oReport.AddVGP(vgp1)
                    vgp1 = New VGPItem
                    vgp1.HSControl = "Warning"
                    vgp1.HSStatus = "Warning"
                    vgp1.HSValue = 1
                    vgp1.MQTTKey = "1"
                    oReport.AddVGP(vgp1)
                    vgp1 = New VGPItem
                    vgp1.HSControl = "Critical"
                    vgp1.HSStatus = "Critical"
                    vgp1.HSValue = 2
                    vgp1.MQTTKey = "2"
                    oReport.AddVGP(vgp1)
                    vgp1 = New VGPItem
                    vgp1.HSControl = "Unknown"
                    vgp1.HSStatus = "Unknown"
                    vgp1.HSValue = 3
                    vgp1.MQTTKey = "3"
                    oReport.AddVGP(vgp1)
                    sStatusGraphics = {sImgDir & "battery_75.png", sImgDir & "batteryislow.png", sImgDir & "batterylevelcritical.png", sImgDir & "batterytoolowtooperatelock.png"}
                    sStatusLabels = {"Good", "Warning", "Critical", "Unknown"}
                Case 7
                    ' battery_warn
                Case 8
                    ' battery_crit
                Case 9
                    ' average_consumption
                    .StatusType = StatusTypes.Number
                    iDecimals = 3
                    sSuffix = sLevelScale & "/day"
                    sDefaultGraphic = sImgDir & "yellow.png"
                Case 10
                    ' estimated_fill_date
                    sDefaultGraphic = sBranelorMQTTDir & "fuelfill-red.png"
                    ' Only the fill-date feature starts with Unknown as its shown string.
                    ' UpdateHSStatus later replaces it with a date, or leaves it when it has no
                    ' date to write.
                    .Payload = "Unknown"
                    hs.UpdateFeatureValueStringByRef(oReport.Ref, oReport.Payload)
                Case 11
                    .StatusType = StatusTypes.Number
                    iDecimals = 3
                    sSuffix = sLevelScale
                    sDefaultGraphic = sBranelorMQTTDir & "tanklevelpartial.jpg"
                Case 12
                    .StatusType = StatusTypes.Number
                    iDecimals = 2
                    sSuffix = " %"
                    sDefaultGraphic = sBranelorMQTTDir & "gauge-00.png"
                Case 13
                    ' temperature
                    .StatusType = StatusTypes.Number
                    iDecimals = 3
                    sSuffix = " " & Chr(176) & sTempScale
                    sDefaultGraphic = sImgDir & "Thermometer-00.png"
                Case 14
                    ' time_iso
                    sDefaultGraphic = sImgDir & "timers.png"
                Case 15
                    ' telemetry-rssi
                    .StatusType = StatusTypes.Number
                    sSuffix = " db"
                    sDefaultGraphic = sImgDir & "volumeup.png"
                Case 16
                    ' telemetry-ssid
                    sDefaultGraphic = sImgDir & "volumedown.png"
                Case 17
                    ' telemetry-time_to_conn
                    .StatusType = StatusTypes.Number
                    iDecimals = 3
                    sDefaultGraphic = sImgDir & "counters.png"
            End Select
            .PluginDevice = 1
            .Accept = True
            .Misc = DEFAULTMISC Or EnumMisc.ShowValues
            AddToMQTTRefDictionary(.Ref, oReport.Source)
            ' This clears the displayed string when the feature is set up, except for the fill
            ' date, which keeps its "Unknown" string.
            If iDeviceIndex <> 10 Then hs.UpdateFeatureValueStringByRef(oReport.Ref, "")
        End With
        ' The report is saved after all its properties are set, so the stored copy includes type,
        ' misc flags and payload.
        Database.SaveReceive(oReport)
        hsCommon.UpdateDeviceProperties(oReport, False)
        Dim iDT As UInt32 = oReport.Misc
        hs.UpdatePropertyByRef(oReport.Ref, EProperty.Misc, iDT)
        Dim featureTypeInfo As TypeInfo = hs.GetPropertyByRef(oReport.Ref, EProperty.DeviceType)
        featureTypeInfo.ApiType = EApiType.Feature
        hs.ClearStatusGraphicsByRef(oReport.Ref)

        ' Temperature and percentage get range icons. Button features get one graphic per value,
        ' and every other feature gets its single default icon over the full integer range.
        If iDeviceIndex = 13 Then
            ThermometerIcons(oReport.Ref)
        ElseIf iDeviceIndex = 12 Then
            GaugeIcons(oReport.Ref)
        ElseIf Not (sStatusGraphics Is Nothing) Then
            For x As Integer = 0 To sStatusGraphics.Length - 1
                hs.AddStatusGraphicToFeature(oReport.Ref, New StatusGraphic(sStatusGraphics(x), x, sStatusLabels(x)))
            Next
        Else
            hs.AddStatusGraphicToFeature(oReport.Ref, New StatusGraphic(sDefaultGraphic, Integer.MinValue, Integer.MaxValue))
        End If
        hs.UpdatePropertyByRef(oReport.Ref, EProperty.DeviceType, featureTypeInfo)
        ' Number features get their graphics read back and re-added with the decimals and suffix.
        ' For capacity, for example, this gives 0 decimals and " gal" or " ltr".
        If oReport.StatusType = StatusTypes.Number Then
            Dim coll As List(Of StatusGraphic) = hs.GetPropertyByRef(oReport.Ref, EProperty.StatusGraphics)
            For Each sg As StatusGraphic In coll
                sg.TargetRange.DecimalPlaces = iDecimals
                sg.TargetRange.Suffix = sSuffix
                hs.AddStatusGraphicToFeature(oReport.Ref, sg)
            Next
        End If
        hs.UpdatePropertyByRef(oReport.Ref, EProperty.Manufacturer, "TankUtility")
        hs.UpdatePropertyByRef(oReport.Ref, EProperty.Model, "TankUtility")
        hs.UpdatePropertyByRef(oReport.Ref, EProperty.Name, arrTankUtilityDevices(iDeviceIndex))
    End Sub

    Public Sub GaugeIcons(reference As Integer)
        Dim sDevicesPath As String = "/" & MyName & "/"

        ' This adds 21 icons, each covering half a step either side of idx so the ranges do not
        ' overlap. The name is idx padded to at least two digits: 5 gives gauge-05.png, 45
        ' gives gauge-45.png and 100 gives gauge-100.png.
        For idx As Integer = 0 To 100 Step 5
            Dim s = idx.ToString("00")
            Dim icon As String = sDevicesPath & "gauge-" & s & ".png"
            ' A percentage of 47.3 falls in the range 42.5 to 47.4999999 and shows gauge-45.png,
            ' while 0 falls in -2.5 to 2.4999999 and shows gauge-00.png.
            hs.AddStatusGraphicToFeature(reference, New StatusGraphic(icon, idx - 2.5, idx + 2.4999999))
        Next
    End Sub

    Private Sub UpdateHSStatus(ByVal sSerialNumber As String, ByVal oData As TankUtilityDeviceProperties)
        ' Each index is handled in its own Try block, so a bad field only loses that one feature's
        ' update and is logged with its index.
        For idx As Integer = 0 To arrTankUtilityDevices.Length - 1
            Dim sDevice As String = arrTankUtilityDevices(idx)
            Dim sPayload As String = ""
            Try
                Select Case idx
                    Case 0
                        ' short_device_id
                        sPayload = oData.Short_device_id
                    Case 1
                        ' name
                        sPayload = oData.Name
                    Case 2
                        ' address
                        sPayload = oData.Address
                    Case 3
                        ' fuel_type
                        sPayload = oData.Fuel_type
                    Case 4
                        ' capacity
                        sPayload = oData.Capacity.ToString
                    Case 5
                        ' orientation
                        sPayload = oData.Orientation
                    Case 6
                        ' battery_level
                        If oData.Battery_crit Then
                            sPayload = "2"
                        ElseIf oData.Battery_warn Then
                            sPayload = "1"
                        ElseIf oData.Battery_level = "good" Then
                            sPayload = "0"
                        Else
                            sPayload = "3"
                        End If
                    Case 7
                        ' battery_warn
                    Case 8
                        ' battery_crit
                    Case 9
                        ' average_consumption
                        sPayload = oData.Average_consumption.ToString
                    Case 10
                        ' estimated_fill_date
                        If IsDate(oData.Estimated_fill_date) Then
                            Dim reading As DateTime = Date.Parse(oData.Estimated_fill_date).ToLocalTime
                            sPayload = reading.ToString
                        Else
                            ' check if the tank level rose more than 10% since the last reading
                            Dim sIdentifier As String = "TankUtility/" & sSerialNumber & ":lastReading-tank-percent"
                            Dim oReport As New MqttReport
                            ' Index 10 is handled before index 12, so the stored percent payload
                            ' still holds the previous reading. For example, a previous value of
                            ' 30 and a new one of 45 gives 45 > 40, and the current time is
                            ' written as the fill date.
                            If MQTTReceiveDictionary.TryGetValue(sIdentifier, oReport) Then
                                Dim sValue As String = oReport.Payload
                                If IsNumeric(sValue) Then
                                    If oData.LastReading.Tank > CDbl(sValue) + 10 Then
                                        sPayload = Now.ToString
                                    Else
                                        ' An empty payload is skipped at the end of the loop, so
                                        ' the feature keeps whatever it showed before.
                                        sPayload = ""   ' no fill required
                                    End If
                                Else
                                    sPayload = ""   ' can't read value
                                End If
                            Else
                                sPayload = ""       ' no reading yet
                            End If
                        End If
                    Case 11
                        ' lastReading-tank
                        sPayload = Math.Round(oData.LastReading.Tank * oData.Capacity * 0.01, 2).ToString
                    Case 12
                        ' lastReading-tank-percent
                        sPayload = oData.LastReading.Tank.ToString
                    Case 13
                        ' lastReading-temperature
                        sPayload = oData.LastReading.Temperature.ToString
                    Case 14
                        ' lastReading-time_iso
                        sPayload = Date.Parse(oData.LastReading.Time_Iso).ToLocalTime.ToString
                    Case 15
                        ' telemetry-rssi
                        If Not oData.Telemetry Is Nothing Then
                            ' Only the first telemetry entry is used. Without telemetry,
                            ' placeholder values are written instead of leaving the features
                            ' unchanged.
                            sPayload = oData.Telemetry(0).Rssi.ToString
                        Else
                            sPayload = "0"
                        End If
                    Case 16
                        ' telemetry-ssid
                        If Not oData.Telemetry Is Nothing Then
                            sPayload = oData.Telemetry(0).Ssid
                        Else
                            sPayload = "None"
                        End If

                    Case 17
                        ' telemetry-time_to_conn
                        If Not oData.Telemetry Is Nothing Then
                            sPayload = oData.Telemetry(0).Time_to_conn.ToString
                        Else
                            sPayload = "0"
                        End If

                End Select
            Catch ex As Exception
                hsWritelogEx(MyName & " Debug", "TankUtility Data Format Error on Index " & idx.ToString, ex)
            End Try
            ' A non-empty payload is written only when its feature is registered. Values for
            ' devices or indexes without a feature, such as 7, 8 or omitted telemetry, are
            ' dropped.
            If sPayload <> "" Then
                Dim sIdentifier As String = "TankUtility/" & sSerialNumber & ":" & sDevice
                Dim oReport As New MqttReport
                If MQTTReceiveDictionary.TryGetValue(sIdentifier, oReport) Then
                    With oReport
                        .Payload = sPayload
                        .IsDirty = True
                        .LastDate = Now
                    End With
                    SetDeviceValueString(oReport)
                End If
            End If
        Next
    End Sub
End Class


#Region "JSON Classes"

''' <summary>
''' Newtonsoft.Json maps the snake_case keys of a forecast reply onto these properties through the
''' JsonProperty names. The forecasts array becomes an array of SolcastForecast.
''' </summary>
Class SolcastForecasts
    <JsonProperty("forecasts")>
    Public Property Forecasts As SolcastForecast()
End Class

''' <summary>
''' One forecast period: three estimate values, the end time of the period as a DateTime, and the
''' period kept as an unparsed string.
''' </summary>
Class SolcastForecast
    <JsonProperty("pv_estimate")>
    Public Property Pv_estimate As Double

    <JsonProperty("pv_estimate10")>
    Public Property Pv_estimate10 As Double

    <JsonProperty("pv_estimate90")>
    Public Property Pv_estimate90 As Double

    <JsonProperty("period_end")>
    Public Property period_end As DateTime

    <JsonProperty("period")>
    Public Property Period As String
End Class

#End Region
