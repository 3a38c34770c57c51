' Holds the plugin's shared state in one module. Its constants serve as setting keys, section
' names, page and element ids, form field names, and database file and table names, along with
' HTML, SQL and topic fragments. Its fields hold configuration values, connection and device
' objects, work queues and lookup collections. Module members are Shared by nature, so each field
' exists once per process and every thread sees the same value; nothing here provides locking.
' Many constants are meant to be concatenated: HTML pieces open and close tags in matching pairs,
' SQL pieces carry their own spaces, and topic prefixes end in a separator. Settings kept per
' broker or per device sit in parallel arrays that line up by index, each of the four work queues
' has a matching AutoResetEvent, and reference-type fields, arrays and collections stay Nothing
' until code assigns them.
Imports System.Text
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification
Imports MQTTnet.Client

Partial Module MqttAppModule
    ''' <summary>
    ''' These are two pairs of non-generic SortedList fields, each a plain list with a _Sync
    ''' partner. A SortedList keeps entries ordered by key and holds each key once: Add with a key
    ''' already present throws ArgumentException, while assigning through the indexer replaces the
    ''' value. A SortedList is not safe for concurrent writers on its own. SortedList.Synchronized
    ''' returns a wrapper that locks around the same underlying storage, so when a _Sync field holds
    ''' such a wrapper of its partner, both names see the same entries. Friend limits these four
    ''' fields to this assembly.
    ''' </summary>
    Friend colTrigs_Sync As SortedList
    Friend colTrigs As SortedList
    Friend colActs_Sync As SortedList
    Friend colActs As SortedList
    Public hs As IHsController
    ''' <summary>
    ''' This is a one-character string holding a double quote. Concatenating it avoids doubled
    ''' quotes inside literals: q &amp; "on" &amp; q produces four characters, the word on between
    ''' two double quotes. That form is what JSON values and double-quoted HTML attribute values
    ''' need.
    ''' </summary>
    Public Const q As String = """"
    ''' <summary>
    ''' PLUGIN_NAME, like the PLUGIN_HTML, LOCAL_HTML, CLOUD_HTML and INTERACTIVE_HTML strings
    ''' below, is a variable rather than a Const. It is filled in at run time and stays Nothing
    ''' until then.
    ''' </summary>
    Public PLUGIN_NAME As String
    ''' <summary>
    ''' POPUP_PAGE ends in a question mark so a query string can follow directly: POPUP_PAGE &amp;
    ''' "ref=12" yields "Popup.html?ref=12". The five page names after it carry no extension. The
    ''' HTML constant further down begins with its own dot, so LOCAL_PAGE &amp; HTML gives
    ''' "Local.html" with nothing added in between.
    ''' </summary>
    Public Const POPUP_PAGE As String = "Popup.html?"
    Public Const CLOUD_PAGE As String = "Cloud"
    Public Const INTERACTIVE_PAGE As String = "Interactive"
    Public Const LOCAL_PAGE As String = "Local"
    Public Const STREETMAP_PAGE As String = "StreetMap"
    Public Const SIGN_PAGE As String = "Sign"
    Public Const SELECTOR_LENGTH As Integer = 50
    Public Const MQTT_COMMAND As String = "MQTT_Command"
    ''' <summary>
    ''' These are the file names of the two databases and the names of tables within them. They are
    ''' plain text joined into paths and SQL statements. Changing a value points the code at a
    ''' different file or table rather than renaming the existing one, so rows already stored under
    ''' the old name stay where they were and are no longer read.
    ''' </summary>
    Public Const MQTT_DATABASE As String = "zalreVex.db"
    Public Const MQTT_HISTORY_DATABASE As String = "zalreVexhistory.db"
    Public Const MQTT_MESSAGE_TABLE As String = "MQTT_MESSAGE"
    Public Const MQTT_REF_TABLE As String = "tblRef"
    Public Const MQTT_HISTORY_TABLE As String = "MQTT_HISTORY"
    Public Const MQTT_VGP_TABLE As String = "MQTT_VGP"
    Public Const MqttTypeEvent As String = "MQTT Message"
    Public Const MqttTriggerEvent As String = "MQTT Event Trigger"
    ''' <summary>
    ''' This is an MQTT topic of two levels separated by a slash. MQTT matching is case-sensitive
    ''' and works level by level: a subscription to the first level followed by /# or /+ receives
    ''' this topic, while one differing only in letter case does not. SHELLIES below is likewise a
    ''' lower-case first level that matches only when written exactly this way.
    ''' </summary>
    Public Const HEARTBEATTOPIC As String = "branelorMQTT/Heartbeat"
    Public Const SHELLIES As String = "shellies"
    Public PLUGIN_HTML As String
    Public LOCAL_HTML As String
    Public CLOUD_HTML As String
    Public INTERACTIVE_HTML As String
    ''' <summary>
    ''' RADIAN converts degrees to radians and equals pi divided by 180. Multiplying an angle in
    ''' degrees by it gives the radians that Math.Sin and Math.Cos expect: 90 * RADIAN is about
    ''' 1.5708 and 180 * RADIAN about 3.14159. Dividing by it converts back, so 1.5708 / RADIAN is
    ''' about 90.
    ''' </summary>
    Public Const RADIAN As Double = 0.017453292519943295
    Public Const LEFTALIGN As String = "Left"
    Public Const RIGHTALIGN As String = "Right"
    Public Const CENTER As String = "Center"
    ''' <summary>
    ''' These are digits held as strings, not numbers. Comparing one with = tests text equality,
    ''' which suits form values and stored settings read as text. Ordering them as text does not
    ''' follow numeric order: in an ordinal comparison "10" sorts before "2". Convert with CInt or
    ''' Integer.Parse before any arithmetic, range check or sort.
    ''' </summary>
    Public Const ZERO As String = "0"
    Public Const ONE As String = "1"
    Public Const TWO As String = "2"
    Public Const THREE As String = "3"
    Public Const FOUR As String = "4"
    Public Const FIVE As String = "5"
    Public Const SIX As String = "6"
    Public Const SEVEN As String = "7"
    Public Const EIGHT As String = "8"
    Public Const NINE As String = "9"
    Public Const TEN As String = "10"
    Public Const SPACE As String = " "
    Public Const TEXT As String = "text"
    ''' <summary>
    ''' These are row-level HTML fragments. NEWROW closes the current row and opens the next, so it
    ''' balances only when a row is already open and a ROWEND comes later. For example, ROWSTART
    ''' &amp; TD &amp; "a" &amp; TDEND &amp; NEWROW &amp; TD &amp; "b" &amp; TDEND &amp; ROWEND
    ''' yields two complete rows of one cell each.
    ''' </summary>
    Public Const NEWROW As String = "</tr><tr>"
    Public Const ROWSTART As String = "<tr>"
    Public Const ROWEND As String = "</tr>"
    Public Const LASTDATE As String = "LastDate"
    Public Const TOPIC As String = "Topic"
    Public Const PAYLOAD As String = "Payload"
    Public Const KEY As String = "Key"
    Public Const QOS As String = "QOS"
    Public Const EDIT As String = "Edit"
    Public Const CHART As String = "Chart"
    Public Const BEACON As String = "Beacon"
    Public Const RETAINFLAG As String = "RetainFlag"
    Public Const SUBSCRIBE As String = "Subscribe"
    Public Const PATTERN As String = "Pattern"
    Public Const REPLACEX As String = "Replace"
    Public Const MATCH As String = "Match"
    Public Const W_LED As String = "WLED"
    ''' <summary>
    ''' Each icon is image markup followed by two non-breaking spaces, so text placed after it stays
    ''' visibly apart and cannot wrap onto a separate line from it. The src paths begin with a
    ''' slash, which the browser resolves from the web server root, not from the current page's
    ''' folder. The icons therefore load the same from pages at any depth.
    ''' </summary>
    Public Const DISABLEICON As String = "<img src='/images/disabled.gif'>&nbsp;&nbsp;"
    Public Const ENABLEICON As String = "<img src='/images/checkbox_on.png'>&nbsp;&nbsp;"
    Public Const BEACONENABLE As String = "BeaconEnable"
    Public Const BEACONRSSI As String = "BeaconRSSI"
    Public Const BEACONTIMEOUT As String = "BeaconTimeout"
    Public Const OMGENABLE As String = "OMGEnable"
    Public Const OMGTOPIC As String = "OMGTopic"
    Public Const CHANGESOURCEREF As String = "ChangeSourceRef"
    Public Const REJECT As String = "Reject"
    Public Const ACCEPT As String = "Accept"
    Public Const REF As String = "Ref"
    Public Const SOURCE As String = "Source"
    ''' <summary>
    ''' These SQL fragments carry their own surrounding spaces, so they join without adding any.
    ''' SELECTFROM &amp; MQTT_REF_TABLE &amp; WHERE &amp; "Ref=5" yields "Select * FROM tblRef WHERE
    ''' Ref=5". Whatever follows WHERE goes in as raw text. A text value placed there has to be
    ''' enclosed in apostrophes, with any apostrophe inside it doubled, for the statement to parse.
    ''' </summary>
    Public Const SELECTFROM As String = "Select * FROM "
    Public Const WHERE As String = " WHERE "
    Public Const PUBLISH As String = "Publish"
    Public Const DEBUGLOG As String = "DebugLog"
    Public Const DEBUGUPLOAD As String = "DebugUpload"
    Public Const SHOWHOMESEERSOURCED As String = "ShowHomeseerSourced"
    Public Const DAYSOFHISTORY As String = "DaysOfHistory"
    Public Const HISTORYPATH As String = "HistoryPath"
    Public Const HISTORYDATES As String = "HistoryDates"
    Public Const CHARTDATES As String = "ChartDates"
    Public Const CHARTTOPIC1 As String = "ChartTopic1"
    Public Const CHARTTOPIC2 As String = "ChartTopic2"
    Public Const CHARTTOPIC1B As String = "ChartTopic1B"
    Public Const CHARTTOPIC2B As String = "ChartTopic2B"
    Public Const INCLUDEOUTBOUND As String = "IncludeOutbound"
    Public Const INCLUDEINBOUND As String = "IncludeInbound"
    Public Const SHOWMQTTSOURCED As String = "ShowMQTTSourced"
    Public Const SHOWREJECTED As String = "ShowRejected"
    Public Const SHOWONLYACCEPTED As String = "ShowOnlyAccepted"
    Public Const MQTTSORTKEY As String = "MQTTSortKey"
    Public Const MQTTSORTDIRECTION As String = "MQTTSortDirection"
    Public Const PRIORSORTKEY As String = "PriorSortKey"

    'Ini file fields
    Public Const MQTT_BROKER As String = "MQTTBroker"
    ''' <summary>
    ''' These key names, and the groups of them that follow, are matched by their text alone.
    ''' Editing a value detaches it from anything already saved under the old text, and the setting
    ''' then reads as absent. Two identifiers with equal text refer to the same stored entry.
    ''' </summary>
    Public Const MQTTBROKERSSL As String = "MQTTBrokerSSL"
    Public Const MQTTBROKERPROTOCOL As String = "MQTTBrokerProtocol"
    Public Const MQTTBROKERCACERT As String = "MQTTBrokerCACert"
    Public Const MQTTBROKERCLIENTCERT As String = "MQTTBrokerClientCert"
    Public Const MQTTBROKERCLIENTCERTPW As String = "MQTTBrokerClientCertPW"
    Public Const MQTTBROKERUSERNAME As String = "MQTTBrokerUsername"
    Public Const MQTTBROKERPORT As String = "MQTTBrokerPort"
    Public Const MQTTBROKERRETAIN As String = "MQTTBrokerRetain"
    Public Const MQTTCLIENTID As String = "MQTTCLIENTID"
    Public Const RETAINFILENAME As String = "BrokerRetainedMessages"
    Public Const EXTERNALDATABASE As String = "ExternalDatabase"
    Public Const DEFAULTPW As String = "DefaultPW"
    Public Const PASSWORD As String = "password"
    Public Const MQTTBROKERPASSWORD As String = "MQTTBrokerPassword"
    Public Const MQTTINTERNALBROKERSTATS As String = "MQTTInternalBrokerStats"
    Public Const MQTTINTERNALBROKERDIV As String = "MQTTInternalBrokerDiv"
    Public Const MQTTBROKERCONNECTDIV As String = "MQTTBrokerConnectDiv"
    Public Const MQTTEXTERNALBROKERDIV As String = "MQTTExternalBrokerDiv"
    Public Const TOPICLIMIT As String = "TopicLimit"
    Public Const DISCONNECT As String = "Disconnect"
    Public Const NODISCOVERY As String = "NoDiscovery"
    Public Const DISCOVERYRESTOREMINUTES As String = "DiscoveryRestoreMinutes"
    Public Const TOPICDISCOVERYDIV As String = "TopicDiscoveryDiv"
    Public Const DISABLENEWDEVICES As String = "DisableNewDevices"
    Public Const WILDCARDTEMPLATE As String = "WildcardTemplate"
    Public Const RETAINPUBLISHHISTORY As String = "RetainPublishHistory"
    Public Const RETAINACCEPTEDSUBSCRIBEHISTORY As String = "RetainAcceptedSubscribeHistory"
    Public Const RETAINSUBSCRIBEHISTORY As String = "RetainSubscribeHistory"
    Public Const BACKUPDATABASE As String = "BackupDatabase"
    Public Const BACKUPEXTRA As String = "BackupExtra"
    Public Const BACKUPMODULO As String = "BackupModulo"
    Public Const NOENUMERATION As String = "NoEnumeration"
    Public Const DEFAULTRETAIN As String = "DefaultRetain"
    Public Const WILDCARDWHEN As String = "WilidcardWhen"
    Public Const DEVICEHISTORYALL As String = "DeviceHistoryAll"
    Public Const DEFAULTPAYLOADTEMPLATE As String = "DefaultPayloadTemplate"
    Public Const DEFAULTTOPICTEMPLATE As String = "DefaultTopicTemplate"
    Public Const DEFAULTQOS As String = "DefaultQOS"
    Public Const OBSOLETETOPIC As String = "ObsoleteTopic"
    Public Const OBSOLETEUNASSOCIATED As String = "ObsoleteUnassociated"

    Public Const REJECTTEMPLATE As String = "RejectTemplate"
    Public Const RETAINTEMPLATE As String = "RetainTemplate"
    Public Const REFLIST As String = "RefList"
    ''' <summary>
    ''' This is a single apostrophe. The HTML fragments in this module quote attribute values with
    ''' apostrophes, so a value containing one ends its attribute early. In SQL the apostrophe is
    ''' the string delimiter and is doubled to stand for itself inside a quoted value, so the text
    ''' it's is written as 'it''s'.
    ''' </summary>
    Public Const SINGLEQUOTE As String = "'"

    Public Const SHOWHISTORY As String = "ShowHistory"
    Public Const SHOWDEVICEHISTORY As String = "ShowDeviceHistory"
    Public Const SHOWINFLUXHISTORY As String = "ShowInfluxHistory"
    Public Const SHOWCHART As String = "ShowChart"
    Public Const SHOWINFLUXCHART As String = "ShowInfluxChart"
    Public Const SHOWBEACON As String = "ShowBeacon"
    Public Const UPDATECOUNTS As String = "updatecounts"
    Public Const EDITCOUNTS As String = "editcounts"
    Public Const RECEIVEQUEUELIMIT As String = "ReceiveQueueLimit"

    Public Const ONLINE As String = "Online"
    Public Const VERSION As String = "Version"
    Public Const NEWPARENTDEVICE As String = "NewParentDevice"
    Public Const DEVICE As String = "Device"
    Public Const HISTORY As String = "History"
    Public Const HISTORYTABLE As String = "HistoryTable"
    Public Const PRIORHISTSORTKEY As String = "PriorHistSortKey"
    Public Const MQTTHISTSORTKEY As String = "MQTTHistSortKey"
    Public Const MQTTHISTSORTDIRECTION As String = "MQTTHistSortDirection"
    Public Const PRIORDEVICEHISTSORTKEY As String = "PriorDeviceHistSortKey"
    Public Const MQTTDEVICEHISTSORTKEY As String = "MQTTDeviceHistSortKey"
    Public Const MQTTDEVICEHISTSORTDIRECTION As String = "MQTTDeviceHistSortDirection"

    Public Const URIENCODE As String = "URIEncode"
    Public Const PUBURI As String = "PubURI"
    Public Const SUBURI As String = "SubURI"
    Public Const CLONEREF As String = "CloneRef"
    Public Const CLONEENTRYX As String = "CloneEntry"
    Public Const STOREPAYLOAD As String = "StorePayload"
    Public Const SUBMQTTBROKER As String = "SubMQTTBroker"
    Public Const PUBMQTTBROKER As String = "PubMQTTBroker"
    Public Const SUBSTOREPAYLOAD As String = "SubStorePayload"
    Public Const PUBSTOREPAYLOAD As String = "PubStorePayload"
    Public Const SUBSTOREENTRYX As String = "SubStoreEntry"
    Public Const PUBSTOREENTRYX As String = "PubStoreEntry"
    Public Const SUBURIENTRYX As String = "SubURIEntry"
    Public Const SUBSAMPLETEMPLATE As String = "SubsampleTemplate"
    Public Const SUBSAMPLESECS As String = "SubsampleSecs"
    Public Const SUBMINSECSENTRYX As String = "SubMinSecsEntry"
    Public Const SUBDISPLAYPRIORITYENTRYX As String = "SubDisplayPriorityEntry"
    Public Const SUBDISPLAYPRIORITYDIV As String = "SubDisplayPriorityDiv"
    Public Const SUBDISPLAYPRIORITY As String = "SubDisplayPriority"

    Public Const SUBDISPLAYTYPE As String = "SubDisplayType"
    Public Const SUBSTATUSTYPE As String = "SubStatusType"
    Public Const SUBSTATUSTYPEENTRYX As String = "SubStatusTypeEntry"
    Public Const SUBDEVICEAPI As String = "SubDeviceAPI"
    Public Const PUBURIENTRYX As String = "PubURIEntry"
    Public Const CHARTFILETYPE As String = "ChartFileType"

    'Influx
    Public Const INFLUXIP As String = "InfluxIP"
    Public Const INFLUXTOKEN As String = "InfluxToken"
    Public Const INFLUXFIELDFORMAT As String = "InfluxFieldFormat"
    Public Const INFLUXDATEFORMAT As String = "InfluxDateFormat"
    Public Const SQLDATEFORMAT As String = "SQLDateFormat"
    Public Const INFLUXTABLE As String = "InfluxTable"
    Public Const INFLUXDB As String = "InfluxDB"
    Public Const INFLUXCELLDIV As String = "InfluxCellDiv"
    Public Const INFLUXBUCKET As String = "InfluxBucket"
    Public Const INFLUXORG As String = "InfluxOrg"
    Public Const INFLUXFIELDS As String = "InfluxFields"

    Public Const DEVICEREFFILTER As String = "DeviceRefFilter"
    Public Const DEVICEVALUE As String = "Value"
    Public Const HTTPPROTOCOLDIV As String = "HTTPProtocolDiv"
    Public Const HTTPHEADERDIV As String = "HTTPHeaderDiv"
    Public Const HTTPIPDIV As String = "HTTPIPDiv"
    Public Const HTTPAUTHDIV As String = "HTTPAuthDiv"
    Public Const MQTTBROKERDIV As String = "MQTTBrokerDiv"
    Public Const MQTTBROKERRETAINDIV As String = "MQTTBrokerRetainDiv"
    Public Const EDITPAGE As String = "EditPage"
    Public Const DELETEMANBUTTONDIV As String = "DeleteManButtonDiv"
    Public Const GW1000_IP As String = "GW1000IP"
    Public Const GW1000_PORT As String = "GW1000Port"
    Public Const GW1000_DISCONNECT As String = "GW1000Disconnect"
    Public Const GW10000_TIMEOUT As String = "GW1000Timeout"
    ''' <summary>
    ''' These six parallel arrays store their elements so that entries at the same index belong
    ''' together. Nothing ties them but that index, so they have to be sized together: ReDim without
    ''' Preserve discards existing elements, and reading an index beyond a shorter array throws
    ''' IndexOutOfRangeException. The Disconnect array holds Integers, the topic, address, port and
    ''' timeout arrays hold text, and the last array holds objects that are Nothing until created.
    ''' </summary>
    Public gGW1000Topic As String()
    Public gGW1000_IP As String()
    Public gGW1000_Port As String()
    Public gGW1000_Disconnect As Integer()
    Public gGW1000_Timeout As String()
    Public oGW1000 As GW1000()

    Public Const DEFAULTFLOOR As String = "DefaultFloor"
    Public Const DEFAULTROOM As String = "DefaultRoom"
    Public Const DEFAULTPARENT As String = "DefaultParent"
    Public Const SUBLOCATION As String = "SubLocation"
    Public Const SUBFLOOR As String = "SubFloor"
    Public Const SUBROOM As String = "SubRoom"
    Public Const DEFAULTLOCATIONOPTION As String = "DefaultLocationOption"
    Public Const DEFAULTNAMEOPTION As String = "DefaultNameOption"
    Public Const DEFAULTMISCOPTION As String = "DefaultMiscOption"
    Public Const DEFAULTLOCATIONDIV As String = "DefaultLocationDiv"
    Public Const DEFAULTPARENTOPTION As String = "DefaultParentOption"
    Public Const DEFAULTPARENTDIV As String = "DefaultParentDiv"
    Public Const SUBLOCATIONENTRYX As String = "SubLocationEntry"
    Public Const DAIKINIPDIV As String = "DaikinIPDiv"
    Public Const VENSTARIPDIV As String = "VenstarIPDiv"
    Public Const VENSTARPOLLRATE As String = "VenstarPollRate"
    Public Const VENSTARIP As String = "VenstarIP"
    Public Const VENSTARMODEL As String = "VenstarModel"
    Public Const AIRTOUCHIPDIV As String = "AirTouchIPDiv"
    Public Const AIRTOUCHPOLLRATE As String = "AirTouchPollRate"
    Public Const AIRTOUCHIP As String = "AirTouchIP"
    Public Const VENSTARDISCONNECT As String = "VenstarDisconnect"
    Public Const MIDEAACCOUNT As String = "MideaAccount"
    Public Const MIDEAFOLDER As String = "MideaFolder"
    Public Const MIDEAPASSWORD As String = "MideaPassword"
    Public Const MIDEAPOLLRATE As String = "MideaPollRate"
    Public Const MIDEAIP As String = "MideaIP"

    Public Const SWITCHBOTTOKEN As String = "SwitchbotToken"
    Public Const SWITCHBOTSECRET As String = "SwitchbotSecret"
    Public Const SWITCHBOTPOLLRATE As String = "SwitchbotPollRate"
    Public Const SWITCHBOTDISCONNECT As String = "SwitchbotDisconnect"
    Public Const SWITCHBOTWEBHOOK As String = "SwitchbotWebhook"
    Public Const SWITCHBOTAUTOCREATE As String = "SwitchbotAutocreate"

    Public Const MQTTQUERY As String = "MQTTQuery"
    Public Const POPULATEMQTT As String = "PopulateMQTT"
    Public Const MQTT As String = "MQTT"

    ''' <summary>
    ''' These are cell-level fragments. NEWTABLEROW closes a cell and its row, then opens a new row
    ''' and its first cell, so it sits between two cell contents. ROWSTART &amp; TD &amp; "a" &amp;
    ''' NEWTABLEROW &amp; "b" &amp; TDEND &amp; ROWEND yields
    ''' "&lt;tr&gt;&lt;td&gt;a&lt;/td&gt;&lt;/tr&gt;&lt;tr&gt;&lt;td&gt;b&lt;/td&gt;&lt;/tr&gt;".
    ''' TABLECLOSE ends only the table, while TABLEEND closes an open row first and then the table.
    ''' </summary>
    Public Const BREAK As String = "<br>"
    Public Const TD As String = "<td>"
    Public Const TDEND As String = "</td>"
    Public Const NEWTABLEROW As String = "</td></tr><tr><td>"
    Public Const TABLECLOSE As String = "</table>"
    Public Const TABLEEND As String = "</tr></table>"
    Public Const BOLDDIVEND As String = "</div><b>"
    ''' <summary>
    ''' INNERTABLE opens three elements at once: a cell, a full-width table inside it, and that
    ''' table's first row. Nested content therefore goes in as cells. Closing needs TABLEEND for the
    ''' inner row and table, then TDEND for the outer cell. Leaving out either one shifts every
    ''' following cell of the outer table into the wrong place.
    ''' </summary>
    Public Const INNERTABLE As String = "<td><Table align='center' frame='void' width='100%'><tr>"
    ''' <summary>
    ''' These table openers start a new paragraph and end with an open row, ready for cells, so each
    ''' one is closed with TABLEEND, which ends that row and the table together. They differ only in
    ''' width and alignment. frame='void' removes the outer border, and the apostrophe-quoted
    ''' attributes let these fragments sit inside double-quoted VB literals without escaping.
    ''' </summary>
    Public Const TABLE700 As String = "<p><table width='700' align='center' frame='void'><tr>"
    Public Const TABLE1000 As String = "<p><table  width='1200'  align='left' frame='void'><tr>"
    Public Const TABLESTART As String = "<p><table  align='left' frame='void'><tr>"
    Public Const TABLECENTER As String = "<p><table  align='center' frame='void'><tr>"

    ''' <summary>
    ''' This is help text shown beside the accept checkboxes. The second message names the checkbox
    ''' by its letter and the first points to the Ref box by its position, so moving or relabelling
    ''' those controls leaves the wording out of step with the page.
    ''' </summary>
    Public Const PLUGINACCEPT As String = "Check to associate new HS Device with MQTT Topic.  If Topic is to be associated with existing HS Device then use the Ref box to the right to enter the non-plugin Device Reference."
    Public Const NONPLUGINACCEPT As String = "Check to associate the HS Device with Pub/Sub Topics.  The Topic selection boxes will appear after 'A' checked."
    ''' <summary>
    ''' This builds a centred Refresh/Rebuild button inside its own small table, with a blank row
    ''' above it for spacing and a paragraph break after. The button's onClick calls a script
    ''' function named RefreshPage. A page that includes this fragment therefore needs that function
    ''' defined, or the click raises a script error in the browser.
    ''' </summary>
    Public Const REFRESHBUTTON As String = "<p><table><tr><td>&nbsp;</td><tr><td align='center'><input type='button' name ='UpdateButton' onClick='javascript:RefreshPage();' value='Refresh/Rebuild'></td></tr></table><p>"
    ''' <summary>
    ''' These pieces build an element with an id: DIV &amp; "Status" &amp; DIVCLOSE &amp; "ok" &amp;
    ''' ENDDIV yields "&lt;div id='Status'&gt;ok&lt;/div&gt;". The id sits between apostrophes, so
    ''' an id containing one ends the attribute early and the rest lands in the tag as stray text.
    ''' BOLDDIV is the same opening with a bold tag in front.
    ''' </summary>
    Public Const BOLDDIV As String = "<b><div id='"
    Public Const DIV As String = "<div id='"
    Public Const ENDDIV As String = "</div>"
    Public Const DIVCLOSE As String = "'>"
    ''' <summary>
    ''' These are names for the Pub and Sub settings, mostly in matching pairs such as PUBPATTERN
    ''' and SUBPATTERN or PUBQOS and SUBQOS. Only the text is compared wherever they are used as
    ''' keys or form field names. Two constants with equal text therefore address the same entry,
    ''' whatever their identifiers suggest.
    ''' </summary>
    Public Const PUBREF As String = "PubRef"
    Public Const PUBTOPIC As String = "PubTopic"
    Public Const PUBSUB As String = "PubSub"
    Public Const PUBVALUECHANGE As String = "PubValueChange"
    Public Const PUBVALUESET As String = "PubValueSet"
    Public Const PUBLOGCHANGE As String = "PubLogChange"
    Public Const PUBSTRINGCHANGE As String = "PubStringChange"
    Public Const PUBQOS As String = "PubQOS"
    Public Const PUBTEMPLATE As String = "PubTemplate"
    Public Const PUBTAG As String = "PubTag"
    Public Const PUBINTERFACE As String = "PubInterface"
    Public Const SUBINTERFACE As String = "SubInterface"
    Public Const PUBRETAIN As String = "PubRetain"
    Public Const MANREF As String = "ManRef"
    Public Const MANSOURCE As String = "ManSource"
    Public Const MANREFENTRYX As String = "ManRefEntry"
    Public Const MANSOURCEENTRYX As String = "ManSourceEntry"
    Public Const CHANGEENTRYX As String = "ChangeEntry"
    Public Const SUBSOURCE As String = "SubSource"
    Public Const SUBPATTERN As String = "SubPattern"
    Public Const PUBPATTERN As String = "PubPattern"
    Public Const SUBREPLACE As String = "SubReplace"
    Public Const PUBREPLACE As String = "PubReplace"
    Public Const SUBEXTRACT As String = "SubExtract"
    Public Const PUBEXTRACT As String = "PubExtract"
    Public Const SUBREF As String = "SubRef"
    Public Const SUBNAME As String = "SubName"
    Public Const SUBTOPIC As String = "SubTopic"
    Public Const SUBTYPE As String = "SubType"
    Public Const SUBVGP As String = "SubVGP"
    Public Const PUBVGP As String = "PubVGP"
    Public Const MANDELETE As String = "ManDelete"
    Public Const SUBPAYLOAD As String = "SubPayload"
    Public Const SUBTAG As String = "SubTag"
    Public Const SUBPARENT As String = "SubParent"
    Public Const SUBQOS As String = "SubQOS"
    Public Const SUBRETAIN As String = "SubRetain"
    Public Const SUBVGPMAX As String = "SubVgpMax"
    Public Const PUBPARENT As String = "PubParent"
    Public Const ENERGY As String = "Energy"
    Public Const SUBENERGY As String = "SubEnergy"
    Public Const PUBENERGY As String = "PubEnergy"
    Public Const DEVICETYPEAPI As String = "DeviceTypeAPI"
    Public Const DEVICESUBTYPEAPI As String = "DeviceSubTypeAPI"
    Public Const VGPMAX As String = "VgpMax"
    Public Const MINSECS As String = "MinSecs"
    Public Const TAG As String = "Tag"
    Public Const SUBENERGYENTRYX As String = "SubEnergy"
    Public Const PUBENERGYENTRYX As String = "PubEnergy"
    Public Const GENERAL As String = "General"
    Public Const COMMA As String = ","
    Public Const SEQUENCE As String = "Sequence"
    Public Const ASSOCIATIONS As String = "Associations"
    Public Const HSORT As String = "HistorySort"
    Public Const DSORT As String = "DeviceSort"
    Public Const PARENTREF As String = "ParentRef"
    Public Const ASORT As String = "Sort"
    Public Const REGEX As String = "Regex"
    Public Const CHECKED As String = "checked"

    ''' <summary>
    ''' These are lower-case topic roots. MQTT topics are case-sensitive, so each matches only
    ''' topics whose leading levels are spelled exactly this way. The second constant already spans
    ''' two levels, so a subscription covering everything beneath it is that text followed by "/#",
    ''' not the first level alone.
    ''' </summary>
    Public Const HOMEASSISTANT As String = "homeassistant"
    Public Const TASMOTADISCOVERYTOPIC As String = "tasmota/discovery"

    Public Const SEGMENTFILTER As String = "SegmentFilter"
    Public Const DEVICEFILTER As String = "DevicexFilter"
    Public Const SEARCHFILTER As String = "SearchFilter"
    Public Const HISTORYFILTER As String = "HistoryFilter"
    Public Const CHARTFILTER As String = "ChartFilterxx"
    ''' <summary>
    ''' PUBREFENTRYX is PUBREF followed by "Entry", and many pairs in this group, such as SUBTOPIC
    ''' and SUBTOPICENTRYX, follow the same pattern. Because "PubRefEntry" begins with "PubRef", a
    ''' StartsWith test on the base name also matches the entry name. Telling a base name from its
    ''' entry name therefore takes an exact comparison or a test of the longer name first.
    ''' </summary>
    Public Const PUBREFENTRYX As String = "PubRefEntry"
    Public Const PUBTOPICENTRYX As String = "PubTopicEntry"
    Public Const PUBTEMPLATEENTRYX As String = "PubTemplateEntry"
    Public Const PUBTAGENTRYX As String = "PubTagEntry"
    Public Const PUBINTERFACEENTRYX As String = "PubInterfaceEntry"
    Public Const SUBINTERFACEENTRYX As String = "SubInterfaceEntry"
    Public Const PUBCHANGEENTRYX As String = "PubChangeEntry"
    Public Const PUBQOSENTRYX As String = "PubQOSEntry"
    Public Const PUBSUBENTRYX As String = "PubSubEntry"
    Public Const PUBRETAINENTRYX As String = "PubRetainEntry"
    Public Const SUBSOURCEENTRYX As String = "SubSourceEntry"
    Public Const SUBPATTERNENTRYX As String = "SubPatternEntry"
    Public Const PUBPATTERNENTRYX As String = "PubPatternEntry"
    Public Const SUBREPLACEENTRYX As String = "SubReplaceEntry"
    Public Const PUBREPLACEENTRYX As String = "PubReplaceEntry"
    Public Const SUBEXTRACTENTRYX As String = "SubExtractEntry"
    Public Const PUBEXTRACTENTRYX As String = "PubExtractEntry"
    Public Const SUBTOPICENTRYX As String = "SubTopicEntry"
    Public Const SUBMISCENTRYX As String = "SubMiscEntry"
    Public Const SUBPARENTENTRYX As String = "SubParentEntry"
    Public Const SUBELEVATETOTOPIC As String = "SubElevateTopic"
    Public Const SUBREFENTRYX As String = "SubRefEntry"
    Public Const PUBREFMESSAGE As String = "PubRefMessage"

    ''' <summary>
    ''' These are upper-case names with underscores, kept as text. A comparison against them is
    ''' exact unless the caller requests case-insensitive matching, so the same word written in
    ''' another case does not match.
    ''' </summary>
    Public Const SUB_NO_STATUS_DISPLAY As String = "NO_STATUS_DISPLAY"
    Public Const SUB_NO_GRAPHICS_DISPLAY As String = "NO_GRAPHICS_DISPLAY"
    Public Const SUB_SET_DOES_NOT_CHANGE_LAST_CHANGE As String = "SET_DOES_NOT_CHANGE_LAST_CHANGE"
    Public Const SUB_AUTO_VOICE_COMMAND As String = "AUTO_VOICE_COMMAND"
    Public Const SUB_SHOW_VALUES As String = "SHOW_VALUES"
    Public Const SUB_STATUS_ONLY As String = "STATUS_ONLY"
    Public Const SUB_IS_LIGHT As String = "IS_LIGHT"
    Public Const SUB_IS_DIMMABLE As String = "IS_DIMMABLE"

    Public Const SUBTYPEENTRYX As String = "SubTypeEntry"
    Public Const ENCRYPTED As String = "Encrypted"
    Public Const SUBPAYLOADENTRYX As String = "SubPayloadEntry"
    Public Const SUBTAGENTRYX As String = "SubTagEntry"
    Public Const POPMESSAGE As String = "PAGE_popmessage"
    Public Const NEWPAGE As String = "PAGE_newpage"
    Public Const SUBQOSENTRYX As String = "SubQOSEntry"
    Public Const SUBRETAINENTRYX As String = "SubRetainEntry"
    Public Const HISTORYTAB As String = "HistoryTab"
    Public Const CHARTTAB As String = "ChartTab"
    Public Const PARAMETERTABLEDIV As String = "BeaconParametersDiv"
    Public Const BEACONTXPOWER As String = "BeaconTxPower"

    Public Const SHOWASSOCIATIONS As String = "ShowAssociations"
    Public Const FILTERTOPICDIV As String = "FilterTopicDiv"
    ''' <summary>
    ''' FORASSOC, FORHISTORY and FORCHART are three distinct selectors, 0 to 2, usable as Select
    ''' Case labels or as indices into a three-element array. A new selector needs a value not
    ''' already taken here, since an equal value could not be told apart where it is tested.
    ''' </summary>
    Public Const FORCHART As Integer = 2
    Public Const FORHISTORY As Integer = 1
    Public Const FORASSOC As Integer = 0
    Public Const FILTERDEVICEDIV As String = "FilterDeviceDiv"
    Public Const FILTERSEARCHDIV As String = "FilterSearchDiv"
    Public Const RECEIVEQUEUEINTERVAL As String = "ReceiveQueueInterval"
    Public Const RECEIVEQUEUEDEPTH As String = "ReceiveQueueDepth"
    Public Const SHOWASSOCDIV As String = "ShowAssocDiv"
    Public Const RETAINCHECKEDHISTORY As String = "RetainCheckedHistory"
    Public Const LOGCHECKEDHISTORY As String = "LogCheckedHistory"
    Public Const CATEGORYDIV As String = "CategoryDiv"
    Public Const CHANGETYPE As String = "ChangeType"
    Public Const TEMPLATE As String = "Template"
    Public Const CONFIG As String = "Config"
    Public Const CHARTDATEDIV As String = "ChartDateDiv"
    Public Const CHARTTIMEDIV As String = "ChartTimeDiv"
    Public Const CHARTDURATIONDIV As String = "ChartDurationDiv"
    Public Const ESPRESENSEREFDIV As String = "EspresenseRefDiv"
    Public Const ESPRESENSEFINGERPRINTDIV As String = "EspresenseFingerprintDiv"
    Public Const ESPRESENSEROOMDIV As String = "EspresenseRoomDiv"
    Public Const REFRESHESPRESENCEINFO As String = "RefreshEspresenseInfo"
    Public Const ESPRESENSEINFODIV As String = "EspresenceInfoDiv"

    Public Const ESPRESENSERAWDATA As String = "EspresenseRawData"
    Public Const ESPRESENSEINHIBIT As String = "EspresenseInhibit"

    Public Const COMMANDAPSPATH As String = "CommandAPSPath"
    Public Const COMMANDAPSINTERVAL As String = "CommandAPSInterval"
    Public Const POWERVIEWIP As String = "PowerViewIP"
    Public Const POWERVIEWINTERVAL As String = "PowerViewInterval"
    Public Const POWERVIEWURL As String = "PowerViewURL"
    Public Const CHARTMIN1 As String = "ChartMin1"
    Public Const CHARTMIN2 As String = "ChartMin2"
    Public Const CHARTMAX1 As String = "ChartMax1"
    Public Const CHARTMAX2 As String = "ChartMax2"
    Public Const CHARTSELECTDIV As String = "ChartSelectDiv"
    Public Const CHARTSAVE As String = "ChartSave"
    Public Const CHARTDELETE As String = "ChartDelete"
    Public Const CHARTSAVENAME As String = "ChartSaveName"
    ''' <summary>
    ''' These are section names that group related keys in the settings store. They are matched by
    ''' text just like the keys, so renaming a group moves every setting under it out of reach of
    ''' values already saved under the old section name.
    ''' </summary>
    Public Const POWERVIEW_GROUP As String = "PowerView"

    Public Const CHART_GROUP As String = "CHART"
    Public Const VENSTAR_GROUP As String = "Venstar"
    Public Const MIDEA_GROUP As String = "Midea"
    Public Const AIRTOUCH_GROUP As String = "AirTouch"
    Public Const BEACON_GROUP As String = "Beacon"

    Public Const TCP_GROUP As String = "TCP"
    Public Const YOLINK_GROUP As String = "YOLINK"
    Public Const SERIAL_GROUP As String = "SERIAL"
    Public Const DAIKIN_GROUP As String = "DAIKIN"
    Public Const EPSON_GROUP As String = "EPSON"
    Public Const ROOM_GROUP As String = "ROOM"
    Public Const FLOOR_GROUP As String = "FLOOR"
    Public Const HTTPURL_GROUP As String = "HTTP"
    Public Const HTTPOATH2_GROUP As String = "OAUTH2"
    Public Const GEOFENCE_GROUP As String = "GEOFENCE"
    Public Const BROADLINK_INI_FILE As String = "BROADLINK.ini"
    Public Const SOLARRESOURCEID As String = "SolarResourceId"
    Public Const SOLARAPIKEY As String = "SolarApiKey"
    Public Const SOLARMQTTIP As String = "SolarMQTTIP"
    Public Const SOLARDISCONNECT As String = "SolarDisconnect"
    Public Const SOLARQUOTA As String = "SolarQuota"

    Public Const YOLINKX As String = "YoLink"
    Public Const YOLINKCREDENTIALSDIV As String = "YoLinkCredentialsDiv"
    Public Const YOLINKCSNAME As String = "YoLinkCSName"
    Public Const YOLINKCSID As String = "YoLinkCSID"
    Public Const YOLINKSECKEY As String = "YoLinkSecKey"
    Public Const YOLINKMULTIPLECLIENTS As String = "YoLinkMultipleClients"
    Public Const YOLINKSERVERCREDENTIALS As String = "YoLinkServerCredentials"
    Public Const YOLINKSERVERDISCONNECT As String = "YoLinkServerDisconnect"
    Public Const YOLINKACCESS As String = "YoLinkAccess"
    Public Const YOLINKREFRESH As String = "YoLinkRefresh"
    Public Const YOLINKEXPIRES As String = "YoLinkExpires"
    ''' <summary>
    ''' SERIALTOPIC is a topic prefix ending in a slash, so SERIALTOPIC &amp; "COM3" yields
    ''' "Serial/COM3", a two-level topic. Each further slash in the appended text adds another
    ''' level. The characters + and # act as wildcards in MQTT subscriptions, so a name containing
    ''' them is not matched literally when used in a subscription.
    ''' </summary>
    Public Const SERIALTOPIC As String = "Serial/"

    Public Const CHARTSELECTED As String = "ChartSelected"
    Public Const CHARTDURATION As String = "Duration"
    ''' <summary>
    ''' This message begins with a space so it can follow an axis label directly: "Chart 1" &amp;
    ''' INVALIDAXIS reads "Chart 1 Y axis min needs to be number or blank for autoscaling".
    ''' </summary>
    Public Const INVALIDAXIS As String = " Y axis min needs to be number or blank for autoscaling"

    Public Const CLEARDEVICEFILTER As String = "ClearDeviceFilter"
    Public Const CLEARTOPICFILTER As String = "ClearTopicFilter"
    Public Const CLEARHISTORYFILTER As String = "ClearHistoryFilter"
    Public Const CLEARCHARTFILTER As String = "ClearChartFilter"
    Public Const LOCKCHARTAXIS As String = "LockChartAxis"

    Public Const RATEINT As String = "RateInt"
    Public Const GEOFENCEDISTANCE As String = "GeoFenceDistance"
    Public Const MONKEYTOKEN As String = "MonkeyToken"
    Public Const MONKEYSECRET As String = "MonkeySecret"
    Public Const EXTRAPROCESS As String = "ExtraProcess"
    Public Const EXTRAPROCESSDIV As String = "ExtraProcessDiv"
    Public Const RESOURCEX As String = "Resource"
    ''' <summary>
    ''' PROC ends in a dot, so it acts as a prefix: PROC &amp; "name" yields "proc.name".
    ''' </summary>
    Public Const PROC As String = "proc."

    ''' <summary>
    ''' These are single-letter ids for table cells and divs, A through Y, with each letter used
    ''' once in this set of twenty-five. A new cell or div constant in this set needs a letter not
    ''' taken here, such as Z. Otherwise two elements would share an id and lookups by that id would
    ''' find whichever comes first.
    ''' </summary>
    Public Const ACCEPTCELL As String = "A"

    Public Const ACCEPTDIV As String = "B"

    Public Const NONPLUGINCMNDCELL As String = "C"
    Public Const NONPLUGINCPAYLOADCELL As String = "D"
    Public Const EXISTINGREFCELL As String = "E"
    Public Const BEACONCELL As String = "F"
    Public Const DATEDIV As String = "G"
    Public Const HISTORYCELL As String = "H"

    Public Const REFDIV As String = "I"

    Public Const EXPRESSDIV As String = "J"

    Public Const TOPICDIV As String = "K"
    Public Const EXPRESSCELL As String = "L"
    Public Const OBSOLETECELL As String = "M"
    Public Const REFCELL As String = "N"
    Public Const PAYLOADDIV As String = "O"

    Public Const REJECTDIV As String = "P"

    Public Const PUBLISTCELL As String = "Q"

    Public Const REJECTCELL As String = "R"
    Public Const PLUGINTOPICCELL As String = "S"
    Public Const NONPLUGINTOPICCELL As String = "T"
    Public Const OBSOLETEDIV As String = "U"
    Public Const OBSOLETEHEADERDIV As String = "V"
    Public Const INFLUXCELL As String = "W"
    Public Const CHARTCELL As String = "X"
    Public Const HREFDIV As String = "Y"
    ''' <summary>
    ''' These letters restart at A, so each letter also names something in the set above. A letter
    ''' identifies its constant only together with the set it belongs to. This set runs A through Z,
    ''' then lower-case a through q, each once. Upper and lower case are different values here, "A"
    ''' versus "a", so comparisons on them must be case-sensitive, as String.Equals and = under
    ''' Option Compare Binary are.
    ''' </summary>
    Public Const RELAYIPCOLUMN As String = "A"
    Public Const RELAYPORTCOLUMN As String = "B"
    Public Const RELAYPOLLCOLUMN As String = "C"
    Public Const DAIKINIPCOLUMN As String = "D"
    Public Const SERIALPORTCOLUMN As String = "E"
    Public Const SERIALBAUDCOLUMN As String = "F"

    Public Const SERIALEOLCOLUMN As String = "G"
    Public Const SERIALRATECOLUMN As String = "H"
    Public Const WLEDIP As String = "I"
    Public Const WLEDMAXSEGMENT As String = "J"
    Public Const BEACONTAB As String = "K"
    Public Const OMGTAB As String = "L"
    Public Const AIRTOUCHIPCOLUMN As String = "M"
    Public Const DAIKINPROTOCOLCOLUMN As String = "N"
    Public Const PLAYLISTSELECTED As String = "O"
    Public Const PLAYLISTNEW As String = "P"
    Public Const EXECUTEPLAYLIST As String = "Q"
    Public Const PLAYLISTCELL As String = "R"
    Public Const GW10000IPCOLUMN As String = "S"
    Public Const GW1000PORTCOLUMN As String = "T"
    Public Const GW1000DISCONNECTCOLUMN As String = "U"
    Public Const ESPRESENSERADIUSCOLUMN As String = "V"
    Public Const ESPRESENSEEXITDWELLCOLUMN As String = "W"
    Public Const ESPRESENSEASSOCIATECOLUMN As String = "X"
    Public Const ESPRESENSETXGAINCOLUMN As String = "Y"
    Public Const ESPRESENSESQLITECOLUMN As String = "Z"
    Public Const ESPRESENSEINFLUXDBCOLUMN As String = "a"
    Public Const DAIKINKEYCOLUMN As String = "b"
    Public Const GW1000TIMEOUTCOLUMN As String = "c"
    Public Const EPSONIPCOLUMN As String = "d"
    Public Const EPSONPOLLCOLUMN As String = "e"
    Public Const EPSONDISCONNECTCOLUMN As String = "f"
    Public Const SERIALPROTOCOLCOLUMN As String = "g"
    Public Const SERIALCREDENTIALSCOLUMN As String = "h"
    Public Const ESPRESENSEDELETECOLUMN As String = "i"
    Public Const RESOURCECOLUMN As String = "j"
    Public Const EXTRAPROCESSCOLUMN As String = "k"
    Public Const VENSTARIPCOLUMN As String = "l"
    Public Const VENSTARMODELCOLUMN As String = "m"
    Public Const COMMANDCOLUMN As String = "n"
    Public Const MIDEAIPCOLUMN As String = "o"
    Public Const POWERVIEWCOLUMN As String = "p"
    Public Const SERIALDECODERCOLUMN As String = "q"
    ''' <summary>
    ''' This third letter set starts again at A, runs through Z and continues with lower-case
    ''' letters up to j, each used at most once within the set. A new entry needs a letter checked
    ''' against this set only. Letters from different sets must not be mixed in one lookup, because
    ''' "A" here, "A" in the set above and "A" among the cell ids are the same text.
    ''' </summary>
    Public Const YOLINKCOLUMN As String = "A"
    Public Const YOLINKSERVER As String = "B"
    Public Const HTTPIPCOLUMN As String = "C"
    Public Const HTTPPOLLCOLUMN As String = "D"
    Public Const HTTPPROTOCOLCOLUMN As String = "E"
    Public Const HTTPHEADERCOLUMN As String = "F"

    Public Const GEOFENCENAMECOLUMN As String = "G"
    Public Const GEOFENCELATCOLUMN As String = "H"
    Public Const GEOFENCELONCOLUMN As String = "I"
    Public Const GEOFENCEDISTANCECOLUMN As String = "J"
    Public Const MONKEY_TOKEN As String = "K"
    Public Const MONKEY_SECRET As String = "L"
    Public Const SENSECOLUMN As String = "M"
    Public Const HUBSPACECOLUMN As String = "N"
    Public Const SWITCHBOTCOLUMN As String = "O"
    Public Const TANKUTILITYCOLUMN As String = "P"
    Public Const ABODECOLUMN As String = "Q"
    Public Const HTTPAUTHCOLUMN As String = "R"
    Public Const HTTPUSERPASSCOLUMN As String = "S"
    Public Const HTTPENDPOINTCOLUMN As String = "T"
    Public Const ECONETUSERNAMECOLUMN As String = "U"
    Public Const ECONETPASSWORDCOLUMN As String = "V"
    Public Const ECONETDISCONNECTCOLUMN As String = "W"
    Public Const ECONETENABLECOLUMN As String = "X"
    Public Const ECONETTIMERMSCOLUMN As String = "Y"
    Public Const HTTPOAUTH2URLCOLUMN As String = "Z"
    Public Const HTTPOAUTH2PAYLOADCOLUMN As String = "a"
    Public Const OAUTH2BUTTONCOLUMN As String = "b"
    Public Const NUHEATCOLUMN As String = "c"
    Public Const ORBITCOLUMN As String = "d"
    Public Const SOLARCOLUMN As String = "e"
    Public Const HYDRAWISECOLUMN As String = "f"
    Public Const NEXIACOLUMN As String = "h"
    Public Const CARRIERCOLUMN As String = "i"
    Public Const OMNILOGICCOLUMN As String = "j"

    Public Const NUHEAT_GROUP As String = "NuHeat"
    Public Const NUHEATUSERNAME As String = "NuHeatUsername"
    Public Const NUHEATPASSWORD As String = "NuHeatPassword"
    Public Const NUHEATDISCONNECT As String = "NuHeatDisconnect"
    Public Const NUHEATPOLLRATE As String = "NuHeatPollRate"
    Public Const NUHEATSERIALNUMBER As String = "NuHeatSerialNumber"
    Public Const TANKUTILITY_GROUP As String = "TankUtility"
    Public Const TANKUTILITYUSERNAME As String = "TankUtilityUsername"
    Public Const TANKUTILITYPASSWORD As String = "TankUtilityPassword"
    Public Const TANKUTILITYDISCONNECT As String = "TankUtilityDisconnect"
    Public Const TANKUTILITYPOLLRATE As String = "TankUtilityPollRate"
    Public Const TANKUTILITYSERIALNUMBER As String = "TankUtilitySerialNumber"
    Public Const TANKUTILITYENABLE As String = "TankUtilityEnable"
    Public Const NEXIA_GROUP As String = "Nexia"
    Public Const NEXIAUSERNAME As String = "NexiaUsername"
    Public Const NEXIAPASSWORD As String = "NexiaPassword"
    Public Const NEXIADISCONNECT As String = "NexiaDisconnect"
    Public Const NEXIAPOLLRATE As String = "NexiaPollRate"
    Public Const NEXIASERIALNUMBER As String = "NexiaSerialNumber"
    Public Const NEXIABRAND As String = "NexiaBrand"
    ''' <summary>
    ''' This fourth, short letter set runs A to D. Its values have the same text as the first four
    ''' letters of the other sets, so, as with those, they are distinguishable only by the context
    ''' that reads them.
    ''' </summary>
    Public Const INTERACTIVE_REPLACEMENT As String = "A"
    Public Const INTERACTIVE_SEND_MQTT As String = "B"
    Public Const INTERACTIVE_SCRIPT As String = "C"
    Public Const INTERACTIVE_SCRIPT_COMMAND As String = "D"
    Public Const INTERACTIVEREPLACEMENTDIV As String = "InteractiveReplacementDiv"
    Public Const INTERACTIVESCRIPTDIV As String = "InteractiveScriptDiv"
    ''' <summary>
    ''' STATISTICSTOPIC is a prefix ending in a slash, so an appended name becomes a third topic
    ''' level: STATISTICSTOPIC &amp; "Received" yields "MQTT/Statistics/Received".
    ''' </summary>
    Public Const STATISTICSTOPIC As String = "MQTT/Statistics/"
    Public Const ALL As String = "All"
    Public Const ECONET_GROUP As String = "EcoNet"
    Public Const ECONETUSERNAME As String = "EcoNetUsername"
    Public Const ECONETPASSWORD As String = "EcoNetPassword"
    Public Const ECONETDISCONNECT As String = "EcoNetDisconnect"
    Public Const ECONETTIMERMS As String = "EcoNetTimer"
    Public Const ECONETENABLE As String = "EcoNetEnable"
    ''' <summary>
    ''' These hold one block of settings per integration group: username, password, serial number
    ''' and Integer timing values. Three of the blocks pair a single serial-number string with an
    ''' array of serial numbers. The disconnect fields in these blocks are Integer, whereas
    ''' gDisconnect and one other disconnect field further down are Boolean, so the two kinds do not
    ''' mix without conversion.
    ''' </summary>
    Public gNuHeatUsername As String
    Public gNuHeatPassword As String
    Public gNuHeatSerialNumber As String
    Public gNuHeatPollrate As Integer
    Public gNuHeatDisconnect As Integer
    Public gArrNuHeatSerialNumber() As String
    Public gNexiaUsername As String
    Public gNexiaPassword As String
    Public gNexiaSerialNumber As String
    Public gNexiaPollrate As Integer
    Public gNexiaDisconnect As Integer
    Public gArrNexiaSerialNumber() As String
    Public gNexiaBrand As String
    ''' <summary>
    ''' Object fields such as these start as Nothing and stay so until code creates the object. Any
    ''' member access before that throws NullReferenceException, so code that may run before
    ''' creation, or after an object is released, needs an IsNot Nothing check first.
    ''' </summary>
    Public oNexia As Nexia
    Public oNuHeat As NuHeat
    Public gTankUtilityUsername As String
    Public gTankUtilityPassword As String
    Public gTankUtilitySerialNumber As String
    Public gTankUtilityDisconnect As Integer
    Public gArrTankUtilitySerialNumber() As String
    'Sense
    Public Const SENSE_GROUP As String = "Sense"
    Public Const SENSEUSERNAME As String = "SenseUsername"
    Public Const SENSEPASSWORD As String = "SensePassword"
    Public Const SENSEPOLLRATE As String = "SensePollrate"
    Public Const SENSEPRECISION As String = "SensePrecision"
    Public Const SENSEDISCONNECT As String = "SenseDisconnect"
    Public Const SENSEENABLE As String = "SenseEnable"
    Public Const SENSETOKEN As String = "SenseToken"
    Public Const SENSEMONITOR As String = "SenseSensorMonitor"

    Public Const SENSEUSER As String = "SenseSensorUser"
    Public Const SENSEACCOUNT As String = "SenseSensorAccount"
    Public Const SENSEENERGY As String = "SenseEnergy"
    Public Const SENSEPERIOD As String = "SensePeriod"
    Public gSenseUsername As String
    Public gSensePassword As String
    Public gSensePollrate As Integer
    Public gSenseDisconnect As Integer
    Public gSensePrecision As Integer

    Public Const HUBSPACE_GROUP As String = "Hubspace"
    Public Const HUBSPACEUSERNAME As String = "HubspaceUsername"
    Public Const HUBSPACEPASSWORD As String = "HubspacePassword"
    Public Const HUBSPACEPOLLRATE As String = "HubspacePollrate"
    Public Const HUBSPACEDISCONNECT As String = "HubspaceDisconnect"
    Public Const HUBSPACEPYTHON As String = "HubspacePython"
    Public Const HUBSPACEPYTHONSCRIPT As String = "HubspacePythonScript"
    Public Const CARRIER_GROUP As String = "Carrier"
    Public Const CARRIERUSERNAME As String = "CarrierUsername"
    Public Const CARRIERPASSWORD As String = "CarrierPassword"
    Public Const CARRIERPOLLRATE As String = "CarrierPollrate"
    Public Const CARRIERDISCONNECT As String = "CarrierDisconnect"
    Public Const CARRIERPYTHON As String = "CarrierPython"
    Public Const CARRIERPYTHONSCRIPT As String = "CarrierPythonScript"

    Public Const OMNILOGIC_GROUP As String = "Omnilogic"
    Public Const OMNILOGICUSERNAME As String = "OmnilogicUsername"
    Public Const OMNILOGICPASSWORD As String = "OmnilogicPassword"
    Public Const OMNILOGICPOLLRATE As String = "OmnilogicPollrate"
    Public Const OMNILOGICDISCONNECT As String = "OmnilogicDisconnect"
    Public Const OMNILOGICPYTHON As String = "OmnilogicPython"
    Public Const OMNILOGICPYTHONSCRIPT As String = "OmnilogicPythonScript"
    Public Const ORBIT_GROUP As String = "Orbit"
    Public Const ORBITUSERNAME As String = "OrbitUsername"
    Public Const ORBITPASSWORD As String = "OrbitPassword"
    Public Const ORBITDISCONNECT As String = "OrbitDisconnect"
    Public Const HYDRAWISE_GROUP As String = "Hydrawise"
    Public Const HYDRAWISEUSERNAME As String = "HydrawiseUsername"
    Public Const HYDRAWISEPASSWORD As String = "HydrawisePassword"
    Public Const HYDRAWISEDISCONNECT As String = "HydrawiseDisconnect"
    Public Const HYDRAWISEEXTRA As String = "HydrawiseExtra"
    Public Const HYDRAWISECHARTDAYS As String = "HydrawiseChartDays"
    Public Const HYDRAWISEVIRTUALFLOW As String = "HydrawiseVirtualFlow"
    Public Const HYDRAWISEVIRTUALZONEFLOW As String = "HydrawiseVirtualZoneFlow"
    Public Const HYDRAWISEAUTORESETFLOW As String = "HydrawiseAutoresetFlow"
    Public Const HYDRAWISECHARTDIV As String = "HydrawsieChartDiv"
    Public Const ABODE_GROUP As String = "Abode"
    Public Const ABODEUSERNAME As String = "AbodeUsername"
    Public Const ABODEPASSWORD As String = "AbodePassword"
    Public Const ABODEDISCONNECT As String = "AbodeDisconnect"
    Public Const ABODECAMFOLDER As String = "AbodeCamFolder"

    Public Const SWITCHBOT_GROUP As String = "Switchbot"

    Public Const BROADLINK_SCAN As String = "Broadlink_Scan"
    Public Const BROADLINK_LEARN_IR As String = "Broadlink_Learn_IR"
    Public Const BROADLINK_LEARN_RF_FREQ As String = "Broadlink_Learn_RF_FREQ"
    Public Const BROADLINK_LEARN_RF_CODE As String = "Broadlink_Learn_RF_CODE"
    Public Const BROADLINK_CANCEL_LEARN As String = "Broadlink_Cancel_Learn"
    Public Const BROADLINK_PLAY_CODE As String = "Broadlink_Play_Code"
    Public Const BROADLINK_IMPORT As String = "Broadlink_Import"
    Public Const BROADLINK_FILENAME As String = "Broadlink_Filename"
    Public Const BROADLINK_APPLIANCE As String = "Broadlink_Appliance"
    Public Const BROADLINKENDPOINT As String = "BroadlinkEndPoint"
    Public Const BROADLINKMAC As String = "BroadlinkMAC"
    Public Const BROADLINKMACSTR As String = "BroadlinkMACstr"
    Public Const BROADLINKDEVICETYPE As String = "BroadlinkDeviceType"
    Public Const BROADLINKDEVICEID As String = "BroadlinkDeviceId"
    Public Const BROADLINKENCRYPTIONKEY As String = "BroadlinkeEncryptionKey"
    Public Const BROADLINK_IP As String = "BroadlinkIP"
    Public Const BROADLINKCODESELECTDIV As String = "BroadlinkCodeSelectDiv"
    Public Const BROADLINKCODENAMEDIV As String = "BroadlinkCodeSelectDiv"
    Public Const BROADLINKIPDIV As String = "BroadlinkIPDiv"
    Public Const BROADLINKSTATUSDIV As String = "BroadlinkStatusDiv"
    Public Const BROADLINKFEEDBACKDIV As String = "BroadlinkFeedbackDiv"
    Public Const BROADLINK_SECURITY As String = "BroadlinkSecurity"
    Public Const BROADLINK_PASSWORD As String = "BroadlinkPassword"
    Public Const BROADLINK_SSID As String = "BroadlinkSSID"
    Public Const BROADLINK_JOIN_NETWORK As String = "BroadlinkJoinNetwork"
    Public Const BROADLINKRFLEARNDIV As String = "BroadlinkRFLearnDiv"
    Public Const BROADLINKIMPORTDIV As String = "BroadlinkImportDiv"
    Public Const BROADLINK_ACTIVE_UNIT As String = "BroadlinkActiveUnit"
    Public Const BROADLINK_HSMODEL As String = "BroadlinkHSModel"
    Public Const BROADLINK_MANUAL_IR_ASSIGNMENT = "BroadlinkManualIRAssignment"
    Public Const BROADLINK_MANUAL_RF_ASSIGNMENT = "BroadlinkManualRFAssignment"
    Public Const BROADLINK_MANUAL_REMOVE = "BroadlinkManualRemove"
    Public Const BROADLINK_AUTO_ASSIGNMENT = "BroadlinkAutoAssignment"
    Public Const BROADLINKX As String = "Broadlink"
    Public Const BROADLINK_LIBRARY As String = "BroadlinkLibrary"
    Public Const BROADLINK_DELETE_CODE As String = "BroadlinkDeleteCode"
    Public Const BROADLINKLIBRARYDIV As String = "BroadlinkLibraryDiv"
    Public Const BROADLINK_REPEAT As String = "BroadlinkRepeat"
    Public Const BROADLINK_PULSE As String = "BroadlinkPulse"
    Public Const BROADLINKREPEATDIV As String = "BroadlinkRepeatDiv"
    Public Const BROADLINKPULSEDIV As String = "BroadlinkPulseDiv"
    Public Const RATDGOX As String = "ratgdo"
    Public Const PLAYLISTSELECTDIV As String = "PlaylistSelectDiv"
    Public Const PLAYLISTEXECUTEDIV As String = "PlaylistExecuteDiv"
    Public Const PLAYLISTROWDIV As String = "PlaylistRowDiv"
    Public Const PLAYLISTNEWDIV As String = "PlaylistNewDiv"
    Public Const PLAYLISTWINDOWDIV As String = "PlaylistWindowDiv"
    Public Const EXPRESSTYPE As String = "ExpressType"
    Public Const EXPRESSJSON As String = "ExpressJSON"
    Public Const EXPRESSEXPRESSIONS As String = "ExpressExpressions"
    Public Const EXPRESSTRIGGER As String = "ExpressTrigger"
    Public Const SUBCLEARVSP As String = "SubClearVSP"
    Public Const PUBCLEARVSP As String = "PubClearVSP"
    Public Const OBSOLETEBUTTON As String = "ObsoleteButton"
    Public Const PUBBROKER As String = "PubBroker"
    Public Const PUBBROKERENTRYX As String = "PubBrokerEntry"
    Public Const ENABLEAUTODEVICECREATION As String = "EnableAutoDeviceCreation"
    Public Const ENABLETASMOTADEVICECREATION As String = "EnableTasmotaDeviceCreation"
    Public Const STATISTICSPARENTREF As String = "StatisticsParentRef"
    Public Const STATISTICSCONTROLREF As String = "StatisticsControlRef"
    Public Const DEBUGEXCLUDECLOUD As String = "DebugExcludeCloud"
    Public Const DEBUGEXCLUDEHSEVENT As String = "DebugExcludeHSEvent"
    Public Const DEBUGEXCLUDEEXPRESSIONS As String = "DebugExcludeExpressions"
    Public Const DEBUGEXCLUDEBLACKLIST As String = "DebugExcludeBlacklist"
    Public Const BEACONDISABLE As String = "BeaconDisable"
    Public Const UNKNOWN As String = "Unknown"
    Public Const TRYLATER As String = "Try Later"

    ''' <summary>
    ''' The flags occupy distinct bits, so they combine with Or and are tested with And. VALUECHANGE
    ''' Or LOGCHANGE is 9. Then (9 And LOGCHANGE) is 8, which is non-zero and so set, while (9 And
    ''' STRINGCHANGE) is 0. EVENTCHANGED is 256 and lies outside the low four bits, so it can be
    ''' added to any combination of the others without overlapping them.
    ''' </summary>
    Public Const VALUECHANGE As Integer = &H1      ' Status flags
    Public Const VALUESET As Integer = &H2         ' Status flags
    Public Const STRINGCHANGE As Integer = &H4     ' Status flags
    Public Const LOGCHANGE As Integer = &H8        ' Status flags
    Public Const EVENTCHANGED As Integer = &H100   ' Status flags

    Public Const ECHO As String = "Echo"
    Public Const INCLUDENONACCEPTED As String = "IncludeNonAccepted"
    Public Const DONTHTMLENCODESPACE As String = "DontHTMLEncodeSpace"
    ''' <summary>
    ''' These are class attributes for table rows, each ending in a space so another attribute or
    ''' the closing bracket can follow directly: "&lt;tr " &amp; TABLEROWODD &amp;
    ''' "align='left'&gt;". The odd and even pairs give alternating row colours. Choosing by a row
    ''' counter with Mod 2 keeps the alternation steady when rows are added or removed.
    ''' </summary>
    Public Const PLUGINCOLORODD As String = "Class=""tablerowUpluginodd"" "
    Public Const PLUGINCOLOREVEN As String = "Class=""tablerowUplugineven"" "
    Public Const NONPLUGINCOLORODD As String = "Class=""tablerowUscriptodd"" "
    Public Const NONPLUGINCOLOREVEN As String = "Class=""tablerowUscripteven"" "
    Public Const HISTORYCOLORODD As String = "Class=""tablerowUhstodd"" "
    Public Const HISTORYCOLOREVEN As String = "Class=""tablerowUhsteven"" "
    Public Const AUTOASSOCIATETEMPLATE As String = "AutoAssociateTemplate"
    Public Const TABLEROWEVEN As String = "Class=""tableroweven"" "
    Public Const TABLEROWODD As String = "Class=""tablerowodd"" "
    Public Const TABLEHEADER As String = "Class=""tableheader"" "
    ''' <summary>
    ''' Unlike the class-based strings above, this sets the header colour inline with bgcolor. It
    ''' does not follow the stylesheet that styles the other rows, and a colour change here is made
    ''' in this text.
    ''' </summary>
    Public Const TABLEHEADERCENTER As String = "bgcolor=""#52BDFF"" "

    Public Const PERIODICSTATUSMINUTES As String = "PeriodicStatusMinutes"
    Public Const PUBLISHALL As String = "PublishAll"
    Public Const PLUGINDEVICE As String = "PluginDevice"
    Public Const LASTTRIGGERS As String = "LASTTRIGGERS"
    Public Const PREVPAGE As String = "Prev"
    Public Const NEXTPAGE As String = "Next"
    Public Const PAGENUM As String = "PageNum"
    Public Const EXPRESS As String = "Express"
    Public Const ASSOCWINDOWDIV As String = "AssocWindowDiv"
    Public Const PAGENUMDIV As String = "PageNumDiv"
    Public Const HISTNEXTPAGE As String = "HistNext"
    Public Const HISTPREVPAGE As String = "HistPrev"
    Public Const HISTPAGENUM As String = "HistPageNum"
    Public Const HISTWINDOWDIV As String = "HistWindowDiv"
    Public Const CHARTWINDOWDIV As String = "ChartWindowDiv"
    Public Const HISTPAGENUMDIV As String = "HistPageNumDiv"
    Public Const MISC As String = "MISC"
    Public Const CHARTSTARTTIME As String = "ChartStartTime"
    Public Const CHARTENDTIME As String = "ChartEndTime"
    Public Const SHOWACCEPTEDDIV = "ShowAcceptedDiv"
    Public Const SHOWNONPLUGINDIV = "ShowNonPluginDiv"
    Public Const SHOWPLUGINDIV = "ShowPluginDiv"

    Public Const MQTT_TRANSFORM_TABLE As String = "tblTransform"

    Public Const RATEDEVICE As String = "RateDevice"
    Public Const RATEEXISTINGDEVICE As String = "RateExistingDevice"
    Public Const RATESENSITIVITY As String = "RateSensitivity"
    Public Const ACCUMDEVICE As String = "AccumDevice"
    Public Const ACCUMRESET As String = "AccumReset"
    Public Const ACCUMMIDNIGHT As String = "AccumMidnight"
    Public Const EXPRESSION As String = "Expression"
    Public Const SUBEXPRESSION As String = "SubExpression"
    Public Const PUBEXPRESSION As String = "PubExpression"
    Public Const FILTERSENSITIVITY As String = "FilterSensitivity"
    Public Const SUBLOWPASSENTRYX As String = "SubLowPassEntry"
    Public Const SUBEXPRESSIONENTRYX As String = "SubExpressionEntry"
    Public Const PUBEXPRESSIONENTRYX As String = "PubExpressionEntry"
    Public Const SUBRATEENTRYX As String = "SubRateEntry"
    Public Const SUBACCUMENTRYX As String = "SubAccumEntry"
    Public Const SUBBEACONTIMEOUTENTRYX As String = "SubBeaconTimeoutEntry"
    Public Const SUBBEACONRSSIENTRYX As String = "SubBeaconRSSIEntry"
    Public Const SUBBEACONTIMEOUT As String = "SubBeaconTimeout"
    Public Const SUBBEACONRSSI As String = "SubBeaconRSSI"

    Public Const CHARTCELLDIV As String = "ChartCellDiv"
    Public Const HISTORYCELLDIV As String = "HistoryCellDiv"

    Public Const REBUILDDEVICEFILTER As String = "RebuildDeviceFilter"
    Public Const REBUILDHISTFILTER As String = "RebuildHistoryFilter"
    Public Const REBUILDCHARTFILTER As String = "RebuildChartFilter"
    Public Const REBUILDTOPICFILTER As String = "RebuildTopicFilter"
    Public Const RESETSTATISTICS As String = "ResetStatistics"

    Public Const MQTTLWTTOPIC As String = "MQTTLWTTopic"

    Public Const ELEVATE As String = "Elevate"
    Public Const ELEVATEKEYS As String = "ElevateKeys"
    Public Const EXECUTEPUBLIST As String = "ExecutePublist"

    Public Const PUBLISTSELECTED As String = "PublistSelected"

    Public Const PUBLISTSUBSTITUTION As String = "PublistSubstitution"
    Public Const PUBLISTSUBSTITUTION1 As String = "PublistSubstitution1"
    Public Const PUBLISTSUBSTITUTION2 As String = "PublistSubstitution2"
    Public Const PUBLISTSUBSTITUTION3 As String = "PublistSubstitution3"
    Public Const PUBLISTSUBSTITUTION4 As String = "PublistSubstitution4"

    Public Const PUBLISTSUBDIV As String = "PublistSub"

    Public Const PUBLISTNEW As String = "PublistNew"
    Public Const PUBLISTWINDOWDIV As String = "PublistWindowDiv"
    Public Const PUBLISTNEWDIV As String = "PublistNewDiv"
    Public Const PUBLISTSELECTDIV As String = "PublistSelectDiv"
    Public Const RANDOCHECKBOXES As String = "RandOcheckboxes"
    Public Const HANDDCHECKBOXES As String = "HandDcheckboxes"
    Public Const OBSOLETE As String = "Obsolete"
    Public Const SUBVGPENTRYX As String = "SubVGPEntry"
    Public Const PUBVGPENTRYX As String = "PubVGPEntry"
    Public Const STATUSTYPE As String = "StatusType"
    Public Const NBSP As String = "&nbsp;"
    Public Const COLON As String = ":"
    ''' <summary>
    ''' In these custom format strings, yyyy is the four-digit year, MM the month and dd the day.
    ''' Lower-case mm means minutes, so swapping the case changes the output silently rather than
    ''' failing.
    ''' </summary>
    Public Const DATEFORMAT As String = "yyyy-MM-dd"
    ''' <summary>
    ''' DATETIMEFORMAT is built from DATEFORMAT when the code is compiled, so editing DATEFORMAT
    ''' changes both. Its output is always 19 characters with zero-padded fields and a 24-hour clock
    ''' (HH). Text produced this way therefore sorts in time order under a plain ordinal comparison,
    ''' which lets stored values be ordered or range-filtered as strings.
    ''' </summary>
    Public Const DATETIMEFORMAT As String = DATEFORMAT + " HH:mm:ss"
    Public Const RATEINTERVAL As String = "RateInterval"
    Public Const ACCUM As String = "Accum"
    Public Const EXPRESSMODE As String = "ExpressMode"
    Public Const SYNCTIMEOUT As Integer = 100
    ''' <summary>
    ''' These two values are the largest and smallest 32-bit signed integers, held as Double. Both
    ''' are exactly representable in a Double, so equality comparisons against them are exact and
    ''' cannot be confused with any value produced by an Integer that stays inside that range.
    ''' </summary>
    Public Const SERIALOPEN As Double = 2147483647
    Public Const SERIALCLOSE As Double = -2147483648

    Public Const SIGNROW As String = "SignRow"
    Public Const SIGNCOLOR As String = "SignColor"
    Public Const SIGNDURATION As String = "SignDuration"
    Public Const MQTT_SIGN_TABLE As String = "tblSign"
    Public Const MQTT_BEACON_TABLE As String = "tblBeacon"
    Public Const FIRSTPASS As String = "FirstPass"
    Public Const SIGNIMAGEFILE As String = "SignImage.jpg"
    Public Const SIGNIMAGESCALE As String = "SignImageScale"
    Public Const SIGNTEXT As String = "SignText"
    Public Const PUBSTATUSTYPE As String = "PubStatusType"
    Public Const PUBSTATUSTYPEENTRYX As String = "PubStatusTypeEntry"
    Public Const SIGNPAGE As String = "SignPage"
    Public Const SIGNCOUNTS As String = "signcounts"
    Public Const SIGNLOG As String = "SignLog"
    Public Const SIGNLOGFILTER As String = "SignLogFilter"
    Public Const SIGNROWENTRYX As String = "SignRowEntry"
    Public Const SIGNDURATIONENTRYX As String = "SignDurationEntry"
    Public Const SIGNCOLORENTRYX As String = "SignColorEntry"
    Public Const SIGNLOGENTRYX As String = "SignLogEntry"
    Public Const SIGNLOGFILTERENTRYX As String = "SignLogFilterEntry"
    Public Const SIGNIMAGESCALEENTRYX As String = "SignImageScaleEntry"
    Public Const SIGNTEXTENTRYX As String = "SignTextEntry"
    Public Const SIGNFILE As String = "SignFile"
    Public Const SIGNFILEPATH As String = "SignFilePath"
    Public Const SIGNFILEPATHENTRYX As String = "SignFilePathEntry"
    Public Const SIGNFILEENTRYX As String = "SignFileEntry"

    Public Const SIGNOWMAPI As String = "SignOWMAPI"
    Public Const SIGNOWMAPIENTRYX As String = "SignOWMAPIEntry"
    Public Const SIGNDWELL As String = "SignDwell"
    Public Const SIGNDWELLENTRYX As String = "SignDwellEntry"
    Public Const SIGNSCROLL As String = "SignScroll"
    Public Const SIGNSCROLLENTRYX As String = "SignScrollEntry"
    Public Const SIGNPAN As String = "SignPan"
    Public Const SIGNPANENTRYX As String = "SignPanEntry"
    Public Const SIGNCLEAR As String = "SignClear"
    Public Const SIGNCLEARENTRYX As String = "SignClearEntry"
    Public Const BROKER As String = "Broker"
    Public Const PEDKEY As String = "pedkey"
    Public Const SUBSCRIPTIONTEMPLATE As String = "SubscriptionTemplate"
    Public Const HADISCOVERY As String = "HomeAssistantDiscovery"

    Public Const WLED_GROUP As String = "WLED"
    Public Const HERE As String = "Here"
    Public Const AWAY As String = "Away"
    Public Const ALLOCATEDBACKUPSIZE As String = "AllocatedBackupSize"
    Public Const BACKUPDURATION As String = "BackupDuration"
    ''' <summary>
    ''' HTML carries its leading dot, while CSV and HSB do not. A file name built from the latter
    ''' two therefore needs its own dot: "export." &amp; CSV gives "export.csv", whereas "export"
    ''' &amp; CSV gives "exportcsv".
    ''' </summary>
    Public Const HTML As String = ".html"
    Public Const CSV As String = "csv"
    Public Const HSB As String = "hsb"

    ''' <summary>
    ''' These are two separate pairs that both use 0 and 1. A stored 0 alone does not say which pair
    ''' it came from. Each value has to be read back only by code that knows which of the two
    ''' settings it belongs to.
    ''' </summary>
    Public Const BROADLINK_MODEL_VSP As Integer = 0
    Public Const BROADLINK_MODEL_FEATURE As Integer = 1
    Public Const BROADLINK_AUTO_ASSIGN As Integer = 0
    Public Const BROADLINK_MANUAL_ASSIGN As Integer = 1

    ''' <summary>
    ''' These are Boolean constants, not settings, so any If that tests them is fixed when the code
    ''' is compiled, and the branch not taken is never reached at run time. Switching between them
    ''' means changing the source and rebuilding.
    ''' </summary>
    Public Const USEINFLUX As Boolean = True
    Public Const USESQLITE As Boolean = False
    ''' <summary>
    ''' These are private template tokens, each starting with "$$" and ending with a colon so a
    ''' value can follow directly, as in REFx &amp; "42" giving "$$REF:42". The ten Boolean
    ''' g...Wildcard fields below are declared in the same order as these ten tokens and carry the
    ''' matching names.
    ''' </summary>
    Private Const ADDRESSx As String = "$$ADDRESS:"
    Private Const CODEx As String = "$$CODE:"
    Private Const INSTANCEx As String = "$$INSTANCE:"
    Private Const COMPUTERx As String = "$$COMPUTER:"
    Private Const REFx As String = "$$REF:"
    Private Const ROOMx As String = "$$ROOM:"
    Private Const FLOORx As String = "$$FLOOR:"
    Private Const TYPEx As String = "$$TYPE:"
    Private Const NAMEx As String = "$$NAME:"
    Private Const INTERFACEx As String = "$$INTERFACE:"
    Private Const MQTT_STATUS As String = "MQTT_Status"
    Private Const MQTT_LOCATION As String = "MQTT"
    Private Const MQTT_LOCATION2 As String = "MQTT"
    ''' <summary>
    ''' Despite its upper-case, constant-style name, DEFAULTMISC is a variable and can change at run
    ''' time. It is separate from gDefaultMiscOption further down.
    ''' </summary>
    Public DEFAULTMISC As Integer
    Public gAddressWildcard As Boolean
    Public gCodeWildcard As Boolean
    Public gInstanceWildcard As Boolean
    Public gComputerWildcard As Boolean
    Public gRefWildcard As Boolean
    Public gRoomWildcard As Boolean
    Public gFloorWildcard As Boolean
    Public gTypeWildcard As Boolean
    Public gNameWildcard As Boolean
    Public gInterfaceWildcard As Boolean

    Public gAPSCommandPath As String
    Public gAPSCommandInterval As Integer
    Public gPowerViewIP As String
    Public gPowerViewInterval As Integer
    Public gPowerViewURL As Integer

    Public gHubspaceUsername As String
    Public gHubspacePassword As String
    Public gHubspacePollrate As Integer
    Public gHubspaceDisconnect As Integer
    Public gHubspaceScriptPath As String
    Public gHubspacePythonPath As String
    Public gCarrierUsername As String
    Public gCarrierPassword As String
    Public gCarrierPollrate As Integer
    Public gCarrierDisconnect As Integer
    Public gCarrierScriptPath As String
    Public gCarrierPythonPath As String
    Public gOmnilogicUsername As String
    Public gOmnilogicPassword As String
    Public gOmnilogicPollrate As Integer
    Public gOmnilogicDisconnect As Integer
    Public gOmnilogicScriptPath As String
    Public gOmnilogicPythonPath As String
    Public gAbodeUsername As String
    Public gAbodePassword As String
    Public gAbodeCamFolder As String
    Public gAbodeDisconnect As Integer
    Public gAbodeHeartbeatDate As Date
    Public gOrbitUsername As String
    Public gOrbitPassword As String
    Public gOrbitDisconnect As Integer
    Public gArrHydrawiseUsername() As String
    Public gArrHydrawisePassword() As String
    Public gHydrawiseDisconnect As Integer
    Public gHydrawiseExtra As Integer
    Public gHydrawiseVirtualFlow As Integer
    Public gHydrawiseVirtualZoneFlow As Integer
    Public gHydrawiseAutoresetFlow As Integer
    Public gLastHydrawiseChartDays As Integer
    Public gSubsampleSecs As Integer
    Public gSubsampleTemplate As String
    Public gSwitchbotToken As String
    Public gSwitchbotSecret As String
    Public gSwitchbotPollrate As Integer
    Public gSwitchbotDisconnect As Integer
    Public gSwitchbotWebhook As String
    Public gSwitchbotAutocreate As Integer
    Public gArrLD2410CBuffer() As String
    Public oSense As Sense
    Public oAbode As Abode
    Public oOrbit As Orbit
    Public oArrHydrawise() As Hydrawise
    Public oTankUtility As TankUtility
    Public oHubspace As Hubspace
    Public oCarrier As Carrier
    Public oOmnilogic As Omnilogic
    Public oSwitchbot As Switchbot
    Public oEcoNet As EcoNet
    Public oVenstar As Venstar
    Public oMidea As Midea
    Public oAirTouch() As AirTouch
    Public gEcoNetUsername As String
    Public gEcoNetPassword As String
    Public gEcoNetDisconnect As Integer
    Public gEcoNetTimerMs As Integer

    Public Const GENERAL_GROUP As String = "General"
    'Global Variable
    Public gParent As String
    Public gLocalMe As HSPI 'so I can access executes
    Public gDisableNewDevices As Boolean
    Public gEnableAutoDeviceCreation As Boolean
    Public gEnableTasmotaDeviceCreation As Boolean

    Public gWildcardTemplate As String
    Public gShowHomeseerSourced As Boolean
    Public gShowMQTTSourced As Boolean
    Public gShowRejected As Boolean
    Public gShowOnlyAccepted As Boolean

    Public gTopicLimit As Integer
    Public gMQTTSortDirection As String
    Public gMQTTSortKey As String

    Public gPriorSortKey As String
    Public gDisconnect As Boolean
    Public gNoEnumeration As Boolean

    Public oCommand As CommandTerminal
    Public oPowerView As PowerView

    'These are initially populated by trigger events on Enumeration and then maintained by MQTT messages from Cloud client
    'They are ordered lists for both chart and interactive pages.  These are never sorted in setup and should reflect the order
    'in which the user added devices to the list. This will allow the interactive page to show devices in order and equipment to 
    'delivered to the cloud client in same order if needed.

    ' We maintain for both local and cloud page.  On local page we add the cloud button next to the ref we get from the event.
    'We regularly check to make sure the cloud page does not have a device button that is no longer on the local page.
    Public Trigger2SourceList As List(Of String)
    ''' <summary>
    ''' List(Of String()) compares its elements by reference, so Contains, IndexOf and Remove find
    ''' an array only if given that same array instance. A new array with identical contents counts
    ''' as a different element. Comparing by contents takes a loop or a predicate such as FindIndex
    ''' with SequenceEqual.
    ''' </summary>
    Public Trigger1SourceList As List(Of String())  'This is the most recent refreshed list.
    ''' <summary>
    ''' A List(Of String) keeps insertion order and allows duplicates. Its Contains and Remove use
    ''' ordinal, case-sensitive string equality, so topics differing only in case are separate
    ''' entries. Remove deletes only the first match, so a topic added twice needs two removals.
    ''' </summary>
    Public CloudTopicList As List(Of String)

    Public oBLECommon As BeaconCommon
    Public gBeaconEnable As Integer
    Public gBeaconTimeout As Integer
    Public gBeaconRSSI As Integer

    Public gOMGEnable As Integer
    Public gArrOMGTopic() As String
    Public oBLEWatcher As BLEWindows
    Public oOMG As OpenMQTTGateway

    Public gCpuUsage As TimeSpan

    Public gReceiveProtected2 As Integer
    Public gChartFileType As Integer

    Public gGlobalTempScaleF As Boolean

    Public gBackupDatabase As String
    Public gBackupExtra As String
    Public gBackupModulo As Integer
    Public gBackupUnderway As Boolean
    Public gAllocatedBackupSize As Long
    Public gBackupDuration As Integer
    ''' <summary>
    ''' This Byte holds an MQTT quality-of-service level. The standard defines only 0, 1 and 2,
    ''' although a Byte can hold up to 255, so a value read from settings needs to be range-checked
    ''' before it reaches a publish or subscribe call.
    ''' </summary>
    Public gDefaultQOS As Byte
    Public gDefaultRetain As Boolean
    Public gWildcardWhen As Boolean

    ''' <summary>
    ''' slash is a field, not a constant, so path text built with it depends on it having been
    ''' assigned first. Before assignment it is Nothing, and VB's &amp; operator treats Nothing as
    ''' an empty string, so the two path parts would simply run together.
    ''' </summary>
    Public slash As String
    Public gLinux As Boolean
    Public gAnyResources As Boolean
    Public gArrExtraProcess() As String

    'Logging and tracing
    Public gEcho As Boolean
    Public gDebugLog As Boolean
    Public gDebugExcludeHSEvent As Boolean
    Public gDebugExcludeExpressions As Boolean
    Public gDebugExcludeCloud As Boolean
    Public gDebugExcludeBlacklist As Boolean
    Public gDeviceHistoryAll As Integer
    Public gDaysOfHistory As Integer
    Public gHistoryPath As String
    Public gHistoryDates As String

    Public gChartDates As String
    Public gChartTopic1() As String
    Public gChartTopic2() As String

    Public gChartStartTime As String
    Public gChartEndTime As String
    Public gChartDuration As String


    Public gMQTTDeviceHistSortKey As String
    Public gPriorDeviceHistSortKey As String
    Public gMQTTDeviceHistSortDirection As String

    Public gMQTTHistSortKey As String
    Public gPriorHistSortKey As String
    Public gMQTTHistSortDirection As String
    Public gRetainPublishHistory As Boolean
    Public gRetainAcceptedSubscribeHistory As Boolean
    Public gRetainSubscribeHistory As Boolean

    ''' <summary>
    ''' fsg is a single shared StringBuilder. Its contents persist between uses until Clear is
    ''' called or Length is set to 0, so leftover text from an earlier use carries into the next.
    ''' StringBuilder is not thread-safe, so two threads appending at once can interleave or corrupt
    ''' its contents.
    ''' </summary>
    Public fsg As StringBuilder
    Public gLastTimeReceived As Date

    Public gCapiValue As String
    Public gCapiString As String
    Public gHSEventParameter As String

    Public gYoLinkMultipleClients As Integer
    Public gYoLinkServerCredentials As Integer
    Public gYoLinkCSName As String
    Public gYoLinkCSID As String
    Public gYoLinkSecKey As String
    Public gYoLinkDisconnect As Boolean
    Public gYoLinkUAID As String
    Public gYoLinkUACSecKey As String

    Public gSolarMQTTIP As String
    Public gSolarResourceID As String
    Public gSolarApiKey As String
    Public gSolarDisconnect As Integer
    Public gSolarQuota As Integer

    Public gThisComputer As String
    Public gHomeseerPath As String
    Public gGNUPlot As String
    Public gDefaultFloor As String
    Public gDefaultRoom As String
    Public gDefaultParent As Integer

    Public gDefaultLocationOption As Integer
    Public gDefaultNameOption As Integer
    Public gDefaultMiscOption As Integer
    Public gDefaultParentOption As Integer

    Public gTraceFileOpened As Boolean

    Public gRejectTemplate As String
    Public gConnectedToMQTTBroker() As Boolean
    Public gFirstPass As Boolean

    ''' <summary>
    ''' These dictionaries each hold a key once. Add with an existing key throws ArgumentException,
    ''' while assignment through the indexer replaces the value, and reading a missing key through
    ''' the indexer throws KeyNotFoundException, so TryGetValue suits lookups that may miss.
    ''' Dictionary is not safe for concurrent writers, so threads that update the same one need a
    ''' shared lock.
    ''' </summary>
    Public MQTTSendDictionary As Dictionary(Of Integer, MqttReport)
    Public ParentDictionary As Dictionary(Of String, Integer)
    Public MQTTReceiveDictionary As Dictionary(Of String, MqttReport)
    ''' <summary>
    ''' The values here are String arrays held by reference. Changing an element of an array
    ''' obtained from this dictionary changes the stored entry at once, with no reassignment needed.
    ''' Storing the same array under two keys makes both entries change together.
    ''' </summary>
    Public MQTTReceiveRefDictionary As Dictionary(Of Integer, String())
    Public MQTTSendTopicList As List(Of String)


    ''' <summary>
    ''' A SortedSet holds each item once and keeps items in order. Add returns False instead of
    ''' throwing when the item is already present. ChartList orders its strings with the default
    ''' comparer, which is culture-sensitive rather than ordinal. ChartRefList orders integers
    ''' ascending, so its Min and Max give the smallest and largest stored numbers directly.
    ''' </summary>
    Public ChartList As SortedSet(Of String)
    Public ChartRefList As SortedSet(Of Integer)
    ''' <summary>
    ''' AccumResetList allows duplicates and keeps insertion order. In gWildcardTopicList, as in the
    ''' dictionaries above, each topic key appears once and maps to a single Integer.
    ''' </summary>
    Public AccumResetList As List(Of String)
    Public gWildcardTopicList As Dictionary(Of String, Integer)
    Public PUBLISH_NAME As String
    Public gObsoleteUnassociated As Boolean

    Public oYoLink As YoLink
    Public oSolar As Solar

    Public gExternalDatabase As ExternalDatabaseOption

    Public gMideaAccount As String
    Public gMideaFolder As String
    Public gMideaPassword As String
    Public gMideaPollRate As Integer
    Public gMideaIP As String
    Public gAirTouchPollRate As Integer

    'Broadlink shared variables with UI
    Public gDataPath As String
    ''' <summary>
    ''' These are parallel arrays whose elements at one index belong together. Three of them are
    ''' jagged Byte arrays: each element is its own inner array, Nothing until assigned, and may
    ''' differ in length from its neighbours. The device-type array is UInt16, holding 0 to 65535,
    ''' so a larger value read as an Integer must be range-checked before storing.
    ''' </summary>
    Public gArrBroadlinkEndPoint() As Net.IPEndPoint
    Public gArrBroadlinkIP() As String
    Public gArrBroadlinkMACstr() As String
    Public gArrBroadlinkDeviceType() As UInt16
    Public oBroadlinkUI() As BroadlinkUI
    Public gArrDiscoveryFeedback() As String
    Public gArrBroadlinkEncryptionKey()() As Byte
    Public gArrBroadlinkDeviceId()() As Byte
    Public gArrBroadlinkMAC()() As Byte
    Public gBroadlinkApplianceName As String
    Public gBroadlinkHSModel As Integer
    Public gBroadlinkAutoAssignment As Integer

    Public gSearchFilter As String

    Public gSendDeviceProperty As Integer
    Public gDecimal As String

    'Trying to solve the retain problem
    ''' <summary>
    ''' Being a Double, this allows fractional minutes: 0.5 is thirty seconds, or 30000
    ''' milliseconds.
    ''' </summary>
    Public gPeriodicStatusMinutes As Double
    Public gPublishAll As PublishAllOption

    Public gShutdown As Boolean
    Public gShutdown2 As Boolean
    Public gRestart As Boolean
    ''' <summary>
    ''' Each AutoResetEvent pairs with a queue of the same name. Set releases one waiting thread and
    ''' the event then resets by itself. A Set made while no thread waits stays pending until the
    ''' next wait, but several Sets before that wait collapse into one wake-up. A consumer woken
    ''' once should therefore drain every queued item, not just one.
    ''' </summary>
    Public oReceiveQueueWaiting As Threading.AutoResetEvent
    Public oChartQueueWaiting As Threading.AutoResetEvent

    Public oPostbackQueueWaiting As Threading.AutoResetEvent
    Public gReceiveQueueLimit As Integer


    ''' <summary>
    ''' These are parallel arrays whose elements at one index go together. They run from oMQTTClient
    ''' through gMQTTBrokerProtocol and on to the online, offline, start-time, status-ref,
    ''' connection, connected and gLWTTopic arrays. Nothing links them but the index, so a resize
    ''' has to cover all of them. ReDim Preserve keeps existing elements, while ReDim alone clears
    ''' them.
    ''' </summary>
    Public oMQTTClient() As ClientSetup
    Public gMQTTBroker() As String
    Public gMQTTClientID() As String

    Public gMQTTBrokerUsername() As String
    Public gMQTTBrokerPassword() As String
    Public gMQTTBrokerPort() As Integer
    Public gDefaultPW As String
    Public gMQTTBrokerClientCert() As String
    Public gMQTTBrokerClientCertPW() As String

    Public gMQTTBrokerCaCert() As String
    Public gMQTTBrokerSSL() As Integer
    Public gMQTTBrokerProtocol() As Integer
    ''' <summary>
    ''' Unlike the per-index arrays around it, gMQTTBrokerRetain is a single value shared by every
    ''' index.
    ''' </summary>
    Public gMQTTBrokerRetain As Integer

    ''' <summary>
    ''' DateTime elements start at DateTime.MinValue, not Nothing, and Boolean elements start False
    ''' once the array is allocated. A timestamp still equal to MinValue therefore shows that the
    ''' entry was never set.
    ''' </summary>
    Public gOnlineTime() As DateTime
    Public gOfflineTime() As DateTime
    Public gOnline() As Boolean
    Public gOffline() As Boolean
    Public gStartTime() As DateTime
    Public gStatusRef() As Integer

    ''' <summary>
    ''' These are the plain work queues, each with a _Sync partner and an AutoResetEvent declared
    ''' above. A non-generic Queue stores Object, so items need a cast when taken out. Dequeue on an
    ''' empty queue throws InvalidOperationException, so a consumer checks Count first.
    ''' Queue.Synchronized returns a locking wrapper over the same underlying queue, so when a _Sync
    ''' field holds that wrapper of its partner, both names see the same items.
    ''' </summary>
    Public ReceiveQueue_Sync As Queue
    Public ChartQueue_Sync As Queue
    Public PostbackQueue_Sync As Queue
    Public ReceiveQueue As Queue
    Public ChartQueue As Queue
    Public PostbackQueue As Queue

    Public gReceiveQueueInterval As Integer
    Public gReceiveQueueDepth As Integer

    Public gMaxReceiveQueueSize As Integer
    Public gReceiveQueueSize As Integer

    ''' <summary>
    ''' These Long arrays hold receive statistics. Integer division on Long values truncates toward
    ''' zero, so an average formed as total \ count drops its remainder: 25 \ 2 is 12.
    ''' </summary>
    Public gLastReceiveTime() As DateTime
    Public gAverageReceiveMilliseconds() As Long
    Public gTotalMessagesReceived() As Long
    Public gAverageReceiveInterval() As Long

    Public gRetainCheckedHistory As Boolean
    Public gLogCheckedHistory As Boolean

    Public gDefaultTopicTemplate As String
    Public gDefaultPayloadTemplate As String
    Public GNUDataPath As String

    Public gChartSelect As String
    Public gDontHTMLEncodeSpace As Integer

    Public gExpressModeDefault As Boolean
    Public gExpressType As Boolean
    Public gExpressExpressions As Boolean
    Public gExpressJSON As Boolean

    Public gTotalElapsed() As Int64
    Public gTotalReceived() As Int64

    Public gExpressTriggers As Boolean
    Public gRandOcheckboxes As Boolean
    Public gHandDcheckboxes As Boolean

    Public gSignLog As Integer
    Public gSignFile As Integer
    Public gSignLogFilter As String
    Public gSignFilePath As String
    Public gSignOWMAPI As String
    Public gSignScroll As String
    Public gSignDwell As String
    Public gSignPan As String

    Public gLWTTopic() As String

    Public gChangetoEditPopup As String
    Public gBeaconDisable As String

    Public gAssociateTableRefresh As Boolean
    Public gShelly As Boolean

    Public gShowHelp As Boolean
    Public gShowHelp2 As Boolean
    Public gShowDebug As Boolean

    ' Statistics


    'influx

    Public gInfluxFields As String
    Public gInfluxIP As String
    Public gInfluxToken As String
    Public gInfluxFieldFormat As String
    Public gInfluxTable As String
    Public gInfluxBucket As String
    Public gInfluxOrg As String
    ''' <summary>
    ''' A Uri is immutable once built. Its constructor throws UriFormatException on text it cannot
    ''' parse, such as an address missing its scheme, so a configured address needs that exception
    ''' handled where the Uri is created.
    ''' </summary>
    Public gInfluxURI As Uri
    Public gInfluxDateFormat As Integer
    Public gSQLDateFormat As Integer
    Public oMQTTPublishAll As MqttReport
    Public gConnectToBroker() As Boolean

    Public oInfluxQueueWaiting As Threading.AutoResetEvent
    ''' <summary>
    ''' LastValueDictionary maps a text key to the last Double recorded for it. Reading a key not
    ''' yet present through the indexer throws KeyNotFoundException, so a first reading for a key is
    ''' best looked up with TryGetValue or ContainsKey.
    ''' </summary>
    Public LastValueDictionary As Dictionary(Of String, Double)
    Public gMQTTInternalBroker As MQTTnet.Server.ServerSetup

    ''' <summary>
    ''' Dim at module level declares a Private field. A Date field starts at DateTime.MinValue, so
    ''' until it is first assigned, any elapsed-time calculation from dLastHeartBeat yields a span
    ''' of many centuries rather than zero.
    ''' </summary>
    Dim dLastHeartBeat As Date
    Private iHeartbeat As Integer
    ''' <summary>
    ''' These Private fields are visible only inside this module's declarations. The Boolean array
    ''' starts as Nothing and needs allocating before any element is read or written.
    ''' </summary>
    Private bSubscribed() As Boolean

    ''' <summary>
    ''' This is the fourth queue pair. Unlike the other three it is Private, so only code within
    ''' this module can enqueue or dequeue. Its AutoResetEvent, oInfluxQueueWaiting, is Public and
    ''' can be signalled from elsewhere in the assembly.
    ''' </summary>
    Private InfluxQueue_Sync As Queue
    Private InfluxQueue As Queue

    ''' <summary>
    ''' This is a single shared HsFeature reference held privately by the module. It starts as
    ''' Nothing and keeps whatever object was last assigned until it is replaced.
    ''' </summary>
    Private dvParent As HsFeature

    ''' <summary>
    ''' dirInfoDictionary is a private dictionary keyed by text. Its keys follow ordinal,
    ''' case-sensitive equality unless it is created with another comparer, so two keys differing
    ''' only in case are separate entries.
    ''' </summary>
    Private dirInfoDictionary As Dictionary(Of String, DirInfo)

End Module
