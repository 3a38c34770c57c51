' Controls air-conditioning units through an external command-line tool and mirrors their state as
' HomeSeer features. Discovery runs the tool with the account credentials and parses its
' name=value output into one dictionary per unit. Those values fill parallel arrays of address,
' token, key, name, model and temperature scale, all indexed by the unit's discovery position, and
' each air conditioner then gets one feature per status field. A timer and SendMideaCommand both
' push requests onto a locked queue. A single thread-pool worker drains that queue, running a
' status query for a poll or a set command for a change, and passes the tool's reply back through
' CreateMideaFeatures.
Imports System.IO
Imports System.Text.RegularExpressions
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeer.PluginSdk.Devices

Public Class Midea

    Private MideaIPList As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Holds boxed strMideaCommand items. It is shared by the timer thread, SendMideaCommand
    ''' callers and the worker, so every access locks its SyncRoot.
    ''' </summary>
    Private oMideaCollection As New Queue
    ''' <summary>
    ''' Queued request. An empty Source means "poll every unit"; otherwise Source is a feature topic
    ''' key and Value is the new value to send for it.
    ''' </summary>
    Private Structure strMideaCommand
        Dim Source As String
        Dim Value As Double
    End Structure
    ''' <summary>
    ''' Signalled by each enqueue. Because it is an AutoResetEvent, a Set that arrives while the
    ''' worker is busy stays pending, so the worker's next WaitOne returns at once and no item is
    ''' left waiting.
    ''' </summary>
    Private oMideaQueueWaiting As New System.Threading.AutoResetEvent(False)
    Private bMideaActive As Boolean = False
    ''' <summary>
    ''' Its Elapsed handler only enqueues a poll request. The CLI calls themselves run on the worker
    ''' thread.
    ''' </summary>
    Private MideaTimer As System.Timers.Timer
    ''' <summary>
    ''' Set to True only while the worker is running a status query on every unit in a poll pass.
    ''' </summary>
    Private MideaPollBusy As Boolean = False
    ''' <summary>
    ''' Unit addresses by discovery position. An entry stays empty for a unit that is not an air
    ''' conditioner, and the array is Nothing until discovery has produced output.
    ''' </summary>
    Private mideaIPs() As String
    ''' <summary>
    ''' True for a unit whose status reports F=True; it switches the target and temperature features
    ''' to Fahrenheit.
    ''' </summary>
    Private mideaFahrenheit() As Boolean
    ''' <summary>
    ''' Web path prefix joined to every icon file name given to status graphics.
    ''' </summary>
    Const sGraphicPath As String = "/images/HomeSeer/status/"

    ''' <summary>
    ''' Executable name. ReadConsole puts gMideaFolder in front of it, so that folder must end with
    ''' a path separator.
    ''' </summary>
    Const MIDEAPATH As String = "midea-beautiful-air-cli.exe"
    Const MIDEAPATH2 As String = "C:\Users\homeuser\AppData\Local\Programs\Python\Python310\Scripts\"

    'midea-beautiful-air-cli discover  --account zzzzzz --password aaaaaaa --credentials
    'midea-beautiful-air-cli status --ip nnn.nnn.nnn.nnn --token xxxxx --key xxxxx
    'midea-beautiful-air-cli set --ip nnn.nnn.nnn.nnn --token xxxxx --key xxxxx --fan-speed yyyy
    'midea-beautiful-air-cli set --ip nnn.nnn.nnn.nnn --token xxxxx --key xxxxx --mode    activate number
    Dim mideaToken() As String
    ''' <summary>
    ''' mideaToken, mideaKey, mideaName and mideaModel run in parallel with mideaIPs. Element i
    ''' belongs to unit i, and its token and key go into every status and set call for that unit.
    ''' </summary>
    Dim mideaKey() As String
    Dim mideaName() As String
    Dim mideaModel() As String
    ''' <summary>
    ''' Status keys read from each unit's output, in the order features are built.
    ''' CreateMideaFeatures throws if any of them is missing from a block.
    ''' </summary>
    Dim arrStatusAC() As String = {"running", "mode", "target", "fan", "sleep", "eco", "purify", "indoor", "outdoor"}
    ''' <summary>
    ''' Matches arrStatusAC by position: status i is set through property i. The last two status
    ''' keys, indoor and outdoor, have no entry here, so they become read-only features.
    ''' </summary>
    Dim arrPropertiesAC() As String = {"running", "mode", "target-temperature", "fan-speed", "comfort-sleep", "eco-mode", "purifier"}
    Dim arrPropertiesD() As String = {"beep-prompt", "fan-speed", "ion-mode", "mode", "pump", "pump-switch-flag", "running", "sleep-mode", "target-humidity", "vertical-swing"}

    Public Sub New()
        ' Gives each array one placeholder slot so that index 0 can be read before discovery fills
        ' it.
        ReDim mideaToken(0)
        ReDim mideaKey(0)
        ReDim mideaModel(0)
        ReDim mideaName(0)
        mideaName(0) = "Unknown"
        mideaToken(0) = ""
        mideaKey(0) = ""
        mideaModel(0) = ""
        ' The timer is wired up before ActivateMidea runs, because StartMideaThread configures and
        ' enables this instance.
        MideaTimer = New System.Timers.Timer
        AddHandler MideaTimer.Elapsed, AddressOf MideaPoll
        ' Discovery runs synchronously here, so constructing the object waits for the CLI to
        ' finish.
        ActivateMidea()
    End Sub

    Public Sub ActivateMidea()
        ' Nothing happens without an account, a password and a positive poll rate. A rate of zero
        ' leaves both the timer and the worker stopped.
        If gMideaAccount <> "" AndAlso gMideaPassword <> "" AndAlso gMideaPollRate > 0 Then
            MideaDiscover()
            ' mideaIPs stays Nothing when discovery returned no output.
            If mideaIPs IsNot Nothing Then
                For Each sMidea As String In mideaIPs
                    If Not sMidea = "" Then
                        ' Starts the timer and worker once, and only when at least one unit got an
                        ' address. The Enabled check keeps a second call from queueing a second
                        ' worker.
                        If Not MideaTimer.Enabled Then
                            Call StartMideaThread()
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    Public Sub StartMideaThread()
        ' System.Timers.Timer takes milliseconds, so gMideaPollRate is read as a period in ms.
        MideaTimer.Interval = gMideaPollRate
        MideaTimer.AutoReset = True
        ' Enabled must be set before the worker is queued, because MideaCommand loops only while
        ' the timer is enabled and would otherwise exit at once.
        MideaTimer.Enabled = gMideaPollRate > 0
        System.Threading.ThreadPool.QueueUserWorkItem(Sub() MideaCommand())
    End Sub

    Private Function QuoteArg(sValue As String) As String
        If sValue Is Nothing Then sValue = ""
        ' Follows the Windows argument-quoting rule. Backslashes in front of a quote are doubled
        ' and the quote is escaped, so a\"b becomes a\\\"b.
        Dim sEscaped As String = System.Text.RegularExpressions.Regex.Replace(sValue, "(\\*)""", "$1$1\""")
        ' Trailing backslashes are doubled so the closing quote added next is not escaped. For
        ' example, C:\dir\ ends up as "C:\dir\\".
        sEscaped = System.Text.RegularExpressions.Regex.Replace(sEscaped, "(\\+)$", "$1$1")
        Return """" & sEscaped & """"
    End Function

    Public Sub MideaDiscover()
        'discover  --account --password --credentials
        'midea-beautiful-air-cli discover --account zzzzz@gmail.com --password aaaaaa --address ddd.ddd.ddd.ddd --debug --credentials
        Dim sReturn As String 'Return is a reserved word
        Dim iName As Integer
        Dim iOption As String

        ' With gMideaIP set, discovery is aimed at that one address instead of the whole network.
        If gMideaIP <> "" Then
            iOption = " --address " & QuoteArg(gMideaIP)
        Else
            iOption = ""
        End If

        ' --credentials makes the output include each unit's token and key, which every later
        ' status and set call needs.
        sReturn = ReadConsole(MIDEAPATH, "discover --account " & QuoteArg(gMideaAccount) & " --password " & QuoteArg(gMideaPassword) & iOption & " --credentials")
        ' The log gets the output with each unit's token and key masked.
        Dim sLogged As String = System.Text.RegularExpressions.Regex.Replace(sReturn, "(\b(token|key)\s*=\s*)\S+", "$1***")
        hsCommon.hsWritelog("branelorMQTT Debug", "Midea Discover " & sLogged)
        ' ReadConsole returns an empty string when the process could not be started or printed
        ' nothing, so this branch covers both cases.
        If sReturn = "" Then
            hsCommon.hsWritelog(PLUGIN_NAME, "Unable to get list of Midea thermostats from midea-beautiful-air-cli.exe")
        Else

            ' Returns one dictionary per header line in the output. For example, two units give
            ' two dictionaries.
            Dim aaStatusList() As Dictionary(Of String, String) = ParseStatus(sReturn)
            ' Resizes every parallel array to the unit count. ReDim Preserve also creates arrays
            ' that are still Nothing, and values at indexes that remain are kept.
            ReDim Preserve mideaIPs(aaStatusList.Length - 1)
            ReDim Preserve mideaFahrenheit(aaStatusList.Length - 1)
            ReDim Preserve mideaName(aaStatusList.Length - 1)
            ReDim Preserve mideaModel(aaStatusList.Length - 1)
            ReDim Preserve mideaKey(aaStatusList.Length - 1)
            ReDim Preserve mideaToken(aaStatusList.Length - 1)
            ' A key missing from a block leaves the earlier value at that index, which is the
            ' placeholder for index 0 on the first run.
            For iName = 0 To aaStatusList.Length - 1
                If aaStatusList(iName).ContainsKey("token") Then mideaToken(iName) = aaStatusList(iName).Item("token")
                If aaStatusList(iName).ContainsKey("key") Then mideaKey(iName) = aaStatusList(iName).Item("key")
                If aaStatusList(iName).ContainsKey("model") Then mideaModel(iName) = aaStatusList(iName).Item("model")
                If aaStatusList(iName).ContainsKey("name") Then mideaName(iName) = aaStatusList(iName).Item("name")
                ' A device that is not an air conditioner gets no features, and its mideaIPs entry
                ' stays empty. The devices after it are still set up.
                If mideaModel(iName) <> "Air conditioner" Then
                    hsCommon.hsWritelog(PLUGIN_NAME, "Midea equipment is " & mideaModel(iName) & ". Please provide this line to add this equipment. " & sLogged)
                    Continue For
                End If
                ' Sets mideaIPs(iName) from the block's addr and builds or refreshes all of the
                ' unit's features.
                CreateMideaFeatures(iName, aaStatusList(iName))
            Next
        End If
    End Sub

    Private Function ParseStatus(sReturn As String) As Dictionary(Of String, String)()

        Dim sLine, sName, sValue As String
        Dim oStatus() As Dictionary(Of String, String)
        Dim iStatus As Integer

        ' Removing carriage returns lets CRLF and LF output split the same way.
        sReturn = sReturn.Replace(Chr(13), "")
        Dim aStatus() As String = sReturn.Split(Chr(10))
        ' Starts at -1 so the first header line creates block 0. Name=value lines are expected
        ' only after a header.
        iStatus = -1
        ReDim oStatus(0)

        For Each sLine In aStatus
            If Not sLine.Trim = "" Then
                Dim aLine() As String = sLine.Split("=")
                ' A non-blank line without "=" is a header and opens a new block. Every later
                ' name=value line belongs to that block until the next header.
                If aLine.Length = 1 Then
                    iStatus = iStatus + 1
                    ReDim Preserve oStatus(iStatus)
                    oStatus(iStatus) = New Dictionary(Of String, String)
                Else
                    sName = aLine(0).Trim
                    sValue = aLine(1).Trim
                    ' Each name may appear only once per block, since Dictionary.Add throws on a
                    ' repeated key.
                    oStatus(iStatus).Add(sName, sValue)
                End If
            End If
        Next
        ' Always at least one element long, because of the initial ReDim oStatus(0).
        Return oStatus
    End Function
    Private Sub CreateMideaFeatures(iHouse As Integer, StatusList As Dictionary(Of String, String))
        Try
            Dim sStatus As String
            Dim sTopic As String = ""
            Dim sSource As String = ""
            Dim sPubTopic As String = ""
            Dim vspList As New List(Of VGPItem)
            Dim dicDimmerList As New List(Of VGPItem)

            Dim sReturn As String

            Dim oMQTT As MqttReport

            Dim SearchString As String
            SearchString = ""
            ' If the block has no addr, the address already stored for this unit is kept.
            If StatusList.TryGetValue("addr", SearchString) Then mideaIPs(iHouse) = SearchString
            SearchString = ""
            ' The first "=" assigns and the second compares, so the flag becomes True only when F
            ' is exactly "True". If F is missing, the earlier value stays, which is False after a
            ' resize.
            If StatusList.TryGetValue("F", SearchString) Then mideaFahrenheit(iHouse) = SearchString = "True"
            Dim iDevice As String = mideaIPs(iHouse)
            Dim iFolder As String
            iFolder = iDevice
            sSource = "Midea/" & iDevice & "/"
            ' The same index i selects the status key and its set property from the two arrays.
            For iHS As Integer = 0 To arrStatusAC.Length - 1
                sStatus = arrStatusAC(iHS)
                If iHS < arrPropertiesAC.Length Then
                    sPubTopic = sSource & arrPropertiesAC(iHS)
                Else
                    sPubTopic = ""
                End If
                ' A missing key throws KeyNotFoundException. The Catch below logs it, and the
                ' remaining statuses for this unit are skipped.
                sReturn = StatusList(sStatus)
                ' This key joins a unit to a status, such as the address plus ":running".
                ' FindHouse later parses it back to the unit index.
                sTopic = "Midea/" & iFolder & ":" & sStatus
                oMQTT = New MqttReport

                Select Case arrStatusAC(iHS)
                    Case "running"
                        ' The first time a topic is seen, its feature is built. On later passes
                        ' the existing report is reused and only its payload is refreshed.
                        If Not MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) Then
                            oMQTT = New MqttReport
                            oMQTT.Init()
                            oMQTT.Template = "$$VALUE:"
                            vspList.Clear()
                            Dim ValuePairs() As String = {"Off", "Running"}
                            Dim StatusPairs() As String = {"False", "True"}
                            For u As Integer = 0 To ValuePairs.Length - 1
                                Dim vItem As New VGPItem
                                vItem.MQTTKey = StatusPairs(u)
                                vItem.HSValue = u
                                vItem.HSControl = ValuePairs(u)
                                vItem.HSStatus = ValuePairs(u)
                                vspList.Add(vItem)
                            Next
                            ' Payload "False" maps to value 0 (Off) and "True" to 1 (Running).
                            ' Each value takes the icon at the same position.
                            UpdateMideaFeature(oMQTT, iHouse, {"stop.png", "replay.png"}, sTopic, sReturn, StatusTypes.Button, sPubTopic, vspList)
                        End If
                        ' This runs on every pass, both first creation and refresh, so the feature
                        ' always shows the latest value.
                        With oMQTT
                            .Payload = sReturn
                            .IsDirty = True
                            .LastDate = Now()
                        End With
                        SetDeviceValueString(oMQTT)
                    Case "mode"
                        If Not MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) Then
                            oMQTT = New MqttReport
                            oMQTT.Init()
                            oMQTT.Template = "$$VALUE:"
                            vspList.Clear()
                            ' Index 0, Off, exists only so positions match the tool's mode
                            ' numbers. The loop below starts at 1, so payloads "1" to "5" map to
                            ' Auto to Fan.
                            Dim ValuePairs() As String = {"Off", "Auto", "Cool", "Dry", "Heat", "Fan"}
                            For u As Integer = 1 To ValuePairs.Length - 1
                                Dim vItem As New VGPItem
                                vItem.MQTTKey = u.ToString
                                vItem.HSValue = u
                                vItem.HSControl = ValuePairs(u)
                                vItem.HSStatus = ValuePairs(u)
                                vspList.Add(vItem)
                            Next
                            ' Gives the same topic as arrPropertiesAC(1), so commands are sent as
                            ' --mode.
                            sPubTopic = sSource & "mode"
                            UpdateMideaFeature(oMQTT, iHouse, {"auto-mode.png"}, sTopic, sReturn, StatusTypes.Button, sPubTopic, vspList)
                        End If
                        With oMQTT
                            .Payload = sReturn
                            .IsDirty = True
                            .LastDate = Now()
                        End With
                        SetDeviceValueString(oMQTT)
                    Case "target"
                        If Not MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) Then
                            oMQTT = New MqttReport
                            oMQTT.Init()
                            oMQTT.Template = "$$VALUE:"
                            vspList.Clear()
                            Dim i As Integer = 10
                            Dim j As Integer = 32
                            ' The Celsius range of 10 to 32 becomes 50 to 90 °F (CInt(89.6) = 90),
                            ' which is 41 whole-degree entries.
                            If mideaFahrenheit(iHouse) Then
                                i = CInt(i * 1.8 + 32)
                                j = CInt(j * 1.8 + 32)
                                Dim oTransform As Transform = oMQTT.Transform
                                ' Incoming Celsius is shown in Fahrenheit with no decimals. For
                                ' example, payload 24 gives 24*1.8+32 = 75.2, shown as 75. The
                                ' transform is saved so it is used again after a restart.
                                oTransform.Expression = "ROUND($$PAYLOAD:*1.8+32,0)"
                                oMQTT.Transform = oTransform
                                Call Database.SaveTransform(sTopic, oTransform)
                                ' Outgoing values go back to Celsius. Choosing 75 gives
                                ' (75-32)/1.8 = 23.888, which rounds to 23.9 before the half-step
                                ' rounding in MideaCommand.
                                oMQTT.Template = "<<ROUND(($$VALUE:-32)/1.8,1)>>"
                                For u As Integer = i To j
                                    Dim vItem As New VGPItem
                                    vItem.MQTTKey = u.ToString
                                    vItem.HSValue = u
                                    vItem.HSControl = u.ToString & Chr(176) & "F"
                                    vItem.HSStatus = u.ToString & Chr(176) & "F"
                                    vspList.Add(vItem)
                                Next
                            Else
                                ' Celsius setpoints run in half steps: 10, 10.5 … 32, which is 45
                                ' entries, each valued at its own temperature.
                                For u As Double = i To j Step 0.5
                                    Dim vItem As New VGPItem
                                    vItem.MQTTKey = Math.Round(u, 1).ToString
                                    vItem.HSValue = u
                                    vItem.HSControl = Math.Round(u, 1).ToString & Chr(176) & "C"
                                    vItem.HSStatus = Math.Round(u, 1).ToString & Chr(176) & "C"
                                    vspList.Add(vItem)
                                Next
                            End If
                            ' All setpoints share the one icon, because UpdateMideaFeature repeats
                            ' the last icon when there are fewer icons than items.
                            UpdateMideaFeature(oMQTT, iHouse, {"Cool.png"}, sTopic, sReturn, StatusTypes.List, sPubTopic, vspList)
                        End If
                        With oMQTT
                            .Payload = sReturn
                            .IsDirty = True
                            .LastDate = Now()
                        End With
                        Call SetDeviceValueString(oMQTT)
                    Case "fan"
                        oMQTT = New MqttReport
                        If Not MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) Then
                            oMQTT = New MqttReport
                            oMQTT.Init()
                            oMQTT.Template = "$$VALUE:"
                            vspList.Clear()
                            ' The fan has no value list. It is a 0 to 100 slider with its own
                            ' graphics, and 102 stands for Auto.
                            UpdateMideaFeature(oMQTT, iHouse, {"fan-on.png", "fan-auto.png"}, sTopic, sReturn, StatusTypes.Slider, sPubTopic, vspList, 0, 100)
                            'if auto, the fan speed control should disappear
                            'if manual fan direction set speed to 102 and create control on fan speed control labeled "Auto"
                            Dim Status As New StatusControl(EControlType.Button)
                            Status.IsRange = False
                            Status.TargetValue = 102
                            Status.Label = "Auto"
                            Status.ControlUse = EControlUse.ThermFanAuto
                            ' This is added after UpdateMideaFeature has rewritten the control
                            ' uses to ThermFanOn, so this button keeps ThermFanAuto.
                            Call hs.AddStatusControlToFeature(oMQTT.Ref, Status)
                        Else
                            Dim sModeTopic As String = "Midea/" & iFolder & ":mode"
                            Dim oMQTTMode As New MqttReport
                            If MQTTReceiveDictionary.TryGetValue(sModeTopic, oMQTTMode) Then
                                Dim scCollection As StatusControlCollection = hs.GetStatusControlCollectionByRef(oMQTT.Ref)
                                ' Mode payloads 1 and 3 are Auto and Dry in the mode list. In
                                ' those modes the fan controls are removed, and in any other mode
                                ' they are rebuilt if absent.
                                If oMQTTMode.Payload = "1" OrElse oMQTTMode.Payload = "3" Then
                                    ' fan is automatic and need to remove the Auto control if it is there
                                    If scCollection.Count > 0 Then hs.ClearStatusControlsByRef(oMQTT.Ref)
                                Else
                                    'If fan settings is manual then fan speed control should appear
                                    'and a control labeled Auto sets the fan speed to 102
                                    If scCollection.Count = 0 Then
                                        ' Rebuilds the same slider and Auto button that first
                                        ' creation produced, after an Auto or Dry period removed
                                        ' them.
                                        Dim vr As New ValueRange(0, 100)
                                        vr.Prefix = ""
                                        vr.Suffix = ""
                                        vr.DecimalPlaces = 0
                                        Dim StatusStep As New StatusControl(EControlType.ValueRangeSlider)
                                        StatusStep.IsRange = True
                                        StatusStep.TargetRange = vr
                                        StatusStep.ControlUse = EControlUse.ThermFanOn
                                        Call hs.AddStatusControlToFeature(oMQTT.Ref, StatusStep)
                                        Dim Status As New StatusControl(EControlType.Button)
                                        Status.IsRange = False
                                        Status.TargetValue = 102
                                        Status.Label = "Auto"
                                        Status.ControlUse = EControlUse.ThermFanAuto
                                        Call hs.AddStatusControlToFeature(oMQTT.Ref, Status)
                                    End If
                                End If
                            End If
                        End If
                        With oMQTT
                            .Payload = sReturn
                            .IsDirty = True
                            .LastDate = Now()
                        End With
                        Call SetDeviceValueString(oMQTT)
                    Case "sleep"
                        If Not MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) Then
                            oMQTT = New MqttReport
                            oMQTT.Init()
                            oMQTT.Template = "$$VALUE:"
                            vspList.Clear()
                            Dim ValuePairs() As String = {"Normal", "Sleep"}
                            Dim StatusPairs() As String = {"False", "True"}
                            For u As Integer = 0 To ValuePairs.Length - 1
                                Dim vItem As New VGPItem
                                vItem.MQTTKey = StatusPairs(u)
                                vItem.HSValue = u
                                vItem.HSControl = ValuePairs(u)
                                vItem.HSStatus = ValuePairs(u)
                                vspList.Add(vItem)
                            Next
                            UpdateMideaFeature(oMQTT, iHouse, {"blue.png", "white-cool.png"}, sTopic, sReturn, StatusTypes.Button, sPubTopic, vspList)
                        End If
                        With oMQTT
                            .Payload = sReturn
                            .IsDirty = True
                            .LastDate = Now()
                        End With
                        Call SetDeviceValueString(oMQTT)
                    Case "eco"
                        If Not MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) Then
                            oMQTT = New MqttReport
                            oMQTT.Init()
                            oMQTT.Template = "$$VALUE:"
                            vspList.Clear()
                            Dim ValuePairs() As String = {"Normal", "ECO"}
                            Dim StatusPairs() As String = {"False", "True"}
                            For u As Integer = 0 To ValuePairs.Length - 1
                                Dim vItem As New VGPItem
                                vItem.MQTTKey = StatusPairs(u)
                                vItem.HSValue = u
                                vItem.HSControl = ValuePairs(u)
                                vItem.HSStatus = ValuePairs(u)
                                vspList.Add(vItem)
                            Next
                            UpdateMideaFeature(oMQTT, iHouse, {"yellow", "green.png"}, sTopic, sReturn, StatusTypes.Button, sPubTopic, vspList)
                        End If
                        With oMQTT
                            .Payload = sReturn
                            .IsDirty = True
                            .LastDate = Now()
                        End With
                        Call SetDeviceValueString(oMQTT)
                    Case "purify"
                        If Not MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) Then
                            oMQTT = New MqttReport
                            oMQTT.Init()
                            oMQTT.Template = "$$VALUE:"
                            vspList.Clear()
                            Dim ValuePairs() As String = {"Normal", "Purify"}
                            Dim StatusPairs() As String = {"False", "True"}
                            For u As Integer = 0 To ValuePairs.Length - 1
                                Dim vItem As New VGPItem
                                vItem.MQTTKey = StatusPairs(u)
                                vItem.HSValue = u
                                vItem.HSControl = ValuePairs(u)
                                vItem.HSStatus = ValuePairs(u)
                                vspList.Add(vItem)
                            Next
                            UpdateMideaFeature(oMQTT, iHouse, {"white-warm.png", "white.png"}, sTopic, sReturn, StatusTypes.Button, sPubTopic, vspList)
                        End If
                        With oMQTT
                            .Payload = sReturn
                            .IsDirty = True
                            .LastDate = Now()
                        End With
                        Call SetDeviceValueString(oMQTT)
                    Case "indoor"
                        If Not MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) Then
                            oMQTT = New MqttReport
                            oMQTT.Init()
                            vspList.Clear()
                            ' Shown with one decimal in Fahrenheit. For example, 21.5 becomes
                            ' 70.7.
                            If mideaFahrenheit(iHouse) Then
                                Dim oTransform As Transform = oMQTT.Transform
                                oTransform.Expression = "ROUND($$PAYLOAD:*1.8+32,1)"
                                oMQTT.Transform = oTransform
                                Call Database.SaveTransform(sTopic, oTransform)
                            End If
                            UpdateMideaFeature(oMQTT, iHouse, {"Thermometer-00.png"}, sTopic, sReturn, StatusTypes.Number, sPubTopic, vspList)
                        End If
                        With oMQTT
                            .Payload = sReturn
                            .IsDirty = True
                            .LastDate = Now()
                        End With
                        Call SetDeviceValueString(oMQTT)
                    Case "outdoor"
                        If Not MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) Then
                            oMQTT = New MqttReport
                            oMQTT.Init()
                            vspList.Clear()
                            If mideaFahrenheit(iHouse) Then
                                Dim oTransform As Transform = oMQTT.Transform
                                oTransform.Expression = "ROUND($$PAYLOAD:*1.8+32,1)"
                                oMQTT.Transform = oTransform
                                Call Database.SaveTransform(sTopic, oTransform)
                            End If
                            UpdateMideaFeature(oMQTT, iHouse, {"Thermometer-110.png"}, sTopic, sReturn, StatusTypes.Number, sPubTopic, vspList)
                        End If
                        With oMQTT
                            .Payload = sReturn
                            .IsDirty = True
                            .LastDate = Now()
                        End With
                        Call SetDeviceValueString(oMQTT)
                End Select
            Next
        Catch ex As Exception
            ' Any failure stops the rest of this unit's features for this pass. Callers carry on
            ' with the next unit.
            hsCommon.hsWritelogEx("branelorMQTT Debug", "CreateMideaFeatures", ex)
        End Try
    End Sub
    Private Sub UpdateMideaFeature(oMQTT As MqttReport, iHouse As Integer, arrIcon() As String, sTopic As String, sPayload As String, sType As StatusTypes, sPubTopic As String, Optional ByVal vspList As List(Of VGPItem) = Nothing, Optional ByVal minRange As Integer = 0, Optional ByVal maxRange As Integer = 1000)
        Try
            Dim stDevice As String
            Dim sPubAttribute As String
            Dim Index As Integer
            Dim asrr() As String
            Dim asrr1() As String
            ' A read-only feature has no publish topic, so only the device part of the receive key
            ' is taken.
            If sPubTopic = "" Then
                asrr = sTopic.Split(":")
                stDevice = asrr(0)
                sPubAttribute = ""
            Else
                ' Publish topics have the form prefix/address/property, so the three parts are
                ' taken by position.
                asrr1 = sPubTopic.Split("/")
                stDevice = asrr1(0) & "/" & asrr1(1)
                sPubAttribute = asrr1(2)
            End If
            With oMQTT
                .StatusType = sType
                .Source = sTopic
                .Topic = sPubTopic
                ' VgpMax is set to the list size before the items are added. An empty list gives a
                ' feature with no value pairs.
                If vspList IsNot Nothing Then
                    .VgpMax = vspList.Count
                    For Each item As VGPItem In vspList
                        .AddVGP(item)
                    Next
                End If
                Dim sTemplate As String = .Template
                .Accept = True
                .PluginDevice = 1
                ' The report is placed in the receive dictionary first, so later lookups by topic
                ' find this instance.
                MQTTReceiveDictionaryAdd(sTopic, oMQTT)
                .Ref = hsCommon.InitNewSensor(sTopic, "")
                ' Every feature gets the unit's name. If a parent entry exists under "Midea/" plus
                ' the address, it is renamed as well.
                hs.UpdatePropertyByRef(.Ref, EProperty.Name, mideaName(iHouse))
                Dim sMideaTopic As String = "Midea/" & mideaIPs(iHouse)
                If MQTTReceiveDictionary.ContainsKey(sMideaTopic) Then
                    Dim iDevice As Integer = MQTTReceiveDictionary.Item(sMideaTopic).Ref
                    hs.UpdatePropertyByRef(iDevice, EProperty.Name, mideaName(iHouse))
                End If
                Dim eUse As EControlUse = EControlUse.NotSpecified
                ' The slider graphic covers minRange to maxRange with a % suffix, and a separate
                ' graphic labels the value 102 as Auto.
                If sType = StatusTypes.Slider Then
                    Dim suffix As String = " %"
                    eUse = EControlUse.ThermFanOn
                    Dim vr As New ValueRange(minRange, maxRange)
                    vr.Prefix = ""
                    vr.Suffix = suffix
                    vr.DecimalPlaces = 0
                    Dim StatusGraphic As New StatusGraphic(sGraphicPath & arrIcon(0), vr)
                    StatusGraphic.IsRange = True
                    StatusGraphic.TargetRange = vr
                    Call hs.AddStatusGraphicToFeature(oMQTT.Ref, StatusGraphic)
                    Dim StatusStep As New StatusGraphic(sGraphicPath & arrIcon(1), 102, "Auto")
                    Call hs.AddStatusGraphicToFeature(oMQTT.Ref, StatusStep)
                ElseIf sType = StatusTypes.Number Then
                    ' Number features show the unit's scale. Unless the caller passes a range, it
                    ' runs from the default 0 to 1000.
                    NumberType(oMQTT.Ref, .Topic <> "", oMQTT, minRange, maxRange)
                    Dim sS As String = ""
                    eUse = EControlUse.CoolSetPoint
                    If mideaFahrenheit(iHouse) Then
                        sS = Chr(176) & "F"
                    Else
                        sS = Chr(176) & "C"
                    End If
                    Dim vr As New ValueRange(minRange, maxRange)
                    vr.Prefix = ""
                    vr.Suffix = sS
                    vr.DecimalPlaces = 0
                    Dim StatusGraphic As New StatusGraphic(sGraphicPath & arrIcon(0), vr)
                    StatusGraphic.IsRange = True
                    StatusGraphic.TargetRange = vr
                    Call hs.AddStatusGraphicToFeature(oMQTT.Ref, StatusGraphic)
                Else
                    ' Icons are given out by list position. Extra items reuse the last icon, so
                    ' the 45 Celsius setpoints with one icon all show Cool.png.
                    Index = 0
                    If vspList IsNot Nothing AndAlso vspList.Count > 0 Then
                        For Each item As VGPItem In vspList
                            Dim sIcon As String
                            If Index < arrIcon.Length Then
                                sIcon = arrIcon(Index)
                            Else
                                sIcon = arrIcon(arrIcon.Length - 1)
                            End If
                            Index = Index + 1
                            Call hs.AddStatusGraphicToFeature(oMQTT.Ref, New StatusGraphic(sGraphicPath & sIcon, item.HSValue, item.HSStatus))
                        Next
                    Else
                        ' With no value list, one icon covers the whole range.
                        Call hs.AddStatusGraphicToFeature(oMQTT.Ref, New StatusGraphic(sGraphicPath & arrIcon(0), minRange, maxRange))
                    End If
                End If
                ' A fixed API type, plus one type code for read-only features and another for
                ' features with a publish topic.
                Dim Tx As New TypeInfo()
                Tx.ApiType = CType(513, EApiType)
                If sPubTopic = "" Then
                    Tx.Type = 16
                Else
                    Tx.Type = 17
                End If
                ' Default subtypes are used unless the topic text matches one of the tests below.
                ' The first match wins, and the tests ignore case.
                Dim tt As EThermostatControlFeatureSubType = CType(10, EThermostatControlFeatureSubType)
                Dim ts As EThermostatStatusFeatureSubType = CType(1, EThermostatStatusFeatureSubType)
                If InStr(sTopic, "target", CompareMethod.Text) > 0 Then
                    tt = CType(2, EThermostatControlFeatureSubType)
                    eUse = EControlUse.ThermModeCool
                ElseIf InStr(sTopic, "mode", CompareMethod.Text) > 0 Then
                    tt = CType(3, EThermostatControlFeatureSubType)
                ElseIf InStr(sTopic, "fan", CompareMethod.Text) > 0 Then
                    ts = CType(7, EThermostatStatusFeatureSubType)
                ElseIf InStr(sTopic, "running", CompareMethod.Text) > 0 Then
                    ts = CType(6, EThermostatStatusFeatureSubType)
                ElseIf InStr(sTopic, "indoor", CompareMethod.Text) > 0 Then
                    ts = CType(0, EThermostatStatusFeatureSubType)
                ElseIf InStr(sTopic, "outdoor", CompareMethod.Text) > 0 Then
                    ts = CType(0, EThermostatStatusFeatureSubType)
                End If
                hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.DeviceType, Tx)
                ' Every existing control is removed and added again with the chosen use:
                ' ThermFanOn for sliders, CoolSetPoint for numbers, or ThermModeCool for the
                ' target feature, which overrides the Number setting.
                If eUse <> EControlUse.NotSpecified Then
                    Dim sccCollection As StatusControlCollection = hs.GetStatusControlCollectionByRef(.Ref)
                    Dim scList As List(Of StatusControl) = sccCollection.GetControlsForRange(Int32.MinValue, Int32.MaxValue)
                    If scList Is Nothing = False Then
                        hs.ClearStatusControlsByRef(.Ref)
                        For Each sc As StatusControl In scList
                            sc.ControlUse = eUse
                            hs.AddStatusControlToFeature(.Ref, sc)
                        Next
                    End If
                End If
            End With
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "UpdateMideaFeature " & oMQTT.Source, ex)
        End Try
    End Sub
    Function ReadConsole(programName As String, args As String) As String
        'midea-beautiful-air-cli discover  --account zzzzz@gmail.com --password aaaaaa --credentials
        Try
            Dim s As String = ""

            If gLinux Then
                Try
                    ' On Linux the tool runs through sudo, with its path and all arguments as one
                    ' argument string, so the service account must be able to run it without a
                    ' password prompt.
                    Dim procStartInfo As New ProcessStartInfo("sudo", gMideaFolder & programName & " " & args)
                    procStartInfo.UseShellExecute = False
                    procStartInfo.CreateNoWindow = True
                    procStartInfo.RedirectStandardOutput = True
                    ' ReadToEnd blocks until the tool closes its output, so the calling thread
                    ' waits for the whole CLI run.
                    s = Process.Start(procStartInfo).StandardOutput.ReadToEnd
                Catch ex As Exception
                    hsCommon.hsWritelogEx("branelorMQTT Debug", "StartProcess", ex)
                End Try
            Else
                Try
                    Dim myProcess As New ProcessStartInfo(gMideaFolder & programName)
                    myProcess.UseShellExecute = False
                    myProcess.CreateNoWindow = True
                    myProcess.Arguments = args
                    myProcess.RedirectStandardOutput = True
                    Dim curProcess As Process = Process.Start(myProcess)
                    Dim myStreamReader As StreamReader = curProcess.StandardOutput
                    s = myStreamReader.ReadToEnd
                Catch ex As Exception
                    hsCommon.hsWritelogEx("branelorMQTT Debug", "CommandTerminal2 StartProcess", ex)
                End Try
            End If
            ' Failures inside the branches are logged and give an empty string, which every caller
            ' treats as no data.
            Return s

        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "MideaReadConsole " & programName, ex)
        End Try
    End Function
    Private Sub MideaPoll()
        ' Checked on every tick, so shutdown or a poll rate of zero stops the timer at the next
        ' tick. The worker then sees Enabled = False and leaves its loop.
        MideaTimer.Enabled = Not gShutdown AndAlso gMideaPollRate > 0
        Dim aCommand As New strMideaCommand
        aCommand.Source = ""
        aCommand.Value = 0
        ' Enqueue and Set happen under the same lock that the worker uses when it reads the count.
        SyncLock oMideaCollection.SyncRoot
            oMideaCollection.Enqueue(aCommand)
            oMideaQueueWaiting.Set()
        End SyncLock
    End Sub
    Private Sub GetStatus(iHouse As Integer)
        ' Protects against a unit index past the end of the array after a rediscovery shrank it.
        If iHouse > mideaIPs.Length - 1 Then Exit Sub
        Dim sReturn As String = ReadConsole(MIDEAPATH, "status --ip " & QuoteArg(mideaIPs(iHouse)) & " --token " & QuoteArg(mideaToken(iHouse)) & " --key " & QuoteArg(mideaKey(iHouse)))
        If sReturn <> "" Then
            Dim aaStatusList() As Dictionary(Of String, String) = ParseStatus(sReturn)
            ' A status reply holds one unit, so only the first block is used.
            CreateMideaFeatures(iHouse, aaStatusList(0))
        End If
    End Sub

    ''' <summary>
    ''' Entry point for feature changes. sSource must be a key in MQTTReceiveDictionary, and nValue
    ''' is the feature value before any template is applied.
    ''' </summary>
    Public Sub SendMideaCommand(sSource As String, nValue As Double)
        Dim aCommand As New strMideaCommand
        aCommand.Source = sSource
        aCommand.Value = nValue
        SyncLock oMideaCollection.SyncRoot
            oMideaCollection.Enqueue(aCommand)
            oMideaQueueWaiting.Set()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The only consumer of the queue. It runs on a thread-pool thread until shutdown or until the
    ''' timer is disabled, so the CLI calls never overlap.
    ''' </summary>
    Private Sub MideaCommand()
        While Not gShutdown And MideaTimer.Enabled
            Try
                Dim iCount As Integer
                SyncLock oMideaCollection.SyncRoot
                    iCount = oMideaCollection.Count
                End SyncLock
                ' Drains everything queued, reading the count again under the lock after each
                ' item, so requests added during a slow CLI call are handled in the same pass.
                While iCount > 0 AndAlso Not gShutdown AndAlso MideaTimer.Enabled
                    Dim strCommand As strMideaCommand
                    Try

                        SyncLock oMideaCollection.SyncRoot
                            ' Only the dequeue holds the lock. The CLI work runs outside it, so
                            ' producers are never blocked by a command.
                            strCommand = CType(oMideaCollection.Dequeue(), strMideaCommand)
                        End SyncLock
                        Dim sSource As String = strCommand.Source
                        Dim iValue As Double = strCommand.Value
                        ' An empty source comes from MideaPoll and queries every unit in discovery
                        ' order.
                        If sSource = "" Then
                            MideaPollBusy = True
                            For iDevice As Integer = 0 To mideaIPs.Length - 1
                                GetStatus(iDevice)
                            Next
                            MideaPollBusy = False
                        Else
                            Dim oMQTT As New MqttReport
                            ' A source with no matching report is logged and dropped.
                            If Not MQTTReceiveDictionary.TryGetValue(sSource, oMQTT) Then
                                hsCommon.hsWritelog("branelorMQTT Debug", "Midea Command Source not recognized: " & sSource)
                            Else
                                ' Maps the address inside the topic back to the parallel arrays.
                                ' An unmatched address gives index 0.
                                Dim iDevice As Int32 = FindHouse(sSource)
                                Dim sPubTopic As String = oMQTT.Topic
                                Dim aaTopic() As String = sPubTopic.Split("/")
                                ' The last segment of the publish topic becomes the CLI option.
                                ' For example, a topic ending in fan-speed produces --fan-speed.
                                Dim sAttribute As String = aaTopic(aaTopic.Length - 1)
                                ' The value is substituted into the feature's template before
                                ' expansion. For a Fahrenheit target, this converts back to
                                ' Celsius.
                                Dim sPayload As String = ExpandedPayload(Replace(oMQTT.Template, "$$VALUE:", iValue.ToString, 1, -1, CompareMethod.Binary), oMQTT, "", 0, "")
                                ' The setpoint is forced to a .0 or .5 step from its last digit.
                                ' 23 becomes 23.0, 23.2 becomes 23.0, 23.4 becomes 23.5, and 23.9
                                ' becomes Round(24.1) = 24, giving 24.0.
                                If sAttribute = "target-temperature" Then
                                    If sPayload.IndexOf(".") < 0 Then sPayload = sPayload & ".0"
                                    Dim sPoint As String = sPayload.Substring(sPayload.Length - 1)
                                    Dim iPoint As Integer = CInt(sPoint)
                                    If iPoint < 3 Then
                                        'Don't use 0.2 or 0.8 setting on midea ac
                                        sPayload = sPayload.Substring(0, sPayload.Length - 1) & "0"
                                    ElseIf iPoint < 7 Then
                                        sPayload = sPayload.Substring(0, sPayload.Length - 1) & "5"
                                    Else
                                        sPayload = Math.Round(CDbl(sPayload) + 0.2, 0).ToString & ".0"
                                    End If
                                End If
                                ' The token and key must come from the same index as the address,
                                ' or the unit rejects the command.
                                Dim sCommand As String = "set --ip " & QuoteArg(mideaIPs(iDevice)) & " --token " & QuoteArg(mideaToken(iDevice)) & " --key " & QuoteArg(mideaKey(iDevice)) & " --" & sAttribute & " " & QuoteArg(sPayload)
                                Dim sReturn As String = ReadConsole(MIDEAPATH, sCommand)

                                ' The set command's output is parsed like a status reply, so the
                                ' features show the result of the change without waiting for the
                                ' next poll.
                                If sReturn <> "" Then
                                    Dim aaStatusList() As Dictionary(Of String, String) = ParseStatus(sReturn)
                                    CreateMideaFeatures(iDevice, aaStatusList(0))
                                End If
                            End If
                        End If
                    Catch Ex As Exception
                        hsCommon.hsWritelogEx(PLUGIN_NAME, "MideaCommand Thread1", Ex)
                    End Try
                    SyncLock oMideaCollection.SyncRoot
                        iCount = oMideaCollection.Count
                    End SyncLock
                End While
            Catch Ex As Exception
                hsCommon.hsWritelogEx(PLUGIN_NAME, "MideaCommand Thread2", Ex)
            End Try
            ' Sleeps until the next enqueue. A Set that came in during the drain is still pending,
            ' so this returns at once in that case.
            If Not gShutdown And MideaTimer.Enabled Then oMideaQueueWaiting.WaitOne()
        End While
    End Sub
    ''' <summary>
    ''' Takes the address from a topic of the form Midea/&lt;address&gt;:&lt;status&gt; and returns
    ''' its index in mideaIPs.
    ''' </summary>
    Private Function FindHouse(sSource As String) As Integer
        ' The part before ":" is prefix/address, so the second element after splitting on "/" is
        ' the address.
        Dim asrr() As String = sSource.Split(":")
        Dim asrri() As String = asrr(0).Split("/")
        For i As Integer = 0 To mideaIPs.Length - 1
            If asrri(1) = mideaIPs(i) Then Return i
        Next
        ' An unknown address falls back to the first unit.
        Return 0
    End Function
End Class
