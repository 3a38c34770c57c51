' Applies one received MQTT report to the HomeSeer device feature at its Ref and returns True when
' the device is one this plugin handles by status type. The payload loses any outer brackets and
' is pre-parsed with the local decimal separator. It then takes one of three routes: stored-string
' reports go to StoreString; plugin-owned features are handled by status type (number, text,
' colour, CSV, button-like); features of other interfaces go through an Eval3 expression and
' CAPIControl. Number reports can push derived values down chains of "-Rate" and "-Accum" entries
' in the shared MQTTReceiveDictionary, and CSV and colour reports fan their parts out to extra
' refs. Every route that runs to the end finishes with one LastChange update and an optional
' history log line.
Imports Eval3
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports Newtonsoft.Json

Partial Module MqttAppModule

    ''' <summary>
    ''' Returns True only after the device is found and its Interface equals PLUGIN_NAME; the
    ''' StorePayload route and the route for other interfaces return False even when they write the
    ''' device. A Nothing expression result returns False at once and skips the closing LastChange
    ''' handling. An exception is logged and returns bSuccess as it stood. CSV reports call this
    ''' function again for elements whose ref has its own receive entry.
    ''' </summary>
    Public Function SetDeviceValueString(oMQTT As MqttReport) As Boolean
        Dim nRef As Integer = oMQTT.Ref
        Dim bSuccess As Boolean = False
        Dim sValue As String = oMQTT.Payload
        ' Holds the LastChange read before any write, so the rate branch can measure elapsed time
        ' and the end of the function can write it back when nothing counts as changed.
        Dim oLastChange As Date
        ' Filled from the payload of a NumberChange source that shares this ref; when there are
        ' several such sources, the last one scanned wins. It is used only when dClosedLoopCount
        ' is above zero.
        Dim dClosedLoopHSValue As Double
        Dim sCurrentString As String
        Dim bValueChanged As Boolean

        ' Strips one outer pair of brackets, so "[42]" becomes "42" and "[255,0,0]" becomes
        ' "255,0,0" before the colour and CSV branches split it. An empty payload is left as it
        ' is.
        If sValue <> "" Then
            If sValue.StartsWith("[") AndAlso sValue.EndsWith("]") Then
                sValue = sValue.Substring(1, sValue.Length - 2)
            End If
        End If
        Try
            Dim dFilteredValue As Double
            Dim dHSValue As Double
            Dim sValue2 As String
            Dim bUpdateLastChange As Boolean = False
            Dim bCanControlDevice As Boolean
            Dim dHSValueNew As Double
            Dim dValue As Double
            Dim sValueUpper As String = UCase(sValue)
            Dim oFeature As HsFeature = Nothing
            Dim oDevice As HsDevice = Nothing
            ' These counters and the all-off flag are filled only for Button, Toggle and Slider
            ' reports whose ref maps to more than one source. Otherwise they stay 0 and True, and
            ' both closed-loop tests further down then let the update through.
            Dim dClosedLoopOnCount As Integer = 0
            Dim dClosedLoopCount As Integer = 0
            Dim dClosedLoopSliderCount As Integer = 0
            Dim bClosedLoopAllOff As Boolean = True
            bValueChanged = False
            sValue2 = ""
            sCurrentString = ""

            bCanControlDevice = True
            ' The numeric pre-parse runs only for non-stored payloads that are not graphics-only
            ' and not empty; every other case starts at 0. When gDecimal is not ".", dots are
            ' swapped for it first, so with "," the payload "21.5" is tested and converted as
            ' "21,5". A non-numeric payload gives 0 rather than an error.
            If oMQTT.StorePayload = 0 AndAlso oMQTT.StatusType <> StatusTypes.StatusGraphicsOnly AndAlso sValue <> "" Then
                If gDecimal = "." Then
                    If IsNumeric(sValue) Then
                        dFilteredValue = sValue
                    Else
                        dFilteredValue = 0
                    End If
                Else
                    Dim sValue3 As String = sValue.Replace(".", gDecimal)
                    If IsNumeric(sValue3) Then
                        dFilteredValue = sValue3
                    Else
                        dFilteredValue = 0
                    End If
                End If
            Else
                dFilteredValue = 0
            End If

            hsCommon.hsWriteLog(PLUGIN_DEBUG, "Update Accepted " & nRef.ToString & " to " & sValue & " StatusType=" & oMQTT.StatusType.ToString & " Payload= " & sValue & " RegExValue=" & sValue)
            If nRef > -1 Then
                oLastChange = hs.GetPropertyByRef(nRef, EProperty.LastChange)
                ' bUpdateLastChange is True when the PollForStatus flag is not set. For such
                ' devices many writes below happen even when the value is unchanged, and
                ' LastChange is refreshed at the end. Devices with the flag are written mostly on
                ' real changes.
                bUpdateLastChange = (hs.GetPropertyByRef(nRef, EProperty.MiscFlags) And EMiscFlag.PollForStatus) = 0
                If hs.DoesRefExist(nRef) = True Then
                    ' A positive StorePayload bypasses all status-type handling. StoreString's
                    ' result is taken as the changed flag, and the interface label read before and
                    ' after the call feeds the history line.
                    If oMQTT.StorePayload > 0 Then
                        sCurrentString = hs.GetPropertyByRef(nRef, EProperty.InterfaceLabel)
                        bValueChanged = StoreString(oMQTT, sValue)
                        If bValueChanged Then
                            sValue2 = hs.GetPropertyByRef(nRef, EProperty.InterfaceLabel)
                        End If
                    Else
                        Dim eStatusType As StatusTypes = CType(oMQTT.StatusType, StatusTypes)
                        ' dHSValue is the value before this report. Every branch compares against
                        ' it, and the non-plugin route also uses it to see whether the value
                        ' moved.
                        dHSValue = hs.GetPropertyByRef(nRef, EProperty.Value)
                        ' Features owned by this plugin are handled by status type. Features of
                        ' any other interface go to the expression and CAPI route in the Else
                        ' branch.
                        If hs.GetPropertyByRef(nRef, EProperty.Interface) = PLUGIN_NAME Then
                            bSuccess = True
                            Select Case eStatusType
                                Case StatusTypes.Button, StatusTypes.Toggle, StatusTypes.Slider
                                    ' When more than one source topic maps to this ref, every
                                    ' other report for the same ref is inspected. NumberChange
                                    ' reports give the feedback value, ClosedLoopToggle and
                                    ' ClosedLoopSlider reports are counted, and any of the latter
                                    ' whose payload maps to a non-zero HSValue clears
                                    ' bClosedLoopAllOff.
                                    If MQTTReceiveRefDictionary(nRef).Length > 1 Then
                                        For Each sSource As String In MQTTReceiveRefDictionary(nRef)
                                            If sSource <> "" Then
                                                Dim oMQTT2 = New MqttReport
                                                If MQTTReceiveDictionary.TryGetValue(sSource, oMQTT2) Then
                                                    If oMQTT2.StatusType = StatusTypes.NumberChange Then
                                                        If Double.TryParse(oMQTT2.Payload, dClosedLoopHSValue) = False Then dClosedLoopHSValue = 0
                                                        dClosedLoopCount += 1
                                                    End If
                                                    If oMQTT2.StatusType = StatusTypes.ClosedLoopToggle Then
                                                        ' The HSValue that VGPValue returns for the payload
                                                        ' is used here as a Boolean, so any non-zero value
                                                        ' counts as on.
                                                        If oMQTT2.VGPValue(oMQTT2.Payload).HSValue Then
                                                            bClosedLoopAllOff = False
                                                        End If
                                                        dClosedLoopOnCount += 1
                                                    End If
                                                    If oMQTT2.StatusType = StatusTypes.ClosedLoopSlider Then
                                                        If oMQTT2.VGPValue(oMQTT2.Payload).HSValue Then
                                                            bClosedLoopAllOff = False
                                                        End If
                                                        dClosedLoopSliderCount += 1
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If

                            End Select

                            ' Button and Toggle have no case of their own in this second Select,
                            ' so after the scan above they reach Case Else. Slider is handled with
                            ' the numeric types.
                            Select Case eStatusType
                                Case StatusTypes.Number, StatusTypes.NumberChange, StatusTypes.Slider, StatusTypes.Ramp
                                    With oMQTT.Transform
                                        Dim dSensitivity As Double = .FilterSensitivity
                                        ' Exponential smoothing toward the previous device value.
                                        ' Example: stored 20, new reading 30 and sensitivity 0.25
                                        ' give 20*0.75 + 30*0.25 = 22.5. A sensitivity of 1 or
                                        ' more keeps the reading as is.
                                        If dSensitivity < 1 Then
                                            dFilteredValue = dHSValue * (1 - dSensitivity) + dFilteredValue * dSensitivity
                                        End If
                                        ' With an expression, a non-numeric payload is replaced by
                                        ' "0" before substitution. The expression result replaces
                                        ' the smoothed value, so filtering has no effect when an
                                        ' expression is set.
                                        If .Expression <> "" Then
                                            If Not IsNumeric(sValue) Then
                                                sValue = "0"
                                            End If
                                            Dim oTemp As Object = PayloadSubstitution(oMQTT, sValue)
                                            If oTemp Is Nothing Then
                                                Return False
                                            End If
                                            Dim sTemp As String = oTemp.ToString
                                            ' Commas and dots are removed only for the numeric
                                            ' test, so "1,234.5" passes. The value is then
                                            ' assigned with dots turned into gDecimal, and an
                                            ' empty or non-numeric result gives 0.
                                            If sTemp <> "" AndAlso IsNumeric(Replace(Replace(sTemp, ",", ""), ".", "")) Then
                                                dFilteredValue = Replace(sTemp, ".", gDecimal)
                                            Else
                                                dFilteredValue = 0
                                            End If
                                        End If
                                        Dim bDoChart As Boolean = oMQTT.Chart
                                        Dim nNextRef As Integer = .RateDevice
                                        ' A positive RateDevice starts a chain of rate devices.
                                        ' Each hop is found through the receive entry keyed by the
                                        ' previous entry's Source plus "-Rate", and that entry's
                                        ' transform names the next rate device and interval.
                                        If nNextRef > 0 Then
                                            Dim oRateRef As Integer = nNextRef
                                            Dim dRateValue As Double = dFilteredValue - dHSValue
                                            Dim dRateTimeDiff As Double
                                            ' Elapsed seconds are counted from the LastChange read
                                            ' before this report.
                                            If IsDate(oLastChange) Then
                                                dRateTimeDiff = DateDiff(DateInterval.Second, oLastChange, Now())
                                            Else
                                                dRateTimeDiff = 0
                                            End If
                                            Dim dNewRateValue As Double
                                            Dim iNextRateInt As Integer = .RateInterval
                                            Dim nDivider As Double = .RateSensitivity
                                            Dim dRateValue2 As Double = hs.GetPropertyByRef(oRateRef, EProperty.Value)
                                            ' With interval None the rate device receives the
                                            ' filtered value itself instead of a difference. With
                                            ' any other interval, a zero elapsed time (two reports
                                            ' in the same second) skips the whole rate chain.
                                            If dRateTimeDiff > 0 OrElse iNextRateInt = RateIntervals.None Then
                                                If iNextRateInt = RateIntervals.None Then
                                                    dRateValue = dFilteredValue
                                                Else
                                                    ' Change per second since LastChange. Example: 100
                                                    ' to 160 over 30 s gives 2, Minute makes it 120, and
                                                    ' Hour multiplies by 3600 to give 7200.
                                                    dRateValue = dRateValue / dRateTimeDiff
                                                    If iNextRateInt = RateIntervals.PerMinute Then
                                                        dRateValue = dRateValue * 60
                                                    ElseIf iNextRateInt = RateIntervals.PerHour Then
                                                        dRateValue = dRateValue * 3600
                                                    End If
                                                End If
                                                Dim sSourceRate As String = oMQTT.Source & "-Rate"
                                                Do While nNextRef > 0
                                                    ' Set to -1 so the loop ends after updating the
                                                    ' current rate device, unless a matching "-Rate"
                                                    ' entry is found whose transform names a further
                                                    ' device.
                                                    nNextRef = -1
                                                    Dim uRateTransform As Transform
                                                    Dim oMQTT2 = New MqttReport
                                                    ' The matching entry gets the new rate as its
                                                    ' payload and is marked dirty with a fresh date. Its
                                                    ' Source then builds the key for the next hop.
                                                    If MQTTReceiveDictionary.TryGetValue(sSourceRate, oMQTT2) Then
                                                        With oMQTT2
                                                            If iNextRateInt <> RateIntervals.None Then
                                                                .Payload = dRateValue.ToString
                                                            Else
                                                                .Payload = dFilteredValue.ToString
                                                            End If
                                                            .IsDirty = True
                                                            .LastDate = Now()
                                                            sSourceRate = .Source & "-Rate"
                                                            uRateTransform = .Transform
                                                        End With
                                                        nNextRef = uRateTransform.RateDevice
                                                        iNextRateInt = uRateTransform.RateInterval
                                                        If uRateTransform.Expression <> "" Then
                                                            ' The chained transform's expression is expanded
                                                            ' against the entry whose payload was just set. Its
                                                            ' Val result replaces the rate used for this
                                                            ' device's smoothing and for the next hop.
                                                            dRateValue = Val(ApplyExpression(ExpandedPayload(uRateTransform.Expression, oMQTT2, "", 0, "")))
                                                        End If
                                                    End If

                                                    ' Blends the stored rate with the new one using
                                                    ' RateSensitivity. Example: stored 10, new 20 and
                                                    ' sensitivity 0.5 give 15; a sensitivity of 1 writes
                                                    ' the new rate unchanged.
                                                    dNewRateValue = dRateValue2 * (1.0 - nDivider) + dRateValue * nDivider
                                                    If bUpdateLastChange OrElse dRateValue2 <> dNewRateValue Then
                                                        hs.UpdateFeatureValueByRef(oRateRef, dNewRateValue)
                                                    End If
                                                    oRateRef = nNextRef
                                                Loop
                                            End If
                                        End If
                                        ' A positive AccumDevice starts an accumulator chain that
                                        ' works like the rate chain. Each hop is keyed by the
                                        ' previous entry's Source plus "-Accum", and each hop's
                                        ' result becomes the input of the next.
                                        If .AccumDevice > 0 Then
                                            Dim oAccumRef As Integer = .AccumDevice
                                            Dim nNewAccum As Double
                                            Dim nNextAccumRef As Integer = .AccumDevice
                                            Dim dAccumValue As Double = dFilteredValue
                                            Dim sSourceAccum As String = oMQTT.Source & "-Accum"
                                            Do While nNextAccumRef > 0
                                                nNextAccumRef = -1
                                                Dim uAccumTransform As Transform
                                                Dim oMQTT2 = New MqttReport
                                                If MQTTReceiveDictionary.TryGetValue(sSourceAccum, oMQTT2) Then
                                                    With oMQTT2
                                                        .Payload = dAccumValue.ToString
                                                        .IsDirty = True
                                                        .LastDate = Now()
                                                        sSourceAccum = .Source & "-Accum"
                                                        uAccumTransform = .Transform
                                                    End With
                                                    nNextAccumRef = uAccumTransform.AccumDevice
                                                    If uAccumTransform.Expression <> "" Then
                                                        dAccumValue = Val(ApplyExpression(ExpandedPayload(uAccumTransform.Expression, oMQTT2, "", 0, "")))
                                                    End If
                                                End If

                                                ' .AccumReset and .AccumMidnight belong to the
                                                ' reporting source's transform, because the inner
                                                ' With has closed. Every device in the chain
                                                ' therefore uses that reset mode and baseline.
                                                ' Example: reading 1250 with baseline 1200 stores
                                                ' 50, and a reading below the baseline stores 0.
                                                If .AccumReset = AccumTypes.ResetDelta Then         'Midnight
                                                    nNewAccum = dAccumValue - .AccumMidnight
                                                    If nNewAccum < 0 Then nNewAccum = 0
                                                    hsCommon.hsWriteLog(PLUGIN_DEBUG, "AccumMidnight " & .AccumMidnight.ToString & ", nValue " & dFilteredValue.ToString & " nNewAccum " & nNewAccum.ToString & " bUpdateLastChange " & bUpdateLastChange.ToString & " nHSValue " & dHSValue.ToString & " iAccumRef " & oAccumRef.ToString)
                                                    If bUpdateLastChange OrElse dHSValue <> dFilteredValue Then
                                                        hs.UpdateFeatureValueByRef(oAccumRef, nNewAccum)
                                                    End If
                                                Else
                                                    ' Otherwise it keeps a running sum on the
                                                    ' accumulator device. Example: device at 100 plus a
                                                    ' reading of 5 gives 105. A zero reading is written
                                                    ' only when bUpdateLastChange is set.
                                                    nNewAccum = dAccumValue + hs.GetPropertyByRef(oAccumRef, EProperty.Value)
                                                    If bUpdateLastChange OrElse dFilteredValue <> 0 Then
                                                        hs.UpdateFeatureValueByRef(oAccumRef, nNewAccum)
                                                    End If
                                                End If
                                                ' The new total becomes the payload for the next
                                                ' "-Accum" entry, and that entry's own expression
                                                ' may transform it further.
                                                dAccumValue = nNewAccum
                                                oAccumRef = nNextAccumRef
                                            Loop
                                        End If
                                        ' The comparison uses the value read before this report,
                                        ' so rate and accumulator writes to other devices do not
                                        ' affect it.
                                        bValueChanged = dFilteredValue <> dHSValue
                                        ' Number reports enter even when unchanged, so a
                                        ' non-polled device still gets its value rewritten. An
                                        ' unchanged value is not logged as history.
                                        If bValueChanged OrElse eStatusType = StatusTypes.Number Then
                                            ' The closed-loop gate passes when no NumberChange
                                            ' feedback source exists, when no toggle or slider
                                            ' sources exist, when toggles exist and at least one
                                            ' is on, or when sliders exist and all are off.
                                            ' Example: one NumberChange source and one
                                            ' ClosedLoopToggle that is off give counts 1 and 1
                                            ' with all off True, so the value is not written.
                                            If dClosedLoopCount = 0 OrElse dClosedLoopOnCount + dClosedLoopSliderCount = 0 OrElse (dClosedLoopOnCount > 0 AndAlso Not bClosedLoopAllOff) OrElse (dClosedLoopSliderCount > 0 AndAlso bClosedLoopAllOff) Then
                                                If bUpdateLastChange OrElse bValueChanged Then
                                                    hs.UpdateFeatureValueByRef(nRef, dFilteredValue)
                                                End If
                                                sCurrentString = dHSValue.ToString
                                                sValue2 = dFilteredValue.ToString
                                            End If
                                            ' A non-zero Energy setting adds an energy record for
                                            ' the change since the report's LastDate.
                                            If Not oMQTT.Energy = 0 Then
                                                Dim dTimeDiff As Single
                                                Dim dEnergyDelta As Double
                                                ' If the report last arrived on another day and the
                                                ' reading dropped, the whole new reading is taken as
                                                ' the delta and time is counted from today's
                                                ' midnight. Otherwise the delta is the difference
                                                ' since LastDate.
                                                If oMQTT.LastDate.Day <> Now().Day AndAlso dHSValue > dFilteredValue Then
                                                    dTimeDiff = DateDiff(DateInterval.Second, New Date(Now().Year, Now().Month, Now().Day, 0, 0, 0), Now())
                                                    dEnergyDelta = dFilteredValue
                                                Else
                                                    dTimeDiff = DateDiff(DateInterval.Second, oMQTT.LastDate, Now())
                                                    dEnergyDelta = dFilteredValue - dHSValue
                                                End If

                                                ' Example: a delta of 0.5 over 1800 s gives
                                                ' 0.5*3.6/1800 = 0.001, stored as an absolute rate.
                                                ' A positive delta is recorded as Import; zero or a
                                                ' negative delta is recorded as Export.
                                                Dim kWh As Single = dEnergyDelta * 3.6 / dTimeDiff
                                                Dim oData2 As Energy.EnergyData
                                                If dEnergyDelta > 0 Then
                                                    oData2 = New Energy.EnergyData(HomeSeer.PluginSdk.Constants.enumEnergyDirection.Import)
                                                Else
                                                    oData2 = New Energy.EnergyData(HomeSeer.PluginSdk.Constants.enumEnergyDirection.Export)
                                                End If

                                                oData2.Amount = dEnergyDelta
                                                oData2.Amount_End = Now()
                                                oData2.Rate = Math.Abs(kWh)
                                                oData2.dvRef = nRef
                                                oData2.Amount_Start = oMQTT.LastDate
                                                hs.Energy_AddData(nRef, oData2)
                                            End If
                                        End If
                                    End With

                                ' Text reports take the same StoreString route as stored payloads,
                                ' with the interface label before and after kept for the history
                                ' line.
                                Case StatusTypes.Text
                                    sCurrentString = hs.GetPropertyByRef(nRef, EProperty.InterfaceLabel)
                                    bValueChanged = StoreString(oMQTT, sValue)
                                    If bValueChanged Then
                                        sValue2 = hs.GetPropertyByRef(nRef, EProperty.InterfaceLabel)
                                    End If

                                Case StatusTypes.ColorPicker, StatusTypes.RGBW, StatusTypes.ColorXY
                                    If sValue <> "" Then
                                        Dim sHex As String
                                        ' In the comma form the first three parts are red, green
                                        ' and blue, each defaulting to 0 when unparsable. Example:
                                        ' "255,128,0" gives 255*65536 + 128*256 + 0 = 16744448.
                                        ' With fewer than three parts nothing is written.
                                        If InStr(sValue, ",") > 0 Then
                                            Dim sSplit() As String = sValue.Split(","c)
                                            If sSplit.Length >= 3 Then
                                                Dim dRed, dGreen, dBlue As Double
                                                If Double.TryParse(sSplit(0), dRed) = False Then dRed = 0
                                                If Double.TryParse(sSplit(1), dGreen) = False Then dGreen = 0
                                                If Double.TryParse(sSplit(2), dBlue) = False Then dBlue = 0

                                                dValue = dRed * 65536 + dGreen * 256 + dBlue
                                                hsCommon.hsWriteLog(PLUGIN_DEBUG, "RGB " & sValue & " saved as " & dValue.ToString)
                                                sCurrentString = dHSValue.ToString
                                                sValue2 = dValue.ToString
                                                ' In this comma form an unchanged value is rewritten
                                                ' whenever bUpdateLastChange is set. The hex, HSB,
                                                ' CSV and Else branches also require gPublishAll to
                                                ' be None.
                                                If bUpdateLastChange OrElse dValue <> dHSValue Then
                                                    hs.UpdateFeatureValueByRef(nRef, dValue)
                                                End If
                                                ' Parts after the third are sent to extra refs. The
                                                ' extra ref at position ix takes part ix+3, for
                                                ' example "255,0,0,80" with RefList "45" writes 80
                                                ' to ref 45.
                                                If sSplit.Length >= 4 Then
                                                    Dim sExtraRefList As String = oMQTT.RefList
                                                    ' An empty RefList is filled once from the device's
                                                    ' PlugExtraData under PEDKEY, read as a JSON integer
                                                    ' array. For example, "[45,46]" becomes "45,46" and
                                                    ' the report is marked dirty; later reports then use
                                                    ' the stored RefList.
                                                    If sExtraRefList = "" Then
                                                        Dim ppd As PlugExtraData = hs.GetPropertyByRef(oMQTT.Ref, EProperty.PlugExtraData)
                                                        If Not ppd Is Nothing Then
                                                            If ppd.ContainsNamed(PEDKEY) Then
                                                                sExtraRefList = ppd(PEDKEY)
                                                                Dim Integers() As Integer

                                                                Integers = JsonConvert.DeserializeObject(Of Integer())(sExtraRefList, New JsonSerializerSettings)
                                                                Dim sArray(Integers.Length - 1) As String
                                                                For i As Integer = 0 To Integers.Length - 1
                                                                    sArray(i) = Integers(i).ToString()
                                                                Next
                                                                oMQTT.RefList = Join(sArray, ",")
                                                                oMQTT.IsDirty = True
                                                                sExtraRefList = oMQTT.RefList
                                                            End If
                                                        End If
                                                    End If
                                                    If sExtraRefList <> "" Then
                                                        Dim sRefs() As String = sExtraRefList.Split(","c)
                                                        For ix As Integer = 0 To sRefs.Length - 1
                                                            ' Pairing stops when the payload has no part left
                                                            ' for the next extra ref. Non-numeric parts are
                                                            ' skipped without writing.
                                                            If sSplit.Length - 3 <= ix Then Exit For
                                                            If IsNumeric(sSplit(ix + 3)) Then
                                                                If bUpdateLastChange OrElse hs.GetPropertyByRef(CInt(sRefs(ix)), EProperty.Value) <> CDbl(sSplit(ix + 3)) Then
                                                                    hs.UpdateFeatureValueByRef(CInt(sRefs(ix)), CDbl(sSplit(ix + 3)))
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        Else
                                            ' Without commas the last six characters are read as
                                            ' RRGGBB hex, so "#FF8000" and "FF8000" both give
                                            ' (255<<16)+(128<<8)+0 = 16744448. Bad hex is caught
                                            ' and logged here, and payloads shorter than six
                                            ' characters are only logged.
                                            If sValue.Length >= 6 Then
                                                sHex = sValue.Substring(sValue.Length - 6, 6)
                                                Try
                                                    Dim dRed As Integer = System.Convert.ToInt32(sHex.Substring(0, 2), 16)
                                                    Dim dGreen As Integer = System.Convert.ToInt32(sHex.Substring(2, 2), 16)
                                                    Dim dBlue As Integer = System.Convert.ToInt32(sHex.Substring(4, 2), 16)
                                                    Dim nRGB As Integer = (dRed << 16) + (dGreen << 8) + dBlue
                                                    hsCommon.hsWriteLog(PLUGIN_DEBUG, "RGB " & sValue & " saved as " & nRGB.ToString)
                                                    sCurrentString = dHSValue.ToString
                                                    sValue2 = nRGB.ToString
                                                    If (bUpdateLastChange AndAlso gPublishAll = PublishAllOption.None) OrElse nRGB <> dHSValue Then
                                                        hs.UpdateFeatureValueByRef(nRef, nRGB)
                                                    End If
                                                Catch ex As Exception
                                                    hsCommon.hsWriteLogEx(PLUGIN_DEBUG, "SetDeviceValueString RGB " & sValue, ex)
                                                End Try
                                            Else
                                                hsCommon.hsWriteLog(PLUGIN_DEBUG, "RGB " & sValue & " is not valid format and ignored")
                                            End If
                                        End If
                                        ' The changed flag compares the string forms. Comma
                                        ' payloads with fewer than three parts leave both strings
                                        ' empty and so count as unchanged.
                                        bValueChanged = sCurrentString <> sValue2
                                    End If

                                Case StatusTypes.ColorHSB
                                    Dim dRGB As Double = HSBtoRGB(sValue)
                                    ' A payload that does not convert gives a negative value, and
                                    ' then the device keeps its value and no change is recorded.
                                    If dRGB >= 0 Then
                                        sValue2 = dRGB.ToString
                                        sCurrentString = dHSValue.ToString
                                    End If
                                    hsCommon.hsWriteLog(PLUGIN_DEBUG, "RGB " & sValue & " saved as " & sValue2)
                                    If dRGB >= 0 AndAlso ((bUpdateLastChange AndAlso gPublishAll = PublishAllOption.None) OrElse dRGB <> dHSValue) Then
                                        hs.UpdateFeatureValueByRef(nRef, dRGB)
                                    End If
                                    bValueChanged = sCurrentString <> sValue2

                                    ' Components for the extra refs are the payload's own comma
                                    ' parts, with quotes removed, when there are at least three.
                                    ' Otherwise they are the parts of the RgbToHsb conversion.
                                    ' Example: "120,100,50" with RefList "61,62,63" writes 120,
                                    ' 100 and 50 to those refs.
                                    Dim sRGBHSB() As String
                                    sRGBHSB = Split(Replace(sValue, """", ""), ",")
                                    If sRGBHSB.Length < 3 Then
                                        sRGBHSB = RgbToHsb(sValue).Split(","c)
                                    End If
                                    Dim sExtraRefList As String = oMQTT.RefList
                                    ' Same lazy fill of RefList from the PEDKEY JSON array as in
                                    ' the RGB branch; an empty stored string leaves the extra refs
                                    ' unset.
                                    If sExtraRefList = "" Then
                                        Dim ppd As PlugExtraData = hs.GetPropertyByRef(oMQTT.Ref, EProperty.PlugExtraData)
                                        If Not ppd Is Nothing Then
                                            If ppd.ContainsNamed(PEDKEY) Then
                                                sExtraRefList = ppd(PEDKEY)
                                                If sExtraRefList <> "" Then
                                                    Dim Integers() As Integer

                                                    Integers = JsonConvert.DeserializeObject(Of Integer())(sExtraRefList, New JsonSerializerSettings)
                                                    Dim sArray(Integers.Length - 1) As String
                                                    For i As Integer = 0 To Integers.Length - 1
                                                        sArray(i) = Integers(i).ToString()
                                                    Next
                                                    oMQTT.RefList = Join(sArray, ",")
                                                    sExtraRefList = oMQTT.RefList
                                                    oMQTT.IsDirty = True
                                                End If
                                            End If
                                        End If
                                    End If
                                    If sExtraRefList <> "" Then
                                        Dim sRefs() As String = sExtraRefList.Split(","c)
                                        ' Only as many refs as there are components are written,
                                        ' and non-numeric components are skipped.
                                        Dim iMax As Integer = sRefs.Length
                                        If sRGBHSB.Length < iMax Then iMax = sRGBHSB.Length
                                        For ix As Integer = 0 To iMax - 1
                                            If IsNumeric(sRGBHSB(ix)) Then
                                                If (bUpdateLastChange AndAlso gPublishAll = PublishAllOption.None) OrElse hs.GetPropertyByRef(CInt(sRefs(ix)), EProperty.Value) <> CDbl(sRGBHSB(ix)) Then
                                                    hs.UpdateFeatureValueByRef(CInt(sRefs(ix)), CDbl(sRGBHSB(ix)))
                                                End If
                                            End If
                                        Next
                                    End If

                                Case StatusTypes.CSV
                                    ' The whole CSV payload is stored as the device string, and
                                    ' the changed flag compares it with the previous interface
                                    ' label. The individual parts then go to the extra refs.
                                    sCurrentString = hs.GetPropertyByRef(nRef, EProperty.InterfaceLabel)
                                    If (bUpdateLastChange AndAlso gPublishAll = PublishAllOption.None) OrElse sValue <> sCurrentString Then
                                        hs.UpdateFeatureValueStringByRef(nRef, sValue)
                                    End If
                                    bValueChanged = sCurrentString <> sValue
                                    ' Brackets and quotes are removed before splitting, so
                                    ' ["a","b"] yields the parts a and b.
                                    Dim sSplit() As String = Split(Replace(Replace(Replace(sValue, "]", ""), "[", ""), """", ""), ",")
                                    Dim sExtraRefList As String = oMQTT.RefList
                                    If sExtraRefList = "" Then
                                        Dim ppd As PlugExtraData = hs.GetPropertyByRef(oMQTT.Ref, EProperty.PlugExtraData)
                                        If Not ppd Is Nothing Then
                                            If ppd.ContainsNamed(PEDKEY) Then
                                                sExtraRefList = ppd(PEDKEY)
                                                If sExtraRefList <> "" Then
                                                    Dim Integers() As Integer

                                                    Integers = JsonConvert.DeserializeObject(Of Integer())(sExtraRefList, New JsonSerializerSettings)
                                                    Dim sArray(Integers.Length - 1) As String
                                                    For i As Integer = 0 To Integers.Length - 1
                                                        sArray(i) = Integers(i).ToString()
                                                    Next
                                                    sExtraRefList = Join(sArray, ",")
                                                    oMQTT.RefList = sExtraRefList
                                                    oMQTT.IsDirty = True
                                                End If
                                            End If
                                        End If
                                    End If
                                    If sExtraRefList <> "" Then
                                        Dim sRefs() As String = sExtraRefList.Split(","c)
                                        For ix As Integer = 0 To sSplit.Length - 1
                                            If sRefs.Length <= ix Then Exit For
                                            Dim sRef As String = ""
                                            Dim bFound As Boolean = False
                                            ' Non-numeric ref entries are skipped. For a numeric
                                            ' ref, the first source registered for it is looked
                                            ' up; if that source has a receive entry, the part
                                            ' becomes that report's payload and is processed
                                            ' recursively, so its own status type and transform
                                            ' apply.
                                            If IsNumeric(sRefs(ix)) Then
                                                Dim nRef2 As Integer = CInt(sRefs(ix))
                                                If MQTTReceiveRefDictionary.ContainsKey(nRef2) Then
                                                    sRef = MQTTReceiveRefDictionary(nRef2)(0)
                                                    If MQTTReceiveDictionary.ContainsKey(sRef) Then
                                                        bFound = True
                                                    End If
                                                End If

                                                If bFound Then
                                                    MQTTReceiveDictionary(sRef).Payload = sSplit(ix)
                                                    SetDeviceValueString(MQTTReceiveDictionary(sRef))
                                                ElseIf IsNumeric(sSplit(ix)) Then
                                                    If (bUpdateLastChange AndAlso gPublishAll = PublishAllOption.None) OrElse hs.GetPropertyByRef(CInt(sRefs(ix)), EProperty.Value) <> CDbl(sSplit(ix)) Then
                                                        hs.UpdateFeatureValueByRef(nRef2, CDbl(sSplit(ix)))
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                ' Case Else handles Button, Toggle and every status type not
                                ' listed above. The payload is mapped to a value through VGPValue,
                                ' after expression substitution if one is set.
                                Case Else
                                    Dim sPayload As String
                                    If oMQTT.Transform.Expression <> "" Then
                                        sPayload = PayloadSubstitution(oMQTT, sValue).ToString()
                                    Else
                                        sPayload = sValue
                                    End If

                                    dFilteredValue = oMQTT.VGPValue(sPayload).HSValue

                                    ' A VGPValue result of -1 makes the payload be parsed as a
                                    ' plain number instead, with 0 for non-numeric text.
                                    If dFilteredValue = -1 Then
                                        If Double.TryParse(sPayload, dFilteredValue) = False Then dFilteredValue = 0
                                    End If
                                    Dim bDoUpdate As Boolean = True
                                    ' With NumberChange feedback present: if any ClosedLoopToggle
                                    ' is on, the feedback value replaces the mapped one.
                                    ' Otherwise, with sliders present, the feedback value is used
                                    ' when all are off, and when some are on the write happens
                                    ' only for a non-zero value.
                                    If dClosedLoopCount > 0 Then
                                        If dClosedLoopOnCount > 0 AndAlso Not bClosedLoopAllOff Then
                                            dFilteredValue = dClosedLoopHSValue
                                        ElseIf dClosedLoopSliderCount > 0 Then
                                            If bClosedLoopAllOff Then
                                                dFilteredValue = dClosedLoopHSValue
                                            Else
                                                bDoUpdate = (dFilteredValue <> 0)
                                            End If
                                        End If
                                    End If
                                    If bDoUpdate Then
                                        bValueChanged = (dFilteredValue <> dHSValue)
                                        If (bUpdateLastChange AndAlso gPublishAll = PublishAllOption.None) OrElse dFilteredValue <> dHSValue Then
                                            hs.UpdateFeatureValueByRef(nRef, dFilteredValue)
                                        End If
                                        sCurrentString = dHSValue.ToString
                                        sValue2 = dFilteredValue.ToString
                                    End If
                            End Select
                        Else
                            ' Features with another interface are driven through their own control
                            ' path. An optional expression is evaluated first, and its result
                            ' becomes the value sent on.
                            With oMQTT.Transform
                                hsCommon.hsWriteLog(PLUGIN_DEBUG, "Non-plugin Update Expression " & .Expression & " on payload " & oMQTT.Payload)
                                Dim sInterface As String
                                If .Expression <> "" Then
                                    ' Eval3 parses the expanded expression with VB syntax plus the
                                    ' functions from EvalFunctions. A Nothing result returns False
                                    ' before any write. A non-numeric result keeps the numeric
                                    ' pre-parse in dFilteredValue but still replaces sValue for
                                    ' CAPIControl.
                                    Dim oEvaluator As Evaluator = New Evaluator(eParserSyntax.Vb, False)
                                    oEvaluator.AddEnvironmentFunctions(New EvalFunctions)
                                    Dim oc As opCode = Nothing
                                    Dim sExpression As String
                                    sExpression = ExpandedPayload(.Expression, oMQTT, "", 0, "")
                                    oc = oEvaluator.Parse(sExpression)
                                    Dim oTemp As Object = oc.value
                                    If oTemp Is Nothing Then
                                        Return False
                                    End If
                                    sValue = oTemp.ToString
                                    hsCommon.hsWriteLog(PLUGIN_DEBUG, "Substituted Payload " & sExpression & ", Expression Result " & sValue)
                                    If IsNumeric(sValue) Then
                                        dFilteredValue = sValue
                                    End If
                                End If
                                sInterface = hs.GetPropertyByRef(nRef, EProperty.Interface)
                                If sInterface <> "" Then
                                    ' CAPIControl returns two flags: element 0 says whether a
                                    ' matching control was found and element 1 says whether it
                                    ' changed the device.
                                    Dim uDPC() As Boolean = CAPIControl(nRef, sValue, dFilteredValue)
                                    bCanControlDevice = uDPC(0)
                                    bValueChanged = uDPC(1)
                                Else
                                    ' Without any interface the value is written directly. An
                                    ' unchanged value on a polled device only sets the Value
                                    ' property, not the full feature update.
                                    If bUpdateLastChange OrElse dFilteredValue <> dHSValue Then
                                        hs.UpdateFeatureValueByRef(nRef, dFilteredValue)
                                    Else
                                        hs.UpdatePropertyByRef(nRef, EProperty.Value, dFilteredValue)
                                    End If
                                    bCanControlDevice = True
                                End If
                                ' The value is read again after control, so a change made by the
                                ' control also counts even when CAPIControl did not report it.
                                dHSValueNew = hs.GetPropertyByRef(nRef, EProperty.Value)
                                If Not bCanControlDevice Then
                                    hsCommon.hsWriteLog(PLUGIN_NAME, "Unable to find CAPI control " & sValue & " for device " & nRef.ToString)
                                Else
                                    bValueChanged = bValueChanged Or dHSValueNew <> dHSValue
                                    sCurrentString = dHSValue.ToString
                                    sValue2 = dHSValueNew.ToString
                                End If
                            End With
                        End If
                    End If
                End If
            End If
            ' LastChange is refreshed only for non-polled devices or real changes. History is
            ' logged only for real changes, and only when both the report's History flag and
            ' gLogCheckedHistory are set.
            If bUpdateLastChange OrElse bValueChanged Then
                hs.UpdatePropertyByRef(nRef, EProperty.LastChange, Now())
                If oMQTT.History AndAlso gLogCheckedHistory AndAlso bValueChanged Then
                    hsCommon.hsWriteLog(PLUGIN_NAME, "Device " & nRef.ToString & "(" & hs.GetPropertyByRef(nRef, EProperty.Location2).ToString & " " & hs.GetPropertyByRef(nRef, EProperty.Location).ToString & " " & hs.GetPropertyByRef(nRef, EProperty.Name).ToString & ") Changed from " & sCurrentString & " to " & sValue2)
                End If
            Else
                ' Writes back the LastChange read at the start, so a report that changed nothing
                ' keeps the time the device had before this call.
                hs.UpdatePropertyByRef(nRef, EProperty.LastChange, oLastChange)
            End If
            Return bSuccess
        Catch ex As Exception
            ' Errors are logged with the payload being handled, and the function returns bSuccess
            ' as it was when the error occurred.
            hsCommon.hsWriteLogEx(PLUGIN_DEBUG, "SetDevcieValueString sValue=" & sValue, ex)
            Return bSuccess
        End Try

    End Function

End Module
