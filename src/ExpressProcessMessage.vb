' Turns an incoming MQTT message whose payload is JSON-like text into one update per key. The
' constructor decodes the payload as UTF-8, keeps the reference, device flag and broker in fields,
' and passes the topic and text to ParseExpressJSON. ParseExpressJSON scans the text by hand and
' recurses into nested objects and arrays, building a colon-joined key such as topic:key:subkey
' for each leaf value. Each leaf goes to ProcessExpressMessage, which finds the key in
' MQTTReceiveDictionary and writes the value to the mapped feature according to its status type.
' When gExpressTriggers is set, matching callback scripts and a trigger record run after the whole
' payload has been parsed.
Imports System.Text

Public Class ExpressProcessMessage

    ''' <summary>
    ''' Zero routes each value through CAPIControl in ProcessExpressMessage; any other value writes
    ''' the feature directly according to the report's status type.
    ''' </summary>
    Dim iPluginDevice As Integer
    ''' <summary>
    ''' Starts as arrI(0), but each recognized key in ProcessExpressMessage replaces it with its
    ''' report's Ref before it is used.
    ''' </summary>
    Dim iRef As Integer
    Dim iBroker As Integer


    ''' <summary>
    ''' arrI must hold at least two elements: index 0 is the reference and index 1 is the
    ''' plugin-device flag.
    ''' </summary>
    Sub New(oEventArg As MQTTnet.MqttApplicationMessage, arrI() As Integer, iPubBroker As Integer)
        ' A message with no payload returns before any field is set, so nothing is parsed and no
        ' script or trigger runs.
        If oEventArg.Payload Is Nothing Then Exit Sub

        Dim sExpressValue As String = Encoding.UTF8.GetString(oEventArg.Payload).Trim
        iRef = arrI(0)
        iPluginDevice = arrI(1)
        Dim sTopic As String = oEventArg.Topic
        Dim arrSections As String() = Split(sTopic, "/")
        ' The full topic is passed as a one-element array so that each nesting level in
        ' ParseExpressJSON can add its own key slot after it.
        Dim sArray(0) As String
        sArray(0) = sTopic
        iBroker = iPubBroker

        'OK to pass arrSections (Array) for mcs MQTTAA and Scripts (arrTopic) for Express because Strings (arrSections) are ByVal.  We only want Topic on the condition that follows if topic was flagged as a condition in VirtualControls
        'Process Express Message
        ParseExpressJSON(sArray, sExpressValue)

        ' Scripts and the trigger receive the raw topic and the whole trimmed payload, and they
        ' run only after every leaf has been processed.
        If gExpressTriggers = True Then
            'run scripts 
            For Each oScript As ReceivedScriptsClass In ReceivedScripts
                If (IsMatch(sTopic, (oScript.Topic))) Then
                    hsWritelog("zalreVex Debug", "Running callback script " & oScript.Name & "(" & oScript.Name & ")")
                    hs.RunScriptFunc(oScript.Name, oScript.Func, New String() {sTopic, sExpressValue}, False, True)
                End If
            Next
            'Generate Record for Trigger
            ActOnMessageForTrigger(sTopic, sExpressValue)
        End If

    End Sub 'New


    'Convert script to subroutine - Calling ParseJSON is disabled
    Public Sub ParseExpressJSON(ByVal arrTopic() As String, ByVal sValueIn As String)

        ' The array is passed ByVal, so this ReDim builds a new local array one slot longer and
        ' leaves the caller's array unchanged; each recursion level therefore owns one extra
        ' trailing key slot.
        Redim Preserve arrTopic(arrTopic.Length) 'Add to last entry to allow property or item added

        ' Positions from InStr are 1-based, while Substring takes 0-based indexes, so a 1-based
        ' position used as a Substring index points at the character after it; starting at 2 skips
        ' the opening brace.
        Dim iStart As Integer = 2
        Dim iPosColon As Integer
        Dim iPosComma As Integer
        Dim iPosBrace As Integer
        Dim iPosCloseBrace As Integer
        Dim sKeyIn As String
        Dim sValueOut As String
        Dim bBoolManyDevices As Boolean = False
        Dim sKeyInS As String

        ' Counts sibling objects at this level; siblings after the first are keyed with a
        ' two-digit zero-padded count, starting at "02".
        Dim iCount As Integer = 1
        Dim iPosOpenBracket As Integer = 0

        Dim sExpressIn As String = sValueIn.Trim

        Try

            Do While iStart < sExpressIn.Length
                ' After a nested object, when the next element is another "{" (as in "},{"), that
                ' object has no key of its own and gets the next padded count as its key.
                If (bBoolManyDevices = True AndAlso sExpressIn.Substring(iStart, 1) = "{") Then
                    iPosColon = iStart
                    iCount = iCount + 1
                    If iCount < 10 Then
                        sKeyInS = "0" + CStr(iCount)
                    Else
                        sKeyInS = CStr(iCount)
                    End If
                    bBoolManyDevices = False
                Else
                    'this is either first device with format {"0"...} or an item {"propertyname":...
                    iPosColon = InStr(iStart, sExpressIn, ":")
                    If iPosColon = 0 Then Exit Do
                    iStart = InStr(iStart, sExpressIn, """")
                    If iStart = 0 Then Exit Do
                    If iPosColon < iStart Then Exit Do
                    ' The key is the text from the first quote to just before the colon, with all
                    ' quotes removed and then trimmed.
                    sKeyInS = Replace(sExpressIn.Substring(iStart - 1, iPosColon - iStart), """", "").Trim
                    If sExpressIn.Length > iPosColon + 1 Then
                        ' A colon followed directly by "[{" begins an array of objects; iPosColon
                        ' moves onto the brace, and iPosOpenBracket records where the array
                        ' starts.
                        If sExpressIn.Substring(iPosColon, 2) = "[{" Then
                            'Express Array with multiple objects
                            'Shift to First Brace in Array
                            iPosColon = iPosColon + 1
                            iPosOpenBracket = iPosColon
                        End If
                    End If
                End If
                'Get everthing past brace
                If sExpressIn.Substring(iPosColon, 1) <> "{" Then
                    bBoolManyDevices = False
                    ' For a quoted value, the terminator is searched for only after the closing
                    ' quote, so commas inside the string do not end the value.
                    If sExpressIn.Substring(iPosColon, 1) = """" Then
                        Dim iTemp As Integer = InStr(iPosColon + 2, sExpressIn, """")
                        If iTemp <> 0 Then
                            iPosComma = InStr(iTemp, sExpressIn, ",")
                        Else
                            iPosComma = 0
                        End If
                    Else
                        iPosComma = InStr(iPosColon + 1, sExpressIn, ",")
                        ' When a digit follows the comma, that comma is treated as a decimal
                        ' comma, and the scan goes on to the next comma, so 21,5 stays one value.
                        If IsNumeric(sExpressIn.Substring(iPosComma, 1)) Then iPosComma = InStr(iPosComma + 1, sExpressIn, ",")
                    End If
                    ' With no comma left, the value is the last one in its object and ends at the
                    ' next "}".
                    If iPosComma = 0 Then
                        'Assume Last Value
                        iPosComma = InStr(iPosColon + 1, sExpressIn, "}")
                    End If
                Else
                    ' Finds the "}" that closes this object; each "{" met before the current "}"
                    ' moves the search past that "}", so nested objects stay inside the value.
                    bBoolManyDevices = True
                    'Find Matching closing brace to array or other object
                    Dim iStartBrace As Integer = iPosColon + 2
                    Dim iStartOtherItem As Integer
                    Do
                        iPosComma = InStr(iStartBrace, sExpressIn, "}")
                        iStartOtherItem = InStr(iStartBrace, sExpressIn, "{")
                        If iStartOtherItem = 0 OrElse iPosComma < iStartOtherItem Then Exit Do
                        iStartBrace = iPosComma + 1
                    Loop
                End If

                ' If no terminator was found, the value runs to the end of the text.
                If iPosComma = 0 Then iPosComma = sExpressIn.Length + 1

                ' Example: for {"a":1,"b":"x"} the first pass finds the colon at position 5 and
                ' the comma at 7, giving key a and value 1; the second pass gives key b and value
                ' "x", which ends at the "}" at 15, and the quotes are removed when it is passed
                ' on.
                sValueOut = sExpressIn.Substring(iPosColon, iPosComma - iPosColon - 1).Trim 'Take comma off value

                'Add Key to Become Next Topic Level
                arrTopic(arrTopic.Length - 1) = sKeyInS
                sKeyIn = Join(arrTopic, ":")
                If bBoolManyDevices = False Then
                    'Process Key/Value pair in calling code
                    ProcessExpressMessage(sKeyIn, Replace(sValueOut, """", ""))
                Else
                    'Deal with Nested section (everything to the matching post, possible array of more items
                    If iPosOpenBracket > 0 Then
                        Dim iStartBrace As Integer = iPosOpenBracket + 1
                        Dim iStartOtherItem As Integer
                        Do
                            iPosOpenBracket = InStr(iStartBrace, sExpressIn, "]")
                            If iPosOpenBracket = 0 Then
                                iPosOpenBracket = sExpressIn.Length + 1
                                Exit Do
                            End If

                            iStartOtherItem = InStr(iStartBrace, sExpressIn, "[")
                            If iStartOtherItem = 0 OrElse iPosOpenBracket < iStartOtherItem Then Exit Do
                            iStartBrace = iPosOpenBracket + 1
                        Loop
                        If iPosOpenBracket > 0 Then
                            Dim arrayValue As String
                            If iCount < 10 Then
                                arrayValue = "0" + CStr(iCount)
                            Else
                                arrayValue = CStr(iCount)
                            End If
                            ' Wraps the array's contents in a new object under the padded count
                            ' key, then parses that object one level deeper; scanning at this
                            ' level resumes after the "]".
                            Dim sArrayKeyInV As String = "{""" + arrayValue + """:" + sExpressIn.Substring(iPosColon, iPosOpenBracket - iPosColon - 1) + "}"
                            iPosComma = iPosOpenBracket
                            iCount = iCount + 1
                            ParseExpressJSON(arrTopic, sArrayKeyInV)
                        End If
                        iPosOpenBracket = 0
                    End If
                    ' The nested object's own text is parsed with the current key added to the
                    ' topic, giving keys of the form topic:key:subkey.
                    ParseExpressJSON(arrTopic, sValueOut)
                    bBoolManyDevices = True
                End If
                ' Scanning resumes just past the terminator that ended this value.
                iStart = iPosComma + 1
            Loop
            ' Clears only this call's local copy of the array.
            arrTopic = Nothing
        Catch ex As Exception
            ' Any exception, such as a Substring running past the end of malformed text, stops the
            ' scan at this level and is logged with the key path and the input text.
            hsWritelogEx(PLUGIN_NAME, "ParseExpressJSON " & Join(arrTopic, ":") & "=" & sExpressIn, ex)
        End Try
    End Sub 'ParseExpressJSON


    'Used for Express Type Test
    Sub ProcessExpressMessage(sTopic As String, sValue As String)
        ' Empty keys or values are ignored; an unknown key is only logged and changes nothing.
        Dim oCurrentReport As New MqttReport

        Dim sPayload As String = ""
        Dim sOldPayload As String = ""
        Dim sNewStatusString As String = ""

        Try

            'Guard Clauses
            If sTopic = "" Then Exit Sub
            If sValue = "" Then Exit Sub

            'zalreVex implementation
            If MQTTReceiveDictionary.TryGetValue(sTopic, oCurrentReport) Then
                ' When the report's Ref also appears in MQTTSendDictionary, that send-side report
                ' is used in its place, so the broker, payload and date below are written to it.
                If MQTTSendDictionary.ContainsKey(oCurrentReport.Ref) Then oCurrentReport = MQTTSendDictionary.Item(oCurrentReport.Ref)

                With oCurrentReport
                    .Broker = iBroker
                End With
                ' A report that does not accept input skips every feature update, but it still
                ' stores the raw value as its payload below.
                If oCurrentReport.Accept = True Then
                    sOldPayload = oCurrentReport.Payload
                    iRef = oCurrentReport.Ref
                    If gExpressExpressions = True Then
                        sPayload = ApplyRegEx(oCurrentReport.Regex, sValue)
                    Else
                        sPayload = sValue
                    End If
                    ' The CAPIControl call returns a Boolean array, and its first element reports
                    ' whether a control matched the payload.
                    If iPluginDevice = 0 Then
                        Dim bReturn() As Boolean = CAPIControl(iRef, sPayload, InternationalDecimal(sPayload))
                        If bReturn(0) = False Then hsWritelog(PLUGIN_NAME, "Unable to find CAPI control " & sPayload & " for device " & iRef.ToString)
                    Else

                        Select Case oCurrentReport.StatusType
                            Case StatusTypes.Range, StatusTypes.Dimmer
                                ' With an expression, the upper-cased expression has $$PAYLOAD:
                                ' replaced by the payload, using a dot for a numeric decimal
                                ' comma; a result that is not numeric is written as 0.
                                If gExpressExpressions = True Then
                                    With oCurrentReport.Transform
                                        If .Expression <> "" Then
                                            Dim sTempPayLoad As String
                                            If IsNumeric(sPayload) Then
                                                sTempPayLoad = sPayload.Replace(",", ".")
                                            Else
                                                sTempPayLoad = sPayload
                                            End If
                                            Dim sTempValue As Object = ApplyExpression(ExpandedPayload(Replace(.Expression.ToUpper, "$$PAYLOAD:", sTempPayLoad), oCurrentReport, "", 0, ""))

                                            Dim dVal As Double
                                            If IsNumeric(sTempValue) Then
                                                dVal = CDbl(sTempValue)
                                            Else
                                                dVal = 0
                                            End If
                                            hs.UpdateFeatureValueByRef(iRef, dVal)
                                            sNewStatusString = dVal.ToString

                                        ElseIf IsNumeric(sPayload) Then
                                            ' Without an expression, a Dimmer is always written,
                                            ' and a Range is written only when the payload differs
                                            ' from the stored one.
                                            If oCurrentReport.StatusType = StatusTypes.Dimmer OrElse sPayload <> sOldPayload Then
                                                hs.UpdateFeatureValueByRef(iRef, CDbl(sPayload))
                                                sNewStatusString = sPayload
                                            End If
                                        End If
                                    End With
                                Else
                                    If IsNumeric(sPayload) Then
                                        If oCurrentReport.StatusType = StatusTypes.Dimmer OrElse sPayload <> sOldPayload Then
                                            hs.UpdateFeatureValueByRef(iRef, CDbl(sPayload))
                                            sNewStatusString = sPayload
                                        End If
                                    End If
                                End If
                            Case Else
                                If gExpressType = True Then
                                    Select Case oCurrentReport.StatusType
                                        Case StatusTypes.Button, StatusTypes.List
                                            ' Buttons and lists write the HSValue that the
                                            ' report's VGPValue returns for the payload text.
                                            Dim oVGP As VGPItem = oCurrentReport.VGPValue(sPayload)
                                            Dim dVal As Double = oVGP.HSValue
                                            hs.UpdateFeatureValueByRef(iRef, dVal)
                                            sNewStatusString = dVal.ToString
                                        Case StatusTypes.ColorPicker, StatusTypes.ColorXY
                                            ' Only an exact six-character hex payload is used;
                                            ' other lengths make no update, and a non-hex digit is
                                            ' caught and logged.
                                            If sPayload.Length = 6 Then
                                                Dim hexCode = sPayload.Substring(sPayload.Length - 6, 6)
                                                Try
                                                    Dim iRed = Convert.ToInt32(hexCode.Substring(0, 2), 16) 
                                                    Dim iGreen = Convert.ToInt32(hexCode.Substring(2, 2), 16)
                                                    Dim iBlue = Convert.ToInt32(hexCode.Substring(4, 2), 16)

                                                    ' Packs the channels as red times 65536 plus green
                                                    ' times 256 plus blue; for example FF8000 gives
                                                    ' 16711680 + 32768 + 0 = 16744448.
                                                    Dim iTotal As Integer = iRed << 16
                                                    iTotal += iGreen << 8
                                                    iTotal += iBlue
                                                    hs.UpdateFeatureValueByRef(iRef, iTotal)
                                                    sNewStatusString = iTotal.ToString
                                                Catch ex As Exception
                                                    hsWritelogEx("zalreVex Debug", "ExpressValueString RGB " & sPayload, ex)
                                                End Try
                                            End If
                                        Case Else
                                            Dim sHSString As String
                                            With oCurrentReport.Transform 'Applies to Status and Text Strings
                                                If .Expression <> "" Then
                                                    Dim sTempPayLoad As String
                                                    If IsNumeric(sPayload) Then
                                                        sTempPayLoad = sPayload.Replace(",", ".")
                                                    Else
                                                        sTempPayLoad = sPayload
                                                    End If
                                                    sHSString = ApplyExpression(ExpandedPayload(Replace(.Expression.ToUpper, "$$PAYLOAD:", sTempPayLoad), oCurrentReport, "", 0, "")).ToString
                                                Else
                                                    sHSString = sPayload
                                                End If
                                            End With
                                            ' The feature gets the transformed string, while the
                                            ' history log below reports the untransformed payload.
                                            hs.UpdateFeatureValueStringByRef(iRef, sHSString)
                                            sNewStatusString = sPayload
                                    End Select
                                Else
                                    hs.UpdateFeatureValueStringByRef(iRef, sPayload)
                                    sNewStatusString = sPayload
                                End If

                        End Select
                    End If
                Else
                    sPayload = sValue
                End If

                ' The payload, time and dirty flag are stored whether or not the report accepts
                ' input; the old payload is captured above only for accepted reports.
                With oCurrentReport
                    .Payload = sPayload
                    .LastDate = Now
                    .IsDirty = True
                End With

                ' The change is logged only when the report keeps history, gLogCheckedHistory is
                ' set, and the payload actually changed.
                If oCurrentReport.History AndAlso (gLogCheckedHistory) Then
                    If sPayload <> sOldPayload Then
                        hsWritelog(PLUGIN_NAME, "Device " & iRef.ToString & " set to " & sNewStatusString & " when " & sTopic & " payload changed from " & sOldPayload & " to " & sPayload)
                    End If
                End If

            Else
                hsWritelog("zalreVex Debug", "ProcessExpressMessage Topic " & sTopic & " not recognized, no update performed")
            End If

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "ProcessExpressMessage " & sTopic & "=" & sPayload, ex)
        End Try
    End Sub 'ProcessExpressMessage


End Class
