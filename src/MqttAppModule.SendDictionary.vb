' Rebuilds the plugin's in-memory send table, room and floor lists and history lists from the
' HomeSeer device set, and links plugin-owned devices to MQTT topics through the ref-to-topic
' index in MQTTReceiveRefDictionary. PopulateMqttSendDictionary first waits for in-flight sends,
' using the gSendProtected stack and the MQTTSendDictionaryLock event, before it clears the shared
' collections; it uses GetParentName and AddToMQTTRefDictionary during its device scan.
' UpdateStatisticsTopics copies global counters and timestamps into statistics receive reports and
' queues each one for refresh. SetTopicWildcards must run after gWildcardTemplate changes so that
' GetWildcardTopic knows which placeholders to substitute with device properties.
Imports System.Threading
Imports Newtonsoft.Json
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports System.Data.SqlClient
Imports HomeSeer.Jui.Types
Imports HomeSeer.Jui.Views

Partial Module MqttAppModule



    ' Wildcard substitution constants for use in the wildcard template

    ' Wild card tests for the current wildcard template

    Public Sub PopulateMqttSendDictionary(ByVal bFromDatabase As Boolean)
        Dim hsDev As HsDevice = Nothing
        Dim refs As List(Of Integer)
        Dim refArray As String
        Dim isAssociated As Boolean = False
        Dim expireDate As DateTime
        Dim refList As List(Of Integer)
        Dim idict As Dictionary(Of String, String)
        Dim deviceName As String

        Try
            ' 20 second time out waiting for send to finish.
            expireDate = DateAdd(DateInterval.Second, 20, Now)
            ' Each pass waits up to one second on the lock event and then rechecks the stack. Once
            ' the deadline passes, the stack is cleared so the loop can end, and the entry that
            ' was still on top is logged.
            Do While gSendProtected.Count > 0
                MQTTSendDictionaryLock.WaitOne(1000, False)
                If Now > expireDate Then
                    ' If we have been waiting for more than 20 seconds, set the queue to empty.
                    If gSendProtected.Count > 0 Then
                        ' Peek reads the top entry without removing it, so the log names what was
                        ' still outstanding when the wait gave up.
                        deviceName = gSendProtected.Peek.ToString
                    Else
                        deviceName = "null"
                    End If
                    gSendProtected.Clear()
                    hsWritelog(PLUGIN_DEBUG, "PopulateMqttSendDictionary Send Timeout " + deviceName)
                End If

            Loop
            ' Clear away any current data.
            RoomList.Clear()
            FloorList.Clear()
            LogDeviceDictionary.Clear()
            MQTTSendDictionary.Clear()
            gWildcardTopicList.Clear()
            ' The send table is empty when GetMQTTSend is called, so the key snapshot taken below
            ' holds only what that call leaves in it.
            GetMQTTSend(True)
            refList = New List(Of Integer)
            ' Pushing -9 marks the table as in use, and Reset makes waiters on the lock event
            ' block while the keys are copied. The empty Catch swallows any enumeration error, so
            ' the marker is always popped and the event set again afterwards.
            gSendProtected.Push(-9)
            MQTTSendDictionaryLock.Reset()
            Try
                ' refList snapshots the configured refs. Each ref that the device scan finds again
                ' is struck from it, so whatever remains at the end is a send entry with no
                ' matching HomeSeer ref.
                For Each candidateRef In MQTTSendDictionary.Keys
                    refList.Add(candidateRef)
                Next
            Catch

            End Try
            If gSendProtected.Count > 0 Then
                gSendProtected.Pop()
            End If
            MQTTSendDictionaryLock.Set()

            ' Keys from the INI room and floor sections seed the lists, and blank keys are
            ' skipped. Device Location and Location2 values found during the scan are appended
            ' later, without duplicates.
            idict = hs.GetIniSection(ROOM_GROUP, MQTT_INI_FILE)
            If idict.Count > 0 Then
                For Each kvp As KeyValuePair(Of String, String) In idict
                    If kvp.Key <> "" Then
                        RoomList.Add(kvp.Key)
                    End If
                Next
            End If

            idict = hs.GetIniSection(FLOOR_GROUP, MQTT_INI_FILE)
            If idict.Count > 0 Then
                For Each kvp As KeyValuePair(Of String, String) In idict
                    If kvp.Key <> "" Then
                        FloorList.Add(kvp.Key)
                    End If
                Next
            End If

            ' When bFromDatabase is True, the device scan and the pruning of stale send entries
            ' are both skipped, leaving only the table and lists loaded above.
            If Not bFromDatabase Then
                refs = hs.GetAllRefs()
                For Each candidateRef In refs
                    ' A ref that is already in the send table gets no per-device work here; it is
                    ' only removed from the pruning list.
                    If Not MQTTSendDictionary.ContainsKey(candidateRef) Then
                        If hs.DoesRefExist(candidateRef) Then
                            Dim room As String = hs.GetPropertyByRef(candidateRef, EProperty.Location)
                            If room IsNot Nothing AndAlso room <> "" AndAlso Not RoomList.Contains(room) Then
                                RoomList.Add(room)
                            End If
                            Dim floor As String = hs.GetPropertyByRef(candidateRef, EProperty.Location2)
                            If floor IsNot Nothing AndAlso floor <> "" AndAlso Not FloorList.Contains(floor) Then
                                FloorList.Add(floor)
                            End If
                            Dim name As String = hs.GetPropertyByRef(candidateRef, EProperty.Name)
                            Dim parentName As String = GetParentName(candidateRef)
                            ' With gDeviceHistoryAll set to 2 and an Influx address set, every
                            ' device gets Influx field names, and with 1 every device goes on the
                            ' SQLite list. Otherwise only devices whose send report asks for it
                            ' are added below.
                            If gInfluxIP <> "" AndAlso gDeviceHistoryAll = 2 Then
                                AddToInfluxFieldNameDictionary(candidateRef, floor, room, parentName, name, TagForRef(candidateRef))
                            End If
                            If gDeviceHistoryAll = 1 Then
                                If Not SQLiteDeviceList.Contains(candidateRef) Then
                                    SQLiteDeviceList.Add(candidateRef)
                                End If
                            End If

                            ' Devices owned by other interfaces are offered to AddToMQTTSend. This
                            ' plugin's own devices instead get address filling and parent-topic
                            ' linking.
                            If hs.GetPropertyByRef(candidateRef, EProperty.Interface) <> PLUGIN_NAME Then
                                Dim report As MqttReport = AddToMQTTSend(candidateRef)
                                If report IsNot Nothing Then
                                    If report.InfluxDB AndAlso gInfluxIP <> "" Then
                                        AddToInfluxFieldNameDictionary(candidateRef, floor, room, parentName, name, TagForRef(candidateRef))
                                    End If
                                    If report.Chart Then
                                        If Not SQLiteDeviceList.Contains(candidateRef) Then
                                            SQLiteDeviceList.Add(candidateRef)
                                        End If
                                    End If
                                End If
                            Else

                                ' The flag is True when the subtype description differs from
                                ' MQTT_STATUS, so only such devices get their address filled.
                                Dim isStatusDevice As Boolean = hs.GetPropertyByRef(candidateRef, EProperty.DeviceType).SubTypeDescription <> MQTT_STATUS
                                If isStatusDevice Then
                                    ' Only a blank address is filled, using the first non-empty
                                    ' topic registered for this ref, cut at its first colon. For
                                    ' example, "home/light:1" has InStr 11, and Substring(0, 10)
                                    ' gives "home/light"; a topic with no colon is used whole.
                                    If hs.GetPropertyByRef(candidateRef, EProperty.Address) = "" Then
                                        If MQTTReceiveRefDictionary.ContainsKey(candidateRef) Then
                                            For Each refArray In MQTTReceiveRefDictionary(candidateRef)
                                                If refArray <> "" Then
                                                    Dim ptr As Integer = InStr(refArray, ":")
                                                    Dim newAddress As String
                                                    If ptr > 0 Then
                                                        newAddress = refArray.Substring(0, ptr - 1)
                                                    Else
                                                        newAddress = refArray
                                                    End If
                                                    hs.UpdatePropertyByRef(candidateRef, EProperty.Address, newAddress)
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                                ' Only devices, not features, with at least one associated ref
                                ' take part. A device that already has a non-empty topic counts as
                                ' linked, and the search of its associates is skipped.
                                If hs.IsRefDevice(candidateRef) Then
                                    hsDev = hs.GetDeviceByRef(candidateRef)
                                    Dim assocList As HashSet(Of Integer) = hsDev.AssociatedDevices
                                    If assocList.Count > 0 Then
                                        isAssociated = False
                                        Dim deviceRef As Integer = hsDev.Ref
                                        Dim newTopic As String = ""
                                        If MQTTReceiveRefDictionary.ContainsKey(deviceRef) Then
                                            ' After this loop newTopic holds the last entry in the
                                            ' array, and that value is what the parent-link step
                                            ' below uses when isAssociated is True.
                                            For Each newTopic In MQTTReceiveRefDictionary(deviceRef)
                                                If newTopic <> "" Then
                                                    isAssociated = True
                                                End If
                                            Next
                                        End If

                                        If Not isAssociated Then
                                            newTopic = ""
                                            For Each candidateRef2 In assocList
                                                If MQTTReceiveRefDictionary.ContainsKey(candidateRef2) Then
                                                    For Each refArray In MQTTReceiveRefDictionary(candidateRef2)
                                                        If refArray <> "" Then
                                                            ' Only entries containing a colon are considered.
                                                            ' The prefix before the colon counts if it is
                                                            ' unknown in MQTTReceiveDictionary, or known with a
                                                            ' Ref other than -1. For example, "zwave/7:3" is
                                                            ' looked up as "zwave/7".
                                                            Dim ptr As Integer = InStr(refArray, ":")
                                                            If ptr > 0 Then
                                                                Dim newAddress As Object = refArray.Substring(0, ptr - 1)
                                                                If MQTTReceiveDictionary.ContainsKey(newAddress) Then
                                                                    If MQTTReceiveDictionary.Item(newAddress).Ref <> -1 Then
                                                                        isAssociated = True
                                                                        newTopic = newAddress
                                                                        Exit For
                                                                    End If
                                                                Else
                                                                    'Assoc device has a new address
                                                                    isAssociated = True
                                                                    newTopic = newAddress
                                                                    Exit For
                                                                End If

                                                            End If

                                                        End If

                                                    Next

                                                    ' The search stops at the first associated ref that
                                                    ' yields a topic.
                                                    If isAssociated Then
                                                        Exit For
                                                    End If
                                                End If
                                            Next

                                        End If
                                        'Assign the address by adding a pending topic, and the reference array will hold it.

                                        If newTopic <> "" Then
                                            ' A topic that is already a ParentDictionary key is
                                            ' left unchanged. Otherwise the topic is mapped to the
                                            ' device, its receive report is marked as an accepted
                                            ' parent link for this ref and saved, and the topic is
                                            ' recorded under the ref.
                                            If Not ParentDictionary.ContainsKey(newTopic) Then
                                                ParentDictionary.Add(newTopic, deviceRef)
                                                ' TryGetValue overwrites report1 whether the key is
                                                ' found or not. When the topic is absent, a fresh
                                                ' initialised report is created and registered
                                                ' before it is configured.
                                                Dim report1 As New MqttReport
                                                If Not MQTTReceiveDictionary.TryGetValue(newTopic, report1) Then
                                                    report1 = New MqttReport
                                                    report1.Init()
                                                    MQTTReceiveDictionaryAdd(newTopic, report1)
                                                End If
                                                With report1
                                                    .PluginDevice = Enums.PluginDevice.Parent_Link
                                                    .Ref = deviceRef
                                                    .Source = newTopic
                                                    .Accept = True
                                                End With
                                                SaveReceive(report1)
                                                AddToMQTTRefDictionary(deviceRef, newTopic)

                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    Else
                        refList.Remove(candidateRef)
                    End If
                Next

                ' The refs left here are send-table keys that no longer match any HomeSeer ref, so
                ' their send entries are dropped.
                For Each candidateRef In refList
                    MQTTSendDictionaryRemove(candidateRef)
                Next
            End If

        Catch Ex As Exception


            ' Any exception stops the rest of the rebuild, and the collections stay as far as they
            ' had been filled; the error is only logged.
            hsWritelogEx(MqttAppModule.PLUGIN_NAME, "PopulateMqttSendDictionary", Ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first associated ref that is a device rather than a feature, or -1 when there is
    ''' none or the ref has no device. HashSet enumeration order is not defined, so with several
    ''' device associates the one chosen is unspecified.
    ''' </summary>
    Public Function GetParentForFeature(ByVal iRef As Integer) As Integer
        Dim hsChildDevice As HsDevice
        hsChildDevice = hs.GetDeviceByRef(iRef)
        Dim candidateRef As Integer
        If hsChildDevice IsNot Nothing Then
            Dim candidateRefs As HashSet(Of Integer) = hsChildDevice.AssociatedDevices
            If candidateRefs.Count > 0 Then
                For Each candidateRef In candidateRefs
                    If hs.IsRefDevice(candidateRef) Then
                        Return candidateRef
                    End If
                Next
            End If
        End If
        Return -1
    End Function
    ''' <summary>
    ''' The parent's Name property is returned, or UNKNOWN when GetParentForFeature finds no parent.
    ''' </summary>
    Public Function GetParentName(ByVal iRef As Integer) As String
        Dim candidateRef As Integer = GetParentForFeature(iRef)
        If candidateRef <> -1 Then
            Return hs.GetPropertyByRef(candidateRef, EProperty.Name)
        End If
        Return UNKNOWN
    End Function
    ''' <summary>
    ''' A single-entry array drops the whole key without comparing its entry to sSource. Longer
    ''' arrays are rebuilt without every match: {"a","b","a"} minus "a" leaves {"b"}, and the key is
    ''' dropped if nothing remains.
    ''' </summary>
    Public Sub RemoveFromMQTTRefDictionary(ByVal iRef As Integer, ByVal sSource As String)
        If Not MQTTReceiveRefDictionary.ContainsKey(iRef) Then Exit Sub
        Dim sa() As String = MQTTReceiveRefDictionary.Item(iRef)
        If sa.Length = 1 Then
            MQTTReceiveRefDictionary.Remove(iRef)
        Else
            Dim l As New List(Of String)
            For Each source As String In sa
                If source <> sSource Then
                    l.Add(source)
                End If
            Next
            MQTTReceiveRefDictionary.Remove(iRef)
            If l.Count > 0 Then
                Dim s2(l.Count - 1) As String
                Dim i2 As Integer = 0
                For Each source As String In l
                    s2(i2) = source
                    i2 += 1
                Next
                MQTTReceiveRefDictionary.Add(iRef, s2)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ref -1 and duplicate topics are ignored. ReDim Preserve makes a new, longer array, so the
    ''' key is removed and re-added to store it. For example, {"a"} plus "b" gives n = 1, a length
    ''' of 2, and sa(1) = "b".
    ''' </summary>
    Public Sub AddToMQTTRefDictionary(ByVal iRef As Integer, ByVal sTopic As String)
        If iRef = -1 Then Exit Sub
        If Not MQTTReceiveRefDictionary.ContainsKey(iRef) Then
            MQTTReceiveRefDictionary.Add(iRef, {sTopic})
        Else
            Dim sa() As String = MQTTReceiveRefDictionary.Item(iRef)
            For Each topic As String In sa
                If topic = sTopic Then Exit Sub
            Next
            Dim n As Integer = sa.Length
            ReDim Preserve sa(n)
            sa(n) = sTopic
            MQTTReceiveRefDictionary.Remove(iRef)
            MQTTReceiveRefDictionary.Add(iRef, sa)
        End If
    End Sub

    ''' <summary>
    ''' ConnectTime is split on BREAK into one entry per instance. x0 and x1 are the
    ''' received-but-not-accepted counts overall and today; for example, 120 received and 100
    ''' accepted gives "20". A missing statistics key makes Item throw, which skips the rest and
    ''' recreates the topics in the outer Catch.
    ''' </summary>
    Private Sub UpdateStatisticsTopics()
        Dim times() As String = Split(ConnectTime, BREAK)
        Dim x0 As String = (gReceiveMessageCount - gReceiveAcceptedCount).ToString
        Dim x1 As String = (gReceiveMessageCountToday - gReceiveAcceptedCountToday).ToString
        Dim report As MqttReport
        Dim sDate As String
        Dim j As Integer, ptr As Integer
        Try
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(0))
            With report
                .Payload = times(0)
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
                ' The first connect-time string is also written to the status feature when a
                ' positive ref is stored for it.
                If gStatusRef(0) > 0 Then
                    hs.UpdateFeatureValueStringByRef(gStatusRef(0), times(0))
                End If
            End With
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(1))
            With report
                .Payload = gPublishCount.ToString
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(2))
            With report
                .Payload = gPublishCountToday.ToString
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(3))
            With report
                .Payload = gReceiveAcceptedCount.ToString
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(4))
            With report
                .Payload = gReceiveAcceptedCountToday.ToString
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(5))
            With report
                .Payload = x0
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(6))
            With report
                .Payload = x1
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(7))
            With report
                .Payload = gLastPublishTopic
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(8))
            With report
                .Payload = gLastPublishPayload
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(9))
            With report
                .Payload = gLastReceiveAcceptedTopic
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(10))
            With report
                .Payload = gLastReceiveAcceptedPayload
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(11))
            With report
                .Payload = gLastReceiveTopic
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(12))
            With report
                .Payload = gLastReceivePayload
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(14))
            With report
                .Payload = gReceiveQueueSize.ToString
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(15))
            With report
                .Payload = gMaxReceiveQueueSize.ToString
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With
            ' #1/1/2000# stands for never received, and such a time is shown as NBSP instead of a
            ' date.
            If gLastReceiveTime(0) = #1/1/2000# Then
                sDate = NBSP
            Else
                sDate = gLastReceiveTime(0).ToString(DATETIMEFORMAT)
            End If
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(13))
            With report
                .Payload = sDate
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(16))
            With report
                .Payload = gAverageReceiveMilliseconds(0).ToString
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With
            report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(17))
            With report
                .Payload = gAverageReceiveInterval(0).ToString
                .LastDate = Now
                AddToReceiveRefreshQueue(report)
            End With

            ' j counts the instances after the first. Instance i uses topics with the suffix
            ' "(i+1)", so i = 1 gives "(2)".
            j = gAverageReceiveInterval.Length - 1
            If j > 0 Then
                Dim dlast As Date = gLastReceiveTime(0)

                For i As Integer = 1 To j
                    Dim subs As String = "(" + (i + 1).ToString + ")"
                    ' A missing per-instance report is skipped by this Catch, and the
                    ' latest-receive tracking below still runs for that instance.
                    Try
                        report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(0) + subs)
                        With report
                            .Payload = times(i)
                            .LastDate = Now
                            AddToReceiveRefreshQueue(report)
                            ' Per-instance status refs are spaced three apart after the base
                            ' names. If the name array held 18 entries, i = 1 would give index 18
                            ' and i = 2 index 21.
                            ptr = arrStatisticsDeviceName.Length + (i - 1) * 3
                            If gStatusRef(ptr) > 0 Then
                                'Some times contain a disabled icon.  Remove it.
                                hs.UpdateFeatureValueStringByRef(gStatusRef(ptr), Replace(times(i), DISABLEICON, ""))
                            End If
                        End With
                        report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(16) + subs)
                        With report
                            .Payload = gAverageReceiveMilliseconds(i).ToString
                            .LastDate = Now
                            AddToReceiveRefreshQueue(report)
                        End With
                        report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(17) + subs)
                        With report
                            .Payload = gAverageReceiveInterval(i).ToString
                            .LastDate = Now
                            AddToReceiveRefreshQueue(report)
                        End With
                    Catch


                    End Try
                    If gLastReceiveTime(i) = #1/1/2000# Then
                        sDate = NBSP
                    Else
                        sDate = gLastReceiveTime(i).ToString(DATETIMEFORMAT)
                    End If
                    If gLastReceiveTime(i) > dlast Then
                        dlast = gLastReceiveTime(i)
                    End If
                Next
                ' This overwrites the time published above under the same name. dlast starts at
                ' instance 0's time and keeps the latest of all instances.
                report = MQTTReceiveDictionary.Item(STATISTICSTOPIC + arrStatisticsDeviceName(13))
                With report
                    If dlast = #1/1/2000# Then
                        .Payload = NBSP
                    Else
                        .Payload = dlast.ToString(DATETIMEFORMAT)
                    End If
                    .LastDate = Now
                    AddToReceiveRefreshQueue(report)
                End With
            End If

        Catch
            CreateStatisticsTopics()
        End Try
    End Sub

    ''' <summary>
    ''' Each flag records whether its placeholder occurs in the template, ignoring case.
    ''' GetWildcardTopic reads only these flags, so they must be refreshed whenever the template
    ''' changes.
    ''' </summary>
    Public Sub SetTopicWildcards()
        gAddressWildcard = InStr(gWildcardTemplate, ADDRESSx, vbTextCompare) <> 0
        gCodeWildcard = InStr(gWildcardTemplate, CODEx, vbTextCompare) <> 0
        gInstanceWildcard = InStr(gWildcardTemplate, INSTANCEx, vbTextCompare) <> 0
        gComputerWildcard = InStr(gWildcardTemplate, COMPUTERx, vbTextCompare) <> 0
        gRefWildcard = InStr(gWildcardTemplate, REFx, vbTextCompare) <> 0
        gRoomWildcard = InStr(gWildcardTemplate, ROOMx, vbTextCompare) <> 0
        gFloorWildcard = InStr(gWildcardTemplate, FLOORx, vbTextCompare) <> 0
        gTypeWildcard = InStr(gWildcardTemplate, TYPEx, vbTextCompare) <> 0
        gNameWildcard = InStr(gWildcardTemplate, NAMEx, vbTextCompare) <> 0
        gInterfaceWildcard = InStr(gWildcardTemplate, INTERFACEx, vbTextCompare) <> 0
    End Sub

    ''' <summary>
    ''' Starts from the template and replaces each flagged placeholder, ignoring case, with the
    ''' matching device property or the computer name. For example, with only the ref and name flags
    ''' set, ref 42 named Lamp has those placeholders replaced by 42 and Lamp.
    ''' </summary>
    Public Function GetWildcardTopic(iRef As Integer) As String
        Dim member As String
        member = gWildcardTemplate
        If gRefWildcard Then
            member = Replace(gWildcardTemplate, REFx, iRef.ToString, , , vbTextCompare)
        End If
        If gAddressWildcard Then
            member = Replace(member, ADDRESSx, hs.GetPropertyByRef(iRef, EProperty.Address), , , vbTextCompare)
        End If
        If gRoomWildcard Then
            member = Replace(member, ROOMx, hs.GetPropertyByRef(iRef, EProperty.Location), , , vbTextCompare)
        End If
        If gComputerWildcard Then
            member = Replace(member, COMPUTERx, gThisComputer, , , vbTextCompare)
        End If
        If gFloorWildcard Then
            member = Replace(member, FLOORx, hs.GetPropertyByRef(iRef, EProperty.Location2), , , vbTextCompare)
        End If
        If gTypeWildcard Then
            ' The type placeholder is filled from the SubTypeDescription of the device's type
            ' info.
            Dim pair As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = hs.GetPropertyByRef(iRef, EProperty.DeviceType)
            member = Replace(member, TYPEx, pair.SubTypeDescription, , , vbTextCompare)
        End If
        If gNameWildcard Then
            member = Replace(member, NAMEx, hs.GetPropertyByRef(iRef, EProperty.Name), , , vbTextCompare)
        End If
        If gInterfaceWildcard Then
            member = Replace(member, INTERFACEx, hs.GetPropertyByRef(iRef, EProperty.Interface), , , vbTextCompare)
        End If

        Return member
    End Function

    ''' <summary>
    ''' Reads the FileVersion of the fixed executable name in the HomeSeer application folder.
    ''' FileVersionInfo.GetVersionInfo throws FileNotFoundException if that file is absent, and
    ''' nothing here catches it.
    ''' </summary>
    Private Function GetFileVersion() As String
        Dim MyFileVersionInfo As FileVersionInfo

        MyFileVersionInfo = FileVersionInfo.GetVersionInfo(hs.GetAppPath() & slash & "HSPI_MCSMQTT.exe")
        Return MyFileVersionInfo.FileVersion
    End Function

End Module
