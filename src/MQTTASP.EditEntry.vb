' Builds the HTML edit form for one MQTT mapping and appends it to a caller's StringBuilder.
' AddEditEntry first picks the MqttReport to show. It takes it from the optional argument or, in
' popup mode, looks it up in the shared send and receive dictionaries using the selection held in
' sEditSelect. It then writes a top table of reference, topic and delete controls, followed by one
' of two lower forms: a publish form for a non-plugin HomeSeer device when iSourceDevice is 0, or
' a subscribe form otherwise. Each control's markup comes from a helper function and sits in a div
' with a fixed id. Page state is read from fields such as bEditPopup, sEditSelect, iEditRef and
' sEditTopic, and sEditTopic is also written here.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports Newtonsoft.Json
Imports HomeSeerAPI
Imports Newtonsoft.Json.Linq
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.Jui.Views


Partial Friend Class MQTTASP
#Region "WebPage"
    ''' <summary>
    ''' All markup goes into fs and nothing is returned. When oMQTTIn is given, it replaces the
    ''' default report and its PluginDevice sets iSourceDevice, but in popup mode the lookups below
    ''' can replace both. sb is a scratch buffer shared by every cell, so each block must Clear it,
    ''' append the div and helper output, then pass sb.ToString to FormatCell in that order, or one
    ''' cell's markup leaks into the next.
    ''' </summary>
    Private Sub AddEditEntry(ByVal fs As StringBuilder, Optional oMQTTIn As MqttReport = Nothing)
        Dim sb As New StringBuilder
        ' Holds the selection only when it is numeric, that is, when it names a device reference
        ' rather than a topic.
        Dim sEditNum As String = "" 'data value for text box
        Dim sDevice As String = "" 'data value for text box
        ' Numeric form of the selection, used as the key into the reference-keyed dictionaries; -1
        ' until a numeric selection is parsed.
        Dim lDevice As Integer = -1
        ' Chooses the lower form: 0 draws the non-plugin publish form, any other value draws the
        ' subscribe form. It starts at 1, so a call with no argument and no send match shows the
        ' subscribe form.
        Dim iSourceDevice As Integer = 1

        Dim sRef As String = "" 'data value for text box
        ' Init on a fresh report supplies the defaults that are drawn when no stored entry is
        ' found; the branches below may replace this reference entirely.
        Dim _EditPluginReport As New MqttReport
        _EditPluginReport.Init()

        Dim Broker = ""
        If oMQTTIn IsNot Nothing Then
            _EditPluginReport = oMQTTIn
            iSourceDevice = oMQTTIn.PluginDevice
        End If

        ' A Ref of -1 marks a report with no HomeSeer reference, so sRef stays empty and the
        ' reference cell renders blank.
        If _EditPluginReport.Ref <> -1 Then sRef = _EditPluginReport.Ref.ToString

        Try
        With fs

            ' In popup mode sEditSelect holds what was picked: a numeric value is treated as a
            ' device reference, anything else as a subscribe topic.
            If bEditPopup Then
                If IsNumeric(sEditSelect) Then  'edit existing
                    sEditNum = sEditSelect
                    lDevice = CInt(sEditSelect)
                    ' Send entries are keyed by reference and are drawn with the publish form.
                    ' sDevice takes the entry's Source, so a publish entry that also subscribes
                    ' still shows its topic in the topic cell.
                    If MQTTSendDictionary.TryGetValue(lDevice, _EditPluginReport) Then
                        iSourceDevice = 0
                        sDevice = MQTTSendDictionary.Item(lDevice).Source
                        sRef = sEditNum
                    ElseIf MQTTReceiveRefDictionary.ContainsKey(lDevice) Then
                        sRef = sEditNum
                        Dim Found = MQTTReceiveDictionary.TryGetValue(MQTTReceiveRefDictionary(lDevice)(0), _EditPluginReport)
                        If Found Then
                            ' A stored PluginDevice of 0 is raised to 1 on the report found here.
                            ' iSourceDevice is not touched in this branch, so these entries keep
                            ' the subscribe form unless oMQTTIn set it otherwise.
                            If _EditPluginReport.PluginDevice = 0 Then _EditPluginReport.PluginDevice = 1
                        End If
                    End If
                Else 'new entry
                    ' A non-numeric selection is a topic. sDevice keeps it for the topic cell and
                    ' for the clone check further down.
                    sDevice = sEditSelect
                    _EditPluginReport = New MqttReport
                    ' The topic is tried first as a subscription key. Send entries are scanned
                    ' only when that lookup fails.
                    If Not MQTTReceiveDictionary.TryGetValue(sDevice, _EditPluginReport) Then
                        Try

                            ' Linear scan of every send entry. The first one whose Source equals
                            ' the topic wins and switches the page to the publish form. Any
                            ' exception during the scan is dropped by the empty Catch, leaving the
                            ' report as it stood.
                            For Each _MReport In MQTTSendDictionary.Values
                                If _MReport.Source = sEditSelect Then
                                    _EditPluginReport = _MReport
                                    iSourceDevice = 0
                                    Exit For
                                End If
                            Next
                        Catch ex As Exception

                        End Try

                    Else
                        ' Copies the subscription's reference into sRef so the reference cell is
                        ' filled; a Ref of -1 leaves it empty.
                        If _EditPluginReport.Ref <> -1 Then sRef = _EditPluginReport.Ref.ToString
                    End If
                End If
                ' Opens the outer table: 700 wide and centred in the popup, 1200 wide and
                ' left-aligned inline. It stays open until the final cell and table are closed at
                ' the end of the method.
                .Append("<p><table width='700' align='center' frame='void'><tr>")
            Else
                .Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            End If
            ' The first outer cell holds the top table. Later sections end this cell and open a
            ' new row and cell inside the same outer table.
            .Append("<td>")


            .Append("<p><table width='700' align='center' frame='void'><tr>")
            ' The header sits alone in its row above the three control cells: reference, topic and
            ' delete.
            .Append(FormatCell("Start with Either Existing Device Ref or Subscribe Topic", "Class=""tableheader"" ", "3", "Center"))
            .Append("</tr>")

            .Append("<tr>")

            ' Every control below follows this pattern: a div with a fixed id wrapping the
            ' helper's markup, then that block placed in a cell by FormatCell.
            sb.Append("<div id='" & "ManRefEntry" & "'>")
            sb.Append(ManRefEntry(sRef))
            sb.Append("</div>")
            .Append(FormatCell(sb.ToString, "Class=""tableroweven"" ", "1", "Left"))

            sb.Clear()
            sb.Append("<div id='" & "ManSourceEntry" & "'>")
            sb.Append(ManSourceEntry(sDevice))
            sb.Append("</div>")
            .Append(FormatCell(sb.ToString, "Class=""tableroweven"" ", "1", "Left"))

            sb.Clear()
            sb.Append("<div id='" & "DeleteManButtonDiv" & "'>")
            ' DeleteButtonEntry receives the whole report, which may still be the Init default
            ' when no lookup matched.
            sb.Append(DeleteButtonEntry(_EditPluginReport))
            sb.Append("</div>")

            .Append(FormatCell(sb.ToString, "Class=""tableroweven"" ", "1", "Left"))

            ' The association-change row needs both page fields set: a reference under edit
            ' (iEditRef not -1) and a topic under edit (sEditTopic not empty). It depends on these
            ' fields, not on the report being drawn.
            If iEditRef <> -1 Then
                If sEditTopic <> "" Then
                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("Change association between HS Device Reference and MQTT Subscribe Topic", "Class=""tablerowodd"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "ChangeEntry" & "'>")
                    sb.Append(ChangeEntry())
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tableroweven"" ", "2", "Left"))
                End If

            End If
            .Append("</tr>")
            .Append("<tr>")

            ' Cloning is offered only for a topic that exists as a subscription whose PluginDevice
            ' is exactly 1. Publish entries and unknown topics leave this row empty.
            If sDevice <> "" Then
                If MQTTReceiveDictionary.ContainsKey(sDevice) Then
                    If MQTTReceiveDictionary(sDevice).PluginDevice = 1 Then
                        .Append(FormatCell("Clone properties to match another existing Device", "Class=""tablerowodd"" ", "2", "Left"))
                        .Append(FormatCell(CloneEntry(), "Class=""tablerowodd"" ", "1", "Left"))

                    End If
                End If
            End If
            .Append("</tr>")


            ' Closes the top table while the outer cell is still open.
            .Append("</table>")


            ' AndAlso binds tighter than OrElse, so the lower form is drawn when sRef has text, or
            ' when a report exists and its Source is non-empty. With neither, only the top table
            ' appears.
            If sRef <> "" OrElse _EditPluginReport IsNot Nothing AndAlso _EditPluginReport.Source <> "" Then
                .Append("</td></tr><tr><td>")
                ' iSourceDevice 0 selects the publish form for a non-plugin HomeSeer device; every
                ' other value falls to the subscribe form in the Else branch.
                If iSourceDevice = 0 Then
                    Dim sTitle As String
                    ' _cs alternates the row style with (_cs + 1) Mod 2, giving 0, 1, 0, 1. Each
                    ' style array it indexes must therefore have at least two entries.
                    Dim _cs As Integer = 0
                    Dim arrVertStyle() As String
                    Dim arrVertStyle2() As String
                    ' A non-empty Source on a publish entry means it also subscribes. The title
                    ' says so, and both arrays become arrHistoryStyle. Without a Source, only the
                    ' subscribe-topic row takes arrPluginStyle through arrVertStyle2, while every
                    ' other row uses arrNonPluginStyle.
                    If _EditPluginReport.Source <> "" Then
                        sTitle = "Edit of Non-Plugin HS Device to Subscribe (Inbound) and Publish (Outbound) on Event Change"
                        arrVertStyle = arrHistoryStyle
                        arrVertStyle2 = arrHistoryStyle
                    Else
                        sTitle = "Edit of Non-Plugin HS Device to Publish (Outbound) on Event Change"
                        arrVertStyle = arrNonPluginStyle
                        arrVertStyle2 = arrPluginStyle
                    End If

                    .Append("<p><table width='700' align='center' frame='void'><tr>")
                    .Append(FormatCell(sTitle, "Class=""tableheader"" ", "2", "Center"))
                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("Existing HS<br>Reference", arrVertStyle(_cs), "1", "Left"))

                    sb.Clear()
                    sb.Append("<div id='" & "PubRefEntry" & "'>")
                    ' With no reference under edit (iEditRef is -1) the reference is an editable
                    ' entry. Otherwise sRef is printed as plain text and cannot be changed here.
                    If iEditRef = -1 Then
                        sb.Append(PubRefEntry(sRef))
                    Else
                        sb.Append(sRef)
                    End If
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))

                    ' The feature priority and display type rows appear only when hs.IsRefDevice
                    ' returns False for the report's reference.
                    If Not hs.IsRefDevice(_EditPluginReport.Ref) Then

                        _cs = (_cs + 1) Mod 2
                        .Append("</tr>")
                        .Append("<tr>")
                        .Append(FormatCell("Feature Display<br>Priority", arrVertStyle(_cs), "1", "Left"))

                        sb.Clear()
                        sb.Append("<div id='" & "SubDisplayPriorityDiv" & "'>")
                        sb.Append(SubDisplayPriorityEntry(_EditPluginReport))
                        sb.Append("</div>")
                        .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))
                        _cs = (_cs + 1) Mod 2
                        .Append("</tr>")
                        .Append("<tr>")
                        .Append(FormatCell("Feature Display<br>Type", arrVertStyle(_cs), "1", "Left"))
                        ' Unlike its neighbours, the display type control is not wrapped in a div.
                        .Append(FormatCell(SubDisplayTypeEntry(_EditPluginReport), arrVertStyle(_cs), "1", "Left"))

                    End If

                    ' GroupingRow returns markup that is appended between rows as is. _cs is not
                    ' advanced for it, so the next row repeats the current style index.
                    .Append(GroupingRow(_EditPluginReport))


                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("Owning Interface", arrVertStyle(_cs), "1", "Left"))

                    sb.Clear()
                    sb.Append("<div id='" & "PubInterfaceEntry" & "'>")
                    ' The owning interface is read live from HomeSeer by reference and converted
                    ' with CStr; it is not stored in the report.
                    sb.Append(PubInterfaceEntry(CStr(hs.GetPropertyByRef(_EditPluginReport.Ref, EProperty.Interface))))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))

                    _cs = (_cs + 1) Mod 2
                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("HS Event<br>Trigger", arrVertStyle(_cs), "1", "Left"))

                    sb.Clear()
                    sb.Append("<div id='" & "PubChangeEntry" & "'>")
                    sb.Append(PubChangeEntry(_EditPluginReport))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))

                    ' The broker selector is drawn only when oMQTTClient holds more than one
                    ' client. With a single client there is no broker row, and the report's Broker
                    ' value is not shown.
                    If oMQTTClient.Length > 1 Then
                        _cs = (_cs + 1) Mod 2
                        .Append("</tr>")
                        .Append("<tr>")

                        .Append(FormatCell("MQTT Publish<br>Broker", arrVertStyle(_cs), "1", "Left"))
                        sb.Clear()
                        sb.Append("<div id='" & "PubBrokerEntry" & "'>")
                        sb.Append(PubMQTTBrokerEntry(_EditPluginReport.Broker))
                        sb.Append("</div>")
                        .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))
                    End If

                    _cs = (_cs + 1) Mod 2
                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("MQTT Publish<br>(status) Topic", arrVertStyle(_cs), "1", "Left"))

                    sb.Clear()
                    sb.Append("<div id='" & "PubTopicEntry" & "'>")
                    ' The publish topic, template, status type, URI flag, QOS, retain and tag rows
                    ' below all read straight from the report's fields. Each advances _cs once.
                    sb.Append(PubTopicEntry(_EditPluginReport.Topic))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))

                    _cs = (_cs + 1) Mod 2
                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("MQTT Publish<br>Payload Template", arrVertStyle(_cs), "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "PubTemplateEntry" & "'>")
                    sb.Append(PubTemplateEntry(_EditPluginReport.Template))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))


                    _cs = (_cs + 1) Mod 2
                    .Append("</tr>")
                    .Append("<tr>")

                    .Append(FormatCell("MQTT Publish<br>To Sign", arrVertStyle(_cs), "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "PubStatusTypeEntry" & "'>")
                    sb.Append(PubStatusTypeEntry(_EditPluginReport))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))


                    _cs = (_cs + 1) Mod 2
                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("URI Encode<br>Payload", arrVertStyle(_cs), "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "PubURIEntry" & "'>")
                    sb.Append(PubURIEntry(_EditPluginReport.URIEncode))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))

                    _cs = (_cs + 1) Mod 2
                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("MQTT Publish<br>QOS", arrVertStyle(_cs), "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "PubQOSEntry" & "'>")
                    sb.Append(PubQOSEntry(_EditPluginReport.QOS))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))


                    _cs = (_cs + 1) Mod 2
                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("MQTT Publish<br>Retain", arrVertStyle(_cs), "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "PubRetainEntry" & "'>")
                    sb.Append(PubRetainEntry(_EditPluginReport.Retain))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))

                    .Append("</tr>")
                    .Append("<tr>")

                    ' Here _cs is advanced after the row is opened. The order does not matter,
                    ' because the style is only read by the FormatCell calls that follow.
                    _cs = (_cs + 1) Mod 2

                    .Append(FormatCell("Tag Field", arrVertStyle(_cs), "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "PubTagEntry" & "'>")
                    sb.Append(PubTagEntry(_EditPluginReport.Tag))
                    sb.Append("</div>")

                    .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))


                    .Append("</tr>")
                    .Append("<tr>")

                    _cs = (_cs + 1) Mod 2

                    ' The subscribe-topic row is the only row in this form styled from
                    ' arrVertStyle2.
                    .Append(FormatCell("MQTT Subscribe<br>(control) Topic", arrVertStyle2(_cs), "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "PubSubEntry" & "'>")
                    sb.Append(PubSubEntry(_EditPluginReport.Source))
                    sb.Append("</div>")

                    .Append(FormatCell(sb.ToString, arrVertStyle2(_cs), "1", "Left"))



                    ' The RegEx, expression, store and energy rows exist only for publish entries
                    ' that also subscribe. Regex must hold at least three strings, read by index
                    ' 0, 1 and 2 as match pattern, replace pattern and operation.
                    If _EditPluginReport.Source <> "" Then
                        Dim _asReg() As String = _EditPluginReport.Regex

                        .Append("</tr>")
                        .Append("<tr>")
                        _cs = (_cs + 1) Mod 2

                        .Append(FormatCell("Payload RegEx<br>Match Pattern", arrVertStyle(_cs), "1", "Left"))
                        sb.Clear()
                        sb.Append("<div id='" & "PubPatternEntry" & "'>")
                        sb.Append(PubPatternEntry(_asReg(0)))
                        sb.Append("</div>")

                        .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))

                        .Append("</tr>")
                        .Append("<tr>")
                        _cs = (_cs + 1) Mod 2

                        .Append(FormatCell("Payload RegEx<br>Replace Pattern", arrVertStyle(_cs), "1", "Left"))
                        sb.Clear()
                        sb.Append("<div id='" & "PubReplaceEntry" & "'>")
                        sb.Append(PubReplaceEntry(_asReg(1)))
                        sb.Append("</div>")

                        .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))

                        .Append("</tr>")
                        .Append("<tr>")
                        _cs = (_cs + 1) Mod 2

                        .Append(FormatCell("Payload RegEx<br>Operation", arrVertStyle(_cs), "1", "Left"))
                        sb.Clear()
                        sb.Append("<div id='" & "PubExtractEntry" & "'>")
                        sb.Append(PubExtractEntry(_asReg(2)))
                        sb.Append("</div>")

                        .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))


                        Dim _asXF = _EditPluginReport.Transform

                        .Append("</tr>")
                        .Append("<tr>")
                        _cs = (_cs + 1) Mod 2
                        .Append(FormatCell("Expression", arrVertStyle(_cs), "1", "Left"))
                        sb.Clear()
                        sb.Append("<div id='" & "PubExpressionEntry" & "'>")
                        ' Only Expression is taken from Transform here; the filter, rate and
                        ' accumulator settings appear only on the subscribe form.
                        sb.Append(PubExpressionEntry(_EditPluginReport.Transform.Expression))
                        sb.Append("</div>")
                        .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))


                        .Append("</tr>")
                        .Append("<tr>")
                        _cs = (_cs + 1) Mod 2
                        .Append(FormatCell("Store Payload", arrVertStyle(_cs), "1", "Left"))
                        sb.Clear()
                        sb.Append("<div id='" & "PubStorePayload" & "'>")
                        sb.Append(PubStoreEntry(_EditPluginReport.StorePayload))
                        sb.Append("</div>")
                        .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))

                        .Append("</tr>")
                        .Append("<tr>")
                        _cs = (_cs + 1) Mod 2
                        .Append(FormatCell("HS Energy Database", arrVertStyle(_cs), "1", "Left"))
                        sb.Clear()
                        sb.Append("<div id='" & "PubEnergy" & "'>")
                        sb.Append(PubEnergyEntry(_EditPluginReport.Energy))
                        sb.Append("</div>")
                        .Append(FormatCell(sb.ToString, arrVertStyle(_cs), "1", "Left"))
                    End If
                    ' Closes the publish table, then ends the outer cell and opens a new row and
                    ' cell for the closing tags at the end of the method.
                    .Append("</tr></table>")

                    .Append("</td></tr><tr><td>")

                Else
                    'start query on topic subscription

                    .Append("<p><table width='700' align='center' frame='void'><tr>")
                    ' Subscribe form. Its rows use the fixed classes tablerowUplugineven and
                    ' tablerowUpluginodd instead of the style arrays and the _cs counter.
                    .Append(FormatCell("Edit Setup Or Edit Of Subscription (Inbound) To a MQTT Topic", "Class=""tableheader"" ", "2", "Center"))
                    .Append("</tr>")
                    ' add entries
                    .Append("<tr>")

                    .Append(FormatCell("MQTT Subscribe Topic", "Class=""tablerowUplugineven"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubSourceEntry" & "'>")
                    sb.Append(SubSourceEntry(_EditPluginReport.Source))
                    sb.Append("</div>")

                    .Append(FormatCell(sb.ToString, "Class=""tablerowUplugineven"" ", "1", "Left"))

                    ' Uses the same three-slot Regex layout as the publish form: match, replace
                    ' and operation at indexes 0 to 2.
                    Dim _asReg() As String = _EditPluginReport.Regex

                    .Append("</tr>")
                    .Append("<tr>")


                    .Append(FormatCell("Payload RegEx<br>Match Pattern", "Class=""tablerowUpluginodd"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubPatternEntry" & "'>")
                    sb.Append(SubPatternEntry(_asReg(0)))
                    sb.Append("</div>")

                    .Append(FormatCell(sb.ToString, "Class=""tablerowUpluginodd"" ", "1", "Left"))

                    .Append("</tr>")
                    .Append("<tr>")


                    .Append(FormatCell("Payload RegEx<br>Replace Pattern", "Class=""tablerowUplugineven"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubReplaceEntry" & "'>")
                    sb.Append(SubReplaceEntry(_asReg(1)))
                    sb.Append("</div>")

                    .Append(FormatCell(sb.ToString, "Class=""tablerowUplugineven"" ", "1", "Left"))

                    .Append("</tr>")
                    .Append("<tr>")


                    .Append(FormatCell("Payload RegEx<br>Operation", "Class=""tablerowUpluginodd"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubExtractEntry" & "'>")
                    sb.Append(SubExtractEntry(_asReg(2)))
                    sb.Append("</div>")

                    .Append(FormatCell(sb.ToString, "Class=""tablerowUpluginodd"" ", "1", "Left"))


                    ' The subsample row is skipped when the page field sEditTopic contains a
                    ' colon. The test reads that field, not the report's Source, so it reflects
                    ' whatever sEditTopic held when rendering began.
                    If Not sEditTopic.Contains(":") Then
                        .Append("</tr>")
                        .Append("<tr>")
                        .Append(FormatCell("Subsample<br>Min Secs", "Class=""tablerowUplugineven"" ", "1", "Left"))
                        sb.Clear()
                        sb.Append("<div id='" & "SubMinSecsEntry" & "'>")

                        ' MinSecs is converted to text for the entry helper.
                        sb.Append(SubMinSecsEntry(_EditPluginReport.MinSecs.ToString))
                        sb.Append("</div>")
                        .Append(FormatCell(sb.ToString, "Class=""tablerowUplugineven"" ", "1", "Left"))
                    End If


                    Dim _asXF = _EditPluginReport.Transform


                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("Low Pass<br>Filter", "Class=""tablerowUplugineven"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubLowPassEntry" & "'>")
                    sb.Append(SubLowPassEntry(_asXF.FilterSensitivity.ToString))
                    sb.Append("</div>")

                    .Append(FormatCell(sb.ToString, "Class=""tablerowUplugineven"" ", "1", "Left"))

                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("Expression", "Class=""tablerowUpluginodd"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubExpressionEntry" & "'>")
                    sb.Append(SubExpressionEntry(_asXF.Expression))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUpluginodd"" ", "1", "Left"))


                    .Append("</tr>")
                    .Append("<tr>")

                    .Append(FormatCell("Add Extra or<br>Rate Device", "Class=""tablerowUplugineven"" ", "1", "Left"))

                    sb.Clear()
                    sb.Append("<div id='" & "SubRateEntry" & "'>")
                    ' Rate device, sensitivity and interval are passed as text. The interval goes
                    ' through CInt first, so a fractional value is rounded to an integer, with
                    ' halves going to the even neighbour; 2.5 would show as 2.
                    sb.Append(SubRateEntry(_asXF.RateDevice.ToString, _asXF.RateSensitivity.ToString, CInt(_asXF.RateInterval).ToString))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUplugineven"" ", "1", "Left"))

                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("Add Accum<br>Device", "Class=""tablerowUpluginodd"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubAccumEntry" & "'>")
                    ' The accumulator device and its reset setting are also passed as text.
                    sb.Append(SubAccumEntry(_asXF.AccumDevice.ToString, _asXF.AccumReset.ToString))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUpluginodd"" ", "1", "Left"))
                    _asXF = Nothing

                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("Store<br>Payload", "Class=""tablerowUplugineven"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubStorePayload" & "'>")
                    sb.Append(SubStoreEntry(_EditPluginReport.StorePayload))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUplugineven"" ", "1", "Left"))
                    .Append("</tr>")
                    .Append("<tr>")
                    ' A header row separating the subscription settings above from the settings of
                    ' the plugin device created for the topic.
                    .Append(FormatCell("Settings for Plugin Device", "Class=""tableheader"" ", "2", "Left"))

                    ' Same more-than-one-client rule as in the publish form. Here the broker
                    ' selector is appended without a wrapping div.
                    If oMQTTClient.Length > 1 Then
                        .Append("</tr>")
                        .Append("<tr>")
                        .Append(FormatCell("MQTT Broker", "Class=""tablerowUplugineven"" ", "1", "Left"))
                        sb.Clear()
                        sb.Append(SubMQTTBrokerEntry(_EditPluginReport.Broker))
                        .Append(FormatCell(sb.ToString, "Class=""tablerowUplugineven"" ", "1", "Left"))
                    End If

                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("HS Device<br>Publish Topic", "Class=""tablerowUpluginodd"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubTopicEntry" & "'>")
                    sb.Append(SubTopicEntry(_EditPluginReport.Topic))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUpluginodd"" ", "1", "Left"))


                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("HS Device<br>Control/Status<br>UI", "Class=""tablerowUplugineven"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubTypeEntry" & "'>")
                    ' SubTypeEntry receives both the whole report and its Payload separately.
                    sb.Append(SubTypeEntry(_EditPluginReport, _EditPluginReport.Payload))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUplugineven"" ", "1", "Left"))

                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("HS Device<br>API Type<br>and SubType", "Class=""tablerowUpluginodd"" ", "1", "Left"))

                    sb.Clear()
                    sb.Append("<div id='" & "SubDeviceAPI" & "'>")
                    ' The API type and subtype entry is built from the reference alone.
                    sb.Append(SubDeviceTypeAPIEntry(_EditPluginReport.Ref))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUpluginodd"" ", "1", "Left"))
                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("HS Device Location", "Class=""tablerowUplugineven"" ", "2", "Left"))
                    .Append("</tr>")
                    .Append("<tr>")
                    sb.Clear()
                    sb.Append("<div id='" & "SubLocation" & "'>")
                    ' All three location values are read live from HomeSeer by reference:
                    ' Location, Location2, and the Relationship property as the third value.
                    Dim sLocation1 As String = CStr(hs.GetPropertyByRef(_EditPluginReport.Ref, EProperty.Location))
                    Dim sLocation2 As String = CStr(hs.GetPropertyByRef(_EditPluginReport.Ref, EProperty.Location2))
                    Dim sLocation3 As String = CStr(hs.GetPropertyByRef(_EditPluginReport.Ref, EProperty.Relationship))
                    sb.Append(SubLocationEntry(sLocation1, sLocation2, sLocation3))

                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUplugineven"" ", "2", "Left"))

                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("HS Device<br>VSP List", "Class=""tablerowUpluginodd"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubVGPEntry" & "'>")
                    ' The shared field sEditTopic is overwritten with the report's Source before
                    ' SubVGPEntry, which takes no arguments. The field keeps this value after the
                    ' method returns, so later checks of sEditTopic, such as the association row
                    ' and the colon test, see it.
                    sEditTopic = _EditPluginReport.Source
                    sb.Append(SubVGPEntry())
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUpluginodd"" ", "1", "Left"))

                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("HS Device<br>MISC<br>Properties", "Class=""tablerowUplugineven"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubMiscEntry" & "'>")
                    sb.Append(SubMiscEntry(_EditPluginReport.Misc))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUplugineven"" ", "1", "Left"))


                    ' Same IsRefDevice test as in the publish form, controlling the feature
                    ' priority and display type rows.
                    If Not hs.IsRefDevice(_EditPluginReport.Ref) Then
                        .Append("</tr>")
                        .Append("<tr>")
                        .Append(FormatCell("Feature Display<br>Priority", "Class=""tablerowUpluginodd"" ", "1", "Left"))

                        sb.Clear()
                        sb.Append("<div id='" & "SubDisplayPriorityDiv" & "'>")
                        sb.Append(SubDisplayPriorityEntry(_EditPluginReport))
                        sb.Append("</div>")
                        .Append(FormatCell(sb.ToString, "Class=""tablerowUpluginodd"" ", "1", "Left"))

                        .Append("</tr>")
                        .Append("<tr>")
                        .Append(FormatCell("Feature Display<br>Type", "Class=""tablerowUplugineven"" ", "1", "Left"))
                        .Append(FormatCell(SubDisplayTypeEntry(_EditPluginReport), "Class=""tablerowUplugineven"" ", "1", "Left"))
                    End If
                    .Append(GroupingRow(_EditPluginReport))

                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("Owning<br>Interface", "Class=""tablerowUplugineven"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubInterfaceEntry" & "'>")
                    ' The interface is again read live from HomeSeer rather than from the report.
                    sb.Append(SubInterfaceEntry(CStr(hs.GetPropertyByRef(_EditPluginReport.Ref, EProperty.Interface))))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUplugineven"" ", "1", "Left"))

                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("Publish Payload<br>Template", "Class=""tablerowUpluginodd"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubPayloadEntry" & "'>")
                    sb.Append(SubPayloadEntry(_EditPluginReport.Template))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUpluginodd"" ", "1", "Left"))


                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("URI Encode<br>Payload", "Class=""tablerowUplugineven"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubURIEntry" & "'>")
                    sb.Append(SubURIEntry(_EditPluginReport.URIEncode))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUplugineven"" ", "1", "Left"))

                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("Publish<br>QOS", "Class=""tablerowUpluginodd"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubQOSEntry" & "'>")
                    sb.Append(SubQOSEntry(_EditPluginReport.QOS))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUpluginodd"" ", "1", "Left"))
                    .Append("</tr>")
                    .Append("<tr>")

                    .Append(FormatCell("Publish<br>Retain Flag", "Class=""tablerowUplugineven"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubRetainEntry" & "'>")
                    sb.Append(SubRetainEntry(_EditPluginReport.Retain))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUplugineven"" ", "1", "Left"))

                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("HS Energy<br>Database", "Class=""tablerowUpluginodd"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubEnergy" & "'>")
                    sb.Append(SubEnergyEntry(_EditPluginReport.Energy))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUpluginodd"" ", "1", "Left"))

                    ' The beacon timeout and RSSI range rows appear only when the report's Source
                    ' is listed in BeaconList.
                    If BeaconList.Contains(_EditPluginReport.Source) Then
                        .Append("</tr>")
                        .Append("<tr>")
                        .Append(FormatCell("Beacon Timeout<br>Seconds", "Class=""tablerowUplugineven"" ", "1", "Left"))
                        sb.Clear()
                        sb.Append("<div id='" & "SubBeaconTimeoutEntry" & "'>")
                        sb.Append(SubBeaconTimeoutEntry(_EditPluginReport.BeaconTimeout))
                        sb.Append("</div>")
                        .Append(FormatCell(sb.ToString, "Class=""tablerowUplugineven"" ", "1", "Left"))
                        .Append("</tr>")
                        .Append("<tr>")
                        .Append(FormatCell("Beacon RSSI<br>Range", "Class=""tablerowUpluginodd"" ", "1", "Left"))
                        sb.Clear()
                        sb.Append("<div id='" & "SubBeaconRSSIEntry" & "'>")
                        sb.Append(SubBeaconRSSIEntry(_EditPluginReport.BeaconRSSI))
                        sb.Append("</div>")
                        .Append(FormatCell(sb.ToString, "Class=""tablerowUpluginodd"" ", "1", "Left"))

                    End If

                    .Append("</tr>")
                    .Append("<tr>")

                    .Append(FormatCell("Tag Field", "Class=""tablerowUplugineven"" ", "1", "Left"))
                    sb.Clear()
                    sb.Append("<div id='" & "SubTagEntry" & "'>")
                    sb.Append(SubTagEntry(_EditPluginReport.Tag))
                    sb.Append("</div>")

                    .Append(FormatCell(sb.ToString, "Class=""tablerowUplugineven"" ", "1", "Left"))

                    .Append("</tr>")
                    .Append("<tr>")
                    .Append(FormatCell("Settings For Non-Plugin Device", "Class=""tableheader"" ", "2", "Left"))
                    .Append("</tr>")
                    .Append("<tr>")
                    ' The last section lets a subscription drive an existing non-plugin device by
                    ' reference number.
                    .Append(FormatCell("Control non-Plugin<br>HS Device", "Class=""tablerowUscripteven"" ", "1", "Left"))

                    sb.Clear()
                    sb.Append("<div id='" & "SubRefEntry" & "'>")

                    sb.Append("HS Device Reference Number&nbsp;")
                    ' Passed an empty string, so this entry always starts blank and never shows
                    ' the report's own reference.
                    sb.Append(SubRefEntry(""))
                    sb.Append("</div>")
                    .Append(FormatCell(sb.ToString, "Class=""tablerowUscripteven"" ", "1", "Left"))
                    ' sb is not used again in this branch after being released here.
                    sb = Nothing

                    .Append("</tr>")
                    .Append("<tr>")
                    ' A closing note row pointing users to HomeSeer's own device pages for
                    ' graphics and button setup.
                    .Append(FormatCell("Note additional customization Of buttton text, display graphics, button/number relationships etc. Is done via HS Device Management Page by clicking On the Device Name link And Using the Status Graphic And Configuration tabs", "Class=""tablerowodd"" ", "12", "Left"))
                    .Append("</tr>")

                    .Append("</table>")
                End If
            End If
            ' Every path that reaches this point closes the outer cell and table opened at the
            ' start.
            .Append("</td>")
            .Append("</tr></table>")
        End With
        sb = Nothing
        Catch ex As Exception
            ' An exception anywhere stops rendering: markup already appended stays in fs with its
            ' tables left open, and the error is logged under the name AddMQTTPluginDevices.
            hsWritelogEx(PLUGIN_NAME, "AddMQTTPluginDevices", ex)
        End Try

    End Sub
#End Region

End Class
