Imports System.Text
Imports System.Drawing
Imports System.Web.UI.DataVisualization.Charting

''' <summary>
''' Renders history charts into Chart1 and saves them as a picture file named plot plus iModulo plus
''' the configured extension. BuildChart and ShowChartCommon build arrays of ChartInfo (one entry
''' per topic or device ref), then hand them to ChartUpdate. ChartUpdate fills series through
''' GetSelectedData, then MakeChart styles the series and axes, saves the file and returns either
''' HTML or the bare file name. Series are matched by the names "1:" or "2:" plus the topic, so
''' GetSelectedData and MakeChart must agree on that format.
''' </summary>
Class Charting
    Implements IDisposable
    ''' <summary>
    ''' Data summary for the Y1 (primary axis) series. ChartUpdate overwrites it on every chart, and
    ''' MakeChart and DisplayChart read it afterwards.
    ''' </summary>
    Private Line1info As DataInfo
    ''' <summary>
    ''' Data summary for the Y2 (secondary axis) series. ChartUpdate only replaces it when the first
    ''' Y2 entry has a name, so otherwise it keeps the value from LineInfo2, the constructor or an
    ''' earlier chart.
    ''' </summary>
    Private Line2Info As DataInfo
    ''' <summary>
    ''' Set from the time of construction; the constructor shows how the value is formed.
    ''' </summary>
    Dim MyPageId As String
    Public Chart1 As Chart
    ''' <summary>
    ''' Axis limit text for ShowChartCommon. An empty string leaves that axis limit automatic in
    ''' MakeChart; text that does not parse as a number becomes 0.
    ''' </summary>
    Dim sChartMax1 As String
    Dim sChartMax2 As String
    Dim sChartMin1 As String
    Dim sChartMin2 As String
    Dim sChartTitle As String
    ''' <summary>
    ''' Any value above zero makes ShowChartCommon mark every series with LockChartAxis, so the Y2
    ''' axis copies the Y1 axis range.
    ''' </summary>
    Dim iLockChartAxis As Integer
    ''' <summary>
    ''' Picks the output file plot&lt;iModulo&gt;.&lt;ext&gt; and the result slot
    ''' gArrChartReturn(iModulo Mod 100). Callers that render at the same time need different values
    ''' so they do not overwrite each other's picture.
    ''' </summary>
    Dim iModulo As Integer
    Dim oRequest As ChartModulo

    ''' <summary>
    ''' Disposes the chart control and drops the data summaries. The object cannot draw again
    ''' afterwards, because Chart1 is Nothing.
    ''' </summary>
    Private Sub Dispose() Implements IDisposable.Dispose
        If Chart1 IsNot Nothing Then Chart1.Dispose()
        Chart1 = Nothing
        Line1info = New DataInfo
        Line2Info = New DataInfo
        MyPageId = Nothing

    End Sub

    Sub New(Title As String, Max1 As String, Max2 As String, Min1 As String, Min2 As String, LockAxis As Integer, Modulo As Integer)
        ' The hhmm:ss.fff text loses its ":" and "." separators. For example, 03:07:09.123 becomes
        ' "0307:09.123" and then "I030709123". "hh" is a 12-hour clock, so morning and afternoon
        ' times give the same id.
        MyPageId = "I" + Replace(Replace(Now.ToString("hhmm:ss.fff"), ":", ""), ".", "")
        Chart1 = New Chart
        sChartMax1 = Max1
        sChartMax2 = Max2
        sChartMin1 = Min1
        sChartMin2 = Min2
        sChartTitle = Title
        iLockChartAxis = LockAxis
        iModulo = Modulo

    End Sub

    ''' <summary>
    ''' Lets a caller preset the Y1 summary. ChartUpdate replaces it on the next chart.
    ''' </summary>
    WriteOnly Property LineInfo1() As DataInfo
        Set(value As DataInfo)
            Line1info = value

        End Set

    End Property
    ''' <summary>
    ''' Lets a caller preset the Y2 summary. It survives ChartUpdate when the chart has no named Y2
    ''' series.
    ''' </summary>
    WriteOnly Property LineInfo2() As DataInfo
        Set(value As DataInfo)
            Line2Info = value

        End Set

    End Property

    ''' <summary>
    ''' Entry point for a chart request. parts holds the request parameters, and parts(sTitle) is
    ''' the chart name. The name selects a realtime chart, a trend chart, a controller flow chart or
    ''' a database chart. A database chart can come from an INI definition, with request keys
    ''' overriding it. On the common path the result is stored in gArrChartReturn and ThreadLock is
    ''' signalled, so another thread can wait for it.
    ''' </summary>
    Function BuildChart(parts As Dictionary(Of String, String), ThreadLock As System.Threading.AutoResetEvent, sTitle As String, iReturn As ReturnTypes) As String
        Dim Msg As String = ""
        Dim Y1Info(0) As ChartInfo
        Dim Y2Info(0) As ChartInfo
        Dim YNoData As Boolean = False
        Dim bLockChartAxis As Boolean = False
        Dim showDB As Boolean = True
        Dim dateArr() As Date
        Try
            Y1Info(0) = New ChartInfo
            Y2Info(0) = New ChartInfo

            ' The series loaders fill this shared dictionary with the last value of each series,
            ' and MakeChart appends those values to the legends. It starts empty so values from an
            ' earlier chart cannot leak into this one.
            LastValueDictionary = New Dictionary(Of String, Double)

            hsWritelog("zalreVex Debug", "BuildChart ")
            ' A missing key leaves Msg holding the error text. The final bookkeeping still stores
            ' that text and signals the waiting thread.
            If Not parts.ContainsKey(sTitle) Then
                Msg = "BuildChart does not have parameter for Title " + sTitle
            Else
                Dim sChartName As String = parts(sTitle)
                ' The realtime and trend branches return straight away. They skip the
                ' gArrChartReturn assignment and the ThreadLock.Set at the end of this function.
                If sChartName.StartsWith("sense/realtime/") Then
                    'sense real time chart
                    Return oSense.SenseChart(sChartName, Chart1)
                ElseIf sChartName.Substring(1).StartsWith("sense/realtime/") Then
                    ' trend charts:   This is temporary until we migrate all plugin charting to the scheme in the plugin for real time charting
                    ' now there is a leading # for Trend Period and the actual chart name starts at position 1
                    Dim sTrendPeriod As String = sChartName.Substring(0, 1)
                    'remove the leading #
                    sChartName = sChartName.Substring(1)
                    ' The leading digit maps 1 to DAY, 2 to WEEK, 3 to MONTH and 4 to YEAR. Any
                    ' other character leaves oSense.TrendPeriod as it was. Either way the current
                    ' value is written to the INI file, so it persists.
                    If sTrendPeriod = "1" Then
                        oSense.TrendPeriod = "DAY"
                    ElseIf sTrendPeriod = "2" Then
                        oSense.TrendPeriod = "WEEK"
                    ElseIf sTrendPeriod = "3" Then
                        oSense.TrendPeriod = "MONTH"
                    ElseIf sTrendPeriod = "4" Then
                        oSense.TrendPeriod = "YEAR"
                    End If
                    hs.SaveINISetting("General", "SensePeriod", oSense.TrendPeriod, MQTT_INI_FILE)
                    Return oSense.SenseChart(sChartName, Chart1)
                ElseIf IsNumeric(sChartName) Then

                    ' A numeric chart name is a device ref. The name may be checked against the
                    ' controller flow topics, and if no controller matches, the name falls through
                    ' to the INI chart lookup below.
                    Dim iRef As Integer = CInt(sChartName)
                    If MQTTReceiveRefDictionary.ContainsKey(iRef) Then
                        Dim strTopicName As String = MQTTReceiveRefDictionary(iRef)(0)
                        If strTopicName.StartsWith("Hydrawise") AndAlso strTopicName.Contains("VirtualFlow") Then
                            '   Hydrawise chart flow 
                            Dim ss() As String = strTopicName.Split(":")
                            ' The part before the first ":" is split on "/", and element 1 is the
                            ' controller name. For example, "Prefix/Ctl1/VirtualFlow:x" gives
                            ' "Ctl1". A topic without a "/" before the colon would fail here, and
                            ' the outer Catch would log it.
                            Dim sr() As String = ss(0).Split("/")
                            Dim sController As String = sr(1)
                            For Each oH As Hydrawise In oArrHydrawise
                                For Each ControllerName As String In oH.ControllerNames
                                    ' Defaults to the global day count, and a "Days" request key
                                    ' replaces it. The string value is converted to Integer
                                    ' implicitly.
                                    Dim ChartDays As Integer = gLastHydrawiseChartDays
                                    If sController = ControllerName Then
                                        'chart will show today thru then number of days back
                                        If parts.ContainsKey("Days") Then
                                            ChartDays = parts("Days")
                                        End If
                                        ' Returns the controller's own chart output through a
                                        ' fresh Charting instance. Like the realtime branches, it
                                        ' bypasses the result slot and thread signal.
                                        Return oH.HydrawiseChart(ChartDays, New Charting(ControllerName & " Zone Flow", "", "", "", "", 0, gChartModulo))
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If

                'check for custom chart
                Dim sCustomChartDefinition As String = hs.GetINISetting("CHART", sChartName, "", MQTT_INI_FILE)
                ' The INI section "CHART" keyed by chart name holds a brace-wrapped definition
                ' such as "{ChartTopic1:a;b,ChartMax1:100}". With no definition, "{}" is used so
                ' the parser below sees no settings.
                If sChartName <> "" Then
                    If sCustomChartDefinition = "" Then
                        sCustomChartDefinition = "{}"
                        ' For an HTML request with no definition, the chart name itself becomes
                        ' the only Y1 topic. Its time span runs from a fixed tick count up to now,
                        ' and showDB = False skips the definition parsing. For other return types
                        ' with no definition, parsing "{}" finds no ChartTopic1, so Y1 keeps an
                        ' empty name and ChartUpdate reports "No Data to Plot".
                        If iReturn = ReturnTypes.HTML Then
                            With Y1Info(0)
                                .Name = sChartName
                                .Axis = 0
                                .YMin = ""
                                .YMax = ""
                                .XMax = Now().ToString("yyyy-MM-dd HH:mm:ss")
                                ' Fixed lower bound built from a tick count, used when no range is
                                ' given.
                                .XMin = New Date(636503616000000000).ToString("yyyy-MM-dd HH:mm:ss")
                                .Title = sChartName
                            End With
                            Y2Info(0).Name = ""

                            showDB = False
                        End If
                    Else
                        YNoData = True

                    End If
                End If
                ' Defaults below apply when the definition or request omits a setting. Min 0 and
                ' max 1 are the fallback axis limits, and empty strings mean no dates, times,
                ' duration or topics.
                If showDB Then
                    YNoData = True
                    '"ChartDates - date,Today,Now-7,Now-14;BeginDate:string,EndDate:string,ChartLengthDays:integer;ChartTopic1-string,ChartTopic2-string,Y1Max-string,Y1Min-string,Y2Max-string,Y2Min-string,Duration-xDaysyHoursz,LockYScale-boolean"
                    Dim arrChartParams() As String = {"", "", "", ""}
                    Dim arrChartYTopicParams() As String = {"", ""}
                    Dim arrChartY1YMMParams() As String = {"0", "1"}
                    Dim arrChartY2YMMParams() As String = {"0", "1"}
                    Dim sDatesRange() As Date
                    Dim arrY1Dates() As String
                    Dim arrY2Dates() As String
                    Dim lYInfo As Integer


                    ' Strips the outer braces and splits on commas, so no setting value may itself
                    ' contain a comma. This is why ChartDates uses "-" between its parts.
                    Dim arrChartSettings() As String = Split(sCustomChartDefinition.Substring(1, (sCustomChartDefinition.Length - 2)), ",")
                    For Each sParams As String In arrChartSettings
                        ' InStr is 1-based and only the first ":" splits. "ChartStartTime:08:30"
                        ' gives l = 15, key "ChartStartTime" and value "08:30". l > 1 skips
                        ' entries with no key or no colon.
                        Dim l As Integer = InStr(sParams, ":")
                        If l > 1 Then
                            Dim sParamKey As String = sParams.Substring(0, l - 1)
                            Dim sParamValue As String
                            ' A trailing colon, as in "ChartMax1:", yields an empty value instead
                            ' of a Substring past the end.
                            If l < sParams.Length Then
                                sParamValue = sParams.Substring(l)

                            Else
                                sParamValue = ""
                            End If
                            Select Case sParamKey
                                Case "ChartDates"
                                    ' Turns the hyphen-separated date list into the
                                    ' comma-separated form that MakeDateRange splits.
                                    arrChartParams(0) = Replace(sParamValue, "-", ",")
                                Case "ChartStartTime"
                                    arrChartParams(1) = sParamValue
                                Case "ChartEndTime"
                                    arrChartParams(2) = sParamValue
                                Case "Duration"
                                    arrChartParams(3) = sParamValue

                                Case "ChartTopic1"
                                    ' For topics, axis limits and the lock flag, a non-empty
                                    ' request key of the matching name wins over the definition.
                                    ' The override only happens when the definition lists that
                                    ' setting, because it sits inside that setting's Case.
                                    If parts.ContainsKey("Y1") AndAlso parts("Y1") <> "" Then
                                        arrChartYTopicParams(0) = parts("Y1")
                                    Else
                                        arrChartYTopicParams(0) = sParamValue
                                    End If
                                Case "ChartTopic2"
                                    If parts.ContainsKey("Y2") AndAlso parts("Y2") <> "" Then
                                        arrChartYTopicParams(1) = parts("Y2")
                                    Else
                                        arrChartYTopicParams(1) = sParamValue

                                    End If
                                Case "ChartMin1"
                                    If parts.ContainsKey("Y1Min") AndAlso parts("Y1Min") <> "" Then
                                        arrChartY1YMMParams(0) = parts("Y1Min")
                                    Else
                                        arrChartY1YMMParams(0) = sParamValue
                                    End If
                                Case "ChartMax1"
                                    If parts.ContainsKey("Y1Max") AndAlso parts("Y1Max") <> "" Then
                                        arrChartY1YMMParams(1) = parts("Y1Max")
                                    Else
                                        arrChartY1YMMParams(1) = sParamValue
                                    End If
                                Case "ChartMin2"
                                    If parts.ContainsKey("Y2Min") AndAlso parts("Y2Min") <> "" Then
                                        arrChartY2YMMParams(0) = parts("Y2Min")
                                    Else
                                        arrChartY2YMMParams(0) = sParamValue
                                    End If
                                Case "ChartMax2"
                                    If parts.ContainsKey("Y2Max") AndAlso parts("Y2Max") <> "" Then
                                        arrChartY2YMMParams(1) = parts("Y2Max")
                                    Else
                                        arrChartY2YMMParams(1) = sParamValue
                                    End If
                                Case "LockChartAxis"
                                    If parts.ContainsKey("LockChartAxis") AndAlso parts("LockChartAxis") <> "" Then
                                        ' Only the exact text "1" turns the lock on; any other
                                        ' text turns it off.
                                        bLockChartAxis = parts("LockChartAxis") = "1"
                                    Else
                                        bLockChartAxis = (sParamValue = "1")
                                    End If

                            End Select

                        End If

                    Next
                    ' The start and end from the definition's dates and times can then be
                    ' overridden by request keys. Those keys are assigned to Date elements through
                    ' implicit conversion, so they must be parseable dates.
                    sDatesRange = MakeDateRange(arrChartParams(0), arrChartParams(1), arrChartParams(2))
                    If parts.ContainsKey("StartDate") AndAlso parts("StartDate") <> "" Then sDatesRange(0) = parts("StartDate")
                    If parts.ContainsKey("EndDate") AndAlso parts("EndDate") <> "" Then sDatesRange(1) = parts("EndDate")
                    ' A non-empty Duration, whether from the definition or the request, makes
                    ' GetChartDates ignore the start and end and measure back from now.
                    If parts.ContainsKey("Duration") AndAlso parts("Duration") <> "" Then arrChartParams(3) = parts("Duration")
                    dateArr = GetChartDates(sDatesRange(0), sDatesRange(1), arrChartParams(3))
                    ' Several topics per axis are separated by ";", and the ChartInfo array grows
                    ' to one entry per topic. All Y1 entries share the same limits and time span.
                    arrY1Dates = arrChartYTopicParams(0).Split(";")
                    If arrY1Dates.Length > 1 Then ReDim Preserve Y1Info(arrY1Dates.Length - 1)
                    For lYInfo = 0 To Y1Info.Length - 1
                        With Y1Info(lYInfo)
                            .Name = arrY1Dates(lYInfo)
                            .Axis = 0
                            .YMin = arrChartY1YMMParams(0)
                            .YMax = arrChartY1YMMParams(1)
                            .XMax = dateArr(1).ToString("yyyy-MM-dd HH:mm:ss")
                            .XMin = dateArr(0).ToString("yyyy-MM-dd HH:mm:ss")
                            .Title = sChartName

                        End With
                    Next

                    ' Y2 entries copy the X span already computed for Y1, so both axes cover the
                    ' same time range. An empty Y2 topic leaves one entry with an empty name,
                    ' which ChartUpdate treats as no secondary series.
                    arrY2Dates = arrChartYTopicParams(1).Split(";")
                    If arrY2Dates.Length > 1 Then ReDim Preserve Y2Info(arrY2Dates.Length - 1)
                    For lYInfo = 0 To Y2Info.Length - 1
                        With Y2Info(lYInfo)
                            .Name = arrY2Dates(lYInfo)
                            .Axis = 1
                            .YMin = arrChartY2YMMParams(0)
                            .YMax = arrChartY2YMMParams(1)
                            .XMax = Y1Info(0).XMax
                            .XMin = Y1Info(0).XMin
                            .Title = sChartName
                            ' Only Y2 entries get LockChartAxis, because MakeChart reads the flag
                            ' from Y2Info(0).
                            .LockChartAxis = bLockChartAxis
                        End With
                    Next

                End If
                ' Renders and saves the picture first. The optional file copy below relies on that
                ' freshly written plot file.
                Msg = ChartUpdate(Y1Info, Y2Info, iReturn)
                ' A "File" request key also copies the rendered picture under another name. A bare
                ' name with no path separator goes into the plugin's html folder.
                If parts.ContainsKey("File") AndAlso parts("File") <> "" Then

                    'assume that a prior chart rendered to plot.png
                    Dim sFileExisting As String = parts("File")
                    ' Must match the file name MakeChart writes: plot plus iModulo plus the
                    ' extension chosen by gChartFileType.
                    Dim sPlugInFile As String = "plot" & iModulo.ToString & "." & gArrChartFileType(gChartFileType)

                    Dim sRelativeImageFileName As String = PLUGIN_NAME & slash & sPlugInFile
                    Dim sFullImageFileName As String = gHomeseerPath & slash & "html" & slash & sRelativeImageFileName

                    'If no directory add plugin path to filename
                    If InStr(sFileExisting, slash) = 0 Then sFileExisting = gHomeseerPath & slash & "html" & slash & PLUGIN_NAME & slash & sFileExisting

                    'copy plot.png to file
                    For i As Integer = 0 To 1

                        ' Two attempts at most. An exception (for example, a file still locked)
                        ' waits 900 ms before the second try. A missing source file is logged only
                        ' on the second pass, and the loop does not wait in that case.
                        Try

                            ' Removes the old target first, because File.Copy without an overwrite
                            ' flag fails when the target exists.
                            If IO.File.Exists(sFileExisting) Then IO.File.Delete(sFileExisting)
                            If IO.File.Exists(sFullImageFileName) Then
                                IO.File.Copy(sFullImageFileName, sFileExisting)
                                Exit For
                            Else
                                If i = 1 Then hsWritelog("zalreVex Debug", "BuildChart unable to copy to " & sFileExisting & " because source " & sFullImageFileName & " does not exist")

                            End If
                        Catch ex As Exception
                            If i = 0 Then Threading.Thread.Sleep(900)

                        End Try
                    Next

                End If
            End If

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "BuildChart", ex)

        End Try
        ' The result goes into the slot shared with the waiting caller before the event is set.
        ' The waiter therefore reads a complete message. Mod 100 keeps the index within 0 to 99.
        gArrChartReturn(iModulo Mod 100) = Msg

        ' ThreadLock is optional. Synchronous callers pass Nothing and just use the return value.
        If ThreadLock IsNot Nothing Then ThreadLock.Set()

        Return Msg

    End Function

    ''' <summary>
    ''' Clears the chart, loads the Y1 series and then any Y2 series into Chart1 through
    ''' GetSelectedData, and lets MakeChart style and save them. It returns the message from
    ''' MakeChart, or a short "No Data to Plot" HTML fragment when Y1 produced no points.
    ''' </summary>
    Private Function ChartUpdate(Y1Info() As ChartInfo, Y2Info() As ChartInfo, iReturn As ReturnTypes) As String
        Dim RetMsg As String
        If Y1Info.Length > 0 Then hsWritelog("zalreVex Debug", "ChartUpdate Y1=" & Y1Info(0).Name & ", Title=" & Y1Info(0).Title)
        ' Series, area and title from an earlier render are removed first, because GetSelectedData
        ' adds new series to the same Chart1.
        ResetChart()

        Line1info = GetSelectedData(Y1Info)
        ' Count is the largest point count of any single Y1 series, so zero means every Y1 source
        ' was empty. A Y1 entry with an empty name also returns Count 0.
        If Line1info.Count = 0 Then
            Return "<center>No Data to Plot</center>"
        End If
        ' Skips Y2 loading when the first Y2 name is empty, which is how callers signal "no
        ' secondary axis".
        If Y2Info.Length > 0 AndAlso Y2Info(0).Name <> "" Then
            Line2Info = GetSelectedData(Y2Info)
        End If
        hsWritelog("zalreVex Debug", "ChartUpdate CountY1 " & Line1info.Count.ToString & ", CountY2=" & Line2Info.Count.ToString & ", MaxY1=" & Line1info.MaxValue.ToString & ", MinY1=" & Line1info.MinValue.ToString & ", Topic=" & Line1info.Topic)
        RetMsg = MakeChart(Y1Info, Y2Info, iReturn)
        Return RetMsg
    End Function

    ''' <summary>
    ''' Styles the series already in Chart1, builds the single "Default" chart area with date X-axis
    ''' labels and the Y1/Y2 limits, and adds a title. It then saves the picture to the plugin html
    ''' folder and clears the chart again. The result is an HTML page fragment from DisplayChart,
    ''' the bare file name, or an error fragment.
    ''' </summary>
    Function MakeChart(Y1Info() As ChartInfo, Y2Info() As ChartInfo, iReturn As ReturnTypes) As String
        Dim Msg As String
        Dim sY1ScaleDesc As String = ""
        Dim sY2ScaleDesc As String = ""
        Dim Y1Scale As String = ""
        Dim Y2Scale As String = ""
        ' The X span starts from the Y1 data's first and last timestamps and is widened later if
        ' Y2 data reaches further.
        Dim DateMin As Date = Line1info.FirstDate
        Dim DateMax As Date = Line1info.LastDate
        Dim YMin As Double = Line1info.MinValue
        Dim YMax As Double = Line1info.MaxValue
        ' Starting values only. When Y2 series exist, the per-series limit parsing below replaces
        ' them.
        Dim Y2Min As Double = Line2Info.MinValue
        Dim Y2Max As Double = Line2Info.MaxValue

        Dim iWidth As Integer = 700
        ' Double.MaxValue marks "no limit given", so the axis minimum or maximum is left for the
        ' chart to choose.
        Dim NullMaxValue As Double = Double.MaxValue
        Dim sTitle As String = ""

        ' 28 colours. Y1 series take them from the front and Y2 series from the back, so the first
        ' Y1 series is WhiteSmoke and the first Y2 series is Yellow, matching the yellow Y2 axis.
        Dim sSeriesColors() As Color = New Color() {Drawing.Color.WhiteSmoke,
                                                    Drawing.Color.Coral, Drawing.Color.DarkSeaGreen, Drawing.Color.Lime, Drawing.Color.Red, Drawing.Color.LightSlateGray, Drawing.Color.LightPink, Drawing.Color.Olive,
                                                    Drawing.Color.YellowGreen, Drawing.Color.AliceBlue, Drawing.Color.Aqua, Drawing.Color.Azure, Drawing.Color.Beige, Drawing.Color.BlueViolet,
                                                    Drawing.Color.Brown, Drawing.Color.BurlyWood, Drawing.Color.Chartreuse, Drawing.Color.Cornsilk, Drawing.Color.Crimson, Drawing.Color.DarkGoldenrod,
                                                    Drawing.Color.DarkKhaki, Drawing.Color.DarkOliveGreen, Drawing.Color.DarkOrange, Drawing.Color.DarkOrchid, Drawing.Color.DarkSeaGreen,
                                                    Drawing.Color.DeepSkyBlue, Drawing.Color.DarkViolet, Drawing.Color.Yellow}
        Try
            Chart1.Legends.Clear()
            Dim MyStyle As SeriesChartType
            ' Point charts are drawn as step lines. Every series on both axes uses the style of
            ' the first Y1 entry.
            If Y1Info(0).SeriesType = SeriesChartType.Point Then
                MyStyle = SeriesChartType.StepLine
            Else
                MyStyle = Y1Info(0).SeriesType
            End If
            For j As Integer = 0 To Y1Info.Length - 1

                Dim iCountY1 As Integer = Line1info.Count
                Dim iCountY2 As Integer = Line2Info.Count
                Dim oMQTTInfoY1 As Dictionary(Of String, VGPItem) = Line1info.VSP
                Dim oMQTTInfoY2 As Dictionary(Of String, VGPItem) = Line2Info.VSP

                Y1Scale = Y1Info(j).Name
                If sY1ScaleDesc <> "" Then sY1ScaleDesc &= "-"
                ' The chart title comes from the first Y1 entry that has one. A numeric title is a
                ' device ref and is shown as "Name (ref)" by GetName.
                If sTitle = "" Then
                    sTitle = Y1Info(j).Title
                    If IsNumeric(sTitle) Then
                        sTitle = GetName(sTitle)
                    End If
                End If

                ' With no title given, the title becomes "Device" for a ref or "MQTT" for a topic.
                ' The Y1 axis caption collects each series name, joined with "-".
                If sTitle = "" Then
                    If IsNumeric(Y1Scale) Then

                        If sTitle = "" Then
                            sTitle = "Device"
                        ElseIf InStr(sTitle, "Device") = 0 Then
                            sTitle &= " and Device"
                        End If

                        sY1ScaleDesc &= GetName(Y1Scale)

                    ElseIf Y1Scale <> "" Then
                        If sTitle = "" Then
                            sTitle = "MQTT"
                        ElseIf InStr(sTitle, "MQTT") = 0 Then
                            sTitle &= " and MQTT"
                        End If
                        sY1ScaleDesc &= Y1Scale
                    End If
                Else
                    If IsNumeric(Y1Scale) Then

                        sY1ScaleDesc &= GetName(Y1Scale)
                    ElseIf Y1Scale <> "" Then
                        sY1ScaleDesc &= Y1Scale
                    End If
                End If
                ' Each Y1 entry overwrites YMin and YMax, so the limits of the last entry are the
                ' ones applied. Empty text means automatic, and text that is not a number becomes
                ' 0.
                If Y1Info(j).YMin = "" Then
                    YMin = NullMaxValue
                ElseIf Not Double.TryParse(Y1Info(j).YMin, YMin) Then
                    YMin = 0
                End If


                If Y1Info(j).YMax = "" Then
                    YMax = NullMaxValue
                ElseIf Not Double.TryParse(Y1Info(j).YMax, YMax) Then
                    YMax = 0
                End If

                Dim sTopicName As String
                If IsNumeric(Y1Info(j).Name) Then
                    sTopicName = GetName(Y1Info(j).Name)
                Else
                    sTopicName = (Y1Info(j).Name)
                End If
                ' Must equal the name GetSelectedData gave the series ((Axis + 1) & ":" & name) so
                ' the lookup below finds it.
                Dim sSeriesName As String = "1:" & sTopicName

                Dim Y1Series As Series = Chart1.Series.Item(sSeriesName)
                Dim oLegend As New Legend

                Dim sLegend As String = sSeriesName
                ' Shows the newest value, recorded by the loader, after the series name. For
                ' example, "1:Temp (12) - 21.5".
                If LastValueDictionary.ContainsKey(sSeriesName) Then sLegend &= " - " & LastValueDictionary(sSeriesName).ToString

                oLegend.Name = sLegend
                Chart1.Legends.Add(oLegend)
                Y1Series.Legend = sLegend

                Y1Series.YAxisType = AxisType.Primary
                Y1Series.XValueType = ChartValueType.DateTime
                Y1Series.YValueType = ChartValueType.Double

                Y1Series.ChartType = MyStyle
                Y1Series.BackSecondaryColor = sSeriesColors(j)
                Y1Series.BackGradientStyle = GradientStyle.None
                Y1Series.Color = sSeriesColors(j)
                Y1Series.BorderColor = Drawing.Color.Black
                Y1Series.BorderWidth = 1
                Y1Series.BorderDashStyle = ChartDashStyle.Solid
                Y1Series.EmptyPointStyle.BorderWidth = 0
                Y1Series.EmptyPointStyle.MarkerStyle = MarkerStyle.None
                Y1Series.SmartLabelStyle.Enabled = False
                Y1Series.SmartLabelStyle.AllowOutsidePlotArea = System.Web.UI.DataVisualization.Charting.LabelOutsidePlotAreaStyle.No


                ' Only drops this local reference; the series stays in Chart1.Series.
                Y1Series = Nothing
                hsWritelog("zalreVex Debug", "MakeChart Y1=" & sY1ScaleDesc & ", Y2=" & sY2ScaleDesc)
            Next
            ' Secondary series are styled only when Y2 data was loaded. The overall X span is
            ' widened to include the Y2 first and last dates.
            If Line2Info.Count > 0 Then
                If Line2Info.FirstDate < DateMin Then DateMin = Line2Info.FirstDate
                If Line2Info.LastDate > DateMax Then DateMax = Line2Info.LastDate

                For i As Integer = 0 To Y2Info.Length - 1
                    Y2Scale = Y2Info(i).Name
                    If sY2ScaleDesc <> "" Then sY2ScaleDesc &= "-"


                    If IsNumeric(Y2Scale) Then
                        sY2ScaleDesc &= GetName(Y2Scale)
                    ElseIf Y2Scale <> "" Then
                        sY2ScaleDesc &= Y2Scale
                    End If

                    ' Entries with an empty name are skipped, so no series lookup or limit parsing
                    ' happens for them.
                    If Y2Scale <> "" Then
                        If Y2Info(i).YMin = "" Then
                            Y2Min = NullMaxValue
                        ElseIf Not Double.TryParse(Y2Info(i).YMin, Y2Min) Then
                            Y2Min = 0
                        End If


                        If Y2Info(i).YMax = "" Then
                            Y2Max = NullMaxValue
                        ElseIf Not Double.TryParse(Y2Info(i).YMax, Y2Max) Then
                            Y2Max = 0
                        End If


                        Dim sTopicName As String
                        If IsNumeric(Y2Info(i).Name) Then
                            sTopicName = GetName(Y2Info(i).Name)
                        Else
                            sTopicName = (Y2Info(i).Name)
                        End If
                        Dim sSeriesName As String = "2:" & sTopicName

                        Dim Y2Series As Series = Chart1.Series.Item(sSeriesName)
                        Dim oLegend As New Legend

                        Dim sLegend As String = sSeriesName
                        If LastValueDictionary.ContainsKey(sSeriesName) Then sLegend &= " - " & LastValueDictionary(sSeriesName).ToString

                        oLegend.Name = sLegend
                        Chart1.Legends.Add(oLegend)
                        Y2Series.Legend = sLegend

                        Y2Series.YAxisType = AxisType.Secondary
                        Y2Series.XValueType = ChartValueType.DateTime
                        Y2Series.YValueType = ChartValueType.Double

                        Y2Series.ChartType = MyStyle
                        ' Counts back from the end of the colour table: i = 0 gives Yellow, i = 1
                        ' gives DarkViolet.
                        Y2Series.BackSecondaryColor = sSeriesColors(sSeriesColors.Length - i - 1)
                        Y2Series.BackGradientStyle = GradientStyle.None
                        Y2Series.Color = sSeriesColors(sSeriesColors.Length - i - 1)
                        Y2Series.BorderColor = Drawing.Color.Black
                        Y2Series.BorderWidth = 1
                        ' Y2 series have dashed borders so they can be told apart from the solid
                        ' Y1 borders.
                        Y2Series.BorderDashStyle = ChartDashStyle.Dash
                        Y2Series.EmptyPointStyle.BorderWidth = 0
                        Y2Series.EmptyPointStyle.MarkerStyle = MarkerStyle.None
                        Y2Series.SmartLabelStyle.Enabled = False
                        Y2Series.SmartLabelStyle.AllowOutsidePlotArea = System.Web.UI.DataVisualization.Charting.LabelOutsidePlotAreaStyle.No

                        Y2Series = Nothing

                    End If
                Next

            End If
            hsWritelog("zalreVex Debug", "MakeChart Y1=" & sY1ScaleDesc & ", Y2=" & sY2ScaleDesc)

            'chart area
            Dim MyArea As ChartArea = Chart1.ChartAreas.Add("Default")
            MyArea.BackColor = Drawing.Color.RoyalBlue
            MyArea.BackSecondaryColor = Drawing.Color.MidnightBlue
            MyArea.BackGradientStyle = GradientStyle.TopBottom
            MyArea.BorderColor = Drawing.Color.RoyalBlue
            MyArea.BorderDashStyle = ChartDashStyle.Solid
            MyArea.ShadowOffset = 0


            'x values
            Dim iXRange As Integer = DateDiff(DateInterval.Minute, DateMin, DateMax)
            ' The span in minutes chooses the tick unit and label format. Under 10 minutes uses
            ' minute ticks; up to 1440 (one day) uses hourly "HH:mm"; up to 11520 (eight days)
            ' uses hours with "ddd-HH" for step lines or "ddd-d" otherwise; under 43200 (thirty
            ' days) uses "ddd-d"; longer spans use days. For example, a 7-day span is 10080
            ' minutes and takes the third branch.
            If iXRange < 10 Then
                MyArea.AxisX.IntervalType = DateTimeIntervalType.Minutes
                MyArea.AxisX.LabelStyle.Format = "t"

            ElseIf iXRange < 1441 Then
                MyArea.AxisX.IntervalType = DateTimeIntervalType.Hours
                MyArea.AxisX.LabelStyle.Format = "HH:mm"

            ElseIf iXRange <= 11520 Then
                MyArea.AxisX.IntervalType = DateTimeIntervalType.Hours
                If MyStyle = SeriesChartType.StepLine Then
                    MyArea.AxisX.LabelStyle.Format = "ddd-HH"

                Else
                    MyArea.AxisX.LabelStyle.Format = "ddd-d"

                End If

            ElseIf iXRange < 43200 Then
                MyArea.AxisX.IntervalType = DateTimeIntervalType.Hours
                MyArea.AxisX.LabelStyle.Format = "ddd-d"

            Else
                MyArea.AxisX.IntervalType = DateTimeIntervalType.Days
                MyArea.AxisX.LabelStyle.Format = "m"

            End If
            hsWritelog("zalreVex Debug", "Chart X range " & iXRange.ToString & ", Min=" & DateMin.ToString & ", Max=" & DateMax.ToString)
            ' An interval of 0 with VariableCount lets the chart pick how many labels fit the
            ' width.
            MyArea.AxisX.Interval = 0
            MyArea.AxisX.IntervalAutoMode = IntervalAutoMode.VariableCount
            MyArea.AxisX.LabelStyle.ForeColor = Drawing.Color.WhiteSmoke
            MyArea.AxisX.LabelStyle.Font = New Font("Verdana", 8, FontStyle.Regular)
            MyArea.AxisX.Enabled = AxisEnabled.Auto
            MyArea.AxisX.MinorGrid.Enabled = False
            MyArea.AxisX.MajorGrid.Enabled = True
            MyArea.AxisX.MinorTickMark.Enabled = True
            MyArea.AxisX.MajorTickMark.Enabled = True
            MyArea.AxisX.LineColor = Drawing.Color.WhiteSmoke

            ' The axis caption repeats the actual data span, not the requested one, because
            ' DateMin and DateMax come from the loaded points.
            MyArea.AxisX.Title = "Time (" & DateMin.ToShortDateString & " " & DateMin.ToShortTimeString & " - " & DateMax.ToShortDateString & " " & DateMax.ToShortTimeString & ")"
            MyArea.AxisX.TitleAlignment = StringAlignment.Near
            MyArea.AxisX.TitleFont = New Font("Verdana", 8, FontStyle.Regular)
            MyArea.AxisX.TitleForeColor = Drawing.Color.WhiteSmoke
            MyArea.AxisX.TitleAlignment = StringAlignment.Center
            'y1
            MyArea.AxisY.Enabled = AxisEnabled.Auto
            MyArea.AxisY.MinorGrid.Enabled = False
            MyArea.AxisY.MajorGrid.Enabled = True
            MyArea.AxisY.MinorTickMark.Enabled = True
            MyArea.AxisY.MajorTickMark.Enabled = True
            MyArea.AxisY.MajorTickMark.LineColor = Drawing.Color.WhiteSmoke
            MyArea.AxisY.MinorTickMark.LineColor = Drawing.Color.WhiteSmoke
            MyArea.AxisY.LineColor = Drawing.Color.WhiteSmoke
            ' Only explicit limits are set; the sentinel leaves the axis on automatic scaling.
            If YMin <> NullMaxValue Then
                MyArea.AxisY.Minimum = YMin
            End If
            If YMax <> NullMaxValue Then
                MyArea.AxisY.Maximum = YMax
            End If

            MyArea.AxisY.Title = sY1ScaleDesc
            MyArea.AxisY.TitleFont = New Font("Verdana", 9, FontStyle.Regular)
            MyArea.AxisY.TitleForeColor = Drawing.Color.WhiteSmoke
            MyArea.AxisY.LabelStyle.ForeColor = Drawing.Color.WhiteSmoke
            MyArea.AxisY.LabelStyle.Font = New Font("Verdana", 9, FontStyle.Regular)
            'y2
            If sY2ScaleDesc <> "" Then
                If Y2Info(0).LockChartAxis Then   ' a new bahavior to set limits to y1 values scale when y2 scale is locked
                    ' When locked, unset Y1 limits fall back to the data's own minimum and
                    ' maximum. This makes both ends explicit before the Y2 axis copies them.
                    If YMax = NullMaxValue Then YMax = Line1info.MaxValue
                    If YMin = NullMaxValue Then YMin = Line1info.MinValue
                    MyArea.AxisY.Minimum = YMin
                    MyArea.AxisY.Maximum = YMax
                End If
                MyArea.AxisY2.Enabled = AxisEnabled.Auto
                MyArea.AxisY2.MinorGrid.Enabled = False
                MyArea.AxisY2.MajorGrid.Enabled = False
                MyArea.AxisY2.MinorTickMark.Enabled = True
                MyArea.AxisY2.MajorTickMark.Enabled = True
                MyArea.AxisY2.MajorTickMark.LineColor = Drawing.Color.Yellow
                MyArea.AxisY2.MinorTickMark.LineColor = Drawing.Color.Yellow
                MyArea.AxisY2.LineColor = Drawing.Color.Yellow
                ' Locked means the Y2 axis shows exactly the Y1 range, so values on both axes can
                ' be compared directly. Otherwise Y2 uses its own parsed limits, or automatic
                ' scaling.
                If Y2Info(0).LockChartAxis Then
                    MyArea.AxisY2.Minimum = MyArea.AxisY.Minimum
                    MyArea.AxisY2.Maximum = MyArea.AxisY.Maximum
                Else
                    If Y2Min <> NullMaxValue Then
                        MyArea.AxisY2.Minimum = Y2Min
                    End If
                    If Y2Max <> NullMaxValue Then
                        MyArea.AxisY2.Maximum = Y2Max
                    End If
                End If
            End If


            ' The Y2 caption is set even when empty, so no secondary title shows when there is no
            ' Y2 data.
            MyArea.AxisY2.Title = sY2ScaleDesc
            MyArea.AxisY2.TitleFont = New Font("Verdana", 9, FontStyle.Regular)
            MyArea.AxisY2.TitleForeColor = Drawing.Color.Yellow
            MyArea.AxisY2.LabelStyle.ForeColor = Drawing.Color.Yellow
            MyArea.AxisY2.LabelStyle.Font = New Font("Verdana", 9, FontStyle.Regular)

            hsWritelog("zalreVex Debug", "MakeChart Y2 range , Min=" & Y2Min.ToString & ", Max=" & Y2Max.ToString & " " & DateMin.ToString & " " & DateMax.ToString)
            hsWritelog("zalreVex Debug", "ChartAxis " & MyArea.AxisY2.Minimum.ToString & " " & MyArea.AxisY2.Maximum.ToString & " " & MyArea.AxisX.Maximum)
            MyArea = Nothing

            With Chart1
                .BackColor = Drawing.Color.MidnightBlue
                .BackSecondaryColor = Drawing.Color.MidnightBlue
                .BackHatchStyle = ChartHatchStyle.None
                .BackGradientStyle = GradientStyle.None
                .BorderColor = Drawing.Color.SlateBlue
                .BorderWidth = 1
                .AntiAliasing = AntiAliasingStyles.All


                'title
                Dim oTitle As Title = .Titles.Add("T")
                oTitle.Alignment = ContentAlignment.TopCenter
                oTitle.Font = New Font("Verdana", 12, FontStyle.Regular)
                oTitle.ForeColor = Drawing.Color.WhiteSmoke
                ' The title always ends in " History"; with no title found it reads "MQTT Payload
                ' History".
                If sTitle = "" Then sTitle = "MQTT Payload"
                sTitle &= " History"
                oTitle.Text = sTitle

                'size
                .Width = iWidth
                .Height = 400

                ' i walks the series in step with the legends, on the assumption that legends were
                ' added in the same order as the series.
                Dim i As Integer = 0
                For Each MyLegend As Legend In Chart1.Legends

                    ' With more than one series on either axis, legends are shown docked inside
                    ' the area at the top. Each series is also renamed to its legend name so the
                    ' entries link up. With one series per axis, legends are hidden.
                    If Y1Info.Length > 1 OrElse (Y2Info IsNot Nothing AndAlso Y2Info.Length > 1) Then
                        'set layout so some will show on top of each other
                        MyLegend.IsDockedInsideChartArea = True
                        MyLegend.DockedToChartArea = "Default"
                        MyLegend.Docking = System.Web.UI.DataVisualization.Charting.Docking.Top
                        MyLegend.Alignment = StringAlignment.Near
                        MyLegend.TextWrapThreshold = 100
                        MyLegend.BackColor = Drawing.Color.Transparent
                        MyLegend.ForeColor = Drawing.Color.WhiteSmoke

                        Chart1.Series(i).Name = MyLegend.Name

                        i += 1
                    Else
                        MyLegend.Enabled = False

                    End If

                Next

                ' Same path that BuildChart copies from and DisplayChart links to, under the
                ' plugin folder of the html directory.
                Dim sFile As String = gHomeseerPath & slash & "html" & slash & PLUGIN_NAME & slash & "plot" & iModulo.ToString & "." & gArrChartFileType(gChartFileType)
                Try
                    If IO.File.Exists(sFile) Then IO.File.Delete(sFile)
                    hsWritelog("zalreVex Debug", "MakeChart File " & sFile)
                    ' File type 1 saves JPEG and anything else saves PNG. The extension comes
                    ' separately from gArrChartFileType, so the two settings must agree.
                    If gChartFileType = 1 Then
                        .SaveImage(sFile, ChartImageFormat.Jpeg)
                    Else
                        .SaveImage(sFile, ChartImageFormat.Png)
                    End If
                    oTitle = Nothing
                Catch ex As Exception
                    hsWritelogEx("zalreVex Debug", "MakeChart file not created " & sFile, ex)
                End Try
            End With

            If iReturn = ReturnTypes.HTML Then   ' the page itself is the return mechanism instead of .png for mobile devices
                ' The picture is already on disk, so the chart can be cleared before the HTML is
                ' built. DisplayChart only reads the data summaries.
                ResetChart()
                Msg = DisplayChart()

            Else
                ' For non-HTML requests the caller receives just the file name, relative to the
                ' plugin folder.
                ResetChart()
                Msg = "plot" & iModulo.ToString & "." & gArrChartFileType(gChartFileType)
            End If

        Catch ex As Exception
            ' Any failure while styling or saving clears the chart so the next render starts
            ' empty. The message returned is shown in place of the picture.
            hsWritelogEx("zalreVex Debug", "MakeChart " & Y1Scale & " " & Y1Scale, ex)
            ResetChart()
            Msg = "<center>Error Generating Chart: Line " & ex.Message & "</center>"

        End Try
        Return Msg

    End Function




    ''' <summary>
    ''' Removes all series, then the first chart area and first title. MakeChart adds exactly one of
    ''' each per render, so this returns Chart1 to empty. Errors are logged and not raised.
    ''' </summary>
    Private Sub ResetChart()
        Try
            ' Removes from the end so the remaining indexes stay valid while the collection
            ' shrinks.
            While Chart1.Series.Count > 0
                Chart1.Series.Remove(Chart1.Series.Item(Chart1.Series.Count - 1))
            End While
            If Chart1.ChartAreas.Count > 0 Then Chart1.ChartAreas.Remove(Chart1.ChartAreas.Item(0))
            If Chart1.Titles.Count > 0 Then Chart1.Titles.Remove(Chart1.Titles.Item(0))
        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "ResetChart", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the HTML returned for page requests: a centred img tag pointing at the saved plot
    ''' file, then a table of the VSP items from both data summaries when either has any.
    ''' </summary>
    Private Function DisplayChart() As String
        Dim sbTable As New System.Text.StringBuilder

        hsWritelog("zalreVex Debug", "DisplayChart File " & PLUGIN_NAME & "/plot" & iModulo.ToString & "." & gArrChartFileType(gChartFileType))
        sbTable.Append("<center><p><img src='/" & PLUGIN_NAME & "/plot" & iModulo.ToString & "." & gArrChartFileType(gChartFileType) & "'></center>")
        Dim MatrixGroupLast As String = ""


        ' VSP keys have the form "topic~key", built by InfoLimits. The first part groups rows
        ' under a header cell. For example, "T1~a", "T1~b", "T2~c" give header T1 with rows a and
        ' b, then header T2 with row c.
        If Line1info.VSP IsNot Nothing OrElse Line2Info.VSP IsNot Nothing Then

            sbTable.Append("<p><table  align='center' frame='void'><tr>")
            If Line1info.VSP IsNot Nothing AndAlso Line1info.VSP.Count > 0 Then
                For Each pair As KeyValuePair(Of String, VGPItem) In Line1info.VSP
                    Dim keys() As String = pair.Key.Split("~")
                    If keys(0) <> MatrixGroupLast Then
                        ' A new row is only closed before a header when an earlier group exists,
                        ' so the table does not open with an empty row.
                        If MatrixGroupLast <> "" Then sbTable.Append("</tr><tr>")

                        MatrixGroupLast = keys(0)
                        sbTable.Append(FormatCell(MatrixGroupLast, "Class=""tableheader"" ", "1", "Left"))

                    End If
                    sbTable.Append("</tr><tr>")
                    sbTable.Append(FormatCell(pair.Value.MQTTKey & "&nbsp;" & pair.Value.HSValue.ToString, "Class=""tableroweven"" ", "1", "Left"))

                Next
                sbTable.Append("</tr>")

            End If
            If Line2Info.VSP IsNot Nothing AndAlso Line2Info.VSP.Count > 0 Then
                For Each pair As KeyValuePair(Of String, VGPItem) In Line2Info.VSP
                    Dim keys() As String = pair.Key.Split("~")
                    ' MatrixGroupLast carries over from the Y1 loop. A Y2 group with the same
                    ' topic as the last Y1 group therefore gets no second header.
                    If keys(0) <> MatrixGroupLast Then
                        sbTable.Append("</tr><tr>")
                        MatrixGroupLast = keys(0)
                        sbTable.Append(FormatCell(MatrixGroupLast, "Class=""tableheader"" ", "1", "Left"))
                    End If
                    sbTable.Append("</tr><tr>")
                    sbTable.Append(FormatCell(pair.Value.MQTTKey & "&nbsp;" & pair.Value.HSValue.ToString, "Class=""tableroweven"" ", "1", "Left"))

                Next
                sbTable.Append("</tr>")

            End If
            sbTable.Append("</tr></table>")
        End If
        DisplayChart = sbTable.ToString
        sbTable = Nothing
        Return DisplayChart

    End Function
    ''' <summary>
    ''' Returns {start, end}. With no duration, valid start and end texts are used, and a missing
    ''' start falls back to gDaysOfHistory days ago at midnight while a missing end falls back to
    ''' now. With a duration, the range runs from now minus the duration up to now. A reversed pair
    ''' is swapped.
    ''' </summary>
    Private Function GetChartDates(sStart As String, sEnd As String, sDuration As String) As Date()
        'order Start,end
        Dim dtDates(1) As Date
        If sDuration = "" Then

            If IsDate(sStart) Then
                dtDates(0) = sStart

            Else
                ' ToShortDateString drops the time of day, so the fallback start is midnight of
                ' that day.
                dtDates(0) = DateAdd(DateInterval.Day, -gDaysOfHistory, Now()).ToShortDateString

            End If
            If IsDate(sEnd) Then
                dtDates(1) = sEnd

            Else
                dtDates(1) = Now()

            End If
        Else
            ' The duration is "time" or "days time". Only the hour, minute and second of the
            ' parsed time are used, so the time part must be a valid clock time (hours 0 to 23).
            Dim sDurationParts() As String = Split(sDuration, " ")
            Dim oDate As Date
            ' For example, "03:30:00" gives now minus 3 h 30 min.
            If sDurationParts.Length = 1 Then
                Dim oTime As DateTime = DateTime.Parse(sDuration)
                oDate = Now().Add(New TimeSpan(-oTime.Hour, -oTime.Minute, -oTime.Second))
            Else
                ' For example, "2 03:30:00" first takes 3 h 30 min off now and then 2 days, giving
                ' a start 2 days 3.5 hours back.
                Dim oTime As DateTime = DateTime.Parse(sDurationParts(1))
                oDate = Now().Add(New TimeSpan(-oTime.Hour, -oTime.Minute, -oTime.Second))
                oDate = DateAdd(DateInterval.Day, -CInt(sDurationParts(0)), oDate)
            End If
            dtDates(0) = oDate
            dtDates(1) = Now()
        End If
        ' Guards against an explicit start later than the end; the range is always returned in
        ' ascending order.
        If dtDates(0) > dtDates(1) Then
            Dim tmp As Date
            tmp = dtDates(0)
            dtDates(0) = dtDates(1)
            dtDates(1) = tmp
        End If
        Return dtDates

    End Function
    ''' <summary>
    ''' Renders the chart described by the global chart settings (dates, times, duration and topic
    ''' lists) together with this instance's title, limits and lock flag. It always returns HTML.
    ''' </summary>
    Public Function ShowChartCommon() As String
        ' The start and end are converted back to invariant-style text because GetChartDates takes
        ' strings and parses them again.
        Dim sDatesRange() As Date = MakeDateRange(gChartDates, gChartStartTime, gChartEndTime)
        Dim dateArr() As Date = GetChartDates(sDatesRange(0).ToString("yyyy-MM-dd HH:mm:ss"), sDatesRange(1).ToString("yyyy-MM-dd HH:mm:ss"), gChartDuration)


        LastValueDictionary = New Dictionary(Of String, Double)
        hsWritelog("zalreVex Debug", "ShowChart StartEnd=" & sDatesRange(0).ToString & "," & sDatesRange(1).ToString & ", arrDate=" & dateArr(0).ToString & "," & dateArr(1).ToString & "," & gChartDuration)
        ' One ChartInfo per configured topic, so an empty gChartTopic1 gives a zero-length array.
        Dim Y1Info(gChartTopic1.Length - 1) As ChartInfo
        For i As Integer = 0 To gChartTopic1.Length - 1
            Y1Info(i) = New ChartInfo

            With Y1Info(i)
                .Name = gChartTopic1(i)
                .YMax = sChartMax1
                .YMin = sChartMin1
                .Axis = 0
                .XMax = dateArr(1).ToString("yyyy-MM-dd HH:mm:ss")
                .XMin = dateArr(0).ToString("yyyy-MM-dd HH:mm:ss")
                .Title = sChartTitle
                ' The lock flag is set on every entry, but MakeChart only reads it from Y2Info(0).
                .LockChartAxis = iLockChartAxis > 0
                hsWritelog("zalreVex Debug", "ShowChart Y1=" & .Name & ", Title=" & .Title)
            End With
        Next

        Dim Y2Info(gChartTopic2.Length - 1) As ChartInfo
        For j As Integer = 0 To gChartTopic2.Length - 1
            Y2Info(j) = New ChartInfo
            With Y2Info(j)
                .Name = gChartTopic2(j)
                .YMax = sChartMax2
                .YMin = sChartMin2
                .Axis = 1
                .XMax = dateArr(1).ToString("yyyy-MM-dd HH:mm:ss")
                .XMin = dateArr(0).ToString("yyyy-MM-dd HH:mm:ss")
                .Title = sChartTitle
                .LockChartAxis = iLockChartAxis > 0
                hsWritelog("zalreVex Debug", "ShowChart Y2=" & .Name & ", Title=" & .Title)
            End With
        Next

        ' Always requests HTML, so the result is the img tag plus value table from DisplayChart.
        ShowChartCommon = ChartUpdate(Y1Info, Y2Info, ReturnTypes.HTML)
        Return ShowChartCommon


    End Function

    ''' <summary>
    ''' Turns a "date" or "date,date" text plus optional "HH:mm" start and end times into {start,
    ''' end}. Invalid or missing dates fall back to gDaysOfHistory days ago through now.
    ''' </summary>
    Private Function MakeDateRange(sDates As String, sStartTime As String, sEndTime As String) As Date()
        Dim DatesRange(1) As Date
        Dim sDates2() As String
        Dim bDefaultEnd As Boolean = False
        sDates2 = Split(sDates, ",")

        ' A single date is used as both start and end day.
        If sDates2.Length = 1 Then
            ReDim Preserve sDates2(1)
            sDates2(1) = sDates2(0)

        End If
        ' Three or more parts, or any part that is not a date, discard the whole text and use the
        ' default range. bDefaultEnd makes the end "now" rather than midnight today.
        If sDates2.Length <> 2 OrElse Not IsDate(sDates2(0)) OrElse Not IsDate(sDates2(1)) Then
            sDates2(0) = DateAdd(DateInterval.Day, -gDaysOfHistory, Now()).ToShortDateString

            sDates2(1) = Now.ToString("yyyy-MM-dd")
            bDefaultEnd = True
        End If


        ' The dates are parsed by CDate, so they follow the culture rules of the running process.
        Dim dStartDate As Date = CDate(sDates2(0))
        Dim dEndDate As Date = CDate(sDates2(1))
        'reverse order if wrong
        If dStartDate > dEndDate Then
            Dim tmp As Date = dStartDate
            dStartDate = dEndDate
            dEndDate = tmp
        End If
        ' A start time such as "08:30" adds 8 h 30 min to the start day. A time without a colon,
        ' or with non-numeric parts, leaves the start at midnight.
        Dim sTime() As String = Split(sStartTime, ":")
        If sTime.Length > 1 AndAlso IsNumeric(sTime(0)) AndAlso IsNumeric(sTime(1)) Then
            'set time
            DatesRange(0) = dStartDate.Add(New TimeSpan(CInt(sTime(0)), CInt(sTime(1)), 0))

        Else
            DatesRange(0) = dStartDate

        End If

        sTime = Split(sEndTime, ":")
        ' A valid end time is added to the end day. Without one, the default range ends now, while
        ' an explicit end date stays at its midnight. A single date with no times therefore gives
        ' a start equal to the end.
        If sTime.Length > 1 AndAlso IsNumeric(sTime(0)) AndAlso IsNumeric(sTime(1)) Then
            'set time
            DatesRange(1) = dEndDate.Add(New TimeSpan(CInt(sTime(0)), CInt(sTime(1)), 0))

        ElseIf bDefaultEnd Then
            DatesRange(1) = Now()
        Else
            DatesRange(1) = dEndDate

        End If
        Return DatesRange

    End Function

    ''' <summary>
    ''' Adds one series to Chart1 for every entry in YInfo. Plain topics come from the MQTT_HISTORY
    ''' table; numeric refs come from an external store and the local tblRef table. It merges the
    ''' per-source summaries into one DataInfo holding the largest count, overall min and max values
    ''' and dates, all VSP items, and the topic names joined with "/".
    ''' </summary>
    Public Function GetSelectedData(YInfo() As ChartInfo) As DataInfo
        Dim CurrentInfo As DataInfo = Nothing
        Dim strTopic As String = ""
        ' These fields are reset before the empty-name check because that early return hands this
        ' value back to callers, which test Count = 0.
        CurrentInfo.VSP = Nothing
        CurrentInfo.Topic = ""
        CurrentInfo.Count = 0
        'return empty data set
        If YInfo(0).Name = "" Then
            Return CurrentInfo
        End If
        ' The dates and values are seeded inverted (last date early, first date now, min at
        ' MaxValue, max at MinValue) so the first real source replaces each of them in InfoLimits.
        CurrentInfo.LastDate = New Date(1900, 1, 1)
        CurrentInfo.FirstDate = Now()
        CurrentInfo.MinValue = Double.MaxValue
        CurrentInfo.MaxValue = Double.MinValue

        For i As Integer = 0 To YInfo.Length - 1
            Dim sSQL = ""
            Dim sInfluxSQL = ""
            Dim sRefLastSQL As String = ""

            Dim sTopic As String = YInfo(i).Name

            ' A numeric name is a device ref and is resolved to "Name (ref)" for labels, while the
            ' query still uses the number.
            Dim bIsRef As Boolean = IsNumeric(sTopic)
            If i > 0 Then strTopic &= "/"

            If bIsRef Then sTopic = GetName(sTopic)
            strTopic &= sTopic
            ' The external query is only built for refs whose resolved name is not a key in
            ' MQTTReceiveDictionary. Other refs get an empty external query, and their external
            ' step adds nothing.
            If bIsRef AndAlso Not MQTTReceiveDictionary.ContainsKey(sTopic) Then
                If gExternalDatabase = ExternalDatabaseOption.InfluxDB2 Then
                    sInfluxSQL = GetInflux2SQL(YInfo(i))

                Else
                    sInfluxSQL = GetInfluxSQL(YInfo(i))

                End If
            Else
                sInfluxSQL = ""

            End If
            Dim sbInsert As New System.Text.StringBuilder
            Dim sbWhere As New System.Text.StringBuilder
            Dim dateStart As Date
            Dim dateEnd As Date

            Dim strHSTopic As String


            Dim iEmbedCmdSeparator As Integer = InStr(sTopic, ":")
            ' A plain topic of the form "topic:command" is queried by the part before the first
            ' colon. For example, "home/temp:cmd" becomes "home/temp".
            Dim isRef As Boolean = Not bIsRef AndAlso iEmbedCmdSeparator > 0
            If isRef Then
                strHSTopic = YInfo(i).Name.Substring(0, iEmbedCmdSeparator - 1)
            Else
                strHSTopic = YInfo(i).Name
            End If
            Try

                sbWhere.Append(" WHERE ")
                sbWhere.Append("(")
                dateStart = CDate(YInfo(i).XMin)
                dateEnd = CDate(YInfo(i).XMax)


                sbWhere.Append("(")
                ' The WHERE text is built as ((date >= start AND date < end) AND (Ref=n or
                ' Topic='...')), and the closing bracket is added when it is appended to the
                ' SELECT.
                sbWhere.Append(SQLiteDateWhereGE(dateStart))  'was sql server style
                sbWhere.Append(" AND ")
                sbWhere.Append(SQLiteDateWhereLT(dateEnd))    'was sql server style
                sbWhere.Append(")")
                sbWhere.Append(" AND (")
                If bIsRef Then
                    sbWhere.Append("Ref=")
                    sbWhere.Append(YInfo(i).Name)
                    sbWhere.Append(")")
                Else
                    ' Single quotes in the topic are doubled so they stay inside the SQL string
                    ' literal.
                    sbWhere.Append("Topic ='")
                    sbWhere.Append(Replace(strHSTopic, "'", "''"))
                    sbWhere.Append("')")
                End If

                'by Migrating to Reference, we expect that the the MQTT_HISTORY table will be obsolete in due time.  By adding a timestamp to the reference table, owr need for a parallel table may become replaced
                'by having this timestamp.
                Dim sbSelect As New System.Text.StringBuilder
                ' Refs read LastDate and Value from tblRef; plain topics read LastDate and Payload
                ' from MQTT_HISTORY. Both are ordered by date.
                If bIsRef Then
                    sbSelect.Append("SELECT LastDate,Value  FROM ")
                    sbSelect.Append("tblRef")
                Else
                    sbSelect.Append("SELECT LastDate, Payload FROM ")
                    sbSelect.Append("MQTT_HISTORY")
                End If
                If sbWhere.Length <> " WHERE (".Length Then
                    sbSelect.Append(sbWhere.ToString)
                    sbSelect.Append(")")
                End If
                sbSelect.Append(" ORDER BY ")
                sbSelect.Append("LastDate")
                sSQL = sbSelect.ToString
                hsWritelog("zalreVex Debug", "GetSelectedData " & sSQL)

                ' Counts the matching MQTT_HISTORY rows over the same WHERE text; it is passed to
                ' PopulateChartFile alongside the main query.
                sRefLastSQL = "SELECT count(LastDate) as extant FROM MQTT_HISTORY" & sbWhere.ToString & ")"

                sbSelect = Nothing
                sbWhere = Nothing

            Catch ex As Exception
                hsWritelogEx(PLUGIN_NAME, "GetSelectedData", ex)
                ' A failure building one query stops the loop, so later topics are not charted,
                ' and the summary gathered so far is returned.
                Exit For

            End Try
            Dim sTitle As String
            Dim sSeriesName As String
            If IsNumeric(YInfo(i).Name) Then
                sTitle = GetName(YInfo(i).Name)
            Else
                sTitle = YInfo(i).Name
            End If
            ' Axis 0 gives "1:" and axis 1 gives "2:", so Y1 and Y2 series with the same name do
            ' not collide. MakeChart looks series up by this exact name.
            sSeriesName = (YInfo(i).Axis + 1).ToString & ":" & sTitle 'make sure series are not renamed

            If Not bIsRef Then
                Dim TmpInfo As DataInfo = PopulateChartFile(sSQL, Chart1, sSeriesName, YInfo(i).Name, sRefLastSQL)
                CurrentInfo = InfoLimits(TmpInfo, CurrentInfo)
            Else  'timestamped reference
                ' Without a configured external host, the external query is dropped for options
                ' ordered up to InfluxDB2. This relies on the order of the ExternalDatabaseOption
                ' values.
                If gInfluxIP Is Nothing OrElse gInfluxIP = "" Then
                    'only show influx not configured unless the configuration allows for influx in mysql, etc
                    If gExternalDatabase <= ExternalDatabaseOption.InfluxDB2 Then
                        sInfluxSQL = ""
                    End If
                End If
                ' Both the external source and the local ref table are loaded for a ref, and each
                ' result is merged into the running summary.
                Dim TmpInfo2 As DataInfo = PopulateInfluxRefChartFile(sInfluxSQL, Chart1, sSeriesName, False)
                CurrentInfo = InfoLimits(TmpInfo2, CurrentInfo)

                Dim TmpInfo As DataInfo = PopulateRefChartFile(sSQL, Chart1, sSeriesName, False)
                CurrentInfo = InfoLimits(TmpInfo, CurrentInfo)

            End If
        Next
        ' Joined display names, for example "Temp (12)/Hum (13)", used in logging.
        CurrentInfo.Topic = strTopic
        Return CurrentInfo
    End Function

    ''' <summary>
    ''' Merges one source's summary into the running total and returns the new total. Count keeps
    ''' the larger value, not the sum: counts 50 and 30 give 50. Min and max values and dates widen.
    ''' VSP items are copied under "topic~key", and the first item for a key is kept.
    ''' </summary>
    Private Function InfoLimits(sThisInfo As DataInfo, allDataInfo As DataInfo) As DataInfo
        Dim RetAllData As DataInfo = allDataInfo
        ' An empty source would only contribute its sentinel min, max and date values, so it is
        ' ignored entirely.
        If sThisInfo.Count = 0 Then
            Return RetAllData
        End If

        If sThisInfo.Count > RetAllData.Count Then RetAllData.Count = sThisInfo.Count
        If sThisInfo.MaxValue > RetAllData.MaxValue Then RetAllData.MaxValue = sThisInfo.MaxValue
        If sThisInfo.MinValue < RetAllData.MinValue Then RetAllData.MinValue = sThisInfo.MinValue
        If sThisInfo.LastDate > RetAllData.LastDate Then RetAllData.LastDate = sThisInfo.LastDate
        If sThisInfo.FirstDate < RetAllData.FirstDate Then RetAllData.FirstDate = sThisInfo.FirstDate
        If sThisInfo.VSP IsNot Nothing Then

            If RetAllData.VSP Is Nothing Then RetAllData.VSP = New Dictionary(Of String, VGPItem)
            For Each pair As KeyValuePair(Of String, VGPItem) In sThisInfo.VSP
                ' The prefix lets DisplayChart group items by source topic and keeps equal keys
                ' from different topics apart.
                Dim ts As String = sThisInfo.Topic & "~" & pair.Key
                If Not RetAllData.VSP.ContainsKey(ts) Then RetAllData.VSP.Add(ts, pair.Value)
            Next
        End If
        Return RetAllData

    End Function

    ''' <summary>
    ''' Builds the SQL-style query for the external store selected by gExternalDatabase. It selects
    ''' date and value columns from gInfluxTable for one device between XMin and XMax, ordered by
    ''' date. A numeric name is first mapped through InfluxField, with spaces escaped as "\ ".
    ''' </summary>
    Private Function GetInfluxSQL(YInfo As ChartInfo) As String
        Dim sName As String
        Dim dateStart As Date
        Dim dateEnd As Date

        Dim sDateField As String
        Dim sInfluxDevice As String
        Dim sInfluxValue As String
        Dim sTable As String

        Dim iEmbedCmdSeparator As Integer = 0
        Dim CurrentDateTime As String = Now.ToString

        Dim sbWhere As New System.Text.StringBuilder
        Dim sbSelect As New System.Text.StringBuilder
        If IsNumeric(YInfo.Name) Then
            sName = Replace(InfluxField(CInt(YInfo.Name)), " ", "\ ")
        Else
            sName = YInfo.Name
        End If

        sbWhere.Append(" WHERE ")
        sbWhere.Append("(")
        dateStart = CDate(YInfo.XMin)
        dateEnd = CDate(YInfo.XMax)
        ' InfluxDB queries use UTC times and the column names time, device and value. MySQL uses
        ' lower-case LastDate, Device, Value and table name. Other options use the mixed-case
        ' names and local times.
        If gExternalDatabase = ExternalDatabaseOption.InfluxDB Then
            dateStart = dateStart.ToUniversalTime
            dateEnd = dateEnd.ToUniversalTime
            sDateField = "time"
            sInfluxDevice = "device"
            sInfluxValue = "value"
            sTable = gInfluxTable

        ElseIf gExternalDatabase = ExternalDatabaseOption.MySQL Then
            sDateField = "LastDate".ToLower
            sInfluxDevice = "Device".ToLower
            sInfluxValue = "Value".ToLower
            sTable = gInfluxTable.ToLower

        Else
            sDateField = "LastDate"
            sInfluxDevice = "Device"
            sInfluxValue = "Value"
            sTable = gInfluxTable

        End If
        ' Swapped so the range filter always reads start before end.
        If dateStart > dateEnd Then
            Dim tmp As Date = dateStart
            dateStart = dateEnd
            dateEnd = tmp
        End If
        sbWhere.Append("(")
        sbWhere.Append(InfluxDateWhereGE(dateStart))  'was sql server style
        sbWhere.Append(" AND ")
        sbWhere.Append(InfluxDateWhereLT(dateEnd))    'was sql server style
        sbWhere.Append(")")
        sbWhere.Append(" AND (")
        sbWhere.Append(sInfluxDevice)
        sbWhere.Append("='")
        ' Quotes in the device name are escaped with a backslash for InfluxDB and doubled for the
        ' SQL databases.
        If gExternalDatabase = ExternalDatabaseOption.InfluxDB Then
            sbWhere.Append(Replace(sName, "'", "\'"))
        Else
            sbWhere.Append(Replace(sName, "'", "''"))
        End If
        sbWhere.Append("')")
        Dim sWhere As String = sbWhere.ToString
        sbSelect.Append("SELECT ")
        sbSelect.Append(sDateField)
        sbSelect.Append(",")
        sbSelect.Append(sInfluxValue)
        sbSelect.Append(" FROM ")
        sbSelect.Append(sTable)
        If sWhere.Length <> " WHERE (".Length Then
            sbSelect.Append(sWhere)
            sbSelect.Append(")")
        End If
        sbSelect.Append(" ORDER BY ")
        sbSelect.Append(sDateField)

        Return sbSelect.ToString
    End Function
    ''' <summary>
    ''' Builds the pipeline query for the InfluxDB2 option. It reads gInfluxBucket over the UTC
    ''' range, keeps measurement gInfluxTable with field "value", filters by device when a name is
    ''' known, keeps the device, _value and _time columns, and sorts ascending by time.
    ''' </summary>
    Private Function GetInflux2SQL(YInfo As ChartInfo) As String
        'from(bucket: "example-bucket") |> range(start: 2024-10-09T19:00:00Z, stop: 2024-10-09T22:00:00Z)

        Dim sName As String
        Dim dateStart As Date
        Dim dateEnd As Date

        Dim sSQL As String

        Dim iEmbedCmdSeparator As Integer = 0
        Dim CurrentDateTime As String = Now.ToString

        Dim sbCmd As New System.Text.StringBuilder

        If IsNumeric(YInfo.Name) Then
            sName = InfluxField(CInt(YInfo.Name))
        Else
            sName = YInfo.Name
        End If
        ' Converted to UTC here because the range literals below are written with a Z suffix.
        dateStart = CDate(YInfo.XMin).ToUniversalTime
        dateEnd = CDate(YInfo.XMax).ToUniversalTime


        Dim d2 As Date
        If dateStart > dateEnd Then
            d2 = dateStart
            dateStart = dateEnd
            dateEnd = d2
        End If

        Dim sbFluxQL As New StringBuilder
        sbFluxQL.Append("from(bucket: """)
        sbFluxQL.Append(gInfluxBucket)
        sbFluxQL.Append(""") |> range(start: ")
        ' The "u" format gives "yyyy-MM-dd HH:mm:ssZ"; replacing the space with "T" produces the
        ' RFC 3339 form the range call accepts.
        sbFluxQL.Append(Replace(dateStart.ToString("u"), " ", "T"))
        sbFluxQL.Append(", stop: ")
        sbFluxQL.Append(Replace(dateEnd.ToString("u"), " ", "T"))
        sbFluxQL.Append(") |> filter(fn: (r) => r._measurement == """)
        sbFluxQL.Append(gInfluxTable)
        sbFluxQL.Append(""") |> filter(fn: (r) => r._field == ""value"")")
        ' An empty name leaves out the device filter, so every device in the measurement would be
        ' returned.
        If sName <> "" Then
            sbFluxQL.Append(" |> filter(fn: (r) => r.device == """)
            ' Backslashes are escaped before quotes; in the other order the backslash added for a
            ' quote would itself be doubled.
            sbFluxQL.Append(Replace(Replace(sName, "\", "\\"), """", "\"""))
            sbFluxQL.Append(""")")
        End If
        sbFluxQL.Append(" |> keep(columns: [""device"",""_value"",""_time""])")


        Dim sDescending = "false"
        Dim currentDef = "_time"
        sbFluxQL.Append(" |> sort(columns:[""")
        sbFluxQL.Append(currentDef)
        sbFluxQL.Append("""], desc: ")
        sbFluxQL.Append(sDescending)
        sbFluxQL.Append(")")
        sSQL = sbFluxQL.ToString

        sbFluxQL = Nothing

        Return sSQL
    End Function

    ''' <summary>
    ''' Turns a numeric device ref into "Feature name (ref)" when the ref exists and has a feature.
    ''' Non-numeric text, or an unknown ref, comes back unchanged.
    ''' </summary>
    Private Function GetName(sRef As String) As String
        Dim iRef As Integer
        Dim sName As String = sRef
        If IsNumeric(sRef) Then
            iRef = CInt(sRef)
            If hs.DoesRefExist(iRef) Then
                Dim oFeature As HomeSeer.PluginSdk.Devices.HsFeature = hs.GetFeatureByRef(iRef)
                If oFeature IsNot Nothing Then sName = oFeature.Name & " (" & sRef & ")"
                oFeature = Nothing

            End If
        End If
        Return sName

    End Function
    ''' <summary>
    ''' Loads one external series named sLine into oChart and returns its summary. MySQL and SQL
    ''' Server are delegated. InfluxDB2 replies are parsed as CSV lines read from the end backwards,
    ''' and other replies as JSON "values" pairs. Each numeric point adds an OADate X value, updates
    ''' the min, max and date bounds, and records the newest value in LastValueDictionary.
    ''' </summary>
    Private Function PopulateInfluxRefChartFile(sSQL As String, oChart As Chart, sLine As String, Optional ByVal bBubble As Boolean = False) As DataInfo
        If gExternalDatabase = ExternalDatabaseOption.MySQL Then
            Return PopulateMySQLRefChartFile(sSQL, oChart, sLine, bBubble)

        ElseIf gExternalDatabase = ExternalDatabaseOption.SQLServer Then
            Return PopulateSQLServerRefChartFile(sSQL, oChart, sLine, bBubble)
        Else
            Dim dtVal As Date
            Dim sVal As String = Now.ToString
            Dim j As Integer = 0
            Dim dYMax As Double = Double.MinValue
            Dim dYMin As Double = Double.MaxValue
            Dim LastValue As Double = 0
            Dim CurrentInfo As DataInfo = Nothing
            Dim CurrentDevice As String = ""

            ' Sentinel bounds: the first real point replaces both dates. With no points they are
            ' returned as they are, but Count stays 0, so InfoLimits ignores them.
            Dim dtLast As Date = #1/1/2000#
            Dim dtFirst As Date = #1/1/2100#
            CurrentInfo.FirstDate = dtFirst
            CurrentInfo.LastDate = dtLast
            CurrentInfo.Topic = ""
            Dim sMatch1 As String = """values"":[["
            Dim sEnd As String = vbCrLf
            Dim sRet As String
            ' An empty query adds no series at all and returns a zero-count summary.
            If sSQL = "" Then
                sRet = ""

            ElseIf gExternalDatabase = ExternalDatabaseOption.InfluxDB2 Then
                hsWritelog("zalreVex Debug", "Influx2 " & sSQL)
                sRet = GetInflux2(sSQL)
                ' The reply's line ending is detected: CRLF if any is present, otherwise LF.
                Dim iPos As Integer = InStr(sRet, vbCrLf)
                If iPos = 0 Then
                    'not using crlf
                    sEnd = vbLf

                End If
                Dim iCrLen As Integer = sEnd.Length

                Dim lDataSetChart As Series = oChart.Series.Add(sLine)

                ' RowEnd is the 1-based position of the last character before the final line
                ' break. Rows are walked backwards, so points are added newest first.
                Dim RowEnd As Integer = sRet.Length - iCrLen
                Dim RowStart As Integer
                Dim iCountPoints As Integer = 0

                ' Stops once fewer than about 20 characters remain, so the leading header part of
                ' the reply is not parsed as data.
                Do While RowEnd > 20
                    RowStart = InStrRev(sRet, sEnd, RowEnd)
                    If RowStart = 0 Then
                        Exit Do
                    Else
                        Dim sRow() As String
                        ' InStrRev gives the 1-based position of the break, so RowStart + iCrLen -
                        ' 1 is the 0-based index just after it. For example, with LF in
                        ' "ab\ncd\n", RowEnd = 5 and RowStart = 3, giving Substring(3, 2) = "cd".
                        sRow = sRet.Substring(RowStart + iCrLen - 1, RowEnd - RowStart - iCrLen + 1).Split(",")
                        ' Rows need at least five fields; field 3 is read as the timestamp and
                        ' field 4 as the value.
                        If sRow.Length > 4 Then
                            sVal = sRow(3)
                            Dim iEndPos As Integer = InStrRev(sVal, ".")
                            If iEndPos > 0 Then
                                ' Cutting at the last "." drops fractional seconds and the zone
                                ' suffix, and "T" becomes a space so IsDate accepts it. Timestamps
                                ' without a "." are skipped.
                                sVal = Replace(sVal.Substring(0, iEndPos - 1), "T", " ")
                                If IsDate(sVal) Then
                                    ' The text is UTC, so ToLocalTime puts the points on the same
                                    ' local clock as the rest of the chart.
                                    dtVal = CDate(sVal).ToLocalTime
                                    Dim sYValue As String = sRow(4)
                                    If IsNumeric(sYValue) Then

                                        lDataSetChart.Points.AddXY(dtVal.ToOADate, CDbl(sYValue))
                                        j = j + 1
                                        Dim value As Double = CDbl(sYValue)
                                        ' The newest timestamp decides LastValue, whatever order
                                        ' the rows arrive in.
                                        If dtVal > dtLast Then
                                            dtLast = dtVal
                                            LastValue = value

                                        End If
                                        If dtVal < dtFirst Then
                                            dtFirst = dtVal
                                        End If
                                        If value < dYMin Then
                                            dYMin = value
                                        End If
                                        If value > dYMax Then
                                            dYMax = value
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Moves the end back past the break just found, so the next InStrRev finds the
                    ' row before it.
                    RowEnd = RowStart - iCrLen
                Loop

                lDataSetChart = Nothing

            Else
                sRet = GetInflux(sSQL)
                Dim lDataSetChart As Series = oChart.Series.Add(sLine)
                ' Only the part after the first "\"values\":[[" is parsed; a reply without it
                ' gives an empty series.
                Dim MatchPos As Integer = InStr(sRet, sMatch1)
                Dim EndPos As Integer
                Dim iCountPoints As Integer = 0
                If MatchPos > 0 Then

                    ' MatchPos becomes the 1-based position of the last "[" of the match.
                    MatchPos = MatchPos + sMatch1.Length - 1

                    While MatchPos > 0
                        EndPos = InStr(MatchPos + 1, sRet, "]")
                        Dim sPoint() As String
                        ' Skips the "[" and the opening quote of the timestamp. The slice ends
                        ' just before "]", so it holds the timestamp (still with its closing
                        ' quote) and the value. The quote is removed when the timestamp is cut at
                        ' its last ".".
                        sPoint = sRet.Substring(MatchPos + 1, EndPos - MatchPos - 2).Split(",")
                        ' Looks for the next "[" after this point's "]"; the loop ends when none
                        ' is left.
                        MatchPos = InStr(EndPos + 1, sRet, "[")

                        If sPoint.Length >= 2 Then
                            sVal = sPoint(0)

                            Dim iEndPos As Integer = InStrRev(sVal, ".")
                            If iEndPos > 0 Then
                                sVal = Replace(sVal.Substring(0, iEndPos - 1), "T", " ")

                                If IsDate(sVal) Then
                                    dtVal = CDate(sVal).ToLocalTime
                                    Dim sYValue As String = sPoint(1)
                                    If IsNumeric(sYValue) Then


                                        lDataSetChart.Points.AddXY(dtVal.ToOADate, CDbl(sYValue))
                                        j = j + 1
                                        Dim value As Double = CDbl(sYValue)
                                        If dtVal > dtLast Then
                                            dtLast = dtVal
                                            LastValue = value

                                        End If
                                        If dtVal < dtFirst Then
                                            dtFirst = dtVal
                                        End If
                                        If value < dYMin Then
                                            dYMin = value
                                        End If
                                        If value > dYMax Then
                                            dYMax = value
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End While
                End If
                lDataSetChart = Nothing
            End If
            ' Only a series that received points records a last value. An older entry for the same
            ' series name is replaced.
            If j > 0 Then
                If LastValueDictionary.ContainsKey(sLine) Then LastValueDictionary.Remove(sLine)
                LastValueDictionary.Add(sLine, LastValue)

            End If
            ' CurrentInfo starts with Count 0, so this sets Count to the number of points added.
            If CurrentInfo.Count < j Then CurrentInfo.Count = j
            CurrentInfo.LastDate = dtLast
            CurrentInfo.FirstDate = dtFirst

            ' With no points these stay at Double.MinValue and Double.MaxValue, which InfoLimits
            ' never sees because Count is 0.
            CurrentInfo.MaxValue = dYMax
            CurrentInfo.MinValue = dYMin
            Return CurrentInfo
        End If
    End Function

End Class
