' Builds HTML fragments and Ajax refreshes for a settings page. It covers chart setup entries,
' paging for the history and association tables, and the three-slot category, device and topic
' filters. GetChartParameters copies one chart's saved setup from the CHART section of the INI
' file into shared chart globals, and the entry functions render their boxes from those globals,
' so parsing must come before redrawing. Other routines edit the MqttReport entries kept in the
' send dictionary (keyed by device ref) and the receive dictionary (keyed by topic), save them,
' and push the changed row cells back to the page. The change handlers set or clear bits in a
' report's ChangeType and register the matching event callback the first time that bit is turned
' on.
Imports HomeSeer.PluginSdk.Devices
Imports Newtonsoft
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Math
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports MCSJSON.jsonHelper

Partial Friend Class MQTTASP

    ''' <summary>
    ''' Replaces any receive entry for sSource with a fresh report marked as an accepted
    ''' plugin-device topic bound to iRef. It then records the reverse ref-to-topic mapping and
    ''' saves the report. Removing first makes sure the new report, and not a stale one, is the one
    ''' stored under that topic.
    ''' </summary>
    Private Sub AddSupportingTopic(sSource As String, iRef As Integer)
        If MQTTReceiveDictionary.ContainsKey(sSource) Then
            MQTTReceiveDictionaryRemove(sSource)
        End If
        Dim NewReport As New MqttReport
        With NewReport
            .Init()
            .Source = sSource
            .StatusType = StatusTypes.PluginDeviceTopic
            .Ref = iRef
            .Accept = True
            .PluginDevice = 1
        End With
        MQTTReceiveDictionaryAdd(sSource, NewReport)
        AddToMQTTRefDictionary(iRef, sSource)
        SaveReceive(NewReport)
    End Sub

    ''' <summary>
    ''' Only parameters present in the stored setup overwrite their globals; the rest keep the
    ''' values from the previous chart. With "All" and a valid gChartAllIndex, the chart name comes
    ''' from gChartList and also becomes the title. Example setup
    ''' "{ChartMin1:0,ChartMax1:100,LockChartAxis:1}" sets sChartMin1 "0", sChartMax1 "100" and
    ''' gLockChartAxis True.
    ''' </summary>
    Sub GetChartParameters(sChartName As String)

        Dim sSetup As String
        Dim sChart As String

        If gChartAllIndex >= 0 AndAlso sChartName = "All" Then
            sChart = gChartList(gChartAllIndex)
            sChartTitle = sChart
        Else
            sChart = sChartName
        End If

        ' A missing key returns the empty default, and the check below then leaves every chart
        ' global untouched.
        sSetup = hs.GetINISetting("CHART", sChart, "", MQTT_INI_FILE)

        If sSetup = "" Then Exit Sub

        Dim iPos As Integer

        ' Drops the first and last characters, which are taken as the wrapping delimiters, then
        ' splits entries on commas, so no value can hold a comma.
        Dim arrSetup() As String = Split(sSetup.Substring(1, sSetup.Length - 2), ",")
        Dim sParam As String
        Dim sValue As String
        For Each sEntry As String In arrSetup
            ' InStr is 1-based and finds the first colon, so iPos > 1 skips entries with no colon
            ' or no name. Later colons stay in the value: "Duration:01 00:00:00" gives iPos 9,
            ' name "Duration" and value "01 00:00:00".
            iPos = InStr(sEntry, ":")
            If iPos > 1 Then
                sParam = sEntry.Substring(0, iPos - 1)
                ' A colon as the last character yields an empty value instead of an out-of-range
                ' Substring.
                If iPos < sEntry.Length Then
                    sValue = sEntry.Substring(iPos)
                Else
                    sValue = ""
                End If
                Select Case sParam
                    Case "ChartDates"
                        ' Commas already split the setup entries, so several dates are stored with
                        ' '-' between them; every '-' becomes ',' here.
                        gChartDates = Replace(sValue, "-", ",")
                    Case "ChartStartTime"
                        gChartStartTime = sValue
                    Case "ChartEndTime"
                        gChartEndTime = sValue
                    Case "Duration"
                        gChartDuration = sValue
                    Case "ChartTopic1"
                        ' Topic lists are stored separated by ';' and become string arrays.
                        gChartTopic1 = sValue.Split(";")
                    Case "ChartTopic2"
                        gChartTopic2 = sValue.Split(";")
                    Case "ChartMin1"
                        sChartMin1 = sValue
                    Case "ChartMax1"
                        sChartMax1 = sValue
                    Case "ChartMin2"
                        sChartMin2 = sValue
                    Case "ChartMax2"
                        sChartMax2 = sValue
                    Case "LockChartAxis"
                        ' Only the exact text "1" locks the axes; an empty value or any other
                        ' value unlocks them.
                        gLockChartAxis = sValue = "1"
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Parsing comes first so the date, time and duration boxes redrawn next show the newly loaded
    ''' chart's values.
    ''' </summary>
    Private Sub LoadSelectedChart()
        GetChartParameters(gChartSelect)
        AjaxUpdate("ChartDateDiv", ChartDateEntry)
        AjaxUpdate("ChartTimeDiv", ChartTimeEntry)
        AjaxUpdate("ChartDurationDiv", ChartDurationEntry)
        RedrawSelectors()
    End Sub

    Private Function ChartDateEntry() As String
        Dim sDefaultDate As String
        ' A duration takes precedence over absolute dates, so the date box is left blank whenever
        ' gChartDuration is set, as ChartTimeEntry also does.
        If gChartDuration = "" Then
            sDefaultDate = gChartDates
        Else
            sDefaultDate = ""
        End If
        Dim sEntry As String = JuiTextBox(MyPageId & "ChartDates", sDefaultDate, "4", _
                    "Using ';' as separator, Pick one or two dates that will mark the start and end dates of displayed messages", "")
        Return sEntry
    End Function

    Private Function ChartTypeEntry() As String
        Return JuiRadio(MyPageId & "ChartFileType", {"png", "jpg"}, gChartFileType, "Select png vs. jpg file format for chart.", "")
    End Function

    ''' <summary>
    ''' The filename box is prefilled with the selected chart name, so Save overwrites that chart's
    ''' setup unless the user types a new name.
    ''' </summary>
    Private Function ChartSaveEntry() As String
        Dim sEntry As String
        Dim o As New Text.StringBuilder

        o.Append("<table><tr><td>Filename:</td><td>")
        o.Append(JuiTextBox(MyPageId & "ChartSaveName", gChartSelect, "30", _
                    "Name of chart that can later be loaded with defined setup parameters", ""))
        o.Append("</td><tr><td colspan='2'>")
        o.Append(JuiButton(MyPageId & "ChartSave", "Save", "Press to save setup parameters for this chart", ""))
        o.Append(JuiButton(MyPageId & "ChartDelete", "Delete", "Press to delete the setup parameters for this chart", ""))
        o.Append("</td></tr></table>")
        sEntry = o.ToString
        o = Nothing
        Return sEntry
    End Function
    Private Function ChartTimeEntry() As String
        Dim sEntry As String
        Dim o As New Text.StringBuilder
        Dim sStartTime As String
        Dim sEndTime As String
        ' The fragment carries its own ChartTimeDiv wrapper because LoadSelectedChart replaces
        ' that same div with this output, and the id has to survive for the next refresh.
        o.Append("<div id='")
        o.Append("ChartTimeDiv")

        o.Append("'>")
        o.Append("<table><tr><td>Start:</td><td>")
        ' Start and end times show only when no duration is set; with a duration both boxes are
        ' blank.
        If gChartDuration = "" Then
            sStartTime = gChartStartTime
            sEndTime = gChartEndTime
        Else
            sStartTime = ""
            sEndTime = ""
        End If
        o.Append(JuiTextBox(MyPageId & "ChartStartTime", sStartTime, "4", _
                            "Pick time of the chart start date", ""))
        o.Append("</td></tr><td>End:</td><td>")
        o.Append(JuiTextBox(MyPageId & "ChartEndTime", sEndTime, "4", _
                            "Pick time of the chart end date", ""))

        o.Append("</td></tr></table>")
        o.Append("</div>")
        sEntry = o.ToString
        o = Nothing
        Return sEntry
    End Function

    ''' <summary>
    ''' Renders the left Y axis bounds from sChartMin1 and sChartMax1; a blank value means
    ''' autoscale.
    ''' </summary>
    Private Function ChartLeftMinMaxEntry() As String
        Dim sEntry As String
        Dim o As New Text.StringBuilder
        o.Append("<table><tr><td>Left Min:</td><td>")
        o.Append(JuiTextBox(MyPageId & "ChartMin1", sChartMin1, "4", _
                    "Minimum value to be used on Left Y axis. Blank is autoscale.", ""))
        o.Append("</td><tr><td>Left Max:</td><td>")
        o.Append(JuiTextBox(MyPageId & "ChartMax1", sChartMax1, "4", _
                    "Maximum value to be used on Left Y axis. Blank is autoscale.", ""))
        o.Append("</td></tr></table>")
        sEntry = o.ToString
        o = Nothing
        Return sEntry
    End Function

    ''' <summary>
    ''' Renders the right Y axis bounds from sChartMin2 and sChartMax2, plus the checkbox bound to
    ''' gLockChartAxis that ties the right axis scale to the left.
    ''' </summary>
    Private Function ChartRightMinMaxEntry() As String
        Dim sEntry As String
        Dim o As New Text.StringBuilder
        o.Append("<table><tr><td>Right Min:</td><td>")
        o.Append(JuiTextBox(MyPageId & "ChartMin2", sChartMin2, "4", _
                    "Minimum value to be used on Right Y axis. Blank is autoscale.", ""))
        o.Append("</td><tr><td>Right Max:</td><td>")
        o.Append(JuiTextBox(MyPageId & "ChartMax2", sChartMax2, "4", _
                    "Maximum value to be used on Right Y axis. Blank is autoscale.", ""))
        o.Append("</td></tr></table>")
        o.Append(JuiCheckbox(MyPageId & "LockChartAxis", "Sync to Left", gLockChartAxis, _
                    "Check to force right Y axis to be scaled same as left scaled axis.", ""))
        sEntry = o.ToString
        o = Nothing
        Return sEntry
    End Function

    ''' <summary>
    ''' A blank duration switches the date and time boxes back to absolute start and end values.
    ''' </summary>
    Private Function ChartDurationEntry() As String
        Dim sEntry As String = JuiTextBox(MyPageId & "Duration", gChartDuration, "10", _
                        "Number of dd hh:mm:ss in past to start chart.  Blank to use absolute start and end date-time.", "")
        Return sEntry
    End Function

    ''' <summary>
    ''' Rebuilds InfluxFieldNameDictionary from scratch with every send and receive report flagged
    ''' InfluxDB. When gDeviceHistoryAll is 2, every report is included. A device present in both
    ''' dictionaries is passed twice to AddDeviceToInfluxDictionary.
    ''' </summary>
    Private Sub RebuildInfluxFieldDictionary()

        InfluxFieldNameDictionary.Clear()
        ' Pushes a marker and resets the lock for the span of the enumeration; both are undone
        ' below once the loop ends.
        gSendProtected.Push(-6)

        MQTTSendDictionaryLock.Reset()
        ' An exception silently ends the loop early, but execution still reaches the Pop and Set
        ' below, so the lock is released and the marker removed.
        Try
            For Each KP As KeyValuePair(Of Integer, MqttReport) In MQTTSendDictionary
                If KP.Value.InfluxDB OrElse gDeviceHistoryAll = 2 Then
                    Dim ref As Integer = KP.Key
                    hsCommon.AddDeviceToInfluxDictionary(ref, KP.Value.Tag)
                End If
            Next
        Catch
        End Try
        ' Pops only when the stack holds something.
        If gSendProtected.Count > 0 Then gSendProtected.Pop()
        MQTTSendDictionaryLock.Set()

        gReceiveProtected.Push(-16)

        MQTTReceiveDictionaryLock.Reset()
        Try
            ' Receive entries are keyed by topic, so the device ref is read from the report
            ' instead of the key.
            For Each KP As KeyValuePair(Of String, MqttReport) In MQTTReceiveDictionary
                If KP.Value.InfluxDB OrElse gDeviceHistoryAll = 2 Then
                    Dim ref As Integer = KP.Value.Ref
                    hsCommon.AddDeviceToInfluxDictionary(ref, KP.Value.Tag)
                End If
            Next
        Catch
        End Try
        ' This marker is written to gReceiveProtected2 and stays there after the stack entry is
        ' popped.
        gReceiveProtected2 = -16
        If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
        MQTTReceiveDictionaryLock.Set()

    End Sub

    ''' <summary>
    ''' Splits on ';' and rejects more than two parts with a popup, returning "". Example:
    ''' "d1;d2;d3" gives three parts and keeps the old range. One or two parts are handed to
    ''' GoodHistoryDates, whose result is returned.
    ''' </summary>
    Private Function DateValidate(sValue As String) As String

        Dim sError As String = ""
        Dim arrDates = Split(sValue, ";")
        If arrDates.Length > 2 Then sError = "Only two dates can be selected for a range of dates."

        If sError <> "" Then
            AjaxUpdate("PAGE_popmessage", sError & "Range remains unchanged")
            Return ""
        End If
        Return GoodHistoryDates(sValue)

    End Function

    ''' <summary>
    ''' Acts only when the edited device exists and sEditTopic has a receive entry. A value equal to
    ''' MQTTSEND sets the iStatus bits with Or; anything else clears them with And Not. Example:
    ''' Misc 5 with iStatus 4 stays 5 when set and becomes 1 when cleared.
    ''' </summary>
    Private Sub SetMisc(iStatus As EMiscFlag, sValue As String)
        If hs.DoesRefExist(iEditRef) Then
            If MQTTReceiveDictionary.ContainsKey(sEditTopic) Then
                Dim MQTTReport As MqttReport = MQTTReceiveDictionary(sEditTopic)
                If sValue = MQTTSEND Then
                    MQTTReport.Misc = (iStatus) Or MQTTReport.Misc
                Else
                    MQTTReport.Misc = (Not iStatus) And MQTTReport.Misc
                End If
                ' Saves the report and mirrors Misc onto the device property, so both hold the
                ' same flags.
                SaveReceive(MQTTReport)
                hs.UpdatePropertyByRef(iEditRef, EProperty.Misc, MQTTReport.Misc)

                ' Only Number and Text status types pass their flags on to the parent.
                If MQTTReport.StatusType = StatusTypes.Number Or MQTTReport.StatusType = StatusTypes.Text Then
                    SyncMiscToParent(MQTTReport)
                End If
                ' Records the ref as changed when the edit popup is open.
                If bEditPopup Then gEditRefChange = iEditRef.ToString

            End If
        End If

    End Sub
    ''' <summary>
    ''' With no template, builds the topic from MQTTName. "||" is replaced before "|" so a double
    ''' bar becomes one '/'. The MQTT wildcards '+' and '#' become words. A leading '/' is dropped
    ''' before PUBLISH_NAME is prefixed. Example: "Kitchen||Light #1" becomes "Kitchen/Light_hash1".
    ''' A set template is returned unchanged for every ref.
    ''' </summary>
    Private Function DefaultTopic(iRef As Integer) As String
        If gDefaultTopicTemplate = "" Then
            Dim sTopic As String = Replace(Replace(Replace(Replace(Replace(MQTTName(iRef), "||", "/"), " ", "_"), "|", "/"), "+", "and"), "#", "hash")
            If sTopic <> "" AndAlso sTopic.StartsWith("/") Then
                sTopic = sTopic.Substring(1)
            End If
            Return PUBLISH_NAME & sTopic
        Else
            Return gDefaultTopicTemplate
        End If
    End Function


    ''' <summary>
    ''' Puts a device into edit mode by ref. Non-plugin devices get a send entry, created if needed
    ''' and defaulted if not yet accepted. Plugin devices are shown through a receive topic, which
    ''' is synthesized when the device has none. Returns the existing send Source when the device
    ''' already had a send entry and "" otherwise. A non-numeric value or an unknown ref gives a
    ''' popup and "", and exceptions are logged and give "".
    ''' </summary>
    Private Function EditRefEntry(sValue As String) As String

        Try
            Dim iRef As Integer
            Dim MQTTReport As MqttReport
            Dim sRetVal As String = ""
            If IsNumeric(sValue) Then
                iRef = CInt(sValue)
                If hs.DoesRefExist(iRef) Then
                    If hs.GetPropertyByRef(iRef, EProperty.Interface) <> PLUGIN_NAME Then
                        iEditRef = iRef
                        ' This placeholder is replaced by TryGetValue on a hit and discarded on a
                        ' miss.
                        MQTTReport = New MqttReport
                        If MQTTSendDictionary.TryGetValue(iRef, MQTTReport) Then
                            sRetVal = MQTTReport.Source
                        Else    'build a new entry for this device
                            MQTTReport = New MqttReport
                            MQTTReport.Init()
                            MQTTSendDictionaryAdd(iRef, MQTTReport)

                        End If
                        With MQTTReport
                            ' An unaccepted report is not yet associated, so only then are
                            ' defaults applied. An already accepted report keeps its settings.
                            If Not .Accept Then
                                .Ref = iRef
                                .LastDate = #1/1/1900#
                                .PluginDevice = 0
                                .Accept = True
                                .Reject = False
                                .Express = gExpressModeDefault
                                gValueCallback = True
                                .QOS = gDefaultQOS
                                .Retain = gDefaultRetain
                                .Source = ""
                                ' Influx-tracked reports, or all reports when gDeviceHistoryAll is
                                ' 2, get an empty topic, so nothing is added to the send topic
                                ' list.
                                If Not (.InfluxDB Or gDeviceHistoryAll = 2) Then
                                    .Topic = DefaultTopic(iRef)
                                Else
                                    .Topic = ""
                                End If
                                If .Topic <> "" Then
                                    Dim sExpandedTopic As String = ExpandSendTopic(MQTTReport)
                                    AddToMQTTSendTopicList(sExpandedTopic)
                                End If

                                .Template = gDefaultPayloadTemplate
                            End If

                            ' Saved even when already accepted, and gSendRebuildNeeded is raised
                            ' so the send lists are rebuilt later.
                            SaveNonPlugin(MQTTReport)
                            gSendRebuildNeeded = True
                            UpdateEditPub(MQTTReport)

                            ' Source is the subscribe topic tied to this device. It was just
                            ' cleared for a newly defaulted report, so only previously linked
                            ' devices refresh the subscribe pane.
                            Dim sTopic As String = .Source
                            Dim iLine As String = ""
                            If sTopic <> "" Then
                                UpdateEditSub(sTopic)
                                If ReceiveRowDictionary.TryGetValue(sTopic, iLine) Then
                                End If
                            End If
                            ' Cells are refreshed only when the device has a rendered send row;
                            ' the express cell is redrawn only when a subscribe topic exists.
                            If SendRowDictionary.TryGetValue(iRef, iLine) Then
                                AjaxUpdate("B" & iLine, AcceptEntry(MQTTReport, iLine, _
                                                             "Check to associate the HS Device with Pub/Sub Topics.  The Topic selection " & _
                                                             "boxes will appear after 'A' checked."))
                                If MQTTReport.Source <> "" Then
                                    AjaxUpdate("J" & iLine, ExpressEntry(MQTTReport.Express, iLine))
                                End If
                                AjaxUpdate("K" & iLine, HSTopicEntry(MQTTReport, iLine))
                            End If
                        End With
                    Else
                        'handle selecting a plugin topic as the Edit topic
                        ClearPubTable()
                        ' Uses the first topic already mapped to this ref when there is one.
                        Dim sSubscribeRef As String
                        If MQTTReceiveRefDictionary.ContainsKey(iRef) Then
                            sSubscribeRef = MQTTReceiveRefDictionary(iRef)(0)
                            PopulatePluginTable(sSubscribeRef)
                        Else
                            ' Otherwise synthesizes a topic from Location2, Location and Name.
                            ' Example: "Sensors", "Garage" and "Temp" give "Sensors/Garage/Temp".
                            ' It is stored as a new receive entry before the table is populated.
                            Dim sDeviceType As String = hs.GetPropertyByRef(iRef, EProperty.Location2)
                            Dim sDeviceName As String = hs.GetPropertyByRef(iRef, EProperty.Location)
                            Dim sFeature As String = hs.GetPropertyByRef(iRef, EProperty.Name)
                            sSubscribeRef = sDeviceType & "/" & sDeviceName & "/" & sFeature
                            Dim NewReport As New MqttReport
                            With NewReport
                                .Init()
                                .Source = sSubscribeRef
                                .Ref = iRef
                            End With
                            MQTTReceiveDictionaryAdd(sSubscribeRef, NewReport)
                            AddToMQTTRefDictionary(iRef, sSubscribeRef)
                            SaveReceive(NewReport)
                            PopulatePluginTable(sSubscribeRef)

                        End If
                    End If
                Else
                    AjaxUpdate("PAGE_popmessage", sValue & " is not an existing HS device or feature reference")
                End If
            Else
                AjaxUpdate("PAGE_popmessage", sValue & " is not a number")
            End If
            Return sRetVal

        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "EditRefEntry ", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Makes sTopic the edited subscribe topic, creating a StatusOnly, subscribed plugin-device
    ''' entry if it is new. An existing entry bound to a non-plugin device (PluginDevice 0, ref not
    ''' -1) is swapped for that device's send report when one exists. An empty value does nothing,
    ''' and exceptions are only logged.
    ''' </summary>
    Private Sub PopulatePluginTable(sValue As String)
        Try
            Dim iRef As Integer
            Dim MQTTReport As New MqttReport

            If sValue <> "" Then
                If MQTTReceiveDictionary.TryGetValue(sValue, MQTTReport) Then
                    iRef = MQTTReport.Ref
                    If MQTTReport.PluginDevice = 0 AndAlso iRef <> -1 Then
                        Dim SendReport As MqttReport = Nothing
                        If MQTTSendDictionary.TryGetValue(iRef, SendReport) Then
                            MQTTReport = SendReport
                        End If
                    End If
                Else
                    MQTTReport = New MqttReport
                    With MQTTReport
                        .Init()
                        .LastDate = Now
                        .Source = sValue
                        ' Express is forced to the default after ManageExpress runs; ManageExpress
                        ' runs again below once the ref is final.
                        ManageExpress(MQTTReport)
                        .Express = gExpressModeDefault
                        .Accept = True
                        .StatusType = StatusTypes.StatusOnly
                        .Subscribe = True
                        .PluginDevice = 1

                    End With
                    MQTTReceiveDictionaryAdd(sValue, MQTTReport)
                    ' A new topic flags that the segment lists need rebuilding.
                    gSegmentRebuildNeeded = True

                End If
                sEditTopic = sValue
                iRef = MQTTReport.Ref

                ' Unless creation is suppressed, a topic with no existing device gets a new sensor
                ' device, and its ref replaces the report's ref.
                If Not bDontCreateDevice Then
                    If Not hs.DoesRefExist(iRef) Then
                        iRef = InitNewSensor(sValue, "")                            'create new sensor device
                        MQTTReport.Accept = True
                        UpdateParentDisplay(sValue, -1)
                    End If
                End If
                MQTTReport.Ref = iRef
                ' A ref of -1 means no device, so no reverse mapping is recorded.
                If iRef <> -1 Then AddToMQTTRefDictionary(iRef, sValue)
                ManageExpress(MQTTReport)
                SaveReceive(MQTTReport)

                UpdateEditSub(sEditTopic)
                Dim iLine As String = ""
                ' Accept, express, topic and ref cells are redrawn only when this topic has a
                ' visible row.
                If ReceiveRowDictionary.TryGetValue(sValue, iLine) Then
                    AjaxUpdate("B" & iLine, AcceptEntry(MQTTReport, iLine, _
                                                    "Check to associate new HS Device with MQTT Topic.  " & _
                                                    "If Topic is to be associated with existing HS Device " & _
                                                    "then use the Ref box to the right to enter the " & _
                                                    "non-plugin Device Reference."))
                    AjaxUpdate("J" & iLine, ExpressEntry(MQTTReport.Express, iLine))
                    AjaxUpdate("K" & iLine, TopicEntry(MQTTReport, iLine))
                    AjaxUpdate("I" & iLine, RefEntry(MQTTReport, iLine))
                End If
            End If


        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "PopulatePluginTable", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the device history or the general history array, depending on which is shown. It
    ''' reports the last zero-based row, so 250 rows show "to 249"; a missing or empty array shows
    ''' "Null".
    ''' </summary>
    Private Function HistDisplayRowEntry() As String
        Dim sEntry As String
        Dim o As New Text.StringBuilder
        o.Append(JuiTextBox(MyPageId & "HistPageNum", iHistDisplayRow.ToString, "4", "Association table is shown " & iRowPerPage.ToString & " rows at a time.  Enter the starting row", ""))
        o.Append("<center>to ")
        Dim bNullHist As Boolean
        Dim iMaxRows As Integer = 0
        If bShowingDeviceHistory Then
            bNullHist = (arrDeviceHistoryTable Is Nothing)
            If Not bNullHist Then iMaxRows = arrDeviceHistoryTable.Length
        Else
            bNullHist = (arrHistoryTable Is Nothing)
            If Not bNullHist Then iMaxRows = arrHistoryTable.Length
        End If
        If Not bNullHist AndAlso iMaxRows > 0 Then
            o.Append((iMaxRows - 1).ToString)
        Else
            o.Append("Null")
        End If
        o.Append("</center>")
        sEntry = o.ToString
        o = Nothing
        Return sEntry
    End Function

    ''' <summary>
    ''' The table is rebuilt before rendering so the rows and the page range both come from the
    ''' fresh array.
    ''' </summary>
    Private Sub HistoryTableUpdate()
        BuildHistoryTable()
        AjaxUpdate("HistWindowDiv", HistoryRows())
        AjaxUpdate("HistPageNumDiv", HistDisplayRowEntry())
    End Sub
    ''' <summary>
    ''' Device and Influx history differ only in the flag passed to BuildDeviceHistoryTable; both
    ''' render through DeviceHistoryRows.
    ''' </summary>
    Private Sub DeviceHistoryTableUpdate()
        BuildDeviceHistoryTable(sSelectedDeviceRef, False)
        AjaxUpdate("HistWindowDiv", DeviceHistoryRows())
        AjaxUpdate("HistPageNumDiv", HistDisplayRowEntry())
    End Sub
    Private Sub InfluxHistoryTableUpdate()
        BuildDeviceHistoryTable(sSelectedDeviceRef, True)
        AjaxUpdate("HistWindowDiv", DeviceHistoryRows())
        AjaxUpdate("HistPageNumDiv", HistDisplayRowEntry())
    End Sub

    ''' <summary>
    ''' Skips the refresh when no publish list is selected.
    ''' </summary>
    Private Sub PubListTableUpdate()
        If gPublistSelect <> "" Then AjaxUpdate("PublistWindowDiv", BuildPubListRows())
    End Sub

    ''' <summary>
    ''' The upper bound is Length - 2, so a 10-element table shows "to 8"; fewer than two elements
    ''' show "Null".
    ''' </summary>
    Private Function DisplayRowEntry() As String
        Dim sEntry As String
        Dim o As New Text.StringBuilder
        o.Append(JuiTextBox(MyPageId & "PageNum", iDisplayRow.ToString, "4", "Association table is shown " & iRowPerPage.ToString & " rows at a time.  Enter the starting row", ""))
        o.Append("<center>to ")
        If Not arrAssociationTable Is Nothing AndAlso arrAssociationTable.Length > 1 Then
            o.Append((arrAssociationTable.Length - 2).ToString)
        Else
            o.Append("Null")
        End If
        o.Append("</center>")
        sEntry = o.ToString
        o = Nothing
        Return sEntry
    End Function

    Sub AssocTableUpdate()
        ' ObsoleteList starts empty for each rebuild.
        ObsoleteList.Clear()

        BuildAssociationTable()
        AjaxUpdate("AssocWindowDiv", AssociationRows())
        AjaxUpdate("PageNumDiv", DisplayRowEntry())

    End Sub

    Private Sub RefreshDeviceType()

        ' Redraws the device-type selector for the device currently being edited.
        Dim DeviceList As String = SubDeviceTypeAPIEntry(iEditRef)
        AjaxUpdate("SubDeviceAPI", DeviceList)
        AjaxUpdate("PAGE_select", MQTTSEND)

    End Sub

    Private Sub RedrawCategoryFilters()

        ' Each of the three filter slots, 0 to 2, gets a fresh builder and its own numbered div,
        ' for example "CategoryDiv2".
        For n As Integer = 0 To 2
            Dim sbCategoryFilter As New System.Text.StringBuilder
            AddCategorySelection(sbCategoryFilter, n)
            AjaxUpdate("CategoryDiv" & n.ToString, sbCategoryFilter.ToString)
        Next

    End Sub

    Private Sub RedrawDeviceFilters()

        For n As Integer = 0 To 2
            Dim sbDeviceFilter As New System.Text.StringBuilder
            FilterDeviceTable(sbDeviceFilter, n)
            Dim sSelect As String = sbDeviceFilter.ToString
            AjaxUpdate("FilterDeviceDiv" & n.ToString, sSelect)
        Next
    End Sub

    Private Sub RedrawTopicFilters()

        For n As Integer = 0 To 2
            Dim sbDeviceFilter As New System.Text.StringBuilder
            FilterAssociationTable(sbDeviceFilter, n)
            Dim sSelect As String = sbDeviceFilter.ToString
            AjaxUpdate("FilterTopicDiv" & n.ToString, sSelect)
        Next

    End Sub

    ''' <summary>
    ''' Refreshes the topic and device filters and the chart list; the category filters are not
    ''' redrawn here.
    ''' </summary>
    Private Sub RedrawSelectors()

        RedrawTopicFilters()
        RedrawDeviceFilters()
        AjaxUpdate("ChartSelectDiv", ChartSelectTable())
        AjaxUpdate("PAGE_select", MQTTSEND)

    End Sub

    ''' <summary>
    ''' ChangeType packs flags as the inline comments show: 1 status, 2 value, 4 string, 8 log.
    ''' Checking adds 4 and unchecking masks it off: 1 becomes 5, and 7 becomes 3. Nothing happens
    ''' when the ref has no send entry.
    ''' </summary>
    Private Sub UpdateDeviceStringChange(iRef As Integer, sValue As String)

        Dim MQTTReport As New MqttReport
        If MQTTSendDictionary.TryGetValue(iRef, MQTTReport) Then
            If sValue = MQTTSEND Then
                MQTTReport.ChangeType = MQTTReport.ChangeType + 4    'string bit
                ' The string-change event is registered only the first time the flag turns on;
                ' unchecking does not unregister it.
                If Not gStringCallback Then
                    gStringCallback = True
                    RegisterEvents(2)
                End If

            Else
                MQTTReport.ChangeType = MQTTReport.ChangeType And &HFFFB    'clear string bit
            End If
            SaveNonPlugin(MQTTReport)
        End If

    End Sub

    ''' <summary>
    ''' Toggles the log bit (8) and keeps LogDeviceDictionary in step. That dictionary is keyed by
    ''' Location2, Location and Name joined with no separator, so "Sensors", "Garage" and "Temp"
    ''' give "SensorsGarageTemp". An empty key is neither added nor removed.
    ''' </summary>
    Private Sub UpdateLogChange(iRef As Integer, sValue As String)
        Dim MQTTReport As New MqttReport
        If MQTTSendDictionary.TryGetValue(iRef, MQTTReport) Then
            Dim sLocation As String = hs.GetPropertyByRef(iRef, EProperty.Location2) & _
                        hs.GetPropertyByRef(iRef, EProperty.Location) & hs.GetPropertyByRef(iRef, EProperty.Name)
            If sValue = MQTTSEND Then
                MQTTReport.ChangeType = MQTTReport.ChangeType + 8    'log bit
                If sLocation <> "" AndAlso Not LogDeviceDictionary.ContainsKey(sLocation) Then LogDeviceDictionary.Add(sLocation, iRef)
                ' The log event is registered once, on the first check.
                If Not gLogCallback Then
                    gLogCallback = True
                    RegisterEvents(3)
                End If
            Else
                MQTTReport.ChangeType = MQTTReport.ChangeType And &HFFF7  'clear log bit
                If sLocation <> "" AndAlso LogDeviceDictionary.ContainsKey(sLocation) Then
                    LogDeviceDictionary.Remove(sLocation)
                End If
            End If
            SaveNonPlugin(MQTTReport)
        End If
    End Sub
    ''' <summary>
    ''' Toggles the status bit (1). Example: 2 becomes 3 when checked, and 3 becomes 2 when
    ''' unchecked. Event type 1 is registered once, on first use.
    ''' </summary>
    Private Sub UpdateDeviceValueChange(iRef As Integer, sValue As String)

        Dim MQTTReport As New MqttReport
        If MQTTSendDictionary.TryGetValue(iRef, MQTTReport) Then
            If sValue = MQTTSEND Then
                MQTTReport.ChangeType = MQTTReport.ChangeType + 1    'status bit
                If Not gValueCallback Then
                    gValueCallback = True
                    RegisterEvents(1)
                End If
            Else
                MQTTReport.ChangeType = MQTTReport.ChangeType And &HFFFE    'clear status bit
            End If
            SaveNonPlugin(MQTTReport)
        End If

    End Sub

    ''' <summary>
    ''' Toggles the value bit (2). Example: 1 becomes 3 when checked, and 3 becomes 1 when
    ''' unchecked. Event type 4 is registered once, on first use.
    ''' </summary>
    Private Sub UpdateDeviceValueSet(iRef As Integer, sValue As String)

        Dim MQTTReport As New MqttReport
        If MQTTSendDictionary.TryGetValue(iRef, MQTTReport) Then
            If sValue = MQTTSEND Then
                MQTTReport.ChangeType = MQTTReport.ChangeType + 2    'value bit
                If Not gSetCallback Then
                    gSetCallback = True
                    RegisterEvents(4)
                End If
            Else
                MQTTReport.ChangeType = MQTTReport.ChangeType And &HFFFD    'clear value bit
            End If
            SaveNonPlugin(MQTTReport)
        End If

    End Sub
End Class
