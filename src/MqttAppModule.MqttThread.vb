' Runs the plugin's endless background loop that keeps each configured MQTT broker connection up
' and does the periodic housekeeping around it. Each pass reconnects any broker flagged in
' gConnectToBroker whose client is missing or disconnected. It then handles day rollover and
' accumulator resets, discovery-restore countdowns, and a ten-second sleep that watches for
' shutdown. After that come subscriptions, statistics and status features, the internal broker
' heartbeat, sign image pushes, and expiry of old pages and LWT states. Broker state lives in
' module-level arrays indexed by broker number, kept the same length as oMQTTClient. An exception
' ends only the current pass, and the loop starts the next one.
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports MQTTnet
Imports MQTTnet.Formatter
Imports MQTTnet.Client

Partial Module MqttAppModule
    ''' <summary>
    ''' Blocks until gShutdown is seen during the sleep phase, so it must run on its own thread.
    ''' Apart from exceptions, each pass lasts at least ten seconds because of the ten one-second
    ''' sleeps.
    ''' </summary>
    Public Sub StartMQTTThread()
        ' Checkpoint label set as the pass progresses. It is never reset, so the outer catch logs
        ' the last checkpoint reached before the exception, which tells which section failed.
        Dim TagLine As String = "1"
        Dim bFault As Boolean = False
        ' Indexed by the byte returned from Connect. Only codes 0 to 5 ever index it, because
        ' values outside that range are filtered out before the lookup.
        Dim sConnackResp() As String = {"Accepted", "Refused, unacceptable protocol version", "Refused, identifier rejected",
        "Refused, server unavailable", "Refused, bad username/password", "Refused not authorized"}
        Dim i As Byte = 0
        ' Shared by all brokers for the life of the thread. The "Connection ..." debug line is
        ' therefore written at most five times in total, not five times per broker.
        Dim iBrokerConnectResponseCount As Integer = 0
        ' Sizing these to oMQTTClient keeps index z meaning the same broker in every array. ReDim
        ' without Preserve also discards whatever a previous run left in them.
        ReDim gConnectedToMQTTBroker(oMQTTClient.Length - 1)
        ReDim gConnectToBroker(oMQTTClient.Length - 1)
        ReDim bSubscribed(oMQTTClient.Length - 1)
        ' Cleared after the first logged exception, so the outer catch reports only one failure
        ' for the whole life of the thread.
        Dim bLogError As Boolean = True
        Dim sState As String
        For iBroker As Integer = 0 To oMQTTClient.Length - 1
            ' Every broker starts flagged, so the first pass tries to connect all of them.
            gConnectToBroker(iBroker) = True
            bSubscribed(iBroker) = False
            gConnectedToMQTTBroker(iBroker) = False
            If gDebugLog Then
                If oMQTTClient(iBroker) IsNot Nothing Then
                    ' isConnected is read only when a client object exists; otherwise "False" is
                    ' logged.
                    sState = oMQTTClient(iBroker).isConnected.ToString
                Else
                    sState = "False"
                End If
                hsWritelog(PLUGIN_DEBUG, "MQTT Thread Started with broker " & (iBroker + 1).ToString & " " & gMQTTBroker(iBroker) & ", Shutdown=" & gShutdown.ToString & ", Disconnect=" & gDisconnect.ToString &
                       ", Client=" & (oMQTTClient(iBroker) IsNot Nothing).ToString & ", Connected=" & sState & ", gValueCallback=" & gValueCallback.ToString)
            End If
        Next iBroker
        TagLine = "2"
        While True
            Try
                ' These checks run on every pass of the loop, not once. Value events are also
                ' registered when an Influx address is configured, even if gValueCallback is off.
                If gValueCallback OrElse gInfluxIP <> "" Then
                    RegisterEvents(1)
                End If
                If gStringCallback Then
                    RegisterEvents(2)
                End If
                If gLogCallback Then
                    RegisterEvents(3)
                End If
                If gSetCallback Then
                    RegisterEvents(4)
                End If
                ' The loop bound takes the smaller of gMQTTBroker and gConnectedToMQTTBroker, so z
                ' is valid in both. oMQTTClient, gConnectToBroker and the other per-broker arrays
                ' are indexed with the same z.
                TagLine = "3"
                ' Brokers added or removed while running are taken up once the per-broker arrays
                ' below follow oMQTTClient.
                For z As Integer = 0 To Math.Min(gMQTTBroker.Length, gConnectedToMQTTBroker.Length) - 1
                    TagLine = "4"
                    ' While globally disconnected, or for a blank broker entry, no connection is
                    ' attempted. The connected-state sync after this block still runs for that
                    ' broker.
                    If Not gDisconnect AndAlso gMQTTBroker.Length > z AndAlso gMQTTBroker(z) <> "" Then
                        ' The flag is cleared at the end of this iteration. A connection is
                        ' therefore attempted once per request rather than on every pass, unless
                        ' the attempt exits early through Continue For.
                        If gConnectToBroker(z) Then
                            TagLine = "5"
                            If oMQTTClient(z) Is Nothing OrElse Not oMQTTClient(z).isConnected Then
                                hsWritelog(PLUGIN_DEBUG, "Trying to start connection to MQTT Broker " & gMQTTBroker(z))
                                ' ConnectTime split on BREAK yields one status string per broker,
                                ' element z for broker z. Broker 0's text also has DISABLEICON
                                ' stripped before it is written.
                                Dim sConnectStatus() As String = Split(ConnectTime, BREAK)
                                If z = 0 Then
                                    If gStatusRef(0) > 0 Then
                                        hs.UpdateFeatureValueStringByRef(gStatusRef(0), Replace(sConnectStatus(0), DISABLEICON, ""))
                                        hs.UpdateFeatureValueByRef(gStatusRef(0), 0)
                                    End If
                                Else
                                    ' Status features for brokers after the first sit three apart
                                    ' after the statistics devices. With 10 statistics names,
                                    ' broker 2 uses gStatusRef(10 + 3) = gStatusRef(13).
                                    Dim iRef As Integer = gStatusRef(arrStatisticsDeviceName.Length + ((z - 1) * 3))
                                    If iRef > 0 Then
                                        hs.UpdateFeatureValueStringByRef(iRef, sConnectStatus(z))
                                        hs.UpdateFeatureValueByRef(iRef, 0)
                                    End If
                                End If
                                Dim blnCertInstalled As Boolean = False
                                Dim cert As X509Certificate2 = Nothing
                                Dim b As X509Certificate2 = Nothing
                                ' Starts from GetSSL's mapping of the setting. It is replaced by
                                ' the raw setting value only if the certificate block below
                                ' completes.
                                Dim eSslProtocols As SslProtocols = CType(GetSSL(gMQTTBrokerSSL(z)), SslProtocols)
                                Dim MQTTVersion As MqttProtocolVersion
                                ' A protocol setting of 1 selects MQTT 5.0. Any other value
                                ' selects 3.1.1.
                                If gMQTTBrokerProtocol(z) = 1 Then
                                    MQTTVersion = MqttProtocolVersion.V500
                                Else
                                    MQTTVersion = MqttProtocolVersion.V311
                                End If
                                TagLine = "6"
                                ' A nonzero SSL setting loads the CA certificate and then the
                                ' client certificate, and Stage records which one was being loaded
                                ' for the log. On failure blnCertInstalled stays False, but any
                                ' certificate already loaded is still passed to ClientSetup.
                                If gMQTTBrokerSSL(z) <> 0 Then
                                    Dim Stage As String = "CaCert"
                                    Try
                                        hsWritelog(PLUGIN_DEBUG, "Installing CA Cert - " & gMQTTBrokerCaCert(z))
                                        If gMQTTBrokerCaCert(z) <> "" Then
                                            ' The single-argument X509Certificate2 constructor
                                            ' loads the certificate from the file path held in the
                                            ' setting.
                                            cert = New X509Certificate2(gMQTTBrokerCaCert(z))
                                            Dim Results As String = cert.ToString(True)
                                            hsWritelog(PLUGIN_DEBUG, "CACert Results(" & z.ToString & ") = " & Results)
                                        End If
                                        Stage = "Client Cert"
                                        If gMQTTBrokerClientCert(z) <> "" Then
                                            hsWritelog(PLUGIN_DEBUG, "Client Cert - " & gMQTTBrokerClientCert(z))
                                            ' The two-argument form opens a password-protected
                                            ' certificate file, as used for a client certificate
                                            ' with its private key.
                                            b = New X509Certificate2(gMQTTBrokerClientCert(z), gMQTTBrokerClientCertPW(z))
                                            Dim Results As String = b.ToString(True)
                                            hsWritelog(PLUGIN_DEBUG, "Client Cert Results (" & z.ToString & ") = " & Results)
                                        End If
                                        eSslProtocols = CType(gMQTTBrokerSSL(z), SslProtocols)
                                        blnCertInstalled = True
                                    Catch ex As Exception
                                        hsWritelogEx(PLUGIN_DEBUG, Stage & " issue ", ex)
                                    End Try
                                End If
                                hsWritelog(PLUGIN_DEBUG, "Calling MQTTclient for Broker " & (z + 1).ToString)
                                TagLine = "7"
                                Try
                                    ' ValidateBrokerCertificate is handed to the client as the
                                    ' callback for checking the broker's certificate. If
                                    ' construction throws, Continue For skips the end-of-iteration
                                    ' code, so gConnectToBroker(z) stays True and the broker is
                                    ' tried again next pass.
                                    oMQTTClient(z) = New ClientSetup(gMQTTBroker(z), gMQTTBrokerPort(z), blnCertInstalled, cert, b, eSslProtocols, MQTTVersion, AddressOf ValidateBrokerCertificate)
                                Catch ex As Exception
                                    Dim sInner As String
                                    If ex.InnerException Is Nothing Then
                                        sInner = ""
                                    Else
                                        sInner = ":" & ex.InnerException.Message
                                    End If
                                    hsWritelog(PLUGIN_NAME, "StartMQTT Client attempt Failed to Broker" & gMQTTBroker(z) & " " & ex.Message & sInner)
                                    oMQTTClient(z) = Nothing
                                    gConnectedToMQTTBroker(z) = False
                                    Continue For
                                End Try
                                TagLine = "8"
                                ' A freshly created client has no subscriptions. The later loop
                                ' subscribes it once it reports connected.
                                bSubscribed(z) = False
                                hsWritelog(PLUGIN_DEBUG, "MQTT Thread Client Created for Broker " & (z + 1).ToString)
                                ' Brokers 0 to 5 each get their own pair of handlers. Any index
                                ' above 5 falls into the Else branch and shares broker 0's
                                ' handlers.
                                If z = 5 Then
                                    AddHandler oMQTTClient(z).MqttMsgPublishReceived, AddressOf client_MqttMsgPublishReceived5
                                    AddHandler oMQTTClient(z).MqttBrokerConnected, AddressOf client_MqttBrokerConnected5
                                ElseIf z = 4 Then
                                    AddHandler oMQTTClient(z).MqttMsgPublishReceived, AddressOf client_MqttMsgPublishReceived4
                                    AddHandler oMQTTClient(z).MqttBrokerConnected, AddressOf client_MqttBrokerConnected4
                                ElseIf z = 3 Then
                                    AddHandler oMQTTClient(z).MqttMsgPublishReceived, AddressOf client_MqttMsgPublishReceived3
                                    AddHandler oMQTTClient(z).MqttBrokerConnected, AddressOf client_MqttBrokerConnected3
                                ElseIf z = 2 Then
                                    AddHandler oMQTTClient(z).MqttMsgPublishReceived, AddressOf client_MqttMsgPublishReceived2
                                    AddHandler oMQTTClient(z).MqttBrokerConnected, AddressOf client_MqttBrokerConnected2
                                ElseIf z = 1 Then
                                    AddHandler oMQTTClient(z).MqttMsgPublishReceived, AddressOf client_MqttMsgPublishReceived1
                                    AddHandler oMQTTClient(z).MqttBrokerConnected, AddressOf client_MqttBrokerConnected1
                                Else
                                    AddHandler oMQTTClient(z).MqttMsgPublishReceived, AddressOf client_MqttMsgPublishReceived
                                    AddHandler oMQTTClient(z).MqttBrokerConnected, AddressOf client_MqttBrokerConnected
                                End If
                                TagLine = "9"
                                Dim sMqttName As String = gMQTTClientID(z)
                                hsWritelog(PLUGIN_DEBUG, "MQTT Thread Client ID=" & sMqttName)
                                TagLine = TEN
                                Try
                                    hsWritelog(PLUGIN_DEBUG, "Pre-connect oMQTTClient(" & z.ToString & ") is Nothing=" & (oMQTTClient(z) Is Nothing).ToString)
                                    TagLine = "10.0"
                                    Dim sUsername As String
                                    Dim sPassword As String
                                    ' Only Nothing falls back to broker 0's credentials. An empty
                                    ' string is used as it is.
                                    If gMQTTBrokerUsername(z) Is Nothing Then
                                        sUsername = gMQTTBrokerUsername(0)
                                    Else
                                        sUsername = gMQTTBrokerUsername(z)
                                    End If
                                    If gMQTTBrokerPassword(z) Is Nothing Then
                                        sPassword = gMQTTBrokerPassword(0)
                                    Else
                                        sPassword = gMQTTBrokerPassword(z)
                                    End If
                                    ' Reset so a code left over from the previous broker is never
                                    ' logged or looked up. If Connect throws, i stays 0.
                                    i = 0
                                    ' Passes the client ID, credentials, default retain and QoS,
                                    ' and this broker's LWT topic with the payload "Offline".
                                    i = oMQTTClient(z).Connect(sMqttName, sUsername, sPassword, gDefaultRetain, gDefaultQOS,
                                                             True, gLWTTopic(z), "Offline", True, 60)   '60 is hard-coded keepalive time - not yet in use
                                    TagLine = "10.0.1"
                                    hsWritelog(PLUGIN_DEBUG, "MQTT Thread Broker " & (z + 1).ToString & " " & gMQTTBroker(z) & " Connect Response=" & i.ToString)
                                    ' Runs after any Connect that returns without throwing,
                                    ' whatever code it returned, so every TCP relay reports True
                                    ' even for a refusal.
                                    For Each relay As TCPRelay In TCPRelayDictionary.Values()
                                        relay.ReportStatus(True)
                                    Next
                                Catch ex As Exception
                                    ' bFault is set only here. Because this catch also sets
                                    ' oMQTTClient(z) to Nothing, the fault block below skips
                                    ' Disconnect and only clears the connected flag.
                                    bFault = True
                                    TagLine = "10.5"
                                    If gDebugLog Then
                                        Dim sBroker1 As String
                                        If gMQTTBroker(z) IsNot Nothing Then
                                            TagLine = "10.5"
                                            sBroker1 = gMQTTBroker(z).ToString
                                        Else
                                            sBroker1 = "Null"
                                        End If
                                        Dim sInner As String
                                        If ex.InnerException Is Nothing Then
                                            sInner = ""
                                        Else
                                            sInner = ":" & ex.InnerException.Message
                                        End If
                                        hsWritelog(PLUGIN_DEBUG, "StartMQTT Connection attempt to Broker " & (z + 1).ToString & " " & sBroker1 & " " & ex.Message & sInner)
                                    End If
                                    TagLine = "10.7"
                                    oMQTTClient(z) = Nothing
                                End Try
                                TagLine = "11"
                                If bFault Then
                                    bFault = False
                                    Try
                                        ' Logs the connect code, which is 0 when Connect threw,
                                        ' then tears the client down in two independent try blocks
                                        ' so a failed Disconnect still lets the flag reset.
                                        hsWritelog(PLUGIN_DEBUG, "Broker Connect Response:" & i.ToString)
                                        If oMQTTClient(z) IsNot Nothing Then
                                            oMQTTClient(z).Disconnect()
                                        End If
                                    Catch ex As Exception
                                        hsWritelogEx(PLUGIN_DEBUG, "Disconnecting Broker " & gMQTTBroker(z), ex)
                                    End Try
                                    Try
                                        gConnectedToMQTTBroker(z) = False
                                        If oMQTTClient(z) IsNot Nothing Then
                                            oMQTTClient(z) = Nothing
                                        End If
                                    Catch ex As Exception
                                        hsWritelogEx(PLUGIN_DEBUG, "Cleaning MQTTClient for " & gMQTTBroker(z), ex)
                                    End Try
                                End If
                                ' Return codes 0 to 5 are the MQTT connect acknowledgement codes,
                                ' with 0 meaning accepted. Anything else is logged here as a
                                ' failed attempt.
                                If i < 0 OrElse i > 5 Then
                                    hsWritelog(PLUGIN_DEBUG, "StartMQTT Connection attempt2 Failed to Broker " & (z + 1).ToString & " " & gMQTTBroker(z) & ". BrokerResponse:" & i.ToString)
                                End If
                                TagLine = "12"
                                If oMQTTClient(z) IsNot Nothing Then
                                    ' The empty branch keeps out-of-range codes away from
                                    ' sConnackResp. For example, a code of 7 would index past its
                                    ' six entries.
                                    If (i < 0 OrElse i > 5) Then
                                    Else
                                        If iBrokerConnectResponseCount < 5 Then
                                            iBrokerConnectResponseCount = iBrokerConnectResponseCount + 1
                                            hsWritelog(PLUGIN_DEBUG, "MQTT Broker " & (z + 1).ToString & " Connection " & sConnackResp(CInt(i)) & ", Connected=" & oMQTTClient(z).isConnected.ToString & " to broker " & gMQTTBroker(z))
                                        End If
                                    End If
                                    TagLine = "13"
                                Else
                                    oMQTTClient(z) = Nothing
                                    gConnectedToMQTTBroker(z) = False
                                End If
                            End If
                        End If
                    End If
                    ' Runs for every broker, blank or skipped ones included, copying the client's
                    ' live state into gConnectedToMQTTBroker that the later status loop relies on.
                    If oMQTTClient(z) IsNot Nothing Then
                        gConnectedToMQTTBroker(z) = oMQTTClient(z).isConnected
                    Else
                        gConnectedToMQTTBroker(z) = False
                    End If
                    ' Clearing the flag limits connection attempts to one per request; see the
                    ' check at the top of this loop.
                    gConnectToBroker(z) = False
                Next
                TagLine = "18"
                ' Runs on the first pass in the 03:00 hour of each day-of-month. The backup goes
                ' to the thread pool so copying files does not hold up this loop.
                If iLastMonitorDay <> Now.Day AndAlso Now.Hour = 3 Then
                    iLastMonitorDay = Now.Day
                    MonitorAssociationTableSize()
                    If gBackupDatabase <> "" Then
                        ThreadPool.QueueUserWorkItem(Sub() BackupFiles)
                    End If
                End If
                ' The day-of-month differs from the last pass only on the first pass after
                ' midnight; for example, gLastDay 14 and Now.Day 15 triggers the end-of-day block
                ' once. gLastDay is updated on every pass after it.
                If gLastDay <> Now.Day Then ' my end of day
                    Dim sAccumName As String
                    Dim oReport As MqttReport
                    gInfluxErrorCount = 0
                    gReceiveMessageCountToday = 0
                    gPublishCountToday = 0
                    gReceiveAcceptedCountToday = 0
                    ' Status features 2, 4 and 6 are zeroed together with the daily counters
                    ' above.
                    If gStatusRef(2) > 0 Then
                        hs.UpdateFeatureValueByRef(gStatusRef(2), 0)
                    End If
                    If gStatusRef(4) > 0 Then
                        hs.UpdateFeatureValueByRef(gStatusRef(4), 0)
                    End If
                    If gStatusRef(6) > 0 Then
                        hs.UpdateFeatureValueByRef(gStatusRef(6), 0)
                    End If
                    TagLine = "19"
                    For Each oHttpURL As HttpURL In HttpURLDictionary.Values
                        oHttpURL.Daily()
                    Next
                    ' With gDaysOfHistory = 30, the cutoff is 30 days before now. History and
                    ' references older than that are pruned.
                    Database.PruneHistory(DateAdd("d", -gDaysOfHistory, Now))
                    hsCommon.DeleteOldCharts()
                    Database.PruneRef(DateAdd("d", -gDaysOfHistory, Now))
                    ' The trace file is closed at day end, and gTraceFileOpened is cleared so it
                    ' is treated as closed afterwards.
                    WritelogFile.StopTrace()
                    gTraceFileOpened = False
                    ' Each entry is a receive-dictionary key. Keys not found are skipped, and
                    ' TryGetValue replaces the newly created report on success.
                    For Each sReset As String In AccumResetList
                        oReport = New MqttReport
                        If MQTTReceiveDictionary.TryGetValue(sReset, oReport) Then
                            Dim TF As Transform = oReport.Transform
                            Dim iDevice As Integer = TF.AccumDevice
                            ' An AccumDevice of -1 means the topic has no accumulator device, so
                            ' nothing is reset.
                            If iDevice <> -1 Then
                                ' Reset mode 2 records the device's current value as AccumMidnight
                                ' and saves the transform before the accumulator device is zeroed.
                                ' Other modes only zero the device and the "-Accum" companion
                                ' report.
                                If TF.AccumReset = 2 Then
                                    Dim dOffset As Double = CDbl(hs.GetPropertyByRef(oReport.Ref, HomeSeer.PluginSdk.Devices.EProperty.Value))
                                    TF.AccumMidnight = dOffset
                                    Database.SaveTransform(sReset, TF)
                                    oReport.Transform = TF
                                    Database.SaveTransform(sReset, TF)
                                End If
                                hs.UpdateFeatureValueByRef(iDevice, 0)
                                sAccumName = sReset & "-Accum"
                                If MQTTReceiveDictionary.ContainsKey(sAccumName) Then
                                    Dim oReport2 As MqttReport = MQTTReceiveDictionary(sAccumName)
                                    oReport2.Payload = "0"
                                    Database.SaveReceive(oReport2)
                                End If
                            End If
                        End If
                    Next
                End If
                TagLine = "20"
                gLastDay = Now.Day
                ' gWarningTime is incremented before PluginFunction, so the check runs only once
                ' even if that call throws. On success the value jumps to 11 and the warning is
                ' logged.
                If gShelly AndAlso gWarningTime < 1 Then
                    Try
                        gWarningTime = gWarningTime + 1
                        Dim sPlugin1 As String = hs.PluginFunction(IFACE_NAME, "Name", New Object() {""})
                        gWarningTime = 11
                        hsWritelog(PLUGIN_NAME, "Warning... branelorMQTT is also running.  branelorShelly should not normally also be running as all functionality is available in branelorMQTT.")
                    Catch
                    End Try
                End If
                ' Broker 0 writes the key NODISCOVERY & "", broker 1 writes NODISCOVERY & "1", and
                ' so on: the keys InitSettings reads.
                Dim sDiscovery As String = ""
                ' Each countdown drops by one per pass of this loop. At zero the previous
                ' subscribe option is restored, the pair "current,previous" is saved in quotes to
                ' the INI file, and the broker is resubscribed with mode 1.
                For z As Integer = 0 To oMQTTClient.Length - 1
                    If gDiscoveryRestoreMinutes(z) > 0 Then
                        gDiscoveryRestoreMinutes(z) -= 1
                        If gDiscoveryRestoreMinutes(z) <= 0 Then
                            gSubscribeOption(z) = gPreviousSubscribeOption(z)
                            hs.SaveINISetting("General", NODISCOVERY & sDiscovery, """" & gSubscribeOption(z).ToString & "," & gPreviousSubscribeOption(z).ToString &
                                            """", MQTT_INI_FILE)
                            MQTTSubscribe(z, 1)
                        End If
                    End If
                    ' Assigned after use, so iteration z reads the suffix from iteration z-1. For
                    ' example, z = 2 writes the key NODISCOVERY & "2".
                    sDiscovery = (z + 1).ToString
                Next
                ' Ten one-second sleeps instead of one ten-second sleep mean a shutdown is noticed
                ' within about a second.
                For sleepInc As Integer = 0 To 9
                    Thread.Sleep(1000)
                    If gShutdown Then
                        ' On shutdown every broker's status feature is set to its disconnected
                        ' text, using the same ref layout as the connect code. Exit While then
                        ' ends the method.
                        Dim sMqttStatePart() As String = Split(ConnectTime, BREAK)
                        If gStatusRef(0) > 0 Then
                            hs.UpdateFeatureValueStringByRef(gStatusRef(0), Replace(sMqttStatePart(0), DISABLEICON, ""))
                            hs.UpdateFeatureValueByRef(gStatusRef(0), 0)
                        End If
                        If oMQTTClient.Length > 1 Then
                            For iIndex As Integer = 0 To oMQTTClient.Length - 2
                                Dim iRef As Integer = gStatusRef(arrStatisticsDeviceName.Length + (iIndex * 3))
                                If iRef > 0 Then
                                    hs.UpdateFeatureValueStringByRef(iRef, sMqttStatePart(iIndex + 1))
                                    hs.UpdateFeatureValueByRef(iRef, 0)
                                End If
                            Next
                        End If
                        Console.WriteLine("MQTT Shutdown")
                        hsWritelog(PLUGIN_DEBUG, "MQTT Shutdown")
                        Exit While
                    End If
                Next
                ' oMQTTClient can change length between passes. The per-broker arrays are grown or
                ' shrunk to match, and then every broker, not just new ones, is flagged to
                ' reconnect and resubscribe.
                If gConnectedToMQTTBroker.Length <> oMQTTClient.Length Then
                    Dim iTempExisting As Integer = gConnectedToMQTTBroker.Length
                    ReDim Preserve gConnectedToMQTTBroker(oMQTTClient.Length - 1)
                    ReDim Preserve gConnectToBroker(oMQTTClient.Length - 1)
                    ReDim Preserve bSubscribed(oMQTTClient.Length - 1)
                    For z As Integer = 0 To oMQTTClient.Length - 1
                        gConnectToBroker(z) = True
                        bSubscribed(z) = False
                        gConnectedToMQTTBroker(z) = False
                    Next
                End If
                TagLine = "21"
                ' DefaultPublish is called with empty arguments only while MessageQueue has
                ' entries.
                If MessageQueue.Count > 0 Then
                    DefaultPublish("", "", 0, False)
                End If
                For x As Integer = 0 To oMQTTClient.Length - 1
                    ' Subscribes once per connected client. MQTTSubscribe's result is stored, so a
                    ' False result is retried on the next pass.
                    If oMQTTClient(x) IsNot Nothing AndAlso oMQTTClient(x).isConnected AndAlso Not bSubscribed(x) Then
                        bSubscribed(x) = MQTTSubscribe(x, 2)
                    End If
                    ' Average interval in milliseconds is elapsed seconds since gStartTime times
                    ' 1000, divided by messages minus one. For example, 600 s and 61 messages
                    ' gives 600000 / 60 = 10000 ms. Fewer than two messages gives 0.
                    If gTotalMessagesReceived(x) > 1 Then
                        Dim lDifference As Long = DateDiff(DateInterval.Second, gStartTime(x), Now)
                        gAverageReceiveInterval(x) = (lDifference * 1000) / (gTotalMessagesReceived(x) - 1)
                    Else
                        gAverageReceiveInterval(x) = 0
                    End If
                    ' Statistics and the drop check run only for brokers currently marked
                    ' connected. The flag is cleared when a drop is found, so
                    ' RaiseConnectionEvent(False, x) fires once per drop.
                    If gConnectedToMQTTBroker(x) Then
                        If x = 0 Then
                            If gStatusRef(16) > 0 Then
                                hs.UpdateFeatureValueByRef(gStatusRef(16), gAverageReceiveMilliseconds(x))
                            End If
                            If gStatusRef(17) > 0 Then
                                hs.UpdateFeatureValueByRef(gStatusRef(17), gAverageReceiveInterval(x))
                            End If
                        Else
                            ' Brokers after the first use their statistics features offset by ((x
                            ' - 1) * 3) + 4 from broker 0's features 16 and 17. For example, x = 2
                            ' uses 23 and 24.
                            Dim index As Integer = ((x - 1) * 3) + 4
                            If gStatusRef(16 + index) > 0 Then
                                hs.UpdateFeatureValueByRef(gStatusRef(16 + index), gAverageReceiveMilliseconds(x))
                            End If
                            If gStatusRef(17 + index) > 0 Then
                                hs.UpdateFeatureValueByRef(gStatusRef(17 + index), gAverageReceiveInterval(x))
                            End If
                        End If

                        'check connection
                        If oMQTTClient(x) Is Nothing OrElse Not oMQTTClient(x).isConnected Then
                            Dim sConnectStatus() As String = Split(ConnectTime, BREAK)
                            If x = 0 Then
                                If gStatusRef(0) > 0 Then
                                    hs.UpdateFeatureValueStringByRef(gStatusRef(0), Replace(sConnectStatus(0), DISABLEICON, ""))
                                    hs.UpdateFeatureValueByRef(gStatusRef(0), 0)
                                End If
                            Else
                                Dim iRef As Integer = gStatusRef(arrStatisticsDeviceName.Length + ((x - 1) * 3))
                                If iRef > 0 Then
                                    hs.UpdateFeatureValueStringByRef(iRef, sConnectStatus(x))
                                    hs.UpdateFeatureValueByRef(iRef, 0)
                                End If
                            End If
                            RaiseConnectionEvent(False, x)
                            gConnectedToMQTTBroker(x) = False
                        End If
                    End If
                Next
                TagLine = "22"

                UpdateStatisticsTopics()

                ' Cycles through 0 to 5, so the block below runs every sixth pass, about once a
                ' minute at ten seconds per pass.
                iHeartbeat = (iHeartbeat + 1) Mod 6

                If iHeartbeat = 0 Then
                    If oEcoNet IsNot Nothing Then
                        oEcoNet.MonitorEcoNet()
                    End If
                    bLimitReceiveQueue = True
                    If gOrbitDisconnect = False AndAlso gOrbitPassword <> "" AndAlso gOrbitUsername <> "" Then
                        'update time since last message on device
                        For Each iRef As Integer In gOrbitLastReceivedDictionary.Keys
                            ' Writes, for each tracked device, the whole minutes since its last
                            ' Orbit message as the device value.
                            Dim iMinutes As Double = DateDiff(DateInterval.Minute, CDate(gOrbitLastReceivedDictionary(iRef)), Now)
                            hs.UpdateFeatureValueByRef(iRef, iMinutes)
                        Next

                    End If

                End If

                If gAbodeDisconnect = False AndAlso gAbodePassword <> "" AndAlso gAbodeUsername <> "" Then
                    ' Checked when more than 600 seconds have passed since gAbodeHeartbeatDate. A
                    ' connection value of 0 sets it to 1 and rebuilds the Abode object. A value of
                    ' 1 moves it to 2.
                    If DateDiff(DateInterval.Second, gAbodeHeartbeatDate, Now) > 10 * 60 Then
                        gAbodeHeartbeatDate = Now
                        Dim oReport As New MqttReport
                        If MQTTReceiveDictionary.TryGetValue("Abode/Panel:Connection", oReport) Then
                            Dim dValue As Double = CDbl(hs.GetPropertyByRef(oReport.Ref, HomeSeer.PluginSdk.Devices.EProperty.Value))
                            If dValue = 0 Then
                                hs.UpdateFeatureValueByRef(oReport.Ref, 1)
                                hsWritelog(PLUGIN_DEBUG, "Restarting Abode Connection Last Pong " & gAbodeHeartbeatDate.ToString)
                                Console.WriteLine("Restarting Abode Connection Last Pong " & gAbodeHeartbeatDate.ToString)
                                If oAbode IsNot Nothing Then
                                    oAbode.Shutdown()
                                    oAbode = Nothing
                                End If
                                oAbode = New Abode()
                            ElseIf dValue = 1 Then
                                hs.UpdateFeatureValueByRef(oReport.Ref, 2)
                            End If
                        End If
                    End If
                End If

                ' Runs when gRestartBroker is nonzero. While globally disconnected, dLastHeartBeat
                ' is kept current, so no restart happens in that state.
                If Int(gRestartBroker) Then
                    If iHeartbeat = 0 Then
                        If gDisconnect Then
                            dLastHeartBeat = Now
                        End If
                        ' After more than three minutes without a heartbeat, the first time moves
                        ' the state to Restart. In either case the running broker instance is
                        ' stopped. With no instance, the broker is started if its thread is idle,
                        ' and broker 0 is marked dropped and flagged to reconnect.
                        If DateDiff(DateInterval.Minute, dLastHeartBeat, Now) > 3 Then
                            If gRestartBroker = BrokerStates.Restart Then
                                Try
                                    Console.WriteLine("Abort Broker Thread")
                                    hsWritelog(PLUGIN_DEBUG, "Abort Broker Thread")
                                Catch ex As Exception
                                    Console.WriteLine("Stop Exception " & ex.Message)
                                    hsWritelogEx(PLUGIN_DEBUG, "Stop Exception", ex)
                                End Try
                            Else
                                gRestartBroker = BrokerStates.Restart
                            End If
                            Try
                                If gMQTTInternalBroker IsNot Nothing Then
                                    gMQTTInternalBroker.Stop()
                                Else
                                    Console.WriteLine("Restart Broker")
                                    If Not gInternalBrokerThreadActive Then
                                        StartMQTTBroker()
                                        hsWritelog(PLUGIN_DEBUG, "Internal MQTT Broker restarted.  Last heartbeat received at " & dLastHeartBeat.ToString)
                                    End If
                                    RaiseConnectionEvent(False, 0)
                                    gConnectedToMQTTBroker(0) = False
                                    gConnectToBroker(0) = True
                                End If
                            Catch ex As Exception
                                hsWritelogEx(PLUGIN_NAME, "Trying to restart internal broker ", ex)
                            End Try

                        End If
                    End If

                    ' Published directly to the internal broker's client on every pass, not every
                    ' sixth. A negative index means no internal broker client exists, and nothing
                    ' is sent.
                    Dim iInternalBrokerIndex As Integer = GetInternalBrokerIndex()
                    If iInternalBrokerIndex >= 0 Then
                        If oMQTTClient(iInternalBrokerIndex) IsNot Nothing AndAlso oMQTTClient(iInternalBrokerIndex).isConnected Then
                            oMQTTClient(iInternalBrokerIndex).Publish(HEARTBEATTOPIC, Now.ToString, 0, False)  ' publish to internal broker only and not via message queue
                        End If
                    End If
                End If
                If gSignChangedImageFile <> "" Then
                    Dim changedFile As Boolean = False
                    ' When the sign path is a .jpg, the image is pushed only if the changed file
                    ' equals it, ignoring case. Any other path always pushes.
                    If InStr(gSignFilePath, ".jpg", CompareMethod.Text) > 0 Then
                        changedFile = (gSignChangedImageFile.ToLower = gSignFilePath.ToLower)
                    Else
                        changedFile = True
                    End If
                    If changedFile Then
                        'Current Sign Changed
                        Dim sSignTopic() As String = hsCommon.FindSignTopic()
                        ' gSignFile is a 1-based index into the topics from FindSignTopic. The
                        ' command goes to that topic's "/cmnd/IMAGE", using the image scale stored
                        ' on its "/IMAGE" report.
                        If sSignTopic IsNot Nothing AndAlso gSignFile <= sSignTopic.Length AndAlso gSignFile > 0 Then
                            Dim iSearchReport As String = sSignTopic(gSignFile - 1) & "/IMAGE"
                            Dim oReport As New MqttReport
                            If MQTTReceiveDictionary.TryGetValue(iSearchReport, oReport) Then
                                Dim oSign As New Sign
                                oSign.ImageScale = MQTTReceiveDictionary(iSearchReport).Sign.ImageScale
                                oSign.Text = gSignChangedImageFile
                                SendToSign(oReport.Broker, sSignTopic(gSignFile - 1) & "/cmnd/IMAGE", oSign)
                                oSign = Nothing
                            End If
                        End If
                    End If
                    ' Cleared whether or not anything was sent, so a change is handled at most
                    ' once.
                    gSignChangedImageFile = ""
                End If
                TagLine = "23"
                Try
                    ' Keys are collected first and removed afterwards, because removing from a
                    ' dictionary while enumerating it throws. Pages with no postback for over 300
                    ' minutes expire.
                    Dim purgeKeys As New List(Of String)
                    For Each wp In WebPageDictionary
                        If wp.Value IsNot Nothing AndAlso DateDiff(DateInterval.Minute, wp.Value.PostbackDate, Now) > 300 Then
                            purgeKeys.Add(wp.Key)
                        End If
                    Next
                    For Each Key As String In purgeKeys
                        If WebPageDictionary.ContainsKey(Key) Then
                            WebPageDictionary.Remove(Key)
                            hsWritelog(PLUGIN_DEBUG, "Removed expired Browser page " & Key)
                        End If
                    Next
                    TagLine = "24"
                Catch e As Exception
                    hsWritelogEx(PLUGIN_DEBUG, "Trying to remove expired Browser page " & WebPageDictionary.Count.ToString, e)
                End Try

                Try
                    For Each kvp As KeyValuePair(Of String, Date) In ShellyLWTDictionary
                        ' 100 * 60 * 60 = 360000 seconds, which is 100 hours. An LWT report still
                        ' reading "online" after that long becomes "offline", and its device
                        ' string is updated only when Ref is not -1.
                        If DateDiff(DateInterval.Second, kvp.Value, Now) > 100 * 60 * 60 Then
                            Dim oReport As New MqttReport
                            If MQTTReceiveDictionary.TryGetValue(kvp.Key, oReport) Then
                                If oReport.Payload = "online" Then
                                    oReport.Payload = "offline"
                                    If oReport.Ref <> -1 Then
                                        SetDeviceValueString(oReport)
                                    End If
                                End If
                            End If
                        End If
                    Next
                Catch ex As Exception
                    hsWritelogEx(PLUGIN_DEBUG, "Shelly LWT monitor", ex)
                End Try
            Catch e As Exception
                ' Not logged during shutdown. After the first logged exception, later ones pass
                ' silently while the loop goes on to its next pass.
                If bLogError AndAlso Not gShutdown Then
                    hsWritelogEx(PLUGIN_NAME, "StartMQTTThread TagLine " & TagLine, e)
                    bLogError = False
                End If
            End Try
        End While
    End Sub

End Module
