Imports System.IO
Imports HomeSeer.PluginSdk.Devices

Partial Friend Class MQTTASP

#Region "Postback"

    ''' <summary>
    ''' Acts on one posted control of the MQTT page or its popups. The posted text is MyPageId, the
    ''' control name, "=", then the value as typed, so only the first "=" splits and a publication
    ''' list row "topic=payload" keeps its own. Checkboxes post "true"/"false" and radios and
    ''' dropdowns the index of the option. The element updates made here go back to the browser
    ''' with its next poll.
    ''' </summary>
    Public Sub postBackProcThread(ByVal data As String)
        ' sID and sValue are declared outside the Try so the Catch can log them; they stay blank
        ' if the split fails.
        Dim sID As String = ""
        Dim sValue As String = ""

        Try
            dPostbackDate = Now

            ' InStr counts from 1. With MyPageId "P7" and data "P7Foo=a=b", i is 6, sID is
            ' Substring(2, 6 - 2 - 1) = "Foo" and sValue is Substring(6) = "a=b".
            Dim i As Integer = InStr(data, "=", CompareMethod.Binary)
            If i = 0 OrElse Not data.StartsWith(MyPageId) Then Exit Sub
            sID = data.Substring(MyPageId.Length, i - MyPageId.Length - 1)
            sValue = data.Substring(i)
            If sID = "" Then Exit Sub

            ' UPDATECOUNTS, the browser's poll, is handled and left before the iEditRef lookup and
            ' the dispatch below.
            If sID = UPDATECOUNTS Then
                ' The connection status is redrawn on every fifth poll.
                iUpdateCountsMod = (iUpdateCountsMod + 1) Mod 5
                ' The counter runs 1, 2, 3, 4, 0 and redraws the connection time when it reaches
                ' 0, but never while the edit popup is open.
                If iUpdateCountsMod = 0 AndAlso Not bEditPopup Then AjaxUpdate(MQTTBROKERCONNECTDIV, ConnectTime())
                Exit Sub
            End If

            ' The popup shows one link. Its device is the selected ref or the ref of its topic.
            If bEditPopup AndAlso iEditRef = -1 Then
                If IsNumeric(sEditSelect) Then
                    iEditRef = CInt(sEditSelect)
                ElseIf MQTTReceiveDictionary.ContainsKey(sEditTopic) Then
                    iEditRef = MQTTReceiveDictionary(sEditTopic).Ref
                End If
            End If

            ' Table rows are one letter and the row number, such as "A12".
            If sID.Length > 1 AndAlso Char.IsUpper(sID, 0) AndAlso IsNumeric(sID.Substring(1)) AndAlso Not sID.Substring(1).Contains(".") Then
                RowPostBack(sID.Substring(0, 1), CInt(sID.Substring(1)), sValue)
            ElseIf Not AssociationPostBack(sID, sValue) Then
                If Not EditPostBack(sID, sValue) Then
                    If Not PublishPostBack(sID, sValue) AndAlso Not HistoryPostBack(sID, sValue) Then SettingPostBack(sID, sValue)
                End If
            End If

        Catch ex As Exception
            ' The error goes to the debug log with the control and value that caused it.
            hsCommon.hsWritelogEx("branelorMQTT Debug", "MQTT postBackProcThread " & sID & "=" & sValue, ex)
        End Try

    End Sub

    ''' <summary>
    ''' The per-row controls of the Associations table. arrIndex(row) holds
    ''' Topic~Ref~(true for a non-plugin HS device row)~Trigger for the rows of the last build.
    ''' </summary>
    Private Sub RowPostBack(ByVal sCell As String, ByVal iRow As Integer, ByVal sValue As String)
        ' sRow is the row number as text, appended to the div names of the cells redrawn below.
        Dim sRow As String = iRow.ToString

        ' Publication list rows are numbered in arrPubList and are handled before arrIndex is
        ' checked, so they work even when no Associations table was built.
        If sCell = PUBLISTCELL Then
            ' A row past the end of the list is a new message.
            If arrPubList Is Nothing OrElse iRow > arrPubList.Length - 1 Then ReDim Preserve arrPubList(iRow)
            arrPubList(iRow) = sValue
            SavePublist()
            PubListTableUpdate()
            Exit Sub
        End If

        ' A row outside the last build, or an empty one, is ignored, as is a row whose record has
        ' left its dictionary since the build.
        If arrIndex Is Nothing OrElse iRow > arrIndex.Length - 1 OrElse arrIndex(iRow) Is Nothing Then Exit Sub
        ' Only the first three parts are read here; the trigger part is not used.
        Dim sParts() As String = arrIndex(iRow).Split("~"c)
        Dim sSource As String = sParts(0)
        Dim iRef As Integer = CInt(sParts(1))
        Dim bNonPlugin As Boolean = (sParts(2) = MQTTSEND)
        Dim oMQTT As MqttReport = Nothing
        ' Non-plugin rows find their record by ref in MQTTSendDictionary, and plugin rows find
        ' theirs by topic in MQTTReceiveDictionary.
        If bNonPlugin Then
            If Not MQTTSendDictionary.TryGetValue(iRef, oMQTT) Then Exit Sub
        Else
            If Not MQTTReceiveDictionary.TryGetValue(sSource, oMQTT) Then Exit Sub
        End If
        Dim bChecked As Boolean = (sValue = MQTTSEND)

        Select Case sCell
            Case ACCEPTCELL
                ' Ticking hands the work to the edit entry by ref for a non-plugin device, or to
                ' PopulatePluginTable for a topic; neither path sets or saves the flag here.
                If bChecked Then
                    If bNonPlugin Then
                        EditRefEntry(iRef.ToString)
                    Else
                        PopulatePluginTable(sSource)                'the HS device is made here
                    End If
                Else
                    ' Clearing the association of a topic removes the device made for it.
                    oMQTT.Accept = False
                    ' A non-plugin device keeps its HomeSeer device: only its record is saved and
                    ' the segment dictionaries are marked for rebuild.
                    If bNonPlugin Then
                        SaveNonPlugin(oMQTT)
                        gSendRebuildNeeded = True
                        AjaxUpdate(TOPICDIV & sRow, HSTopicEntry(oMQTT, sRow))
                    Else
                        ' The order matters. The device and its parent link go first, then the ref
                        ' dictionary entry, which needs the old Ref, and only then is Ref set to
                        ' -1 so the saved record points at no device.
                        If oMQTT.Ref <> -1 Then
                            DeleteDeviceAndParentLink(oMQTT.Ref, False)
                            RemoveFromMQTTRefDictionary(oMQTT.Ref, sSource)
                            oMQTT.Ref = -1
                        End If
                        oMQTT.Accept = False
                        SaveReceive(oMQTT)
                        AjaxUpdate(TOPICDIV & sRow, TopicEntry(oMQTT, sRow))
                        AjaxUpdate(REFDIV & sRow, RefEntry(oMQTT, sRow))
                    End If
                    ' The accept cell is redrawn for both kinds of row.
                    AjaxUpdate(ACCEPTDIV & sRow, AcceptEntry(oMQTT, sRow, ""))
                End If

            Case REFCELL
                UpdateRefNumber(sSource, sValue)

            Case EXPRESSCELL
                Dim sOld As String = ""
                If bChecked Then
                    ' Only one record may express a topic root.
                    sOld = CheckExpressDuplicate(sSource, oMQTT)
                    If sOld <> "" Then
                        AjaxUpdate(POPMESSAGE, "Express is already set for " & sOld)
                        ' On a clash the user sees which record holds the root, and this record is
                        ' saved with Express off.
                        bChecked = False
                    End If
                End If
                oMQTT.Express = bChecked
                ' The topic goes in as UpdateExpress's second argument when turning on and as its
                ' first when turning off. The record is saved before ManageExpress runs.
                If bChecked Then UpdateExpress("", sSource, oMQTT) Else UpdateExpress(sSource, "", oMQTT)
                If bNonPlugin Then SaveNonPlugin(oMQTT) Else SaveReceive(oMQTT)
                ManageExpress(oMQTT)

            Case REJECTCELL
                oMQTT.Reject = bChecked
                If bNonPlugin Then SaveNonPlugin(oMQTT) Else SaveReceive(oMQTT)
                ' Rejecting redraws the whole table, not just the row.
                AssocTableUpdate()

            Case OBSOLETECELL
                If bChecked Then
                    ' The Contains check keeps a topic from being listed twice.
                    If Not ObsoleteList.Contains(sSource) Then ObsoleteList.Add(sSource)
                Else
                    ObsoleteList.Remove(sSource)
                End If
                AjaxUpdate(OBSOLETEHEADERDIV, ObsoleteHeader())

            Case PLUGINTOPICCELL
                ' The topic cell is redrawn only when UpdatePluginTopic returns True.
                If UpdatePluginTopic(sSource, sValue) Then AjaxUpdate(TOPICDIV & sRow, TopicEntry(oMQTT, sRow))

            Case NONPLUGINCMNDCELL
                ' The three non-plugin cells address the device by ref and pass the typed text on.
                UpdateCommandTopic(iRef, sValue)

            Case NONPLUGINTOPICCELL
                UpdateStatusTopic(iRef, sValue)

            Case NONPLUGINCPAYLOADCELL
                UpdatePayloadTopic(iRef, sValue)

            ' The three flags share one save, which goes to the non-plugin or plugin store
            ' according to the row kind.
            Case HISTORYCELL, CHARTCELL, INFLUXCELL
                If sCell = HISTORYCELL Then
                    oMQTT.History = bChecked
                ElseIf sCell = CHARTCELL Then
                    oMQTT.Chart = bChecked
                    ' The device's next value goes to SQLite (or no longer), as the start-up fill lists it.
                    If bChecked OrElse gDeviceHistoryAll = HistorySaveOption.AllInSQLite Then Espresense.AddSqliteRecording(oMQTT.Ref) Else SQLiteDeviceList.Remove(oMQTT.Ref)
                Else
                    oMQTT.InfluxDB = bChecked
                End If
                If bNonPlugin Then SaveNonPlugin(oMQTT) Else SaveReceive(oMQTT)
                ' The InfluxDB field dictionary is rebuilt only for InfluxDB changes, and only
                ' after the save.
                If sCell = INFLUXCELL Then RebuildInfluxFieldDictionary()

        End Select

    End Sub

    ''' <summary>
    ''' Filters, sorting and paging of the Associations tab. Returns False for an id it does not
    ''' know.
    ''' </summary>
    Private Function AssociationPostBack(ByVal sID As String, ByVal sValue As String) As Boolean
        ' bChecked is true only when the value equals MQTTSEND.
        Dim bChecked As Boolean = (sValue = MQTTSEND)

        ' With sSort "Ref" and sDirection "", a click on Ref sets sDirection to "R" and a second
        ' click sets it back to "". A click on Topic then makes pSort "Ref" and sSort "Topic" and
        ' keeps the direction.
        If sID.StartsWith(ASORT) Then
            ' Pressing the sorted column again turns the direction.
            Dim sKey As String = sID.Substring(ASORT.Length)
            If sKey = sSort Then
                If sDirection = "" Then sDirection = "R" Else sDirection = ""
            Else
                pSort = sSort
                sSort = sKey
            End If
            ' The globals and the INI keep the sort so MQTT_ASP restores it on the next page
            ' build; each value is saved inside double quotes.
            gMQTTSortKey = sSort
            gMQTTSortDirection = sDirection
            gPriorSortKey = pSort
            hs.SaveINISetting(GENERAL, MQTTSORTKEY, """" & sSort & """", MQTT_INI_FILE)
            hs.SaveINISetting(GENERAL, MQTTSORTDIRECTION, """" & sDirection & """", MQTT_INI_FILE)
            hs.SaveINISetting(GENERAL, PRIORSORTKEY, """" & pSort & """", MQTT_INI_FILE)
            ' The header is rebuilt before the table so both show the new sort.
            sAssociationTableHeader = AssociationTableHeader()
            AssocTableUpdate()
            Return True
        End If

        If sID.StartsWith(SEGMENTFILTER) OrElse sID.StartsWith(DEVICEFILTER) Then
            ' The name carries the tab digit and then the filter number, such as SegmentFilter012.
            ' The posted index picks from the same sorted list FilterPulldown showed.
            Dim bSegment As Boolean = sID.StartsWith(SEGMENTFILTER)
            ' For SegmentFilter012 the substring after the prefix skips the tab digit 0, so
            ' iFilter is 12 and the slot used is 11.
            Dim iFilter As Integer = CInt(sID.Substring(If(bSegment, SEGMENTFILTER, DEVICEFILTER).Length + 1))
            Dim oList As New SortedSet(Of String)
            ' "" sorts first in the set, so option 0 clears the filter; the set also drops
            ' duplicate entries.
            oList.Add("")
            Dim oDictionary() As List(Of String) = If(bSegment, SegmentDictionary, DeviceFilterDictionary)
            If oDictionary(iFilter - 1) IsNot Nothing Then oList.UnionWith(oDictionary(iFilter - 1))
            Dim sFilter As String = ""
            ' A non-numeric value, or one past the end of the list, leaves sFilter blank, which
            ' clears the filter.
            If IsNumeric(sValue) AndAlso CInt(sValue) < oList.Count Then sFilter = oList(CInt(sValue))
            If bSegment Then gFilter(iFilter - 1) = sFilter Else gDeviceFilter(iFilter - 1) = sFilter
            ' The INI key is the prefix and the filter number, without the tab digit.
            hs.SaveINISetting(GENERAL, If(bSegment, SEGMENTFILTER, DEVICEFILTER) & iFilter.ToString, """" & sFilter & """", MQTT_INI_FILE)
            Return True
        End If

        Select Case sID
            Case RANDOCHECKBOXES, HANDDCHECKBOXES
                ' The boxes ask to exclude the columns, so they are the inverse of the flags.
                If sID = RANDOCHECKBOXES Then gRandOcheckboxes = Not bChecked Else gHandDcheckboxes = Not bChecked
                ' The INI stores the box state, 1 for ticked, while the flag holds its inverse.
                hs.SaveINISetting(GENERAL, sID, If(bChecked, "1", "0"), MQTT_INI_FILE)
                sAssociationTableHeader = AssociationTableHeader()
                AssocTableUpdate()
            Case SHOWREJECTED
                gShowRejected = bChecked
                ' The setting is saved but the table is not redrawn here.
                hs.SaveINISetting(GENERAL, SHOWREJECTED, If(bChecked, "1", "0"), MQTT_INI_FILE)
            Case SHOWASSOCIATIONS
                ' Pending filter rebuilds run before the table is drawn.
                CheckFilterRebuild()
                AssocTableUpdate()
            Case PREVPAGE, NEXTPAGE, PAGENUM
                ' With iDisplayRow 50 and iRowPerPage 25, previous gives 25 and next gives 75.
                ' PAGENUM takes the typed row; a non-numeric value leaves the row as it was, and
                ' both divs are still redrawn.
                If sID = PREVPAGE Then
                    iDisplayRow -= iRowPerPage
                ElseIf sID = NEXTPAGE Then
                    iDisplayRow += iRowPerPage
                ElseIf IsNumeric(sValue) Then
                    iDisplayRow = CInt(sValue)
                End If
                AjaxUpdate(ASSOCWINDOWDIV, AssociationRows())
                AjaxUpdate(PAGENUMDIV, DisplayRowEntry())
            Case OBSOLETEBUTTON
                For Each sTopic As String In ObsoleteList
                    RemoveObsolete(sTopic, False, False)
                Next
                AssocTableUpdate()
            Case Else
                ' The filter controls of the tabs end in the tab digit.
                Select Case Left(sID, sID.Length - 1)
                    Case SHOWONLYACCEPTED
                        gShowOnlyAccepted = bChecked
                        hs.SaveINISetting(GENERAL, SHOWONLYACCEPTED, If(bChecked, "1", "0"), MQTT_INI_FILE)
                    Case SHOWHOMESEERSOURCED
                        gShowHomeseerSourced = bChecked
                        hs.SaveINISetting(GENERAL, SHOWHOMESEERSOURCED, If(bChecked, "1", "0"), MQTT_INI_FILE)
                    Case SHOWMQTTSOURCED
                        gShowMQTTSourced = bChecked
                        hs.SaveINISetting(GENERAL, SHOWMQTTSOURCED, If(bChecked, "1", "0"), MQTT_INI_FILE)
                    Case SEARCHFILTER
                        gSearchFilter = sValue
                        hs.SaveINISetting(GENERAL, SEARCHFILTER, sValue, MQTT_INI_FILE)
                    Case CLEARDEVICEFILTER
                        For i As Integer = 0 To gDeviceFilter.Length - 1
                            gDeviceFilter(i) = ""
                            ' Each cleared filter is saved as an empty quoted string under its
                            ' numbered key.
                            hs.SaveINISetting(GENERAL, DEVICEFILTER & (i + 1).ToString, """""", MQTT_INI_FILE)
                        Next
                        RedrawDeviceFilters()
                    Case REBUILDDEVICEFILTER
                        BuildDeviceDictionary()
                        RedrawDeviceFilters()
                    Case CLEARTOPICFILTER
                        For i As Integer = 0 To gFilter.Length - 1
                            gFilter(i) = ""
                            hs.SaveINISetting(GENERAL, SEGMENTFILTER & (i + 1).ToString, """""", MQTT_INI_FILE)
                        Next
                        RedrawTopicFilters()
                    Case REBUILDTOPICFILTER
                        BuildSegmentDictionaries()
                        RedrawTopicFilters()
                    Case Else
                        ' An unknown id returns False here and goes on to EditPostBack.
                        Return False
                End Select
                ' Any id in this branch whose text begins with Show also redraws the category
                ' filters.
                If sID.StartsWith("Show") Then RedrawCategoryFilters()
        End Select
        Return True
    End Function

    ''' <summary>
    ''' The Edit tab and the edit popup: the subscribe side works on the topic sEditTopic and the
    ''' publish side on the device iEditRef. Returns False for an id it does not know.
    ''' </summary>
    Private Function EditPostBack(ByVal sID As String, ByVal sValue As String) As Boolean
        ' The subscribe record is looked up by sEditTopic and the publish record by iEditRef on
        ' every call. A missing key leaves the variable Nothing, and each case that needs a record
        ' checks for it.
        Dim bChecked As Boolean = (sValue = MQTTSEND)
        Dim oSub As MqttReport = Nothing
        Dim oPub As MqttReport = Nothing
        MQTTReceiveDictionary.TryGetValue(sEditTopic, oSub)
        MQTTSendDictionary.TryGetValue(iEditRef, oPub)

        Select Case sID
            Case MANREF, PUBREF
                EditRefEntry(sValue)
            Case MANSOURCE
                ' Picking a source empties the publish fields first, then fills the edit page for
                ' that topic.
                ClearPubTable()
                PopulatePluginTable(sValue)
            Case MANDELETE
                ' A plugin topic goes with its device; a non-plugin device only loses its topic.
                If oSub IsNot Nothing AndAlso oSub.PluginDevice <> 0 Then
                    If oSub.Ref <> -1 Then DeleteDeviceAndParentLink(oSub.Ref, False)
                    RemoveObsolete(sEditTopic, False, False)
                ElseIf oPub IsNot Nothing Then
                    UpdateCommandTopic(iEditRef, "")
                End If
                ' After a delete all three field groups are cleared and both edit targets are
                ' reset, so later posts address no record.
                ClearManTable()
                ClearSubTable()
                ClearPubTable()
                iEditRef = -1
                sEditTopic = ""
            Case CHANGESOURCEREF
                ' A numeric value is a new ref for the subscribe record; any other text becomes
                ' the command topic of the publish device.
                If IsNumeric(sValue) Then
                    If oSub IsNot Nothing Then UpdateSubRef(oSub, sValue)
                Else
                    UpdateCommandTopic(iEditRef, sValue)
                End If
            Case PUBTOPIC
                UpdateStatusTopic(iEditRef, sValue)
            Case PUBSUB
                UpdateCommandTopic(iEditRef, sValue)
            Case PUBTEMPLATE
                UpdatePayloadTopic(iEditRef, sValue)
            Case PUBINTERFACE
                If oPub IsNot Nothing Then UpdateInterface(oPub, sValue, NONPLUGINRECORD)
            Case SUBINTERFACE
                If oSub IsNot Nothing Then UpdateInterface(oSub, sValue, PLUGINRECORD)
            Case PUBVALUECHANGE
                UpdateDeviceValueChange(iEditRef, sValue)
            Case PUBVALUESET
                UpdateDeviceValueSet(iEditRef, sValue)
            Case PUBLOGCHANGE
                UpdateLogChange(iEditRef, sValue)
            Case PUBSTRINGCHANGE
                UpdateDeviceStringChange(iEditRef, sValue)
            Case PUBPATTERN
                PubUpdatePattern(iEditRef, sValue)
            Case PUBREPLACE
                PubUpdateExtract(iEditRef, sValue)
            Case PUBEXTRACT
                PubUpdateMatch(iEditRef, sValue)
            Case SUBPATTERN
                SubUpdatePattern(sEditTopic, sValue)
            Case SUBREPLACE
                SubUpdateExtract(sEditTopic, sValue)
            Case SUBEXTRACT
                SubUpdateMatch(sEditTopic, sValue)
            Case SUBTAG
                UpdateSubTag(sEditTopic, sValue)
            Case SUBPAYLOAD
                UpdateSubPayload(sEditTopic, sValue)
            Case SUBPARENT
                UpdateSubParent(sEditTopic, sValue)
            Case PUBPARENT
                UpdatePubParent(iEditRef, sValue)
            Case SUBREF
                If oSub IsNot Nothing Then UpdateSubRef(oSub, sValue)
            Case SUBTOPIC
                UpdatePluginTopic(sEditTopic, sValue)
            Case SUBELEVATETOTOPIC
                If oSub IsNot Nothing Then Elevate(oSub.ElevateKeys, sValue)
            Case SUBVGP
                UpdateVGP(sValue, False)
                AjaxUpdate(SUBVGPENTRYX, SubVGPEntry())
            Case SUBCLEARVSP
                If oSub IsNot Nothing Then
                    oSub.ClearVGP()
                    ' A record with a device is pushed to HomeSeer through UpdateDeviceProperties;
                    ' a record without one is only saved.
                    If oSub.Ref <> -1 Then hsCommon.UpdateDeviceProperties(oSub, False) Else SaveReceive(oSub)
                    AjaxUpdate(SUBVGPENTRYX, SubVGPEntry())
                End If
            Case SUBTYPE
                ' The radio lists the types in its own order; this is SubTypeEntry's table read back.
                Dim iOptions() As Integer = {0, 1, 2, 6, 7, 8, 11, 3, 12, 5, 10, 4, 9, 13, 14, 15}
                If oSub IsNot Nothing AndAlso IsNumeric(sValue) Then
                    ' The posted value is found in the table and its position becomes StatusType:
                    ' posted 3 gives 7, posted 6 gives 3, and a value not in the table gives -1.
                    oSub.StatusType = Array.IndexOf(iOptions, CInt(sValue))
                    If oSub.Ref <> -1 Then hsCommon.UpdateDeviceProperties(oSub, False) Else SaveReceive(oSub)
                    AjaxUpdate(SUBTYPEENTRYX, SubTypeEntry(oSub, oSub.Payload))
                    AjaxUpdate(SUBVGPENTRYX, SubVGPEntry())
                End If
            Case SUBDISPLAYPRIORITY
                If IsNumeric(sValue) Then SetFeatureDisplayPriority(sValue)
            Case SUBDISPLAYTYPE
                SetFeatureDisplayType(sValue)
            Case SUBFLOOR, SUBROOM, SUBNAME
                If hs.DoesRefExist(iEditRef) Then
                    If sID = SUBNAME Then
                        hs.UpdatePropertyByRef(iEditRef, EProperty.Name, sValue)
                    ElseIf IsNumeric(sValue) AndAlso CInt(sValue) > 0 Then
                        ' Option 0 is blank and the others follow the sorted lists.
                        If sID = SUBFLOOR Then
                            ' Option 1 picks the first entry of FloorList and option 2 the second;
                            ' option 0 and non-numeric values change nothing.
                            hs.UpdatePropertyByRef(iEditRef, EProperty.Location2, FloorList.ToArray()(CInt(sValue) - 1))
                        Else
                            hs.UpdatePropertyByRef(iEditRef, EProperty.Location, RoomList.ToArray()(CInt(sValue) - 1))
                        End If
                    End If
                End If
            Case SUB_NO_STATUS_DISPLAY
                SetMisc(EMiscFlag.NoStatusDisplay, sValue)
            Case SUB_NO_GRAPHICS_DISPLAY
                SetMisc(EMiscFlag.NoGraphicsDisplay, sValue)
            Case SUB_AUTO_VOICE_COMMAND
                SetMisc(EMiscFlag.AutoVoiceCommand, sValue)
            Case SUB_SET_DOES_NOT_CHANGE_LAST_CHANGE
                SetMisc(EMiscFlag.SetDoesNotChangeLastChange, sValue)
            Case SUB_SHOW_VALUES
                SetMisc(EMiscFlag.ShowValues, sValue)
            Case SUB_STATUS_ONLY
                SetMisc(EMiscFlag.StatusOnly, sValue)
            Case SUB_IS_LIGHT
                SetMisc(EMiscFlag.IsLight, sValue)
            Case SUB_IS_DIMMABLE
                SetMisc(EMiscFlag.IsDimmable, sValue)
            Case PUBQOS, SUBQOS, PUBRETAIN, SUBRETAIN, PUBURI, SUBURI, PUBSTATUSTYPE, SUBSTATUSTYPE, PUBBROKER, PUBMQTTBROKER, SUBMQTTBROKER,
                 PUBSTOREPAYLOAD, SUBSTOREPAYLOAD, PUBENERGY, SUBENERGY, PUBTAG, MINSECS, SUBVGPMAX, SUBBEACONTIMEOUT, SUBBEACONRSSI
                ' One property of the record; the name after Pub or Sub says which.
                Dim bPub As Boolean = sID.StartsWith("Pub")
                Dim oMQTT As MqttReport = If(bPub, oPub, oSub)
                ' A missing record, or a non-numeric value for any id but PUBTAG, is ignored yet
                ' still reported as handled, so the chain stops here.
                If oMQTT Is Nothing OrElse Not (IsNumeric(sValue) OrElse sID = PUBTAG) Then Return True
                ' The first three characters are dropped whatever they are, so the Case labels
                ' hold the rest of the id; an id PubQOS, for example, would be compared as QOS.
                Select Case sID.Substring(3)
                    Case QOS
                        oMQTT.QOS = CByte(sValue)
                    Case "Retain"
                        ' Retain, and the sign status type below, are on only for ONE; any other
                        ' number turns retain off or sets StatusOnly.
                        oMQTT.Retain = (sValue = ONE)
                    Case "URI"
                        oMQTT.URIEncode = CInt(sValue)
                    Case STATUSTYPE
                        oMQTT.StatusType = If(sValue = ONE, StatusTypes.Sign, StatusTypes.StatusOnly)
                    Case BROKER, MQTT_BROKER
                        oMQTT.Broker = CInt(sValue)
                    Case STOREPAYLOAD
                        oMQTT.StorePayload = CInt(sValue)
                    Case ENERGY
                        oMQTT.Energy = CInt(sValue)
                        ' Energy gets its own save here as well as the record save below, and the
                        ' beacon values do the same.
                        SaveEnergy(oMQTT)
                    Case TAG
                        oMQTT.Tag = sValue
                    Case "Secs"
                        oMQTT.MinSecs = CInt(sValue)
                    Case VGPMAX
                        oMQTT.VgpMax = CInt(sValue)
                    Case BEACONTIMEOUT, BEACONRSSI
                        If sID = SUBBEACONTIMEOUT Then oMQTT.BeaconTimeout = CInt(sValue) Else oMQTT.BeaconRSSI = CInt(sValue)
                        SaveBeacon(oMQTT)
                End Select
                ' The record is saved to the store of its side after every case, including one
                ' that matched no label.
                If bPub Then SaveNonPlugin(oMQTT) Else SaveReceive(oMQTT)
            Case PUBEXPRESSION, SUBEXPRESSION, FILTERSENSITIVITY, RATEDEVICE, RATEEXISTINGDEVICE, RATEINT, RATESENSITIVITY, ACCUMDEVICE, ACCUMRESET
                ' Only PUBEXPRESSION works on the publish record; every other transform id works
                ' on the subscribe record.
                Dim oMQTT As MqttReport = If(sID = PUBEXPRESSION, oPub, oSub)
                If oMQTT Is Nothing Then Return True
                Dim t As Transform = oMQTT.Transform
                Select Case sID
                    Case PUBEXPRESSION, SUBEXPRESSION
                        t.Expression = sValue
                    Case FILTERSENSITIVITY
                        If IsNumeric(sValue) Then t.FilterSensitivity = CDbl(sValue)
                    Case RATESENSITIVITY
                        If IsNumeric(sValue) Then t.RateSensitivity = CDbl(sValue)
                    Case RATEINT
                        If IsNumeric(sValue) Then t.RateInterval = CInt(sValue)
                    Case RATEEXISTINGDEVICE
                        ' An existing device is taken only when its ref exists in HomeSeer.
                        If IsNumeric(sValue) AndAlso hs.DoesRefExist(CInt(sValue)) Then t.RateDevice = CInt(sValue)
                    Case RATEDEVICE
                        ' None removes the extra device and New makes one; Existing waits for its ref.
                        If sValue = ZERO AndAlso t.RateDevice > 0 Then
                            DeleteSupportingDevice(t.RateDevice)
                            t.RateDevice = -1
                        ElseIf sValue = ONE Then
                            ' SupportingDevice makes the rate device for this record and its ref
                            ' is kept.
                            t.RateDevice = SupportingDevice(oMQTT, "Rate")
                        End If
                    Case ACCUMDEVICE
                        If bChecked Then
                            t.AccumDevice = SupportingDevice(oMQTT, ACCUM)
                        ElseIf t.AccumDevice > 0 Then
                            DeleteSupportingDevice(t.AccumDevice)
                            t.AccumDevice = -1
                        End If
                    Case ACCUMRESET
                        If IsNumeric(sValue) Then t.AccumReset = CInt(sValue)
                End Select
                ' The changed transform is set back on the record and saved under the record's
                ' source.
                oMQTT.Transform = t
                SaveTransform(oMQTT.Source, t)
                ' Both the rate and the accumulator entries are redrawn after any transform
                ' change, an expression change included.
                AjaxUpdate(SUBRATEENTRYX, SubRateEntry(t.RateDevice.ToString, t.RateSensitivity.ToString, CInt(t.RateInterval).ToString))
                AjaxUpdate(SUBACCUMENTRYX, SubAccumEntry(t.AccumDevice.ToString, t.AccumReset.ToString))
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' The Publish tab: publication lists and the messaging sign, with the sign popup. Returns
    ''' False for an id it does not know.
    ''' </summary>
    Private Function PublishPostBack(ByVal sID As String, ByVal sValue As String) As Boolean

        Select Case sID
            Case PUBLISTSELECTED
                ' The index picks from the list PubListSelect showed: a blank, then the files.
                Dim oList As New SortedSet(Of String)
                oList.Add("")
                ' Files are listed from gDataPath with the .pub extension removed.
                For Each sFile As String In Directory.GetFiles(gDataPath, "*.pub")
                    oList.Add(Path.GetFileNameWithoutExtension(sFile))
                Next
                If IsNumeric(sValue) AndAlso CInt(sValue) < oList.Count Then gPublistSelect = oList(CInt(sValue))
                ' arrPubList is dropped so the rows are read from the newly chosen file.
                arrPubList = Nothing
                ' A blank choice empties the list window.
                AjaxUpdate(PUBLISTWINDOWDIV, If(gPublistSelect = "", "", BuildPubListRows()))
            Case PUBLISTNEW
                ' An empty name, or one with characters invalid in a file name, is refused with a
                ' popup.
                If sValue = "" OrElse sValue.IndexOfAny(Path.GetInvalidFileNameChars) >= 0 Then
                    AjaxUpdate(POPMESSAGE, sValue & " is not a valid publication list name")
                Else
                    gPublistSelect = sValue
                    arrPubList = Nothing
                    ' An existing file is left as it is; a new one is created empty and closed at
                    ' once. gDataPath is joined directly, so it must end with a path separator.
                    If Not File.Exists(gDataPath & sValue & ".pub") Then File.CreateText(gDataPath & sValue & ".pub").Close()
                    AjaxUpdate(PUBLISTWINDOWDIV, BuildPubListRows())
                    AjaxUpdate(PUBLISTSELECTDIV, PubListSelect(gPublistSelect))
                    AjaxUpdate(PUBLISTNEWDIV, PublistNewEntry())
                End If
            Case PUBLISTSUBSTITUTION1, PUBLISTSUBSTITUTION2, PUBLISTSUBSTITUTION3, PUBLISTSUBSTITUTION4
                ' The last character of the id, a digit 1 to 4, picks slot 0 to 3.
                Dim i As Integer = CInt(Right(sID, 1)) - 1
                arrPublistSubstitution(i) = sValue
                gPublistSubstitution(i) = sValue
                ' The substitutions are saved with the list only when a list is selected.
                If gPublistSelect <> "" Then SavePublist()
            Case EXECUTEPUBLIST
                ' The selected list's file is read and published, and any error text comes back as
                ' a popup.
                Dim sError As String = PublishPublist(GetPublistContents(gDataPath & gPublistSelect & ".pub"))
                If sError <> "" Then AjaxUpdate(POPMESSAGE, sError)
            Case SIGNFILE, SIGNLOG
                If IsNumeric(sValue) Then
                    ' Non-numeric values are ignored and not saved.
                    If sID = SIGNFILE Then gSignFile = CInt(sValue) Else gSignLog = CInt(sValue)
                    hs.SaveINISetting(GENERAL, sID, sValue, MQTT_INI_FILE)
                End If
            Case SIGNFILEPATH, SIGNLOGFILTER, SIGNOWMAPI, SIGNSCROLL, SIGNDWELL, SIGNPAN
                Select Case sID
                    Case SIGNFILEPATH
                        gSignFilePath = sValue
                    Case SIGNLOGFILTER
                        gSignLogFilter = sValue
                    Case SIGNOWMAPI
                        gSignOWMAPI = sValue
                    Case SIGNSCROLL
                        gSignScroll = sValue
                    Case SIGNDWELL
                        gSignDwell = sValue
                    Case SIGNPAN
                        gSignPan = sValue
                End Select
                ' These text settings are saved inside double quotes.
                hs.SaveINISetting(GENERAL, sID, """" & sValue & """", MQTT_INI_FILE)
            Case SIGNROW, SIGNCOLOR, SIGNDURATION, SIGNIMAGESCALE, SIGNTEXT
                ' The sign popup edits the sign settings of device iSignRef.
                Dim oMQTT As MqttReport = GetMQTTBySignRef()
                If oMQTT Is Nothing Then Return True
                Dim oSign As Sign = oMQTT.Sign
                Select Case sID
                    Case SIGNROW
                        If IsNumeric(sValue) Then oSign.Row = CInt(sValue)
                    Case SIGNCOLOR
                        oSign.Color = sValue
                    Case SIGNDURATION
                        If IsNumeric(sValue) Then oSign.Duration = CInt(sValue)
                    Case SIGNIMAGESCALE
                        If IsNumeric(sValue) Then oSign.ImageScale = CInt(sValue)
                    Case SIGNTEXT
                        oSign.Text = sValue
                End Select
                ' The changed sign is set back on the record and saved under iSignRef.
                oMQTT.Sign = oSign
                SaveSign(iSignRef, oSign)
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' The Client, Broker and General tabs: each control saves its INI key in [General] and sets
    ''' the setting the plugin runs on. Flags are saved as 1 or 0.
    ''' </summary>
    Private Sub SettingPostBack(ByVal sID As String, ByVal sValue As String)
        ' sFlag is the text saved for a flag, ONE or ZERO, following bChecked.
        Dim bChecked As Boolean = (sValue = MQTTSEND)
        Dim sFlag As String = If(bChecked, ONE, ZERO)
        Dim bNumber As Boolean = IsNumeric(sValue)

        ' The per-broker controls end in the broker index, blank or 0 for the first broker.
        For Each sKey As String In {NODISCOVERY, SUBSCRIPTIONTEMPLATE, DISCOVERYRESTOREMINUTES, AUTOASSOCIATETEMPLATE}
            ' A key followed by 1 gives broker index 1. This loop runs before the Select, so these
            ' ids never reach it.
            If sID.StartsWith(sKey) AndAlso IsNumeric(sID.Substring(sKey.Length)) Then
                Dim iIndex As Integer = CInt(sID.Substring(sKey.Length))
                If sKey = NODISCOVERY Then
                    AcceptNoDiscovery(iIndex, sValue)
                ElseIf sKey = SUBSCRIPTIONTEMPLATE Then
                    AcceptSubscriptionTempate(iIndex, sValue)
                ElseIf sKey = DISCOVERYRESTOREMINUTES Then
                    AcceptDiscoveryRestoreMinutes(iIndex, sValue)
                Else
                    AcceptAutoAssociateTemplate(iIndex, sValue)
                End If
                Exit Sub
            End If
        Next

        If sID.StartsWith(MQTTBROKERPROTOCOL) OrElse sID.StartsWith(MQTTBROKERSSL) Then
            ' One key per broker, with no suffix for the first.
            If bNumber Then
                hs.SaveINISetting(GENERAL, sID, sValue, MQTT_INI_FILE)
                ReconnectBrokers()
            End If
            Exit Sub
        End If

        Select Case sID
            ' Client tab: broker connection
            Case MQTTCLIENTID, MQTTLWTTOPIC, MQTT_BROKER, MQTTBROKERPORT, MQTTBROKERUSERNAME, MQTTBROKERCACERT, MQTTBROKERCLIENTCERT
                ' Connection settings are saved quoted and the brokers reconnected; a change of
                ' broker also redraws the external broker section.
                hs.SaveINISetting(GENERAL, sID, """" & sValue & """", MQTT_INI_FILE)
                ReconnectBrokers()
                If sID = MQTT_BROKER Then AjaxUpdate(MQTTEXTERNALBROKERDIV, ExternalBroker())
            Case MQTTBROKERPASSWORD, MQTTBROKERCLIENTCERTPW
                ' Password values pass through CryptVBS with MQTT before being saved in quotes.
                hs.SaveINISetting(GENERAL, sID, """" & CryptVBS(sValue, MQTT) & """", MQTT_INI_FILE)
                ReconnectBrokers()
            Case DISCONNECT
                gDisconnect = bChecked
                hs.SaveINISetting(GENERAL, DISCONNECT, sFlag, MQTT_INI_FILE)
                ' ResetMQTTClient applies the new disconnect state at once.
                ResetMQTTClient()
            Case RESETSTATISTICS
                ' The loop runs over oMQTTClient, so each statistics array must be at least as
                ' long. Counts and averages go to zero, and the last-receive time goes to a fixed
                ' early date.
                For i As Integer = 0 To oMQTTClient.Length - 1
                    gStartTime(i) = Now
                    gLastReceiveTime(i) = #1/1/2000#
                    gTotalMessagesReceived(i) = 0
                    gAverageReceiveInterval(i) = 0
                    gTotalElapsed(i) = 0
                    gTotalReceived(i) = 0
                Next

            ' Client tab: inbound
            Case DISABLENEWDEVICES
                gDisableNewDevices = bChecked
                hs.SaveINISetting(GENERAL, sID, sFlag, MQTT_INI_FILE)
            Case ENABLEAUTODEVICECREATION
                gEnableAutoDeviceCreation = bChecked
                hs.SaveINISetting(GENERAL, sID, sFlag, MQTT_INI_FILE)
            Case ENABLETASMOTADEVICECREATION
                gEnableTasmotaDeviceCreation = bChecked
                hs.SaveINISetting(GENERAL, sID, sFlag, MQTT_INI_FILE)
            Case REJECTTEMPLATE
                gRejectTemplate = sValue
                ' RejectList is rebuilt from the ';'-separated value with each entry trimmed, so
                ' "a/#; b/+" gives "a/#" and "b/+". A blank value leaves it empty.
                RejectList.Clear()
                If sValue <> "" Then
                    For Each s As String In sValue.Split(";"c)
                        RejectList.Add(s.Trim())
                    Next
                End If
                hs.SaveINISetting(GENERAL, sID, """" & sValue & """", MQTT_INI_FILE)
            Case SUBSAMPLETEMPLATE, SUBSAMPLESECS
                ' A non-numeric interval is neither applied nor saved; otherwise the subsample
                ' dictionary is rebuilt from the new settings.
                If sID = SUBSAMPLETEMPLATE Then
                    gSubsampleTemplate = sValue
                ElseIf bNumber Then
                    gSubsampleSecs = CInt(sValue)
                Else
                    Exit Sub
                End If
                hs.SaveINISetting(GENERAL, sID, """" & sValue & """", MQTT_INI_FILE)
                BuildSubsampleDictionary()
            Case WILDCARDTEMPLATE
                gWildcardTemplate = sValue
                hs.SaveINISetting(GENERAL, sID, """" & sValue & """", MQTT_INI_FILE)
                ' The topic wildcards are recomputed after the new template is saved.
                SetTopicWildcards()
            Case WILDCARDWHEN
                gWildcardWhen = (sValue = ONE)
                hs.SaveINISetting(GENERAL, sID, sValue, MQTT_INI_FILE)
            Case DEFAULTLOCATIONOPTION, DEFAULTNAMEOPTION, DEFAULTMISCOPTION, DEFAULTPARENTOPTION
                ' The location and parent options also redraw their dependent entries.
                If Not bNumber Then Exit Sub
                Select Case sID
                    Case DEFAULTLOCATIONOPTION
                        gDefaultLocationOption = CInt(sValue)
                        AjaxUpdate(DEFAULTLOCATIONDIV, SubLocationOptionEntry())
                    Case DEFAULTNAMEOPTION
                        gDefaultNameOption = CInt(sValue)
                    Case DEFAULTMISCOPTION
                        gDefaultMiscOption = CInt(sValue)
                    Case DEFAULTPARENTOPTION
                        gDefaultParentOption = CInt(sValue)
                        AjaxUpdate(DEFAULTPARENTDIV, SubParentOptionEntry())
                End Select
                hs.SaveINISetting(GENERAL, sID, sValue, MQTT_INI_FILE)
            Case DEFAULTFLOOR, DEFAULTROOM, DEFAULTPARENT
                If sID = DEFAULTFLOOR Then
                    gDefaultFloor = sValue
                ElseIf sID = DEFAULTROOM Then
                    gDefaultRoom = sValue
                ElseIf bNumber Then
                    gDefaultParent = CInt(sValue)
                Else
                    Exit Sub
                End If
                hs.SaveINISetting(GENERAL, sID, """" & sValue & """", MQTT_INI_FILE)
            Case ECHO, EXPRESSMODE
                ' Both flags are on only for ONE.
                If sID = ECHO Then gEcho = (sValue = ONE) Else gExpressModeDefault = (sValue = ONE)
                hs.SaveINISetting(GENERAL, sID, sValue, MQTT_INI_FILE)
            Case EXPRESSJSON, EXPRESSTYPE, EXPRESSEXPRESSIONS, EXPRESSTRIGGER
                Select Case sID
                    Case EXPRESSJSON
                        gExpressJSON = bChecked
                    Case EXPRESSTYPE
                        gExpressType = bChecked
                    Case EXPRESSEXPRESSIONS
                        gExpressExpressions = bChecked
                    Case EXPRESSTRIGGER
                        gExpressTriggers = bChecked
                End Select
                hs.SaveINISetting(GENERAL, sID, sFlag, MQTT_INI_FILE)
            Case RECEIVEQUEUELIMIT, RECEIVEQUEUEDEPTH, RECEIVEQUEUEINTERVAL
                If sID = RECEIVEQUEUELIMIT Then
                    ' The value is handed unchecked to its input handler and saved in quotes
                    ' whatever the handler does with it.
                    QueueLimitInput(sValue)
                ElseIf sID = RECEIVEQUEUEDEPTH Then
                    DepthInput(sValue)
                Else
                    IntervalInput(sValue)
                End If
                hs.SaveINISetting(GENERAL, sID, """" & sValue & """", MQTT_INI_FILE)

            ' Client tab: outbound
            Case DEFAULTTOPICTEMPLATE, DEFAULTPAYLOADTEMPLATE
                ' Quotes are kept in the INI as ^1.
                If sID = DEFAULTTOPICTEMPLATE Then gDefaultTopicTemplate = sValue Else gDefaultPayloadTemplate = sValue
                ' For example a"b is written as a^1b inside the surrounding quotes.
                hs.SaveINISetting(GENERAL, sID, """" & sValue.Replace("""", "^1") & """", MQTT_INI_FILE)
            Case DEFAULTQOS
                If bNumber Then
                    gDefaultQOS = CByte(sValue)
                    hs.SaveINISetting(GENERAL, sID, sValue, MQTT_INI_FILE)
                End If
            Case DEFAULTRETAIN
                gDefaultRetain = (sValue = ONE)
                hs.SaveINISetting(GENERAL, sID, sValue, MQTT_INI_FILE)
            Case PERIODICSTATUSMINUTES
                If bNumber Then
                    gPeriodicStatusMinutes = CDbl(sValue)
                    hs.SaveINISetting(GENERAL, sID, sValue, MQTT_INI_FILE)
                End If
            Case DONTHTMLENCODESPACE, PUBLISHALL
                If Not bNumber Then Exit Sub
                If sID = DONTHTMLENCODESPACE Then
                    gDontHTMLEncodeSpace = CInt(sValue)
                Else
                    gPublishAll = CInt(sValue)
                    ' Any nonzero gPublishAll registers for device, poll and control events; zero
                    ' registers nothing here.
                    If gPublishAll Then
                        RegisterEvents(hsCommon.Enums.eEventType.ET_DEVICE)
                        RegisterEvents(hsCommon.Enums.eEventType.ET_POLL)
                        RegisterEvents(hsCommon.Enums.eEventType.ET_CONTROL)
                    End If
                End If
                hs.SaveINISetting(GENERAL, sID, sValue, MQTT_INI_FILE)

            ' Broker tab
            Case MQTTBROKERRETAIN
                If Not bNumber Then Exit Sub
                ' A non-numeric value is ignored.
                gMQTTBrokerRetain = CInt(sValue)
                hs.SaveINISetting(GENERAL, sID, sValue, MQTT_INI_FILE)
                ' Option 2 ends the internal broker thread; the others start it again.
                If gMQTTBrokerRetain < 2 AndAlso Not gInternalBrokerThreadActive Then StartMQTTBroker()
            Case MQTTINTERNALBROKERSTATS
                ' The statistics are only redrawn; nothing is saved.
                AjaxUpdate(MQTTINTERNALBROKERDIV, InternalBrokerStats())

            ' General tab
            Case DEBUGLOG, DEBUGEXCLUDECLOUD, DEBUGEXCLUDEHSEVENT, DEBUGEXCLUDEEXPRESSIONS, DEBUGEXCLUDEBLACKLIST, OBSOLETEUNASSOCIATED
                Select Case sID
                    Case DEBUGLOG
                        gDebugLog = bChecked
                    Case DEBUGEXCLUDECLOUD
                        gDebugExcludeCloud = bChecked
                    Case DEBUGEXCLUDEHSEVENT
                        gDebugExcludeHSEvent = bChecked
                    Case DEBUGEXCLUDEEXPRESSIONS
                        gDebugExcludeExpressions = bChecked
                    Case DEBUGEXCLUDEBLACKLIST
                        gDebugExcludeBlacklist = bChecked
                    Case OBSOLETEUNASSOCIATED
                        gObsoleteUnassociated = bChecked
                End Select
                ' Each of these flags is saved as ONE or ZERO.
                hs.SaveINISetting(GENERAL, sID, sFlag, MQTT_INI_FILE)
            Case DEFAULTPW
                gDefaultPW = sValue
                ' The password is kept as typed in gDefaultPW and saved through CryptVBS.
                hs.SaveINISetting(GENERAL, sID, """" & CryptVBS(sValue, MQTT) & """", MQTT_INI_FILE)
            Case NOENUMERATION
                gNoEnumeration = (sValue = ONE)
                hs.SaveINISetting(GENERAL, sID, sValue, MQTT_INI_FILE)
            Case POPULATEMQTT
                PopulateMqttSendDictionary(False)
                ' The flag makes the next CheckFilterRebuild rebuild the segment dictionaries with
                ' the new records.
                gSendRebuildNeeded = True
            Case HADISCOVERY
                AnnounceDiscovery()
            Case OBSOLETETOPIC
                ' The typed topic goes to RemoveObsolete, and the table is redrawn without it.
                RemoveObsolete(sValue, False, True)
                AssocTableUpdate()
            Case RETAINTEMPLATE
                ' The retained messages go from the broker and the topics not associated from the
                ' database.
                RemoveRetained(sValue)
                RemoveObsolete(sValue, True, True)
                AssocTableUpdate()
            Case TOPICLIMIT
                If bNumber Then
                    gTopicLimit = CInt(sValue)
                    hs.SaveINISetting(GENERAL, sID, sValue, MQTT_INI_FILE)
                End If
            Case BACKUPDATABASE, BACKUPEXTRA
                If sID = BACKUPDATABASE Then gBackupDatabase = sValue Else gBackupExtra = sValue
                hs.SaveINISetting(GENERAL, sID, """" & sValue & """", MQTT_INI_FILE)
            Case BACKUPMODULO, ALLOCATEDBACKUPSIZE, BACKUPDURATION
                ' Blank size and duration mean unlimited.
                If sID = BACKUPMODULO Then
                    ' A non-numeric modulo is ignored without saving. A non-numeric size or
                    ' duration becomes -1, but the typed text is still saved.
                    If bNumber Then gBackupModulo = CInt(sValue) Else Exit Sub
                ElseIf sID = ALLOCATEDBACKUPSIZE Then
                    gAllocatedBackupSize = If(bNumber, CLng(sValue), -1)
                Else
                    gBackupDuration = If(bNumber, CInt(sValue), -1)
                End If
                hs.SaveINISetting(GENERAL, sID, """" & sValue & """", MQTT_INI_FILE)
        End Select
    End Sub

    ''' <summary>
    ''' Reads the broker keys again and drops the clients. The MQTT thread connects each broker
    ''' anew with the saved settings.
    ''' </summary>
    Private Sub ReconnectBrokers()
        ' The order matters. The keys are read first, then the broker arrays are sized with upper
        ' bound gMQTTBroker.Length - 1 (2 for three brokers), the list is handed to gMe.Brokers,
        ' and only then are the clients reset.
        GetBrokerInfo()
        ReDimBrokerInfo(gMQTTBroker.Length - 1)
        gMe.Brokers = gMQTTBroker
        ResetMQTTClient()
    End Sub

#End Region

End Class
