' Builds the HTML fragments for the plugin's topic and device edit page. Each function returns
' markup for one input (dropdown, radio group, checkbox, text box or button) through the Jui*
' helpers, with an id made from MyPageId plus a fixed suffix. Current values come from HomeSeer
' device properties, from MqttReport objects, and from shared state such as gMQTTBroker, the
' gDefault* options, FloorList, RoomList, MQTTReceiveDictionary and sEditTopic. The functions do
' not depend on each other's call order. Several wrap their work in Try, log failures through
' hsCommon.hsWritelogEx and return an empty string, so a failing control drops out of the page.
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification
Imports System.Text
Imports System.IO.Ports
Imports System.Net
Partial Friend Class MQTTASP

    ''' <summary>
    ''' Returns two dropdowns, one for the API type and one for the subtype of the given ref, or an
    ''' empty string when the ref does not exist. The selected position in each dropdown is the
    ''' array index whose value equals the stored TypeInfo value. When nothing matches, a fixed
    ''' fallback index is used. Root devices use arrDeviceTypes and arrDeviceSubtypes. Features use
    ''' arrFeatureTypes plus a subtype array picked by the matched type index.
    ''' </summary>
    Private Function SubDeviceTypeAPIEntry(ByVal iRef As Integer) As String
        Dim ArrayLen As Integer
        Dim iDevIndex As Integer = -1
        Dim iSubIndex As Integer = -1
        Dim sTypes() As String
        Dim sSubTypes() As String
        Dim sDropTypes As New StringBuilder
        Dim sDropSubTypes As New StringBuilder

        ' A missing ref yields no controls at all, not empty dropdowns.
        If hs.DoesRefExist(iRef) Then
            Dim Info As TypeInfo = hs.GetPropertyByRef(iRef, EProperty.TypeInfo)
            Dim iType As Integer = Info.Type
            Dim iSubType As Integer = Info.SubType
            ' IsRefDevice separates a root device from a feature, and each side draws its options
            ' from different arrays.
            If hs.IsRefDevice(iRef) Then

                ArrayLen = arrDeviceTypes.Length - 1
                ReDim sTypes(ArrayLen)
                ' The loop fills the option text and searches for the match in one pass. It has no
                ' early exit, so if a value appears twice the later index wins.
                For i = 0 To ArrayLen
                    If iType = arrDeviceTypes(i) Then
                        iDevIndex = i
                    End If
                    sTypes(i) = arrDeviceTypes(i).ToString
                Next i
                If iDevIndex = -1 Then
                    'If it is a new device that has not yet been set then just show a plug-in device
                    iDevIndex = 2
                End If

                ArrayLen = arrDeviceSubtypes.Length - 1
                ReDim sSubTypes(ArrayLen)
                For i = 0 To ArrayLen
                    If iSubType = arrDeviceSubtypes(i) Then
                        iSubIndex = i
                    End If
                    sSubTypes(i) = arrDeviceSubtypes(i).ToString
                Next i
                If iSubIndex = -1 Then
                    'If it is a new device that has not yet been set then just show Generic enumerator
                    iSubIndex = 3
                End If
            Else
                Dim PRef As Integer = FindParentRef(iRef)

                ArrayLen = arrFeatureTypes.Length - 1
                ReDim sTypes(ArrayLen)
                For i = 0 To ArrayLen
                    If iType = arrFeatureTypes(i) Then
                        iDevIndex = i
                    End If
                    sTypes(i) = arrFeatureTypes(i).ToString
                Next i
                ' An unknown feature type falls back to the first entry of arrFeatureTypes.
                If iDevIndex = -1 Then
                    iDevIndex = 0
                End If

                ' Each branch below repeats the same search over a subtype array specific to that
                ' feature type. Each branch has its own fallback index for when the stored subtype
                ' is not found.
                If iDevIndex = EFeatureType.MediaInfo Then
                    ArrayLen = arrMediaFeatureSubtypes.Length - 1
                    ReDim sSubTypes(ArrayLen)
                    For i = 0 To ArrayLen
                        If iSubType = arrMediaFeatureSubtypes(i) Then
                            iSubIndex = i
                        End If
                        sSubTypes(i) = arrMediaFeatureSubtypes(i).ToString
                    Next i
                    If iSubIndex = -1 Then
                        'If it is a new device that has not yet been set then just show unspecified
                        iSubIndex = 0
                    End If
                ElseIf iDevIndex = EFeatureType.ControlThermostat Then
                    ArrayLen = arrThermostateControlFeatureSubtypes.Length - 1
                    ReDim sSubTypes(ArrayLen)
                    For i = 0 To ArrayLen
                        If iSubType = arrThermostateControlFeatureSubtypes(i) Then
                            iSubIndex = i
                        End If
                        sSubTypes(i) = arrThermostateControlFeatureSubtypes(i).ToString
                    Next i
                    If iSubIndex = -1 Then
                        'If it is a new device that has not yet been set 
                        iSubIndex = 1
                    End If

                ElseIf iDevIndex = EFeatureType.StatusThermostat Then
                    ArrayLen = arrThermostateStatusFeatureSubtypes.Length - 1
                    ReDim sSubTypes(ArrayLen)
                    For i = 0 To ArrayLen
                        If iSubType = arrThermostateStatusFeatureSubtypes(i) Then
                            iSubIndex = i
                        End If
                        sSubTypes(i) = arrThermostateStatusFeatureSubtypes(i).ToString
                    Next i
                    If iSubIndex = -1 Then
                        'If it is a new device that has not yet been set 
                        iSubIndex = 0
                    End If

                ElseIf iDevIndex = EFeatureType.Energy Then
                    ArrayLen = arrEnergyFeatureSubtypes.Length - 1
                    ReDim sSubTypes(ArrayLen)
                    For i = 0 To ArrayLen
                        If iSubType = arrEnergyFeatureSubtypes(i) Then
                            iSubIndex = i
                        End If
                        sSubTypes(i) = arrEnergyFeatureSubtypes(i).ToString
                    Next i
                    If iSubIndex = -1 Then
                        'If it is a new device that has not yet been set then just show unspecified
                        iSubIndex = 0
                    End If
                Else
                    ArrayLen = arrFeatureSubtypes.Length - 1
                    ReDim sSubTypes(ArrayLen)
                    For i = 0 To ArrayLen
                        If iSubType = arrFeatureSubtypes(i) Then
                            iSubIndex = i
                        End If
                        sSubTypes(i) = arrFeatureSubtypes(i).ToString
                    Next i
                    If iSubIndex = -1 Then
                        'If it is a new device that has not yet been set then just show Generic enumerator
                        iSubIndex = 3
                    End If
                End If
            End If
        Else
            Return ""
        End If
        ' The two dropdowns are concatenated with no wrapping markup. The caller supplies any
        ' layout around them.
        Return JuiDropdown(MyPageId & "DeviceTypeAPI", sTypes, iDevIndex, "Select the Device API type for the Device or Feature", "") &
            JuiDropdown(MyPageId & "DeviceSubTypeAPI", sSubTypes, iSubIndex, "Select the Device API subtype for the Device or Feature", "")
    End Function
    ''' <summary>
    ''' Builds a right-aligned, one-row table with an accumulator checkbox and a reset-mode radio
    ''' group. The checkbox is checked unless sAccumDevice is "-1" or "0". When checked, the ref
    ''' text is appended to the label. For example, "123" gives "Create a HS Accum Device(123)". The
    ''' radio position is CInt(sAccumType): 0 no reset, 1 accumulate since midnight, 2 delta since
    ''' midnight.
    ''' </summary>
    Private Function SubAccumEntry(ByVal sAccumDevice As String, ByVal sAccumType As String) As String
        Try
            Dim bEnabled As Boolean = sAccumDevice <> "-1" AndAlso sAccumDevice <> "0"
            'Table start
            Dim sDTRS As New StringBuilder
            Dim sDR As New StringBuilder
            sDTRS.Append("<table align=""right"">")

            Dim sSDesc As New StringBuilder
            sSDesc.Append("Create a HS Accum Device")
            If bEnabled Then
                sSDesc.Append("(")
                sSDesc.Append(sAccumDevice)
                sSDesc.Append(")")
            End If
            sDR.Append(JuiCheckbox(Me.MyPageId & "AccumDevice", sSDesc.ToString, bEnabled, "A device that sums the payload can be created independent of the payload device", ""))
            sSDesc = Nothing
            'Row cell 1
            sDTRS.Append(hsCommon.FormatCell(sDR.ToString, "Class=""tablerowUpluginodd"" ", "1", "Left"))
            sDR.Clear()
            ' CInt throws on non-numeric sAccumType, which sends control to the Catch block. The
            ' whole table is then replaced by an empty string.
            sDR.Append(JuiRadio(Me.MyPageId & "AccumReset", {"No Reset", "Accum Since Midnight", "Delta Since Midnight"}, CInt(sAccumType), "Select between no reset, accumulate totals since midnight, Or accumulate change since midnight", ""))
            'Row cell 2
            sDTRS.Append(hsCommon.FormatCell(sDR.ToString, "Class=""tablerowUpluginodd"" ", "1", "Right"))
            'Row cell 3
            sDTRS.Append(hsCommon.FormatCell("&nbsp;&nbsp;", "Class=""tablerowUplugineven"" ", "1", "Right"))
            'Table end
            sDTRS.Append("</table>")
            Dim sData As String = sDTRS.ToString
            sDR = Nothing
            sDTRS = Nothing
            Return sData
        Catch ex As Exception
            ' The log entry carries the device text so the failing row can be identified.
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SubAccumEntry " & sAccumDevice, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The radio position is iURIEncoding itself: 0 unencoded, 1 URI encoding, 2 underscore
    ''' replacement.
    ''' </summary>
    Private Function SubURIEntry(ByVal iURIEncoding As Integer) As String
        Return JuiRadio(Me.MyPageId & "SubURI", {"Send unencoded", "Encode with URI encoding such as %20 for space", "Replace special characters with underscore"}, iURIEncoding, "Spaces are not recommended in topics, but are legal.  This option will send the space as ' ' or '%20' or '_'.  URI encoding applies to all special characters and not just space.", "")
    End Function

    ''' <summary>
    ''' Returns a type code as text. Any StatusType other than StatusOnly is returned as its number.
    ''' A StatusOnly report with ref -1, or with a ref no longer in MQTTReceiveRefDictionary, gives
    ''' "0". Otherwise the feature's status controls decide. The first Button control gives "1". The
    ''' first Values control gives "2" when the payload is numeric and "3" when it is not. For
    ''' example, a Values control with payload "42" gives "2", and with "on" gives "3". Anything
    ''' else, or an exception, gives "0".
    ''' </summary>
    Private Function FindType(oMQTT As MqttReport) As String
        Try
            Dim iNewType As Integer = oMQTT.StatusType
            If iNewType <> StatusTypes.StatusOnly Then Return iNewType.ToString
            Dim dRef As Integer = oMQTT.Ref
            If dRef = -1 Then Return "0" 'new status, so default to unspecified
            If Not MQTTReceiveRefDictionary.ContainsKey(dRef) Then Return "0" 'double check that it is still there.
            Dim sPayload As String = oMQTT.Payload
            'not defined and a control exists, so base it on the control type
            If iNewType <> StatusTypes.StatusOnly Then Return iNewType.ToString

            If hs.DoesRefExist(dRef) Then
                Dim Feature As HsFeature = hs.GetFeatureByRef(dRef)
                ' Controls of other types are skipped, so only the first Button or Values control
                ' in enumeration order decides the result.
                Dim L As List(Of StatusControl) = Feature.StatusControls.Values
                If L.Count > 0 Then
                    For Each ctrl As StatusControl In L
                        If ctrl.ControlType = EControlType.Button Then
                            ctrl = Nothing
                            L = Nothing
                            Return "1"
                        ElseIf ctrl.ControlType = EControlType.Values Then
                            ctrl = Nothing
                            L = Nothing
                            If IsNumeric(sPayload) Then
                                Return "2"
                            Else
                                Return "3"
                            End If
                        End If
                    Next
                End If
            End If
            Return "0"
        Catch ex As Exception
            ' After logging, control falls through to the final Return, so callers always get "0"
            ' on failure.
            hsCommon.hsWritelogEx(PLUGIN_NAME, "FindType for " & oMQTT.Ref.ToString & " " & oMQTT.Source, ex)
        End Try
        Return "0"

    End Function
    ''' <summary>
    ''' Renders the value-status pair editor for the topic in sEditTopic. Numeric, slider and colour
    ''' types get only a non-breaking space, and so does a topic that is not in
    ''' MQTTReceiveDictionary. All other types get a table with the max-count box, one line per
    ''' existing pair sorted by HS value, an empty Add/Edit box, and a clear button.
    ''' </summary>
    Private Function SubVGPEntry() As String
        Try
            Dim sData As New StringBuilder
            ' The new instance is only a placeholder. TryGetValue replaces it when the topic is
            ' found.
            Dim oMQTT As New MqttReport
            If MQTTReceiveDictionary.TryGetValue(sEditTopic, oMQTT) Then
                If oMQTT.StatusType = StatusTypes.Number OrElse oMQTT.StatusType = StatusTypes.NumberChange OrElse
                    oMQTT.StatusType = StatusTypes.Slider OrElse oMQTT.StatusType = StatusTypes.ColorPicker OrElse
                    oMQTT.StatusType = StatusTypes.RGBW OrElse oMQTT.StatusType = StatusTypes.ColorHSB OrElse
                    oMQTT.StatusType = StatusTypes.ColorXY Then
                    'ignore these types
                    sData.Append("&nbsp;")
                Else
                    'Order list by based upon VSP number padded with zeroes in text sort form.
                    'Otherwise sorted order is highly confusing.
                    Dim dTopicVSP As Dictionary(Of String, VGPItem) = oMQTT.GetVGP
                    Dim dAllVGP As New SortedDictionary(Of String, VGPItem)
                    For Each pair As KeyValuePair(Of String, VGPItem) In dTopicVSP
                        Try
                            ' Left-pads the HS value to four characters so that text ordering
                            ' matches numeric ordering. For example, 7 becomes "0007" and 12
                            ' becomes "0012", so 7 sorts first. Values of five or more digits keep
                            ' only their last four digits, so 12345 becomes "2345".
                            Dim sValue As String = "0000" & pair.Value.HSValue.ToString
                            sValue = sValue.Substring(sValue.Length - 4)
                            ' When two pairs produce the same padded key, only the first is shown.
                            ' The report itself is not changed. Exceptions for a single pair are
                            ' swallowed, and that pair is left out.
                            If Not dAllVGP.ContainsKey(sValue) Then
                                dAllVGP.Add(sValue, pair.Value)
                            End If
                        Catch

                        End Try
                    Next
                    sData.Append("<table><tr>")
                    sData.Append("<td><b>Max number of VSP</b></td><td>")
                    sData.Append(JuiTextBox(MyPageId & "SubVgpMax", oMQTT.VgpMax.ToString, "40", "VSP are collected based upon Payload text.  This can be a large number if the payload does not represent state data.  This setting determines the max number to be rememberred", ""))
                    sData.Append("</tr><tr>")
                    For Each iPair As KeyValuePair(Of String, VGPItem) In dAllVGP
                        ' Each line is shown in the entry syntax
                        ' PayloadText=Number;Control;Status, for example "On=1;On;On". This lets a
                        ' shown line be copied back into the Add/Edit box.
                        sData.Append("<tr><td>&nbsp;</td><td>")
                        sData.Append("<font color='gray'>Payload</font> ")
                        ' Payload-derived text is HTML-encoded so that characters like < or &
                        ' display as text instead of becoming markup.
                        sData.Append(WebUtility.HtmlEncode(iPair.Value.MQTTKey))
                        sData.Append("=")
                        sData.Append(iPair.Value.HSValue.ToString())
                        sData.Append(";")
                        If iPair.Value.HSControl = "" Then
                            'just repeat value if not specified.
                            sData.Append(WebUtility.HtmlEncode(iPair.Value.MQTTKey))
                        Else
                            sData.Append(WebUtility.HtmlEncode(iPair.Value.HSControl))
                        End If
                        sData.Append(";")
                        If iPair.Value.HSStatus = "" Then
                            'just repeat value if not specified
                            sData.Append(WebUtility.HtmlEncode(iPair.Value.MQTTKey))
                        Else
                            sData.Append(WebUtility.HtmlEncode(iPair.Value.HSStatus))
                        End If
                        sData.Append("<font color='gray'> VSP</font>")
                        sData.Append("</td></tr>")
                    Next
                    dAllVGP = Nothing
                    dTopicVSP = Nothing
                    sData.Append("<tr><td><b>Add/Edit</b></td><td>") ' This formats properly if the Add/Edit is the first row.
                    ' The Add/Edit box always starts empty. Existing pairs are shown only in the
                    ' list above, never pre-filled.
                    sData.Append(JuiTextBox(Me.MyPageId & "SubVGP", "", "40", "Value status pairs (VSPs) are the values, controls and statuses visible on the device's Status Graphics tab in the Device Management page of HS. The syntax for entry is PayloadText=Number;Control;Status where PayloadText comes from MQTT Message and Number, Control and Status are what is used in HS.  PayloadText will be used for HS Control and Status unless other text is provided.  Five edit formats are supported.  1: text=number (e.g. On=1) syntax to specify or overwrite a specific entry. 2. text=number;control (e.g. Closed=0;Close). 3. text=number;control;status (e.g. off=0;Close;Closed) 4: text alone (On) to delete it. 5: comma-separated list (e.g. Off,On) to define full VSP list numbered starting at 0.", ""))
                    sData.Append("</td></tr><tr><td>&nbsp;</td><td>")
                    sData.Append(JuiButton(Me.MyPageId & "SubClearVSP", "Clear existing VSP", "Click to clear previousaly defined VSP definitions", ""))
                    'End table if VGP existed.
                    sData.Append("</td></tr></table>")
                End If
            Else
                sData.Append("&nbsp;")
            End If
            Dim sReturnValue As String = sData.ToString
            sData = Nothing
            Return sReturnValue
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex Debug", "SubVGPEntry", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The radio position equals iProperty: 0 stores in the device value, 1 in the device string, 2
    ''' reports status on a null payload. Values outside 0 to 2 overflow iOptions, and the Catch
    ''' returns an empty string after logging.
    ''' </summary>
    Private Function SubStoreEntry(ByVal iProperty As Integer) As String
        Try
            Dim iOptions() As Integer = {0, 1, 2}
            Dim sOptions() As String = {"In HS Device Value", "In HS Device String", "Report Status on null Payload"}
            Return JuiRadio(Me.MyPageId & "SubStorePayload", sOptions, iOptions(iProperty), "Normally only Control/Status Of Text will store payload In DeviceString.  Others In DeviceValue.  This can be overridden For non-Text types With this setting so DeviceValue Is Not updated, but DeviceString will contain the Payload.  For the Case Of null payloads the null value can be stored In the DeviceString Or it can be used To trigger sending current Device Status.", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SubStoreEntry", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Lists the entries of gMQTTBroker, with iSelectedBroker as the selected position. This and
    ''' PubMQTTBrokerEntry differ only in the control id.
    ''' </summary>
    Private Function SubMQTTBrokerEntry(ByVal iSelectedBroker As Integer) As String

        Return JuiRadio(Me.MyPageId & "SubMQTTBroker", gMQTTBroker, iSelectedBroker, "Select the MQTT Broker to be used for this Topic.", "")

    End Function
    Private Function PubMQTTBrokerEntry(ByVal iSelectedBroker As Integer) As String

        Return JuiRadio(Me.MyPageId & "PubMQTTBroker", gMQTTBroker, iSelectedBroker, "Select the MQTT Broker to be used for this Topic.", "")

    End Function
    ''' <summary>
    ''' Matches SubStoreEntry except for the PubStorePayload id, so the publish side posts under its
    ''' own name.
    ''' </summary>
    Private Function PubStoreEntry(ByVal iProperty As Integer) As String
        Try
            Dim iOptions() As Integer = {0, 1, 2}
            Dim sOptions() As String = {"In HS Device Value", "In HS Device String", "Report Status on null Payload"}
            Return JuiRadio(Me.MyPageId & "PubStorePayload", sOptions, iOptions(iProperty), "Normally only Control/Status Of Text will store payload In DeviceString.  Others In DeviceValue.  This can be overridden For non-Text types With this setting so DeviceValue Is Not updated, but DeviceString will contain the Payload.  For the Case Of null payloads the null value can be stored In the DeviceString Or it can be used To trigger sending current Device Status.", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "PubStoreEntry", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' iOptions maps a StatusType number to a radio position, because sOptions is not in numeric
    ''' order. For example, StatusType 3 selects iOptions(3) = 6, which is the "Text" radio, and
    ''' StatusType 11 selects iOptions(11) = 4, "Slider". A StatusType above 15 or below 0 throws,
    ''' and the Catch returns an empty string.
    ''' </summary>
    Private Function SubTypeEntry(ByVal oMQTT As MqttReport, ByVal sPayload As String) As String
        Try
            Dim iPusuedoType As Integer = oMQTT.StatusType
            Dim iOptions() As Integer = {0, 1, 2, 6, 7, 8, 11, 3, 12, 5, 10, 4, 9, 13, 14, 15}
            Dim sOptions() As String = {"Unspecified", "Button", "Number", "NumberChange", "Slider", "CSV", "Text", "List", "RGB", "RGBW", "HSB", "ColorXY", "Sign", "Ramp", "Toggle", "jpg File"}
            Dim sTable As New StringBuilder
            sTable.Append(JuiRadio(Me.MyPageId & "SubType", sOptions, iOptions(iPusuedoType), "Identify how UI control will be shown On HS Device.  Button And List are For VSP mappings that update DeviceValue And show DeviceStatus text.  Number, NumberChange And CSV are For DeviceValue updates.  RGB, HSB And ColorXY are For color wheel that use DeviceValue.  Text Is For DeviceString updates.  Sign Is For data send To messaging sign. Jpg File is to store binary data from Payload into file of type .jpg.", ""))
            'We only want to send this number to the sign where the type is sign
            If iPusuedoType = StatusTypes.Sign Then
                ' The sign reference field is added only for the Sign type, so other types show
                ' just the radio group.
                sTable.Append(SignRef(oMQTT))
            End If
            Return sTable.ToString
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SubTypeEntry " & oMQTT.Source, ex)
            Return ""
        End Try
    End Function
    Private Function SubDisplayPriorityEntry(ByVal oMQTT As MqttReport) As String
        ' Has no Try, so an exception reading the property reaches the caller. The text box is
        ' five characters wide.
        Dim sSettings As String = CStr(hs.GetPropertyByRef(oMQTT.Ref, EProperty.DisplayPriority))
        Return JuiTextBox(Me.MyPageId & "SubDisplayPriority", sSettings, "5", "Display Priority of Feature.  Lower number is higher priority in Tile.", "")
    End Function
    ''' <summary>
    ''' Maps the feature's display type to a radio position: Hidden 0, Important 1, anything else 2.
    ''' A failed property read also gives 2, so the page still renders with Normal selected.
    ''' </summary>
    Private Function SubDisplayTypeEntry(ByVal oMQTT As MqttReport) As String
        Dim DT As Integer
        Try
            Dim Disp As EFeatureDisplayType = CInt(hs.GetPropertyByRef(oMQTT.Ref, EProperty.DisplayType))
            If Disp = EFeatureDisplayType.Hidden Then
                DT = 0
            ElseIf Disp = EFeatureDisplayType.Important Then
                DT = 1
            Else
                DT = 2
            End If
        Catch ex As Exception
            DT = 2
        End Try
        Return JuiRadio(Me.MyPageId & "SubDisplayType", {"Hidden", "Important", "Normal"}, DT, "Display Type of Feature.  Hidden, Important, or Normal", "")
    End Function
    ''' <summary>
    ''' Produces one checkbox per misc flag. Each box is checked when iMisc has that flag's bits
    ''' set. Its id is MyPageId plus the flag text, for example MyPageId &amp; "STATUS_ONLY".
    ''' iOptionsText and iOptions must stay the same length and order, because index i labels and
    ''' tests the same flag.
    ''' </summary>
    Private Function SubMiscEntry(ByVal iMisc As UInt32) As String
        Try
            Dim sData As String

            Dim iOptionsText() As String = {"NO_STATUS_DISPLAY", "NO_GRAPHICS_DISPLAY", "AUTO_VOICE_COMMAND", "SET_DOES_NOT_CHANGE_LAST_CHANGE",
                                 "SHOW_VALUES", "STATUS_ONLY", "IS_LIGHT", "IS_DIMMABLE"}
            Dim iOptions() As String = {EMiscFlag.NoStatusDisplay, EMiscFlag.NoGraphicsDisplay, EMiscFlag.AutoVoiceCommand, EMiscFlag.SetDoesNotChangeLastChange,
                EMiscFlag.ShowValues, EMiscFlag.StatusOnly, EMiscFlag.IsLight, EMiscFlag.IsDimmable}
            Dim sTable As New StringBuilder
            For i = 0 To iOptions.Length - 1
                sTable.Append(JuiCheckbox(Me.MyPageId & iOptionsText(i), iOptionsText(i), (iMisc And iOptions(i)) <> 0, "Check To Set MISC Property " & iOptionsText(i), ""))
            Next i
            sData = sTable.ToString
            sTable = Nothing
            Return sData
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SubMiscEntry " & iMisc.ToString(), ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' bPluginDevice only picks the control id, SubParent or PubParent. The shown text is
    ''' sParentRef unchanged.
    ''' </summary>
    Private Function SubParentEntry(ByVal sParentRef As String, ByVal bPluginDevice As Boolean) As String
        Try
            Dim sName As String
            If bPluginDevice Then
                sName = "SubParent"
            Else
                sName = "PubParent"
            End If
            Return JuiTextBox(Me.MyPageId & sName, sParentRef, "5", "Enter grouping parent or comma-separated child references, negative value To create New parent device, Or blank to remove from grouping.", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SubParentEntry", ex)
            Return ""
        End Try
    End Function
    Private Function SubPayloadEntry(ByVal sTemplate As String) As String
        Try

            ' The template is shown as-is in a 65-character box. Substitution happens elsewhere.
            Return JuiTextBox(Me.MyPageId & "SubPayload", sTemplate, "65", "$$label:, $$status:, $$control, $$vsp: (default if blank) for text and $$value: for number are typical for CAPI, view Publish Topic & Payload for other substitutions", "")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SubPayloadEntry " & sTemplate, ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The numeric value of gDefaultLocationOption is the selected radio position. When it equals
    ''' Default, floor and room text boxes are added under the radio inside a table. Otherwise only
    ''' the radio is emitted, and its second label reads "Use Default Loc2 &amp; Loc".
    ''' </summary>
    Private Function SubLocationOptionEntry() As String
        Dim sOpt As New StringBuilder
        If gDefaultLocationOption = eDefaultLocationOption.Default Then
            sOpt.Append("<table><tr><td colspan = '2'>")
            sOpt.Append(JuiRadio(Me.MyPageId & "DefaultLocationOption", {"Use Loc2 (Floor) & Loc (Room) based upon MQTT Topic", "Use Loc2 & Loc"}, gDefaultLocationOption, "If default is selected then all new associations will be placed in the same HS Loc2 (Floor) and Loc (Room), otherwise the location will be based upon the MQTT Topic.", ""))
            sOpt.Append("</td></tr>")
            sOpt.Append("<tr><td colspan = '1'>")
            sOpt.Append("Loc2<br>(Floor)</td><td colspan = '1'>")
            sOpt.Append(JuiTextBox(Me.MyPageId & "DefaultFloor", gDefaultFloor, "60", "Loc2 (Floor) name where all new Associations will be placed", ""))
            sOpt.Append("</td></tr><tr><td colspan = '1'>")
            sOpt.Append("Loc<br>(Room)</td><td colspan = '1'>")
            sOpt.Append(JuiTextBox(Me.MyPageId & "DefaultRoom", gDefaultRoom, "60", "Loc (Room) name where all new Associations will be placed", ""))
            sOpt.Append("</td>")
            sOpt.Append("</tr></table>")
        Else
            sOpt.Append(JuiRadio(Me.MyPageId & "DefaultLocationOption", {"Use Loc2 (Floor) & Loc (Room) based upon MQTT Topic", "Use Default Loc2 & Loc"}, gDefaultLocationOption, "If default is selected then all new associations will be placed in the same HS Loc2 (Floor) and Loc (Room), otherwise the location will be based upon the MQTT Topic.", ""))
        End If
        Dim sOpts As String = sOpt.ToString
        sOpt = Nothing
        Return sOpts
    End Function
    Private Function SubNameOptionEntry() As String

        ' gDefaultNameOption selects the radio: position 0 uses the last topic segment and
        ' position 1 uses the full topic.
        Return JuiRadio(Me.MyPageId & "DefaultNameOption", {"Use last segment of Topic", "Use full Topic"}, gDefaultNameOption, "Devices are created based upon the topic.  The initial name created can be a short name of only the last segment of the topic or it can be the full topic.", "")
    End Function
    Private Function SubMiscOptionEntry() As String

        ' gDefaultMiscOption selects the radio: position 0 updates Last Change only on value
        ' change, and position 1 always updates it.
        Return JuiRadio(Me.MyPageId & "DefaultMiscOption", {"Only update Last Time when value changes", "Always update Last Time"}, gDefaultMiscOption, "Selection affects the update of the Last Change property.  Options are to always change it when any value Is written to a device Or to only change it if the written value changes.", "")
    End Function
    ''' <summary>
    ''' Follows the same pattern as SubLocationOptionEntry. The parent ref text box appears only
    ''' when gDefaultParentOption equals Default. Otherwise the radio group is returned alone.
    ''' </summary>
    Private Function SubParentOptionEntry() As String
        Dim sOpt As New StringBuilder
        If gDefaultParentOption = eDefaultParentOption.Default Then
            sOpt.Append("<table><tr><td colspan = '2'>")
            sOpt.Append(JuiRadio(Me.MyPageId & "DefaultParentOption", {"Create HS parent device based upon MQTT Topic", "Use existing MQTT parent device"}, gDefaultParentOption, "If default is selected then parent HS device will be based upon the MQTT topic hiearchy, otherwise the newly created feature will be the child of the specified device reference number.", ""))
            sOpt.Append("</td>")
            sOpt.Append("<tr><td>")
            sOpt.Append("Device Ref Number</td><td>")
            sOpt.Append(JuiTextBox(Me.MyPageId & "DefaultParent", gDefaultParent.ToString, "60", "Device reference number that will be parent device of newly created feature", ""))
            sOpt.Append("</td>")
            sOpt.Append("</tr></table>")
        Else
            sOpt.Append(JuiRadio(Me.MyPageId & "DefaultParentOption", {"Create HS parent device based upon MQTT Topic", "Use existing MQTT parent device"}, gDefaultParentOption, "If default is selected then parent HS device will be based upon the MQTT topic hiearchy, otherwise the newly created feature will be the child of the specified device reference number.", ""))
        End If
        Dim sOpts As String = sOpt.ToString
        sOpt = Nothing
        Return sOpts
    End Function
    ''' <summary>
    ''' Builds floor and room dropdowns, each with a blank first entry at index 0, followed by a
    ''' name text box. The selection is found by exact match of the stored name against the full
    ''' list entry, while the dropdown shows the condensed form. For example, FloorList {"Main",
    ''' "Upstairs"} with sFloor "Upstairs" gives {"", "Main", "Upstairs"} with position 2 selected.
    ''' No match leaves the blank entry selected.
    ''' </summary>
    Private Function SubLocationEntry(ByVal sFloor As String, ByVal sRoom As String, ByVal sName As String) As String
        Dim sData As New StringBuilder
        Dim arrLen As Integer = 1
        sData.Append("<table><tr><td>")
        sData.Append("Loc2<br>(Floor)</td><td>")
        ' The declared upper bound is FloorList.Count, so the array has Count + 1 slots. Slot 0 is
        ' the blank entry.
        Dim sFloors(FloorList.Count) As String
        sFloors(0) = ""

        Dim iFloorSelected As Integer = 0
        For Each sFoundFloor As String In FloorList
            Dim sCFloor As String = Condensed(sFoundFloor)
            sFloors(arrLen) = sCFloor
            If sFloor = sFoundFloor Then iFloorSelected = arrLen
            arrLen += 1
        Next
        Dim iRoomSelected As Integer = 0
        ' Rooms use the same layout: slot 0 blank and list entries from slot 1.
        Dim sRooms(RoomList.Count) As String
        sRooms(0) = ""
        arrLen = 1
        For Each sFoundRoom As String In RoomList
            Dim sCRoom As String = Condensed(sFoundRoom)
            sRooms(arrLen) = sCRoom
            If sRoom = sFoundRoom Then iRoomSelected = arrLen
            arrLen += 1
        Next
        sData.Append(JuiDropdown(Me.MyPageId & "SubFloor", sFloors, iFloorSelected, "Select Loc2 (Floor) where this HS Device is placed.", ""))
        sData.Append("</td></tr><tr><td>")
        sData.Append("Loc<br>(Room)</td><td>")
        sData.Append(JuiDropdown(Me.MyPageId & "SubRoom", sRooms, iRoomSelected, "Select Loc (Room) where this HS Device is placed.", ""))
        sData.Append("</td></tr><tr><td>")
        sData.Append("Name</td><td>")
        sData.Append(JuiTextBox(Me.MyPageId & "SubName", sName, CStr(80), "Enter the name to be used for the HS device.", ""))
        sData.Append("</td></tr></table>")
        Dim sResult = sData.ToString
        sData = Nothing
        Return sResult
    End Function
    ''' <summary>
    ''' Shortens names longer than 50 characters to their first 24 characters, then "..", then their
    ''' last 25 characters, for a total of 51. For example, a 60-character name keeps characters 0
    ''' to 23 and 35 to 59. Names of 50 or fewer characters are returned unchanged. Long names that
    ''' share a start and an end can display identically, but the dropdown still selects by
    ''' position.
    ''' </summary>
    Private Function Condensed(ByVal sName As String) As String
        If sName.Length > 50 Then
            Dim iSegmentEnd As Integer = 25
            Return sName.Substring(0, iSegmentEnd - 1) & ".." & sName.Substring(sName.Length - iSegmentEnd)
        End If
        Return sName
    End Function

End Class
