' Applies edits made on the MQTT settings web page to the in-memory topic tables and to persistent
' storage, then pushes refreshed row cells back to the page through AjaxUpdate. Receive entries
' are keyed by topic source in MQTTReceiveDictionary, and published non-plugin devices are keyed
' by device reference in MQTTSendDictionary. A receive entry linked to a non-plugin device is
' placed in both tables. UpdateRefNumber records the edited reference and source in iEditRef and
' sEditTopic, and UpdateVGP later uses those fields to find the entry whose value mappings it
' edits. Saved INI settings use an unsuffixed key for index 0 and append the index for other
' indexes.
Imports HomeSeer.PluginSdk.Devices
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Math
Imports Newtonsoft.Json

Partial Friend Class MQTTASP


    ''' <summary>
    ''' Edits the value-to-key mappings of the entry last selected through iEditRef (send table) or
    ''' sEditTopic (receive table), and does nothing if that entry is gone. A comma list replaces
    ''' all mappings. Text without "=", or text starting with "=", removes a mapping by that text.
    ''' "key=value;control;status" adds or replaces one mapping. Exceptions are logged, not
    ''' rethrown.
    ''' </summary>
    Private Sub UpdateVGP(ByVal sValue As String, ByVal bNonPlugin As Boolean)
        Try
            Dim oMQTT As New MqttReport
            If bNonPlugin Then
                If Not MqttAppModule.MQTTSendDictionary.TryGetValue(iEditRef, oMQTT) Then Exit Sub
            Else
                If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sEditTopic, oMQTT) Then Exit Sub
            End If
            Dim sarray() As String
            Dim colonpos As Integer
            Dim CurrentVGPItem As MqttAppModule.VGPItem
            Dim outerColl As Dictionary(Of String, MqttAppModule.VGPItem) = Nothing
            Dim sHSControl As String = ""
            Dim sHSStatus As String = ""
            Dim sError As String = ""
            Dim sValueText As String = ""
            With oMQTT
                ' A list such as "on, off" has more than one part, so the whole mapping set is
                ' rebuilt with trimmed keys and empty control and status text.
                sarray = Split(sValue, ",")
                If sarray.Length > 1 Then
                    .ClearVGP()
                    For j As Integer = 0 To sarray.Length - 1
                        .AddVGPNew(sarray(j).Trim, "", "")
                    Next
                Else
                    If InStr(sValue, "=") > 0 Then
                        If sValue.StartsWith("=") Then
                            .RemoveVGP(sValue)
                        Else
                            'MQTTKey = HSValue;HSControl;HSStatus
                            sarray = Split(sValue, "=")
                            Dim sarray2() As String = Split(sarray(1), ";")
                            ' Only a numeric value is accepted. For "on=1" the control and status
                            ' both default to the key, giving on/1/on/on. For "on=1;On;Active"
                            ' they are taken as On and Active.
                            If IsNumeric(sarray2(0)) = True Then
                                sValueText = sarray2(0)
                                colonpos = CInt(sValueText)
                                If sarray2.Length > 2 Then
                                    sHSStatus = sarray2(2)
                                Else
                                    sHSStatus = sarray(0)
                                End If
                                If sarray2.Length > 1 Then
                                    sHSControl = sarray2(1)
                                Else
                                    sHSControl = sarray(0)
                                End If
                                ' Any mapping that already uses the same HS value is dropped
                                ' first, so each HS value is left with one key. The loop exits
                                ' straight after the removal, before the collection changes again.
                                For Each iHSValue As MqttAppModule.VGPItem In .GetVGP.Values
                                    If iHSValue.HSValue = colonpos Then
                                        .RemoveVGP(iHSValue.MQTTKey)
                                        Exit For
                                    End If
                                Next
                                CurrentVGPItem = New MqttAppModule.VGPItem
                                CurrentVGPItem.MQTTKey = sarray(0)
                                CurrentVGPItem.HSValue = colonpos
                                CurrentVGPItem.HSStatus = sHSStatus
                                CurrentVGPItem.HSControl = sHSControl
                                .AddVGP(CurrentVGPItem)
                            Else
                                sError = "text after = is not a number"
                            End If
                        End If
                        ' The error text is set only in the non-numeric branch, so the popup shows
                        ' only for that case.
                        If sError <> "" Then AjaxUpdate("PAGE_popmessage", sError)
                    Else
                        .RemoveVGP(sValue)
                    End If
                End If
                ' Where the change is stored depends on the entry. A send-table entry is saved as
                ' non-plugin. A receive entry that has a device reference updates that device's
                ' properties. A receive entry without one (Ref -1) is saved as a receive record.
                If bNonPlugin Then
                    Database.SaveNonPlugin(oMQTT)
                Else
                    If .Ref <> -1 Then
                        hsCommon.UpdateDeviceProperties(oMQTT, False)
                    Else
                        Database.SaveReceive(oMQTT)
                    End If
                End If
            End With
        Catch objException As Exception
            hsCommon.hsWritelogEx(MqttAppModule.PLUGIN_NAME, "UpdateVGP " & sValue, objException)
        End Try

    End Sub

    ''' <summary>
    ''' Stores the subscription template for one broker index, saves it quoted under
    ''' SubscriptionTemplate or, for example, SubscriptionTemplate2, and then resubscribes that
    ''' index.
    ''' </summary>
    Private Sub AcceptSubscriptionTempate(ByVal iIndex As Integer, ByVal sValue As String)
        Dim sIndex As String
        If iIndex = 0 Then
            sIndex = ""
        Else
            sIndex = iIndex.ToString
        End If
        MqttAppModule.gSubscriptionTemplate(iIndex) = sValue
        MqttAppModule.hs.SaveINISetting("General", "SubscriptionTemplate" & sIndex, """" & sValue & """", MqttAppModule.MQTT_INI_FILE)
        Call MqttAppModule.MQTTSubscribe(iIndex, 13)
    End Sub

    ''' <summary>
    ''' Non-numeric input is ignored. Otherwise the current option becomes the previous one before
    ''' the new option is applied. Both are saved as one quoted pair, so changing from 0 to 2 writes
    ''' "2,0". The discovery section is redrawn before resubscribing.
    ''' </summary>
    Private Sub AcceptNoDiscovery(ByVal iIndex As Integer, ByVal sValue As String)
        If IsNumeric(sValue) Then
            Dim sIndex As String
            If iIndex = 0 Then
                sIndex = ""
            Else
                sIndex = iIndex.ToString
            End If
            ' Clearing the reported flag lets the next subscribe cycle report the no-subscription
            ' state again under the new option.
            MqttAppModule.gNoSubscribedReported(iIndex) = False
            MqttAppModule.gPreviousSubscribeOption(iIndex) = MqttAppModule.gSubscribeOption(iIndex)
            MqttAppModule.gSubscribeOption(iIndex) = CInt(sValue)
            MqttAppModule.hs.SaveINISetting("General", "NoDiscovery" & sIndex, """" & sValue & "," & MqttAppModule.gPreviousSubscribeOption(iIndex).ToString & """", MqttAppModule.MQTT_INI_FILE)

            AjaxUpdate("TopicDiscoveryDiv", CStr(TopicDiscoveryEntry()))
            Call MqttAppModule.MQTTSubscribe(iIndex, 14)
        End If

    End Sub
    ''' <summary>
    ''' The INI file gets the clock time that lies the entered number of minutes from now, not the
    ''' number itself. For example, 10 entered now is saved as the time ten minutes later.
    ''' </summary>
    Private Sub AcceptDiscoveryRestoreMinutes(ByVal iIndex As Integer, ByVal sValue As String)

        If IsNumeric(sValue) Then
            Dim sIndex As String
            If iIndex = 0 Then
                sIndex = ""
            Else
                sIndex = iIndex.ToString
            End If
            MqttAppModule.gDiscoveryRestoreMinutes(iIndex) = CInt(sValue)
            Dim xTime As String = DateAdd(DateInterval.Minute, MqttAppModule.gDiscoveryRestoreMinutes(iIndex), Now).ToString
            MqttAppModule.hs.SaveINISetting("General", "DiscoveryRestoreMinutes" & sIndex, """" & xTime & """", MqttAppModule.MQTT_INI_FILE)
            ' After saving, the in-memory value is scaled by 6, so an entry of 10 leaves 60 in
            ' gDiscoveryRestoreMinutes.
            MqttAppModule.gDiscoveryRestoreMinutes(iIndex) *= 6
        End If

    End Sub

    ''' <summary>
    ''' An empty entry gives a one-element array holding an empty string, not an empty array. Any
    ''' other entry is split on commas without trimming, and the raw text is saved quoted.
    ''' </summary>
    Private Sub AcceptAutoAssociateTemplate(iIndex As Integer, sValue As String)
        If sValue = "" Then
            MqttAppModule.gAutoAssociateTemplate(iIndex) = New String() {""}
        Else
            MqttAppModule.gAutoAssociateTemplate(iIndex) = sValue.Split(","c)
        End If
        Dim sIndex As String
        If iIndex = 0 Then
            sIndex = ""
        Else
            sIndex = iIndex.ToString
        End If
        Call MqttAppModule.hs.SaveINISetting("General", "AutoAssociateTemplate" & sIndex, """" & sValue & """", MqttAppModule.MQTT_INI_FILE)
    End Sub


    ''' <summary>
    ''' Links a receive entry to a device reference typed on the page. Empty text unlinks the entry.
    ''' A number naming an existing device that belongs to another interface links the entry to that
    ''' device for publishing as well.
    ''' </summary>
    Private Sub UpdateSubRef(ByVal oMQTT As MqttReport, ByVal sRef As String)
        Dim sSource As String = oMQTT.Source
        ' bError is set whenever one of the handled branches runs. The closing popup therefore
        ' appears only when the text is non-numeric, names no device, or names a device owned by
        ' this plugin.
        Dim bError As Boolean = False
        Const oEnterValueMessage As String = "Check to associate new HS Device with MQTT Topic.  If Topic is to be associated with existing HS Device then use the Ref box to the right to enter the non-plugin Device Reference."
        If sRef = "" Then
            bError = True
            Dim iRef As Integer = oMQTT.Ref
            ' When the old reference is a published non-plugin device, the receive entry returns
            ' to plugin-device mode with Ref -1 and Accept cleared. The send entry loses its
            ' source and topic and is saved as non-plugin, and its row is redrawn.
            If MqttAppModule.MQTTSendDictionary.ContainsKey(iRef) Then
                oMQTT.PluginDevice = 1
                MqttAppModule.RemoveFromMQTTRefDictionary(oMQTT.Ref, oMQTT.Source)
                oMQTT.Ref = -1
                oMQTT.Accept = False
                Database.SaveReceive(oMQTT)

                Dim oMQTTnew As MqttReport = MqttAppModule.MQTTSendDictionary.Item(iRef)
                With oMQTTnew
                    .Source = ""
                    .Topic = ""
                    .Accept = False
                    UpdateEditPub(oMQTTnew)
                    .PluginDevice = 0
                End With
                Database.SaveNonPlugin(oMQTTnew)
                Dim iRowNew As String = ""
                If SendRowDictionary.TryGetValue(iRef, iRowNew) Then
                    AjaxUpdate("K" & iRowNew, HSTopicEntry(oMQTTnew, iRowNew))
                End If
                UpdateEditPub(oMQTTnew)
                ' The flag tells the module that the published-topic set must be rebuilt after the
                ' send entry's topic was cleared.
                MqttAppModule.gSendRebuildNeeded = True
            End If

            ' The accept, expression, topic and ref cells (B, J, K, I) of the receive row are
            ' refreshed only if that source currently has a row on the page.
            Dim iRowS As String = ""
            If ReceiveRowDictionary.TryGetValue(sSource, iRowS) Then
                AjaxUpdate("B" & iRowS, AcceptEntry(oMQTT, iRowS, oEnterValueMessage))
                AjaxUpdate("J" & iRowS, ExpressEntry(oMQTT.Express, iRowS))
                AjaxUpdate("K" & iRowS, HSTopicEntry(oMQTT, iRowS))
                AjaxUpdate("I" & iRowS, RefEntry(oMQTT, iRowS))
            End If
        Else
            If IsNumeric(sRef) Then
                Dim iRef As Integer = CInt(sRef)
                If MqttAppModule.hs.DoesRefExist(iRef) Then
                    If MqttAppModule.hs.GetPropertyByRef(iRef, EProperty.Interface) <> MqttAppModule.PLUGIN_NAME Then
                        bError = True
                        Dim iOldRef As Integer = oMQTT.Ref
                        ' The plugin-owned device previously created for this topic is deleted
                        ' along with its parent link, and its reference mapping is removed before
                        ' the entry is pointed at the external device.
                        MqttAppModule.DeleteDeviceAndParentLink(iOldRef, False)
                        MqttAppModule.RemoveFromMQTTRefDictionary(iOldRef, oMQTT.Source)
                        oMQTT.Ref = iRef
                        oMQTT.PluginDevice = 0
                        ' Any stored record keyed by the new reference is deleted before the
                        ' receive entry is saved with that reference.
                        Database.DeleteRefRecord(iRef)
                        Database.SaveReceive(oMQTT)

                        Dim iRowS As String = ""
                        If ReceiveRowDictionary.TryGetValue(sSource, iRowS) Then
                            AjaxUpdate("B" & iRowS, AcceptEntry(oMQTT, iRowS, oEnterValueMessage))
                            AjaxUpdate("J" & iRowS, ExpressEntry(oMQTT.Express, iRowS))
                            AjaxUpdate("K" & iRowS, HSTopicEntry(oMQTT, iRowS))
                            AjaxUpdate("I" & iRowS, RefEntry(oMQTT, iRowS))
                        End If
                        Dim oMQTTnew As New MqttReport
                        Dim bFound As Boolean = False
                        ' The send entry for the external device is reused if it exists, or else
                        ' created through the database layer. If creation returns Nothing, the
                        ' publishing setup is skipped.
                        If MqttAppModule.MQTTSendDictionary.TryGetValue(iRef, oMQTTnew) Then
                            bFound = True
                        Else
                            oMQTTnew = Database.AddToMQTTSend(iRef)
                        End If
                        If Not oMQTTnew Is Nothing Then
                            With oMQTTnew
                                .Source = oMQTT.Source
                                .Topic = oMQTT.Topic
                                ' An empty topic gets a default topic only when the entry is not
                                ' flagged for InfluxDB and gDeviceHistoryAll is not 2. Otherwise
                                ' the topic stays empty and nothing is added to the send topic
                                ' list.
                                If .Topic = "" Then
                                    If Not .InfluxDB AndAlso MqttAppModule.gDeviceHistoryAll <> 2 Then
                                        .Topic = DefaultTopic(iRef)
                                        MqttAppModule.AddToMQTTSendTopicList(MqttAppModule.ExpandSendTopic(oMQTTnew))
                                    End If
                                Else
                                    Dim sTopic As String = MqttAppModule.ExpandSendTopic(oMQTTnew)
                                    MqttAppModule.AddToMQTTSendTopicList(sTopic)
                                End If

                                .Accept = True

                                ' Both flags are raised so value changes on the device are
                                ' published and the send topic set is rebuilt.
                                MqttAppModule.gValueCallback = True
                                MqttAppModule.gSendRebuildNeeded = True
                                ' iRowS is reused here for the send-table row of the device
                                ' reference, not for the receive row looked up earlier.
                                If SendRowDictionary.TryGetValue(iRef, iRowS) Then
                                    AjaxUpdate("K" & iRowS, HSTopicEntry(oMQTTnew, iRowS))
                                End If
                                UpdateEditPub(oMQTTnew)
                            End With
                        End If

                    End If

                End If
            End If
        End If
        If Not bError Then
            AjaxUpdate("PAGE_popmessage", "Entered Device Reference does not exist or is owned by branelorMQTT plugin")
        End If
    End Sub


    'check and update MQTT Device Reference number
    Private Function UpdateRefNumber(ByVal sSource As String, ByVal sValue As String) As Boolean
        ' Accepts any reference that exists in HS. Its Interface property decides whether the
        ' receive entry becomes a plugin device (1) or a non-plugin device (0).
        Dim bValid As Boolean = False
        Dim sErr As String = ""
        Const oEnterValueMessage As String = "Check to associate new HS Device with MQTT Topic.  If Topic is to be associated with existing HS Device then use the Ref box to the right to enter the non-plugin Device Reference."

        Dim iRef As Integer
        If IsNumeric(sValue) Then
            iRef = CInt(sValue)
            If MqttAppModule.hs.DoesRefExist(iRef) Then bValid = True
        End If
        If Not bValid Then
            AjaxUpdate("PAGE_popmessage", "Entered Device Reference does not exist")
            Return False
        Else
            Dim oMQTT As MqttReport = MqttAppModule.MQTTReceiveDictionary.Item(sSource)
            Dim iOldRef As Integer = oMQTT.Ref
            Dim iNew As Integer
            If MqttAppModule.hs.GetPropertyByRef(iRef, EProperty.Interface) = MqttAppModule.PLUGIN_NAME Then
                iNew = 1
            Else
                iNew = 0
            End If

            ' When the mode changes, the stored record for the old mode is deleted. Switching to
            ' non-plugin deletes the source-keyed record, and switching to plugin deletes the
            ' ref-keyed record.
            If oMQTT.PluginDevice <> iNew Then
                If iNew = 0 Then
                    Database.DeleteSourceRecord(sSource)
                Else
                    Database.DeleteRefRecord(iRef)
                End If
            End If

            oMQTT.Accept = True
            oMQTT.Ref = iRef
            oMQTT.PluginDevice = iNew

            ' Removes this source from the list of sources mapped to the old reference. A
            ' one-element list is dropped entirely. A longer list is compacted and shortened by
            ' one. For example, {a,b,c} without b becomes {a,c}.
            If iOldRef <> -1 Then
                Dim aSource As String() = New String() {}
                If MqttAppModule.MQTTReceiveRefDictionary.TryGetValue(iOldRef, aSource) Then
                    MqttAppModule.MQTTReceiveRefDictionary.Remove(iOldRef)
                    If aSource.Length <> 1 Then
                        If aSource(0) = sSource Then
                            For i As Integer = 0 To aSource.Length - 2
                                aSource(i) = aSource(i + 1)
                            Next
                        Else
                            Dim j As Integer = 0
                            For i As Integer = 0 To aSource.Length - 1
                                If aSource(i) <> sSource Then
                                    aSource(j) = aSource(i)
                                    j += 1
                                End If
                            Next
                        End If

                        ' The array is copied while being shortened, so the dictionary entry is
                        ' removed and added again rather than edited in place.
                        ReDim Preserve aSource(aSource.Length - 2)
                        MqttAppModule.MQTTReceiveRefDictionary.Add(iOldRef, aSource)
                    End If
                End If
            End If

            MqttAppModule.AddToMQTTRefDictionary(iRef, sSource)
            ' Item throws if the source has no row, so this relies on the source being shown on
            ' the page.
            Dim i2 As Integer = CInt(ReceiveRowDictionary.Item(sSource))
            AjaxUpdate("B" & i2, AcceptEntry(oMQTT, i2, oEnterValueMessage))

            ' A non-plugin entry gets a default topic if it has none. It replaces any send entry
            ' for that reference, so the same report object sits in both tables, and it is saved
            ' as non-plugin.
            If iNew = 0 Then
                If oMQTT.Topic = "" Then
                    oMQTT.Topic = DefaultTopic(iRef)
                    Dim sTopic As String = MqttAppModule.ExpandSendTopic(oMQTT)
                    MqttAppModule.AddToMQTTSendTopicList(sTopic)
                End If
                If MqttAppModule.MQTTSendDictionary.ContainsKey(iRef) Then
                    MqttAppModule.MQTTSendDictionaryRemove(iRef)
                End If
                MqttAppModule.MQTTSendDictionaryAdd(iRef, oMQTT)
                Database.SaveNonPlugin(oMQTT)
                AjaxUpdate("K" & i2, HSTopicEntry(oMQTT, i2))
            Else
                Database.SaveReceive(oMQTT)
                AjaxUpdate("K" & i2, TopicEntry(oMQTT, i2))
            End If

            ' Remembering the reference and source here is what lets a later UpdateVGP call find
            ' this entry.
            iEditRef = iRef
            sEditTopic = sSource
            Return True
        End If

    End Function
    ''' <summary>
    ''' Returns "Name|Location|Location2" for the device. Any negative reference, such as -1 for an
    ''' unlinked entry, gives "Unknown".
    ''' </summary>
    Private Function MQTTName(ByVal iRef As Integer) As String
        Dim sName As String = ""
        If iRef > -1 Then
            sName = MqttAppModule.hs.GetPropertyByRef(iRef, EProperty.Name)
            Dim sLocation As String = MqttAppModule.hs.GetPropertyByRef(iRef, EProperty.Location)
            Dim sLocation2 As String = MqttAppModule.hs.GetPropertyByRef(iRef, EProperty.Location2)
            Return sName & "|" & sLocation & "|" & sLocation2
        Else
            sName = "Unknown"
            Return sName
        End If

    End Function

    ''' <summary>
    ''' Replaces the payload template of a receive entry and saves it. An unknown source is ignored,
    ''' and exceptions are logged.
    ''' </summary>
    Private Sub UpdateSubPayload(ByVal sSource As String, ByVal sValue As String)
        Try
            Dim oMQTT As New MqttReport
            If MqttAppModule.MQTTReceiveDictionary.TryGetValue(sSource, oMQTT) Then
                oMQTT.Template = sValue
                Database.SaveReceive(oMQTT)
            End If

        Catch objException As Exception
            hsCommon.hsWritelogEx(MqttAppModule.PLUGIN_NAME, "UpdateSubPayload " & sSource, objException)
        End Try

    End Sub

    Private Sub UpdateSubTag(ByVal sSource As String, ByVal sValue As String)
        Try
            Dim oMQTT As New MqttReport
            If MqttAppModule.MQTTReceiveDictionary.TryGetValue(sSource, oMQTT) Then
                oMQTT.Tag = sValue
                Database.SaveReceive(oMQTT)
                ' The Influx field mapping is refreshed with the new tag only when the device
                ' already has an entry there. The tag alone does not add a device to it.
                If MqttAppModule.InfluxFieldNameDictionary.ContainsKey(oMQTT.Ref) Then
                    hsCommon.AddDeviceToInfluxDictionary(oMQTT.Ref, sValue)
                End If
            End If

        Catch objException As Exception
            hsCommon.hsWritelogEx(MqttAppModule.PLUGIN_NAME, "UpdateSubTag " & sSource, objException)
        End Try

    End Sub


    ''' <summary>
    ''' Both parent updaters look up their entry, by reference in the send table or by source in the
    ''' receive table, and hand it to UpdateParentGroup. Missing entries are ignored.
    ''' </summary>
    Private Sub UpdatePubParent(ByVal iRef As Integer, ByVal sValue As String)
        Dim oMQTT As New MqttReport
        If MqttAppModule.MQTTSendDictionary.TryGetValue(iRef, oMQTT) Then
            UpdateParentGroup(oMQTT, sValue)
        End If

    End Sub
    Private Sub UpdateSubParent(ByVal sSource As String, ByVal sValue As String)

        Dim oMQTT As New MqttReport
        If MqttAppModule.MQTTReceiveDictionary.TryGetValue(sSource, oMQTT) Then
            UpdateParentGroup(oMQTT, sValue)
        End If

    End Sub


End Class
