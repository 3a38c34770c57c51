' Builds the HTML for the plugin's MQTT setup tabs by appending nested tables to a caller-supplied
' StringBuilder. ClientSetup writes one outer table whose single cell stacks three 700-wide
' tables: broker connection, inbound subscription settings and outbound publish settings.
' InternalBrokerSetup writes the internal broker table and then embeds the string that
' ExternalBroker returns. Per-broker settings live in arrays indexed in step with oMQTTClient.
' Text settings for several brokers are joined with semicolons into one box, while radio settings
' get one control per broker. Output from helpers such as ConnectTime or BrokerRetainEntry is
' wrapped in divs with fixed ids.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Imports System.IO
Imports System.Text

Imports HomeSeerAPI
Imports Scheduler

Partial Friend Class MQTTASP

    ''' <summary>
    ''' Appends only to fsg and returns nothing, so fsg must already exist. The caller decides where
    ''' this markup sits in the page. Each label/value pair becomes one table row, and the rows are
    ''' separated by the repeated closing and reopening of row tags.
    ''' </summary>
    Private Sub ClientSetup(ByVal fsg As StringBuilder)
        ' One scratch buffer is reused for every composite cell. It is cleared before each reuse
        ' so that content from the previous cell does not carry into the next one.
        Dim BackgroundText As StringBuilder = New StringBuilder
        ' Holds the suffix added to control ids for per-broker controls. It is empty for the first
        ' broker and the zero-based index for the others.
        Dim idx As String
        With fsg
            .Append("<p><table  width='1200'  align='left' frame='void'><tr>")

            'First column of inputs
            .Append("<td>")

            .Append("<p><table width='700' align='center' frame='void'><tr>")
            .Append(hsCommon.FormatCell("Broker Connection(s)", "Class=""tableheader"" ", "2", "Center"))
            .Append("</tr><tr>")
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Connection Status", "Class=""tablerowodd"" ", "1", "Left"))
            ' The clear is needed even on first use here, because the same clear-then-build
            ' pattern is repeated below and keeps every block independent of what came before.
            BackgroundText.Clear()
            BackgroundText.Append("<div id='")
            BackgroundText.Append("MQTTBrokerConnectDiv")
            BackgroundText.Append("'>")
            ' Whatever ConnectTime returns is placed inside a div with the fixed id
            ' MQTTBrokerConnectDiv, so that region of the page has a known element id.
            BackgroundText.Append(ConnectTime())
            BackgroundText.Append("</div>")
            .Append(hsCommon.FormatCell(BackgroundText.ToString, "Class=""tablerowodd"" ", 1, "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("MQTT Client ID", "Class=""tablerowodd"" ", "1", "Left"))
            ' All client ids share one text box. The gMQTTClientID array is joined in index order,
            ' so {"a","b"} is shown as "a;b", and the text position of each value matches its
            ' broker's array position.
            .Append(hsCommon.FormatCell(
                    JuiTextBox(MyPageId & "MQTTCLIENTID", Join(gMQTTClientID, ";"), "60", PLUGIN_NAME & " Client ID To uniquely identify branelorMQTT As the source Of messages. Separate multple With semicolon.", ""),
                    "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell(PLUGIN_NAME & " LWT Topic", "Class=""tableroweven"" ", "1", "Left"))
            ' The LWT topics use the same scheme as the client ids: one semicolon-joined value per
            ' broker, in array order.
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "MQTTLWTTopic", Join(gLWTTopic, ";"), "60",
                                                    "Last Will And Testament topic given To broker by " & PLUGIN_NAME & ".  Broker publishes the topic When " & PLUGIN_NAME & " appears To have disconnected.  Payload will be 'Offline'.", ""), "Class=""tableroweven"" ", "1", "Left"))
            .Append("</tr><tr>")
            ' The radio labels are the MqttProtocolVersion member names, listed in the order V311
            ' then V500. The position of each label in this array is the position that the
            ' per-broker selection refers to.
            Dim ProtocolOptions() = {System.Enum.GetName(GetType(MQTTnet.Formatter.MqttProtocolVersion), MQTTnet.Formatter.MqttProtocolVersion.V311), System.Enum.GetName(GetType(MQTTnet.Formatter.MqttProtocolVersion), MQTTnet.Formatter.MqttProtocolVersion.V500)}
            .Append(hsCommon.FormatCell("MQTT Protocol", "Class=""tablerowodd"" ", "1", "Left"))
            Dim sb As New System.Text.StringBuilder
            ' One radio group is emitted per element of oMQTTClient. gMQTTBrokerProtocol must
            ' therefore have at least that many elements, or the indexing fails.
            For idx0 = 0 To oMQTTClient.Length - 1
                ' For three brokers the ids come out as MQTTBrokerProtocol, MQTTBrokerProtocol1
                ' and MQTTBrokerProtocol2. The suffix is the zero-based index, so the control with
                ' suffix 1 is the one whose tooltip says "Broker 2".
                If idx0 > 0 Then
                    idx = idx0.ToString
                Else
                    idx = ""
                End If
                sb.Append(JuiRadio(MyPageId & "MQTTBrokerProtocol" & idx, ProtocolOptions, gMQTTBrokerProtocol(idx0), "Select MQTT communication protocol version to be used by branelorMQTT for Broker " & (idx0 + 1).ToString, ""))
            Next idx0
            ' All of the per-broker radio groups are concatenated into this single value cell.
            .Append(hsCommon.FormatCell(sb.ToString, "Class=""tablerowodd"" ", "1", "Left"))
            sb = Nothing
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("MQTT Broker Connection", "Class=""tablerowodd"" ", "1", "Left"))

            ' A single checkbox bound to gDisconnect covers every broker. It has no per-broker
            ' suffix, unlike the protocol radios above.
            .Append(hsCommon.FormatCell(JuiCheckbox(MyPageId & "Disconnect", "Disconnect from MQTT Broker(s)", gDisconnect,
                                                    "Check to disconnect from MQTT Broker and no longer subscribe", ""), "Class=""tablerowodd"" ", "1", "Right"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("MQTT Statistics", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiButton(MyPageId & "ResetStatistics", "Reset MQTT Client Statistics Counters",
                                                  "Use button to reinitialize receive statistics to facilitate specific time measurements", ""), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr></table>")
            .Append("</td></tr><tr><td>")
            .Append("<p><table width='700' align='center' frame='void'><tr>")

            .Append(hsCommon.FormatCell("Inbound (Subscription) Management", "Class=""tableheader"" ", "2", "Center"))
            .Append("</tr><tr>")

            ' The topic discovery cell follows the same wrapping pattern, using the div id
            ' TopicDiscoveryDiv around the TopicDiscoveryEntry output.
            .Append(hsCommon.FormatCell("Topic<br>Discovery", "Class=""tableroweven"" ", "1", "Left"))
            BackgroundText.Clear()
            BackgroundText.Append("<div id='")
            BackgroundText.Append("TopicDiscoveryDiv")
            BackgroundText.Append("'>")
            BackgroundText.Append(TopicDiscoveryEntry())
            BackgroundText.Append("</div>")
            .Append(hsCommon.FormatCell(BackgroundText.ToString, "Class=""tablerowodd"" ", 1, "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Inhibit Topic<br>Discovery", "Class=""tablerowodd"" ", "1", "Left"))
            ' A separate builder is used here, although it only ever holds the single
            ' DisableNewDevices checkbox.
            Dim cellstringbuilder As New System.Text.StringBuilder
            cellstringbuilder.Append(JuiCheckbox(MyPageId & "DisableNewDevices", "Disable New Topic Recognition", gDisableNewDevices, "Prevent New topics from being discovered", ""))
            .Append(hsCommon.FormatCell(cellstringbuilder.ToString, "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Reject Topic<br>Templates", "Class=""tablerowodd"" ", "1", "Left"))
            ' gRejectTemplate is passed straight through as one string rather than joined from an
            ' array, so its semicolon-separated templates are kept exactly as stored.
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "RejectTemplate", gRejectTemplate, "60", "Enter set of semicolon-separated topic templates to be rejected from subscription.  MQTT wildcard symbols +, * and # can be used to identify Topic range.  For example, 'test/topic/#' will reject all Topics that start with 'test/topic'.  Reject template applies only to Topic and does not consider anything in the Payload.", ""), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Subsample Topic<br>Templates", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "SubsampleTemplate", gSubsampleTemplate, "60", "Enter set of semicolon-separated topic templates to be subsampled with interval specified below.  MQTT wildcard symbols +, * and # can be used to identify Topic range.  For example, 'test/topic/#' will reject all Topics that start with 'test/topic'.  Reject template applies only to Topic and does not consider anything in the Payload.", ""), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Subsample <br>Min Secs", "Class=""tablerowodd"" ", "1", "Left"))
            ' The subsample interval is shown as stored in gSubsampleSecs. This markup does not
            ' check that it is numeric.
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "SubsampleSecs", gSubsampleSecs, "60", "Subsample to reduce the processing burden of high rate data. Applies only to topics that match the subsample template above. Number specified is the minimum number of seconds since last message before accepting a new one from the same topic", ""), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Enable Auto<br>Device Creation", "Class=""tableroweven"" ", "1", "Left"))

            ' Both auto-create checkboxes go into one cell and are appended back to back with no
            ' separator between them.
            BackgroundText.Clear()
            BackgroundText.Append(JuiCheckbox(MyPageId & "EnableAutoDeviceCreation", "Auto-create Recognized Topics (e.g. wled, shellies, Yolink) ", gEnableAutoDeviceCreation, "Specific topics including shellies/#, wled/#, and other devices will automatically create HS devices when received.", ""))
            BackgroundText.Append(JuiCheckbox(MyPageId & "EnableTasmotaDeviceCreation", "Auto-create from HomeAssistant or Tasmota Discovery Protocol ", gEnableTasmotaDeviceCreation, "Specific topics advertised by Tasmota.Discovery or Homeassistant/../config topic will automatically create HS devices when received.", ""))
            .Append(hsCommon.FormatCell(BackgroundText.ToString, "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Wildcard<br>Non-Plugin<br>Control<br>Template", "Class=""tableroweven"" ", "1", "Left"))

            Dim wChecked As Integer
            Dim WildcardOptions() = {
                "Associate Topic to HS Device upon receipt of control Topic",
                "Associate all non-plugin HS Devices immediately"}
            ' The boolean gWildcardWhen becomes the radio index. False gives 0, "upon receipt of
            ' control Topic", and True gives 1, "all non-plugin HS Devices immediately". The order
            ' of WildcardOptions must stay aligned with this mapping.
            If gWildcardWhen Then wChecked = 1 Else wChecked = 0
            BackgroundText.Clear()
            ' The template text box and the timing radio share one cell, with the box placed
            ' first.
            BackgroundText.Append(JuiTextBox(MyPageId & "WildcardTemplate", gWildcardTemplate, "75", "Enter template for auto-association of non-plugin devices with topics using $$REF: for device reference (e.g. HS/$$REF:/cmnd)", ""))
            BackgroundText.Append(JuiRadio(MyPageId & "WilidcardWhen", WildcardOptions, wChecked, "Device to Topic associations can be automatically done only when a topic is received or can be done for all non-plugin HS Devices each time the HS Devices are enumerated which is upon startup or use of Enumerate button on General Tab.  Once associated they can only be disassociated on a Device-by-Device basis on Association Tab.", ""))
            .Append(hsCommon.FormatCell(BackgroundText.ToString, "Class=""tableroweven"" ", "1", "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Wildcard Plugin<br>Auto Associate<br>Template", "Class=""tablerowodd"" ", "1", "Left"))
            BackgroundText.Clear()
            ' The AutoAssociateEntry output is placed directly in the cell. Unlike the location
            ' and parent entries below, it is not wrapped in an id'd div.
            BackgroundText.Append(AutoAssociateEntry())
            .Append(hsCommon.FormatCell(BackgroundText.ToString, "Class=""tablerowodd"" ", 1, "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Default HS<br>Feature Location", "Class=""tablerowodd"" ", "1", "Left"))
            BackgroundText.Clear()
            BackgroundText.Append("<div id='")
            BackgroundText.Append("DefaultLocationDiv")
            BackgroundText.Append("'>")
            ' The sub-location choices are wrapped in DefaultLocationDiv. The name and misc
            ' entries that follow are inserted without a wrapper div.
            BackgroundText.Append(SubLocationOptionEntry())
            BackgroundText.Append("</div>")
            .Append(hsCommon.FormatCell(BackgroundText.ToString, "Class=""tablerowodd"" ", 1, "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Default HS<br>Feature Name", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(SubNameOptionEntry(), "Class=""tablerowodd"" ", 1, "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Default HS<br>Feature MISC", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(SubMiscOptionEntry(), "Class=""tablerowodd"" ", 1, "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Default HS<br>Parent Device", "Class=""tablerowodd"" ", "1", "Left"))

            BackgroundText.Clear()
            BackgroundText.Append("<div id='")
            BackgroundText.Append("DefaultParentDiv")
            BackgroundText.Append("'>")
            ' The parent-device choices are wrapped in DefaultParentDiv, following the same
            ' pattern as the location cell.
            BackgroundText.Append(SubParentOptionEntry())
            BackgroundText.Append("</div>")
            .Append(hsCommon.FormatCell(BackgroundText.ToString, "Class=""tablerowodd"" ", 1, "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Echo", "Class=""tablerowodd"" ", "1", "Left"))
            Dim eChecked As Integer
            Dim EchoOptions() = {
                "Do not process echo of transmitted topics",
                "Include transmitted topics in Association tab reception list"}
            ' Same boolean-to-index mapping as above. gEcho False selects 0, "Do not process
            ' echo", and True selects 1, "Include transmitted topics".
            If gEcho Then eChecked = 1 Else eChecked = 0
            .Append(hsCommon.FormatCell(JuiRadio(MyPageId & "Echo", EchoOptions, eChecked, "Identify if need to have transmitted topics to be wrapped around and seen as potential subscription topics", ""), "Class=""tablerowodd"" ", 1, "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Express Mode", "Class=""tablerowodd"" ", "1", "Left"))
            Dim ExpressChecked As Integer
            Dim ExpressOptions() = {
                "Default accepted Topics to full support",
                "Default accepted Topics to only store in HS device"
            }
            ' gExpressModeDefault False selects 0, full support, and True selects 1, store only in
            ' the HS device. This only sets the default that the Association tab checkbox starts
            ' with.
            If gExpressModeDefault Then ExpressChecked = 1 Else ExpressChecked = 0
            .Append(hsCommon.FormatCell(JuiRadio(MyPageId & "ExpressMode", ExpressOptions, ExpressChecked, "This setting defines the default setting for the Association tab 'E'xpress column checkbox.  Full support or Express. When a Topic is associated then the 'E' checkbox will be set to this default option.", ""), "Class=""tablerowodd"" ", 1, "Left"))
            .Append("</tr><tr>")
            ' The four Express feature checkboxes are collected here with a line break between
            ' each pair, and then placed in one cell.
            Dim ExpressModeFeatures As New System.Text.StringBuilder
            .Append(hsCommon.FormatCell("Express Mode<br>Features", "Class=""tableroweven"" ", "1", "Left"))
            ExpressModeFeatures.Append(JuiCheckbox(MyPageId & "ExpressJSON", "Decode JSON into separate HS Devices", gExpressJSON, "If Payload is JSON-encoded then decode into separate HS devices rather than storing payload in DeviceString", ""))
            ExpressModeFeatures.Append("<br>")
            ExpressModeFeatures.Append(JuiCheckbox(MyPageId & "ExpressType", "Honor setup of device type and use VSP and Color Picker", gExpressType, "If Edit tab has been definded payload to be color picker, button, or list then convert payload to DevcieValue rather than storing in DeviceString", ""))
            ExpressModeFeatures.Append("<br>")
            ExpressModeFeatures.Append(JuiCheckbox(MyPageId & "ExpressExpressions", "Process regular and arithmetic expressions", gExpressExpressions, "Regular and arithmetic expressions will be included to transform received payloads before storing in HS Device", ""))
            ExpressModeFeatures.Append("<br>")
            ExpressModeFeatures.Append(JuiCheckbox(MyPageId & "ExpressTrigger", "Process Topic event triggers and script callbacks", gExpressTriggers, "Ability to trigger an event or generate a script callback based upon a received Topic", ""))
            .Append(hsCommon.FormatCell(ExpressModeFeatures.ToString, "Class=""tableroweven"" ", "1", "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Max Received<br>Queue Limit", "Class=""tableroweven"" ", "1", "Left"))
            ' The queue limit, depth and pause values below are echoed from their globals. Their
            ' text boxes are given different size arguments ("500" versus "2").
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "ReceiveQueueLimit", gReceiveQueueLimit, "500", "Limit of Receive queue depth.  Messages received when this limit is reached are discarded.", ""), "Class=""tableroweven"" ", "1", "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Max Received<br>Processed Together", "Class=""tableroweven"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "ReceiveQueueDepth", gReceiveQueueDepth, "2", "Enter maximum number of received messages to be processed immediately ('queue depth')", ""), "Class=""tableroweven"" ", "1", "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Pause ms for<br>Full Queue", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "ReceiveQueueInterval", gReceiveQueueInterval, "2", "Enter number of milliseconds to wait to process received messages when queue is above 'queue depth' threshold", ""), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr></table>")
            .Append("</td></tr><tr><td>")

            'Then final section
            .Append("<p><table width='700' align='center' frame='void'><tr>")

            ' The final stacked table holds the publish-side defaults. These are used when topics
            ' and payloads are formed without explicit per-device settings.
            .Append(hsCommon.FormatCell("Outbound (Publish) Management", "Class=""tableheader"" ", "2", "Center"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Default Topic<br>Template", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "DefaultTopicTemplate", gDefaultTopicTemplate, "75", "Blank for computer/plug-in/location/name or formatted text including substitution variables", ""), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Default Payload<br>Template", "Class=""tableroweven"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "DefaultPayloadTemplate", gDefaultPayloadTemplate, "75", "Blank for Device Value/String or formatted text including substitution variables", ""), "Class=""tableroweven"" ", "1", "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Default QOS", "Class=""tablerowodd"" ", "1", "Left"))
            ' AddQOS builds the QOS selector from gDefaultQOS using the id DefaultQOS. Its markup
            ' goes straight into the value cell.
            .Append(hsCommon.FormatCell(AddQOS(gDefaultQOS, MyPageId & "DefaultQOS"), "Class=""tablerowodd"" ", 1, "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Default Message<br>Retain", "Class=""tableroweven"" ", "1", "Left"))
            Dim rChecked As Integer
            Dim RetainOptions() = {
                "Do Not Retain at Broker",
                "Retain at Broker"}
            ' gDefaultRetain False selects 0, "Do Not Retain", and True selects 1, "Retain at
            ' Broker".
            If gDefaultRetain Then rChecked = 1 Else rChecked = 0
            .Append(hsCommon.FormatCell(JuiRadio(MyPageId & "DefaultRetain", RetainOptions, rChecked, "Flag to send to broker to retain or not retain messages per MQTT protocol", ""), "Class=""tableroweven"" ", "1", "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Publish Periodic<br>Status (Mins)", "Class=""tablerowodd"" ", "1", "Left"))
            ' The text notes that 0 means publish only on status change. Any other number is the
            ' number of minutes between periodic publishes.
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "PeriodicStatusMinutes", gPeriodicStatusMinutes, "2", "Enter number of minutes between periodic status reporting.  0 to publish only on status change.", ""), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("URI Encode<br>Topic", "Class=""tableroweven"" ", "1", "Left"))
            Dim DoNotHTMLEncodeSpaceOptions As String() = {
                "Send unencoded",
                "Encode with URI encoding such as %20 for space",
                "Replace special characters with underscore"
            }
            ' gDontHTMLEncodeSpace is passed directly as the selection, following the positional
            ' order of the options: 0 sends unencoded, 1 uses URI encoding and 2 replaces special
            ' characters with underscore. Reordering the array would change the meaning of stored
            ' values.
            .Append(hsCommon.FormatCell(JuiRadio(MyPageId & "DontHTMLEncodeSpace", DoNotHTMLEncodeSpaceOptions, gDontHTMLEncodeSpace, "Spaces are not recommended in topics, but are legal.  This option will send the space as ' ', '%20' or '_'.  URI encoding applies to all special characters and not just space.", ""), "Class=""tableroweven"" ", "1", "Left"))
            .Append("</tr><tr>")

            .Append(hsCommon.FormatCell("Publish HS<br>Feature Changes", "Class=""tablerowodd"" ", "1", "Left"))
            ' The options are given inline, and gPublishAll selects by position: 0 is Disabled, 1
            ' is non-plugin changes, 2 is all changes and 3 is change or set. The stored value
            ' must stay within 0 to 3 to match a shown option.
            .Append(hsCommon.FormatCell(JuiRadio(MyPageId & "PublishAll",
                                                    {"Disabled",
                                                     "All non-Plugin Feature Changes",
                                                     "All Feature Changes",
                                                     "All Feature Change or Set"
                                                    }, gPublishAll, "Normally MQTT messages are published based upon explicit associaitons between a HS Device and a MQTT publish topic as shown in Associaiton tab.  This option removes the need for explicit associations.  It allows all Device changes to be published or only non-plugin Device changes.  The default topic and payload templates are used to form the Topic and Payload in this case.", ""), "Class=""tableroweven"" ", "1", "Left"))
            ' Closes the outbound table. The two appends after this close the outer cell and the
            ' outer table opened at the start.
            .Append("</tr></table>")

            .Append("</td>")
            .Append("</tr></table>")
        End With
        BackgroundText = Nothing
    End Sub
    ''' <summary>
    ''' Appends the internal broker markup to fsg. It first writes a small table holding the
    ''' operation choice, then two id'd divs holding the internal broker stats and the external
    ''' broker table, all inside one cell of an outer table.
    ''' </summary>
    Private Sub InternalBrokerSetup(ByVal fsg As StringBuilder)
        Dim BackgroundText As StringBuilder = New StringBuilder
        With fsg
            .Append("<p><table  width='1200'  align='left' frame='void'><tr>")

            'First column of inputs
            .Append("<td>")

            .Append("<p><table width='700' align='center' frame='void'><tr>")
            .Append(hsCommon.FormatCell("MQTT Internal Broker", "Class=""tableheader"" ", "2", "Center"))
            .Append("</tr><tr>")

            Dim smy As String
            Dim brokeroptions() As String
            smy = ""
            brokeroptions = {
                "Discard Retain on Shutdown",
                "Persist Retain through Restart",
                "No Internal Broker"
            }

            .Append(hsCommon.FormatCell("Internal Broker Operation", "Class=""tablerowodd"" ", "1", "Left"))
            BackgroundText.Clear()
            BackgroundText.Append("<div id='")
            BackgroundText.Append("MQTTBrokerRetainDiv")
            BackgroundText.Append("'>")
            ' BrokerRetainEntry supplies the operation selector. It is wrapped in
            ' MQTTBrokerRetainDiv so the selector has its own element id.
            BackgroundText.Append(BrokerRetainEntry())
            BackgroundText.Append("</div>")
            .Append(hsCommon.FormatCell(BackgroundText.ToString, "Class=""tablerowodd"" ", 1, "Left"))
            ' The operation table is closed here. The divs that follow sit after it in the same
            ' outer cell, so they are not nested inside that table.
            .Append("</tr></table>")

            BackgroundText.Clear()
            BackgroundText.Append("<div id='")
            BackgroundText.Append("MQTTInternalBrokerDiv")
            BackgroundText.Append("'>")
            ' The InternalBrokerStats output is placed inside MQTTInternalBrokerDiv. This div is
            ' appended directly, with no surrounding table row.
            BackgroundText.Append(InternalBrokerStats())
            BackgroundText.Append("</div>")
            .Append(BackgroundText.ToString)

            'External broker maintenance
            BackgroundText.Clear()
            BackgroundText.Append("<div id='")
            BackgroundText.Append("MQTTExternalBrokerDiv")
            BackgroundText.Append("'>")
            ' ExternalBroker returns a complete table as a string. Wrapping it in
            ' MQTTExternalBrokerDiv makes the whole external broker section one block with a
            ' single id.
            BackgroundText.Append(ExternalBroker())
            BackgroundText.Append("</div>")
            .Append(BackgroundText.ToString)

            .Append("</td>")
            .Append("</tr></table>")
        End With
        BackgroundText = Nothing
    End Sub
    ''' <summary>
    ''' Builds its table in a local builder and returns the text instead of appending to a caller's
    ''' builder. Because no return type is declared and Option Strict is Off, the declared return
    ''' type is Object, but the value returned is always the String from TableText.
    ''' </summary>
    Private Function ExternalBroker()
        Dim BackgroundText As StringBuilder = New StringBuilder
        Dim idx As String
        ' TableText accumulates the returned markup, while BackgroundText is only scratch space
        ' for the one wrapped cell.
        Dim TableText As StringBuilder = New StringBuilder
        TableText.Append("<p><table width='700' align='center' frame='void'><tr>")
        TableText.Append(hsCommon.FormatCell("MQTT External and Internal Broker(s)", "Class=""tableheader"" ", "2", "Center"))
        TableText.Append("</tr><tr>")
        TableText.Append("</tr><tr>")
        TableText.Append(hsCommon.FormatCell("MQTT Broker Name Or IP Address", "Class=""tablerowodd"" ", "1", "Left"))
        BackgroundText.Clear()
        BackgroundText.Append("<div id='")
        BackgroundText.Append("MQTTBrokerDiv")
        BackgroundText.Append("'>")
        ' The broker name or address entry from BrokerIPEntry is wrapped in MQTTBrokerDiv, inside
        ' the value cell of the first row.
        BackgroundText.Append(BrokerIPEntry())
        BackgroundText.Append("</div>")
        TableText.Append(hsCommon.FormatCell(BackgroundText.ToString, "Class=""tablerowodd"" ", 1, "Left"))
        TableText.Append("</tr><tr>")
        TableText.Append(hsCommon.FormatCell("MQTT Broker Port", "Class=""tableroweven"" ", "1", "Left"))
        ' The array is sized from oMQTTClient, not from gMQTTBrokerPort, so exactly one port per
        ' client is shown. gMQTTBrokerPort must have at least that many entries. For example,
        ' ports 1883 and 8883 for two clients give "1883;8883".
        Dim PortStrings(oMQTTClient.Length - 1) As String
        For idx0 = 0 To PortStrings.Length - 1
            PortStrings(idx0) = gMQTTBrokerPort(idx0).ToString
        Next
        TableText.Append(hsCommon.FormatCell(
                 JuiTextBox(MyPageId & "MQTTBrokerPort", Join(PortStrings, ";"), "10", "Optional If port other than 1883 Is being used by Broker. Separate multple ports With semicolon.", ""),
                 "Class=""tableroweven"" ", "1", "Left"))
        idx = ""
        ' The labels are SslProtocols member names in the fixed order None, Ssl3, Tls, Tls11,
        ' Tls12, so positions 0 to 4. The selection from gMQTTBrokerSSL refers to these positions.
        Dim SecurityOptions() = {System.Enum.GetName(GetType(System.Security.Authentication.SslProtocols), System.Security.Authentication.SslProtocols.None), System.Enum.GetName(GetType(System.Security.Authentication.SslProtocols), System.Security.Authentication.SslProtocols.Ssl3), System.Enum.GetName(GetType(System.Security.Authentication.SslProtocols), System.Security.Authentication.SslProtocols.Tls), System.Enum.GetName(GetType(System.Security.Authentication.SslProtocols), System.Security.Authentication.SslProtocols.Tls11), System.Enum.GetName(GetType(System.Security.Authentication.SslProtocols), System.Security.Authentication.SslProtocols.Tls12)}
        TableText.Append("</tr><tr>")

        TableText.Append(hsCommon.FormatCell("MQTT Broker Security", "Class=""tablerowodd"" ", "1", "Left"))
        Dim sb As New System.Text.StringBuilder
        ' One security radio group is emitted per client. The ids follow the same suffix rule as
        ' the protocol radios: MQTTBrokerSSL for the first broker, then MQTTBrokerSSL1 and so on.
        For idx0 = 0 To oMQTTClient.Length - 1
            If idx0 > 0 Then
                idx = idx0.ToString
            Else
                idx = ""
            End If
            sb.Append(JuiRadio(MyPageId & "MQTTBrokerSSL" & idx, SecurityOptions, gMQTTBrokerSSL(idx0), "Select the communication security used by Broker " & (idx0 + 1).ToString, ""))
        Next idx0
        TableText.Append(hsCommon.FormatCell(sb.ToString, "Class=""tablerowodd"" ", "1", "Left"))
        sb = Nothing
        TableText.Append("</tr><tr>")
        TableText.Append(hsCommon.FormatCell("MQTT Broker caCert File", "Class=""tableroweven"" ", "1", "Left"))
        ' When every broker's entry is empty, the joined text contains only separators. For
        ' example, {"",""} gives ";", and stripping the semicolons leaves "", so the box is shown
        ' empty instead of as ";".
        Dim suf As String = Join(gMQTTBrokerCaCert, ";")
        ' If any entry is non-empty the joined text is kept whole. For example, {"","c.pem"} stays
        ' ";c.pem", which keeps each file path at its broker's position.
        If Replace(suf, ";", "") = "" Then
            suf = ""
        End If
        TableText.Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "MQTTBrokerCACert", suf, "75",
                            "Enter full filename path for caCert used by each Broker.  Use semicolon to separate broker's file paths.", ""), "Class=""tableroweven"" ", "1", "Left"))
        TableText.Append("</tr><tr>")
        TableText.Append(hsCommon.FormatCell("MQTT Client Cert File", "Class=""tablerowodd"" ", "1", "Left"))
        ' The client certificate paths use the same join and all-empty check as the caCert paths.
        suf = Join(gMQTTBrokerClientCert, ";")
        If Replace(suf, ";", "") = "" Then
            suf = ""
        End If
        TableText.Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "MQTTBrokerClientCert", suf, "75",
                            "Enter full filename path for Client Certificate.  Use semicolon to separate broker's file paths", ""), "Class=""tablerowodd"" ", "1", "Left"))
        TableText.Append("</tr><tr>")
        TableText.Append(hsCommon.FormatCell("MQTT Client Key Password", "Class=""tableroweven"" ", "1", "Left"))
        ' The key passwords go through the same join and all-empty check. Unlike the path fields,
        ' they are rendered with JuiPassword rather than a text box.
        suf = Join(gMQTTBrokerClientCertPW, ";")
        If Replace(suf, ";", "") = "" Then
            suf = ""
        End If
        TableText.Append(hsCommon.FormatCell(JuiPassword(MyPageId & "MQTTBrokerClientCertPW", suf, "75",
                            "Enter password for Client Key Certificate.  Use semicolon to separate broker's passwords. Use semicolon to separate broker's passwords.", ""), "Class=""tableroweven"" ", "1", "Left"))
        TableText.Append("</tr><tr>")
        TableText.Append(hsCommon.FormatCell("MQTT Broker Username", "Class=""tablerowodd"" ", "1", "Left"))
        ' Usernames follow the same per-broker semicolon join, and collapse to an empty box when
        ' all of them are blank.
        suf = Join(gMQTTBrokerUsername, ";")
        If Replace(suf, ";", "") = "" Then
            suf = ""
        End If
        TableText.Append(hsCommon.FormatCell(
                                         JuiTextBox(MyPageId & "MQTTBrokerUsername", suf, "40", "Optional username expected by MQTT broker is this security implemented by broker.  User semicolon to separate multiple brokers usernames", ""),
                                         "Class=""tablerowodd"" ", "1", "Left"))
        TableText.Append("</tr><tr>")
        TableText.Append(hsCommon.FormatCell("MQTT Broker Password<br>", "Class=""tableroweven"" ", "1", "Left"))
        ' Broker passwords use the same joining rule and are rendered with JuiPassword, in the
        ' same way as the client key passwords.
        suf = Join(gMQTTBrokerPassword, ";")
        If Replace(suf, ";", "") = "" Then
            suf = ""
        End If
        TableText.Append(hsCommon.FormatCell(
                                         JuiPassword(MyPageId & "MQTTBrokerPassword", suf, "40", "Optional password expected by MQTT broker is this security implemented by broker.  User semicolon to separate multiple brokers passwords", ""),
                                         "Class=""tableroweven"" ", "1", "Left"))
        TableText.Append("</tr></table>")

        ' Returns the finished table text. InternalBrokerSetup places this inside
        ' MQTTExternalBrokerDiv.
        Return TableText.ToString
    End Function
End Class
