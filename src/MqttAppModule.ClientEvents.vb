' Routes MQTT client callbacks and queued HomeSeer events through the plugin's shared module
' state. Connection callbacks find the broker slot that matches the sending client, store the
' client and then, on connect, update the status feature, publish the LWT "Online" payload and
' resubscribe. Receive callbacks filter each message by the reject list, the heartbeat topic and a
' per-topic minimum interval, then put it on ReceiveQueue and signal oReceiveQueueWaiting for the
' consumer. DoHsEvent is a background loop that drains oHSEventCollection, expands topic and
' payload templates and publishes over MQTT, HTTP or to a sign, then waits on oEventQueueWaiting.
' The remaining routines register HomeSeer callbacks, rebuild the device filter segments and
' derive Influx field names.
Option Strict Off
Option Explicit On
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports MySql.Data.MySqlClient
Imports System.Threading
Imports System.Web
Imports VB = Microsoft.VisualBasic
Imports MQTTnet
Imports MQTTnet.Client

Partial Module MqttAppModule

    ''' <summary>
    ''' The broker slot is the first index where the sender's BrokerIP, BrokerPort and ClientId all
    ''' equal the entries in the parallel arrays gMQTTBroker, gMQTTBrokerPort and gMQTTClientID. A
    ''' client whose settings no longer match any configured broker is ignored. With Option Strict
    ''' Off, sender is converted to ClientSetup at run time, so a sender of another type throws and
    ''' is only logged.
    ''' </summary>
    Private Sub CheckForClientParameterChange(sender As Object, ByVal bConnected As Boolean)
        ' need to check for changes to configuration if client is reconnected
        Try
            ' -1 stays as the result when no configured broker matches, and nothing further
            ' happens.
            Dim iBroker As Integer = -1
            Dim c As ClientSetup = sender
            Dim i As Integer = 0
            While i <= gMQTTBroker.Length - 1
                If c.BrokerIP = gMQTTBroker(i) AndAlso
                        c.BrokerPort = gMQTTBrokerPort(i) AndAlso
                        c.ClientId = gMQTTClientID(i) Then
                    iBroker = i
                    Exit While
                End If
                i += 1
            End While
            If iBroker >= 0 Then
                If bConnected Then
                    ' Grows the array while keeping existing clients. For example, slot 3 with an
                    ' array length of 2 is ReDimmed to upper bound 3, which gives length 4. The
                    ' client is stored before BrokerConnectionChange runs, because that method
                    ' publishes through oMQTTClient(iBroker).
                    If oMQTTClient.Length <= iBroker Then
                        ReDim Preserve oMQTTClient(iBroker)
                    End If
                    oMQTTClient(iBroker) = c
                    BrokerConnectionChange(iBroker, bConnected)
                ElseIf oMQTTClient(iBroker) IsNot Nothing Then
                    BrokerConnectionChange(iBroker, bConnected)
                End If
            End If
        Catch e As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "CheckForClientParameterChange", e)
        End Try
    End Sub
    ''' <summary>
    ''' All six connection handlers are identical. Because the slot is resolved from the sender's
    ''' settings, any of these handlers can be attached to any client.
    ''' </summary>
    Public Sub client_MqttBrokerConnected(ByVal sender As Object, ByVal bConnected As Boolean)
        CheckForClientParameterChange(sender, bConnected)
    End Sub
    Public Sub client_MqttBrokerConnected1(ByVal sender As Object, ByVal bConnected As Boolean)
        CheckForClientParameterChange(sender, bConnected)
    End Sub
    Public Sub client_MqttBrokerConnected2(ByVal sender As Object, ByVal bConnected As Boolean)
        CheckForClientParameterChange(sender, bConnected)
    End Sub
    Public Sub client_MqttBrokerConnected3(ByVal sender As Object, ByVal bConnected As Boolean)
        CheckForClientParameterChange(sender, bConnected)
    End Sub
    Public Sub client_MqttBrokerConnected4(ByVal sender As Object, ByVal bConnected As Boolean)
        CheckForClientParameterChange(sender, bConnected)
    End Sub
    Public Sub client_MqttBrokerConnected5(ByVal sender As Object, ByVal bConnected As Boolean)
        CheckForClientParameterChange(sender, bConnected)
    End Sub

    ''' <summary>
    ''' Both outcomes are logged with a 1-based broker number and end with RaiseConnectionEvent.
    ''' Only a connect records gOnlineTime, marks the status feature online, rewrites the LWT topic
    ''' and subscribes again.
    ''' </summary>
    Public Sub BrokerConnectionChange(iBroker As Integer, ByVal bConnectionStatus As Boolean)
        Dim sTopic As String
        If Not bConnectionStatus Then
            hsWritelog(PLUGIN_DEBUG, "MQTTClient is Disconnected from broker " & (iBroker + 1).ToString & " at " & gMQTTBroker(iBroker))
        Else
            hsWritelog(PLUGIN_DEBUG, "MQTTClient is Connected to broker " & (iBroker + 1).ToString & " at " & gMQTTBroker(iBroker))
            gOnlineTime(iBroker) = Now
            ' show connected time on status page
            Dim sArr() As String = Split(ConnectTime(), BREAK)
            If iBroker = 0 Then
                If gStatusRef(0) > 0 Then
                    ' set status to ONLINE
                    hs.UpdateFeatureValueStringByRef(gStatusRef(0), sArr(0))
                    ' A value of 1 marks the status feature online; the string set just before
                    ' holds the connect time.
                    hs.UpdateFeatureValueByRef(gStatusRef(0), 1)
                End If
            Else
                ' Status refs for brokers after the first follow the statistics device entries,
                ' three slots per broker. For example, with 10 statistics names, broker 1 uses
                ' index 10 and broker 2 uses index 10 + 1*3 = 13.
                Dim iStatusRef As Integer = gStatusRef(arrStatisticsDeviceName.Length + (iBroker - 1) * 3)
                If iStatusRef > 0 Then
                    ' set status to ONLINE
                    hs.UpdateFeatureValueStringByRef(iStatusRef, sArr(iBroker))
                    hs.UpdateFeatureValueByRef(iStatusRef, 1)
                End If
            End If

            ' A secondary broker with no LWT topic of its own falls back to broker 0's topic.
            ' Broker 0 never falls back.
            sTopic = gLWTTopic(iBroker)
            If sTopic = "" AndAlso iBroker <> 0 Then
                sTopic = gLWTTopic(0)
            End If
            If sTopic <> "" Then
                ' broker configured to do LWT on bad disconnect
                ' after connect, reset LWT topic string
                Dim sPayload As String = "Online"
                ' Publishing "Online" to the LWT topic replaces whatever the broker published
                ' there on the last bad disconnect. The retain flag follows gDefaultRetain.
                oMQTTClient(iBroker).Publish(sTopic, sPayload, gDefaultQOS, gDefaultRetain)
                StatPublish(sTopic, sPayload, False)
            End If
            hsWritelog(PLUGIN_DEBUG, "MQTT Thread Subscribing ")
            ' The subscribe result is kept per broker in bSubscribed.
            bSubscribed(iBroker) = MQTTSubscribe(iBroker, 3)
        End If
        ' Listeners are notified for both connects and disconnects, after the connect-side work
        ' above has finished.
        RaiseConnectionEvent(bConnectionStatus, iBroker)
    End Sub

    ''' <summary>
    ''' Topics not in TopicMinSecsDictionary always pass. A listed topic passes only once
    ''' TopicMinSecs seconds have elapsed since DateLastMessage. For example, with 10 seconds and a
    ''' last message at 12:00:00, a message at 12:00:05 gives d = 12:00:10, which is not before now,
    ''' so it is dropped. One at 12:00:11 passes and becomes the new DateLastMessage. Dropped
    ''' messages leave the stamp unchanged, so the interval is always measured from the last
    ''' accepted message.
    ''' </summary>
    Private Function SubSample(ByVal sTopic As String) As Boolean
        ' check to see if too often
        ' return True if OK
        If TopicMinSecsDictionary.ContainsKey(sTopic) Then
            Dim oStamp As TimeStamp = TopicMinSecsDictionary(sTopic)
            Dim d As Date = DateAdd(DateInterval.Second, oStamp.TopicMinSecs, oStamp.DateLastMessage)
            If d < Now Then
                oStamp.DateLastMessage = Now
                ' The updated stamp is written back to the dictionary, so the new time is kept
                ' whether TimeStamp is a class or a structure.
                TopicMinSecsDictionary(sTopic) = oStamp
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' The order of checks matters. Disconnect and queue-limit drops happen before counting, so
    ''' those messages are not counted. Reject-list and heartbeat messages are counted but never
    ''' queued.
    ''' </summary>
    Private Sub HandleReceive(iBroker As Integer, eventArg As MqttApplicationMessage)
        ' Offload MQTT-Responsive thread since processing of receive can be slow
        ' at the expense of using a lot more memory
        If gDisconnect OrElse (bLimitReceiveQueue AndAlso ReceiveQueue.Count >= gReceiveQueueLimit) Then Exit Sub
        ' The per-broker counter includes messages that are later rejected or sub-sampled away.
        gTotalMessagesReceived(iBroker) += 1
        ' A count of 1 means this is the first message since start or since the statistics were
        ' reset, so it sets the start time used for rates.
        If gTotalMessagesReceived(iBroker) = 1 Then
            ' record first message (after start or stat reset)
            gStartTime(iBroker) = Now
        End If
        Dim sTopic As String = eventArg.Topic
        ' A topic that matches any reject pattern, as judged by IsMatch, is dropped without
        ' queuing.
        For Each sRejectTopic In RejectList
            If IsMatch(sTopic, sRejectTopic) Then
                Exit Sub
            End If
        Next

        ' The heartbeat is honoured only from a broker at 127.0.0.1. The same topic from any other
        ' broker falls through and is handled like a normal message.
        If sTopic = HEARTBEATTOPIC AndAlso gMQTTBroker(iBroker) = "127.0.0.1" Then
            ' this is used to receive plugin heartbeat. NEVER enable heartbeat for remote broker
            dLastHeartBeat = Now
            If gDebugLog Then
                Console.WriteLine("Heartbeat " & Now.ToString)
                hsWritelog(PLUGIN_DEBUG, "Received " & sTopic)
            End If
            Exit Sub
        End If
        If SubSample(sTopic) Then
            Dim o As ReceiveQueueArgs
            o = New ReceiveQueueArgs
            o.EventArg = eventArg
            o.Broker = iBroker
            ' ReceiveQueue is shared with the consumer thread, so the enqueue is done under its
            ' SyncRoot before oReceiveQueueWaiting releases that thread.
            SyncLock ReceiveQueue.SyncRoot
                ReceiveQueue.Enqueue(o)
            End SyncLock
            ' release the processing queue
            oReceiveQueueWaiting.Set()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the connection handlers, each receive handler hard-codes its broker index, so a
    ''' handler must be attached to the client in the matching slot.
    ''' </summary>
    Public Sub client_MqttMsgPublishReceived(sender As Object, eventArg As MqttApplicationMessage)
        HandleReceive(0, eventArg)
    End Sub
    Public Sub client_MqttMsgPublishReceived1(sender As Object, eventArg As MqttApplicationMessage)
        HandleReceive(1, eventArg)
    End Sub
    Public Sub client_MqttMsgPublishReceived2(sender As Object, eventArg As MqttApplicationMessage)
        HandleReceive(2, eventArg)
    End Sub
    Public Sub client_MqttMsgPublishReceived3(sender As Object, eventArg As MqttApplicationMessage)
        HandleReceive(3, eventArg)
    End Sub
    Public Sub client_MqttMsgPublishReceived4(sender As Object, eventArg As MqttApplicationMessage)
        HandleReceive(4, eventArg)
    End Sub
    Public Sub client_MqttMsgPublishReceived5(sender As Object, eventArg As MqttApplicationMessage)
        HandleReceive(5, eventArg)
    End Sub

    ''' <summary>
    ''' Drains the HomeSeer event queue and then blocks until signalled again. A producer must Set
    ''' oEventQueueWaiting after adding work, and shutdown also needs that signal to release the
    ''' wait and leave the loop.
    ''' </summary>
    Public Sub DoHsEvent()
        ' handles send notifications to MQTT for Value, Status and Control changes
        While Not gShutdown
            ' handles trigger events from HS thread in order to offload HS thread
            ' since publishing to a particular MQTT broker may be slow (timeout).
            ' Do as background task to prevent blocking while waiting.
            Try
                ' HomeSeer Event Handling
                Dim bEventQueueEmpty As Boolean = True
                Dim iCount As Integer
                ' The inner loop normally runs once per wake-up, because bEventQueueEmpty turns
                ' False after a full drain. It repeats only when an exception skips that
                ' assignment.
                While bEventQueueEmpty AndAlso Not gShutdown
                    Try
                        SyncLock oHSEventCollection.SyncRoot
                            iCount = oHSEventCollection.Count
                        End SyncLock
                        While iCount > 0 AndAlso Not gShutdown
                            Try
                                Dim pair As KeyValuePair(Of Integer, String)
                                SyncLock oHSEventCollection.SyncRoot
                                    ' Items are taken one at a time under the lock, so the
                                    ' HomeSeer thread can keep adding events while publishing is
                                    ' in progress.
                                    pair = oHSEventCollection.Dequeue
                                End SyncLock
                                ' pair.Key is RefID
                                ' pair.Value is VSP, Value, Status, Control, or for Sign text string

                                If pair.Key = gSignLogRef Then
                                    ' this is a sign message (which is logged)
                                    Dim mr As MqttReport = Nothing
                                    ' For each receive topic mapped to the sign log ref, the
                                    ' payload is read as "color,text" and split at the first
                                    ' comma. For example, "red,Hi, there" sends color red and text
                                    ' "Hi, there". ",Hi" or a payload with no comma uses the
                                    ' configured color.
                                    If MQTTReceiveRefDictionary.ContainsKey(gSignLogRef) Then
                                        Dim sList As String() = MQTTReceiveRefDictionary(gSignLogRef)
                                        For Each sItem In sList
                                            If sItem <> "" Then
                                                mr = MQTTReceiveDictionary(sItem)
                                                If mr IsNot Nothing Then
                                                    Dim s As String = pair.Value
                                                    ' InStr is 1-based. Substring(0, i - 1) therefore
                                                    ' takes the characters before the comma, and
                                                    ' Substring(i) takes those after it.
                                                    Dim i As Integer = InStr(s, ",")
                                                    Dim sColor As String = mr.Sign.Color
                                                    If i > 0 Then
                                                        sColor = s.Substring(0, i - 1)
                                                        If sColor = "" Then
                                                            sColor = mr.Sign.Color
                                                        End If
                                                        s = s.Substring(i)
                                                    End If
                                                    Dim oSign As New Sign
                                                    oSign.Color = sColor
                                                    ' Double quotes in the text are replaced with single
                                                    ' quotes before the sign message is built.
                                                    oSign.Text = Replace(s, Chr(34), "'")
                                                    oSign.Duration = mr.Sign.Duration
                                                    oSign.Row = mr.Sign.Row
                                                    SendToSign(mr.Broker, mr.Topic, oSign)
                                                    oSign = Nothing
                                                    mr = Nothing
                                                End If
                                            End If
                                        Next
                                    End If
                                ElseIf MQTTSendDictionary.ContainsKey(pair.Key) Then
                                    Dim mr As MqttReport = MQTTSendDictionary(pair.Key)
                                    With mr
                                        Dim iBroker As Integer = .Broker
                                        ' Events for a broker slot that has no client are skipped
                                        ' silently.
                                        If oMQTTClient(iBroker) IsNot Nothing Then
                                            Dim bSend As Boolean = False
                                            ' Non-accepted entries are sent only when a wildcard
                                            ' template is configured. Accepted entries are sent
                                            ' when Source differs from Topic. Otherwise they are
                                            ' sent only if LastDate is more than 5 seconds old,
                                            ' which breaks echo loops between triggers and
                                            ' controls.
                                            If Not .Accept Then
                                                bSend = (gWildcardTemplate <> "")
                                            Else
                                                bSend = (.Source <> .Topic)
                                                ' breaks infinite event loop from interdependent triggers and controls
                                                ' must not be accepted or @source=@topic so it must be wildcard with value that is same as last good publish (perhaps from another broker) so double check time
                                                If Not bSend Then
                                                    ' allow re-send after 5 seconds
                                                    If DateDiff(DateInterval.Second, .LastDate, Now) > 5 Then
                                                        bSend = True
                                                    End If
                                                End If
                                            End If
                                            If bSend Then
                                                ' Starts as the TOPIC constant and is replaced by
                                                ' the real destination once something is sent.
                                                Dim sTopic As String = TOPIC '  "Topic"
                                                Dim bPublished As Boolean = False
                                                ' Element 0 is the current value or string and
                                                ' element 1 is the previous value; $$PREVIOUS:
                                                ' relies on the second element being present.
                                                Dim arrValues() As String = pair.Value.Split("|")
                                                Dim s As String = .Topic
                                                Dim sTemplate As String = .Template
                                                Try
                                                    ' The topic's own placeholders are expanded first.
                                                    ' Doubled slashes are then collapsed, for example
                                                    ' "home//kitchen" becomes "home/kitchen", except in
                                                    ' HTTP URLs, where "//" after the scheme must stay.
                                                    s = ExpandedPayload(s, mr, "/", mr.URIEncode, "")
                                                    If Not IsHTTP(s) Then
                                                        s = Replace(s, "//", "/")
                                                    End If
                                                    If sTemplate <> "" Then
                                                        ' $$STRING: takes precedence, and the status, VSP
                                                        ' and control tokens are only looked at when it is
                                                        ' absent.
                                                        If InStr(sTemplate, "$$STRING:", CompareMethod.Text) > 0 Then
                                                            sTemplate = Replace(sTemplate, "$$STRING:", arrValues(0))
                                                        ElseIf InStr(sTemplate, "$$STATUS:", CompareMethod.Text) > 0 _
                                                                OrElse InStr(sTemplate, "$$VSP:", CompareMethod.Text) > 0 _
                                                                OrElse InStr(sTemplate, "$$CONTROL:", CompareMethod.Text) > 0 Then
                                                            If IsNumeric(arrValues(0)) Then
                                                                ' CInt rounds to the nearest even integer, so "2.5"
                                                                ' becomes 2. The first value/status pair whose
                                                                ' HSValue equals the result then fills all three
                                                                ' tokens, case-insensitively. If no pair matches,
                                                                ' the tokens stay in the template.
                                                                Dim iValue As Integer = CInt(arrValues(0))
                                                                Dim sCheck As Integer = iValue
                                                                For Each v In .GetVGP
                                                                    If v.Value.HSValue = sCheck Then
                                                                        sTemplate = Replace(sTemplate, "$$VSP:", v.Key, 1, -1, CompareMethod.Text)
                                                                        sTemplate = Replace(sTemplate, "$$STATUS:", v.Value.HSStatus, 1, -1, CompareMethod.Text)
                                                                        sTemplate = Replace(sTemplate, "$$CONTROL:", v.Value.HSControl, 1, -1, CompareMethod.Text)
                                                                        Exit For
                                                                    End If
                                                                Next
                                                            Else
                                                                ' A non-numeric value fills only $$STATUS: with the
                                                                ' raw text.
                                                                sTemplate = Replace(sTemplate, "$$STATUS:", arrValues(0))
                                                            End If
                                                        End If
                                                        If InStr(sTemplate, "$$LABEL:", CompareMethod.Text) > 0 Then
                                                            Dim sLabel As String
                                                            If IsNumeric(arrValues(0)) Then
                                                                ' The label comes from the value's status graphic
                                                                ' and falls back to its status control. A
                                                                ' non-numeric value is used as its own label.
                                                                sLabel = hs.GetStatusGraphicForValue(pair.Key, arrValues(0)).Label
                                                                If sLabel = "" Then
                                                                    sLabel = hs.GetStatusControlForValue(pair.Key, arrValues(0)).Label
                                                                End If
                                                            Else
                                                                sLabel = arrValues(0)
                                                            End If
                                                            sTemplate = Replace(sTemplate, "$$LABEL:", sLabel)
                                                        End If
                                                        If InStr(sTemplate, "$$VALUE:", CompareMethod.Text) > 0 Then
                                                            sTemplate = Replace(sTemplate, "$$VALUE:", arrValues(0))
                                                        End If
                                                        If InStr(sTemplate, "$$PREVIOUS:", CompareMethod.Text) > 0 Then
                                                            sTemplate = Replace(sTemplate, "$$PREVIOUS:", arrValues(1))
                                                        End If
                                                        If InStr(sTemplate, "$$PUBLISHED:", CompareMethod.Text) > 0 Then
                                                            sTemplate = Replace(sTemplate, "$$PUBLISHED:", .LastPublishedPayload)
                                                        End If
                                                        ' Runs a final expansion pass after all the $$
                                                        ' tokens have been substituted.
                                                        sTemplate = ExpandedPayload(sTemplate, mr, TemplateExceptions(.Template), 0, "")
                                                    Else
                                                        ' Without a template, the raw current value is the
                                                        ' whole payload.
                                                        sTemplate = arrValues(0)
                                                    End If
                                                    If s <> "" Then
                                                        ' Sign devices send their configured mr.Sign to the
                                                        ' expanded topic. bPublished stays False, so no
                                                        ' statistics or refresh entry is recorded for them.
                                                        If mr.StatusType = StatusTypes.Sign Then
                                                            ' this is a sign device that uses the control array
                                                            sTopic = SendToSign(mr.Broker, s, mr.Sign)
                                                        ElseIf sTemplate <> "" OrElse .Template = "" OrElse mr.Template.ToUpper = "$$VALUE:" Then
                                                            ' HTTP destinations go through SendURL and do not
                                                            ' set bPublished. LastPublishedPayload is still
                                                            ' updated for them, which feeds the next
                                                            ' $$PUBLISHED: expansion.
                                                            If IsHTTP(s) Then
                                                                SendURL(s, sTemplate)
                                                            Else
                                                                oMQTTClient(mr.Broker).Publish(s, sTemplate, .QOS, .Retain)
                                                                bPublished = True
                                                            End If
                                                            sTopic = s
                                                            .LastPublishedPayload = sTemplate
                                                        End If
                                                    End If
                                                Catch ex As Exception
                                                    hsWritelogEx(PLUGIN_DEBUG, "DoHsEvent MQTT Publish " & s & "=" & pair.Value, ex)
                                                End Try
                                                ' Statistics and the send-refresh queue record only
                                                ' payloads actually published over MQTT.
                                                If bPublished Then
                                                    StatPublish(sTopic, sTemplate, .History)
                                                    AddToSendRefreshQueue(New RefreshPair With {.Key = pair.Key.ToString, .LastDate = Now.ToString(DATETIMEFORMAT), .Payload = sTemplate})
                                                End If
                                            End If
                                        End If
                                    End With
                                End If
                                ' Recounting after every item means events added during processing
                                ' are drained in the same pass.
                                SyncLock oHSEventCollection.SyncRoot
                                    iCount = oHSEventCollection.Count
                                End SyncLock
                            Catch ex As Exception
                                ' An exception on one item discards every pending event, not only
                                ' the one that failed.
                                SyncLock oHSEventCollection.SyncRoot
                                    oHSEventCollection.Clear()
                                End SyncLock
                                iCount = 0
                            End Try
                        End While
                        ' Reached only after a clean drain. InvalidOperationException is swallowed
                        ' without setting this, so the loop simply retries.
                        bEventQueueEmpty = False
                    Catch ex As InvalidOperationException
                    Catch ex As Exception
                        hsWritelogEx(PLUGIN_NAME, "DoHSEvent Thread", ex)
                    End Try
                End While ' End of Inner while
                If gShutdown Then
                    Console.WriteLine("HSEvent Shutdown")
                    hsWritelog(PLUGIN_DEBUG, "HSEvent Shutdown")
                End If
            Catch ex As Exception
                hsWritelogEx(PLUGIN_NAME, "DoHSEvent", ex)
            End Try
            ' Blocks until the next signal. Events queued without a Set wait until a later signal.
            If Not gShutdown Then
                ' wait until something is in HSevent Collection
                oEventQueueWaiting.WaitOne()
            End If
        End While
    End Sub

    ''' <summary>
    ''' Types 1 to 4 register value change, string change, log and value set callbacks respectively,
    ''' and any other number is ignored. Each flag is set before the HomeSeer call, so every
    ''' callback type is requested at most once even if that call fails.
    ''' </summary>
    Public Sub RegisterEvents(ByVal iEventType As Integer)
        If iEventType = 1 Then
            ' value
            If Not bValueCallbackRegistered Then
                hsWritelog(PLUGIN_DEBUG, "RegisterEvents " & iEventType.ToString)
                bValueCallbackRegistered = True
                hs.RegisterEventCB(HomeSeer.PluginSdk.Constants.HSEvent.VALUE_CHANGE, PLUGIN_NAME)
            End If

        ElseIf iEventType = 2 Then
            ' string change event
            If Not bStringCallbackRegistered Then
                hsWritelog(PLUGIN_DEBUG, "RegisterEvents " & iEventType.ToString)
                bStringCallbackRegistered = True
                hs.RegisterEventCB(HomeSeer.PluginSdk.Constants.HSEvent.STRING_CHANGE, PLUGIN_NAME)
            End If
        ElseIf iEventType = 3 Then
            ' Log event
            If Not bLogCallbackRegistered Then
                hsWritelog(PLUGIN_DEBUG, "RegisterEvents " & iEventType.ToString)
                bLogCallbackRegistered = True
                hs.RegisterEventCB(HomeSeer.PluginSdk.Constants.HSEvent.LOG, PLUGIN_NAME)
            End If
        ElseIf iEventType = 4 Then
            If Not bSetCallbackRegistered Then
                hsWritelog(PLUGIN_DEBUG, "RegisterEvents " & iEventType.ToString)
                bSetCallbackRegistered = True
                hs.RegisterEventCB(HomeSeer.PluginSdk.Constants.HSEvent.VALUE_SET, PLUGIN_NAME)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Waits for gSegmentProtected to empty, then rebuilds the four device filter lists from the
    ''' devices that the current show settings want. Each wanted device contributes the path
    ''' Location/Location2/subtype description/name to BuildSegmentDictionary.
    ''' </summary>
    Public Sub BuildDeviceDictionary()
        Dim mr As MqttReport

        Dim objDevList As List(Of Integer) = hs.GetAllDeviceRefs
        Try
            Dim dTimeout As Date = DateAdd(DateInterval.Second, 20, Now)
            ' WaitOne returns when signalled or after one second, and the count is then checked
            ' again. After 20 seconds the protection set is cleared by force, so the rebuild is
            ' never blocked indefinitely.
            While gSegmentProtected.Count > 0
                SegmentDictionaryLock.WaitOne(1000, False)
                If Now > dTimeout Then
                    ' release the lock (shouldn't happen)
                    gSegmentProtected.Clear()
                    hsWritelog(PLUGIN_DEBUG, "BuildDeviceDictionary Segment Timeout")
                End If
            End While
            ' Indices 0 to 3 get fresh lists, so entries from an earlier build are dropped.
            For i As Integer = 0 To 3
                DeviceFilterDictionary(i) = New List(Of String)
            Next i
            Dim sID As String = ""
            Dim sName As String = ""
            Dim sType As String = ""
            Dim sLocation As String = ""
            ' Build List of devices to be tested, but only if transitions allowed
            ' Since a device can be associated with multiple topics, bWanted is
            ' to determine whether the device is desired.
            If Not objDevList Is Nothing Then
                For Each devRef As Integer In objDevList
                    If hs.DoesRefExist(devRef) Then
                        Dim bWanted As Boolean = False
                        ' Receive mappings are checked first, and a device that has them is never
                        ' judged by its send mapping. The device is wanted if any non-empty topic
                        ' qualifies: it must not be rejected unless gShowRejected is set, and it
                        ' needs either gShowMQTTSourced or both Accept and gShowOnlyAccepted.
                        If MQTTReceiveRefDictionary.ContainsKey(devRef) Then
                            Dim sArr() As String = MQTTReceiveRefDictionary(devRef)
                            For Each sTopic In sArr
                                If sTopic <> "" Then
                                    mr = MQTTReceiveDictionary(sTopic)
                                    bWanted = bWanted Or
                                        ((gShowRejected OrElse Not mr.Reject) AndAlso
                                        (gShowMQTTSourced OrElse (mr.Accept AndAlso gShowOnlyAccepted)))
                                End If
                            Next
                        ElseIf MQTTSendDictionary.ContainsKey(devRef) Then
                            mr = MQTTSendDictionary(devRef)
                            ' The send side applies the same rule but uses gShowHomeseerSourced in
                            ' place of gShowMQTTSourced.
                            bWanted = ((gShowRejected OrElse Not mr.Reject) AndAlso
                                    (gShowHomeseerSourced OrElse (mr.Accept AndAlso gShowOnlyAccepted)))
                        End If
                        If bWanted Then
                            ' For example, Location "Kitchen", Location2 "Main", subtype "Switch"
                            ' and name "Lamp" give the path "Kitchen/Main/Switch/Lamp".
                            Dim stbDevice As New Text.StringBuilder
                            stbDevice.Append(hs.GetPropertyByRef(devRef, EProperty.Location))
                            stbDevice.Append("/")
                            stbDevice.Append(hs.GetPropertyByRef(devRef, EProperty.Location2))
                            stbDevice.Append("/")
                            Dim ti As TypeInfo = CType(hs.GetPropertyByRef(devRef, EProperty.DeviceType), TypeInfo)
                            stbDevice.Append(ti.SubTypeDescription)
                            stbDevice.Append("/")
                            stbDevice.Append(hs.GetPropertyByRef(devRef, EProperty.Name))
                            BuildSegmentDictionary(stbDevice.ToString, DeviceFilterDictionary)
                            stbDevice = Nothing
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "BuildDeviceDictionary", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The send mapping's tag wins even when it is empty. Otherwise the result is the first
    ''' non-empty tag among the device's receive topics, or "" when there is none.
    ''' </summary>
    Public Function TagForRef(ByVal iRef As Integer) As String
        If MQTTSendDictionary.ContainsKey(iRef) Then
            Return MQTTSendDictionary(iRef).Tag
        Else
            If MQTTReceiveRefDictionary.ContainsKey(iRef) Then
                Dim sList As String() = MQTTReceiveRefDictionary(iRef)
                For Each s In sList
                    If s = "" Then Continue For
                    ' Every non-empty topic in the ref's list is looked up directly in
                    ' MQTTReceiveDictionary.
                    Dim o As Object = MQTTReceiveDictionary(s).Tag
                    If o <> "" Then Return CStr(o)
                Next
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' The format is read numerically with CDbl. For example, floor "Main", room "Kitchen", name
    ''' "Lamp" and ref 123 give "Main_Kitchen_Lamp" for format 0, "Main_Kitchen_Lamp_123" for 1,
    ''' "123" for 2 and "Lamp" for 3. Any other number inserts the parent name before the device
    ''' name.
    ''' </summary>
    Public Sub AddToInfluxFieldNameDictionary(ByVal iRef As Integer, ByVal sFloor As String, ByVal sRoom As String, sParentName As String, ByVal sName As String, sTag As String)
        Dim sFieldName As String
        If CDbl(gInfluxFieldFormat) = 0 Then ' floor_room_name
            sFieldName = sFloor & "_" & sRoom & "_" & sName
        ElseIf CDbl(gInfluxFieldFormat) = 1 Then ' floor_room_name_ref
            sFieldName = sFloor & "_" & sRoom & "_" & sName & "_" & iRef.ToString
        ElseIf CDbl(gInfluxFieldFormat) = 2 Then ' ref
            sFieldName = iRef.ToString
        ElseIf CDbl(gInfluxFieldFormat) = 3 Then ' name
            sFieldName = sName
        Else ' floor_room_parent_name
            sFieldName = sFloor & "_" & sRoom & "_" & sParentName & "_" & sName
        End If
        ' A non-empty tag is appended after a comma, for example "Lamp,t" for tag "t".
        If sTag <> "" Then
            sFieldName &= "," & sTag
        End If
        ' Removing the entry before adding it makes repeated calls overwrite the field name
        ' instead of throwing on a duplicate key.
        If InfluxFieldNameDictionary.ContainsKey(iRef) Then
            InfluxFieldNameDictionary.Remove(iRef)
        End If
        InfluxFieldNameDictionary.Add(iRef, sFieldName)
    End Sub
    ''' <summary>
    ''' Builds the name from live HomeSeer properties on each call rather than from
    ''' InfluxFieldNameDictionary. No tag is appended, and any format other than 1, 2 or 3 produces
    ''' floor_room_name without the parent.
    ''' </summary>
    Public Function InfluxField(ByVal iRef As Integer) As String
        If CDbl(gInfluxFieldFormat) = 2 Then
            Return iRef.ToString
        Else
            Dim sName As String = CStr(hs.GetPropertyByRef(iRef, EProperty.Name))
            If CDbl(gInfluxFieldFormat) = 3 Then
                ' The result is assigned to the function name and returned when End Function is
                ' reached.
                InfluxField = sName
            Else
                ' Location2 is used as the floor and Location as the room, the same order
                ' AddToInfluxFieldNameDictionary expects from its callers.
                Dim sFloor As String = CStr(hs.GetPropertyByRef(iRef, EProperty.Location2))
                Dim sRoom As String = CStr(hs.GetPropertyByRef(iRef, EProperty.Location))
                If CDbl(gInfluxFieldFormat) = 1 Then
                    Return sFloor & "_" & sRoom & "_" & sName & "_" & iRef.ToString
                Else
                    Return sFloor & "_" & sRoom & "_" & sName
                End If
            End If
        End If
    End Function

End Module
