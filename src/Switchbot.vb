' Connects the plugin to the Switchbot cloud API. It signs each HTTPS request, reads the account's
' device and infrared remote lists, creates one HomeSeer feature per device attribute, polls
' device status on a timer and sends commands back. All work passes through one queue:
' SwitchbotPoll and SendSwitchbotCommand enqueue strSwitchbotCommand items, and a thread-pool
' worker in SwitchbotCommand drains them in DoCommands, where an empty Source means a poll.
' Features are keyed in MQTTReceiveDictionary by topics of the form
' Switchbot/<deviceId>/<model>:<attribute>; ParseDeviceList and UpdateSwitchbotFeature build them,
' and ProcessReceivedData and the command path read them back. A daily request counter and limit
' flag are shared by the GET and command paths, reset when the day of month changes and saved to
' the INI file by Shutdown.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification

Public Class Switchbot
    Private sSignature As String
    Private sNonce As String = ""
    Private sTime As String
    ''' <summary>
    ''' Last device list reply from the devices endpoint, replaced on each ActivateSwitchbot. The
    ''' poll walks its DeviceList, the IR command path searches its InfraredRemoteList for remote
    ''' types, ParseDeviceList and HideShow read it, and the length of its DeviceList sets the poll
    ''' interval. It stays Nothing until activation reaches the deserialization step.
    ''' </summary>
    Private oSwitchbotData As SwitchbotResponse
    ''' <summary>
    ''' Pending work shared by the timer thread, outside callers and the worker. It is a non-generic
    ''' Queue of boxed strSwitchbotCommand values, and every Enqueue, Dequeue, Count and Clear
    ''' happens under its SyncRoot lock, because Queue is not safe for concurrent writers on its
    ''' own.
    ''' </summary>
    Private oSwitchbotCollection As Queue = New Queue
    ''' <summary>
    ''' Wakes the worker in SwitchbotCommand after something is enqueued. As an AutoResetEvent, a
    ''' Set made while the worker is still busy in DoCommands stays signalled, so the next WaitOne
    ''' returns at once and the new item is not left waiting; each WaitOne consumes one signal.
    ''' </summary>
    Private oSwitchbotQueueWaiting As New AutoResetEvent(False)
    Private bSwitchbotActive As Boolean = False
    Private SwitchbotTimer As System.Timers.Timer
    ''' <summary>
    ''' True while DoCommands runs a poll pass over the device list. It goes back to False when the
    ''' pass ends or when an exception clears the queue.
    ''' </summary>
    Private SwitchbotPollBusy As Boolean = False
    ''' <summary>
    ''' Stays Nothing until a webhook is registered. ActivateSwitchbot calls SetupWebhook while it
    ''' is Nothing, SwitchbotPoll does the same only when gSwitchbotWebhook is not empty, and
    ''' Shutdown calls DeleteWebhook only when it is set.
    ''' </summary>
    Private oWebhook As HttpURL

    Private gTempSuffix As String = ""
    ''' <summary>
    ''' Prefix for every status graphic path; the icon file names passed by ParseDeviceList and
    ''' ProcessReceivedData are appended to it.
    ''' </summary>
    Private Const sGraphicPath As String = "/images/HomeSeer/status/"

    ''' <summary>
    ''' Set once a reply reports the daily limit. While True, SwitchbotGet returns an empty string
    ''' without calling the server and SendSwitchbotCommand drops commands. SwitchbotPoll clears it
    ''' when the day of month changes.
    ''' </summary>
    Private gRequestLimit As Boolean = False
    ''' <summary>
    ''' Requests counted today. SwitchbotGet adds one per GET and SendSwitchbotCommand adds one per
    ''' queued command. The value is only logged and exposed through GetCount; nothing here compares
    ''' it with a threshold.
    ''' </summary>
    Private gRequestCount As Integer = 0
    ''' <summary>
    ''' Day of month, 1 to 31, that gRequestCount belongs to. Only equality with Now.Day is tested,
    ''' so any change of date starts a new count, including the step from the 31st to the 1st.
    ''' </summary>
    Private gRequestDay As Integer = Now.Day
    ''' <summary>
    ''' INI keys in the General section for the saved counters. New reads them and Shutdown writes
    ''' them, so both must use the same names.
    ''' </summary>
    Private Const REQUESTLIMIT As String = "SwitchbotRequestLimit"
    Private Const REQUESTCOUNT As String = "SwitchbotRequestCount"
    Private Const REQUESTDAY As String = "SwitchBotDay"
    ''' <summary>
    ''' Base address for every endpoint, read from the General section of the INI file with the
    ''' public v1.1 API as the default. SwitchbotRequest appends the endpoint unchanged, so the
    ''' setting must end with a slash for devices or devices/&lt;id&gt;/status to form a valid path.
    ''' </summary>
    Private SWITCHBOTURL As String = hs.GetINISetting("General", "SwitchbotURL", "https://api.switch-bot.com/v1.1/", MQTT_INI_FILE)

    ''' <summary>
    ''' One queued unit of work. An empty Source marks a poll request. Otherwise Source is a key of
    ''' MQTTReceiveDictionary, Value is the HomeSeer value being set and ControlString is passed
    ''' through to ExpandedPayload.
    ''' </summary>
    Private Structure strSwitchbotCommand
        Dim Source As String
        Dim Value As Double
        Dim ControlString As String
    End Structure
    ''' <summary>
    ''' Maps each supported model name to its attribute list, rebuilt by
    ''' BuildSwitchbotTypeDictionary. UpdateSwitchbotFeature uses the Hide flags to decide whether a
    ''' feature is created while autocreate is off, and HideShow uses them to choose which features
    ''' to delete.
    ''' </summary>
    Dim SwitchbotTypeDictionary As New Dictionary(Of String, List(Of SwitchbotKey))
    ''' <summary>
    ''' Key is an attribute name as it appears at the end of a feature topic, such as battery. Hide
    ''' marks secondary attributes, which are skipped or removed when hiding applies.
    ''' </summary>
    Public Structure SwitchbotKey
        Dim Key As String
        Dim Hide As Boolean
    End Structure
    ''' <summary>
    ''' Restores the saved limit flag, count and day before any request can be made, then wires the
    ''' poll timer and tries to activate. A non-numeric stored count falls back to 0 and a
    ''' non-numeric day falls back to today.
    ''' </summary>
    Sub New()
        Dim sTmp As String = hs.GetINISetting("General", REQUESTLIMIT, "False", MQTT_INI_FILE)
        gRequestLimit = LCase(sTmp) = "true"
        sTmp = hs.GetINISetting("General", REQUESTCOUNT, "0", MQTT_INI_FILE)
        If IsNumeric(sTmp) Then
            gRequestCount = CInt(sTmp)
        Else
            gRequestCount = 0
        End If
        ' A stored or default day of 0 never equals Now.Day, so the first tick logs and resets the
        ' count. In the same way, a stored day of 14 read on the 15th resets the count and clears
        ' the limit flag at the first poll.
        sTmp = hs.GetINISetting("General", REQUESTDAY, "0", MQTT_INI_FILE)
        If IsNumeric(sTmp) Then
            gRequestDay = CInt(sTmp)
        Else
            gRequestDay = Now.Day
        End If
        SwitchbotTimer = New System.Timers.Timer()
        ' SwitchbotPoll takes no parameters; Visual Basic's relaxed delegate conversion lets it
        ' handle Elapsed, which passes a sender and event arguments. The timer is only created
        ' here; StartSwitchbotThread sets its interval and enables it.
        AddHandler SwitchbotTimer.Elapsed, AddressOf SwitchbotPoll
        ' Runs last so the counters above are already in place. It returns at once if the token,
        ' secret or poll rate are not yet set, and it can be called again later.
        ActivateSwitchbot()
    End Sub

    ''' <summary>
    ''' Saves the count, day and limit flag so the constructor resumes with them after a restart on
    ''' the same day. The webhook is removed only if one was registered.
    ''' </summary>
    Sub Shutdown()
        hs.SaveINISetting("General", REQUESTLIMIT, gRequestLimit.ToString(), MQTT_INI_FILE)
        hs.SaveINISetting("General", REQUESTCOUNT, gRequestCount.ToString(), MQTT_INI_FILE)
        hs.SaveINISetting("General", REQUESTDAY, gRequestDay.ToString(), MQTT_INI_FILE)
        If oWebhook IsNot Nothing Then
            DeleteWebhook()
        End If
    End Sub
    ''' <summary>
    ''' GetCount and GetLimit expose today's request count and the limit flag as they stand, read
    ''' without any lock.
    ''' </summary>
    Public ReadOnly Property GetCount As Integer
        Get
            Return gRequestCount
        End Get
    End Property
    Public ReadOnly Property GetLimit As Boolean
        Get
            Return gRequestLimit
        End Get
    End Property
    ''' <summary>
    ''' Brings the integration up. Each guard returns silently, so nothing is logged when
    ''' credentials or the poll rate are missing, when polling already runs or while
    ''' gSwitchbotDisconnect is not 0. Past the guards it spends one request on the device list,
    ''' stops on an authorisation failure, creates features for new devices and starts the timer and
    ''' worker. A repeat call while the timer runs only rebuilds the type dictionary.
    ''' </summary>
    Public Sub ActivateSwitchbot()
        If gSwitchbotToken = "" Then
            Return
        End If
        If gSwitchbotSecret = "" Then
            Return
        End If
        If gSwitchbotPollrate <= 0 Then
            Return
        End If
        ' Built before the running-timer check so a repeat call still refreshes it. It must also
        ' come before ParseDeviceList, because the UpdateSwitchbotFeature calls made there index
        ' it by model.
        BuildSwitchbotTypeDictionary()
        If SwitchbotTimer.Enabled Then
            Return
        End If
        If gSwitchbotDisconnect <> 0 Then
            Return
        End If
        ' Counts against the daily limit. When the limit flag is already set, this returns an
        ' empty string without any network call.
        Dim sDevices = SwitchbotGet("devices")
        ' Case-insensitive search for "unauthorized" in the body. An empty body, from a reached
        ' limit or a failed request, passes this check and leaves an empty device list below.
        Dim x = InStr(sDevices, "unauthorized", CompareMethod.Text)
        If x > 0 Then
            hsCommon.hsWritelog(PLUGIN_NAME, "Unabled to login to Switchbot Server")
            Return
        End If
        If oWebhook Is Nothing Then
            SetupWebhook()
        End If
        ' If the body cannot be converted to a SwitchbotResponse, a new SwitchbotResponse takes
        ' its place. oSwitchbotData is therefore never Nothing after this line, and
        ' ParseDeviceList and HideShow can test its Body and StatusCode directly.
        oSwitchbotData = If(hsCommon.ToClass(Of SwitchbotResponse)(sDevices, Nothing), New SwitchbotResponse)

        ' False means features are created only for topics not yet in MQTTReceiveDictionary, so
        ' existing features keep their settings on every activation.
        ParseDeviceList(False)

        ' Must follow the device list load: the first poll iterates oSwitchbotData, and the worker
        ' started here exits at once unless the timer ends up enabled.
        StartSwitchbotThread()
    End Sub
    ''' <summary>
    ''' Arms the repeating timer and queues the worker. The timer is enabled before the worker is
    ''' queued because SwitchbotCommand loops only while SwitchbotTimer.Enabled is True; queued
    ''' first, the worker could see a disabled timer and end straight away.
    ''' </summary>
    Public Sub StartSwitchbotThread()

        ' Interval is in milliseconds, so gSwitchbotPollrate is the delay before the first poll.
        ' SwitchbotPoll lengthens it afterwards according to the device count.
        SwitchbotTimer.Interval = gSwitchbotPollrate
        SwitchbotTimer.AutoReset = True
        SwitchbotTimer.Enabled = ((gSwitchbotDisconnect = 0) AndAlso (gSwitchbotPollrate > 0))
        ' Each call queues one more worker loop; ActivateSwitchbot reaches this only when the
        ' timer was not yet running.
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf SwitchbotCommand)
    End Sub
    ''' <summary>
    ''' Timer Elapsed handler. It makes no network call itself: it rolls the daily counters over,
    ''' checks again whether polling should continue, rescales the interval and enqueues an
    ''' empty-Source command, which DoCommands turns into one status request per non-hub device.
    ''' </summary>
    Private Sub SwitchbotPoll()
        ' Day rollover: the previous day's total is logged, then the count and limit flag are
        ' reset. A limit reached yesterday therefore stops blocking requests at the first tick
        ' after the date changes.
        If gRequestDay <> Now.Day Then
            hsCommon.hsWritelog("branelorMQTT Debug", "Switchbot request count for day " & gRequestDay.ToString & " was " & gRequestCount.ToString())
            gRequestDay = Now.Day
            gRequestCount = 0
            gRequestLimit = False
        End If
        ' Evaluated on every tick, so a shutdown or disconnect stops the timer. The worker loop,
        ' which also tests Enabled, then ends after its current pass.
        SwitchbotTimer.Enabled = ((Not gShutdown) AndAlso (gSwitchbotDisconnect = 0) AndAlso (gSwitchbotPollrate > 0))
        If oSwitchbotData IsNot Nothing Then
            If oSwitchbotData.Body IsNot Nothing Then
                If oSwitchbotData.Body.DeviceList IsNot Nothing Then
                    ' A poll spends one request per non-hub device, so the interval grows with the
                    ' device count minus one and larger accounts are polled less often. With a
                    ' rate of 60000 ms and 5 devices, the next interval is 60000 * 4 = 240000 ms;
                    ' with 1 or 2 devices Math.Max keeps it at 60000.
                    SwitchbotTimer.Interval = gSwitchbotPollrate * Math.Max(1, oSwitchbotData.Body.DeviceList.Length - 1)
                End If
            End If
        End If
        ' Empty Source, zero Value and empty ControlString form the poll marker that DoCommands
        ' checks for.
        Dim oCommand As New strSwitchbotCommand
        oCommand.Source = ""
        oCommand.Value = 0
        oCommand.ControlString = ""
        ' Enqueue and Set happen under the same lock DoCommands uses to read Count and Dequeue, so
        ' the worker never sees a half-updated queue.
        Dim SyncObj As Object = oSwitchbotCollection.SyncRoot
        SyncLock SyncObj
            oSwitchbotCollection.Enqueue(oCommand)
            oSwitchbotQueueWaiting.Set()
        End SyncLock
        ' Retries webhook setup on every tick while none exists and a webhook setting is present,
        ' so a setting entered after activation is picked up without a restart.
        If oWebhook Is Nothing AndAlso gSwitchbotWebhook <> "" Then
            SetupWebhook()
        End If
    End Sub
    ''' <summary>
    ''' Signed GET for a relative endpoint such as devices or devices/&lt;id&gt;/status. It never
    ''' throws. The result is the reply body, or an empty string when the limit flag is set, when
    ''' the request fails, or when SwitchbotRequest returned Nothing and the call on it throws.
    ''' Callers treat an empty string as no data, as ProcessReceivedData does.
    ''' </summary>
    Function SwitchbotGet(sEndpoint As String) As String
        If gRequestLimit Then
            Return ""
        End If
        Dim sResponse As String = ""
        Try
            Dim webRequest As HttpWebRequest
            Dim webResponse As HttpWebResponse
            ' Counted before sending, so failed requests also count toward the day's total.
            gRequestCount += 1
            webRequest = SwitchbotRequest(sEndpoint)
            webResponse = CType(webRequest.GetResponse, HttpWebResponse)
            Using rdr As New StreamReader(webResponse.GetResponseStream)
                sResponse = rdr.ReadToEnd()
            End Using
            ' The server reports the limit in the body text, so the exact phrase is matched. Once
            ' it is found, all later GETs and commands are refused until the day changes. The body
            ' is still returned to the caller.
            If sResponse.Contains("Requests reached the daily limit") Then
                gRequestLimit = True
                hsCommon.hsWritelog(PLUGIN_NAME, "Switchbot poll daily limit reached with " & gRequestCount.ToString & " requests.")
            End If
            hsCommon.hsWritelog("branelorMQTT Debug", "SwitchbotGet for " & sEndpoint & " returns " & sResponse)
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "SwitchbotGet " & sEndpoint, ex)
        End Try
        Return sResponse
    End Function


    ''' <summary>
    ''' Reuses the signed-request builder for a JSON POST with caller-supplied headers. It returns
    ''' the reply body, a string starting with a tilde that holds the error message when reading the
    ''' reply fails, or an empty string when writing the body fails. It neither checks nor counts
    ''' against the daily limit.
    ''' </summary>
    Function SwitchbotPOST(sEndpoint As String, sData As String, arrHeader As String()) As String

        Dim webRequest As HttpWebRequest
        webRequest = SwitchbotRequest(sEndpoint)
        ' Clearing drops the Authorization, sign, t and nonce headers that SwitchbotRequest added.
        ' A caller that needs a signed call must pass them again in arrHeader, each in Name: value
        ' form.
        webRequest.Headers.Clear()
        If arrHeader IsNot Nothing Then
            For Each s As String In arrHeader
                webRequest.Headers.Add(s)
            Next
        End If
        webRequest.Method = "POST"
        webRequest.ContentType = "application/json"

        ' Write the request data
        Dim byteData As Byte() = Encoding.UTF8.GetBytes(sData)
        ' ContentLength is the UTF-8 byte count, not the character count, so non-ASCII text in
        ' sData is sized correctly.
        webRequest.ContentLength = byteData.Length
        webRequest.Timeout = 10000
        Dim sRes As String = ""
        Dim sResult As String = ""
        Dim webResponse As HttpWebResponse = Nothing
        Dim requestStream As Stream = Nothing
        Try
            requestStream = webRequest.GetRequestStream()
            requestStream.Write(byteData, 0, byteData.Length)
        Catch ex As Exception
            sRes = ex.Message
            hsCommon.hsWritelogEx("branelorMQTT Debug", "Switchbot Command Error", ex)
        Finally
            If requestStream IsNot Nothing Then
                requestStream.Close()
            End If
        End Try
        ' The reply is read only if the body was written. sRes carries the first error, so the
        ' second stage is skipped after a write failure.
        If sRes = "" Then
            Try
                webResponse = CType(webRequest.GetResponse, HttpWebResponse)

                Using rdr As New StreamReader(webResponse.GetResponseStream)
                    sResult = rdr.ReadToEnd()
                End Using
            Catch ex As Exception
                sRes = ex.Message
                ' The leading tilde lets a caller tell a transport error from a server reply,
                ' since a JSON reply starts with a brace.
                sResult = "~" & sRes
                hsCommon.hsWritelogEx("branelorMQTT Debug", "Switchbot Post 2", ex)
            Finally
                If webResponse IsNot Nothing Then
                    webResponse.Close()
                    webResponse.Dispose()
                End If
            End Try

        End If
        Console.WriteLine("Switchbot Webhook setup request response " & sResult)
        hsCommon.hsWritelog("branelorMQTT Debug", "Switchbot Webhook setup request response " & sResult)
        Return sResult


    End Function

    Private Sub SetupWebhook()
    End Sub

    Private Sub DeleteWebhook()
    End Sub
    ''' <summary>
    ''' Entry point for commands from HomeSeer controls. sSource must be a key of
    ''' MQTTReceiveDictionary, the feature's receive topic. The command is only queued here and sent
    ''' later by DoCommands on the worker thread, so the caller never waits on the network. Once the
    ''' daily limit flag is set, commands are dropped with a log entry.
    ''' </summary>
    Public Sub SendSwitchbotCommand(sSource As String, nValue As Double, sControlString As String)
        If gRequestLimit Then
            hsCommon.hsWritelog(PLUGIN_NAME, "Unable to send Switchbot request for " & sSource & " due to daily request limit having been exceeded")
            Return
        End If
        ' Counted when the command is queued, not when the POST is made.
        gRequestCount += 1
        Dim oCommand As New strSwitchbotCommand
        oCommand.Source = sSource
        oCommand.Value = nValue
        oCommand.ControlString = sControlString
        ' Same locking rule as the poll marker in SwitchbotPoll: enqueue and signal together under
        ' SyncRoot.
        Dim SyncObj As Object = oSwitchbotCollection.SyncRoot
        SyncLock SyncObj
            oSwitchbotCollection.Enqueue(oCommand)
            oSwitchbotQueueWaiting.Set()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Worker loop on a thread-pool thread: it drains everything queued, then blocks until
    ''' SwitchbotPoll or SendSwitchbotCommand signals more. It ends once gShutdown is set or the
    ''' timer is disabled. The Enabled test before WaitOne keeps it from blocking when polling has
    ''' already been turned off.
    ''' </summary>
    Private Sub SwitchbotCommand()
        While (Not (gShutdown) And (SwitchbotTimer.Enabled))
            DoCommands()
            If Not (gShutdown) And (SwitchbotTimer.Enabled) Then
                oSwitchbotQueueWaiting.WaitOne()
            End If
        End While
    End Sub
    ''' <summary>
    ''' Handles queued commands one at a time, in FIFO order. An empty Source runs a full status
    ''' poll. Any other Source is turned into JSON from the feature's template and POSTed to
    ''' devices/&lt;id&gt;/commands, and a successful reply updates the related features. Count is
    ''' read again after each item, so items queued during processing are handled in the same call.
    ''' </summary>
    Private Sub DoCommands()
        Dim i As Integer
        Try
            Dim SyncObj As Object = oSwitchbotCollection.SyncRoot
            ' The count is taken under the lock, but items are dequeued one by one later; new
            ' items added in between are picked up by the count taken after each item.
            SyncLock SyncObj
                i = oSwitchbotCollection.Count
            End SyncLock
            ' The loop also stops part-way through the queue on shutdown or when the timer is
            ' disabled; any remaining items stay queued.
            While (i > 0) AndAlso (Not gShutdown) AndAlso SwitchbotTimer.Enabled
                Try
                    Dim oCommand As strSwitchbotCommand
                    SyncLock SyncObj
                        ' The boxed structure is unboxed with CType; only strSwitchbotCommand
                        ' values are ever enqueued in this class.
                        oCommand = CType(oSwitchbotCollection.Dequeue, strSwitchbotCommand)
                    End SyncLock
                    Dim sSource As String = oCommand.Source
                    Dim nValue As Double = oCommand.Value
                    Dim sControlString As String = oCommand.ControlString
                    ' Poll pass. A StatusCode of 100 from the device list is the only one taken as
                    ' a valid list; with any other code the poll does nothing.
                    If sSource = "" Then
                        SwitchbotPollBusy = True
                        Dim arrReport As String() = Nothing
                        Dim arrParse As String() = Nothing

                        If oSwitchbotData.Body IsNot Nothing Then
                            If oSwitchbotData.StatusCode = 100 Then
                                For Each oSwitchbotDevice As SwitchbotDevice In oSwitchbotData.Body.DeviceList
                                    ' Hubs are skipped, so a poll costs one request per non-hub
                                    ' device, which is what the interval in SwitchbotPoll is
                                    ' scaled for.
                                    If Not oSwitchbotDevice.DeviceType.StartsWith("Hub") Then
                                        Dim sDeviceType As String = ""
                                        ' An empty reply (limit reached or failed request) still
                                        ' reaches ProcessReceivedData, which ignores it. The
                                        ' poll's empty sSource also means ProcessReceivedData
                                        ' looks up an empty key for its Bot status-control
                                        ' rebuild.
                                        Dim sDeviceStatus As String = SwitchbotGet("devices/" & oSwitchbotDevice.DeviceId & "/status")
                                        ProcessReceivedData(sDeviceStatus, oSwitchbotDevice.DeviceType, sSource)
                                    End If
                                Next
                            End If

                        End If
                        SwitchbotPollBusy = False
                    Else
                        Dim webRequest As HttpWebRequest
                        Dim webResponse As HttpWebResponse = Nothing
                        Dim requestStream As Stream = Nothing
                        Dim sRes As String = ""
                        Dim sResult As String = ""
                        Dim oReport As New MqttReport
                        Dim sMessage As String = ""
                        If Not MQTTReceiveDictionary.TryGetValue(sSource, oReport) Then
                            hsCommon.hsWritelog("branelorMQTT Debug", "Switchbot Command source not recognized: " & sSource)
                            Return
                        End If
                        ' Source has the form Switchbot/<deviceId>/<model>:<attribute>, so index 1
                        ' is the device id and index 2 is model:attribute. For
                        ' Switchbot/ABC/IR:LivingTV, DeviceId is ABC and arrDeviceType becomes IR
                        ' and LivingTV.
                        Dim arrSource As String() = oReport.Source.Split(CChar("/"))
                        Dim DeviceId As String = arrSource(1)
                        Dim sURL As String = "devices/" & DeviceId & "/commands"
                        Dim sTemplate As String = oReport.Template
                        ' To handle IR, DeviceType is arbitrarily "IR".
                        Dim arrDeviceType As String() = arrSource(2).Split(CChar(":"))
                        If arrDeviceType(0) = "IR" Then 'Special handling due to convolution of Switchbot API
                            Dim IRType As String = ""
                            ' The remote type is not part of the topic, so it is looked up by
                            ' device id in the cached infrared remote list. A remote added after
                            ' the last activation is not found, and its command is dropped with a
                            ' log entry.
                            For Each RemoteType As SwitchbotinfraredRemoteList In oSwitchbotData.Body.InfraredRemoteList
                                If DeviceId = RemoteType.DeviceId Then
                                    IRType = RemoteType.RemoteType
                                    Exit For
                                End If
                            Next
                            If IRType = "" Then
                                hsCommon.hsWritelog(PLUGIN_NAME, "Unable to deliver Switchbot IR " & oReport.Source & " because IR DeviceId not found")
                                Return
                            ElseIf IRType = "Others" Then
                                'button type command, value is pointing to a status control label
                                Dim sc As StatusControl = hs.GetStatusControlForValue(oReport.Ref, nValue)
                                sTemplate = "{""commandType"":""customize"",""command"":""" & sc.Label & """,""parameter"":""default""}"
                            ElseIf IRType = "Air Conditioner" Then
                                hsCommon.hsWritelog(PLUGIN_NAME, "Unable to deliver Switchbot IR for Air Conditioner " & oReport.Source & " because Air Conditioner IR not implemented")
                                Return
                            ElseIf arrDeviceType(1) = "SetChannel" Then
                                If oReport.StatusType = StatusTypes.Number Then
                                    ' Replacing the bare $$CONTROL keeps its colon, so the
                                    ' placeholder becomes $$VALUE:, which the next step fills with
                                    ' the numeric value.
                                    sTemplate = Replace(sTemplate, "$$CONTROL", "$$VALUE")
                                End If
                            End If
                            ' To handle press button on bot, deliver -1 to reset the state of the press button
                        ElseIf arrDeviceType(0) = "Bot" Then
                            ' Only a Bot whose VGP list holds press gets the reset value; that is
                            ' the press-mode layout built by ParseDeviceList and
                            ' ProcessReceivedData.
                            If oReport.GetVGP.ContainsKey("press") Then
                                hs.UpdateFeatureValueByRef(oReport.Ref, -1)
                            End If

                        End If

                        ' Value substitution runs before the control lookup. nValue.ToString
                        ' follows the current culture, so a fractional value is written with the
                        ' system decimal separator.
                        Dim sMQTTValue As String = Replace(sTemplate, "$$VALUE:", nValue.ToString)


                        'Replace $$CONTROL before ExpandedPayload
                        If InStr(oReport.Template, "$$CONTROL:") > 0 Then
                            ' The value is converted to an integer and matched against each VGP
                            ' item's HSValue, and the key of the first match replaces $$CONTROL:.
                            ' For a Plug power feature, value 1 matches On, so turn$$CONTROL:
                            ' becomes turnOn.
                            Dim nControlIndex As Integer = CInt(nValue)
                            Dim dicControl As Dictionary(Of String, VGPItem) = oReport.GetVGP
                            Dim bFound As Boolean = False
                            For Each kvpControl As KeyValuePair(Of String, VGPItem) In dicControl
                                If kvpControl.Value.HSValue = nControlIndex Then
                                    sMQTTValue = Replace(sMQTTValue, "$$CONTROL:", kvpControl.Key)
                                    bFound = True
                                    Exit For
                                End If
                            Next
                            ' For an IR feature with no matching list entry, the HomeSeer value is
                            ' simply set to the requested value and no request is sent.
                            If Not bFound AndAlso arrDeviceType(0) = "IR" Then
                                hs.UpdateFeatureValueByRef(oReport.Ref, nValue)
                                Return
                            End If
                        End If

                        ' Values are already substituted at this point. Template expressions set
                        ' by UpdateSwitchbotFeature, such as CASE, ROUND and RGBDEC, are left for
                        ' ExpandedPayload, together with ControlString from the queued command.
                        sMQTTValue = ExpandedPayload(sMQTTValue, oReport, "", 0, sControlString)
                        Dim BytesBin As Byte() = System.Text.Encoding.UTF8.GetBytes(sMQTTValue)
                        Dim bRes As Boolean = True
                        Dim attempt As Integer = 0
                        sRes = ""
                        ' SwitchbotRequest supplies the signed headers and sets the method to GET,
                        ' which is switched to POST here. The body length is the UTF-8 byte count
                        ' of the expanded JSON.
                        webRequest = SwitchbotRequest(sURL)
                        webRequest.Method = "POST"
                        webRequest.ContentType = "application/json"
                        webRequest.ContentLength = BytesBin.Length
                        webRequest.Timeout = 10000

                        bRes = False
                        Try
                            requestStream = webRequest.GetRequestStream()
                            requestStream.Write(BytesBin, 0, BytesBin.Length)
                        Catch ex As Exception
                            sRes = ex.Message
                            hsCommon.hsWritelogEx("branelorMQTT Debug", "Switchbot Command Error", ex)
                        Finally
                            If requestStream IsNot Nothing Then
                                requestStream.Close()
                            End If
                        End Try
                        ' Same two-stage pattern as SwitchbotPOST: the reply is read only when the
                        ' body was written. Any failure leaves sResult empty, and the success test
                        ' below then fails.
                        If sRes = "" Then
                            Try
                                webResponse = CType(webRequest.GetResponse, HttpWebResponse)

                                Using rdr As New StreamReader(webResponse.GetResponseStream)
                                    sResult = rdr.ReadToEnd()
                                End Using
                            Catch ex As Exception
                                sRes = ex.Message
                                hsCommon.hsWritelogEx("branelorMQTT Debug", "Switchbot Command 2", ex)
                            Finally
                                If webResponse IsNot Nothing Then
                                    webResponse.Close()
                                    webResponse.Dispose()
                                End If
                            End Try

                        End If
                        Console.WriteLine("Switchbot command response to " & sMQTTValue & " is " & sResult)
                        hsCommon.hsWritelog("branelorMQTT Debug", "Switchbot command response to " & sMQTTValue & " is " & sResult)
                        ' Success depends only on the reply's message field equalling success
                        ' after trimming. Any other outcome is logged as an error and changes no
                        ' feature.
                        sMessage = hsCommon.GetJSONItem("message", sResult)
                        sMessage = sMessage.Trim
                        Dim bStatusCode As Boolean = sMessage = "success"

                        If bStatusCode Then
                            'command succeeded. Read the values from the response and report them.
                            Dim arrSource2 As String() = sSource.Split(CChar(":"))
                            Dim sSourcePrefix As String = arrSource2(0) & ":"
                            Dim arrReportType As String() = arrSource(2).Split(CChar(":"))
                            Dim sReportType As String = arrReportType(0)
                            Dim arrAttributes As String() = Nothing
                            Dim arrValues As String() = Nothing
                            If sReportType = "Bot" Then
                                Dim oResults As SwitchbotBotStatus
                                oResults = hsCommon.ToClass(Of SwitchbotBotStatus)(sResult, Nothing)
                                ' The command reply carries the device's new status in
                                ' Body.Items(0). Its power, online and battery values are pushed
                                ' to the matching features without waiting for the next poll. When
                                ' StatusCode is 100, the reply must hold at least one item.
                                If oResults.StatusCode = 100 Then
                                    arrAttributes = {"power", "online", "battery"}
                                    arrValues = {oResults.Body.Items(0).Status.Power, oResults.Body.Items(0).Status.Online, oResults.Body.Items(0).Status.Battery.ToString}
                                    Dim nAttributes As Integer = arrAttributes.Length - 1
                                    For j As Integer = 0 To nAttributes
                                        Dim sAttribute As String = arrAttributes(j)
                                        Dim sValue As String = arrValues(j)
                                        Dim oInComing As New MqttReport
                                        ' Attributes with no entry in MQTTReceiveDictionary are
                                        ' skipped. Each report that is found is marked dirty with
                                        ' the new payload before SetDeviceValueString applies it.
                                        If MQTTReceiveDictionary.TryGetValue(sSourcePrefix & sAttribute, oInComing) Then
                                            With oInComing
                                                .Payload = sValue
                                                .LastDate = Now()
                                                .IsDirty = True
                                            End With
                                            SetDeviceValueString(oInComing)
                                        End If
                                    Next
                                End If
                            ElseIf sReportType = "Blind Tilt" Then
                                Dim oResults As SwitchbotBlindTiltStatus
                                oResults = hsCommon.ToClass(Of SwitchbotBlindTiltStatus)(sResult, Nothing)
                                ' Same pattern for Blind Tilt, with nine attributes. The two
                                ' arrays are paired by index, so a new attribute must be added at
                                ' the same position in both.
                                If oResults.StatusCode = 100 Then
                                    arrAttributes = {"isStuck", "deviceChain", "calibrate", "connectAllow", "power", "slidePosition", "battery", "runStatus", "orientation"}
                                    arrValues = {oResults.Body.Items(0).Status.IsStuck.ToString, oResults.Body.Items(0).Status.DeviceChain, oResults.Body.Items(0).Status.IsCalibrate.ToString, oResults.Body.Items(0).Status.ConnectAllow.ToString, oResults.Body.Items(0).Status.Power, oResults.Body.Items(0).Status.Position.ToString, oResults.Body.Items(0).Status.Battery.ToString, oResults.Body.Items(0).Status.RunStatus, oResults.Body.Items(0).Status.Direction}
                                    Dim nAttributes As Integer = arrAttributes.Length - 1
                                    For j As Integer = 0 To nAttributes
                                        Dim sAttribute As String = arrAttributes(j)
                                        Dim sValue As String = arrValues(j)
                                        Dim oInComing As New MqttReport
                                        If MQTTReceiveDictionary.TryGetValue(sSourcePrefix & sAttribute, oInComing) Then
                                            With oInComing
                                                .Payload = sValue
                                                .LastDate = Now()
                                                .IsDirty = True
                                                ' Unlike the Bot branch, only reports with Accept
                                                ' set are passed to SetDeviceValueString; the others
                                                ' are updated in the dictionary only.
                                                If .Accept Then
                                                    SetDeviceValueString(oInComing)
                                                End If
                                            End With
                                        End If
                                    Next
                                End If
                            ElseIf sReportType = "IR" Then
                                'No report. Set value as desired
                                hs.UpdateFeatureValueByRef(oReport.Ref, nValue)

                            End If
                            ' i is the queue count read before this item was dequeued, so the
                            ' logged depth includes the command itself.
                            hsCommon.hsWritelog("branelorMQTT Debug", "Switchbot Success Response on Command " & sURL & " " & nValue.ToString & " with queue depth " & i.ToString)
                        Else
                            hsCommon.hsWritelog("branelorMQTT Debug", "Switchbot Error Response on Command " & sURL & " " & nValue.ToString & " with queue depth " & i.ToString & " is " & sMessage)
                        End If

                    End If
                    ' Reading Count again here lets commands queued during this item's network
                    ' calls be handled in the same DoCommands call.
                    SyncObj = oSwitchbotCollection.SyncRoot
                    SyncLock SyncObj
                        i = oSwitchbotCollection.Count
                    End SyncLock
                Catch ex As Exception
                    ' An exception while handling one item discards everything still queued,
                    ' including polls and user commands, and ends this pass. The worker in
                    ' SwitchbotCommand then waits for the next Set.
                    SyncLock SyncObj
                        oSwitchbotCollection.Clear()
                    End SyncLock
                    i = 0
                    SwitchbotPollBusy = False
                End Try
            End While
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SwitchbotCommand Thread", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Turns one status JSON reply into feature updates. sModel picks the reply class and the
    ''' ordered attribute and value pairs. Each pair is written to the feature keyed
    ''' Switchbot/&lt;deviceId&gt;/&lt;model&gt;:&lt;attribute&gt;, the same key format
    ''' ParseDeviceList creates. Models with no branch, or branches that set no device id, end
    ''' without updates.
    ''' </summary>
    Public Sub ProcessReceivedData(sJSON As String, sModel As String, sSource As String)
        'called from the poll as well as after a response to an interactive command
        If sJSON = "" Then
            ' An empty reply comes from SwitchbotGet when the limit is reached or the request
            ' failed; it is ignored rather than parsed.
            Return
        End If
        Dim arrItems As String() = Nothing
        Dim arrValues As String() = Nothing
        Dim sDeviceId As String = ""
        ' Case labels must match DeviceType exactly as the device list reports it; the poll passes
        ' that value straight through as sModel.
        Select Case sModel
            Case "Hub Mini"
                Dim oIncoming As SwitchbotDevice
                ' The Hub Mini reply is parsed but sets no device id, so the check after the
                ' Select ends the method without updates.
                oIncoming = hsCommon.ToClass(Of SwitchbotDevice)(sJSON, Nothing)
            Case "Bot"
                Dim oIncoming As SwitchbotBot
                oIncoming = hsCommon.ToClass(Of SwitchbotBot)(sJSON, Nothing)
                arrItems = {"power", "battery", "online"}
                ' online is always reported as on, because a status reply was received at all.
                ' arrItems and arrValues are paired by index.
                arrValues = {oIncoming.Body.Power, oIncoming.Body.Battery.ToString, "on"}
                sDeviceId = oIncoming.Body.DeviceId
                Dim oReport As New MqttReport
                ' Runs only when sSource names an existing report. The poll passes an empty
                ' string, so this status-control rebuild happens only for callers that pass the
                ' Bot's feature key.
                If MQTTReceiveDictionary.TryGetValue(sSource, oReport) Then
                    'does the existing status selection have the right number of keys for the device mode?
                    Dim ReportVGPCount As Integer = oReport.GetVGP.Count
                    ' AndAlso binds tighter than OrElse, so this reads as (pressMode and not one
                    ' list item) or (switchMode and not two items). A Bot moved from switch mode
                    ' to press mode has its two-item close and open list replaced by the single
                    ' press item.
                    If oIncoming.Body.DeviceMode = "pressMode" AndAlso (ReportVGPCount <> 1) OrElse
                     oIncoming.Body.DeviceMode = "switchMode" AndAlso ReportVGPCount <> 2 Then
                        ' Old controls, graphics and VGP items are all cleared before new ones are
                        ' added, so values and labels never mix the two layouts.
                        hs.ClearStatusControlsByRef(oReport.Ref)
                        hs.ClearStatusGraphicsByRef(oReport.Ref)
                        oReport.ClearVGP
                        Dim arrItems7 As String()
                        Dim arrIcons7 As String()
                        Dim arrControlUses As EControlUse()

                        If oIncoming.Body.DeviceMode = "pressMode" Then
                            arrItems7 = {"press"}
                            arrIcons7 = {"unknown.gif"}
                            arrControlUses = {EControlUse.On}
                        Else
                            arrItems7 = {"close", "open"}
                            arrIcons7 = {"off.gif", "on.gif"}
                            arrControlUses = {EControlUse.Off, EControlUse.On}
                        End If
                        Dim nAttributes7 As Integer = arrItems7.Length - 1
                        For i = 0 To nAttributes7
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems7(i)
                            ' Values follow list order: press is 0, or close is 0 and open is 1.
                            ' The status control's TargetValue and the graphic use the same
                            ' number, so control, status text and icon stay in step.
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems7(i)
                            oVgpItem.HSStatus = arrItems7(i)
                            oReport.AddVGP(oVgpItem)
                            Dim scToAdd = New StatusControl(EControlType.Button) With {
                                .ControlUse = arrControlUses(i),
                                .IsRange = False,
                                .TargetValue = CDbl(i),
                                .Label = arrItems7(i)
                            }
                            hs.AddStatusControlToFeature(oReport.Ref, scToAdd)
                            hs.AddStatusGraphicToFeature(oReport.Ref, New StatusGraphic(sGraphicPath & arrIcons7(i), CDbl(i), arrItems7(i)))
                        Next
                    End If
                End If
            Case "Curtain"
                Dim oIncoming As SwitchbotCurtain
                oIncoming = hsCommon.ToClass(Of SwitchbotCurtain)(sJSON, Nothing)
                sDeviceId = oIncoming.Body.DeviceId
                arrItems = {"moving", "group", "slidePosition", "calibrate", "battery"}
                arrValues = {oIncoming.Body.Moving.ToString, oIncoming.Body.Group.ToString, oIncoming.Body.SlidePosition, oIncoming.Body.Calibrate.ToString, oIncoming.Body.Battery.ToString}
            Case "Meter", "Meter Plus"
                Dim oIncoming As SwitchbotMeter
                oIncoming = hsCommon.ToClass(Of SwitchbotMeter)(sJSON, Nothing)
                sDeviceId = oIncoming.Body.DeviceId
                arrItems = {"temperature", "humidity", "battery"}
                arrValues = {oIncoming.Body.Temperature.ToString, oIncoming.Body.Humidity.ToString, oIncoming.Body.Battery.ToString}
            Case "Lock"
                Dim oIncoming As SwitchbotLock
                oIncoming = hsCommon.ToClass(Of SwitchbotLock)(sJSON, Nothing)
                sDeviceId = oIncoming.Body.DeviceId
                arrItems = {"doorState", "lockState", "calibrate", "battery"}
                arrValues = {oIncoming.Body.doorState, oIncoming.Body.LockState, oIncoming.Body.Calibrate, oIncoming.Body.Battery.ToString}
            ' Keypads and cameras return before any parsing, so their replies produce no updates.
            Case "Keypad"    'untested
                Return
            Case "Keypad Touch"    'untested
                Return

            Case "Indoor Cam", "Pan/Tilt Cam", "Pan/Tilt Cam 2K"
                Return
            Case "Motion Sensor"
                Dim oIncoming As SwitchbotMotionSensor
                oIncoming = hsCommon.ToClass(Of SwitchbotMotionSensor)(sJSON, Nothing)
                sDeviceId = oIncoming.Body.DeviceId
                arrItems = {"moveDetected", "brightness", "battery"}
                arrValues = {oIncoming.Body.MoveDetected.ToString, oIncoming.Body.Brightness, oIncoming.Body.Battery.ToString}
            Case "Contact Sensor"
                Dim oIncoming As SwitchbotContactSensor
                oIncoming = hsCommon.ToClass(Of SwitchbotContactSensor)(sJSON, Nothing)
                sDeviceId = oIncoming.Body.DeviceId
                arrItems = {"moveDetected", "openState", "brightness", "battery"}
                arrValues = {oIncoming.Body.MoveDetected.ToString, oIncoming.Body.OpenState, oIncoming.Body.Brightness, oIncoming.Body.Battery.ToString}
            Case "Ceiling Light", "Ceiling Light Pro"
                Dim oIncoming As SwitchbotCeilingLight
                oIncoming = hsCommon.ToClass(Of SwitchbotCeilingLight)(sJSON, Nothing)
                sDeviceId = oIncoming.Body.DeviceId
                arrItems = {"power", "brightness", "colorTemperature"}
                arrValues = {oIncoming.Body.Power, oIncoming.Body.Brightness.ToString, oIncoming.Body.ColorTemperature.ToString}
            Case "Plug Mini (US)", "Plug Mini (JP)"
                Dim oIncoming As SwitchbotPlugMini
                oIncoming = hsCommon.ToClass(Of SwitchbotPlugMini)(sJSON, Nothing)
                sDeviceId = oIncoming.Body.DeviceId
                arrItems = {"voltage", "weight", "electricityOfDay", "electricCurrent"}
                arrValues = {oIncoming.Body.Voltage.ToString, oIncoming.Body.Weight.ToString, oIncoming.Body.ElectricityOfDay.ToString, oIncoming.Body.ElectricCurrent.ToString}
            Case "Plug"
                Dim oIncoming As SwitchbotPlug
                oIncoming = hsCommon.ToClass(Of SwitchbotPlug)(sJSON, Nothing)
                sDeviceId = oIncoming.Body.DeviceId
                arrItems = {"power"}
                arrValues = {oIncoming.Body.Power.ToString}
            Case "Strip Light"
                Dim oIncoming As SwitchbotStripLight
                oIncoming = hsCommon.ToClass(Of SwitchbotStripLight)(sJSON, Nothing)
                sDeviceId = oIncoming.Body.DeviceId
                arrItems = {"power", "brightness", "color"}
                arrValues = {oIncoming.Body.Power, oIncoming.Body.Brightness.ToString, oIncoming.Body.Color}
            Case "Color Bulb"
                Dim oIncoming As SwitchbotColorBulb
                oIncoming = hsCommon.ToClass(Of SwitchbotColorBulb)(sJSON, Nothing)
                sDeviceId = oIncoming.Body.DeviceId
                arrItems = {"power", "brightness", "color", "colorTemperature"}
                arrValues = {oIncoming.Body.Power, oIncoming.Body.Brightness.ToString, oIncoming.Body.Color, oIncoming.Body.ColorTemperature.ToString}
            Case "Robot Vacuum Cleaner S1", "Robot Vacuum Cleaner S1 Plus"
                Dim oIncoming As SwitchbotVacuumCleaner
                oIncoming = hsCommon.ToClass(Of SwitchbotVacuumCleaner)(sJSON, Nothing)
                sDeviceId = oIncoming.Body.DeviceId
                arrItems = {"workingStatus", "onlineStatus", "battery"}
                arrValues = {oIncoming.Body.WorkingStatus, oIncoming.Body.OnlineStatus, oIncoming.Body.Battery.ToString}
            Case "Humidifier"
                Dim oIncoming As SwitchbotHumidifier
                oIncoming = hsCommon.ToClass(Of SwitchbotHumidifier)(sJSON, Nothing)
                sDeviceId = oIncoming.Body.DeviceId
                arrItems = {"power", "temperature", "humidity", "nebulizationEfficiency", "auto", "childLock", "sound", "lackWater"}
                arrValues = {oIncoming.Body.Power, oIncoming.Body.Temperature.ToString, oIncoming.Body.Humidity.ToString, oIncoming.Body.NebulizationEfficiency.ToString,
                             oIncoming.Body.Auto.ToString, oIncoming.Body.ChildLock.ToString, oIncoming.Body.Sound.ToString, oIncoming.Body.LackWater.ToString}
            Case "Blind Tilt"
                Dim oIncoming As SwitchbotBlindTilt
                oIncoming = hsCommon.ToClass(Of SwitchbotBlindTilt)(sJSON, Nothing)
                sDeviceId = oIncoming.Body.DeviceId
                arrItems = {"calibrate", "group", "moving", "direction", "slidePosition", "battery"}
                arrValues = {oIncoming.Body.Calibrate.ToString, oIncoming.Body.Group.ToString, oIncoming.Body.Moving.ToString, oIncoming.Body.Direction, oIncoming.Body.SlidePosition.ToString, oIncoming.Body.Battery.ToString}
        End Select
        ' Covers models without a branch, where arrItems is still Nothing, and models such as Hub
        ' Mini that never set a device id.
        If sDeviceId = "" Then
            Return
        End If
        Dim nAttributes As Integer = arrItems.Length - 1
        For i = 0 To nAttributes
            Dim sAttribute As String = arrItems(i)
            Dim sValue As String = arrValues(i)
            ' A Meter with id ABC yields Switchbot/ABC/Meter:temperature. Attributes whose topic
            ' was never created are skipped by the lookup.
            Dim sMQTTReceiveKey As String = "Switchbot/" & sDeviceId & "/" & sModel & ":" & sAttribute
            Dim oReport As New MqttReport
            If MQTTReceiveDictionary.TryGetValue(sMQTTReceiveKey, oReport) Then
                With oReport
                    .LastDate = Now()
                    .IsDirty = True
                    .Payload = sValue
                End With
                ' Payload and time are stored even for reports that are not accepted, but only
                ' accepted reports reach SetDeviceValueString.
                If oReport.Accept Then
                    SetDeviceValueString(oReport)
                End If
            End If
        Next


    End Sub
    ''' <summary>
    ''' Builds a signed GET for SWITCHBOTURL plus sEndpoint. If any step throws, for example on an
    ''' invalid URI, it logs and returns Nothing. Every request is signed afresh because the
    ''' signature covers the current time.
    ''' </summary>
    Private Function SwitchbotRequest(sEndpoint As String) As HttpWebRequest
        Dim webRequest As HttpWebRequest
        'set timestamp
        Try
            ' Whole milliseconds since the Unix epoch in UTC. The same string goes into the
            ' signature and into the t header, so both must come from this one value.
            Dim t As String = CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalMilliseconds).ToString
            ' declare empty string as nonce
            Dim nonce As String = ""
            ' The signed text is the token, the timestamp and the nonce joined without separators;
            ' with the empty nonce it is the token followed by the timestamp digits.
            Dim stringToSign As String = gSwitchbotToken & t & nonce
            Dim oEncoding As UTF8Encoding = New UTF8Encoding()
            Dim secretkeyBytes As Byte() = oEncoding.GetBytes(gSwitchbotSecret)
            Dim inputMessageBytes As Byte() = oEncoding.GetBytes(stringToSign)
            Dim sign As String
            ' HMAC-SHA256 keyed with the UTF-8 bytes of the secret; the 32-byte digest is
            ' Base64-encoded to form the sign header.
            Using hmac As HMACSHA256 = New HMACSHA256(secretkeyBytes)
                Dim hashmessage As Byte() = hmac.ComputeHash(inputMessageBytes)
                ' Convert base64 signed string to uppercase
                sign = Convert.ToBase64String(hashmessage).ToUpper()
            End Using
            ' TLS 1.2 is set process-wide through ServicePointManager, so it affects every
            ' HttpWebRequest made afterwards, not just this one.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim sBase As String = SWITCHBOTURL
            Dim sign1 As String = "Authorization: " & gSwitchbotToken
            Dim sign2 As String = "sign: " & sign
            Dim sign3 As String = "t: " & t
            Dim sign4 As String = "nonce: " & nonce
            Dim sFull As String = sBase & sEndpoint
            Dim oUri As New Uri(sFull)
            ' Turning off Expect: 100-continue makes POST bodies go out with the headers instead
            ' of waiting for an interim reply from the server; this setting is also process-wide.
            System.Net.ServicePointManager.Expect100Continue = False
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            webRequest = CType(System.Net.WebRequest.Create(oUri), HttpWebRequest)
            webRequest.Method = "GET"
            ' Headers are added in Name: value form, which WebHeaderCollection.Add parses. The
            ' nonce header is sent even though it is empty, matching the empty nonce in the signed
            ' text.
            webRequest.Headers.Add(sign1)
            webRequest.Headers.Add(sign2)
            webRequest.Headers.Add(sign3)
            webRequest.Headers.Add(sign4) 'nonce is empty
            ' Ten-second limit for the reply; the POST paths set the same value again after
            ' changing the method.
            webRequest.Timeout = 10000
            Return webRequest
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "SwitchbotRequest", ex)
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' The dictionary is rebuilt on each activation. Every model that UpdateSwitchbotFeature looks
    ''' up must be listed here, or the lookup throws KeyNotFoundException; HideShow skips models
    ''' that are not. Models with no attributes get an empty list.
    ''' </summary>
    Private Sub BuildSwitchbotTypeDictionary()
        ' DeviceType is the key. The list holds the attributes of the type and whether each is hidden.
        SwitchbotTypeDictionary = New Dictionary(Of String, List(Of SwitchbotKey))

        ' A model may appear only once in this array, because Dictionary.Add throws on a duplicate
        ' key and activation would stop with an exception.
        Dim arrModels As String() = {"IR", "Hub Mini", "Bot", "Curtain", "Meter", "Meter Plus", "Lock", "Keypad", "Keypad Touch", "Indoor Cam", "Pan/Tilt Cam", "Pan/Tilt Cam 2K",
            "Motion Sensor", "Contact Sensor", "Ceiling Light", "Ceiling Light Pro", "Plug Mini (US)", "Plug Mini (JP)", "Plug",
            "Strip Light", "Color Bulb", "Robot Vacuum Cleaner S1", "Robot Vacuum Cleaner S1 Plus", "Humidifier", "Blind Tilt"}
        For Each sModel In arrModels
            Dim oAttributes As New List(Of SwitchbotKey)
            Select Case sModel
                ' Empty cases still produce an entry with an empty list, so hide lookups for these
                ' models find nothing to hide.
                Case "IR"
                Case "Hub Mini"
                Case "Bot"
                    ' UpdateSwitchbotFeature takes the first key that ends the topic, so no key
                    ' may be a suffix of another key of the same model.
                    oAttributes.Add(New SwitchbotKey With {.Key = "power", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "battery", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "online", .Hide = True})
                Case "Curtain"
                    oAttributes.Add(New SwitchbotKey With {.Key = "slidePosition", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "battery", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "group", .Hide = True})
                    oAttributes.Add(New SwitchbotKey With {.Key = "moving", .Hide = True})
                    oAttributes.Add(New SwitchbotKey With {.Key = "calibrate", .Hide = True}) 'Boolean for completion of calibration.
                Case "Meter", "Meter Plus"
                    oAttributes.Add(New SwitchbotKey With {.Key = "temperature", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "humidity", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "battery", .Hide = False})
                Case "Lock"
                    oAttributes.Add(New SwitchbotKey With {.Key = "lockState", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "doorState", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "calibrate", .Hide = True}) 'Boolean for completion of calibration.
                Case "Keypad"
                Case "Keypad Touch"
                Case "Indoor Cam", "Pan/Tilt Cam", "Pan/Tilt Cam 2K"
                Case "Motion Sensor"
                    oAttributes.Add(New SwitchbotKey With {.Key = "moveDetected", .Hide = False}) 'True or False value
                    oAttributes.Add(New SwitchbotKey With {.Key = "brightness", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "battery", .Hide = False})
                Case "Contact Sensor"
                    oAttributes.Add(New SwitchbotKey With {.Key = "openState", .Hide = False}) 'open, close, and timeOutNotClose
                    oAttributes.Add(New SwitchbotKey With {.Key = "brightness", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "moveDetected", .Hide = False}) 'True or False value
                    oAttributes.Add(New SwitchbotKey With {.Key = "battery", .Hide = False})

                Case "Ceiling Light", "Ceiling Light Pro"
                    oAttributes.Add(New SwitchbotKey With {.Key = "power", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "brightness", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "colorTemperature", .Hide = False})
                Case "Plug Mini (US)", "Plug Mini (JP)"
                    oAttributes.Add(New SwitchbotKey With {.Key = "power", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "voltage", .Hide = False}) 'Report V
                    oAttributes.Add(New SwitchbotKey With {.Key = "weight", .Hide = False}) 'Report W
                    oAttributes.Add(New SwitchbotKey With {.Key = "electricCurrent", .Hide = False}) 'Report A
                    oAttributes.Add(New SwitchbotKey With {.Key = "electricityOfDay", .Hide = False}) 'Report Min
                Case "Plug"
                    oAttributes.Add(New SwitchbotKey With {.Key = "power", .Hide = False})
                Case "Strip Light"
                    oAttributes.Add(New SwitchbotKey With {.Key = "power", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "brightness", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "color", .Hide = False})
                Case "Color Bulb"
                    oAttributes.Add(New SwitchbotKey With {.Key = "power", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "brightness", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "colorTemperature", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "color", .Hide = False})
                Case "Robot Vacuum Cleaner S1", "Robot Vacuum Cleaner S1 Plus"
                    oAttributes.Add(New SwitchbotKey With {.Key = "workingStatus", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "onlineStatus", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "battery", .Hide = False})

                Case "Humidifier"
                    oAttributes.Add(New SwitchbotKey With {.Key = "power", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "temperature", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "humidity", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "lackWater", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "nebulizationEfficiency", .Hide = True})
                    oAttributes.Add(New SwitchbotKey With {.Key = "auto", .Hide = True})
                    oAttributes.Add(New SwitchbotKey With {.Key = "childLock", .Hide = True})
                    oAttributes.Add(New SwitchbotKey With {.Key = "sound", .Hide = True})
                Case "Blind Tilt"
                    oAttributes.Add(New SwitchbotKey With {.Key = "slidePosition", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "battery", .Hide = False})
                    oAttributes.Add(New SwitchbotKey With {.Key = "group", .Hide = True})
                    oAttributes.Add(New SwitchbotKey With {.Key = "master", .Hide = True})
                    oAttributes.Add(New SwitchbotKey With {.Key = "moving", .Hide = True})
                    oAttributes.Add(New SwitchbotKey With {.Key = "direction", .Hide = True})
                    oAttributes.Add(New SwitchbotKey With {.Key = "calibrate", .Hide = True})
                    oAttributes.Add(New SwitchbotKey With {.Key = "isStuck", .Hide = True})
                    oAttributes.Add(New SwitchbotKey With {.Key = "power", .Hide = True})
                    oAttributes.Add(New SwitchbotKey With {.Key = "runStatus", .Hide = True})
                    oAttributes.Add(New SwitchbotKey With {.Key = "orientation", .Hide = True})
                    oAttributes.Add(New SwitchbotKey With {.Key = "deviceChain", .Hide = True})
                    oAttributes.Add(New SwitchbotKey With {.Key = "connectAllow", .Hide = True})
            End Select

            ' Keyed by the model string exactly as DeviceType reports it; the default comparer
            ' makes the match case-sensitive.
            SwitchbotTypeDictionary.Add(sModel, oAttributes)
        Next
    End Sub

    ''' <summary>
    ''' Creates HomeSeer features from the cached device list, first for infrared remotes and then
    ''' for each attribute of every real device. With bUnconditionalCreate False, only topics
    ''' missing from MQTTReceiveDictionary go to UpdateSwitchbotFeature; with True, which HideShow
    ''' uses, every device topic does. A feature that can be controlled gets a set topic formed by
    ''' appending /set to its receive topic; read-only features get an empty one.
    ''' </summary>
    Private Sub ParseDeviceList(bUnconditionalCreate As Boolean)
        If oSwitchbotData.Body Is Nothing Then
            Return
        End If
        ' 100 is the success status of the device list reply. Any other code means no usable list,
        ' so nothing is created.
        If oSwitchbotData.StatusCode <> 100 Then
            Return
        End If
        'Create IR items first.
        Dim sRemoteType As String
        Dim sTopic As String
        Dim sType As String
        Dim sDeviceId As String
        Dim sSetTopic As String
        Dim sDeviceName As String

        ' Each remote gets a list feature of button commands and, for some remote types, extra
        ' numeric stub features under the same set topic.
        For Each oRemote As SwitchbotinfraredRemoteList In oSwitchbotData.Body.InfraredRemoteList
            sRemoteType = oRemote.RemoteType
            sType = sRemoteType
            sDeviceId = oRemote.DeviceId
            sDeviceName = oRemote.DeviceName

            Dim arrValues As New List(Of VGPItem)
            ' Spaces are removed from the remote's name to form the attribute part, so a remote
            ' named Living TV gives Switchbot/<id>/IR:LivingTV.
            sTopic = "Switchbot/" & sDeviceId & "/IR:" & sDeviceName.Replace(" ", "") 'commands will be sent to sTopic & /set
            ' Only the main remote topic is checked. When it exists, the stub topics are not
            ' created again either, and bUnconditionalCreate is not consulted for remotes.
            If Not MQTTReceiveDictionary.ContainsKey(sTopic) Then
                sSetTopic = sTopic & "/set"
                'The first selection list is for simple point and press buttons
                Dim arrStubs As String() = Nothing
                Dim arrSelectionItems As String() = Nothing
                Select Case sRemoteType
                    Case "TV", "IPTV/Streamer", "Set Top Box"
                        arrSelectionItems = {"turnOn", "turnOff", "volumeAdd", "volumeSub", "channelAdd", "channelSub"}
                        arrStubs = {"SetChannel"}
                    Case "DVD"
                        arrSelectionItems = {"turnOn", "turnOff", "setMute", "FastForward", "Rewind", "Next", "Previous", "Pause", "Play", "Stop"}
                    Case "Speaker"
                        arrSelectionItems = {"turnOn", "turnOff", "setMute", "FastForward", "Rewind", "Next", "Previous", "Pause", "Play", "Stop", "volumeAdd", "volumeSub"}
                    Case "Fan"
                        arrSelectionItems = {"turnOn", "turnOff", "swing", "Timer", "lowSpeed", "middleSpeed", "highSpeed"}
                    Case "Light"
                        arrSelectionItems = {"turnOn", "turnOff", "brightnessUp", "brightnessDown"}
                    Case "Air Conditioner"
                        arrSelectionItems = {""}
                        ' Separate numeric values for the air conditioner settings
                        arrStubs = {"temperature", "mode", "fan", "power"}
                    Case "Others"
                        arrSelectionItems = {""}
                    Case Else 'no automatic support
                        arrSelectionItems = {""}
                End Select
                ' Others, Air Conditioner and unknown types use a single empty item as a marker
                ' meaning no button list, so no list feature is created for them.
                If arrSelectionItems(0) <> "" Then
                    arrValues.Clear()
                    'Every command set contains a blank item at value 0.
                    arrValues.Add(New VGPItem With {.MQTTKey = " ", .HSValue = 0, .HSControl = " ", .HSStatus = " "})
                    ' Values start at 1 because value 0 is the blank entry. For a TV, turnOn is 1,
                    ' turnOff 2 and so on up to channelSub at 6, seven entries in all.
                    Dim nAttributes1 As Integer = arrSelectionItems.Length
                    For i1 = 1 To nAttributes1 ' skip 0
                        Dim oVgpItem = New MQTTAppModule.VGPItem
                        oVgpItem.MQTTKey = arrSelectionItems(i1 - 1)
                        oVgpItem.HSValue = i1
                        oVgpItem.HSControl = arrSelectionItems(i1 - 1)
                        oVgpItem.HSStatus = arrSelectionItems(i1 - 1)
                        arrValues.Add(oVgpItem)
                    Next
                    ' The range arguments matter only for Number features or for features without
                    ' a VGP list, so they have no effect on this list feature.
                    UpdateSwitchbotFeature(0, {"eject.png"}, sTopic, StatusTypes.List, sSetTopic, arrValues, -50, 150)
                End If


                If arrStubs IsNot Nothing Then
                    Dim nStubs As Integer = arrStubs.Length - 1
                    For N As Integer = 0 To nStubs
                        ' Stubs share the remote's set topic and receive arrValues. That list
                        ' holds the button entries for a TV-like remote and is empty for an Air
                        ' Conditioner, whose selection item is blank.
                        sTopic = "Switchbot/" & sDeviceId & "/IR:" & arrStubs(N)
                        UpdateSwitchbotFeature(0, {"eject.png"}, sTopic,
                                    StatusTypes.Number, sSetTopic, arrValues, -50, 150)
                    Next
                End If
            End If

        Next
        ' Real devices follow. Each case lists its attribute topics one by one and creates only
        ' those allowed by the check at the top of each block.
        For Each oDevice As SwitchbotDevice In oSwitchbotData.Body.DeviceList
            sType = oDevice.DeviceType
            sDeviceId = oDevice.DeviceId
            Dim arrValues As New List(Of VGPItem)

            ' Models with empty cases (hubs, keypads, cameras) get no features here, and model
            ' names that are not listed are ignored.
            Select Case oDevice.DeviceType
                Case "Hub Mini"
                Case "Bot"
                    ' The Bot's power feature starts with only the press item at value 0;
                    ' ProcessReceivedData can rebuild the list when the reported device mode needs
                    ' two items.
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":power"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = sTopic & "/set"
                        arrValues.Clear()
                        Dim arrItems7 As String() = {"press"}
                        Dim nAttributes7 As Integer = arrItems7.Length - 1
                        For i = 0 To nAttributes7
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems7(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems7(i)
                            oVgpItem.HSStatus = arrItems7(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"unknown.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues, -50, 150)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":battery"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        ' Battery features are Number type with the battery_100 icon, which
                        ' UpdateSwitchbotFeature treats as a marker and replaces with
                        ' BatteryIcons.
                        UpdateSwitchbotFeature(0, {"battery_100.png"}, sTopic, StatusTypes.Number, sSetTopic)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":online"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"off", "on"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"valveclosed.png", "valveopen.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                Case "Curtain"
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":slidePosition"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = sTopic & "/set"
                        ' Slider0 from 0 to 100 matches the setPosition template, which sends the
                        ' slider value as the position.
                        UpdateSwitchbotFeature(0, {"Shades-Partially-Open.png"}, sTopic, StatusTypes.Slider0, sSetTopic, , 0, 100)
                    End If

                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":group"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"False", "True"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"magenta.png", "magenta.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":moving"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"False", "True"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"cyan.png", "cyan.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":calibrate"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"False", "True"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"nostatus.gif", "nostatus.gif"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":battery"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        UpdateSwitchbotFeature(0, {"battery_100.png"}, sTopic, StatusTypes.Number, sSetTopic)
                    End If
                Case "Meter", "Meter Plus"
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":temperature"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        UpdateSwitchbotFeature(0, {"Thermometer-50.png"}, sTopic, StatusTypes.Number, sSetTopic)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":humidity"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        UpdateSwitchbotFeature(0, {"water.gif"}, sTopic, StatusTypes.Number, sSetTopic, , 0, 100)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":battery"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        UpdateSwitchbotFeature(0, {"battery_100.png"}, sTopic, StatusTypes.Number, sSetTopic)
                    End If
                Case "Lock"
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":lockState"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = sTopic & "/set"
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"locked", "unlocked"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"locked.gif", "unlocked.gif"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":doorState"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"close", "open"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"closed.png", "opened.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":calibrate"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"False", "True"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"nostatus.gif", "nostatus.gif"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                Case "Keypad"
                Case "Keypad Touch"
                Case "Indoor Cam", "Pan/Tilt Cam", "Pan/Tilt Cam 2K"
                Case "Motion Sensor"
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":moveDetected"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"False", "True"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"nomotion.gif", "motion.gif"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If

                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":brightness"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"dim", "bright"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"luminance-00.png", "luminance-100.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":battery"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        UpdateSwitchbotFeature(0, {"battery_100.png"}, sTopic, StatusTypes.Number, sSetTopic)
                    End If
                Case "Contact Sensor"
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":openState"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"close", "open", "timeOutNotClose"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"play.png", "end.png", "fastforward.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If

                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":brightness"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"dim", "bright"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"luminance-00.png", "luminance-100.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If

                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":moveDetected"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"False", "True"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"nomotion.gif", "motion.gif"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":battery"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = "" 'ReceiveOnly
                        UpdateSwitchbotFeature(0, {"battery_100.png"}, sTopic, StatusTypes.Number, sSetTopic)
                    End If
                Case "Ceiling Light", "Ceiling Light Pro"
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":power"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = sTopic & "/set"
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"off", "on"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"off.gif", "on.gif"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":brightness"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = sTopic & "/set"
                        ' An empty icon array adds no status graphics for this slider. The range
                        ' starts at 1 here, while Color Bulb brightness starts at 0.
                        UpdateSwitchbotFeature(0, {}, sTopic, StatusTypes.Slider, sSetTopic, , 1, 100)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":colorTemperature" 'color temperature in percent
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = sTopic & "/set"
                        UpdateSwitchbotFeature(0, {"white-warm.png"}, sTopic, StatusTypes.Slider, sSetTopic, , 0, 100)
                    End If
                Case "Plug Mini (US)", "Plug Mini (JP)"
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":power"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"Off", "On"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next

                        sSetTopic = sTopic & "/set"
                        UpdateSwitchbotFeature(0, {"off.gif", "on.gif"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If

                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":voltage"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = "" 'Receive Only
                        UpdateSwitchbotFeature(0, {"electricity.gif"}, sTopic, StatusTypes.Number, sSetTopic, , 0, 250)
                    End If

                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":weight"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = "" 'Receive Only
                        UpdateSwitchbotFeature(0, {"electricity.gif"}, sTopic, StatusTypes.Number, sSetTopic, , 0, 100000)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":electricCurrent"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = "" 'Receive Only
                        UpdateSwitchbotFeature(0, {"electricity.gif"}, sTopic, StatusTypes.Number, sSetTopic, , 0, 500)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":electricityOfDay"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = "" 'Receive Only
                        UpdateSwitchbotFeature(0, {"electricity.gif"}, sTopic, StatusTypes.Number, sSetTopic, , 0, 10000)
                    End If
                Case "Plug"
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":power"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"Off", "On"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        sSetTopic = sTopic & "/set"
                        UpdateSwitchbotFeature(0, {"off.gif", "on.gif"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                Case "Strip Light"
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":power"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = sTopic & "/set"
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"off", "on"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"off.gif", "on.gif"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":brightness"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = sTopic & "/set"
                        UpdateSwitchbotFeature(0, {}, sTopic, StatusTypes.Slider, sSetTopic, , 1, 100)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":color"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = sTopic & "/set"
                        ' ColorPicker has no VGP list and one icon; its value reaches the setColor
                        ' template through RGBDEC.
                        UpdateSwitchbotFeature(0, {"custom-color.png"}, sTopic, StatusTypes.ColorPicker, sSetTopic)
                    End If
                Case "Color Bulb"
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":power"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = sTopic & "/set"
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"off", "on"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"off.gif", "on.gif"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":brightness"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = sTopic & "/set"
                        UpdateSwitchbotFeature(0, {}, sTopic, StatusTypes.Slider, sSetTopic, , 0, 100)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":colorTemperature" 'color temperature
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = sTopic & "/set"
                        UpdateSwitchbotFeature(0, {"white-warm.png"}, sTopic, StatusTypes.Slider0, sSetTopic, , 0, 100)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":color"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = sTopic & "/set"
                        UpdateSwitchbotFeature(0, {"custom-color.png"}, sTopic, StatusTypes.ColorPicker, sSetTopic)
                    End If
                Case "Robot Vacuum Cleaner S1", "Robot Vacuum Cleaner S1 Plus"
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":workingStatus"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = sTopic & "/set"
                        arrValues.Clear()
                        ' The list index is the HomeSeer value, so StandBy is 0 and
                        ' InDustCollecting is 9. Because a set topic is given, choosing an entry
                        ' sends its name as the command.
                        Dim arrItems8 As String() = {"StandBy", "Clearing", "Paused", "GotoChargeBase", "Charging", "ChargeDone", "Dormant", "InTrouble", "InRemoteControl", "InDustCollecting"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"blue.png"}, sTopic, StatusTypes.List, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":onlineStatus" 'readonly
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"offline", "online"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"valveclosed.png", "valveopen.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":battery"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        UpdateSwitchbotFeature(0, {"battery_100.png"}, sTopic, StatusTypes.Number, sSetTopic)
                    End If
                Case "Humidifier"
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":power"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = sTopic & "/set"
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"off", "on"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"off.gif", "on.gif"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":temperature"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        UpdateSwitchbotFeature(0, {"Thermometer-50.png"}, sTopic, StatusTypes.Number, sSetTopic)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":humidity"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        UpdateSwitchbotFeature(0, {"water.gif"}, sTopic, StatusTypes.Number, sSetTopic) 'Percentage
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":nebulizationEfficiency"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        UpdateSwitchbotFeature(0, {"record.png"}, sTopic, StatusTypes.Number, sSetTopic)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":auto"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"False", "True"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"yellow.png", "ok.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":childLock"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"False", "True"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"unlockedmanually.png", "lockedmanually.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":sound"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"False", "True"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"play.png", "pause.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":lackWater"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"False", "True"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"green.png", "water.gif"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                Case "Blind Tilt"
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":slidePosition"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = sTopic & "/set"
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"fullyOpen", "closeUp", "closeDown"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            ' The offset of 3 gives fullyOpen -3, closeUp -2 and closeDown -1,
                            ' keeping the button values below the 0 to 100 range of the position
                            ' slider that UpdateSwitchbotFeature adds.
                            oVgpItem.HSValue = i - 3
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"windowclosed.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If

                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":battery"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        UpdateSwitchbotFeature(0, {"battery_100.png"}, sTopic, StatusTypes.Number, sSetTopic)

                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":group"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"False", "True"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"magenta.png", "magenta.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":master"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"False", "True"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"cyan.png", "cyan.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":moving"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"False", "True"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"red.png", "swipe-right.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":direction"

                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"Down", "Up"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"refresh.png", "replay.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If

                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":calibrate"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"False", "True"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"nostatus.gif", "nostatus.gif"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If

                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":isStuck"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"False", "True"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"white.png", "next.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If

                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":power"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"off", "on"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"off.gif", "on.gif"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":runStatus"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"static", "dynamic"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"play.png"}, sTopic, StatusTypes.List, sSetTopic, arrValues)
                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":orientation"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"horizontal", "vertical"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"pause.png"}, sTopic, StatusTypes.List, sSetTopic, arrValues)

                    End If
                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":deviceChain"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        UpdateSwitchbotFeature(0, {"partitionbusy.png"}, sTopic, StatusTypes.Number, sSetTopic)
                    End If

                    sTopic = "Switchbot/" & sDeviceId & "/" & sType & ":connectAllow"
                    If Not MQTTReceiveDictionary.ContainsKey(sTopic) OrElse bUnconditionalCreate Then
                        sSetTopic = ""
                        arrValues.Clear()
                        Dim arrItems8 As String() = {"False", "True"}
                        Dim nAttributes8 As Integer = arrItems8.Length - 1
                        For i = 0 To nAttributes8
                            Dim oVgpItem = New MQTTAppModule.VGPItem
                            oVgpItem.MQTTKey = arrItems8(i)
                            oVgpItem.HSValue = i
                            oVgpItem.HSControl = arrItems8(i)
                            oVgpItem.HSStatus = arrItems8(i)
                            arrValues.Add(oVgpItem)
                        Next
                        UpdateSwitchbotFeature(0, {"yellow.png", "noevent.png"}, sTopic, StatusTypes.Button, sSetTopic, arrValues)
                    End If

            End Select
        Next

    End Sub

    ''' <summary>
    ''' Creates or refreshes one feature for a topic of the form
    ''' Switchbot/&lt;deviceId&gt;/&lt;model&gt;:&lt;attribute&gt;. It returns early for an existing
    ''' accepted report, and for an existing unaccepted one while autocreate is off. Otherwise it
    ''' rewrites the report's status type, topics, VGP list and command template, registers a new
    ''' report, applies the model's hide rule, then creates the HomeSeer feature if needed and
    ''' rebuilds its name, graphics and controls. minRange and maxRange bound Number features and
    ''' single-range icons.
    ''' </summary>
    Private Sub UpdateSwitchbotFeature(iHouse As Integer, arrIcon() As String, sTopic As String, sType As StatusTypes, sPubTopic As String,
                                    Optional vspList As List(Of VGPItem) = Nothing, Optional minRange As Integer = -50, Optional maxRange As Integer = 150)
        'This is the generic device handler. It does the create/update logic as well as handling template logic.
        Dim oReport As New MqttReport
        ' Splitting on the colon gives the prefix and the attribute; splitting the prefix on /
        ' puts the model at index 2. Switchbot/ABC/Meter:temperature gives attribute temperature
        ' and model Meter.
        Dim arrSource As String() = sTopic.Split(CChar(":"))
        Dim sAttribute As String = arrSource(1)
        Dim sTopicPrefix As String = arrSource(0)
        Dim arrSource2 As String() = sTopicPrefix.Split(CChar("/"))
        Dim sModel As String = arrSource2(2)
        ' An existing accepted feature is left exactly as it is, which is why
        ' ParseDeviceList(True) does not overwrite features that are already in use.
        If MQTTReceiveDictionary.ContainsKey(sTopic) Then
            oReport = MQTTReceiveDictionary(sTopic)
            If oReport.Accept Then
                Return
            End If
            ' An existing report that is not accepted, such as a hidden one, is revived only while
            ' autocreate is on.
            If gSwitchbotAutocreate = 0 Then
                Return
            End If
        Else
            ' New reports start from Init and are added to MQTTReceiveDictionary further down,
            ' after their fields are filled.
            oReport = New MqttReport
            oReport.Init()
        End If
        Dim arrAttributes As List(Of SwitchbotKey) = SwitchbotTypeDictionary(sModel)
        With oReport
            .StatusType = sType
            .Source = sTopic
            .Topic = sPubTopic
            .ClearVGP
            If vspList IsNot Nothing Then
                ' VgpMax is set to the number of entries, and the list was cleared just before, so
                ' a refresh replaces entries rather than appending to them.
                .VgpMax = vspList.Count
                For Each item In vspList
                    .AddVGP(item)
                Next
            End If
            .Template = ""
            ' Templates are set only for writable features. Read-only features keep the empty
            ' template and never produce commands.
            If sPubTopic <> "" Then
                Select Case sModel
                    Case "IR"
                        If sAttribute = "SetChannel" Then
                            ' When the feature's status type is Number, DoCommands turns this
                            ' $$CONTROL: into $$VALUE:, so the numeric value fills the parameter.
                            .Template = "{""commandType"":""command"",""command"":""SetChannel"",""parameter"":""$$CONTROL:""}"
                        ElseIf sAttribute = "temperature" OrElse sAttribute = "mode" OrElse sAttribute = "fan" Then
                            .Template = "{""commandType"":""command"",""command"":""SetAlll"",""parameter"":""$$VALUE:""}"
                        ElseIf sAttribute = "power" Then
                            .Template = "{""commandType"":""command"",""command"":""SetAlll"",""parameter"":""$$CONTROL:""}"
                        Else
                            ' Plain IR buttons send the key of the selected list entry as the
                            ' command name, with the default parameter.
                            .Template = "{""commandType"":""command"",""command"":""$$CONTROL:"",""parameter"":""default""}"

                        End If
                    Case "Hub Mini"
                    Case "Bot"
                        .Template = "{""commandType"":""command"",""command"":""$$CONTROL:"",""parameter"":""default""}"
                    Case "Curtain"
                        If sAttribute = "power" Then
                            .Template = "{""commandType"":""command"",""command"":""$$CONTROL:"",""parameter"":""default""}"
                        ElseIf sAttribute = "slidePosition" Then
                            ' The slider value is appended to the fixed 0,ff prefix, so position
                            ' 40 becomes parameter 0,ff,40.
                            .Template = "{""commandType"":""command"",""command"":""setPosition"",""parameter"":""0,ff,$$VALUE:""}"

                        End If
                    Case "Meter", "Meter Plus"
                    Case "Lock"
                        ' List value 0 (locked) maps to lock and 1 (unlocked) to unlock through
                        ' the CASE expression, matching the order of the Lock's VGP list in
                        ' ParseDeviceList.
                        .Template = "{""commandType"":""command"",""command"":""<<CASE($$VALUE:,""0;1"",""lock;unlock"")>>"",""parameter"":""default""}"
                    Case "Keypad", "Keypad Touch"
                    Case "Indoor Cam", "Pan/Tilt Cam", "Pan/Tilt Cam 2K"
                    Case "Motion Sensor"
                    Case "Contact Sensor"
                    Case "Ceiling Light", "Ceiling Light Pro"
                        If sAttribute = "brightness" Then
                            .Template = "{""commandType"":""command"",""command"":""setBrightness"",""parameter"":""$$VALUE:""}"
                        ElseIf sAttribute = "power" Then
                            .Template = "{""commandType"":""command"",""command"":""turn$$CONTROL:"",""parameter"":""default""}"
                        ElseIf sAttribute = "colorTemperature" Then
                            'Device range is 2700 to 6500, state is 0 to 100
                            Dim nDeviceMinimumColorTemp As Integer = 6500
                            Dim nDeviceMaximumColorTemp As Integer = 2700
                            Dim oTransform As New Transform
                            ' The divisor is 6500 - 2700 = 3800. The receive transform maps a
                            ' device reading of 4600 to ROUND((4600-2700)*100/3800,0) = 50, and
                            ' the command template reverses it: 50*3800/100+2700 = 4600. Percent
                            ' and Kelvin stay in step both ways.
                            Dim sDivisor As String = (nDeviceMinimumColorTemp - nDeviceMaximumColorTemp).ToString
                            oTransform.Expression = "ROUND((" & "$$PAYLOAD:" & "-" & nDeviceMaximumColorTemp.ToString & ")" & "*" & "100" & "/" & sDivisor & ",0)"

                            oReport.Transform = oTransform
                            ' The transform is set on the report and also stored through
                            ' Database.SaveTransform under the receive topic.
                            Database.SaveTransform(oReport.Source, oTransform)
                            ' The parameter is left unquoted, so the computed Kelvin value is sent
                            ' as a JSON number.
                            .Template = "{""commandType"":""command"",""command"":""setColorTemperature"",""parameter"":<<ROUND($$VALUE:*" & sDivisor & "/100+" & nDeviceMaximumColorTemp.ToString & ",0)>>}"
                        End If
                    Case "Plug Mini (US)", "Plug Mini (JP)"
                        .Template = "{""commandType"":""command"",""command"":""turn$$CONTROL:"",""parameter"":""default""}"
                    Case "Plug"
                        .Template = "{""commandType"":""command"",""command"":""turn$$CONTROL:"",""parameter"":""default""}"
                    Case "Strip Light"
                        If sAttribute = "color" Then
                            ' RGBDEC is applied to the color picker value before it is placed in
                            ' the quoted parameter.
                            .Template = "{""commandType"":""command"",""command"":""setColor"",""parameter"":""<<RGBDEC($$VALUE:)>>""}"
                        ElseIf sAttribute = "brightness" Then
                            .Template = "{""commandType"":""command"",""command"":""setBrightness"",""parameter"":""$$VALUE:""}"

                        ElseIf sAttribute = "power" Then
                            .Template = "{""commandType"":""command"",""command"":""turn$$CONTROL:"",""parameter"":""default""}"
                        End If
                    Case "Color Bulb"
                        If sAttribute = "color" Then
                            .Template = "{""commandType"":""command"",""command"":""setColor"",""parameter"":""<<RGBDEC($$VALUE:)>>""}"
                        ElseIf sAttribute = "brightness" Then
                            .Template = "{""commandType"":""command"",""command"":""setBrightness"",""parameter"":""$$VALUE:""}"

                        ElseIf sAttribute = "power" Then
                            .Template = "{""commandType"":""command"",""command"":""turn$$CONTROL:"",""parameter"":""default""}"
                        ElseIf sAttribute = "colorTemperature" Then
                            Dim nDeviceMinimumColorTemp As Integer = 6500
                            Dim nDeviceMaximumColorTemp As Integer = 2700
                            Dim oTransform As New Transform
                            Dim sDivisor As String = (nDeviceMinimumColorTemp - nDeviceMaximumColorTemp).ToString
                            oTransform.Expression = "ROUND((" & "$$PAYLOAD:" & "-" & nDeviceMaximumColorTemp.ToString & ")" & "*" & "100" & "/" & sDivisor & ",0)"

                            oReport.Transform = oTransform
                            Database.SaveTransform(oReport.Source, oTransform)
                            .Template = "{""commandType"":""command"",""command"":""setColorTemperature"",""parameter"":<<ROUND($$VALUE:*" & sDivisor & "/100+" & nDeviceMaximumColorTemp.ToString & ",0)>>}"
                        End If
                    Case "Robot Vacuum Cleaner S1", "Robot Vacuum Cleaner S1 Plus"

                        If sAttribute = "workingStatus" Then
                            .Template = "{""commandType"":""command"",""command"":""$$CONTROL:"",""parameter"":""default""}"
                        ElseIf sAttribute = "PowLevel" Then
                            .Template = "{""commandType"":""command"",""command"":""PowLevel"",""parameter"":$$VALUE:}"
                        End If
                    Case "Humidifier"
                        If sAttribute = "power" Then
                            .Template = "{""commandType"":""command"",""command"":""turn$$CONTROL:"",""parameter"":""default""}"
                        ElseIf sAttribute = "auto" Then
                            .Template = "{""commandType"":""command"",""command"":""setMode"",""parameter"":""$$LABEL""}"
                        End If

                    ' Value 47 is not -3, -2 or -1, so the command is setPosition and the
                    ' parameter is up, followed by INT(47/2)*2 = 46; an odd position is rounded
                    ' down to an even one. Value -2 gives closeUp with the default parameter.
                    Case "Blind Tilt"
                        'fullyOpen, closeUp and closeDown have values -3 to -1, other values set the position
                        .Template = "{""commandType"":""command"",""command"":""<<CASE($$VALUE:,""-3;-2;-1"",""fullyOpen;closeUp;closeDown;setPosition"")>>"",""parameter"":""<<CASE($$VALUE:,""-3;-2;-1"",""default;default;default;up,<<INT($$VALUE:/2)*2>>"")>>""}"
                End Select
            End If
            .PluginDevice = 1
        End With
        ' Existing reports are already in the dictionary and were changed in place above; only new
        ' ones are added here.
        If MQTTReceiveDictionary.ContainsKey(sTopic) = False Then

            MQTTReceiveDictionaryAdd(sTopic, oReport)

        End If
        Dim oKeyList As List(Of SwitchbotKey) = SwitchbotTypeDictionary(sModel)
        Dim bHide As Boolean = False
        For Each key As SwitchbotKey In oKeyList
            ' The first key that the topic ends with decides bHide. Attributes not listed for the
            ' model, including all IR topics, stay visible.
            If sTopic.EndsWith(key.Key) Then
                bHide = key.Hide
                Exit For
            End If
        Next
        ' With autocreate off, hidden attributes get no HomeSeer feature. Any existing Ref is
        ' removed from MQTTReceiveRefDictionary, and the report stays in MQTTReceiveDictionary
        ' with Accept False and Ref -1, so later calls return early at the top.
        If gSwitchbotAutocreate = 0 AndAlso bHide Then
            If oReport.Ref <> -1 Then
                If MQTTReceiveRefDictionary.ContainsKey(oReport.Ref) Then
                    RemoveFromMQTTRefDictionary(oReport.Ref, oReport.Source)
                End If
            End If
            With oReport
                .Accept = False
                .Ref = -1
            End With
            Return
        End If


        With oReport
            .Accept = True
            If .Ref = -1 Then
                ' A new HomeSeer feature is created only when the report has none; refreshes reuse
                ' the existing Ref.
                .Ref = hsCommon.InitNewSensor(sTopic, "")
            End If
            ' The name drops the Switchbot/ prefix and leaves out the attribute, so
            ' Switchbot/ABC/Meter:temperature is named ABC/Meter.
            Dim sTempName As String = sTopicPrefix.Substring("Switchbot".Length + 1)
            hs.UpdatePropertyByRef(.Ref, EProperty.Name, sTempName)
            Dim sChildUpper As String = arrSource(0)
            ' arrSource(0) is the same prefix, so this applies only when a report is keyed by the
            ' prefix without an attribute. Its device then gets the same name and Switchbot as its
            ' second location.
            If MQTTReceiveDictionary.ContainsKey(sChildUpper) Then
                Dim ParentRef As Integer = MQTTReceiveDictionary(sChildUpper).Ref
                hs.UpdatePropertyByRef(ParentRef, EProperty.Name, sTempName)
                hs.UpdatePropertyByRef(ParentRef, EProperty.Location2, "Switchbot")
            End If

            ' All status graphics are cleared before new ones are added, so repeated refreshes do
            ' not pile up duplicates. Status controls are not cleared here.
            hs.ClearStatusGraphicsByRef(.Ref)

            ' Blind Tilt slidePosition is a button list in ParseDeviceList. This adds a 0 to 100
            ' percent range slider beside the buttons, with one graphic covering the whole range.
            If sModel = "Blind Tilt" AndAlso sAttribute = "slidePosition" Then
                Dim sc As New StatusControl(EControlType.ValueRangeSlider) With {.IsRange = True}

                Dim svr As New ValueRange(0, 100) With {.Prefix = "", .Suffix = "%"}

                sc.ControlUse = EControlUse.[Dim]
                sc.TargetRange = svr
                hs.AddStatusControlToFeature(oReport.Ref, sc)
                hs.AddStatusGraphicToFeature(oReport.Ref, New StatusGraphic(sGraphicPath & arrIcon(0), 0, 100))
            End If
            If sModel = "Bot" Then
                Dim t As StatusControl = hs.GetStatusControlForValue(oReport.Ref, 1)
                If t IsNot Nothing Then
                    If t.Label.Contains("Not") Then
                        hs.DeleteStatusControlByValue(oReport.Ref, 1)
                    End If
                End If
            End If

            Dim oFeatureUse As EControlUse = EControlUse.NotSpecified

            ' Number features are set up by NumberType, which is told whether the report has a set
            ' topic. A unit suffix is then chosen from the attribute name.
            If sType = StatusTypes.Number Then
                NumberType(oReport.Ref, oReport.Topic <> "", oReport, minRange, maxRange)
                Dim sUnitName As String = ""
                If sAttribute = "voltage" Then
                    sUnitName = " V"
                ElseIf sAttribute = "weight" Then
                    sUnitName = " W"
                ElseIf sAttribute = "electricityOfDay" Then
                    sUnitName = " Min"
                ElseIf sAttribute = "electricCurrent" Then
                    sUnitName = " A"
                ElseIf sAttribute = "colorTemperature" Then
                    sUnitName = " %"
                ElseIf sAttribute = "humidity" Then
                    sUnitName = " %"
                ElseIf sAttribute = "temperature" Then
                    ' With the Fahrenheit setting, readings are converted on receipt: 21.5 C
                    ' becomes ROUND(21.5*1.8+32,1) = 70.7 F. The transform is also saved under the
                    ' report's receive topic.
                    If gGlobalTempScaleF Then
                        sUnitName = Chr(176) & "F"
                        Dim oTrans As New Transform
                        oTrans.Expression = "ROUND(($$PAYLOAD:*1.8+32),1)"
                        oReport.Transform = oTrans
                        Database.SaveTransform(oReport.Source, oTrans)
                    Else
                        sUnitName = Chr(176) & "C"
                    End If
                End If
                ' The battery_100 icon works as a marker: instead of one range graphic,
                ' BatteryIcons sets the feature's battery graphics.
                If arrIcon IsNot Nothing AndAlso arrIcon.Length > 0 AndAlso arrIcon(0) = "battery_100.png" Then
                    hs.ClearStatusGraphicsByRef(.Ref)
                    BatteryIcons(.Ref)
                Else
                    ' One range graphic from minRange to maxRange with the unit suffix and no
                    ' decimals; voltage, for example, uses 0 to 250 with suffix V.
                    Dim dataRange = New ValueRange(minRange, maxRange) With {
                        .Prefix = "",
                        .Suffix = sUnitName,
                        .DecimalPlaces = 0
                    }
                    Dim oGraphic = New StatusGraphic(sGraphicPath & arrIcon(0), dataRange) With {
                        .IsRange = True,
                        .TargetRange = dataRange
                    }
                    hs.AddStatusGraphicToFeature(oReport.Ref, oGraphic)
                End If


            Else
                ' Other features get one graphic per VGP entry, paired by position with arrIcon;
                ' an empty icon array adds none.
                If arrIcon IsNot Nothing AndAlso arrIcon.Length > 0 Then
                    Dim iIconIndex As Integer = 0
                    Dim sIconWork As String = ""
                    If vspList IsNot Nothing Then
                        For Each vspItem As VGPItem In vspList
                            ' When there are more entries than icons, the last icon repeats. An IR
                            ' list of seven entries with one eject icon uses it for all seven,
                            ' while Contact Sensor openState pairs its three states with three
                            ' icons.
                            If iIconIndex < arrIcon.Length Then
                                sIconWork = arrIcon(iIconIndex)
                            Else
                                sIconWork = arrIcon(arrIcon.Length - 1)
                            End If
                            hs.AddStatusGraphicToFeature(oReport.Ref, New StatusGraphic(sGraphicPath & sIconWork, vspItem.HSValue, vspItem.HSStatus))
                            iIconIndex += 1
                        Next
                    Else
                        ' Without a VGP list, as for the ColorPicker and the Curtain position
                        ' slider, a single graphic covers minRange to maxRange.
                        hs.AddStatusGraphicToFeature(oReport.Ref, New StatusGraphic(sGraphicPath & arrIcon(0), minRange, maxRange))
                    End If
                End If
            End If

            'configure switchbot features
            Dim oAPIType As New TypeInfo
            oAPIType.ApiType = CType(513, EApiType)
            hs.UpdatePropertyByRef(oReport.Ref, EProperty.DeviceType, oAPIType)
        End With


    End Sub

    ''' <summary>
    ''' Shows or hides secondary attributes. Showing calls ParseDeviceList(True) so every device
    ''' topic is offered to UpdateSwitchbotFeature again. Hiding deletes the HomeSeer feature of
    ''' each attribute marked Hide for the device's model and saves the report with Accept False and
    ''' Ref -1.
    ''' </summary>
    Friend Sub HideShow(bHide As Boolean)
        If oSwitchbotData.Body Is Nothing Then
            Return
        End If
        If oSwitchbotData.StatusCode <> 100 Then
            Return
        End If
        If bHide = False Then
            ' UpdateSwitchbotFeature still leaves accepted features alone and revives unaccepted
            ' ones only while autocreate is on.
            ParseDeviceList(True)
            Return
        End If
        ' Only real devices are visited; IR remote topics have no Hide keys and are never removed
        ' here.
        For Each oDevice As SwitchbotDevice In oSwitchbotData.Body.DeviceList
            Dim sType As String = oDevice.DeviceType
            Dim sDeviceId As String = oDevice.DeviceId
            Dim sTopicType As String = "Switchbot/" & sDeviceId & "/" & sType & ":"
            ' Device types that are not keys of SwitchbotTypeDictionary, such as newer hubs, have
            ' no features to hide and are skipped.
            Dim arrAttributes As List(Of SwitchbotKey) = Nothing
            If Not SwitchbotTypeDictionary.TryGetValue(sType, arrAttributes) Then Continue For
            For Each key2 In arrAttributes
                If key2.Hide Then
                    Dim sTopic As String = sTopicType & key2.Key
                    Dim oReport As New MqttReport
                    If MQTTReceiveDictionary.TryGetValue(sTopic, oReport) Then
                        ' Reports that already have no feature are skipped, so hiding a second
                        ' time deletes nothing.
                        If oReport.Ref <> -1 Then
                            RemoveFromMQTTRefDictionary(oReport.Ref, oReport.Source)
                            hs.DeleteFeature(oReport.Ref)
                            With oReport
                                .Accept = False
                                .Ref = -1
                            End With
                            ' Saving stores the cleared Ref and Accept flag together with the rest
                            ' of the report.
                            Database.SaveReceive(oReport)
                        End If
                    End If
                End If
            Next
        Next

    End Sub
End Class
