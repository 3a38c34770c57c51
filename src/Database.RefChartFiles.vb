' Turns stored history into HTML table rows or chart points, reading from InfluxDB (1 or 2), the
' local SQLite history store, MySQL or SQL Server. The global gExternalDatabase option chooses
' which query path and connection string are used. The Influx table builder first runs a count
' query to size its output array, then parses the raw response text by hand. The chart fillers
' each read LastDate/Value rows into a named series, store the value at the latest date in the
' shared LastValueDictionary, and return count, date range and min/max in a DataInfo.
Option Explicit On
Option Strict On
Option Compare Binary
Imports System.IO.Ports
Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Reflection
Imports System.Web.UI.DataVisualization.Charting
Imports System.Data.OleDb
Imports System.ServiceProcess 'need to add a project reference under .Net tab to System.ServiceProcess
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.IO.Compression

Partial Module Database

    ''' <summary>
    ''' Sizes arrHistoryTable from the count query before running sSQL, so a wrong count truncates
    ''' the table or overruns the array. Any exception is logged and leaves the rows filled so far,
    ''' with later elements Nothing.
    ''' </summary>
    Public Sub PopulateInfluxHistoryTable(sSQL As String, sSQLCount As String, ByRef arrHistoryTable() As String)
        'Retrieve history of historical plug-in data
        'Input:  sSQL= SQL query for reading history.  Should return a table with 4 columns
        '        0 = Reference column
        '        1 = Topic
        '        2 = Value
        '        3 = Unit
        ',        sSQLCount= SQL query for getting the number of rows from dataset returned by sSQL. Should return 1 row with 1 column "count"
        'Output: arrHistoryTable = string array containing one HTML formatted row of table per array element.

        Dim t As String
        Dim ccBG As String
        Dim bldr As New StringBuilder
        Dim sTxt As String
        Dim idx As Integer
        Dim rowCount As Integer
        Dim sValue As String
        Dim sWhere As String
        Dim sSQL2 As String
        ' Influx 2 responses are split on CRLF unless the text contains none, in which case LF is
        ' used. The chosen delimiter is reused later to walk the data response backwards.
        Dim delimeter As String = vbCrLf
        Dim L As Integer
        ' If either query is empty, the output becomes a one-element array holding Nothing and
        ' nothing is queried.
        If Not ((sSQLCount = "") OrElse (sSQL = "")) Then
            Dim sTmp As String
            Try
                If gExternalDatabase = ExternalDatabaseOption.InfluxDB2 Then
                    sValue = GetInflux2(sSQLCount)
                    idx = InStr(sValue, vbCrLf)
                    ' InStr returns 0 when no CRLF is present, which switches the delimiter to a
                    ' bare LF.
                    If idx = 0 Then delimeter = vbLf
                    rowCount = 0
                    Try
                        Dim arrCount As String() = Split(sValue, delimeter)
                        If arrCount(0) <> "" Then
                            For idx = 1 To arrCount.Length - 1
                                L = InStrRev(arrCount(idx), ",")
                                ' InStrRev returns a 1-based position, so Substring(L) starts just
                                ' after the comma. For ",,0,12", L is 4 and the text taken is
                                ' "12". Blank lines have no comma and are skipped.
                                If L > 0 Then rowCount += CInt(arrCount(idx).Substring(L))
                            Next
                        End If
                    Catch ex As Exception
                        ' A non-numeric tail makes CInt throw. The count gathered before the
                        ' failure is kept and the raw response is logged.
                        hsWritelog("branelorMQTT Debug", "Influx Count Query " & sSQLCount & " returns " & sValue & " using delimiter " & delimeter.ToString)
                    End Try
                Else
                    ' For InfluxDB 1 the JSON response ends with the count. It is the text between
                    ' the last comma and the first "]" after it.
                    sValue = GetInflux(sSQLCount)
                    'count is last value in array
                    L = InStrRev(sValue, ",")
                    If L > 0 Then
                        Dim i As Integer = InStr(L, sValue, "]")
                        ' The 0-based start L lands just after the 1-based comma position. For
                        ' example, with the comma at 10, "42" at 11–12 and "]" at 13, i is 13 and
                        ' Substring(10, 2) gives "42".
                        sValue = sValue.Substring(L, i - L - 1)
                        If IsNumeric(sValue) Then
                            rowCount = CInt(sValue)
                        Else
                            rowCount = 0
                        End If
                    Else
                        rowCount = 0
                    End If
                End If
                ' A zero count, including an unparsable one, yields a single Nothing element and
                ' skips the data query entirely.
                If rowCount = 0 Then
                    ReDim arrHistoryTable(0)
                    Exit Sub
                End If
                ReDim arrHistoryTable(rowCount - 1)
                Dim iStart As Integer
                Dim j As Integer = delimeter.Length
                If gExternalDatabase = ExternalDatabaseOption.InfluxDB2 Then
                    sTmp = GetInflux2(sSQL)
                    ' The scan starts two delimiter lengths before the end, skipping the trailing
                    ' line break pair, so iStart sits on the last character of the final data
                    ' line.
                    iStart = sTmp.Length - j - j
                    Dim iEnd As Integer
                    rowCount = 0
                    ' Lines are read from the end of the response towards the start. The last line
                    ' becomes row 0. The loop stops once the scan position is 20 or less or no
                    ' earlier delimiter exists.
                    While iStart > 20
                        ' Finds the 1-based start of the delimiter that precedes the current line.
                        iEnd = InStrRev(sTmp, delimeter, iStart)
                        If iEnd = 0 Then Exit While
                        ' With CRLF, 0-based start iEnd+1 is the first character after the
                        ' delimiter, and the length runs through iStart. For "…\r\nxy" with
                        ' iEnd=L-7 and iStart=L-4, this takes "xy".
                        Dim arr = sTmp.Substring(iEnd + j - 1, iStart - iEnd - j + 1).Split(CType(",", Char()))
                        With bldr
                            'Start row
                            .Append("<tr>")
                            ' The style alternates between arrNonPluginStyle(0) and (1) for
                            ' striped rows.
                            t = arrNonPluginStyle(rowCount Mod 2)
                            .Append(FormatCell(rowCount.ToString, t, "1", "Center"))
                            ' Cells are the row index, then comma fields 3, 5 and 4 in that order.
                            .Append(FormatCell(arr(3), t, "1", "Left"))
                            .Append(FormatCell(arr(5), t, "1", "Left"))
                            .Append(FormatCell(arr(4), t, "1", "Left"))

                            .Append("</tr>")
                            ' Each element holds exactly one "<tr>…</tr>" string, so the builder
                            ' is cleared after every row.
                            arrHistoryTable(rowCount) = .ToString
                            .Clear()
                        End With
                        rowCount += 1
                        ' Moves to the last character of the previous line, just before the
                        ' delimiter found.
                        iStart = iEnd - 1
                    End While
                Else
                    sTmp = GetInflux(sSQL)
                    ' Data rows follow this JSON marker, one "[...]" array per row.
                    Dim iStartFS As String = """values"":[["
                    iStart = InStr(sTmp, iStartFS)
                    Dim iEnd As Integer
                    Dim iRow As Integer = 0
                    If iStart > 0 Then
                        ' The 1-based position of the marker's final "[" equals the 0-based index
                        ' of the first character after it. The Substring below relies on that
                        ' offset. For example, a marker found at 5 gives iStart 15.
                        iStart = iStart + iStartFS.Length - 1
                        ' Rows beyond the counted rowCount are ignored, so the array cannot be
                        ' overrun here.
                        While iStart > 0 AndAlso iRow < rowCount
                            iEnd = InStr(iStart + 1, sTmp, "]")
                            ' Takes the text between the opening "[" and the next "]", then splits
                            ' it on commas.
                            Dim arr = sTmp.Substring(iStart, iEnd - iStart - 1).Split(CType(",", Char()))
                            ' As with the marker, the 1-based position of the next "[" is the
                            ' 0-based start of that row's contents. If no "[" remains, iStart
                            ' becomes 0 and the loop ends.
                            iStart = InStr(iEnd + 1, sTmp, "[")
                            ' Rows with fewer than three fields are skipped without advancing
                            ' iRow, so numbering stays contiguous.
                            If arr.Length >= 3 Then
                                With bldr
                                    'Start row
                                    .Append("<tr>")
                                    t = arrNonPluginStyle(iRow Mod 2)
                                    .Append(FormatCell(iRow.ToString, t, "1", "Center"))
                                    ' Fields 1 and 0 lose their first and last character, which
                                    ' removes the surrounding quotes. Field 2 is shown unchanged.
                                    .Append(FormatCell(arr(1).Substring(1, arr(1).Length - 2), t, "1", "Left"))
                                    .Append(FormatCell(arr(0).Substring(1, arr(0).Length - 2), t, "1", "Left"))
                                    .Append(FormatCell(arr(2), t, "1", "Left"))

                                    .Append("</tr>")
                                    arrHistoryTable(iRow) = .ToString
                                    .Clear()
                                End With
                                iRow += 1
                            End If
                        End While
                    End If
                End If
                bldr = Nothing
            Catch Ex As Exception
                hsWritelogEx("branelorMQTT Debug", "PopulateInfluxHistoryTable " & sSQL, Ex)
            End Try
        Else
            ReDim arrHistoryTable(0)
        End If
    End Sub
    ''' <summary>
    ''' Sets DBProvider, Pound and Quote for the current gExternalDatabase. Options not listed leave
    ''' all three as they were.
    ''' </summary>
    Public Sub SetConnectionString()
        'This subroutine builds the peroper database connection strings based on the type of database referenced (Influx or MySQL)
        If gExternalDatabase = ExternalDatabaseOption.InfluxDB Then
            ' Both Influx options use the SQLite provider, because chart and history reads for
            ' them go through the local SQLite store.
            DBProvider = DBProviderSQLite
            Pound = "'"
            Quote = "'"
        ElseIf gExternalDatabase = ExternalDatabaseOption.InfluxDB2 Then
            DBProvider = DBProviderSQLite
            Pound = "'"
            Quote = "'"
        ElseIf gExternalDatabase = ExternalDatabaseOption.MySQL Then
            Pound = "'"
            Quote = "'"
            ' MySQL falls back to localhost when no address is configured. The Influx org and
            ' token settings are reused as user name and password. The string ends at "DATABASE="
            ' so a database name can be appended.
            Dim sIP As String = If(gInfluxIP = "", "localhost", gInfluxIP)
            DBProvider = "SERVER=" & sIP & ";UID=" & gInfluxOrg & ";PASSWORD=" & gInfluxToken & ";DATABASE="
        ElseIf gExternalDatabase = ExternalDatabaseOption.SQLServer Then
            ' An empty org value selects Windows integrated security; otherwise SQL Server login
            ' credentials are embedded. Both strings end at "Initial Catalog=".
            If gInfluxOrg = "" Then
                DBProvider = "Integrated Security=SSPI; Data Source =" & gInfluxIP & "; Initial Catalog="
            Else
                DBProvider = "User Id=" & gInfluxOrg & ";Password=" & gInfluxToken & "; Data Source =" & gInfluxIP & "; Initial Catalog="
            End If
            Pound = "'"
            Quote = "'"
        End If
    End Sub
    'Delete data that is older than dDate
    Public Sub PruneRef(ByVal dDate As DateTime)

        ' The date condition comes from SQLiteDateWhereLT, so the SQL text matches the SQLite
        ' history store used by HistoryExecuteCommand.
        HistoryExecuteCommand("DELETE FROM tblRef WHERE " & SQLiteDateWhereLT(dDate))

    End Sub

    ''' <summary>
    ''' Same pruning as PruneRef, applied to the MQTT_HISTORY table.
    ''' </summary>
    Public Sub PruneHistory(ByVal dDate As DateTime)
        HistoryExecuteCommand("DELETE FROM MQTT_HISTORY WHERE " & SQLiteDateWhereLT(dDate))
    End Sub
    ''' <summary>
    ''' Reads LastDate/Value rows from the SQLite history store into the series named sLine. Rows
    ''' whose date or value does not parse are skipped and not counted.
    ''' </summary>
    Public Function PopulateRefChartFile(sSQL As String, ByVal oChart As Chart, ByVal sLine As String, Optional bBubble As Boolean = False) As DataInfo
        Dim bDataPresent As Boolean
        Dim oUTF8 As New UTF8Encoding(False)
        Dim lCount As Integer = 0
        Dim oData As DataInfo
        Dim sDate As String = Now.ToString
        Dim oLabels As Dictionary(Of String, Integer) = Nothing
        Dim maxValue As Double = Double.MinValue
        Dim minValue As Double = Double.MaxValue
        Dim lastValue As Double = 0.0
        Dim firstFlag As Boolean = True
        ' Both date trackers start at fixed tick values, with lastDate earlier than firstDate.
        ' With no rows they are returned unchanged, along with MaxValue of Double.MinValue and
        ' MinValue of Double.MaxValue, so callers must check Count.
        Dim lastDate As New Date(630822816000000000L)
        Dim firstDate As New Date(662380416000000000L)
        Dim sVal As String
        ' Creates the series only if absent. Otherwise new points are appended to what the series
        ' already holds.
        If oChart.Series.IsUniqueName(sLine) Then
            oChart.Series.Add(sLine)
        End If
        Dim series As Series = oChart.Series(sLine)
        Try
            ' Called before the SQLite history connection is opened.
            BackupUnderway()
            Using cn As New Mono.Data.Sqlite.SqliteConnection
                Using cm As New Mono.Data.Sqlite.SqliteCommand(sSQL, cn)
                    cn.ConnectionString = sConnectionStringHistory
                    cn.Open()
                    Using reader As Mono.Data.Sqlite.SqliteDataReader = cm.ExecuteReader()
                        While reader.Read
                            ' The query must return columns named LastDate and Value.
                            sDate = CStr(reader("LastDate"))
                            If IsDate(sDate) Then
                                Dim dDate As Date = CDate(sDate)
                                sVal = CStr(reader("Value"))
                                If IsNumeric(sVal) Then
                                    Dim thisValue As Double = CDbl(sVal)
                                    ' In bubble mode the point gets a bubble size of 1.0 instead
                                    ' of a date-based X.
                                    If bBubble Then
                                        Dim XVal As Double = CDbl(sVal)
                                        sVal = CStr(reader("Value"))
                                        If IsNumeric(sVal) Then
                                            Dim YVal As Double = CDbl(sVal)
                                            series.Points.AddXY(XVal, YVal, 1.0)
                                        End If
                                    Else
                                        ' X is the date as an OLE Automation double, so the chart
                                        ' axis can treat it as a date.
                                        series.Points.AddXY(dDate.ToOADate(), thisValue)
                                    End If
                                    If dDate < firstDate Then firstDate = dDate
                                    ' The comparison is strict, so among rows sharing the latest
                                    ' date the first one read supplies lastValue. For example,
                                    ' (t1,5), (t2,9), (t2,7) gives lastValue 9, min 5, max 9 and
                                    ' count 3.
                                    If dDate > lastDate Then
                                        lastDate = dDate
                                        lastValue = thisValue
                                    End If
                                    If thisValue < minValue Then minValue = thisValue
                                    If thisValue > maxValue Then maxValue = thisValue
                                    lCount += 1
                                End If
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PopulateRefChartFile " & sSQL & ",File=" & sLine, ex)
        End Try
        series = Nothing
        If lCount > 0 Then
            ' The entry is removed first so Add cannot fail on a duplicate key. It is written only
            ' when at least one point was read, so an empty query keeps the previous last value.
            If LastValueDictionary.ContainsKey(sLine) Then LastValueDictionary.Remove(sLine)
            LastValueDictionary.Add(sLine, lastValue)
        End If
        ' Also reached after a logged exception, returning totals for the rows read before the
        ' failure.
        oData.Count = lCount
        oData.LastDate = lastDate
        oData.FirstDate = firstDate
        oData.VSP = Nothing
        oData.Topic = ""
        oData.MaxValue = maxValue
        oData.MinValue = minValue
        Return oData
    End Function
    ''' <summary>
    ''' Same logic as PopulateRefChartFile, but reads through MySQL using sConnectionStringMySQL.
    ''' </summary>
    Public Function PopulateMySQLRefChartFile(sSQL As String, ByVal oChart As Chart, ByVal sLine As String, Optional bBubble As Boolean = False) As DataInfo
        Dim bDataPresent As Boolean
        Dim oUTF8 As New UTF8Encoding(False)
        Dim lCount As Integer = 0
        Dim oData As DataInfo
        Dim sDate As String = Now.ToString
        Dim oLabels As Dictionary(Of String, Integer) = Nothing
        Dim maxValue As Double = Double.MinValue
        Dim minValue As Double = Double.MaxValue
        Dim lastValue As Double = 0.0
        Dim firstFlag As Boolean = True
        Dim sVal As String
        ' Column names are looked up in lower case here.
        Dim sValue As String = "Value".ToLower
        Dim sLastDate As String = "LastDate".ToLower
        Dim lastDate As New Date(630822816000000000L)
        Dim firstDate As New Date(662380416000000000L)
        If oChart.Series.IsUniqueName(sLine) Then
            oChart.Series.Add(sLine)
        End If
        Dim series As Series = oChart.Series(sLine)
        Try
            Using cn As New MySql.Data.MySqlClient.MySqlConnection
                Using cm As New MySql.Data.MySqlClient.MySqlCommand(sSQL, cn)
                    cn.ConnectionString = sConnectionStringMySQL
                    cn.Open()
                    Using reader As MySql.Data.MySqlClient.MySqlDataReader = cm.ExecuteReader()
                        While reader.Read
                            sDate = CStr(reader(sLastDate))
                            If IsDate(sDate) Then
                                Dim dDate As Date = CDate(sDate)
                                sVal = CStr(reader(sValue))
                                If IsNumeric(sVal) Then
                                    Dim thisValue As Double = CDbl(sVal)
                                    If bBubble Then
                                        Dim XVal As Double = CDbl(sVal)
                                        sVal = CStr(reader(sValue))
                                        If IsNumeric(sVal) Then
                                            Dim YVal As Double = CDbl(sVal)
                                            series.Points.AddXY(XVal, YVal, 1.0)
                                        End If
                                    Else
                                        series.Points.AddXY(dDate.ToOADate(), thisValue)
                                    End If
                                    If dDate < firstDate Then firstDate = dDate
                                    If dDate > lastDate Then
                                        lastDate = dDate
                                        lastValue = thisValue
                                    End If
                                    If thisValue < minValue Then minValue = thisValue
                                    If thisValue > maxValue Then maxValue = thisValue
                                    lCount += 1
                                End If
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PopulateMySQLRefChartFile " & sSQL & ",File=" & sLine, ex)
        End Try

        series = Nothing
        If lCount > 0 Then
            If LastValueDictionary.ContainsKey(sLine) Then LastValueDictionary.Remove(sLine)
            LastValueDictionary.Add(sLine, lastValue)
        End If
        oData.Count = lCount
        oData.LastDate = lastDate
        oData.FirstDate = firstDate
        oData.VSP = Nothing
        oData.Topic = ""
        oData.MaxValue = maxValue
        oData.MinValue = minValue
        Return oData
    End Function
    ''' <summary>
    ''' Same logic as PopulateRefChartFile, but reads through SQL Server using
    ''' sConnectionStringSQLServer.
    ''' </summary>
    Public Function PopulateSQLServerRefChartFile(sSQL As String, ByVal oChart As Chart, ByVal sLine As String, Optional bBubble As Boolean = False) As DataInfo
        Dim bDataPresent As Boolean
        Dim oUTF8 As New UTF8Encoding(False)
        Dim lCount As Integer = 0
        Dim oData As DataInfo
        Dim sDate As String = Now.ToString
        Dim oLabels As Dictionary(Of String, Integer) = Nothing
        Dim maxValue As Double = Double.MinValue
        Dim minValue As Double = Double.MaxValue
        Dim lastValue As Double = 0.0
        Dim firstFlag As Boolean = True
        Dim sVal As String
        ' Column names are used with their original casing.
        Dim sValue As String = "Value"
        Dim sLastDate As String = "LastDate"
        Dim lastDate As New Date(630822816000000000L)
        Dim firstDate As New Date(662380416000000000L)
        If oChart.Series.IsUniqueName(sLine) Then
            oChart.Series.Add(sLine)
        End If
        Dim series As Series = oChart.Series(sLine)
        Try
            Using cn As New SqlClient.SqlConnection
                Using cm As New SqlClient.SqlCommand(sSQL, cn)
                    cn.ConnectionString = sConnectionStringSQLServer
                    cn.Open()
                    Using reader As SqlClient.SqlDataReader = cm.ExecuteReader()
                        While reader.Read
                            sDate = CStr(reader(sLastDate))
                            If IsDate(sDate) Then
                                Dim dDate As Date = CDate(sDate)
                                sVal = CStr(reader(sValue))
                                If IsNumeric(sVal) Then
                                    Dim thisValue As Double = CDbl(sVal)
                                    If bBubble Then
                                        Dim XVal As Double = CDbl(sVal)
                                        sVal = CStr(reader(sValue))
                                        If IsNumeric(sVal) Then
                                            Dim YVal As Double = CDbl(sVal)
                                            series.Points.AddXY(XVal, YVal, 1.0)
                                        End If
                                    Else
                                        series.Points.AddXY(dDate.ToOADate(), thisValue)
                                    End If
                                    If dDate < firstDate Then firstDate = dDate
                                    If dDate > lastDate Then
                                        lastDate = dDate
                                        lastValue = thisValue
                                    End If
                                    If thisValue < minValue Then minValue = thisValue
                                    If thisValue > maxValue Then maxValue = thisValue
                                    lCount += 1
                                End If
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PopulateSQLServerRefChartFile " & sSQL & ",File=" & sLine, ex)
        End Try

        series = Nothing
        If lCount > 0 Then
            If LastValueDictionary.ContainsKey(sLine) Then LastValueDictionary.Remove(sLine)
            LastValueDictionary.Add(sLine, lastValue)
        End If
        oData.Count = lCount
        oData.LastDate = lastDate
        oData.FirstDate = firstDate
        oData.VSP = Nothing
        oData.Topic = ""
        oData.MaxValue = maxValue
        oData.MinValue = minValue
        Return oData
    End Function
    ''' <summary>
    ''' Plots one bubble per record whose first column contains a positive BeaconX number followed
    ''' by a parsable Y value.
    ''' </summary>
    Public Sub PopulateBeaconFile(sSQL As String, ByVal oChart As Chart)
        Dim sData As String
        Dim seriesNo As Integer = 1
        ' The "Beacon" series is looked up, not created, so it must already exist on the chart.
        Dim series As Series = oChart.Series("Beacon")
        Try
            BackupUnderway()
            Using cn As New Mono.Data.Sqlite.SqliteConnection
                Using cm As New Mono.Data.Sqlite.SqliteCommand(sSQL, cn)
                    cn.ConnectionString = sConnectionStringHistory
                    cn.Open()
                    Using reader As Mono.Data.Sqlite.SqliteDataReader = cm.ExecuteReader()
                        While reader.Read
                            sData = CStr(reader(0))
                            Dim idx As Integer = InStr(sData, "BeaconX")
                            If idx > 0 Then
                                ' InStr gives the 1-based start p of "BeaconX". The X text then
                                ' begins at 0-based index p+9 and runs to just before the next
                                ' comma.
                                idx += 9
                                Dim j As Integer = InStr(idx, sData, ",")
                                If j > 0 Then
                                    Dim sX As String = sData.Substring(idx, j - idx - 1)
                                    If IsNumeric(sX) Then
                                        Dim XVal As Double = CDbl(sX)
                                        ' Records with X of zero or less are skipped and do not
                                        ' consume a bubble number.
                                        If XVal > 0 Then
                                            ' Y is the text between the first colon after X's
                                            ' comma and the next comma.
                                            idx = InStr(j + 1, sData, ":")
                                            If idx > 0 Then
                                                idx += 1
                                                j = InStr(idx, sData, ",")
                                                If j > 0 Then
                                                    ' idx has already moved one past the colon, so the
                                                    ' 0-based start idx-1 is the first character after
                                                    ' the colon.
                                                    Dim sY As String = sData.Substring(idx - 1, j - idx)
                                                    If IsNumeric(sY) Then
                                                        ' The bubble size is a running counter, so plotted
                                                        ' points get sizes 1, 2, 3… in read order.
                                                        idx = series.Points.AddXY(XVal, CDbl(sY), CDbl(seriesNo))
                                                        seriesNo += 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' On failure the points added so far remain on the series.
            hsWritelogEx(PLUGIN_NAME, "PopulateBeaconFile ", ex)
        End Try
        series = Nothing
    End Sub
End Module
