' Sets up HomeSeer status controls and graphics for MQTT-fed features and keeps each feature's
' child features in step with its status type. HSBType, RampType, ColorPickerType and SliderType
' each give a feature one kind of control: a color picker with per-component sliders, a percentage
' slider with a seconds box, a color picker, or a percentage slider. UpdateCommandType turns a
' numeric command value into a new status type and then creates or deletes the child features that
' type needs. Child refs live in the report's RefList as a comma list such as "301,302", and can
' also be recovered from a JSON integer array stored under PEDKEY in the feature's PlugExtraData.
' Code that rewrites RefList sets IsDirty so the report is known to have changed. SyncMiscToParent
' copies the parent device's misc flags onto those children.
Imports MQTTnet
Imports System.ServiceProcess
Imports System.Management
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls

Partial Module MqttAppModule


    ''' <summary>
    ''' Gives the main feature a color picker whose graphic covers 0 to 16777215, the largest 24-bit
    ''' value, then walks the child refs and gives each one its own slider and icons.
    ''' </summary>
    Public Sub HSBType(ByVal oMQTT As MqttReport, ByVal bControlable As Boolean)

        Dim iRef As Integer = oMQTT.Ref
        ' Runs first because it may fill oMQTT.RefList from PlugExtraData, in which case the
        ' empty-list case below is skipped.
        SyncMiscToParent(oMQTT)

        Dim oStatuscontrol As StatusControl
        oStatuscontrol = New StatusControl(EControlType.ColorPicker)
        Dim sGraphicFilePath As String = "images/HomeSeer/status/"
        oStatuscontrol.IsRange = True
        oStatuscontrol.ControlUse = EControlUse.ColorControl
        hs.AddStatusControlToFeature(iRef, oStatuscontrol)
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphicFilePath + "custom-color.png", 0, 16777215))
        Dim oValueRange As ValueRange
        Dim sRefList As String = oMQTT.RefList
        ' Fallback for an empty RefList: a stored PEDKEY value such as "[301,302,303]" is parsed
        ' as JSON and rejoined as "301,302,303", which becomes the new RefList.
        Select Case sRefList
            Case ""
                Dim oPluginExtraData As PlugExtraData = hs.GetPropertyByRef(iRef, EProperty.PlugExtraData)
                If Not oPluginExtraData Is Nothing Then
                    If oPluginExtraData.ContainsNamed(PEDKEY) Then
                        sRefList = oPluginExtraData(PEDKEY)
                        Dim iaryAlternate As Integer() = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Integer())(sRefList, New Newtonsoft.Json.JsonSerializerSettings)
                        Dim saryAlternate(iaryAlternate.Length - 1) As String
                        For z As Integer = 0 To iaryAlternate.Length - 1
                            saryAlternate(z) = iaryAlternate(z).ToString
                        Next
                        oMQTT.RefList = Join(saryAlternate, ",")
                        oMQTT.IsDirty = True
                        sRefList = oMQTT.RefList
                    End If

                End If
        End Select

        ' A child's position in the list picks its range. Index 0 gets a 0 to 360 slider and
        ' icons, and every later index gets 0 to 100. Non-numeric entries are skipped but still
        ' use up an index.
        If sRefList <> "" Then
            Dim ary() As String = sRefList.Split(",")
            Dim iSubRef As Integer
            For i = 0 To ary.Length - 1
                Dim s1 As String = ary(i)
                If IsNumeric(s1) = False Then Continue For
                iSubRef = s1
                If hs.DoesRefExist(iSubRef) Then
                    ' Old graphics and controls are cleared even when bControlable is False, so a
                    ' read-only child ends up with icons and no slider.
                    hs.ClearStatusGraphicsByRef(iSubRef)
                    hs.ClearStatusControlsByRef(iSubRef)

                    If bControlable = True Then
                        oStatuscontrol = New StatusControl(EControlType.ValueRangeSlider)
                        oStatuscontrol.IsRange = True
                        If i = 0 Then
                            oValueRange = New ValueRange(0, 360)
                        Else
                            oValueRange = New ValueRange(0, 100)
                        End If
                        oValueRange.Prefix = ""
                        oValueRange.Suffix = ""
                        oStatuscontrol.TargetRange = oValueRange
                        oStatuscontrol.ControlUse = EControlUse.Dim
                        hs.AddStatusControlToFeature(iSubRef, oStatuscontrol)
                    End If

                    If i = 0 Then
                        LuminanceIcons(iSubRef, 360, False)
                    Else
                        LuminanceIcons(iSubRef, SYNCTIMEOUT, False)
                    End If
                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Applies the normal percentage slider with SYNCTIMEOUT as the icon maximum and 1 as the
    ''' minimum, then turns the single transition-rate child into a number box.
    ''' </summary>
    Public Sub RampType(ByVal iSliderRef As Integer, ByVal bControlable As Boolean, ByVal oMQTT As MqttReport)


        SliderType(iSliderRef, bControlable, oMQTT, SYNCTIMEOUT, 1)

        ' Unlike HSBType, the PEDKEY text is copied as is and is not parsed as JSON, so the
        ' IsNumeric test below passes only if it was stored as a plain number.
        If oMQTT.RefList = "" Then
            Dim oPluginExtraData As PlugExtraData = hs.GetPropertyByRef(iSliderRef, EProperty.PlugExtraData)
            If Not oPluginExtraData Is Nothing Then
                If oPluginExtraData.ContainsNamed(PEDKEY) Then
                    oMQTT.RefList = oPluginExtraData(PEDKEY)
                    oMQTT.IsDirty = True
                End If
            End If
        End If

        If oMQTT.RefList <> "" Then
            Dim sRefList As String = oMQTT.RefList
            ' The whole RefList string must pass IsNumeric. It is then converted to one ref.
            If IsNumeric(sRefList) = True Then
                Dim iRef As Integer = sRefList
                Dim oStatuscontrol As StatusControl
                oStatuscontrol = New StatusControl(EControlType.TextBoxNumber)
                oStatuscontrol.IsRange = True
                ' The box accepts whole numbers from 0 to 4294967295, the UInt32 maximum, and the
                ' suffix shows them as seconds.
                Dim oValueRange As New ValueRange(0, 4294967295)
                oValueRange.Prefix = ""
                oValueRange.Suffix = " (Seconds from 0 to 100%)"
                oValueRange.DecimalPlaces = 0
                oStatuscontrol.TargetRange = oValueRange
                oStatuscontrol.ControlUse = EControlUse.NotSpecified
                hs.AddStatusControlToFeature(iRef, oStatuscontrol)
                Dim oStatusgraphic As StatusGraphic = New StatusGraphic("/images/HomeSeer/status/eject.png", 0, 4294967295)
                hs.AddStatusGraphicToFeature(iRef, oStatusgraphic)
                Dim oFeature As HsFeature = hs.GetFeatureByRef(iRef)
                oFeature.AddMiscFlag(EVENTCHANGED)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Replaces all controls and graphics with one color picker that spans SERIALCLOSE to
    ''' SERIALOPEN, and adds one custom-color graphic over the same range. StorePayload is reset to
    ''' 0.
    ''' </summary>
    Public Sub ColorPickerType(ByVal iRef As Integer, ByVal bControlable As Boolean, ByVal oMQTT As MqttReport)

        hs.ClearStatusGraphicsByRef(iRef)
        hs.ClearStatusControlsByRef(iRef)
        oMQTT.StorePayload = 0
        Dim oStatuscontrol As StatusControl
        oStatuscontrol = New StatusControl(EControlType.ColorPicker)
        oStatuscontrol.IsRange = True
        Dim oValueRange As New ValueRange(SERIALCLOSE, SERIALOPEN)
        oValueRange.Prefix = ""
        oValueRange.Suffix = ""
        oStatuscontrol.ControlUse = EControlUse.ColorControl
        oStatuscontrol.TargetRange = oValueRange
        hs.AddStatusControlToFeature(iRef, oStatuscontrol)
        oStatuscontrol = Nothing
        Dim sGraphicFilePath As String = "/images/HomeSeer/status/"
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphicFilePath & "custom-color.png", SERIALCLOSE, SERIALOPEN))
    End Sub

    ''' <summary>
    ''' Puts a slider from nMin to 100% on the feature, unless a button-type report already shares
    ''' it. iRef is read with the dictionary indexer, so it must already be a key in
    ''' MQTTReceiveRefDictionary.
    ''' </summary>
    Public Sub SliderType(ByVal iRef As Integer, ByVal bControlable As Boolean, ByVal oMQTT As MqttReport, ByVal iMax As Integer, Optional ByVal nMin As Double = 1)

        Dim saryRefList() As String = MQTTReceiveRefDictionary(iRef)
        ' When more than one identity maps to this ref and the feature is controllable, any Button
        ' or Toggle report among them makes SliderButtonType take over, and the slider setup is
        ' skipped.
        If saryRefList.Length > 1 Then
            If bControlable = True Then
                'verify that there are no existing Controlable subdevices
                For Each ssall As String In saryRefList
                    If ssall <> "" Then
                        Dim _mqttReport As New MqttReport
                        If (MQTTReceiveDictionary.TryGetValue(ssall, _mqttReport)) Then
                            If _mqttReport.StatusType = StatusTypes.Button OrElse _mqttReport.StatusType = StatusTypes.Toggle Then
                                SliderButtonType(iRef)
                                Exit Sub
                            End If
                        End If
                    End If
                Next
            End If
        End If
        ' Controls are always replaced, but graphics are added only when none exist. Icons already
        ' on the feature therefore survive repeated calls.
        hs.ClearStatusControlsByRef(iRef)
        oMQTT.StorePayload = 0
        Dim oStatuscontrol As StatusControl
        oStatuscontrol = New StatusControl(EControlType.ValueRangeSlider)
        oStatuscontrol.IsRange = True
        Dim oValueRange As New ValueRange(nMin, 100)
        oValueRange.Prefix = ""
        oValueRange.Suffix = "%"
        oValueRange.DecimalPlaces = 0
        oStatuscontrol.ControlUse = EControlUse.Dim
        oStatuscontrol.TargetRange = oValueRange
        hs.AddStatusControlToFeature(iRef, oStatuscontrol)
        oStatuscontrol = Nothing
        If hs.GetStatusGraphicCountByRef(iRef) = 0 Then
            hs.ClearStatusGraphicsByRef(iRef)
            LuminanceIcons(iRef, iMax, False)
        End If
    End Sub

    ''' <summary>
    ''' Switches the report for sSourceTopic to the status type named by sValue, rebuilding child
    ''' features and saving the result. Any sValue other than "1"–"15" (with 10 matched through TEN)
    ''' leaves iCommandType at 0, and that 0 is still saved as the type.
    ''' </summary>
    Public Sub UpdateCommandType(ByVal sSourceTopic As String, ByVal sValue As String)
        Dim oReport As New MqttReport


        If MQTTReceiveDictionary.TryGetValue(sSourceTopic, oReport) Then
            Dim iRef As Integer = oReport.Ref
            Dim iCommandType As Integer = 0
            Select Case sValue
                Case "1"
                    iCommandType = 1
                Case "2"
                    iCommandType = 2
                Case "3"
                    iCommandType = 3
                Case "4"
                    iCommandType = 4
                Case "5"
                    iCommandType = 5
                Case "6"
                    iCommandType = 6
                Case "7"
                    iCommandType = 7
                Case "8"
                    iCommandType = 8
                Case "9"
                    iCommandType = 9
                Case TEN
                    iCommandType = 10
                Case "11"
                    iCommandType = 11
                Case "12"
                    iCommandType = 12
                Case "13"
                    iCommandType = 13
                Case "14"
                    iCommandType = 14
                Case "15"
                    iCommandType = 15
            End Select

            ' Text and StatusOnly features have their string emptied before the type changes, so
            ' old text does not stay visible under the new type.
            If (oReport.StatusType = StatusTypes.Text OrElse oReport.StatusType = StatusTypes.StatusOnly) Then
                If iRef <> -1 Then
                    hs.UpdateFeatureValueStringByRef(iRef, "")
                End If

            End If

            ' New child features are attached to the device that owns this feature.
            Dim iParentRef As Integer = hsCommon.GetDeviceRefWithFeature(iRef)

            ' Moving a non-Ramp report to type 13 first deletes any CSV or HSB children, then
            ' creates one TransitionRate child whose ref becomes the entire RefList. Leaving Ramp
            ' for any other type deletes that child again.
            If iCommandType = 13 AndAlso oReport.StatusType <> StatusTypes.Ramp Then
                If oReport.StatusType = StatusTypes.CSV OrElse oReport.StatusType = StatusTypes.ColorHSB Then DeleteCSVDevices(oReport)
                oReport.StatusType = iCommandType
                'Add virtual device for transrate 
                Dim sNewSource As String
                ' InStr is 1-based. For Source "dev:light" it returns 4, so Substring(0, 3) yields
                ' "dev", the text before the first colon, which is used as the new source.
                Dim iIndex As Integer = InStr(oReport.Source, ":")
                If iIndex > 0 Then
                    sNewSource = oReport.Source.Substring(0, iIndex - 1)
                Else
                    sNewSource = oReport.Source
                End If
                Dim sIdentity As String = oReport.Source & ":" & "TransitionRate"
                Dim iNewRef As Integer = hsCommon.UseNextVirtualDevice(sIdentity, sNewSource, hsCommon.TypeFromSource(oReport.Source), iParentRef, False)
                hs.UpdateFeatureValueByRef(iNewRef, 0)
                oReport.RefList = iNewRef.ToString
                hsCommon.UpdateDeviceProperties(oReport, False)
            ElseIf iCommandType <> 13 AndAlso oReport.StatusType = StatusTypes.Ramp Then
                DeleteCSVDevices(oReport)
            End If

            ' JpgList holds the sources of type-15 reports. A source is added when switching to 15
            ' and removed when a jpgFile report switches to something else.
            If oReport.StatusType = StatusTypes.jpgFile AndAlso iCommandType <> 15 Then
                If JpgList.Contains(oReport.Source) = True Then JpgList.Remove(oReport.Source)
            ElseIf iCommandType = 15 Then
                If JpgList.Contains(oReport.Source) = False Then JpgList.Add(oReport.Source)
            End If
            ' Types 9 and 10 build one child per payload value, but only when the report is not
            ' already CSV or ColorHSB. Otherwise the existing children are kept (the Case 9, 10
            ' branch below does nothing). After removing brackets and quotes, the payload
            ' ["10","20","30"] splits into three parts.
            If (iCommandType = 9 OrElse iCommandType = 10) AndAlso (oReport.StatusType <> StatusTypes.CSV AndAlso oReport.StatusType <> StatusTypes.ColorHSB) Then
                Dim estring As String() = Split(Replace(Replace(Replace(oReport.Payload, "]", ""), "[", ""), Chr(34), ""), ",")
                If Not estring Is Nothing AndAlso estring.Length > 0 Then
                    ' A type-10 payload with a single value is handed to RgbToHsb, and that
                    ' method's comma-separated result replaces the split parts.
                    If estring.Length = 1 AndAlso iCommandType = 10 Then
                        ReDim Preserve estring(2)
                        estring = RgbToHsb(estring(0)).Split(",")
                    End If
                    Dim iaryAlternate(estring.Length - 1) As Integer
                    oReport.StatusType = iCommandType
                    Dim sNewIdentity As String = oReport.Source & ":" & "0"
                    Dim iNewRef As Integer
                    Dim oFeature As HsFeature
                    Dim oPedKey As PlugExtraData
                    Dim iSubNewRef As Integer

                    ' If the report's own ref does not exist, a feature with identity Source:0 is
                    ' created to hold the main value. Otherwise the existing ref is used.
                    If Not hs.DoesRefExist(iRef) Then
                        iSubNewRef = hsCommon.UseNextVirtualDevice(sNewIdentity, oReport.Source, hsCommon.TypeFromSource(oReport.Source), iParentRef, False)
                    Else
                        iSubNewRef = iRef
                    End If

                    If iCommandType = 10 Then
                        ' For type 10 the main feature holds the numeric color from HSBtoRGB. For
                        ' type 9 it holds the raw payload text. A payload that does not convert
                        ' gives a negative value and leaves the feature's value as it was.
                        Dim dColor As Double = HSBtoRGB(oReport.Payload)
                        If dColor >= 0 Then hs.UpdateFeatureValueByRef(iSubNewRef, dColor)
                    Else
                        hs.UpdateFeatureValueStringByRef(iSubNewRef, oReport.Payload)
                    End If

                    Dim sNewSource As String
                    Dim iIndex As Integer = InStr(oReport.Source, ":")
                    If iIndex > 0 Then
                        sNewSource = oReport.Source.Substring(0, iIndex - 1)
                    Else
                        sNewSource = oReport.Source
                    End If
                    Dim sExtension As String

                    If iCommandType = 9 Then
                        sExtension = CSV
                    Else
                        sExtension = HSB
                    End If


                    ' For index i the child identity is Source:(i+1), for example "dev:light:1".
                    ' Any report already registered under that identity is dropped from
                    ' MQTTReceiveDictionary before the new Number report is added to both
                    ' dictionaries and saved.
                    For i = 0 To iaryAlternate.Length - 1
                        sNewIdentity = oReport.Source & ":" & (i + 1).ToString
                        If MQTTReceiveDictionary.ContainsKey(sNewIdentity) Then
                            MQTTReceiveDictionaryRemove(sNewIdentity)
                        End If
                        iNewRef = hsCommon.UseNextVirtualDevice(sNewIdentity, sNewSource, hsCommon.TypeFromSource(oReport.Source), iParentRef, False)
                        Dim sNewMQTTRef As MqttReport = New MqttReport
                        With sNewMQTTRef
                            .Init()
                            .Source = sNewIdentity
                            .StatusType = StatusTypes.Number
                            .Ref = iNewRef
                            .Accept = True
                            .PluginDevice = 1
                        End With
                        MQTTReceiveDictionaryAdd(sNewIdentity, sNewMQTTRef)
                        Database.SaveReceive(sNewMQTTRef)
                        AddToMQTTRefDictionary(iNewRef, sNewIdentity)
                        iaryAlternate(i) = iNewRef
                        oFeature = hs.GetFeatureByRef(iNewRef)
                        oPedKey = New PlugExtraData
                        ' Each child's PlugExtraData stores, under the CSV or HSB key, the ref
                        ' read from the report at the start (iRef), not iSubNewRef.
                        oPedKey.AddNamed(Of Integer)(sExtension, iRef)
                        hs.UpdatePropertyByRef(iNewRef, EProperty.PlugExtraData, oPedKey)
                        ' A child gets a value only when its part is numeric. An empty payload
                        ' splits into one empty part, so its child is created with no value set.
                        If IsNumeric(estring(i)) Then
                            hs.UpdateFeatureValueByRef(iNewRef, CDbl(estring(i)))
                        End If
                    Next

                    Dim saryAlternate(iaryAlternate.Length - 1) As String
                    For z As Integer = 0 To iaryAlternate.Length - 1
                        saryAlternate(z) = iaryAlternate(z).ToString
                    Next
                    ' The child refs become the RefList, for example "301,302,303", which is the
                    ' comma format HSBType and DeleteCSVDevices split on.
                    oReport.RefList = Join(saryAlternate, ",")
                End If
            Else
                Select Case iCommandType
                    Case 9, 10
                    Case Else
                        If oReport.StatusType = StatusTypes.CSV OrElse oReport.StatusType = StatusTypes.ColorHSB Then
                            DeleteCSVDevices(oReport)
                        End If
                End Select
            End If

            ' Every report that is found is saved and its device properties updated, whichever
            ' branch ran above.
            oReport.StatusType = iCommandType
            Database.SaveReceive(oReport)
            hsCommon.UpdateDeviceProperties(oReport, False)
        End If


    End Sub

    ''' <summary>
    ''' Deletes child features from two lists. The first is PEDKEY in the main feature's
    ''' PlugExtraData, and the second is the report's RefList, whose identities are also
    ''' unregistered. It always ends with an empty RefList marked dirty.
    ''' </summary>
    Public Sub DeleteCSVDevices(ByVal oMQTT As MqttReport)

        Dim iRef As Integer = oMQTT.Ref
        Dim oPluginExtraData As PlugExtraData = hs.GetPropertyByRef(iRef, EProperty.PlugExtraData)
        Dim sRefList As String
        If Not oPluginExtraData Is Nothing Then
            If oPluginExtraData.ContainsNamed(PEDKEY) Then
                Try
                    sRefList = oPluginExtraData(PEDKEY)
                    If sRefList <> "" Then
                        Dim iaryAlternateMain As Integer() = Nothing
                        Try
                            iaryAlternateMain = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Integer())(sRefList, New Newtonsoft.Json.JsonSerializerSettings)
                        Catch
                        End Try
                        ' If the stored text is not a JSON array, it is read as one JSON integer,
                        ' so "301" is handled like "[301]". If that parse also fails, i stays -1
                        ' and is used as the only ref.
                        If iaryAlternateMain Is Nothing OrElse iaryAlternateMain.Length = 0 Then
                            Dim i As Integer = -1
                            Try
                                i = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Integer)(sRefList, New Newtonsoft.Json.JsonSerializerSettings)
                            Catch
                            End Try
                            ReDim iaryAlternateMain(0)
                            iaryAlternateMain(0) = i.ToString
                        End If
                        For Each ss As String In iaryAlternateMain
                            If IsNumeric(ss) Then
                                Dim iSubRef As Integer = ss
                                If hs.DoesRefExist(iSubRef) Then
                                    hs.DeleteFeature(iSubRef)
                                End If
                            End If
                        Next
                        ' The PEDKEY entry is removed and written back only when it was non-empty.
                        ' Any exception in this block is swallowed, so the RefList pass below
                        ' still runs.
                        oPluginExtraData.RemoveNamed(PEDKEY)
                        hs.UpdatePropertyByRef(iRef, EProperty.PlugExtraData, oPluginExtraData)
                    End If
                Catch

                End Try
            End If
        End If

        sRefList = oMQTT.RefList
        If sRefList <> "" Then
            Dim ary() As String = sRefList.Split(",")
            If Not ary Is Nothing AndAlso ary.Length <> 0 Then
                For Each s1 As String In ary
                    If IsNumeric(s1) Then

                        Dim iSubRef As Integer = s1
                        If hs.DoesRefExist(iSubRef) Then
                            hs.DeleteFeature(iSubRef)
                        End If

                        ' For each deleted child, every identity mapped to its ref is dropped from
                        ' MQTTReceiveDictionary and from the ref dictionary. An identity that is
                        ' not in MQTTReceiveDictionary stays in the ref dictionary.
                        If MQTTReceiveRefDictionary.ContainsKey(iSubRef) Then
                            Dim saryAlternateSub As String() = MQTTReceiveRefDictionary(iSubRef)
                            For Each sIdentity As String In saryAlternateSub
                                If MQTTReceiveDictionary.ContainsKey(sIdentity) Then
                                    MQTTReceiveDictionaryRemove(sIdentity)
                                    RemoveFromMQTTRefDictionary(iSubRef, sIdentity)
                                End If
                            Next
                        End If

                    End If
                Next
            End If

        End If
        oMQTT.RefList = ""
        oMQTT.IsDirty = True

    End Sub

    ''' <summary>
    ''' Makes each child feature listed in RefList mirror the parent device's misc flags. It returns
    ''' early when oMQTT.Ref does not resolve to a device.
    ''' </summary>
    Public Sub SyncMiscToParent(ByVal oMQTT As MqttReport)
        Dim iRef As Integer = oMQTT.Ref

        Dim oDevice As HsDevice = hs.GetDeviceByRef(iRef)
        If oDevice Is Nothing Then Exit Sub

        Dim sRefList As String = oMQTT.RefList
        If sRefList = "" Then

            ' Same PEDKEY recovery as in HSBType. A recovered list is written back to
            ' oMQTT.RefList and marked dirty.
            Dim oPluginExtraData As PlugExtraData = hs.GetPropertyByRef(iRef, EProperty.PlugExtraData)
            If Not oPluginExtraData Is Nothing Then
                If oPluginExtraData.ContainsNamed(PEDKEY) Then
                    sRefList = oPluginExtraData(PEDKEY)
                    Dim iaryAlternate As Integer() = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Integer())(sRefList, New Newtonsoft.Json.JsonSerializerSettings)
                    Dim saryAlternate(iaryAlternate.Length - 1) As String
                    For z As Integer = 0 To iaryAlternate.Length - 1
                        saryAlternate(z) = iaryAlternate(z).ToString
                    Next
                    oMQTT.RefList = Join(saryAlternate, ",")
                    oMQTT.IsDirty = True
                    sRefList = oMQTT.RefList
                End If
            End If
        End If

        If sRefList <> "" Then
            Dim ary() As String = sRefList.Split(",")
            Dim iSubRef As Integer
            For Each s1 As String In ary
                If IsNumeric(s1) Then
                    iSubRef = CInt(s1)
                    Dim oChild As HsFeature = hs.GetFeatureByRef(iSubRef)
                    If oChild Is Nothing Then Continue For
                    ' j walks single-bit masks &H8, &H10, … up to &H40000000, which is 28 bits.
                    ' Each bit set on the parent is added to the child and each clear bit is
                    ' removed. Bits below &H8 and the top bit are never changed.
                    Dim j As UInt32 = &H8
                    While j <= &H40000000
                        If oDevice.ContainsMiscFlag(j) Then
                            oChild.AddMiscFlag(j)
                        Else
                            oChild.RemoveMiscFlag(j)
                        End If
                        j <<= 1
                    End While
                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Maps an upper-cased payload word to a pair of image file names. Both words of a pair, such
    ''' as OPEN and CLOSED, return the same array, so the word chooses the image family and not the
    ''' state. OFFLINE, HERE/AWAY and OPEN/CLOSED have their own pairs, and every other word,
    ''' including unknown ones, gets off.gif and on.gif.
    ''' </summary>
    Private Function GetGraphic(ByVal sPayloadUC As String) As String()
        Select Case sPayloadUC
            Case "ON"
                Return {"off.gif", "on.gif"}
            Case "OFF"
                Return {"off.gif", "on.gif"}
            Case "FALSE"
                Return {"off.gif", "on.gif"}
            Case "TRUE"
                Return {"off.gif", "on.gif"}
            Case "OFFLINE"
                Return {"swipe-down.png", "statuswasreset.png"}
            Case "ONLINE"
                Return {"off.gif", "on.gif"}
            Case "DISARMED"
                Return {"off.gif", "on.gif"}
            Case "ARMED"
                Return {"off.gif", "on.gif"}
            Case "ACTIVE"
                Return {"off.gif", "on.gif"}
            Case "INACTIVE"
                Return {"off.gif", "on.gif"}
            Case "HERE"
                Return {"Garage-Closed.png", "Garage-Open.png"}
            Case "AWAY"
                Return {"Garage-Closed.png", "Garage-Open.png"}
            Case "OPEN"
                Return {"closed.png", "open.png"}
            Case "CLOSED"
                Return {"closed.png", "open.png"}
            Case Else
                Return {"off.gif", "on.gif"}
        End Select

    End Function

End Module
