' Turns HomeSeer control commands into outgoing messages and handles the plugin's inbound-message
' bookkeeping, plus a few helpers for status graphics, an external BLE process, settings-page
' HTML, internal message injection and playlist listing. CommandControllableDevice expands the
' payload and topic from an MqttReport's template and value lists, then routes the result to a
' sign, a TCP relay, a serial device or a broker client before queuing a refresh. ManageNewMessage
' is the per-message path for received data: triggers first, then accepted counters and status
' features, optional history save, then matching callback scripts. SendMQTTInternal feeds the
' shared ReceiveQueue under its SyncRoot lock and signals oReceiveQueueWaiting, so queued messages
' take the same path as ones from a broker. The Jui functions only concatenate markup whose inputs
' post back through PostBackFunction to callbackPage, or to PLUGIN_HTML when callbackPage is
' empty.
Imports HomeSeer.PluginSdk
Imports System.Collections.Generic
Imports System.Web
Imports System.Net
Imports System.Math
Imports System.Threading
Imports System.IO
Imports System.IO.Ports
Imports Newtonsoft.Json
Imports HomeSeer.PluginSdk.Devices
Imports MQTTnet
Imports MQTTnet.Client
Imports System.Text

Partial Module MqttAppModule

    ''' <summary>
    ''' Sends one control action for a device: sCAPI is the control label (or a sign row number) and
    ''' nControlValue the HomeSeer control value, which picks the matching value-list entry, the CSV
    ''' topic or the colour channel.
    ''' </summary>
    Public Sub CommandControllableDevice(ByVal oMQTT As MqttReport, ByVal sCAPI As String, Optional ByVal nControlValue As Double = 0) 'Change to MQTTClass for Instance support

        ' Set before the Try so the Catch log shows -1 if oMQTT itself cannot be read.
        Dim iRef As Integer = -1

        Try
            Dim broker As Integer
            Dim bLookup As Boolean
            Dim nIndex As Integer
            Dim sMQTTTopic As String
            Dim sTopicList() As String
            Dim sExpParam As String
            Dim sExpTopic As String
            Dim nControl As Integer

            iRef = oMQTT.Ref
            broker = oMQTT.Broker
            ' CInt rounds half to even, so a control value of 2.5 becomes 2 and 3.5 becomes 4
            ' before any index or lookup below.
            nControl = CInt(nControlValue)
            With oMQTT
                sMQTTTopic = .Topic
                'Lookup HS3-style #Value# or #Event# to MQTT VSP
                If .Template <> "" Then
                    ' The payload template starts as the template with every $$LABEL: replaced by
                    ' the control label, matched case-insensitively.
                    sExpParam = Replace(.Template, "$$LABEL:", sCAPI, 1, -1, CompareMethod.Text) 'NOT URIEncoded
                    bLookup = InStr(.Template, "$$VSP:", CompareMethod.Text) > 0 OrElse
                        InStr(.Template, "$$STATUS:", CompareMethod.Text) > 0 OrElse
                        InStr(.Template, "$$CONTROL:", CompareMethod.Text) > 0
                    ' For CSV and ColorHSB the control value selects a topic or a channel number,
                    ' so no value-list substitution is made in the payload.
                    If bLookup AndAlso .StatusType <> StatusTypes.CSV AndAlso .StatusType <> StatusTypes.ColorHSB Then
                        nIndex = nControl
                        ' The first entry whose HSValue equals the control value wins; e.g. value
                        ' 1 on an entry keyed "ON" turns $$VSP: into "ON". If nothing matches, the
                        ' placeholders are left in the text.
                        For Each kvp As KeyValuePair(Of String, VGPItem) In .GetVGP
                            If kvp.Value.HSValue = nIndex Then
                                sExpParam = Replace(sExpParam, "$$VSP:", kvp.Key, 1, -1, CompareMethod.Text)
                                sExpParam = Replace(sExpParam, "$$STATUS:", kvp.Value.HSStatus, 1, -1, CompareMethod.Text)
                                sExpParam = Replace(sExpParam, "$$CONTROL:", kvp.Value.HSControl, 1, -1, CompareMethod.Text)
                                Exit For
                            End If
                        Next
                    End If
                    ' The expanded payload is stored in sExpTopic; that variable is what gets
                    ' published, sent to a relay or serial port, logged and queued below.
                    sExpTopic = ExpandedPayload(sExpParam, oMQTT, TemplateExceptions(.Template), .URIEncode, sCAPI)
                Else
                    ' With no template the payload is just the control label.
                    sExpTopic = sCAPI
                End If
                If .StatusType = StatusTypes.CSV Then
                    ' For CSV the topic field holds several topics separated by ";"; e.g.
                    ' "a/x;a/y" with control value 1 selects "a/y", and value 5 falls back to
                    ' "a/x".
                    sTopicList = Split(sMQTTTopic, ";", , CompareMethod.Binary)
                    If nControl < sTopicList.Length Then
                        sMQTTTopic = sTopicList(nControl)
                    Else
                        sMQTTTopic = sTopicList(0) 'Error, use first item
                    End If
                    hsWritelog(PLUGIN_DEBUG, "CommandControllableDevice CSV Topic " & sMQTTTopic & ", Index" & nControl.ToString & ", from topicList " & .Topic)
                ' ColorHSB appends a one-based channel number to the topic: value 0 gives topic &
                ' "1", value 2 gives topic & "3"; -1 leaves the topic as is.
                ElseIf .StatusType = StatusTypes.ColorHSB Then
                    If nControl <> -1 Then
                        sMQTTTopic &= (nControl + 1).ToString
                    End If
                End If

                ' The topic lookup is triggered only by $$VSP: or $$STATUS: in the template, not
                ' by $$CONTROL: alone, although all three placeholders are replaced in the topic
                ' when an entry matches.
                bLookup = InStr(.Template, "$$VSP:", CompareMethod.Text) > 0 OrElse
                    InStr(.Template, "$$STATUS:", CompareMethod.Text) > 0
                sMQTTTopic = Replace(sMQTTTopic, "$$LABEL:", sCAPI, 1, -1, CompareMethod.Text)
                If bLookup Then
                    nIndex = nControl
                    For Each kvp As KeyValuePair(Of String, VGPItem) In .GetVGP
                        If kvp.Value.HSValue = nIndex Then
                            sMQTTTopic = Replace(sMQTTTopic, "$$VSP:", kvp.Key, 1, -1, CompareMethod.Text)
                            sMQTTTopic = Replace(sMQTTTopic, "$$STATUS:", kvp.Value.HSStatus, 1, -1, CompareMethod.Text)
                            sMQTTTopic = Replace(sMQTTTopic, "$$CONTROL:", kvp.Value.HSControl, 1, -1, CompareMethod.Text)
                            Exit For
                        End If
                    Next
                End If


                ' ExpandedTopic runs after the label and value substitutions, so it sees the
                ' already-substituted topic.
                sMQTTTopic = ExpandedTopic(sMQTTTopic, oMQTT)

                ' An empty expanded topic falls back to the report's Source; if that is empty too,
                ' nothing is sent.
                If sMQTTTopic = "" Then
                    sMQTTTopic = .Source
                End If

                'Send here
                If sMQTTTopic <> "" Then
                    ' Split only for the serial test below, which needs exactly three segments.
                    Dim sTopics() As String = sMQTTTopic.Split("/"c)

                    ' The routing order matters: sign first, then TCP relay, then serial, and only
                    ' otherwise the broker publish.
                    If .StatusType = StatusTypes.Sign Then
                        Dim sImageName As String
                        If .Template = "" Then
                            sImageName = hsDeviceString(iRef)
                            If sImageName = "" Then sImageName = oMQTT.Sign.Text
                        Else
                            sImageName = ""
                        End If
                        ' The control label is read as a row number; row 0 sends a blank sign with
                        ' no text, colour or duration, and any other row copies the report's sign
                        ' text, colour and duration.
                        Dim nRow As Integer = CInt(sCAPI)
                        Dim sign1 As New Sign
                        If nRow = 0 Then
                            sign1.Duration = 0
                            sign1.Color = ""
                            sign1.Row = 0
                            sign1.Text = ""
                            sign1.QOS = oMQTT.QOS
                            sign1.Retain = oMQTT.Retain
                            sign1.History = oMQTT.History
                        Else
                            sign1.Row = nRow
                            sign1.Duration = oMQTT.Sign.Duration
                            sign1.Color = oMQTT.Sign.Color
                            sign1.Text = oMQTT.Sign.Text
                            sign1.QOS = oMQTT.QOS
                            sign1.Retain = oMQTT.Retain
                            sign1.History = oMQTT.History
                        End If
                        SendToSign(broker, sMQTTTopic, sign1)
                    ElseIf sMQTTTopic.Length > 11 AndAlso TCPRelayDictionary.ContainsKey(sMQTTTopic.Substring(0, sMQTTTopic.Length - 11)) Then
                        Dim oRelay As TCPRelay
                        oRelay = TCPRelayDictionary(sMQTTTopic.Substring(0, sMQTTTopic.Length - 11))
                        Dim nRelayIndex As Integer
                        ' Only the final character is read as the relay number, and it is
                        ' converted to a zero-based index on the next line, so "3" drives index 2
                        ' with the expanded payload.
                        nRelayIndex = CInt(sMQTTTopic.Substring(sMQTTTopic.Length - 1, 1)) '1-64
                        oRelay.SetRelay(nRelayIndex - 1, sExpTopic)

                    ElseIf sTopics(0) & "/" = SERIALTOPIC AndAlso sTopics.Length = 3 AndAlso SerialDictionary.ContainsKey(sTopics(1).Replace("_", ":")) Then
                        'Serial/COMx/Text/1, sExpTopic should be the text
                        Dim oSerial As SerialDevice
                        'Replaced ":" with "_" to ensure MQTT topic handled properly
                        oSerial = SerialDictionary(sTopics(1).Replace("_", ":"))

                        ' Reached when the topic's first segment plus "/" equals SERIALTOPIC and
                        ' its middle segment, with "_" turned back into ":", names a serial
                        ' device; the expanded payload goes out as text and is not published.
                        oSerial.SendText(sExpTopic)

                        'Need to publish the command still 
                    Else
                        'Standard Bridge
                        If oMQTTClient(broker) Is Nothing Then Exit Sub
                        ' When this broker has no client the method returns at once, so there is
                        ' no debug log and no refresh entry is queued for this command.
                        oMQTTClient(broker).Publish(sMQTTTopic, sExpTopic, oMQTT.QOS, oMQTT.Retain)
                        ' Broker publishes are also recorded through StatPublish, with the
                        ' report's History flag.
                        StatPublish(sMQTTTopic, sExpTopic, oMQTT.History)
                    End If
                End If
            End With

            ' Every route that gets here then queues a RefreshPair keyed by the device ref, with
            ' the current time in DATETIMEFORMAT and the expanded payload.
            hsWritelog(PLUGIN_DEBUG, "CommandControllableDevice " & sMQTTTopic & "=" & sExpTopic)

            'Reset Script Event Value
            AddToSendRefreshQueue(New RefreshPair With {.Key = iRef.ToString, .LastDate = Now.ToString(DATETIMEFORMAT), .Payload = sExpTopic})

        Catch ex As Exception
            ' Any failure, e.g. a non-numeric sign row or relay digit, ends here and is logged
            ' with the ref and the command label only.
            hsWritelog(PLUGIN_DEBUG, "CommandControllableDevice Ref=" & iRef.ToString & ", Command=" & sCAPI)
        End Try

    End Sub


    'Additional parameter
    Public Sub ManageNewMessage(ByVal sTopic As String, ByVal sValue As String, ByVal bAccept As Boolean, ByVal bSave As Boolean)
        Try
            ' Triggers are checked for every message, accepted or not, and before any counter
            ' changes.
            ActOnMessageForTrigger(sTopic, sValue)

            If bAccept Then
                gReceiveAcceptedCount = gReceiveAcceptedCount + 1
                gReceiveAcceptedCountToday = gReceiveAcceptedCountToday + 1

                gLastReceiveAcceptedTopic = sTopic
                gLastReceiveAcceptedPayload = sValue
                'Test for status object exists
                If gStatusRef(CLng(Statistics.ReceiveAcceptedCount)) > 0 Then
                    ' Each status feature is written only when its ref is set; this first test
                    ' needs a ref above zero.
                    hs.UpdateFeatureValueByRef(gStatusRef(CLng(Statistics.ReceiveAcceptedCount)), CDbl(gReceiveAcceptedCount))
                End If
                ' These tests convert the ref to Boolean, so they pass for any nonzero ref.
                If gStatusRef(CLng(Statistics.ReceiveAcceptedCountToday)) Then
                    hs.UpdateFeatureValueByRef(gStatusRef(CLng(Statistics.ReceiveAcceptedCountToday)), CDbl(gReceiveAcceptedCountToday))
                End If
                If gStatusRef(CLng(Statistics.LastReceiveAcceptedTopic)) Then
                    hs.UpdateFeatureValueStringByRef(gStatusRef(CLng(Statistics.LastReceiveAcceptedTopic)), sTopic)
                End If
                If gStatusRef(CLng(Statistics.LastReceiveAcceptedPayload)) Then
                    hs.UpdateFeatureValueStringByRef(gStatusRef(CLng(Statistics.LastReceiveAcceptedPayload)), sValue)
                End If
            End If
            'Moved in here AFTER check for Accept
#Disable Warning BC42358 ' Because this call is not awaited, execution of the current method continues before the call is completed
            ' SaveHistory is not awaited, so the script loop below may run before the save
            ' finishes, and errors it raises later are not caught by this Try.
            If bSave Then Database.SaveHistory("0", sTopic, sValue) '"0" for Bridge Save to History DB
#Enable Warning BC42358 ' Because this call is not awaited, execution of the current method continues before the call is completed

            ' Every registered script whose topic pattern matches runs, in list order, each
            ' receiving the topic and the value as its two arguments.
            For Each oScript As ReceivedScriptsClass In ReceivedScripts
                If IsMatch(sTopic, oScript.Topic) Then
                    hsWritelog(PLUGIN_DEBUG, "Running callback script " & oScript.Name & "(" & oScript.Func & ")")
                    hs.RunScriptFunc(oScript.Name, oScript.Func, New String() {sTopic, sValue}, False, True)
                End If
            Next


        Catch ex As Exception
            ' The log line includes the Save flag along with the topic and value.
            hsWritelogEx(PLUGIN_NAME, "ManageNewMessage " & sTopic & "=" & sValue & ", Save=" & bSave.ToString, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Adds luminance status graphics to a feature by dividing 0..MaxValue into 360 steps and
    ''' mapping blocks of 32 steps to eleven images, plus zero and full-scale images unless
    ''' bLimited.
    ''' </summary>
    Public Sub LuminanceIcons(ByVal iRef As Integer, ByVal MaxValue As Integer, Optional ByVal bLimited As Boolean = False)
        'maximum of 359
        Dim dStep As Double
        Dim imageName As String = "images/HomeSeer/status/luminance-"

        ' Both operands are Integer but "/" divides as Double; e.g. MaxValue 100 gives a step of
        ' about 0.2778, so the first image covers about 0.0000028 to 8.89 and the last ends at
        ' about 99.72.
        dStep = (MaxValue / 360)

        If Not bLimited Then
            ' Exact zero gets its own image only when not limited.
            hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(imageName & "00.png", New ValueRange(0, 0) With {.Prefix = "", .Suffix = " %"}))
        End If

        ' Each lower bound is offset by 0.00001 step so neighbouring ranges never share a boundary
        ' value.
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(imageName & "6-25.png", New ValueRange((dStep * 0.00001), (dStep * 32)) With {.Prefix = "", .Suffix = " %"}))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(imageName & "18-75.png", New ValueRange((dStep * 32.00001), (dStep * 64)) With {.Prefix = "", .Suffix = " %"}))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(imageName & "25.png", New ValueRange((dStep * 64.00001), (dStep * 96)) With {.Prefix = "", .Suffix = " %"}))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(imageName & "31-25.png", New ValueRange((dStep * 96.00001), (dStep * 128)) With {.Prefix = "", .Suffix = " %"}))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(imageName & "43-75.png", New ValueRange((dStep * 128.00001), (dStep * 160)) With {.Prefix = "", .Suffix = " %"}))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(imageName & "50.png", New ValueRange((dStep * 160.00001), (dStep * 192)) With {.Prefix = "", .Suffix = " %"}))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(imageName & "56-25.png", New ValueRange((dStep * 192.00001), (dStep * 224)) With {.Prefix = "", .Suffix = " %"}))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(imageName & "68-75.png", New ValueRange((dStep * 224.00001), (dStep * 256)) With {.Prefix = "", .Suffix = " %"}))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(imageName & "75.png", New ValueRange((dStep * 256.00001), (dStep * 288)) With {.Prefix = "", .Suffix = " %"}))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(imageName & "81-25.png", New ValueRange((dStep * 288.00001), (dStep * 320)) With {.Prefix = "", .Suffix = " %"}))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(imageName & "93-75.png", New ValueRange((dStep * 320.00001), (dStep * 359)) With {.Prefix = "", .Suffix = " %"}))
        If Not bLimited Then
            ' The full-scale image covers exactly MaxValue and carries no prefix or suffix.
            hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(imageName & "100.png", CDbl(MaxValue), CDbl(MaxValue)))
        End If

    End Sub

    'Derived from branelorMQTT 
    Public Function StartBLEMQTT() As Boolean

        ' The start message is written to the console and the log before the platform check, so it
        ' appears on every platform.
        Console.WriteLine("Starting BLE Scan on Linux")

        hsWritelog(PLUGIN_DEBUG, "Starting BLE Scan on Linux")
        ' On other platforms nothing is started and the call still reports success.
        If Not gLinux Then
            Return True
        End If

        Try
            Dim sBroker As String

            ' A process already running under this name is left alone, so only one instance is
            ' started.
            Dim b() As Diagnostics.Process = Diagnostics.Process.GetProcessesByName("BLEMQTTHS4")

            ' An empty first broker address falls back to the loopback address.
            If gMQTTBroker(0) = "" Then
                sBroker = "127.0.0.1"
            Else
                sBroker = gMQTTBroker(0)
            End If

            If b Is Nothing OrElse b.Length = 0 Then
                Dim ProcStartInfo1 As ProcessStartInfo
                ProcStartInfo1 = New ProcessStartInfo
                ProcStartInfo1.FileName = "sudo"
                ' The broker address has its double quotes removed and is wrapped in quotes, so it
                ' reaches the program as one argument; the program is launched through sudo.
                ProcStartInfo1.Arguments = gHomeseerPath & "/bin/branelorMQTT/BLEMQTTHS4 """ & sBroker.Replace("""", "") & """"
                Process.Start(ProcStartInfo1)
                ' Blocks the caller for 3 seconds after launching.
                Thread.Sleep(3000)
            End If


            ' True also when an instance was already running; False only when an exception is
            ' thrown.
            Return True
        Catch ex As Exception
            hsWritelogEx(PLUGIN_DEBUG, "Starting BLEMQTTHS4", ex)
            Return False
        End Try

    End Function

    '11/14/2021 Derived from branelorMQTT 
    Public Sub StopBLEMQTT()
        ' Does nothing on other platforms, matching StartBLEMQTT, which starts nothing there.
        If Not gLinux Then
            'Leave it running but can't unsubscribe/subscribe. Callback.cs should ignore to avoid flood
            Exit Sub
        End If

        Try
            ' An exit command is published on broker 0 first and followed by an 8 second wait;
            ' only processes still running afterwards are killed. If that publish throws, the kill
            ' step is skipped.
            oMQTTClient(0).Publish("Beacon/cmnd/MQTTEXIT", "1", 0, False)
            Thread.Sleep(8000)

            Dim b() As Diagnostics.Process = Diagnostics.Process.GetProcessesByName("BLEMQTTHS4")
            For Each proc As Process In b
                proc.Kill()
            Next

        Catch ex As Exception
            hsWritelogEx(PLUGIN_DEBUG, "Killing BLEMQTTHS4", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a toggle-style checkbox whose id and name are both the given name; checking it posts
    ''' back through PostBackFunction.
    ''' </summary>
    Public Function JuiCheckbox(ByVal name As String, ByVal label As String, ByVal bChecked As Boolean, ByVal hint As String, Optional ByVal callbackPage As String = "") As String
        Dim strChecked As String = ""
        If bChecked Then
            strChecked = " checked"
        End If

        Dim stb As New StringBuilder
        stb.Append("<div Class=""jui-view jui-toggle""><Label Class=""jui-toggle-text"" for=""" & name & """>" & label & "</label><span Class=""jui-toggle-control""  title=""" & hint & """><span Class=""form-check form-check-inline jui-toggle-checkbox"">")
        stb.Append("<input Type =""checkbox"" class=""form-check-input jui-input"" name=""" & name & """ id=""" & name & """ onClick=""PostBackFunction(this,'" & If(callbackPage = "", PLUGIN_HTML, callbackPage) & "');""" & strChecked)
        stb.Append("><Label Class=""form-check-label jui-toggle-checkbox-label"" For=""" & name & """></label><span title=""" & hint & """></span></span></div>")
        JuiCheckbox = stb.ToString
        stb = Nothing
    End Function

    ''' <summary>
    ''' Text input that posts back on change; only the value is HTML-encoded, while name, size and
    ''' hint are inserted unchanged.
    ''' </summary>
    Public Function JuiTextBox(ByVal name As String, ByVal value As String, ByVal size As String, ByVal hint As String, Optional ByVal callbackPage As String = "") As String
        Dim stb As New StringBuilder
        'Added """ after maxlength="  " & size & """
        stb.Append("<div Class=""md-form md-outline jui-view""><input type = ""text"" size=""" & size & """ Title = """ & hint & """ name = """ & name & """ onChange=""PostBackFunction(this,'" & If(callbackPage = "", PLUGIN_HTML, callbackPage) & "');"" Class=""form-control jui-input"" value=""" & WebUtility.HtmlEncode(value) & """>")
        stb.Append(ENDDIV)

        JuiTextBox = stb.ToString
        stb = Nothing
    End Function

    ''' <summary>
    ''' Same layout as JuiTextBox but with a password input.
    ''' </summary>
    Public Function JuiPassword(ByVal name As String, ByVal value As String, ByVal size As String, ByVal hint As String, Optional ByVal callbackPage As String = "") As String
        Dim stb As New StringBuilder
        'Added """ after maxlength="  " & size & """
        stb.Append("<div Class=""md-form md-outline jui-view""><input type = ""password"" size=""" & size & """ Title = """ & hint & """ name = """ & name & """ onChange=""PostBackFunction(this,'" & If(callbackPage = "", PLUGIN_HTML, callbackPage) & "');"" Class=""form-control jui-input"" value=""" & value & """>")
        stb.Append(ENDDIV)

        JuiPassword = stb.ToString
        stb = Nothing
    End Function

    ''' <summary>
    ''' Builds one radio button per label; each button's value is its zero-based index rather than
    ''' its text, and its id is name &amp; index. A selected index outside the array leaves every
    ''' button unchecked.
    ''' </summary>
    Public Function JuiRadio(ByVal name As String, ByVal value() As String, ByVal selected As Integer, ByVal hint As String, Optional ByVal callbackPage As String = "") As String
        Dim stb As New StringBuilder

        stb.Append("<div Class='jui-view'>")
        For i As Integer = 0 To value.Length - 1
            stb.Append("<div Class='jui-toggle jui-selectlist-radio-Option'>")
            stb.Append("<Label Class='jui-toggle-text' for='" & name & i.ToString & DIVCLOSE & value(i) & "</label><span Class='form-check jui-toggle-control'><span title='" & hint & "'><input Type ='radio' title='" & hint & "' Class='form-check-input jui-input'")
            If i = selected Then stb.Append(" checked='checked' ")
            stb.Append("id='" & name & i.ToString & "' name='" & name & "' value='" & i.ToString & "' onClick='PostBackFunction(this,""" & If(callbackPage = "", PLUGIN_HTML, callbackPage) & """);'><label class='form-check-label jui-toggle-checkbox-label' for='" & name & i.ToString & "'/></span></span>")
            stb.Append(ENDDIV)
        Next
        stb.Append(ENDDIV)

        JuiRadio = stb.ToString
        stb = Nothing
    End Function
    'md-form md-outline jui-view removed from 1st </div> <span title="DisplayText">  removed
    Public Function JuiDropdown(ByVal name As String, ByVal value() As String, ByVal selected As Integer, ByVal hint As String, Optional ByVal callbackPage As String = "") As String

        ' Dropdown options carry their zero-based index as the value, so the posted value is an
        ' index into the labels array; the option at the selected index is pre-selected.
        Dim stb As New StringBuilder
        stb.Append("<div Class=""jui-view""><span title=""" & hint & """>")
        stb.Append("<Select Class=""mdb-select md-form jui-input"" onChange=""PostBackFunction(this,'" & If(callbackPage = "", PLUGIN_HTML, callbackPage) & "');"" name=""" & name & """ id=""" & name & """>")
        For i As Integer = 0 To value.Length - 1
            stb.Append("<option value = """ & i.ToString & """")
            If i = selected Then stb.Append(" selected")
            stb.Append(">" & value(i) & "</Option>")
        Next
        stb.Append("</select></span>")
        stb.Append(ENDDIV)

        JuiDropdown = stb.ToString
        stb = Nothing
    End Function
    'SRIP
    'name="" after onClick=...
    Public Function JuiButton(ByVal name As String, ByVal label As String, ByVal hint As String, Optional ByVal callbackPage As String = "") As String
        ' The hint is shown as the tooltip of the wrapping span, and clicking posts back the
        ' button's name.
        Dim stb As New StringBuilder
        stb.Append("<span title = """ & hint & """>")
        stb.Append("<button class=""btn btn-primary btn-block jui-view jui-button text-samecase"" type=""button"" onClick=""PostBackFunction(this,'" & If(callbackPage = "", PLUGIN_HTML, callbackPage) & "');"" name=""" & name & """>" & label & "</button></span>")

        JuiButton = stb.ToString
        stb = Nothing
    End Function

    ''' <summary>
    ''' The hyperlink argument is written into the anchor's onClick attribute, so it is script text
    ''' run on click rather than a URL.
    ''' </summary>
    Public Function JuiHyperButton(ByVal name As String, ByVal label As String, ByVal hyperlink As String, ByVal hint As String) As String
        Dim sJui As String = ""
        Dim stb As New StringBuilder
        stb.Append("<a href=""#"" onClick=""" & hyperlink & """" & "<span title = """ & hint & """>")
        stb.Append("<button class=""btn btn-primary btn-block jui-view jui-button"" type=""button""  name=""" & name & """>" & label & "</button></span></a>")
        sJui = stb.ToString
        stb = Nothing
        JuiHyperButton = sJui
    End Function

    ''' <summary>
    ''' Injects a message as if it had arrived from broker 0; an empty payload is dropped without
    ''' counting the topic.
    ''' </summary>
    Public Sub SendMQTTInternal(ByVal sTopic As String, ByVal sPayload As String)
        If sPayload <> "" Then
            UpdateRcvdTopicsWithCount(sTopic)
            Dim message1 As MqttApplicationMessage = New MqttApplicationMessageBuilder().WithTopic(sTopic).WithPayload(sPayload).Build()

            Dim ra As New ReceiveQueueArgs
            ra.EventArg = message1
            ra.Broker = 0 'We use Broker[0] as the Internal (HOMESEER) broker.
            ' Enqueued under the queue's SyncRoot because consumers share this queue; the event is
            ' set only after the item is in, so a woken consumer finds it.
            SyncLock ReceiveQueue.SyncRoot
                ReceiveQueue.Enqueue(ra)
            End SyncLock
            oReceiveQueueWaiting.Set()
        End If
    End Sub

    Public Function GetPlaylists() As SortedSet(Of String)
        ' The last character of gDataPath is dropped before it is used as the directory to scan.
        Dim d As New System.IO.DirectoryInfo(gDataPath.Substring(0, gDataPath.Length - 1))
        Dim wledFiles() As FileInfo = d.GetFiles("*.wled")
        Dim filelist As New SortedSet(Of String)
        ' The empty entry is always present and sorts before any file name, so index 0 of the set
        ' means "no playlist".
        filelist.Add("") '0-based
        For Each wledFile As FileInfo In wledFiles
            ' Every ".wled" in the name is removed, matched case-insensitively, so "party.wled"
            ' lists as "party"; names that end up equal collapse into one entry of the sorted set.
            filelist.Add(Replace(wledFile.Name, ".wled", "", 1, -1, CompareMethod.Text))
        Next

        d = Nothing
        wledFiles = Nothing
        Return filelist
    End Function

End Module
