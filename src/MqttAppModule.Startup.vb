' Holds the plugin's shared module-wide state and the routines that bring it up. InitMqttPlugin
' clears the shutdown flags and creates the synchronized receive, chart and postback queues. It
' then queues the HS event worker and, when an internal broker slot exists and retain mode is not
' 2, clears port 1883 and starts the internal broker. After that it calls StartMQTT and
' InitWLEDSegments and starts the chart and postback workers. StartMQTTTBrokerThread runs an
' MQTTnet server until shutdown, a retain mode of 2 or more, or a restart request.
' MqttSaveRetainedMessages writes retained messages to a JSON file when retain mode is 1.
Option Explicit On
Imports MQTTnet
Imports MQTTnet.Extensions.ManagedClient
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Logging
Imports System.Threading
Imports System.Net.Mail
Imports System.Web
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication
Imports System.Net.Security
Imports MQTTnet.Protocol
Imports MQTTnet.Client
Imports HomeSeer.PluginSdk
Imports System.Web.Script.Serialization
Imports HomeSeer.Jui.Types
Imports HomeSeer.Jui.Views
Imports HomeSeer.PluginSdk.Devices.Identification
Imports VALNEVIA.MqttAppModule
Imports System.Runtime.CompilerServices
Imports System.Net.Sockets
Imports System.Net.WebSockets

Partial Module MqttAppModule
    Public plugin As New HSPI
    Public Instance As String = ""
    Public DepFileVersion As String
    Public gPluginsChanged As Boolean
    Public MQTT_PAGE As String = "MQTT"
    Public MQTT_DOC_PAGE As String = "MQTT Doc"
    Public MQTT_DEBUG_PAGE As String = "Upload Debug"
    Public SHELLY_DOC_PAGE As String = "-Shelly Doc"
    Public MQTT_INI_FILE As String = "zalreVex.ini"
    Public gWANIP As String = ""
    Public gSWVersion As String
    Public gOS As String
    Public approot As String
    Public gImageTopLink As String
    Public gImageTopLinkJS As String
    Public CurrFilter As String
    Public RuleLibMode As Integer
    Public WakelightId As Integer
    Public alarmPanelIndex As Integer
    Public markerList As New Dictionary(Of String, markers)
    Public gOwnTracksMarkerUpdate As Boolean = False
    Public gOwnTracksPostbackDate As Date = Now
    Public gTankUtilityThreadActive As Boolean = False
    Public gTankUtilityPollrate As Integer = 600000
    ''' <summary>
    ''' Declared with upper bound 2, so it has three slots, indices 0 to 2; gSenseEnable below has
    ''' the same shape.
    ''' </summary>
    Public gTankUtilityEnable(2) As Integer
    Public gNuHeatThreadActive As Boolean = False
    Public gArrNexiaBrand() As String = {"nexia", "asair", "trane"}
    Public gSenseEnable(2) As Integer
    Public gOrbitLastReceivedDictionary As New Dictionary(Of Integer, Date)
    Public gHydrawiseLastReceivedDictionary As New Dictionary(Of Integer, Date)
    Public TopicMinSecsDictionary As New Dictionary(Of String, TimeStamp)
    Public LD2410CBufferDictionary As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Upper bound 5 gives six slots, 0 to 5. The same holds for every other array declared here
    ''' with (5).
    ''' </summary>
    Public gArrLastMWReport(5) As Integer
    Public gSenseThreadActive As Boolean = False
    Public gHubspaceThreadActive As Boolean = False
    Public gCarrierThreadActive As Boolean = False
    Public gOmnilogicThreadActive As Boolean = False
    Public gSwitchbotThreadActive As Boolean = False
    Public gAbodeThreadActive As Boolean = False

    ''' <summary>
    ''' Each of these arrays pairs an even-row constant at index 0 with an odd-row constant at index
    ''' 1, so an index taken modulo 2 alternates between them.
    ''' </summary>
    Public arrPluginStyle() As String = {PLUGINCOLOREVEN, PLUGINCOLORODD}
    Public arrNonPluginStyle() As String = {NONPLUGINCOLOREVEN, NONPLUGINCOLORODD}
    Public arrHistoryStyle() As String = {HISTORYCOLOREVEN, HISTORYCOLORODD}

    ''' <summary>
    ''' Explicit values 0 to 3, so a status stored as an Integer maps back to exactly one member.
    ''' </summary>
    Public Enum ReceiveQueueStatus
        None = 0
        Queued = 1
        Processed = 2
        Rejected = 3
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so a default Integer of 0 matches neither direction.
    ''' </summary>
    Public Enum rDirection
        toTopic = 1
        toDevice = 2
    End Enum

#Region "Variable Declarations"
    ''' <summary>
    ''' Four parallel arrays sized to the same upper bound, so one index addresses the same slot in
    ''' each.
    ''' </summary>
    Public gSubscriptionTemplate(5) As String
    Public gSubscribeOption(5) As Integer
    Public gPreviousSubscribeOption(5) As Integer
    Public gDiscoveryRestoreMinutes(5) As Integer
    Public BeaconList As New List(Of String)

    Public gReceiveProtected As New Stack(Of Integer)
    Public gSendProtected As New Stack(Of Integer)
    Public gSegmentProtected As New Stack(Of Integer)
    ''' <summary>
    ''' Holds SYNCTIMEOUT elements, indices 0 to SYNCTIMEOUT - 1.
    ''' </summary>
    Public gArrChartReturn(SYNCTIMEOUT - 1) As String
    ''' <summary>
    ''' Starts at a fixed past date rather than Now, so any elapsed-time check against it begins
    ''' already expired.
    ''' </summary>
    Public gPostTime As Date = New Date(2000, 1, 1)

#End Region

#Region "Timer Declarations"
    Public WithEvents PeriodicStatusTimer As New System.Timers.Timer
    ''' <summary>
    ''' Starts disabled and does not auto-reset, so once enabled it raises Elapsed a single time
    ''' after 10 seconds and must be enabled again to fire again.
    ''' </summary>
    Public WithEvents RatdgoTimer As New System.Timers.Timer With {.Enabled = False, .Interval = 10000, .AutoReset = False}
    Public WithEvents WANTimer As New System.Timers.Timer
    Private WithEvents pollTimer As System.Timers.Timer
#End Region

    Public gSegmentRebuildNeeded As Boolean = False
    Public gDeviceRebuildNeeded As Boolean = False
    Public gSendRebuildNeeded As Boolean = False

#Region "4X"
    ''' <summary>
    ''' Six slots, one for each of the six names in garrResource, matched by index.
    ''' </summary>
    Public gResourceEnabled(5) As Boolean
    Public rdParse As Object
    Public ReadOnly garrResource() As String = {"CPU %", "Handle Count", "Nonpaged RAM", "Paged RAM", "Virtual RAM", "Thread Count"}
    Public gWarningTime As Integer = 0
    Public gInitializationComplete As Boolean = False
    Public gConnectAllDevicesComplete As Boolean
    Public PluginMonitorList As New List(Of String)
    Public MultiIOcommandList As New List(Of ControlEvent)
    Public ShellyLWTDictionary As New Dictionary(Of String, Date)
    Public RoomList As New SortedSet(Of String)
    Public GeoFenceList As New Dictionary(Of String, GeoFence)
    Public FloorList As New SortedSet(Of String)
    Public InfluxFieldNameDictionary As New Dictionary(Of Integer, String)
    Public SQLiteDeviceList As New List(Of Integer)
    Public YoLinkList As New Dictionary(Of String, String)
    Public gTimeStamp As TimeStamp
    Public gStringCallback As Boolean = False
    Public gLogCallback As Boolean = False
    Public gValueCallback As Boolean = True
    Public gSetCallback As Boolean = True
    Public EcoDeviceDictionary As New Dictionary(Of String, String)
    Public TCPRelayDictionary As New Dictionary(Of String, TCPRelay)
    Public HttpURLDictionary As New Dictionary(Of String, HttpURL)
    Public SerialDictionary As New Dictionary(Of String, SerialDevice)
    Public DaikinDictionary As New Dictionary(Of String, Daikin)
    Public EpsonDictionary As New Dictionary(Of String, Epson)
    Public AirTouchDictionary As New Dictionary(Of String, AirTouch)
    Public LastTriggerStringDictionary As New Dictionary(Of String, String)
    Public JpgList As New List(Of String)
    ''' <summary>
    ''' Uses a case-insensitive comparer, so keys that differ only in letter case refer to the same
    ''' entry.
    ''' </summary>
    Public PluginList As New Dictionary(Of String, Resource)(StringComparer.CurrentCultureIgnoreCase)

#End Region

    ''' <summary>
    ''' Twelve slots, 0 to 11, the same count as gFilter below. The List entries stay Nothing until
    ''' each one is assigned.
    ''' </summary>
    Public SegmentDictionary(11) As List(Of String)
    ''' <summary>
    ''' Four slots, matching the four entries of gDeviceFilter.
    ''' </summary>
    Public DeviceFilterDictionary(3) As List(Of String)
    Public ResendList As New Dictionary(Of String, String)
    Public RejectList As New List(Of String)
    Public EventBlacklist As New HashSet(Of Integer)

#Region "Epson"
    Public epsonLastCommandSent As String = ""
    Public epsonLastErrorStatus As String = ""
    Public epsonLastEpsonReceivedTime As Date = Now
#End Region

#Region "Broadlink"
    Public gBroadlinkSSID As String = ""
    Public gBroadlinkPassword As String = ""
    Public gBroadlinkSecurityMode As Integer = 4
    Public gBroadlinkActiveUnit As Integer = 0
    Public gBroadlinkCodeName As String = ""
    Public gBroadlinkLeanType As BroadlinkLeanType = BroadlinkLeanType.Unknown
    Public gLearningInProcess As Boolean = False
#End Region

    ''' <summary>
    ''' The last entry converts the integer constant EVENTCHANGED to EFeatureType, so its value need
    ''' not be a named member of that enum.
    ''' </summary>
    Public arrFeatureTypes() As EFeatureType = {EFeatureType.Generic, EFeatureType.Energy, EFeatureType.Security, EFeatureType.Thermostat, EFeatureType.Media, CType(EVENTCHANGED, EFeatureType)}
    Public arrDeviceTypes() As EDeviceType = {EDeviceType.Unknown, EDeviceType.Light, EDeviceType.Sensor, EDeviceType.Thermostat, EDeviceType.Security_Misc_Device, EDeviceType.Audio_HTCP, EDeviceType.Network, EDeviceType.Heartbeat, EDeviceType.Media, EDeviceType.Phone, EDeviceType.Sprinkler}
    Public arrDeviceSubtypes() As EGenericDeviceSubType = {EGenericDeviceSubType.Generic_Unspecified, EGenericDeviceSubType.Generic_Computer, EGenericDeviceSubType.Generic_Network_Device, EGenericDeviceSubType.Generic_Pdu}
    Public arrMediaFeatureSubtypes() As EMediaFeatureSubType = {EMediaFeatureSubType.Play, EMediaFeatureSubType.Stop, EMediaFeatureSubType.Next_Track, EMediaFeatureSubType.Prev_Track, EMediaFeatureSubType.Mute, EMediaFeatureSubType.Shuffle, EMediaFeatureSubType.Repeat, EMediaFeatureSubType.Song_Text, EMediaFeatureSubType.Source_Text, EMediaFeatureSubType.Genre_Text, EMediaFeatureSubType.Artist_Text, EMediaFeatureSubType.Pause, EMediaFeatureSubType.Album_Art_URL, EMediaFeatureSubType.Album_Art_URL_Internal, EMediaFeatureSubType.Running_Time}
    Public arrFeatureSubtypes() As EGenericFeatureSubType = {EGenericFeatureSubType.Generic_Unspecified, EGenericFeatureSubType.Generic_Streaming_Audio, EGenericFeatureSubType.Generic_Streaming_Video, EGenericFeatureSubType.Generic_IO}
    Public arrThermostateControlFeatureSubtypes() As EThermostatControlFeatureSubType = {EThermostatControlFeatureSubType.Heat_Setpoint, EThermostatControlFeatureSubType.Cool_Setpoint, EThermostatControlFeatureSubType.Variable_Heating_X, EThermostatControlFeatureSubType.Variable_Cooling_X, EThermostatControlFeatureSubType.Dry_Backup_Heating_X, EThermostatControlFeatureSubType.Load_Level_Cooling_X, EThermostatControlFeatureSubType.Deadband, EThermostatControlFeatureSubType.Setback, EThermostatControlFeatureSubType.Global_Heat_Cool_Setpoint, EThermostatControlFeatureSubType.Auto_Changeover_Deadband, EThermostatControlFeatureSubType.Minimum_Heat_Setpoint, EThermostatControlFeatureSubType.Maximum_Cool_Setpoint, EThermostatControlFeatureSubType.Minimum_Cool_Setpoint}
    Public arrThermostateStatusFeatureSubtypes() As EThermostatStatusFeatureSubType = {EThermostatStatusFeatureSubType.Temperature, EThermostatStatusFeatureSubType.Heating_1, EThermostatStatusFeatureSubType.Cooling_1, EThermostatStatusFeatureSubType.Variable_Heating_Level, EThermostatStatusFeatureSubType.Variable_Cooling_Level, EThermostatStatusFeatureSubType.Backup_Heating_Level}
    Public arrEnergyFeatureSubtypes() As EEnergyFeatureSubType = {EEnergyFeatureSubType.kWh, EEnergyFeatureSubType.Watts, EEnergyFeatureSubType.Voltage, EEnergyFeatureSubType.Current, EEnergyFeatureSubType.Power_Factor}

    ''' <summary>
    ''' An untyped, unsynchronized Queue. Unlike the queues built in InitMqttPlugin, it has no
    ''' Queue.Synchronized wrapper.
    ''' </summary>
    Public RefreshQueue As New Queue

    Public gFilter(11) As String
    Public gDeviceFilter(3) As String
    Public gLastPublishTopic As String = ""
    Public gLastPublishPayload As String = ""
    Public gLastReceiveTopic As String = ""
    Public gLastReceivePayload As String = ""
    Public gLastReceiveAcceptedTopic As String = ""
    Public gLastReceiveAcceptedPayload As String = ""

    Public gRemovingRetain As Boolean = False

#Region "Tasmota"
    Public TasmotaDictionary As New Dictionary(Of String, HomeAssistantDefinition)
#End Region

#Region "WLED"
    Public WLEDIPDictionary As New Dictionary(Of String, String)
#End Region

#Region "HSEventQueueThread"
    Public oHSEventCollection As New Queue
    ''' <summary>
    ''' Created unsignaled, so a WaitOne on it blocks until some code calls Set.
    ''' </summary>
    Public oEventQueueWaiting As New AutoResetEvent(False)
#End Region

#Region "statistics"
    Public gReceiveMessageCount As Long = 0
    Public gPublishCount As Long = 0
    Public gReceiveAcceptedCount As Long = 0
    Public gReceiveMessageCountToday As Long = 0
    Public gPublishCountToday As Long = 0
    Public gReceiveAcceptedCountToday As Long = 0
    ''' <summary>
    ''' Captures only the day of the month when the module loads, for example 17, not a full date.
    ''' </summary>
    Public gLastDay As Integer = Now.Day
#End Region

    Public WebPageDictionary As New Dictionary(Of String, Object)
    Public VSPUpdateList As New List(Of String)
    Public gEditRefChange As String = ""


    Public gChartModulo As Integer = 0
    Public gLockChartAxis As Boolean = False
    Public gPlaylistSelect As String = ""
    Public gPublistSelect As String = ""
    Public gPublistSubstitution(3) As String

    Public ExpressDictionary As New Dictionary(Of String, Integer())
    Public LogDeviceDictionary As New Dictionary(Of String, Integer)
    Public gSignLogRef As Integer = -1
    Public gSignChangedImageFile As String = ""
    ''' <summary>
    ''' Jagged array with six slots. Each inner String array is Nothing until it is assigned.
    ''' </summary>
    Public gAutoAssociateTemplate(5)() As String


    Public gReceiveDictionarySize As Integer = 0

#Region "SubThreadCommunication"
    ''' <summary>
    ''' All four events start unsignaled. An AutoResetEvent releases one waiter per Set and then
    ''' resets itself.
    ''' </summary>
    Public MQTTReceiveDictionaryLock As New AutoResetEvent(False)
    Public MQTTSendDictionaryLock As New AutoResetEvent(False)
    Public SegmentDictionaryLock As New AutoResetEvent(False)
    Public DeviceFilterDictionaryLock As New AutoResetEvent(False)
#End Region

#Region "Timers"
    Public RampDictionary As New Dictionary(Of Integer, RampTimer)
    Public PollDictionary As New Dictionary(Of Integer, PollTimer)
    Public gArrChartFileType() As String = {"png", "jpg"}
#End Region

    ''' <summary>
    ''' Declared without New, so it is Nothing until some code assigns a list.
    ''' </summary>
    Public NotifierList As List(Of Integer)

#Region "Scripting"
    Public ReceivedScripts As New List(Of ReceivedScriptsClass)
    Public gBMActive As Boolean
#End Region

#Region "MQTTLog"
    Public gLogPath As String
#End Region

#Region "4X"
    ''' <summary>
    ''' Parallel to arrStatisticsType below: both hold 19 entries. Index 0 is the Button, indices 1
    ''' to 6 are Numbers, 7 to 13 are Texts and 14 to 18 are Numbers. Adding or removing a name
    ''' requires the matching change in the other array.
    ''' </summary>
    Public arrStatisticsDeviceName() As String = {"1A-Broker Connection Status", "2A-Publish Count", "2B-Publish Count Today", "2C-Receive Associated Count", "3A-Receive Associated Count Today", "3B-Receive not-Associated Count", "3C-Receive not-Associated Count Today", "4A-Last Published Topic", "4B-Last Published Payload", "4C-Last Received Associated Topic", "4D-Last Received Associated Payload", "4E-Last Received Topic", "4F-Last Received Payload", "4G-Last Received Timestamp", "5A-Receive Queue Depth", "5B-Max Receive Queue Depth", "5C-Average Receive Time", "5D-Average Receive Interval", "5E-CPU % per Minute"}
    Public arrStatisticsType() As StatusTypes = {StatusTypes.Button, StatusTypes.Number, StatusTypes.Number, StatusTypes.Number, StatusTypes.Number, StatusTypes.Number, StatusTypes.Number, StatusTypes.Text, StatusTypes.Text, StatusTypes.Text, StatusTypes.Text, StatusTypes.Text, StatusTypes.Text, StatusTypes.Text, StatusTypes.Number, StatusTypes.Number, StatusTypes.Number, StatusTypes.Number, StatusTypes.Number}
    Public gInfluxErrorCount As Integer = 0
    Public gPoolEquipment As Integer = 0
    Public gInternalBrokerThreadActive As Boolean = False
#End Region

    Public ratdgoMotionList As New List(Of String)


#Region "Timers"
    Public bValueCallbackRegistered As Boolean = False
    Public bSetCallbackRegistered As Boolean = False
    Public bStringCallbackRegistered As Boolean = False
    Public bLogCallbackRegistered As Boolean = False
#End Region


    Public MessageQueue As New Queue(Of MQTTMessage)
    Public gRestartBroker As BrokerStates = BrokerStates.NotUsed

#Region "New4x"
    Public gNoSubscribedReported(5) As Boolean
#End Region

    Public bStatisticsMigrated As Boolean = False
    Public iLastMonitorDay As Integer = 0

#Region "HTTPNotifier"
    ''' <summary>
    ''' Plain Integer fields rather than Const, so they can be reassigned at run time. The HTTP
    ''' codes run 0 to 6 and the AUTH codes 0 to 6.
    ''' </summary>
    Public HTTP_GET As Integer = 0
    Public HTTP_POST As Integer = 1
    Public HTTP_UDP As Integer = 2
    Public HTTP_WS As Integer = 3
    Public HTTP_TCPIN As Integer = 4
    Public HTTP_PUT As Integer = 5
    Public HTTP_TCP As Integer = 6
    Public AUTH_NONE As Integer = 0
    Public AUTH_BASIC As Integer = 1
    Public AUTH_TOKEN As Integer = 2
    Public AUTH_BEARER As Integer = 3
    Public AUTH_DIGEST As Integer = 4
    Public AUTH_OAUTH2 As Integer = 5
    Public AUTH_SECRETKEY As Integer = 6
#End Region

#Region "Stubs"
    Public arrTopic() As String = {"~"}
#End Region

#Region "User Info Files"
    Public JavaErrorFile() As String
    Public WinErrorFile() As String
#End Region


    ''' <summary>
    ''' Upper bound 0, so it holds exactly one Byte.
    ''' </summary>
    Private iqos(0) As Byte
    Public bLimitReceiveQueue As Boolean = False
    Public iDepth As Integer = 0


#Region "Charting"
    Public gInfluxPort As Integer
#End Region

    ''' <summary>
    ''' Does nothing when gInfluxIP is empty. Otherwise each call replaces the queue and its wait
    ''' event before queuing InfluxThread, so anything left in a previous queue is no longer
    ''' referenced through these fields.
    ''' </summary>
    Public Sub StartInfluxWriteThread()
        Try
            If gInfluxIP <> "" Then
                ' The raw queue and its Queue.Synchronized wrapper are both kept. Single Enqueue
                ' or Dequeue calls through the wrapper are thread-safe, but enumerating it is not.
                InfluxQueue_Sync = New Queue
                InfluxQueue = Queue.Synchronized(InfluxQueue_Sync)
                ' The event is created before the worker is queued, so the thread never sees a
                ' Nothing event.
                oInfluxQueueWaiting = New AutoResetEvent(False)
                ThreadPool.QueueUserWorkItem(AddressOf InfluxThread)
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_DEBUG, "StartInfluxWriteThread ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Startup sequence. Queues are built before any worker that uses them is queued. The internal
    ''' broker is attempted before StartMQTT, and the chart and postback workers start last. Any
    ''' exception is logged, and the remaining steps after the failing one are skipped.
    ''' </summary>
    Public Sub InitMqttPlugin()
        Try
            ' Both flags are cleared first, because loops such as the broker loop in
            ' StartMQTTTBrokerThread exit as soon as gShutdown is True.
            gShutdown2 = False
            gShutdown = False
            ReceiveQueue_Sync = New Queue
            ReceiveQueue = Queue.Synchronized(ReceiveQueue_Sync)
            ChartQueue_Sync = New Queue
            ChartQueue = Queue.Synchronized(ChartQueue_Sync)
            PostbackQueue_Sync = New Queue
            PostbackQueue = Queue.Synchronized(PostbackQueue_Sync)

            'start the thread to handle HS events and perform the desired actions
            Try
                ' Wrapped in its own Try, so a failure to queue the event worker is logged and
                ' broker and client startup still go ahead.
                ThreadPool.QueueUserWorkItem(AddressOf DoHsEvent)
            Catch ex As Exception
                hsWritelogEx(PLUGIN_NAME, "Starting HSEvent Thread ", ex)
            End Try

            hsWritelog(PLUGIN_DEBUG, "gMQTTBroker IsNot Nothing=" & (gMQTTBroker IsNot Nothing).ToString & ", IsArray(gMQTTBroker)=" & IsArray(gMQTTBroker).ToString & ", gMQTTBroker(0) = '' =" & (gMQTTBroker(0) = "").ToString & ", gMQTTBroker(0) = 127.0.0.1 " & (gMQTTBroker(0) = "127.0.0.1").ToString)
            If gMQTTBroker IsNot Nothing Then
                ' A retain mode of 2 skips the internal broker entirely. Modes 0 and 1 allow it,
                ' and 1 also enables the save in MqttSaveRetainedMessages.
                If gMQTTBrokerRetain <> 2 Then
                    If IsArray(gMQTTBroker) Then
                        ' A negative index means no slot is set up as the internal broker, the
                        ' same test StartMQTTTBrokerThread uses to exit early.
                        Dim index As Integer = GetInternalBrokerIndex()
                        Dim bInternalBroker As Boolean = False
                        If index >= 0 Then
                            Dim port As Integer = 1883
                            gMe.Brokers = gMQTTBroker
                            Try
                                Dim oHelper = New TcpHelperUtil()
                                ' The result is used late-bound: Item1 says whether the port is
                                ' taken, and Item2 carries the owning process's Path and
                                ' ProcessId. A member missing at run time throws into the Catch
                                ' below.
                                Dim returnValue As Object = oHelper.GetPortDetails(port)
                                hsWritelog(PLUGIN_DEBUG, "Port Details " & returnValue.item1.ToString & " " & returnValue.Item2.ToString)
                                If returnValue.item1 Then
                                    ' Only a holder whose path contains IFACE_NAME is killed, and
                                    ' the code waits up to 5000 ms for it to exit. A port held by
                                    ' any other process leaves bInternalBroker False, so no
                                    ' internal broker is started.
                                    If returnValue.item2.Path.contains(IFACE_NAME) Then
                                        hsWritelog(PLUGIN_NAME, "MQTT Broker port 1883 being used.  Killing zalreVex process " & returnValue.Item2.ToString)
                                        Dim proc As Process = Process.GetProcessById(returnValue.Item2.ProcessId)
                                        proc.Kill()
                                        proc.WaitForExit(5000)
                                        bInternalBroker = True
                                    Else
                                        hsWritelog(PLUGIN_NAME, "MQTT Broker port 1883 being used by " & returnValue.Item2.ToString & " Unable to start Internal Broker at this time")
                                    End If
                                Else
                                    ' Port 1883 is free, so the broker can start without killing
                                    ' anything.
                                    bInternalBroker = True
                                End If
                            Catch ex As Exception
                                ' If the lookup or Kill throws, bInternalBroker stays False and
                                ' the internal broker is not started on this pass.
                                hsWritelogEx(PLUGIN_DEBUG, "Killing port 1883 processes", ex)
                            End Try
                            If bInternalBroker Then
                                hsWritelog(PLUGIN_NAME, "Starting Internal Broker")
                                StartMQTTBroker()
                            End If
                        End If
                    End If
                End If
            End If

            hsWritelog(PLUGIN_DEBUG, "StartMQTT")
            ' Runs whether or not the internal broker was started.
            StartMQTT()

            hsWritelog(PLUGIN_DEBUG, "StartWLED")
            InitWLEDSegments()

            ' Each wait event is created before its worker is queued, for the same reason as in
            ' StartInfluxWriteThread.
            oChartQueueWaiting = New AutoResetEvent(False)
            ThreadPool.QueueUserWorkItem(AddressOf ChartThread)
            oPostbackQueueWaiting = New AutoResetEvent(False)
            ThreadPool.QueueUserWorkItem(AddressOf PostbackThread)
            hsWritelog(PLUGIN_DEBUG, "Exit InitMqttPlugin()")
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "InitMqttPlugin", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks only the index-0 credentials. For example, with username "a" stored, a client passes
    ''' only if it sends username "a" together with exactly the stored password.
    ''' </summary>
    Public Function uacDelegateMethod(ByVal username As String, ByVal password As String) As Boolean
        'this function will validate one sets of Username/Password if and only if the one is using the broker's local userid and password
        If gMQTTBrokerPassword(0) = "" AndAlso gMQTTBrokerUsername(0) = "" Then
            Return True
        End If
        Return gMQTTBrokerPassword(0) = password AndAlso gMQTTBrokerUsername(0) = username
    End Function

    ''' <summary>
    ''' Long-running worker. It returns at once, leaving gInternalBrokerThreadActive untouched, when
    ''' no internal broker index exists. Otherwise the flag stays True for the whole run and is
    ''' cleared after the Try, even when an exception ends the run.
    ''' </summary>
    Public Sub StartMQTTTBrokerThread()
        Dim index As Integer = GetInternalBrokerIndex()
        If index < 0 Then Exit Sub
        gInternalBrokerThreadActive = True
        Try
            gMQTTInternalBroker = New MQTTnet.Server.ServerSetup()
            ' The retained-message handlers are attached before Start, so they are in place once
            ' the server begins running.
            AddHandler gMQTTInternalBroker.MqttGetRetainedMessages, AddressOf MqttAppModule.MqttGetRetainedMessages
            AddHandler gMQTTInternalBroker.MqttSaveRetainedMessages, AddressOf MqttAppModule.MqttSaveRetainedMessages
            With gMQTTInternalBroker
                .Username = gMQTTBrokerUsername(index)
                .Password = gMQTTBrokerPassword(index)
                .Certificate = gMQTTBrokerCaCert(index)
                ' The server's retained file is the same path MqttSaveRetainedMessages writes to.
                .RetainMessageFilePath = gDataPath & RETAINFILENAME
                .SSL = GetSSL(index)
            End With
            ' The heartbeat is stamped just before Start, so elapsed time is measured from broker
            ' startup.
            dLastHeartBeat = Now
            gMQTTInternalBroker.Start()
            gRestartBroker = BrokerStates.Running
            ' Polls every SYNCTIMEOUT milliseconds. The loop exits on shutdown, on a retain mode
            ' of 2 or more, or when gRestartBroker is set to Restart. For example, changing retain
            ' mode from 1 to 2 stops the broker at the next poll.
            Do Until gShutdown OrElse gMQTTBrokerRetain >= 2 OrElse gRestartBroker = BrokerStates.Restart
                Thread.Sleep(SYNCTIMEOUT)
            Loop
            ' Stopping, clearing the reference and setting NotUsed happen only on a normal loop
            ' exit.
            gMQTTInternalBroker.Stop()
            gMQTTInternalBroker = Nothing
            gRestartBroker = BrokerStates.NotUsed
        Catch ex As Exception
            ' On an exception the server reference is cleared but gRestartBroker keeps whatever
            ' value it had.
            gMQTTInternalBroker = Nothing
            hsWritelogEx(PLUGIN_NAME, "StartMQTTTBrokerThread Exit ", ex)
        End Try
        gInternalBrokerThreadActive = False
    End Sub

    ''' <summary>
    ''' Fires on each retained-message change and rewrites the whole stored set, overwriting the
    ''' file rather than appending to it.
    ''' </summary>
    Public Sub MqttSaveRetainedMessages(sender As Object, eventArg As MQTTnet.Server.RetainedMessageChangedEventArgs)
        ' Only retain mode 1 persists. In mode 0 the broker runs and retained messages change, but
        ' nothing is written here.
        If gMQTTBrokerRetain = 1 Then
            ' Serialized with Newtonsoft.Json. Any write failure propagates to the caller, because
            ' this handler has no Try.
            File.WriteAllText(gDataPath & RETAINFILENAME, Newtonsoft.Json.JsonConvert.SerializeObject(eventArg.StoredRetainedMessages))
        End If
    End Sub
End Module
