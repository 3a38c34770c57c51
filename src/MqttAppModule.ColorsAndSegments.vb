' Groups MQTT subtopics under one related HomeSeer device per source, converts colours between
' "hue,sat,bri" strings and packed 0xRRGGBB integers, and maps incoming command values onto a
' feature's status controls. It also rebuilds per-level lists of topic segments used for
' filtering, and loads or validates several user settings. MQTTReceiveDictionary and
' MQTTSendDictionary are read under their lock objects, with a marker pushed on gReceiveProtected
' or gSendProtected before each scan and popped after it. BuildSegmentDictionaries clears the
' segment lists before BuildSegmentDictionary fills them, then drops any gFilter value (loaded by
' InitFilters) that no longer appears in its list.
Imports System.IO.Ports
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Threading
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports HomeSeer.PluginSdk.Devices.Identification
Imports System.Timers
Imports HomeSeer.Jui.Views
Imports System.Web
Imports System.Web.UI.WebControls
Imports Scheduler

Partial Module MqttAppModule


    'Set the lock in case it's used by both class objects

    ' Create a "related" device for the MQTT Device so there is one device for each MQTT Top level (with a meaningful name) with each subtopic a location2
    ' the actual MQTT devices are represented by value and status devices below the related devices
    Public Sub AssociateTopic(ByVal sSource As String)
        ' The related device for a source is created only once; later calls with the same source
        ' reuse the ref stored in ParentDictionary, so no duplicate device is made.
        Dim iRelated As Integer
        If ParentDictionary.TryGetValue(sSource, iRelated) Then
        Else
            iRelated = UseNextVirtualDevice(sSource, sSource, MQTT, -1, True)
            ParentDictionary.Add(sSource, iRelated)
        End If
        Dim oDevice As HsDevice

        Dim oRep As New MqttReport
        Dim sPrefix As String
        Dim iPrefSize As Int32

        ' A report is created only when the source has none, but either way the fields below are
        ' overwritten: the source is tracked as the related device (PluginDevice 2), marked
        ' accepted and persisted by SaveReceive.
        If Not MQTTReceiveDictionary.TryGetValue(sSource, oRep) Then
            oRep = New MqttReport
            oRep.Init()
            MQTTReceiveDictionaryAdd(sSource, oRep)

        Else
        End If

        With oRep
            .PluginDevice = 2   'Related device
            .Ref = iRelated
            .Source = sSource
            .Accept = True
        End With
        SaveReceive(oRep)

        ' The ref-to-source mapping is added only when missing, so repeated calls leave one entry
        ' per related device.
        If Not MQTTReceiveRefDictionary.ContainsKey(iRelated) Then
            AddToMQTTRefDictionary(iRelated, sSource)
        End If

        oDevice = hs.GetDeviceByRef(iRelated)
        oDevice.AddMiscFlag(EVENTCHANGED)

        ' The trailing colon makes the scan match only subtopics of this exact source. For
        ' "home/kitchen", the key "home/kitchen:light" matches, but "home/kitchen" itself (not
        ' longer than the prefix) and "home/kitchenette:x" do not.
        sPrefix = sSource & ":"
        iPrefSize = sPrefix.Length
        ' The -29 marker and the reset of MQTTReceiveDictionaryLock bracket the scan and are
        ' undone after the Try block.
        gReceiveProtected.Push(-29)

        MQTTReceiveDictionaryLock.Reset()

        Try
            'Do a scan through all the elements in the dictionary looking for ones that start with the same base part
            For Each sTopic In MQTTReceiveDictionary.Keys
                If sTopic.Length > iPrefSize Then
                    If sTopic.StartsWith(sPrefix) Then
                        Dim oRep2 As MqttReport
                        oRep2 = MQTTReceiveDictionary.Item(sTopic)
                        Dim iFRef = oRep2.Ref
                        If iFRef = -1 Then      'Reference is invalid; cannot locate device or feature originally found at this reference.
                            Continue For
                        End If
                        Dim oFeature = hs.GetFeatureByRef(iFRef)
                        If oFeature IsNot Nothing Then
                            oFeature.Relationship = ERelationship.Feature
                            ' The feature's associations are replaced by a new set holding only
                            ' the related device, so any earlier link is dropped. The device side
                            ' only adds, collecting every matching feature ref.
                            oFeature.AssociatedDevices = New HashSet(Of Integer)
                            oFeature.AssociatedDevices.Add(iRelated)
                            oDevice.AssociatedDevices.Add(iFRef)
                        End If

                    End If
                Else
                End If
            Next

        Catch ex As Exception
            hsWritelogEx(PLUGIN_DEBUG, "AssociateTopic", ex)
        End Try
        ' Reached whether or not the scan threw, because the Catch logs and does not rethrow, so the
        ' marker is popped and the lock released.
        gReceiveProtected2 = -29
        If gReceiveProtected.Count > 0 Then
            gReceiveProtected.Pop()
        End If
        MQTTReceiveDictionaryLock.Set()
    End Sub

    'Process the Mqtt RGB for each device
    'Convert HSB to Hue value as percent to RGB
    Public Function HSBtoRGB(ByVal sPayload As String) As Double
        ' Takes either "hue,sat,bri" (hue 0-360, sat and bri 0-100) or a hex colour. Returns the
        ' packed 0xRRGGBB value as a Double, or -1 when the payload is neither.
        Dim iMax As Int32
        Dim iRed As Int32
        Dim iGreen As Int32
        Dim iBlue As Int32

        Dim sHSB As String()
        sHSB = Split(sPayload, ",")

        ' Any payload without exactly three comma parts is read as hex from its last six
        ' characters. "#FF8000" gives 255, 128, 0 and returns 16744448. Five or fewer characters
        ' return -1, and non-hex characters make Convert.ToInt32 throw.
        If sHSB.Length <> 3 Then
            If sPayload.Length > 5 Then
                Dim sRGB = sPayload.Substring(sPayload.Length - 6, 6)
                Dim r, g, b As Int32
                r = Convert.ToInt32(sRGB.Substring(0, 2), 16)
                g = Convert.ToInt32(sRGB.Substring(2, 2), 16)
                b = Convert.ToInt32(sRGB.Substring(4, 2), 16)
                Dim value As Int32 = (r << 16) + (g << 8) + b
                Return value
            Else
                Return -1
            End If
        End If

        Dim nHue As Double
        Dim nSat As Double
        Dim nBri As Double
        ' Parts that fail to parse count as 0, so "x,100,100" is read as hue 0 (pure red).
        If Not Double.TryParse(sHSB(0), nHue) Then nHue = 0
        If Not Double.TryParse(sHSB(1), nSat) Then nSat = 0
        If Not Double.TryParse(sHSB(2), nBri) Then nBri = 0

        ' Hue from 0-360 converted to 0 to 1
        nHue = nHue / 360
        ' Sat from 0-100 converted to 0 to 1
        nSat = nSat * 0.01
        ' Bri from 0-100 converted to 0 to 1
        nBri = nBri * 0.01

        Dim r1, g1, b1 As Double
        ' With no saturation every channel equals the brightness, giving a grey.
        If nSat = 0 Then
            r1 = nBri
            g1 = nBri
            b1 = nBri
        Else
            ' Common values we need for the next.
            If nHue < 0 Then
                nHue += 1.0F
            ElseIf nHue >= 1 Then
                nHue -= 1.0F
            End If
            ' Convert to a sextant position from 0 to 6
            nHue *= 6.0F
            ' Find what sextant of the colour wheel we are in
            Dim i As Double = Math.Truncate(nHue)
            ' f is the position inside the sextant; p, q and t are the falling, minimum and rising
            ' channel levels. For "120,100,50": hue 1/3 × 6 = 2, so i = 2, f = 0, p = 0.5, q = 0
            ' and t = 0. Case 2 then gives r 0, g 0.5, b 0.
            Dim f As Double = nHue - i
            Dim p As Double = nBri * (1 - (nSat * f))
            Dim q As Double = nBri * (1 - nSat)
            Dim t As Double = nBri * (1 - (nSat * (1 - f)))

            ' Assigned to the primary colour from Hue
            Select Case (CType(i, Integer))
                Case 0
                    r1 = nBri
                    g1 = t
                    b1 = q

                Case 1
                    r1 = p
                    g1 = nBri
                    b1 = q
                    Exit Select
                Case 2
                    r1 = q
                    g1 = nBri
                    b1 = t
                    Exit Select
                Case 3
                    r1 = q
                    g1 = p
                    b1 = nBri
                    Exit Select
                Case 4
                    r1 = t
                    g1 = q
                    b1 = nBri
                    Exit Select
                Case Else
                    r1 = nBri
                    g1 = q
                    b1 = p
            End Select
        End If

        'r1, g1, b1 are in the range 0 to 1
        iMax = 0
        ' iMax records which channel is brightest. If that channel is nonzero but under 0.0118, it
        ' is raised to 0.0118, which scales to about 3 out of 255. This keeps a very dim colour
        ' from collapsing to black.
        Dim rgb1 As Double = r1
        If g1 > rgb1 Then
            rgb1 = g1
            iMax = 1
        End If
        If b1 > rgb1 Then
            rgb1 = b1
            iMax = 2
        End If

        If rgb1 > 0 Then
            If iMax = 0 Then
                If r1 < 0.0118 Then
                    r1 = 0.0118
                End If
            ElseIf 1 = iMax Then
                If g1 < 0.0118 Then
                    g1 = 0.0118
                End If
            ElseIf 2 = iMax Then
                If b1 < 0.0118 Then
                    b1 = 0.0118F
                End If
            End If
        End If

        'Values greater than 1 are non-conformant
        If r1 < 1 Then
            r1 *= 255
        Else
            r1 = 255
        End If
        If g1 < 1 Then
            g1 *= 255
        Else
            g1 = 255
        End If
        If b1 < 1 Then
            b1 *= 255
        Else
            b1 = 255
        End If
        ' CType rounds to the nearest integer, with halves going to even, so 127.5 becomes 128.
        ' "120,100,50" packs as 128 << 8 = 32768, and "0,100,100" gives 255 << 16 = 16711680.
        iRed = CType(r1, Int32)
        iGreen = CType(g1, Int32)
        iBlue = CType(b1, Int32)
        Return CType((iRed << 16) + (iGreen << 8) + iBlue, Int32)
    End Function

    ' Creates a new HSB value for the MQTT json message
    Public Function RgbToHsb(ByVal sRGB As String) As String
        ' Only the last six characters are read, so "#FF8000" and "FF8000" are the same. Shorter
        ' input becomes black and returns "0,0,0", and non-hex characters make Convert.ToInt32
        ' throw.
        Dim iRed As Int32
        Dim iGreen As Int32
        Dim iBlue As Int32
        'Strip "#" if present
        Dim iLength As Int32 = sRGB.Length
        If iLength >= 6 Then
            iRed = Convert.ToInt32(sRGB.Substring(iLength - 6, 2), 16)
            iGreen = Convert.ToInt32(sRGB.Substring(iLength - 4, 2), 16)
            iBlue = Convert.ToInt32(sRGB.Substring(iLength - 2, 2), 16)
        Else
            iRed = 0
            iGreen = 0
            iBlue = 0
        End If

        Dim iMin As Double
        Dim dLargest As Double
        Dim iMax As Double
        Dim iDelt As Double

        ' The factor is 1/255, which scales each channel to the range 0-1.
        Dim nRed As Double = iRed * 0.0039215686
        Dim nGreen As Double = iGreen * 0.0039215686
        Dim nBlue As Double = iBlue * 0.0039215686

        ' dLargest ends up holding the largest channel, which becomes the brightness.
        If (nRed < nGreen) Then
            dLargest = nGreen
        Else
            dLargest = nRed
        End If
        If (nBlue > dLargest) Then
            dLargest = nBlue
        End If

        If (nRed < nGreen) Then
            iMin = nRed
        Else
            iMin = nGreen
        End If
        If nBlue < iMin Then
            iMin = nBlue
        End If
        iDelt = dLargest - iMin

        ' dhsbuf holds the hue. It stays 0 for greys, where all channels are equal and iDelt is 0.
        Dim dhsbuf As Double = 0

        iMax = dLargest
        Dim nSat As Double
        ' Saturation is the spread relative to the brightest channel, as a percentage. Black
        ' returns 0 here instead of dividing by zero.
        If iMax = 0 Then
            nSat = 0
        Else
            nSat = iDelt / iMax * 100
        End If
        iMax = iMax * 100
        If iDelt = 0 Then
        Else
            ' Hue is measured from whichever channel is largest, offset by 0, 2 or 4 sextants. A
            ' negative red-sector result is wrapped by adding 6. "#FF8000" gives (0.502 − 0) / 1 =
            ' 0.502, times 60 ≈ 30, so the output is "30,100,100".
            If nRed = dLargest Then
                dhsbuf = (nGreen - nBlue) / iDelt
                If nGreen < nBlue Then
                    dhsbuf = dhsbuf + 6
                End If
            ElseIf nGreen = dLargest Then
                dhsbuf = (nBlue - nRed) / iDelt + 2.0
            Else
                dhsbuf = (nRed - nGreen) / iDelt + 4.0
            End If
            dhsbuf = dhsbuf / 6 * 360
        End If
        ' Math.Round rounds halves to even. The output uses the same "hue,sat,bri" shape HSBtoRGB
        ' reads, and "30,100,100" converts back to FF8000.
        Return Math.Round(dhsbuf).ToString & "," & Math.Round(nSat).ToString & "," & Math.Round(iMax).ToString
    End Function

    ''' <summary>
    ''' Applies a command value to a feature by matching it against the feature's status controls in
    ''' two passes. It returns {handled, acknowledged}, where acknowledged is true only when a text
    ''' command actually sent a value.
    ''' </summary>
    Public Function CAPIControl(ByVal iRef As Int32, ByVal sValue As String, ByVal nValue As Double) As Boolean()
        Dim bDone As Boolean = False
        Dim sSource As String
        Dim bAcknowledge As Boolean = False
        Dim bDevUpdateLastChange As Boolean
        Dim fHSValue As Double
        Dim bUpdateValue As Boolean
        Dim bUpdateLabel As Boolean

        ' Upper-casing makes the later label comparison case-insensitive.
        If sValue <> "" Then
            sSource = sValue.ToUpper
        Else
            sSource = ""
        End If

        Dim f As HsFeature = hs.GetFeatureByRef(iRef)

        ' When the feature lacks SetDoesNotChangeLastChange, every matched command is applied even
        ' if it equals the current value. Otherwise a command is applied only when it differs from
        ' the current value or label.
        bDevUpdateLastChange = Not f.ContainsMiscFlag(EMiscFlag.SetDoesNotChangeLastChange) ' corresponds to (Dev_Update_LastChanged And DevData)

        fHSValue = hs.GetPropertyByRef(iRef, EProperty.Value)

        If bDevUpdateLastChange Then
            bUpdateValue = True
            bUpdateLabel = True
        Else
            bUpdateValue = (nValue <> fHSValue)  'True if value is different from the current HomeSeer value
            bUpdateLabel = sValue <> hs.GetPropertyByRef(iRef, EProperty.Label)  'True if label is different form the current HomeSeer label
        End If

        ' A feature with an empty status string has its value set directly through
        ' UpdateFeatureValueByRef. Any other feature is sent a control request through
        ' SendControlForFeatureByValue.
        Dim isBlank As Boolean = hs.GetPropertyByRef(iRef, EProperty.StatusString) = ""
        Dim scList = f.StatusControls.Values

        'This command is from a non-plugin source so we may have to decode it from text or numerically
        hsWritelog(PLUGIN_DEBUG, "Command nonPlugin Device " & iRef.ToString & " to " & sValue)

        For Each sc In scList
            If sc Is Nothing Then
                Continue For
            End If
            Dim valueRange As ValueRange = Nothing
            If sc.IsRange Then valueRange = sc.TargetRange
            If gDebugLog Then
                Dim sRange = "Nothing"
                If sc.IsRange Then
                    sRange = valueRange.Min.ToString & " to " & valueRange.Max.ToString
                End If

                hsWritelog(PLUGIN_DEBUG, "Command " & iRef.ToString & " to " & sValue &
                  ", nValue=" & nValue.ToString &
                  ", TargetValue=" & sc.TargetValue.ToString &
                  ", Range=" & sRange &
                  ", ControlType=" & sc.ControlType.ToString &
                  ", ControlString=" & sc.Label &
                  ", Label=" & sc.Label &
                  ", ControlUse=" & sc.ControlUse.ToString &
                  ", UpdateLastChange=" & bDevUpdateLastChange.ToString &
                  ", bUpdateValue=" & bUpdateValue.ToString &
                  ", HSValue=" & fHSValue.ToString)
            End If

            ' For numeric input, range controls match on the parsed text, while single-value
            ' controls match when nValue equals their TargetValue. The first match ends the loop.
            ' A 0-100 range control given "55" applies 55.
            If IsNumeric(sValue) Then
                Dim sTemp As String = CType(CDbl(sValue), String)
                If sc.IsRange Then
                    If sc.IsValueInRange(CDbl(sTemp)) Then
                        'If both the value is different from HS value
                        If bUpdateValue Then
                            'Set the value response is intended to a script
                            If isBlank Then
                                hs.UpdateFeatureValueByRef(iRef, CDbl(sTemp))
                            Else
                                hs.SendControlForFeatureByValue(iRef, CDbl(sTemp))
                            End If
                        End If
                        bDone = True
                        Exit For
                    End If
                Else
                    If nValue = sc.TargetValue Then
                        If bUpdateValue Then
                            'Set the value response is intended to a script
                            If isBlank Then
                                hs.UpdateFeatureValueByRef(iRef, CDbl(sTemp))
                            Else
                                hs.SendControlForFeatureByValue(iRef, CDbl(sTemp))
                            End If
                        End If
                        bDone = True
                        Exit For
                    End If
                End If
                ' This is logged for each numeric control that fails to match, not once per
                ' command.
                hsWritelog(PLUGIN_DEBUG, "Command numeric, but no CAPI matches value or range")
            Else
                'This is a textual input which would match a label in the CAPI
                If sc.Label IsNot Nothing AndAlso sc.Label.ToUpper = sSource Then
                    bDone = True
                    If bUpdateValue OrElse fHSValue <> sc.TargetValue Then
                        'Set the value response is intended to a script
                        If isBlank Then
                            hs.UpdateFeatureValueByRef(iRef, sc.TargetValue)
                        Else
                            hs.SendControlForFeatureByValue(iRef, sc.TargetValue)
                        End If
                        bAcknowledge = True
                    End If
                    Exit For
                End If
            End If
        Next

        ' The fallback pass lets the first control of a suitable type claim the command. Numeric
        ' input sends nValue as it is and never sets the acknowledge flag.
        If Not bDone Then
            For Each sc In scList
                If sc Is Nothing Then
                    Continue For
                End If
                If IsNumeric(sValue) Then
                    'Accept a numeric value in a blank or number button
                    If sc.ControlType = EControlType.TextBoxNumber OrElse sc.ControlType = EControlType.TextBoxString OrElse sc.ControlType = EControlType.Values OrElse sc.ControlType = EControlType.ValueRangeDropDown OrElse sc.ControlType = EControlType.ValueRangeSlider OrElse sc.ControlType = EControlType.RadioOption Then
                        bDone = True
                        'The device allows for a plain number
                        If bUpdateValue Then
                            'Set the value response is intended to a script
                            If isBlank Then
                                hs.UpdateFeatureValueByRef(iRef, nValue)
                            Else
                                hs.SendControlForFeatureByValue(iRef, nValue)
                            End If
                        End If
                        Exit For
                    End If
                Else
                    'check on/off, up/down or text devices
                    If sc.ControlType = EControlType.SingleTextFromList OrElse sc.ControlType = EControlType.TextBoxString Then
                        bDone = True
                        If bUpdateLabel Then
                            'Set the value response is intended to a script
                            If isBlank Then
                                hs.UpdateFeatureValueByRef(iRef, sc.TargetValue)
                            Else
                                hs.SendControlForFeatureByValue(iRef, sc.TargetValue)
                            End If
                            bAcknowledge = True
                        End If
                        Exit For
                    End If
                End If
                hsWritelog(PLUGIN_DEBUG, "Command with CAPI control not text or number box")
            Next
        End If
        ' Index 0 is handled and index 1 is acknowledged.
        CAPIControl = {bDone, bAcknowledge}
    End Function

    ''' <summary>
    ''' Rebuilds every segment list from the visible receive and send topics, then clears filters
    ''' whose value no longer exists in the lists.
    ''' </summary>
    Public Sub BuildSegmentDictionaries()
        Try
            Dim i As Int32
            Dim bErrorEx As Boolean = False

            'This prevents a list from being constructed for a receive that throws an exception and causes a mess later
            'Trap rcv exceptions differently that send exceptions
            Dim timeout As DateTime = DateAdd(DateInterval.Second, 20, Now)
            While gSegmentProtected.Count > 0
                SegmentDictionaryLock.WaitOne(1000, False)
                If Now > timeout Then
                    gSegmentProtected.Clear()
                    hsWritelog(PLUGIN_DEBUG, "BuildSegmentDictionaries Segment Timeout")
                End If
            End While

            ' Each list is replaced, so segments from removed topics disappear.
            For i = 0 To SegmentDictionary.Length - 1
                SegmentDictionary(i) = New List(Of String)
            Next

            If MQTTReceiveDictionary.Count > 0 Then
                gReceiveProtected.Push(-30)
                MQTTReceiveDictionaryLock.Reset()
                Try
                    For Each kvp In MQTTReceiveDictionary
                        If gShowRejected OrElse kvp.Value.Reject = False Then  'Only show topics that have not been rejected
                            ' Rejected topics appear only when gShowRejected is set. Without
                            ' gShowMQTTSourced, an entry is kept only when it is accepted and
                            ' gShowOnlyAccepted is on.
                            If Not gShowMQTTSourced AndAlso (Not kvp.Value.Accept OrElse Not gShowOnlyAccepted) Then
                                Continue For
                            End If
                            ' Both the dictionary key and the report's Topic contribute segments.
                            BuildSegmentDictionary(kvp.Key, SegmentDictionary)
                            If kvp.Value.Topic <> "" Then
                                BuildSegmentDictionary(kvp.Value.Topic, SegmentDictionary)
                            End If
                        End If
                    Next
                Catch ex As Exception
                    ' A failure here skips the send scan and filter pruning, because the lists may
                    ' be only partly filled.
                    bErrorEx = True
                    hsWritelogEx(PLUGIN_DEBUG, "BuildSegmentDictionaries Receive", ex)
                End Try
                gReceiveProtected2 = -30
                If gReceiveProtected.Count > 0 Then
                    gReceiveProtected.Pop()
                End If
                MQTTReceiveDictionaryLock.Set()
            End If
            If Not bErrorEx Then
                If MQTTSendDictionary.Count > 0 Then
                    ' The send dictionary gets the same bracket, using marker -10, and both Topic
                    ' and Source contribute segments.
                    gSendProtected.Push(-10)
                    MQTTSendDictionaryLock.Reset()
                    Try
                        For Each Rep As MqttReport In MQTTSendDictionary.Values
                            If gShowRejected OrElse Not Rep.Reject Then
                                If Not gShowHomeseerSourced AndAlso (Not Rep.Accept OrElse Not gShowOnlyAccepted) Then  'Skip if shown and not Accepted.
                                    Continue For
                                End If
                                If Rep.Topic <> "" Then
                                    BuildSegmentDictionary(Rep.Topic, SegmentDictionary)
                                End If
                                If Rep.Source <> "" Then
                                    BuildSegmentDictionary(Rep.Source, SegmentDictionary)
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        bErrorEx = True
                        hsWritelogEx(PLUGIN_DEBUG, "BuildSegmentDictionaries Send", ex)
                    End Try
                    If gSendProtected.Count > 0 Then
                        gSendProtected.Pop()
                    End If
                    MQTTSendDictionaryLock.Set()
                End If
                If Not bErrorEx Then
                    ' A filter is cleared when its level's list lacks its value. For example,
                    ' gFilter(1) = "kitchen" is cleared when no topic has "kitchen" as its second
                    ' segment.
                    For i = 0 To gFilter.Length - 1
                        If gFilter(i) <> "" Then
                            If Not SegmentDictionary(i).Contains(gFilter(i)) Then
                                gFilter(i) = ""
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_DEBUG, "BuildSegmentDictionaries", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Splits a key into path levels before the first colon and subtopic levels after it, adding
    ''' each new value to its level's list. For "home/kitchen/light:power:state", lists 0-2 get
    ''' "home", "kitchen" and "light", and lists 6-7 get "power" and "state".
    ''' </summary>
    Private Sub BuildSegmentDictionary(sKey As String, ByVal SegmentDictionary As List(Of String)())
        Dim sSegments As String()
        Dim i As Int16
        Dim inx1 As Int32 = 0
        Try
            inx1 = InStr(sKey, ":")
            If inx1 = 0 Then
                sSegments = Split(sKey, "/")
            Else
                ' InStr is 1-based, so inx1 − 1 is the length of the text before the colon.
                sSegments = Split(sKey.Substring(0, inx1 - 1), "/")
            End If

            Dim timeout As DateTime = DateAdd(DateInterval.Second, 20, Now)
            While gSegmentProtected.Count > 0
                SegmentDictionaryLock.WaitOne(1000, False)
                If Now > timeout Then
                    gSegmentProtected.Clear()
                    hsWritelog(PLUGIN_DEBUG, "BuildSegmentDictionary Segment Timeout")
                End If
            End While

            Dim iTopics As Int32 = SegmentDictionary.Length - 1
            Dim iSegments As Int32
            ' At most six path levels (indices 0-5) are filled, or fewer when fewer lists exist.
            If iTopics < 5 Then
                iSegments = iTopics
            Else
                iSegments = 5
            End If
            ' ReDim Preserve drops path levels beyond the limit and pads shorter paths with
            ' Nothing. In VB, Nothing compares equal to "", so the padding is skipped.
            ReDim Preserve sSegments(iSegments)
            For i = 0 To iSegments
                If sSegments(i) <> "" Then
                    If Not SegmentDictionary(i).Contains(sSegments(i)) Then
                        SegmentDictionary(i).Add(sSegments(i))
                    End If
                End If
            Next
            ' Subtopic levels go to lists 6 onward, only when a colon is present and more than six
            ' lists exist.
            If iTopics > 5 Then
                If inx1 > 0 Then
                    Dim sSubSegments As String = sKey.Substring(inx1)
                    sSegments = Split(sSubSegments, ":")
                    ReDim Preserve sSegments(5)
                    For i = 0 To 5
                        If sSegments(i) <> "" Then
                            If Not SegmentDictionary(i + 6).Contains(sSegments(i)) Then
                                SegmentDictionary(i + 6).Add(sSegments(i))
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "BuildSegmentDictionary", ex)
        End Try
    End Sub

    ''' <summary>
    ''' INI keys are numbered from 1 and stored at index 0 onward. Double quotes are stripped from
    ''' segment and device filters, but not from the search filter.
    ''' </summary>
    Public Sub InitFilters()
        Dim i As Integer = gFilter.Length
        Dim j As Integer
        Dim sFilter As String
        For j = 1 To i
            sFilter = hs.GetINISetting("General", SEGMENTFILTER & j, "", MQTT_INI_FILE).Replace("""", "")
            gFilter(j - 1) = sFilter
        Next
        i = gDeviceFilter.Length
        For j = 1 To i
            sFilter = hs.GetINISetting("General", DEVICEFILTER & j, "", MQTT_INI_FILE).Replace("""", "")
            gDeviceFilter(j - 1) = sFilter
        Next
        gSearchFilter = hs.GetINISetting("General", SEARCHFILTER, "", MQTT_INI_FILE)
    End Sub

    Public Sub DepthInput(ByVal s As String)
        ' Non-numeric input keeps the previous depth, and the minimum of "2" is applied either
        ' way.
        If IsNumeric(s) Then gReceiveQueueDepth = s
        If gReceiveQueueDepth < "2" Then gReceiveQueueDepth = "2"
    End Sub
    Public Sub IntervalInput(ByVal s As String)
        ' The interval is kept at 10 or more, and the limit below at 20 or more.
        If IsNumeric(s) Then gReceiveQueueInterval = s
        If gReceiveQueueInterval < 10 Then gReceiveQueueInterval = 10
    End Sub
    Public Sub QueueLimitInput(ByVal s As String)
        If IsNumeric(s) Then gReceiveQueueLimit = s
        If gReceiveQueueLimit < 20 Then gReceiveQueueLimit = 20
    End Sub

    ''' <summary>
    ''' Accepts any two numeric parts separated by a colon, without range checks, so "25:99" passes.
    ''' Anything else, such as "7" or "7:30:00", becomes "00:00".
    ''' </summary>
    Public Function GoodTimes(ByVal sTime As String) As String
        Dim sTimes As String()
        sTimes = Split(sTime, ":")
        If sTimes.Length = 2 Then
            If IsNumeric(sTimes(0)) AndAlso IsNumeric(sTimes(1)) Then
                Return sTime
            End If
        End If
        Return "00:00"
    End Function

    ''' <summary>
    ''' Empty input is returned unchanged. A lone valid date is kept, and a lone invalid one becomes
    ''' the default range from gDaysOfHistory days ago to today. In a pair, a valid start with an
    ''' invalid end keeps the start and uses today as the end. An invalid start gives the default
    ''' range. Parts after the second are not checked.
    ''' </summary>
    Public Function GoodHistoryDates(ByVal sValue As String) As String
        If sValue = "" Then
            Return sValue
        End If
        Dim s As String() = Split(sValue, ",")

        If s.Length = 1 Then
            If IsDate(sValue) Then
                Return sValue
            Else
                Return DateAdd(DateInterval.Day, -gDaysOfHistory, Now).ToShortDateString & "," & Now.ToShortDateString
            End If

        End If
        If IsDate(s(0)) Then
            If IsDate(s(1)) Then
                Return sValue
            Else
                Return s(0) & "," & Now.ToShortDateString
            End If
        Else
            Return DateAdd(DateInterval.Day, -gDaysOfHistory, Now).ToShortDateString & "," & Now.ToShortDateString
        End If

    End Function

End Module
