Imports System.Text
Imports System.Timers
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Events
Imports Newtonsoft.Json

''' <summary>
''' The plugin class that HS4 calls. It creates HSPI, hands it the controller and itself (HSObjects),
''' starts it (Init1, Init2) and forwards the host's calls. HSPI calls it back late-bound as gMe for
''' the broker list and the plugin's three triggers: 1 a message on a topic, 2 no message on a topic
''' within a time, 3 a broker connecting or disconnecting. A trigger's DataIn is the JSON of TriggerData.
''' </summary>
Public Class HS4Plugin

    Public Class TriggerData
        Public Topic As String = ""
        Public Payload As String = ""
        Public Seconds As Double = 0
        Public Broker As Integer = 0
        Public Connected As Boolean = True
    End Class

    Private ReadOnly oHSPI As HSPI
    Private ReadOnly hsHost As IHsController
    Private ReadOnly Trigger2Timers As New Dictionary(Of String, Timer)
    ' The last state reported for each broker: the core repeats "disconnected" on every status pass.
    Private ReadOnly BrokerConnected As New Dictionary(Of Integer, Boolean)

    Public ReadOnly Property Name As String

    ''' <summary>Broker hosts pushed by the core (slot "127.0.0.1" is the internal broker).</summary>
    Public Property Brokers As String()

    Public Sub New(Xhs As IHsController, Xname As String)
        hsHost = Xhs
        Name = Xname
        oHSPI = New HSPI
        oHSPI.HSObjects(Xhs, Xname, Me)
    End Sub

    Public Sub InitIO()
        ' The plugin keeps many of its loops (receive queue, events, postbacks, charts, each relay,
        ' each cloud account...) on pool threads for good. The pool starts with room for them, so
        ' that a new work item or an I/O completion doesn't wait seconds for the pool to grow.
        Threading.ThreadPool.SetMinThreads(100, 100)
        oHSPI.Init1()
        oHSPI.Init2()
    End Sub

    Public Sub OnShutdown()
        SyncLock Trigger2Timers
            For Each oTimer As Timer In Trigger2Timers.Values
                oTimer.Dispose()
            Next
            Trigger2Timers.Clear()
        End SyncLock
        oHSPI.OnShutdown()
    End Sub

    Public Function PostBackProc(pageName As String, data As String, user As String, userRights As Integer) As String
        Return oHSPI.PostBackProc(pageName, data, user, userRights)
    End Function

    Public Sub SetIOMulti(colSend As List(Of ControlEvent))
        oHSPI.SetIOMulti(colSend)
    End Sub

    Public Sub HsEvent(eventType As Constants.HSEvent, parms As Object())
        oHSPI.HSEvent(eventType, parms)
    End Sub

    ''' <summary>
    ''' A script's call. HS4 scripts reach a plugin only through PluginFunction, so the property
    ''' calls come as "PluginPropertyGet" {property} and "PluginPropertySet" {property, value}.
    ''' </summary>
    Public Function PluginFunction(proc As String, parms As Object()) As Object
        If proc = "PluginPropertyGet" Then Return oHSPI.PluginPropertyGet(CStr(parms(0)), parms.Skip(1).ToArray)
        If proc = "PluginPropertySet" Then
            oHSPI.PluginPropertySet(CStr(parms(0)), parms(1))
            Return ""
        End If
        Return oHSPI.PluginFunction(proc, parms)
    End Function

    Public Function PluginPropertyGet(proc As String, parms As Object()) As Object
        Return oHSPI.PluginPropertyGet(proc, parms)
    End Function

    Public Sub PluginPropertySet(proc As String, value As Object)
        oHSPI.PluginPropertySet(proc, value)
    End Sub

    ''' <summary>
    ''' Runs event action number iAction (1 Publish topic=payload, 2 publication list, 3 WLED playlist);
    ''' HSPI numbers its actions from 0.
    ''' </summary>
    Public Function HandleAction(iAction As Integer, sInput As String) As Boolean
        Return oHSPI.HandleActionX(iAction - 1, sInput)
    End Function

    Private Function Triggers(iType As eTriggerType) As List(Of KeyValuePair(Of TrigActInfo, TriggerData))
        Dim oList As New List(Of KeyValuePair(Of TrigActInfo, TriggerData))
        Dim oTriggers As TrigActInfo() = hsHost.GetTriggersByType(Name, iType)
        If oTriggers IsNot Nothing Then
            For Each tact As TrigActInfo In oTriggers
                Dim oData As TriggerData = Nothing
                If tact.DataIn IsNot Nothing Then oData = JsonConvert.DeserializeObject(Of TriggerData)(Encoding.UTF8.GetString(tact.DataIn))
                If oData IsNot Nothing Then oList.Add(New KeyValuePair(Of TrigActInfo, TriggerData)(tact, oData))
            Next
        End If
        Return oList
    End Function

    ''' <summary>Type 1 triggers as {topic filter, payload filter, UID + evRef * 10000}.</summary>
    Public Function Trigger1SourceList() As List(Of String())
        Dim oList As New List(Of String())
        For Each kvp In Triggers(eTriggerType.OneReceive)
            oList.Add({kvp.Value.Topic, kvp.Value.Payload, (kvp.Key.UID + kvp.Key.evRef * 10000).ToString})
        Next
        Return oList
    End Function

    Private Shared Function Trigger2Key(oData As TriggerData) As String
        If oData.Payload = "" Then Return oData.Topic
        Return oData.Topic & ":" & oData.Payload
    End Function

    ''' <summary>Type 2 triggers as "topic" or "topic:payload"; each has its timeout timer running.</summary>
    Public Function Trigger2SourceList() As List(Of String)
        Dim oList As New List(Of String)
        SyncLock Trigger2Timers
            For Each oTimer As Timer In Trigger2Timers.Values
                oTimer.Dispose()
            Next
            Trigger2Timers.Clear()
            For Each kvp In Triggers(eTriggerType.TwoTimeout)
                Dim sKey As String = Trigger2Key(kvp.Value)
                If Trigger2Timers.ContainsKey(sKey) OrElse kvp.Value.Seconds <= 0 Then Continue For
                Dim oTimer As New Timer(kvp.Value.Seconds * 1000) With {.AutoReset = False}
                AddHandler oTimer.Elapsed, Sub() FireTrigger2(sKey)
                Trigger2Timers.Add(sKey, oTimer)
                oList.Add(sKey)
                oTimer.Start()
            Next
        End SyncLock
        Return oList
    End Function

    ''' <summary>A message arrived on a type 2 trigger's topic: its timeout starts again.</summary>
    Public Sub RestartTrigger2Timer(sKey As String)
        SyncLock Trigger2Timers
            Dim oTimer As Timer = Nothing
            If Trigger2Timers.TryGetValue(sKey, oTimer) Then
                oTimer.Stop()
                oTimer.Start()
            End If
        End SyncLock
    End Sub

    Private Sub FireTrigger2(sKey As String)
        For Each kvp In Triggers(eTriggerType.TwoTimeout)
            If Trigger2Key(kvp.Value) = sKey Then hsHost.TriggerFire(Name, kvp.Key)
        Next
    End Sub

    ''' <summary>A broker connected or disconnected: type 3 triggers fire when its state changes.</summary>
    Public Sub BrokerConnectionEvent(bConnected As Boolean, iBroker As Integer)
        SyncLock BrokerConnected
            Dim bWas As Boolean = False
            BrokerConnected.TryGetValue(iBroker, bWas)
            If bWas = bConnected Then Return
            BrokerConnected(iBroker) = bConnected
        End SyncLock
        For Each kvp In Triggers(eTriggerType.ThreeConnect)
            If kvp.Value.Broker = iBroker AndAlso kvp.Value.Connected = bConnected Then hsHost.TriggerFire(Name, kvp.Key)
        Next
    End Sub

    ''' <summary>The events' triggers changed: subscribe to their topics and rebuild both lists.</summary>
    Public Sub RebuildTriggers()
        oHSPI.ReBuildTriggerLists()
        oHSPI.ReSubscribe()
    End Sub

End Class
