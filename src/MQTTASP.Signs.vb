' Builds the HTML fragments for the plug-in's MQTT configuration pages: radio buttons and text
' boxes for subscription and energy options, the messaging-sign settings table, and global sign
' settings. BuildSignTable stores the requested device reference in the shared iSignRef, and
' AddSignEntry then looks up that device's MqttReport through GetMQTTBySignRef and fills one table
' row per sign property. Each entry builder logs any exception and returns an empty string, so a
' failing field leaves a blank cell rather than stopping the page. RemoveRetained clears retained
' broker messages for topics matching a pattern. ParseQueryString and Decode turn a URL-encoded
' form post into name/value pairs.
Imports System.Web
Imports System.Text
Imports System.Threading
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json

Imports MQTTnet
Partial Friend Class MQTTASP

    ''' <summary>
    ''' Resolves a topic shown in shortened form back to its full name in oList. Only entries longer
    ''' than 50 characters are checked. Each one is rebuilt as its first 24 characters, "..", and
    ''' its last 25 characters, then compared with sValue. For a 60-character topic the shortened
    ''' text is 24 + 2 + 25 = 51 characters. If no entry produces the same text, the result is the
    ''' empty string.
    ''' </summary>
    Private Function Uncondensed(ByVal sValue As String, ByVal oList As SortedSet(Of String)) As String
        'Because HTML form field size will limit the length of a subscription or publication topic, it is necessary
        'to cross reference to actual topic so that one is not entering a shortened version of the topic
        Uncondensed = ""
        ' A value with no ".." cannot be a shortened topic, so it is returned unchanged without
        ' searching the list.
        If InStr(sValue, "..") = 0 Then
            Uncondensed = sValue
            Exit Function
        End If
        For Each sEntry As String In oList
            If sEntry.Length > 50 Then
                Dim iPart As Integer = 25
                Dim sShortened As String = sEntry.Substring(0, iPart - 1) & ".." & sEntry.Substring(sEntry.Length - iPart)
                If sShortened = sValue Then
                    Return sEntry
                End If
            End If
        Next
    End Function


    ''' <summary>
    ''' The QOS byte is passed straight to AddQOS, so the selected index equals the QOS level (0, 1
    ''' or 2), as the table below shows.
    ''' </summary>
    Private Function SubQOSEntry(ByVal iQOS As Byte) As String
        'QOS    Value   Select
        'None   0       0
        'Once   1       1
        'Twice  2       2
        Try
            Return AddQOS(iQOS, MyPageId & "SubQOS")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SubQOSEntry " & iQOS.ToString, ex)
            Return ""
        End Try
    End Function

    Private Function SubRetainEntry(ByVal bRetain As Boolean) As String

        Try
            Dim iRetained As Integer
            ' Maps the flag to the radio index, where 0 is "Do not retain" and 1 is "Retain at
            ' broker".
            If bRetain Then iRetained = 1 Else iRetained = 0
            Return JuiRadio(MyPageId & "SubRetain", {"Do not retain", "Retain at broker"}, iRetained, "Select if Broker should retain messages", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SubRetainEntry " & bRetain.ToString, ex)
            Return ""
        End Try
    End Function

    Private Function SubBeaconTimeoutEntry(ByVal iTimeout As Integer) As String

        Try
            Return JuiTextBox(MyPageId & "SubBeaconTimeout", iTimeout.ToString,
                           "60", "Number of seconds without a beacon advertisement received before reporting beacon as being out of range.", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SubBeaconTimeoutEntry " & iTimeout.ToString, ex)
            Return ""
        End Try
    End Function

    Private Function SubBeaconRSSIEntry(ByVal iRSSI As Integer) As String

        Try
            Dim iRSSIValue As Integer
            ' Any nonzero stored value selects the second option, "Store 0 when in range", and
            ' zero selects the first. For example, 1 and -1 both give index 1.
            If iRSSI <> 0 Then iRSSIValue = 1 Else iRSSIValue = 0
            Return JuiRadio(MyPageId & "SubBeaconRSSI", {"Store RSSI when in range", "Store 0 when in range"}, iRSSIValue, "Select value that will be stored in HS Device Value", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SubBeaconRSSIEntry " & iRSSI.ToString, ex)
            Return ""
        End Try
    End Function

    Private Function SubEnergyEntry(ByVal iEnergy As Integer) As String

        'iEnergy = 0 implies no energy monitoring
        'iEnergy > 0 implies reported value is in kWh
        'iEnergy < 0 implies reported value is in Watts

        'Sample    Strings     Value       Select
        'NONE      Do not save 0           0
        'WATTS     Save as Watts  -1       1

        Try
            ' Only zero and nonzero are told apart here, so a positive (kWh) value and a negative
            ' (Watts) value both select index 1, "Save as Watts".
            Return JuiRadio(MyPageId & "SubEnergy", {"Do not save", "Save as Watts"}, If(iEnergy <> 0, 1, 0), "Enter energy sensor that provides readings in Watts.  Plug-in will compute the delta usage since last sensor report to store in HS Energy database.", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SubEnergy " & iEnergy.ToString, ex)
            Return ""
        End Try
    End Function

    Private Function PubEnergyEntry(ByVal iEnergy As Integer) As String

        'iEnergy = 0 implies no energy monitoring
        'iEnergy > 0 implies reported value is in kWh
        'iEnergy < 0 implies reported value is in Watts

        'Sample    Strings     Value       Select
        'NONE      Do not save 0           0
        'WATTS     Save as Watts  -1       1

        Try
            ' Same mapping as SubEnergyEntry, but under the publication field id "PubEnergy".
            Return JuiRadio(MyPageId & "PubEnergy", {"Do not save", "Save as Watts"}, If(iEnergy <> 0, 1, 0), "Enter energy sensor that provides readings in Watts.  Plug-in will compute the delta usage since last sensor report to store in HS Energy database.", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "PubEnergy " & iEnergy.ToString, ex)
            Return ""
        End Try
    End Function

#Region "Sign"
    ''' <summary>
    ''' Entry point for the sign page. It reads the "Sign" part as a device reference, stores it in
    ''' the class-level iSignRef, and then builds the table. That order matters because AddSignEntry
    ''' finds its device only through iSignRef.
    ''' </summary>
    Public Function BuildSignTable(ByVal parts As Dictionary(Of String, String)) As String
        'The messaging Sign is an embedded device which can show text on a multirow multicolumn LED display.
        'The arrangement of this display can be matrix of pixels with individiual colors (more sophisticated)
        'or a fixed size matrix character display such as the Chainable MAX7219 Matricies.
        'Regardless of the architecture of the display, the sign will handle layout and bulk drawing.
        '
        'Because of the extensive options supported by both HomeSeer (for devices, events) and the MQTT plug-in,
        'the page has a lot of information.

        'When called the primary variable is iSignRef which is used to pick which HS device to configure.  The 
        'assumption is that all the devices attached to a single sign will have iSignRef as the largest contiguous
        'range of DeviceRefs.

        'Variable Name      HS-Name                             HS-Config
        'iSignRef           Device Support String               DeviceString
        '
        'iSignMRRC                                              CodeNumber
        '
        'oMQTT.Sign.Text    MQTT Sign Text                      OffText
        'oMQTT.Sign.Image   MQTT Sign Image                     OnText

        'PUT sIFACE_NAME value in iSignRef
        'PUT Sign's MQTT control topic in Device Support String

        'Variable           HS Name                             HS Config Name
        'sValue             Current                             Value
        'Status             Current as String                   OffText
        Try
            Dim sResult As String
            Dim k As String = ""
            ' TryGetValue leaves k as "" when the key is missing. That fails IsNumeric below, so a
            ' missing key behaves like a non-numeric one.
            parts.TryGetValue("Sign", k)

            If IsNumeric(k) Then
                iSignRef = CType(k, Integer)
            Else
                ' -1 marks that no valid sign reference was supplied.
                iSignRef = -1
            End If

            Dim sb As New StringBuilder
            ' The hidden input inside a form with id 'pageId' carries MyPageId into the page
            ' alongside the table.
            sb.Append("<form " & "id='" & "pageId" & "'>" & "<input type='hidden' value='" & MyPageId & "'>" & "</form>")
            AddSignEntry(sb)
            sResult = sb.ToString
            Return sResult
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "BuildSignTable", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Appends the two-section sign table (text properties and image processing) to fs. Each value
    ''' cell holds a div whose id matches the builder function that fills it. Exceptions are logged
    ''' and not rethrown, so fs keeps whatever was appended before the failure.
    ''' </summary>
    Private Sub AddSignEntry(ByVal fs As StringBuilder)
        Dim sbValue As New System.Text.StringBuilder
        ' The report is resolved from the shared iSignRef, so BuildSignTable must set it before
        ' this call.
        Dim oMQTT As MqttReport = GetMQTTBySignRef()
        Try
            With fs

                .Append("<p>")
                .Append("<table " & " width='600' " & " align='left'" & " frame='void'>")

                .Append("<tr>")
                Dim sClass() As String
                ' Picks the row styling: plug-in devices first, then devices with a non-empty
                ' Source, and everything else last. The chosen array supplies the alternating
                ' classes sClass(0) and sClass(1).
                If oMQTT.PluginDevice <> 0 Then
                    sClass = arrPluginStyle
                Else
                    If oMQTT.Source <> "" Then
                        sClass = arrHistoryStyle
                    Else
                        sClass = arrNonPluginStyle
                    End If
                End If
                .Append(FormatCell("Messaging Sign Text Properties", "Class=" & Chr(34) & "tableheader" & Chr(34) & " ", "2", "Center"))
                .Append("</tr>")

                .Append("<tr>")
                .Append(FormatCell("Sign Display Row", sClass(0), "1", "Left"))
                ' sbValue is reused for every value cell, so it is cleared before each row's div
                ' is built.
                sbValue.Clear()
                sbValue.Append("<div " & "id='" & "SignRowEntry" & "'>")
                sbValue.Append(SignRowEntry(oMQTT))
                sbValue.Append("</div>")
                .Append(FormatCell(sbValue.ToString, sClass(0), "1", "Left"))
                .Append("</tr>")

                .Append("<tr>")
                .Append(FormatCell("Message Duration (minutes)", sClass(1), "1", "Left"))
                sbValue.Clear()
                sbValue.Append("<div " & "id='" & "SignDurationEntry" & "'>")
                sbValue.Append(SignDurationEntry(oMQTT))
                sbValue.Append("</div>")
                .Append(FormatCell(sbValue.ToString, sClass(1), "1", "Left"))
                .Append("</tr>")

                .Append("<tr>")
                .Append(FormatCell("Text Color RRGGBB", sClass(0), "1", "Left"))
                sbValue.Clear()
                sbValue.Append("<div " & "id='" & "SignColorEntry" & "'>")
                sbValue.Append(SignColorEntry(oMQTT))
                sbValue.Append("</div>")
                .Append(FormatCell(sbValue.ToString, sClass(0), "1", "Left"))
                .Append("</tr>")

                .Append("<tr>")
                .Append(FormatCell("Default Text", sClass(1), "1", "Left"))
                sbValue.Clear()
                sbValue.Append("<div " & "id='" & "SignTextEntry" & "'>")
                sbValue.Append(SignTextEntry(oMQTT))
                sbValue.Append("</div>")
                .Append(FormatCell(sbValue.ToString, sClass(1), "1", "Left"))
                .Append("</tr>")

                .Append("<tr>")
                .Append(FormatCell("Image Processing for Sign", "Class=" & Chr(34) & "tableheader" & Chr(34) & " ", "2", "Center"))
                .Append("</tr>")

                .Append("<tr>")
                .Append(FormatCell("JPEG Image Scaling %", sClass(0), "1", "Left"))
                sbValue.Clear()
                sbValue.Append("<div " & "id='" & "SignImageScaleEntry" & "'>")
                sbValue.Append(SignImageScaleEntry(oMQTT))
                sbValue.Append("</div>")
                .Append(FormatCell(sbValue.ToString, sClass(0), "1", "Left"))
                .Append("</tr>")

                .Append("</table>")

            End With
            sbValue = Nothing
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "AddSignEntry", ex)
        End Try
    End Sub
    Private Function SignImageScaleEntry(ByVal oMQTT As MqttReport) As String
        Try
            Return JuiTextBox(MyPageId & "SignImageScale", oMQTT.Sign.ImageScale.ToString,
                           "4", "The JPEG image will be scaled to the percentage of screen size entered.  Values between 100 and 200 are reasonable.  If the image is too large to fit the sign then automatic reduction will be done.", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SignImageScaleEntry", ex)
            Return ""
        End Try
    End Function
    Private Function SignTextEntry(ByVal oMQTT As MqttReport) As String
        Try
            Return JuiTextBox(MyPageId & "SignText", oMQTT.Sign.Text,
                           "60", "If DeviceString is null then the text entered here will be used for payload when topic is published.  This included both Text and Image.", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SignTextEntry", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Finds the MqttReport for iSignRef. The send dictionary is checked first, keyed directly by
    ''' reference. Otherwise the receive ref dictionary maps the reference to a list of topics, and
    ''' the first topic is used to fetch the report from MQTTReceiveDictionary. If neither
    ''' dictionary knows the reference, Nothing is returned.
    ''' </summary>
    Public Function GetMQTTBySignRef() As MqttReport
        Dim oMQTT As New MqttReport

        'First if this is a device of the Sign
        If MQTTSendDictionary.TryGetValue(iSignRef, oMQTT) Then
            Return oMQTT
        End If

        If MQTTReceiveRefDictionary.ContainsKey(iSignRef) Then
            ' Only index 0 is used, so when a reference is tied to several receive topics the
            ' first topic's report is the one edited.
            Dim sSignRefTopic As String = MQTTReceiveRefDictionary(iSignRef)(0)
            oMQTT = MQTTReceiveDictionary.Item(sSignRefTopic)
            Return oMQTT
        End If
        Return Nothing
    End Function
    Public Function SignDurationEntry(ByVal oMQTT As MqttReport) As String
        Try
            Return JuiTextBox(MyPageId & "SignDuration", oMQTT.Sign.Duration.ToString,
                           "4", "Duration of 0 is to remove from sign.  Duration of 65535 is until manually removed.  Others are number of minutes to show message.", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SignDurationEntry", ex)
            Return ""
        End Try
    End Function
    Public Function SignColorEntry(ByVal oMQTT As MqttReport) As String
        Try
            Return JuiTextBox(MyPageId & "SignColor", oMQTT.Sign.Color,
                           "4", "Select color that is default for message.  Color can be changed on a character by character basis using [RRGGBB] encoding in the message text.", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SignColorEntry", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Along with the scroll, pan, dwell and clear builders below, this reads a global setting
    ''' rather than a report, so the value does not depend on iSignRef.
    ''' </summary>
    Public Function SignOWMAPIEntry() As String
        Try
            Return JuiPassword(MyPageId & "SignOWMAPI", gSignOWMAPI,
                           "60", "Open Weather Map free API key is used by Sign to show five-day forecast when no other information is being shown on last row of sign.  If not provided then no forecast will be downloaded and shown by Sign.", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SignOWMAPIEntry", ex)
            Return ""
        End Try
    End Function
    Public Function SignScrollEntry() As String
        Try
            Return JuiTextBox(MyPageId & "SignScroll", gSignScroll,
                           "4", "Scrolling is performed by sign by shifting all characters of a row left one pixel at a constant rate.  The entry is the number of milliseconds to wait between each shift.  Resolution is 50 milliseconds.", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SignScrollEntry", ex)
            Return ""
        End Try
    End Function
    Public Function SignPanEntry() As String
        Try
            Return JuiTextBox(MyPageId & "SignPan", gSignPan,
                           "4", "Panning is performed by sign by shifting all pixels up/down/left/right one pixel at a constant rate.  The entry is the number of milliseconds to wait between each shift.  Resolution is 50 milliseconds.", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SignPanEntry", ex)
            Return ""
        End Try
    End Function
    Public Function SignDwellEntry() As String
        Try
            Return JuiTextBox(MyPageId & "SignDwell", gSignDwell,
                           "4", "When multiple messages are to be shown on a Sign's row each will be shown in round-robin sequence.  The duration in seconds that a message will stay on sign before showing the dwell time.", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SignDwellEntry", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Renders a button, not a value field. The text describes the sign zeroing the duration of all
    ''' twelve message buffers.
    ''' </summary>
    Public Function SignClearEntry() As String
        Try
            Return JuiButton(MyPageId & "SignClear", "Clear Sign Message Buffers",
                             "Button is used to clear all twelve message buffers by setting their duration to 0 in the Sign.", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SignClearEntry", ex)
            Return ""
        End Try
    End Function
    Public Function SignRowEntry(ByVal oMQTT As MqttReport) As String
        Try
            Return JuiTextBox(MyPageId & "SignRow", oMQTT.Sign.Row.ToString,
                           "4", "Enter row (top=1) of sign where the message will be shown", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SignRowEntry", ex)
            Return ""
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Clears retained broker messages for every known topic matching the part of sPattern before
    ''' its first colon. It does this by publishing an empty payload with the retain flag set, which
    ''' under MQTT removes the broker's retained message for that topic. Matching Tasmota entries
    ''' are also removed from TasmotaDictionary. gRemovingRetain is held true for the whole run,
    ''' including a two-second wait at the end, and is reset outside the Try so an exception cannot
    ''' leave it set.
    ''' </summary>
    Private Sub RemoveRetained(ByVal sPattern As String)
        If sPattern = "" Then Exit Sub
        Try
            Dim oFailedList As New List(Of String)
            Dim sErrMsg As String = ""
            Dim aTopics() As String = sPattern.Split(":"c)
            Dim sTopic As String = aTopics(0)

            ' The array has room for both dictionaries but only receive keys are copied in, so its
            ' trailing slots stay Nothing; the skip below handles those.
            Dim aDeletedTopicsList(MQTTReceiveDictionary.Count - 1 + TasmotaDictionary.Count) As String
            Dim bDeletedBytes(-1) As Byte

            gRemovingRetain = True

            ' Iterating over a copied array instead of the live key collection allows
            ' TasmotaDictionary entries to be removed inside the loop.
            MQTTReceiveDictionary.Keys.CopyTo(aDeletedTopicsList, 0)
            For Each sEntry As String In aDeletedTopicsList
                Try
                    If sEntry Is Nothing Then Continue For ' Handle the case of when aDeletedTopics Is only partially full

                    ' A topic matches if it falls under the pattern with a trailing multi-level
                    ' "/#" wildcard, or if MqttLike accepts it.
                    If MqttMatch(sTopic & "/#", sEntry) OrElse MqttLike(sTopic, sEntry) Then
                        ' Keys containing ":" are not published to, but they can still be removed
                        ' from TasmotaDictionary below.
                        If Not sEntry.Contains(":") Then
                            Dim oMQTT As MqttReport = MQTTReceiveDictionary.Item(sEntry)
                            Dim iBroker As Integer = oMQTT.Broker
                            ' The empty retained publish goes only to the broker recorded in the
                            ' topic's own report.
                            oMQTTClient(iBroker).Publish(sEntry, "", gDefaultQOS, True)
                        End If


                        If TasmotaDictionary.ContainsKey(sEntry) Then TasmotaDictionary.Remove(sEntry)
                    End If

                Catch ex As Exception
                    ' Only the most recent error message is kept, but every failing topic is
                    ' collected for the single popup below.
                    sErrMsg = ex.Message
                    oFailedList.Add(sEntry)
                End Try

            Next

            ' A fresh snapshot of the remaining Tasmota keys is taken after the first pass, so
            ' entries already removed there are not visited again.
            aDeletedTopicsList = New String(TasmotaDictionary.Count - 1 + 0) {}
            TasmotaDictionary.Keys.CopyTo(aDeletedTopicsList, 0)
            For Each sEntry As String In aDeletedTopicsList
                Try
                    ' Each Tasmota entry is tested twice, once by its DefiningTopic and once by
                    ' its key. A hit on either one clears that topic on every broker client and
                    ' drops the entry.
                    Dim sCommand As String = TasmotaDictionary(sEntry).DefiningTopic
                    If MqttMatch(sTopic & "/#", sCommand) OrElse MqttLike(sTopic, sCommand) Then
                        If Not sCommand.Contains(":") Then
                            For iBroker As Integer = 0 To oMQTTClient.Length - 1
                                oMQTTClient(iBroker).Publish(sCommand, "", gDefaultQOS, True)
                            Next
                        End If


                        TasmotaDictionary.Remove(sEntry)
                    End If

                    If MqttMatch(sTopic & "/#", sEntry) OrElse MqttLike(sTopic, sEntry) Then
                        If Not sEntry.Contains(":") Then
                            For iBroker As Integer = 0 To oMQTTClient.Length - 1
                                oMQTTClient(iBroker).Publish(sEntry, "", gDefaultQOS, True)
                            Next
                        End If


                        TasmotaDictionary.Remove(sEntry)
                    End If

                Catch ex As Exception
                    sErrMsg = ex.Message
                    oFailedList.Add(sEntry)
                End Try

            Next

            Dim bDone As Boolean = False
            Dim bMatched As Boolean = False
            If oFailedList.Count = 0 Then
            Else
                Dim aReportList As String() = oFailedList.ToArray()
                Dim sList As String = Join(aReportList, ",")
                ' Reports failures as one popup: the last error text followed by the comma-joined
                ' list of failed topics.
                AjaxUpdate("PAGE_popmessage", sErrMsg & " for topics " & sList)
            End If

            ' Keeps gRemovingRetain true for two more seconds after the clearing publishes have
            ' been issued.
            Thread.Sleep(2000)

        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "RemoveRetained " & sPattern, ex)
        End Try
        gRemovingRetain = False
    End Sub

    Private Function BooleanTo01(ByVal b As Boolean) As String
        If b Then Return "1"
        Return "0"
    End Function

    Private Function BooleanToChecked(ByVal b As Boolean) As String
        ' The spaces on both sides let the result be dropped directly between other attributes of
        ' an HTML input tag.
        If b Then Return " checked "
        Return " "
    End Function

    ''' <summary>
    ''' Splits a URL-encoded string on "&amp;" and then on "=". Only pieces with exactly one "=" are
    ''' added: "a=1&amp;b&amp;c=x=y" yields only a. Values are decoded but names are not.
    ''' NameValueCollection.Add appends a repeated name's values to the same key instead of
    ''' replacing them.
    ''' </summary>
    Private Function ParseQueryString(ByVal s As String) As System.Collections.Specialized.NameValueCollection
        Dim nvcForm As New System.Collections.Specialized.NameValueCollection

        Try
            Dim parts() As String, form() As String
            ' separate fields in the query string
            parts = Split(s, "&")
            ' separate each field and add to name-value collection

            For i As Integer = 0 To UBound(parts)
                ' A failure on one field is swallowed so that the remaining fields are still
                ' parsed.
                Try
                    ' append to form array
                    form = Split(parts(i), "=")
                    If form.Length = 2 Then
                        nvcForm.Add(form(0), Decode(form(1)))
                    End If

                Catch ex As Exception
                End Try
            Next ' next part

            ' return collection as function's result
            Return nvcForm

        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "ParseQueryString2", ex)

            Return nvcForm
        End Try
    End Function

    ''' <summary>
    ''' Converts "+" to spaces and "%XX" sequences to single characters. Text between codes is
    ''' copied through unchanged. On any exception it logs and returns the empty string.
    ''' </summary>
    Private Function Decode(ByVal s As String) As String
        Dim fsb As New System.Text.StringBuilder
        Try
            Dim pos, ascval As Integer, digit As String  ' hex values

            ' replace + signs
            s = Replace(s, "+", " ")

            ' get first %-code and convert
            pos = InStr(s, "%")

            ' iLast is the 1-based position of the first character not yet copied. For "ab%zzcd"
            ' the first code is at pos 3, so Substring(0, 2) copies "ab", iLast becomes 6, and the
            ' remainder "cd" is appended after the loop.
            Dim iLast As Integer
            iLast = 1
            Do While pos > (0)
                ' convert the first 2 hex digits after the % to the ascii char
                ascval = InStr(hexchars, Mid(s, pos + 1, 1)) - 1
                ascval = ascval * 16 + InStr(hexchars, Mid(s, pos + 2, 1)) - 1

                ' Any result below 32, whether a control code or an unrecognised digit, is turned
                ' into a space.
                If ascval < 32 Then ascval = 32

                digit = Chr(ascval)     ' get corresponding character from ascii value

                ' append digit
                fsb.Append(s.Substring(iLast - 1, pos - iLast))
                fsb.Append(digit)

                iLast = (pos + 3)

                ' search for next %-code
                pos = InStr(iLast, s, "%")

            Loop

            ' append remainder of string
            If Not (Len(s) < iLast) Then fsb.Append(Mid(s, iLast))

            Return fsb.ToString

        Catch ex As Exception
            ' Only the function name is logged, not the exception itself.
            hsCommon.hsWritelog(PLUGIN_NAME, "Request-Decode")
            fsb = Nothing
            Return ""
        End Try
    End Function

End Class
