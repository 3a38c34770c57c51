' Builds the HTML input controls for the page that edits MQTT publish and subscribe settings. Each
' function wraps one Jui helper (text box, radio group or checkbox) whose control id is MyPageId
' plus a fixed suffix, and pre-fills it with the setting's current value. Most functions catch any
' exception, log it with hsWritelogEx under their own name plus the input, and return an empty
' string, so a failing control is left out of the page rather than stopping it. A few read shared
' class state: bEditPopup, sEditTopic and iEditRef for the change box, oMQTTClient for the broker
' count, MQTTReceiveDictionary for topic keys, and hs for device lookups.
Imports System.Text
Imports HomeSeer.PluginSdk.Devices

Partial Friend Class MQTTASP
    ''' <summary>
    ''' Renders a text box that always starts empty, because no current value is passed in; the id
    ''' MyPageId &amp; "CloneRef" is what the page reads back to find the clone source.
    ''' </summary>
    Private Function CloneEntry() As String
        Try
            Dim sOut As String
            sOut = JuiTextBox(MyPageId & "CloneRef", "",
                 "5", "The Device reference that is entered in text box will be the source from which a clone is made into the this Device.  A corresponding clone of MQTT properties that are related to the Device will be made as well", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "CloneEntry", ex)
            Return ""
        End Try
    End Function
    Private Function ChangeEntry() As String
        Try
            ' In popup edit mode no change control is produced at all. Otherwise the help text
            ' embeds sEditTopic and iEditRef, so both fields must already hold the entry being
            ' edited before this is called.
            If bEditPopup = True Then Return ""
            Dim sOut As String
            sOut = JuiTextBox(MyPageId & "ChangeSourceRef", "",
                 "45", "Change the association between subscribe topic " & sEditTopic & " and " & iEditRef.ToString & ". Enter either a new subscribe Topic or a new non-plugin Device Reference.", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "ChangeEntry", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The given reference text is shown as it is; unlike SubRefEntry, nothing here checks it
    ''' against hs or the device's interface.
    ''' </summary>
    Private Function PubRefEntry(ByVal sText As String) As String
        Try
            Dim sOut As String
            sOut = JuiTextBox(MyPageId & "PubRef", sText,
                 "4", "Enter existing HS unique reference number (DeviceRef) that is not a branelorMQTT Device", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PubRefEntry " & sText, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Pre-fills the status topic text box with the stored topic.
    ''' </summary>
    Private Function PubTopicEntry(ByVal sStatusTopic As String) As String
        Try
            Dim sOut As String

            sOut = JuiTextBox(MyPageId & "PubTopic", sStatusTopic,
                 "65", "Substitutions are $$NAME:,$$ROOM:,$$FLOOR:,$$COMPUTER:,$$INTERFACE:,$$INSTANCE:,$$TYPE:,$$ADDRESS:,$$CODE:,$$REF: and those in the payload list", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PubTopicEntry " & sStatusTopic, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Pre-fills the subscribe topic that triggers a device change, under the id suffix "PubSub".
    ''' </summary>
    Private Function PubSubEntry(ByVal sSubscribeTopic As String) As String
        Try
            Dim sOut As String
            sOut = JuiTextBox(MyPageId & "PubSub", sSubscribeTopic,
                "65", "Enter MQTT Topic that when received will command HS Device change", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PubSubEntry " & sSubscribeTopic, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Pre-fills the payload template; the help text lists the substitution tokens the user may
    ''' type.
    ''' </summary>
    Private Function PubTemplateEntry(ByVal sPayloadTemplate As String) As String
        Try
            Dim sOut As String
            sOut = JuiTextBox(MyPageId & "PubTemplate", sPayloadTemplate,
                "65", "Substitutions are $$VALUE:,$$VALUE_EUROPE:,$$PREVIOUS:,$$PUBLISHED:,$$STRING:,$$CONTROL:,$$STATUS:,$$LABEL:,$$VSP:,$$PAYLOAD:,$$PAYLOAD_EUROPE:,$$TOPIC:,$$DATE:,$$TIME:,$$LASTDATE:,$$DEVICETYPE:,$$DEVICESUBTYPE: and those in status Topic list", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PubTemplateEntry " & sPayloadTemplate, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The publish and subscribe interface boxes are built the same way and differ only in id
    ''' suffix, "PubInterface" versus "SubInterface".
    ''' </summary>
    Private Function PubInterfaceEntry(ByVal sInterface As String) As String
        Try
            Dim sOut As String

            sOut = JuiTextBox(MyPageId & "PubInterface", sInterface,
            "20", "Name of the plugin that has ownership.  This is the interface property of the device.", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PubInterfaceEntry " & sInterface, ex)
            Return ""
        End Try
    End Function
    Private Function SubInterfaceEntry(ByVal sInterface As String) As String
        Try
            Dim sOut As String

            sOut = JuiTextBox(MyPageId & "SubInterface", sInterface,
            "20", "Name of the plugin that has ownership.  This is the interface property of the device.", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SubInterfaceEntry " & sInterface, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' This function has no Try block, so any exception reaches the caller instead of being logged
    ''' here. The radio index follows the option order: 0 sends unencoded, 1 uses URI encoding, 2
    ''' replaces special characters with underscore.
    ''' </summary>
    Private Function PubURIEntry(ByVal iURIEncoding As Integer) As String
        Dim sOut As String

        sOut = JuiRadio(MyPageId & "PubURI", New String() {"Send unencoded", "Encode with URI encoding such as %20 for space", "Replace special characters with underscore"},
            iURIEncoding, "Spaces are not recommended in topics, but are legal.  This option will send the space as ' ' or '%20' or '_'.  URI encoding applies to all special characters and not just space.", "")
        Return sOut
    End Function
    ''' <summary>
    ''' A missing report or any StatusType other than Sign selects index 0, "Normal Publish". The
    ''' SignRef markup is appended right after the radio, and SignRef is called even when oMQTT is
    ''' Nothing.
    ''' </summary>
    Private Function PubStatusTypeEntry(ByVal oMQTT As MqttReport) As String
        Try
            Dim sOut As String, iSignType As Integer
            If oMQTT IsNot Nothing AndAlso oMQTT.StatusType = StatusTypes.Sign Then
                iSignType = 1
            Else
                iSignType = 0
            End If
            sOut = JuiRadio(MyPageId & "PubStatusType", New String() {"Normal Publish", "Publish to Messaging Sign"},
                iSignType, "Publish to Messaging Sign uses JSON encoding and API specific for sign.  The plug-in will format to this API when this radio is selected.", "") & SignRef(oMQTT)
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PubStatusTypeEntry", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Decodes ChangeType as bit flags, one checkbox per flag. For example, ChangeType = evValue Or
    ''' evLog checks "Value Change Event" and "Log" and leaves the other two unchecked. With no
    ''' report, only the value change box starts checked.
    ''' </summary>
    Private Function PubChangeEntry(ByVal oMQTT As MqttReport) As String
        Try
            Dim bValue As Boolean, bString As Boolean, bLog As Boolean, bValueSet As Boolean
            If oMQTT Is Nothing Then
                bValue = True
                bString = False
                bLog = False
                bValueSet = False
            Else
                With oMQTT
                    bValue = ((.ChangeType And MyChange.evValue) <> 0)
                    bString = ((.ChangeType And MyChange.evString) <> 0)
                    bLog = ((.ChangeType And MyChange.evLog) <> 0)
                    bValueSet = ((.ChangeType And MyChange.evValueSet) <> 0)
                End With
            End If
            ' The four checkboxes are joined in a fixed order: value change, value set, log,
            ' string change.
            Dim oSB As New StringBuilder
            oSB.Append(JuiCheckbox(MyPageId & "PubValueChange", "Value Change Event", bValue, "Check to publish on DeviceValue change", ""))
            oSB.Append(JuiCheckbox(MyPageId & "PubValueSet", "Value Set Event", bValueSet, "Check to publish on DeviceValue set", ""))
            oSB.Append(JuiCheckbox(MyPageId & "PubLogChange", "Log", bLog, "Check to use log event.  This is used if Device update without a value change is needed.", ""))
            oSB.Append(JuiCheckbox(MyPageId & "PubStringChange", "String Change Event", bString, "Check to publish on DeviceString change", ""))
            Dim sOut As String = oSB.ToString
            oSB = Nothing
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PubChangeEntry", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Builds the QOS selector through AddQOS and only supplies the control id.
    ''' </summary>
    Private Function PubQOSEntry(ByVal iQOS As Byte) As String
        Try
            Dim sOut As String
            sOut = AddQOS(iQOS, MyPageId & "PubQOS")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PubQOSEntry " & iQOS.ToString, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Maps the Boolean to a radio index: True gives 1, "Retain at broker"; False gives 0, "Do not
    ''' retain".
    ''' </summary>
    Private Function PubRetainEntry(ByVal bRetain As Boolean) As String
        Try
            Dim sOut As String
            Dim iRetainValue As Integer
            If bRetain = True Then
                iRetainValue = 1
            Else
                iRetainValue = 0
            End If
            sOut = JuiRadio(MyPageId & "PubRetain", New String() {"Do not retain", "Retain at broker"},
                iRetainValue, "Select if broker should retain messages", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PubRetainEntry " & bRetain.ToString, ex)
            Return ""
        End Try
    End Function
    Private Function PubBrokerEntry(ByVal iBroker As Integer) As String
        Try
            Dim sOut As String
            ' In VB the array bound is the upper index, so more than two clients gives
            ' sBrokers(0..2), three labels, and otherwise sBrokers(0..1), two labels. For example,
            ' oMQTTClient.Length = 3 offers First, Second and Third Broker.
            Dim sBrokers(If(oMQTTClient.Length > 2, 2, 1)) As String
            sBrokers(0) = "First Broker"
            sBrokers(1) = "Second Broker"
            If oMQTTClient.Length > 2 Then sBrokers(2) = "Third Broker"
            Dim iBrokerChoice As Integer
            ' A stored broker number above 2 has no radio option, so it falls back to
            ' eBroker.MQTT1. Values 0 to 2 are used as the index unchanged.
            If iBroker > 2 Then
                iBrokerChoice = eBroker.MQTT1
            Else
                iBrokerChoice = iBroker
            End If
            sOut = JuiRadio(MyPageId & "PubBroker", sBrokers, iBrokerChoice, "Select the broker to which the message will be published", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PubBrokerEntry " & iBroker.ToString, ex)
            Return ""
        End Try
    End Function
    Private Function PubTagEntry(ByVal sTag As String) As String
        Try
            Dim sOut As String

            sOut = JuiTextBox(MyPageId & "PubTag", sTag,
                "65", "Free form input field to record notes or other information that can then be later retrieved using $$TAG: replacement variable", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PubTagEntry " & sTag, ex)
            Return ""
        End Try
    End Function
    Private Function SubTagEntry(ByVal sTag As String) As String
        Try
            Dim sOut As String

            sOut = JuiTextBox(MyPageId & "SubTag", sTag,
                "65", "Free form input field to record notes or other information that can then be later retrieved using $$TAG: replacement variable", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SubTagEntry " & sTag, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same decision as PubStatusTypeEntry, but the radio id suffix is "SubStatusType". The same
    ''' SignRef markup follows it.
    ''' </summary>
    Private Function SubStatusTypeEntry(ByVal oMQTT As MqttReport) As String
        Try
            Dim sOut As String, iSignType As Integer
            If oMQTT IsNot Nothing AndAlso oMQTT.StatusType = StatusTypes.Sign Then
                iSignType = 1
            Else
                iSignType = 0
            End If
            sOut = JuiRadio(MyPageId & "SubStatusType", New String() {"Normal Publish", "Publish to Messaging Sign"},
                iSignType, "Publish to Messaging Sign uses JSON encoding and API specific for sign.  The plug-in will format to this API when this radio is selected.", "") & SignRef(oMQTT)
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SubStatusTypeEntry", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Usually returns the topic as plain text. It adds an elevate-keys text box only when the
    ''' topic is a root topic that other stored topics extend with ":" plus a JSON key.
    ''' </summary>
    Private Function SubSourceEntry(ByVal sSource As String) As String
        Try
            ' Empty topics, topics not in MQTTReceiveDictionary, and topics that already contain
            ' ":" are shown as plain text with no editor.
            If sSource = "" Then Return sSource
            If Not MQTTReceiveDictionary.ContainsKey(sSource) Then Return sSource
            If InStr(sSource, ":") > 0 Then Return sSource
            Dim bContainsLongerKeys As Boolean = False
            Dim iSourceLen = sSource.Length
            ' Scans every key for one made of the topic plus ":". The length test guards the
            ' Substring call, and the prefix test uses ordinal comparison, so case must match. For
            ' example, with sSource "home/sensor" the key "home/sensor:temp" matches, but
            ' "home/sensors" does not, because its next character is "s".
            For Each sMatch In MQTTReceiveDictionary.Keys
                If sMatch.Length > iSourceLen Then
                    If sMatch.Substring(iSourceLen, 1) = ":" AndAlso sMatch.StartsWith(sSource, StringComparison.Ordinal) Then
                        bContainsLongerKeys = True
                        Exit For
                    End If
                End If
            Next
            ' If no longer key was found, nothing needs elevating, so only the topic text is
            ' returned.
            If Not bContainsLongerKeys Then Return sSource
            ' The text box is pre-filled with the ElevateKeys already stored on this topic's
            ' dictionary entry.
            Dim sElevateTopic = MQTTReceiveDictionary(sSource).ElevateKeys
            Return sSource & "<br>" & "JSON key(s) to be elevated for uniqueness" & JuiTextBox(MyPageId & "SubElevateTopic", sElevateTopic,
                "65", "List JSON key(s) that should be used to establish uniqueness to this Topic. Use *:keyName if the higher level JSON name should be ignored such as a JSON array index.  Use semicolon to separate if multiple JSON keys are being elevated for this Topic.", "")
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SubSourceEntry " & sSource, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The subscribe and publish pattern boxes differ only in id suffix. Each pre-fills the stored
    ''' regular expression.
    ''' </summary>
    Private Function SubPatternEntry(ByVal sPattern As String) As String
        Try
            Dim sOut As String
            sOut = JuiTextBox(MyPageId & "SubPattern", sPattern,
                "65", "Enter regular expression match pattern To be used On received payload", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SubPatternEntry " & sPattern, ex)
            Return ""
        End Try
    End Function
    Private Function PubPatternEntry(ByVal sPattern As String) As String
        Try
            Dim sOut As String
            sOut = JuiTextBox(MyPageId & "PubPattern", sPattern,
                "65", "Enter regular expression match pattern To be used On received payload", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PubPatternEntry " & sPattern, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The subscribe and publish replace boxes differ only in id suffix. Each pre-fills the stored
    ''' replacement pattern.
    ''' </summary>
    Private Function SubReplaceEntry(ByVal sReplace As String) As String
        Try
            Dim sOut As String
            sOut = JuiTextBox(MyPageId & "SubReplace", sReplace,
                "65", "Enter regular expression replace pattern To be used On received MQTT Payload", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SubReplaceEntry " & sReplace, ex)
            Return ""
        End Try
    End Function
    Private Function PubReplaceEntry(ByVal sReplace As String) As String
        Try
            Dim sOut As String
            sOut = JuiTextBox(MyPageId & "PubReplace", sReplace,
                "65", "Enter regular expression replace pattern To be used On received MQTT Payload", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PubReplaceEntry " & sReplace, ex)
            Return ""
        End Try
    End Function
    Private Function SubExtractEntry(ByVal sMatch As String) As String
        Try
            Dim sOut As String

            Dim bMatch As Integer
            ' Only the exact string "1" selects index 1, "Extract Match Pattern". Any other value,
            ' including an empty string, selects 0, replace.
            If sMatch = "1" Then
                bMatch = 1
            Else
                bMatch = 0
            End If

            sOut = JuiRadio(MyPageId & "SubExtract", New String() {"Replace Match Pattern With Replace Pattern", "Extract Match Pattern"},
                bMatch, "Extract Or Replace Of Regular Expression On received MQTT Payload before storing In HS device", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SubExtractEntry " & sMatch, ex)
            Return ""
        End Try
    End Function
    Private Function PubExtractEntry(ByVal sMatch As String) As String
        Try
            Dim sOut As String

            Dim bMatch As Integer
            ' Same mapping as SubExtractEntry: "1" selects extract, and everything else selects
            ' replace.
            If sMatch = "1" Then
                bMatch = 1
            Else
                bMatch = 0
            End If

            sOut = JuiRadio(MyPageId & "PubExtract", New String() {"Replace Match Pattern With Replace Pattern", "Extract Match Pattern"},
                bMatch, "Extract Or Replace Of Regular Expression On received MQTT Payload before storing In HS device", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PubExtractEntry " & sMatch, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The box is pre-filled only with a numeric reference to an existing device whose Interface
    ''' property differs from PLUGIN_NAME. For example, "123" for an existing device owned by
    ''' another interface is shown; a missing device, one of this plugin's own devices, or
    ''' non-numeric text is shown blank.
    ''' </summary>
    Private Function SubRefEntry(ByVal sRefIn As String) As String
        Try
            Dim sRef As String
            If IsNumeric(sRefIn) Then
                ' CInt rounds fractional text such as "12.5". Numeric text too large for Integer
                ' throws, which the Catch logs, and the function then returns an empty string.
                Dim lRef As Integer = CInt(sRefIn)
                If Not hs.DoesRefExist(lRef) Then
                    sRef = "" 'blank input
                Else
                    ' Devices whose interface is this plugin are blanked, because the field is
                    ' meant for existing non-plugin devices.
                    If hs.GetPropertyByRef(lRef, EProperty.Interface) = PLUGIN_NAME Then
                        sRef = ""
                    Else
                        sRef = sRefIn
                    End If
                End If
            Else
                sRef = ""
            End If
            Dim sOut As String

            sOut = JuiTextBox(MyPageId & "SubRef", sRef,
                "4", "If associating subscription topic With an existing non-Plugin device Then enter the existing Device Ref otherwise leave blank", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SubRefEntry " & sRefIn, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Pre-fills the subscribe topic box; the help text lists the substitution tokens the user may
    ''' type.
    ''' </summary>
    Private Function SubTopicEntry(ByVal sTopic As String) As String
        Try
            Dim sOut As String

            sOut = JuiTextBox(MyPageId & "SubTopic", sTopic,
                "65", "Substitutions are $$NAME,$$ROOM:,$$FLOOR:,$$COMPUTER:,$$INTERFACE:,$$INSTANCE:,$$TYPE:,$$ADDRESS:,$$CODE:,$$REF: And those in the pub payload list", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SubTopicEntry " & sTopic, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The control id is "MinSecs" with no Sub prefix, so code reading the form must use that exact
    ''' suffix.
    ''' </summary>
    Private Function SubMinSecsEntry(ByVal sFilter As String) As String
        Try
            Dim sOut As String
            sOut = JuiTextBox(MyPageId & "MinSecs", sFilter,
                "0", "Subsample to reduce the processing burden of high rate data.  Number specified is the minimum number of seconds since last message before accepting a new one from the same topic", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SubMinSecsEntry " & sFilter, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The id suffix is "FilterSensitivity". The value is shown as stored, and its 0.00 to 1.00
    ''' range appears only in the help text.
    ''' </summary>
    Private Function SubLowPassEntry(ByVal sFilter As String) As String
        Try
            Dim sOut As String
            sOut = JuiTextBox(MyPageId & "FilterSensitivity", sFilter,
                "4", "Smooth payload value using low pass filter with sensitivity ranging from 0.00 for payload ignored to 1.00 for no smoothing", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SubLowPassEntry " & sFilter, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The subscribe and publish expression boxes differ only in id suffix. Each pre-fills the
    ''' stored numeric expression.
    ''' </summary>
    Private Function SubExpressionEntry(ByVal sExpression As String) As String
        Try
            Dim sOut As String
            sOut = JuiTextBox(MyPageId & "SubExpression", sExpression,
                "65", "Numerically transform payload (e.g. $$PAYLOAD: * 2.54 to convert centimeter to inches). Use replacement variables, math operators And functions.", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SubExpressionEntry " & sExpression, ex)
            Return ""
        End Try
    End Function
    Private Function PubExpressionEntry(ByVal sExpression As String) As String
        Try
            Dim sOut As String
            sOut = JuiTextBox(MyPageId & "PubExpression", sExpression,
                "65", "Numerically transform payload (e.g. $$PAYLOAD: * 2.54 to convert centimeter to inches). Use replacement variables, math operators And functions.", "")
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PubExpressionEntry " & sExpression, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Lays out the rate or extra device settings as a right-aligned table. The left cell holds the
    ''' device choice and reference, a blank spacer cell follows, and the right cell holds the rate
    ''' interval and sensitivity.
    ''' </summary>
    Private Function SubRateEntry(ByVal sRateDevice As String, ByVal sRateFilter As String, ByVal sRateInterval As String) As String
        Try
            Dim sOut As String
            Dim oSB As New StringBuilder
            Dim oSB2 As New StringBuilder
            ' A device reference other than "-1" or "0" counts as an existing device. For example,
            ' "245" selects radio index 2, "Existing", while "0" or "-1" selects 0, "None". This
            ' function never preselects index 1, "New".
            Dim bCreate As Boolean = (sRateDevice <> "-1" AndAlso sRateDevice <> "0")
            oSB.Append("<table align=""right"">")
            Dim oSBConstruct As New StringBuilder
            oSBConstruct.Append("Create a HS Extra or Rate Device")
            If bCreate Then
                oSBConstruct.Append("(")
                oSBConstruct.Append(sRateDevice)
                oSBConstruct.Append(")")
            End If
            Dim iRateAction As Integer
            If bCreate Then
                iRateAction = 2
            Else
                iRateAction = 0
            End If
            ' oSB2 first collects the contents of the left cell: the None/New/Existing radio plus
            ' the device reference box.
            oSB2.Append("<br>")
            oSB2.Append(JuiRadio(MyPageId & "RateDevice", New String() {"None", "New", "Existing"},
                iRateAction, "Select between no rate/extra device, creation of a new device, or use an existing device.", ""))
            oSB2.Append("<br>(Device Ref)")
            ' The reference box always shows sRateDevice as passed, so "0" or "-1" appears in it
            ' when "None" is selected.
            oSB2.Append(JuiTextBox(MyPageId & "RateExistingDevice", sRateDevice,
                "4", "Use and existing HS device to allow a different expression to be used when updating this additioinal HS device.", ""))
            oSBConstruct = Nothing
            oSB.Append(FormatCell(oSB2.ToString, "Class=""tablerowUplugineven"" ", "1", "Left"))
            oSB.Append(FormatCell("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;", "Class=""tablerowUplugineven"" ", "1", "Right"))
            ' oSB2 is cleared and reused for the right cell; its earlier text is already copied
            ' into oSB through ToString.
            oSB2.Clear()
            ' sRateInterval becomes the radio index: 0 per second, 1 per minute, 2 per hour, 3 not
            ' a rate. Non-numeric text makes CInt throw, and the Catch then returns an empty
            ' string for the whole rate section.
            oSB2.Append(JuiRadio(MyPageId & "RateInt", New String() {"Per Second", "Per Minute", "Per Hour", "Not a Rate"},
                CInt(sRateInterval), "Select units for rate of change.  Not a rate is used when the extra device does not depend upon the prior value.", ""))
            oSB2.Append("<br>(Rate Sensitivity 0.00 to 1.00)")
            oSB2.Append(JuiTextBox(MyPageId & "RateSensitivity", sRateFilter,
                "4", "Set rate sensitivity with value between 0.00 for no rate change to 1.00 for change based only on last two samples.", ""))
            ' The right cell is added after the spacer, and then the table is closed. No row tags
            ' are written around the cells.
            oSB.Append(FormatCell(oSB2.ToString, "Class=""tablerowUplugineven"" ", "1", "Right"))
            oSB.Append("</table>")
            sOut = oSB.ToString
            oSB2 = Nothing
            oSB = Nothing
            Return sOut
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SubRateEntry " & sRateDevice, ex)
            Return ""
        End Try
    End Function
End Class
