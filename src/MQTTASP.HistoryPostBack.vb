' Handles posts from the History and Chart tabs of the MQTTASP page. HistoryPostBack takes a
' control id and its posted value, changes the shared g-prefixed settings or page fields, saves
' most of them to the INI file with hs.SaveINISetting, and queues redrawn parts of the page
' through AjaxUpdate. Ids that carry a column key or a list index, such as sort headers and chart
' axis pulldowns, are matched by prefix before the Select Case. A posted index is only meaningful
' against the option arrays held here, which record the lists the pulldowns were last drawn with.
' Saved charts are entries in the CHART_GROUP section, keyed by name, and gChartSelect names the
' one in use.
Imports System.Text

Partial Friend Class MQTTASP

#Region "History and Chart tabs"

    ' The option lists the Chart tab's topic and device pulldowns were last drawn with; a pulldown
    ' posts the index of its option.
    Private arrChartTopicOptions() As String = {""}
    ''' <summary>
    ''' Entries read "Name (ref)". Both the chart axis pulldowns and the device filter index into
    ''' this array.
    ''' </summary>
    Private arrChartDeviceOptions() As String = {""}
    ''' <summary>
    ''' The name used by save and delete. When it is empty, both fall back to gChartSelect.
    ''' </summary>
    Private sChartSaveName As String = ""

    ''' <summary>
    ''' The History and Chart tabs: settings of the history databases, the history tables with
    ''' their paging and sorting, and the chart definition, its save and its display. Returns False
    ''' for an id it does not know.
    ''' </summary>
    Private Function HistoryPostBack(ByVal sID As String, ByVal sValue As String) As Boolean
        ' A checkbox counts as checked only when its posted value equals MQTTSEND.
        Dim bChecked As Boolean = (sValue = MQTTSEND)
        ' Guards every CInt below: a non-numeric value for a numeric setting is dropped, yet the
        ' post is still reported as handled.
        Dim bNumber As Boolean = IsNumeric(sValue)

        If sID.StartsWith("HistorySort") OrElse sID.StartsWith("DeviceSort") Then
            ' Pressing the sorted column again turns the direction.
            If sID.StartsWith("HistorySort") Then
                Dim sKey As String = sID.Substring("HistorySort".Length)
                ' A new column keeps the current direction. Example: clicking Topic sets the sort
                ' to Topic, and clicking Topic again flips the direction from "" to "DESC".
                If sKey = sHistSort Then sHistDirection = If(sHistDirection = "", "DESC", "") Else sHistSort = sKey
                sHistoryTableHeader = HistoryTableHeader()
                HistoryTableUpdate()
            Else
                Dim sKey As String = sID.Substring("DeviceSort".Length)
                If sKey = sDeviceHistSort Then sDeviceHistDirection = If(sDeviceHistDirection = "", "DESC", "") Else sDeviceHistSort = sKey
                sDeviceHistoryTableHeader = DeviceHistoryTableHeader()
                ' The device sort applies to whichever device table is showing, Influx or SQLite.
                If bShowingInfluxHistory Then InfluxHistoryTableUpdate() Else DeviceHistoryTableUpdate()
            End If
            Return True
        End If

        ' The chart axis pulldowns end in their place in the list: ChartTopic1B0 picks a device,
        ' ChartTopic10 a topic.
        For Each sKey As String In {CHARTTOPIC1B, CHARTTOPIC2B, CHARTTOPIC1, CHARTTOPIC2}
            ' The numeric-suffix test keeps ChartTopic1B0 from matching the ChartTopic1 key,
            ' because "B0" is not a number.
            If sID.StartsWith(sKey) AndAlso IsNumeric(sID.Substring(sKey.Length)) Then
                Dim iPlace As Integer = CInt(sID.Substring(sKey.Length))
                Dim sItem As String = ""
                If bNumber AndAlso sKey.EndsWith("B") Then
                    ' An index past the end leaves sItem as "", and that clears the place.
                    If CInt(sValue) < arrChartDeviceOptions.Length Then sItem = arrChartDeviceOptions(CInt(sValue))
                    ' A device is listed as "Name (ref)" and kept as its ref.
                    If sItem <> "" Then sItem = sItem.Substring(InStrRev(sItem, "("), sItem.Length - InStrRev(sItem, "(") - 1)
                ElseIf bNumber AndAlso CInt(sValue) < arrChartTopicOptions.Length Then
                    sItem = arrChartTopicOptions(CInt(sValue))
                End If
                ' The global array is copied and then replaced whole, not edited in place.
                Dim lTopics As New List(Of String)(If(sKey.StartsWith(CHARTTOPIC1), gChartTopic1, gChartTopic2))
                ' A place past the end appends the item instead of writing into that place.
                If iPlace < lTopics.Count Then lTopics(iPlace) = sItem Else lTopics.Add(sItem)
                ' Choosing the blank option deletes the topic, and later places shift down:
                ' {a,b,c} with place 1 set to "" becomes {a,c}.
                lTopics.RemoveAll(Function(s) s = "")
                If sKey.StartsWith(CHARTTOPIC1) Then gChartTopic1 = lTopics.ToArray Else gChartTopic2 = lTopics.ToArray
                AjaxUpdate(CHARTSELECTDIV, ChartSelectTable)
                Return True
            End If
        Next

        Select Case sID
            ' History tab: the external database
            Case EXTERNALDATABASE
                If Not bNumber Then Return True
                gExternalDatabase = CInt(sValue)
                hs.SaveINISetting(GENERAL, sID, sValue, MQTT_INI_FILE)
                ' The connection string and the URI are rebuilt from the new value before
                ' CreateInflux is called.
                Database.SetConnectionString()
                MakeInfluxURI()
                Database.CreateInflux()
            Case INFLUXIP, INFLUXBUCKET, INFLUXTABLE, INFLUXORG, INFLUXTOKEN
                ' The write thread is started at start-up only when an address was set then.
                Dim bNoWrites As Boolean = (gInfluxIP = "")
                Select Case sID
                    Case INFLUXIP
                        gInfluxIP = sValue
                    Case INFLUXBUCKET
                        gInfluxBucket = sValue
                    Case INFLUXTABLE
                        gInfluxTable = sValue
                    Case INFLUXORG
                        gInfluxOrg = sValue
                    Case INFLUXTOKEN
                        gInfluxToken = sValue
                End Select
                ' The token is stored encrypted with CryptVBS, and every other value here is
                ' stored quoted as plain text.
                hs.SaveINISetting(GENERAL, sID, """" & If(sID = INFLUXTOKEN, CryptVBS(sValue, MQTT), sValue) & """", MQTT_INI_FILE)
                Database.SetConnectionString()
                MakeInfluxURI()
                ' bNoWrites was taken before the assignment, so the thread starts only when the
                ' address changes from empty to set, not on later changes.
                If bNoWrites AndAlso gInfluxIP <> "" Then StartInfluxWriteThread()
                If gInfluxIP <> "" Then Database.CreateInflux()
            Case INFLUXFIELDFORMAT, INFLUXFIELDS, DEVICEHISTORYALL
                ' Field names accept any text, while the other two settings need a number.
                If sID = INFLUXFIELDS Then
                    gInfluxFields = sValue
                ElseIf Not bNumber Then
                    Return True
                ElseIf sID = INFLUXFIELDFORMAT Then
                    gInfluxFieldFormat = sValue
                Else
                    gDeviceHistoryAll = CInt(sValue)
                    ' SQLite history follows at once, as the start-up fill lists it: every device, or the marked ones.
                    If gDeviceHistoryAll = HistorySaveOption.AllInSQLite Then
                        For Each iRef As Integer In hs.GetAllRefs()
                            Espresense.AddSqliteRecording(iRef)
                        Next
                    Else
                        ' A device stays only if a send or receive entry with its ref has Chart
                        ' set, or an Espresense entry with its ref has Sqlite set. When the
                        ' Espresense list is Nothing, only the Chart marks count.
                        SQLiteDeviceList.RemoveAll(Function(r) Not MQTTSendDictionary.Values.Concat(MQTTReceiveDictionary.Values).Any(Function(o) o.Ref = r AndAlso o.Chart) AndAlso
                            (Espresense.EspresenseDeviceList Is Nothing OrElse Not Espresense.EspresenseDeviceList.Values.Any(Function(o) o.Ref = r AndAlso o.Sqlite)))
                    End If
                End If
                hs.SaveINISetting(GENERAL, sID, """" & sValue & """", MQTT_INI_FILE)
                RebuildInfluxFieldDictionary()
            Case INFLUXDATEFORMAT, SQLDATEFORMAT, DAYSOFHISTORY
                If Not bNumber Then Return True
                If sID = INFLUXDATEFORMAT Then
                    gInfluxDateFormat = CInt(sValue)
                ElseIf sID = SQLDATEFORMAT Then
                    gSQLDateFormat = CInt(sValue)
                Else
                    gDaysOfHistory = CInt(sValue)
                End If
                hs.SaveINISetting(GENERAL, sID, sValue, MQTT_INI_FILE)

            ' History tab: the local SQLite history
            Case HISTORYPATH
                ' The history database moves there with the next start.
                gHistoryPath = sValue
                hs.SaveINISetting(GENERAL, sID, """" & sValue & """", MQTT_INI_FILE)
            Case RETAINPUBLISHHISTORY, RETAINACCEPTEDSUBSCRIBEHISTORY, RETAINSUBSCRIBEHISTORY, RETAINCHECKEDHISTORY, LOGCHECKEDHISTORY
                Select Case sID
                    Case RETAINPUBLISHHISTORY
                        gRetainPublishHistory = bChecked
                    Case RETAINACCEPTEDSUBSCRIBEHISTORY
                        gRetainAcceptedSubscribeHistory = bChecked
                    Case RETAINSUBSCRIBEHISTORY
                        gRetainSubscribeHistory = bChecked
                    Case RETAINCHECKEDHISTORY
                        gRetainCheckedHistory = bChecked
                    Case LOGCHECKEDHISTORY
                        gLogCheckedHistory = bChecked
                End Select
                ' Booleans are stored as ONE or ZERO.
                hs.SaveINISetting(GENERAL, sID, If(bChecked, ONE, ZERO), MQTT_INI_FILE)

            ' History tab: the tables
            Case HISTORYDATES
                ' An empty result from DateValidate leaves both the setting and the INI entry
                ' unchanged.
                Dim sDates As String = DateValidate(sValue)
                If sDates <> "" Then
                    gHistoryDates = sDates
                    hs.SaveINISetting(GENERAL, sID, """" & sDates & """", MQTT_INI_FILE)
                End If
            Case DEVICEREFFILTER
                ' The filter keeps the whole option text with its name, unlike the axis pulldowns,
                ' which keep only the ref.
                If bNumber AndAlso CInt(sValue) < arrChartDeviceOptions.Length Then sSelectedDeviceRef = arrChartDeviceOptions(CInt(sValue))
            Case SHOWHISTORY
                bShowingDeviceHistory = False
                bShowingInfluxHistory = False
                ' Switching tables always goes back to the first row.
                iHistDisplayRow = 0
                sHistoryTableHeader = HistoryTableHeader()
                HistoryTableUpdate()
            Case SHOWDEVICEHISTORY, SHOWINFLUXHISTORY
                bShowingDeviceHistory = True
                ' Influx history is shown as a kind of device history, so both flags are set.
                bShowingInfluxHistory = (sID = SHOWINFLUXHISTORY)
                iHistDisplayRow = 0
                sDeviceHistoryTableHeader = DeviceHistoryTableHeader()
                If bShowingInfluxHistory Then InfluxHistoryTableUpdate() Else DeviceHistoryTableUpdate()
            Case HISTPREVPAGE, HISTNEXTPAGE, HISTPAGENUM
                If sID = HISTPREVPAGE Then
                    ' Previous and next move by one page of iRowPerPage rows, and the page-number
                    ' box posts a row number directly.
                    iHistDisplayRow -= iRowPerPage
                ElseIf sID = HISTNEXTPAGE Then
                    iHistDisplayRow += iRowPerPage
                ElseIf bNumber Then
                    iHistDisplayRow = CInt(sValue)
                End If
                ' The rows come from the device table or the topic table, according to which one
                ' is showing.
                AjaxUpdate(HISTWINDOWDIV, If(bShowingDeviceHistory, DeviceHistoryRows(), HistoryRows()))
                AjaxUpdate(HISTPAGENUMDIV, HistDisplayRowEntry())

            ' Chart tab: the range, the axes and the file type
            Case CHARTDATES
                Dim sDates As String = DateValidate(sValue)
                If sDates <> "" Then
                    gChartDates = sDates
                    hs.SaveINISetting(GENERAL, sID, """" & sDates & """", MQTT_INI_FILE)
                End If
            Case CHARTSTARTTIME, CHARTENDTIME, CHARTDURATION
                If sID = CHARTSTARTTIME Then
                    ' The global keeps the GoodTimes result, while the INI file gets the posted
                    ' text.
                    gChartStartTime = GoodTimes(sValue)
                ElseIf sID = CHARTENDTIME Then
                    gChartEndTime = GoodTimes(sValue)
                Else
                    gChartDuration = sValue
                End If
                hs.SaveINISetting(GENERAL, sID, """" & sValue & """", MQTT_INI_FILE)
            Case CHARTMIN1
                ' The axis limits and the lock are held only in memory. They persist only inside a
                ' saved chart.
                sChartMin1 = sValue
            Case CHARTMAX1
                sChartMax1 = sValue
            Case CHARTMIN2
                sChartMin2 = sValue
            Case CHARTMAX2
                sChartMax2 = sValue
            Case LOCKCHARTAXIS
                gLockChartAxis = bChecked
            Case CHARTFILETYPE
                If Not bNumber Then Return True
                gChartFileType = CInt(sValue)
                hs.SaveINISetting(GENERAL, sID, sValue, MQTT_INI_FILE)

            ' Chart tab: saved charts
            Case CHARTSELECTED
                ' The pulldown lists a blank entry, "All", then the saved charts by name.
                If Not bNumber OrElse oSortedChartDictionary Is Nothing Then Return True
                Dim iIndex As Integer = CInt(sValue)
                ' Example: index 0 is the blank entry and gives "", 1 gives "All", and 2 gives the
                ' first saved name. With two charts saved, index 5 gives "".
                If iIndex = 1 Then
                    gChartSelect = "All"
                ElseIf iIndex > 1 AndAlso iIndex - 2 < oSortedChartDictionary.Count Then
                    gChartSelect = oSortedChartDictionary.Keys(iIndex - 2)
                Else
                    gChartSelect = ""
                End If
                ' The selection also becomes the save name and the title, so a later save
                ' overwrites the chart that was loaded.
                sChartSaveName = gChartSelect
                sChartTitle = gChartSelect
                hs.SaveINISetting(GENERAL, sID, """" & gChartSelect & """", MQTT_INI_FILE)
                LoadSelectedChart()
                AjaxUpdate(CHARTSELECTDIV, ChartSelectTable)
            Case CHARTSAVENAME
                sChartSaveName = sValue
            Case CHARTSAVE
                ' The setup is kept as GetChartParameters reads it: "{key:value,...}" with the two
                ' dates joined by "-" (a "-" within a date written as "/") and several topics by ";".
                If sChartSaveName = "" Then sChartSaveName = gChartSelect
                ' "All" is a pulldown entry, not a chart, so it is never saved.
                If sChartSaveName = "" OrElse sChartSaveName = "All" Then Return True
                Dim sb As New StringBuilder("{")
                ' Example: dates "a-b,c-d" are written as "a/b-c/d".
                sb.Append("ChartDates:").Append(Replace(Replace(gChartDates, "-", "/"), ",", "-"))
                sb.Append(",ChartStartTime:").Append(gChartStartTime)
                sb.Append(",ChartEndTime:").Append(gChartEndTime)
                sb.Append(",Duration:").Append(gChartDuration)
                sb.Append(",ChartTopic1:").Append(Join(gChartTopic1, ";"))
                sb.Append(",ChartTopic2:").Append(Join(gChartTopic2, ";"))
                sb.Append(",ChartMin1:").Append(sChartMin1)
                sb.Append(",ChartMax1:").Append(sChartMax1)
                sb.Append(",ChartMin2:").Append(sChartMin2)
                sb.Append(",ChartMax2:").Append(sChartMax2)
                sb.Append(",LockChartAxis:").Append(If(gLockChartAxis, ONE, ZERO))
                sb.Append("}")
                ' Saving under an existing name replaces that chart.
                hs.SaveINISetting(CHART_GROUP, sChartSaveName, sb.ToString, MQTT_INI_FILE)
                gChartSelect = sChartSaveName
                sChartTitle = gChartSelect
                hs.SaveINISetting(GENERAL, CHARTSELECTED, """" & gChartSelect & """", MQTT_INI_FILE)
                AjaxUpdate(CHARTSELECTDIV, ChartSelectTable)
            Case CHARTDELETE
                ' The section is written anew without the chart.
                If sChartSaveName = "" Then sChartSaveName = gChartSelect
                Dim dCharts As Dictionary(Of String, String) = hs.GetIniSection(CHART_GROUP, MQTT_INI_FILE)
                ' A name that is not in the section changes nothing.
                If Not dCharts.Remove(sChartSaveName) Then Return True
                ' The section is cleared and then each remaining chart is written back.
                hs.ClearIniSection(CHART_GROUP, MQTT_INI_FILE)
                For Each kvp As KeyValuePair(Of String, String) In dCharts
                    hs.SaveINISetting(CHART_GROUP, kvp.Key, kvp.Value, MQTT_INI_FILE)
                Next
                gChartSelect = ""
                sChartSaveName = ""
                hs.SaveINISetting(GENERAL, CHARTSELECTED, """""", MQTT_INI_FILE)
                AjaxUpdate(CHARTSELECTDIV, ChartSelectTable)
            Case SHOWCHART
                ' Drawn here, as the chart thread draws a popup's chart, into the next plot file.
                gChartModulo += 1
                ' An empty title becomes "Chart". The Using block disposes the Charting object
                ' once its markup has been queued.
                Using oChart As New Charting(If(sChartTitle = "", "Chart", sChartTitle), sChartMax1, sChartMax2, sChartMin1, sChartMin2, If(gLockChartAxis, 1, 0), gChartModulo)
                    AjaxUpdate(CHARTWINDOWDIV, oChart.ShowChartCommon())
                End Using
            Case Else
                Return False
        End Select
        Return True
    End Function

#End Region

End Class
