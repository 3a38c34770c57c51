' Supervises an external EcoNet helper process and builds home-automation devices from the
' water-heater data it reports. The helper is started, stopped, kept alive and tuned by small JSON
' messages on the EcoNet/message topic sent through DefaultPublish. GetEcoNetProcesses finds the
' helper among running processes; on Linux it scans mono processes' command lines and caches
' matching IDs in idToName. Each call of MonitorEcoNet restarts, stops or heartbeats the helper
' according to the global credentials and disconnect flag. CreateHSDevices turns a flattened
' key/value payload into devices through AssociateNewTopic, and Command later publishes control
' values using each device's stored topic and template.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Public Class EcoNet
    Dim oBrokerConnectThread As System.Threading.Thread
    Dim oMQTTClient As MQTTnet.Client.ClientSetup
    Dim bEcoNetConnected As Boolean = True
    Dim EcoNet_BROKER As String = "rheem.clearblade.com"
    Dim EcoNet_PORT As Integer = 1884
    Dim sAccountId As String = ""
    Dim systemKey As String = "YOUR_SYSTEM_KEY"
    Dim systemSecret As String = "YOUR_SYSTEM_SECRET"
    Dim headerKey As String = "ClearBlade-SystemKey:" & systemKey
    Dim headerSecret As String = "ClearBlade-SystemSecret:" & systemSecret
    Dim headerContent As String = "Content-Type:application/json; charset=UTF-8"
    Dim headerToken As String = "ClearBlade-UserToken:"
    Dim authURL As String = "https://rheem.clearblade.com/api/v/1/user/auth"
    ''' <summary>
    ''' Both action URLs embed systemKey, so they are built once from whatever value that field
    ''' holds when the object is created.
    ''' </summary>
    Dim equipmentURL As String = "https://rheem.clearblade.com/api/v/1/code/" & systemKey & "/getLocation"
    Dim dynamicURL As String = "https://rheem.clearblade.com/api/v/1/code/" & systemKey & "/dynamicAction"
    Dim sUserToken As String = ""
    Dim sEquipmentResponse As String = ""
    Dim sAuthResponse As String = ""
    Dim bDisconnect As Boolean = False
    Dim bReconnect As Boolean = False
    Dim bMQTTThreadIsActive As Boolean = False
    ''' <summary>
    ''' iDisconnectsLastMinute and iLastMinute start at zero, and nothing in this class reads or
    ''' changes them.
    ''' </summary>
    Dim iDisconnectsLastMinute As Integer = 0
    Dim iLastMinute As Integer = 0
    ''' <summary>
    ''' Process IDs of mono processes whose command line mentioned EcoNet, kept between scans so
    ''' /proc is only read once per process; IDs that no longer exist are pruned on every Linux
    ''' scan.
    ''' </summary>
    Dim idToName As New List(Of Integer)

    ''' <summary>
    ''' StopEcoNet runs first so that any helper left from an earlier run is shut down and killed
    ''' before a fresh one is started.
    ''' </summary>
    Sub New()
        StopEcoNet()
        StartEcoNetProcess()
    End Sub


    ''' <summary>
    ''' Each call has three outcomes. With no helper running, it starts one if a username and
    ''' password are set and gEcoNetDisconnect is not 1, or else clears oEcoNet. With a helper
    ''' running but that same condition now false, it stops the helper. Otherwise it sends a
    ''' heartbeat.
    ''' </summary>
    Public Sub MonitorEcoNet()
        Dim processes As System.Diagnostics.Process()

        processes = GetEcoNetProcesses()
        ' Both checks are needed because the Windows lookup returns an empty array when nothing
        ' matches, while the Linux lookup returns Nothing.
        If IsNothing(processes) OrElse processes.Length = 0 Then
            If gEcoNetUsername <> "" AndAlso gEcoNetPassword <> "" AndAlso gEcoNetDisconnect <> 1 Then
                'EcoNet process is not running.
                Console.WriteLine("Monitor start")
                StartEcoNetProcess()
            Else
                'EcoNet has become disabled. 
                oEcoNet = Nothing
            End If

        ElseIf Not (gEcoNetUsername <> "" AndAlso gEcoNetPassword <> "") OrElse gEcoNetDisconnect = 1 Then
            'EcoNet process needs to stop because it has become disabled.
            Console.WriteLine("Monitor stop")
            StopEcoNet()
        Else
            'EcoNet process is running normally.
            'Send EcoNet a heartbeat via MQTT to keep EcoNet alive.
            DefaultPublish("EcoNet/message", "{""message"":""heartbeat""}", 0, False)
        End If
    End Sub


    ''' <summary>
    ''' A graceful request is tried first; the helper gets three seconds to exit on its own, and
    ''' only processes still found after that are killed. Any exception, such as a process that
    ''' exits between lookup and Kill, is logged and stops the loop.
    ''' </summary>
    Public Sub StopEcoNet()
        Try
            DefaultPublish("EcoNet/message", "{""message"":""shutdown""}", 0, False)
            ' Blocks the calling thread for the whole wait, so a caller such as the constructor or
            ' MonitorEcoNet pauses for at least three seconds.
            Threading.Thread.Sleep(3000)
            Dim processes As System.Diagnostics.Process()
            processes = GetEcoNetProcesses()
            If Not IsNothing(processes) Then
                For Each pProcess In processes
                    pProcess.Kill()
                Next
            End If
        Catch ex As Exception
            Console.WriteLine("StopEcoNet " & ex.Message)
            hsWritelogEx("branelorMQTT Debug", "StopEcoNet", ex)
        End Try
    End Sub

    Private Sub StartEcoNetProcess()
        'Starts the EcoNet Process
        StartProcess("EcoNet.exe")
    End Sub
    ''' <summary>
    ''' Tells the helper its polling interval in milliseconds; for example, gEcoNetTimerMs = 5000
    ''' sends {"timer":5000}.
    ''' </summary>
    Public Sub SetupTimer()
        DefaultPublish("EcoNet/message", "{""timer"":" & gEcoNetTimerMs.ToString & "}", 0, False)

    End Sub

    ''' <summary>
    ''' On Windows this is a plain lookup by process name. On Linux the helper may appear as a mono
    ''' process, so mono processes whose /proc command line contains EcoNet are included as well.
    ''' The result is Nothing when none are found.
    ''' </summary>
    Private Function GetEcoNetProcesses() As System.Diagnostics.Process()
        If Not gLinux Then
            Return System.Diagnostics.Process.GetProcessesByName("EcoNet")
        Else
            Dim processes As New List(Of System.Diagnostics.Process)
            Dim admits = System.Diagnostics.Process.GetProcesses
            Dim pIds As New List(Of Integer)
            ' Starts as a copy of the cached IDs. Every ID seen among live processes is removed,
            ' so what remains are cached IDs whose processes have gone, and these are dropped from
            ' the cache after the scan.
            Dim vIdList As New List(Of Integer)
            For Each i As Integer In idToName
                vIdList.Add(i)
            Next
            For Each proc As Process In admits
                ' A process can exit or deny access while it is being inspected; any such
                ' exception skips only that process, and the scan goes on.
                Try
                    If vIdList.Contains(proc.Id) Then vIdList.Remove(proc.Id)
                    If proc.ProcessName.Contains("EcoNet") Then
                        hsWritelog("branelorMQTT Debug", "GetEcoNetProcesses " & proc.Id.ToString & " " & proc.ProcessName)
                        ' pIds keeps one process from being returned twice when it matches both
                        ' the name test and the mono test.
                        If Not pIds.Contains(proc.Id) Then
                            pIds.Add(proc.Id)
                            processes.Add(proc)
                        End If
                    End If
                    If proc.ProcessName.StartsWith("mono") Then
                        hsWritelog("branelorMQTT Debug", "GetEcoNetProcessesMono " & proc.Id.ToString & " " & proc.ProcessName)
                        If idToName.Contains(proc.Id) Then
                            If Not pIds.Contains(proc.Id) Then
                                pIds.Add(proc.Id)
                                processes.Add(proc)
                            End If
                        Else
                            ' Only mono processes not already cached get this check, so each one's
                            ' command line is read through cat at most once while it stays alive.
                            Dim procCat As New Process
                            Dim cmdLine As String = "/proc/" & proc.Id.ToString & "/cmdline"
                            procCat.StartInfo = New ProcessStartInfo With {
                                .FileName = "cat",
                                .Arguments = cmdLine,
                                .UseShellExecute = False,
                                .RedirectStandardOutput = True,
                                .CreateNoWindow = True
                                }
                            procCat.Start()
                            While Not procCat.StandardOutput.EndOfStream
                                Dim s = procCat.StandardOutput.ReadLine
                                hsWritelog("branelorMQTT Debug", "GetEcoNetProcessesCat " & s)
                                ' A match caches the ID so later scans take the faster idToName
                                ' branch above.
                                If s.Contains("EcoNet") Then
                                    idToName.Add(proc.Id)
                                    If Not pIds.Contains(proc.Id) Then
                                        pIds.Add(proc.Id)
                                        Console.WriteLine("idToName " & proc.Id.ToString)
                                        processes.Add(proc)
                                    End If
                                End If
                            End While

                        End If


                    End If
                Catch
                End Try

            Next
            For Each i In vIdList
                idToName.Remove(i)
            Next
            If processes.Count = 0 Then Return Nothing
            ' The list is copied into an array sized to its count so the Linux path returns the
            ' same type as the Windows path.
            Dim rIds(processes.Count - 1) As System.Diagnostics.Process
            processes.CopyTo(rIds)
            Return rIds
        End If
    End Function

    Friend Sub Command(oMQTT As MqttReport, nControlValue As Double)
        Dim sMsg As String
        sMsg = Replace(oMQTT.Template, "$$VALUE:", nControlValue.ToString)
        DefaultPublish(oMQTT.Topic, sMsg, 0, False)
    End Sub

    ''' <summary>
    ''' The payload keys are flattened paths. Every key containing WaterHeater is matched by its
    ''' ending against a set of known fields, and a device is configured for each. Most fields are
    ''' configured only while the device is neither accepted nor rejected; the setpoint and
    ''' schedule-resume fields are also updated for existing devices.
    ''' </summary>
    Public Sub CreateHSDevices(PayloadList As Dictionary(Of String, String))
        ' The account ID is kept in a field, so a later payload without it still uses the one seen
        ' before; until one has been seen, nothing is created.
        If PayloadList.ContainsKey("account_id") Then
            sAccountId = PayloadList("account_id")
        End If
        If sAccountId = "" Then Return
        Dim sTopic As String = "user/" & sAccountId & "/device/desired"
        Dim sDeviceName As String = ""
        Dim sSerial As String = ""
        ' When several keys end with device_name or serial_number, the last one enumerated wins.
        ' Both values are written into the command templates built below.
        For Each sKey In PayloadList.Keys
            If sKey.EndsWith("device_name") Then sDeviceName = PayloadList(sKey)
            If sKey.EndsWith("serial_number") Then sSerial = PayloadList(sKey)
        Next
        Dim sGeyserActive As String = ""
        For Each sKey In PayloadList.Keys
            ' Each key is handled in its own Try, so a bad value, such as a limit that is not a
            ' number, skips only that key.
            Try
                Dim n = InStrRev(sKey, "WaterHeater")
                If n > 0 Then
                    ' InStrRev is 1-based, so n + 11 keeps WaterHeater plus the one character
                    ' after it. For example, with a:WaterHeater:SETPOINT:value, n is 3 and the
                    ' prefix is a:WaterHeater:, which sibling keys such as the setpoint
                    ' constraints are built from.
                    Dim sPrefix As String = sKey.Substring(0, n + 11)
                    Dim sRef As String = "EcoNet/Location:" & sKey
                    Dim oMQTT As MqttReport = MQTTReceiveDictionary(sRef)
                    If sKey.EndsWith("SETPOINT:value") Then
                        oMQTT.StatusType = StatusTypes.List
                        ' A device is built when it has not yet been accepted or rejected; an
                        ' accepted one is rebuilt below only when the size of its value list
                        ' changes.
                        Dim bUpdate As Boolean = Not oMQTT.Accept AndAlso Not oMQTT.Reject
                        Dim bConstraint As Boolean = False
                        Dim sLower As String = "110"
                        Dim sUpper As String = "140"
                        Dim sLimit As String = Nothing
                        ' When the payload gives no limits, the list spans 110 to 140, which is 31
                        ' entries.
                        If PayloadList.TryGetValue(sPrefix & "SETPOINT:constraints:lowerLimit", sLimit) Then sLower = sLimit : bConstraint = True
                        If PayloadList.TryGetValue(sPrefix & "SETPOINT:constraints:upperLimit", sLimit) Then sUpper = sLimit : bConstraint = True
                        Dim iLower As Integer = CType(sLower, Integer)
                        Dim iUpper As Integer = CType(sUpper, Integer)
                        If oMQTT.Accept AndAlso bConstraint Then
                            ' VgpMax holds the list size, so for an existing device, limits of 100
                            ' and 140 (41 values) against a stored 31 clear the list and force a
                            ' rebuild.
                            If Not oMQTT.VgpMax = (iUpper - iLower + 1) Then
                                oMQTT.ClearVGP()
                                bUpdate = True
                            End If
                        End If
                        If bUpdate Then
                            Dim sValues(iUpper - iLower) As String
                            Dim sTemperature(iUpper - iLower) As String
                            ' Spreads the thermometer icons over ten steps across the range. With
                            ' 110 to 140, the step is 10 / 30; index 15 (125) gives CInt(5.0) = 5
                            ' and so Thermometer-50.png, and index 30 (140) gives
                            ' Thermometer-100.png.
                            Dim dSetpointIcon As Double = 10.0 / (iUpper - iLower)
                            oMQTT.VgpMax = iUpper - iLower + 1
                            For i = 0 To iUpper - iLower
                                Dim iSetpoint As Integer = iLower + i
                                Dim oItem As New VGPItem With {
                                    .MQTTKey = iSetpoint.ToString,
                                    .HSControl = iSetpoint.ToString, .HSStatus = iSetpoint.ToString, .HSValue = iSetpoint
                                }
                                oMQTT.AddVGP(oItem)
                                sValues(i) = iSetpoint.ToString
                                Dim sIcon As String = CInt(i * dSetpointIcon).ToString
                                sTemperature(i) = "Thermometer-" & sIcon & "0.png"
                            Next
                            ' A device that exists has its list rebuilt; a new one is created.
                            If oMQTT.Accept Then
                                Dim oVGP As Dictionary(Of String, VGPItem) = oMQTT.GetVGP
                                ' The icon arrays are matched to the list by position, which
                                ' relies on GetVGP enumerating items in the order AddVGP inserted
                                ' them.
                                ListType(oMQTT.Ref, True, oVGP, oMQTT)
                                Dim sImageBath As String = "/images/HomeSeer/status/"
                                Dim i As Integer = 0
                                For Each oItem In oVGP.Values
                                    hs.AddStatusGraphicToFeature(oMQTT.Ref, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImageBath & sTemperature(i), CDbl(oItem.HSValue), sValues(i)))
                                    i += 1
                                Next
                                SaveReceive(oMQTT)
                            Else
                                oMQTT.Topic = sTopic
                                ' The template carries $$VALUE: for Command to fill with the
                                ' chosen setpoint, plus the name and serial so the message is tied
                                ' to one heater.
                                oMQTT.Template = "{""@SETPOINT"":$$VALUE:,""device_name"":""" & sDeviceName & """,""serial_number"":""" & sSerial & """}"
                                AssociateNewTopic(oMQTT, sTemperature, sValues)
                            End If
                        End If
                    ElseIf sKey.EndsWith("SCHEDULERESUME") Then
                        If Not oMQTT.Accept AndAlso Not oMQTT.Reject Then
                            With oMQTT
                                ' An empty payload becomes the text null so that it matches the
                                ' null list entry added next.
                                If .Payload = "" Then .Payload = "null"
                                .ClearVGP()
                                .AddVGPNew("null", "null", "null")
                                .AddVGPNew("resume", "Resume", "Resume")
                                .StatusType = StatusTypes.Button
                                .Topic = sTopic
                                .Template = "{""@SCHEDULERESUME"":""resume"",""device_name"":""" & sDeviceName & """,""serial_number"":""" & sSerial & """}"
                            End With
                            AssociateNewTopic(oMQTT, {"previous", "rewind.png"}, {"N/A", "Resume"})
                            ' Runs after AssociateNewTopic so that the control it created at value
                            ' 0 is removed again.
                            hs.DeleteStatusControlByValue(oMQTT.Ref, 0.0)
                        Else
                            Dim nOldMisc As Integer = oMQTT.Misc
                            Dim nNewMisc As Integer
                            ' Only these two bits are touched. For example, Misc = 16 with payload
                            ' resume gives (16 Or 256) = 272, and masking with 2147483631 clears
                            ' the 16 bit, giving 256. Any other payload turns 256 into 272.
                            If oMQTT.Payload = "resume" Then
                                'Clear override bit
                                nNewMisc = CInt((nOldMisc Or 256L) And 2147483631L)
                            Else
                                'Set override bit
                                nNewMisc = nOldMisc Or 16
                            End If
                            ' The host property and saved record are written only when a bit
                            ' really changes, so repeated payloads cause no writes.
                            If Not nNewMisc = nOldMisc Then
                                oMQTT.Misc = nNewMisc
                                hs.UpdatePropertyByRef(oMQTT.Ref, HomeSeer.PluginSdk.Devices.EProperty.Misc, CUInt(oMQTT.Misc))
                                SaveReceive(oMQTT)
                            End If
                        End If
                    ElseIf Not oMQTT.Accept AndAlso Not oMQTT.Reject Then
                        If sKey.EndsWith("AWAY") Then
                            oMQTT.ClearVGP()
                            oMQTT.StatusType = StatusTypes.Button
                            oMQTT.AddVGPNew("false", "Home", "Home")
                            oMQTT.AddVGPNew("true", "Away", "Away")
                            AssociateNewTopic(oMQTT, {"armed-away.png", "away.png"}, {"Home", "Away"})
                        ElseIf sKey.EndsWith("VACATION") Then
                            oMQTT.ClearVGP()
                            oMQTT.StatusType = StatusTypes.Button
                            oMQTT.AddVGPNew("false", "At Home", "At Home")
                            oMQTT.AddVGPNew("true", "Vacation", "Vacation")
                            AssociateNewTopic(oMQTT, {"white-warm.png", "vacation.png"}, {"Normal", "Vacation"})
                        ElseIf sKey.EndsWith("ACTIVE") Then
                            oMQTT.ClearVGP()
                            oMQTT.StatusType = StatusTypes.Button
                            oMQTT.AddVGPNew("false", "Inactive", "Inactive")
                            oMQTT.AddVGPNew("true", "Active", "Active")
                            ' Remembers the matching SIGNAL key so its numeric device can be made
                            ' after the loop; only the last ACTIVE key seen is kept, and Replace
                            ' changes every occurrence of ACTIVE in the key.
                            sGeyserActive = Replace(sKey, "ACTIVE", "SIGNAL")
                            AssociateNewTopic(oMQTT, {"yellow.png", "green.png"}, {"Inactive", "Active"})
                        ElseIf sKey.EndsWith("DRACTIVE:value") Then
                            With oMQTT
                                If .Payload = "" Then .Payload = "null"
                                .ClearVGP()
                                Dim oItem As VGPItem = Nothing
                                oItem = New VGPItem With {
                                    .MQTTKey = "null", .HSControl = "null", .HSStatus = "null", .HSValue = 0
                                }
                                oMQTT.AddVGP(oItem)
                                Dim sImage(0) As String
                                Dim sStatus(0) As String
                                .AddVGPNew("", "None", "None")
                                ' Reads dialog entries 00 to 09 in order and stops at the first
                                ' missing one, setting VgpMax from that index; each entry's value
                                ' text must be numeric because it becomes the HS value.
                                For i = 0 To 9
                                    Dim sValue As String = sPrefix & "DRACTIVE:constraints:dialog:0" & i.ToString & ":title"
                                    Dim sKey2 As String = sPrefix & "DRACTIVE:constraints:dialog:0" & i.ToString & ":value"
                                    If PayloadList.ContainsKey(sValue) Then
                                        Dim sHSStatus As String = PayloadList(sValue)
                                        Dim sMqttKey As String = PayloadList(sKey2)
                                        oItem = New VGPItem With {
                                            .MQTTKey = sMqttKey,
                                            .HSControl = sHSStatus, .HSStatus = sHSStatus, .HSValue = CInt(sMqttKey)
                                        }
                                        oMQTT.AddVGP(oItem)
                                        .AddVGPNew(sMqttKey, sHSStatus, sHSStatus)
                                        ReDim Preserve sImage(i), sStatus(i)
                                        sStatus(i) = sHSStatus
                                        sImage(i) = "cyan.png"
                                    Else
                                        oMQTT.VgpMax = i + 1
                                        Exit For
                                    End If
                                Next
                                .StatusType = StatusTypes.Button
                                AssociateNewTopic(oMQTT, sImage, sStatus)
                            End With
                        ElseIf sKey.EndsWith("CONNECTED") Then
                            oMQTT.ClearVGP()
                            oMQTT.StatusType = StatusTypes.Button
                            oMQTT.AddVGPNew("false", "Disconnected", "Disconnected")
                            oMQTT.AddVGPNew("true", "Connected", "Connected")
                            AssociateNewTopic(oMQTT, {"valveclosed.png", "valveopen.png"}, {"Disconnected", "Connected"})
                        ElseIf sKey.EndsWith("ENABLED:value") Then
                            With oMQTT
                                .ClearVGP()
                                .AddVGPNew("0", "Disabled", "Disabled")
                                .AddVGPNew("1", "Enabled", "Enabled")
                                .StatusType = StatusTypes.Button
                                .Topic = sTopic
                                .Template = "{""@ENABLED"":$$VALUE:,""device_name"":""" & sDeviceName & """,""serial_number"":""" & sSerial & """}"
                            End With

                            AssociateNewTopic(oMQTT, {"white-cool.png", "blue.png"}, {"Disabled", "Enabled"})
                        ElseIf sKey.EndsWith("RESUME") Then
                            With oMQTT
                                .StatusType = StatusTypes.Button
                                .AddVGPNew("false", "null", "null")
                                .AddVGPNew("true", "Resume", "Resume")
                                .Template = "{""@RESUME"":true,""device_name"":""" & sDeviceName & """,""serial_number"":""" & sSerial & """}"
                            End With
                            AssociateNewTopic(oMQTT, {"slowforward.png", "play.png"}, {"N/A", "Resume"})
                            hs.DeleteStatusControlByValue(oMQTT.Ref, 0.0)

                        ElseIf sKey.EndsWith("RUNNING") Then
                            With oMQTT
                                If .Payload = "" Then
                                    .Payload = "null"
                                End If
                                .ClearVGP()
                                .AddVGPNew("null", "Idle", "Idle")
                                .AddVGPNew("Running", "Running", "Running")
                                .StatusType = StatusTypes.Button
                            End With
                            AssociateNewTopic(oMQTT, {"pause.png", "play.png"}, {"Idle", "Running"})
                        ElseIf sKey.EndsWith("MODE:value") Then
                            With oMQTT
                                .ClearVGP()
                                Dim sImage(0) As String
                                Dim sStatus(0) As String

                                ' Mode names are read from enumText entries 00 to 09 until the
                                ' first gap, and VgpMax is set to the count found. When all ten
                                ' are present, VgpMax is left as it was. The first mode gets the
                                ' low-fan icon and the rest the high one.
                                For i = 0 To 9
                                    Dim sMode As String = sPrefix & "MODE:constraints:enumText:0" & i.ToString
                                    If PayloadList.ContainsKey(sMode) Then
                                        Dim sHSStatus As String = PayloadList(sMode)
                                        .AddVGPNew(i.ToString, sHSStatus, sHSStatus)
                                        ReDim Preserve sImage(i)
                                        ReDim Preserve sStatus(i)
                                        sStatus(i) = sHSStatus
                                        If i = 0 Then
                                            sImage(i) = "fan-state-low.png"
                                        Else
                                            sImage(i) = "fan-state-high.png"
                                        End If
                                    Else
                                        .VgpMax = i
                                        Exit For
                                    End If
                                Next
                                .StatusType = StatusTypes.Button
                                .Topic = sTopic
                                .Template = "{""@MODE"":$$VALUE:,""device_name"":""" & sDeviceName & """,""serial_number"":""" & sSerial & """}"
                                AssociateNewTopic(oMQTT, sImage, sStatus)
                            End With
                        ElseIf sKey.EndsWith("SCHEDULE") Then
                            oMQTT.ClearVGP()
                            oMQTT.StatusType = StatusTypes.Button
                            oMQTT.AddVGPNew("false", "No Schedule", "No Schedule")
                            oMQTT.AddVGPNew("true", "Schedule", "Schedule")
                            AssociateNewTopic(oMQTT, {"partitionnotready.png", "partitiondisarmed.png"}, {"Inactive", "Active"})
                        ElseIf sKey.EndsWith("SCHEDULESTATUS") Then
                            oMQTT.StatusType = StatusTypes.Text
                            AssociateNewTopic(oMQTT, {"timers.png"}, {""})
                        ElseIf sKey.EndsWith("STATUS") Then
                            With oMQTT
                                .ClearVGP()
                                .AddVGPNew("Disabled", "Disabled", "Disabled")
                                .AddVGPNew("Enabled", "Enabled", "Enabled")
                                .StatusType = StatusTypes.Button
                            End With

                            AssociateNewTopic(oMQTT, {"white-cool.png", "blue.png"}, {"Disabled", "Enabled"})
                        End If
                    End If
                End If
            Catch ex As Exception
                hsWritelogEx("branelorMQTT Debug", "EcoNet CreateHSDevices", ex)
            End Try
        Next
        ' The SIGNAL device is created after the loop because its key may not be among the payload
        ' keys. It is added to the receive dictionary when missing and then made numeric with a
        ' single icon.
        If sGeyserActive <> "" Then
            Dim sRef As String = "EcoNet/Location:" & sGeyserActive
            Dim oMQTT As New MqttReport
            If Not MQTTReceiveDictionary.TryGetValue(sRef, oMQTT) Then
                oMQTT = New MqttReport
                With oMQTT
                    .Init()
                    .Source = sRef
                    .PluginDevice = Enums.PluginDevice.Field
                End With
                MQTTReceiveDictionaryAdd(sRef, oMQTT)
                SaveReceive(oMQTT)
            End If
            oMQTT.StatusType = StatusTypes.Number
            AssociateNewTopic(oMQTT, {"record.png"}, {""})
        End If
    End Sub

    ''' <summary>
    ''' Creates and registers a new device once: accepted or rejected devices are skipped, and
    ''' Accept is set and saved before the graphics are added. sIcon and sStatus must have at least
    ''' as many entries as the device has list items.
    ''' </summary>
    Private Sub AssociateNewTopic(oMQTT As MqttReport, sIcon() As String, sStatus() As String)
        If oMQTT.Accept OrElse oMQTT.Reject Then Return
        InitNewSensor(oMQTT.Source, "")
        oMQTT.Accept = True
        SaveReceive(oMQTT)
        Dim sImageBarh As String = "/images/HomeSeer/status/"
        ' A single icon is treated as a text or number device and covers every value from
        ' Int32.MinValue to Int32.MaxValue; otherwise each list item gets the icon and status text
        ' at its position.
        If sIcon.Length = 1 Then
            hs.AddStatusGraphicToFeature(oMQTT.Ref, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImageBarh & sIcon(0), Int32.MinValue, Int32.MaxValue))
        Else
            Dim oVGP As Dictionary(Of String, VGPItem) = oMQTT.GetVGP
            Dim i As Integer = 0
            For Each oItem In oVGP.Values
                hs.AddStatusGraphicToFeature(oMQTT.Ref, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImageBarh & sIcon(i), CDbl(oItem.HSValue), sStatus(i)))
                i += 1
            Next
        End If
        ' Runs last so the device's value and text are set once its graphics exist.
        SetDeviceValueString(oMQTT)
    End Sub

End Class
