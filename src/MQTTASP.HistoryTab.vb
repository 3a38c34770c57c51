' Renders the History tab of the plugin's settings page as HTML, and builds the SQLite query that
' loads rows for the message-history display. AddHistory lays out the external-database and SQLite
' settings, the retention checkboxes and, when history can exist, the filter controls, the paging
' row and an empty window div. FilterDeviceTable and FilterTextSearch add filter cells inside
' tables that are already open, so they must be called while a table row is being built.
' BuildHistoryTable turns gHistoryDates, gFilter, sHistSort and sHistDirection into a row query
' and a count query, then passes both to Database.PopulateHistoryTable together with
' arrHistoryTable. ChartSelect fills oSortedChartDictionary with the saved chart setups and
' returns a dropdown for them.
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Friend Class MQTTASP

    Private Function ChartSelect(sName As String, sSelected As String) As String
        ' The field is replaced on every call, so it only ever holds the chart keys from the
        ' latest read, ordered by key.
        oSortedChartDictionary = New SortedDictionary(Of String, String)
        Try
            ' Reads the CHART section of MQTT_INI_FILE. The source is a Dictionary, so its keys
            ' are unique and Add below cannot fail on a duplicate.
            Dim spiDict As Dictionary(Of String, String) = hs.GetIniSection("CHART", MQTT_INI_FILE)
            For Each kvp As KeyValuePair(Of String, String) In spiDict
                oSortedChartDictionary.Add(kvp.Key, kvp.Value)
            Next

            ' In VB the bound is the upper index, so there are Count+2 slots. Slot 0 is blank,
            ' slot 1 is All, and the keys fill the rest. With 3 saved charts, PDName runs from 0
            ' to 4.
            Dim PDName(oSortedChartDictionary.Count + 1) As String
            PDName(0) = ""
            PDName(1) = "All"
            ' "All" selects index 1 before the loop runs. Otherwise selection starts at the blank
            ' entry.
            Dim selected As Integer = If(sSelected = "All", 1, 0)
            Dim i As Integer = 2
            Dim P As String
            For Each kvp As KeyValuePair(Of String, String) In oSortedChartDictionary
                P = kvp.Key
                PDName(i) = P
                ' Only saved chart keys are compared here. When nothing matches and All was not
                ' chosen, selected stays 0 and the blank entry is shown.
                If sSelected = P Then selected = i
                i += 1
            Next
            ' The control id is MyPageId plus sName, so each caller gets its own dropdown name.
            Return (JuiDropdown(MyPageId & sName, PDName, selected, "Select previously saved chart setup to be used.  If All is selected then all defined charts will be shown for ten seconds in round robin sequence.", ""))
        Catch ex As Exception
            ' On any failure the error is logged with the requested name and selection, and an
            ' empty string is returned, so the page shows no dropdown.
            hsCommon.hsWritelogEx(PLUGIN_NAME, "ChartSelect " & sName & ", Selected=" & sSelected, ex)
            Return ("")
        End Try
    End Function

    ''' <summary>
    ''' Appends the whole History tab into fsg. The outer 1200-wide table holds one cell, and each
    ''' section inside it is a 700-wide centred table.
    ''' </summary>
    Private Sub AddHistory(ByVal fsg As StringBuilder)

        fsg.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
        fsg.Append("<td>")

        fsg.Append("<p><table width='700' align='center' frame='void'><tr>")
        fsg.Append(hsCommon.FormatCell("Long Term History (External Network Database InfluxDB, MySQL or SQL Server)", "Class=""tableheader"" ", "2", "Center"))
        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("Network Database", "Class=""tablerowodd"" ", "1", "Left"))
        ' gExternalDatabase is the index of the selected button in this four-item list. Reordering
        ' the names changes what a stored value selects.
        fsg.Append(hsCommon.FormatCell(JuiRadio(MyPageId & "ExternalDatabase", New String() {"InfluxDB-1", "InfluxDB-2", "MySQL", "MS SQL Server"}, gExternalDatabase, "Select the database to which long term data will be placed.", ""), "Class=""tablerowodd"" ", 1, "Left"))
        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("IP of External Database", "Class=""tableroweven"" ", "1", "Left"))
        ' A port can be included as IP:Port; the text box only shows whatever is stored in
        ' gInfluxIP.
        fsg.Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "InfluxIP", gInfluxIP, "4", "Network address of the Database server.  Default InfluxDB port is 8086.  If a different port is being used then enter it with IP:Port format", ""), "Class=""tableroweven"" ", 1, "Left"))
        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("Bucket / Database Name", "Class=""tablerowodd"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "InfluxBucket", gInfluxBucket, "4", "Name of the bucket or database repository.  Default is MQTT.", ""), "Class=""tableroweven"" ", 1, "Left"))
        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("Measurement / Table Name", "Class=""tablerowodd"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "InfluxTable", gInfluxTable, "4", "Name of the measurement or table repository.  Default is branelorMQTT.", ""), "Class=""tableroweven"" ", 1, "Left"))
        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("Organization Id (InfluxDB 2 only) / Username ", "Class=""tablerowodd"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "InfluxOrg", gInfluxOrg, "4", "Name of the InfluxDB 2.x authorized organization for this repository or Username for MySQL or SQL Server.  Leave it blank for InfluxDB Version 1.x.", ""), "Class=""tableroweven"" ", 1, "Left"))
        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("Authorization Token / Password", "Class=""tablerowodd"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell(JuiPassword(MyPageId & "InfluxToken", gInfluxToken, "50", "Token used to authenticate access to InfluxDB.  For Influx 2.x token is obtained for InfluxDB UI.  For Influx 1.x format is username:password if database has been setup with username & password.  For MySQL and SQl Server use account password if username/passord are required.", ""), "Class=""tableroweven"" ", 1, "Left"))
        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("Field Format", "Class=""tablerowodd"" ", "1", "Left"))
        ' gInfluxFieldFormat is converted with CInt because JuiRadio takes the selected position.
        ' The order of the five format names must match the stored numbers.
        fsg.Append(hsCommon.FormatCell(JuiRadio(MyPageId & "InfluxFieldFormat", New String() {"Loc2_Loc1_Name", "Loc2_Loc1_Name_Ref", "Ref", "Name", "Loc2_Loc1_Parent_Name"}, CInt(gInfluxFieldFormat), "Select the way the fields will be identified in the measurement or table.  The companion field will be obtained from the HS Device Value.", ""), "Class=""tableroweven"" ", 1, "Left"))
        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("Date Format", "Class=""tablerowodd"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell(JuiRadio(MyPageId & "InfluxDateFormat", New String() {"Local", "UTC"}, gInfluxDateFormat, "Select between local time and universal time for the LastDate field of data being stored.", ""), "Class=""tableroweven"" ", 1, "Left"))
        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("Extra Identification Fields", "Class=""tablerowodd"" ", "1", "Left"))
        ' This value is a comma-separated list of key=value pairs that can hold replacement
        ' variables, so it is shown as stored.
        fsg.Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "InfluxFields", gInfluxFields, "4", "Additional fields can be specified to store additional data in each record to supplement the Device Value.  Specify using string of comma-separated key=value pairs where key is the field name and value is data to be stored.  Replacement variables and possibly expressions are used for the field values.  e.g. Category=$$TAG:,Derived=<<(ROUND($$DVR:(123):+$$VALUE:)/2,1)>>,Location=$$FLOOR:_$$ROOM:_$$NAME:", ""), "Class=""tableroweven"" ", 1, "Left"))
        fsg.Append("</tr></table>")

        fsg.Append("<p><table width='700' align='center' frame='void'><tr>")
        fsg.Append(hsCommon.FormatCell("History for Near Term Analysis (Local file SQLite DB)", "Class=""tableheader"" ", "2", "Center"))
        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("Database Location", "Class=""tableroweven"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "HistoryPath", gHistoryPath.ToString, "50", "SQLite History database is located by default at HS subfolder \data\branelorMQTT.  Alternate locations can be specfied.", ""), "Class=""tableroweven"" ", 1, "Left"))
        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("Days of History Retention", "Class=""tableroweven"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "DaysOfHistory", gDaysOfHistory.ToString, "4", "History can be viewed via chart And message history can be viewed from History tab, use 0 If history Is Not needed", ""), "Class=""tableroweven"" ", 1, "Left"))
        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("Date Format", "Class=""tablerowodd"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell(JuiRadio(MyPageId & "SQLDateFormat", New String() {"Local", "UTC"}, gSQLDateFormat, "Select between local time and universal time for the LastDate field of data being stored.", ""), "Class=""tableroweven"" ", 1, "Left"))
        fsg.Append("</tr></table>")

        fsg.Append("<p><table width='700' align='center' frame='void'><tr>")
        fsg.Append(hsCommon.FormatCell("All History", "Class=""tableheader"" ", "2", "Center"))

        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("Pub-Sub Message History", "Class=""tablerowodd"" ", "1", "Left"))

        Dim sDeviceSelect As Text.StringBuilder = New System.Text.StringBuilder()

        ' The four retention checkboxes are collected in one builder so they can share a single
        ' table cell.
        sDeviceSelect.Append(JuiCheckbox(MyPageId & "RetainPublishHistory", "Retain history Of published messages", gRetainPublishHistory, "Check To include all published messages In the history database", ""))
        sDeviceSelect.Append(JuiCheckbox(MyPageId & "RetainAcceptedSubscribeHistory", "Retain history Of Accepted subscribed messages", gRetainAcceptedSubscribeHistory, "Check To include all Associated messages In the history database", ""))
        sDeviceSelect.Append(JuiCheckbox(MyPageId & "RetainSubscribeHistory", "Retain history Of Not-Accepted subscribed messages", gRetainSubscribeHistory, "Check To include all non-Associated messages In the history database", ""))
        sDeviceSelect.Append(JuiCheckbox(MyPageId & "RetainCheckedHistory", "Retain history Of topics marked With H checkbox On Association tab", gRetainCheckedHistory, "Check To include all History checked messages In the history database", ""))

        fsg.Append(hsCommon.FormatCell(sDeviceSelect.ToString(), "Class=""tablerowodd"" ", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("HS Device History", "Class=""tableroweven"" ", "1", "Left"))
        ' gDeviceHistoryAll picks one of three choices by position: 0 means only S/L-marked
        ' devices, 1 means all devices to SQLite, 2 means all devices to the external database.
        fsg.Append(hsCommon.FormatCell(JuiRadio(MyPageId & "DeviceHistoryAll", New String() {"Save history Of only devices marked With L or S column checkbox", "Save history Of all devices in short term SQLite", "Save history Of all devices in long term InfluxDB, mySQL or SQL Server"}, gDeviceHistoryAll, "Select between saving all devices Or saving only those explicitly identified On Association tab S(SQLite) Or L(InfluxDB, mySQL, SQL Server) column", ""), "Class=""tableroweven"" ", "1", "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("HS Log", "Class=""tablerowodd"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell(JuiCheckbox(MyPageId & "LogCheckedHistory", "HS Log of changes in topics marked with H checkbox on Association tab", gLogCheckedHistory, "Check To include payload changes In the HS Log", ""), "Class=""tablerowodd"" ", "1", "Left"))

        fsg.Append("</tr></table>")
        ' The filter, paging and display controls appear only when local retention is above zero
        ' or an external database address is set. Otherwise an explanatory message is shown in
        ' their place.
        If (gDaysOfHistory > 0) OrElse (gInfluxIP <> "") Then
            fsg.Append("<p><table width='700' align='center' frame='void'><tr>")

            ' Both helpers receive tab number 1, so their control ids get the suffix 1 and stay
            ' separate from the same filters on other tabs.
            CategoryFilters(fsg, 1) 'Display the category checkboxes
            DeviceAndTopicFilters(fsg, 1) 'Display all the user input filter fields

            fsg.Append("<p><table  align='center' frame='void'><tr>")
            fsg.Append(hsCommon.FormatCell(JuiButton(MyPageId & "ShowHistory", "Show Selected SQLite Topic History", "Press to show message history based upon topic filters that have been setup", ""), "Class=""tableheader"" ", "1", "Center"))
            fsg.Append("</tr></table>")

            ' This closes the current outer cell and opens a new row, so the paging controls sit
            ' below the filters.
            fsg.Append("</td></tr><tr><td>") 'End this part of formatting

            fsg.Append("<p><table  align='center' frame='void'><tr>")
            fsg.Append(hsCommon.FormatCell(JuiButton(MyPageId & "HistPrev", "Prev", "Click to display previous " & iRowPerPage.ToString & " rows in History Table", ""), "Class=""tableheader"" ", "1", "Center"))
            ' The retention-checkbox builder is reused here to wrap the page indicator in the
            ' HistPageNumDiv element.
            sDeviceSelect.Clear()
            sDeviceSelect.Append("<div id='")
            sDeviceSelect.Append("HistPageNumDiv")
            sDeviceSelect.Append("'>")
            ' The display row is reset to 0 before HistDisplayRowEntry builds the indicator, so
            ' every render of the tab starts on the first page.
            iHistDisplayRow = 0
            sDeviceSelect.Append(HistDisplayRowEntry())
            sDeviceSelect.Append("</div>")
            fsg.Append(hsCommon.FormatCell(sDeviceSelect.ToString, "Class=""tableheader"" ", "1", "Center"))
            ' The builder is released after its text has been copied into the cell.
            sDeviceSelect = Nothing
            fsg.Append(hsCommon.FormatCell(JuiButton(MyPageId & "HistNext", "Next", "Click to display next " & iRowPerPage.ToString & " rows in History Table", ""), "Class=""tableheader"" ", "1", "Center"))
            fsg.Append("</tr></table>")

            fsg.Append("</td></tr><tr><td>") 'End this part of formatting

            ' Both header strings are cached in fields each time the tab renders, so later history
            ' output can reuse them without rebuilding.
            sHistoryTableHeader = HistoryTableHeader()
            sDeviceHistoryTableHeader = DeviceHistoryTableHeader()

            ' The id HistWindowDiv is the target where later history output is placed. Renaming it
            ' disconnects the Prev and Next display.
            fsg.Append("<div id='") 'Start the history display window div
            fsg.Append("HistWindowDiv")
            fsg.Append("'>") 'The window content goes here when the history next and prev buttons are displayed 
            fsg.Append("</div>") 'End the history display window div

        Else
            ' The tag order here mirrors the markup that the other branch appends after the filter
            ' tables.
            fsg.Append("</tr><tr>")
            fsg.Append("<p><table width='700' align='center' frame='void'><tr>")
            fsg.Append(hsCommon.FormatCell("History can only be displaed when data has been collected.<br>This Is controlled by 'Pub-Sub Message History' setting in the All History section.", "Class=""tableroweven"" ", "1", "Left"))
            fsg.Append("</tr></table>")

        End If
        ' Closes the cell and the outer table that were opened at the top of the method, in both
        ' branches.
        fsg.Append("</td>")
        fsg.Append("</tr></table>")

    End Sub

    ''' <summary>
    ''' Appends a text-search row into a table the caller has already opened. The box id ends with
    ''' iTab, but every tab shows the same shared gSearchFilter value.
    ''' </summary>
    Private Sub FilterTextSearch(ByVal fsg As StringBuilder, ByVal iTab As Integer)
        fsg.Append("<p><table  align='center' frame='void'><tr>")
        fsg.Append(hsCommon.FormatCell("Filter by Text", "Class=""tableheader"" ", "4", "Center"))
        fsg.Append("</tr><tr>")

        ' The help text allows plain text, <<xxx>>, <<REGEX(xxx)>> or REGEX(xxx) as patterns.
        fsg.Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "SearchFilter" & iTab.ToString, gSearchFilter, CStr(70), "Enter text pattern that must exist in some field of the MQTT records for records that should be included in the Association Table.  Simple text can used or regular expression can be used with syntax <<xxx>>, <<REGEX(xxx)>> or REGEX(xxx).", ""), "Class=""tableheader"" ", "4", "Center"))

        fsg.Append("</table>")
        fsg.Append("</tr><tr>")

    End Sub

    ''' <summary>
    ''' Appends the four HS device-property pulldowns plus Clear and Rebuild buttons. Tab 1 also
    ''' gets a single-device selector and the two history display buttons.
    ''' </summary>
    Private Sub FilterDeviceTable(ByVal fsg As StringBuilder, ByVal iTab As Integer)

        ' Labels are indexed by property number minus 1. Property 1 is labelled Loc (Room), 2 is
        ' Loc2 (Floor), 3 is Type and 4 is Interface.
        Dim sFilterTable As String() = New String(3) {"Loc (Room)", "Loc2 (Floor)", "Type", "Interface"}
        Dim iFilterIDX As Integer 'Filter dictionary index
        Dim iHSPropIDX As Integer 'HS device property identifier

        fsg.Append("<p><table  align='center' frame='void'><tr>")

        Dim sFilterString As Text.StringBuilder = New System.Text.StringBuilder()

        sFilterString.Append("Filter by HS Device Categories")
        sFilterString.Append("<center><table><tr><td>")
        ' The button ids carry the tab number, so each tab's Clear and Rebuild presses can be told
        ' apart.
        sFilterString.Append(JuiButton(MyPageId & "ClearDeviceFilter" & iTab, "Clear Filters", "Press to clear all device pull-down filters", ""))
        sFilterString.Append("</td><td>")
        sFilterString.Append(JuiButton(MyPageId & "RebuildDeviceFilter" & iTab, "Rebuild Filters", "Press to reconstruct all device pull-down filters", ""))
        sFilterString.Append("</td></tr></table></center>")

        fsg.Append(hsCommon.FormatCell(sFilterString.ToString, "Class=""tableheader"" ", "4", "Center"))
        fsg.Append("</tr><tr>")


        Try
            ' Sets the display order of the pulldowns. The first cell is property 2, labelled Loc2
            ' (Floor), then property 1, Loc (Room), then Type and Interface.
            Dim iHSPropArray() As Integer = {2, 1, 3, 4} 'Location, Location2, type, interface
            For iFilterIDX = 1 To 4
                ' gDeviceFilter, DeviceFilterDictionary and sFilterTable are all indexed by
                ' property number minus 1, so the three arrays must stay aligned.
                iHSPropIDX = iHSPropArray(iFilterIDX - 1)
                ' A selection that is Nothing, or that is non-blank and no longer in its
                ' dictionary, is reset to blank, which is the All entry. A blank selection is
                ' never checked against the dictionary.
                If gDeviceFilter(iHSPropIDX - 1) Is Nothing OrElse (gDeviceFilter(iHSPropIDX - 1) <> "" AndAlso Not DeviceFilterDictionary(iHSPropIDX - 1).Contains(gDeviceFilter(iHSPropIDX - 1))) Then
                    gDeviceFilter(iHSPropIDX - 1) = "" 'default to All (blank) entry when dictionary is empty or when current selection is obsolete
                End If
                ' FilterPulldown receives the whole dictionary array plus the property number, and
                ' its control name is DevicexFilter with the tab number added.
                fsg.Append(hsCommon.FormatCell(sFilterTable(iHSPropIDX - 1) & "&nbsp;" & FilterPulldown(DeviceFilterDictionary, iHSPropIDX, gDeviceFilter(iHSPropIDX - 1), "DevicexFilter" & iTab.ToString, "Filter on HS Device Property " & sFilterTable(iHSPropIDX - 1)), "Class=""tableheader"" ", "1", "Left"))

            Next
        Catch
        End Try

        ' Only the tab that calls with iTab = 1 gets the device selector and both Show buttons.
        If iTab = 1 Then
            fsg.Append("</tr><tr>")
            fsg.Append("<p><table  align='center' frame='void'><tr>")

            sFilterString.Clear()
            sFilterString.Append("Filter by HS Device")
            sFilterString.Append("<center><table><tr><td>")
            ' sSelectedDeviceRef keeps the previously chosen device selected when the tab is
            ' rebuilt.
            sFilterString.Append(DeviceSelect("DeviceRefFilter", sSelectedDeviceRef))
            sFilterString.Append("</td></tr></table></center>")
            fsg.Append(hsCommon.FormatCell(sFilterString.ToString, "Class=""tableheader"" ", "1", "Center"))
            fsg.Append("</tr><tr><td>&nbsp;</td></td>")

            fsg.Append("<p><table  align='center' frame='void'><tr>")
            fsg.Append(hsCommon.FormatCell(JuiButton(MyPageId & "ShowDeviceHistory", "Show Selected SQLite Device History", "Press to show message history from SQLite based upon device and filters that have been setup", ""), "Class=""tableheader"" ", "1", "Center"))
            fsg.Append("</tr><tr><td>&nbsp;</td>")

            fsg.Append("</tr><tr>")
            fsg.Append("<p><table  align='center' frame='void'><tr>")
            fsg.Append(hsCommon.FormatCell(JuiButton(MyPageId & "ShowInfluxHistory", "Show Selected InfluxDB, MySQL or SQL Server Device History", "Press to show message history from external database based upon device and topic filters that have been setup", ""), "Class=""tableheader"" ", "1", "Center"))
            fsg.Append("</tr><tr><td>&nbsp;</td>")
            fsg.Append("</tr><tr>")
        End If

        ' Closes the table opened at the top of this method and starts a new row in the caller's
        ' table.
        fsg.Append("</table>")
        fsg.Append("</tr><tr>")

    End Sub

    ''' <summary>
    ''' Builds the SQL for MQTT_HISTORY from the date range and topic/payload filters and hands it
    ''' to Database.PopulateHistoryTable. The SELECT text is fixed in code, and only filter values,
    ''' validated dates and whitelisted sort names are put into it.
    ''' </summary>
    Private Sub BuildHistoryTable()

        Try
            Dim CRIT As Int32
            Dim sbCriteria As StringBuilder = New System.Text.StringBuilder

            sbCriteria.Append(" WHERE ")
            sbCriteria.Append("(")

            ' gHistoryDates holds start,end separated by a comma. A single value is copied into
            ' both slots, so it selects one day.
            Dim sTempDate = Split(gHistoryDates, ",")
            If sTempDate.Length = 1 Then
                ReDim Preserve sTempDate(1)
                sTempDate(1) = sTempDate(0)
            End If
            ' If there are more than two parts, or either part is not a date, the range falls back
            ' to gDaysOfHistory days before now through today. With 7 days retained, that covers
            ' the last seven days plus today.
            If (sTempDate.Length <> 2) OrElse (Not IsDate(sTempDate(0)) OrElse Not IsDate(sTempDate(1))) Then
                sTempDate(0) = DateAdd(DateInterval.Day, -gDaysOfHistory, Now).ToShortDateString
                sTempDate(1) = Now.ToString("yyyy-MM-dd")
            End If

            Dim startDate As Date = CDate(sTempDate(0))
            Dim endDate As Date = CDate(sTempDate(1))
            ' Reversed dates are swapped, so the user can enter the range in either order.
            If startDate > endDate Then
                Dim tempdate As Date = startDate
                startDate = endDate
                endDate = tempdate
            End If
            ' One day is added because the upper bound is strict (<). For a date-only end value,
            ' this keeps every record from that whole end day.
            endDate = DateAdd(DateInterval.Day, 1, endDate)
            sbCriteria.Append("(")
            ' The date range is always appended, so the WHERE group is never empty.
            sbCriteria.Append(Database.SQLiteDateWhereGE(startDate))
            sbCriteria.Append(" AND ")
            sbCriteria.Append(Database.SQLiteDateWhereLT(endDate))
            sbCriteria.Append(")")
            ' Filter 0 matches a topic that contains the text followed by a slash. Doubling single
            ' quotes keeps a value such as O'Neil inside the SQL string literal.
            If gFilter(0) <> "" Then
                sbCriteria.Append(" AND (Topic Like '%")
                sbCriteria.Append(Replace(gFilter(0), "'", "''"))
                sbCriteria.Append("/%')")
            End If
            ' Filters 1 to 5 each require the topic to contain a slash followed by the text. All
            ' non-blank filters are joined with AND.
            For CRIT = 1 To 5
                If gFilter(CRIT) <> "" Then
                    sbCriteria.Append(" AND (Topic Like '%/")
                    sbCriteria.Append(Replace(gFilter(CRIT), "'", "''"))
                    sbCriteria.Append("%')")
                End If
            Next

            ' Filters 6 to 11 each require the payload to contain the text followed directly by
            ' the literal ^2: marker.
            For CRIT = 6 To 11
                If gFilter(CRIT) <> "" Then
                    sbCriteria.Append(" AND (Payload Like '%")
                    sbCriteria.Append(Replace(gFilter(CRIT), "'", "''"))
                    sbCriteria.Append("^2:%')")
                End If
            Next

            Dim sbTotalPages As StringBuilder = New System.Text.StringBuilder
            sbTotalPages.Append("SELECT count(*) FROM ")
            sbTotalPages.Append("MQTT_HISTORY")
            ' The criteria are always longer than " WHERE (" because the date range was appended.
            ' This adds the WHERE clause and the closing parenthesis for the group opened at the
            ' start.
            If Not sbCriteria.Length = (" WHERE (").Length Then
                sbTotalPages.Append(sbCriteria.ToString)
                sbTotalPages.Append(")")
            End If

            ' The row query reuses exactly the same criteria as the count query, so the counted
            ' total and the returned rows match.
            Dim sb As StringBuilder = New System.Text.StringBuilder
            sb.Append("SELECT * FROM ")
            sb.Append("MQTT_HISTORY")
            If Not sbCriteria.Length = (" WHERE (").Length Then
                sb.Append(sbCriteria.ToString)
                sb.Append(")")
            End If
            sbCriteria = Nothing
            ' Any direction other than a case-insensitive DESC becomes ASC, so only these two
            ' keywords ever reach the SQL.
            Dim sSortDirection As String = If(String.Compare(Trim(sHistDirection), "DESC", True) = 0, "DESC", "ASC")
            sb.Append(" ORDER BY ")
            ' Only Topic, Payload, Publish or LastDate can be inserted as a sort column. For
            ' example, Payload with DESC gives ORDER BY Payload DESC,Sequence DESC, while any
            ' other value gives ORDER BY Sequence ASC.
            If Not (sHistSort <> "Topic" AndAlso sHistSort <> "Payload" AndAlso sHistSort <> "Publish") OrElse sHistSort = "LastDate" Then
                sb.Append(sHistSort)
                sb.Append(" ")
                sb.Append(sSortDirection)
                sb.Append(",")
            End If
            ' Sequence is always the final sort key, so rows with equal sort values come back in a
            ' stable order.
            sb.Append("Sequence")
            sb.Append(" ")
            sb.Append(sSortDirection)

            Dim sQueryString As String = sb.ToString
            Dim sCriteria As String = sbTotalPages.ToString
            sb = Nothing
            sbTotalPages = Nothing

            ' The row query, the count query and arrHistoryTable are passed together. The count
            ' text is passed through the sCriteria variable.
            Database.PopulateHistoryTable(sQueryString, sCriteria, arrHistoryTable)


        Catch ex As Exception
            ' Any failure while parsing dates or building the query is logged under this method's
            ' name, and no query is sent.
            hsCommon.hsWritelogEx(PLUGIN_NAME, "BuildHistoryTable", ex)
        End Try
    End Sub

End Class
