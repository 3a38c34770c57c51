' Loads and sizes the plugin's shared module state: Broadlink device slots read from
' semicolon-separated INI lists, per-broker statistics arrays and their MQTT statistics topics,
' the InfluxDB write URI and the repeating timers. The main shared state is a set of parallel
' arrays indexed by Broadlink slot or by broker, so every resize here touches all of them
' together, and GetIniArray pads each INI list to the same length. ReDimBrokerInfo must resize
' gStatusRef and oMQTTClient before it calls CreateStatisticsTopics, which fills gStatusRef from
' stored or new receive entries. The rest are helpers for poll-rate limits, subsample throttling,
' the refresh queue, payload encoding and the external address lookup.
Imports MQTTnet
Imports System.Net
Imports System.Text
Imports MQTTnet.Client
Imports MQTTnet.Packets
Imports Newtonsoft.Json
Imports System.Management
Imports System.Linq
Imports System.Web
Imports Eval3.CompareClass
Imports System.Text.RegularExpressions
Imports VALNEVIA.MqttAppHAMqtt
Imports Broadlink.NET

Partial Module MqttAppModule
    ''' <summary>
    ''' Gives each received topic that matches one of the semicolon-separated gSubsampleTemplate
    ''' patterns a minimum interval of gSubsampleSecs in TopicMinSecsDictionary. Only the first
    ''' matching pattern counts. A topic already present keeps its existing entry and timestamp, so
    ''' calling this again adds new topics without resetting old ones.
    ''' </summary>
    Public Sub BuildSubsampleDictionary()
        Try
            ' An empty template or a non-positive interval disables subsampling and leaves the
            ' dictionary as it is.
            If gSubsampleTemplate = "" OrElse gSubsampleSecs <= 0 Then Exit Sub
            Dim substrs() As String = gSubsampleTemplate.Split(";"c)
            Dim arr() As String = MQTTReceiveDictionaryKeys()
            For Each sTopic As String In arr
                For Each sMatch As String In substrs
                    If IsMatch(sTopic, sMatch) Then
                        If TopicMinSecsDictionary.ContainsKey(sTopic) = False Then
                            TopicMinSecsDictionary.Add(sTopic, New TimeStamp With {.TopicMinSecs = gSubsampleSecs, .DateLastMessage = Now})
                        End If
                        ' Stops at the first pattern that matched, so a topic is not tested
                        ' against the remaining patterns.
                        Exit For
                    End If
                Next
            Next
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "BuildSubsampleDictionary", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns a poll interval in milliseconds. Values under 1000 are read as seconds and scaled.
    ''' Anything outside 10000 to 3600000 ms falls back to 60000 rather than being clamped. For
    ''' example, 30 gives 30000, 5 gives 5000 and then 60000, 7200 is taken as milliseconds and
    ''' becomes 60000, and 0 or a negative value becomes 60000.
    ''' </summary>
    Public Function LimitPollRate(jPollRate As Integer) As Integer
        Dim iValue As Integer = jPollRate
        If iValue < 1000 Then iValue = iValue * 1000
        If iValue < 10000 Then
            iValue = 60000
        ElseIf iValue > 3600000 Then
            iValue = 60000
        End If
        Return iValue
    End Function
    ''' <summary>
    ''' Builds the Broadlink slot arrays from the INI file. The slot count comes from the endpoint
    ''' list, counting entries up to the first empty one. So "a;b" gives two slots, "a;;b" gives
    ''' one, and an empty setting still gives one slot with no address. Every other list is then
    ''' read through GetIniArray at that same size, and each slot with an address gets a BroadlinkUI
    ''' whose discovery starts at once.
    ''' </summary>
    Private Sub BroadlinkIni()
        Try
            Dim oiPAddress As Net.IPAddress = New System.Net.IPAddress(0)
            Dim oiPPort As Integer = 80
            ' Quotes are stripped, and an empty result falls back to Generic just as a missing key
            ' does.
            gBroadlinkApplianceName = hs.GetINISetting("General", BROADLINK_APPLIANCE, "Generic", MQTT_INI_FILE).Replace(Chr(34), "")
            If gBroadlinkApplianceName = "" Then gBroadlinkApplianceName = "Generic"
            Dim iUBound As Integer
            Dim sVar As String = hs.GetINISetting("General", BROADLINKENDPOINT, "", MQTT_INI_FILE).Replace(Chr(34), "")
            Dim arrList() As String
            Dim arrMac() As String
            Dim arrDeviceId() As String
            Dim arrDeviceType() As String
            Dim arrKey() As String
            Dim i, ipos As Integer
            If sVar = "" Then
                iUBound = 0
            Else
                arrMac = sVar.Split(";"c)
                iUBound = arrMac.Length - 1
                For i = 0 To iUBound
                    If arrMac(i) = "" Then
                        iUBound = i - 1
                        Exit For
                    End If
                Next
                ' A leading empty entry leaves iUBound at -1. It is raised to 0 so the arrays
                ' below always have at least one slot.
                If iUBound < 0 Then iUBound = 0
            End If
            ReDim gArrBroadlinkEndPoint(iUBound)
            ReDim gArrBroadlinkIP(iUBound)
            ReDim gArrBroadlinkMACstr(iUBound)
            ReDim gArrBroadlinkDeviceType(iUBound)
            ReDim oBroadlinkUI(iUBound)
            ReDim gArrDiscoveryFeedback(iUBound)
            ' Array.Copy takes an element count, which is the upper bound plus one.
            ipos = iUBound + 1
            Array.Copy(GetIniArray(BROADLINKENDPOINT, iUBound), gArrBroadlinkIP, ipos)
            Array.Copy(GetIniArray(BROADLINKMACSTR, iUBound), gArrBroadlinkMACstr, ipos)
            ReDim gArrBroadlinkEncryptionKey(iUBound)
            ReDim gArrBroadlinkMAC(iUBound)
            ReDim gArrBroadlinkDeviceId(iUBound)
            ' Integer.Parse throws on a non-numeric value. The Catch then logs it, and none of the
            ' slots below are filled or discovered.
            gBroadlinkAutoAssignment = Integer.Parse(hs.GetINISetting("General", BROADLINK_AUTO_ASSIGNMENT, "0", MQTT_INI_FILE).Replace(Chr(34), ""))
            gBroadlinkHSModel = Integer.Parse(hs.GetINISetting("General", BROADLINK_HSMODEL, "0", MQTT_INI_FILE).Replace(Chr(34), ""))
            gBroadlinkActiveUnit = Integer.Parse(hs.GetINISetting("General", BROADLINK_ACTIVE_UNIT, "0", MQTT_INI_FILE).Replace(Chr(34), ""))
            arrMac = GetIniArray(BROADLINKMAC, iUBound)
            arrDeviceId = GetIniArray(BROADLINKDEVICEID, iUBound)
            arrDeviceType = GetIniArray(BROADLINKDEVICETYPE, iUBound)
            arrKey = GetIniArray(BROADLINKENCRYPTIONKEY, iUBound)
            For i = 0 To iUBound
                If gArrBroadlinkIP(i) <> "" Then
                    ' An entry that splits into exactly address and port uses that port. Any other
                    ' shape, such as a bare address, is parsed whole and gets port 80. If the
                    ' address or port does not parse, the slot's endpoint stays Nothing from the
                    ' ReDim above.
                    arrList = gArrBroadlinkIP(i).Split(":"c)
                    If arrList.Length = 2 Then
                        If Net.IPAddress.TryParse(arrList(0), oiPAddress) Then
                            If Integer.TryParse(arrList(1), oiPPort) Then gArrBroadlinkEndPoint(i) = New System.Net.IPEndPoint(oiPAddress, oiPPort)
                        End If
                    Else
                        If Net.IPAddress.TryParse(gArrBroadlinkIP(i), oiPAddress) Then
                            gArrBroadlinkEndPoint(i) = New System.Net.IPEndPoint(oiPAddress, 80)
                        End If
                    End If
                Else
                    gArrBroadlinkEndPoint(i) = Nothing
                End If
                sVar = arrMac(i)
                ' An empty MAC, key or device id becomes a zero-filled array of 6, 16 or 4 bytes
                ' instead of Nothing.
                If sVar <> "" Then
                    gArrBroadlinkMAC(i) = sVar.HexToBytes
                Else
                    gArrBroadlinkMAC(i) = New Byte(5) {}
                End If
                sVar = arrKey(i)
                If sVar <> "" Then
                    gArrBroadlinkEncryptionKey(i) = sVar.HexToBytes
                Else
                    gArrBroadlinkEncryptionKey(i) = New Byte(15) {}
                End If
                ' A device type that is empty, non-numeric or outside the UInt16 range is stored
                ' as 0.
                If Not UInt16.TryParse(arrDeviceType(i), gArrBroadlinkDeviceType(i)) Then gArrBroadlinkDeviceType(i) = 0
                sVar = arrDeviceId(i)
                If sVar <> "" Then
                    gArrBroadlinkDeviceId(i) = sVar.HexToBytes
                Else
                    gArrBroadlinkDeviceId(i) = New Byte(3) {}
                End If
                ' Only slots with a configured address get a BroadlinkUI and start discovery. The
                ' others are set to Nothing.
                If gArrBroadlinkIP(i) <> "" Then
                    oBroadlinkUI(i) = New BroadlinkUI(i)
                    oBroadlinkUI(i).BroadlinkDiscoverAsync()
                Else
                    oBroadlinkUI(i) = Nothing
                End If
            Next
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "BroadlinkIni", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Resizes all Broadlink slot arrays together to iUbound+1 elements and keeps existing entries,
    ''' so they stay parallel. The slot at iUbound always receives a new BroadlinkUI, replacing
    ''' whatever was there. When growing by more than one, the slots in between stay Nothing in
    ''' every array.
    ''' </summary>
    Public Sub RedimBroadlink(iUbound As Integer)
        ReDim Preserve gArrBroadlinkEndPoint(iUbound)
        ReDim Preserve gArrBroadlinkIP(iUbound)
        ReDim Preserve gArrBroadlinkMACstr(iUbound)
        ReDim Preserve gArrBroadlinkDeviceType(iUbound)
        ReDim Preserve oBroadlinkUI(iUbound)
        ReDim Preserve gArrDiscoveryFeedback(iUbound)
        ReDim Preserve gArrBroadlinkEncryptionKey(iUbound)
        ReDim Preserve gArrBroadlinkMAC(iUbound)
        ReDim Preserve gArrBroadlinkDeviceId(iUbound)
        oBroadlinkUI(iUbound) = New BroadlinkUI(iUbound)
    End Sub
    ''' <summary>
    ''' Returns the semicolon-separated INI value for sKey as exactly iUbound+1 strings, none of
    ''' them Nothing. Longer lists are cut and shorter ones are padded with empty strings. For
    ''' example, "a;b" with iUbound 2 gives a, b and an empty string, and "a;b;c" with iUbound 1
    ''' gives a and b. Any exception returns all empty strings.
    ''' </summary>
    Public Function GetIniArray(sKey As String, iUbound As Integer) As String()
        Dim sValue As String = ""
        Dim arr(iUbound) As String
        For i As Integer = 0 To iUbound
            arr(i) = ""
        Next
        Try
            sValue = hs.GetINISetting("General", sKey, "", MQTT_INI_FILE).Replace(Chr(34), "")
            If sValue Is Nothing Then
                Return arr
            End If
            Dim arr1() As String = sValue.Split(";"c)
            ' ReDim Preserve both truncates and pads. Padded slots hold Nothing until the loop
            ' below replaces them.
            ReDim Preserve arr1(iUbound)
            For i As Integer = 0 To arr1.Length - 1
                If arr1(i) Is Nothing Then arr1(i) = ""
            Next
            Return arr1
        Catch
            Return arr
        End Try
    End Function
    ''' <summary>
    ''' Restores statistics refs from a saved list with one entry per gStatusRef slot, and ensures a
    ''' receive entry exists for every statistics topic. A saved value is kept only if it is numeric
    ''' and hs.DoesRefExist accepts it; otherwise the slot becomes -1. New topics are created with
    ''' Accept set only for a valid ref, registered in both dictionaries, saved and marked dirty.
    ''' Existing topics are only marked dirty and keep their own Ref.
    ''' </summary>
    Private Sub InheritPriorStatistics(arrList() As String)
        Dim iSize As Integer = arrStatisticsDeviceName.Length
        Dim iStatisticsIndex As Integer = 0
        ' Matching arrList to gStatusRef's length keeps the indexes below inside arrList, provided
        ' gStatusRef has iSize slots plus three per extra broker. Padded entries are Nothing, fail
        ' IsNumeric and become -1.
        If arrList.Length <> gStatusRef.Length Then ReDim Preserve arrList(gStatusRef.Length - 1)
        Dim i As Integer
        For i = 0 To iSize - 1
            If IsNumeric(arrList(i)) Then
                gStatusRef(i) = CInt(arrList(i))
                If Not hs.DoesRefExist(gStatusRef(i)) Then
                    gStatusRef(i) = -1
                End If
            Else
                gStatusRef(i) = -1
            End If
            Dim sTopic As String = STATISTICSTOPIC & arrStatisticsDeviceName(i)
            If MQTTReceiveDictionary.ContainsKey(sTopic) = False Then
                Dim oMQTTReceive As New MqttReport
                With oMQTTReceive
                    .Init()
                    .Source = sTopic
                    .Accept = If(gStatusRef(i) = -1, False, True)
                    .PluginDevice = 1
                    .Ref = gStatusRef(i)
                End With
                MQTTReceiveDictionaryAdd(sTopic, oMQTTReceive)
                AddToMQTTRefDictionary(oMQTTReceive.Ref, sTopic)
                Database.SaveReceive(oMQTTReceive)
                oMQTTReceive.IsDirty = True
            Else
                MQTTReceiveDictionary(sTopic).IsDirty = True
            End If
        Next
        iStatisticsIndex = iSize
        ' Each broker after the first gets three statistics topics: the first, third-to-last and
        ' second-to-last device names with the broker number in parentheses. Their gStatusRef
        ' slots follow the base ones. With iSize names, broker 2 uses iSize to iSize+2 and broker
        ' 3 uses iSize+3 to iSize+5.
        If oMQTTClient.Length > 1 Then
            For i = 2 To oMQTTClient.Length
                Dim arrStatistics() As String = {STATISTICSTOPIC & arrStatisticsDeviceName(0) & "(" & i.ToString & ")",
                                                STATISTICSTOPIC & arrStatisticsDeviceName(iSize - 3) & "(" & i.ToString & ")",
                                                STATISTICSTOPIC & arrStatisticsDeviceName(iSize - 2) & "(" & i.ToString & ")"}
                For Each sTopic As String In arrStatistics
                    If IsNumeric(arrList(iStatisticsIndex)) Then
                        gStatusRef(iStatisticsIndex) = CInt(arrList(iStatisticsIndex))
                        If Not hs.DoesRefExist(gStatusRef(iStatisticsIndex)) Then
                            gStatusRef(iStatisticsIndex) = -1
                        End If
                    Else
                        gStatusRef(iStatisticsIndex) = -1
                    End If
                    If MQTTReceiveDictionary.ContainsKey(sTopic) = False Then
                        Dim oMQTTReceive As New MqttReport
                        With oMQTTReceive
                            .Init()
                            .Source = sTopic
                            .Accept = If(gStatusRef(iStatisticsIndex) = -1, False, True)
                            .PluginDevice = 1
                            .Ref = gStatusRef(iStatisticsIndex)
                        End With
                        MQTTReceiveDictionaryAdd(sTopic, oMQTTReceive)
                        AddToMQTTRefDictionary(oMQTTReceive.Ref, sTopic)
                        Database.SaveReceive(oMQTTReceive)
                        oMQTTReceive.IsDirty = True
                    Else
                        MQTTReceiveDictionary(sTopic).IsDirty = True
                    End If
                    iStatisticsIndex += 1
                Next
            Next
        End If
    End Sub
    ''' <summary>
    ''' Uses the same topic layout as InheritPriorStatistics, but takes refs from the stored receive
    ''' entries rather than a saved list. New topics start with Ref -1 and Accept off, and existing
    ''' ones copy their Ref into gStatusRef. Nothing happens until bStatisticsMigrated is set.
    ''' </summary>
    Private Sub CreateStatisticsTopics()
        If Not bStatisticsMigrated Then Exit Sub
        Dim iSize As Integer = arrStatisticsDeviceName.Length
        For i As Integer = 0 To iSize - 1
            Dim sTopic As String = STATISTICSTOPIC & arrStatisticsDeviceName(i)
            If MQTTReceiveDictionary.ContainsKey(sTopic) = False Then
                Dim oMQTTReceive As New MqttReport
                With oMQTTReceive
                    .Init()
                    .Source = sTopic
                    .Accept = False
                    .PluginDevice = 1
                    .Ref = -1
                End With
                gStatusRef(i) = -1
                MQTTReceiveDictionaryAdd(sTopic, oMQTTReceive)
                AddToMQTTRefDictionary(oMQTTReceive.Ref, sTopic)
                Database.SaveReceive(oMQTTReceive)
                oMQTTReceive.IsDirty = True
            Else
                With MQTTReceiveDictionary(sTopic)
                    gStatusRef(i) = .Ref
                    .IsDirty = True
                End With
            End If
        Next
        If oMQTTClient.Length > 1 Then
            Dim iStatisticsIndex As Integer = iSize
            For i As Integer = 2 To oMQTTClient.Length
                Dim arrStatistics() As String = {STATISTICSTOPIC & arrStatisticsDeviceName(0) & "(" & i.ToString & ")",
                                                STATISTICSTOPIC & arrStatisticsDeviceName(iSize - 3) & "(" & i.ToString & ")",
                                                STATISTICSTOPIC & arrStatisticsDeviceName(iSize - 2) & "(" & i.ToString & ")"}
                For Each sTopic As String In arrStatistics
                    If MQTTReceiveDictionary.ContainsKey(sTopic) = False Then
                        Dim oMQTTReceive As New MqttReport
                        With oMQTTReceive
                            .Init()
                            .Source = sTopic
                            .Accept = False
                            .PluginDevice = 1
                            .Ref = -1
                        End With
                        gStatusRef(iStatisticsIndex) = -1
                        MQTTReceiveDictionaryAdd(sTopic, oMQTTReceive)
                        AddToMQTTRefDictionary(oMQTTReceive.Ref, sTopic)
                        Database.SaveReceive(oMQTTReceive)
                        oMQTTReceive.IsDirty = True
                    Else
                        With MQTTReceiveDictionary(sTopic)
                            gStatusRef(iStatisticsIndex) = .Ref
                            .IsDirty = True
                        End With
                    End If
                    iStatisticsIndex += 1
                Next
            Next
        End If
        Dim bUserAbort As Boolean = False
        Dim bSuppressDisplay As Boolean = False
        ' Checks the per-broker topics numbered from the client count plus one up to the entry
        ' count plus one, and removes any that exist. With two clients, for example, topics ending
        ' in (3), (4) and so on are removed. The upper bound is evaluated once, so removals inside
        ' the loop do not shorten it.
        For i As Integer = 1 To MQTTReceiveDictionary.Count
            If oMQTTClient.Length <= i Then
                Dim arrStatistics() As String = {STATISTICSTOPIC & arrStatisticsDeviceName(0) & "(" & (i + 1).ToString & ")",
                                                STATISTICSTOPIC & arrStatisticsDeviceName(iSize - 3) & "(" & (i + 1).ToString & ")",
                                                STATISTICSTOPIC & arrStatisticsDeviceName(iSize - 2) & "(" & (i + 1).ToString & ")"}
                For Each sTopic As String In arrStatistics
                    If MQTTReceiveDictionary.ContainsKey(sTopic) Then
                        RemoveObsolete(sTopic, bSuppressDisplay, bUserAbort)
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Resizes every per-broker array to iBroker+1 entries, gStatusRef to iBroker*3+19 and
    ''' oMQTTClient, then rebuilds the statistics topics. The order matters, because
    ''' CreateStatisticsTopics indexes gStatusRef and reads oMQTTClient.Length, so both must already
    ''' have their new size. Counters and online/offline flags are then reset for every broker, not
    ''' only for added ones.
    ''' </summary>
    Public Sub ReDimBrokerInfo(iBroker As Integer)
        ReDim Preserve gMQTTBroker(iBroker)
        ReDim Preserve gMQTTBrokerUsername(iBroker)
        ReDim Preserve gMQTTBrokerPort(iBroker)
        ReDim Preserve gMQTTClientID(iBroker)
        ReDim Preserve gMQTTBrokerSSL(iBroker)
        ReDim Preserve gMQTTBrokerProtocol(iBroker)
        ReDim Preserve gMQTTBrokerCaCert(iBroker)
        ReDim Preserve gMQTTBrokerClientCert(iBroker)
        ReDim Preserve gMQTTBrokerClientCertPW(iBroker)
        ReDim Preserve gMQTTBrokerPassword(iBroker)
        ReDim Preserve gOnlineTime(iBroker)
        ReDim Preserve gOfflineTime(iBroker)
        ReDim Preserve gOnline(iBroker)
        ReDim Preserve gOffline(iBroker)
        ReDim Preserve gStartTime(iBroker)
        ReDim Preserve gAverageReceiveInterval(iBroker)
        ReDim Preserve gAverageReceiveMilliseconds(iBroker)
        ReDim Preserve gLastReceiveTime(iBroker)
        ReDim Preserve gTotalElapsed(iBroker)
        ReDim Preserve gTotalReceived(iBroker)
        ReDim Preserve gTotalMessagesReceived(iBroker)
        ' With iBroker 0 this gives 19 slots, and each extra broker adds the three slots that the
        ' per-broker statistics loops fill.
        ReDim Preserve gStatusRef(iBroker * 3 + 18)
        ReDim Preserve oMQTTClient(iBroker)
        CreateStatisticsTopics()
        For i As Integer = 0 To iBroker
            gOnlineTime(i) = New DateTime(599266080000000000)
            gOfflineTime(i) = New DateTime(599266080000000000)
            gOnline(i) = False
            gOffline(i) = False
            gLastReceiveTime(i) = #1/1/2000#
            gTotalMessagesReceived(i) = 0
            gAverageReceiveInterval(i) = 0
            gTotalElapsed(i) = 0
            gTotalReceived(i) = 0
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds gInfluxURI only when gExternalDatabase is ordered below MySQL; otherwise the
    ''' existing URI is left untouched. An empty host clears the URI and the field-name cache.
    ''' Otherwise :8086 is appended unless the host already contains a colon, followed by the write
    ''' path, bucket and organization as query values.
    ''' </summary>
    Public Sub MakeInfluxURI()
        If gExternalDatabase < ExternalDatabaseOption.MySQL Then
            If gInfluxIP = "" Then
                gInfluxURI = Nothing
                InfluxFieldNameDictionary.Clear()
            Else
                Dim sb As New StringBuilder
                sb.Append("http://")
                sb.Append(gInfluxIP)
                If InStr(gInfluxIP, ":") = 0 Then sb.Append(":8086")
                ' InfluxDB 1 takes the write on its own /write endpoint (every 1.x has it; only 1.8
                ' and later also answer /api/v2/write).
                sb.Append(If(gExternalDatabase = ExternalDatabaseOption.InfluxDB, "/write?db=", "/api/v2/write?bucket="))
                sb.Append(gInfluxBucket)
                sb.Append("&orgID=")
                sb.Append(gInfluxOrg)
                gInfluxURI = New Uri(sb.ToString)
                sb = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reads an integer INI setting, passing iDefault to the read as text. A value that is present
    ''' but not numeric yields 0, not iDefault. CInt rounds a fractional value, so 2.6 becomes 3.
    ''' </summary>
    Private Function GetInteger(sKey As String, Optional iDefault As Integer = 0) As Integer
        Dim sTemp As String = hs.GetINISetting("General", sKey, iDefault.ToString, MQTT_INI_FILE).Replace(Chr(34), "")
        If IsNumeric(sTemp) Then Return CInt(sTemp)
        Return 0
    End Function
    ''' <summary>
    ''' Restarts the repeating status timer with the configured minutes converted to milliseconds,
    ''' or stops it for zero or a negative value. Stopping before setting the interval makes the
    ''' count restart from this call.
    ''' </summary>
    Public Sub SetupPeriodicTimer()
        If gPeriodicStatusMinutes > 0 Then
            With PeriodicStatusTimer
                .Stop()
                .Interval = gPeriodicStatusMinutes * 60000
                .AutoReset = True
                .Start()
            End With
        Else
            PeriodicStatusTimer.Stop()
        End If
    End Sub
    ''' <summary>
    ''' Restarts the WAN timer on a fixed ten-minute repeating interval, so each call resets the
    ''' countdown.
    ''' </summary>
    Public Sub SetupWANTimer()
        With WANTimer
            .Stop()
            .Interval = 10 * 60000
            .AutoReset = True
            .Start()
        End With
    End Sub
    ''' <summary>
    ''' Queues a refresh record for a received message only while gPostTime is less than 10 seconds
    ''' old. Once that window has passed, the call empties the queue instead, so it only grows
    ''' within 10 seconds of gPostTime. The key is Source for plugin devices and the ref number as
    ''' text otherwise.
    ''' </summary>
    Public Sub AddToReceiveRefreshQueue(oMQTT As MqttReport)
        Try
            If DateDiff(DateInterval.Second, gPostTime, Now) < 10 Then
                Dim oRefresh As New RefreshPair
                If oMQTT.PluginDevice <> 0 Then
                    oRefresh.Key = oMQTT.Source
                Else
                    oRefresh.Key = oMQTT.Ref.ToString
                End If
                oRefresh.LastDate = oMQTT.LastDate.ToString(DATETIMEFORMAT)
                oRefresh.Payload = oMQTT.Payload
                ' The queue is locked on itself for both Enqueue and Clear, so any other reader
                ' must lock the same object.
                SyncLock RefreshQueue
                    RefreshQueue.Enqueue(oRefresh)
                End SyncLock
            Else
                SyncLock RefreshQueue
                    RefreshQueue.Clear()
                End SyncLock
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "AddToReceiveRefreshQueue", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Applies the same 10-second gate as AddToReceiveRefreshQueue to a record the caller has
    ''' already built.
    ''' </summary>
    Public Sub AddToSendRefreshQueue(str As RefreshPair)
        Try
            If DateDiff(DateInterval.Second, gPostTime, Now) < 10 Then
                SyncLock RefreshQueue
                    RefreshQueue.Enqueue(str)
                End SyncLock
            Else
                SyncLock RefreshQueue
                    RefreshQueue.Clear()
                End SyncLock
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "AddToSendRefreshQueue", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Encodes sData by type: 1 percent-escapes it for a URI, 2 replaces non-alphanumeric
    ''' characters with underscores, and any other type copies it unchanged. Characters listed in
    ''' sExceptions are kept as they are, which forces the per-character path. Any exception is
    ''' logged, and the input is returned unchanged, or as an empty string for Nothing.
    ''' </summary>
    Private Function EncodePayload(sData As String, sExceptions As String, iEncodeType As Integer) As String
        Dim sTemp As String
        Try
            ' Without exceptions, the whole string is processed at once, so type 2 merges runs: "a
            ' b" becomes "a_b", whereas the per-character path below gives "a__b". With exceptions
            ' "/" and type 1, "a b/c" becomes "a%20b/c".
            If sExceptions = "" Then
                If iEncodeType = 1 Then
                    Return Uri.EscapeDataString(sData)
                ElseIf iEncodeType = 2 Then
                    Return RegularExpressions.Regex.Replace(sData, "[^0-9a-zA-Z]+", "_").Trim
                Else
                    ' For other types, an empty input returns here. A non-empty one falls through
                    ' to the loop and is copied character by character.
                    If sData = "" Then Return ""
                End If
            End If
            Dim sb As New StringBuilder
            Dim sChar As String
            For i As Integer = 0 To sData.Length - 1
                sChar = sData.Substring(i, 1)
                If InStr(sExceptions, sChar) > 0 Then
                    sb.Append(sChar)
                Else
                    If iEncodeType = 1 Then
                        sb.Append(Uri.EscapeDataString(sChar))
                    ElseIf iEncodeType = 2 Then
                        sb.Append(RegularExpressions.Regex.Replace(sChar, "[^0-9a-zA-Z]+", "_"))
                    Else
                        sb.Append(sChar)
                    End If
                End If
            Next
            sTemp = sb.ToString
            sb = Nothing
            Return sTemp
        Catch ex As Exception
            sTemp = ""
            If sData IsNot Nothing Then sTemp = sData
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "EncodePayload " & sTemp, ex)
            Return sTemp
        End Try
    End Function
    ''' <summary>
    ''' Asks a public plain-text service for this host's external address and strips line breaks and
    ''' surrounding spaces from the reply. On any failure it logs the error and returns the loopback
    ''' address text instead of throwing.
    ''' </summary>
    Public Function WANIP() As String
        Try
            Return New Net.WebClient().DownloadString("http://icanhazip.com").Replace(Chr(10), "").Replace(Chr(13), "").Trim
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "WANIP", ex)
            Return "127.0.0.1"
        End Try
    End Function
End Module
