' Bridges a pool controller to HomeSeer features by way of MQTT and a helper Python script. The
' constructor makes sure a script process exists, then queues a polling thread that publishes a
' Telemetry request at regular intervals. Replies enter through ProcessTelemetry, which keeps the
' first device and has UpdateHouse create or update one feature per BOW reading or control, under
' topics shaped Omnilogic/<backyard>/<bow>:<control>. User actions come back into
' SendOmnilogicCommand under that same topic and are resolved to system ids from the latest
' telemetry. SendCommand then publishes them as Write requests, relaunching the script whenever
' the tracked process id is zero or no longer running. ProcessResponse watches the script's Online
' messages by pid, and bShutdown stops both polling and automatic restarts.
Imports System.Timers
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports Scheme
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO

Class Omnilogic
    ''' <summary>
    ''' Process id of the Python script that receives requests; 0 means none is known, which makes
    ''' SendCommand launch one, and ProcessResponse compares it with the pid in Online messages.
    ''' </summary>
    Dim iOmnilogicProcessId As Integer
    ''' <summary>
    ''' Prefix joined to every icon file name when status graphics are added to a feature.
    ''' </summary>
    Const sGraphicPath As String = "/images/HomeSeer/status/"
    ''' <summary>
    ''' Set by Shutdown or StopOmnilogicThread; ends the polling loop and stops ProcessResponse from
    ''' restarting the script after an Online false message.
    ''' </summary>
    Dim bShutdown As Boolean
    ''' <summary>
    ''' Becomes True only when an Online true message carries the tracked pid, and False when the
    ''' tracked script reports going offline.
    ''' </summary>
    Dim bOnline As Boolean
    ''' <summary>
    ''' Latest first device parsed by ProcessTelemetry and replaced on every telemetry message. It
    ''' is Nothing until the first telemetry arrives, so SendOmnilogicCommand drops commands until
    ''' then; every id used in a command is looked up here.
    ''' </summary>
    Dim oOmnilogicTelemetry As OmnilogicTelemetry
    Dim BACKYARD_ID As String = "0"
    ''' <summary>
    ''' Raised by SendOmnilogicCommand once the BOW is found; the polling loop then waits 20 seconds
    ''' and requests fresh telemetry at once, so the next reading comes after the change had time to
    ''' take effect.
    ''' </summary>
    Dim bAsychronouseTelemetryRequest As Boolean = False
    ''' <summary>
    ''' Per-light values last sent or last reported, indexed by LightSlot(bow, light).
    ''' </summary>
    Dim sRequestedLightShow() As String
    ''' <summary>
    ''' Brightness and speed use the same LightSlot indexing as the show array; all three are grown
    ''' with ReDim Preserve in UpdateHouse, so they are Nothing until telemetry containing lights
    ''' has been processed.
    ''' </summary>
    Dim sRequestedLightBrightness() As String
    Dim sRequestedLightSpeed() As String
    ''' <summary>
    ''' Alert texts gathered by EvaluateAlarm for the BOW UpdateHouse is currently processing;
    ''' replaced with an empty list at the start of each BOW.
    ''' </summary>
    Dim newAlertList As List(Of String)
    Dim alertList As Dictionary(Of String, Integer)
    Const SIMULATE As Boolean = False

    ''' <summary>
    ''' With a pid, adopts a script that is already running; without one, tells any listening script
    ''' to exit and launches a fresh one before copying the request script and starting the polling
    ''' thread.
    ''' </summary>
    Public Sub New(Optional sPid As String = "")
        bOnline = False
        bShutdown = False

        ' A non-empty sPid is converted implicitly to Integer, so a non-numeric value throws here.
        If sPid <> "" Then
            iOmnilogicProcessId = sPid
        Else
            ' Exit is published first so a script still listening from an earlier run stops before
            ' the new one is started.
            ExitAllOmnilogicPython()
            ' Sending Exit may itself have launched a script that was then told to exit.
            iOmnilogicProcessId = 0
            ' With the id back at 0, StartOmnilogicPython goes through SendCommand, which launches
            ' a new process and then publishes Start.
            StartOmnilogicPython()
        End If

        Dim bCopied As Boolean = False

        Try
            Dim t As String = "OmnilogicRequest.py"
            Dim sSourceFile As String = gHomeseerPath & slash & "bin" & slash & PLUGIN_NAME & slash & t
            ' The script is copied from the plugin's bin folder only when the configured script
            ' path names this file and nothing exists there yet; an existing file is never
            ' overwritten, and a failed copy is only logged.
            If gOmnilogicScriptPath.EndsWith(t) Then
                If Not File.Exists(gOmnilogicScriptPath) Then
                    If File.Exists(sSourceFile) Then
                        File.Copy(sSourceFile, gOmnilogicScriptPath)
                    End If
                End If
            End If
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "OmnilogicRequest.py does not exist specified Python Scripts folder with error moving it there", ex)
        End Try

        ' Polling is queued last, after the script process has been handled; StartOmnilogicThread
        ' may still decline to start it.
        StartOmnilogicThread()
    End Sub

    ''' <summary>
    ''' Asks the polling loop to end and waits for it, checking gOmnilogicThreadActive up to 201
    ''' times 100 ms apart, about 20 seconds, and returning as soon as it is False. The script
    ''' process is left running, and returning after the last check does not mean the thread has
    ''' ended.
    ''' </summary>
    Public Sub StopOmnilogicThread()
        bShutdown = True
        For I As Integer = 0 To 200
            If gOmnilogicThreadActive = False Then
                Exit Sub
            End If
            System.Threading.Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' The single "0" parameter is only a placeholder; SendCommand puts parameters into the payload
    ''' only for Write, so just the function name is published.
    ''' </summary>
    Private Sub ExitAllOmnilogicPython()
        Dim sParms(0) As String
        sParms(0) = "0"
        SendCommand("Exit", sParms)
    End Sub

    ''' <summary>
    ''' Acts only when no process is tracked; SendCommand then launches the script before publishing
    ''' Start.
    ''' </summary>
    Private Sub StartOmnilogicPython()
        If iOmnilogicProcessId = 0 Then
            Dim sParms(0) As String
            sParms(0) = "0"
            SendCommand("Start", sParms)
        End If
    End Sub

    ''' <summary>
    ''' bShutdown is set first so the loop stops and an Online false from the dying script does not
    ''' trigger a restart. The optional Exit is published, then the tracked process is killed
    ''' directly; errors from GetProcessById or Kill, such as the process having already ended, are
    ''' swallowed, and the id is reset to 0 in every case.
    ''' </summary>
    Public Sub Shutdown(Optional bSendExitCommand As Boolean = True)

        bShutdown = True

        If bSendExitCommand Then
            Dim sParms(0) As String
            sParms(0) = "0"
            SendCommand("Exit", sParms)
        End If

        If iOmnilogicProcessId <> 0 Then
            Try
                Dim p = Process.GetProcessById(iOmnilogicProcessId)
                If p IsNot Nothing Then
                    p.Kill()
                End If
            Catch ex As Exception

            End Try
        End If

        iOmnilogicProcessId = 0
    End Sub
    ''' <summary>
    ''' Turns a HomeSeer control action into a Write request. sSource uses the topic layout
    ''' UpdateHouse builds: "Omnilogic/Back_Yard/Pool:HeaterState-Gas" splits into
    ''' "Omnilogic/Back_Yard/Pool" and "HeaterState-Gas", giving BOW "Pool", equipment "HeaterState"
    ''' and name "Gas". Names are resolved to system ids in the latest telemetry, and any lookup
    ''' miss is logged with nothing sent.
    ''' </summary>
    Public Sub SendOmnilogicCommand(sSource As String, nControlValue As Double, sControlString As String)

        If oOmnilogicTelemetry Is Nothing Then
            ' Commands that arrive before the first telemetry are dropped with a log entry,
            ' because every id comes from that data.
            hsWritelog("branelorMQTT Debug", sSource & " Omnilogic action cannot be executed because Omnilogic server has not yet provided data")
            Exit Sub
        End If

        Dim sParts() As String = sSource.Split(":")
        Dim s As String = sParts(1)
        Dim sParts2() As String = s.Split("-")
        Dim sEquipment As String = sParts2(0)
        Dim sName As String
        ' sName is set only when the equipment part splits into exactly two pieces; no hyphen, or
        ' a name that itself contains a hyphen, leaves it empty.
        If sParts2.Length = 2 Then
            sName = sParts2(1)
        Else
            sName = ""
        End If

        Dim t As String = sParts(0)
        Dim sParts8() As String = t.Split("/")
        ' The third slash-separated piece is the BOW name, which must equal a Bows entry's Name
        ' exactly.
        Dim sBow As String = sParts8(2)

        'Find bow index and Group Index
        Dim iBow As Integer = -1
        Dim iGroup As Integer = -1

        For i As Integer = 0 To oOmnilogicTelemetry.Bows.Length - 1
            If sBow = oOmnilogicTelemetry.Bows(i).Name Then
                iBow = i
                Exit For
            End If
        Next

        If iBow = -1 Then
            hsWritelog(PLUGIN_NAME, "Unable to control Omnilogic " & sSource & " because BOW name could not be found in data from server")
            Exit Sub
        End If

        ' Set before dispatch so the polling loop schedules a delayed refresh; it is raised even
        ' when a later equipment lookup fails or the equipment name matches no branch.
        bAsychronouseTelemetryRequest = True
        Dim sBackYardId As String = oOmnilogicTelemetry.SystemId
        Dim sBowId As String = oOmnilogicTelemetry.Bows(iBow).SystemId

        ' Each branch sends backyard id, BOW id, equipment id and value, in that order; an
        ' equipment name matching no branch sends nothing.
        If sEquipment = "HeaterState" Then
            Dim iHeater As Integer = -1
            ' Heater lookup takes the first heater whose Name equals sName exactly; the
            ' temperature branch repeats the same search.
            For iHeaters = 0 To oOmnilogicTelemetry.Bows(iBow).Heaters.Length - 1
                If sName = oOmnilogicTelemetry.Bows(iBow).Heaters(iHeaters).Name Then
                    iHeater = iHeaters
                    Exit For
                End If
            Next

            If iHeater = -1 Then
                hsWritelog(PLUGIN_NAME, "Unable to control Omnilogic " & sSource & " because Heater name could not be found in data from server")
                Exit Sub
            End If

            ' Heater requests use the system id of the heater's VirtualHeater rather than that of
            ' the heater entry.
            Dim sHeaterId As String = oOmnilogicTelemetry.Bows(iBow).Heaters(iHeater).Operation.VirtualHeater.SystemId
            ' The control value is passed through as text, so on/off arrives as the 0 or 1 of the
            ' Off/On list built in UpdateHouse.
            Dim sHSSelection As String = nControlValue.ToString

            SendCommand("Write", {"set_heater_onoff", sBackYardId, sBowId, sHeaterId, sHSSelection})
        ElseIf sEquipment = "HeaterTemperature" Then
            Dim iHeater As Integer = -1
            For iHeaters = 0 To oOmnilogicTelemetry.Bows(iBow).Heaters.Length - 1
                If sName = oOmnilogicTelemetry.Bows(iBow).Heaters(iHeaters).Name Then
                    iHeater = iHeaters
                    Exit For
                End If
            Next

            If iHeater = -1 Then
                hsWritelog(PLUGIN_NAME, "Unable to control Omnilogic " & sSource & " because Heater name could not be found in data from server")
                Exit Sub
            End If

            Dim sHeaterId As String = oOmnilogicTelemetry.Bows(iBow).Heaters(iHeater).Operation.VirtualHeater.SystemId
            Dim sHSSelection As String = nControlValue.ToString

            ' The set point is the list value chosen in the feature, which UpdateHouse filled from
            ' the heater's minimum to maximum settable temperature.
            SendCommand("Write", {"set_heater_temperature", sBackYardId, sBowId, sHeaterId, sHSSelection})
        ElseIf sEquipment = "FilterPumpState" Then
            Dim sFilterPumpState As String
            Dim sFilterPumpId As String
            ' Any nonzero value means on, so 1, 100 or -1 all send "1"; relays, pumps, lights and
            ' chlorination below follow the same rule.
            If nControlValue = 0 Then
                sFilterPumpState = "0"
            Else
                sFilterPumpState = "1"
            End If
            sFilterPumpId = oOmnilogicTelemetry.Bows(iBow).Filter.SystemId

            ' The filter pump is switched with the same set_relay_valve request used for relays,
            ' pumps and lights, using the BOW's Filter system id.
            SendCommand("Write", {"set_relay_valve", sBackYardId, sBowId, sFilterPumpId, sFilterPumpState})

        ElseIf sEquipment = "PumpState" Then
            Dim iPump As Integer = -1
            ' Pump lookup takes the first pump in the BOW whose Name equals sName exactly; the
            ' speed branch repeats it.
            For iPumps = 0 To oOmnilogicTelemetry.Bows(iBow).Pumps.Length - 1
                If sName = oOmnilogicTelemetry.Bows(iBow).Pumps(iPumps).Name Then
                    iPump = iPumps
                    Exit For
                End If
            Next

            If iPump = -1 Then
                hsWritelog(PLUGIN_NAME, "Unable to control Omnilogic " & sSource & " because Pump name could not be found in data from server")
                Exit Sub
            End If

            Dim sPumpState As String
            Dim sPumpId As String
            If nControlValue = 0 Then
                sPumpState = "0"
            Else
                sPumpState = "1"
            End If
            sPumpId = oOmnilogicTelemetry.Bows(iBow).Pumps(iPump).SystemId
            SendCommand("Write", {"set_relay_valve", sBackYardId, sBowId, sPumpId, sPumpState})
        ElseIf sEquipment = "FilterPumpSpeed" Then
            Dim sFilterPumpSpeed As String

            sFilterPumpSpeed = nControlValue.ToString
            ' Fixed at True, so the filter branch applies only the 18 floor and never the forced
            ' 100.
            Dim bVariable As Boolean = True

            ' Zero passes through as "0"; a nonzero value below 18 becomes "18". For example, 10
            ' gives "18" and 55 stays "55".
            If nControlValue > 0 Then
                If bVariable = False Then
                    sFilterPumpSpeed = "100"
                Else
                    If nControlValue < 18 Then
                        sFilterPumpSpeed = "18"
                    End If
                End If

            End If

            Dim sFilterPumpId As String = oOmnilogicTelemetry.Bows(iBow).Filter.SystemId
            SendCommand("Write", {"set_pump_speed", sBackYardId, sBowId, sFilterPumpId, sFilterPumpSpeed})
        ElseIf sEquipment = "PumpSpeed" Then
            Dim iPump As Integer = -1
            For iPumps = 0 To oOmnilogicTelemetry.Bows(iBow).Pumps.Length - 1
                If sName = oOmnilogicTelemetry.Bows(iBow).Pumps(iPumps).Name Then
                    iPump = iPumps
                    Exit For
                End If
            Next

            If iPump = -1 Then
                hsWritelog(PLUGIN_NAME, "Unable to control Omnilogic " & sSource & " because Pump name could not be found in data from server")
                Exit Sub
            End If


            Dim sPumpSpeed As String
            sPumpSpeed = nControlValue.ToString

            Dim sPumpType As String = oOmnilogicTelemetry.Bows(iBow).Pumps(iPump).Type
            ' Variable speed is judged by the pump's Type text containing VARIABLE; any other pump
            ' asked for a nonzero speed, say 40, gets "100", while variable pumps get the same 18
            ' floor as the filter.
            Dim bVariable As Boolean = sPumpType.Contains("VARIABLE")

            If nControlValue > 0 Then
                If bVariable = False Then
                    sPumpSpeed = "100"
                Else
                    If nControlValue < 18 Then
                        sPumpSpeed = "18"
                    End If
                End If

            End If

            Dim sPumpId As String = oOmnilogicTelemetry.Bows(iBow).Pumps(iPump).SystemId
            SendCommand("Write", {"set_pump_speed", sBackYardId, sBowId, sPumpId, sPumpSpeed})
        ElseIf sEquipment = "SpilloverSpeed" Then
            Dim sSpillOverSpeed As String

            sSpillOverSpeed = nControlValue.ToString

            ' Spillover needs no equipment id; the request carries only backyard, BOW and speed.
            SendCommand("Write", {"set_spillover_speed", sBackYardId, sBowId, sSpillOverSpeed})

        ElseIf sEquipment = "Relay" Then
            Dim iRelay As Integer = -1
            ' Relay lookup takes the first relay in the BOW whose Name equals sName exactly.
            For iRelays = 0 To oOmnilogicTelemetry.Bows(iBow).Relays.Length - 1
                If sName = oOmnilogicTelemetry.Bows(iBow).Relays(iRelays).Name Then
                    iRelay = iRelays
                    Exit For
                End If
            Next

            If iRelay = -1 Then
                hsWritelog(PLUGIN_NAME, "Unable to control Omnilogic " & sSource & " because Relay name could not be found in data from server")
                Exit Sub
            End If


            Dim sRelayState As String
            Dim sRelayId As String
            If nControlValue = 0 Then
                sRelayState = "0"
            Else
                sRelayState = "1"
            End If
            sRelayId = oOmnilogicTelemetry.Bows(iBow).Relays(iRelay).SystemId

            SendCommand("Write", {"set_relay_valve", sBackYardId, sBowId, sRelayId, sRelayState})
        ElseIf sEquipment = "ChlorinationEnable" Then
            ' Uses the BOW's chlorinator system id; a nonzero value sends "1" with
            ' set_superchlorination.
            Dim sChlorinatorId As String = oOmnilogicTelemetry.Bows(iBow).Chlorinator.systemId
            Dim sSuperChlorination As String
            If nControlValue = 0 Then
                sSuperChlorination = "0"
            Else
                sSuperChlorination = "1"
            End If
            SendCommand("Write", {"set_superchlorination", sBackYardId, sBowId, sChlorinatorId, sSuperChlorination})
        ElseIf sEquipment = "LightsLightShow" Then

            ' Lights are found by exact name within the BOW through FindLight, and the same lookup
            ' opens the state, speed and brightness branches.
            Dim iLight As Integer = FindLight(iBow, sName)
            If iLight = -1 Then
                hsWritelog(PLUGIN_NAME, "Unable to control Omnilogic " & sSource & " because Light name could not be found in data from server")
                Exit Sub
            End If

            Dim bV2 As Boolean

            ' Only the exact text "yes" marks a V2 light; anything else takes the plain
            ' set_lightshow request.
            If oOmnilogicTelemetry.Bows(iBow).Lights(iLight).V2 = "yes" Then
                bV2 = True
            Else
                bV2 = False
            End If

            Dim sEquipmentId As String
            Dim sLightShow As String
            Dim sLightSpeed As String
            Dim sLightBrightness As String
            sEquipmentId = oOmnilogicTelemetry.Bows(iBow).Lights(iLight).SystemId
            sLightShow = nControlValue.ToString
            ' A V2 show change resends the light's last known speed and brightness from the
            ' LightSlot-indexed arrays and stores the new show, so a later speed or brightness
            ' change keeps it.
            If bV2 Then
                sLightSpeed = sRequestedLightSpeed(LightSlot(iBow, iLight))
                sLightBrightness = sRequestedLightBrightness(LightSlot(iBow, iLight))
                sRequestedLightShow(LightSlot(iBow, iLight)) = sLightShow
                SendCommand("Write", {"set_lightshowv2", sBackYardId, sBowId, sEquipmentId, sLightShow, sLightSpeed, sLightBrightness})
            Else
                ' Non-V2 lights receive only the show number.
                SendCommand("Write", {"set_lightshow", sBackYardId, sBowId, sEquipmentId, sLightShow})
            End If
        ElseIf sEquipment = "LightsState" Then

            Dim iLight As Integer = FindLight(iBow, sName)
            If iLight = -1 Then
                hsWritelog(PLUGIN_NAME, "Unable to control Omnilogic " & sSource & " because Light name could not be found in data from server")
                Exit Sub
            End If

            ' Light on/off uses the light's system id with set_relay_valve, not a light-show
            ' request.
            Dim sEquipmentId As String = oOmnilogicTelemetry.Bows(iBow).Lights(iLight).SystemId
            Dim sLightState As String
            If nControlValue = 0 Then
                sLightState = "0"
            Else
                sLightState = "1"
            End If
            SendCommand("Write", {"set_relay_valve", sBackYardId, sBowId, sEquipmentId, sLightState})
        ElseIf sEquipment = "LightsSpeed" Then

            Dim iLight As Integer = FindLight(iBow, sName)
            If iLight = -1 Then
                hsWritelog(PLUGIN_NAME, "Unable to control Omnilogic " & sSource & " because Light name could not be found in data from server")
                Exit Sub
            End If

            Dim sEquipmentId As String
            Dim sLightShow As String
            Dim sLightSpeed As String
            Dim sLightBrightness As String
            sEquipmentId = oOmnilogicTelemetry.Bows(iBow).Lights(iLight).SystemId
            ' Speed changes always go out as set_lightshowv2, reusing the stored show and
            ' brightness; UpdateHouse creates speed and brightness features only for V2 lights.
            sLightShow = sRequestedLightShow(LightSlot(iBow, iLight))
            sLightBrightness = sRequestedLightBrightness(LightSlot(iBow, iLight))
            sLightSpeed = nControlValue.ToString
            ' Stored so a following show or brightness change resends this speed.
            sRequestedLightSpeed(LightSlot(iBow, iLight)) = sLightSpeed
            SendCommand("Write", {"set_lightshowv2", sBackYardId, sBowId, sEquipmentId, sLightShow, sLightSpeed, sLightBrightness})

        ElseIf sEquipment = "LightsBrightness" Then

            Dim iLight As Integer = FindLight(iBow, sName)
            If iLight = -1 Then
                hsWritelog(PLUGIN_NAME, "Unable to control Omnilogic " & sSource & " because Light name could not be found in data from server")
                Exit Sub
            End If

            Dim sEquipmentId As String
            Dim sLightShow As String
            Dim sLightSpeed As String
            Dim sLightBrightness As String
            sEquipmentId = oOmnilogicTelemetry.Bows(iBow).Lights(iLight).SystemId
            ' Brightness changes reuse the stored show and speed, and store the new brightness for
            ' later requests.
            sLightShow = sRequestedLightShow(LightSlot(iBow, iLight))
            sLightSpeed = sRequestedLightSpeed(LightSlot(iBow, iLight))
            sLightBrightness = nControlValue.ToString
            sRequestedLightBrightness(LightSlot(iBow, iLight)) = sLightBrightness
            SendCommand("Write", {"set_lightshowv2", sBackYardId, sBowId, sEquipmentId, sLightShow, sLightSpeed, sLightBrightness})

        ElseIf sEquipment = "Theme" Then
            ' The chosen value is a group system id as listed by GetThemeList, with 0 standing for
            ' None; it goes through ToString and back to Integer.
            Dim iThemeSystemId As Integer = nControlValue.ToString

            ' Every group in the BOW is visited: the chosen one is toggled, and every other group
            ' that is on is switched off. With groups 12 on and 15 off, choosing 15 turns 15 on
            ' and 12 off. Choosing 0 only switches active groups off, unless a group has system id
            ' 0.
            For Each oGroup As OmnilogicGroups In oOmnilogicTelemetry.Bows(iBow).Groups
                ' SystemId and GroupState are text in the telemetry and are compared through CDbl,
                ' so a non-numeric value throws here.
                If CDbl(oGroup.SystemId) = iThemeSystemId Then
                    Dim sDesiredThemeState As String

                    If CDbl(oGroup.GroupState) = 0 Then
                        sDesiredThemeState = "1"
                    Else
                        sDesiredThemeState = "0"
                    End If

                    SendCommand("Write", {"set_group_onoff", sBackYardId, sBowId, oGroup.SystemId, sDesiredThemeState})
                ElseIf CDbl(oGroup.GroupState) <> 0 Then
                    SendCommand("Write", {"set_group_onoff", sBackYardId, sBowId, oGroup.SystemId, "0"})
                End If
            Next

        End If

    End Sub
    ''' <summary>
    ''' Returns the index of the first light in the BOW whose Name equals sName exactly, or -1 when
    ''' none matches.
    ''' </summary>
    Private Function FindLight(iBow As Integer, sName As String) As Integer
        FindLight = -1
        For I As Integer = 0 To oOmnilogicTelemetry.Bows(iBow).Lights.Length - 1
            If sName = oOmnilogicTelemetry.Bows(iBow).Lights(I).Name Then
                FindLight = I
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Flattens a (BOW, light) pair into one index by adding the light counts of all earlier BOWs;
    ''' a BOW whose Lights is not an array counts as zero. BOW 0 with 3 lights and light 1 of BOW 1
    ''' gives 3 + 1 = 4. Passing a light count instead of an index, as UpdateHouse does, gives the
    ''' number of slots needed through that BOW.
    ''' </summary>
    Private Function LightSlot(iBow As Integer, iLight As Integer) As Integer
        LightSlot = iLight
        For i As Integer = 0 To iBow - 1
            If IsArray(oOmnilogicTelemetry.Bows(i).Lights) Then
                LightSlot += oOmnilogicTelemetry.Bows(i).Lights.Length
            End If
        Next
    End Function

    ''' <summary>
    ''' Publishes one request on Omnilogic/Request after making sure a script process exists to
    ''' receive it. The payload is the function name in double quotes, with the parameters joined by
    ''' commas after it only for Write, for example "Write,set_relay_valve,1,2,5,1" with the quotes
    ''' included; Start, Exit and Telemetry send only their name.
    ''' </summary>
    Sub SendCommand(sFunctionIndex As String, parms() As String)

        Dim sPythonApp As String = gOmnilogicPythonPath
        Dim s As New StringBuilder

        hsWritelog("branelorMQTT Debug", "OmnilogicSendCommand " & sPythonApp & " processId " & iOmnilogicProcessId.ToString & " Function " & sFunctionIndex & " Parms " & Join(parms, ","))
        hsWritelog("branelorMQTT Debug", "OmnilogicPythonPresent " & File.Exists(sPythonApp).ToString)

        ' GetProcessById throws when no process has that id, and under Mono returns an exited one as
        ' exited, so a dead script clears the id and is relaunched below.
        If iOmnilogicProcessId <> 0 Then
            Try
                Dim p = Process.GetProcessById(iOmnilogicProcessId)
                If p Is Nothing OrElse p.HasExited Then
                    iOmnilogicProcessId = 0
                End If
            Catch ex As Exception
                iOmnilogicProcessId = 0
            End Try
        End If

        ' Launches the script hidden, through the shell, with the working directory set to the
        ' script's folder.
        If iOmnilogicProcessId = 0 Then
            Dim myProcess As New Process
            Dim startInfo As ProcessStartInfo = New ProcessStartInfo()
            startInfo.WindowStyle = ProcessWindowStyle.Hidden


            ' InStrRev is 1-based, so Substring(0, i - 1) stops just before the last separator: in
            ' "/opt/py/OmnilogicRequest.py" the last "/" is at 8, giving "/opt/py". With no
            ' separator the working directory is left unset.
            Dim i As Integer = InStrRev(gOmnilogicScriptPath, slash)
            If i > 0 Then startInfo.WorkingDirectory = gOmnilogicScriptPath.Substring(0, i - 1)

            startInfo.UseShellExecute = True

            ' Where the separator is "/", the interpreter path is used as is; otherwise it is
            ' wrapped in double quotes so a path containing spaces stays one file name.
            If slash = "/" Then
                startInfo.FileName = gOmnilogicPythonPath
            Else
                startInfo.FileName = Chr(34) & gOmnilogicPythonPath & Chr(34)
            End If

            ' Arguments come in this order: script path, user name, transformed password, broker
            ' host, broker port, then optionally broker user and transformed broker password.
            ' Values are wrapped in double quotes, so a value containing a double quote shifts the
            ' arguments. The script path is quoted as well.
            s.Append(Chr(34))
            s.Append(gOmnilogicScriptPath)
            s.Append(Chr(34))
            s.Append(" ")
            s.Append(Chr(34))
            s.Append(gOmnilogicUsername)
            s.Append(Chr(34))
            s.Append(" ")
            s.Append(Chr(34))
            s.Append(InvertedPassword(gOmnilogicPassword))
            s.Append(Chr(34))
            s.Append(" ")
            s.Append(Chr(34))
            s.Append(gMQTTBroker(0))
            s.Append(Chr(34))
            s.Append(" ")
            s.Append(Chr(34))
            s.Append(gMQTTBrokerPort(0))
            s.Append(Chr(34))
            ' Broker credentials are added only when a broker user name is set, and the first
            ' broker entry, index 0, is the one used.
            If gMQTTBrokerUsername(0) <> "" Then
                s.Append(" ")
                s.Append(Chr(34))
                s.Append(gMQTTBrokerUsername(0))
                s.Append(Chr(34))
                s.Append(" ")
                s.Append(Chr(34))
                s.Append(InvertedPassword(gMQTTBrokerPassword(0)))
                s.Append(Chr(34))
            End If

            startInfo.Arguments = s.ToString

            ' With shell execute, Process.Start can return Nothing when no new process is started,
            ' which the log line records.
            Dim cmd As Process = Process.Start(startInfo)
            hsWritelog("branelorMQTT Debug", "OmnilogicStartPython " & gOmnilogicScriptPath & " cmd " & (cmd Is Nothing).ToString)
            If cmd IsNot Nothing Then
                hsWritelog("branelorMQTT Debug", "OmnilogicStartPythonProcId " & cmd.Id.ToString)
            End If
            ' The id is tracked so later calls reuse this script instead of launching another, and
            ' so ProcessResponse can match its Online messages.
            iOmnilogicProcessId = cmd.Id
            ' Give python script a 1 second head start
            System.Threading.Thread.Sleep(1000)

            Dim oMQTT As New MqttReport

            ' These checks only log: an LWT payload other than "true", or no LWT at all, does not
            ' hold back the request.
            If MQTTReceiveDictionary.TryGetValue("Omnilogic/LWT:Online", oMQTT) Then
                If Not oMQTT.Payload = "true" Then
                    hsWritelog("branelorMQTT Debug", "OmnilogicRequest is not Online when attempting to send command")
                End If
            Else
                hsWritelog("branelorMQTT Debug", "OmnilogicRequest has not yet reported LWT")
            End If
        End If

        ' The same StringBuilder is reused for the payload once the argument string has been
        ' handed to the process.
        s.Clear()
        s.Append(Chr(34))
        s.Append(sFunctionIndex)

        If sFunctionIndex = "Write" Then
            s.Append(",")
            s.Append(Join(parms, ","))
        End If
        s.Append(Chr(34))

        ' The request is published even when the script was only just launched; the one-second
        ' sleep above is the only wait for it.
        DefaultPublish("Omnilogic/Request", s.ToString, 0, False)

    End Sub

    ''' <summary>
    ''' Returns the password with each UTF-8 byte complemented and cut to seven bits, then decoded
    ''' as UTF-8 again. For "A" (0x41): 0x41 Xor 0xFF = 0xBE, And 0x7F = 0x3E, which is "&gt;".
    ''' Every output byte is below 0x80, so the result is ASCII with one character per input byte.
    ''' </summary>
    Private Function InvertedPassword(sPassword As String) As String
        ' Convert the string to a Byte Array so each character 
        ' in the message can be operated on.

        Dim byteArray() As Byte = Encoding.UTF8.GetBytes(sPassword)

        ' For each byte (remember a character can be more than 1 byte) in the character array

        For index = 0 To byteArray.Length - 1
            ' Invert the bits of the byte and keep the lower seven bits
            ' to create a new byte.

            byteArray(index) = byteArray(index) Xor &HFF

            ' Clearing the top bit makes every byte a single-byte UTF-8 character, so GetString
            ' maps the bytes one to one without replacement characters.
            byteArray(index) = byteArray(index) And &H7F
            ' Stuff the new byte back into the array in place of the
            ' old byte.
        Next

        InvertedPassword = Encoding.UTF8.GetString(byteArray)


    End Function

    ''' <summary>
    ''' Requests telemetry from the script; the placeholder parameter is not published, so the
    ''' payload is just the quoted name.
    ''' </summary>
    Private Sub GetState()
        Dim sParms(0) As String
        sParms(0) = "0"
        SendCommand("Telemetry", sParms)
    End Sub

    ''' <summary>
    ''' Handles the script's Online messages, recognised only by their leading text. Online true
    ''' from the tracked pid sets bOnline. Online false from it, outside shutdown, clears the id and
    ''' starts a replacement through StartOmnilogicPython. Messages carrying another pid, such as an
    ''' older script's last will, change nothing, and any other text is only logged.
    ''' </summary>
    Public Sub ProcessResponse(sJSON As String)
        ' The match is on the exact text {"Online":true with no spaces, so differently formatted
        ' JSON falls through to the log branch.
        If sJSON.StartsWith("{""Online"":true") Then
            Dim iLWTPid As Integer = GetLWTPid(sJSON)
            If iLWTPid = iOmnilogicProcessId Then
                bOnline = True
            End If
        ElseIf sJSON.StartsWith("{""Online"":false") Then
            Dim iLWTPid As Integer = GetLWTPid(sJSON)

            If iLWTPid = iOmnilogicProcessId AndAlso Not bShutdown Then
                bOnline = False
                iOmnilogicProcessId = 0
                StartOmnilogicPython()
            End If

        Else
            hsWritelog("branelorMQTT Debug", "Omnilogic response: " & sJSON)
        End If
    End Sub

    ''' <summary>
    ''' Reads the pid field with GetJSONItem and returns -1 for non-numeric text; -1 never equals a
    ''' tracked id, which is 0 or a real process id.
    ''' </summary>
    Private Function GetLWTPid(sJSON As String) As Integer
        Dim sPid As String = GetJSONItem("pid", sJSON)
        If IsNumeric(sPid) Then
            GetLWTPid = CInt(sPid)
        Else
            GetLWTPid = -1
        End If
    End Function

    ''' <summary>
    ''' Accepts telemetry either as an object or as a bare array; an array is wrapped as
    ''' {"devices":[...]} so both shapes deserialize into OmnilogicTelemetryData. Text that still
    ''' does not start with "{" is logged and dropped. Only the first device is kept, replacing the
    ''' previous telemetry, and then shown.
    ''' </summary>
    Public Sub ProcessTelemetry(sJSONin As String)
        Dim sJSON As String = sJSONin
        Dim bValid As Boolean = True

        If sJSON.StartsWith("[") Then
            sJSON = "{""devices"":" & sJSON & "}"
        End If

        If Not sJSON.StartsWith("{") Then
            hsWritelog("branelorMQTT Debug", "Omnilogic Telemetry Data " & sJSON)
            bValid = False
        End If
        If bValid Then
            Dim oOmnilogic As OmnilogicTelemetryData = ToClass(Of OmnilogicTelemetryData)(sJSON, Nothing)

            ' An empty Devices array makes Devices(0) throw, and nothing in this method catches
            ' it.
            oOmnilogicTelemetry = oOmnilogic.Devices(0)
            UpdateHouse(0)
        End If

    End Sub

    ''' <summary>
    ''' Walks every BOW of the stored telemetry and, for each reading or control, looks up its
    ''' feature by topic and passes the value to UpdateOmnilogicFeature. For a new topic the
    ''' value/label entries are built first so the feature is created with them. For an existing one
    ''' arrItems stays empty and only the value changes. Alerts gathered along the way become that
    ''' BOW's Alarms text. Any exception ends the whole pass, skipping later BOWs, and is logged.
    ''' </summary>
    Private Sub UpdateHouse(iHouse As Integer)
        Try

            If oOmnilogicTelemetry Is Nothing Then
                Exit Sub
            End If

            Dim oHouse As OmnilogicTelemetry = oOmnilogicTelemetry

            Dim sCommand As String = ""
            Dim sControl As String = ""
            Dim sTopic As String = ""
            Dim sStatus As String = ""

            Dim arrItems As New List(Of VGPItem)
            Dim arrAlarmItems As New List(Of VGPItem)
            Dim sPayload As String = ""
            Dim oldPayload As String = ""
            Dim sUnit_of_Temperature As String


            Dim iAlertRef As Integer = -1

            ' Any unit other than UNITS_FAHRENHEIT is shown as Celsius; this suffix is used only
            ' for the heater set point labels.
            If oHouse.Unit_of_Temperature <> "UNITS_FAHRENHEIT" Then
                sUnit_of_Temperature = Chr(176) & "C"
            Else
                sUnit_of_Temperature = Chr(176) & "F"
            End If

            Dim iaStartBow As Integer = 0
            Dim iaEndBow As Integer = oOmnilogicTelemetry.Bows.Length - 1

            For iaBow As Integer = iaStartBow To iaEndBow
                ' Reset per BOW, so each BOW's alert text holds only alerts gathered for it.
                newAlertList = New List(Of String)()


                ' Spaces in the backyard name become underscores, the BOW name is used as is, and
                ' a colon comes before the control, as in "Omnilogic/Back_Yard/Pool:".
                ' SendOmnilogicCommand parses this same layout.
                Dim sBaseTopic As String = "Omnilogic/" & oHouse.BackyardName.Replace(" ", "_") & "/" & oHouse.Bows(iaBow).Name & ":"

                sControl = "Alarms"
                sTopic = sBaseTopic & sControl
                sStatus = ""
                sCommand = ""
                arrItems.Clear()

                Dim oMQTT8 = New MqttReport
                ' On a miss, a dictionary's TryGetValue sets the out reference to Nothing, which
                ' is what makes UpdateOmnilogicFeature create the feature; each block allocates a
                ' report only to have it overwritten by the lookup.
                If Not MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT8) Then

                    ' A new Alarms feature is a number from 1 to 99999 and starts with an empty
                    ' old payload, so any alerts in this pass are written.
                    UpdateOmnilogicFeature(oMQTT8, {"alarm.png"}, sTopic, sCommand, StatusTypes.Number, sStatus, arrItems, 1, 99999)
                    oldPayload = ""

                Else
                    ' For an existing Alarms feature the last text is read back from the feature's
                    ' TargetValue property, for the comparison at the end of the BOW.
                    oldPayload = hs.GetPropertyByRef(oMQTT8.Ref, EProperty.TargetValue)
                End If

                ' Reading the Ref here relies on UpdateOmnilogicFeature having just added a
                ' missing topic through MQTTReceiveDictionaryAdd.
                iAlertRef = MQTTReceiveDictionary(sTopic).Ref

                sControl = "AirTemperature"
                sTopic = sBaseTopic & sControl
                sStatus = ""
                ' Air temperature belongs to the backyard, so each BOW gets its own copy of it,
                ' and the backyard's alarms are added to every BOW's alert list.
                sCommand = oOmnilogicTelemetry.AirTemp
                arrItems.Clear()

                Dim oMQTT9 = New MqttReport
                MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT9)

                UpdateOmnilogicFeature(oMQTT9, {"Thermometer-10.png"}, sTopic, sCommand, StatusTypes.Number, sStatus, arrItems, -50, 150)
                EvaluateAlarm(oHouse.Alarms)

                sControl = "WaterTemperature"
                sTopic = sBaseTopic & sControl
                sStatus = ""
                sCommand = oOmnilogicTelemetry.Bows(iaBow).WaterTemp
                arrItems.Clear()

                Dim oMQTT = New MqttReport
                MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT)

                UpdateOmnilogicFeature(oMQTT, {"Thermometer-90.png"}, sTopic, sCommand, StatusTypes.Number, sStatus, arrItems, -50, 150)


                ' Each heater gets an on/off button and a set point list, both keyed by the
                ' heater's name in the topic.
                Dim iaStartHeater As Integer = 0 ' Test all heaters using same loop
                Dim iaEndHeater As Integer = oHouse.Bows(iaBow).Heaters.Length - 1 ' Test all heaters using same loop

                For iaHeater As Integer = iaStartHeater To iaEndHeater

                    sControl = "HeaterState-" & oOmnilogicTelemetry.Bows(iaBow).Heaters(iaHeater).Name
                    sTopic = sBaseTopic & sControl
                    ' The status topic is the feature topic with ":" turned into "/", for example
                    ' "Omnilogic/Back_Yard/Pool/HeaterState-Gas"; controls get one, while plain
                    ' readings leave it empty.
                    sStatus = sTopic.Replace(":", "/")
                    sCommand = oOmnilogicTelemetry.Bows(iaBow).Heaters(iaHeater).HeaterState
                    arrItems.Clear()

                    Dim oMQTT2 = New MqttReport

                    If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT2) Then
                        ' Off and On map to values 0 and 1, which fit the zero/nonzero rule in
                        ' SendOmnilogicCommand.
                        Dim ba() As String = {"Off", "On"}
                        Dim index As Integer = 0
                        For Each s1 As String In ba
                            Dim item1 As New VGPItem With {
                        .MQTTKey = index.ToString,
                        .HSValue = index,
                        .HSControl = s1,
                        .HSStatus = s1
                    }
                            arrItems.Add(item1)
                            index += 1
                        Next
                    End If

                    UpdateOmnilogicFeature(oMQTT2, {"auto-mode.png"}, sTopic, sCommand, StatusTypes.Button, sStatus, arrItems, -50, 150)


                    sControl = "HeaterTemperature-" & oOmnilogicTelemetry.Bows(iaBow).Heaters(iaHeater).Name
                    sTopic = sBaseTopic & sControl
                    sStatus = sTopic.Replace(":", "/")
                    sCommand = oOmnilogicTelemetry.Bows(iaBow).Heaters(iaHeater).Operation.VirtualHeater.Current_Set_Point
                    arrItems.Clear()

                    Dim oMQTT3 = New MqttReport
                    If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT3) Then

                        ' The list covers the settable range inclusively: minimum 65 and maximum
                        ' 104 give 40 entries, 65 to 104, labelled like "65°F". The range is read
                        ' only when the feature is first created and is not rebuilt if the
                        ' heater's limits change.
                        Dim iMinTemp As Integer = CInt(oHouse.Bows(iaBow).Heaters(iaHeater).Operation.VirtualHeater.Min_Settable_Water_Temp)
                        Dim iMaxTemp As Integer = CInt(oHouse.Bows(iaBow).Heaters(iaHeater).Operation.VirtualHeater.Max_Settable_Water_Temp)

                        For index As Integer = iMinTemp To iMaxTemp
                            Dim item1 As New VGPItem With {
                        .MQTTKey = index.ToString,
                        .HSValue = index,
                        .HSControl = index.ToString & sUnit_of_Temperature,
                        .HSStatus = index.ToString & sUnit_of_Temperature
                    }
                            arrItems.Add(item1)
                        Next
                    End If

                    UpdateOmnilogicFeature(oMQTT3, {"Thermometer-30.png"}, sTopic, sCommand, StatusTypes.List, sStatus, arrItems, -50, 150)
                    EvaluateAlarm(oHouse.Bows(iaBow).Heaters(iaHeater).Alarms)

                Next iaHeater


                ' Single Relay or Not Capable of Variable Speed filter pump
                sControl = "FilterPumpState"
                sTopic = sBaseTopic & sControl
                sStatus = sTopic.Replace(":", "/")
                ' The filter on/off button shows the BOW's FilterState; its speed follows as a 0
                ' to 100 number.
                sCommand = oOmnilogicTelemetry.Bows(iaBow).Filter.FilterState
                arrItems.Clear()

                Dim oMQTT5 = New MqttReport
                If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT5) Then
                    Dim ba() As String = {"Off", "On"}
                    Dim index As Integer = 0
                    For Each s1 As String In ba
                        Dim item1 As New VGPItem With {
                        .MQTTKey = index.ToString,
                        .HSValue = index,
                        .HSControl = s1,
                        .HSStatus = s1
                    }
                        arrItems.Add(item1)
                        index += 1
                    Next
                End If

                UpdateOmnilogicFeature(oMQTT5, {"off.png", "power.png"}, sTopic, sCommand, StatusTypes.Button, sStatus, arrItems, -50, 150)

                sControl = "FilterPumpSpeed"
                sTopic = sBaseTopic & sControl
                sStatus = sTopic.Replace(":", "/")
                sCommand = oOmnilogicTelemetry.Bows(iaBow).Filter.FilterSpeed
                arrItems.Clear()

                Dim oMQTT4 = New MqttReport
                MqttAppModule.MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT4)
                UpdateOmnilogicFeature(oMQTT4, {"refresh.png"}, sTopic, sCommand, StatusTypes.Number, sStatus, arrItems, 0, 100)
                EvaluateAlarm(oHouse.Bows(iaBow).Filter.Alarms)

                ' The spillover feature exists only for BOWs whose Supports_Spillover is "yes",
                ' and its value is always sent as empty text.
                If oHouse.Bows(iaBow).Supports_Spillover = "yes" Then
                    sControl = "SpilloverSpeed"
                    sTopic = sBaseTopic & sControl
                    sStatus = sTopic.Replace(":", "/")
                    sCommand = ""
                    arrItems.Clear()

                    Dim oMQTTSpillover = New MqttReport
                    MqttAppModule.MQTTReceiveDictionary.TryGetValue(sTopic, oMQTTSpillover)
                    UpdateOmnilogicFeature(oMQTTSpillover, {"refresh.png"}, sTopic, sCommand, StatusTypes.Number, sStatus, arrItems, 0, 100)
                End If

                sControl = "FlowMeter"
                sTopic = sBaseTopic & sControl
                sStatus = ""
                ' The Flow reading is shown as an Off/On list with pump icons rather than as a
                ' number.
                sCommand = oOmnilogicTelemetry.Bows(iaBow).Flow
                arrItems.Clear()

                Dim oMQTTFlowMeter = New MqttReport
                If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sTopic, oMQTTFlowMeter) Then

                    Dim ba() As String = {"Off", "On"}
                    Dim index As Integer = 0
                    For Each s1 As String In ba
                        Dim item1 As New VGPItem With {
                        .MQTTKey = index.ToString,
                        .HSValue = index,
                        .HSControl = s1,
                        .HSStatus = s1
                        }
                        arrItems.Add(item1)
                        index += 1
                    Next

                End If

                UpdateOmnilogicFeature(oMQTTFlowMeter, {"pump-off.png", "pump-on.png"}, sTopic, sCommand, StatusTypes.List, sStatus, arrItems, -50, 150)


                ' Each relay gets an Off/On list under its name, and its alarms join the BOW's
                ' alert list.
                For iaRelay As Integer = 0 To oHouse.Bows(iaBow).Relays.Length - 1

                    sControl = "Relay-" & oHouse.Bows(iaBow).Relays(iaRelay).Name
                    sTopic = sBaseTopic & sControl
                    sStatus = sTopic.Replace(":", "/")
                    sCommand = oOmnilogicTelemetry.Bows(iaBow).Relays(iaRelay).RelayState
                    arrItems.Clear()

                    Dim oMQTT6 = New MqttReport
                    If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT6) Then
                        Dim ba() As String = {"Off", "On"}
                        Dim index As Integer = 0
                        For Each s1 As String In ba
                            Dim item1 As New VGPItem With {
                        .MQTTKey = index.ToString,
                        .HSValue = index,
                        .HSControl = s1,
                        .HSStatus = s1
                        }
                            arrItems.Add(item1)
                            index += 1
                        Next
                    End If

                    UpdateOmnilogicFeature(oMQTT6, {"off.gif", "on.gif"}, sTopic, sCommand, StatusTypes.List, sStatus, arrItems, -50, 150)
                    EvaluateAlarm(oHouse.Bows(iaBow).Relays(iaRelay).Alarms)

                Next iaRelay


                ' Pumps have their own Try, so a failure among them is logged and the rest of the
                ' BOW still updates; a BOW whose Pumps is not an array is skipped.
                Try
                    If IsArray(oHouse.Bows(iaBow).Pumps) Then
                        For iaPump As Integer = 0 To oHouse.Bows(iaBow).Pumps.Length - 1

                            sControl = "PumpState-" & oHouse.Bows(iaBow).Pumps(iaPump).Name
                            sCommand = oOmnilogicTelemetry.Bows(iaBow).Pumps(iaPump).PumpState
                            sTopic = sBaseTopic & sControl
                            sStatus = sTopic.Replace(":", "/")

                            Dim oMQTT6 = New MqttReport
                            If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT6) Then
                                arrItems.Clear()
                                sCommand = oOmnilogicTelemetry.Bows(iaBow).Pumps(iaPump).PumpState
                                Dim ba() As String = {"Off", "On"}
                                Dim index As Integer = 0
                                For Each s1 As String In ba
                                    Dim item1 As New VGPItem With {
                            .MQTTKey = index.ToString,
                            .HSValue = index,
                            .HSControl = s1,
                            .HSStatus = s1
                            }
                                    arrItems.Add(item1)
                                    index += 1
                                Next
                            End If

                            UpdateOmnilogicFeature(oMQTT6, {"off.gif", "on.gif"}, sTopic, sCommand, StatusTypes.List, sStatus, arrItems, -50, 150)

                            sControl = "PumpSpeed-" & oHouse.Bows(iaBow).Pumps(iaPump).Name
                            sCommand = oOmnilogicTelemetry.Bows(iaBow).Pumps(iaPump).PumpSpeed
                            sTopic = sBaseTopic & sControl
                            sStatus = sTopic.Replace(":", "/")
                            arrItems.Clear()

                            Dim oMQTTPumpSpeed = New MqttReport
                            MqttAppModule.MQTTReceiveDictionary.TryGetValue(sTopic, oMQTTPumpSpeed)
                            UpdateOmnilogicFeature(oMQTTPumpSpeed, {"refresh.png"}, sTopic, sCommand, StatusTypes.Number, sStatus, arrItems, 0, 100)

                        Next iaPump
                    End If
                Catch ex As Exception
                    hsWritelogEx("branelorMQTT Debug", "Omnilogic PumpState Creation", ex)
                End Try

                sControl = "ChlorinationEnable"
                sTopic = sBaseTopic & sControl
                sStatus = sTopic.Replace(":", "/")
                ' The chlorinator's Enable field is shown as a Disable/Enable button with values 0
                ' and 1.
                sCommand = oOmnilogicTelemetry.Bows(iaBow).Chlorinator.Enable
                arrItems.Clear()

                Dim oMQTT10 = New MqttReport
                If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT10) Then
                    Dim ba() As String = {"Disable", "Enable"}
                    Dim index As Integer = 0
                    For Each s1 As String In ba
                        Dim item1 As New VGPItem With {
                        .MQTTKey = index.ToString,
                        .HSValue = index,
                        .HSControl = s1,
                        .HSStatus = s1
                    }
                        arrItems.Add(item1)
                        index += 1
                    Next
                End If

                UpdateOmnilogicFeature(oMQTT10, {"yellow.png"}, sTopic, sCommand, StatusTypes.Button, sStatus, arrItems, -50, 150)

                sControl = "ChlorinationTimedPercent"
                sTopic = sBaseTopic & sControl
                sStatus = ""
                sCommand = oOmnilogicTelemetry.Bows(iaBow).Chlorinator.Timed_Percent
                ' Non-numeric readings are replaced with "0" so the number feature always receives
                ' a number; the salt, pH and ORP readings below do the same.
                If Not IsNumeric(sCommand) Then
                    sCommand = "0"
                End If
                arrItems.Clear()

                Dim oMQTTTimedPercent = New MqttReport
                MQTTReceiveDictionary.TryGetValue(sTopic, oMQTTTimedPercent)

                UpdateOmnilogicFeature(oMQTTTimedPercent, {"yellow.png"}, sTopic, sCommand, StatusTypes.Number, sStatus, arrItems, 0, 100)

                sControl = "ChlorinationAvgSaltLevel"
                sTopic = sBaseTopic & sControl
                sStatus = ""
                sCommand = oOmnilogicTelemetry.Bows(iaBow).Chlorinator.AvgSaltLevel
                If Not IsNumeric(sCommand) Then
                    sCommand = "0"
                End If
                arrItems.Clear()

                Dim oMQTTAvgSaltLevel = New MqttReport
                MQTTReceiveDictionary.TryGetValue(sTopic, oMQTTAvgSaltLevel)

                ' Average salt gets a 0 to 5000 range, and its topic contains "salt", so
                ' UpdateOmnilogicFeature formats it as whole ppm.
                UpdateOmnilogicFeature(oMQTTAvgSaltLevel, {"yellow.png"}, sTopic, sCommand, StatusTypes.Number, sStatus, arrItems, 0, 5000)

                sControl = "ChlorinationInstantSaltLevel"
                sTopic = sBaseTopic & sControl
                sStatus = ""
                sCommand = oOmnilogicTelemetry.Bows(iaBow).Chlorinator.InstantSaltLevel
                If Not IsNumeric(sCommand) Then
                    sCommand = "0"
                End If
                arrItems.Clear()

                Dim oMQTTInstantSaltLevel = New MqttReport
                MQTTReceiveDictionary.TryGetValue(sTopic, oMQTTInstantSaltLevel)

                UpdateOmnilogicFeature(oMQTTInstantSaltLevel, {"yellow.png"}, sTopic, sCommand, StatusTypes.Number, sStatus, arrItems, -50, 150)

                sControl = "CholorinationOperatingMode"
                sTopic = sBaseTopic & sControl
                sStatus = ""
                sCommand = oOmnilogicTelemetry.Bows(iaBow).Chlorinator.OperatingMode
                arrItems.Clear()

                Dim oMQTTOperatingMode = New MqttReport
                MQTTReceiveDictionary.TryGetValue(sTopic, oMQTTOperatingMode)

                UpdateOmnilogicFeature(oMQTTOperatingMode, {"yellow.png"}, sTopic, sCommand, StatusTypes.Number, sStatus, arrItems, -50, 150)
                EvaluateAlarm(oHouse.Bows(iaBow).Chlorinator.Alarms)


                sControl = "ph"
                sTopic = sBaseTopic & sControl
                sStatus = ""
                sCommand = oOmnilogicTelemetry.Bows(iaBow).Csad.Ph
                If Not IsNumeric(sCommand) Then
                    sCommand = "0"
                End If
                arrItems.Clear()

                Dim oMQTTph = New MqttReport
                MQTTReceiveDictionary.TryGetValue(sTopic, oMQTTph)

                ' pH uses a 0 to 14 range, and its topic contains "ph", so it is shown with two
                ' decimals.
                UpdateOmnilogicFeature(oMQTTph, {"green.png"}, sTopic, sCommand, StatusTypes.Number, sStatus, arrItems, 0, 14)

                sControl = "orp"
                sTopic = sBaseTopic & sControl
                sStatus = ""
                sCommand = oOmnilogicTelemetry.Bows(iaBow).Csad.Orp
                If Not IsNumeric(sCommand) Then
                    sCommand = "0"
                End If
                arrItems.Clear()

                Dim oMQTTorp = New MqttReport
                MQTTReceiveDictionary.TryGetValue(sTopic, oMQTTorp)

                UpdateOmnilogicFeature(oMQTTorp, {"green.png"}, sTopic, sCommand, StatusTypes.Number, sStatus, arrItems, 0, 1000)

                EvaluateAlarm(oHouse.Bows(iaBow).Csad.Alarms)


                If IsArray(oHouse.Bows(iaBow).Lights) Then
                    ' The request arrays grow to hold every light up to this BOW. They are
                    ' indexed by LightSlot, so each BOW has its own range.
                    Dim iLightSlots As Integer = LightSlot(iaBow, oHouse.Bows(iaBow).Lights.Length)
                    ' The arrays only grow, and ReDim Preserve keeps earlier slots, so values
                    ' stored for earlier BOWs survive. BOW 0 with 3 lights and BOW 1 with 2 give
                    ' LightSlot(1, 2) = 5 slots, indexes 0 to 4.
                    If sRequestedLightShow Is Nothing OrElse sRequestedLightShow.Length < iLightSlots Then
                        ReDim Preserve sRequestedLightShow(iLightSlots - 1)
                        ReDim Preserve sRequestedLightBrightness(iLightSlots - 1)
                        ReDim Preserve sRequestedLightSpeed(iLightSlots - 1)
                    End If
                    For iaLights As Integer = 0 To oHouse.Bows(iaBow).Lights.Length - 1

                        sControl = "LightsState-" & oHouse.Bows(iaBow).Lights(iaLights).Name
                        sCommand = oOmnilogicTelemetry.Bows(iaBow).Lights(iaLights).LightState
                        sTopic = sBaseTopic & sControl
                        sStatus = sTopic.Replace(":", "/")
                        arrItems.Clear()

                        Dim oMQTTLightState = New MqttReport
                        If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sTopic, oMQTTLightState) Then
                            Dim ba() As String = {"Off", "On"}
                            For index As Integer = 0 To ba.Length - 1
                                Dim item1 As New VGPItem With {
                            .MQTTKey = index.ToString,
                            .HSValue = index,
                            .HSControl = ba(index),
                            .HSStatus = ba(index)
                        }
                                arrItems.Add(item1)
                            Next
                        End If

                        ' Only the first two of the five icons are used, one per Off/On entry; the
                        ' rest would apply only to a longer list.
                        UpdateOmnilogicFeature(oMQTTLightState, {"off.gif", "on.gif", "dim-20.gif", "dim-50.gif", "dim-80.gif"}, sTopic, sCommand, StatusTypes.Button, sStatus, arrItems, 0, 10)

                        sControl = "LightsLightShow-" & oHouse.Bows(iaBow).Lights(iaLights).Name
                        sCommand = oOmnilogicTelemetry.Bows(iaBow).Lights(iaLights).CurrentShow
                        ' The reported show is stored on every pass, so a later speed or
                        ' brightness command resends the show actually running.
                        sRequestedLightShow(LightSlot(iaBow, iaLights)) = sCommand
                        sTopic = sBaseTopic & sControl
                        sStatus = sTopic.Replace(":", "/")

                        arrItems.Clear()

                        Dim oMQTT7 = New MqttReport
                        If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT7) Then
                            ' List position becomes the value, so entry 0 is sent as show 0 and
                            ' the order has to follow the show numbers the controller uses. Two
                            ' labels begin with a tab character. The list is applied only when the
                            ' feature is first created.
                            Dim ba() As String = {
                                        "Show-Voodoo Lounge",
                                        "Fixed-Deep Blue Sea",
                                        "Fixed-Royal Blue",
                                        "Fixed-Afternoon Skies",
                                        "Fixed-Aqua Green",
                                        "Fixed-Emerald",
                                        "Fixed-Cloud White",
                                        "Fixed-Warm Red",
                                        "Fixed-Flamingo",
                                        "Fixed-Vivid Violet",
                                        "Fixed-Sangria",
                                        "Show-Twilight",
                                        "Show-Tranquility",
                                        "Show-Gemstone",
                                        "Show-USA",
                                        "Show-Mardi Gras",
                                        "Show-Cool Cabaret",
                                        "YELLOW",
                                        vbTab & "ORANGE",
                                        "GOLD",
                                        vbTab & "MINT",
                                        "TEAL",
                                        "BURNT_ORANGE",
                                        "PURE_WHITE",
                                        "CRISP_WHITE",
                                        "WARM_WHITE",
                                        "BRIGHT_YELLOW"}

                            Dim index As Integer = 0
                            For Each s1 As String In ba
                                Dim item1 As New VGPItem With {
                            .MQTTKey = index.ToString,
                            .HSValue = index,
                            .HSControl = s1,
                            .HSStatus = s1
                        }
                                arrItems.Add(item1)
                                index += 1
                            Next

                        End If

                        UpdateOmnilogicFeature(oMQTT7, {"custom-color.png"}, sTopic, sCommand, StatusTypes.List, sStatus, arrItems, 0, 10000)

                        ' Brightness and speed features, and the stored values that V2 requests
                        ' reuse, exist only for lights whose V2 is "yes".
                        If oOmnilogicTelemetry.Bows(iaBow).Lights(iaLights).V2 = "yes" Then

                            sControl = "LightsBrightness-" & oHouse.Bows(iaBow).Lights(iaLights).Name
                            sCommand = oOmnilogicTelemetry.Bows(iaBow).Lights(iaLights).Brightness
                            sRequestedLightBrightness(LightSlot(iaBow, iaLights)) = sCommand
                            sTopic = sBaseTopic & sControl
                            sStatus = sTopic.Replace(":", "/")

                            arrItems.Clear()

                            Dim oMQTTBrightness = New MqttReport
                            If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sTopic, oMQTTBrightness) Then
                                ' Brightness values 0 to 4 are labelled 20% to 100%, and each has
                                ' its own icon because the counts match.
                                Dim ba() As String = {
                            "20%",
                            "40%",
                            "60%",
                            "80%",
                            "100%"
                        }


                                For index As Integer = 0 To ba.Length - 1
                                    Dim item1 As New VGPItem With {
                                .MQTTKey = index.ToString,
                                .HSValue = index,
                                .HSControl = ba(index),
                                .HSStatus = ba(index)
                            }
                                    arrItems.Add(item1)
                                Next

                            End If

                            UpdateOmnilogicFeature(oMQTTBrightness, {"luminance-00.png",
                                                            "luminance-25.png",
                                                            "luminance-50.png",
                                                            "luminance-75.png",
                                                            "luminance-100.png"
                                                            }, sTopic, sCommand, StatusTypes.Button, sStatus, arrItems, 0, 10)

                            sControl = "LightsSpeed-" & oHouse.Bows(iaBow).Lights(iaLights).Name
                            sCommand = oOmnilogicTelemetry.Bows(iaBow).Lights(iaLights).Speed
                            sRequestedLightSpeed(LightSlot(iaBow, iaLights)) = sCommand
                            sTopic = sBaseTopic & sControl
                            sStatus = sTopic.Replace(":", "/")

                            arrItems.Clear()

                            Dim oMQTTSpeed = New MqttReport
                            If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sTopic, oMQTTSpeed) Then
                                ' Speed values 0 to 8 are labelled 1/16x to 16x, all sharing the
                                ' one fan icon.
                                Dim ba() As String = {
                                        "1/16x",
                                        "1/8x",
                                        "1/4x",
                                        "1/2x",
                                        "1x",
                                        "2x",
                                        "4x",
                                        "8x",
                                        "16x"}

                                For index As Integer = 0 To ba.Length - 1
                                    Dim item1 As New VGPItem With {
                                        .MQTTKey = index.ToString,
                                        .HSValue = index,
                                        .HSControl = ba(index),
                                        .HSStatus = ba(index)
                                    }
                                    arrItems.Add(item1)
                                Next


                            End If

                            UpdateOmnilogicFeature(oMQTTSpeed, {"fan-on.png"}, sTopic, sCommand, StatusTypes.List, sStatus, arrItems, 0, 10)


                        End If
                        ' Alarms are gathered for every light, V2 or not.
                        EvaluateAlarm(oHouse.Bows(iaBow).Lights(iaLights).Alarms)

                    Next iaLights

                End If

                ' Groups become one Theme button whose values are 0 for None, then each group's
                ' system id.
                If oHouse.Bows(iaBow).Groups IsNot Nothing Then

                    Dim themeList As New List(Of Integer)
                    themeList.Add(0)

                    Dim currentThemeIndex As Integer = 0
                    Try
                        For Each oGroup As OmnilogicGroups In oHouse.Bows(iaBow).Groups
                            themeList.Add(CInt(oGroup.SystemId))
                            ' When several groups are on, the last one in the list becomes the
                            ' current theme.
                            If CDbl(oGroup.GroupState) <> 0 Then

                                currentThemeIndex = CInt(oGroup.SystemId)

                            End If
                        Next
                    Catch ex As Exception
                        hsWritelogEx("branelorMQTT Debug", "UpdateHouse GroupThemeArray", ex)
                    End Try

                    sCommand = currentThemeIndex.ToString
                    sControl = "Theme"
                    sTopic = sBaseTopic & sControl
                    sStatus = sTopic.Replace(":", "/")

                    Dim mqtt = New MqttReport
                    If MQTTReceiveDictionary.TryGetValue(sTopic, mqtt) Then
                        ' An existing feature's entries are rebuilt through ListType when their
                        ' count minus the None entry differs from the number of groups, for
                        ' example after a group is added.
                        If mqtt.GetVGP.Count - 1 <> oHouse.Bows(iaBow).Groups.Count Then
                            ListType(mqtt.Ref, True, GetThemeList(oHouse, themeList), mqtt)
                        End If
                    Else
                        Dim d = GetThemeList(oHouse, themeList)

                        arrItems.Clear()
                        For Each v In d.Values
                            arrItems.Add(v)
                        Next
                    End If

                    ' For an existing feature mqtt is set, so only the value is sent; for a new
                    ' one arrItems carries the theme entries used to create it.
                    UpdateOmnilogicFeature(mqtt, {"Scene-Released.png"}, sTopic, sCommand, StatusTypes.Button, sStatus, arrItems, 0, 10000)

                End If

                sCommand = ""
                ' Alerts are joined with "|" in the order gathered; a BOW with no alerts gets
                ' empty text.
                If newAlertList.Count > 0 Then
                    Dim sb As New StringBuilder
                    Dim b As Boolean = True
                    For Each sAlert As String In newAlertList
                        If Not b Then
                            sb.Append("|")
                        Else
                            b = False
                        End If
                        sb.Append(sAlert)
                    Next

                    sCommand = sb.ToString
                    sb = Nothing
                End If
                ' Only changed text updates the feature: the string is set and the numeric value
                ' goes up by one, so the value counts changes of alert text.
                If sCommand <> oldPayload Then
                    hs.UpdateFeatureValueStringByRef(iAlertRef, sCommand)
                    hs.UpdateFeatureValueByRef(iAlertRef, hs.GetPropertyByRef(iAlertRef, EProperty.Value) + 1)
                End If

            Next iaBow

        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "UpdateHouse", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds entries keyed by each id's text. Id 0 is labelled None; other ids take the name of
    ''' the backyard theme with the same system id, or the id as text when no theme matches. A
    ''' repeated id makes Add throw, which UpdateHouse's outer handler logs.
    ''' </summary>
    Private Function GetThemeList(oHouse As OmnilogicTelemetry, themeList As List(Of Integer)) As Dictionary(Of String, VGPItem)
        GetThemeList = New Dictionary(Of String, VGPItem)

        For Each n As Integer In themeList
            Dim s As String
            If n = 0 Then
                s = "None"
            Else

                s = n.ToString
                For Each oGroup As OmnilogicThemes In oHouse.Themes
                    If CDbl(oGroup.SystemId) = n Then
                        s = oGroup.Name
                        Exit For
                    End If
                Next
            End If

            GetThemeList.Add(n.ToString, New VGPItem With {
                        .MQTTKey = n.ToString,
                        .HSValue = n,
                        .HSControl = s,
                        .HSStatus = s
            })

        Next
    End Function

    ''' <summary>
    ''' Adds each alarm as "BowID-EquipmentID Message:Comment" to newAlertList and skips text
    ''' already there, so the same alarm reported through several equipment lists appears once; a
    ''' value that is not an array is ignored.
    ''' </summary>
    Private Sub EvaluateAlarm(alarmArray() As OmnilogicAlarms)
        If IsArray(alarmArray) Then

            For Each oAlarm As OmnilogicAlarms In alarmArray
                Dim sAlert As String = oAlarm.BowID.ToString & "-" & oAlarm.EquipmentID.ToString & " " & oAlarm.Message & ":" & oAlarm.Comment
                If Not newAlertList.Contains(sAlert) Then
                    newAlertList.Add(sAlert)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Creates the feature the first time a topic is seen, then records the new payload in every
    ''' case. A non-Nothing oMQTT skips creation entirely, so the icons, list and ranges passed for
    ''' an existing feature are ignored. minRange and maxRange matter only for Slider and Number
    ''' types, or when no list is given.
    ''' </summary>
    Private Sub UpdateOmnilogicFeature(oMQTT As MqttReport, arrIcon() As String, sTopic As String, sPayload As String, sType As StatusTypes,
        sPubTopic As String, Optional vspList As List(Of VGPItem) = Nothing, Optional minRange As Integer = -50, Optional maxRange As Integer = 150)

        If oMQTT IsNot Nothing Then
            GoTo UpdateValue
        End If

        oMQTT = New MqttReport


        With oMQTT
            .Init()

            .StatusType = sType
            .Source = sTopic
            .Topic = sPubTopic
            If vspList IsNot Nothing Then
                .VgpMax = vspList.Count
                For Each vsp As VGPItem In vspList
                    .AddVGP(vsp)
                Next
            End If
            .Template = ""
            .Accept = True
            .PluginDevice = 1

            ' The report is added under sTopic before its Ref is assigned; the entry holds the
            ' same object, so it sees the Ref set on the next line.
            MqttAppModule.MQTTReceiveDictionaryAdd(sTopic, oMQTT)
            .Ref = hsCommon.InitNewSensor(sTopic, "")

            ' Each list entry gets a graphic tied to its value, using the icon at the same
            ' position, or the first icon once the array runs out; a 27-entry light show list with
            ' one icon uses custom-color.png throughout.
            If vspList IsNot Nothing Then
                Dim index As Integer = 0
                For Each vsp As VGPItem In vspList
                    Dim sIcon As String
                    If index < arrIcon.Length Then
                        sIcon = arrIcon(index)
                    Else
                        sIcon = arrIcon(0)
                    End If

                    ' A slider gets one graphic spanning the whole Integer range instead of one
                    ' per value.
                    If .StatusType = StatusTypes.Slider Then
                        MqttAppModule.hs.AddStatusGraphicToFeature(oMQTT.Ref, New StatusGraphic(sGraphicPath & sIcon, Integer.MinValue, Integer.MaxValue))
                    Else
                        MqttAppModule.hs.AddStatusGraphicToFeature(oMQTT.Ref, New StatusGraphic(sGraphicPath & sIcon, vsp.HSValue, vsp.HSStatus))
                    End If

                    index += 1
                Next
            Else
                MqttAppModule.hs.AddStatusGraphicToFeature(oMQTT.Ref, New StatusGraphic(sGraphicPath & arrIcon(0), minRange, maxRange))
            End If

            If sType = StatusTypes.Slider Then
                SliderType(oMQTT.Ref, .Topic <> "", oMQTT, CInt(maxRange), minRange)
            ElseIf sType = StatusTypes.Number Then
                NumberType(oMQTT.Ref, .Topic <> "", oMQTT, minRange, maxRange)

                Dim sSuffix As String = ""
                Dim decPlaces As Integer = 0

                ' The suffix is chosen by case-insensitive substring search over the full topic,
                ' and later matches override earlier ones: FilterPumpSpeed gets " %",
                ' ChlorinationAvgSaltLevel gets " ppm", WaterTemperature gets degrees. The
                ' backyard and BOW names are part of the topic and can match too.
                If InStr(sTopic, "temperature", CompareMethod.Text) > 0 OrElse InStr(sTopic, "set_point", CompareMethod.Text) > 0 Then
                    ' Here any unit text containing FAHREN selects Fahrenheit.
                    If oOmnilogicTelemetry.Unit_of_Temperature.Contains("FAHREN") Then
                        sSuffix = Chr(176) & "F"
                    Else
                        sSuffix = Chr(176) & "C"
                    End If
                End If
                If InStr(sTopic, "speed", CompareMethod.Text) > 0 Then
                    sSuffix = " %"
                End If
                If InStr(sTopic, "orp", CompareMethod.Text) > 0 Then
                    sSuffix = " mV"
                End If
                If InStr(sTopic, "ph", CompareMethod.Text) > 0 Then
                    decPlaces = 2
                    sSuffix = " pH"
                End If
                If InStr(sTopic, "salt", CompareMethod.Text) > 0 Then
                    decPlaces = 0
                    sSuffix = " ppm"
                End If
                If InStr(sTopic, "timed", CompareMethod.Text) > 0 Then
                    decPlaces = 0
                    sSuffix = " %"
                End If
                'Range Status Graphic
                Dim r As New ValueRange(minRange, maxRange) With {.Prefix = "", .Suffix = sSuffix, .DecimalPlaces = decPlaces}
                ' The range graphic spans minRange to maxRange with the first icon and formats the
                ' number with the chosen suffix and decimals, for example 0 to 14 with two
                ' decimals for pH.
                Dim range1 As New StatusGraphic(sGraphicPath & arrIcon(0), r) With {.IsRange = True, .TargetRange = r}

                MqttAppModule.hs.AddStatusGraphicToFeature(oMQTT.Ref, range1)

                ' The Alarms feature's range starts at 1, so value 0 gets its own graphic with an
                ' empty status.
                If InStr(sTopic, "alarm", CompareMethod.Text) > 0 Then
                    MqttAppModule.hs.AddStatusGraphicToFeature(oMQTT.Ref, New StatusGraphic(sGraphicPath & "alarmtest.png", 0, ""))
                End If
            End If

            Dim s1 As New TypeInfo
            s1.ApiType = EApiType.TimerPlugin + EApiType.Feature
            MqttAppModule.hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.Interface, s1)
        End With

UpdateValue:
        ' New and existing features both end here: the payload is stored, time-stamped and marked
        ' dirty before SetDeviceValueString pushes it.
        oMQTT.Payload = sPayload
        oMQTT.LastDate = Now
        oMQTT.IsDirty = True

        SetDeviceValueString(oMQTT)
    End Sub
    ''' <summary>
    ''' Queues the polling loop on the thread pool only when not disconnected and when user name,
    ''' password and a positive poll rate are all set; otherwise it returns without a log entry.
    ''' </summary>
    Public Sub StartOmnilogicThread()
        If gOmnilogicDisconnect Then Return
        If gOmnilogicPassword = "" OrElse gOmnilogicUsername = "" OrElse gOmnilogicPollrate <= 0 Then
            Exit Sub
        End If
        Threading.ThreadPool.QueueUserWorkItem(AddressOf OmnilogicThread)
    End Sub

    ''' <summary>
    ''' gOmnilogicThreadActive marks the loop's life for StopOmnilogicThread. Telemetry is requested
    ''' when iterations is 0. Each pass sleeps one hundredth of gOmnilogicPollrate and iterations
    ''' wraps at 100, so a request goes out about once per gOmnilogicPollrate milliseconds, and a
    ''' shutdown is noticed within one slice: 60000 gives 600 ms slices and one request a minute.
    ''' </summary>
    Private Sub OmnilogicThread()
        gOmnilogicThreadActive = True

        Try
            Dim iterations As Integer

            Do While bShutdown = False AndAlso gOmnilogicDisconnect = False AndAlso Not gShutdown
                ' After a command, the loop waits 20 seconds and resets the cycle so the next pass
                ' requests telemetry at once.
                If bAsychronouseTelemetryRequest Then
                    bAsychronouseTelemetryRequest = False
                    iterations = 0
                    System.Threading.Thread.Sleep(20000)
                End If
                If iterations = 0 Then
                    GetState()
                End If
                ' Sleep takes milliseconds; the division yields a Double that is converted to
                ' Integer.
                System.Threading.Thread.Sleep(gOmnilogicPollrate / 100)
                iterations = (iterations + 1) Mod 100
            Loop

            ' At plugin shutdown the object is left for OnShutdown, which also ends the script.
            If Not gShutdown Then oOmnilogic = Nothing

        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "Omnilogic thread exit on error", ex)
        End Try

        ' The flag is cleared whether the loop ended normally or through an exception, which lets
        ' StopOmnilogicThread return.
        gOmnilogicThreadActive = False
    End Sub

End Class
