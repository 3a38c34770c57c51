' Loads the plugin's configuration from MQTT_INI_FILE into module-level globals and then starts
' the services that depend on those values. InitSettings is one long pass of GetINISetting reads,
' each stripped of double quotes and turned into a Boolean, Integer, array or string with a
' fallback default. Many of the defaults change when gShelly is set. Several settings still stored
' in an older combined form are split per broker and saved back under numbered keys. After the
' plain settings come one-off statistics migration steps, saved trigger state, geofences and
' resource flags, each in its own Try block so that a failure in one does not stop the later ones.
Partial Module MqttAppModule
    ''' <summary>
    ''' Fills every global in a fixed order, so helpers called part way through (InitFilters,
    ''' GetBrokerInfo, SetTopicWildcards, MakeInfluxURI, StartInfluxWriteThread, SetupPeriodicTimer,
    ''' BroadlinkIni) run only after the values read before them are set. An exception anywhere in
    ''' the first Try block is logged and skips every remaining setting in that block, leaving those
    ''' globals at their earlier values. The trigger, geofence and resource blocks below still run.
    ''' </summary>
    Public Sub InitSettings()
        Try
            Dim s As String
            Dim iIndex As Integer
            Dim aSetting() As String
            Dim sTemplate As String

            ' Filters are set up before any setting is read.
            Call InitFilters()

            ' General
            gShowHomeseerSourced = hs.GetINISetting("General", SHOWHOMESEERSOURCED, "0", MQTT_INI_FILE).Replace("""", "") = "1"
            Dim sHS As String = ""
            ' A value holding ";" is the older single-key form that lists all six broker templates
            ' at once. Otherwise each broker has its own key: the bare key for broker 0, then the
            ' key with suffix "1" to "5".
            s = hs.GetINISetting("General", SUBSCRIPTIONTEMPLATE, "", MQTT_INI_FILE).Replace("""", "")
            If InStr(s, ";") > 0 Then
                gSubscriptionTemplate = s.Split(";")
                ' Forces exactly six elements: a shorter list is padded with Nothing, and a longer
                ' one loses its extra entries. For example "a;b" gives
                ' {"a","b",Nothing,Nothing,Nothing,Nothing}.
                ReDim Preserve gSubscriptionTemplate(5)
                Dim sT As String = ""
                For i As Integer = 0 To 5
                    ' Re-saves each entry quoted under its own per-broker key, so the next start
                    ' takes the Else branch. Padded Nothing entries concatenate to an empty quoted
                    ' value. In the example, "a" goes under the bare key and "b" under key "1".
                    hs.SaveINISetting("General", SUBSCRIPTIONTEMPLATE & sHS, """" & gSubscriptionTemplate(i) & sT & """", MQTT_INI_FILE)
                    sHS = (i + 1).ToString
                Next
            Else
                ' This branch writes indices 0 to 5 without resizing, so gSubscriptionTemplate
                ' must already hold at least six elements. With gShelly, a missing key defaults to
                ' "shellies/#" rather than empty.
                For i As Integer = 0 To 5
                    If gShelly Then
                        gSubscriptionTemplate(i) = hs.GetINISetting("General", SUBSCRIPTIONTEMPLATE & sHS, "shellies/#", MQTT_INI_FILE).Replace("""", "")
                    Else
                        gSubscriptionTemplate(i) = hs.GetINISetting("General", SUBSCRIPTIONTEMPLATE & sHS, "", MQTT_INI_FILE).Replace("""", "")
                    End If
                    sHS = (i + 1).ToString
                Next
            End If

            ' Each option falls back to 0 when the stored text is not an integer, for example
            ' "abc" or an empty string.
            If Not Integer.TryParse(hs.GetINISetting("General", DEFAULTLOCATIONOPTION, "0", MQTT_INI_FILE).Replace("""", ""), gDefaultLocationOption) Then gDefaultLocationOption = 0
            If Not Integer.TryParse(hs.GetINISetting("General", DEFAULTNAMEOPTION, "0", MQTT_INI_FILE).Replace("""", ""), gDefaultNameOption) Then gDefaultNameOption = 0
            If Not Integer.TryParse(hs.GetINISetting("General", DEFAULTMISCOPTION, "0", MQTT_INI_FILE).Replace("""", ""), gDefaultMiscOption) Then gDefaultMiscOption = 0

            ' DEFAULTMISC takes one of two fixed values, chosen only by whether the misc option is
            ' exactly 1.
            If gDefaultMiscOption = 1 Then
                DEFAULTMISC = 16
            Else
                DEFAULTMISC = 4112
            End If

            gPublistSubstitution(0) = hs.GetINISetting("General", PUBLISTSUBSTITUTION1, "", MQTT_INI_FILE).Replace("""", "")
            gPublistSubstitution(1) = hs.GetINISetting("General", PUBLISTSUBSTITUTION2, "", MQTT_INI_FILE).Replace("""", "")
            gPublistSubstitution(2) = hs.GetINISetting("General", PUBLISTSUBSTITUTION3, "", MQTT_INI_FILE).Replace("""", "")
            gPublistSubstitution(3) = hs.GetINISetting("General", PUBLISTSUBSTITUTION4, "", MQTT_INI_FILE).Replace("""", "")

            If gShelly Then
                ' Shelly builds keep 10 days of history by default; other builds default to 0.
                gDaysOfHistory = GetInteger(DAYSOFHISTORY, 10)
            Else
                gDaysOfHistory = GetInteger(DAYSOFHISTORY, 0)
            End If

            gChartSelect = hs.GetINISetting("General", CHARTSELECTED, "", MQTT_INI_FILE).Replace("""", "")
            ' Dates default to today's date in DATEFORMAT and pass through GoodHistoryDates, which
            ' returns what is stored in the globals. The chart start and end times likewise go
            ' through GoodTimes, with defaults "00:00" and "23:59".
            gHistoryDates = GoodHistoryDates(hs.GetINISetting("General", HISTORYDATES, Now.ToString(DATEFORMAT), MQTT_INI_FILE).Replace("""", ""))
            gChartDates = GoodHistoryDates(hs.GetINISetting("General", CHARTDATES, Now.ToString(DATEFORMAT), MQTT_INI_FILE).Replace("""", ""))
            gChartStartTime = GoodTimes(hs.GetINISetting("General", CHARTSTARTTIME, "00:00", MQTT_INI_FILE).Replace("""", ""))
            gChartEndTime = GoodTimes(hs.GetINISetting("General", CHARTENDTIME, "23:59", MQTT_INI_FILE).Replace("""", ""))
            gChartDuration = hs.GetINISetting("General", CHARTDURATION, "", MQTT_INI_FILE).Replace("""", "")

            ' These flags hold True only when the stored text is exactly "1". Any other text,
            ' including "true", gives False.
            gShowMQTTSourced = hs.GetINISetting("General", SHOWMQTTSOURCED, "1", MQTT_INI_FILE).Replace("""", "") = "1"
            ' These two are inverted: the flag is True unless the stored value is "1", so the
            ' default "0" yields True.
            gHandDcheckboxes = hs.GetINISetting("General", HANDDCHECKBOXES, "0", MQTT_INI_FILE).Replace("""", "") <> "1"
            gRandOcheckboxes = hs.GetINISetting("General", RANDOCHECKBOXES, "0", MQTT_INI_FILE).Replace("""", "") <> "1"
            gShowRejected = hs.GetINISetting("General", SHOWREJECTED, "0", MQTT_INI_FILE).Replace("""", "") = "1"
            gShowOnlyAccepted = hs.GetINISetting("General", SHOWONLYACCEPTED, "0", MQTT_INI_FILE).Replace("""", "") = "1"

            ' Signature file settings
            s = hs.GetINISetting("General", SIGNFILE, "0", MQTT_INI_FILE).Replace("""", "")
            ' IsNumeric guards CInt from throwing. CInt rounds fractional text, so "2.6" becomes
            ' 3.
            If IsNumeric(s) Then
                gSignFile = CInt(s)
            Else
                gSignFile = 0
            End If

            s = hs.GetINISetting("General", CHARTFILETYPE, "0", MQTT_INI_FILE).Replace("""", "")
            If IsNumeric(s) Then
                gChartFileType = CInt(s)
            Else
                gChartFileType = 0
            End If

            ' Signature log
            s = hs.GetINISetting("General", SIGNLOG, "0", MQTT_INI_FILE).Replace("""", "")
            ' A non-numeric sign log value becomes 0.
            If IsNumeric(s) Then gSignLog = CInt(s) Else gSignLog = 0
            ' Bitwise Or means the sign log setting can only add bits to gLogCallback; it never
            ' clears bits that are already set.
            gLogCallback = gLogCallback Or gSignLog
            gSignLogFilter = hs.GetINISetting("General", SIGNLOGFILTER, "", MQTT_INI_FILE).Replace("""", "")
            gSignOWMAPI = hs.GetINISetting("General", SIGNOWMAPI, "", MQTT_INI_FILE).Replace("""", "")
            gSignScroll = hs.GetINISetting("General", SIGNSCROLL, "50", MQTT_INI_FILE).Replace("""", "")
            ' The sign scroll, dwell and pan values stay as strings; dwell defaults to the TEN
            ' constant.
            gSignDwell = hs.GetINISetting("General", SIGNDWELL, TEN, MQTT_INI_FILE).Replace("""", "")
            gSignPan = hs.GetINISetting("General", SIGNPAN, "150", MQTT_INI_FILE).Replace("""", "")
            gSignFilePath = hs.GetINISetting("General", SIGNFILEPATH, "", MQTT_INI_FILE).Replace("""", "")

            ' MQTT Sort keys
            gMQTTSortKey = hs.GetINISetting("General", MQTTSORTKEY, "", MQTT_INI_FILE).Replace("""", "")
            gMQTTSortDirection = hs.GetINISetting("General", MQTTSORTDIRECTION, "", MQTT_INI_FILE).Replace("""", "")
            gPriorSortKey = hs.GetINISetting("General", PRIORSORTKEY, "", MQTT_INI_FILE).Replace("""", "")

            ' MQTT History Sort keys
            gMQTTHistSortKey = hs.GetINISetting("General", MQTTHISTSORTKEY, "", MQTT_INI_FILE).Replace("""", "")
            gMQTTHistSortDirection = hs.GetINISetting("General", MQTTHISTSORTDIRECTION, "", MQTT_INI_FILE).Replace("""", "")
            gPriorHistSortKey = hs.GetINISetting("General", PRIORHISTSORTKEY, "", MQTT_INI_FILE).Replace("""", "")

            ' GetBrokerInfo fills gMQTTBroker first. ReDimBrokerInfo then receives its last index
            ' (length minus one) before the broker array is handed to gMe.Brokers.
            Call GetBrokerInfo()
            iIndex = CInt(gMQTTBroker.Length - 1)
            Call ReDimBrokerInfo(iIndex)
            gMe.Brokers = gMQTTBroker

            ' The wildcard template is set before SetTopicWildcards runs, so anything that routine
            ' reads from it sees the current value.
            gWildcardTemplate = hs.GetINISetting("General", WILDCARDTEMPLATE, "", MQTT_INI_FILE).Replace("""", "")
            Call SetTopicWildcards()

            ' Debugging
            gDebugLog = hs.GetINISetting("General", DEBUGLOG, "0", MQTT_INI_FILE).Replace("""", "") = "1"
            gDebugExcludeHSEvent = hs.GetINISetting("General", DEBUGEXCLUDEHSEVENT, "0", MQTT_INI_FILE).Replace("""", "") = "1"
            gDebugExcludeExpressions = hs.GetINISetting("General", DEBUGEXCLUDEEXPRESSIONS, "0", MQTT_INI_FILE).Replace("""", "") = "1"
            gDebugExcludeCloud = hs.GetINISetting("General", DEBUGEXCLUDECLOUD, "0", MQTT_INI_FILE).Replace("""", "") = "1"
            gDebugExcludeBlacklist = hs.GetINISetting("General", DEBUGEXCLUDEBLACKLIST, "0", MQTT_INI_FILE).Replace("""", "") = "1"

            gDisconnect = hs.GetINISetting("General", DISCONNECT, "0", MQTT_INI_FILE).Replace("""", "") = "1"

            ' No discovery
            Dim sBroker As String = ""
            ' Each broker's value is "current,previous", read from the bare key for broker 0 and
            ' from keys suffixed "1" to "5" for the rest. A value with no comma, such as "1" or an
            ' empty string, is padded so the previous option becomes "0". For example "1" gives
            ' subscribe option 1 and previous option 0.
            For i As Integer = 0 To 5
                s = hs.GetINISetting("General", NODISCOVERY & sBroker, "0,0", MQTT_INI_FILE).Replace("""", "")
                aSetting = s.Split(",")
                If aSetting.Length < 2 Then
                    ReDim Preserve aSetting(1)
                    aSetting(1) = "0"
                End If
                ' Text that fails TryParse, such as an empty first field, falls back to 2 in
                ' Shelly builds and 0 otherwise.
                If gShelly Then
                    If Not Integer.TryParse(aSetting(0), gSubscribeOption(i)) Then gSubscribeOption(i) = 2
                    If Not Integer.TryParse(aSetting(1), gPreviousSubscribeOption(i)) Then gPreviousSubscribeOption(i) = 2
                Else
                    If Not Integer.TryParse(aSetting(0), gSubscribeOption(i)) Then gSubscribeOption(i) = 0
                    If Not Integer.TryParse(aSetting(1), gPreviousSubscribeOption(i)) Then gPreviousSubscribeOption(i) = 0
                End If
                sBroker = (i + 1).ToString
            Next

            ' No discovery restore time
            sBroker = ""
            ' Each broker key is split on ";" and padded to six entries, and only element i of
            ' broker i's own key is used, so a gap before that position is allowed. A missing key
            ' or empty element gives 0.
            For i As Integer = 0 To 5
                sTemplate = hs.GetINISetting("General", DISCOVERYRESTOREMINUTES & sBroker, "", MQTT_INI_FILE).Replace("""", "")
                If sTemplate <> "" Then
                    Dim aTemplate() As String = sTemplate.Split(";")
                    ReDim Preserve aTemplate(5)
                    ' there may not be any data but there may be a gap
                    If aTemplate(i) = "" Then
                        gDiscoveryRestoreMinutes(i) = 0
                    Else
                        ' A stored date 30 minutes ahead of now gives DateDiff 30, then 30 * 6 =
                        ' 180. A date already past clamps to 0. A non-empty value that is not a
                        ' date leaves gDiscoveryRestoreMinutes(i) unchanged.
                        If IsDate(aTemplate(i)) Then
                            gDiscoveryRestoreMinutes(i) = DateDiff(DateInterval.Minute, Now, CDate(aTemplate(i)))
                            If gDiscoveryRestoreMinutes(i) < 0 Then
                                gDiscoveryRestoreMinutes(i) = 0
                            Else
                                gDiscoveryRestoreMinutes(i) *= 6
                            End If
                        End If
                    End If
                Else
                    gDiscoveryRestoreMinutes(i) = 0
                End If

                sBroker = (i + 1).ToString
            Next

            gDefaultRoom = hs.GetINISetting("General", DEFAULTROOM, "MQTT", MQTT_INI_FILE).Replace("""", "")

            gDefaultFloor = hs.GetINISetting("General", DEFAULTFLOOR, "MQTT", MQTT_INI_FILE).Replace("""", "")
            If Not Integer.TryParse(hs.GetINISetting("General", DEFAULTPARENTOPTION, "0", MQTT_INI_FILE).Replace("""", ""), gDefaultParentOption) Then gDefaultParentOption = 0
            ' Non-numeric parent text becomes -1.
            s = hs.GetINISetting("General", DEFAULTPARENT, -1, MQTT_INI_FILE).Replace("""", "")
            If IsNumeric(s) Then
                gDefaultParent = CInt(s)
            Else
                gDefaultParent = -1
            End If

            ' If we have a broken reference the set it to MQTT level (-1)
            If Not hs.DoesRefExist(gDefaultParent) Then
                If gDefaultParentOption Then
                    Call hsCommon.hsWritelog(PLUGIN_NAME, "Parent device reference " & gDefaultParent.ToString & " does not exist. Parent device will be based upon MQTT Topic ")
                    gDefaultParent = -1
                    gDefaultParentOption = 0
                End If
            End If

            ' Stored passwords and secrets are passed through DeCryptVBS with "MQTT" before being
            ' kept in memory. The same pattern is used for every provider below.
            gDefaultPW = hsCommon.DeCryptVBS(hs.GetINISetting("General", DEFAULTPW, "", MQTT_INI_FILE).Replace("""", ""), "MQTT")

            ' The Influx URI is built before the write thread starts.
            Call MakeInfluxURI()

            ' Influx Logging
            Call StartInfluxWriteThread()

            ' More stuff
            gDisableNewDevices = hs.GetINISetting("General", DISABLENEWDEVICES, "0", MQTT_INI_FILE).Replace("""", "") = "1"
            gEnableAutoDeviceCreation = hs.GetINISetting("General", ENABLEAUTODEVICECREATION, "1", MQTT_INI_FILE).Replace("""", "") = "1"
            gEnableTasmotaDeviceCreation = hs.GetINISetting("General", ENABLETASMOTADEVICECREATION, "1", MQTT_INI_FILE).Replace("""", "") = "1"
            gObsoleteUnassociated = hs.GetINISetting("General", OBSOLETEUNASSOCIATED, "0", MQTT_INI_FILE).Replace("""", "") = "1"

            ' Text that is not an integer, zero or any negative value all end up as 60, because
            ' the first fallback of 0 is caught by the "< 1" check.
            If Not Integer.TryParse(hs.GetINISetting("General", BEACONTIMEOUT, "60", MQTT_INI_FILE).Replace("""", ""), gBeaconTimeout) Then gBeaconTimeout = 0
            If gBeaconTimeout < 1 Then gBeaconTimeout = 60
            ' Convert.ToInt32 throws on non-numeric text such as an empty string. That exception
            ' jumps to the Catch below and skips every setting after this point in the block.
            gBeaconEnable = Convert.ToInt32(hs.GetINISetting("General", BEACONENABLE, "0", MQTT_INI_FILE).Replace("""", ""))
            gBeaconRSSI = Convert.ToInt32(hs.GetINISetting("General", BEACONRSSI, "0", MQTT_INI_FILE).Replace("""", ""))
            gNoEnumeration = hs.GetINISetting("General", NOENUMERATION, "1", MQTT_INI_FILE).Replace("""", "") = "1"
            gDefaultRetain = hs.GetINISetting("General", DEFAULTRETAIN, "0", MQTT_INI_FILE) = "1"
            gWildcardWhen = hs.GetINISetting("General", WILDCARDWHEN, "0", MQTT_INI_FILE).Replace("""", "") = "1"

            ' Tokens
            VoiceMonkey.gMonkeyToken = hs.GetINISetting("General", MONKEYTOKEN, "", MQTT_INI_FILE).Replace("""", "")
            VoiceMonkey.gMonkeySecret = hs.GetINISetting("General", MONKEYSECRET, "", MQTT_INI_FILE).Replace("""", "")
            ' Transitional Code
            If VoiceMonkey.gMonkeyToken = "" Then VoiceMonkey.gMonkeyToken = hs.GetINISetting("General", "K", "", MQTT_INI_FILE).Replace("""", "")
            If VoiceMonkey.gMonkeySecret = "" Then VoiceMonkey.gMonkeySecret = hs.GetINISetting("General", "L", "", MQTT_INI_FILE).Replace("""", "")

            ' First pass
            gFirstPass = hs.GetINISetting("General", FIRSTPASS, "0", MQTT_INI_FILE).Replace("""", "") = "1"
            ' gShelly modification
            If Not gShelly Then
                ' The encode-space option defaults to 0 normally and to 1 for Shelly builds, both
                ' as the missing-key default and as the parse fallback.
                If Not Integer.TryParse(hs.GetINISetting("General", DONTHTMLENCODESPACE, "0", MQTT_INI_FILE).Replace("""", ""), gDontHTMLEncodeSpace) Then gDontHTMLEncodeSpace = 0
            Else
                If Not Integer.TryParse(hs.GetINISetting("General", DONTHTMLENCODESPACE, "1", MQTT_INI_FILE).Replace("""", ""), gDontHTMLEncodeSpace) Then gDontHTMLEncodeSpace = 1
            End If

            gExpressModeDefault = hs.GetINISetting("General", EXPRESSMODE, "0", MQTT_INI_FILE).Replace("""", "") = "1"
            gExpressType = hs.GetINISetting("General", EXPRESSTYPE, "1", MQTT_INI_FILE).Replace("""", "") = "1"
            gExpressJSON = hs.GetINISetting("General", EXPRESSJSON, "1", MQTT_INI_FILE).Replace("""", "") = "1"
            gExpressExpressions = hs.GetINISetting("General", EXPRESSEXPRESSIONS, "1", MQTT_INI_FILE).Replace("""", "") = "1"
            gExpressTriggers = hs.GetINISetting("General", EXPRESSTRIGGER, "1", MQTT_INI_FILE).Replace("""", "") = "1"
            gDefaultQOS = GetInteger(DEFAULTQOS, 0)

            ' A value containing ";" is the older form listing all six brokers' comma-separated
            ' templates in one key. "a,b;c" gives broker 0 {"a","b"}, broker 1 {"c"}, and {""} for
            ' the rest.
            Dim sBroker1() As String = Split(hs.GetINISetting("General", AUTOASSOCIATETEMPLATE, "", MQTT_INI_FILE).Replace("""", ""), ";")
            ' Check that we have the five one by one format
            If sBroker1.Length > 1 Then
                ReDim Preserve sBroker1(5)
                ' Build an array (the code should work on one element as well but "" splits to one element not zero)
                For i As Integer = 0 To 5
                    ' ReDim padding leaves Nothing entries, and VB's "=" treats Nothing as equal
                    ' to "", so padded brokers also get the one-element {""} array.
                    If sBroker1(i) = "" Then
                        gAutoAssociateTemplate(i) = New String() {""}
                    Else
                        gAutoAssociateTemplate(i) = sBroker1(i).Split(",")
                    End If
                Next
                ' resave data by broker
                sBroker = ""
                For i As Integer = 0 To 5
                    ' Joins each broker's list back with "," and saves it quoted under the bare
                    ' key for broker 0 and keys "1" to "5" for the others, converting the data to
                    ' the per-broker form.
                    hs.SaveINISetting("General", AUTOASSOCIATETEMPLATE & sBroker, """" & Join(gAutoAssociateTemplate(i), ",") & """", MQTT_INI_FILE)
                    sBroker = (i + 1).ToString
                Next
            Else
                ' In per-broker form, broker 0 comes from the value already read. An empty value
                ' splits to {""}, keeping the same one-element shape used for the other empty
                ' brokers.
                gAutoAssociateTemplate(0) = sBroker1(0).Split(",")
                For i As Integer = 1 To 5
                    gAutoAssociateTemplate(i) = New String() {""}
                    Dim s2 As String = hs.GetINISetting("General", AUTOASSOCIATETEMPLATE & i.ToString(), "", MQTT_INI_FILE).Replace("""", "")
                    If s2 IsNot Nothing Then
                        If s2 <> "" Then gAutoAssociateTemplate(i) = s2.Split(",")
                    End If
                    Dim s3 As String = s2.Replace("""", "")
                Next
            End If

            gRetainPublishHistory = hs.GetINISetting("General", RETAINPUBLISHHISTORY, "0", MQTT_INI_FILE).Replace("""", "") = "1"
            If gShelly Then
                gRetainAcceptedSubscribeHistory = hs.GetINISetting("General", RETAINACCEPTEDSUBSCRIBEHISTORY, "1", MQTT_INI_FILE).Replace("""", "") = "1"
            Else
                gRetainAcceptedSubscribeHistory = hs.GetINISetting("General", RETAINACCEPTEDSUBSCRIBEHISTORY, "0", MQTT_INI_FILE).Replace("""", "") = "1"
            End If
            gRetainSubscribeHistory = hs.GetINISetting("General", RETAINSUBSCRIBEHISTORY, "0", MQTT_INI_FILE) = "1"
            gRetainCheckedHistory = hs.GetINISetting("General", RETAINCHECKEDHISTORY, "0", MQTT_INI_FILE).Replace("""", "") = "1"
            gLogCheckedHistory = hs.GetINISetting("General", LOGCHECKEDHISTORY, "0", MQTT_INI_FILE).Replace("""", "") = "1"
            ' Minutes are parsed as Double, so fractional values such as "0.5" are kept.
            ' Unparseable text gives 0, and the periodic timer is set up only after this value is
            ' known.
            If Not Double.TryParse(hs.GetINISetting("General", PERIODICSTATUSMINUTES, "0", MQTT_INI_FILE).Replace("""", ""), gPeriodicStatusMinutes) Then gPeriodicStatusMinutes = 0
            Call SetupPeriodicTimer()

            gEcho = hs.GetINISetting("General", ECHO, "0", MQTT_INI_FILE).Replace("""", "") = "1"
            gDeviceHistoryAll = hs.GetINISetting("General", DEVICEHISTORYALL, "0", MQTT_INI_FILE).Replace("""", "")
            ' Unparseable text falls back to PublishAllOption.Disabled.
            If Not Integer.TryParse(hs.GetINISetting("General", PUBLISHALL, "0", MQTT_INI_FILE).Replace("""", ""), gPublishAll) Then gPublishAll = PublishAllOption.Disabled

            ' Any non-zero publish-all value registers device, poll and control events.
            If gPublishAll Then
                RegisterEvents(hscommon.Enums.eEventType.ET_DEVICE)
                RegisterEvents(hscommon.Enums.eEventType.ET_POLL)
                RegisterEvents(hscommon.Enums.eEventType.ET_CONTROL)
            End If

            ' GW1000
            s = hs.GetINISetting("General", GW1000_IP, "127.0.0.1", MQTT_INI_FILE).Replace("""", "")
            ' An empty IP list leaves one gateway entry with fixed defaults, so the arrays sized
            ' from gGW1000_IP below always have at least one element.
            If s = "" Then
                ReDim gGW1000_IP(0)
                gGW1000_IP(0) = "127.0.0.1"
                ReDim gGW1000_Port(0)
                gGW1000_Port(0) = "8080"
                ReDim gGW1000_Disconnect(0)
                gGW1000_Disconnect(0) = 1
                ReDim gGW1000_Timeout(0)
                gGW1000_Timeout(0) = ""
            Else
                ' IP and ports are arrays
                gGW1000_IP = s.Split(",")
                gGW1000_Port = hs.GetINISetting("General", GW1000_PORT, "8080", MQTT_INI_FILE).Replace("""", "").Split(",")
                If gGW1000_Port.Length <> gGW1000_IP.Length Then ReDim Preserve gGW1000_Port(gGW1000_IP.Length - 1)
                Dim sData() As String = hs.GetINISetting("General", GW1000_DISCONNECT, "1", MQTT_INI_FILE).Replace("""", "").Split(",")
                If sData.Length <> gGW1000_IP.Length Then ReDim Preserve sData(gGW1000_IP.Length - 1)
                ReDim gGW1000_Disconnect(sData.Length - 1)
                For i As Integer = 0 To sData.Length - 1
                    ' Only "0" disables disconnect. Padded Nothing entries and any other text give
                    ' 1, so two IPs with disconnect "0" give {0,1}.
                    If sData(i) = "0" Then
                        gGW1000_Disconnect(i) = 0
                    Else
                        gGW1000_Disconnect(i) = 1
                    End If
                Next
                s = hs.GetINISetting("General", GW10000_TIMEOUT, "", MQTT_INI_FILE).Replace("""", "")
                ' With no timeouts stored, every gateway gets an empty timeout string rather than
                ' Nothing.
                If s = "" Then
                    ReDim gGW1000_Timeout(gGW1000_IP.Length - 1)
                    For i As Integer = 0 To gGW1000_Timeout.Length - 1
                        gGW1000_Timeout(i) = ""
                    Next
                Else
                    gGW1000_Timeout = s.Split(",")
                    If gGW1000_Timeout.Length <> gGW1000_IP.Length Then ReDim Preserve gGW1000_Timeout(gGW1000_IP.Length - 1)
                End If
            End If
            ' The topic and gateway object arrays are re-created with one slot per IP, discarding
            ' earlier contents.
            ReDim gGW1000Topic(gGW1000_IP.Length - 1)
            ReDim oGW1000(gGW1000_IP.Length - 1)

            ' EcoNet/Rheem
            gEcoNetUsername = hs.GetINISetting("General", ECONETUSERNAME, "", MQTT_INI_FILE).Replace("""", "")
            gEcoNetPassword = hsCommon.DeCryptVBS(hs.GetINISetting("General", ECONETPASSWORD, "", MQTT_INI_FILE).Replace("""", ""), "MQTT")
            s = hs.GetINISetting("General", ECONETDISCONNECT, "1", MQTT_INI_FILE).Replace("""", "")
            ' Only "0" disables disconnect; every other value, including blank, gives 1. The later
            ' providers use the same rule.
            If s = "0" Then
                gEcoNetDisconnect = 0
            Else
                gEcoNetDisconnect = 1
            End If
            s = hs.GetINISetting("General", ECONETTIMERMS, "0", MQTT_INI_FILE).Replace("""", "")
            If Not IsNumeric(s) Then
                gEcoNetTimerMs = 0
            Else
                gEcoNetTimerMs = CInt(s)
            End If

            ' APS
            gAPSCommandPath = hs.GetINISetting("General", COMMANDAPSPATH, "", MQTT_INI_FILE).Replace("""", "")
            ' CInt throws on non-numeric text here and for the PowerView values, which skips the
            ' rest of the block.
            gAPSCommandInterval = CInt(hs.GetINISetting("General", COMMANDAPSINTERVAL, "0", MQTT_INI_FILE).Replace("""", ""))
            ' PowerView
            gPowerViewIP = hs.GetINISetting("General", POWERVIEWIP, "", MQTT_INI_FILE).Replace("""", "")
            gPowerViewInterval = CInt(hs.GetINISetting("General", POWERVIEWINTERVAL, "0", MQTT_INI_FILE).Replace("""", ""))
            gPowerViewURL = CInt(hs.GetINISetting("General", POWERVIEWURL, "0", MQTT_INI_FILE).Replace("""", ""))

            ' TankUtility
            gTankUtilityPassword = hsCommon.DeCryptVBS(hs.GetINISetting("General", TANKUTILITYPASSWORD, "", MQTT_INI_FILE), "MQTT")
            gTankUtilityUsername = hs.GetINISetting("General", TANKUTILITYUSERNAME, "", MQTT_INI_FILE)
            gTankUtilitySerialNumber = hs.GetINISetting("General", TANKUTILITYSERIALNUMBER, "", MQTT_INI_FILE)
            ' Serial numbers are split on ";" only when non-empty. With an empty value,
            ' gArrTankUtilitySerialNumber keeps whatever it held before.
            If gTankUtilitySerialNumber <> "" Then
                gArrTankUtilitySerialNumber = gTankUtilitySerialNumber.Split(";")
            End If
            s = hs.GetINISetting("General", TANKUTILITYDISCONNECT, "0", MQTT_INI_FILE)
            If s = "1" Then
                gTankUtilityDisconnect = 1
            Else
                gTankUtilityDisconnect = 0
            End If

            ' Sense
            gSenseUsername = hs.GetINISetting("General", SENSEUSERNAME, "", MQTT_INI_FILE).Replace("""", "")
            gSensePassword = hsCommon.DeCryptVBS(hs.GetINISetting("General", SENSEPASSWORD, "", MQTT_INI_FILE).Replace("""", ""), "MQTT")
            s = hs.GetINISetting("General", SENSEPOLLRATE, "60000", MQTT_INI_FILE).Replace("""", "")
            ' Numeric poll rates pass through LimitPollRate; non-numeric text uses 60000 directly
            ' without that call.
            If IsNumeric(s) Then
                gSensePollrate = LimitPollRate(CInt(s))
            Else
                gSensePollrate = 60000
            End If
            s = hs.GetINISetting("General", SENSEPRECISION, "4", MQTT_INI_FILE).Replace("""", "")
            If IsNumeric(s) Then
                gSensePrecision = CInt(s)
            Else
                gSensePrecision = 4
            End If
            s = hs.GetINISetting("General", SENSEDISCONNECT, "1", MQTT_INI_FILE).Replace("""", "")
            If s = "0" Then
                gSenseDisconnect = 0
            Else
                gSenseDisconnect = 1
            End If
            s = hs.GetINISetting("General", SENSEENABLE, "", MQTT_INI_FILE).Replace("""", "")
            If s Is Nothing Then
                s = "0"
            End If
            ' The enable flags are ";"-separated and resized to gSenseEnable's length. "1;0" with
            ' four slots gives {1,0,0,0}, and extra entries are dropped.
            Dim sEB() As String = s.Split(";")
            ReDim Preserve sEB(gSenseEnable.Length - 1)
            For i As Integer = 0 To sEB.Length - 1
                If sEB(i) = "1" Then
                    gSenseEnable(i) = 1
                Else
                    gSenseEnable(i) = 0
                End If
            Next

            ' Abode
            gAbodeUsername = hs.GetINISetting("General", ABODEUSERNAME, "", MQTT_INI_FILE).Replace("""", "")
            gAbodePassword = hsCommon.DeCryptVBS(hs.GetINISetting("General", ABODEPASSWORD, "", MQTT_INI_FILE).Replace("""", ""), "MQTT")
            s = hs.GetINISetting("General", ABODEDISCONNECT, "1", MQTT_INI_FILE).Replace("""", "")
            If s = "0" Then
                gAbodeDisconnect = 0
            Else
                gAbodeDisconnect = 1
            End If
            gAbodeCamFolder = hs.GetINISetting("General", ABODECAMFOLDER, "", MQTT_INI_FILE).Replace("""", "")

            ' Orbit
            gOrbitUsername = hs.GetINISetting("General", ORBITUSERNAME, "", MQTT_INI_FILE).Replace("""", "")
            gOrbitPassword = hsCommon.DeCryptVBS(hs.GetINISetting("General", ORBITPASSWORD, "", MQTT_INI_FILE).Replace("""", ""), "MQTT")
            s = hs.GetINISetting("General", ORBITDISCONNECT, "1", MQTT_INI_FILE).Replace("""", "")
            If s = "0" Then
                gOrbitDisconnect = 0
            Else
                gOrbitDisconnect = 1
            End If

            ' Hydrawise
            gArrHydrawiseUsername = hs.GetINISetting("General", HYDRAWISEUSERNAME, "", MQTT_INI_FILE).Replace("""", "").Split(";")
            ReDim gArrHydrawisePassword(gArrHydrawiseUsername.Length - 1)
            s = hs.GetINISetting("General", HYDRAWISEPASSWORD, "", MQTT_INI_FILE).Replace("""", "")
            Dim sPasswords() As String = s.Split(";")
            If sPasswords.Length < gArrHydrawiseUsername.Length Then ReDim Preserve sPasswords(gArrHydrawiseUsername.Length - 1)
            For i As Integer = 0 To gArrHydrawiseUsername.Length - 1
                gArrHydrawisePassword(i) = hsCommon.DeCryptVBS(sPasswords(i), "MQTT")
            Next
            s = hs.GetINISetting("General", HYDRAWISEDISCONNECT, "1", MQTT_INI_FILE).Replace("""", "")
            If s = "0" Then
                gHydrawiseDisconnect = 0
            Else
                gHydrawiseDisconnect = 1
            End If
            s = hs.GetINISetting("General", HYDRAWISEEXTRA, "0", MQTT_INI_FILE).Replace("""", "")
            If s = "1" Then
                gHydrawiseExtra = 1
            Else
                gHydrawiseExtra = 0
            End If
            s = hs.GetINISetting("General", HYDRAWISEVIRTUALFLOW, "0", MQTT_INI_FILE).Replace("""", "")
            If s = "1" Then
                gHydrawiseVirtualFlow = 1
            Else
                gHydrawiseVirtualFlow = 0
            End If

            s = hs.GetINISetting("General", HYDRAWISEVIRTUALZONEFLOW, "0", MQTT_INI_FILE).Replace("""", "")
            If s = "1" Then
                gHydrawiseVirtualZoneFlow = 1
            Else
                gHydrawiseVirtualZoneFlow = 0
            End If

            s = hs.GetINISetting("General", HYDRAWISEAUTORESETFLOW, "0", MQTT_INI_FILE).Replace("""", "")
            If s = "1" Then
                gHydrawiseAutoresetFlow = 1
            Else
                gHydrawiseAutoresetFlow = 0
            End If

            ' The chart days value is kept as raw text, without quote stripping.
            gLastHydrawiseChartDays = hs.GetINISetting("General", HYDRAWISECHARTDAYS, "7", MQTT_INI_FILE)

            ' Hubspace
            gHubspaceUsername = hs.GetINISetting("General", HUBSPACEUSERNAME, "", MQTT_INI_FILE).Replace("""", "")
            gHubspacePassword = hsCommon.DeCryptVBS(hs.GetINISetting("General", HUBSPACEPASSWORD, "", MQTT_INI_FILE).Replace("""", ""), "MQTT")
            s = hs.GetINISetting("General", HUBSPACEPOLLRATE, "60000", MQTT_INI_FILE).Replace("""", "")
            If IsNumeric(s) Then
                gHubspacePollrate = LimitPollRate(CInt(s))
            Else
                gHubspacePollrate = 60000
            End If
            s = hs.GetINISetting("General", HUBSPACEDISCONNECT, "1", MQTT_INI_FILE).Replace("""", "")
            If s = "0" Then
                gHubspaceDisconnect = 0
            Else
                gHubspaceDisconnect = 1
            End If
            gHubspacePythonPath = hs.GetINISetting("General", HUBSPACEPYTHON, "", MQTT_INI_FILE).Replace("""", "")
            gHubspaceScriptPath = hs.GetINISetting("General", HUBSPACEPYTHONSCRIPT, "", MQTT_INI_FILE).Replace("""", "")

            ' Carrier
            gCarrierUsername = hs.GetINISetting("General", CARRIERUSERNAME, "", MQTT_INI_FILE).Replace("""", "")
            gCarrierPassword = hsCommon.DeCryptVBS(hs.GetINISetting("General", CARRIERPASSWORD, "", MQTT_INI_FILE).Replace("""", ""), "MQTT")
            s = hs.GetINISetting("General", CARRIERPOLLRATE, "60000", MQTT_INI_FILE).Replace("""", "")
            If IsNumeric(s) Then
                gCarrierPollrate = LimitPollRate(CInt(s))
            Else
                gCarrierPollrate = 60000
            End If
            s = hs.GetINISetting("General", CARRIERDISCONNECT, "1", MQTT_INI_FILE).Replace("""", "")
            If s = "0" Then
                gCarrierDisconnect = 0
            Else
                gCarrierDisconnect = 1
            End If
            gCarrierPythonPath = hs.GetINISetting("General", CARRIERPYTHON, "", MQTT_INI_FILE).Replace("""", "")
            gCarrierScriptPath = hs.GetINISetting("General", CARRIERPYTHONSCRIPT, "", MQTT_INI_FILE).Replace("""", "")

            ' Omni Logic
            gOmnilogicUsername = hs.GetINISetting("General", OMNILOGICUSERNAME, "", MQTT_INI_FILE).Replace("""", "")
            gOmnilogicPassword = hsCommon.DeCryptVBS(hs.GetINISetting("General", OMNILOGICPASSWORD, "", MQTT_INI_FILE).Replace("""", ""), "MQTT")
            s = hs.GetINISetting("General", OMNILOGICPOLLRATE, "60000", MQTT_INI_FILE).Replace("""", "")
            If IsNumeric(s) Then
                gOmnilogicPollrate = LimitPollRate(CInt(s))
            Else
                gOmnilogicPollrate = 60000
            End If
            s = hs.GetINISetting("General", OMNILOGICDISCONNECT, "1", MQTT_INI_FILE).Replace("""", "")
            If s = "0" Then
                gOmnilogicDisconnect = 0
            Else
                gOmnilogicDisconnect = 1
            End If
            gOmnilogicPythonPath = hs.GetINISetting("General", OMNILOGICPYTHON, "", MQTT_INI_FILE).Replace("""", "")
            gOmnilogicScriptPath = hs.GetINISetting("General", OMNILOGICPYTHONSCRIPT, "", MQTT_INI_FILE).Replace("""", "")

            ' SwitchBot
            gSwitchbotToken = hs.GetINISetting("General", SWITCHBOTTOKEN, "", MQTT_INI_FILE).Replace("""", "")
            gSwitchbotSecret = hsCommon.DeCryptVBS(hs.GetINISetting("General", SWITCHBOTSECRET, "", MQTT_INI_FILE).Replace("""", ""), "MQTT")
            s = hs.GetINISetting("General", SWITCHBOTPOLLRATE, "60000", MQTT_INI_FILE).Replace("""", "")
            If IsNumeric(s) Then
                gSwitchbotPollrate = CInt(s)
                ' The poll rate is floored at 100000, so the default "60000" and any non-numeric
                ' text also become 100000.
                If gSwitchbotPollrate < 100000 Then gSwitchbotPollrate = 100000
            Else
                gSwitchbotPollrate = 100000
            End If
            s = hs.GetINISetting("General", SWITCHBOTDISCONNECT, "1", MQTT_INI_FILE).Replace("""", "")
            If s = "0" Then
                gSwitchbotDisconnect = 0
            Else
                gSwitchbotDisconnect = 1
            End If
            s = hs.GetINISetting("General", SWITCHBOTAUTOCREATE, "1", MQTT_INI_FILE).Replace("""", "")
            If s = "0" Then
                gSwitchbotAutocreate = 0
            Else
                gSwitchbotAutocreate = 1
            End If
            gSwitchbotWebhook = hs.GetINISetting("General", SWITCHBOTWEBHOOK, "", MQTT_INI_FILE).Replace("""", "")

            ' default topic template
            gDefaultTopicTemplate = hs.GetINISetting("General", DEFAULTTOPICTEMPLATE, "", MQTT_INI_FILE).Replace("""", "").Replace("^1", """")
            gDefaultPayloadTemplate = hs.GetINISetting("General", DEFAULTPAYLOADTEMPLATE, "", MQTT_INI_FILE).Replace("""", "").Replace("^1", """")


            ' Receive queue
            DepthInput(hs.GetINISetting("General", RECEIVEQUEUEDEPTH, "5", MQTT_INI_FILE).Replace("""", ""))
            QueueLimitInput(hs.GetINISetting("General", RECEIVEQUEUELIMIT, "100", MQTT_INI_FILE).Replace("""", ""))
            IntervalInput(hs.GetINISetting("General", RECEIVEQUEUEINTERVAL, "50", MQTT_INI_FILE).Replace("""", ""))

            ' Charting
            s = hs.GetINISetting("General", CHARTTOPIC1, "", MQTT_INI_FILE).Replace("""", "")
            ' Chart topics are ";"-separated; an empty value gives a one-element array holding "".
            If s IsNot Nothing Then
                gChartTopic1 = s.Split(";")
            Else
                ReDim gChartTopic1(0)
                gChartTopic1(0) = ""
            End If
            s = hs.GetINISetting("General", CHARTTOPIC2, "", MQTT_INI_FILE).Replace("""", "")
            If s IsNot Nothing Then
                gChartTopic2 = s.Split(";")
            Else
                ReDim gChartTopic2(0)
                gChartTopic2(0) = ""

            End If

            ' Disable
            gBeaconDisable = hs.GetINISetting("General", BEACONDISABLE, "0", MQTT_INI_FILE).Replace("""", "")

            Call BroadlinkIni()


            ' Reject
            s = hs.GetINISetting("General", REJECTTEMPLATE, "", MQTT_INI_FILE).Replace("""", "")
            gRejectTemplate = s
            ' RejectList is rebuilt from scratch, with each ";"-separated entry trimmed. The loop
            ' reuses s as its variable, which is safe because s is reassigned before its next use.
            RejectList.Clear()
            If s <> "" Then
                Dim s1() As String = s.Split(";")
                For Each s In s1
                    RejectList.Add(s.Trim())
                Next
            End If

            ' The statistics flag is set before the migration steps, so it stays True even if they
            ' throw.
            bStatisticsMigrated = True
            s = hs.GetINISetting("General", REFLIST, "", MQTT_INI_FILE).Replace("""", "")
            ' With no REFLIST stored, the statistics control device is removed and the statistics
            ' parent is checked. Saving an empty quoted value afterwards blanks each key, so a
            ' later start finds them non-numeric and reaches CreateStatisticsTopics.
            If s Is Nothing OrElse s = "" Then

                ' Remove child devices and control
                Dim iStatistics As Integer = -1
                s = hs.GetINISetting("General", STATISTICSCONTROLREF, "", MQTT_INI_FILE)
                If IsNumeric(s) Then
                    iStatistics = CInt(s)
                    If hs.DoesRefExist(iStatistics) Then hs.DeleteFeature(iStatistics)
                    Call hs.SaveINISetting("General", STATISTICSCONTROLREF, """""", MQTT_INI_FILE)
                End If

                Dim iBase As Integer
                s = hs.GetINISetting("General", STATISTICSPARENTREF, "", MQTT_INI_FILE)
                If IsNumeric(s) Then
                    iBase = CInt(s)
                    If hs.DoesRefExist(iBase) Then
                        ' The topic is STATISTICSTOPIC with its last character removed. A receive
                        ' record is created for it only when missing, so that the existing parent
                        ' reference can be migrated.
                        Dim sStatTopic As String = STATISTICSTOPIC.Substring(0, STATISTICSTOPIC.Length - 1)
                        If Not MQTTReceiveDictionary.ContainsKey(sStatTopic) Then
                            ' Create another record so that it can be migrated.
                            Dim oReport As MqttReport = New MqttReport
                            With oReport
                                .Init()
                                .Source = sStatTopic
                                .Accept = True
                                .PluginDevice = 2
                                .Ref = iBase
                            End With
                            Call MQTTReceiveDictionaryAdd(sStatTopic, oReport)
                            Call AddToMQTTRefDictionary(oReport.Ref, sStatTopic)
                            Call Database.SaveReceive(oReport)
                        End If
                        ' The count of the returned collection sizes the list. References are
                        ' assumed consecutive, starting two above the parent: base 100 with count
                        ' 3 gives "102","103","104".
                        Dim oRefs As Object = hs.GetPropertyByRef(iBase, CType(34, HomeSeer.PluginSdk.Devices.EProperty))
                        Dim sList(oRefs.Count - 1) As String
                        Dim k, kLast As Integer
                        k = 0
                        kLast = iBase + oRefs.count + 1
                        For l As Integer = (iBase + 2) To (kLast)
                            sList(k) = l.ToString
                            k += 1
                        Next
                        ' Copy any prior statistics to external data
                        Call InheritPriorStatistics(sList)
                    Else
                        Call CreateStatisticsTopics()
                    End If
                Else
                    Call CreateStatisticsTopics()
                End If
                Call hs.SaveINISetting("General", STATISTICSPARENTREF, """""", MQTT_INI_FILE)
            Else
                ' Copy any prior statistics to external data
                Dim aRefNumbers() As String
                ' REFLIST holds comma-separated references. They are passed on for inheritance,
                ' and the key is then blanked so this branch runs only while the list is present.
                aRefNumbers = Split(s, ",")
                Call InheritPriorStatistics(aRefNumbers)
                Call hs.SaveINISetting("General", REFLIST, """""", MQTT_INI_FILE)
            End If
        Catch ex As Exception
            Call hsCommon.hsWritelogEx(PLUGIN_NAME, "InitSettings ", ex)
        End Try

        Try
            ' Triggers are stored as "key=value" pairs separated by "|". The dictionary is cleared
            ' only when something is stored. A pair without "=", or a repeated key, throws and
            ' stops loading the rest, and only the text before a second "=" is kept as the value.
            Dim sList As String = hs.GetINISetting("General", LASTTRIGGERS, "", MQTT_INI_FILE).Replace("""", "")
            If sList <> "" Then
                LastTriggerStringDictionary.Clear()
                For Each s As String In Split(sList, "|")
                    Dim s1() As String = Split(s, "=")
                    LastTriggerStringDictionary.Add(s1(0), s1(1))
                Next
            End If
            ' The completion message is logged only when trigger loading succeeds.
            Call hsCommon.hsWritelogFile(PLUGIN_DEBUG, "InitSettings Done")
        Catch ex As Exception
            Call hsCommon.hsWritelogEx(PLUGIN_DEBUG, "LastTriggerStringDictionary ", ex)
        End Try

        ' Geofences are cleared before the section is read, so a failure below leaves the list
        ' only partly filled.
        GeoFenceList.Clear()
        Dim Section As Dictionary(Of String, String)
        Section = hs.GetIniSection(GEOFENCE_GROUP, MQTT_INI_FILE)
        Dim sName As String
        Try
            If Section.Count > 0 Then
                Dim aData() As String
                For Each kvp As KeyValuePair(Of String, String) In Section
                    ' Each value is "row;name;lat;lon[;distance]", keyed by the row field rather
                    ' than the INI key. "3;Work;1.5;2.5" becomes row "3" with distance 500.
                    ' Entries with a blank name, and any row already added, are skipped.
                    aData = kvp.Value.Split(";")
                    sName = aData(1)
                    If sName <> "" Then
                        If Not GeoFenceList.ContainsKey(aData(0)) Then
                            Dim oGeo As New GeoFence
                            With oGeo
                                .Row = aData(0)
                                .Name = aData(1)
                                .Lat = CDbl(aData(2))
                                .Lon = CDbl(aData(3))
                                If aData.Length > 4 Then
                                    .Distance = Convert.ToDouble(aData(4))
                                Else
                                    .Distance = 500
                                End If
                            End With
                            GeoFenceList.Add(aData(0), oGeo)
                        End If
                    End If
                Next
            End If

            ' When no row "0" exists, a fallback fence named "HS" is built from the latitude and
            ' longitude in settings.ini. It is added only if both are numeric, and the longitude's
            ' sign is inverted.
            If Not GeoFenceList.ContainsKey("0") Then
                Dim Latitude_s As String
                Dim Longitude_s As String
                Latitude_s = hs.GetINISetting("Settings", "gLatitude", "", "settings.ini")
                Longitude_s = hs.GetINISetting("Settings", "gLongitude", "", "settings.ini")
                If IsNumeric(Latitude_s) AndAlso IsNumeric(Longitude_s) Then
                    Dim oGeo As New GeoFence
                    With oGeo
                        .Row = "0"
                        .Name = "HS"
                        .Lat = CDbl(Latitude_s)
                        .Lon = CDbl(Longitude_s) * -1
                        .Distance = 500
                    End With
                    GeoFenceList.Add("0", oGeo)
                End If
            End If

            ' Resource flags are ";"-separated and default to only the first being enabled.
            ' Positions beyond the stored list are False, and gAnyResources becomes True if any
            ' flag is "1".
            Dim sResources As String = hs.GetINISetting("General", RESOURCEX, "1;0;0;0;0;0", MQTT_INI_FILE)
            Dim aResorces() As String = sResources.Split(";")
            gAnyResources = False
            For i As Integer = 0 To gResourceEnabled.Length - 1
                If i < aResorces.Length Then
                    gResourceEnabled(i) = aResorces(i) = "1"
                    If gResourceEnabled(i) Then gAnyResources = True
                Else
                    gResourceEnabled(i) = False
                End If
            Next
        Catch ex As Exception
            Call hsCommon.hsWritelogEx(PLUGIN_NAME, "Init Geofence ", ex)
        End Try


    End Sub


End Module
