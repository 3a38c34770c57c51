' Applies edits from the plugin's configuration pages to MQTT topic mappings and to device/feature
' grouping. UpdateParentGroup rewires the associations between root devices and features, and it
' can create or delete parent devices as it does so. The topic updaters change one send or receive
' MqttReport. They keep MQTTReceiveDictionary, MQTTReceiveRefDictionary, ParentDictionary and the
' send topic list in step, then save the report through Database. The match, extract and pattern
' setters each overwrite one slot of the report's Regex array: 0 is the pattern, 1 the extract and
' 2 the match. Several updaters set gSendRebuildNeeded or gSegmentRebuildNeeded so that later code
' rebuilds its lookups, and the Clear routines reset the page's entry fields through AjaxUpdate.
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification

Partial Friend Class MQTTASP

#Region "Pages"

    ''' <summary>
    ''' sValue is read in one of two ways. When the report's ref is a root device, it is a
    ''' comma-separated list of feature refs. Otherwise it is a single ref naming the feature's new
    ''' parent.
    ''' </summary>
    Private Sub UpdateParentGroup(oReport As MqttReport, sValue As String)

        Try

            ' iRef also works as an error flag in the root branch. It is set to -1 when any listed
            ' child is invalid, and that blocks every write below.
            Dim iRef As Integer = oReport.Ref
            ' The relationship of the report's own ref picks the branch: a root device edits its
            ' child list, and anything else edits its parent.
            Dim bIsRoot As Boolean = hs.GetPropertyByRef(iRef, EProperty.Relationship) = ERelationship.Device
            If bIsRoot Then

                Dim iChildren As Integer
                Dim oChildren As New HashSet(Of Integer)
                ' Entries that are not numeric, such as the empty piece in "12,,14", are skipped
                ' without a message. "12, 14" yields 12 and 14 after Trim.
                Dim sChildren() As String = sValue.Split(","c)
                For Each sChild In sChildren
                    If IsNumeric(sChild.Trim) Then
                        iChildren = CInt(sChild.Trim)
                        If hs.DoesRefExist(iChildren) Then
                            ' A listed child must not itself be a root device, because one root
                            ' cannot own another.
                            If hs.GetPropertyByRef(iChildren, EProperty.Relationship) = ERelationship.Device Then
                                ' The loop keeps running after a failure, so each bad entry still
                                ' raises its own popup. A single bad entry is still enough to
                                ' abandon the whole update.
                                iRef = -1
                                AjaxUpdate("PAGE_popmessage", sChild & " is a root device and cannot be associated with another root device")
                            Else
                                oChildren.Add(iChildren)
                            End If
                        Else
                            iRef = -1
                            AjaxUpdate("PAGE_popmessage", sChild & " does not exist")
                        End If
                    End If
                Next

                'if we get to here and iRef = -1 then there is a problem

                If iRef = -1 Then Exit Sub

                ' Each newly linked feature receives this one-element set, so it ends up pointing
                ' at exactly this root.
                Dim oParent As New HashSet(Of Integer)
                oParent.Add(iRef)
                ' The old child set is read before it is overwritten so that features dropped from
                ' the list can be unlinked afterwards.
                Dim oOldChildren As HashSet(Of Integer) = hs.GetPropertyByRef(iRef, EProperty.AssociatedDevices)
                'update the new children
                hs.UpdatePropertyByRef(iRef, EProperty.AssociatedDevices, oChildren)
                ' The root's relationship and its ApiType are both set to Device so the two
                ' properties agree.
                hs.UpdatePropertyByRef(iRef, EProperty.Relationship, ERelationship.Device)
                Dim tt As TypeInfo = hs.GetPropertyByRef(iRef, EProperty.DeviceType)
                tt.ApiType = EApiType.Device
                hs.UpdatePropertyByRef(iRef, EProperty.DeviceType, tt)

                'update any children that are not part of set of new childred
                ' A feature left out of the new list no longer names this root as its parent.
                For Each iOld In oOldChildren
                    ' Only features missing from the new list lose the back-reference. For
                    ' example, with old {5,6} and new {6,7}, feature 5 has this root removed here,
                    ' and 6 and 7 are handled in the next loop.
                    If Not oChildren.Contains(iOld) Then
                        Dim oOldSet As HashSet(Of Integer) = hs.GetPropertyByRef(iOld, EProperty.AssociatedDevices)
                        oOldSet.Remove(iRef)
                        hs.UpdatePropertyByRef(iOld, EProperty.AssociatedDevices, oOldSet)
                    End If
                Next

                ' Then the features in the new list are linked to this root.
                For Each iPos In oChildren
                    ' The first entry in the feature's association set is taken as its current
                    ' root. An empty set leaves -1.
                    Dim currentSet As HashSet(Of Integer) = hs.GetPropertyByRef(iPos, EProperty.AssociatedDevices)
                    Dim existRoot As Integer = -1
                    For Each iExistRoot In currentSet
                        existRoot = iExistRoot 'only should be 1 root
                        Exit For
                    Next
                    ' A feature that already points at this root is left as it is. Any other
                    ' feature is relinked as a Feature of this root.
                    If iRef <> existRoot Then
                        hs.UpdatePropertyByRef(iPos, EProperty.AssociatedDevices, oParent)
                        hs.UpdatePropertyByRef(iPos, EProperty.Relationship, ERelationship.Feature)
                        tt = hs.GetPropertyByRef(iPos, EProperty.DeviceType)
                        tt.ApiType = EApiType.Feature
                        hs.UpdatePropertyByRef(iPos, EProperty.DeviceType, tt)
                        ' The feature's previous root loses it and stays typed as a Device. If
                        ' that root ends with no children it is deleted, so no empty parent is
                        ' left behind.
                        If existRoot <> -1 Then
                            Dim existRootList As HashSet(Of Integer) = hs.GetPropertyByRef(existRoot, EProperty.AssociatedDevices)
                            If existRootList.Contains(iPos) Then existRootList.Remove(iPos)
                            hs.UpdatePropertyByRef(existRoot, EProperty.AssociatedDevices, existRootList)
                            hs.UpdatePropertyByRef(existRoot, EProperty.Relationship, ERelationship.Device)
                            tt = hs.GetPropertyByRef(existRoot, EProperty.DeviceType)
                            tt.ApiType = EApiType.Device
                            hs.UpdatePropertyByRef(existRoot, EProperty.DeviceType, tt)
                            If existRootList.Count = 0 Then
                                hs.DeleteDevice(existRoot)
                            End If
                        End If
                    End If
                Next

            Else

                ' In the feature branch sValue must be a single number. A negative number asks for
                ' a new parent device to be created, with its name built from the report's Source.
                Dim sSourceName As String = oReport.Source

                ' An empty value gets the "must have a parent" message, and any other non-numeric
                ' text is rejected as an invalid ref. Either way nothing is changed.
                If Not IsNumeric(sValue) Then
                    If sValue = "" Then
                        AjaxUpdate("PAGE_popmessage", sValue & " feature must have a parent device")
                    Else
                        AjaxUpdate("PAGE_popmessage", sValue & " is not a valid device ref")
                    End If
                    Exit Sub
                End If

                'needs to be a device
                Dim iParent As Integer = CInt(sValue)
                'replace 0 with add new device
                If iParent < 0 Then
                    ' Only negative input becomes 0, which the block below treats as the request
                    ' to create a new parent.
                    iParent = 0
                Else
                    ' An existing ref is accepted only if it is a root device. In every other case
                    ' iParent becomes -1, and all later changes are skipped.
                    If hs.DoesRefExist(iParent) Then
                        If hs.GetPropertyByRef(iParent, EProperty.Relationship) <> ERelationship.Device Then
                            iParent = -1
                            AjaxUpdate("PAGE_popmessage", sValue & " is not a valid parent device reference")
                        End If
                    Else
                        iParent = -1
                        AjaxUpdate("PAGE_popmessage", sValue & " does not exist")
                    End If
                End If

                'if no valid device refs then we create a new one
                'create a new device if needed
                If iParent = 0 Then
                    ' InStr is 1-based, so iStart - 1 is the length of the text before the first
                    ' colon. For example, "sensor:temp" gives the base "sensor" and a new device
                    ' named "sensor Parent", while a source without a colon is used whole.
                    Dim iStart As Integer = InStr(sSourceName, ":")
                    Dim sBase As String
                    If iStart > 0 Then
                        sBase = sSourceName.Substring(0, iStart - 1)
                    Else
                        sBase = sSourceName
                    End If
                    ' The ref returned by UseNextVirtualDevice replaces the 0. The page's display
                    ' priority and parent fields are then redrawn so they show the new parent.
                    iParent = hsCommon.UseNextVirtualDevice(sBase & " Parent", sBase, hsCommon.TypeFromSource(sSourceName), iParent, True)
                    'set it to be a group feature
                    SetFeatureDisplayPriority("1")
                    AjaxUpdate("SubDisplayPriorityDiv", SubDisplayPriorityEntry(oReport))
                    AjaxUpdate("SubParentEntry", SubParentEntry(iParent.ToString, oReport.PluginDevice))

                End If

                ' Skipped when validation set -1 or when no positive parent ref came back.
                If iParent > 0 Then

                    'now do we add or do we change an existing

                    Dim iCurrentParent As Integer = hsCommon.GetDeviceRefWithFeature(iRef)

                    ' A result of -1 is taken to mean the feature has no parent yet. The feature
                    ' is added to the parent's set, and the feature's own set becomes just the
                    ' parent.
                    If iCurrentParent = -1 Then

                        Dim sFeatureParentSet As HashSet(Of Integer) = hs.GetPropertyByRef(iParent, EProperty.AssociatedDevices)
                        sFeatureParentSet.Add(iRef)
                        hs.UpdatePropertyByRef(iParent, EProperty.AssociatedDevices, sFeatureParentSet)

                        Dim oChildren As New HashSet(Of Integer)
                        oChildren.Add(iParent)
                        hs.UpdatePropertyByRef(iRef, EProperty.AssociatedDevices, oChildren)
                        hs.UpdatePropertyByRef(iRef, EProperty.Relationship, ERelationship.Feature)
                        Dim tt As TypeInfo = hs.GetPropertyByRef(iRef, EProperty.DeviceType)
                        tt.ApiType = EApiType.Feature
                        hs.UpdatePropertyByRef(iRef, EProperty.DeviceType, tt)

                        ' When the parent has a receive entry, the first topic in its ref array is
                        ' registered in ParentDictionary. The parent display is then redrawn using
                        ' that topic with a ":X" suffix.
                        If Not ParentDictionary.ContainsKey(iParent) Then
                            If MQTTReceiveRefDictionary.ContainsKey(iParent) Then
                                Dim sTemp As String = MQTTReceiveRefDictionary(iParent)(0)
                                If sTemp <> "" Then
                                    If Not ParentDictionary.ContainsKey(sTemp) Then ParentDictionary.Add(sTemp, iParent)
                                    UpdateParentDisplay(sTemp & ":X", -1)
                                End If
                            End If
                        End If
                    Else

                        ' Delete Original Parent Group and it's record
                        Dim iOldChildrenSet As HashSet(Of Integer) = hs.GetPropertyByRef(iRef, EProperty.AssociatedDevices)
                        ' For a feature that already has a parent, its associations are searched
                        ' for the first ref whose relationship is Device. That ref is taken as the
                        ' old parent.
                        Dim bIsParent As Boolean = False
                        Dim iOldParent As Integer
                        If iOldChildrenSet IsNot Nothing Then
                            For Each iOldParent In iOldChildrenSet
                                If hs.GetPropertyByRef(iOldParent, EProperty.Relationship) = ERelationship.Device Then
                                    bIsParent = True
                                    Exit For
                                End If
                            Next
                        End If
                        ' The move happens only when an old parent was found and it differs from
                        ' the requested one, so picking the current parent again changes nothing.
                        If bIsParent AndAlso iOldParent <> iParent Then
                            iOldChildrenSet.Remove(iOldParent)
                            iOldChildrenSet.Add(iParent)
                            hs.UpdatePropertyByRef(iRef, EProperty.AssociatedDevices, iOldChildrenSet)
                            hs.UpdatePropertyByRef(iRef, EProperty.Relationship, ERelationship.Feature)
                            Dim tt As TypeInfo = hs.GetPropertyByRef(iRef, EProperty.DeviceType)
                            tt.ApiType = EApiType.Feature
                            hs.UpdatePropertyByRef(iRef, EProperty.DeviceType, tt)

                            ' The new parent gains the feature and keeps ApiType Device.
                            Dim sNewParentSet As HashSet(Of Integer) = hs.GetPropertyByRef(iParent, EProperty.AssociatedDevices)
                            sNewParentSet.Add(iRef)
                            hs.UpdatePropertyByRef(iParent, EProperty.AssociatedDevices, sNewParentSet)
                            tt = hs.GetPropertyByRef(iParent, EProperty.DeviceType)
                            tt.ApiType = EApiType.Device
                            hs.UpdatePropertyByRef(iParent, EProperty.DeviceType, tt)

                            ' The old parent's set is searched for this feature, and the feature
                            ' is removed only if it is actually listed there.
                            Dim iOldParentSet As HashSet(Of Integer) = hs.GetPropertyByRef(iOldParent, EProperty.AssociatedDevices)
                            bIsParent = False
                            For Each iChild As Integer In iOldParentSet
                                If iChild = iRef Then
                                    bIsParent = True
                                    Exit For
                                End If
                            Next
                            If bIsParent Then
                                iOldParentSet.Remove(iRef)
                                hs.UpdatePropertyByRef(iOldParent, EProperty.AssociatedDevices, iOldParentSet)
                                tt = hs.GetPropertyByRef(iOldParent, EProperty.DeviceType)
                                tt.ApiType = EApiType.Device
                                hs.UpdatePropertyByRef(iOldParent, EProperty.DeviceType, tt)
                            End If
                            ' An old parent with no children left is deleted. Its topic is found
                            ' by a reverse search of ParentDictionary, and its receive record is
                            ' saved as not accepted with ref -1. It is then dropped from
                            ' ParentDictionary and MQTTReceiveRefDictionary so nothing keeps the
                            ' deleted ref.
                            If iOldParentSet.Count < 1 Then
                                hs.DeleteDevice(iOldParent)
                                Dim sOldParentTopic As String = ""
                                For Each kvp As KeyValuePair(Of String, Integer) In ParentDictionary
                                    If kvp.Value = iOldParent Then
                                        sOldParentTopic = kvp.Key
                                        Exit For
                                    End If
                                Next
                                If sOldParentTopic <> "" Then
                                    If MQTTReceiveDictionary.ContainsKey(sOldParentTopic) Then
                                        Dim oOldReport As MqttReport = MQTTReceiveDictionary.Item(sOldParentTopic)
                                        oOldReport.Accept = False
                                        oOldReport.Ref = -1
                                        Database.SaveReceive(oOldReport)
                                    End If
                                    If ParentDictionary.ContainsKey(sOldParentTopic) Then ParentDictionary.Remove(sOldParentTopic)
                                    UpdateParentDisplay(sOldParentTopic & ":X", -1)
                                End If
                                If MQTTReceiveRefDictionary.ContainsKey(iOldParent) Then MQTTReceiveRefDictionary.Remove(iOldParent)
                            End If
                        End If

                    End If

                    ' The page's parent field is redrawn with the final parent ref, whichever path
                    ' led here.
                    AjaxUpdate("SubParentEntry", SubParentEntry(iParent.ToString, oReport.PluginDevice))

                End If

            End If

        Catch ex As Exception
            ' Any exception is logged together with the report's source and ref. Property updates
            ' already applied before the failure stay in place.
            hsCommon.hsWritelogEx(PLUGIN_NAME, "UpdateParentGroup " & oReport.Source & " " & oReport.Ref.ToString, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Replaces the receive (command) topic tied to a send entry. The old expanded topic is removed
    ''' from the dictionaries and the database before the new one is registered under the same ref.
    ''' </summary>
    Private Sub UpdateCommandTopic(iRef As Integer, sTopic As String)
        Dim oReport As New MqttReport
        Dim sTemp As String
        sTemp = hsCommon.TrimAll(sTopic)
        ' Nothing happens when iRef has no send entry.
        If MQTTSendDictionary.TryGetValue(iRef, oReport) Then

            ' The old expanded topic is computed before Source is overwritten. It serves as the
            ' key for the removals below and for UpdateExpress.
            Dim sOldExpand As String = ExpandedTopic(oReport.Source, oReport)

            'remove any existing receive topic (should be at most 1)
            Dim oOldReport As New MqttReport
            ' The previous receive entry is keyed by the expanded Source and is removed from
            ' both the dictionary and the database.
            If MQTTReceiveDictionary.TryGetValue(sOldExpand, oOldReport) Then
                MQTTReceiveDictionaryRemove(sOldExpand)
                Database.DeleteSourceRecord(sOldExpand)
            End If

            ' For a connected plugin device, the device behind the removed receive entry is
            ' deleted along with its parent link. This runs only when that entry's Ref is not -1.
            If oReport.PluginDevice <> Enums.PluginDevice.Unconnected Then
                Dim Ref As Integer = oOldReport.Ref
                If Ref <> -1 Then
                    DeleteDeviceAndParentLink(Ref, False) 'delete the previous plugin device and remove the parent child link
                End If
            End If

            'remove any existing receive ref
            Dim sTempArray() As String
            ' A ref can map to several subscribed topics. A one-element array is dropped entirely,
            ' whichever topic it holds.
            If MQTTReceiveRefDictionary.ContainsKey(iRef) Then
                sTempArray = MQTTReceiveRefDictionary.Item(iRef)
                If sTempArray.Length = 1 Then
                    MQTTReceiveRefDictionary.Remove(iRef)
                Else
                    ' The copy is one element shorter than the original, and k stops writes from
                    ' running past its end. For example, {"a","b","c"} with the old topic "b"
                    ' becomes {"a","c"}.
                    Dim sTempArray2 As String() = New String(sTempArray.Length - 2) {}
                    Dim k As Integer = 0
                    For Each sTemp2 As String In sTempArray
                        If sTemp2 <> sOldExpand Then
                            If k < sTempArray2.Length Then
                                sTempArray2(k) = sTemp2
                                k += 1
                            End If
                            iAssocTableSize += 1
                        End If
                    Next
                    MQTTReceiveRefDictionary.Remove(iRef)
                    MQTTReceiveRefDictionary.Add(iRef, sTempArray2)
                End If
            End If

            'update the receive topic
            Dim sSubscribeTopic As String = ExpandedTopic(sTemp, oReport)
            ' A topic currently used as a parent key is moved one level up first, so this report
            ' can take the topic as a plain receive entry.
            FixParentTopic(sSubscribeTopic)
            ' Source keeps the trimmed, unexpanded text, while the dictionary keys use the
            ' expanded form.
            oReport.Source = sTemp

            'add new receive topic
            If Not MQTTReceiveDictionary.ContainsKey(sSubscribeTopic) Then MQTTReceiveDictionaryAdd(sSubscribeTopic, oReport)
            'update the reference
            If MQTTReceiveRefDictionary.ContainsKey(iRef) Then
                ' The new topic is appended by growing the array by one element. For example,
                ' {"a"} becomes {"a", new topic}. The entry is then replaced in the dictionary.
                sTempArray = MQTTReceiveRefDictionary.Item(iRef)
                If sTempArray Is Nothing OrElse sTempArray.Length = 0 Then
                    MQTTReceiveRefDictionary.Remove(iRef)
                    MQTTReceiveRefDictionary.Add(iRef, {sSubscribeTopic})
                Else
                    ReDim Preserve sTempArray(sTempArray.Length)
                    sTempArray(sTempArray.Length - 1) = sSubscribeTopic
                    MQTTReceiveRefDictionary.Remove(iRef)
                    MQTTReceiveRefDictionary.Add(iRef, sTempArray)
                End If
            Else
                MQTTReceiveRefDictionary.Add(iRef, {sSubscribeTopic})
            End If

            ' Called only after every dictionary already holds the new topic, and it receives both
            ' the old and the new expanded keys.
            UpdateExpress(sOldExpand, sSubscribeTopic, oReport)

            ' Any record already stored under the new topic is deleted before the report is saved.
            Database.DeleteSourceRecord(sSubscribeTopic)
            Database.SaveNonPlugin(oReport)

            ' Tells later code that the send-side lookups need rebuilding.
            gSendRebuildNeeded = True

        End If

        Return

    End Sub

    ''' <summary>
    ''' Moves a parent registration away from a topic that is about to become an ordinary
    ''' subscription, and gives it the topic one level up. For example, "home/room/temp" moves to
    ''' "home/room", and a single-level topic "temp" moves to "temp_Parent".
    ''' </summary>
    Private Sub FixParentTopic(sSubTopic As String)


        If ParentDictionary.ContainsKey(sSubTopic) Then
            Dim iRef As Integer = ParentDictionary.Item(sSubTopic)
            ParentDictionary.Remove(sSubTopic)
            ' Every ParentDictionary key is expected to have a receive entry, because Item throws
            ' when the key is missing.
            Dim oReport As MqttReport = MQTTReceiveDictionary.Item(sSubTopic)
            'the acutal plugin device cannot be a device link
            If oReport.PluginDevice = Enums.PluginDevice.Parent_Link Then
                oReport.PluginDevice = Enums.PluginDevice.Field
                oReport.Accept = False
                oReport.Ref = -1
                Database.SaveReceive(oReport)
            End If
            'if acting like a parent then use second TLS as link however only if not a device_number
            Dim tempArray As String() = sSubTopic.Split("/"c)
            ' ReDim Preserve to Length - 2 drops the last topic level. Join then rebuilds the
            ' shorter path.
            If tempArray.Length > 1 Then
                ReDim Preserve tempArray(tempArray.Length - 2)
            Else
                ReDim Preserve tempArray(0)
                tempArray(0) &= "_Parent"
            End If
            Dim sParentTopic As String = Join(tempArray, "/")
            If Not ParentDictionary.ContainsKey(sParentTopic) Then ParentDictionary.Add(sParentTopic, iRef)
            If oReport.PluginDevice <> Enums.PluginDevice.Unconnected Then   'this is important cause the downstream assumes that if the plugin device topic exist then the parent subscribed topic exist
                ' A new accepted Parent_Link receive entry carrying the parent's ref is created at
                ' the higher topic and saved, unless one already exists there.
                If Not MQTTReceiveDictionary.ContainsKey(sParentTopic) Then
                    Dim oNewReport As New MqttReport
                    With oNewReport
                        .Init()
                        .Ref = iRef
                        .Accept = True
                        .PluginDevice = Enums.PluginDevice.Parent_Link
                        .Source = sParentTopic
                    End With
                    MQTTReceiveDictionaryAdd(sParentTopic, oNewReport)
                    Database.SaveReceive(oNewReport)
                End If
            End If
        End If


    End Sub
    ''' <summary>
    ''' Sets the publish topic of a send entry. Blank input falls back to DefaultTopic, except when
    ''' the entry goes to InfluxDB or every history goes to InfluxDB, in which case the topic stays
    ''' blank.
    ''' </summary>
    Private Sub UpdateStatusTopic(iRef As Integer, sTopic As String)
        Dim oReport As New MqttReport
        Dim sTemp As String
        sTemp = hsCommon.TrimAll(sTopic)
        If MQTTSendDictionary.TryGetValue(iRef, oReport) Then
            If sTemp = "" AndAlso (Not oReport.InfluxDB AndAlso Not gDeviceHistoryAll = HistorySaveOption.AllInInfluxDB) Then
                oReport.Topic = DefaultTopic(iRef)
            Else
                oReport.Topic = sTemp
            End If
            ' Only a non-empty topic is added to the send list and taken out of EventBlacklist. A
            ' failure during that removal is logged, not raised.
            If oReport.Topic <> "" Then
                Dim sTopic2 As String = ExpandSendTopic(oReport)
                'add to list of topics to send
                AddToMQTTSendTopicList(sTopic2)
                Try
                    If EventBlacklist.Contains(oReport.Ref) Then
                        EventBlacklist.Remove(oReport.Ref)
                    End If
                Catch ex As Exception
                    hsCommon.hsWritelog("branelorMQTT Debug", "UpdateStatusTopic EventBlacklist Update failed for " & oReport.Ref.ToString)
                End Try
            End If
            ' The report is saved and a rebuild is flagged even when the topic ends up empty.
            Database.SaveNonPlugin(oReport)
            gSendRebuildNeeded = True
        End If
        Return

    End Sub

    ''' <summary>
    ''' The payload template is stored exactly as given, without the TrimAll applied by the topic
    ''' setters, and no rebuild flag is set.
    ''' </summary>
    Private Sub UpdatePayloadTopic(iRef As Integer, sTopic As String)

        Dim oReport As New MqttReport
        Dim sTemp As String = sTopic
        If MQTTSendDictionary.TryGetValue(iRef, oReport) Then
            oReport.Template = sTemp
            Database.SaveNonPlugin(oReport)
        End If
        Return

    End Sub

    ''' <summary>
    ''' Returns True when device properties were refreshed, so the caller knows the device state
    ''' changed. The URL case also returns True, from its early exit.
    ''' </summary>
    Private Function UpdatePluginTopic(sSource As String, sValue As String) As Boolean

        Dim bStateUpdate As Boolean = False
        Try


            Dim oReport As New MqttReport
            Dim sTemp As String = hsCommon.TrimAll(sValue)

            Dim sOldTopic As String = ""
            If MQTTReceiveDictionary.TryGetValue(sSource, oReport) Then

                ' The old expanded topic is removed from the send list while Topic still holds the
                ' old value, because ExpandSendTopic reads Topic.
                If oReport.Topic <> "" Then
                    sOldTopic = ExpandSendTopic(oReport)
                    If MQTTSendTopicList.Contains(sOldTopic) Then
                        MQTTSendTopicList.Remove(sOldTopic)
                    End If
                End If

                oReport.Topic = hsCommon.TrimAll(sValue)
                Database.SaveReceive(oReport)
                Dim iRef As Integer = oReport.Ref

                'if either old or new topic is null then need to update device props
                If sOldTopic = "" OrElse sTemp = "" Then
                    ' Going from no publish topic to one, or from one to none, changes the
                    ' device's properties. This refresh is reported as a state update.
                    hsCommon.UpdateDeviceProperties(oReport, False)
                    bStateUpdate = True
                End If

                'URL is a weird situation so because the sent topic and the subscribed topic are the same the control is never shown because
                'the subscribed topic is always the last value of the sent topic.  The following we just set a test variable that forces a device update
                'During the send control update the if is reset so that an echo of the send control to the send mqtt will not cause a loop
                If sTemp = "" AndAlso sSource.StartsWith("URL/") Then
                    ' All existing controls are replaced by one Send button. The early return
                    ' skips the segment rebuild and any send-list registration.
                    hs.ClearStatusControlsByRef(oReport.Ref)
                    Dim scNew As New StatusControl(EControlType.Button)
                    scNew.IsRange = False 'mark as non-range
                    scNew.TargetValue = 2147483647    'unique number
                    scNew.Label = "Send"  'label must be unique
                    hs.AddStatusControlToFeature(oReport.Ref, scNew)
                    Return True
                End If

                ' Every other topic change asks for a segment rebuild.
                gSegmentRebuildNeeded = True

                If oReport.Topic <> "" Then
                    'PubTable Stuff
                    Dim sNewTopic As String = ExpandSendTopic(oReport)
                    ' The new topic gives up any parent registration before it is added to the
                    ' send list.
                    FixParentTopic(sNewTopic)
                    AddToMQTTSendTopicList(sNewTopic)
                    Try
                        If EventBlacklist.Contains(oReport.Ref) Then
                            EventBlacklist.Remove(oReport.Ref)
                        End If
                    Catch ex As Exception
                        hsCommon.hsWritelog("branelorMQTT Debug", "UpdatePluginTopic EventBlacklist Update failed for " & oReport.Ref.ToString)
                    End Try
                End If

            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "UpdatePluginTopic " & sSource, ex)
        End Try

        Return bStateUpdate

    End Function

    ''' <summary>
    ''' Overwrites slot 2 of the receive entry's Regex array with the value normalized by
    ''' CheckToInteger. An array shorter than three elements throws, and the exception is logged.
    ''' </summary>
    Private Sub SubUpdateMatch(sSource As String, sValue As String)

        Try
            Dim oReport As New MqttReport

            If MQTTReceiveDictionary.TryGetValue(sSource, oReport) Then
                Dim sTemp2() As String = oReport.Regex
                sTemp2(2) = hsCommon.CheckToInteger(sValue)
                oReport.Regex = sTemp2

                Database.SaveReceive(oReport)
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SubUpdateMatch " & sSource, ex)
        End Try


    End Sub

    ''' <summary>
    ''' The send-side match setter: it writes the same slot 2 but saves through SaveNonPlugin.
    ''' </summary>
    Private Sub PubUpdateMatch(iRef As Integer, sValue As String)

        Try
            Dim oReport As New MqttReport

            If MQTTSendDictionary.TryGetValue(iRef, oReport) Then
                Dim sTemp2() As String = oReport.Regex
                sTemp2(2) = hsCommon.CheckToInteger(sValue)
                oReport.Regex = sTemp2
                Database.SaveNonPlugin(oReport)
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "PubUpdateMatch " & iRef.ToString, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Slot 1 of the receive entry's Regex array takes the extract text unchanged.
    ''' </summary>
    Private Sub SubUpdateExtract(sSource As String, sValue As String)

        Try
            Dim oReport As New MqttReport

            If MQTTReceiveDictionary.TryGetValue(sSource, oReport) Then
                Dim sTemp2() As String = oReport.Regex
                sTemp2(1) = sValue
                oReport.Regex = sTemp2
                Database.SaveReceive(oReport)
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SubUpdateExtract " & sSource, ex)
        End Try

    End Sub

    ''' <summary>
    ''' The send-side counterpart of the extract setter, which writes slot 1.
    ''' </summary>
    Private Sub PubUpdateExtract(iRef As Integer, sValue As String)
        Try
            Dim oReport As New MqttReport
            If MQTTSendDictionary.TryGetValue(iRef, oReport) Then
                Dim sTemp2() As String = oReport.Regex
                sTemp2(1) = sValue
                oReport.Regex = sTemp2
                Database.SaveNonPlugin(oReport)
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "PubUpdateExtract " & iRef.ToString, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Slot 0 of the receive entry's Regex array takes the pattern text unchanged.
    ''' </summary>
    Private Sub SubUpdatePattern(sSource As String, sValue As String)


        Try
            Dim oReport As New MqttReport

            If MQTTReceiveDictionary.TryGetValue(sSource, oReport) Then
                Dim sTemp2() As String = oReport.Regex
                sTemp2(0) = sValue
                oReport.Regex = sTemp2
                Database.SaveReceive(oReport)
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SubUpdatePattern " & sSource, ex)
        End Try


    End Sub

    ''' <summary>
    ''' The send-side pattern setter, which writes slot 0 and saves through SaveNonPlugin.
    ''' </summary>
    Private Sub PubUpdatePattern(iRef As Integer, sValue As String)

        Try
            Dim oReport As New MqttReport

            If MQTTSendDictionary.TryGetValue(iRef, oReport) Then
                Dim sTemp2() As String = oReport.Regex
                sTemp2(0) = sValue
                oReport.Regex = sTemp2
                Database.SaveNonPlugin(oReport)
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "PubUpdatePattern " & iRef.ToString, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Blanks the manual source and ref entry fields on the page.
    ''' </summary>
    Private Sub ClearManTable()
        AjaxUpdate("ManSourceEntry", ManSourceEntry(""))
        AjaxUpdate("ManRefEntry", ManRefEntry(""))
    End Sub

    ''' <summary>
    ''' Resets every send-table entry field. The template, QOS and retain fields return to the
    ''' global defaults instead of blanks, and the change and status type fields get Nothing.
    ''' </summary>
    Private Sub ClearPubTable()
        AjaxUpdate("PubRefEntry", PubRefEntry(""))
        AjaxUpdate("PubTopicEntry", PubTopicEntry(""))
        AjaxUpdate("PubPatternEntry", PubPatternEntry(""))
        AjaxUpdate("PubReplaceEntry", PubReplaceEntry(""))
        AjaxUpdate("PubExtractEntry", PubExtractEntry(""))
        AjaxUpdate("PubExpressionEntry", PubExpressionEntry(""))
        AjaxUpdate("PubChangeEntry", PubChangeEntry(Nothing))
        AjaxUpdate("PubTemplateEntry", PubTemplateEntry(gDefaultPayloadTemplate))
        AjaxUpdate("PubTagEntry", PubTagEntry(""))
        AjaxUpdate("PubInterfaceEntry", PubInterfaceEntry(""))
        AjaxUpdate("PubQOSEntry", PubQOSEntry(gDefaultQOS))
        AjaxUpdate("PubRetainEntry", PubRetainEntry(gDefaultRetain))
        AjaxUpdate("PubSubEntry", PubSubEntry(""))
        AjaxUpdate("PubStatusTypeEntry", PubStatusTypeEntry(Nothing))
    End Sub

#End Region
End Class
