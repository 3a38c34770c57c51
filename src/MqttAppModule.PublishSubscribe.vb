' Runs the plugin's background worker loops and its MQTT publish and subscribe plumbing. The
' receive, chart and postback loops each dequeue from a shared queue under that queue's SyncRoot
' and block on a wait handle once the queue is empty, so producers must enqueue and then signal
' the matching handle. The receive loop also keeps per-broker message counts and average
' processing times, and pushes the queue size and its high-water mark to status features. Outgoing
' messages go either through DefaultPublish's retry queue or, in ReportStatus, straight to a
' broker client, with StatPublish recording counters and history. MQTTSubscribe builds the topic
' list from triggers and the receive dictionary, normalised by CheckSubscribeTopic, while holding
' the receive-dictionary gate.
Imports System.Threading
Imports System.Web
Imports System.Data.SqlClient
Imports System.IO.Ports
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Web.HttpUtility
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports HomeSeer.PluginSdk.Devices

Partial Module MqttAppModule

    ''' <summary>
    ''' Single consumer loop for ReceiveQueue that runs until gShutdown. Count is read outside the
    ''' lock, but the dequeue itself happens under SyncRoot, and each pass handles at most one
    ''' message.
    ''' </summary>
    Public Sub MQTTReceiveThread()
        Dim uArgs As ReceiveQueueArgs = New ReceiveQueueArgs()
        Dim LastReceiveQueueCount As Integer = 0
        Dim iMaxReceiveQueueCount As Integer = 0
        Dim lElapsed As Long
        Dim iCounter As Integer = 0
        While Not gShutdown
            Try
                If ReceiveQueue.Count > 0 Then
                    SyncLock ReceiveQueue.SyncRoot
                        uArgs = CType(ReceiveQueue.Dequeue, ReceiveQueueArgs)
                    End SyncLock
                    ' ProcessReceivedMessage returns the time spent, which feeds the per-broker
                    ' running average below.
                    lElapsed = ProcessReceivedMessage(uArgs)
                    With uArgs
                        ' A broker index outside the statistics arrays is still processed but is
                        ' left out of the counts.
                        If .Broker < gTotalReceived.Length Then
                            gTotalReceived(.Broker) += 1
                            gTotalElapsed(.Broker) += lElapsed
                            If gTotalReceived(.Broker) > 0 Then
                                ' The average is total elapsed divided by total received. For
                                ' example, three messages taking 150 in total give 50.
                                gAverageReceiveMilliseconds(.Broker) = gTotalElapsed(.Broker) / gTotalReceived(.Broker)
                            Else
                                gAverageReceiveMilliseconds(.Broker) = 0
                            End If
                        End If
                    End With
                End If
                gReceiveQueueSize = ReceiveQueue.Count
                ' The status feature is only written when the size changes, so a steady queue does
                ' not trigger a feature update on every pass.
                If LastReceiveQueueCount <> gReceiveQueueSize Then
                    If gStatusRef(14) <> 0 Then hs.UpdateFeatureValueByRef(gStatusRef(14), gReceiveQueueSize)
                    LastReceiveQueueCount = gReceiveQueueSize
                    ' gMaxReceiveQueueSize is a high-water mark that only ever rises, and status
                    ' feature 15 is refreshed each time it does.
                    If gReceiveQueueSize > gMaxReceiveQueueSize Then
                        gMaxReceiveQueueSize = gReceiveQueueSize
                        If iMaxReceiveQueueCount <> gMaxReceiveQueueSize Then
                            iMaxReceiveQueueCount = gMaxReceiveQueueSize
                            If gStatusRef(15) > 0 Then hs.UpdateFeatureValueByRef(gStatusRef(15), gMaxReceiveQueueSize)
                        End If
                    End If
                End If
                If Not gShutdown Then
                    iCounter += 1
                    ' With the queue empty the burst counter restarts and the thread blocks until
                    ' a producer signals oReceiveQueueWaiting.
                    If gReceiveQueueSize = 0 Then
                        iCounter = 0
                        oReceiveQueueWaiting.WaitOne()
                    Else
                        ' Throttle: once more than gReceiveQueueDepth passes have run in a row and
                        ' the backlog is still above that depth, the thread sleeps for
                        ' gReceiveQueueInterval and starts counting again. With a depth of 50, a
                        ' pause happens after 51 passes only if more than 50 messages remain. A
                        ' backlog at or below the depth never pauses.
                        If iCounter > gReceiveQueueDepth Then
                            If gReceiveQueueSize > gReceiveQueueDepth Then
                                Thread.Sleep(gReceiveQueueInterval)
                                iCounter = 0
                            End If
                        Else
                        End If
                    End If
                End If

            Catch ex As Exception
                ' The message was already dequeued, so one that throws is dropped, and the loop
                ' carries on with the next.
                hsWritelogEx(PLUGIN_DEBUG, "MQTTReceiveThread", ex)
            End Try
        End While
        Console.WriteLine("MQTTReceive Shutdown")
        hsWritelog(PLUGIN_DEBUG, "MQTTReceive Shutdown")
    End Sub
    ''' <summary>
    ''' Consumer loop for ChartQueue that builds one chart per request and disposes the Charting
    ''' object through Using. The query string selects the CHART payload name when it holds that
    ''' key, and PAYLOAD otherwise.
    ''' </summary>
    Private Sub ChartThread()
        While Not gShutdown
            Try
                If ChartQueue.Count > 0 Then
                    Dim uArgs As ChartModulo
                    SyncLock ChartQueue.SyncRoot
                        uArgs = CType(ChartQueue.Dequeue, ChartModulo)
                    End SyncLock
                    Using oChart As New Charting(uArgs.Title, uArgs.Max1, uArgs.Max2, uArgs.Min1, uArgs.Min2, uArgs.LockAxis, uArgs.Modulo)
                        Dim sPayloadName = PAYLOAD
                        If uArgs.QueryString.ContainsKey(CHART) Then
                            sPayloadName = CHART
                        End If
                        oChart.BuildChart(uArgs.QueryString, uArgs.ThreadLock, sPayloadName, uArgs.ReturnType)
                    End Using
                End If
                ' The thread waits only when nothing is left, so a backlog is drained without
                ' blocking between items.
                If ChartQueue.Count = 0 Then
                    oChartQueueWaiting.WaitOne()
                End If
            Catch ex As Exception
                hsWritelogEx(PLUGIN_DEBUG, "ChartThread", ex)
            End Try
        End While
    End Sub
    ''' <summary>
    ''' Consumer loop for PostbackQueue. Each item either refreshes the association table or hands
    ''' its data to the page object's postback handler, depending on AssociationTable.
    ''' </summary>
    Private Sub PostbackThread()
        While Not gShutdown
            Try
                If PostbackQueue.Count > 0 Then
                    Dim uArgs As Postback
                    SyncLock PostbackQueue.SyncRoot
                        uArgs = CType(PostbackQueue.Dequeue, Postback)
                    End SyncLock
                    If uArgs.AssociationTable Then
                        uArgs.AspObject.AssocTableUpdate()
                    Else
                        uArgs.AspObject.postBackProcThread(uArgs.Data)
                    End If
                End If
                If PostbackQueue.Count = 0 Then
                    oPostbackQueueWaiting.WaitOne()
                End If
            Catch ex As Exception
                hsWritelogEx(PLUGIN_DEBUG, "PostbackThread", ex)
            End Try
        End While
    End Sub
    Private Sub RaiseConnectionEvent(bConnected As Boolean, iBroker As Integer)
        gMe.BrokerConnectionEvent(bConnected, iBroker)
    End Sub
    ''' <summary>
    ''' Each tick republishes every accepted entry in the send dictionary through ReportStatus.
    ''' </summary>
    Private Sub PeriodicStatusTimer_Elapsed(ByVal Sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles PeriodicStatusTimer.Elapsed
        ReportStatus()
    End Sub
    ''' <summary>
    ''' Clears motion state. For each listed topic found in the receive dictionary whose device
    ''' value is non-zero, the payload becomes "nomotion", the report is marked dirty and stamped,
    ''' and it is applied through SetDeviceValueString. Devices already at zero are left alone.
    ''' </summary>
    Private Sub RatdgoTimer_Elapsed(ByVal Sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles RatdgoTimer.Elapsed
        For Each sTopic In ratdgoMotionList
            Dim oReport As New MqttReport
            If MQTTReceiveDictionary.TryGetValue(sTopic, oReport) Then
                Dim dValue As Double = hs.GetPropertyByRef(oReport.Ref, EProperty.Value)
                If dValue <> 0 Then
                    oReport.Payload = "nomotion"
                    oReport.IsDirty = True
                    oReport.LastDate = Now
                    SetDeviceValueString(oReport)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Looks up the WAN address again, and only when it differs from the previous value restarts
    ''' the TCP-in listeners configured with a "$$WANIP:" prefix. The prefix test ignores case
    ''' because of ToUpper.
    ''' </summary>
    Private Sub WANTimer_Elapsed(ByVal Sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles WANTimer.Elapsed
        Dim sCurrentIP = gWANIP
        gWANIP = WANIP()
        If gWANIP <> sCurrentIP Then
            For Each oHttpListener In HttpURLDictionary
                Dim oHttpURL = oHttpListener.Value
                If oHttpURL.HttpProtocol = HTTP_TCPIN Then
                    If oHttpListener.Value.HttpIPRaw.ToUpper.StartsWith("$$WANIP:") Then
                        oHttpURL.StopExistingProtocol()
                        oHttpURL.CreateTCPListener(oHttpURL.HttpIP)
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Adds the message to MessageQueue and then tries every queued message once. Messages whose
    ''' broker client is missing or disconnected go back to the end of the queue.
    ''' </summary>
    Public Sub DefaultPublish(sTopic As String, sPayload As String, Optional iBroker As Integer = 0, Optional bRetain As Boolean = False)
        Try
            Dim uMsg As MQTTMessage
            ' With an empty topic nothing is queued, but the existing backlog is still retried.
            If sTopic <> "" Then
                uMsg = New MQTTMessage()
                With uMsg
                    .Topic = sTopic
                    .Payload = sPayload
                    .Broker = iBroker
                    .Retain = bRetain
                End With
                MessageQueue.Enqueue(uMsg)
            End If
            ' The count is taken before the loop so each message is tried exactly once per call,
            ' which stops the loop even when re-queued messages keep the queue non-empty. For
            ' example, [A to a down broker, B to an up broker] publishes B and leaves [A].
            Dim messageCount = MessageQueue.Count
            While (messageCount > 0)
                uMsg = MessageQueue.Dequeue()
                If oMQTTClient(uMsg.Broker) IsNot Nothing AndAlso oMQTTClient(uMsg.Broker).isConnected Then
                    oMQTTClient(uMsg.Broker).Publish(uMsg.Topic, uMsg.Payload, gDefaultQOS, uMsg.Retain)
                Else
                    MessageQueue.Enqueue(uMsg)
                End If
                messageCount -= 1
            End While
        Catch ex As Exception
            hsWritelogEx(PLUGIN_DEBUG, "DefaultPublish " & sTopic & " " & sPayload, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sends nothing itself. It records a publish that already happened by updating counters, the
    ''' last topic and payload, and their status features.
    ''' </summary>
    Public Sub StatPublish(sTopic As String, sPayload As String, bHistorySave As Boolean)
        hsWritelog(PLUGIN_DEBUG, "Publish " & sTopic & "=" & sPayload)
        gPublishCount += 1
        gPublishCountToday += 1
        gLastPublishTopic = sTopic
        gLastPublishPayload = sPayload
        If gStatusRef(1) > 0 Then hs.UpdateFeatureValueByRef(gStatusRef(1), gPublishCount)
        If gStatusRef(2) > 0 Then hs.UpdateFeatureValueByRef(gStatusRef(2), gPublishCountToday)
        If gStatusRef(7) > 0 Then hs.UpdateFeatureValueStringByRef(gStatusRef(7), sTopic)
        If gStatusRef(8) > 0 Then hs.UpdateFeatureValueStringByRef(gStatusRef(8), sPayload)
        If gDaysOfHistory > 0 Then
            ' History is saved only when days of history are kept and either every publish is
            ' retained or retained checked history is on and the caller flags this entry.
            If gRetainPublishHistory OrElse (gRetainCheckedHistory AndAlso bHistorySave) Then
                SaveHistory("1", sTopic, sPayload)
            End If
        End If
    End Sub
    Public Sub StartMQTT()
        Try
            hsWritelog(PLUGIN_DEBUG, "Spawning MQTT Threads")
            ThreadPool.QueueUserWorkItem(Sub() StartMQTTThread())
            ' The wait handle is created before the receive thread is queued, because that thread
            ' waits on it as soon as it sees an empty queue.
            oReceiveQueueWaiting = New AutoResetEvent(False)
            ThreadPool.QueueUserWorkItem(Sub() MQTTReceiveThread())
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "StartMQTT", ex)
        End Try
    End Sub
    Public Sub StartMQTTBroker()
        Try
            ' Any running internal broker is stopped first, so calling this again restarts the
            ' broker rather than starting a second one.
            If gMQTTInternalBroker IsNot Nothing Then
                gMQTTInternalBroker.Stop()
            End If
            hsWritelog(PLUGIN_DEBUG, "Spawning Internal MQTT Broker")
            ThreadPool.QueueUserWorkItem(Sub() StartMQTTTBrokerThread())
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "StartMQTTBroker", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the subscription for one broker. It first unsubscribes the topics in the
    ''' module-level arrTopic, then collects new topics by option: 0 subscribes to "#", 2 uses the
    ''' comma-separated template, and any other value builds a list from triggers and the receive
    ''' dictionary. It returns True only if the Subscribe call succeeds.
    ''' </summary>
    Public Function MQTTSubscribe(iBroker As Integer, iFrom As Integer) As Boolean
        If oMQTTClient Is Nothing Then Return False
        If oMQTTClient(iBroker) Is Nothing Then Return False
        Dim bSubscribed As Boolean = False
        Try
            Trigger1SourceList = gMe.Trigger1SourceList
            Trigger2SourceList = gMe.Trigger2SourceList
            ' gNoSubscribedReported limits these progress logs to the first call for each broker.
            If Not gNoSubscribedReported(iBroker) Then hsWritelog(PLUGIN_DEBUG, "MQTT Subscription Start for Broker " & (iBroker + 1).ToString & " " & gMQTTBroker(iBroker))
            If arrTopic IsNot Nothing Then
                If arrTopic(0) IsNot Nothing Then
                    ' No unsubscribe is sent when the previous list is empty or starts with the
                    ' "~" marker.
                    If arrTopic(0) <> "" AndAlso arrTopic(0) <> "~" Then
                        Try
                            hsWritelog(PLUGIN_DEBUG, "MQTT Subscription Unsubscribe from " & iFrom.ToString)
                            oMQTTClient(iBroker).UnSubscribe(arrTopic)
                        Catch ex As Exception
                            hsWritelogEx(PLUGIN_DEBUG, "MQTT Unsubscribe", ex)
                        End Try
                    End If
                End If
            End If
            If Not gNoSubscribedReported(iBroker) Then hsWritelog(PLUGIN_DEBUG, "MQTT Subscription Topics being selected for Broker " & (iBroker + 1).ToString)
            ' arrTopic and iqos are reset to one slot and grown one slot at a time with ReDim
            ' Preserve, so they stay parallel. iTopic holds the last filled index and stays at -1
            ' while nothing has been added.
            ReDim arrTopic(0)
            ReDim iqos(0)
            Dim iTopic As Integer = -1
            Dim sTopicList As New List(Of String)
            If gSubscribeOption(iBroker) = 0 Then
                arrTopic(0) = "#"
                iqos(0) = gDefaultQOS
                iTopic = 0
            ElseIf gSubscribeOption(iBroker) = 2 Then 'Template
                If gSubscriptionTemplate IsNot Nothing Then
                    Dim sArray As String() = gSubscriptionTemplate(iBroker).Split(",")
                    For i As Integer = 0 To sArray.Length - 1
                        ' Empty template entries, such as those left by a trailing comma, are
                        ' skipped.
                        If sArray(i) <> "" Then
                            If Not sTopicList.Contains(sArray(i)) Then
                                iTopic += 1
                                ReDim Preserve arrTopic(iTopic)
                                ReDim Preserve iqos(iTopic)
                                arrTopic(iTopic) = sArray(i)
                                iqos(iTopic) = gDefaultQOS
                            End If
                        End If
                    Next
                End If
            Else
                ' When the broker is the local address, the heartbeat topic is always subscribed
                ' first.
                If gMQTTBroker(iBroker) = "127.0.0.1" Then
                    If Not sTopicList.Contains(HEARTBEATTOPIC) Then
                        iTopic += 1
                        ReDim Preserve arrTopic(iTopic)
                        ReDim Preserve iqos(iTopic)
                        arrTopic(iTopic) = HEARTBEATTOPIC
                        iqos(iTopic) = gDefaultQOS
                        sTopicList.Add(HEARTBEATTOPIC)
                    End If
                End If
                If gEcoNetPassword <> "" AndAlso gEcoNetUsername <> "" Then
                    ' "EcoNet/#" goes only into the de-duplication list and never into arrTopic.
                    ' Any later candidate equal to it is therefore skipped.
                    sTopicList.Add("EcoNet/#")
                End If
                'Trigger1
                For Each aSource In Trigger1SourceList
                    Dim sTopic As String = CheckSubscribeTopic(aSource(0))
                    If sTopic <> "" AndAlso Not sTopicList.Contains(sTopic) Then
                        iTopic += 1
                        ReDim Preserve arrTopic(iTopic)
                        ReDim Preserve iqos(iTopic)
                        arrTopic(iTopic) = sTopic
                        iqos(iTopic) = gDefaultQOS
                        sTopicList.Add(sTopic)
                    End If
                Next
                'Trigger2
                For Each aSource In Trigger2SourceList
                    ' Trigger2 sources are strings, and only the part before the first ":" is used
                    ' as the topic.
                    Dim sTopic As String = CheckSubscribeTopic(aSource.Split(":")(0))
                    If sTopic <> "" AndAlso Not sTopicList.Contains(sTopic) Then
                        iTopic += 1
                        ReDim Preserve arrTopic(iTopic)
                        ReDim Preserve iqos(iTopic)
                        arrTopic(iTopic) = sTopic
                        iqos(iTopic) = gDefaultQOS
                        sTopicList.Add(sTopic)
                    End If
                Next
                ' Pushing the marker and resetting the gate holds the receive dictionary while it
                ' is enumerated. The inner Try ensures the pop and Set below still run if
                ' enumeration throws.
                gReceiveProtected.Push(-26)
                MQTTReceiveDictionaryLock.Reset()
                Try
                    For Each kvp In MQTTReceiveDictionary
                        Dim asTopic() As String
                        ' An entry is included when it is flagged Subscribe, or, under option 1,
                        ' when it is accepted, belongs to this broker and its source is not
                        ' EcoNet. Only the key text before ":" is used, so "a/b:x" becomes "a/b".
                        If kvp.Value.Subscribe OrElse (gSubscribeOption(iBroker) = 1 AndAlso kvp.Value.Accept AndAlso kvp.Value.Broker = iBroker AndAlso Not kvp.Value.Source.StartsWith("EcoNet/")) Then
                            asTopic = kvp.Key.Split(":")
                            asTopic(0) = CheckSubscribeTopic(asTopic(0))  'eg = !MyIrrigationValveSleep
                            If asTopic(0) <> "" AndAlso Not sTopicList.Contains(asTopic(0)) Then
                                iTopic += 1
                                ReDim Preserve arrTopic(iTopic)
                                ReDim Preserve iqos(iTopic)
                                arrTopic(iTopic) = asTopic(0)
                                iqos(iTopic) = gDefaultQOS
                                sTopicList.Add(asTopic(0))
                            End If
                        End If
                    Next
                Catch ex As Exception
                    hsWritelogEx(PLUGIN_DEBUG, "MQTTSubscribe Try ", ex)
                End Try
                gReceiveProtected2 = -26
                If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
                MQTTReceiveDictionaryLock.Set()
            End If
            If Not gNoSubscribedReported(iBroker) Then hsWritelog(PLUGIN_DEBUG, "MQTT Subscription Topics selected for Broker " & (iBroker + 1).ToString)
            ' Subscribe is called only if at least one topic was added and the first one is not
            ' empty. A failed Subscribe returns False before the reported flag is set, so the next
            ' attempt logs again.
            If iTopic >= 0 AndAlso arrTopic(0) <> "" Then
                Try
                    oMQTTClient(iBroker).Subscribe(arrTopic, iqos)
                Catch ex As Exception
                    hsWritelogEx(PLUGIN_DEBUG, "MQTT Subscribe", ex)
                    Return False
                End Try
                If Not gNoSubscribedReported(iBroker) Then
                    Dim sMsg As String = Join(arrTopic, "|")
                    hsWritelog(PLUGIN_DEBUG, "MQTTSubscribe List /  Option=" & gSubscribeOption(iBroker).ToString & " to ")
                    hsWritelog(PLUGIN_DEBUG, sMsg)
                    gNoSubscribedReported(iBroker) = True
                End If
                bSubscribed = True
            Else
                If Not gNoSubscribedReported(iBroker) Then hsWritelog(PLUGIN_DEBUG, "No MQTT Subscriptions have been defined and discovery is not enabled for Broker " & (iBroker + 1).ToString)
            End If
            ' The flag is set even when nothing was subscribed, which stops the "no subscriptions"
            ' message from repeating.
            gNoSubscribedReported(iBroker) = True
            Return bSubscribed
        Catch ex As Exception
            hsWritelogEx(PLUGIN_DEBUG, "MQTTSubscribe ", ex)
            Return bSubscribed
        End Try
    End Function
    ''' <summary>
    ''' Turns a source into the topic filter to subscribe to, or returns "" to leave it out. It
    ''' drops empty, "HS" and "MQTT" sources and every listed group prefix. Carrier, Hubspace and
    ''' Omnilogic topics collapse to a single wildcard each, so de-duplication leaves one
    ''' subscription per family.
    ''' </summary>
    Private Function CheckSubscribeTopic(sTopic As String) As String
        If sTopic <> "" AndAlso sTopic <> "HS" AndAlso sTopic <> "MQTT" AndAlso Not sTopic.StartsWith("sense/") _
             AndAlso Not sTopic.StartsWith(POWERVIEW_GROUP) AndAlso Not sTopic.StartsWith(NUHEAT_GROUP) _
             AndAlso Not sTopic.StartsWith(NEXIA_GROUP) AndAlso Not sTopic.StartsWith(ORBIT_GROUP) _
             AndAlso Not sTopic.StartsWith(TANKUTILITY_GROUP) AndAlso Not sTopic.StartsWith(ABODE_GROUP) _
             AndAlso Not sTopic.StartsWith(DAIKIN_GROUP) AndAlso Not sTopic.StartsWith(ECONET_GROUP) _
             AndAlso Not sTopic.StartsWith(BROADLINKX) AndAlso Not sTopic.StartsWith("URL") _
             AndAlso Not sTopic.StartsWith(AIRTOUCH_GROUP) AndAlso Not sTopic.StartsWith(VENSTAR_GROUP) _
             AndAlso Not sTopic.StartsWith(MIDEA_GROUP) _
            AndAlso Not sTopic.StartsWith(HUBSPACE_GROUP) _
            AndAlso Not sTopic.StartsWith(SWITCHBOT_GROUP) _
            AndAlso Not sTopic.StartsWith("Solcast") _
            AndAlso Not sTopic.StartsWith(HYDRAWISE_GROUP) Then
            If sTopic.StartsWith(SHELLIES) Then
                'Shelly temporary support to devices reporting on two MQTT Prefix.  I.E. shellies & shellies/announce
                'reformed to shellies/[modular name i.e. shelliespro4pm-08B61FA97794] & shellies/[modular name i.e. shelliespro4pm-08B61FA97794]/announce
                Dim asSplit() As String = sTopic.Split("/")
                ' The second path segment names the device. For "shellies/abc/announce", if
                ' ShellyGen2("abc") is true the result is "abc/#". Otherwise the topic is returned
                ' unchanged.
                Dim sSource = asSplit(1)
                If ShellyGen2(sSource) Then
                    Return sSource & "/#"
                End If
            ElseIf sTopic.StartsWith("Carrier/") Then
                Return "Carrier/#"
            ElseIf sTopic.StartsWith("Hubspace/") Then
                Return "Hubspace/#"
            ElseIf sTopic.StartsWith("Omnilogic/") Then
                Return "Omnilogic/#"
            End If
            Return sTopic
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Publishes each accepted send-dictionary entry whose broker has a client. The topic is
    ''' expanded, and the payload comes from the template or, when there is none, from the value of
    ''' the device whose ref is the key. An error in one entry is logged and the rest still publish.
    ''' The send gate is held as in MQTTSubscribe.
    ''' </summary>
    Public Sub ReportStatus()
        gSendProtected.Push(-8)
        MQTTSendDictionaryLock.Reset()
        Try
            Dim sTopic As String
            Dim sPayload As String = ""
            For Each staterMqtt In MQTTSendDictionary
                Dim iBroker = staterMqtt.Value.Broker
                If oMQTTClient(iBroker) IsNot Nothing Then
                    With staterMqtt.Value
                        If .Accept Then
                            sTopic = .Topic
                            Try
                                sTopic = ExpandedTopic(sTopic, staterMqtt.Value)
                                If .Template <> "" Then
                                    sPayload = ExpandedPayload(.Template, staterMqtt.Value, TemplateExceptions(.Template), 0, "")
                                Else
                                    sPayload = hs.GetPropertyByRef(staterMqtt.Key, EProperty.Value).ToString
                                End If
                                ' Entries whose expanded topic is empty are skipped and not
                                ' counted as publishes.
                                If sTopic <> "" Then
                                    oMQTTClient(iBroker).Publish(sTopic, sPayload, .QOS, .Retain)
                                    StatPublish(sTopic, sPayload, .History)
                                End If
                            Catch ex As Exception
                                hsWritelogEx(PLUGIN_DEBUG, "MQTT Publish " & .Topic & "=" & sPayload, ex)
                            End Try
                        End If
                    End With
                End If
            Next
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "ReportStatus", ex)
        End Try
        If gSendProtected.Count > 0 Then gSendProtected.Pop()
        MQTTSendDictionaryLock.Set()
    End Sub
    ''' <summary>
    ''' Returns the template with every "&lt;&lt;...&gt;&gt;" span and every "$$...:" token removed.
    ''' Each loop stops at the first opening marker that has no closing marker, leaving the rest of
    ''' the text as it is.
    ''' </summary>
    Public Function TemplateExceptions(sTemplate As String) As String
        If sTemplate = "" Then Return ""
        Dim iPosition As Integer
        Dim sMyTemplate As String = sTemplate
        Do
            iPosition = InStr(sMyTemplate, "<<")
            If iPosition = 0 Then Exit Do
            Dim iPositionEnd As Integer = InStr(iPosition + 2, sMyTemplate, ">>")
            If iPositionEnd = 0 Then Exit Do
            Dim sDeviceID As String = sMyTemplate.Substring(iPosition + 1, iPositionEnd - iPosition - 2)
            Dim iTest As Integer = InStr(iPosition, sDeviceID, "<<")
            If iTest > 0 Then
                iPosition = iTest
            End If
            ' The span from "<<" through ">>" is cut out. "A<<12>>B" gives p=2 and e=6, so the
            ' result is "A" plus "B", which is "AB".
            sMyTemplate = sMyTemplate.Substring(0, iPosition - 1) & sMyTemplate.Substring(iPositionEnd + 1)
        Loop
        Do
            iPosition = InStr(sMyTemplate, "$$")
            If iPosition = 0 Then Exit Do
            Dim iPositionEnd As Integer = InStr(iPosition + 2, sMyTemplate, ":")
            If iPositionEnd = 0 Then Exit Do
            If sMyTemplate.Length > iPositionEnd Then
                ' If "(" follows the first colon, the token runs to the next colon instead.
                ' "$$F:(a):z" therefore leaves only "z".
                If sMyTemplate.Substring(iPositionEnd, 1) = "(" Then
                    Dim iTest As Integer = InStr(iPositionEnd + 1, sMyTemplate, ":")
                    If iTest > 0 Then iPositionEnd = iTest
                End If
            End If
            ' The token is cut out including its colon. "x$$VAL:y" has its colon at 7 and becomes
            ' "xy".
            sMyTemplate = sMyTemplate.Substring(0, iPosition - 1) & sMyTemplate.Substring(iPositionEnd)
        Loop
        Return sMyTemplate
    End Function
End Module
