' Runs a Python request script for Carrier thermostats and exchanges messages with it over MQTT.
' Telemetry from the script becomes HomeSeer features, and HomeSeer control changes become script
' commands. SendCommand relaunches the script whenever its tracked process id is zero or no longer
' running, then publishes on Carrier/Request. A pool thread asks for telemetry at intervals;
' ProcessTelemetry parses the JSON, and UpdateHouse with UpdateCarrierFeature creates or refreshes
' one report and device per value, keyed by topic in MQTTReceiveDictionary. SendCarrierCommand
' reverses that path, using each report's Template to find the thermostat and its value list to
' turn a control number into the string the script expects.
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification

Class Carrier

#Region "Members"

    ''' <summary>
    ''' Process id of the launched request script; zero means no script is tracked, which makes the
    ''' next SendCommand launch one. Last-will messages are compared with it so that messages from
    ''' other processes change nothing.
    ''' </summary>
    Dim iCarrierProcessId As Integer
    Const sGraphicPath As String = "/images/HomeSeer/status/"
    ''' <summary>
    ''' Set by StopCarrierThread and Shutdown; it ends the polling loop and stops ProcessResponse
    ''' from relaunching the script when the script reports offline.
    ''' </summary>
    Dim bShutdown As Boolean
    ''' <summary>
    ''' Set true only by an online last-will message carrying the tracked pid, and false when the
    ''' tracked process goes offline outside a shutdown.
    ''' </summary>
    Dim bOnline As Boolean = False

    ''' <summary>
    ''' The thermostat being worked on. ProcessTelemetry points it at each device in turn before
    ''' UpdateHouse, so afterwards it holds the last one; SendCarrierCommand uses it to tell whether
    ''' any telemetry has arrived yet.
    ''' </summary>
    Dim oCarrierTelemetry As CarrierTelemetry
    ''' <summary>
    ''' The whole deserialized telemetry response; SendCarrierCommand indexes its Devices by the
    ''' thermostat id kept in a report's Template.
    ''' </summary>
    Dim oCarrierTelemetryData As CarrierTelemetryData

    Const SIMULATE As Boolean = False

#End Region

#Region "SubsAndFunctions"

    ''' <summary>
    ''' A non-empty pid makes the object adopt a script that is still running, and CInt throws if
    ''' that text is not numeric. An empty pid means a fresh start: Exit, then Start.
    ''' </summary>
    Public Sub New(Optional sPid As String = "")

        bShutdown = False

        If sPid <> "" Then
            iCarrierProcessId = CInt(sPid)
        Else
            'process was not restarted so we exit all python or requests instance if any in case there is something
            ' orphan and start fresh
            ExitAllCarrierPython()
            ' Sending Exit may itself have launched a script that was then told to exit.
            iCarrierProcessId = 0

            ' With the id now zero, StartCarrierPython sends Start, and SendCommand launches a new
            ' script process before publishing it.
            StartCarrierPython()
        End If

        'move CarrierRequest.py to correct folder
        Dim bDebugLog = False
        ' Any failure while copying is logged and ignored, so construction still reaches
        ' StartCarrierThread.
        Try
            Dim sCarrierRequestFilename As String = "CarrierRequest.py"
            Dim sSourceFile As String = gHomeseerPath & slash & "bin" & slash & PLUGIN_NAME & slash & sCarrierRequestFilename
            Dim sDestinationFile As String = gCarrierScriptPath

            ' The copy is made only when the configured script path names this file and nothing
            ' exists there yet, so an existing script is left in place.
            If gCarrierScriptPath.EndsWith(sCarrierRequestFilename) AndAlso Not IO.File.Exists(gCarrierScriptPath) Then
                If System.IO.File.Exists(sSourceFile) Then
                    System.IO.File.Copy(sSourceFile, sDestinationFile)
                End If
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME & " Debug", "CarrierRequest.py does not exist specified Python Scripts folder with error moving it there", ex)
        End Try

        ' Polling begins only if StartCarrierThread's own conditions on credentials, the
        ' disconnect flag and the poll rate hold.
        StartCarrierThread() 'start polling carrier cloud

    End Sub

    'Thread internal will kill itself but if a command needs to run outside the thread then CarrierThreadActive should be set to false
    Public Sub StopCarrierThread()
        ' The flag makes CarrierThread leave its loop on its next pass; the wait below then polls
        ' the global active flag that the thread clears on exit.
        bShutdown = True
        Dim iTimeout As Integer = 0
        ' 201 checks at 100 ms give roughly 20 seconds, after which the method returns even if the
        ' thread is still running.
        Do While gCarrierThreadActive AndAlso iTimeout <= 200 'timeout is 20 sec
            System.Threading.Thread.Sleep(100)
            iTimeout = iTimeout + 1
        Loop
    End Sub

    Private Sub ExitAllCarrierPython()

        ' SendCommand launches the script first when no process is tracked, so this publish can
        ' start a process of its own.
        SendCommand("Exit", {"0"})

    End Sub

    Private Sub StartCarrierPython()

        ' Acts only when no process is tracked; with a nonzero id nothing is sent.
        If iCarrierProcessId = 0 Then
            'Threads have been already started so here we just queue commands
            SendCommand("Start", {"0"})
        End If
    End Sub

    ''' <summary>
    ''' Pass False to skip the Exit publish. The tracked process is killed by id either way.
    ''' </summary>
    Public Sub Shutdown(Optional bSendExitCommand As Boolean = True)

        bShutdown = True
        If bSendExitCommand Then
            SendCommand("Exit", {"0"})
        End If
        ' Any failure to find or kill the process, such as the process having already exited, is
        ' swallowed. The id is reset to zero in every case, so a later SendCommand relaunches.
        If iCarrierProcessId <> 0 Then
            Try
                Dim process As Process = process.GetProcessById(iCarrierProcessId)
                If Not process Is Nothing Then
                    process.Kill()
                End If
            Catch e As Exception
            End Try
            iCarrierProcessId = 0
        End If

    End Sub

    ''' <summary>
    ''' sSource is a report's source topic: "Carrier/Name:mode" for the thermostat mode, or
    ''' "Carrier/Name:Zone:field" for zone settings, with spaces in names turned into underscores by
    ''' UpdateHouse. nControlValue is the HomeSeer control value, which is mapped back through the
    ''' report's value list.
    ''' </summary>
    Public Sub SendCarrierCommand(sSource As String, nControlValue As Double, sControlString As String)

        ' This local copy shadows the field and is reassigned below to the thermostat the report
        ' belongs to.
        Dim oCarrierTelemetry As CarrierTelemetry = Me.oCarrierTelemetry
        If oCarrierTelemetry Is Nothing Then
            hsWritelog(PLUGIN_NAME & " Debug", sSource & " Carrier action cannot be executed because Carrier server has not yet provided data")
            Exit Sub
        End If

        ' In a zone topic, sArray(1) is the zone name and sArray(2) the field; in a thermostat
        ' topic, sArray(1) is the field itself.
        Dim sArray() As String = sSource.Split(":"c)
        Dim sField As String = sArray(1) 'always should be at least 2 parts
        ' Substring(8) drops the eight characters of "Carrier/".
        Dim sDevice As String = sArray(0).Substring(8) 'remove Carrier/

        Dim bHandled As Boolean = False

        Dim sValue As String = ""
        Dim oReport As New MqttReport
        Dim sThermostatId As String = "0"
        ' When no report exists for the topic, sThermostatId stays "0", sValue stays empty, and
        ' the local telemetry stays at the last thermostat ProcessTelemetry handled.
        If MQTTReceiveDictionary.TryGetValue(sSource, oReport) Then
            If IsNumeric(oReport.Template) Then  'Template on the mqtt report is used to keep thermostat id in this plugin
                sThermostatId = oReport.Template
            End If
            ' Zones, mode and limits are read from the thermostat this feature belongs to.
            oCarrierTelemetry = oCarrierTelemetryData.Devices(CInt(sThermostatId))
            ' The control value is matched against each list item's HSValue, and that item's
            ' HSControl becomes the value sent. Example: in the mode list built by UpdateHouse, 2
            ' gives "heat"; for a set point, 72 gives "72°F", which is cut at the degree sign to
            ' "72".
            Dim oVGP = oReport.GetVGP
            For Each vgpItem In oVGP.Values
                If CInt(nControlValue) = vgpItem.HSValue Then
                    sValue = vgpItem.HSControl
                    Dim iDegreeSymbol As Integer = InStr(sValue, Chr(176))
                    If iDegreeSymbol > 0 Then sValue = sValue.Substring(0, iDegreeSymbol - 1)
                    Exit For
                End If
            Next
        End If

        ' Two parts means a thermostat-level topic. Only mode is writable there, so any other
        ' field falls through to the not-handled log.
        If sArray.Length = 2 Then

            'Carrier/Office:Operating_mode or Carrier/Office:Fan_mode or Carrier/Office:Hold

            Select Case sField
                ' With control value 2 on thermostat 0, this publishes
                ' "Write,set_config_mode,0,heat".
                Case "mode" 'set_config_mode(2, 'heat')
                    SendCommand("Write", {"set_config_mode", sThermostatId, sValue})
                    bHandled = True

            End Select
        Else
            Dim sSubField As String = sArray(2)

            'Carrier/Office/allZones:Fan_mode or  Carrier/Office/familyroom:Fan_mode (Carrier/Office/familyroom:Heat_set_point, Carrier/Office/familyroom:Cool_set_point).
            Dim iZone As Integer = 0

            ' Zones are matched by the config zone name with spaces replaced by underscores, the
            ' same form UpdateHouse used to build the topic. If no zone matches, nothing is sent
            ' and the not-handled message is logged.
            For Each oCarrierConfigZones In oCarrierTelemetry.Config.Zones

                If oCarrierConfigZones.Name.Replace(" ", "_") = sField Then

                    Dim sZoneApiId As String = oCarrierConfigZones.Api_id
                    ' This is the fan setting of the zone's "manual" activity, or "off" if there
                    ' is none. The set point writes resend it, so changing a temperature keeps the
                    ' manual fan choice.
                    Dim sStoredManualFanAPI As String = "off"
                    For Each activityItem In oCarrierConfigZones.Activities
                        If activityItem.Api_id = "manual" Then
                            sStoredManualFanAPI = activityItem.Fan
                            Exit For
                        End If
                    Next

                    Dim sCurrentFanAPI As String
                    ' "auto" from the API corresponds to "off" in the fan value list UpdateHouse
                    ' builds.
                    If oCarrierConfigZones.Current_activity.Fan = "auto" Then
                        sCurrentFanAPI = "off"
                    Else
                        sCurrentFanAPI = oCarrierConfigZones.Current_activity.Fan
                    End If

                    Select Case sSubField

                        Case "fan" 'set fan
                            ' The zone's current heat and cool set points are resent, so only the
                            ' fan changes. sValue is the API fan value from the list: control 0
                            ' gives "off" and 3 gives "high".
                            SendCommand("Write", {"set_config_manual_activity", sThermostatId, sZoneApiId, oCarrierConfigZones.Current_activity.Heat_set_point.ToString(), oCarrierConfigZones.Current_activity.Cool_set_point.ToString(), sValue})
                            bHandled = True

                        Case "heat_set_point"

                            'if we are on auto mode sending a value to only I device should not change the other one so we read the the current set point of the other from last report
                            Dim sCoolpoint As String
                            ' The fourth argument carries the requested value, except in
                            ' thermostat mode "cool", where limit_min is sent instead.
                            If oCarrierTelemetry.Config.Mode = "cool" Then
                                sCoolpoint = oCarrierTelemetry.Config.limit_min.ToString
                            Else
                                sCoolpoint = CInt(nControlValue).ToString
                            End If

                            Dim sHeatPoint As String
                            ' The fifth argument keeps the zone's current cool set point, except
                            ' in mode "heat", where limit_max is sent. Example: in mode auto with
                            ' current cool 76, a request of 68 sends 68 and 76.
                            If oCarrierTelemetry.Config.Mode = "heat" Then
                                sHeatPoint = oCarrierTelemetry.Config.limit_max.ToString
                            Else
                                sHeatPoint = oCarrierConfigZones.Current_activity.Cool_set_point.ToString
                            End If

                            SendCommand("Write", {"set_config_manual_activity", sThermostatId, sZoneApiId, sCoolpoint, sHeatPoint, sStoredManualFanAPI})
                            bHandled = True

                        Case "cool_set_point"

                            'if we are on auto mode sending a value to only I device should not change the other one so we read the
                            'the current set point of the other from last report
                            Dim sHeatpoint As String
                            ' Mirrors heat_set_point: the fifth argument carries the requested
                            ' value, except in mode "heat", where limit_max is sent.
                            If oCarrierTelemetry.Config.Mode = "heat" Then
                                sHeatpoint = oCarrierTelemetry.Config.limit_max.ToString
                            Else
                                sHeatpoint = CInt(nControlValue).ToString
                            End If

                            Dim sCoolpoint As String
                            ' The fourth argument keeps the zone's current heat set point, except
                            ' in mode "cool", where limit_min is sent.
                            If oCarrierTelemetry.Config.Mode = "cool" Then
                                sCoolpoint = oCarrierTelemetry.Config.limit_min.ToString
                            Else
                                sCoolpoint = oCarrierConfigZones.Current_activity.Heat_set_point.ToString
                            End If

                            SendCommand("Write", {"set_config_manual_activity", sThermostatId, sZoneApiId, sCoolpoint, sHeatpoint, sStoredManualFanAPI})
                            bHandled = True

                        Case "hold" 'resume_schedule(2, 'familyroom')
                            ' Control values come from the hold list. 0 is Resume; any other value
                            ' places an indefinite manual hold.
                            If nControlValue = 0 Then
                                SendCommand("Write", {"resume_schedule", sThermostatId, sZoneApiId})
                            Else
                                SendCommand("Write", {"set_config_hold", sThermostatId, sZoneApiId, "manual", "Indefinite"})
                            End If
                            bHandled = True

                        Case "current_activity"
                            ' sValue is the activity api_id at that index in the zone's activity
                            ' list, so the list order in UpdateHouse must match the telemetry
                            ' order.
                            SendCommand("Write", {"set_config_hold", sThermostatId, sZoneApiId, sValue})
                            bHandled = True

                        Case "hold_until"
                            ' Index 0 of the hold_until list is a single space meaning no time,
                            ' and it is sent as Indefinite. Example: control 4 gives "02:00".
                            If sValue = " " Then sValue = "Indefinite"
                            SendCommand("Write", {"set_config_hold", sThermostatId, sZoneApiId, "manual", sValue})
                            bHandled = True

                    End Select
                    ' Only the first zone with a matching name is used.
                    Exit For
                End If
                iZone += 1
            Next
        End If

        If Not bHandled Then
            hsWritelog(PLUGIN_NAME & " Debug", "Unable to deliver request for Carrier Device" & sSource & " because no telemetry record for it exists")
        End If

    End Sub

    ''' <summary>
    ''' Publishes one command for the request script, launching the script first if it is not
    ''' running. Write commands carry their parameters; any other command name is sent alone, and
    ''' parms then appear only in the log line.
    ''' </summary>
    Public Sub SendCommand(sFunctionIndex As String, parms() As String)

        Try
            Dim sExePath = gCarrierPythonPath
            Dim sCommand As New Text.StringBuilder

            hsWritelog(PLUGIN_NAME & " Debug", "CarrierSendCommand " & sExePath & " processId " & iCarrierProcessId.ToString & " Function " & sFunctionIndex & " Parms " & Join(parms, ","))
            hsWritelog(PLUGIN_NAME & " Debug", "CarrierPythonPresent " & IO.File.Exists(sExePath).ToString)

            ' GetProcessById throws once the process has exited, or under Mono returns it as exited,
            ' which clears the id and forces a relaunch below.
            If iCarrierProcessId <> 0 Then
                Try
                    Dim process As Process = process.GetProcessById(iCarrierProcessId)
                    If process Is Nothing OrElse process.HasExited Then iCarrierProcessId = 0
                Catch
                    iCarrierProcessId = 0
                End Try
            End If

            ' A launch happens here whenever no live process is tracked, so the first command of
            ' any kind starts the script.
            If iCarrierProcessId = 0 Then

                Dim oProcess As New Process()
                Dim oStartInfo As New ProcessStartInfo()

                oStartInfo.WindowStyle = ProcessWindowStyle.Hidden

                ' InStrRev is 1-based, so the first index - 1 characters are the folder without
                ' its trailing separator: "/x/y/CarrierRequest.py" gives "/x/y".
                Dim index As Integer = InStrRev(gCarrierScriptPath, slash)
                If index > 0 Then
                    oStartInfo.WorkingDirectory = gCarrierScriptPath.Substring(0, index - 1)
                End If

                oStartInfo.UseShellExecute = True

                ' A forward-slash separator selects the unquoted executable path; with any other
                ' separator the path is wrapped in double quotes.
                If slash = "/" Then
                    oStartInfo.FileName = gCarrierPythonPath
                Else
                    oStartInfo.FileName = """" & gCarrierPythonPath & """"
                End If
                ' Arguments in order: script path, account username, transformed account password,
                ' broker host and broker port. The broker username and transformed broker password
                ' follow only when a broker username is set, and only the first broker entry is
                ' used.
                sCommand.Append(QuoteArgument(gCarrierScriptPath))
                sCommand.Append(" ")
                sCommand.Append(QuoteArgument(gCarrierUsername))
                sCommand.Append(" ")
                sCommand.Append(QuoteArgument(InvertedPassword(gCarrierPassword)))

                sCommand.Append(" ")
                sCommand.Append(QuoteArgument(gMQTTBroker(0)))
                sCommand.Append(" ")
                sCommand.Append(QuoteArgument(CStr(gMQTTBrokerPort(0))))
                If gMQTTBrokerUsername(0) <> "" Then
                    sCommand.Append(" ")
                    sCommand.Append(QuoteArgument(gMQTTBrokerUsername(0)))
                    sCommand.Append(" ")
                    sCommand.Append(QuoteArgument(InvertedPassword(gMQTTBrokerPassword(0))))
                End If

                oStartInfo.Arguments = sCommand.ToString

                hsWritelog(PLUGIN_NAME & " Debug", "CarrierStartPython1 Filename " & oStartInfo.FileName)

                Dim oProcessStarted As Process = Process.Start(oStartInfo)

                hsWritelog(PLUGIN_NAME & " Debug", "CarrierStartPython2 cmd " & (oProcessStarted Is Nothing).ToString)
                If Not oProcessStarted Is Nothing Then hsWritelog(PLUGIN_NAME & " Debug", "CarrierStartPythonProcId " & oProcessStarted.Id.ToString)
                ' Recording the new id lets later last-will messages with this pid be recognised
                ' and lets later commands reuse the process.
                iCarrierProcessId = oProcessStarted.Id

                'this is to prevent sending a command that will hang not only this but all Carrier calls
                System.Threading.Thread.Sleep(1000)

                Dim oReport As New MqttReport
                ' This check only logs; the command is published whether or not the script has
                ' reported online yet.
                If MQTTReceiveDictionary.TryGetValue("Carrier/LWT:Online", oReport) Then
                    If oReport.Payload <> "true" Then
                        hsWritelog(PLUGIN_NAME & " Debug", "CarrierRequest is not Online when attempting to send command")
                    End If
                Else
                    hsWritelog(PLUGIN_NAME & " Debug", "CarrierRequest has not yet reported LWT")
                End If

            End If

            ' The builder is reused for the payload: the command name, plus a comma-joined
            ' parameter list for Write, wrapped in double quotes. Example:
            ' "Write,resume_schedule,0,<zone>" with the quotes included, or just "Telemetry".
            sCommand.Clear()
            sCommand.Append(Chr(34))
            sCommand.Append(sFunctionIndex)
            If sFunctionIndex = "Write" Then
                sCommand.Append(",")
                sCommand.Append(Join(parms, ","))
            End If
            sCommand.Append(Chr(34))

            DefaultPublish("Carrier/Request", sCommand.ToString, 0, False)

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME & " Debug", "CarrierSendCommand", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Quotes one command-line argument so that backslashes and embedded quotes survive the usual
    ''' Windows parsing. A run of backslashes before a quote is doubled and gets one more escape; a
    ''' trailing run is doubled before the closing quote. Examples: C:\dir\ becomes "C:\dir\\", a"b
    ''' becomes "a\"b", and Nothing yields "".
    ''' </summary>
    Private Function QuoteArgument(sValue As String) As String

        Dim sb As New Text.StringBuilder()
        Dim iSlashes As Integer = 0
        sb.Append(Chr(34))
        For Each ch As Char In If(sValue, "")
            If ch = "\"c Then
                iSlashes += 1
            Else
                If ch = Chr(34) Then
                    sb.Append("\"c, iSlashes * 2 + 1)
                Else
                    sb.Append("\"c, iSlashes)
                End If
                sb.Append(ch)
                iSlashes = 0
            End If
        Next
        sb.Append("\"c, iSlashes * 2)
        sb.Append(Chr(34))
        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Flips every bit of each UTF-8 byte and then clears the top bit, so every result byte is in
    ''' the 7-bit range. For plain ASCII this flips the low seven bits, and applying the function
    ''' twice gives the input back. Example: "a" (0x61) becomes 0x1E.
    ''' </summary>
    Private Function InvertedPassword(sPassword As String) As String

        Dim aBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(sPassword)

        For i As Integer = 0 To aBytes.Length - 1

            aBytes(i) = aBytes(i) Xor &HFF
            'for some symbols it may be out of our recognized range so we set to 7bit range which should be fine for a password
            aBytes(i) = aBytes(i) And &H7F

        Next

        InvertedPassword = System.Text.Encoding.UTF8.GetString(aBytes)

    End Function

    ''' <summary>
    ''' Asks the script for a telemetry report. Nothing comes back through this call; the publish is
    ''' fire and forget.
    ''' </summary>
    Private Sub GetState()
        SendCommand("Telemetry", {"0"})
    End Sub

    ''' <summary>
    ''' Handles text from the script. Last-will payloads must begin exactly {"Online":true or
    ''' {"Online":false, with no space after the colon; anything else is only logged.
    ''' </summary>
    Public Sub ProcessResponse(sJSON As String)
        'LWT converted during publishing into a device with an online status
        If sJSON.StartsWith("{""Online"":true") Then

            Dim iPID As Integer = GetLWTPid(sJSON)
            ' Messages from other processes carry a different pid and change nothing.
            If iPID = iCarrierProcessId Then bOnline = True

        ElseIf sJSON.StartsWith("{""Online"":false") Then
            Dim iPID As Integer = GetLWTPid(sJSON)
            ' The tracked script went offline with no shutdown in progress, so the id is cleared
            ' and StartCarrierPython sends Start, which launches a replacement.
            If iPID = iCarrierProcessId Then
                If Not bShutdown Then
                    bOnline = False
                    iCarrierProcessId = 0
                    StartCarrierPython()
                End If
            End If
        Else
            hsWritelog(PLUGIN_NAME & " Debug", "Carrier response: " & sJSON)
        End If

    End Sub

    ''' <summary>
    ''' Returns -1 when the pid field is missing or not numeric, a value that matches neither zero
    ''' nor a real process id.
    ''' </summary>
    Private Function GetLWTPid(sJSON As String) As Integer
        Dim sPID = GetJSONItem("pid", sJSON)
        If IsNumeric(sPID) Then
            GetLWTPid = CInt(sPID)
        Else
            GetLWTPid = -1
        End If
    End Function

    ''' <summary>
    ''' Text not starting with "{" is logged as a status message and not parsed. Parsed data
    ''' replaces the previous snapshot entirely.
    ''' </summary>
    Public Sub ProcessTelemetry(sJSONin As String)


        Dim sJSON As String = sJSONin
        Dim bParse As Boolean = True
        If Not sJSON.StartsWith("{") Then
            hsWritelog(PLUGIN_NAME & " Debug", "Carrier Telemetry Data " & sJSON)
            bParse = False
        End If

        If bParse Then

            ' The two period arrays are emptied before deserializing, and ReplaceQuote then turns
            ' double quotes inside name values into apostrophes.
            sJSON = RemoveArray({"today_active_periods", "yesterday_active_periods"}, sJSON)

            sJSON = ReplaceQuote("name", sJSON)

            If Not gDebugExcludeCloud Then hsWritelog(PLUGIN_NAME & " Debug", "CarrierTelemetry " & sJSON)

            oCarrierTelemetryData = ToClass(Of CarrierTelemetryData)(sJSON, Nothing)

            For thermostatId = 0 To oCarrierTelemetryData.Devices.Length - 1
                ' Each thermostat's array index becomes its id, stored by UpdateHouse in the
                ' report Template, from which SendCarrierCommand finds the thermostat again.
                oCarrierTelemetry = oCarrierTelemetryData.Devices(thermostatId)
                ' UpdateHouse reads the field set on the previous line rather than taking the
                ' device as an argument, so these two lines must stay in this order.
                UpdateHouse(thermostatId)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Empties named arrays but keeps their brackets: for each key match, the text between its
    ''' first "[" and the next "]" is dropped. Keys are searched in rotation, each search starting
    ''' just past the last emptied array, and the scan ends when the key due next is not found.
    ''' Example: "a_periods":[1,2],"b":3 with key a_periods becomes "a_periods":[],"b":3.
    ''' </summary>
    Private Function RemoveArray(key() As String, sJSON As String) As String
        Dim idx As Integer
        Dim idx1 As Integer

        Dim sb As New Text.StringBuilder()

        Dim start As Integer = 0
        Dim iPos As Integer = 1
        Dim iKey As Integer = 0

        Try

            Do
                ' InStr positions are 1-based while Substring is 0-based; the arithmetic below
                ' relies on that offset.
                iPos = InStr(iPos, sJSON, key(iKey), CompareMethod.Binary) 'if JSON format changes do to client change (number of zones) this will likely change
                If iPos = 0 Then
                    sb.Append(sJSON.Substring(start, sJSON.Length - start))
                    RemoveArray = sb.ToString()
                    Exit Function
                End If

                idx1 = InStr(iPos, sJSON, "[", CompareMethod.Binary) 'the first occurence of the array
                If idx1 Then
                    idx = InStr(idx1, sJSON, "]", CompareMethod.Binary)
                    If idx Then
                        ' The idx1 - start characters copied from start end with the "[" itself,
                        ' and start = idx - 1 is the 0-based index of "]", so both brackets stay
                        ' and only their contents are dropped.
                        sb.Append(sJSON.Substring(start, idx1 - start))
                        start = idx - 1
                    End If
                End If

                iKey = (iKey + 1) Mod key.Length

                iPos = idx + 1

            Loop

        Catch ex As Exception
            Dim i As Integer
            i = 0
        End Try

        ' Reached only through the Catch, in which case the input is returned unchanged.
        RemoveArray = sJSON

    End Function

    ''' <summary>
    ''' Replaces double quotes inside every string value of the given key with apostrophes. A value
    ''' counts as ending at the first quote followed directly by a comma. Example: "name":"My
    ''' "Den"", becomes "name":"My 'Den'",.
    ''' </summary>
    Private Function ReplaceQuote(skey As String, sJSON As String) As String
        Dim iStart As Integer
        Dim iEnd As Integer

        Dim sb As New Text.StringBuilder()

        Dim start As Integer = 0
        Dim iPos As Integer = 1
        Dim iKey As Integer = 0

        Dim iMaxLen As Integer = sJSON.Length
        Dim sKeySearch As String = """" & skey & """"
        Do
            iPos = InStr(iPos, sJSON, sKeySearch, CompareMethod.Binary) 'if JSON format changes do to client change (number of zones) this will likely change
            If iPos = 0 Then
                sb.Append(sJSON.Substring(start, sJSON.Length - start))
                ReplaceQuote = sb.ToString()
                Exit Function
            End If

            ' Skipping past the key makes the next quote found the one that opens the value.
            iPos = iPos + sKeySearch.Length

            iStart = InStr(iPos, sJSON, """", CompareMethod.Binary)
            If iStart > 0 Then
                ' Because the pattern is a quote followed by a comma, a value that ends an object,
                ' with a quote followed by a brace, is not matched here.
                iEnd = InStr(iStart, sJSON, """,", CompareMethod.Binary)
                If iEnd > 0 Then
                    sb.Append(sJSON.Substring(start, iStart - start))
                    ' As a 0-based index, iStart is the first character after the opening quote,
                    ' and iEnd - iStart - 1 stops before the closing quote. start = iEnd - 1 keeps
                    ' that closing quote for the next copy.
                    Dim sEmbeddedString As String = sJSON.Substring(iStart, iEnd - iStart - 1).Replace(Chr(34), "'")
                    sb.Append(sEmbeddedString)
                    start = iEnd - 1
                End If
            End If

            ' When no closing quote-comma follows the key, all the remaining text is copied
            ' unchanged and returned.
            If iEnd < iPos Then
                sb.Append(sJSON.Substring(start, sJSON.Length - start))
                ReplaceQuote = sb.ToString()
                Exit Function
            End If

            ' The next search resumes after the quote and comma of the value just handled.
            iPos = iEnd + 2

        Loop

    End Function 'HelperFunctionsMcsSpecific


#End Region

#Region "UIManagerFunctions"

    ''' <summary>
    ''' Creates or refreshes one feature per value of the thermostat held in oCarrierTelemetry;
    ''' iHouse is its index in the telemetry and is stored in each new report so commands can find
    ''' it again. Thermostat values use topics "Carrier/&lt;name&gt;:&lt;field&gt;" and zone values
    ''' "Carrier/&lt;name&gt;:&lt;zone&gt;:&lt;field&gt;". A non-empty publish topic, the same text
    ''' with ":" replaced by "/", marks a feature as controllable. Any exception is logged, and the
    ''' features not yet reached for this thermostat are skipped.
    ''' </summary>
    Private Sub UpdateHouse(iHouse As Integer)

        Try
            If oCarrierTelemetry Is Nothing Then Exit Sub

            With oCarrierTelemetry

                Dim sParameter As String = ""
                Dim sTopic As String = ""
                Dim sHSTopic As String = ""

                Dim sPayload As String = ""

                Dim sIcon As String
                Dim oVGPList As New List(Of VGPItem)
                Dim oVVPList As New List(Of VGPItem)
                Dim vgpItem As VGPItem
                Dim vspItem As VGPItem
                Dim sOptions() As String

                Const sGraphicPath = "/images/HomeSeer/status/"
                Dim iReportRef As Integer
                Dim sWarning As String = ""

                Dim sTag As String = "Carrier/" & oCarrierTelemetry.Name.Replace(" ", "_") & ":"

                sParameter = "mode"
                oVGPList.Clear()
                ' A "systemmodes." prefix, if present, is stripped.
                sPayload = oCarrierTelemetry.Config.Mode.Replace("systemmodes.", "")

                ' The position in this array is the control value SendCarrierCommand maps back:
                ' off 0, cool 1, heat 2, auto 3, fanonly 4.
                Dim aModes() As String = {"off", "cool", "heat", "auto", "fanonly"}
                Dim i As Integer = 0
                For Each sMode In aModes
                    vgpItem = New VGPItem
                    With vgpItem
                        .MQTTKey = sMode
                        .HSValue = i
                        .HSControl = sMode
                        .HSStatus = sMode
                    End With
                    oVGPList.Add(vgpItem)
                    i = i + 1
                Next

                sTopic = sTag & sParameter
                sHSTopic = sTopic.Replace(":", "/")

                UpdateCarrierFeature(iHouse, "auto-mode.png", sTopic, sPayload, StatusTypes.Button, sHSTopic, oVGPList, -50, 150)

                Dim iMinTemp As Integer = oCarrierTelemetry.Config.limit_min
                ' limit_min and limit_max bound the temperature lists below and the set point
                ' ranges.
                Dim iMaxTemp As Integer = oCarrierTelemetry.Config.limit_max

                If Not oCarrierTelemetry.Status.indoor_unit_operational_status Is Nothing Then

                    sParameter = "indoor_unit_operational_status"
                    oVGPList.Clear()

                    sPayload = oCarrierTelemetry.Status.indoor_unit_operational_status.ToString

                    'modify values as they come again
                    Dim sOffOnElements() As String = {"off", "on"}
                    ' The two word states get values just below the temperature range so they
                    ' cannot collide with it. With limit_min 50, off is 49 and on is 48, followed
                    ' by 50 up to limit_max.
                    i = iMinTemp - 1
                    For Each sValue In sOffOnElements

                        vgpItem = New VGPItem
                        With vgpItem
                            .MQTTKey = sValue
                            .HSValue = i
                            .HSControl = sValue
                            .HSStatus = sValue
                        End With
                        oVGPList.Add(vgpItem)
                        i = i - 1

                    Next

                    For i = iMinTemp To iMaxTemp

                        vgpItem = New VGPItem
                        With vgpItem
                            .MQTTKey = i.ToString
                            .HSValue = i
                            .HSControl = i.ToString
                            .HSStatus = i.ToString
                        End With
                        oVGPList.Add(vgpItem)

                    Next

                    sTopic = sTag & sParameter
                    ' An empty publish topic keeps the feature read-only.
                    sHSTopic = ""

                    UpdateCarrierFeature(iHouse, "cyan.png", sTopic, sPayload, StatusTypes.List, sHSTopic, oVGPList, -50, 150)

                End If


                ' oVGPList is not cleared here, so this feature receives whatever list the
                ' previous step left: the indoor status list when that status was present,
                ' otherwise the mode list. The list is used only when the feature is new.
                If Not oCarrierTelemetry.Status.Outdoor_unit_operational_status Is Nothing Then

                    sParameter = "outdoor_unit_operational_status"

                    'modify values as they come again

                    sPayload = oCarrierTelemetry.Status.Outdoor_unit_operational_status.ToString

                    sTopic = sTag & sParameter
                    sHSTopic = ""

                    UpdateCarrierFeature(iHouse, "blue.png", sTopic, sPayload, StatusTypes.List, sHSTopic, oVGPList, iMinTemp, iMaxTemp)

                    ''''
                    '
                    sParameter = "outdoor_temperature"
                    'modify values as they come again
                    oVGPList.Clear()

                    sPayload = oCarrierTelemetry.Status.Outdoor_temperature.ToString

                    sTopic = sTag & sParameter

                    sHSTopic = ""

                    UpdateCarrierFeature(iHouse, "Thermometer-30.png", sTopic, sPayload, StatusTypes.Number, sHSTopic, oVGPList, -50, 150)

                End If

                ''''

                If Not oCarrierTelemetry.Status.Airflow_cfm Is Nothing Then

                    sParameter = "airflow_cfm"

                    'modify values as they come again
                    oVGPList.Clear()

                    sPayload = oCarrierTelemetry.Status.Airflow_cfm.ToString
                    ' A non-numeric airflow is shown as 0, so this numeric feature always gets a
                    ' number.
                    If Not IsNumeric(sPayload) Then sPayload = "0"

                    sTopic = sTag & sParameter

                    sHSTopic = ""

                    UpdateCarrierFeature(iHouse, "replay.png", sTopic, sPayload, StatusTypes.Number, sHSTopic, oVGPList, 0, 10000)

                End If

                '''''

                sParameter = "static_pressure"

                'modify values as they come again
                oVGPList.Clear()

                sPayload = oCarrierTelemetry.Config.static_pressure.ToString

                sTopic = sTag & sParameter

                sHSTopic = ""

                ' UpdateCarrierFeature gives six decimals to any topic containing "static";
                ' together with this -10 to 10 range, that sets how the pressure is displayed.
                UpdateCarrierFeature(iHouse, "refresh.png", sTopic, sPayload, StatusTypes.Number, sHSTopic, oVGPList, -10, 10)

                ''''

                sParameter = "filter_used"
                'modify values as they come again
                oVGPList.Clear()

                sPayload = oCarrierTelemetry.Status.Filter_used.ToString

                sTopic = sTag & sParameter
                sHSTopic = ""

                UpdateCarrierFeature(iHouse, "yellow.png", sTopic, sPayload, StatusTypes.Number, sHSTopic, oVGPList, 0, 100)

                '''''

                If Not oCarrierTelemetry.Status.Humidity_level Is Nothing Then

                    sParameter = "humidity_level"
                    'modify values as they come again
                    oVGPList.Clear()

                    sPayload = oCarrierTelemetry.Status.Humidity_level.ToString

                    sTopic = sTag & sParameter

                    sHSTopic = ""

                    UpdateCarrierFeature(iHouse, "green.png", sTopic, sPayload, StatusTypes.Number, sHSTopic, oVGPList, 0, 100)

                End If

                ''''

                Dim sTrueFalseElements() As String = {"False", "True"}
                ' The list keys use the "False"/"True" spelling that ToString gives a Boolean,
                ' with False at value 0 and True at 1.
                If Not oCarrierTelemetry.Status.Humidifier_on Is Nothing Then

                    sParameter = "humidifier_on"
                    'modify values as they come again
                    oVGPList.Clear()

                    sPayload = oCarrierTelemetry.Status.Humidifier_on.ToString

                    'modify values as they come again
                    i = 0
                    For Each sValue In sTrueFalseElements

                        vgpItem = New VGPItem
                        With vgpItem
                            .MQTTKey = sValue
                            .HSValue = i
                            .HSControl = sValue
                            .HSStatus = sValue
                        End With
                        oVGPList.Add(vgpItem)
                        i = i + 1

                    Next


                    sTopic = sTag & sParameter
                    sHSTopic = ""

                    UpdateCarrierFeature(iHouse, "valveopen.png", sTopic, sPayload, StatusTypes.Button, sHSTopic, oVGPList, -50, 150)

                End If

                ''''
                sParameter = "is_disconnected"
                'modify values as they come again
                oVGPList.Clear()

                sPayload = oCarrierTelemetry.Status.Is_disconnected.ToString

                'modify values as they come again
                i = 0
                For Each sValue In sTrueFalseElements

                    vgpItem = New VGPItem
                    With vgpItem
                        .MQTTKey = sValue
                        .HSValue = i
                        .HSControl = sValue
                        .HSStatus = sValue
                    End With
                    oVGPList.Add(vgpItem)
                    i = i + 1

                Next

                sTopic = sTag & sParameter
                sHSTopic = ""

                UpdateCarrierFeature(iHouse, "valveopen.png", sTopic, sPayload, StatusTypes.Button, sHSTopic, oVGPList, -50, 150)

                ''''''''''''

                Dim iZone As Integer = 0
                ' Config zones supply the writable settings. iZone follows the loop position, so
                ' Zones(iZone) below is the same zone as oCarrierConfigZones.
                For Each oCarrierConfigZones In oCarrierTelemetry.Config.Zones

                    sParameter = "current_activity"
                    'modify values as they come again
                    oVGPList.Clear()

                    sPayload = oCarrierConfigZones.Current_activity.Api_id

                    i = 0
                    ' The list follows the zone's activity order, so index i here is the control
                    ' value SendCarrierCommand uses to find the api_id again.
                    For Each oActivity In oCarrierTelemetry.Config.Zones(iZone).Activities

                        Dim sActivity As String = oActivity.Api_id

                        vgpItem = New VGPItem
                        With vgpItem
                            .MQTTKey = sActivity
                            .HSValue = i
                            .HSControl = sActivity
                            .HSStatus = sActivity
                        End With
                        oVGPList.Add(vgpItem)
                        i = i + 1

                    Next

                    sTopic = sTag & oCarrierConfigZones.Name.Replace(" ", "_") & ":" & sParameter
                    sHSTopic = sTopic.Replace(":", "/")

                    UpdateCarrierFeature(iHouse, "custom-color.png", sTopic, sPayload, StatusTypes.Button, sHSTopic, oVGPList, -50, 150)

                    ''''''''''''''''''''''''
                    'hold_until hold

                    sParameter = "hold"
                    'modify values as they come again
                    oVGPList.Clear()

                    sPayload = oCarrierConfigZones.Hold.ToString

                    sOptions = {"False", "True"}
                    Dim sHSOptions() As String = {"Resume", "Hold"}
                    ' Value 0 is shown as Scheduled with control Resume, and value 1 as Holding
                    ' with control Hold. SendCarrierCommand sends resume_schedule for 0 and an
                    ' indefinite manual hold otherwise.
                    Dim sHSStatus() As String = {"Scheduled", "Holding"}

                    i = 0

                    For Each sActivity In sTrueFalseElements

                        vgpItem = New VGPItem
                        With vgpItem
                            .MQTTKey = sOptions(i)
                            .HSValue = i
                            .HSControl = sHSOptions(i)
                            .HSStatus = sHSStatus(i)
                        End With
                        oVGPList.Add(vgpItem)
                        i = i + 1

                    Next

                    sTopic = sTag & oCarrierConfigZones.Name.Replace(" ", "_") & ":" & sParameter
                    sHSTopic = sTopic.Replace(":", "/")

                    UpdateCarrierFeature(iHouse, "pause.png", sTopic, sPayload, StatusTypes.Button, sHSTopic, oVGPList, -50, 150)

                    ''''''''''''''''''''''''

                    sParameter = "hold_until"
                    Dim sSetValue As Double
                    ' Three cases. Holding with no end time gives "Indefinite" and value 1;
                    ' holding until a time gives that time and value 0; not holding gives a single
                    ' space and value 0. Values 0 and 1 are the first two entries of the list
                    ' built below.
                    If oCarrierConfigZones.Hold.ToString = "True" Then
                        If oCarrierConfigZones.Hold_until Is Nothing Then
                            sPayload = "Indefinite"
                            sSetValue = 1
                        Else
                            If Not oCarrierConfigZones.Hold_until Is Nothing Then
                                sPayload = oCarrierConfigZones.Hold_until.ToString
                            Else
                                sPayload = ""
                            End If
                            sSetValue = 0
                        End If
                    Else
                        sPayload = " "
                        sSetValue = 0
                    End If

                    sTopic = sTag & oCarrierConfigZones.Name.Replace(" ", "_") & ":" & sParameter

                    Dim oExtReport As New MqttReport
                    ' An existing report gets its string payload and numeric value set directly
                    ' here instead of through UpdateCarrierFeature, so the displayed text can be a
                    ' time that is not in the list.
                    If MQTTReceiveDictionary.TryGetValue(sTopic, oExtReport) Then

                        With oExtReport
                            .StorePayload = 1
                            .Payload = sPayload
                            .IsDirty = True
                        End With
                        SetDeviceValueString(oExtReport)
                        'this corrects the combo box string
                        hs.UpdateFeatureValueByRef(oExtReport.Ref, sSetValue)

                    Else

                        'modify values as they come again
                        oVGPList.Clear()
                        'sPayload is a combo box string it will be set with a seconds on device value which will also match the list that we are populating here
                        sHSTopic = sTopic.Replace(":", "/")

                        ' Index 0 is the blank no-hold entry and index 1 is Indefinite; the hours
                        ' follow from index 2, so control value 4 is "02:00".
                        sOptions = {" ", "Indefinite", "00:00", "01:00", "02:00", "03:00", "04:00", "05:00", "06:00", "07:00", "08:00", "09:00", "10:00", "11:00", "12:00", "13:00", "14:00", "15:00", "16:00", "17:00", "18:00", "19:00", "20:00", "21:00", "22:00", "23:00", "23:45"}

                        i = 0
                        For Each sActivity In sOptions

                            vgpItem = New VGPItem
                            With vgpItem
                                .MQTTKey = sActivity
                                .HSValue = i
                                .HSControl = sActivity
                                .HSStatus = sActivity
                            End With
                            oVGPList.Add(vgpItem)
                            i = i + 1

                        Next

                        ' On first creation the numeric value, e.g. "1", is passed as the payload
                        ' rather than the text.
                        UpdateCarrierFeature(iHouse, "timers.png", sTopic, sSetValue.ToString, StatusTypes.List, sHSTopic, oVGPList, -50, 150)

                    End If


                    ''''''''''''''''''''''''

                    sParameter = "fan"

                    'modify values as they come again
                    oVGPList.Clear()

                    sPayload = oCarrierConfigZones.Current_activity.Fan

                    ' The arrays pair up by position: HSStatus shows the name and HSControl
                    ' carries the API value that SendCarrierCommand sends, so value 0 is shown as
                    ' Auto and sent as "off". MQTTKey here is the display name, while the payload
                    ' is the API value.
                    Dim aFanSpeedName() As String = {"Auto", "Low", "Med", "High"}
                    Dim aFanSpeedAPI() As String = {"off", "low", "med", "high"}
                    i = 0

                    For Each sFanSetting In aFanSpeedName

                        vgpItem = New VGPItem
                        With vgpItem
                            .MQTTKey = sFanSetting
                            .HSValue = i
                            .HSControl = aFanSpeedAPI(i)
                            .HSStatus = sFanSetting

                        End With
                        oVGPList.Add(vgpItem)
                        i = i + 1

                    Next

                    sTopic = sTag & oCarrierConfigZones.Name.Replace(" ", "_") & ":" & sParameter
                    sHSTopic = sTopic.Replace(":", "/")

                    UpdateCarrierFeature(iHouse, "fan-auto.png", sTopic, sPayload, StatusTypes.Button, sHSTopic, oVGPList, -50, 150)

                    'heat_set_point
                    Dim sTempScale As String
                    ' The unit label follows the global HomeSeer scale setting; the numbers are
                    ' used exactly as the telemetry gives them.
                    If gGlobalTempScaleF Then
                        sTempScale = Chr(176) & "F"
                    Else
                        sTempScale = Chr(176) & "C"
                    End If

                    sParameter = "heat_set_point"
                    'modify values as they come again
                    oVGPList.Clear()

                    sPayload = oCarrierConfigZones.Current_activity.Heat_set_point.ToString

                    ' One entry per whole degree from limit_min to limit_max. HSValue is the
                    ' temperature itself, so the control value is the set point: 72 is labelled
                    ' "72°F".
                    For i = iMinTemp To iMaxTemp

                        vgpItem = New VGPItem
                        With vgpItem
                            .MQTTKey = i.ToString
                            .HSValue = i
                            .HSControl = i.ToString & sTempScale
                            .HSStatus = i.ToString & sTempScale
                        End With
                        oVGPList.Add(vgpItem)

                    Next

                    sTopic = sTag & oCarrierConfigZones.Name.Replace(" ", "_") & ":" & sParameter
                    sHSTopic = sTopic.Replace(":", "/")

                    UpdateCarrierFeature(iHouse, "Heat.png", sTopic, sPayload, StatusTypes.List, sHSTopic, oVGPList, iMinTemp, iMaxTemp)
                    ''
                    sParameter = "cool_set_point"

                    ' The cool set point reuses the list built just above, since both set points
                    ' share the same range and labels.
                    sPayload = oCarrierConfigZones.Current_activity.Cool_set_point.ToString

                    sTopic = sTag & oCarrierConfigZones.Name.Replace(" ", "_") & ":" & sParameter
                    sHSTopic = sTopic.Replace(":", "/")

                    UpdateCarrierFeature(iHouse, "Cool.png", sTopic, sPayload, StatusTypes.List, sHSTopic, oVGPList, iMinTemp, iMaxTemp)

                    ''''''''''''''''''''''''

                    iZone = iZone + 1
                Next

                ' Status zones supply the readings. They relate to config zones only through the
                ' zone name used in the topic.
                For Each oCarrierZones In oCarrierTelemetry.Status.Zones

                    ''''''''''''''''''''''''

                    sParameter = "temperature"

                    oVGPList.Clear()

                    sPayload = oCarrierZones.Temperature.ToString

                    sTopic = sTag & oCarrierZones.Name.Replace(" ", "_") & ":" & sParameter

                    sHSTopic = ""

                    UpdateCarrierFeature(iHouse, "Thermometer-70.png", sTopic, sPayload, StatusTypes.Number, sHSTopic, oVGPList, -50, 150)

                    ''''''''''''''''''''''''

                    sParameter = "humidity"

                    oVGPList.Clear()

                    ' Humidity is passed through as given, with no numeric check.
                    sPayload = oCarrierZones.Humidity

                    sTopic = sTag & oCarrierZones.Name.Replace(" ", "_") & ":" & sParameter

                    sHSTopic = ""

                    UpdateCarrierFeature(iHouse, "water.gif", sTopic, sPayload, StatusTypes.Number, sHSTopic, oVGPList, -50, 150)

                    ''''''''''''''''''''''''
                    'hold warning
                    sParameter = "conditioning"

                    oVGPList.Clear()

                    sPayload = oCarrierZones.conditioning

                    ' Control value order is idle 0, active_heat 1, active_cool 2. With no publish
                    ' topic the feature is display only.
                    sOptions = {"idle", "active_heat", "active_cool"}
                    i = 0
                    For Each sActivity In sOptions

                        vgpItem = New VGPItem
                        With vgpItem
                            .MQTTKey = sActivity
                            .HSValue = i
                            .HSControl = sActivity
                            .HSStatus = sActivity
                        End With
                        oVGPList.Add(vgpItem)
                        i = i + 1

                    Next

                    sTopic = sTag & oCarrierZones.Name.Replace(" ", "_") & ":" & sParameter

                    sHSTopic = ""

                    UpdateCarrierFeature(iHouse, "white-warm.png", sTopic, sPayload, StatusTypes.Button, sHSTopic, oVGPList, -50, 150)

                    ''''''''''''''''''''''''

                    sParameter = "occupancy"

                    oVGPList.Clear()

                    sPayload = oCarrierZones.Occupancy.ToString

                    i = 0
                    For Each sActivity In sTrueFalseElements

                        vgpItem = New VGPItem
                        With vgpItem
                            .MQTTKey = sActivity
                            .HSValue = i
                            .HSControl = sActivity
                            .HSStatus = sActivity
                        End With
                        oVGPList.Add(vgpItem)
                        i = i + 1

                    Next

                    sTopic = sTag & oCarrierZones.Name.Replace(" ", "_") & ":" & sParameter

                    sHSTopic = ""

                    UpdateCarrierFeature(iHouse, "nomotion.gif", sTopic, sPayload, StatusTypes.Button, sHSTopic, oVGPList, -50, 150)

                    iZone = iZone + 1
                Next

            End With

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME & " Debug", "UpdateHouse", ex)
        End Try

    End Sub

    'vspList allow to add on off style devices as needed

    Private Sub UpdateCarrierFeature(iHouse As Integer, sIcon As String, sTopic As String, sPayload As String, sType As StatusTypes, sPubTopic As String, Optional vspList As List(Of VGPItem) = Nothing, Optional minRange As Integer = -50, Optional maxRange As Integer = 150)

        ' The report, device and graphics are created only the first time a topic is seen. Later
        ' calls for the same topic update just the payload and time, so a changed value list, icon
        ' or range affects only features created afterwards.
        Dim oReport As New MqttReport
        Dim iReportRef As Integer

        If Not MQTTReceiveDictionary.TryGetValue(sTopic, oReport) Then

            oReport = New MqttReport
            Const sGraphicPath As String = "/images/HomeSeer/status/"

            With oReport
                .Init()
                .StatusType = sType
                .Source = sTopic
                .Topic = sPubTopic

                If Not vspList Is Nothing Then

                    ' VgpMax is set to the list size before the items are added.
                    .VgpMax = vspList.Count

                    For Each oItem In vspList

                        .AddVGP(oItem)

                    Next

                End If
                ' The thermostat index stored here is what SendCarrierCommand reads back as the
                ' thermostat id.
                .Template = iHouse.ToString
                .Accept = True
                .PluginDevice = 1

            End With

            ' The report enters the dictionary before its device exists; Ref is filled in right
            ' after from InitNewSensor.
            MQTTReceiveDictionaryAdd(sTopic, oReport) 'does a add or update report value
            'init with pluginname and source
            oReport.Ref = InitNewSensor(sTopic, "")

            If Not vspList Is Nothing Then
                ' Buttons get one graphic for the whole feature, and list features get one graphic
                ' per value labelled with that value's status text. A feature created without a
                ' list gets one graphic spanning the numeric range.
                If oReport.StatusType = StatusTypes.Button Then
                    hs.AddStatusGraphicToFeature(oReport.Ref, New StatusGraphic(sGraphicPath & sIcon)) 'associate current string match to device control velue of 0
                Else
                    For Each vspItem In vspList
                        hs.AddStatusGraphicToFeature(oReport.Ref, New StatusGraphic(sGraphicPath & sIcon, vspItem.HSValue, vspItem.HSStatus)) 'associate current string match to device control velue of 0
                    Next
                End If
            Else
                hs.AddStatusGraphicToFeature(oReport.Ref, New StatusGraphic(sGraphicPath & sIcon, minRange, maxRange))
            End If

            ' Number features also get a range graphic whose suffix and decimals depend on words
            ' in the topic. Example: on a Fahrenheit setup, "Carrier/Home:outdoor_temperature"
            ' gets °F and 0 decimals, "…:humidity_level" gets %, and "…:airflow_cfm" gets " cfm".
            If sType = StatusTypes.Number Then
                NumberType(oReport.Ref, oReport.Topic <> "", oReport, minRange, maxRange)
                Dim sSuffix As String = ""
                If InStr(sTopic, "temperature", vbTextCompare) > 0 OrElse InStr(sTopic, "set_point", vbTextCompare) > 0 Then
                    If gGlobalTempScaleF Then
                        sSuffix = Chr(176) & "F"
                    Else
                        sSuffix = Chr(176) & "C"
                    End If
                ElseIf InStr(sTopic, "humidity", vbTextCompare) > 0 Then
                    sSuffix = "%"
                End If

                Dim iDecimals As Integer
                ' "static" is matched case-sensitively and gets six decimals regardless of the
                ' scale; otherwise Fahrenheit gets 0 decimals and Celsius 1.
                If InStr(sTopic, "static", vbBinaryCompare) > 0 Then
                    iDecimals = 6
                ElseIf gGlobalTempScaleF Then
                    iDecimals = 0
                Else
                    iDecimals = 1
                End If

                ' This check comes last, so it replaces any suffix chosen above.
                If InStr(sTopic, "airflow", vbBinaryCompare) > 0 Then
                    sSuffix = " cfm"
                End If
                Dim oValueRange As New ValueRange(minRange, maxRange)
                oValueRange.Prefix = ""
                oValueRange.Suffix = sSuffix
                oValueRange.DecimalPlaces = iDecimals
                Dim oStatusGraphic As New StatusGraphic(sGraphicPath & sIcon, oValueRange)
                oStatusGraphic.IsRange = True
                oStatusGraphic.TargetRange = oValueRange
                hs.AddStatusGraphicToFeature(oReport.Ref, oStatusGraphic)
            End If
            ''new
            Dim objTypeInfo As New TypeInfo
            objTypeInfo.ApiType = 513
            ' The feature type depends on whether the feature has a publish topic, that is,
            ' whether it can be controlled.
            If sPubTopic = "" Then
                objTypeInfo.Type = 16
            Else
                objTypeInfo.Type = 17
            End If

            ' HoldMode and UnInitialized act as "not chosen" markers, and a chosen control subtype
            ' overrides a status subtype. The order of tests matters: set points and "fan" are
            ' checked before "mode", and "status" before "mode", so
            ' "indoor_unit_operational_status" becomes OperatingState. The whole topic is
            ' searched, so a thermostat or zone name containing one of these words also matches.
            Dim eControl As EThermostatControlFeatureSubType = EThermostatControlFeatureSubType.HoldMode
            Dim eStatus As EThermostatStatusFeatureSubType = EThermostatStatusFeatureSubType.UnInitialized
            If InStr(sTopic, "heat_set_point", vbTextCompare) > 0 Then
                eControl = EThermostatControlFeatureSubType.HeatSetPoint
            ElseIf InStr(sTopic, "cool_set_point", vbTextCompare) > 0 Then
                eControl = EThermostatControlFeatureSubType.CoolSetPoint
            ElseIf InStr(sTopic, "fan", vbTextCompare) > 0 Then
                eControl = EThermostatControlFeatureSubType.FanMode
            ElseIf InStr(sTopic, "status", vbTextCompare) > 0 OrElse InStr(sTopic, "operating", vbTextCompare) > 0 Then
                eStatus = EThermostatStatusFeatureSubType.OperatingState
            ElseIf InStr(sTopic, "mode", vbTextCompare) > 0 Then
                eControl = EThermostatControlFeatureSubType.HvacMode
            ElseIf InStr(sTopic, "temperature", vbTextCompare) > 0 Then
                eStatus = EThermostatStatusFeatureSubType.Temperature
            ElseIf InStr(sTopic, "humidity", vbTextCompare) > 0 Then
                eStatus = EThermostatStatusFeatureSubType.Humidity
            ElseIf InStr(sTopic, "conditioning", vbTextCompare) > 0 Then
                eStatus = EThermostatStatusFeatureSubType.OperatingState
            End If

            If eStatus <> EThermostatStatusFeatureSubType.UnInitialized Then
                objTypeInfo.SubType = eStatus
            End If
            If eControl <> EThermostatControlFeatureSubType.HoldMode Then
                objTypeInfo.SubType = eControl
            End If
            hs.UpdatePropertyByRef(oReport.Ref, EProperty.TypeInfo, objTypeInfo)

        End If

        ' This runs for new and existing reports alike, and the payload is then written out
        ' through SetDeviceValueString.
        With oReport
            .Payload = sPayload
            .LastDate = Now
            .IsDirty = True
        End With

        SetDeviceValueString(oReport)

    End Sub

#End Region

#Region "Thread"

    ''' <summary>
    ''' Polling starts only when the plugin is not disconnected, a username and password are set,
    ''' and the poll rate is positive. The loop runs on a thread-pool thread.
    ''' </summary>
    Public Sub StartCarrierThread()
        If gCarrierDisconnect = 0 AndAlso gCarrierPassword <> "" AndAlso gCarrierUsername <> "" Then
            If gCarrierPollrate > 0 Then
                System.Threading.ThreadPool.QueueUserWorkItem(AddressOf CarrierThread)
            End If
        End If
    End Sub

    Private Sub CarrierThread()
        ' StopCarrierThread waits on this flag.
        gCarrierThreadActive = True

        Try

            Dim iCounter As Integer = 0
            ' A change of the global disconnect setting also ends the loop.
            Do While Not bShutdown AndAlso gCarrierDisconnect = 0

                ' One telemetry request is sent per 100 passes.
                If iCounter = 0 Then GetState()

                ' Each pass sleeps a hundredth of the poll rate, so a full 100-pass cycle lasts
                ' about the poll rate in milliseconds, while a shutdown is noticed within one
                ' short sleep. Example: 60000 gives 600 ms per pass and a request about every 60
                ' seconds.
                System.Threading.Thread.Sleep(gCarrierPollrate / 100)

                iCounter = (iCounter + 1) Mod 100
            Loop
            ' A disconnect ends the loop as well, so the object goes and a later connect on the
            ' page makes a new one, as Hubspace and Omnilogic do.
            oCarrier = Nothing

        Catch ex As Exception

            hsWritelogEx(PLUGIN_NAME & " Debug", "Carrier thread exit on error", ex)

        End Try

        ' The flag is cleared after an error as well as after a normal exit.
        gCarrierThreadActive = False

    End Sub

#End Region 'Threading

End Class
