Imports System.Text
Imports System.Timers
Imports HomeSeer.PluginSdk.Devices

Partial Public Class Shelly

    ''' <summary>
    ''' Returns False when sType is empty, when iRef has no topic list, when the device type or end
    ''' node is not handled, or when a gas command is not recognised. If none of the ref's topics is
    ''' in MQTTReceiveDictionary, the loop ends and True is returned.
    ''' </summary>
    Public Function ShellyCommand(iRef As Integer, sValue As String) As Boolean
        'sValue is the string of the incoming command value if the return value of the function is false. True reports that the command was correctly processed.

        If sType = "" Then Return False
        If Not MQTTReceiveRefDictionary.ContainsKey(iRef) Then Return False
        Dim vSplitTopic As String() = MQTTReceiveRefDictionary.Item(iRef)
        For Each sTopic As String In vSplitTopic
            Dim sBrightLevel As String = "brightness"
            ' InStr is 1-based, so Substring(0, i) keeps the colon: for "a:b", i = 2 and sPrefix =
            ' "a:". A topic without a colon gives i = 0 and an empty prefix.
            Dim i As Integer = InStr(sTopic, ":")
            Dim sPrefix As String = sTopic.Substring(0, i)   '5-8-17 Eliminated the need for the reference to the device ip and instead use the topic prefix to find all the control elements
            ' vSplit(1) selects the command case below, so sEndNode must hold at least one colon.
            Dim vSplit As String() = sEndNode.Split(":"c)
            Dim iValue As Integer = 0
            Dim bIsNumber As Boolean = False
            ' A non-numeric sValue leaves iValue at 0. CInt rounds half to even ("2.5" gives 2)
            ' and throws OverflowException beyond the Integer range.
            If IsNumeric(sValue) Then iValue = CInt(sValue)
            Dim bSendCommand As Boolean = True
            Dim oMQttMsg As New MqttReport
            ' The first topic found in MQTTReceiveDictionary decides the result. Every handled
            ' device type returns from inside this block.
            If MQTTReceiveDictionary.TryGetValue(sTopic, oMQttMsg) Then
                Select Case sType
                    Case "shellydimmer", "shellydimmer2", "ShellyVintage"
                        ' BrightnessOnOff is tried first, and only when it does not handle the
                        ' value does WhiteControl run.
                        If BrightnessOnOff(iRef, sValue, sBrightLevel) Then Return True
                        Return WhiteControl(iRef, sValue)
                    Case "shellybulb", "shellycolorbulb"
                        If BrightnessOnOff(iRef, sValue, sBrightLevel) Then Return True
                        Dim iBulbStatusProcs() As String = {"ison", "mode", "RGB", "white", "gain", "temp", "brightness", "effect", "ramprate"}
                        Dim iStatusIndexes(0 To iBulbStatusProcs.Length - 1) As Integer
                        Dim iBrightnessRef As Integer
                        Dim iOnOffRef As Integer
                        Dim iDeviceRef As Integer = -1
                        ' This reuses i from the colon search. sPrefix is already taken, so
                        ' overwriting i here does not affect it.
                        For i = 0 To iBulbStatusProcs.Length - 1
                            Dim oMqttMsg1 As New MqttReport
                            If MQTTReceiveDictionary.TryGetValue(sPrefix & iBulbStatusProcs(i), oMqttMsg1) Then
                                Dim iTemp As Integer = oMqttMsg1.Ref
                                ' Gain (index 4) is the brightness ref in color mode (0) and
                                ' brightness (index 6) in white mode. iBulbStatus(1) is refreshed
                                ' at i = 1, before i = 4 and 6 are reached, so the current mode is
                                ' used.
                                If i = 4 AndAlso iBulbStatus(1) = 0 Then
                                    iBrightnessRef = iTemp
                                ElseIf i = 6 AndAlso iBulbStatus(1) <> 0 Then
                                    iBrightnessRef = iTemp
                                ElseIf i = 0 Then
                                    iDeviceRef = iTemp
                                End If
                                iBulbStatus(i) = CInt(hs.GetPropertyByRef(iTemp, EProperty.Value))
                            End If
                        Next
                        Select Case vSplit(1)
                            Case "ison"
                                Dim iValueMode As Integer = hsCommon.GetDeviceRefWithFeature(iRef)
                                Dim iValueOfBrightness As Integer
                                If iBulbStatus(1) = 0 Then
                                    iValueOfBrightness = iBulbStatus(4)
                                Else
                                    iValueOfBrightness = iBulbStatus(6)
                                End If
                                ' As in the Duo and RGBW2 branches, "on" or "off" is sent.
                                If sValue.ToLower = "off" OrElse sValue.ToLower = "false" Then
                                    CommandControllableDevice(oMQttMsg, "off", 0)
                                Else
                                    CommandControllableDevice(oMQttMsg, "on", 0)
                                End If
                                ' The on/off command has already gone out, so SendBulbCommand is
                                ' skipped.
                                bSendCommand = False
                            Case "mode"
                                If sValue = "color" OrElse sValue = "0" Then
                                    iBulbStatus(1) = 0
                                Else
                                    iBulbStatus(1) = 1
                                End If
                            Case "RGB"
                                iBulbStatus(2) = RGBtoInteger(sValue)
                            Case "white"
                                iBulbStatus(3) = iValue
                            Case "gain"
                                Dim iValueMode As Integer = hsCommon.GetDeviceRefWithFeature(iRef)
                                ' iBulbStatusProcs.Length - 1 is 8, the ramprate slot. While the
                                ' bulb is off with a ramp rate set, only the feature value changes
                                ' and no command is sent.
                                If iBulbStatus(0) = 0 AndAlso iBulbStatus(iBulbStatusProcs.Length - 1) > 0 Then
                                    hs.UpdateFeatureValueByRef(iRef, iValue)
                                    bSendCommand = False
                                Else
                                    iBulbStatus(4) = iValue
                                End If
                            Case "temp"
                                iBulbStatus(5) = iValue
                            Case "brightness"
                                Dim iValueMode As Integer = hsCommon.GetDeviceRefWithFeature(iRef)
                                If iBulbStatus(0) = 0 AndAlso iBulbStatus(iBulbStatusProcs.Length - 1) > 0 Then
                                    hs.UpdateFeatureValueByRef(iRef, iValue)
                                    bSendCommand = False
                                Else
                                    iBulbStatus(6) = iValue
                                End If
                            Case "effect"
                                iBulbStatus(7) = iValue
                            Case "ramprate"
                                ' Values from 0 to 4999 are kept, and anything else, including
                                ' negatives, becomes 5000. For example, -1 gives 5000.
                                If iValue >= 0 AndAlso iValue < 5000 Then iBulbStatus(8) = iValue Else iBulbStatus(8) = 5000
                            Case Else
                                Return False
                        End Select
                        ' Every case except ison and the off-with-ramp branches only updates
                        ' iBulbStatus, and the device command is sent from here.
                        If bSendCommand Then SendBulbCommand(iRef)
                        Return True
                    Case "ShellyBulbDuo"
                        If BrightnessOnOff(iRef, sValue, sBrightLevel) Then Return True
                        Dim iBulbStatusProcs() As String = {"ison", "brightness", "white", "temp", "ramprate"}
                        Dim iStatusIndexes(0 To iBulbStatusProcs.Length - 1) As Integer
                        Dim iBrightnessRef As Integer
                        Dim iOnOffRef As Integer
                        Dim iColorTempRef As Integer
                        Dim iDeviceRef As Integer = -1
                        ' Reads ison, brightness, white and temp into iBulbStatus(0 to 3).
                        ' Ramprate at index 4 of the name list is not read by this loop.
                        For i = 0 To 3
                            Dim oMqttMsg1 As New MqttReport
                            If MQTTReceiveDictionary.TryGetValue(sPrefix & iBulbStatusProcs(i), oMqttMsg1) Then
                                Dim iTemp As Integer = oMqttMsg1.Ref
                                If i = 1 Then
                                    iBrightnessRef = iTemp
                                ElseIf i = 0 Then
                                    iDeviceRef = iTemp
                                ElseIf i = 4 Then
                                    iColorTempRef = iTemp
                                End If
                                iBulbStatus(i) = CInt(hs.GetPropertyByRef(iTemp, EProperty.Value))
                            End If
                        Next
                        Select Case vSplit(1)
                            Case "ison"
                                Dim iValueMode As Integer = hsCommon.GetDeviceRefWithFeature(iRef)
                                Dim iValueOfBrightness As Integer = iBulbStatus(1)
                                If sValue.ToLower = "off" OrElse sValue.ToLower = "false" Then
                                    CommandControllableDevice(oMQttMsg, "off", 0)
                                Else
                                    CommandControllableDevice(oMQttMsg, "on", 0)
                                End If
                                bSendCommand = False
                            Case "white"
                                iBulbStatus(2) = iValue
                            Case "temp"
                                iBulbStatus(3) = iValue
                            Case "brightness"
                                Dim iValueMode As Integer = hsCommon.GetDeviceRefWithFeature(iRef)
                                If iBulbStatus(0) = 0 AndAlso iBulbStatus(4) > 0 Then
                                    hs.UpdateFeatureValueByRef(iRef, iValue)
                                    bSendCommand = False
                                Else
                                    iBulbStatus(1) = iValue
                                End If
                            Case "ramprate"
                                If iValue >= 0 AndAlso iValue < 5000 Then iBulbStatus(4) = iValue Else iBulbStatus(4) = 5000
                            Case Else
                                Return False
                        End Select
                        If bSendCommand Then SendDuoCommand(iRef)
                        Return True
                    Case "shellyrgbw2"
                        ' In color mode the brightness level is the "gain" feature. Any other
                        ' sMode is handled like a dimmer.
                        If sMode = "color" Then
                            sBrightLevel = "gain"
                            If BrightnessOnOff(iRef, sValue, sBrightLevel) Then Return True
                            Dim iBulbStatusProcs() As String = {"ison", "RGB", "white", "gain", "effect", "ramprate"}
                            Dim iStatusIndexes(0 To iBulbStatusProcs.Length - 1) As Integer
                            Dim iBrightnessRef As Integer
                            Dim iOnOffRef As Integer
                            Dim iDeviceRef As Integer = -1
                            ' Runs 0 to 4 and skips ramprate, the last name.
                            For i = 0 To iBulbStatusProcs.Length - 2
                                Dim oMqttMsg1 As New MqttReport
                                If MQTTReceiveDictionary.TryGetValue(sPrefix & iBulbStatusProcs(i), oMqttMsg1) Then
                                    Dim iTemp As Integer = oMqttMsg1.Ref
                                    If i = 3 Then
                                        iBrightnessRef = iTemp
                                    ElseIf i = 0 Then
                                        iDeviceRef = iTemp
                                    End If
                                    iBulbStatus(i) = CInt(hs.GetPropertyByRef(iTemp, EProperty.Value))
                                End If
                            Next
                            Select Case vSplit(1)
                                Case "ison"
                                    Dim iValueMode As Integer = hsCommon.GetDeviceRefWithFeature(iRef)
                                    If sValue.ToLower = "off" OrElse sValue.ToLower = "false" Then
                                        CommandControllableDevice(oMQttMsg, "off", 0)
                                    Else
                                        CommandControllableDevice(oMQttMsg, "on", 0)
                                    End If
                                    bSendCommand = False
                                Case "RGB"
                                    iBulbStatus(1) = RGBtoInteger(sValue)
                                Case "white"
                                    iBulbStatus(2) = iValue
                                Case "gain"
                                    Dim iValueMode As Integer = hsCommon.GetDeviceRefWithFeature(iRef)
                                    ' iBulbStatusProcs.Length - 1 is 5 for this six-name list. The
                                    ' loop above fills indexes 0 to 4 only.
                                    If iBulbStatus(0) = 0 AndAlso iBulbStatus(iBulbStatusProcs.Length - 1) > 0 Then
                                        hs.UpdateFeatureValueByRef(iRef, iValue)
                                        bSendCommand = False
                                    Else
                                        iBulbStatus(3) = iValue
                                    End If
                                Case "effect"
                                    iBulbStatus(4) = iValue
                                Case "ramprate"
                                    If iValue >= 0 AndAlso iValue < 5000 Then iBulbStatus(5) = iValue Else iBulbStatus(5) = 5000
                                Case Else
                                    Return False
                            End Select
                            If bSendCommand Then SendRGBW2Command(iRef)
                        Else
                            If BrightnessOnOff(iRef, sValue, sBrightLevel) Then Return True
                            Return WhiteControl(iRef, sValue)
                        End If
                        Return True
                    Case "shellygas"
                        Dim oMqttReport As New MqttReport
                        If MQTTReceiveDictionary.TryGetValue(sTopic, oMqttReport) Then
                            ' Only selftest, mute and unmute are accepted, each by replacing
                            ' "control" in the topic. Anything else returns False before a command
                            ' is sent.
                            If sValue = "selftest" Then
                                oMqttReport.Topic = Replace(sTopic, "control", "start_self_test")
                            ElseIf sValue = "mute" Then
                                oMqttReport.Topic = Replace(sTopic, "control", "mute")
                            ElseIf sValue = "unmute" Then
                                oMqttReport.Topic = Replace(sTopic, "control", "unmute")
                            Else
                                Return False
                            End If
                        End If
                        CommandControllableDevice(oMQttMsg, sValue, 0)
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' The implicit values are Unknown = 0, Switch = 1 and Cover = 2.
    ''' </summary>
    Private Enum Shelly2UseCase
        Unknown = 0
        [Switch]
        Cover
    End Enum

End Class

''' <summary>
''' Steps a brightness feature by 1 per timer tick from a start level towards a target and sends
''' each step over MQTT. With AutoReset on, ticks repeat until the target is reached or Stop is
''' called.
''' </summary>
Class RampTimer
    Private _rampTimer As New Timers.Timer
    Private _currentLevel As Integer                    'Current level of the ramp transition that is used to send a command (stay in integer format)
    Private _targetLevel As Integer                     'Final target level of the ramp transition
    Private _startLevel As Integer                      'Starting level, used as the final value for the onoff ref when level has gone to zero
    Private _onOffref As Integer                        'Reference for the on/off venetian blind up or down so that the ramp can end and set that to off
    Private _brightnessRef As Integer                   'Ref that is connected to this ramp instance
    Private _commandTemplate As String                  'String with characters that are substituted with values to get the proper command sent out to the device

    Public Sub New(ByVal iBrightnessRef As Integer, commandTemplate As String)
        AddHandler _rampTimer.Elapsed, AddressOf RampElapsedEvent   'Add the re-factored event handler to the timer
        _rampTimer.AutoReset = True
        _rampTimer.Enabled = False                                  'Begin with the timer off, it is off until the ramp begins. 
        _brightnessRef = iBrightnessRef                             'Save the reference id for the device from the brightness feature
        _commandTemplate = commandTemplate                          'Save the command template to use when the ramp is to be enacted
        If _commandTemplate = "" Then _commandTemplate = "#2"       'Default to the most used template if no template is provided
    End Sub

    Public Sub Start(currentLevel As Integer, targetLevel As Integer, rampRate As Integer, Optional iOnOffRef As Integer = -1)     'iOnOffRef is only used with venetian blinds
        _currentLevel = currentLevel                                'Level from where to begin
        _startLevel = currentLevel                                  'Save the starting level
        _targetLevel = targetLevel                                  'Level where to end
        ' Each tick moves the level by 1, so rampRate 5 gives a 50 ms step and a ramp from 0 to
        ' 100 takes about 5 seconds. A rampRate of 0 or less makes Interval non-positive, which
        ' System.Timers.Timer rejects with an ArgumentException.
        _rampTimer.Interval = CInt(rampRate) * 10                   'Time between single steps of the ramp
        _rampTimer.Enabled = True                                   'Set the enabling property of the timer to true to run the timer at the designated interval
        _onOffref = iOnOffRef                                       'Save the on/off reference for the vent blind 
        Dim oMQtttMsg As New MqttReport
        Dim asTopic() As String = {"", ""}
        ' When found, asTopic is replaced by the stored array.
        If MQTTReceiveRefDictionary.TryGetValue(_brightnessRef, asTopic) Then
            For Each sTopic As String In asTopic
                If sTopic.EndsWith("brightness") Then
                    If MQTTReceiveDictionary.TryGetValue(sTopic, oMQtttMsg) Then
                        ' Both placeholders get the same level, so a template may use either #1 or
                        ' #2. The first command goes out at the start level before the first tick.
                        CommandControllableDevice(oMQtttMsg, _commandTemplate.Replace("#1", _currentLevel.ToString).Replace("#2", _currentLevel.ToString), 0)
                        ' Returns on the first brightness topic found, so the log lines below are
                        ' written only when none is usable.
                        Return
                    Else
                        hsCommon.hsWritelog("branelorMQTT Debug", "Shelly start ramp timer for ref " & _brightnessRef.ToString & " brightness topic not in dictionary")
                    End If
                End If
            Next
            hsCommon.hsWritelog("branelorMQTT Debug", "Shelly start ramp timer for ref " & _brightnessRef.ToString & " does not have a brightness topic")
        Else
            hsCommon.hsWritelog("branelorMQTT Debug", "Shelly start ramp timer for ref " & _brightnessRef.ToString & " has unknown topic")
        End If
    End Sub

    ''' <summary>
    ''' Stop keeps the current and target levels, and Active reads False afterwards.
    ''' </summary>
    Public Sub [Stop]()
        _rampTimer.Stop()                                           'Deadly simple
    End Sub

    Public WriteOnly Property Rate As Integer   'Delay between commands (Loops are milliseconds 1000 = 1 second)
        Set(value As Integer)
            ' Only positive values reach Interval, because System.Timers.Timer throws on an
            ' Interval of zero or less. Zero or negative stops the ramp instead.
            If value > 0 Then
                _rampTimer.Interval = CInt(value) * 10
            Else
                _rampTimer.Stop()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Also False once a ramp has finished, because the tick handler stops the timer.
    ''' </summary>
    Public ReadOnly Property Active As Boolean
        Get
            Return _rampTimer.Enabled
        End Get
    End Property

    Public ReadOnly Property TargetLevel As Integer
        Get
            Return _targetLevel
        End Get
    End Property

    Private Sub RampElapsedEvent(ByVal source As Object, ByVal e As ElapsedEventArgs)
        Dim bSendcommand As Boolean = True                          'Ramp comes to an end when the current level reaches the target leve
        If _currentLevel < _targetLevel Then                        'If current is less than target then step up
            _currentLevel += 1                                      'Stepping up by 1 percent at a time
            If _currentLevel > _targetLevel Then _currentLevel = TargetLevel     'This is supposed to deal with the ramp up which if _currentLevel needs to be rounded
        ElseIf _currentLevel > _targetLevel Then                    'If current is greater than target the step down
            _currentLevel -= 1                                      'If current is not less than or greater than the current level at the start of the ramp, it must be equal at start and the timer is stopped
            If _currentLevel < _targetLevel Then _currentLevel = _targetLevel
        Else
            ' The ramp stops one tick after the target is reached, since the step that lands on
            ' the target still sends its command.
            _rampTimer.Stop()                                       'Ramp is finished, kill the timer
            ' Needs _onOffref to be a key of MQTTReceiveRefDictionary whenever the target is 1,
            ' because Item throws KeyNotFoundException for a missing key. The default of -1 from
            ' Start is only meant for non-blind ramps.
            If _targetLevel = 1 Then                                'If a shutter ramped to 1% in order for it to go to zero when the last unit will not open the shutter and go to zero, 
                Dim oMQttMsgOnOff As New MqttReport                 'Task is to setting the onoff feature to off, a ramp timer is not part of that ramp until the end of the transition
                If MQTTReceiveDictionary.TryGetValue(MQTTReceiveRefDictionary.Item(_onOffref)(0), oMQttMsgOnOff) Then
                    CommandControllableDevice(oMQttMsgOnOff, "off", 0)
                    hs.UpdateFeatureValueByRef(_onOffref, _startLevel)     'This makes the shutter open to its previous up state or what the user wanted before the down event
                End If
            End If
            bSendcommand = False
        End If
        If bSendcommand Then                                       'Use the incrementally changing variable to send commands in the loop
            Dim oMQttMsg As New MqttReport
            ' Only the first topic of the brightness ref is used here, while Start searches the
            ' topics for one ending in "brightness".
            If MQTTReceiveDictionary.TryGetValue(MQTTReceiveRefDictionary.Item(_brightnessRef)(0), oMQttMsg) Then          'sends value out to s topic and only to one topic even if there are two, which is not coded for at this time
                CommandControllableDevice(oMQttMsg, _commandTemplate.Replace("#1", _currentLevel.ToString).Replace("#2", _currentLevel.ToString), 0)
            End If
        End If
    End Sub
End Class

''' <summary>
''' Polls the device's /status page over HTTP every pollRate seconds and copies the input state into
''' the MQTT report for _topic.
''' </summary>
Class PollTimer
    Private _pollTimer As Timers.Timer
    Private _topic As String
    Private _ip As String
    Private _ref As Integer
    Private _ipTopic As String

    Public Sub New(sTopic As String, sIPTopic As String)
        _topic = sTopic
        _ipTopic = sIPTopic
        ' A topic not yet in the dictionary leaves _ref at -1.
        If MQTTReceiveDictionary.ContainsKey(sTopic) Then
            _ref = MQTTReceiveDictionary.Item(sTopic).Ref
        Else
            _ref = -1
        End If
        _pollTimer = New Timers.Timer
        AddHandler _pollTimer.Elapsed, AddressOf pollElapsedEvent 'Add the re-factored event handler to the timer
        _pollTimer.AutoReset = True
        _pollTimer.Enabled = False                            'Begin with the timer off, it is off until polling begins. 

    End Sub
    Public Sub Start(pollRate As Integer)
        ' For example, 30 becomes 30000 ms. A pollRate of 0 or less fails here with an
        ' ArgumentException, as Interval must be positive.
        _pollTimer.Interval = CInt(pollRate) * 1000                   'Changes the time to poll timer, from seconds to mSec
        _pollTimer.Enabled = True                                   'Set the enabling property of the timer to true to run the timer at the designated interval
    End Sub
    Public Sub [Stop]()
        _pollTimer.Stop()                                           'Deadly simple
    End Sub

    Private Sub pollElapsedEvent(ByVal source As Object, ByVal e As ElapsedEventArgs)
        PollDevice()
    End Sub
    Private Sub PollDevice()
        ' The IP is read from _ipTopic once and then cached for the life of this instance, so
        ' later changes to that payload are not picked up.
        If _ip = "" Then
            Dim oMQtttMsg As New MqttReport
            If MQTTReceiveDictionary.TryGetValue(_ipTopic, oMQtttMsg) Then
                _ip = oMQtttMsg.Payload
            End If
        End If
        If _ip <> "" Then
            Using webClient As New Net.WebClient
                ' Any download or parsing error is dropped, and the next tick simply tries again.
                Try
                    Dim AsByte() As Byte = webClient.DownloadData("http://" & _ip & "/status")
                    Dim result = Encoding.ASCII.GetString(AsByte)
                    ' InStr is 1-based and Substring is 0-based. If the text starts with
                    ' "input":1, InStr returns 1 and Substring(8, 1) gives "1", the character
                    ' right after the colon. Only that one character is read, so a space or a
                    ' quote there becomes the value.
                    Dim iPos As Integer = InStr(result, """input"":")
                    If iPos > 0 Then
                        Dim sInput As String = result.Substring(iPos + 7, 1)
                        Dim oMQtttMsg As New MqttReport

                        If MQTTReceiveDictionary.TryGetValue(_topic, oMQtttMsg) Then
                            ' LastDate is refreshed on every successful read, but the device value
                            ' is set only when the input character changes.
                            oMQtttMsg.LastDate = Now
                            If oMQtttMsg.Payload <> sInput Then
                                oMQtttMsg.Payload = sInput
                                SetDeviceValueString(oMQtttMsg)
                            End If
                        End If
                        oMQtttMsg = Nothing
                    End If
                Catch ex As Exception
                End Try
            End Using
        End If
    End Sub
End Class

''' <summary>
''' Holds the settings of one discovered device. DefiningTopic is set only by the constructor.
''' </summary>
Class HomeAssistantDefinition
    Dim iDeviceType As MqttAppModule.StatusTypes        'Device type from the config string used excusively in the save routine
    Dim sPubTopic As String = ""
    Dim sSubTopic As String
    Dim vsp As New List(Of String)
    Dim vgp As New List(Of String)
    Dim sSuffix As String
    Dim sScale As String = ""
    Dim sOffset As String = ""
    Dim sName As String
    Dim sPayloadTemplate As String = ""
    Dim sMaxTemp As String = ""
    Dim sMinTemp As String = ""
    Dim sMaxHumidity As String = ""
    Dim sMinHumidity As String = ""
    ''' <summary>
    ''' Parent, SubTopic, Suffix and Name start as Nothing, while the other string settings start as
    ''' "".
    ''' </summary>
    Dim sParent As String
    Dim sHomeAssistantType As String = ""
    Dim sConfigTopic As String = ""

    Public Sub New(sTopic As String)
        sConfigTopic = sTopic
    End Sub
    Public Property DeviceType As MqttAppModule.StatusTypes        'Device type from the config string used excusively in the save routine
        Get
            Return iDeviceType
        End Get
        Set(value As MqttAppModule.StatusTypes)
            iDeviceType = value
        End Set
    End Property

    Public ReadOnly Property DefiningTopic As String
        Get
            Return sConfigTopic
        End Get
    End Property
    Public Property Parent As String
        Get
            Return sParent
        End Get
        Set(value As String)
            sParent = value
        End Set
    End Property
    Public Property SubTopic As String
        Get
            Return sSubTopic
        End Get
        Set(value As String)
            sSubTopic = value
        End Set
    End Property
    Public Property PubTopic As String
        Get
            Return sPubTopic
        End Get
        Set(value As String)
            sPubTopic = value
        End Set
    End Property
    Public Property Name As String
        Get
            Return sName
        End Get
        Set(value As String)
            sName = value
        End Set
    End Property
    Public Property HomeAssistantType As String
        Get
            Return sHomeAssistantType
        End Get
        Set(value As String)
            sHomeAssistantType = value
        End Set
    End Property
    Public Property Suffix As String
        Get
            Return sSuffix
        End Get
        Set(value As String)
            sSuffix = value
        End Set
    End Property
    Public Property MaxTemp As String
        Get
            Return sMaxTemp
        End Get
        Set(value As String)
            sMaxTemp = value
        End Set
    End Property
    Public Property MinTemp As String
        Get
            Return sMinTemp
        End Get
        Set(value As String)
            sMinTemp = value
        End Set
    End Property
    Public Property MaxHumidity As String
        Get
            Return sMaxHumidity
        End Get
        Set(value As String)
            sMaxHumidity = value
        End Set
    End Property
    Public Property MinHumidity As String
        Get
            Return sMinHumidity
        End Get
        Set(value As String)
            sMinHumidity = value
        End Set
    End Property
    Public Property Scale As String
        Get
            Return sScale
        End Get
        Set(value As String)
            sScale = value
        End Set
    End Property
    Public Property Offset As String
        Get
            Return sOffset
        End Get
        Set(value As String)
            sOffset = value
        End Set
    End Property
    Public Property PayloadTemplate As String
        Get
            Return sPayloadTemplate
        End Get
        Set(value As String)
            sPayloadTemplate = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the live list, so items added by callers change this object. The setter
    ''' replaces the list outright.
    ''' </summary>
    Public Property VSPlist As List(Of String)
        Get
            Return vsp
        End Get
        Set(value As List(Of String))
            vsp = value
        End Set
    End Property
    Public Property VGPlist As List(Of String)
        Get
            Return vgp
        End Get
        Set(value As List(Of String))
            vgp = value
        End Set
    End Property


End Class
