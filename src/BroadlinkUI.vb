' Drives one Broadlink remote unit for a HomeSeer plugin: it finds and authorizes the device,
' learns and plays IR/RF codes, and publishes its temperature and humidity readings as virtual
' devices. Each instance is tied to one zero-based unit index and reads and writes that slot of
' the shared gArrBroadlink* arrays, which OnDeviceReady persists to the INI file. Control is
' mostly event driven: page postbacks start learning or playback, the library raises OnDeviceReady
' after authorization, and a polling timer reconnects and requests readings. Connection always
' goes through CreateClient, which falls back to ScanForDevice; that blocks until the authorized
' flag set in OnDeviceReady appears. Status text goes through Feedback to the console and to the
' page held in Ajax.
Imports Broadlink.NET
Imports HomeSeerAPI
Imports VALNEVIA.clsJSONDataHandler
Imports VALNEVIA.clsJsonDefaultDTO
Imports VALNEVIA.hsCommon
Imports VALNEVIA.MqttAppModule
Imports Newtonsoft.Json
Imports System.Net
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text
Imports System.Timers

Public Class BroadlinkUI

    ''' <summary>
    ''' Per-instance authorization flags, indexes 0 to 10. ScanForDevice clears this unit's slot and
    ''' polls it, and OnDeviceReady sets it.
    ''' </summary>
    Dim bBroadlinkAuthorized(10) As Boolean
    ''' <summary>
    ''' Cleared before each add, so it holds at most the latest discovered device; a non-zero count
    ''' makes BroadlinkDiscoverAsync dispose the old discovery client.
    ''' </summary>
    Dim cmbDevices As New List(Of BroadlinkDevice)
    Dim WithEvents RMDevice As Broadlink.NET.RMDevice
    Dim WithEvents DiscoverClient As Broadlink.NET.Client
    Dim Ajax As LocalASP
    ''' <summary>
    ''' Fires every 150000 ms (2.5 minutes) to reconnect and poll sensors.
    ''' </summary>
    Dim WithEvents sensorTimer As Timers.Timer
    ''' <summary>
    ''' Zero-based slot in the shared global arrays; console messages show it plus one.
    ''' </summary>
    Dim iBroadlinkUnit As Integer

    Public Sub New(iUnit As Integer)
        iBroadlinkUnit = iUnit
        ' Enabled at construction with AutoReset, so polling starts without any other call.
        sensorTimer = New Timers.Timer(150000) With {
            .AutoReset = True,
            .Enabled = True
        }

    End Sub

    ''' <summary>
    ''' Exceptions are swallowed, so a second call, when sensorTimer is already Nothing, fails
    ''' quietly at Stop.
    ''' </summary>
    Public Sub Destory()
        Try
            sensorTimer.Stop()
            sensorTimer = Nothing
            RMDevice = Nothing
            Ajax = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the item belongs to this unit's page controls, so the caller stops
    ''' looking, and False otherwise.
    ''' </summary>
    Friend Function BroadlinkPostBack(sItem As String, sValue As String, oTCP As LocalASP) As Boolean
        Ajax = oTCP
        Dim Unit As String
        ' Unit 0 uses bare control names and other units append their index, e.g. unit 2 answers
        ' to "BroadlinkIP2".
        If iBroadlinkUnit = 0 Then
            Unit = ""
        Else
            Unit = iBroadlinkUnit.ToString
        End If
        Select Case sItem
            Case "Broadlink_Learn_IR"
                ' Learning items are only acted on by the active unit, but True is still returned
                ' so other units do not handle them.
                If gBroadlinkActiveUnit = iBroadlinkUnit Then
                    BroadlinkLearnIRAsync()
                End If
                Return True

            Case "Broadlink_Learn_RF_FREQ"
                If gBroadlinkActiveUnit = iBroadlinkUnit Then
                    BroadlinkLearnRFAsync()
                End If
                Return True

            Case "Broadlink_Learn_RF_CODE"
                If gBroadlinkActiveUnit = iBroadlinkUnit Then
                    BroadlinkLearnRFCodeAsync()
                End If
                Return True

            Case "Broadlink_Cancel_Learn"
                If gBroadlinkActiveUnit = iBroadlinkUnit Then
                    Feedback("")
                    BroadlinkCancelLearnAsync()
                End If
                Return True

            Case "BroadlinkIP" & Unit
                gArrBroadlinkIP(iBroadlinkUnit) = sValue
                Dim fullsValue As String
                If sValue = "" Then
                    fullsValue = sValue    'Value = "1.2.3.4:0"
                ElseIf InStr(sValue, ":") = 0 Then  ' if use has only inputs IP and not port number, add the standard port number
                    fullsValue = sValue & ":80"
                Else
                    fullsValue = sValue
                End If
                ' All units' IPs are stored as one quoted, ";"-joined value, e.g. slots "a" and ""
                ' give "a;" in quotes, so positions match the other Broadlink keys.
                hs.SaveINISetting("General", "BroadlinkEndPoint", """" & Join(gArrBroadlinkIP, ";") & """", MQTT_INI_FILE)
                Return True

            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Runs on a timer thread. The first tick after start or reset has no RMDevice and tries to
    ''' connect, which can block up to 5 seconds inside ScanForDevice.
    ''' </summary>
    Private Sub sensorTimer_Elapsed(ByVal Sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles sensorTimer.Elapsed
        If RMDevice Is Nothing Then
            CreateClient()
        End If
        If RMDevice IsNot Nothing Then
            ' The timer stops for good on the device type string "RM4C mini" and is not restarted
            ' in this class.
            If RMDevice.ToString = "RM4C mini" Then
                sensorTimer.Stop()
            Else
                ' Readings are not requested while learning is active, so they don't interleave
                ' with the learn exchange; results arrive through OnTemperature and OnHumidity.
                If gLearningInProcess = False Then
                    RMDevice.GetTemperatureAsync()
                End If
            End If
        End If

    End Sub

    Public Function BroadlinkDeviceTypeName() As String
        If RMDevice IsNot Nothing Then
            Return RMDevice.ToString
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Rewrites a stored hex code two digits at a time: the first four bytes are a header where
    ''' only the second (the repeat count) changes, and each later non-zero byte has sPulse added.
    ''' </summary>
    Private Function TweakCode(ByVal sHexCode As String, ByVal sRepeat As String, ByVal sPulse As String) As String
        Dim oCode As New System.Text.StringBuilder
        ' With a pulse of 0 every data byte is copied as is, so only the repeat byte changes.
        Dim dblPulse As Integer = CInt(sPulse)
        For i As Integer = 0 To sHexCode.Length - 1 Step 2
            If i = 0 Then
                'Preamble and should not be changed
                oCode.Append(sHexCode.Substring(i, 2))
            ElseIf i = 2 Then
                'Repeat count replaced by the requested value
                oCode.Append(CInt(sRepeat).ToString("X2"))
            ElseIf i = 4 Then
                'Not to be changed
                oCode.Append(sHexCode.Substring(i, 2))
            ElseIf i = 6 Then
                'Not to be changed
                oCode.Append(sHexCode.Substring(i, 2))
            Else
                'Each set of two digits
                If dblPulse = 0 Then
                    oCode.Append(sHexCode.Substring(i, 2))
                Else
                    'Adjust each decimal pulse by adding the adjustment to the current pulse, if it was not zero
                    Dim sCurrent As String = sHexCode.Substring(i, 2)
                    Dim iDecimal As Integer = Convert.ToInt32(sCurrent, 16)
                    ' A zero byte marks a 16-bit pulse written as 00 MSB LSB, unless the next byte
                    ' is also zero.
                    If iDecimal = 0 Then
                        ' A zero in the last byte position ends the loop, so that byte is not
                        ' copied.
                        If i < sHexCode.Length - 2 Then
                            If sHexCode.Substring(i + 2, 2) = "00" Then
                                'Keep a zero if the next is also a zero
                                oCode.Append(sHexCode.Substring(i, 2))
                            Else
                                'if the pulse is decimal 256 or more, it is written as 3 bytes, similar to MSBFIRST, and i is advanced to compensate
                                sCurrent = sHexCode.Substring(i + 2, 4)
                                ' Example with sPulse 2: "00 01 20" reads 0x0120 = 288, becomes
                                ' 290 and is written as "00 01 22".
                                iDecimal = Convert.ToInt32(sCurrent, 16)
                                iDecimal = iDecimal + dblPulse
                                oCode.Append("00")
                                Dim msb As Integer = iDecimal >> 8
                                Dim lsb As Integer = iDecimal - (msb << 8)
                                oCode.Append(msb.ToString("X2"))
                                oCode.Append(lsb.ToString("X2"))
                                ' Skips the two bytes just consumed; the loop's Step 2 then moves
                                ' past the last one.
                                i = i + 4
                            End If
                        Else
                            Exit For
                        End If
                    Else
                        ' Example with sPulse 2: "12" (18) becomes 20 and is written "14".
                        iDecimal = iDecimal + dblPulse
                        oCode.Append(iDecimal.ToString("X2"))
                    End If
                End If
            End If
        Next
        Return oCode.ToString
    End Function

    ''' <summary>
    ''' Returns True only when an RMDevice exists and this unit has a stored device id whose first
    ''' four bytes are not all zero; otherwise it rescans, so a zero id forces reauthorization each
    ''' call.
    ''' </summary>
    Private Function CreateClient() As Boolean
        ' Units with no id slot loaded cannot connect and return False without scanning.
        If iBroadlinkUnit >= gArrBroadlinkDeviceId.Length OrElse
            gArrBroadlinkDeviceId(iBroadlinkUnit) Is Nothing Then
            Return False
        End If
        Dim NoDeviceId As Boolean = (gArrBroadlinkDeviceId(iBroadlinkUnit)(0) = 0 AndAlso
            gArrBroadlinkDeviceId(iBroadlinkUnit)(1) = 0 AndAlso
            gArrBroadlinkDeviceId(iBroadlinkUnit)(2) = 0 AndAlso
            gArrBroadlinkDeviceId(iBroadlinkUnit)(3) = 0)
        If RMDevice IsNot Nothing AndAlso
                Not NoDeviceId Then
            Return True
        Else
            Return ScanForDevice()
        End If
    End Function

    ''' <summary>
    ''' Builds a new RMDevice from the saved type, IP (port forced to 80) and MAC, starts
    ''' authorization, then polls for up to 50 × 100 ms = 5 seconds while blocking the calling
    ''' thread.
    ''' </summary>
    Private Function ScanForDevice() As Boolean
        Dim bConnected As Boolean = True
        gArrBroadlinkEndPoint(iBroadlinkUnit) = New IPEndPoint(IPAddress.Parse(IPOnly(gArrBroadlinkIP(iBroadlinkUnit))), 80)

        Dim RFDeviceType As Integer
        ' The type threshold selects the constructor argument: e.g. type &H5F36 gives 4 and &H2737
        ' gives 2.
        If gArrBroadlinkDeviceType(iBroadlinkUnit) > &H5000 Then
            RFDeviceType = 4
        Else
            RFDeviceType = 2
        End If
        RMDevice = New Broadlink.NET.RMDevice(CShort(RFDeviceType))
        RMDevice.DeviceType = CShort(gArrBroadlinkDeviceType(iBroadlinkUnit))
        RMDevice.EndPoint = gArrBroadlinkEndPoint(iBroadlinkUnit)
        RMDevice.MacAddress = gArrBroadlinkMAC(iBroadlinkUnit)
        Dim bAuthorized As Boolean = True
        ' Cleared before AuthorizeAsync so only a success from this attempt, signalled by
        ' OnDeviceReady on this unit's instance, ends the wait.
        bBroadlinkAuthorized(iBroadlinkUnit) = False
        RMDevice.AuthorizeAsync()
        Dim iTime As Integer
        For iTime = 1 To 50
            If bBroadlinkAuthorized(iBroadlinkUnit) Then
                Return True
            End If
            Threading.Thread.Sleep(100)
        Next
        Feedback("Broadlink Device has not responded to authorization request")
        bConnected = False
        Return bConnected
    End Function

    ''' <summary>
    ''' Adopts a device supplied by discovery and starts its authorization; completion arrives
    ''' through RMDevice_OnDeviceReady.
    ''' </summary>
    Public Sub Authorize(ByVal device As RMDevice)
        RMDevice = device
        RMDevice.AuthorizeAsync()

    End Sub

    ''' <summary>
    ''' Discovery raises this on the instance that owns DiscoverClient (unit 0 only), so the
    ''' matching unit is found by IP and its own instance is asked to authorize.
    ''' </summary>
    Public Sub Client_DeviceHandler(ByVal sender As Object, ByVal device As Broadlink.NET.BroadlinkDevice) Handles DiscoverClient.DeviceHandler
        cmbDevices.Clear()
        cmbDevices.Add(device)
        Dim sIP As String = IPOnly(device.EndPoint.ToString)
        Dim iUnit As Integer = FindUnitIndex(sIP)
        If iUnit = -1 Then
            Feedback("Broadlink device " & sIP & " exceeds provision of max 5 units")
            Exit Sub
        End If

        gArrBroadlinkMAC(iUnit) = device.MacAddress
        gArrBroadlinkEndPoint(iUnit) = device.EndPoint

        ' Authorizing through the unit's own instance makes its RMDevice handlers receive the
        ' later device events.
        oBroadlinkUI(iUnit).Authorize(device)
        Dim sFeedback As String = "Device " & device.ToString & " found at " +
                                    device.EndPoint.ToString + " MAC " + device.MacAddressStr
        Console.WriteLine((iBroadlinkUnit + 1).ToString & ": Discovered " & sFeedback)
        gArrDiscoveryFeedback(iUnit) = sFeedback
        Dim oStr As New Text.StringBuilder
        ' Rebuilds one message from every unit's discovery text; "<br>" goes before each non-empty
        ' entry except index 0.
        For i As Integer = 0 To gArrDiscoveryFeedback.Length - 1
            If gArrDiscoveryFeedback(i) <> "" Then
                If i > 0 Then oStr.Append("<br>")
                oStr.Append(gArrDiscoveryFeedback(i))
            End If
        Next
        Feedback(oStr.ToString)
        oStr = Nothing
        If Ajax IsNot Nothing Then
            Ajax.BroadlinkUpdateStatus()
            Ajax.BroadlinkUpdateIP(iUnit)
        End If
    End Sub

    ''' <summary>
    ''' A zero reading is ignored. The first non-zero reading for a topic
    ''' "Broadlink/&lt;ip&gt;/temperature" creates, registers and saves a virtual device; later
    ''' readings only update its value.
    ''' </summary>
    Public Sub RMDevice_OnTemperature(ByVal sender As Object, ByVal temperatureC As Single) Handles RMDevice.OnTemperature
        If temperatureC <> 0 Then
            Dim Receive As New MqttReport
            Dim sSource As String = "Broadlink/" & IPOnly(gArrBroadlinkIP(iBroadlinkUnit))
            Dim sFunc As String = "temperature"
            Dim sTopic As String = sSource & "/" & sFunc
            Dim iParent As Integer = -1
            ' The dictionary lookup makes creation happen once per topic; the parent device for
            ' the IP is also created on demand.
            If Not MQTTReceiveDictionary.TryGetValue(sTopic, Receive) Then
                If Not ParentDictionary.TryGetValue(sSource, iParent) Then
                    iParent = NewParent(sSource)
                End If

                Receive = New MqttReport()
                With Receive
                    .Init()
                    .Source = sTopic
                    .StatusType = StatusTypes.Number
                    .Accept = True
                    .PluginDevice = 1
                    .Misc = CInt(DEFAULTMISC Or 256L)
                    Dim NewRef As Integer = UseNextVirtualDevice(sSource & "-" & sFunc,
                                                              sTopic, sFunc, iParent, False)
                    .Ref = NewRef
                    AddToMQTTRefDictionary(NewRef, .Source)
                    MQTTReceiveDictionaryAdd(.Source, Receive)
                    UpdateDeviceProperties(Receive, False)
                    ThermometerIcons(NewRef)
                    ' The status graphics are read, cleared and added back with two decimal places
                    ' so fractional temperatures display.
                    Dim graphics As List(Of HomeSeer.PluginSdk.Devices.StatusGraphic) = CType(hs.GetPropertyByRef(NewRef, HomeSeer.PluginSdk.Devices.EProperty.StatusGraphics), List(Of HomeSeer.PluginSdk.Devices.StatusGraphic))
                    hs.ClearStatusGraphicsByRef(NewRef)
                    For Each sg As HomeSeer.PluginSdk.Devices.StatusGraphic In graphics
                        sg.TargetRange.DecimalPlaces = 2
                        hs.AddStatusGraphicToFeature(NewRef, sg)
                    Next
                End With
                Database.SaveReceive(Receive)
            End If
            Receive.Payload = temperatureC.ToString

            ' Accept is set True on creation but read from the stored report on later calls, so a
            ' stored False suppresses updates.
            If Receive.Accept Then
                SetDeviceValueString(Receive)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same creation and update path as temperature, using topic suffix "humidity" and one water
    ''' graphic covering 0 to 100.
    ''' </summary>
    Public Sub RMDevice_OnHumidity(ByVal sender As Object, ByVal humidity As Single) Handles RMDevice.OnHumidity
        If humidity <> 0 Then
            Dim Receive As New MqttReport
            Dim sSource As String = "Broadlink/" & IPOnly(gArrBroadlinkIP(iBroadlinkUnit))
            Dim sFunc As String = "humidity"
            Dim sTopic As String = sSource & "/" & sFunc
            Dim iParent As Integer = -1
            If Not MQTTReceiveDictionary.TryGetValue(sTopic, Receive) Then
                If Not ParentDictionary.TryGetValue(sSource, iParent) Then
                    iParent = NewParent(sSource)
                End If

                Receive = New MqttReport()
                With Receive
                    .Init()
                    .Source = sTopic
                    .StatusType = StatusTypes.Number
                    .Accept = True
                    .PluginDevice = 1
                    .Misc = CInt(DEFAULTMISC Or 256L)
                    Dim NewRef As Integer = UseNextVirtualDevice(sSource & "-" & sFunc,
                                                              sTopic, sFunc, iParent, False)
                    .Ref = NewRef
                    AddToMQTTRefDictionary(NewRef, .Source)
                    MQTTReceiveDictionaryAdd(.Source, Receive)
                    UpdateDeviceProperties(Receive, False)
                    hs.AddStatusGraphicToFeature(NewRef, New HomeSeer.PluginSdk.Devices.StatusGraphic("/images/HomeSeer/status/water.gif", 0, 100))
                End With
                Database.SaveReceive(Receive)
            End If
            Receive.Payload = humidity.ToString
            If Receive.Accept Then
                SetDeviceValueString(Receive)
            End If
        End If
    End Sub

    ''' <summary>
    ''' First stage of RF learning: the frequency was captured, so the page switches its RF button
    ''' to the code step (state 1).
    ''' </summary>
    Public Sub RMDevice_OnRawRFDataFirst(ByVal sender As Object, ByVal data() As Byte) Handles RMDevice.OnRawRFDataFirst
        Ajax.BroadlinkUpdateRFLearnButton(1)
        Feedback("Frequency Learned.  Click Plugin Learn RF Code button, then Remote button")
    End Sub

    ''' <summary>
    ''' Second stage: the code was captured; the button returns to state 0 and the raw bytes arrive
    ''' later through OnRawData.
    ''' </summary>
    Private Sub RMDevice_OnRawRFDataSecond(sender As Object, data() As Byte) Handles RMDevice.OnRawRFDataSecond
        Ajax.BroadlinkUpdateRFLearnButton(0)
        Feedback("Code Learned.  Retrieving the RF Code.")
    End Sub

    ''' <summary>
    ''' Learned IR or RF bytes are handed to the page handler, which owns storing them.
    ''' </summary>
    Public Sub RMDevice_OnRawData(ByVal sender As Object, ByVal data() As Byte) Handles RMDevice.OnRawData
        Ajax.AddCommand(data)
    End Sub

    ''' <summary>
    ''' Matches on the IP part only, so stored "ip:80" matches a bare "ip".
    ''' </summary>
    Private Function FindUnitIndex(ByVal thisIP As String) As Integer
        Dim iUnit As Integer = -1
        For i As Integer = 0 To gArrBroadlinkIP.Length - 1
            If IPOnly(gArrBroadlinkIP(i)) = thisIP Then
                iUnit = i
                Exit For
            End If
        Next i
        ' An unknown IP gets a new slot at the current array length after RedimBroadlink, so the
        ' result is never -1.
        If iUnit = -1 Then
            iUnit = gArrBroadlinkIP.Length
            RedimBroadlink(iUnit)
            gArrBroadlinkIP(iUnit) = thisIP
        End If
        Return iUnit
    End Function

    ''' <summary>
    ''' Runs on the unit's own instance after authorization. It records the device identity in this
    ''' unit's slots and rewrites all Broadlink INI keys.
    ''' </summary>
    Public Sub OnDeviceReady(ByVal oRMDevice As RMDevice)
        Dim iUnit As Integer = iBroadlinkUnit
        RMDevice = oRMDevice
        gArrBroadlinkMAC(iUnit) = RMDevice.MacAddress
        gArrBroadlinkMACstr(iUnit) = RMDevice.MacAddressStr
        gArrBroadlinkEndPoint(iUnit) = RMDevice.EndPoint
        gArrBroadlinkDeviceType(iUnit) = CUShort(RMDevice.DeviceType)
        gArrBroadlinkDeviceId(iUnit) = RMDevice.DeviceId
        gArrBroadlinkEncryptionKey(iUnit) = RMDevice.EncryptionKey
        ' The IP slot is replaced by the endpoint string, which includes the port.
        gArrBroadlinkIP(iUnit) = gArrBroadlinkEndPoint(iUnit).ToString
        ' strMAC is reused as scratch for each saved list; it has one entry per IP slot so each
        ' ";"-joined value keeps unit positions aligned.
        Dim strMAC(gArrBroadlinkIP.Length - 1) As String
        For iAddr As Integer = 0 To gArrBroadlinkIP.Length - 1
            ' Slots with no IP write an empty entry, so unused units don't have their byte arrays
            ' converted.
            If gArrBroadlinkIP(iAddr) <> "" Then
                strMAC(iAddr) = gArrBroadlinkMAC(iAddr).ByteToHex
            Else
                strMAC(iAddr) = ""
            End If
        Next
        hs.SaveINISetting("General", "BroadlinkMAC", """" & Join(strMAC, ";") & """", MQTT_INI_FILE)
        hs.SaveINISetting("General", "BroadlinkEndPoint", """" & Join(gArrBroadlinkIP, ";") & """", MQTT_INI_FILE)
        For iAddr As Integer = 0 To gArrBroadlinkIP.Length - 1
            ' Device types are written for every slot, including empty ones.
            strMAC(iAddr) = gArrBroadlinkDeviceType(iAddr).ToString
        Next
        hs.SaveINISetting("General", "BroadlinkDeviceType", """" & Join(strMAC, ";") & """", MQTT_INI_FILE)
        hs.SaveINISetting("General", "BroadlinkMACstr", """" & Join(gArrBroadlinkMACstr, ";") & """", MQTT_INI_FILE)
        For iAddr As Integer = 0 To gArrBroadlinkIP.Length - 1
            If gArrBroadlinkIP(iAddr) <> "" Then
                strMAC(iAddr) = gArrBroadlinkDeviceId(iAddr).ByteToHex
            Else
                strMAC(iAddr) = ""
            End If
        Next
        hs.SaveINISetting("General", "BroadlinkDeviceId", """" & Join(strMAC, ";") & """", MQTT_INI_FILE)
        For iAddr As Integer = 0 To gArrBroadlinkIP.Length - 1
            If gArrBroadlinkIP(iAddr) <> "" AndAlso gArrBroadlinkEncryptionKey(iAddr) IsNot Nothing Then
                strMAC(iAddr) = gArrBroadlinkEncryptionKey(iAddr).ByteToHex
            Else
                strMAC(iAddr) = ""
            End If
        Next
        hs.SaveINISetting("General", "BroadlinkeEncryptionKey", """" & Join(strMAC, ";") & """", MQTT_INI_FILE)


        ' Releases the wait loop in ScanForDevice on this instance.
        bBroadlinkAuthorized(iUnit) = True
        If Ajax IsNot Nothing Then
            Ajax.BroadlinkUpdateStatus()
            Ajax.BroadlinkUpdateIP(iUnit)
        End If
    End Sub

    ''' <summary>
    ''' The endpoint picks the unit, and the work is passed to that unit's instance because this
    ''' event can fire on another instance, such as unit 0 after discovery.
    ''' </summary>
    Private Sub RMDevice_OnDeviceReady(ByVal sender As Object, ByVal e As System.EventArgs) Handles RMDevice.OnDeviceReady
        Dim IP As String = IPOnly(RMDevice.EndPoint.ToString)
        Dim iUnit As Integer = FindUnitIndex(IP)
        If iUnit = -1 Then
            Feedback("Broadlink device " & IP & " not found in list of IP's")
            Exit Sub
        End If
        oBroadlinkUI(iUnit).OnDeviceReady(RMDevice)
    End Sub

    ''' <summary>
    ''' An empty string is not logged but is still sent to the page, which clears the feedback area.
    ''' </summary>
    Private Sub Feedback(ByVal sText As String)
        If sText <> "" Then
            Console.WriteLine((iBroadlinkUnit + 1).ToString & ": " & sText)
        End If
        If Ajax IsNot Nothing Then
            Ajax.BroadlinkUpdateFeedback(sText)
        End If
    End Sub

    ''' <summary>
    ''' Stores the page handler for later feedback, then connects directly by IP (CreateClient
    ''' rescans if the id is still zero) and finally runs discovery.
    ''' </summary>
    Friend Async Function BroadlinkScanAsync(oTCP As LocalASP) As Task(Of String)
        Ajax = oTCP  ' This adds the ajax process
        ScanForDevice()
        CreateClient()
        Await BroadlinkDiscoverAsync
        Return ""

    End Function
    Friend Async Function BroadlinkDiscoverAsync() As Task(Of String)
        ' Only unit 0 owns the discovery client; other units return at once.
        If iBroadlinkUnit <> 0 Then
            Return ""
        End If
        ' A client that has already reported a device is disposed and replaced so each scan starts
        ' fresh; disposal errors are ignored.
        If cmbDevices.Count > 0 Then
            Try
                DiscoverClient.Dispose()
                DiscoverClient = Nothing
            Catch ex As Exception
            End Try
        End If
        If DiscoverClient Is Nothing Then
            DiscoverClient = New Broadlink.NET.Client
        End If
        ' Discovery uses unit 0's stored IP; found devices arrive through Client_DeviceHandler.
        Await DiscoverClient.DiscoverAsync(gArrBroadlinkIP(iBroadlinkUnit))
        Return ""
    End Function


    ''' <summary>
    ''' Needs a code name and a connected device. It marks learning active, which pauses sensor
    ''' polling, and the learned bytes come back through OnRawData.
    ''' </summary>
    Public Async Function BroadlinkLearnIRAsync() As Task(Of String)
        If gBroadlinkCodeName = "" Then
            Feedback("Code name has not been entered")
            Return ""
        End If
        If Not CreateClient() Then
            Return ""
        End If
        gLearningInProcess = True
        gBroadlinkLeanType = BroadlinkLeanType.IR
        Feedback("Press the button on IR remote")

        Await RMDevice.EnterIRLearningModeAsync
        Return ""
    End Function

    ''' <summary>
    ''' Starts the frequency step of RF learning; OnRawRFDataFirst reports its end and enables the
    ''' code step.
    ''' </summary>
    Public Async Function BroadlinkLearnRFAsync() As Task(Of String)
        If gBroadlinkCodeName = "" Then
            Feedback("Code name has not been entered")
            Return ""
        End If
        If Not CreateClient() Then
            Return ""
        End If
        gLearningInProcess = True
        gBroadlinkLeanType = BroadlinkLeanType.RF
        Feedback("Press the RF Remote button for several seconds, then release.  Repeat as needed.")
        Await RMDevice.EnterRFLearningModeAsync
        Return ""
    End Function

    ''' <summary>
    ''' Second RF step; gLearningInProcess is left as set by the frequency step.
    ''' </summary>
    Public Async Function BroadlinkLearnRFCodeAsync() As Task(Of String)
        If gBroadlinkCodeName = "" Then
            Feedback("Code name has not been entered")
            Return ""
        End If
        If Not CreateClient() Then
            Return ""
        End If
        gBroadlinkLeanType = BroadlinkLeanType.RF
        Feedback("Short Press RF button")
        Await RMDevice.EnterRFLearningCodeModeAsync
        Return ""
    End Function

    ''' <summary>
    ''' Leaves learning mode on the device, resumes sensor polling and resets the RF button.
    ''' </summary>
    Public Async Function BroadlinkCancelLearnAsync() As Task(Of String)
        If Not CreateClient() Then
            Return ""
        End If
        Await RMDevice.ExitLearningModeAsync
        gLearningInProcess = False
        Ajax.BroadlinkUpdateRFLearnButton(0)
        Return ""
    End Function

    ''' <summary>
    ''' selected has the form "section|a|b" and is looked up as key "a|b" under that section of
    ''' BROADLINK.ini. A stored value "hex|repeat|pulse" is sent through TweakCode, with pulse
    ''' defaulting to "0".
    ''' </summary>
    Public Async Function BroadlinkPlayCodeAsync(selected As String) As Task(Of String)
        If selected = "" Then
            Feedback("Code name has not been entered")
            Return ""
        End If
        If Not CreateClient() Then
            Return ""
        End If
        'GET THE CODE HERE
        'Add Tweaking repeats and pulse adjustment
        Dim sSource() As String = selected.Split("|"c)
        Dim sCode As String = hs.GetINISetting(sSource(0), sSource(1) & "|" & sSource(2), "", "BROADLINK.ini")
        Dim sCodes As String() = sCode.Split("|"c)
        ' A stored value with no "|" is sent unchanged. An empty stored value splits to one empty
        ' part and reaches the not-learned branch.
        If sCodes.Length > 1 Then
            Dim sRepeat As String = sCodes(1)
            Dim sPulse As String = "0"
            If sCodes.Length > 2 Then
                sPulse = sCodes(2)
            End If
            sCode = TweakCode(sCodes(0), sRepeat, sPulse)
        End If
        If sCode = "" Then
            Feedback("Code " & selected & " has not been learned")
            hsWritelog(PLUGIN_NAME, "IR/RF Code " & selected & " host not been learned, unable to send code.")
            Return ""
        End If
        ' The hex text is converted to bytes and sent; the page's code list is then refreshed if a
        ' page is attached.
        Await RMDevice.SendRemoteCommandAsync(sCode.HexToBytes)
        If Ajax IsNot Nothing Then Ajax.BroadlinkUpdateCodeSelect()
        Return ""
    End Function


    ''' <summary>
    ''' Same lookup as BroadlinkPlayCodeAsync, but repeat and pulse come from the caller and any
    ''' stored repeat or pulse is ignored.
    ''' </summary>
    Public Async Function BroadlinkPlayTweakedCodeAsync(selected As String, sRepeat As String, sPulse As String) As Task(Of String)
        If selected = "" Then
            hsWritelog("zalreVex Debug", "BroadlinkPlayTweakedCodeAsync has no code selected")
            Return ""
        End If
        If Not CreateClient() Then
            hsWritelog("zalreVex Debug", "BroadlinkPlayTweakedCodeAsync Broadlink client not available")
            Return ""
        End If
        'GET THE CODE HERE
        'Add Tweaking repeats and pulse adjustment
        Dim sSource() As String = selected.Split("|"c)
        Dim sCode As String = hs.GetINISetting(sSource(0), sSource(1) & "|" & sSource(2), "", "BROADLINK.ini")
        sCode = sCode.Split("|"c)(0)
        If sCode = "" Then
            hsWritelog("zalreVex Debug", "BroadlinkPlayTweakedCodeAsync Code " & selected & " has not yet been learned")
            Return ""
        End If
        ' Codes shorter than six hex digits are rejected because TweakCode copies the third byte
        ' unchecked.
        If sCode.Length < 6 Then
            hsWritelog("zalreVex Debug", "BroadlinkPlayTweakedCodeAsync Code " & selected & " is too short in library")
            Return ""
        End If
        ' Here the repeat and pulse come from the caller, and only the hex part of the stored
        ' value is used as the code.
        Dim sTweakCode As String = TweakCode(sCode, sRepeat, sPulse)
        Await RMDevice.SendRemoteCommandAsync(sTweakCode.HexToBytes)
        Return ""
    End Function


End Class
