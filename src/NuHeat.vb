' Connects HomeSeer to a cloud thermostat web API over HTTPS. It logs in for a session id, polls
' each configured thermostat serial number, and feeds each status JSON into the plugin's internal
' MQTT path under "NuHeat/<serial>", creating the parent device and its features the first time a
' serial answers. Commands from features arrive in CommandNuHeat, which builds a JSON body that
' SendNuHeatCommand posts, re-authenticating once on a 401. After a successful post, a status
' refresh runs 20 seconds later. The poll loop and that refresh share sSessionId, bGetToken and
' bVacationSetup, and oStatusLock serializes their GetStatus calls.
Imports System.Net
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Public Class NuHeat
    ''' <summary>
    ''' Session id from the last successful login, sent as a query parameter on every thermostat
    ''' call. It is empty until the first login and is cleared at the start of each login attempt.
    ''' </summary>
    Dim sSessionId As String = ""
    ''' <summary>
    ''' When True, the next GetStatus logs in instead of polling. GetNuHeatStatus sets it on a 401.
    ''' </summary>
    Dim bGetToken As Boolean = True
    Const NuHeatURL = "www.mynuheat.com/api"
    Const NuHeatAuthEndpoint = "/authenticate/user"
    Const NuHeatThermostatEndpoint = "/thermostat"
    Dim tblrestrictions(3) As String
    ''' <summary>
    ''' Asks the server for an uncompressed body, because the responses are read as plain text.
    ''' </summary>
    Dim NuHeatHeaders() As String = New String() {"Accept-Encoding: identity;q=1.0, *;q=0"}
    ''' <summary>
    ''' Schedule mode values as the API and the ScheduleMode feature both use them: 1 runs the
    ''' schedule, 2 is a temporary hold until a given time, and 3 is a permanent hold.
    ''' </summary>
    Const NUHEAT_SCHEDULE_RUN = 1
    Const NUHEAT_SCHEDULE_TEMPORARY_HOLD = 2
    Const NUHEAT_SCHEDULE_HOLD = 3
    ''' <summary>
    ''' Indexes into arrNuHeatDevices and arrNuHeatDecimals, so the three lists must stay in the
    ''' same order.
    ''' </summary>
    Const SETPOINTTEMP = 0
    Const VACATIONSETPOINT = 1
    Const VACATIONDAYS = 2
    Const SCHEDULEMODE = 3
    Const TEMPERATURE = 4
    Const HEATING = 5
    Dim arrNuHeatDevices() As String = New String() {"SetPointTemp", "VacationSetPoint", "VacationDays", "ScheduleMode", "Temperature", "Heating"}
    ''' <summary>
    ''' Decimal places for each feature's status graphic, in the same order as arrNuHeatDevices.
    ''' </summary>
    Dim arrNuHeatDecimals() As Integer = New Integer() {1, 1, 1, 0, 1, 0}
    ''' <summary>
    ''' Setpoint limits in °C. They are scaled by 100 for the API and converted to °F for the
    ''' feature range when the global scale is Fahrenheit.
    ''' </summary>
    Dim nMaxTemp As Double = 40.0
    Dim nMinTemp As Double = 5.0
    ''' <summary>
    ''' Set after the first full polling pass, so the check for missing vacation features runs once
    ''' per instance.
    ''' </summary>
    Dim bVacationSetup As Boolean = False
    ''' <summary>
    ''' Keeps the poll loop and the delayed post-command refresh from running GetStatus at the same
    ''' time.
    ''' </summary>
    Private ReadOnly oStatusLock As New Object


    Public Sub New()
        ' Loads the settings from the plugin INI, then starts polling if they are complete.
        gNuHeatPassword = DeCryptVBS(hs.GetINISetting("General", "NuHeatPassword", "", MQTT_INI_FILE), "MQTT")
        gNuHeatUsername = hs.GetINISetting("General", "NuHeatUsername", "", MQTT_INI_FILE)
        gNuHeatSerialNumber = hs.GetINISetting("General", "NuHeatSerialNumber", "", MQTT_INI_FILE)
        ' Several thermostats are listed in one setting separated by semicolons, for example
        ' "A1;B2" gives two serials to poll.
        If gNuHeatSerialNumber <> "" Then gArrNuHeatSerialNumber = gNuHeatSerialNumber.Split(New Char() {";"})
        Dim pr = hs.GetINISetting("General", "NuHeatPollRate", "", MQTT_INI_FILE)
        ' A missing or non-numeric poll rate becomes 0, which keeps the poll loop from starting.
        If IsNumeric(pr) Then
            gNuHeatPollrate = CInt(pr)
        Else
            gNuHeatPollrate = 0
        End If
        Dim stemp As String = hs.GetINISetting("General", "NuHeatDisconnect", "0", MQTT_INI_FILE)
        If stemp = "1" Then
            gNuHeatDisconnect = 1
        Else
            gNuHeatDisconnect = 0
        End If
        ActivateNuHeat()


    End Sub

    ''' <summary>
    ''' Polling needs all four settings, and it starts only if no loop is already running and the
    ''' disconnect option is off.
    ''' </summary>
    Public Sub ActivateNuHeat()
        If gNuHeatPassword <> "" AndAlso
        gNuHeatUsername <> "" AndAlso
        gNuHeatPollrate > 0 AndAlso gNuHeatSerialNumber <> "" Then
            If Not gNuHeatThreadActive AndAlso gNuHeatDisconnect = 0 Then StartNuHeatThread()
        End If
    End Sub
    ''' <summary>
    ''' sSource has the form "NuHeat/&lt;serial&gt;:&lt;feature&gt;". For example,
    ''' "NuHeat/123:SetPointTemp" gives the serial "123" and the command "SetPointTemp". nValue is
    ''' in the feature's display units.
    ''' </summary>
    Public Sub CommandNuHeat(ByVal sSource As String, ByVal nValue As Double)
        Dim arr() As String = sSource.Split(New Char() {":"})
        Dim scmd As String = arr(1)
        Dim arrSource() As String = arr(0).Split(New Char() {"/"})
        Dim serial As String = arrSource(1)
        Dim sJson As String = ""
        If scmd = arrNuHeatDevices(SETPOINTTEMP) Then
            Dim temp As Double = nValue
            ' The API takes hundredths of °C. 72 °F becomes (72-32)/1.8 = 22.22 °C, which gives
            ' CInt(2222.2) = 2222. A Celsius value of 21.5 gives 2150.
            If gGlobalTempScaleF Then temp = (temp - 32.0) / 1.8
            Dim Setpt As String = CInt(temp * 100).ToString
            Dim sHold As String = HoldDateTime()
            ' A new setpoint is sent as a temporary hold (mode 2) that ends one hour from now in
            ' UTC.
            sJson = "{""SetPointTemp"":" & Setpt & ",""ScheduleMode"":""2"",""HoldSetPointDateTime"":""" & sHold & """}"
        ElseIf (scmd = arrNuHeatDevices(SCHEDULEMODE)) Then
            Dim imode As String = CInt(nValue).ToString
            If nValue = NUHEAT_SCHEDULE_RUN Then
                sJson = "{""ScheduleMode"":""1""}"
            ElseIf nValue = NUHEAT_SCHEDULE_TEMPORARY_HOLD Then
                Dim sHold As String = HoldDateTime()
                ' For a temporary hold, the last received SetPointTemp payload is resent. That
                ' payload is already in hundredths of °C from the status JSON, so the current
                ' target stays as it is.
                Dim temp = MQTTReceiveDictionary(arr(0) & ":" & arrNuHeatDevices(SETPOINTTEMP)).Payload
                sJson = "{""SetPointTemp"":" & temp & ",""ScheduleMode"":""2"",""HoldSetPointDateTime"":""" & sHold & """}"
            Else
                ' A permanent hold (mode 3, or any other value) also keeps the current setpoint
                ' but sends no end time.
                Dim temp = MQTTReceiveDictionary(arr(0) & ":" & arrNuHeatDevices(SETPOINTTEMP)).Payload
                sJson = "{""SetPointTemp"":" & temp & ",""ScheduleMode"":""3""}"
            End If
        ElseIf (scmd = arrNuHeatDevices(VACATIONDAYS)) Then
            ' The vacation length and setpoint are stored in the INI so that SetVacation can
            ' combine whichever of the two changed with the saved value of the other.
            hs.SaveINISetting("General", "NuHeatVacationDays", nValue.ToString, MQTT_INI_FILE)
            sJson = SetVacation(sSource)
        ElseIf (scmd = arrNuHeatDevices(VACATIONSETPOINT)) Then
            hs.SaveINISetting("General", "NuHeatVacationSetpoint", nValue.ToString, MQTT_INI_FILE)
            sJson = SetVacation(sSource)
        Else
            ' Any other feature name is treated as the away toggle. Zero sends false and any other
            ' value sends true.
            Dim sAway As String
            If nValue = 0 Then
                sAway = "false"
            Else
                sAway = "true"
            End If
            sJson = "{""GroupAwayMode"":" & sAway & "}"

        End If
        If sJson <> "" Then
            Dim res = SendNuHeatCommand(serial, sJson)
        End If
    End Sub
    ''' <summary>
    ''' Builds a temporary hold at the vacation setpoint that lasts the saved number of days. It
    ''' also writes both values back to their features so they show what was sent.
    ''' </summary>
    Private Function SetVacation(ByVal sSource As String) As String
        'get vacation setpoint temp
        Dim days = hs.GetINISetting("General", "NuHeatVacationDays", "", MQTT_INI_FILE)
        Dim sSetpoint = hs.GetINISetting("General", "NuHeatVacationSetpoint", "", MQTT_INI_FILE)
        'default to off
        If Not IsNumeric(sSetpoint) Then sSetpoint = 0
        If Not IsNumeric(days) Then days = "1"
        Dim Setpoint As Double = sSetpoint
        ' Converts to hundredths of °C. For example, 50 °F gives (50-32)/1.8*100 = 1000.
        If gGlobalTempScaleF Then
            Setpoint = Math.Round((Setpoint - 32.0) / 1.8 * 100, 0)
        Else
            Setpoint = Setpoint * 100
        End If
        ' Keeps the value within 500..4000, which is nMinTemp..nMaxTemp in hundredths.
        If Setpoint < nMinTemp * 100 Then
            Setpoint = nMinTemp * 100
        ElseIf Setpoint > nMaxTemp * 100 Then
            Setpoint = nMaxTemp * 100
        End If
        sSetpoint = Setpoint.ToString
        Dim arr() As String = sSource.Split(New Char() {":"})
        Dim source As String = arr(0) & ":" & arrNuHeatDevices(VACATIONDAYS)
        Dim report = MQTTReceiveDictionary(source)
        With report
            .Payload = days
            .IsDirty = True
            .LastDate = Now
        End With
        SetDeviceValueString(report)
        source = arr(0) & ":" & arrNuHeatDevices(VACATIONSETPOINT)
        report = MQTTReceiveDictionary(source)
        With report
            ' The feature payload is stored in hundredths, the same as the status JSON, so the
            ' /100 transform in AddNuHeatDevice shows it in display units.
            .Payload = sSetpoint
            .IsDirty = True
            .LastDate = Now
        End With
        SetDeviceValueString(report)
        ' Days become hours for the hold end. For example, 3 days gives a hold 72 hours from now
        ' in UTC.
        days = HoldDateTime(days * 24)
        Return "{""SetPointTemp"":" & sSetpoint & ",""ScheduleMode"":""2"",""HoldSetPointDateTime"":""" & days & """}"

    End Function
    Private Function HoldDateTime() As String
        ' UTC time one hour ahead, formatted as ISO date and time. The trailing Z is copied
        ' literally.
        Return DateAdd(DateInterval.Hour, 1, Date.UtcNow).ToString("yyyy-MM-dd'T'HH:mm:ssZ")
    End Function
    Private Function HoldDateTime(nHours As Double) As String
        Return DateAdd(DateInterval.Hour, nHours, Date.UtcNow).ToString("yyyy-MM-dd'T'HH:mm:ssZ")
    End Function
    ''' <summary>
    ''' Creates a request for base URL plus sEndPoint. The base URL can be overridden by the
    ''' "NuHeatURL" INI setting. The method returns Nothing and logs the error if the URI or request
    ''' cannot be built.
    ''' </summary>
    Private Function NuHeatRequest(sEndPoint As String, sHeaderIn() As String) As HttpWebRequest
        Try
            Dim sHTTP As String = "https://"

            Dim sURL As String = NuHeatURL
            Dim myEndPoint As String = hs.GetINISetting("General", "NuHeatURL", sHTTP & sURL, MQTT_INI_FILE) & sEndPoint
            Dim httpRequestUri As New Uri(myEndPoint)

            ' This sets the allowed TLS versions for the whole process, not only for this request.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11

            Dim myRequest As HttpWebRequest = DirectCast(WebRequest.Create(httpRequestUri), HttpWebRequest)
            Dim wcHeaders As New WebHeaderCollection
            For Each s In sHeaderIn
                wcHeaders.Add(s)
            Next
            myRequest.Headers = wcHeaders
            myRequest.Accept = "application/json"
            myRequest.UserAgent = "branelorMQTT"
            myRequest.KeepAlive = True
            ' The Host header is fixed no matter which base URL is configured.
            myRequest.Host = "mynuheat.com"
            Return myRequest
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", NameOf(NuHeatRequest), ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Posts the login form and stores the SessionId from the reply in sSessionId. It returns "" on
    ''' success, or the exception message on failure.
    ''' </summary>
    Public Function GetNuHeatToken() As String
        Dim NuHeatTokenResponse As HttpWebResponse = Nothing
        Dim NuHeatTokenRequest As HttpWebRequest
        Dim sResponseStream As Stream = Nothing
        Dim result As String = ""
        Dim sError As String = ""

        Dim sEndPoint = NuHeatAuthEndpoint
        ' Both credentials are URL-escaped, so characters such as & or = cannot split the form
        ' fields.
        Dim sMsg = "Email=" & Uri.EscapeDataString(gNuHeatUsername) & "&Password=" & Uri.EscapeDataString(gNuHeatPassword) & "&application=0"
        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(sMsg)
        ' Clearing the session first means that a failed login leaves sSessionId empty, so the
        ' next GetStatus tries the login again.
        sSessionId = ""
        NuHeatTokenRequest = NuHeatRequest(sEndPoint, NuHeatHeaders)
        With NuHeatTokenRequest
            .Method = "POST"
            .ContentType = "application/x-www-form-urlencoded"
            .ContentLength = bytes.Length
        End With
        Try
            sResponseStream = NuHeatTokenRequest.GetRequestStream()
            sResponseStream.Write(bytes, 0, bytes.Length)
        Catch ex As Exception
            sError = ex.Message
            hsWritelogEx("branelorMQTT Debug", "NuHeat Auth 1", ex)
        Finally
            If sResponseStream IsNot Nothing Then sResponseStream.Close()
        End Try
        ' The response is read only if the request body was written without error.
        If sError = "" Then
            Try
                NuHeatTokenResponse = DirectCast(NuHeatTokenRequest.GetResponse(), HttpWebResponse)
                Using reader As StreamReader = New StreamReader(NuHeatTokenResponse.GetResponseStream)
                    result = reader.ReadToEnd
                End Using
            Catch ex As Exception
                sError = ex.Message
                hsWritelogEx("branelorMQTT Debug", "NuHeat Auth 2", ex)
            Finally
                If Not (NuHeatTokenResponse Is Nothing) Then
                    NuHeatTokenResponse.Close()
                    NuHeatTokenResponse.Dispose()
                End If
            End Try
        End If
        ' Only the length is logged, because the body carries the session id.
        hsWritelog("branelorMQTT Debug", "NuHeat Auth Response length: " & result.Length.ToString)
        If sError = "" Then
            sSessionId = GetJSONItem("SessionId", result)
        End If
        Return sError
    End Function
    ''' <summary>
    ''' Posts sJSON to one thermostat and returns "" or the last error message. On success it
    ''' publishes the reply as a status update and queues a delayed refresh.
    ''' </summary>
    Public Function SendNuHeatCommand(sSerialNumber As String, sJSON As String) As String
        Dim NuHeatResponse As HttpWebResponse = Nothing
        Dim cmdRequest As HttpWebRequest
        Dim sResponseStream As Stream = Nothing
        Dim result As String = ""
        Dim sError As String
        Dim sMsg As String = sJSON
        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(sMsg)
        Dim btryagain As Boolean = True
        Dim nTries As Integer = 0
        ' The loop runs at most two attempts. A 401 at either stage logs in again, sets btryagain
        ' and counts a try. The next pass rebuilds the URL, so it carries the new sSessionId. A
        ' second 401 ends the loop with nTries = 2.
        While btryagain And nTries < 2
            sError = ""
            cmdRequest = NuHeatRequest("/thermostat?sessionid=" & sSessionId & "&serialnumber=" & sSerialNumber, NuHeatHeaders)
            With cmdRequest
                .Method = "POST"
                .ContentType = "application/json; charset=utf-8"
                .ContentLength = bytes.Length
            End With
            btryagain = False
            Try
                sResponseStream = cmdRequest.GetRequestStream()
                sResponseStream.Write(bytes, 0, bytes.Length)
            Catch ex As Exception
                sError = ex.Message
                If InStr(sError, "401") > 0 Then
                    GetNuHeatToken()
                    btryagain = True
                    nTries += 1
                End If
                hsWritelogEx("branelorMQTT Debug", "NuHeat Post Command Error", ex)
                sError = ex.Message
                hsWritelogEx("branelorMQTT Debug", "NuHeat Post Thermostat 1", ex)
            Finally
                If sResponseStream IsNot Nothing Then sResponseStream.Close()
            End Try
            ' The response is read only if the body was written. Otherwise sError already stops
            ' this stage.
            If sError = "" Then
                Try
                    NuHeatResponse = DirectCast(cmdRequest.GetResponse(), HttpWebResponse)

                    Using reader As StreamReader = New StreamReader(NuHeatResponse.GetResponseStream)
                        result = reader.ReadToEnd
                    End Using
                Catch ex As Exception
                    sError = ex.Message
                    If InStr(sError, "401") > 0 Then
                        GetNuHeatToken()
                        btryagain = True
                        nTries += 1
                    End If
                    hsWritelogEx("branelorMQTT Debug", "NuHeat Post Thermostat 2", ex)
                Finally
                    If Not (NuHeatResponse Is Nothing) Then
                        NuHeatResponse.Close()
                        NuHeatResponse.Dispose()
                    End If
                End Try
            End If
        End While
        hsWritelog("branelorMQTT Debug", "NuHeat Post Thermostat Response: " & result)
        If sError = "" Then
            Dim t = result
            If t <> "" Then
                ' A one-element JSON array is unwrapped to its object. For example, "[{...}]"
                ' becomes "{...}", because Substring drops the first and last characters.
                If t.StartsWith("[") Then
                    t = t.Substring(1, t.Length - 2)
                End If
                SendMQTTInternal("NuHeat/" & sSerialNumber, t)
                ' A refresh runs on a pool thread, so this call returns without waiting for its
                ' 20-second delay.
                ThreadPool.QueueUserWorkItem(Sub() GetStatusUpdateThread())
            End If

        End If
        Return sError
    End Function
    ''' <summary>
    ''' Fetches one thermostat's status JSON and returns the body text, or "" if the request failed.
    ''' Failures are only logged.
    ''' </summary>
    Private Function GetNuHeatStatus(ByVal sSerialNumber As String) As String
        Dim NuHeatResponse As HttpWebResponse = Nothing
        Dim NuHeatthermostatRequest As HttpWebRequest
        Dim sResponseStream As Stream = Nothing
        Dim result As String = ""
        Dim sError As String = ""

        NuHeatthermostatRequest = NuHeatRequest(NuHeatThermostatEndpoint & "?serialnumber=" & sSerialNumber & "&sessionid=" & sSessionId, NuHeatHeaders)
        With NuHeatthermostatRequest
            .Method = "GET"
            .ContentType = "application/x-www-form-urlencoded"
        End With
        Try
            NuHeatResponse = DirectCast(NuHeatthermostatRequest.GetResponse(), HttpWebResponse)
            If Not NuHeatResponse Is Nothing Then
                Using reader As StreamReader = New StreamReader(NuHeatResponse.GetResponseStream)
                    result = reader.ReadToEnd
                End Using
            Else
                sError = "NuHeat Status no Response"
                hsWritelog("branelorMQTT Debug", "NuHeat Get Status No Response")
            End If
        Catch ex As Exception
            sError = ex.Message
            If InStr(sError, "401") > 0 Then
                ' An expired session is not retried here. The flag makes the next GetStatus call
                ' log in instead.
                bGetToken = True
            End If
            hsWritelogEx("branelorMQTT Debug", "NuHeat Get Status Response Error", ex)

        Finally
            If NuHeatResponse Is Nothing Then
                sError = "NuHeat Get Status Finally no Response"
                hsWritelog("branelorMQTT Debug", sError)
            Else
                NuHeatResponse.Close()
                NuHeatResponse.Dispose()
            End If

        End Try
        hsWritelog("branelorMQTT Debug", "NuHeat Status Response: " & result)
        Return result
    End Function
    ''' <summary>
    ''' Waits 20 seconds before polling, so it has to run on a background thread.
    ''' </summary>
    Private Sub GetStatusUpdateThread()
        Thread.Sleep(20000)
        GetStatus()
    End Sub
    Public Sub StartNuHeatThread()
        ' The first GetStatus still logs in, because sSessionId starts empty.
        bGetToken = False
        ThreadPool.QueueUserWorkItem(Sub() NuHeatThread())
    End Sub
    ''' <summary>
    ''' The loop runs until shutdown, until disconnect is set, or until the poll rate drops to 0. It
    ''' sleeps gNuHeatPollrate milliseconds between passes. Only the login happens on the first
    ''' pass, and status is first published on the next one.
    ''' </summary>
    Private Sub NuHeatThread()
        ' This flag keeps ActivateNuHeat from starting a second loop while this one runs. It is
        ' cleared on a normal exit and on an exception.
        gNuHeatThreadActive = True
        Try
            While Not gShutdown AndAlso gNuHeatDisconnect = 0 AndAlso
                    gNuHeatPollrate > 0

                GetStatus()
                Thread.Sleep(gNuHeatPollrate)
            End While

        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "NuHeat thread exit on error", ex)
        End Try
        gNuHeatThreadActive = False

    End Sub
    ''' <summary>
    ''' Each call either logs in or polls every serial, never both. So after a new login, fresh data
    ''' arrives on the following call.
    ''' </summary>
    Private Sub GetStatus()
        Dim sError As String
        SyncLock oStatusLock
        Try
            ' A failed login leaves bGetToken as it was and the session empty, so the next call
            ' tries the login again.
            If sSessionId = "" OrElse bGetToken Then
                sError = GetNuHeatToken()
                If sError = "" Then
                    bGetToken = False
                End If
            Else
                Dim sUpdateData As String = ""
                For Each sSerial In gArrNuHeatSerialNumber
                    sUpdateData = GetNuHeatStatus(sSerial)
                    ' An empty reply means the request failed, and that serial is skipped for this
                    ' pass.
                    If sUpdateData <> "" Then
                        If sUpdateData.StartsWith("[") Then
                            sUpdateData = sUpdateData.Substring(1, sUpdateData.Length - 2)
                        End If
                        Dim pre = "NuHeat/" & sSerial
                        ' The first status for a serial creates its parent device, named with the
                        ' Room value from the JSON, and then all six features in arrNuHeatDevices
                        ' order.
                        If Not ParentDictionary.ContainsKey(pre) Then
                            'device doesn't exist create it
                            Dim room = GetJSONItem("Room", sUpdateData)
                            Dim dref = NewParent(pre)
                            hs.UpdatePropertyByRef(dref, EProperty.Location, "NuHeat")
                            hs.UpdatePropertyByRef(dref, EProperty.Location2, "NuHeat")
                            hs.UpdatePropertyByRef(dref, EProperty.Name, "NuHeat " & sSerial & " " & room)
                            Dim parentType As TypeInfo = hs.GetPropertyByRef(dref, EProperty.DeviceType)
                            parentType.ApiType = EApiType.Device
                            parentType.Type = 8
                            hs.UpdatePropertyByRef(dref, EProperty.DeviceType, parentType)
                            For b As Integer = 0 To arrNuHeatDevices.Length - 1
                                AddNuHeatDevice(sSerial, b)
                            Next
                        End If
                        ' A serial whose parent already existed may lack the vacation features.
                        ' They are added with defaults of 500 (the minimum in hundredths) and 1
                        ' day, matching what SetVacation would send.
                        If Not bVacationSetup Then
                            'check for vacation params
                            Dim source As String = pre & ":" & arrNuHeatDevices(VACATIONSETPOINT)
                            If Not MQTTReceiveDictionary.ContainsKey(source) Then
                                AddNuHeatDevice(sSerial, VACATIONSETPOINT)
                                Dim report = MQTTReceiveDictionary(source)
                                With report
                                    .Payload = (nMinTemp * 100).ToString
                                    .IsDirty = True
                                    .LastDate = Now
                                End With
                                SetDeviceValueString(report)
                            End If
                            source = pre & ":" & arrNuHeatDevices(VACATIONDAYS)
                            If Not MQTTReceiveDictionary.ContainsKey(source) Then
                                AddNuHeatDevice(sSerial, VACATIONDAYS)
                                Dim report = MQTTReceiveDictionary(source)
                                With report
                                    .Payload = "1"
                                    .IsDirty = True
                                    .LastDate = Now
                                End With
                                SetDeviceValueString(report)

                            End If
                        End If
                        ' Passes the JSON on to the internal MQTT path, where it updates the
                        ' features whose sources start with this prefix.
                        SendMQTTInternal("NuHeat/" & sSerial, sUpdateData)
                    End If
                Next
                ' This is set after every pass, even if some serials returned nothing, so the
                ' vacation check does not repeat for them.
                bVacationSetup = True
            End If
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "NuHeat GetStatus", ex)
        End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Creates one HomeSeer feature for a serial and a device index, and registers it in the
    ''' receive dictionary as "NuHeat/&lt;serial&gt;:&lt;name&gt;".
    ''' </summary>
    Private Sub AddNuHeatDevice(ByVal sSerialNumber As String, ByVal iDeviceIndex As Integer)
        Dim HSOn As Double
        Dim HSOff As Double
        Dim pre = "NuHeat/" & sSerialNumber
        Dim source As String = pre & ":" & arrNuHeatDevices(iDeviceIndex)
        ' An entry that already has a device ref is left as it is. An entry with ref -1 has no
        ' device, so it is removed and built again.
        If MQTTReceiveDictionary.ContainsKey(source) Then
            If MQTTReceiveDictionary.Item(source).Ref <> -1 Then
                Exit Sub
            Else
                MQTTReceiveDictionaryRemove(source)
            End If
        End If
        Dim report As New MqttReport
        With report
            .Init()
            .Source = source
            MQTTReceiveDictionaryAdd(source, report)
            If .Ref = -1 Then
                .Ref = AddAssociatedDevice(report, source)
            End If
            Dim bIsNumber As Boolean = False
            .Misc = DEFAULTMISC Or EnumMisc.ShowValues
            Dim sqlitem As VGPItem
            If iDeviceIndex = SETPOINTTEMP Then
                .StatusType = StatusTypes.Number
                ' Writable features get a "/set" topic, while Temperature and Heating get an empty
                ' topic and only show values.
                .Topic = pre & "/" & arrNuHeatDevices(iDeviceIndex) & "/set"
                .Misc = EnumMisc.ShowValues
                bIsNumber = True

            ElseIf iDeviceIndex = VACATIONSETPOINT Then
                .StatusType = StatusTypes.Number
                .Topic = pre & "/" & arrNuHeatDevices(iDeviceIndex) & "/set"
                .Misc = EnumMisc.ShowValues
                bIsNumber = True

            ElseIf iDeviceIndex = VACATIONDAYS Then
                .StatusType = StatusTypes.Number
                .Topic = pre & "/" & arrNuHeatDevices(iDeviceIndex) & "/set"
                .Misc = EnumMisc.ShowValues
                bIsNumber = False
                ' Vacation days has no transform. This range, 0 to 99999, is used only for its
                ' status graphic.
                HSOn = 99999
                HSOff = 0
            ElseIf iDeviceIndex = SCHEDULEMODE Then
                .StatusType = StatusTypes.Button
                .Topic = pre & "/" & arrNuHeatDevices(iDeviceIndex) & "/set"
                sqlitem = New VGPItem
                sqlitem.HSControl = "Run"
                sqlitem.HSStatus = "Run"
                sqlitem.HSValue = NUHEAT_SCHEDULE_RUN.ToString
                sqlitem.MQTTKey = "1"
                report.AddVGP(sqlitem)
                sqlitem = New VGPItem
                sqlitem.HSControl = "TempHold"
                sqlitem.HSStatus = "TempHold"
                sqlitem.HSValue = NUHEAT_SCHEDULE_TEMPORARY_HOLD.ToString
                sqlitem.MQTTKey = "2"
                report.AddVGP(sqlitem)
                sqlitem = New VGPItem
                sqlitem.HSControl = "Hold"
                sqlitem.HSStatus = "Hold"
                sqlitem.HSValue = NUHEAT_SCHEDULE_HOLD.ToString
                sqlitem.MQTTKey = "3"
                report.AddVGP(sqlitem)
            ElseIf iDeviceIndex = TEMPERATURE Then
                .StatusType = StatusTypes.Number
                .Topic = ""
                bIsNumber = True
            ElseIf iDeviceIndex = HEATING Then
                .StatusType = StatusTypes.Button
                .Topic = ""
                sqlitem = New VGPItem
                sqlitem.HSControl = "Quiescient"
                sqlitem.HSStatus = "Quiescient"
                sqlitem.HSValue = "0"
                ' The JSON booleans false and true map to feature values 0 and 1.
                sqlitem.MQTTKey = "false"
                report.AddVGP(sqlitem)
                sqlitem = New VGPItem
                sqlitem.HSControl = "Heating"
                sqlitem.HSStatus = "Heating"
                sqlitem.HSValue = "1"
                sqlitem.MQTTKey = "true"
                report.AddVGP(sqlitem)
            End If
            If bIsNumber Then
                Dim transformexpr As String
                If gGlobalTempScaleF Then
                    ' Status values are hundredths of °C. For example, a payload of 2150 shows as
                    ' 21.5 °C, or as 21.5*1.8+32 = 70.7 °F.
                    transformexpr = "ROUND(($$PAYLOAD:/100)*1.8+32,2)"
                    ' The Fahrenheit range is 41..104 °F, which is 5..40 °C converted.
                    HSOn = nMaxTemp * 1.8 + 32.0
                    HSOff = nMinTemp * 1.8 + 32.0
                Else
                    transformexpr = "ROUND($$PAYLOAD:/100,2)"
                    HSOn = nMaxTemp
                    HSOff = nMinTemp
                End If


                Dim tItem = New Transform With {.Expression = transformexpr}
                report.Transform = tItem
                SaveTransform(report.Source, tItem)
            End If
            .PluginDevice = 1
            .Accept = True
            .StorePayload = 0
            AddToMQTTRefDictionary(.Ref, report.Source)
            hs.UpdateFeatureValueStringByRef(report.Ref, "")
        End With
        ' Only the two setpoints get the numeric range. Their initial value is the range minimum,
        ' in hundredths of °C.
        If iDeviceIndex = SETPOINTTEMP OrElse iDeviceIndex = VACATIONSETPOINT Then
            report.Payload = (nMinTemp * 100).ToString
            NumberType(report.Ref, True, report, HSOff, HSOn)
        Else
            UpdateDeviceProperties(report, False)
        End If
        SaveReceive(report)
        ' The Misc flags set above are written to the device, because up to here they exist only
        ' on the report.
        Dim dvtemp As UInteger = report.Misc
        hs.UpdatePropertyByRef(report.Ref, EProperty.Misc, dvtemp)
        Dim type As TypeInfo = hs.GetPropertyByRef(report.Ref, EProperty.DeviceType)
        type.ApiType = EApiType.Feature
        hs.ClearStatusGraphicsByRef(report.Ref)
        Dim path As String = "/images/HomeSeer/status/"
        If iDeviceIndex = SETPOINTTEMP Then
            hs.AddStatusGraphicToFeature(report.Ref, New StatusGraphic(path & "Thermometer-00.png", HSOff, HSOn))
            type.SubType = 17
        ElseIf iDeviceIndex = SCHEDULEMODE Then
            hs.AddStatusGraphicToFeature(report.Ref, New StatusGraphic(path & "Scene-Released.png", 1, "Run"))
            hs.AddStatusGraphicToFeature(report.Ref, New StatusGraphic(path & "Scene-Pressed-1.png", 2, "TempHold"))
            hs.AddStatusGraphicToFeature(report.Ref, New StatusGraphic(path & "Scene-Held.png", 3, "Hold"))
            type.SubType = 17
        ElseIf iDeviceIndex = TEMPERATURE Then
            hs.AddStatusGraphicToFeature(report.Ref, New StatusGraphic(path & "Thermometer-100.png", 0, 100))
            type.SubType = 16
        ElseIf iDeviceIndex = HEATING Then
            hs.AddStatusGraphicToFeature(report.Ref, New StatusGraphic(path & "white-warm.png", 0, "Quiescient"))
            hs.AddStatusGraphicToFeature(report.Ref, New StatusGraphic(path & "heating.png", 1, "Heating"))
            type.SubType = 16
        ElseIf iDeviceIndex = VACATIONSETPOINT Then
            hs.AddStatusGraphicToFeature(report.Ref, New StatusGraphic(path & "Thermometer-50.png", HSOff, HSOn))
            type.SubType = 17
        ElseIf iDeviceIndex = VACATIONDAYS Then
            hs.AddStatusGraphicToFeature(report.Ref, New StatusGraphic(path & "Timers.png", HSOff, HSOn))
            type.SubType = 17
        End If

        hs.UpdatePropertyByRef(report.Ref, EProperty.DeviceType, type)
        ' The graphics just added are read back and added again with the decimal places set for
        ' this index. Schedule mode and heating use 0 places, and the rest use 1.
        Dim status As List(Of StatusGraphic) = hs.GetPropertyByRef(report.Ref, EProperty.StatusGraphics)
        hs.ClearStatusGraphicsByRef(report.Ref)
        For Each statusg As StatusGraphic In status
            statusg.TargetRange.DecimalPlaces = arrNuHeatDecimals(iDeviceIndex)
            hs.AddStatusGraphicToFeature(report.Ref, statusg)
        Next
        hs.UpdatePropertyByRef(report.Ref, EProperty.Location, "NuHeat")
        hs.UpdatePropertyByRef(report.Ref, EProperty.Location2, "NuHeat")
        hs.UpdatePropertyByRef(report.Ref, EProperty.Name, arrNuHeatDevices(iDeviceIndex))
    End Sub
End Class
