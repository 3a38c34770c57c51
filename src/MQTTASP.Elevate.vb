Imports System.Text

Partial Friend Class MQTTASP

    Private Sub AjaxUpdate(ByVal sElementName As String, ByVal sValue As String)
        ' NameValueCollection.Add appends to an existing key rather than replacing it. Removing
        ' first keeps one value per element.
        SyncLock AjaxUpdateList
            If AjaxUpdateList(sElementName) IsNot Nothing Then AjaxUpdateList.Remove(sElementName)
            AjaxUpdateList.Add(sElementName, sValue)
        End SyncLock
    End Sub
    '--------------------------------------------------------------------------------------------------------------------------------
    'When page changes cause a change in the Display Type property of a device/feature, the combobox calls this method to update
    'Type is processed here to produce the correct EProperty for display type, which is updated here
    'Parameters are the editRef and the value being selected
    '---------------------------------------------------------------------------------------------------------------------------------
    Private Sub SetFeatureDisplayType(ByVal sValue As String)
        Dim eDisplayType As HomeSeer.PluginSdk.Devices.EFeatureDisplayType

        ' "0" maps to Hidden, "1" to Important, and any other text, including "", to Normal.
        Select Case sValue
            Case "0"
                eDisplayType = HomeSeer.PluginSdk.Devices.EFeatureDisplayType.Hidden
            Case "1"
                eDisplayType = HomeSeer.PluginSdk.Devices.EFeatureDisplayType.Important
            Case Else
                eDisplayType = HomeSeer.PluginSdk.Devices.EFeatureDisplayType.Normal
        End Select

        hs.UpdatePropertyByRef(iEditRef, HomeSeer.PluginSdk.Devices.EProperty.FeatureDisplayType, eDisplayType)
    End Sub
    '--------------------------------------------------------------------------------------------------------------------------------
    'If someone changes the Display Priority value of a feature in the popup, update it here in the feature
    '---------------------------------------------------------------------------------------------------------------------------------
    Private Sub SetFeatureDisplayPriority(ByVal sValue As String)

        ' CInt throws on empty or non-numeric text, so only a number string may reach here.
        hs.UpdatePropertyByRef(iEditRef, HomeSeer.PluginSdk.Devices.EProperty.DisplayPriority, CInt(sValue))
    End Sub
    '--------------------------------------------------------------------------------------------------------------------------------
    'When the user has pressed the Elevate button after entering/changing the Elevate String
    'Takes all the received topics and embeds the elevate strings into them
    'Parameters are the value of the string from the input and the original elevate keys before changing
    'Note that sEditTopic, the Elevato Keys entry box name for editing, is used as a helper variable
    'Each topic in the collection of topics is checked to see if it begins with the value
    'and that the string after the value contains a colon.
    'Hazard of duplicate elevated topics with the comparison ":" + suffix of compaison topic
    'Simply add until all topics done.
    'Note that references and send topics compare against the trimmed receive topics that have the elevate
    'string stripped so that embedding works
    '---------------------------------------------------------------------------------------------------------------------------------
    Private Sub Elevate(ByVal sWasElevatedKeys As String, ByVal sValue As String)
        Dim bImplicit As Integer
        Dim bImplicitKeys As Boolean
        Dim sPrevTopic As String
        Dim bWasImplicit As Boolean
        Dim iPrevColon As Integer
        Dim sMatch As String
        Dim sCompare As String
        Dim sSuffix As String
        Dim iSuffix As Integer
        Dim bSuffixMatch As Boolean
        Dim oMQTT As MqttReport
        Dim sKeyValue As String
        Dim sValueFiltered As String

        bInhibitEditUpdate = True              'Inhibit the Edit Page write on close

        ' bImplicit is 0 when there are no keys, 2 when the keys start with "*", and 1 otherwise.
        ' Only the value 2 is used further on.
        If sValue = "" Then
            bImplicit = 0
        ElseIf sValue.StartsWith("*") Then
            bImplicit = 2
        Else
            bImplicit = 1
        End If

        ' Old embedded topics must be removed before new ones are built. Otherwise topics carrying
        ' both the old and the new keys would remain.
        If sWasElevatedKeys <> "" Then        'If Elevate String existed before then elimimate all previoulsy elevated topics
            DeElevate(sWasElevatedKeys)                       'Get rid of any elevated keys.  Implicit original keys needed
            bWasImplicit = sWasElevatedKeys.StartsWith("*")   'Capture whether this was implicit before we change
        End If
        sPrevTopic = sEditTopic
        If bImplicit = 2 Then         'if true then elevaty topic keys are implicit
            bImplicitKeys = True
        Else
            bImplicitKeys = False
        End If

        iPrevColon = InStrRev(sEditTopic, ":")            ' Look for the last colon in the topic and remember it
        '-----------------------------------------------------------------------------------------------------
        'Loop through all tests, creating a HashSet with the suffix of the topic in it
        'Use InstrRev to get the last colon 
        'If the length of the suffix matches the length of the suffix of the comparison topic then
        '   If the topic matches the suffix then the comparison topic is a hit!
        'Once all matches are found in the test then the HashSet used to go back thru receive dictionary
        '-----------------------------------------------------------------------------------------------------
        Dim possibleTopics As New List(Of String)

        Dim htValue As New Dictionary(Of String, String) 'Hashtable of values, used to retrain same value across topics
        Dim AddReceip As New Dictionary(Of String, MqttReport)

        ' An empty sValue still splits into one empty element, so the loops below run once with
        ' "".
        Dim splitKeys() As String = sValue.Split(";")        'the elevate keys 

        sMatch = sEditTopic                         'Topic to match with suffix topics - up to and including final colon
        sCompare = sEditTopic                       'Full topic to add elevated keys into.
        ' The push and Reset must be matched by the Set after the Try. The empty Catch keeps an
        ' exception from skipping the Set and leaving the dictionary held.
        gReceiveProtected.Push(PriorType.MQTTReceiveDictionary)
        MQTTReceiveDictionaryLock.Reset()
        Try
            Dim listTopicMatch As New List(Of String)
            For iKeySrc = 0 To splitKeys.Length - 1
                Dim sKeySettingSource As String = splitKeys(iKeySrc)
                If sKeySettingSource.StartsWith("*") Then
                    ' Strips exactly two characters, so wildcard keys are expected in the form
                    ' "*:" + key. Example: "*:id" gives "id".
                    sKeySettingSource = sKeySettingSource.Substring(2)     'Removing wildcard characters
                End If

                For Each key2 In MQTTReceiveDictionary.Keys  'recall that MQTTsource does not have a prefix on it when we come here
                    Dim iPrevColon2 = InStrRev(key2, ":")             'Same operation on incoming topic
                    ' Prefix up to and including the last colon. Example: "home/a:temp" gives
                    ' "home/a:". A topic with no colon gives "", because InStrRev returns 0.
                    Dim key As String = key2.Substring(0, iPrevColon2)     'Source Key, temp variable that is not comparison key
                    If key2.StartsWith(sMatch) Then           'Test each key to see if it starts with the base
                        Dim bTestHit As Boolean = False       'Test to see if key eventually passes
                        bTestHit = key2.EndsWith(":" + sKeySettingSource)  'test the incoming topic if it has this SHARED element.  
                        'thhis test determines that the incoming value has a key with the same value and same topic suffix
                        If bTestHit Then
                            If Not (listTopicMatch.Contains(key)) Then listTopicMatch.Add(key)

                            ' The htValue key is "key:payload" mapped to the topic prefix.
                            ' Example: "home/a:id" with payload "5" gives "id:5" -> "home/a:". The
                            ' first prefix seen for a value wins, and later topics with the same
                            ' value are not recorded.
                            sKeyValue = sKeySettingSource + ":" + MQTTReceiveDictionary(key2).Payload   'this takes the incoming value.
                            If Not htValue.ContainsKey(sKeyValue) Then htValue.Add(sKeyValue, key)  'Remember the value topic in the hashtable
                        End If
                    End If
                Next
            Next

            For Each key As String In MQTTReceiveDictionary.Keys  'recall that MQTTsource does not have a prefix on it when we come here
                If key.StartsWith(sMatch) Then           'Test each key to see if it starts with the base
                    bSuffixMatch = False
                    For Each sKeySetting In splitKeys
                        If sKeySetting.StartsWith("*") Then
                            sKeySetting = sKeySetting.Substring(2)                     'Removing wildcard characters
                        End If
                        bSuffixMatch = bSuffixMatch Or key.EndsWith(":" + sKeySetting)
                    Next
                    For Each sSrc In splitKeys      'for ELevation single key
                        Dim sKeySettingSource = sSrc

                        If sSrc.StartsWith("*") Then
                            sSrc = sSrc.Substring(2)                     'Removing wildcard characters
                        End If

                        'Test for source topic to add topic to, plus filter wildcards
                        'Note that for non-filter mode with single topic, this will not evaluate
                        If Not (bImplicitKeys OrElse key = sEditTopic OrElse bSuffixMatch) OrElse bImplicitKeys Then
                            Dim bAddOK As Boolean = False       'batches: true so far if a term in the batch has not been found yet

                            Dim iColon2 = InStrRev(key, ":")             'Same operation on incoming topic
                            Dim sKeySetDict = key.Substring(0, iColon2)     'Source Key

                            ' Only topics whose prefix also holds a key element (collected in the
                            ' first pass) become candidates for embedding.
                            If Not (listTopicMatch.Contains(sKeySetDict)) Then
                                bAddOK = True
                            End If

                            If Not bAddOK Then
                                If Not possibleTopics.Contains(key) Then possibleTopics.Add(key)
                            End If
                        End If
                    Next sSrc
                End If
            Next
        Catch
        End Try
        gReceiveProtected2 = PriorType.MQTTReceiveDictionary
        If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
        MQTTReceiveDictionaryLock.Set()

        If AddReceip.Count > 0 Then
            For Each x In AddReceip
                If Not (MQTTReceiveDictionary.ContainsKey(x.Key)) Then
                    Dim AddReceipTopic = x.Value.Clone
                    AddReceipTopic.Source = x.Key
                    AddReceipTopic.Ref = -1
                    AddReceipTopic.Accept = False
                    MQTTReceiveDictionaryAdd(x.Key, AddReceipTopic)
                    Database.SaveReceive(AddReceipTopic)
                End If
            Next
            If possibleTopics.Count = 0 Then
                Dim ReportToElevate = New MqttReport
                If MQTTReceiveDictionary.TryGetValue(sCompare, ReportToElevate) Then
                    Dim sElevateKeys As String
                    sElevateKeys = ReportToElevate.ElevateKeys
                    If sElevateKeys = "" Then ReportToElevate.ElevateKeys = sEditTopic Else ReportToElevate.ElevateKeys = sElevateKeys + ";" + sEditTopic
                    Database.SaveReceive(ReportToElevate)
                End If
            End If
        End If

        'If we get here and the receive dictionary is full of non-prefixed topics as keys, then the rebuild is complete
        '   and the embedding can occur on topics with prefixes
        '-------------------------------------------------------------------------------------------------------------------------
        For Each key As String In possibleTopics

            ' The candidate's record, its database row, its feature and its ref entry are all
            ' dropped. The topic is then replaced only by its embedded forms.
            oMQTT = MQTTReceiveDictionary(key)   'get the entry representing the topic to be embedded

            MQTTReceiveDictionaryRemove(key)     'remove the old topic ref entry from the MQTTRef dictionary with the compound key prefix still intact
            Database.DeleteSourceRecord(key)
            If oMQTT.Ref <> -1 AndAlso hs.DoesRefExist(oMQTT.Ref) Then   'destroy old feature if it exists
                hs.DeleteFeature(oMQTT.Ref)
            End If
            If MQTTReceiveRefDictionary.ContainsKey(oMQTT.Ref) = True Then
                MQTTReceiveRefDictionary.Remove(oMQTT.Ref)
            End If

            '--------------------------------------------------------------------------------------------------------------------------
            'Loop through all the elements and add the elevate keys....note that for implicit, the embedded keys have to be tested too
            '---------------------------------------------------------------------------------------------------------------------------
            iSuffix = InStrRev(key, ":")        'Isolate the suffix
            ' Despite its name, sSuffix is the prefix through the last colon. It is compared
            ' against the prefixes stored in htValue.
            sSuffix = key.Substring(0, InStrRev(key, ":"))
            For Each sSrc In splitKeys
                Dim sKeySettingSource As String

                If sSrc.StartsWith("*") Then
                    sKeySettingSource = sSrc.Substring(2)                     'Removing wildcard characters
                Else
                    sKeySettingSource = sSrc
                End If


                For Each topicSearch In htValue 'check each entry in the dictionary

                    If topicSearch.Value = sSuffix Then
                        ' Only the text before any colon inside the payload reaches lookupList(1),
                        ' so a payload holding ":" is cut short in the embedded topic.
                        Dim lookupList() As String = topicSearch.Key.Split(":")
                        If sKeySettingSource = lookupList(0) Then
                            Dim MQTTtoWrite As New MqttReport
                            MQTTtoWrite.Init()
                            MQTTtoWrite = oMQTT.Clone

                            Dim tempSource As String
                            If bImplicitKeys Then
                                ' Implicit keys sit one level higher. The search starts at
                                ' Length-1 so the prefix's own trailing colon is skipped. Example:
                                ' "a:b:" gives "a:". With no earlier colon the result is "".
                                tempSource = topicSearch.Value.Substring(0, InStrRev(topicSearch.Value, ":", topicSearch.Value.Length - 1))
                            Else
                                tempSource = topicSearch.Value
                            End If
                            ' Builds the embedded topic as prefix + key + "-" + value + original
                            ' tail. Example: tempSource "home/a:", sSrc "id", value "5", key
                            ' "home/a:temp" (iSuffix 7) gives "home/a:id-5:temp". In implicit mode
                            ' sSrc still carries its "*:" prefix, and DeElevate relies on that
                            ' "*".
                            sValueFiltered = tempSource + sSrc + "-" + lookupList(1) + key.Substring(iSuffix - 1)

                            ' An existing embedded topic is left untouched. New ones start with
                            ' Ref -1 and Accept False, so no device is linked to them yet.
                            If Not (MQTTReceiveDictionary.ContainsKey(sValueFiltered)) Then
                                MQTTtoWrite.Source = sValueFiltered
                                MQTTtoWrite.Ref = -1
                                MQTTtoWrite.Accept = False
                                MQTTReceiveDictionaryAdd(sValueFiltered, MQTTtoWrite)
                                Database.SaveReceive(MQTTtoWrite)
                            End If
                        End If

                    End If
                Next
            Next
        Next
    End Sub
    '-------------------------------------------------------------------------------------------------------------------------------
    'Elevate - De-embed the elevate keys from topics that reside in bEmbed form
    'Used to take out original elevate keys and new ones supplies by user as replacements
    'Also used for removing the present embedded keys from all topics.
    '-------------------------------------------------------------------------------------------------------------------------------
    Private Sub DeElevate(ByVal sWasElevatedKeys As String)

        Dim sCompare As String = sEditTopic             'The topic being compared to base.  It contains the base and elevated keys.
        Dim bElevatedKeysImplicit As Boolean = sWasElevatedKeys.StartsWith("*")
        Dim oMQTT As MqttReport
        If bElevatedKeysImplicit Then
            'This removes the entire selection of keys

            Dim oTopicData = New MqttReport
            If MQTTReceiveDictionary.TryGetValue(sCompare, oTopicData) Then
                oTopicData.ElevateKeys = ""
                Database.SaveReceive(oTopicData)
            End If
            ' The keys are copied first because entries are removed inside the loop, and removing
            ' from a Dictionary while enumerating its Keys throws.
            Dim arrKeys() As String = MQTTReceiveDictionaryKeys() 'make a copy of the keys for iteration
            For Each key As String In arrKeys
                ' Implicit embedded topics are recognised by the "*" that Elevate copies into them
                ' from the key text.
                If key.StartsWith(sCompare) AndAlso key.Contains("*") Then
                    oMQTT = MQTTReceiveDictionary(key)
                    MQTTReceiveDictionaryRemove(key)
                    Database.DeleteSourceRecord(key)
                    If oMQTT.Ref <> -1 Then
                        RemoveFromMQTTRefDictionary(oMQTT.Ref, key)
                        If hs.DoesRefExist(oMQTT.Ref) Then
                            hs.DeleteFeature(oMQTT.Ref)
                        End If
                    End If
                End If
            Next
        Else  'Non-wildcard elevate strings
            If sWasElevatedKeys = "" Then Exit Sub
            Dim splitKeys() As String = sWasElevatedKeys.Split(";")
            Dim delLen As Integer = sEditTopic.Length
            Dim TopicKeys As New List(Of String)
            ' Matching topics are only collected here. The removal happens in the next loop so the
            ' dictionary is not changed while it is being enumerated.
            For Each key As String In MQTTReceiveDictionary.Keys
                If key.Length > delLen AndAlso key.StartsWith(sEditTopic) Then
                    For Each srcKey In splitKeys

                        If srcKey.StartsWith("*:") Then
                            srcKey = srcKey.Substring(2)
                        End If
                        ' The embedded form is ":" + key + "-", as written by Elevate. Example:
                        ' key "id" matches "home/a:id-5:temp".
                        If InStr(key, ":" + srcKey + "-") > 0 Then
                            TopicKeys.Add(key)
                            Exit For
                        End If
                    Next
                End If
            Next

            Dim bExpressUpdate As Boolean = False    'update counter for whether need to reset express
            Dim bIsExpress As Boolean = False
            For Each key As String In TopicKeys
                RemoveObsolete(key, bIsExpress, bExpressUpdate)
            Next

        End If
    End Sub
    '--------------------------------------------------------------------------------------------
    'Change reference topic to be compared with the embedding condition
    'This portion of code makes paths for chart topics without wildcards
    'Charting code responsible for wildcard-only topics.  Wildcards only used to get multiple instances
    '   of a single entity
    'Recall that leading and trailing slashes have been checked.  So there will be no "////"
    '--------------------------------------------------------------------------------------------
    Private Sub CheckChartTopics()

        gChartTopic1 = CheckChartTopic(gChartTopic1)
        gChartTopic2 = CheckChartTopic(gChartTopic2)
        ' Topics are stored quoted and joined with ";", the same separator used for the list in
        ' memory.
        hs.SaveINISetting("General", "ChartTopic1", """" + Join(gChartTopic1, ";") + """", MQTT_INI_FILE)
        hs.SaveINISetting("General", "ChartTopic2", """" + Join(gChartTopic2, ";") + """", MQTT_INI_FILE)
    End Sub
    '------------------------------------------------------------------------------
    'Makes sure chart topics are proper for the code
    'Contains empty fields, "" with a previous delimiter?
    '------------------------------------------------------------------------------
    Private Function CheckChartTopic(ByVal arrTopic As String()) As String()
        Dim sArr() As String
        Dim bSuccess As Boolean = True
        Dim arr As New List(Of String)
        ' Empty entries are dropped while order is kept. Example: {"a","","b"} gives {"a","b"}.
        For i = 0 To arrTopic.Length - 1
            If arrTopic(i) <> "" Then arr.Add(arrTopic(i))
        Next

        ' An all-empty list returns {""} rather than an empty array, so Join and later indexing
        ' still have one element.
        If arr.Count = 0 Then
            sArr = {""}
            Return sArr
        Else
            ReDim sArr(arr.Count - 1)
            Dim i = -1
            For Each t In arr
                i += 1
                sArr(i) = t
            Next
        End If
        Return sArr
    End Function

    '-------------------------------------------------------------------------------------------------
    'Test for parents and set up parent control and descendant relationships if required
    '-------------------------------------------------------------------------------------------------
    Private Sub UpdateParentDisplay(ByVal sSource As String, Optional ByVal iParentRef As Integer = -1)
        Dim sParent As String
        Dim iParentLen As Integer
        Dim sChildRow As String = ""
        If gDefaultParentOption = ParentOption.Suppress Then Exit Sub
        If iParentRef <> -1 AndAlso MQTTReceiveRefDictionary.ContainsKey(iParentRef) Then
            ' Element 0 of a ref entry is the base topic name.
            sParent = MQTTReceiveRefDictionary(iParentRef)(0)
        Else
            sParent = FindParentTopic(sSource)
        End If

        iParentLen = sParent.Length

        ' Work is done only when the parent topic exists and has a row on the current page.
        If MQTTReceiveDictionary.ContainsKey(sParent) AndAlso ReceiveRowDictionary.TryGetValue(sParent, sChildRow) Then

            Dim oMQTT As MqttReport = MQTTReceiveDictionary(sParent)
            If oMQTT.PluginDevice = Enums.PluginDevice.Parent_Link Then
                ' Accept is changed in memory only; nothing is saved to the database here.
                oMQTT.Accept = False
                AjaxUpdate("I" + sChildRow, RefEntry(MQTTReceiveDictionary(sParent), sChildRow))
                AjaxUpdate("B" + sChildRow, AcceptEntry(oMQTT, sChildRow, "Check to associate new HS Device with MQTT Topic.  If Topic is to be associated with existing HS Device then use the Ref box to the right to enter the non-plugin Device Reference.")) 'update formatting to clear accept box
                gReceiveProtected.Push(PriorType.Parent)
                MQTTReceiveDictionaryLock.Reset()

                Try
                    For Each key As String In MQTTReceiveDictionary.Keys   'acts on the entire dictionary
                        ' The length test excludes the parent itself, so only descendant rows take
                        ' the parent's Express state.
                        If key.Length > iParentLen AndAlso key.StartsWith(sParent) Then
                            If ReceiveRowDictionary.ContainsKey(key) Then
                                Dim sChildRowTarget As String = ReceiveRowDictionary(key)
                                AjaxUpdate("J" + sChildRowTarget, ExpressEntry(oMQTT.Express, sChildRowTarget))
                            End If
                        End If
                    Next
                Catch
                End Try
                gReceiveProtected2 = PriorType.Parent
                If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
                MQTTReceiveDictionaryLock.Set()
            End If
        End If
    End Sub

    Private Sub SaveEnergy(ByVal oMQTT As MqttReport)
        If oMQTT.Energy <> EnergyType.No_Energy Then
            ' Energy options and the device type are set only for energy records. The edit-popup
            ' flag below applies either way.
            hs.Energy_SetEnergyDevice(oMQTT.Ref, HomeSeer.PluginSdk.Constants.enumEnergyDevice.AllEnergyOptions)
            Dim myTypeInfo As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = hs.GetPropertyByRef(oMQTT.Ref, HomeSeer.PluginSdk.Devices.EProperty.DeviceType)

            myTypeInfo.ApiType = 513
            myTypeInfo.Type = 256 'TYPE_ENERGY
            myTypeInfo.SubType = 1 ' SUBTYPE_ENERGY_KWH
            hs.UpdatePropertyByRef(oMQTT.Ref, HomeSeer.PluginSdk.Devices.EProperty.DeviceType, myTypeInfo)

        End If
        If bEditPopup = True Then gEditRefChange = iEditRef.ToString
    End Sub
    '-------------------------------------------------------------------------------------
    'Update interface ofthe reference topic specified
    '-------------------------------------------------------------------------------------
    Private Sub UpdateInterface(ByVal oMQTT As MqttReport, ByVal sInterface As String, ByVal bNonPluginRecord As Boolean)
        Dim iRef As Integer = oMQTT.Ref
        Dim sSource = oMQTT.Source

        ' A plugin record moving to another interface leaves every receive structure and is kept
        ' as a non-plugin send record.
        If bNonPluginRecord = False Then      'Allowed to change the interface from a plugin interface
            If sInterface <> PLUGIN_NAME Then      'If new interface is not the plugin
                Database.DeleteSourceRecord(oMQTT.Source)
                oMQTT.PluginDevice = Enums.PluginDevice.Unconnected
                If MQTTReceiveDictionary.ContainsKey(sSource) Then
                    MQTTReceiveDictionaryRemove(sSource)
                End If
                If MQTTReceiveRefDictionary.ContainsKey(iRef) Then
                    RemoveFromMQTTRefDictionary(iRef, sSource)
                End If
                If MQTTSendDictionary.ContainsKey(iRef) = False Then
                    MQTTSendDictionary.Add(iRef, oMQTT)
                    Database.SaveNonPlugin(oMQTT)
                End If
            End If
        Else 'only if was previously a non-plugin interface
            ' A non-plugin record moving to the plugin becomes a receive record. It is a
            ' Primary_Device only if its ref is a real device.
            If sInterface = PLUGIN_NAME Then      'If new interface is the plugin
                Database.DeleteRefRecord(iRef)
                If hs.IsRefDevice(iRef) Then   'test to see if it is an actual device or just a shell
                    oMQTT.PluginDevice = Enums.PluginDevice.Parent_Link
                Else
                    oMQTT.PluginDevice = Enums.PluginDevice.Field
                End If
                If oMQTT.Source = "" Then
                    Dim sLocation1 As String = hs.GetPropertyByRef(iRef, HomeSeer.PluginSdk.Devices.EProperty.Location)
                    Dim sLocation2 As String = hs.GetPropertyByRef(iRef, HomeSeer.PluginSdk.Devices.EProperty.Location2)
                    Dim sName As String = hs.GetPropertyByRef(iRef, HomeSeer.PluginSdk.Devices.EProperty.Name)

                    ' A record without a source gets one built from the device location and name.
                    ' Example: "Kitchen/Floor/Lamp".
                    oMQTT.Source = sLocation1 + "/" + sLocation2 + "/" + sName
                    sSource = oMQTT.Source
                End If
                If MQTTSendDictionary.ContainsKey(iRef) = True Then
                    MQTTSendDictionaryRemove(iRef)
                End If
                oMQTT.Accept = True
                If MQTTReceiveDictionary.ContainsKey(sSource) = False Then
                    MQTTReceiveDictionaryAdd(sSource, oMQTT)
                End If
                If MQTTReceiveRefDictionary.ContainsKey(iRef) = False Then
                    AddToMQTTRefDictionary(iRef, sSource)
                End If
                Database.SaveReceive(oMQTT)
            End If
        End If
        ' The interface property is written on every call, even when neither branch changed the
        ' dictionaries.
        hs.UpdatePropertyByRef(iRef, HomeSeer.PluginSdk.Devices.EProperty.Interface, sInterface)
    End Sub
    '--------------------------------------------------------------------------------------------------------------------------------------
    ' Check if any record, other than the one being tested, contains an Express Topic 
    ' that is a start of the one being tested and it is enabled to be Expressed
    ' Return the topic that is currently enabled to be Expressed by another record with the same start in the Source Topic
    ' as the present record, thereforew disabling the current record.
    ' Return "" if no topic is found that can self-disable the present Expressed Topic
    '--------------------------------------------------------------------------------------------------------------------------------------
    Private Function CheckExpressDuplicate(ByVal sSource As String, ByVal oMQTT As MqttReport) As String
        ' In JSON express mode no record can block another, so the check always reports none.
        If gExpressJSON Then Return ""

        Dim sSelfDisable As String = ""  'default state is no topic that can prevent current topic from being express
        ' The root is the text before the first colon. Example: "home/a:temp" gives "home/a". A
        ' source with no colon returns "".
        Dim iColon As Integer = InStr(sSource, ":")   'Find the first colon
        If iColon > 0 Then                            'If colon exists then strip the erlement
            iColon -= 1
            Dim sComment As String = sSource.Substring(0, iColon)

            gReceiveProtected.Push(PriorType.CheckExpressDuplicate)
            MQTTReceiveDictionaryLock.Reset()
            Try
                For Each key As KeyValuePair(Of String, MqttReport) In MQTTReceiveDictionary
                    If key.Key.Length >= iColon AndAlso key.Key.StartsWith(sComment) Then 'topic exists and at least matches through the element
                        ' The first accepted express record of another device wins. Which one that
                        ' is depends on dictionary order.
                        If key.Value.Ref <> oMQTT.Ref AndAlso key.Value.Accept AndAlso key.Value.Express Then  'test for different device
                            sSelfDisable = key.Key
                            Exit For
                        End If
                    End If
                Next
            Catch
            End Try
            gReceiveProtected2 = PriorType.CheckExpressDuplicate
            If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
            MQTTReceiveDictionaryLock.Set()
        End If
        Return sSelfDisable
    End Function

    Private Sub UpdateExpress(ByVal sOldTopic As String, ByVal sNewTopic As String, ByVal oMQTT As MqttReport)

        'Remove old key, if it exists
        If sOldTopic <> "" Then
            Dim sKey As String = sOldTopic
            Dim iColon As Integer = InStr(sKey, ":")   'Find the first colon
            ' Express entries are keyed by topic root, the text before the first colon.
            If iColon > 0 Then sKey = sKey.Substring(0, iColon - 1)      'Get the root of the topic
            Dim iSuffix As Integer = sKey.Length
            If ExpressDictionary.ContainsKey(sKey) Then ExpressDictionary.Remove(sKey)

            'RESCAN
            If gExpressJSON Then
                gReceiveProtected.Push(PriorType.UpdateExpress)
                MQTTReceiveDictionaryLock.Reset()
                Try
                    For Each oRecord As MqttReport In MQTTReceiveDictionary.Values
                        Dim sSource As String = oRecord.Source
                        ' In JSON mode the root is handed to the first other accepted express
                        ' record under it. Add cannot collide because the key was just removed.
                        If sSource.Length >= iSuffix AndAlso sSource.StartsWith(sKey) AndAlso oRecord.Express AndAlso oRecord.Accept Then
                            ExpressDictionary.Add(sKey, {oRecord.Ref, oRecord.PluginDevice})
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                    hsWritelogEx("zalreVex Debug", "UpdateExpress", ex)
                End Try
                gReceiveProtected2 = PriorType.UpdateExpress
                If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
                MQTTReceiveDictionaryLock.Set()
            End If
        End If

        'Update the express dictionary with the new value if it exists
        If oMQTT.Express AndAlso sNewTopic <> "" Then
            Dim sKey As String = sNewTopic
            Dim iColon As Integer = InStr(sKey, ":")   'Find the first colon
            If iColon > 0 Then sKey = sKey.Substring(0, iColon - 1)      'Get the root of the topic
            ' An existing owner of the root is kept; the new record is added only when the root is
            ' free.
            If ExpressDictionary.ContainsKey(sKey) = False Then ExpressDictionary.Add(sKey, {oMQTT.Ref, oMQTT.PluginDevice})

        End If
    End Sub
    '---------------------------------------------------------------------------------
    'Manage the Express function, making changes as appropriate
    '---------------------------------------------------------------------------------
    Private Sub ManageExpress(ByVal oMQTT As MqttReport)
        Dim sSource As String = oMQTT.Source
        Dim iRef As Integer = oMQTT.Ref
        Dim sRowID As String = ""

        If ReceiveRowDictionary.TryGetValue(sSource, sRowID) Then AjaxUpdate("J" + sRowID, ExpressEntry(oMQTT.Express, sRowID))

        'This code puts the topic root into the express Dictionary
        If gExpressModeDefault AndAlso iRef <> -1 Then    'default auto-add to express dictionary
            Dim sExpress As String = sSource
            Dim iColon As Integer = InStr(sSource, ":")   'Find the first colon
            If iColon > 0 Then sExpress = sSource.Substring(0, iColon - 1)      'Get the root of the topic
            ' The first record to claim a root keeps it, and later records under the same root are
            ' not added.
            If ExpressDictionary.ContainsKey(sExpress) = False Then ExpressDictionary.Add(sExpress, {iRef, oMQTT.PluginDevice}) 'create entry inExp dict
        End If

    End Sub


    Private Sub SavePublist()
        Dim sName As String = gDataPath & gPublistSelect & ".pub"
        ' The file is written as UTF-8 without a byte order mark.
        Dim Utf8EncodingNoBOM As New UTF8Encoding(False)      'create a utf8 encoding without BOM
        If IO.File.Exists(sName) Then IO.File.Delete(sName)
        Dim sw As New IO.StreamWriter(sName, False, Utf8EncodingNoBOM)
        '------------------------------------------------------------------------------------
        'Save the substitution array
        '------------------------------------------------------------------------------------
        Dim i As Integer = 0
        ' Exactly four substitution lines, "$$1:=" to "$$4:=", are written from indexes 0 to 3.
        ' arrPublistSubstitution must hold at least four elements.
        Do
            sw.WriteLine("$$" & (i + 1).ToString & ":=" & arrPublistSubstitution(i))
            i += 1
        Loop Until i > 3
        '------------------------------------------------------------------------------------
        'Save the list
        '------------------------------------------------------------------------------------

        For i = 0 To arrPubList.Length - 1

            ' Empty entries are not written, so reloading the file yields only non-empty topics.
            If arrPubList(i) <> "" Then sw.WriteLine(arrPubList(i))
        Next
        sw.Close()
        sw = Nothing
    End Sub

    Private Function PublistNewEntry() As String

        Return JuiTextBox(MyPageId & "PublistNew", "", "20", "Publication list file contains a list of topics and payloads that can be published on command", "")

    End Function
    Private Function PublistSubstitutionEntry(ByVal i As Integer, ByVal sSubstitution As String) As String

        Return JuiTextBox(MyPageId & "PublistSubstitution" & i.ToString, sSubstitution, "20", "Topics and payloads can have substitution variables that are replaced prior to publication", "")

    End Function
    '-------------------------------------------------------------------------------------------
    'Delete all supporting devices when base device changes interface to something other than plugin
    'Data structure MQTTRefDictionary is indexed by device ref then will have an array of strings.
    '    0 = name of base deviocei
    '    1 = name of first supporting device
    '    2 = name of second supporting device ....
    '-------------------------------------------------------------------------------------------
    Private Sub DeleteSupportingDevice(ByVal iSupportingRef As Integer)
        If MQTTReceiveRefDictionary.ContainsKey(iSupportingRef) Then
            Dim sDeviceNames() As String = MQTTReceiveRefDictionary(iSupportingRef)

            ' Every topic named under this ref, base and supporting, is removed from the receive
            ' dictionary.
            For Each name In sDeviceNames
                If MQTTReceiveDictionary.ContainsKey(name) = True Then
                    MQTTReceiveDictionaryRemove(name)
                End If
            Next
        End If
        ' The feature is deleted even when the ref has no dictionary entry.
        If hs.DoesRefExist(iSupportingRef) Then hs.DeleteFeature(iSupportingRef)

    End Sub
    '----------------------------------------------------------------------------------------------------
    'Check if a device exists, then add if it does not.
    'Make the name of the device FeatureName + BaseName
    'When supporting devices are needed, their base devices are another featureRef, not parent ref
    '----------------------------------------------------------------------------------------------------
    Private Function SupportingDevice(ByVal oMQTT As MqttReport, ByVal sName As String) As Integer
        Dim iRef As Integer = -1
        Try
            Dim iBaseRef As Integer = oMQTT.Ref
            Dim bMQTTThing As Boolean = False
            Dim iFeatureRef As Integer = -1
            If hs.DoesRefExist(iBaseRef) Then      'this should never be a parent topic that does not exist
                Dim oAssoc As HashSet(Of Integer)
                oAssoc = hs.GetPropertyByRef(oMQTT.Ref, HomeSeer.PluginSdk.Devices.EProperty.AssociatedDevices)
                ' The first associated ref that is a real device becomes the parent of the new
                ' supporting device.
                If oAssoc.Count > 0 Then
                    For Each iAssocRef In oAssoc
                        If hs.IsRefDevice(iAssocRef) Then     'If this ref is an actual fevice
                            iFeatureRef = iAssocRef
                            Exit For
                        End If
                    Next
                End If
                If iFeatureRef = -1 Then
                    hsWritelog(PLUGIN_NAME, "Unable to add " & sName & "device because base device " & iBaseRef.ToString & " does not exist")
                    Return -1
                Else
                    ' The topic root stops before the first colon. Without a colon the whole
                    ' source is used.
                    Dim iColon As Integer = InStr(oMQTT.Source, ":")
                    Dim sTopic As String
                    If iColon > 0 Then
                        sTopic = oMQTT.Source.Substring(0, iColon - 1)      'Get the root of the topic
                    Else
                        sTopic = oMQTT.Source 'if load option = 0 then not a parent would show no colon
                    End If

                    ' The device name is "Location/Location2/Name" + " " + sName, taken from the
                    ' base device.
                    Dim sLocation As String = hs.GetPropertyByRef(iBaseRef, HomeSeer.PluginSdk.Devices.EProperty.Location) & "/" & hs.GetPropertyByRef(iBaseRef, HomeSeer.PluginSdk.Devices.EProperty.Location2) & "/" & hs.GetPropertyByRef(iBaseRef, HomeSeer.PluginSdk.Devices.EProperty.Name) & " " & sName

                    iRef = UseNextVirtualDevice(sLocation, sTopic, TypeFromSource(oMQTT.Source), iFeatureRef, False)
                    ' The numeric range is the full Int32 range.
                    NumberType(iRef, False, oMQTT, -2147483648.0, 2147483647.0)
                    hs.UpdateFeatureValueByRef(iRef, 0) 'set sensor value initially to zero
                    ' Supporting topics are named source + "-" + sName. Example:
                    ' "home/a:temp-Min".
                    Dim sTopicName As String = oMQTT.Source + "-" + sName
                    AddSupportingTopic(sTopicName, iRef)
                    Return iRef
                End If
            End If

        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "SupportingDevice " & oMQTT.Source, ex)
        End Try
        ' Reached when the base ref does not exist (-1) or after an exception. In the latter case
        ' this holds the new ref if the device was created before the failure.
        Return iRef

    End Function

End Class
