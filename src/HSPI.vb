' Handles the plugin's entry points for HomeSeer: start-up, shutdown, device control, event
' callbacks, web pages and functions that scripts call. All of them work on module-level state
' such as the MQTT client array, the receive dictionaries (keyed by source and by device ref) and
' the send dictionary. HSObjects must run first, because Init1 and the page methods use the
' controller, name and page names it sets. Init2 then starts the hardware on a pool thread.
' SetIOMulti turns control requests into outgoing commands, HSEvent turns value, string and log
' changes into database writes, publishes and queued events, and OnShutdown stops everything and
' wakes the worker queues.
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Timers
Imports MQTTnet
Imports MQTTnet.Client
Imports MQTTnet.Server
Imports MQTTnet.Client.Options
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports System.Reflection
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports Newtonsoft.Json.Serialization
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.Jui.Views
Imports HomeSeer.Jui.Types


''' <summary>
''' Members read and write module-level globals such as hs, gParent and the MQTT dictionaries rather
''' than instance fields, so the instance mainly routes calls into that shared state.
''' </summary>
Public Class HSPI

    Const Pagename As String = "Events"
    Private oResendThread As Thread

    ''' <summary>
    ''' Counts status requests that have been logged, so that only the first ten reach the debug
    ''' log.
    ''' </summary>
    Private iStatusCount As Integer = 0


    ''' <summary>
    ''' The initializer runs when the object is constructed, so Id keeps the value gParent had then;
    ''' a later HSObjects call changes gParent but not this property.
    ''' </summary>
    Public ReadOnly Property Id As String = gParent


    Public ReadOnly Property Name As String = gParent

    ''' <summary>
    ''' Built from gParent at construction time in the same way as Id and Name, by adding the .ini
    ''' extension.
    ''' </summary>
    Protected ReadOnly Property SettingsFileName As String = gParent & ".ini"

    Public ReadOnly Property SupportsConfigDevice As Boolean = False

    ''' <summary>
    ''' True only when both the secret and the token settings are non-empty; either one blank makes
    ''' it False.
    ''' </summary>
    Public ReadOnly Property VoiceMonkeyValid As Boolean
        Get
            Return gMonkeySecret <> "" AndAlso gMonkeyToken <> ""
        End Get
    End Property

    ''' <summary>
    ''' Receives the controller, the plugin name and the caller object, and stores them in globals
    ''' that the rest of the file reads. It must run before Init1, because Init1 uses hs,
    ''' PLUGIN_NAME and the page names set here.
    ''' </summary>
    Public Sub HSObjects(Xhs As IHsController, Xname As String, Xme As Object)
        hs = CType(Xhs, IHsController)
        gParent = Xname
        gMe = Xme
        gLocalMe = Me
        PLUGIN_NAME = Xname
        ' ToUpper makes the name test ignore case. When it matches, the MQTT page names gain a
        ' leading dash and Init1 registers a smaller set of pages.
        gShelly = gParent.ToUpper = "MCSSHELLY"
        If gShelly = True Then
            MQTT_PAGE = "-MQTT"
            MQTT_DOC_PAGE = "-MQTT Doc"
        End If
        ' The page paths are built after the dash rename, so with the alternate name the feature
        ' page becomes the plugin name followed by /-MQTT.html.
        PLUGIN_HTML = PLUGIN_NAME & "/" & MQTT_PAGE & ".html"
        CLOUD_HTML = PLUGIN_NAME & "/Cloud.html"
        LOCAL_HTML = PLUGIN_NAME & "/Local.html"
        INTERACTIVE_HTML = PLUGIN_NAME & "/Interactive.html"
    End Sub



    ''' <summary>
    ''' Sets the path globals from the HomeSeer application path, hooks the process-wide
    ''' unhandled-exception handler, creates the data and html folders and registers the browser
    ''' pages. Any exception is logged and the remaining steps are skipped.
    ''' </summary>
    Public Sub Init1()
        Try
            gHomeseerPath = hs.GetAppPath()


            ' A path with no backslash is taken as Linux, and slash and gLinux are set from that.
            ' Every path built afterwards joins its parts with slash.
            If InStr(gHomeseerPath, "\") = 0 Then
                slash = "/"
                gLinux = True

            Else
                slash = "\"
                gLinux = False
                Dim sTemp As String = gHomeseerPath & slash & "bin" & slash & "branelorMQTT"
            End If
            gDataPath = gHomeseerPath & slash & "Data" & slash & PLUGIN_NAME & slash

            ' Stores the culture's decimal separator, so code elsewhere can read or write numbers
            ' in the local format.
            gDecimal = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator


            Dim currentDomain = AppDomain.CurrentDomain
            ' The handler is attached to the whole AppDomain, so an exception on any thread that
            ' nothing catches is written to the console and the debug log.
            AddHandler currentDomain.UnhandledException, AddressOf Me.MYExHandler

            CreateFolders(gHomeseerPath & slash & "Data" & slash & "x")
            CreateFolders(gDataPath & "x")
            CreateFolders(gHomeseerPath & slash & "html" & slash & "x")
            CreateFolders(gHomeseerPath & slash & "html" & slash & PLUGIN_NAME & slash & "x")

            ' The main plugin registers its six pages. The alternate name registers only the MQTT
            ' page and two document pages, and it also switches to its own ini file.
            If gShelly = False Then
                hs.RegisterFeaturePage(PLUGIN_NAME, MQTT_PAGE & ".html", MQTT_PAGE)
                hs.RegisterFeaturePage(PLUGIN_NAME, "Local.html", "Local")
                hs.RegisterFeaturePage(PLUGIN_NAME, "Cloud.html", "Cloud")
                hs.RegisterFeaturePage(PLUGIN_NAME, "Interactive.html", "Interactive")
                hs.RegisterFeaturePage(PLUGIN_NAME, "StreetMap.html", "StreetMap")

                hs.RegisterFeaturePage(PLUGIN_NAME, PLUGIN_NAME & ".pdf", "DOC")
                Console.WriteLine("branelorMQTT Browser Pages Registered with HS")
            Else
                MQTT_INI_FILE = "branelorShelly.ini"
                hs.RegisterFeaturePage(PLUGIN_NAME, MQTT_PAGE & ".html", MQTT_PAGE)
                hs.RegisterFeaturePage(PLUGIN_NAME, PLUGIN_NAME & ".pdf", SHELLY_DOC_PAGE)
                hs.RegisterFeaturePage(PLUGIN_NAME, "branelorMQTT.pdf", MQTT_DOC_PAGE)

            End If


        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Init1", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the unhandled exception to the console and the log. If the object is not an
    ''' Exception, it logs a short notice instead, since the cast yields Nothing.
    ''' </summary>
    Private Sub MYExHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim ex As Exception
        Console.WriteLine("Unhandled Exception")
        ex = CType(e.ExceptionObject, Exception)
        If ex Is Nothing Then
            Console.WriteLine("Unhandled Exception without Exception Object")
            hsWritelog("branelorMQTT Debug", "Unhandled Exception without Exception Object")
            Exit Sub

        End If

        Console.WriteLine(ex.Message & " : " & ex.StackTrace)
        hsWritelogEx("branelorMQTT Debug", ex.StackTrace, ex)

    End Sub

    Private Sub MYThreadHandler(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)

        Console.WriteLine(e.Exception.StackTrace)

    End Sub


    ''' <summary>
    ''' Queues InitHW on the thread pool, so the call returns at once and hardware start-up runs in
    ''' the background. Until that start-up sets gInitializationComplete, the guarded methods below
    ''' wait or do nothing.
    ''' </summary>
    Public Sub Init2()
        ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf InitHW))

    End Sub

    Public Function OnSettingChange(pageId As String, currentView As AbstractView, changedView As AbstractView) As Boolean
        Return True
    End Function

    Public Sub OnSettingsLoad()
    End Sub

    Public Sub OnSettingPageSave()
    End Sub

    Public Sub BeforeReturnStatus()

    End Sub

    ''' <summary>
    ''' Turns each control request into a command. A ref found in MQTTReceiveRefDictionary is routed
    ''' by its source prefix to a service handler, or by its StatusType to a payload sent through
    ''' CommandControllableDevice. Any other ref is treated as a member feature of a colour or list
    ''' device. One outer Try covers the whole loop, so an exception on one entry also drops the
    ''' entries after it.
    ''' </summary>
    Public Sub SetIOMulti(colSend As List(Of ControlEvent))

        Dim bNumber As Integer = 0
        Dim bBoolean As Boolean = False
        Dim sString As String = ""
        Dim oRef As Integer = -1
        Dim bResend As Boolean = False

        Try

            ' Before start-up finishes, the requests are only stored in MultiIOcommandList and
            ' nothing is sent.
            If gInitializationComplete = False Then
                For Each oCAPI As ControlEvent In colSend
                    MultiIOcommandList.Add(oCAPI)
                Next
                Exit Sub
            End If
            ' Once an entry is dispatched, the loop goes on to the next entry in colSend: Continue
            ' For, or GoTo NextControl from inside an inner loop.
            For Each oCAPI As ControlEvent In colSend
                bNumber = oCAPI.TargetRef
                Dim dVal As Double = oCAPI.ControlValue
                Dim sVal As String = oCAPI.ControlString
                ' The value and the string are also copied to globals, so other code can see the
                ' most recent control request.
                gCapiValue = dVal.ToString
                gCapiString = sVal
                ' Each entry starts from the state that a call with it alone has.
                sString = ""
                oRef = -1
                bResend = False

                ' oSetting2 keeps the value as received, because dVal may be rewritten below (the
                ' multi-source level, or -1 for HSB colour). VGP lookups and the button path
                ' compare against this copy.
                Dim oSetting2 As Double = dVal
                hsWritelog("branelorMQTT Debug", "SetIOMulti " & bNumber.ToString & ", oCAPI.ControlType=" & oCAPI.ControlType.ToString & ", ControlValue=" & dVal.ToString & ", ControlString=" & sVal)
                If MQTTReceiveRefDictionary.ContainsKey(bNumber) Then
                    Dim sSource() As String = MQTTReceiveRefDictionary(bNumber)
                    Dim sPayload As String = sSource(0)
                    ' A ref with several sources picks one of them from the value. Button and
                    ' toggle sources are collected in order as on-sources, and the last slider
                    ' source found becomes sOffSource.
                    If sSource.Length > 1 Then 'more than one source
                        Dim sOnSource() As String = {}
                        Dim iOnSource As Integer = 0
                        Dim sOffSource As String = ""
                        For Each sOneSource As String In sSource
                            Dim oOneMQTT As New MqttReport
                            If MQTTReceiveDictionary.TryGetValue(sOneSource, oOneMQTT) = True Then
                                If oOneMQTT.StatusType = StatusTypes.Button OrElse oOneMQTT.StatusType = StatusTypes.Toggle Then

                                    ReDim Preserve sOnSource(iOnSource)
                                    sOnSource(iOnSource) = oOneMQTT.Source
                                    iOnSource += 1
                                ElseIf oOneMQTT.StatusType = StatusTypes.Slider Then
                                    sOffSource = oOneMQTT.Source
                                End If
                            End If
                        Next
                        ' The range tests are ordered, so with on-sources A and B and one slider:
                        ' 0 selects A; any value up to 100, negatives included, selects the
                        ' slider; 255 selects the slider with a computed level; 101 selects A and
                        ' 102 selects B.
                        If sOffSource <> "" AndAlso iOnSource > 0 Then
                            If dVal = 0 Then
                                sPayload = sOnSource(0)
                            ElseIf dVal <= 100 Then
                                sPayload = sOffSource
                            ElseIf dVal = 255 Then
                                sPayload = sOffSource
                                Dim sLevel As String

                                Dim oMQTT As New MqttReport
                                If MQTTReceiveDictionary.TryGetValue(sOffSource, oMQTT) = True Then
                                    Dim oT As Transform = oMQTT.Transform

                                    If oT.Expression <> "" Then
                                        Try
                                            ' The expression is upper-cased, its $$PAYLOAD: marker
                                            ' is replaced by the slider's last payload, and the
                                            ' result is expanded and evaluated. If evaluation
                                            ' throws, the level falls back to 100.
                                            sLevel = ApplyExpression(ExpandedPayload(Replace(oT.Expression.ToUpper, "$$PAYLOAD:", oMQTT.Payload), oMQTT)).ToString
                                        Catch ex As Exception
                                            sLevel = "100"
                                        End Try
                                    Else
                                        sLevel = "100"
                                    End If
                                End If
                                ' If the slider source is missing from MQTTReceiveDictionary,
                                ' sLevel is never set, IsNumeric fails and dVal becomes 100.
                                If IsNumeric(sLevel) Then
                                    dVal = CDbl(sLevel)
                                Else
                                    dVal = 100
                                End If
                            Else
                                ' Values above 100 other than 255 index the on-sources from 101. A
                                ' value past the last on-source makes the index fail, and the
                                ' outer Catch ends the whole call.
                                sPayload = sOnSource(CInt(dVal) - 101)
                            End If
                        End If
                    End If
                    ' A control string naming a .pub file publishes that list from the data folder
                    ' in place of any device command.
                    If sVal.EndsWith(".pub") = True Then
                        PublistPub(gDataPath & sVal)

                        Continue For
                    End If
                    Dim oMQTT2 As New MqttReport
                    ' Only sources found in MQTTReceiveDictionary are dispatched; a ref whose
                    ' chosen source is missing skips everything below and sends nothing.
                    If MQTTReceiveDictionary.TryGetValue(sPayload, oMQTT2) = True Then
                        If sPayload.StartsWith("Daikin") = True Then
                            ' Substring(7) drops the six-letter prefix and its separator, leaving
                            ' id:command, so sDaikin(0) is the device key and sDaikin(1) is the
                            ' command.
                            Dim sDaikin() As String = sPayload.Substring(7).Split(":")
                            hsWritelog("branelorMQTT Debug", "SetIOMulti DaikinDictionary.Count " & DaikinDictionary.Count.ToString & ", Source=" & sPayload & " to IP " & sDaikin(0) & ", Command " & sDaikin(1) & ", inDictionary=" & DaikinDictionary.ContainsKey(sDaikin(0)))
                            ' The device is looked up by dictionary key first, then by Id. If
                            ' neither matches, the request falls through to the StatusType
                            ' handling below.
                            If DaikinDictionary.ContainsKey(sDaikin(0)) = True Then
                                DaikinDictionary(sDaikin(0)).CommandDaikin(sDaikin(1), dVal, bNumber)
                                Continue For
                            Else
                                For Each oOneDaikin As Daikin In DaikinDictionary.Values
                                    If oOneDaikin.Id = sDaikin(0) Then
                                        oOneDaikin.CommandDaikin(sDaikin(1), dVal, bNumber)
                                        GoTo NextControl
                                    End If
                                Next
                            End If
                        ElseIf sPayload.StartsWith("Epson") = True Then
                            ' Substring(6) drops the five-letter prefix and its separator. Unlike
                            ' the branch above, this one ends the entry even when no device matches.
                            Dim sEpson() As String = sPayload.Substring(6).Split(":")
                            hsWritelog("branelorMQTT Debug", "SetIOMulti EpsonDictionary.Count " & EpsonDictionary.Count.ToString & ", Source=" & sPayload & " to IP " & sEpson(0) & ", Command " & sEpson(1) & ", inDictionary=" & EpsonDictionary.ContainsKey(sEpson(0)))
                            If EpsonDictionary.ContainsKey(sEpson(0)) = True Then
                                EpsonDictionary(sEpson(0)).CommandEpson(sEpson(1), dVal, bNumber)
                            Else
                                ' A projector entered as host:port is keyed by that text but named by its host.
                                For Each oOneEpson As Epson In EpsonDictionary.Values
                                    If oOneEpson.Id = sEpson(0) Then oOneEpson.CommandEpson(sEpson(1), dVal, bNumber)
                                Next
                            End If
                            Continue For
                        ElseIf sPayload.StartsWith("PowerView") = True Then
                            ' Each of these prefixes ends the entry whether or not its handler
                            ' object exists, so a service without a handler ignores the command.
                            If oPowerView IsNot Nothing Then oPowerView.SendCommand(sPayload, dVal)
                            Continue For
                        ElseIf sPayload.StartsWith("NuHeat") = True Then
                            If oNuHeat IsNot Nothing Then oNuHeat.CommandNuHeat(sPayload, dVal)
                            Continue For
                        ElseIf sPayload.StartsWith("Nexia") Then
                            If oNexia IsNot Nothing Then oNexia.SendNexiaCommand(sPayload, dVal)
                            Continue For
                        ElseIf sPayload.StartsWith("Venstar") = True Then
                            If oVenstar IsNot Nothing Then oVenstar.SendVenstarCommand(sPayload, dVal)
                            Continue For
                        ElseIf sPayload.StartsWith("AirTouch") = True Then
                            If oAirTouch IsNot Nothing Then
                                ' The same command goes to every object in the array, and each
                                ' object decides whether the source belongs to it.
                                For Each oOneAirTouch As AirTouch In oAirTouch
                                    oOneAirTouch.SendAirTouchCommand(sPayload, dVal)
                                Next

                            End If

                            Continue For

                        ElseIf sPayload.StartsWith("Midea") = True Then
                            If oMidea IsNot Nothing Then oMidea.SendMideaCommand(sPayload, dVal)
                            Continue For
                        ElseIf sPayload.StartsWith("Hubspace") = True Then
                            If oHubspace IsNot Nothing Then oHubspace.SendHubspaceCommand(sPayload, dVal, sVal)
                            Continue For

                        ElseIf sPayload.StartsWith("Carrier") = True Then
                            If oCarrier IsNot Nothing Then oCarrier.SendCarrierCommand(sPayload, dVal, sVal)
                            Continue For


                        ElseIf sPayload.StartsWith("Omnilogic") = True Then
                            If oOmnilogic IsNot Nothing Then oOmnilogic.SendOmnilogicCommand(sPayload, dVal, sVal)
                            Continue For
                        ElseIf sPayload.StartsWith("Abode") = True Then
                            If oAbode IsNot Nothing Then oAbode.SendAbodeCommand(sPayload, dVal, oCAPI.Label)
                            Continue For

                        ElseIf sPayload.StartsWith("Orbit") = True Then
                            If oOrbit IsNot Nothing Then oOrbit.SendOrbitCommand(sPayload, dVal, oCAPI.Label)
                            Continue For
                        ElseIf sPayload.StartsWith("Hydrawise") Then
                            Dim sHydrawiseSource() As String = {""}
                            ' The ref's sources are checked against each controller's names. The
                            ' first source that begins with this prefix, a slash and a controller
                            ' name sends the command to that controller and ends the entry; if
                            ' none match, a debug line is logged.
                            If MQTTReceiveRefDictionary.TryGetValue(bNumber, sHydrawiseSource) Then

                                For iHydrawise As Integer = 0 To oArrHydrawise.Length - 1
                                    Dim sControllerName As List(Of String) = oArrHydrawise(iHydrawise).ControllerNames
                                    For Each sOneSource As String In sHydrawiseSource
                                        For Each sOneName As String In sControllerName
                                            If sOneSource.StartsWith("Hydrawise/" & sOneName) Then
                                                oArrHydrawise(iHydrawise).SendHydrawiseCommand(sPayload, dVal)
                                                GoTo NextControl


                                            End If
                                        Next


                                    Next
                                Next

                            End If

                            hsWritelog("branelorMQTT Debug", "SetIOMulti Unable to find Hydrawise controller for Ref " & bNumber.ToString)
                            Continue For

                        ElseIf sPayload.StartsWith("Switchbot") = True Then
                            If oSwitchbot IsNot Nothing Then oSwitchbot.SendSwitchbotCommand(sPayload, dVal, sVal)
                            Continue For

                        ElseIf sPayload.StartsWith("pool/") Then
                            ' Pool sources are tried first as a chlorinator command and then as a
                            ' general command. If both return False, the entry falls through to
                            ' the StatusType handling below.
                            Dim oPool As New Pool(sPayload, 0)
                            oPool.ChemControllerPayloadTemplate(oMQTT2) 'In case amount needs to be converted to mL

                            If oPool.ChlorinatorCommand(oMQTT2, dVal) = True Then
                                Continue For
                            ElseIf oPool.Command(oMQTT2, dVal, oCAPI.Label) Then
                                Continue For
                            End If

                        ElseIf sPayload.StartsWith("Broadlink/") Then
                            ' A zero value sends nothing. The second path segment is the target
                            ' IP, matched against the configured IPs after IPOnly, and the handler
                            ' object for that index is created on first use.
                            If oSetting2 = 0 Then Continue For
                            Dim sBroadPayload() As String = Split(sPayload, "/")
                            Dim sIP As String = sBroadPayload(1)
                            For iIP As Integer = 0 To gArrBroadlinkIP.Length - 1
                                If IPOnly(gArrBroadlinkIP(iIP)) = sIP Then
                                    If oBroadlinkUI(iIP) Is Nothing Then oBroadlinkUI(iIP) = New BroadlinkUI(iIP)
                                    Dim oVGP As Dictionary(Of String, VGPItem) = oMQTT2.GetVGP
                                    For Each kvp As KeyValuePair(Of String, VGPItem) In oVGP
                                        ' The VGP entry whose HSValue equals the value supplies
                                        ' the key, and the code played is the third path segment,
                                        ' a bar, and that key. When the entry has a topic, the
                                        ' feature value is updated and the device command is sent
                                        ' as well; otherwise only the value property is set.
                                        If kvp.Value.HSValue = oSetting2 Then
                                            oBroadlinkUI(iIP).BroadlinkPlayCodeAsync(sBroadPayload(2) & "|" & kvp.Key) 'play signal
                                            If oMQTT2.Topic <> "" Then
                                                hs.UpdateFeatureValueByRef(bNumber, oSetting2)
                                                CommandControllableDevice(oMQTT2, kvp.Key, oSetting2)

                                            Else
                                                hs.UpdatePropertyByRef(bNumber, EProperty.Value, oSetting2)

                                            End If
                                            Exit For
                                        End If
                                    Next
                                    ' Once the IP matches, the entry ends even when no VGP value
                                    ' matched. If no IP matches, the entry falls through to the
                                    ' StatusType handling.
                                    GoTo NextControl
                                End If
                            Next
                        ElseIf sPayload.StartsWith("YoLink/") AndAlso oYoLink IsNot Nothing Then
                            ' Only sources ending in :message pass the control string on; the
                            ' others send an empty string with the value.
                            If sPayload.EndsWith(":message") Then
                                oYoLink.Command(oMQTT2.Source, dVal, sVal)
                            Else
                                oYoLink.Command(oMQTT2.Source, dVal, "")

                            End If
                            Continue For

                        ElseIf sPayload.StartsWith("EcoNet/") AndAlso oEcoNet IsNot Nothing Then
                            oEcoNet.Command(oMQTT2, dVal)
                            Continue For
                        ElseIf IsHTTP(oMQTT2.Source) Then
                            Dim sHTTPIP As String = oMQTT2.Source.Replace(":Control", "").Substring(4)
                            Dim oHTTP As HttpURL = Nothing
                            For Each kvpHTTP As KeyValuePair(Of String, HttpURL) In HttpURLDictionary
                                Dim sHTTP2 As String = kvpHTTP.Value.HttpIPRaw
                                Dim iPos As Integer = InStr(sHTTP2, "//")
                                If iPos > 0 Then sHTTP2 = sHTTP2.Substring(iPos + 1)
                                sHTTP2 = sHTTP2.Replace(":", "-")
                                If sHTTPIP.StartsWith(sHTTP2) Then
                                    If oMQTT2.Source.EndsWith(":Control") Then
                                        ' Int32.MinValue and Int32.MaxValue act as stop and start
                                        ' commands for polling, and the feature value is set to
                                        ' the same sentinel. Any other value sends the expanded
                                        ' control string.
                                        If dVal = Int32.MinValue Then
                                            hs.UpdatePropertyByRef(bNumber, EProperty.Value, CDbl(Int32.MinValue))
                                            kvpHTTP.Value.StopPolling()
                                        ElseIf dVal = Int32.MaxValue Then
                                            hs.UpdatePropertyByRef(bNumber, EProperty.Value, CDbl(Int32.MaxValue))
                                            kvpHTTP.Value.StartPolling()
                                        Else
                                            kvpHTTP.Value.SendText(ExpandedPayload(sVal, oMQTT2), , , False)

                                        End If

                                    ElseIf oMQTT2.Source.EndsWith(":outletOn") Then
                                        ControlEmporiaOutlet(kvpHTTP.Value, bNumber, dVal)
                                    Else
                                        ' Text sources send the control string, and all other
                                        ' sources send the number as text; the result replaces the
                                        ' status marker when the template or topic is expanded.
                                        Dim sStatusValue As String
                                        If oMQTT2.StatusType = StatusTypes.Text Then
                                            sStatusValue = sVal
                                        Else
                                            sStatusValue = dVal.ToString
                                        End If

                                        ' A topic starting with URL/ is sent through this URL
                                        ' entry, and a topic that is itself HTTP goes out as a
                                        ' one-line publish list. Any equals signs in the topic and
                                        ' payload are escaped as \= so that the list entry splits
                                        ' at the right place.
                                        If oMQTT2.Topic.StartsWith("URL/") Then
                                            kvpHTTP.Value.SendText(ExpandedPayload(oMQTT2.Topic, oMQTT2, , , sStatusValue))
                                        ElseIf IsHTTP(oMQTT2.Topic) Then
                                            PublishPublist({oMQTT2.Topic.Replace("=", "\=") & "=" & ExpandedPayload(oMQTT2.Template, oMQTT2, , , sStatusValue).Replace("=", "\=")})
                                        Else
                                            kvpHTTP.Value.SendText(ExpandedPayload(oMQTT2.Template, oMQTT2, , , sStatusValue), ExpandedPayload(oMQTT2.Topic, oMQTT2, , , sStatusValue))
                                        End If
                                    End If
                                    GoTo NextControl

                                End If
                            Next

                        ElseIf sPayload.StartsWith("HS:") Then
                            ' The second colon field names the target plugin. Values -2, -3 and -4
                            ' disable, enable and restart it through a new PluginAction, which is
                            ' stored under gPluginActionId - 1 as read after it is constructed.
                            ' Other values fall through to the StatusType handling.
                            Dim sMQTT() As String = Split(sPayload, ":")
                            Dim sDevice As String = sMQTT(1)
                            If dVal = -2 Then
                                Dim oAct As New PluginAction(CPU.gPluginActionId)
                                PluginActionList.Add(gPluginActionId - 1, oAct)
                                oAct.PluginDisable(sDevice)
                                Continue For
                            ElseIf dVal = -3 Then
                                Dim oAct As New PluginAction(CPU.gPluginActionId)
                                PluginActionList.Add(gPluginActionId - 1, oAct)
                                oAct.PluginEnable(sDevice)
                                Continue For
                            ElseIf dVal = -4 Then
                                Dim oAct As New PluginAction(CPU.gPluginActionId)
                                PluginActionList.Add(gPluginActionId - 1, oAct)
                                oAct.PluginRestart(sDevice)
                                Continue For
                            End If
                        End If

                        ' Buttons, toggles and lists send one payload chosen by template markers
                        ' or by the VGP table. If nothing matches, sString stays empty and that
                        ' empty payload is still sent below.
                        If oMQTT2.StatusType = StatusTypes.Button OrElse oMQTT2.StatusType = StatusTypes.Toggle OrElse oMQTT2.StatusType = StatusTypes.List Then 'command topic
                            Dim bReturn As Boolean = False

                            ' For the scrolling-text source, a value of zero or less means the
                            ' control string itself is the text to send, and the marker checks
                            ' below are skipped.
                            If oMQTT2.Source.StartsWith("wled/") AndAlso oMQTT2.Source.EndsWith("ScrollingText") Then
                                If dVal <= 0 Then
                                    sString = sVal
                                    bReturn = True
                                Else

                                End If

                            End If
                            ' The checks run in priority order: a $$value marker sends the number,
                            ' then a $$LABEL: marker sends the control label, and otherwise the
                            ' value is looked up in the VGP table.
                            If bReturn = False AndAlso InStr(oMQTT2.Template, "$$value", CompareMethod.Text) > 0 Then
                                sString = dVal.ToString

                            ElseIf bReturn = False AndAlso InStr(oMQTT2.Template, "$$LABEL:", CompareMethod.Text) > 0 Then
                                sString = oCAPI.Label
                            ElseIf bReturn = False Then
                                ' The VGP entry whose HSValue equals the original value supplies
                                ' the payload: its status text when the template has $$STATUS:,
                                ' its control label when it has $$CONTROL:, and otherwise its key.
                                Dim oVGP As Dictionary(Of String, VGPItem) = oMQTT2.GetVGP
                                For Each kvp As KeyValuePair(Of String, VGPItem) In oVGP
                                    If kvp.Value.HSValue = oSetting2 Then
                                        If InStr(oMQTT2.Template, "$$STATUS:", CompareMethod.Text) > 0 Then
                                            sString = kvp.Value.HSStatus

                                        ElseIf InStr(oMQTT2.Template, "$$CONTROL:", CompareMethod.Text) > 0 Then
                                            sString = kvp.Value.HSControl
                                        Else
                                            sString = kvp.Key
                                        End If
                                        Exit For
                                    End If
                                Next


                            End If
                        ElseIf oMQTT2.StatusType = StatusTypes.Ramp Then
                            ' A ramp needs a companion ref giving the step rate. When RefList is
                            ' empty, the ref is read from the feature's pedkey extra data and
                            ' cached back in RefList, and the report is marked dirty so that the
                            ' cache is saved.
                            Dim iPedValue As Integer = 0
                            Dim sPedRef As String = oMQTT2.RefList
                            If sPedRef = "" Then
                                Dim oFeature As PlugExtraData = hs.GetPropertyByRef(bNumber, EProperty.PlugExtraData)
                                If Not oFeature Is Nothing Then
                                    If oFeature.ContainsNamed("pedkey") Then
                                        sPedRef = oFeature.Item("pedkey")
                                        oMQTT2.RefList = sPedRef
                                        oMQTT2.IsDirty = True
                                    End If

                                End If
                            End If

                            If IsNumeric(sPedRef) Then
                                Dim iPedRef As Integer = CInt(sPedRef)
                                If hs.DoesRefExist(iPedRef) Then

                                    iPedValue = hs.GetPropertyByRef(iPedRef, EProperty.Value)
                                End If
                            End If

                            ' Both levels are truncated to whole numbers by the Integer types. The
                            ' ramp starts only when the companion value is positive and the levels
                            ' differ.
                            Dim iCurrentLevel As Integer = hs.GetPropertyByRef(bNumber, EProperty.Value)
                            Dim iTargetLevel As Integer = CInt(dVal)
                            If iPedValue > 0 AndAlso iCurrentLevel <> iTargetLevel Then

                                ' Only one ramp may run per ref, so any running ramp is stopped
                                ' and removed before the new one is added under the same key.
                                If RampDictionary.ContainsKey(bNumber) = True Then
                                    RampDictionary(bNumber).Stop()
                                    RampDictionary.Remove(bNumber)
                                End If


                                ' The value marker becomes #2 for the timer. If the template holds
                                ' a <<...>> formula, the whole formula is replaced in the original
                                ' template instead: a<<x*2>>b gives iPos 2 and iPos2 7, and the
                                ' result is a#2b.
                                Dim sTemplate As String = Replace(oMQTT2.Template, "$$VALUE:", "#2", Compare:=CompareMethod.Text)
                                Dim iPos As Integer = InStr(oMQTT2.Template, "<<")
                                If iPos > 0 Then
                                    Dim iPos2 As Integer = InStr(iPos + 2, oMQTT2.Template, ">>")
                                    If iPos2 > 0 Then
                                        Dim sReplace As String = oMQTT2.Template.Substring(iPos - 1, iPos2 - iPos + 2)
                                        sTemplate = Replace(oMQTT2.Template, sReplace, "#2")
                                    End If
                                End If

                                Dim oRamp As New RampTimer(bNumber, sTemplate)
                                RampDictionary.Add(bNumber, oRamp)
                                ' Once the ramp timer is started, it owns the sends for this ref.
                                ' When no ramp starts, sString stays empty and the entry goes on
                                ' to the send step below.
                                oRamp.Start(iCurrentLevel, iTargetLevel, iPedValue, -1)
                                Continue For
                            End If
                        ElseIf oMQTT2.StatusType = StatusTypes.Number OrElse oMQTT2.StatusType = StatusTypes.NumberChange OrElse oMQTT2.StatusType = StatusTypes.Slider Then 'status topic
                            sString = dVal.ToString
                            ' A template that sets brightness is sent a second time by
                            ' ResendThread about two seconds later.
                            If InStr(oMQTT2.Template, """brightness""", CompareMethod.Text) > 0 Then
                                bResend = True
                            End If
                        ElseIf oMQTT2.StatusType = StatusTypes.Text Then
                            sString = sVal
                            ' A serial source whose control has a use set and whose value is one
                            ' of the Int32 sentinels manages the port instead of sending text.
                            ' Underscores in the second segment are turned back into colons to
                            ' find the port key.
                            If oMQTT2.Source.Length > "Serial/".Length AndAlso oMQTT2.Source.StartsWith("Serial/") = True Then
                                If oCAPI.ControlUse <> EControlUse.NotSpecified AndAlso (dVal = Int32.MaxValue OrElse dVal = Int32.MinValue) Then
                                    Dim sCode() As String = oMQTT2.Source.Replace("_", ":").Split("/")
                                    If sCode.Length > 1 AndAlso SerialDictionary.ContainsKey(sCode(1)) Then
                                        SerialDictionary(sCode(1)).ManagePort(dVal)
                                        Continue For
                                    End If
                                End If

                            End If

                        ElseIf oMQTT2.StatusType = StatusTypes.RGBW Then  'RGB
                            ' With no string given, the colour is rebuilt from the numeric value
                            ' before RgbToRgb formats it.
                            If sVal = "" Then sVal = DecimalToRGB(dVal)

                            sString = RgbToRgb(sVal)
                        ElseIf oMQTT2.StatusType = StatusTypes.ColorXY Then 'RGBDIM
                            ' The colour is sent as a JSON colour-and-brightness object from
                            ' RGB_Dec and is always queued for a resend. Any pending resend for
                            ' this source is removed first, so that the Add below stores the new
                            ' value under that key.
                            If sVal = "" Then sVal = DecimalToRGB(dVal)
                            sString = RGB_Dec(sVal)
                            bResend = True
                            If ResendList.ContainsKey(sPayload) Then ResendList.Remove(sPayload)
                        ElseIf oMQTT2.StatusType = StatusTypes.ColorHSB Then 'HSB
                            If sVal = "" Then sVal = DecimalToRGB(dVal)

                            ' The one prefixed source gets the hex colour with a leading #, and
                            ' the others get HSB text. Setting dVal to -1 passes -1 to the device
                            ' command instead of the numeric colour.
                            If oMQTT2.Source.StartsWith("wled/") Then
                                sString = "#" & sVal
                                dVal = -1
                            Else
                                sString = RgbToHsb(sVal)
                                dVal = -1
                            End If
                        ElseIf oMQTT2.StatusType = StatusTypes.ColorPicker Then 'CIE
                            sString = "#" & sVal
                        ElseIf oMQTT2.StatusType = StatusTypes.Sign Then

                            ' CInt rounds halves to even, so 2.5 sends 2 and 3.5 sends 4.
                            sString = CInt(dVal).ToString
                        Else

                            ' A status type with no case here is logged and ends the entry without
                            ' sending anything.
                            hsWritelog(PLUGIN_NAME, "SetIOMulti Control type " & oCAPI.ControlType.ToString & " Not recognized For device " & bNumber.ToString)
                            Continue For
                        End If

                        Dim sMQTT1 As String = sPayload
                        Dim bExternal As Boolean = False

                        ' Three prefixes go to helper objects. bExternal is True when the helper
                        ' has sent the command itself; otherwise the payload goes out through
                        ' CommandControllableDevice below.
                        If sMQTT1.StartsWith("wled/") Then
                            Dim oWLED As New WLED(sMQTT1, oMQTT2.Broker)

                            bExternal = oWLED.WLEDCommand(CInt(bNumber), sString)
                            oWLED = Nothing
                        ElseIf sMQTT1.StartsWith("shellies/") Then

                            Dim oShelly As New Shelly(sMQTT1, oMQTT2.Broker)
                            bExternal = oShelly.ShellyCommand(CInt(bNumber), sString)
                            oShelly = Nothing
                        ElseIf sMQTT1.Contains("/Jacuzzi:") Then
                            Dim sMQTT2() As String = sMQTT1.Split("/")
                            ' The serial key is the second path segment with underscores turned
                            ' into colons. A key missing from SerialDictionary throws, and the
                            ' outer Catch ends the call.
                            Dim oSerialC As SerialDevice = SerialDictionary(sMQTT2(1).Replace("_", ":"))
                            oSerialC.SendJacuzzi(oMQTT2, sString)
                            bExternal = True

                        End If
                        If bExternal = False Then CommandControllableDevice(oMQTT2, sString, dVal)

                        ' Entries are queued before the worker is scheduled. Each call schedules
                        ' one worker, and that worker sends and clears everything in ResendList.
                        If bResend = True Then
                            ResendList.Add(sPayload, sString)
                            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf ResendThread))

                        End If
                    End If
                Else    'HS Dimmer/RGB Commands (Need to handle RGB only devices (DevType.RGB and devices with HSB and RGBOnly a true))
                    'bNumber is HS device.  Look for another device
                    Dim exEventValue As PlugExtraData = Nothing
                    ' The ref has no source of its own, so it is handled as one member of a
                    ' multi-value device. Extra data named hsb or csv on the feature gives the
                    ' owning ref directly, and hsb also marks it as HSB-only.
                    Dim bHSBOnly As Boolean = False
                    Dim oFeature As HsFeature = hs.GetFeatureByRef(bNumber)
                    If Not oFeature Is Nothing Then
                        exEventValue = oFeature.PlugExtraData
                        If Not exEventValue Is Nothing Then
                            If exEventValue.ContainsNamed("hsb") Then
                                bHSBOnly = True
                                oRef = CInt(exEventValue.Item("hsb"))
                            ElseIf exEventValue.ContainsNamed("csv") Then
                                oRef = CInt(exEventValue.Item("csv"))
                            End If
                        End If
                    End If

                    ' Without that extra data, the parent device is found and its associated
                    ' features are searched for an HSB or CSV source whose pedkey array lists this
                    ' ref.
                    If oRef = -1 Then
                        oRef = GetDeviceRefWithFeature(bNumber)

                        Dim oAssociated As HashSet(Of Integer) = hs.GetPropertyByRef(oRef, EProperty.AssociatedDevRefs)
                        For Each iAssociated As Integer In oAssociated
                            If MQTTReceiveRefDictionary.ContainsKey(iAssociated) Then
                                Dim sPayload As String = MQTTReceiveRefDictionary(iAssociated)(0)
                                If MQTTReceiveDictionary.ContainsKey(sPayload) Then
                                    Dim oPayload As MqttReport = MQTTReceiveDictionary(sPayload)
                                    If oPayload.StatusType = StatusTypes.ColorHSB OrElse oPayload.StatusType = StatusTypes.CSV Then
                                        Dim oFeature2 As HsFeature = hs.GetFeatureByRef(iAssociated)
                                        Dim oEV2 As PlugExtraData = oFeature2.PlugExtraData
                                        If Not oEV2 Is Nothing AndAlso oEV2.NamedCount > 0 Then
                                            ' pedkey holds a JSON integer array of member refs,
                                            ' for example [12,13,14]. Three members under an HSB
                                            ' source mark the device as HSB-only.
                                            Dim iHSB() As Integer = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Integer())(oEV2.Item("pedkey"), New JsonSerializerSettings)
                                            If Not iHSB Is Nothing AndAlso IsArray(iHSB) Then
                                                Dim oBuild As New System.Text.StringBuilder
                                                Dim bFound As Boolean = False
                                                For Each iItem As Integer In iHSB
                                                    If iItem = bNumber Then
                                                        bFound = True
                                                        oRef = iAssociated
                                                        bHSBOnly = (iHSB.Length = 3 AndAlso oPayload.StatusType = StatusTypes.ColorHSB)
                                                        Exit For
                                                    End If
                                                Next

                                            End If

                                        End If
                                    End If
                                End If
                            End If

                        Next
                    End If
                    ' The owner must have a source of its own. If its report has no RefList,
                    ' GetMasterFeatureRef looks for a report whose RefList names this member, and
                    ' -1 leaves the owner without a send.
                    If oRef <> -1 AndAlso MQTTReceiveRefDictionary.ContainsKey(oRef) Then
                        Dim oMQTT2 As MqttReport = MQTTReceiveDictionary((MQTTReceiveRefDictionary(oRef)(0)))
                        Dim sRefList As String = oMQTT2.RefList
                        If sRefList = "" Then
                            oRef = GetMasterFeatureRef(bNumber)
                            If oRef <> -1 Then
                                oMQTT2 = MQTTReceiveDictionary((MQTTReceiveRefDictionary(oRef)(0)))
                                sRefList = oMQTT2.RefList

                            End If
                        End If
                        ' Whatever the extra data said, the owner's status type decides at this
                        ' point whether the HSB path is used.
                        bHSBOnly = (oMQTT2.StatusType = StatusTypes.ColorHSB)
                        If oRef <> -1 Then
                            Dim sRefs() As String = sRefList.Split(",")
                            If bHSBOnly Then
                                Dim oBuild As New System.Text.StringBuilder

                                ' The HSB text lists every member in RefList order, rounded to
                                ' whole numbers, with the new value in place of the current one.
                                ' RefList 12,13,14 with ref 13 set to 50.4 and the others at 200
                                ' and 80 gives 200,50,80.
                                For iPos As Integer = 0 To sRefs.Length - 1
                                    Dim iRef As Integer = CInt(sRefs(iPos)) 'Device level of member
                                    If iRef = bNumber Then
                                        oBuild.Append(Math.Round(dVal, 0).ToString)
                                    Else
                                        oBuild.Append(Math.Round(hs.GetPropertyByRef(iRef, EProperty.Value), 0).ToString)
                                    End If

                                    If iPos < sRefs.Length - 1 Then oBuild.Append(",")
                                Next
                                sString = oBuild.ToString
                                If oMQTT2.Source.StartsWith("wled/") Then
                                    ' The HSB text is turned into a decimal RGB value and then
                                    ' into hex with a leading #, for the one prefix that takes
                                    ' colours that way.
                                    sString = "#" & DecimalToRGB(CInt(HSBtoRGB(sString)))

                                    Dim oWLED As New WLED(oMQTT2.Source, oMQTT2.Broker)


                                    If oWLED.WLEDCommand(oRef, sString) = False Then
                                        CommandControllableDevice(oMQTT2, sString, -1)
                                    End If
                                    oWLED = Nothing

                                Else

                                    CommandControllableDevice(MQTTReceiveDictionary(MQTTReceiveRefDictionary(oRef)(0)), sString, -1)
                                End If
                            Else
                                ' For other multi-value devices, the member's position in RefList
                                ' is found and the raw control value is sent with that position in
                                ' place of the value, once per source of the owner.
                                Dim sSource() As String = MQTTReceiveRefDictionary(oRef)
                                For Each sOneSource As String In sSource
                                    Dim oOneMQTT As MqttReport = MQTTReceiveDictionary(sOneSource)
                                    Dim sTopics2() As String = oOneMQTT.Topic.Split(";")
                                    For iPos As Integer = 0 To sRefs.Length - 1
                                        If sTopics2.Length < iPos Then Exit For 'Shouldn't happen under normal circumstances when the list is properly created
                                        If sRefs(iPos) = bNumber.ToString Then
                                            sString = oCAPI.ControlValue.ToString
                                            CommandControllableDevice(MQTTReceiveDictionary(MQTTReceiveRefDictionary(oRef)(0)), sString, iPos)

                                            Exit For
                                        End If
                                    Next
                                Next
                            End If

                        End If
                    Else
                        ' A ref with no owner device is simply set to the requested value in
                        ' HomeSeer, and nothing is published.
                        hs.UpdateFeatureValueByRef(bNumber, dVal)
                    End If
                End If


' The target of the GoTo jumps above, so a match found inside a nested loop ends the current entry
' and moves to the next one.
NextControl:
            Next


        Catch ex As Exception
            ' The message labels the second field bNumber but logs bBoolean, which is never
            ' changed from False.
            hsWritelogEx("branelorMQTT Debug", "SetIOMulti Ref=" & bNumber.ToString & ", bNumber=" & bBoolean.ToString & ", Value=" & sString, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Switches an outlet through an HTTP PUT. The source must end in outletOn, its device id is
    ''' read from the payload of the matching deviceGid source, and a successful reply updates the
    ''' outlet's own report and device.
    ''' </summary>
    Public Sub ControlEmporiaOutlet(oHTTP As HttpURL, iRef As Integer, nControlValue As Double)
        Dim sRef As String = iRef.ToString

        Dim sSource() As String = MQTTReceiveRefDictionary(iRef)
        If sSource Is Nothing OrElse sSource(0).EndsWith("outletOn") = False Then
            hsWritelog(PLUGIN_NAME, "Unable to control outlet " & sRef & " because association is not for an outlet")
            Exit Sub

        Else
            Dim sEndpoint As String = sSource(0)
            Dim sMeterEndpoint As String = Replace(sEndpoint, "outletOn", "deviceGid")
            If MQTTReceiveDictionary.ContainsKey(sMeterEndpoint) = False Then
                hsWritelog(PLUGIN_NAME, "Unable to control outlet " & sRef & " because endpoint " & sMeterEndpoint & " could not be found")
                Exit Sub
            End If

            Dim sDeviceGid As String = MQTTReceiveDictionary(sMeterEndpoint).Payload
            Dim sOnOff As String
            If nControlValue <> 0 Then
                sOnOff = "true"
            Else
                sOnOff = "false"
            End If
            ' The device id goes into the JSON unquoted and the state as a bare true or false, for
            ' example
            ' {"deviceGid":42,"outletOn":true,"parentDeviceGid":null,"parentChannelNum":null}.
            Dim sMessage As String = "{""deviceGid"":" & sDeviceGid & ",""outletOn"":" & sOnOff & ",""parentDeviceGid"":null,""parentChannelNum"":null}"


            ' The base URL comes from the EmporiaURL key in the ini file, with the default shown
            ' used when the key is absent.
            Dim sControlURL As String = hs.GetINISetting("General", "EmporiaURL", "https://api.emporiaenergy.com", MQTT_INI_FILE) & "/devices/outlet"
            Dim sResponse As String = oHTTP.SendText(sMessage, sControlURL, HTTP_PUT, False)
            ' A reply starting with ~ is treated as an error. Its text after the ~ is published
            ' internally on URL/ plus the part of the source before the first colon plus .Error,
            ' so a source abc:outletOn reports on URL/abc.Error.
            If sResponse.StartsWith("~") Then
                Dim iPos As Integer = InStr(sEndpoint, ":")
                If iPos > 0 Then
                    SendMQTTInternal("URL/" & sEndpoint.Substring(0, iPos - 1) & ".Error", sResponse.Substring(1))
                End If
            Else
                ' On success, the outletOn value from the reply becomes the report's payload and
                ' the device value is refreshed from it.
                If MQTTReceiveDictionary.ContainsKey(sEndpoint) Then
                    Dim oReport As MqttReport = MQTTReceiveDictionary(sEndpoint)
                    With oReport
                        .Payload = GetJSONItem("outletOn", sResponse)
                        .IsDirty = True
                    End With
                    SetDeviceValueString(oReport)
                End If
            End If

        End If


    End Sub

    ''' <summary>
    ''' Returns the first receive ref whose first source lists iRef in its comma-separated RefList,
    ''' or -1. Reports with an empty RefList are skipped, and a failing lookup is logged and also
    ''' gives -1.
    ''' </summary>
    Private Function GetMasterFeatureRef(iRef As Integer) As Integer
        Try
            Dim sRef As String = iRef.ToString

            For Each kvpReceive As KeyValuePair(Of Integer, String()) In MQTTReceiveRefDictionary
                Dim sList As String = MQTTReceiveDictionary(kvpReceive.Value(0)).RefList 'Reflist of mqttreport
                If sList <> "" Then 'RGB sources are not applicable
                    Dim sRefs() As String = sList.Split(",")

                    For Each sRef2 As String In sRefs
                        If sRef2 = sRef Then Return kvpReceive.Key
                    Next
                End If
            Next
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "GetMasterFeatureRef iRef=" & iRef.ToString, ex)

        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Copies the device's associated refs into a new list; a missing device or one with no
    ''' associations gives an empty list.
    ''' </summary>
    Private Function GetFeatureList(dvRef As Integer) As List(Of Integer)
        Dim oList As New List(Of Integer)
        Dim oHSD As HsDevice = hs.GetDeviceByRef(dvRef)
        If Not oHSD Is Nothing Then
            If oHSD.AssociatedDevices.Count > 0 Then
                Dim oHash As HashSet(Of Integer) = oHSD.AssociatedDevices
                For Each i As Integer In oHash
                    oList.Add(i)
                Next

            End If
        End If

        Return oList
    End Function


    Public Function GetJuiDeviceConfigPage() As String
        Return ""
    End Function

    Protected Function OnDeviceConfigChange() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The post data starts with a page id (a key of WebPageDictionary), and the matching page
    ''' object answers first. The same data is then queued as a Postback and the wait handle is
    ''' signalled, so a worker can go on with it after the reply.
    ''' </summary>
    Public Function PostBackProc(pageName As String, data As String, user As String, userRights As Integer) As String
        For Each kvp As KeyValuePair(Of String, Object) In WebPageDictionary
            If data.StartsWith(kvp.Key) Then
                If Not kvp.Value Is Nothing Then
                    Dim sResponse As String = kvp.Value.postBackProc(pageName, data, user, userRights)


                    Dim oPB As Postback
                    oPB.AspObject = kvp.Value
                    oPB.AssociationTable = False
                    oPB.Data = data
                    SyncLock PostbackQueue.SyncRoot
                        PostbackQueue.Enqueue(oPB)

                    End SyncLock
                    oPostbackQueueWaiting.Set()

                    Return sResponse
                End If
            End If
        Next
        ' With no page id match, this one fixed request gets a back-navigation reply, and every
        ' other request gets an empty string.
        If pageName = "MQTT.html" AndAlso data = "editcounts=1" Then
            Return "[""PAGE_back"",""-2""]"
        End If

        Return ""
    End Function

    ''' <summary>
    ''' The trigger and action lists are wrapped as synchronized SortedLists, so callers on other
    ''' threads go through the locking wrappers, while the _Sync fields keep the unwrapped lists.
    ''' </summary>
    Public Sub New()
        colTrigs_Sync = New SortedList
        colTrigs = SortedList.Synchronized(colTrigs_Sync)
        colActs_Sync = New SortedList
        colActs = SortedList.Synchronized(colActs_Sync)
    End Sub

    ''' <summary>
    ''' Reads a public property of this instance by name through reflection, passing parms as index
    ''' arguments. An unknown name is logged and gives Nothing, as does any exception.
    ''' </summary>
    Public Function PluginPropertyGet(proc As String, parms As Object()) As Object
        Try

            Dim t As Type = Me.GetType

            ' get the public instance property called "proc"
            Dim pi As PropertyInfo = t.GetProperty(proc)
            If pi Is Nothing Then
                hsWritelog(PLUGIN_NAME, "Property " & proc & " does Not exist In this plugin.")
                Return Nothing
            End If

            Return pi.GetValue(Me, parms)

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PluginPropertyGet Error In PluginPropertyGet ", ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets a public property by name through reflection. An unknown name is logged, after which
    ''' SetValue on Nothing throws, and that exception is logged by the Catch.
    ''' </summary>
    Public Sub PluginPropertySet(proc As String, value As Object)

        Try

            Dim t As Type = Me.GetType


            ' get the public instance property called "proc"
            Dim pi As PropertyInfo = t.GetProperty(proc)
            If pi Is Nothing Then
                hsWritelog(PLUGIN_NAME, "Property " & proc & " does Not exist in this plugin.")
            End If
            pi.SetValue(Me, value, Nothing)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PluginPropertySet Error in PluginPropertySet ", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Maps a script-facing function name to its method. Names with no match are logged and return
    ''' an empty string, and an exception is logged and returns Nothing.
    ''' </summary>
    Public Function PluginFunction(proc As String, parms As Object()) As Object
        Try
            If proc = "SendMqttMessage" Then
                Return SendMqttMessage(parms)

            ElseIf proc = "ReceiveMqttMessage" Then
                Return ReceiveMqttMessage(parms)
            ElseIf proc = "RegisterTopicReceivedScript" Then
                Return RegisterTopicReceivedScript(parms)
            ElseIf proc = "SendSignMessage" Then
                Return SendSignMessage(parms)
            ElseIf proc = "SendVoiceMonkey" Then
                SendVoiceMonkey(parms)
                Return ""
            ElseIf proc = "EditPropertyByRef" Then
                Return EditPropertyByRef(parms(0), parms(1), parms(2))
            ElseIf proc = "EditPropertyByTopic" Then

                Return EditPropertyByTopic(parms(0), parms(1), parms(2))
            ElseIf proc = "ClearVSP" Then
                Return ClearVSP(parms(0))
            ElseIf proc = "AddVSP" Then
                Return AddVSP(parms(0), parms(1), parms(2), parms(3), parms(4))

            ElseIf proc = "CreateCustomDatabase" Then
                Return CreateCustomDatabase(parms)

            ElseIf proc = "SaveToCustomDatabase" Then
                Return SaveToCustomDatabase(parms)

            ElseIf proc = "Replacement" Then
                Return Replacement(parms)
            ElseIf proc = "ReadDatabase" Then
                ' parms is padded to three items. An empty start becomes 30 seconds before now,
                ' and an empty end becomes now, so a call with only a ref reads the last half
                ' minute.
                ReDim Preserve parms(2)
                If parms(1) = "" Then
                    parms(1) = DateAdd(DateInterval.Second, -30, Now).ToString
                End If
                If parms(2) = "" Then parms(2) = Now.ToString
                Dim dStart As Date = parms(1)
                Dim dEnd As Date = parms(2)
                Dim sFieldName As String = ""
                ' The ref must be in InfluxFieldNameDictionary, and the field name it maps to
                ' selects the rows. Which query form is built depends on gExternalDatabase; an
                ' option with no branch returns Nothing at the end.
                If InfluxFieldNameDictionary.TryGetValue(CInt(parms(0)), sFieldName) Then
                    If gExternalDatabase = ExternalDatabaseOption.InfluxDB2 Then

                        Dim sInfluxSQL2 As String = Influx2SQL(sFieldName, CStr(parms(1)), CStr(parms(2)))

                        Dim sResult As String = GetInflux2(sInfluxSQL2)
                        Dim iPos As Integer = InStr(sResult, """values""")
                        If iPos = 0 Then Return sResult
                        ' When the reply holds "values", the text kept starts ten characters after
                        ' the opening quote of that key and drops the last seven characters of the
                        ' reply. A reply without the key is returned whole.
                        sResult = sResult.Substring(iPos + 9, sResult.Length - 16 - iPos)
                        Return sResult
                    ElseIf gExternalDatabase = ExternalDatabaseOption.InfluxDB Then
                        Dim sInfluxSQL As String = InfluxSQL(sFieldName, CStr(parms(1)), CStr(parms(2)))

                        Dim sResult As String = GetInflux(sInfluxSQL)
                        Dim iPos As Integer = InStr(sResult, """values""")
                        If iPos = 0 Then Return sResult
                        sResult = sResult.Substring(iPos + 9, sResult.Length - 16 - iPos)
                        Return sResult
                    ElseIf gExternalDatabase = ExternalDatabaseOption.MySQL Then

                        ' When gInfluxDateFormat is 1, the stored dates are UTC, so the local
                        ' range is converted before SQLDate formats it.
                        If gInfluxDateFormat = 1 Then
                            'Convert the date range to UTC (GMT) Values
                            dStart = dStart.ToUniversalTime()
                            dEnd = dEnd.ToUniversalTime()
                        End If
                        Dim sDevice() = sFieldName.Split(",")
                        ' Only the first comma field is the device name. Backslashes are doubled
                        ' and double quotes are repeated so the name stays inside the quoted
                        ' literal; the next branch does only the quote doubling.
                        Dim sDeviceName As String = sDevice(0).Replace("\", "\\").Replace(Chr(34), Chr(34) & Chr(34))

                        Dim sSQL As String = "SELECT " & "LastDate".ToLower & ",value FROM " & gInfluxTable.ToLower & " WHERE device=" & Chr(34) & sDeviceName & Chr(34) & " And " & "LastDate".ToLower & ">=" & SQLDate(dStart) & " And " & "LastDate".ToLower & "<=" & SQLDate(dEnd)
                        Return GetMySQL(sSQL)
                    ElseIf gExternalDatabase = ExternalDatabaseOption.SQLServer Then

                        If gInfluxDateFormat = 1 Then
                            'Convert the date range to UTC (GMT) Values
                            dStart = dStart.ToUniversalTime()
                            dEnd = dEnd.ToUniversalTime()
                        End If
                        Dim sDevice() = sFieldName.Split(",")
                        Dim sDeviceName As String = sDevice(0).Replace(Chr(34), Chr(34) & Chr(34))

                        Dim sSQL As String = "SELECT LastDate,value FROM " & gInfluxTable & " WHERE device=" & Chr(34) & sDeviceName & Chr(34) & " And LastDate>=" & SQLDate(dStart) & " And LastDate<=" & SQLDate(dEnd)
                        Return GetSQLServer(sSQL)
                    End If

                Else
                    hsWritelog(PLUGIN_NAME, "ReadDatabase attempt of ref " & parms(0) & " which Is Not in database")
                    Return ""
                End If
            ElseIf proc = "WriteDatabase" Then
                Return WriteInflux(parms)

            ElseIf proc = "ExecuteDatabaseCommand" Then
                Return ExecuteInflux(parms(0))

            ElseIf proc = "PagePreLoad" Then
                ' parms(1) is split on ? rather than &. The first part is stored under the key
                ' parms(0) and each later part under the text before its =, so page?a=1?b=2 gives
                ' three entries. A repeated key makes Add throw, and the Catch logs it.
                Dim dQuery As New Dictionary(Of String, String)
                If parms.Length = 2 AndAlso parms(1) <> "" Then
                    Dim sQuery() As String = parms(1).split("?")
                    dQuery.Add(parms(0), sQuery(0))

                    If sQuery.Length > 1 Then
                        For iQuery As Integer = 1 To sQuery.Length - 1
                            Dim sQue() As String = sQuery(iQuery).Split("=")
                            dQuery.Add(sQue(0), sQue(1))
                        Next
                    End If


                End If
                Return PagePreLoad(parms(0), dQuery)
            ElseIf proc = "Name" Then
                Return PLUGIN_NAME
            ElseIf proc = "Shutdown" Then
                ' Shutdown is carried out as a restart of this plugin through a new PluginAction.
                Dim oAct As New PluginAction(CPU.gPluginActionId)
                PluginActionList.Add(gPluginActionId - 1, oAct)
                oAct.PluginRestart(PLUGIN_NAME)
                Return ""
            Else

                hsWritelog(PLUGIN_NAME, "PluginFunction Method " & proc & " does Not exist in this plugin.")

                Return ""
            End If


        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PluginFunction Error in PluginProc ", ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a query on the value column of gInfluxTable for one device over a local time range
    ''' converted to UTC. The brackets nest as WHERE ((start And end) And (device=...)), and the
    ''' outer bracket is closed after the filter. Backslashes and single quotes in the name are
    ''' escaped.
    ''' </summary>
    Private Function InfluxSQL(sFieldName As String, sStartDate As String, sEndDate As String) As String
        Dim sTimeField As String = "time"

        Dim sFilter As StringBuilder = New StringBuilder
        sFilter.Append(" WHERE ")

        sFilter.Append("(")
        sFilter.Append("(")
        sFilter.Append(InfluxDateWhereGE(TimeZoneInfo.ConvertTimeToUtc(CDate(sStartDate), TimeZoneInfo.Local)))

        sFilter.Append(" And ")
        sFilter.Append(InfluxDateWhereLT(TimeZoneInfo.ConvertTimeToUtc(CDate(sEndDate), TimeZoneInfo.Local)))
        sFilter.Append(")")

        sFilter.Append(" And (device=" & "'" & sFieldName.Replace("\", "\\").Replace("'", "\'") & "'" & ")")
        Dim sFilter2 As String = sFilter.ToString

        Dim sDBCommand As New System.Text.StringBuilder

        sDBCommand.Append("SELECT value FROM ")
        sDBCommand.Append(gInfluxTable)
        sDBCommand.Append(sFilter2)
        sDBCommand.Append(")")
        sDBCommand.Append(" ORDER BY ")
        sDBCommand.Append(sTimeField)
        Return sDBCommand.ToString
    End Function

    ''' <summary>
    ''' Builds a pipeline query over gInfluxBucket: a time range, the measurement named by
    ''' gInfluxTable, the value field, and an optional device filter. Only the device, value and
    ''' time columns are kept, sorted by time ascending.
    ''' </summary>
    Private Function Influx2SQL(sFieldName As String, sStartDate As String, sEndDate As String) As String

        Dim sResult As String
        Dim iDec As Integer = 0

        Dim sCurrentDate As String
        sCurrentDate = Now.ToString

        Dim sDBCommand As New System.Text.StringBuilder
        Dim dtStart As Date = CDate(sStartDate).ToUniversalTime()
        Dim dtEnd As Date = CDate(sEndDate).ToUniversalTime()
        ' A reversed range is swapped, so the range start is never after its stop.
        If dtStart > dtEnd Then
            Dim dtTemp As Date = dtStart
            dtStart = dtEnd
            dtEnd = dtTemp
        End If

        Dim sFilter2 As New System.Text.StringBuilder
        sFilter2.Append("from(bucket: " & Chr(34))
        sFilter2.Append(gInfluxBucket)
        sFilter2.Append(Chr(34) & ") |> range(start: ")
        ' The u format does not convert time zones, which is why both dates were made universal
        ' first; changing its space to T gives an ISO timestamp ending in Z.
        sFilter2.Append(Replace(dtStart.ToString("u"), " ", "T"))
        sFilter2.Append(", stop: ")
        sFilter2.Append(Replace(dtEnd.ToString("u"), " ", "T"))
        sFilter2.Append(") |> filter(fn: (r) => r._measurement == " & Chr(34))
        sFilter2.Append(gInfluxTable)
        sFilter2.Append(Chr(34) & ") |> filter(fn: (r) => r._field == " & Chr(34) & "value" & Chr(34) & ")")
        ' An empty field name leaves out the device filter, so every device in the measurement is
        ' returned. Backslashes and double quotes are escaped so the name stays inside the quoted
        ' string.
        If sFieldName <> "" Then
            sFilter2.Append(" |> filter(fn: (r) => r.device == " & Chr(34))
            sFilter2.Append(sFieldName.Replace("\", "\\").Replace(Chr(34), "\" & Chr(34)))
            sFilter2.Append(Chr(34) & ")")
        End If
        sFilter2.Append(" |> keep(columns: [" & Chr(34) & "device" & Chr(34) & "," & Chr(34) & "_value" & Chr(34) & "," & Chr(34) & "_time" & Chr(34) & "])")
        Dim sDesc As String
        Dim sColumn As String

        sDesc = "false"
        sColumn = "_time"
        sFilter2.Append(" |> sort(columns:[" & Chr(34))
        sFilter2.Append(sColumn)
        sFilter2.Append(Chr(34) & "], desc: ")
        sFilter2.Append(sDesc)
        sFilter2.Append(")")


        sResult = sFilter2.ToString

        sFilter2 = Nothing
        Return sResult

    End Function

    ''' <summary>
    ''' Always reports Ok. Only the first ten reads are logged, so that polling does not flood the
    ''' debug log; the setter ignores its value.
    ''' </summary>
    Public Property Status() As HomeSeer.PluginSdk.PluginStatus
        Get
            If iStatusCount < 10 Then
                hsWritelog("branelorMQTT Debug", "HS Request InterfaceStatus")
                iStatusCount += 1
            End If
            Return PluginStatus.Ok
        End Get
        Set(ByVal value As PluginStatus)

        End Set
    End Property

    ''' <summary>
    ''' Blocks the caller, checking once a second, until start-up completes, then builds the page
    ''' with empty user details and zero rights.
    ''' </summary>
    Public Function PagePreLoad(FunctionID As String, Query As Dictionary(Of String, String)) As String 'If a webpage is defined for a plugin, then this function is triggered prior to the page building (not used by mcsmqtt, for use by other plugins)
        Try
            If gInitializationComplete = False Then
                Console.WriteLine("Waiting for Initiallization prior to delivering browser request")
                hsWritelog("branelorMQTT Debug", "Waiting for Initiallization prior to delivering browser request")
                Do Until gInitializationComplete = True
                    Thread.Sleep(1000)
                Loop
            End If

            Return GetPagePlugin(FunctionID, "", 0, Query)

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PagePreLoad", ex)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Waits two seconds, then sends every pending resend with value 0 and clears the list. Any
    ''' exception ends the pass without logging, and the list is cleared only when every send
    ''' succeeds.
    ''' </summary>
    Private Sub ResendThread()
        Try
            Thread.Sleep(2000)
            For Each kvp As KeyValuePair(Of String, String) In ResendList
                CommandControllableDevice(MQTTReceiveDictionary(kvp.Key), kvp.Value, 0)
            Next
            ResendList.Clear()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads the last six hex characters as red, green and blue, and uses the largest as
    ''' brightness. For #FF8000 the result is {"color":{"r":255,"g":128,"b":0},"brightness":255}.
    ''' Shorter input gives all zeros.
    ''' </summary>
    Private Function RGB_Dec(sRGB As String) As String
        Dim iBrightness As Integer
        Dim r As Integer
        Dim g As Integer
        Dim b As Integer

        Dim i16 As Integer = sRGB.Length
        If sRGB.Length >= 6 Then
            r = Convert.ToInt32(sRGB.Substring(i16 - 6, 2), 16)
            g = Convert.ToInt32(sRGB.Substring(i16 - 4, 2), 16)
            b = Convert.ToInt32(sRGB.Substring(i16 - 2, 2), 16)
        Else
            r = 0
            g = 0
            b = 0
        End If

        iBrightness = r
        If iBrightness < g Then iBrightness = g
        If b > iBrightness Then iBrightness = b
        Return "{" & Chr(34) & "color" & Chr(34) & ":" & "{" & Chr(34) & "r" & Chr(34) & ":" & r.ToString & "," & Chr(34) & "g" & Chr(34) & ":" & g.ToString & "," & Chr(34) & "b" & Chr(34) & ":" & b.ToString & "}," & Chr(34) & "brightness" & Chr(34) & ":" & iBrightness.ToString & "}"
    End Function

    ''' <summary>
    ''' Stops in stages, each with its own Try, so that a failure in one stage does not skip the
    ''' stages after it. gShutdown is set first, and gShutdown2 together with the queue signals lets
    ''' worker threads wake up and see that they must stop.
    ''' </summary>
    Public Sub OnShutdown()

        Try

            hsWritelog(PLUGIN_NAME, "Shutdown " & PLUGIN_NAME)
            gShutdown = True
            ' EcoNet.exe is told to stop while the clients are still connected.
            If oEcoNet IsNot Nothing Then oEcoNet.StopEcoNet()
            Try
                ' MQTT clients and timers are stopped before the devices are saved. Setting each
                ' loop variable to Nothing only clears the local copy, and the dictionaries keep
                ' their entries.
                ResetMQTTClient()

                CpuTimer.Stop()
                CpuTimer = Nothing

                PeriodicStatusTimer.Stop()
                PeriodicStatusTimer = Nothing

                WANTimer.Stop()
                WANTimer = Nothing
                For Each oRamp As RampTimer In RampDictionary.Values
                    oRamp.Stop()
                    oRamp = Nothing
                Next
                For Each oPoll As PollTimer In PollDictionary.Values
                    oPoll.Stop()
                    oPoll = Nothing
                Next


            Catch ex As Exception
            End Try
            If oBLECommon IsNot Nothing Then

                ' On Linux the separate BLE process is stopped; elsewhere the watcher is flagged
                ' to shut down.
                If gLinux Then
                    StopBLEMQTT()
                Else
                    If oBLEWatcher IsNot Nothing Then
                        oBLEWatcher.Shutdown = True

                    End If
                End If
                oBLECommon = Nothing
            End If

            ' Setting both disconnect values to -1 before the save section marks those connections
            ' as ended during shutdown.
            gSenseDisconnect = -1
            gTankUtilityDisconnect = -1
            Try
                ' Last trigger strings are saved as key=value pairs joined by |, for example
                ' a=1|b=2. With none, two double-quote characters are saved instead of an empty
                ' value.
                Dim oBuild As New System.Text.StringBuilder
                If LastTriggerStringDictionary.Count > 0 Then
                    Dim bFirst As Boolean = True
                    For Each kvp As KeyValuePair(Of String, String) In LastTriggerStringDictionary
                        If bFirst = False Then
                            oBuild.Append("|")
                        End If
                        bFirst = False
                        oBuild.Append(kvp.Key)
                        oBuild.Append("=")
                        oBuild.Append(kvp.Value)
                    Next
                Else
                    oBuild.Append(Chr(34))
                    oBuild.Append(Chr(34))

                End If
                hs.SaveINISetting("General", "LASTTRIGGERS", oBuild.ToString, MQTT_INI_FILE)
                oBuild = Nothing

                Database.SaveMessageDictionaries()
                For Each oOneDaikin As Daikin In DaikinDictionary.Values
                    oOneDaikin.ShutdownWMP()
                Next
                If oPowerView IsNot Nothing Then
                    oPowerView.Shutdown()
                    oPowerView = Nothing

                End If
                For Each oSerial As SerialDevice In SerialDictionary.Values
                    oSerial.ClosePort()
                Next
                ' When obsolete unassociated topics are to be removed, a separate program is
                ' started to do it after the plugin stops.
                If gObsoleteUnassociated = True Then
                    hsWritelog("branelorMQTT Debug", "Shutdown IO RemoveUnusedTopics spawned")

                    StartProcess("RemoveUnusedTopics.exe")
                End If
                gShutdown2 = True
            Catch ex As Exception
                hsWritelog(PLUGIN_NAME, "ShutdownIO could Not save devices")

            End Try
            gShutdown2 = True
            ' Each wait handle is set so that threads blocked on the event, receive and database
            ' queues wake up, read gShutdown2 and exit. The Catch does the same, so a failed save
            ' still releases them.
            If oEventQueueWaiting IsNot Nothing Then oEventQueueWaiting.Set()
            If oReceiveQueueWaiting IsNot Nothing Then oReceiveQueueWaiting.Set()
            If oInfluxQueueWaiting IsNot Nothing Then oInfluxQueueWaiting.Set()

        Catch ex As Exception
            hsWritelog(PLUGIN_NAME, "Error ending " & PLUGIN_NAME & " Plug-In")
            gShutdown2 = True
            If oEventQueueWaiting IsNot Nothing Then oEventQueueWaiting.Set()
            If oReceiveQueueWaiting IsNot Nothing Then oReceiveQueueWaiting.Set()
            If oInfluxQueueWaiting IsNot Nothing Then oInfluxQueueWaiting.Set()
        End Try

        Try
            ' Each gateway slot is shut down and cleared; empty slots are only cleared.
            For iG1000 As Integer = 0 To oGW1000.Length - 1
                If Not oGW1000(iG1000) Is Nothing Then
                    oGW1000(iG1000).Shutdown()
                    hsWritelog("branelorMQTT Debug", "G1000 ShutdownIO " & iG1000.ToString)

                End If
                oGW1000(iG1000) = Nothing
            Next

        Catch ex As Exception

        End Try
        Try

            For Each oOneDaikin As Daikin In DaikinDictionary.Values
                oOneDaikin.Shutdown()
            Next
            For Each oTCP As TCPRelay In TCPRelayDictionary.Values
                oTCP.Shutdown()
            Next
            For Each oSerial As SerialDevice In SerialDictionary.Values
                oSerial.Shutdown()
            Next
            For Each oURL As HttpURL In HttpURLDictionary.Values
                oURL.Shutdown()

            Next
        Catch ex As Exception

        End Try
        If oYoLink IsNot Nothing Then
            oYoLink.Shutdown()
            oYoLink = Nothing
        End If


        If oHubspace IsNot Nothing Then
            oHubspace.Shutdown(True)
            oHubspace = Nothing
        End If
        ' The helper programs of Carrier and Omnilogic end with the plugin.
        If oCarrier IsNot Nothing Then oCarrier.Shutdown(True)
        If oOmnilogic IsNot Nothing Then oOmnilogic.Shutdown(True)

        If oSwitchbot IsNot Nothing Then oSwitchbot.Shutdown()

        hsWritelog("branelorMQTT Debug", "Shutdown Complete")
        StopTrace()
        Console.WriteLine("Shutdown Complete")
    End Sub

    ''' <summary>
    ''' Handles HomeSeer events once start-up is complete. Value events feed the database and
    ''' publish-all, and accepting send entries queue a publish as a ref and value|label pair. Log
    ''' events can feed a sign device or log-matched refs, and a ref that produces nothing is
    ''' blacklisted so that later events for it stop earlier.
    ''' </summary>
    Public Sub HSEvent(EventType As HomeSeer.PluginSdk.Constants.HSEvent, parms As Object())
        If gInitializationComplete = False Then Exit Sub

        Dim ref As Integer = -1
        Dim valueNew As String = "0"
        Dim sLabel As String = ""
        Dim bPublish As Boolean = False
        Dim bContinue As Boolean = True
        Try
            ' parms(2) holds the new value or log text, depending on the event type, and is kept
            ' in a global for other code.
            gHSEventParameter = parms(2).ToString
            If gDebugLog = True AndAlso gDebugExcludeHSEvent = False Then
                Dim i As Integer = 0
                Dim oBuild As New System.Text.StringBuilder
                oBuild.Append("HSEVENT ")
                For Each obj As Object In parms
                    oBuild.Append("|")
                    oBuild.Append(i.ToString)
                    oBuild.Append(") ")
                    oBuild.Append(obj.ToString)
                    i += 1
                Next
                hsWritelog("branelorMQTT Debug", oBuild.ToString)
            End If
            If EventType = HomeSeer.PluginSdk.Constants.HSEvent.VALUE_CHANGE OrElse EventType = HomeSeer.PluginSdk.Constants.HSEvent.VALUE_SET Then
                ref = CInt(parms(4))
                Dim sInfluxField As String = ""
                ' A ref already mapped to a database field is queued directly. When
                ' gDeviceHistoryAll is 2, an unmapped ref is first added from its name, locations,
                ' parent name and tag, so every device gets history.
                If InfluxFieldNameDictionary.TryGetValue(ref, sInfluxField) Then
                    InfluxQueueRequest(ref, sInfluxField, parms(2).ToString)
                ElseIf gDeviceHistoryAll = 2 Then
                    Dim sName As String = hs.GetPropertyByRef(ref, EProperty.Name)
                    Dim sLocation1 As String = hs.GetPropertyByRef(ref, EProperty.Location)
                    Dim sLocation2 As String = hs.GetPropertyByRef(ref, EProperty.Location2)
                    Dim sSource As String = GetParentName(ref)
                    Call AddToInfluxFieldNameDictionary(ref, sLocation1, sName, sSource, sLocation2, TagForRef(ref))
                    sInfluxField = InfluxFieldNameDictionary(ref)
                    InfluxQueueRequest(ref, sInfluxField, parms(2).ToString)
                End If
                If SQLiteDeviceList.Contains(ref) Then
                    Dim dValue As Double = parms(2)
                    Database.SaveRefDevice(ref, dValue)

                End If
                Dim iBroker As Integer = -1
                Dim sTopic As String = ""
                Dim sTemplate As String = ""

                ' A send entry with Accept uses its own topic. One without Accept publishes only
                ' when publish-all is on, using the default topic when its own is empty. Refs with
                ' no send entry use their receive topic only under the two all-devices options,
                ' and the change-only option skips VALUE_SET.
                If MQTTSendDictionary.ContainsKey(ref) Then
                    Dim oSend As MqttReport = MQTTSendDictionary(ref)
                    iBroker = oSend.Broker
                    If oSend.Accept = True Then
                        sTopic = oSend.Topic
                    Else


                        If gPublishAll <> PublishAllOption.Off Then
                            If oSend.Topic = "" Then
                                sTopic = gDefaultTopicTemplate
                            Else


                                sTopic = oSend.Topic
                            End If
                        End If
                    End If
                    sTemplate = oSend.Template
                    oSend = Nothing
                ElseIf gPublishAll = PublishAllOption.AllDevicesSetOrChange OrElse (gPublishAll = PublishAllOption.AllDevicesChange AndAlso EventType = HomeSeer.PluginSdk.Constants.HSEvent.VALUE_CHANGE) Then
                    If MQTTReceiveRefDictionary.ContainsKey(ref) Then
                        Dim oReport As MqttReport = MQTTReceiveDictionary(MQTTReceiveRefDictionary(ref)(0))
                        iBroker = oReport.Broker
                        sTopic = oReport.Topic
                        sTemplate = oReport.Template
                        oReport = Nothing

                    End If
                End If

                If sTopic <> "" AndAlso (gPublishAll <> PublishAllOption.Off) Then

                    ' A broker index out of range falls back to broker 0, so an entry never
                    ' selects a missing client slot.
                    If iBroker < 0 OrElse iBroker >= oMQTTClient.Length Then iBroker = 0
                    If oMQTTClient(iBroker) IsNot Nothing Then
                        Dim oDefault As MqttReport = oMQTTPublishAll
                        oDefault.Ref = ref
                        sTopic = ExpandedTopic(sTopic, oMQTTPublishAll)

                        Dim sPayload As String
                        If sTemplate = "" Then
                            sPayload = parms(2).ToString
                        Else
                            ' $$VALUE: in the template is replaced by the raw value before the
                            ' rest of the template is expanded. An empty template sends the raw
                            ' value.
                            sPayload = ExpandedPayload(Replace(sTemplate, "$$VALUE:", parms(2).ToString), oMQTTPublishAll, , oDefault.URIEncode)
                        End If


                        oMQTTClient(iBroker).Publish(sTopic, sPayload, gDefaultQOS, gDefaultRetain)
                        StatPublish(sTopic, sPayload, oDefault.History)
                        oDefault = Nothing
                    End If
                End If
                ' This check comes after the database write and publish-all, so blacklisted refs
                ' still get history and publish-all messages and skip only the event queue.
                If EventBlacklist.Contains(ref) Then Exit Sub

                If MQTTSendDictionary IsNot Nothing AndAlso MQTTSendDictionary.ContainsKey(ref) Then
                    Dim oSend As MqttReport = MQTTSendDictionary(ref)
                    If oSend.Accept = True Then
                        bContinue = False
                        ' ChangeType is a bit mask: the value-set bit allows VALUE_SET events and
                        ' the value bit allows VALUE_CHANGE events. bContinue is cleared for any
                        ' accepting entry, so such refs are never blacklisted.
                        If (EventType = HomeSeer.PluginSdk.Constants.HSEvent.VALUE_SET AndAlso (oSend.ChangeType And MyChange.evValueSet)) OrElse (EventType = HomeSeer.PluginSdk.Constants.HSEvent.VALUE_CHANGE AndAlso (oSend.ChangeType And MyChange.evValue)) Then
                            valueNew = parms(2).ToString
                            sLabel = parms(3).ToString
                            bPublish = True
                        End If

                    End If
                    oSend = Nothing
                End If
            ElseIf EventType = HomeSeer.PluginSdk.Constants.HSEvent.STRING_CHANGE Then
                ' String events carry the ref in parms(3) and the new string in parms(2), and they
                ' are published only when the string bit is in ChangeType.
                ref = CInt(parms(3))
                If EventBlacklist.Contains(ref) Then Exit Sub
                If gDebugLog = True Then
                    Dim oBuild As New System.Text.StringBuilder
                    oBuild.Append(EventType.ToString)
                    For iBuild As Integer = 0 To parms.Length - 1
                        oBuild.Append("| ")
                        oBuild.Append(parms(iBuild).ToString)

                    Next
                    hsWritelog("branelorMQTT Debug", "HSEvent " & oBuild.ToString)
                    oBuild = Nothing
                End If

                If MQTTSendDictionary.ContainsKey(ref) Then
                    Dim oSend As MqttReport = MQTTSendDictionary(ref)
                    If oSend.Accept = True Then
                        bContinue = False
                        If oSend.ChangeType And MyChange.evString Then
                            valueNew = parms(2).ToString
                            bPublish = True
                        End If
                    End If
                    oSend = Nothing
                End If
            ElseIf EventType = HomeSeer.PluginSdk.Constants.HSEvent.LOG Then

                If MQTTSendDictionary Is Nothing Then
                    Exit Sub

                End If
                ' When sign logging is on, a log line passes if it matches gSignLogFilter once, or
                ' always when no filter is set. The sign ref is queued with parms(4), a comma and
                ' parms(3).
                If gSignLog > 0 AndAlso gSignLogRef <> -1 Then
                    Dim bLogValid As Boolean = False
                    If gSignLogFilter <> "" Then
                        Dim rgx As New System.Text.RegularExpressions.Regex(gSignLogFilter)
                        For Each oMatch As System.Text.RegularExpressions.Match In rgx.Matches(parms(2))
                            bLogValid = True
                            Exit For
                        Next

                    Else
                        bLogValid = True
                    End If
                    If bLogValid = True Then

                        Dim oPair As New KeyValuePair(Of Integer, String)(gSignLogRef, parms(4) & "," & parms(3))
                        SyncLock oHSEventCollection.SyncRoot
                            oHSEventCollection.Enqueue(oPair)
                            oEventQueueWaiting.Set()
                        End SyncLock

                    End If
                End If
                Dim gFN As String = parms(2)

                ' Device Control log lines are split on spaces. Words one to three joined together
                ' are looked up in LogDeviceDictionary, and the seventh word without its first and
                ' last characters becomes the value.
                If gFN = "Device Control" Then
                    Dim sTemp() As String = Split(parms(3), " ")
                    If sTemp.Length > 2 Then
                        ref = -1
                        Dim sLog As String = sTemp(1) & sTemp(2) & sTemp(3)

                        If LogDeviceDictionary.TryGetValue(sLog, ref) = True Then
                            If sTemp(6).Length > 2 Then

                                valueNew = (sTemp(6).Substring(1, sTemp(6).Length - 2))
                                bPublish = True
                            End If

                        End If
                    End If
                End If

            End If
            ' The queued value is the value, a bar and the label, so a label-less event queues 42|
            ' for a value of 42.
            If bPublish = True Then
                Dim oEvent As New KeyValuePair(Of Integer, String)(ref, valueNew & "|" & sLabel)
                hsWritelog("branelorMQTT Debug", "HSEvent Enqueue Event (" & oEvent.Key.ToString & "," & oEvent.Value & ")")
                SyncLock oHSEventCollection.SyncRoot
                    oHSEventCollection.Enqueue(oEvent)
                    oEventQueueWaiting.Set()
                End SyncLock
            ElseIf bContinue = True AndAlso ref <> -1 AndAlso gInitializationComplete Then
                EventBlacklist.Add(ref)
                If gDebugLog = True AndAlso gDebugExcludeBlacklist = False Then hsWritelog("branelorMQTT Debug", ref.ToString & " has been blacklisted from event callbacks")
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "HSEvent", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a page through a page object chosen by name, with any unknown name going to the MQTT
    ''' page. Opening either document page sets its help flag first.
    ''' </summary>
    Public Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As Dictionary(Of String, String)) As String

        If pageName = MQTT_DOC_PAGE Then
            gShowHelp = True


        ElseIf pageName = SHELLY_DOC_PAGE Then
            gShowHelp2 = True

        End If
        ' The id is I, the page name and a 12-hour time down to the millisecond with separators
        ' removed, so Cloud at 03:15:42.123 gives ICloud031542123. Each load normally creates and
        ' stores a new page object under that id, which PostBackProc later matches.
        Dim pageTime As String = "I" & pageName & Replace(Replace(Now.ToString("hhmm:ss.fff"), ":", ""), ".", "")

        If pageName = "Interactive" Then


            Dim oASP As InteractiveASP
            If WebPageDictionary.ContainsKey(pageTime) = True Then
                oASP = WebPageDictionary(pageTime)
            Else
                oASP = New InteractiveASP With {.SetPageId = pageTime}

                WebPageDictionary.Add(pageTime, oASP)
                hsWritelog("branelorMQTT Debug", "Added Browser Page " & pageTime)
            End If
            Return oASP.GetPagePlugin(pageName, user, userRights, queryString)

        ElseIf pageName = "Cloud" Then
            Dim oASP As CloudASP
            If WebPageDictionary.ContainsKey(pageTime) = True Then
                oASP = WebPageDictionary(pageTime)
            Else
                oASP = New CloudASP With {.SetPageId = pageTime}

                WebPageDictionary.Add(pageTime, oASP)

                hsWritelog("branelorMQTT Debug", "Added Browser Page " & pageTime)
            End If
            Return oASP.GetPagePlugin(pageName, user, userRights, queryString)

        ElseIf pageName = "Local" Then

            Dim oASP As LocalASP
            If WebPageDictionary.ContainsKey(pageTime) = True Then
                oASP = WebPageDictionary(pageTime)
            Else
                oASP = New LocalASP With {.SetPageId = pageTime}

                WebPageDictionary.Add(pageTime, oASP)
                hsWritelog("branelorMQTT Debug", "Added Browser Page " & pageTime)
            End If
            Return oASP.GetPagePlugin(pageName, user, userRights, queryString)
        ElseIf pageName = "StreetMap" Then

            Dim oASP As OwnTracks
            If WebPageDictionary.ContainsKey(pageTime) = True Then
                oASP = WebPageDictionary(pageTime)
            Else
                oASP = New OwnTracks With {.SetPageId = pageTime}

                WebPageDictionary.Add(pageTime, oASP)
                hsWritelog("branelorMQTT Debug", "Added Browser Page " & pageTime)
            End If
            Return oASP.GetPagePlugin(pageName, user, userRights, queryString)

        Else
            Dim oASP As MQTTASP
            If WebPageDictionary.ContainsKey(pageTime) = True Then
                oASP = WebPageDictionary(pageTime)
            Else
                oASP = New MQTTASP With {.SetPageId = pageTime}
                WebPageDictionary.Add(pageTime, oASP)
                hsWritelog("branelorMQTT Debug", "Added Browser Page " & pageTime)
            End If
            Return oASP.GetPagePlugin(pageName, user, userRights, queryString)

        End If

    End Function

    ''' <summary>
    ''' Runs an event action from text of the form topic=payload, in which \= is a literal equals
    ''' sign. Type 0 publishes, 1 runs a publish list, 2 plays a playlist, and any other type sends
    ''' a voice action. Nothing runs before start-up completes.
    ''' </summary>
    Public Function HandleActionX(iActionType As Integer, sInput As String) As Boolean

        Try
            If gInitializationComplete = False Then
                Return False
            End If

            hsWritelog("branelorMQTT Debug", "Handle Action TANumber " & iActionType.ToString & " input of " & sInput)
            Dim sTemp As String = sInput 'Enforce compatibility with branelorMQTT version Up To 1.0.35
            ' \= is swapped for || of the same length, so the first real = is found at the same
            ' index in the original: a/b=x\=y gives position 4, topic a/b and payload x\=y. Both
            ' parts are expanded and then unescaped, so the payload becomes x=y.
            Dim sTemp2 As String = Replace(sTemp, "\=", "||")
            Dim iTemp2 As Integer = InStr(sTemp2, "=")
            Dim sPayload As String
            Dim sTopic As String


            If iTemp2 > 0 Then
                sPayload = sTemp.Substring(iTemp2)
                sPayload = ExpandedPayload(sPayload, Nothing)

                sTopic = sTemp.Substring(0, iTemp2 - 1)
                sTopic = ExpandedPayload(sTopic, Nothing)

            Else
                sPayload = ""
                sTopic = sTemp

            End If
            sTopic = Replace(sTopic, "\=", "=")
            sPayload = Replace(sPayload, "\=", "=")

            Dim iPos As Integer = 1
            Dim bFull As Boolean = True
            If iTemp2 > 0 Then
                hsWritelog("branelorMQTT Debug", "Handle Action Topic " & sTopic)
                Dim sNewTemplate As String = ""
                Dim sRemainder As String = sPayload
                iTemp2 = 1
                ' Each <<formula>> in the payload is replaced by its evaluated result, and the
                ' text between formulas is copied unchanged. v=<<1+2>>! gives iTemp2 3 and iTemp3
                ' 8, so the formula is 1+2 and the payload becomes v=3!. An unclosed << stops the
                ' loop and leaves the rest as it is.
                Do
                    iTemp2 = InStr(sRemainder, "<<")

                    If iTemp2 = 0 Then Exit Do
                    Dim iTemp3 As Integer = InStr(iTemp2 + 2, sRemainder, ">>")
                    If iTemp3 = 0 Then Exit Do

                    Dim sFormula As String = sRemainder.Substring(iTemp2 + 1, iTemp3 - iTemp2 - 2)
                    Dim nPos As Integer = InStr(iTemp2, sFormula, "<<")
                    If nPos > 0 Then
                        sFormula = sFormula.Substring(nPos + 1)
                        iTemp2 = nPos
                    End If
                    Dim oResult As Object = ApplyExpression(sFormula)
                    sNewTemplate &= sRemainder.Substring(0, iTemp2 - 1) & oResult.ToString
                    sRemainder = sRemainder.Substring(iTemp3 + 1)
                Loop
                sPayload = sNewTemplate & sRemainder

            ElseIf iActionType <> 1 Then
                Return False
            End If

            Dim sTopics() As String = Split(sTopic, "/")

            If iActionType = 0 Then  'Publish
                If sTopic <> "" Then
                    ' A topic longer than a sign topic and starting with it is for a sign, so HTML
                    ' is stripped from the payload.
                    Dim sSigns() As String = FindSignTopic()
                    If Not sSigns Is Nothing Then
                        For Each sSign As String In sSigns
                            If sTopic.Length > sSign.Length AndAlso sTopic.StartsWith(sSign) Then
                                hsWritelog("branelorMQTT Debug", "Handle Action Sign " & sTopic.Length.ToString & "=" & sTopic.Substring(0, sSign.Length) & "=" & sSign)
                                sPayload = StripHTML(sPayload)
                                Exit For
                            End If
                        Next
                    End If
                    ' For the voice prefix, the second path segment is the message target and the
                    ' payload is the text.
                    If sTopic.StartsWith("voicemonkey/") Then

                        Dim sMsg As String = sTopics(1)

                        VoiceMonkey.VoiceMonkeyAction(sMsg, sPayload)

                    ElseIf IsHTTP(sTopic) Then
                        ' The text after the first slash, minus any scheme, is matched against
                        ' each URL entry in the same stripped form. When the entry has a scheme,
                        ' it is sent to that scheme plus the host from the topic, so the path in
                        ' the topic is kept.
                        iPos = InStr(sTopic, "/")
                        Dim sHttpIP As String = sTopic.Substring(iPos)
                        iPos = InStr(sHttpIP, "//")
                        If iPos > 0 Then
                            sHttpIP = sHttpIP.Substring(iPos + 1)
                        End If

                        For Each oHttpURL As HttpURL In HttpURLDictionary.Values
                            Dim sHTTPValue As String = oHttpURL.HttpIPRaw
                            iPos = InStr(sHTTPValue, "//")
                            If iPos > 0 Then sHTTPValue = sHTTPValue.Substring(iPos + 1)
                            If sHttpIP.StartsWith(sHTTPValue) Then
                                If iPos = 0 Then
                                    oHttpURL.SendText(ExpandedPayload(sPayload))

                                Else
                                    oHttpURL.SendText(ExpandedPayload(sPayload), oHttpURL.HttpIPRaw.Substring(0, iPos + 1) & sHttpIP)

                                End If

                                Exit For
                            Else
                                ' When the raw URL contains replacement markers, both sides are
                                ' expanded and compared again, so a stored URL with markers can
                                ' still match a literal topic.
                                If oHttpURL.HttpIPRaw <> oHttpURL.HttpIP Then
                                    sHttpIP = ExpandedPayload(sHttpIP)
                                    sHTTPValue = ExpandedPayload(sHTTPValue)

                                    If sHttpIP = sHTTPValue Then

                                        oHttpURL.SendText(ExpandedPayload(sPayload))
                                        Exit For
                                    End If
                                End If
                            End If
                        Next

                    ElseIf sTopic.StartsWith("Serial/") AndAlso sTopics.Length = 3 AndAlso SerialDictionary.ContainsKey(sTopics(1).Replace("_", ":")) Then
                        ' A three-segment serial topic whose port key exists, with underscores
                        ' turned back into colons, sends the payload straight to that port.
                        SerialDictionary(sTopics(1).Replace("_", ":")).SendText(ExpandedPayload(sPayload))

                    Else
                        ' Any other topic is published on every connected broker with the default
                        ' QoS and retain flag.
                        For iSendBroker As Integer = 0 To oMQTTClient.Length - 1

                            If oMQTTClient(iSendBroker) Is Nothing = False Then
                                oMQTTClient(iSendBroker).Publish(sTopic, sPayload, gDefaultQOS, gDefaultRetain)
                                StatPublish(sTopic, sPayload, False)
                                hsWritelog("branelorMQTT Debug", "Published on Topic " & sTopic)
                            End If
                        Next

                    End If

                End If
                hsWritelog("branelorMQTT Debug", "Handle Action Topic=Payload " & sTopic & "=" & sPayload)
                ' The counters, last topic and refresh entry are updated even when the topic was
                ' empty and nothing was sent.
                gPublishCount += 1
                gPublishCountToday += 1
                gLastPublishTopic = sTopic
                gLastPublishPayload = sPayload
                AddToSendRefreshQueue(New RefreshPair With {.Key = iActionType.ToString, .LastDate = Now.ToString("yyyy-MM-dd HH:mm:ss"), .Payload = sPayload})

                Return True
            ElseIf iActionType = 1 Then 'Publist
                ' The publish list name is the whole input, not the parsed payload, with .pub
                ' appended in the data folder.
                Dim sPublist As String = gDataPath & sInput & ".pub"
                Return PublistPub(sPublist)
            ElseIf iActionType = 2 Then 'Playlist 
                ' The playlist file must exist, and the topic must be a key of WLEDIPDictionary. A
                ' missing file skips this block, and the method then returns True at the end.
                Dim sPlayList As String = gDataPath & sPayload & ".wled"
                If File.Exists(sPlayList) Then
                    Try
                        Dim sProfile As String

                        Using [oR] As StreamReader = New StreamReader(sPlayList, Encoding.UTF8)

                            sProfile = [oR].ReadLine

                        End Using
                        If WLEDIPDictionary.ContainsKey(sTopic) Then
                            Dim oWLED As New WLED(sTopic, 0)
                            oWLED.SendWLEDPlaylist(sPayload)
                            oWLED = Nothing
                            hsWritelog(PLUGIN_NAME, "Event Action Publishing Playlist " & sPlayList)
                            Return True
                        Else
                            hsWritelog(PLUGIN_NAME, "Event Action Publishing Playlist Missing Playlist file " & sPlayList)
                            Return False

                        End If

                    Catch ex As Exception
                        hsWritelogEx("branelorMQTT Debug", "BuildPublishRows " & sPlayList, ex)

                        Return False
                    End Try

                End If
            Else    ' VoiceMonkey
                VoiceMonkey.VoiceMonkeyAction(sTopic, sPayload)
            End If


            Return True


        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "HandleAction", ex)
        End Try
        Return False

    End Function

    Public Sub ReBuildTriggerLists()
        Trigger1SourceList = gMe.Trigger1SourceList()
        Trigger2SourceList = gMe.Trigger2SourceList()
    End Sub

    ''' <summary>
    ''' Resubscribes every broker whose subscribe option is not None; when none does, the trigger
    ''' lists are rebuilt here directly.
    ''' </summary>
    Public Sub ReSubscribe()

        Dim bSubscribed As Boolean = False
        If oMQTTClient IsNot Nothing Then
            For i As Integer = 0 To oMQTTClient.Length - 1
                If gSubscribeOption(i) <> SubscribeOption.None Then
                    MQTTSubscribe(i, 21)
                    bSubscribed = True
                End If
            Next
        End If
        If Not bSubscribed Then ReBuildTriggerLists()
    End Sub

    ''' <summary>
    ''' Injects a message as if it had been received on broker 0. It needs exactly a topic and a
    ''' payload and a finished start-up (the receive queue exists only then); otherwise it returns -1.
    ''' </summary>
    Public Function ReceiveMqttMessage(sArray As String()) As Integer
        Dim sTopic As String
        Dim sPayload As String

        If sArray Is Nothing OrElse sArray.Length <> 2 OrElse Not gInitializationComplete Then
            Return -1

        End If
        sTopic = sArray(0)
        sPayload = sArray(1)
        Dim oMessage As MqttApplicationMessage = New MqttApplicationMessageBuilder().WithTopic(sTopic).WithPayload(sPayload).Build
        Dim oReceive As ReceiveQueueArgs
        oReceive = New ReceiveQueueArgs With {.EventArg = oMessage, .Broker = 0}
        SyncLock ReceiveQueue.SyncRoot
            ReceiveQueue.Enqueue(oReceive)
            hsWritelog("branelorMQTT Debug", "ReceiveMQTTMessage " & ReceiveQueue.Count.ToString)
        End SyncLock
        oReceiveQueueWaiting.Set()
        Return 0
    End Function

    ''' <summary>
    ''' Expects topic, payload, QoS name, retain and an optional broker index. Index values at or
    ''' above the client count use broker 0, QoS names other than the two listed give QoS 2, and
    ''' retain is True only for the text true in any case.
    ''' </summary>
    Public Function SendMqttMessage(sArray As String()) As Integer

        Dim iBroker As Integer = 0
        If sArray.Length > 4 AndAlso IsNumeric(sArray(4)) = True Then
            iBroker = CInt(sArray(4))
            If iBroker >= oMQTTClient.Length Then
                iBroker = 0

            End If
        End If
        If Not oMQTTClient(iBroker) Is Nothing AndAlso sArray.Length >= 4 Then

            Dim sQos As String = sArray(2)
            Dim byQos As Byte

            Select Case UCase(sQos)
                Case "AT_MOST_ONCE"
                    byQos = 0
                Case "AT_LEAST_ONCE"
                    byQos = 1
                Case Else
                    byQos = 2
            End Select


            Dim bRetain As Boolean = UCase(sArray(3)) = "TRUE"

            Dim sTopic As String = sArray(0)
            Dim sPayload As String = sArray(1)
            ' An empty topic or payload sends nothing and returns -1, as does a missing client or
            ' fewer than four items.
            If sTopic <> "" AndAlso sPayload <> "" Then
                StatPublish(sTopic, sPayload, False)
                oMQTTClient(iBroker).Publish(sTopic, sPayload, byQos, bRetain)
                Return 0
            End If
        End If
        Return -1
    End Function

    Public Sub SendVoiceMonkey(sArray As String())
        Try
            Dim sMsg As String = sArray(0)

            Dim sMessage As String = sArray(1)
            VoiceMonkey.VoiceMonkeyAction(sMsg, sMessage)

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SendVoiceMonkey", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Needs exactly seven items: topic, text, row, duration, colour, QoS name and retain. The sign
    ''' message is sent once per connected broker, and the result is -1 if any send returns an empty
    ''' string.
    ''' </summary>
    Public Function SendSignMessage(sArray As String()) As Integer
        Dim iResult As Integer = 0
        For iBroker As Integer = 0 To oMQTTClient.Length - 1
            If Not oMQTTClient(iBroker) Is Nothing Then
                If sArray.Length = 7 Then
                    Dim sQos As String = sArray(5)
                    Dim byQos As Byte
                    Select Case UCase(sQos)
                        Case "AT_MOST_ONCE"
                            byQos = 0
                        Case "AT_LEAST_ONCE"
                            byQos = 1
                        Case Else
                            byQos = 2
                    End Select

                    Dim bRetain As Boolean = UCase(sArray(6)) = "TRUE"

                    Dim oReport As New MqttReport
                    Dim oSign As Sign
                    oReport.Init()

                    oSign = New Sign

                    oReport.Topic = sArray(0)
                    oSign.Row = sArray(2)
                    oSign.Duration = sArray(3)
                    oSign.Color = sArray(4)
                    oSign.Text = sArray(1)
                    oSign.QOS = byQos
                    oSign.Retain = bRetain

                    Dim sResult As String = SendToSign(iBroker, sArray(0), oSign)
                    If sResult = "" Then iResult = -1
                    gPublishCount += 1
                    gPublishCountToday += 1
                    gLastPublishTopic = sArray(0)
                    gLastPublishPayload = sArray(1)

                End If
            End If
        Next

        Return iResult
    End Function
    ''' <summary>
    ''' Registers a script function to be called for a topic. All three parameters must be
    ''' non-empty, the name is lower-cased and gets .vb when it has no extension, and it returns 1
    ''' on success or -1 on failure.
    ''' </summary>
    Public Function RegisterTopicReceivedScript(parms As Object()) As Integer

        If parms IsNot Nothing AndAlso parms.Length = 3 AndAlso parms(0) <> "" AndAlso parms(1) <> "" AndAlso parms(2) <> "" Then
        Else
            hsWritelog(PLUGIN_NAME, "Syntax for RegisterTopicReceivedScript needs three non-blank parameter [script.vb, function, topic].")
            Return -1
        End If

        Dim receivedScript As New ReceivedScriptsClass() With {.Name = LCase(parms(0)), .Func = parms(1), .Topic = parms(2)}

        If System.IO.Path.GetExtension(receivedScript.Name) = "" Then
            receivedScript.Name &= ".vb"
        End If

        Dim sScriptFolder As String = hs.GetAppPath & slash & "scripts" & slash
        Dim sScriptsList() As String = RecurseFiles(sScriptFolder).Split(",")
        ' The script must exist somewhere under the scripts folder, compared as a full lower-cased
        ' path, so scripts/x.vb matches but a file with the same name in a subfolder does not.
        If Array.Find(sScriptsList, Function(x) x.ToLower() = sScriptFolder.ToLower() & receivedScript.Name.ToLower()) Is Nothing Then
            hsWritelog(PLUGIN_NAME, "RegisterTopicReceivedScript Error: The script file '" & receivedScript.Name & "' was not found in the scripts folder; registration failed.")
            Return -1
        End If


        ' The same name, function and topic registered twice are refused, so one message never
        ' calls the same function twice.
        If ReceivedScripts.Find(Function(t As ReceivedScriptsClass) t.Name = receivedScript.Name And t.Func = receivedScript.Func And t.Topic = receivedScript.Topic) IsNot Nothing Then
            hsWritelog(PLUGIN_NAME, "MQTT received script callback for " & Join(parms, ";") & " has previously been registered.")
            Return -1
        End If

        ReceivedScripts.Add(receivedScript)
        hsWritelog("branelorMQTT Debug", "Registered MQTT received script callback for script: '" & receivedScript.Name & "', function: '" & receivedScript.Func & "', topic: '" & receivedScript.Topic & "'")

        Return 1
    End Function

    Public Function CreateCustomDatabase(parms As String()) As String

        Return CreateCustomDatabase2(parms)
    End Function


    Public Function SaveToCustomDatabase(parms As String()) As String

        Return SaveToCustomDatabase2(parms)

    End Function

    ''' <summary>
    ''' Expands parms(0) against an empty initialised report, so only the replacements that need no
    ''' topic data take effect.
    ''' </summary>
    Public Function Replacement(parms As String()) As String
        Dim oReport As New MqttReport
        oReport.Init()
        Return ExpandedPayload(parms(0), oReport)
    End Function

    ''' <summary>
    ''' Lists the files under SourceDir, joined with commas. The array starts with one empty slot,
    ''' which adds nothing to the text, so the first file has no leading comma; no files at all
    ''' gives an empty string.
    ''' </summary>
    Public Function RecurseFiles(SourceDir As String) As String
        Dim FileList(0) As String
        Dim sTemp As New System.Text.StringBuilder
        On Error Resume Next
        RecurseDirectories(SourceDir, FileList) 'never returns files of interest in directories above the current one
        Dim i As Integer
        If UBound(FileList) = 0 Then Return ""
        For i = 0 To UBound(FileList)
            If sTemp.Length = 0 Then
                sTemp.Append(FileList(i))
            Else
                sTemp.Append("," & FileList(i))
            End If

        Next i
        Return sTemp.ToString

    End Function

    ''' <summary>
    ''' Same search, returned as an array. Here the array starts empty, so UBound is -1 when nothing
    ''' is found and the result is Nothing; a null or blank folder also gives Nothing.
    ''' </summary>
    Public Function RecurseFilesEx(SourceDir As String) As String()
        If SourceDir Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(SourceDir.Trim()) Then Return Nothing
        Dim sTemp As New List(Of String)
        Dim FileList() As String = {}
        On Error Resume Next

        RecurseDirectories(SourceDir, FileList) 'never returns files of interest in directories above the current one
        Dim i As Integer
        If UBound(FileList) < 0 Then Return Nothing
        For i = 0 To FileList.Length - 1
            sTemp.Add(FileList(i))
        Next i
        Return sTemp.ToArray

    End Function

    ''' <summary>
    ''' Appends the folder's files to FileList, growing it by one for each file, and then recurses
    ''' into every subfolder. An error in one folder is logged and stops only that folder and its
    ''' subfolders.
    ''' </summary>
    Public Sub RecurseDirectories(SourceDir As String, ByRef FileList() As String)
        Dim SubDir As System.IO.DirectoryInfo 'newly created sub directory
        Dim file As String 'temp storage

        Dim dirInfo As New IO.DirectoryInfo(SourceDir)

        Try

            Dim files() As String = IO.Directory.GetFiles(SourceDir)
            For Each file In files
                ReDim Preserve FileList(UBound(FileList) + 1)
                FileList(UBound(FileList)) = file
            Next

            For Each SubDir In dirInfo.GetDirectories("*")
                RecurseDirectories(SubDir.FullName, FileList)
            Next

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Error in RecurseDirectories Directory " & SourceDir, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Edits the receive entry for a source. A source that is not subscribed gets a message back,
    ''' and any other failure comes back as text from EditProperty.
    ''' </summary>
    Public Function EditPropertyByTopic(sSource As String, sProperty As String, sValue As String) As String

        Dim oMQTT As New MqttReport
        If MQTTReceiveDictionary.TryGetValue(sSource, oMQTT) = True Then

            Return EditProperty(sSource, sProperty, sValue, oMQTT)
        Else
            Return sSource & " not recognized as a subscribed topic"

        End If

    End Function

    ''' <summary>
    ''' Edits every receive entry whose Ref matches and joins their non-empty error texts. Only when
    ''' none matches is the send entry for the ref edited. Text that is not a number, or a ref
    ''' HomeSeer does not know, is returned as a message.
    ''' </summary>
    Public Function EditPropertyByRef(sRef As String, sProperty As String, sValue As String) As String
        If IsNumeric(sRef) = False Then Return sRef & " is not a number"
        Dim iRef As Integer = CInt(sRef)
        If hs.DoesRefExist(iRef) = False Then Return sRef & " does not exist in HS"

        Dim sResult As String = ""
        Dim bReceive As Boolean = False
        ' The marker is pushed and the lock handle reset before the loop, and both are restored
        ' after it, so the receive dictionary is not changed while it is enumerated. Each method
        ' uses its own marker: -42 here, -43 and -44 below.
        gReceiveProtected.Push(-42)
        MQTTReceiveDictionaryLock.Reset()
        Try
            For Each oSend As MqttReport In MQTTReceiveDictionary.Values
                If oSend.Ref = iRef Then
                    bReceive = True
                    Dim sResult2 As String = EditPropertyByTopic(oSend.Source, sProperty, sValue)
                    If sResult2 <> "" Then sResult &= " Topic " & oSend.Source & " " & sResult2
                End If
            Next
        Catch

        End Try
        gReceiveProtected2 = -42
        If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
        MQTTReceiveDictionaryLock.Set()
        If bReceive = True Then Return sResult

        Dim oMQTT As New MqttReport
        If MQTTSendDictionary.TryGetValue(CInt(sRef), oMQTT) = True Then 'Fire Of Action
            Return EditProperty(oMQTT.Source, sProperty, sValue, oMQTT)

        Else
            Return sRef & " not associated with MQTT Topic"
        End If

    End Function

    ''' <summary>
    ''' Sets one named property from text and saves the report, to the non-plugin store when
    ''' PluginDevice is 0 and to the receive store otherwise. A failed conversion returns the
    ''' exception message, and unknown names go on to the transform properties.
    ''' </summary>
    Private Function EditProperty(sSource As String, sProperty As String, sValue As String, oMQTT As MqttReport) As String
        Dim sResult As String
        Try
            Select Case sProperty
                Case "Source"
                    oMQTT.Source = sValue

                Case "Topic"
                    oMQTT.Topic = sValue

                Case "Template"
                    oMQTT.Template = sValue

                Case "Pattern"
                    oMQTT.Regex(0) = sValue

                Case "Replace"
                    oMQTT.Regex(1) = sValue
                Case "Match"
                    oMQTT.Regex(2) = sValue

                Case "Reject"
                    oMQTT.Reject = CBool(sValue)

                Case "Express"
                    oMQTT.Express = CBool(sValue)

                Case "Elevate"
                    oMQTT.Elevate = CInt(sValue)
                Case "ElevateKeys"
                    oMQTT.ElevateKeys = sValue
                Case "URIEncode"
                    oMQTT.URIEncode = CInt(sValue)

                Case "Accept"
                    oMQTT.Accept = CBool(sValue)

                Case "RetainFlag"
                    oMQTT.Retain = CBool(sValue)

                Case "PluginDevice"
                    oMQTT.PluginDevice = CInt(sValue)

                Case "Subscribe"
                    oMQTT.Subscribe = CBool(sValue)

                Case "Chart"
                    oMQTT.Chart = CBool(sValue)
                Case "History"
                    oMQTT.History = CBool(sValue)
                Case "StorePayload"
                    oMQTT.StorePayload = CInt(sValue)

                Case "Ref"
                    oMQTT.Ref = CInt(sValue)
                Case "ChangeType"
                    oMQTT.ChangeType = CInt(sValue)
                Case "Misc"
                    oMQTT.Misc = CInt(sValue)
                    ' Misc is also written to the HomeSeer device, so the flags there match the
                    ' report.
                    hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.Misc, CUInt(oMQTT.Misc))
                Case "QOS"
                    oMQTT.QOS = CByte(sValue)

                Case "StatusType"
                    oMQTT.StatusType = CInt(sValue)

                Case "Broker"
                    oMQTT.Broker = CInt(sValue)
                Case "Reflist"
                    oMQTT.RefList = sValue

                Case "Energy"
                    oMQTT.Energy = CInt(sValue)

                Case "VgpMax"
                    oMQTT.VgpMax = CInt(sValue)

                Case Else
                    Return EditTransform(sSource, sProperty, sValue, oMQTT)
            End Select
            If oMQTT.PluginDevice = 0 Then
                Database.SaveNonPlugin(oMQTT)
            Else
                Database.SaveReceive(oMQTT)
            End If
            sResult = ""


        Catch ex As Exception
            sResult = ex.Message

        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Sets one transform property from text. The edited transform is saved under the source and
    ''' then set back on the report, so storage and memory hold the same values; an unknown name
    ''' returns a message without saving.
    ''' </summary>
    Private Function EditTransform(sSource As String, sProperty As String, sValue As String, oMQTT As MqttReport) As String
        Dim sResult As String
        Try
            Dim oTransform As Transform = oMQTT.Transform

            Select Case sProperty
                Case "RateDevice"
                    oTransform.RateDevice = CInt(sValue)

                Case "RateSensitivity"
                    oTransform.RateSensitivity = CInt(sValue)

                Case "RateInterval"
                    oTransform.RateInterval = CInt(sValue)

                Case "AccumDevice"
                    oTransform.AccumDevice = CInt(sValue)

                Case "AccumReset"
                    oTransform.AccumReset = CInt(sValue)

                Case "AccumMidnight"
                    oTransform.AccumMidnight = CDbl(sValue)

                Case "Expression"
                    oTransform.Expression = sValue

                Case "FilterSensitivity"
                    oTransform.FilterSensitivity = CDbl(sValue)


                Case Else
                    Return "Property " & sProperty & " is not recognized"
            End Select
            Database.SaveTransform(sSource, oTransform)

            oMQTT.Transform = oTransform

            sResult = ""
        Catch ex As Exception
            sResult = ex.Message

        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Adds one value-to-payload mapping, built from the arguments, to every receive entry with
    ''' this ref. The value must convert to an integer, and the call returns an empty string when at
    ''' least one entry matched.
    ''' </summary>
    Public Function AddVSP(sRef As String, sPayload As String, sValue As String, sStatus As String, sLabel As String) As String
        If IsNumeric(sRef) = False Then Return sRef & " is not a number"
        Dim iRef As Integer = CInt(sRef)

        If hs.DoesRefExist(iRef) = False Then Return sRef & " does not exist in HS"
        Dim bExists As Boolean = False

        gReceiveProtected.Push(-43)
        MQTTReceiveDictionaryLock.Reset()
        Try
            For Each oSend As MqttReport In MQTTReceiveDictionary.Values
                If oSend.Ref = iRef Then
                    bExists = True
                    Dim oItem As New VGPItem
                    oItem.MQTTKey = sPayload
                    oItem.HSValue = CInt(sValue)
                    oItem.HSControl = sLabel
                    oItem.HSStatus = sStatus
                    oSend.AddVGP(oItem)
                End If
            Next
        Catch

        End Try
        gReceiveProtected2 = -43
        If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
        MQTTReceiveDictionaryLock.Set()
        If bExists = True Then
            Return ""
        Else
            Return sRef & " does not have any associated MQTT topic"

        End If

    End Function

    ''' <summary>
    ''' Clears the value-to-payload table of every receive entry with this ref, under the same
    ''' marker and lock pattern, and returns a message when no entry has the ref.
    ''' </summary>
    Public Function ClearVSP(sRef As String) As String
        If IsNumeric(sRef) = False Then Return sRef & " is not a number"
        Dim iRef As Integer = CInt(sRef)

        If hs.DoesRefExist(iRef) = False Then Return sRef & " does not exist in HS"
        Dim bExists As Boolean = False
        gReceiveProtected.Push(-44)
        MQTTReceiveDictionaryLock.Reset()
        Try
            For Each oSend As MqttReport In MQTTReceiveDictionary.Values
                If oSend.Ref = iRef Then
                    bExists = True
                    oSend.ClearVGP()
                End If
            Next
        Catch

        End Try
        gReceiveProtected2 = -44
        If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
        MQTTReceiveDictionaryLock.Set()
        If bExists = True Then
            Return ""
        Else
            Return sRef & " does not have any associated MQTT topic"

        End If

    End Function
End Class
