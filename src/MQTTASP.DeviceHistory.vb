' Builds the device-history query for the configured database, loads the result into
' arrDeviceHistoryTable, and renders the HTML header rows, page slices and filter panels that
' display it. BuildDeviceHistoryTable turns gHistoryDates, an optional device reference and the
' current sort settings into a row query plus a count query. These go as SQL or InfluxQL, or as
' Flux for InfluxDB2, and it passes both to a Database populate method. The header builders read
' and sometimes correct the shared sort fields. HistoryRows and DeviceHistoryRows clamp the shared
' iHistDisplayRow against the loaded arrays and emit one page. AddAssociations lays out the
' association page and queues a postback so the table itself is filled later.
Imports System.Text

Partial Friend Class MQTTASP
    ''' <summary>
    ''' Builds a row query and a count query for the chosen date range and optional device, then
    ''' fills arrDeviceHistoryTable. sRef is read as text followed by a parenthesised part: for "abc
    ''' (12)" the "(" is at 1-based position 5, so sDeviceName becomes "12" (Substring(5, 2)) and
    ''' sDeviceId becomes "abc" (Substring(0, 3)). The character just before "(" is dropped. Any
    ''' exception is logged, and the table keeps whatever it held before.
    ''' </summary>
    Private Sub BuildDeviceHistoryTable(ByVal sRef As String, ByVal bUseInflux As Boolean)
        Try
            Dim sbInfluxWhere As New StringBuilder
            Dim sbDateRange As New StringBuilder
            Dim dStartRange As Date
            Dim dEndRange As Date
            Dim sValueField As String
            Dim sTableName As String
            Dim sbCount As New StringBuilder
            Dim sbSQL As New StringBuilder
            Dim sDeviceName As String = ""
            Dim sDeviceId As String = ""
            Dim sSQL As String
            Dim sCountSQL As String
            If sRef <> "" Then
                Dim iAt As Integer = InStrRev(sRef, "(")
                If iAt > 0 Then
                    sDeviceName = sRef.Substring(iAt, sRef.Length - iAt - 1)
                    sDeviceId = sRef.Substring(0, iAt - 2)
                End If
            End If
            ' gHistoryDates is split on commas. A single date is duplicated so it serves as both
            ' start and end. Anything other than two valid dates, including an empty setting (one
            ' empty element), falls back to gDaysOfHistory days before now through today.
            Dim arrDates() As String = Split(gHistoryDates, ",")
            If arrDates.Length = 1 Then
                ReDim Preserve arrDates(1)
                arrDates(1) = arrDates(0)
            End If
            If arrDates.Length <> 2 OrElse Not IsDate(arrDates(0)) OrElse Not IsDate(arrDates(1)) Then
                arrDates(0) = DateAdd(DateInterval.Day, -gDaysOfHistory, Now).ToShortDateString
                arrDates(1) = Now.ToString("yyyy-MM-dd")
            End If
            dStartRange = CDate(arrDates(0))
            dEndRange = CDate(arrDates(1))
            ' A reversed range is swapped so the lower bound below is always the earlier date.
            If dStartRange > dEndRange Then
                Dim dTemp As Date = dStartRange
                dStartRange = dEndRange
                dEndRange = dTemp
            End If
            ' The comparison is on the raw strings, so a single-day entry gets its end pushed
            ' forward one day. The date filters are start-inclusive and end-exclusive, so without
            ' this a one-day range would return nothing. The same day written in two different
            ' formats does not trigger this.
            If arrDates(1) = arrDates(0) Then
                dEndRange = DateAdd(DateInterval.Day, 1, dEndRange)
            End If
            ' Everything except InfluxDB2 with bUseInflux goes through the SQL/InfluxQL text path;
            ' InfluxDB2 with bUseInflux builds a Flux pipeline in the Else branch.
            If gExternalDatabase <> ExternalDatabaseOption.InfluxDB2 OrElse Not bUseInflux Then
                Dim sDate As String
                ' Picks the timestamp column used for ordering on the external path: "time" for
                ' InfluxDB, lowercase for MySQL, "LastDate" otherwise.
                If gExternalDatabase = ExternalDatabaseOption.InfluxDB Then
                    sDate = "time"
                ElseIf gExternalDatabase = ExternalDatabaseOption.MySQL Then
                    sDate = "LastDate".ToLower
                Else
                    sDate = "LastDate"
                End If
                ' Two parentheses are opened: the inner one closes after the date terms, and the
                ' outer one is closed when the WHERE text is appended to each query.
                sbInfluxWhere.Append(" WHERE ")
                sbInfluxWhere.Append("(")
                sbInfluxWhere.Append("(")
                If bUseInflux Then
                    ' External databases get the range converted from local time to UTC before
                    ' formatting, while the local branch passes the local dates unchanged to the
                    ' SQLite helpers.
                    sbInfluxWhere.Append(Database.InfluxDateWhereGE(TimeZoneInfo.ConvertTimeToUtc(dStartRange, TimeZoneInfo.Local)))
                    sbInfluxWhere.Append(" AND ")
                    sbInfluxWhere.Append(Database.InfluxDateWhereLT(TimeZoneInfo.ConvertTimeToUtc(dEndRange, TimeZoneInfo.Local)))
                    ' On the external path the count is taken over the quoted "value" column, and
                    ' MySQL gets the table name lowercased to match its lowercase column naming
                    ' above.
                    sValueField = """value"""
                    sTableName = gInfluxTable
                    If gExternalDatabase = ExternalDatabaseOption.MySQL Then
                        sTableName = sTableName.ToLower
                    End If
                Else
                    sbInfluxWhere.Append(Database.SQLiteDateWhereGE(dStartRange))
                    sbInfluxWhere.Append(" AND ")
                    sbInfluxWhere.Append(Database.SQLiteDateWhereLT(dEndRange))
                    ' The local store counts all rows of tblRef.
                    sValueField = "*"
                    sTableName = "tblRef"
                End If
                sbInfluxWhere.Append(")")
                If sRef <> "" Then
                    ' A device filter is added only when the parenthesised part of sRef is
                    ' numeric. On the external path it is matched as the device tag produced by
                    ' InfluxField; for InfluxDB 1 the spaces in that tag are backslash-escaped.
                    ' Locally it becomes a numeric Ref comparison.
                    If IsNumeric(sDeviceName) Then
                        If bUseInflux Then
                            If gExternalDatabase = ExternalDatabaseOption.InfluxDB Then
                                sDeviceId = Replace(InfluxField(CInt(sDeviceName)), " ", "\ ")
                            Else
                                sDeviceId = InfluxField(CInt(sDeviceName))
                            End If
                            sbInfluxWhere.Append(" AND (device='" & sDeviceId & "')")
                        Else
                            sbInfluxWhere.Append(" AND (Ref=" & sDeviceName & ")")
                        End If
                    End If
                End If
                Dim sWhereSQL As String = sbInfluxWhere.ToString
                sbCount.Append("SELECT COUNT(" & sValueField & ") FROM ")
                sbCount.Append(sTableName)
                ' The WHERE text is appended only if something was written beyond the " WHERE ("
                ' prefix, and the date terms above always add such text. The closing ")" balances
                ' the outer parenthesis opened at the start.
                If sbInfluxWhere.Length <> " WHERE (".Length Then
                    sbCount.Append(sWhereSQL)
                    sbCount.Append(")")
                End If
                sbSQL.Append("SELECT * FROM ")
                sbSQL.Append(sTableName)
                If sWhereSQL.Length <> " WHERE (".Length Then
                    sbSQL.Append(sWhereSQL)
                    sbSQL.Append(")")
                End If
                sbInfluxWhere = Nothing
                Dim sSort As String = sDeviceHistSort
                sbSQL.Append(" ORDER BY ")
                ' On the external path rows are ordered only by timestamp and sDeviceHistSort is
                ' ignored. Locally, a Value or Device sort becomes the primary key with LastDate
                ' as the tie-breaker, Device mapping to the Ref column. For example, a Device sort
                ' with direction "DESC" gives " ORDER BY Ref DESC,LastDate DESC". An empty
                ' direction leaves the database default ascending order.
                If bUseInflux Then
                    sbSQL.Append(sDate)
                    sbSQL.Append(" ")
                    sbSQL.Append(sDeviceHistDirection)
                Else
                    ' The local table always uses "LastDate", replacing the lowercase or "time"
                    ' name chosen above for the external path.
                    sDate = "LastDate"
                    If sDeviceHistSort = "Value" OrElse sDeviceHistSort = "Device" Then
                        Dim sTempSort As String
                        If sDeviceHistSort = "Device" Then
                            sTempSort = "Ref"
                        Else
                            sTempSort = sDeviceHistSort
                        End If
                        If gExternalDatabase = ExternalDatabaseOption.MySQL Then
                            sTempSort = sTempSort.ToLower
                        End If
                        sbSQL.Append(sTempSort)
                        sbSQL.Append(" ")
                        sbSQL.Append(sDeviceHistDirection)
                        sbSQL.Append(",")
                    End If
                    sbSQL.Append(sDate)
                    sbSQL.Append(" ")
                    sbSQL.Append(sDeviceHistDirection)
                End If
                sSQL = sbSQL.ToString
                sCountSQL = sbCount.ToString
                sbCount = Nothing
                sbSQL = Nothing
            Else
                ' Flux path: the range bounds are UTC times in the "u" pattern with the space
                ' replaced by "T", giving an ISO-style timestamp. The rows are limited to the
                ' gInfluxTable measurement and its "value" field.
                With sbInfluxWhere
                    .Append("from(bucket: """)
                    .Append(gInfluxBucket)
                    .Append(""") |> range(start: ")
                    .Append(Replace(TimeZoneInfo.ConvertTimeToUtc(dStartRange, TimeZoneInfo.Local).ToString("u"), " ", "T"))
                    .Append(", stop: ")
                    .Append(Replace(TimeZoneInfo.ConvertTimeToUtc(dEndRange, TimeZoneInfo.Local).ToString("u"), " ", "T"))
                    .Append(") |> filter(fn: (r) => r._measurement == """)
                    .Append(gInfluxTable)
                    .Append(""") |> filter(fn: (r) => r._field == ""value"")")
                    ' The device filter here depends on a parsed device id rather than on the
                    ' numeric check used by the SQL path, and the tag value is not space-escaped.
                    If sDeviceId <> "" Then
                        .Append(" |> filter(fn: (r) => r.device == """)
                        .Append(InfluxField(CInt(sDeviceName)))
                        .Append(""")")
                    End If
                    .Append(" |> keep(columns: [""device"",""_value"",""_time""])")
                    Dim sDesc As String
                    ' An empty direction sorts ascending ("false"); any other direction passes
                    ' MQTTSEND as the desc argument.
                    If sDeviceHistDirection = "" Then
                        sDesc = "false"
                    Else
                        sDesc = MQTTSEND
                    End If
                    Dim sSort As String
                    ' Only the three built-in sort keys map to Flux columns; any other key leaves
                    ' the pipeline unsorted.
                    If sDeviceHistSort = "LastDate" Then
                        sSort = "_time"
                    ElseIf sDeviceHistSort = "Device" Then
                        sSort = "device"
                    ElseIf sDeviceHistSort = "Value" Then
                        sSort = "_value"
                    Else
                        sSort = ""
                    End If
                    If sSort <> "" Then
                        .Append(" |> sort(columns:[""")
                        .Append(sSort)
                        .Append("""], desc: ")
                        .Append(sDesc)
                        .Append(")")
                    End If
                    ' The row query is captured first, and the count query is that same pipeline
                    ' with count() and a named yield appended, so both always share the same range
                    ' and filters.
                    sSQL = .ToString
                    .Append(" |> count() |> yield(name: ""count"")")
                    sCountSQL = .ToString
                End With
            End If
            sbInfluxWhere = Nothing
            ' Results go to the populate method matching the external database. With bUseInflux
            ' and an external type outside InfluxDB, InfluxDB2, MySQL and SQLServer, nothing is
            ' loaded and arrDeviceHistoryTable is left as it was.
            If bUseInflux Then
                If gExternalDatabase = ExternalDatabaseOption.InfluxDB OrElse gExternalDatabase = ExternalDatabaseOption.InfluxDB2 Then
                    Database.PopulateInfluxHistoryTable(sSQL, sCountSQL, arrDeviceHistoryTable)
                ElseIf gExternalDatabase = ExternalDatabaseOption.MySQL Then
                    Database.PopulateMySQLHistoryTable(sSQL, sCountSQL, arrDeviceHistoryTable)
                ElseIf gExternalDatabase = ExternalDatabaseOption.SQLServer Then
                    Database.PopulateSQLServerHistoryTable(sSQL, sCountSQL, arrDeviceHistoryTable)
                End If
            Else
                Database.PopulateDeviceHistoryTable(sSQL, sCountSQL, arrDeviceHistoryTable)
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "BuildDeviceHistoryTable", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns two header rows for the message-history table: a title spanning five columns, then a
    ''' direction marker and four sort buttons. The active sort key is shown in upper case, with
    ''' "P/S" against "p/s" for the publish sort. The button ids are MyPageId plus "HistorySort..."
    ''' so postbacks can tell which column was chosen. On error it logs and returns an empty string.
    ''' </summary>
    Private Function HistoryTableHeader() As String
        Dim sb As New StringBuilder
        Try
            With sb
                .Append("<tr>")
                .Append(hsCommon.FormatCell("Message History", "Class=""tableheader"" ", "5", "Center"))
                .Append("</tr><tr>")
                Dim sTemp As String
                ' An empty sHistDirection shows "/\", and any other value shows "\/".
                If sHistDirection = "" Then
                    sTemp = "/\"
                Else
                    sTemp = "\/"
                End If
                .Append(hsCommon.FormatCell(sTemp, "Class=""tableheader"" ", "1", "Center"))
                If sHistSort = "Publish" Then
                    sTemp = "P/S"
                Else
                    sTemp = "p/s"
                End If
                sb.Append(hsCommon.FormatCell(JuiButton(MyPageId & "HistorySortPublish", sTemp, "Sort On Publish Or Subscribe", ""), "Class=""tableheader"" ", "1", "Center"))
                If sHistSort = "LastDate" Then
                    sTemp = "LastDate".ToUpper
                Else
                    sTemp = "LastDate".ToLower
                End If
                sb.Append(hsCommon.FormatCell(JuiButton(MyPageId & "HistorySortLastDate", sTemp, "Sort On Last Date", ""), "Class=""tableheader"" ", "1", "Center"))
                If sHistSort = "Topic" Then
                    sTemp = "Topic".ToUpper
                Else
                    sTemp = "Topic".ToLower
                End If
                sb.Append(hsCommon.FormatCell(JuiButton(MyPageId & "HistorySortTopic", sTemp, "Sort On Topic", ""), "Class=""tableheader"" ", "1", "Center"))
                If sHistSort = "Payload" Then
                    sTemp = "Payload".ToUpper
                Else
                    sTemp = "Payload".ToLower
                End If
                sb.Append(hsCommon.FormatCell(JuiButton(MyPageId & "HistorySortPayload", sTemp, "Sort On Payload", ""), "Class=""tableheader"" ", "1", "Center"))
                .Append("</tr>")
                Dim sTable As String = .ToString
                sb = Nothing
                Return sTable
            End With
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "HistoryTableHeader", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the two device-history header rows and, as a side effect, corrects sDeviceHistSort
    ''' in place. Fields from Database.GetSQLFields after the first three in enumeration order are
    ''' treated as extra sortable columns. A sort key that is neither one of these nor Device,
    ''' LastDate or Value is reset to "LastDate", so later queries see a valid key.
    ''' </summary>
    Private Function DeviceHistoryTableHeader() As String
        Dim sb As New StringBuilder
        Try
            With sb
                .Append("<tr>")
                .Append(hsCommon.FormatCell("Device History", "Class=""tableheader"" ", "5", "Center"))
                .Append("</tr><tr>")
                .Append(hsCommon.FormatCell("&nbsp;", "Class=""tableheader"" ", "1", "Center"))
                Dim sTemp As String
                Dim bFound As Boolean = False
                Dim dbFields As Dictionary(Of String, Short) = Database.GetSQLFields()
                ' The first three keys are skipped by position, so with three or fewer fields no
                ' extra column can match and only the built-in keys survive.
                If dbFields.Count > 3 Then
                    Dim i As Integer = 0
                    For Each sKey As String In dbFields.Keys
                        If i > 2 Then
                            If sDeviceHistSort = sKey Then
                                bFound = True
                                Exit For
                            End If
                        End If
                        i = i + 1
                    Next
                End If
                If Not bFound AndAlso sDeviceHistSort <> "Device" AndAlso sDeviceHistSort <> "LastDate" AndAlso sDeviceHistSort <> "Value" Then
                    sDeviceHistSort = "LastDate"
                End If
                If sDeviceHistSort = "LastDate" Then
                    sTemp = "LastDate".ToUpper
                Else
                    sTemp = "LastDate".ToLower
                End If
                sb.Append(hsCommon.FormatCell(JuiButton(MyPageId & "DeviceSortLastDate", sTemp, "Sort On Last Date", ""), "Class=""tableheader"" ", "1", "Center"))
                If sDeviceHistSort = "Device" Then
                    sTemp = "DEVICE"
                Else
                    sTemp = "device"
                End If
                ' The Device button is the same control in both modes; only its tooltip changes
                ' depending on whether Influx history is being shown.
                If bShowingInfluxHistory Then
                    sb.Append(hsCommon.FormatCell(JuiButton(MyPageId & "DeviceSortDevice", sTemp, "Sort On Device Key Name", ""), "Class=""tableheader"" ", "1", "Center"))
                Else
                    sb.Append(hsCommon.FormatCell(JuiButton(MyPageId & "DeviceSortDevice", sTemp, "Sort On Publish Or Subscribe", ""), "Class=""tableheader"" ", "1", "Center"))
                End If
                If sDeviceHistSort = "Value" Then
                    sTemp = "Value".ToUpper
                Else
                    sTemp = "Value".ToLower
                End If
                sb.Append(hsCommon.FormatCell(JuiButton(MyPageId & "DeviceSortValue", sTemp, "Sort On Value", ""), "Class=""tableheader"" ", "1", "Center"))
                ' Each extra field gets its own "DeviceSort" button, upper-cased when it is the
                ' active sort, so the header widens beyond the five-column title when extras
                ' exist.
                If dbFields.Count > 3 Then
                    Dim j As Integer = 0
                    For Each sKey As String In dbFields.Keys
                        If j > 2 Then
                            If sDeviceHistSort = sKey Then
                                sTemp = sKey.ToUpper
                            Else
                                sTemp = sKey.ToLower
                            End If
                            sb.Append(hsCommon.FormatCell(JuiButton(MyPageId & "DeviceSort" & sKey, sTemp, "Sort On " & sKey, ""), "Class=""tableheader"" ", "1", "Center"))
                        End If
                        j = j + 1
                    Next
                End If
                .Append("</tr>")
                Dim sTable As String = .ToString
                sb = Nothing
                Return sTable
            End With
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "DeviceHistoryTableHeader", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the message-history table with the cached header and one page of prebuilt row
    ''' strings from arrHistoryTable. It writes the clamped start back to the shared
    ''' iHistDisplayRow, which DeviceHistoryRows also uses. A page size of zero leaves iLast below
    ''' the start in either branch, so no rows are written.
    ''' </summary>
    Private Function HistoryRows() As String
        Try
            Dim sTable As String = ""
            Dim iLast As Integer
            If arrHistoryTable IsNot Nothing Then
                ' Clamps the page to the array. With 25 rows and 10 per page, a start of 10 shows
                ' rows 10 to 19. A start of 20 gives a last row of 24, and the start is pulled
                ' back to 15. An empty array gives iLast -1, so only the header is written.
                If iHistDisplayRow > arrHistoryTable.Length - 1 Then
                    iLast = arrHistoryTable.Length - 1
                    iHistDisplayRow = iLast - iRowPerPage + 1
                    If iHistDisplayRow < 0 Then iHistDisplayRow = 0
                Else
                    If iHistDisplayRow < 0 Then iHistDisplayRow = 0
                    iLast = iHistDisplayRow + iRowPerPage - 1
                    If iLast > arrHistoryTable.Length - 1 Then
                        iLast = arrHistoryTable.Length - 1
                        iHistDisplayRow = iLast - iRowPerPage + 1
                        If iHistDisplayRow < 0 Then iHistDisplayRow = 0
                    End If
                End If
                Dim sb As New StringBuilder
                With sb
                    .Append("<p><table  align='center' frame='void'><tr>")
                    .Append(sHistoryTableHeader)
                    ' The loop appends the stored row markup from iHistDisplayRow through iLast
                    ' inclusive; the rows are not rebuilt here.
                    For i As Integer = iHistDisplayRow To iLast
                        .Append(arrHistoryTable(i))
                    Next
                    .Append("</table>")
                    sTable = .ToString
                End With
                sb = Nothing
            Else
                ' With no data loaded, the start is reset to 0 and only the header is emitted.
                iHistDisplayRow = 0
                Dim sb As New StringBuilder
                With sb
                    .Append("<p><table  align='center' frame='void'><tr>")
                    .Append(sHistoryTableHeader)
                    .Append("</table>")
                    sTable = .ToString
                End With
                sb = Nothing
            End If
            Return sTable
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "HistoryRows", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Does the same paging as HistoryRows but over arrDeviceHistoryTable with
    ''' sDeviceHistoryTableHeader. With 25 rows and 10 per page, a start of 30 gives iLast 24 and a
    ''' start of 15. A nil array resets the shared start to 0 and emits only the header.
    ''' </summary>
    Private Function DeviceHistoryRows() As String
        Try
            Dim sTable As String = ""
            Dim iLast As Integer
            If arrDeviceHistoryTable IsNot Nothing Then
                If iHistDisplayRow > arrDeviceHistoryTable.Length - 1 Then
                    iLast = arrDeviceHistoryTable.Length - 1
                    iHistDisplayRow = iLast - iRowPerPage + 1
                    If iHistDisplayRow < 0 Then iHistDisplayRow = 0
                Else
                    If iHistDisplayRow < 0 Then iHistDisplayRow = 0
                    iLast = iHistDisplayRow + iRowPerPage - 1
                    If iLast > arrDeviceHistoryTable.Length - 1 Then
                        iLast = arrDeviceHistoryTable.Length - 1
                        iHistDisplayRow = iLast - iRowPerPage + 1
                        If iHistDisplayRow < 0 Then iHistDisplayRow = 0
                    End If
                End If
                Dim sb As New StringBuilder
                With sb
                    .Append("<p><table  align='center' frame='void'><tr>")
                    .Append(sDeviceHistoryTableHeader)
                    For i As Integer = iHistDisplayRow To iLast
                        .Append(arrDeviceHistoryTable(i))
                    Next
                    .Append("</table>")
                    sTable = .ToString
                End With
                sb = Nothing
            Else
                iHistDisplayRow = 0
                Dim sb As New StringBuilder
                With sb
                    .Append("<p><table  align='center' frame='void'><tr>")
                    .Append(sDeviceHistoryTableHeader)
                    .Append("</table>")
                    sTable = .ToString
                End With
                sb = Nothing
            End If
            Return sTable
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "DeviceHistoryRows", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Wraps the category filter table in a div whose id ends in the tab number, so each tab's
    ''' filters form a separately addressable block.
    ''' </summary>
    Private Sub CategoryFilters(ByVal sb As System.Text.StringBuilder, ByVal iTab As Integer)
        With sb
            .Append("<div id='")
            .Append("CategoryDiv" & iTab.ToString)
            .Append("'>")
            AddCategorySelection(sb, iTab)
            .Append("</div>")
        End With
    End Sub
    ''' <summary>
    ''' Appends the category filter table for a tab. Substring(3) drops the leading "&lt;p&gt;" so
    ''' the table starts directly inside the wrapping div. Tab 0 adds the column and
    ''' rejected-message checkboxes, tab 1 adds a date-range textbox, and tab 2 adds chart date,
    ''' time and duration entries. All tabs share the accepted, outbound and inbound selection rows.
    ''' </summary>
    Private Sub AddCategorySelection(ByVal fsg As System.Text.StringBuilder, ByVal iTab As Integer)
        With fsg
            .Append("<p><table width='700' align='center' frame='void'><tr>".Substring(3))
            Dim sTemp As New StringBuilder
            sTemp.Append("Filter Table by Category")
            If iTab <> 0 Then sTemp.Append(" and Date")
            .Append(hsCommon.FormatCell(sTemp.ToString, "Class=""tableheader"" ", "2", "Center"))
            If iTab = 0 Then
                fsg.Append("</tr><tr>")
                fsg.Append(hsCommon.FormatCell("Displayed Checkbox Columns", "Class=""tablerowodd"" ", "1", "Left"))
                sTemp.Clear()
                ' The checkboxes are labelled as exclusions, so each is shown checked when the
                ' matching global flag is False.
                sTemp.Append(JuiCheckbox(MyPageId & "RandOcheckboxes", "Exclude O & R Columns", Not gRandOcheckboxes, "Exclude 'O'bsolete and 'R'eject columns in Association table display for selection of obsolete non-Displayed rows.  When obsolete row is checked it will be removed.", ""))
                sTemp.Append(JuiCheckbox(MyPageId & "HandDcheckboxes", "Exclude H, D and I Columns", Not gHandDcheckboxes, "Exclude 'H'istory, 'D'evice and 'I'nfluxDB columns in Association table display for selection of History filters for subscribed and published topics", ""))
                .Append(hsCommon.FormatCell(sTemp.ToString, "Class=""tablerowodd"" ", "1", "Left"))
                .Append("</tr><tr>")
                .Append(hsCommon.FormatCell("Rejected Selections", "Class=""tablerowodd"" ", "1", "Left"))
                .Append(hsCommon.FormatCell(JuiCheckbox(MyPageId & "ShowRejected", "Include Rejected Messages", gShowRejected, "Checked overrides the 'R'ejected checkbox on each topic to allow them to be shown in Association Table", ""), "Class=""tableroweven"" ", "1", "Left"))
            End If
            fsg.Append("</tr><tr>")
            fsg.Append(hsCommon.FormatCell("Accepted Associations", "Class=""tablerowodd"" ", "1", "Left"))
            fsg.Append(hsCommon.FormatCell(ShowAcceptedEntry(iTab), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Outbound Selections", "Class=""tablerowodd"" ", "1", "Left"))
            fsg.Append(hsCommon.FormatCell(ShowNonPluginSourcedEntry(iTab), "Class=""tablerowodd"" ", "1", "Left"))
            fsg.Append("</tr><tr>")
            fsg.Append(hsCommon.FormatCell("Inbound Selections", "Class=""tablerowodd"" ", "1", "Left"))
            fsg.Append(hsCommon.FormatCell(ShowPluginSourcedEntry(iTab), "Class=""tablerowodd"" ", "1", "Left"))
            If iTab = 1 Then
                fsg.Append("</tr><tr>")
                fsg.Append(hsCommon.FormatCell("&nbsp;", "Class=""tablerowodd"" ", "2", "Left"))
                fsg.Append("</tr><tr>")
                fsg.Append(hsCommon.FormatCell("Date Range (Start,End) or (SingleDay)", "Class=""tablerowodd"" ", "1", "Left"))
                ' This textbox edits gHistoryDates, which BuildDeviceHistoryTable splits on commas
                ' into start and end dates.
                .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "HistoryDates", gHistoryDates, "4", "Using ';' as separator, Pick one or two dates that will mark the start and end dates of displayed messages", ""), "Class=""tablerowodd"" ", "1", "Left"))
            ElseIf iTab = 2 Then
                fsg.Append("</tr><tr>")
                fsg.Append(hsCommon.FormatCell("&nbsp;", "Class=""tablerowodd"" ", "2", "Left"))
                fsg.Append("</tr><tr>")
                fsg.Append(hsCommon.FormatCell("Absolute Date Range (Start,End) or (SingleDay)", "Class=""tablerowodd"" ", "1", "Left"))
                ' Each chart entry sits in its own div id (ChartDateDiv, ChartTimeDiv,
                ' ChartDurationDiv), and sTemp is cleared before each one is built.
                With sTemp
                    .Clear()
                    .Append("<div id='")
                    .Append("ChartDateDiv")
                    .Append("'>")
                    .Append(ChartDateEntry())
                    .Append("</div>")
                    fsg.Append(hsCommon.FormatCell(.ToString, "Class=""tablerowodd"" ", "1", "Left"))
                End With
                fsg.Append("</tr><tr>")
                fsg.Append(hsCommon.FormatCell("Absolute Start and End Times", "Class=""tablerowodd"" ", "1", "Left"))
                With sTemp
                    .Clear()
                    .Append("<div id='")
                    .Append("ChartTimeDiv")
                    .Append("'>")
                    .Append(ChartTimeEntry())
                    .Append("</div>")
                    fsg.Append(hsCommon.FormatCell(.ToString, "Class=""tablerowodd"" ", "1", "Left"))
                End With
                fsg.Append("</tr><tr>")
                fsg.Append(hsCommon.FormatCell("Relative Start Date-Time", "Class=""tablerowodd"" ", "1", "Left"))
                With sTemp
                    .Clear()
                    .Append("<div id='")
                    .Append("ChartDurationDiv")
                    .Append("'>")
                    .Append(ChartDurationEntry())
                    .Append("</div>")
                    fsg.Append(hsCommon.FormatCell(.ToString, "Class=""tablerowodd"" ", "1", "Left"))
                End With
            End If
            fsg.Append("</tr></table>")
        End With
    End Sub

    ''' <summary>
    ''' Lays out the association page: the tab 0 filters, a Show button, Prev and Next paging
    ''' controls around a page-number div, and an empty AssocWindowDiv. It then queues an
    ''' AssociationTable postback for the rows. Exceptions are logged, and whatever was already
    ''' appended to fsg stays in it.
    ''' </summary>
    Private Sub AddAssociations(ByVal fsg As System.Text.StringBuilder)
        Try
            Dim sb As New StringBuilder
            With fsg
                .Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                .Append("<td>")
                CategoryFilters(fsg, 0)
                DeviceAndTopicFilters(fsg, 0)
                sb.Clear()
                .Append("<p><table  align='center' frame='void'><tr>")
                sb.Append("<div id='")
                sb.Append("ShowAssocDiv")
                sb.Append("'>")
                sb.Append(JuiButton(MyPageId & "ShowAssociations", "Show Selected Associations", "Press to show MQTT message and HS Device relationships based upon filters that have been setup", ""))
                sb.Append("</div>")
                .Append(hsCommon.FormatCell(sb.ToString, "Class=""tableheader"" ", "1", "Center"))
                .Append("</tr></table>")
                .Append("</td></tr><tr><td>")

                'Controls to page thru association messages in groups
                'Build the page down button
                .Append("<p><table  align='center' frame='void'><tr>")
                .Append(hsCommon.FormatCell(JuiButton(MyPageId & "Prev", "Prev", "Click to display previous " & iRowPerPage.ToString & " rows in Association Table", ""), "Class=""tableheader"" ", "1", "Center"))
                'Build the page number display and button
                sb.Clear()
                sb.Append("<div id='")
                sb.Append("PageNumDiv")
                sb.Append("'>")
                ' The display row is reset to 0 before DisplayRowEntry runs, so the page-number
                ' control starts on the first page each time this page is built.
                iDisplayRow = 0
                sb.Append(DisplayRowEntry())
                sb.Append("</div>")
                fsg.Append(hsCommon.FormatCell(sb.ToString, "Class=""tableheader"" ", "1", "Center"))
                sb = Nothing
                'Build the page up button
                .Append(hsCommon.FormatCell(JuiButton(MyPageId & "Next", "Next", "Click to display next " & iRowPerPage.ToString & " rows in Association Table", ""), "Class=""tableheader"" ", "1", "Center"))
                .Append("</tr></table>")

                .Append("</td></tr><tr><td>")
                ' The association header is stored in the shared field here, before the postback
                ' below is queued.
                sAssociationTableHeader = AssociationTableHeader()
                .Append("<div id='")
                .Append("AssocWindowDiv")
                .Append("'>")
                .Append("</div>")
                .Append("</td>")
                .Append("</tr></table>")
                Dim p As Postback
                p.AspObject = Me
                p.AssociationTable = True
                p.Data = ""
                ' The queue is shared, so enqueueing happens under its SyncRoot lock. The wait
                ' handle is set afterwards so whatever waits on oPostbackQueueWaiting wakes to
                ' process the new entry.
                SyncLock PostbackQueue.SyncRoot
                    PostbackQueue.Enqueue(p)
                End SyncLock
                oPostbackQueueWaiting.Set()
            End With
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "AddAssociations", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Closes the row the caller has open and adds three cells with divs for text search, device
    ''' filters and topic filters. Each div id ends in the tab number and is filled by its helper.
    ''' </summary>
    Private Sub DeviceAndTopicFilters(ByVal sb As System.Text.StringBuilder, ByVal iTab As Integer)
        With sb
            .Append("</tr><tr>")
            .Append("<td>")
            .Append("<div id='")
            .Append("FilterSearchDiv" & iTab.ToString)
            .Append("'>")
            FilterTextSearch(sb, iTab)
            .Append("</div>")
            .Append("</td></tr><tr><td>")
            .Append("<div id='")
            .Append("FilterDeviceDiv" & iTab)
            .Append("'>")
            FilterDeviceTable(sb, iTab)
            .Append("</div>")
            .Append("</td></tr><tr><td>")
            .Append("<div id='")
            .Append("FilterTopicDiv" & iTab)
            .Append("'>")
            FilterAssociationTable(sb, iTab)
            .Append("</div>")
        End With
    End Sub
End Class
