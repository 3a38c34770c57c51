''' <summary>
''' Turns a device-list JSON received over MQTT into HomeSeer parent devices and per-field feature
''' reports for window blinds. SetupBlinds marks the topic's ":mac" list report as the elevated
''' parent, then walks every "mac" entry after "data":. It records each non-gateway MAC and
''' deviceType in arrBlindsMAC, and for each plain blind it gets or creates a parent device before
''' calling AddBlindsDevice. AddBlindsDevice reads the deviceType back from arrBlindsMAC, so the MAC
''' must be stored first, which SetupBlinds does. It then builds eight feature reports, with value
''' maps and WriteDevice templates carrying gBlindsAccessToken, in MQTTReceiveDictionary and the
''' database.
''' </summary>
Module Blinds

    ''' <summary>
    ''' deviceType codes are compared as plain strings with the "deviceType" value read from the
    ''' JSON. Gateway entries are skipped entirely, and only the blind code leads to devices being
    ''' created.
    ''' </summary>
    Private Const DEVICE_TYPE_GATEWAY As String = "02000002"
    Private Const DEVICE_TYPE_BLIND As String = "10000000"
    Private Const DEVICE_TYPE_TDBU As String = "10000001"
    Private Const DEVICE_TYPE_DR As String = "10000002"

    ''' <summary>
    ''' One entry per distinct MAC of a non-gateway device, holding the deviceType first seen for
    ''' it. It stays Nothing until the first such device, grows by one slot per new MAC, and is read
    ''' by AddBlindsDevice to fill the deviceType in write templates.
    ''' </summary>
    Public arrBlindsMAC() As BlindsKeys = Nothing
    ''' <summary>
    ''' Concatenated into each write template when the template is built, so existing features keep
    ''' the token they were built with until AddBlindsDevice runs again with bUpdateTemplate True.
    ''' </summary>
    Public gBlindsAccessToken As String = ""

    ''' <summary>
    ''' Called with the topic a device list arrived on and its JSON text. bUpdateTemplate is passed
    ''' through so existing feature reports are rebuilt instead of kept. Running it again for known
    ''' devices reuses dictionary entries, so it does not duplicate parents.
    ''' </summary>
    Public Sub SetupBlinds(sMQTTTopic As String, sDeviceJSON As String, bUpdateTemplate As Boolean)

        Dim iRef As Integer = -1

        Dim oReport As New MqttReport

        Dim sSource As String

        ' The list report is keyed by the topic plus ":mac". The topic's own report is pointed at
        ' it through ElevateKeys and saved only when the value changes, so repeated calls do not
        ' rewrite the database.
        sSource = sMQTTTopic & ":mac"
        If MQTTReceiveDictionary.TryGetValue(sMQTTTopic, oReport) Then
            If oReport.ElevateKeys <> sSource Then
                oReport.ElevateKeys = sSource
                Database.SaveReceive(oReport)
            End If
        End If

        oReport = New MqttReport
        ' An existing list report only has its Elevate flag set. A missing one is created as a
        ' List / Parent_Link report, then added to the dictionary and persisted.
        If MQTTReceiveDictionary.TryGetValue(sSource, oReport) Then
            If oReport.Elevate <> 1 Then

                oReport.Elevate = 1
                Database.SaveReceive(oReport)

            End If

        Else

            oReport = New MqttReport
            With oReport
                .Init()
                .Source = sSource
                .Elevate = 1
                .StatusType = StatusTypes.List
                .PluginDevice = Enums.PluginDevice.Parent_Link
            End With

            MQTTReceiveDictionaryAdd(sSource, oReport)
            Database.SaveReceive(oReport)

        End If

        ' Creating all devices
        Dim sSearch As String
        Dim iDeviceStart As Integer

        Dim sMAC As String
        Dim sDeviceType As String

        Dim bFound As Boolean

        sSearch = sDeviceJSON
        ' InStr is 1-based and returns 0 when "data": is absent, in which case the loop never runs
        ' and nothing is created. Searching for "mac" from this position ignores any mac key that
        ' appears before the data section.
        iDeviceStart = InStr(sDeviceJSON, """data"":")
        Do While iDeviceStart > 0
            ' Each pass finds the next "mac" key at or after iDeviceStart. When none remain InStr
            ' returns 0, which ends the loop.
            iDeviceStart = InStr(iDeviceStart, sSearch, """mac""")
            If iDeviceStart > 0 Then
                ' Subtracting 1 turns the 1-based InStr position into a 0-based Substring index,
                ' so GetJSONItem sees text starting at this "mac" key. deviceType is read from the
                ' same slice, so it is the first deviceType at or after this MAC.
                sMAC = GetJSONItem("mac", sDeviceJSON.Substring(iDeviceStart - 1))
                sDeviceType = GetJSONItem("deviceType", sDeviceJSON.Substring(iDeviceStart - 1))
                ' Gateways are neither recorded nor created, but iDeviceStart is still advanced
                ' below, so the scan moves on.
                If sDeviceType <> DEVICE_TYPE_GATEWAY Then
                    ' Saving MAC address for ACK
                    If arrBlindsMAC Is Nothing Then
                        ' ReDim Preserve on a Nothing array creates a one-element array with upper
                        ' bound 0.
                        ReDim Preserve arrBlindsMAC(0)
                        Dim oNewMac As New BlindsKeys
                        oNewMac.mac = sMAC
                        oNewMac.deviceType = sDeviceType
                        arrBlindsMAC(0) = oNewMac
                    Else
                        bFound = False
                        ' Linear duplicate check by MAC. A MAC seen again keeps the deviceType
                        ' stored the first time.
                        For z = 0 To arrBlindsMAC.Length - 1
                            If arrBlindsMAC(z).mac = sMAC Then
                                bFound = True
                                Exit For
                            End If
                        Next
                        If Not bFound Then
                            ' The new upper bound equals the old length, so the array grows by
                            ' exactly one. For example, 3 entries become indices 0..3, and the new
                            ' item goes into Length - 1 = 3.
                            ReDim Preserve arrBlindsMAC(arrBlindsMAC.Length)
                            Dim oNewMac As New BlindsKeys
                            oNewMac.mac = sMAC
                            oNewMac.deviceType = sDeviceType
                            arrBlindsMAC(arrBlindsMAC.Length - 1) = oNewMac
                        End If
                    End If

                    ' End Saving

                    If sDeviceType = DEVICE_TYPE_BLIND Then

                        ' AddBlindsDevice parses the MAC back out of the text after ":mac-", so
                        ' this key layout must stay in step with that parsing.
                        sSource = sMQTTTopic & ":mac-" & sMAC
                        oReport = New MqttReport
                        If MQTTReceiveDictionary.TryGetValue(sSource, oReport) Then
                            ' An existing report with Ref -1 has no HomeSeer device linked yet, so
                            ' a parent is created for it here.
                            iRef = oReport.Ref
                            If iRef = -1 Then
                                ' Found it in the database so it wasn't in sync with the dictionary.
                                iRef = NewParent(sSource)
                            End If
                        Else
                            oReport = New MqttReport
                            With oReport
                                .Init()
                                iRef = NewParent(sSource)
                            End With

                        End If

                        If sDeviceType = DEVICE_TYPE_BLIND Then
                            AddBlindsDevice(sSource, iRef, bUpdateTemplate)

                        ElseIf sDeviceType = DEVICE_TYPE_TDBU Then

                        ElseIf sDeviceType = DEVICE_TYPE_DR Then

                        End If

                    End If

                End If
                ' 5 is the length of "mac" including its quotes. Skipping past this match lets the
                ' next InStr find the following device; without the step the same match would be
                ' found forever.
                iDeviceStart = iDeviceStart + 5
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Creates or rebuilds the eight feature reports of one blind under parent device iParentRef.
    ''' sTopic must contain a hyphen and ":mac-", otherwise the method returns early and creates
    ''' nothing.
    ''' </summary>
    Private Sub AddBlindsDevice(sTopic As String, iParentRef As Integer, bUpdateTemplate As Boolean)
        Dim iStart As Integer

        iStart = InStr(sTopic, "-")
        If iStart = 0 Then Exit Sub

        ' InStr gives the 1-based position iStart, so the first hyphen sits at 0-based index
        ' iStart - 1. Taking iStart - 5 characters from index 4 drops the first four characters
        ' and stops just before that hyphen. ":32100" is then appended to form the Topic used by
        ' the writable features.
        Dim sSendTopic As String = sTopic.Substring(4, iStart - 5) & ":32100"

        ' InStrRev finds the last ":mac-". For "T:mac-AB", iStart is 2, Substring(0, 1) gives "T",
        ' and Substring(6) gives "AB".
        iStart = InStrRev(sTopic, ":mac-")
        If iStart = 0 Then Exit Sub

        Dim sSource As String = sTopic.Substring(0, iStart - 1)
        Dim sMAC As String = sTopic.Substring(iStart + 4)
        Dim sDeviceType As String = ""
        ' When called from SetupBlinds the MAC has just been stored, so a match is found.
        ' sDeviceType stays empty only if no entry matches.
        For Each oMAC In arrBlindsMAC
            If oMAC.mac = sMAC Then
                sDeviceType = oMAC.deviceType
                Exit For
            End If
        Next

        ' The JSON WriteDevice command template. "~" is replaced per feature with the data key to
        ' write. <<$$UNIX:>> and $$CAPIVALUE: are left in place as tokens; this method does not
        ' fill them.
        Dim sSendTemplate As String = "{""msgType"":   ""WriteDevice""," &
                                        """mac"":""" & sMAC & """," &
                                        """deviceType"":""" & sDeviceType & """," &
                                        """AccessToken"": """ & gBlindsAccessToken & """," &
                                        """msgID"":""<<$$UNIX:>>""," &
                                        """data"":" &
                                        "{""~"":$$CAPIVALUE:}}"

        ' These are parallel arrays: key i uses status type i. The index test further down depends
        ' on voltageMode and wirelessMode being the last two of the eight.
        Dim aKeys() As String = {"type", "operation", "currentState", "currentPosition", "currentAngle", "batteryLevel", "voltageMode", "wirelessMode"}
        Dim aStatusTypes() As StatusTypes = {StatusTypes.List, StatusTypes.Button, StatusTypes.List, StatusTypes.Slider, StatusTypes.Slider, StatusTypes.Number, StatusTypes.List, StatusTypes.List}
        Dim sGraphicsPath As String = "/images/HomeSeer/status/"

        For iKey As Integer = 0 To aKeys.Length - 1
            Dim sSubKey As String = aKeys(iKey)
            Dim iRef As Integer
            Dim sVal As String = ""
            Dim sSubSource As String = sTopic & ":data:" & sSubKey
            Dim bHave As Boolean = False

            Dim oReport As New MqttReport

            ' With bUpdateTemplate True, the old Ref and Payload are carried over and the old
            ' report is removed, so the rebuilt report replaces it. With it False, the existing
            ' report is left untouched and skipped.
            If MQTTReceiveDictionary.TryGetValue(sSubSource, oReport) Then
                If bUpdateTemplate Then ' Means the template may have changed so must get rid of the old report
                    iRef = oReport.Ref
                    sVal = oReport.Payload
                    MQTTReceiveDictionaryRemove(sSubSource) ' Remove the old report
                Else
                    bHave = True
                End If
            Else
                ' No report exists yet, so Ref -1 makes the first six keys get a new virtual
                ' device below.
                iRef = -1
            End If

            If Not bHave Then
                oReport = New MqttReport

                With oReport
                    .Init()
                    .Payload = sVal
                    .Misc = DEFAULTMISC Or EnumMisc.HideWriteString
                    .StatusType = aStatusTypes(iKey)
                    .Broker = 0
                    .Source = sSubSource
                    .PluginDevice = Enums.PluginDevice.Field
                    .Topic = ""
                    .Template = ""
                    ' iKey > 5 matches only voltageMode and wirelessMode. They always end with Ref
                    ' -1 and Accept False, so they get no HomeSeer feature, even if a Ref was
                    ' carried over. Other keys reuse a carried-over Ref or get a new virtual
                    ' device under iParentRef.
                    If iKey > aKeys.Length - 3 Then
                        iRef = -1
                    ElseIf iRef = -1 Then
                        iRef = UseNextVirtualDevice(sTopic & "-" & sSubKey, sTopic, sSubKey, iParentRef, False)
                    End If
                    .Ref = iRef
                    .Accept = Not (iRef = -1)
                End With

                ' Maps the raw type values 1..14 to names. Each MQTTKey is the decimal string of
                ' its HSValue, which the graphics loop relies on when it calls GetVGP(i.ToString).
                If sSubKey = "type" Then
                    oReport.VgpMax = 14

                    Dim oVGP As New VGPItem
                    oVGP.HSControl = "RollerBlinds"
                    oVGP.HSStatus = "RollerBlinds"
                    oVGP.HSValue = 1
                    oVGP.MQTTKey = "1"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "VenetianBlinds"
                    oVGP.HSStatus = "VenetianBlinds"
                    oVGP.HSValue = 2
                    oVGP.MQTTKey = "2"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "RomanBlinds"
                    oVGP.HSStatus = "RomanBlinds"
                    oVGP.HSValue = 3
                    oVGP.MQTTKey = "3"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "HoneycombBlinds"
                    oVGP.HSStatus = "HoneycombBlinds"
                    oVGP.HSValue = 4
                    oVGP.MQTTKey = "4"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "Shangri-LaBlinds"
                    oVGP.HSStatus = "Shangri-LaBlinds"
                    oVGP.HSValue = 5
                    oVGP.MQTTKey = "5"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "RollerShutter"
                    oVGP.HSStatus = "RollerShutter"
                    oVGP.HSValue = 6
                    oVGP.MQTTKey = "6"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "RollerGate"
                    oVGP.HSStatus = "RollerGate"
                    oVGP.HSValue = 7
                    oVGP.MQTTKey = "7"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "Awning"
                    oVGP.HSStatus = "Awning"
                    oVGP.HSValue = 8
                    oVGP.MQTTKey = "8"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "?"
                    oVGP.HSStatus = "?"
                    oVGP.HSValue = 9
                    oVGP.MQTTKey = "9"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "Day-nightBlinds"
                    oVGP.HSStatus = "Day-nightBlinds"
                    oVGP.HSValue = 10
                    oVGP.MQTTKey = "10"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "DimmingBlinds"
                    oVGP.HSStatus = "DimmingBlinds"
                    oVGP.HSValue = 11
                    oVGP.MQTTKey = "11"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "Curtain"
                    oVGP.HSStatus = "Curtain"
                    oVGP.HSValue = 12
                    oVGP.MQTTKey = "12"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "Curtain(OpenLeft)"
                    oVGP.HSStatus = "Curtain(OpenLeft)"
                    oVGP.HSValue = 13
                    oVGP.MQTTKey = "13"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "Curtain(OpenRight)"
                    oVGP.HSStatus = "Curtain(OpenRight)"
                    oVGP.HSValue = 14
                    oVGP.MQTTKey = "14"
                    oReport.AddVGP(oVGP)

                ElseIf sSubKey = "operation" Then

                    ' Only operation, currentPosition and currentAngle get a Topic and Template,
                    ' so these three are the features that send WriteDevice commands. operation
                    ' uses the values 0, 1, 2 and 5.
                    oReport.Topic = sSendTopic
                    oReport.Template = Replace(sSendTemplate, "~", "operation")

                    oReport.VgpMax = 5

                    Dim oVGP As New VGPItem
                    oVGP.HSControl = "Close/Down"
                    oVGP.HSStatus = "Closed/Down"
                    oVGP.HSValue = 0
                    oVGP.MQTTKey = "0"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "Open/Up"
                    oVGP.HSStatus = "Opened/Up"
                    oVGP.HSValue = 1
                    oVGP.MQTTKey = "1"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "Stop"
                    oVGP.HSStatus = "Stop"
                    oVGP.HSValue = 2
                    oVGP.MQTTKey = "2"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "Query"
                    oVGP.HSStatus = "Query"
                    oVGP.HSValue = 5
                    oVGP.MQTTKey = "5"
                    oReport.AddVGP(oVGP)

                ElseIf sSubKey = "currentState" Then
                    Dim oVGP As VGPItem
                    oReport.VgpMax = 4

                    oVGP = New VGPItem
                    oVGP.HSControl = " No-Limits"
                    oVGP.HSStatus = "No-Limits"
                    oVGP.HSValue = 0
                    oVGP.MQTTKey = "0"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "Top-limit-Detected"
                    oVGP.HSStatus = "Top-limit-Detected"
                    oVGP.HSValue = 1
                    oVGP.MQTTKey = "1"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "Bottom-limit-Detected"
                    oVGP.HSStatus = "Bottom-limit-Detected"
                    oVGP.HSValue = 2
                    oVGP.MQTTKey = "2"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "Limits-Detected"
                    oVGP.HSStatus = "Limits-Detected"
                    oVGP.HSValue = 3
                    oVGP.MQTTKey = "3"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "3rd-limit-Detected"
                    oVGP.HSStatus = "3rd-limit-Detected"
                    oVGP.HSValue = 4
                    oVGP.MQTTKey = "4"
                    oReport.AddVGP(oVGP)

                ElseIf sSubKey = "currentAngle" Then

                    ' The angle is reported as currentAngle but written back under the targetAngle
                    ' data key.
                    oReport.Topic = sSendTopic
                    oReport.Template = Replace(sSendTemplate, "~", "targetAngle")

                ElseIf sSubKey = "currentPosition" Then

                    ' As with the angle, the position is reported as currentPosition but written
                    ' as targetPosition.
                    oReport.Topic = sSendTopic
                    oReport.Template = Replace(sSendTemplate, "~", "targetPosition")

                ElseIf sSubKey = "batteryLevel" Then

                    ' Convert value into % - taken from 2 reports - 620 = 0% & 840 = 100%
                    Dim oTransform As New Transform
                    oTransform = Nothing
                    ' For example, a payload of 730 gives 100 * 110 / 220 = 50. A payload of 900
                    ' gives 127, which LIMIT caps at 100, and 600 gives -9, which becomes 0.
                    oTransform.Expression = "LIMIT(ROUND(100*($$PAYLOAD:-620)/(840-620),0),0,100)"
                    oTransform.FilterSensitivity = 1.0
                    oTransform.RateDevice = -1
                    oTransform.AccumDevice = -1
                    oReport.Transform = oTransform

                ElseIf sSubKey = "voltageMode" Then
                    ' voltageMode and wirelessMode have no feature, but their reports still map
                    ' the raw values to text.
                    oReport.VgpMax = 2

                    Dim oVGP As New VGPItem
                    oVGP.HSControl = " AC"
                    oVGP.HSStatus = "AC"
                    oVGP.HSValue = 0
                    oVGP.MQTTKey = "0"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "DC"
                    oVGP.HSStatus = "DC"
                    oVGP.HSValue = 1
                    oVGP.MQTTKey = "1"
                    oReport.AddVGP(oVGP)

                ElseIf sSubKey = "wirelessMode" Then

                    oReport.VgpMax = 4
                    Dim oVGP As New VGPItem
                    oVGP.HSControl = " UniDirectional"
                    oVGP.HSStatus = "UniDirectional"
                    oVGP.HSValue = 0
                    oVGP.MQTTKey = "0"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "BiDirectional"
                    oVGP.HSStatus = "BiDirectional"
                    oVGP.HSValue = 1
                    oVGP.MQTTKey = "1"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "BiDirectionalMechanicalLimits"
                    oVGP.HSStatus = "BiDirectionalMechanicalLimits"
                    oVGP.HSValue = 2
                    oVGP.MQTTKey = "2"
                    oReport.AddVGP(oVGP)

                    oVGP = New VGPItem
                    oVGP.HSControl = "Other"
                    oVGP.HSStatus = "Other"
                    oVGP.HSValue = 3
                    oVGP.MQTTKey = "3"
                    oReport.AddVGP(oVGP)

                End If

                ' Every report is added and saved, even without a Ref. The HomeSeer-side steps run
                ' only when a device exists. Clearing status graphics first keeps a rebuild from
                ' stacking duplicates on the feature.
                MQTTReceiveDictionaryAdd(sSubSource, oReport)
                Database.SaveReceive(oReport)
                If iRef <> -1 Then
                    AddToMQTTRefDictionary(iRef, sSubSource)
                    UpdateDeviceProperties(oReport, False)
                    hs.ClearStatusGraphicsByRef(iRef)
                End If

                ' Now add the graphics to the devices
                If sSubKey = "type" Then
                    ' One graphic per type value 1..14, each labelled with the matching VGP status
                    ' text so graphics and status names agree.
                    For i = 1 To 14
                        hs.AddStatusGraphicToFeature(iRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sGraphicsPath & "windowclosed.png", i, oReport.GetVGP(i.ToString).HSStatus))
                    Next

                ElseIf sSubKey = "operation" Then
                    ' The graphic values 0, 1, 2 and 5 mirror the HSValues of the operation VGP
                    ' entries.
                    hs.AddStatusGraphicToFeature(iRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sGraphicsPath & "Shades-Closed.png", 0, "Closed/Down"))
                    hs.AddStatusGraphicToFeature(iRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sGraphicsPath & "Shades-Open.png", 1, "Open/Up"))
                    hs.AddStatusGraphicToFeature(iRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sGraphicsPath & "Shades-Partially - Open.png", 2, "Stop"))
                    hs.AddStatusGraphicToFeature(iRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sGraphicsPath & "zoom.png", 5, "Query"))

                ElseIf sSubKey = "currentState" Then
                    ' The values 0..4 mirror the five currentState VGP entries.
                    For i = 0 To 4
                        hs.AddStatusGraphicToFeature(iRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sGraphicsPath & "windowopen.png", i, oReport.GetVGP(i.ToString).HSStatus))
                    Next

                ElseIf sSubKey = "currentAngle" Then

                    ' Existing controls are cleared first, so a rebuild leaves a single slider.
                    ' Its range is 0-180 with a degree-sign suffix, and one graphic covers the
                    ' whole range.
                    hs.ClearStatusControlsByRef(iRef)

                    Dim oControl As New HomeSeer.PluginSdk.Devices.Controls.StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.ValueRangeSlider)
                    Dim oRange As HomeSeer.PluginSdk.Devices.ValueRange

                    oControl.IsRange = True
                    oRange = New HomeSeer.PluginSdk.Devices.ValueRange(0, 180)
                    oRange.Prefix = ""
                    oRange.Suffix = " " & Chr(176)
                    oControl.ControlUse = HomeSeer.PluginSdk.Devices.Controls.EControlUse.Dim
                    oControl.TargetRange = oRange

                    hs.AddStatusControlToFeature(iRef, oControl)
                    hs.AddStatusGraphicToFeature(iRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sGraphicsPath & "replay.png", oRange))

                ElseIf sSubKey = "currentPosition" Then

                    ' Works the same way as the angle slider, but over 0-100 with a percent
                    ' suffix.
                    hs.ClearStatusControlsByRef(iRef)
                    Dim oControl As New HomeSeer.PluginSdk.Devices.Controls.StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.ValueRangeSlider)
                    Dim oRange As HomeSeer.PluginSdk.Devices.ValueRange

                    oControl.IsRange = True
                    oRange = New HomeSeer.PluginSdk.Devices.ValueRange(0, 100)
                    oRange.Prefix = ""
                    oRange.Suffix = " %"
                    oControl.ControlUse = HomeSeer.PluginSdk.Devices.Controls.EControlUse.Dim
                    oControl.TargetRange = oRange

                    hs.AddStatusControlToFeature(iRef, oControl)
                    hs.AddStatusGraphicToFeature(iRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sGraphicsPath & "repeat.png", oRange))

                ElseIf sSubKey = "batteryLevel" Then

                    ' The battery feature gets no control of its own. Its controls are cleared
                    ' before BatteryIcons is applied to the Ref.
                    hs.ClearStatusControlsByRef(iRef)
                    BatteryIcons(iRef)

                End If

            End If

        Next

    End Sub

End Module
