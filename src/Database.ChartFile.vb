' Builds chart series from stored MQTT history, and supplies date filters and a one-time data
' repair for the same stores. PopulateChartFile counts the rows and reads a thinned subset. It
' pulls one value per row from the payload with a regex built from the topic, turns text values
' into small integer codes, and reports range and latest value to the caller. The WHERE helpers
' build date clauses for SQLite, MySQL, SQL Server or an Influx-style store, chosen by
' gExternalDatabase. FixYoLink renames and merges YoLink rows in MQTT_MESSAGE, then writes an INI
' flag.
Imports Newtonsoft.Json.Linq
Imports MQTTnet
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Web.UI.DataVisualization.Charting
Imports System.IO


Imports Mono.Data.Sqlite
Imports System.Web

Partial Module Database

#Region "File History"
    ''' <summary>
    ''' Adds a series named sLine to oChart from the rows of sSQL, which must supply a LastDate
    ''' column and the payload in column 1; sSQLCount must return the row count. Returns a DataInfo
    ''' with point count, first and last dates, min and max, the topic, and the string-to-code map
    ''' when the series holds text values. Failures while reading are logged, and the points added
    ''' before the failure are still counted and returned.
    ''' </summary>
    Public Function PopulateChartFile(ByVal sSQL As String, ByVal oChart As Chart, ByVal sLine As String, ByVal sTopic As String, ByVal sSQLCount As String) As DataInfo
        ' A colon in the topic means the value sits inside a JSON payload, under the keys that
        ' follow the device part.
        Dim IsJSON As Boolean = (InStr(sTopic, ":") > 0)

        Dim sResult As String
        Dim sValue As String
        Dim UTF8NoBom As UTF8Encoding = New UTF8Encoding(False)
        Dim iCount As Integer = 0
        Dim di As DataInfo

        Dim bGetLastValue As Boolean = True
        Dim sLastDate As String = Now.ToString
        Dim VGP As Dictionary(Of String, VGPItem) = Nothing
        Dim MaxValue As Double = Double.MinValue
        Dim MinValue As Double = Double.MaxValue
        Dim LastValue As Double = 0.0
        Dim bIsNumber As Boolean = True

        Dim SQLiteSplit() As String = Nothing
        Dim sExpression As String = ""
        Dim bIsJSONFormat As Boolean = False
        Dim bNeedsRegEx As Boolean = False
        Dim oReport As MqttReport = New MqttReport
        Dim bElevateKeys As Boolean
        Dim dValue As Double
        ' Sentinel dates: any kept row with a valid date lowers FirstValueDate below 2100, and any
        ' plotted row raises LastValueDate above 2000.
        Dim LastValueDate As Date = New Date(2000, 1, 1)
        Dim FirstValueDate As Date = New DateTime(2100, 1, 1)

        Dim sSource As String = ""
        Dim sSourceValue As String = ""
        Dim sValue2 As String = ""
        Dim sValue3 As String = ""
        Dim ChartEvery As Integer
        Dim ChartEveryIndex As Integer
        Dim Total As Integer

        ' Settings come from the topic's own report: the string map, the transform expression and
        ' the value regex. Number, NumberChange and Slider types count as JSON-format, which
        ' enables the expression and changes how elevated keys are quoted.
        If MQTTReceiveDictionary.TryGetValue(sTopic, oReport) Then
            With oReport
                VGP = .GetVGP
                sExpression = .Transform.Expression
                SQLiteSplit = .Regex
                bIsJSONFormat = (.StatusType = StatusTypes.Number OrElse .StatusType = StatusTypes.NumberChange) OrElse .StatusType = StatusTypes.Slider
                bNeedsRegEx = (SQLiteSplit(0) <> "")
            End With
        Else
            ' Without a report, text values start from an empty map and get codes 0, 1, 2 in order
            ' of first appearance.
            VGP = New Dictionary(Of String, VGPItem)
        End If
        '
        ' Make SURE we divide the total number of records in the file by the number of 
        '  records we want to chart else huge CPU and memory is used.
        '
        Total = HistoryExecuteScalar(sSQLCount)
        ' Keeps roughly 1200 points. With 5000 rows, 5000/1200 rounds to 4, so every fourth row is
        ' plotted. Under 600 rows the quotient rounds to 0 and is raised to 1, so every row is
        ' kept.
        ChartEvery = CInt(Total / 1200)
        If ChartEvery < 1 Then ChartEvery = 1
        ' Starting at -1 makes the first row read land on index 0, so it is never skipped by the
        ' thinning.
        ChartEveryIndex = -1

        ' The first segment is the device topic, whose report decides whether keys are elevated;
        ' it is not placed in the pattern.
        Dim SQLiteFirst() As String = Split(sTopic, ":")

        Dim PLDeviceFirst As String = SQLiteFirst(0)
        If MQTTReceiveDictionary.TryGetValue(PLDeviceFirst, oReport) Then
            bElevateKeys = (oReport.ElevateKeys <> "")
        Else
            bElevateKeys = False
        End If

        Dim sb As New StringBuilder
        sb.Append(".+?")
        Dim Count As Integer = SQLiteFirst.Length
        ' Each later segment adds its key, optional quotes and a colon, with lazy gaps between
        ' keys. For "dev:temp" the pattern is .+?temp"*?:(.*?)(,|}).*? and group 1 captures the
        ' text up to the next comma or closing brace.
        For i As Integer = 2 To Count
            If bElevateKeys Then
                ' An elevated segment "a-b" becomes a":b" for JSON-format status types, or a":"b"
                ' otherwise. It then matches a key/value pair ending in a comma instead of a key
                ' followed by a colon.
                Dim SplitUnits As String() = SQLiteFirst(i - 1).Split("-"c)
                If SplitUnits.Length > 1 Then
                    If bIsJSONFormat Then
                        SQLiteFirst(i - 1) = SplitUnits(0) & Chr(34) & ":" & SplitUnits(1) & Chr(34)
                    Else
                        SQLiteFirst(i - 1) = SplitUnits(0) & Chr(34) & ":" & Chr(34) & SplitUnits(1) & Chr(34)
                    End If
                    sb.Append(SQLiteFirst(i - 1) & "*?,")
                Else
                    sb.Append(SQLiteFirst(i - 1) & Chr(34) & "*?:")
                End If
            Else
                sb.Append(SQLiteFirst(i - 1) & Chr(34) & "*?:")
            End If
            If i < SQLiteFirst.Length Then
                sb.Append(".+?")
            End If
        Next
        ' Lazy matching stops group 1 at the first comma or closing brace, so a value that itself
        ' contains a comma is cut there.
        sb.Append("(.*?)(,|}).*?")
        Dim RegexString As String = sb.ToString
        sb = Nothing
        Dim oRegex As New Regex(RegexString)

        Dim mySeries As Series = oChart.Series.Add(sLine)

        '
        ' Now add any updates that came in during the backup to 
        '
        BackupUnderway()

        Try
            Using sqlConnection1 As New SqliteConnection
                Using cmd As New SqliteCommand(sSQL, sqlConnection1)
                    sqlConnection1.ConnectionString = sConnectionStringHistory
                    sqlConnection1.Open()
                    Using reader As SqliteDataReader = cmd.ExecuteReader()
                        Dim d As Date
                        Do While reader.Read()
                            ChartEveryIndex += 1
                            ' The counter cycles from 0 to ChartEvery-1 and only rows landing on 0
                            ' are used; rows are skipped before their date is checked.
                            ChartEveryIndex = ChartEveryIndex Mod ChartEvery
                            If ChartEveryIndex <> 0 Then Continue Do

                            sLastDate = reader.Item("LastDate")

                            ' Rows whose LastDate is not a date are dropped without touching any
                            ' totals.
                            If IsDate(sLastDate) Then
                                d = CDate(sLastDate)
                                ' FirstValueDate is lowered by every dated row kept by the
                                ' thinning, even when no value is then extracted.
                                If d < FirstValueDate Then FirstValueDate = d
                                sResult = reader.Item(1)
                                If sResult <> "" Then
                                    ' Stored payloads encode single quotes as ^1 and double quotes
                                    ' as ^2; they are restored before matching.
                                    sResult = Replace(Replace(sResult, "^1", "'"), "^2", Chr(34))
                                End If

                                If IsJSON Then
                                    ' Only the first match in a row is used; the Exit For below
                                    ' leaves after one point.
                                    For Each Match As Match In oRegex.Matches(sResult)
                                        sValue = Match.Groups(1).Value()
                                        sSource = sValue
                                        If bNeedsRegEx Then
                                            sValue = ApplyRegEx(SQLiteSplit, sValue)
                                        End If
                                        sSourceValue = sValue

                                        ' Text values are unquoted and mapped to a numeric code. A
                                        ' known key reuses its HSValue; a new key gets the current
                                        ' map size. For example, with "on" already at 0, "off"
                                        ' becomes 1.
                                        If Not IsNumeric(sValue) Then
                                            bIsNumber = False
                                            sValue = Replace(sValue, Chr(34), "")

                                            Dim VGPItem As VGPItem = Nothing
                                            If VGP.TryGetValue(sValue, VGPItem) Then
                                                sValue = VGPItem.HSValue.ToString
                                            Else
                                                Dim sKey As String = sValue
                                                sValue = VGP.Count.ToString
                                                VGPItem.MQTTKey = sKey
                                                VGPItem.HSValue = VGP.Count
                                                VGPItem.HSStatus = ""

                                                VGP.Add(sKey, VGPItem)
                                            End If
                                            dValue = CDbl(sValue)
                                        Else
                                            sValue2 = sExpression
                                            ' The expression applies only to JSON-format types.
                                            ' The expression is upper-cased and the value put in
                                            ' place of $$PAYLOAD:, so "$$payload: * 2" with value
                                            ' 21 becomes "21 * 2" before ApplyExpression.
                                            If bIsJSONFormat AndAlso sExpression <> "" Then
                                                Dim sScript As String = Replace(sExpression.ToUpper, "$$PAYLOAD:", sValue)
                                                sValue3 = CStr(ApplyExpression(sScript))
                                                dValue = CDbl(sValue3)
                                            Else
                                                dValue = CDbl(sValue)
                                            End If
                                        End If
                                        ' X is the OLE Automation date of the row, so the point
                                        ' sits on the chart's date axis.
                                        mySeries.Points.AddXY(CDate(sLastDate).ToOADate, dValue)
                                        iCount += 1

                                        ' LastValue follows the latest date rather than read
                                        ' order, so it is right even when sSQL does not sort by
                                        ' date.
                                        If d > LastValueDate Then
                                            LastValueDate = d
                                            LastValue = dValue
                                        End If
                                        If dValue < MinValue Then MinValue = dValue
                                        If dValue > MaxValue Then MaxValue = dValue
                                        Exit For
                                    Next
                                Else
                                    ' Without a colon in the topic, the whole payload after the
                                    ' optional regex is the value; the steps then mirror the JSON
                                    ' branch.
                                    sValue = sResult
                                    If bNeedsRegEx Then
                                        sValue = ApplyRegEx(SQLiteSplit, sValue)
                                    End If
                                    sSourceValue = sValue

                                    If Not IsNumeric(sValue) Then
                                        bIsNumber = False
                                        sValue = Replace(sValue, Chr(34), "")
                                        ' it is a String
                                        Dim VGPItem As VGPItem = Nothing
                                        If VGP.TryGetValue(sValue, VGPItem) Then
                                            sValue = VGPItem.HSValue.ToString
                                        Else
                                            Dim sKey As String = sValue
                                            sValue = VGP.Count.ToString
                                            VGPItem = Nothing
                                            VGPItem.MQTTKey = sKey
                                            VGPItem.HSValue = VGP.Count
                                            VGPItem.HSStatus = ""

                                            VGP.Add(sKey, VGPItem)
                                        End If
                                        dValue = CDbl(sValue)
                                    Else
                                        sValue2 = sExpression
                                        If bIsJSONFormat AndAlso sExpression <> "" Then
                                            Dim sScript As String = Replace(sExpression.ToUpper, "$$PAYLOAD:", sValue)
                                            sValue3 = CStr(ApplyExpression(sScript))
                                            dValue = CDbl(sValue3)
                                        Else
                                            dValue = CDbl(sValue)
                                        End If
                                    End If
                                    mySeries.Points.AddXY(CDate(sLastDate).ToOADate, dValue)
                                    iCount += 1

                                    If d > LastValueDate Then
                                        LastValueDate = d
                                        LastValue = dValue
                                    End If
                                    If dValue < MinValue Then MinValue = dValue
                                    If dValue > MaxValue Then MaxValue = dValue
                                End If
                            End If
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PopulateChartFile " & sSQL & ",File=" & sLine, ex)
        End Try
        mySeries = Nothing
        If iCount > 0 Then
            ' The latest value is cached per series name, replacing any older entry; a read with
            ' no points leaves the cache untouched.
            If LastValueDictionary.ContainsKey(sLine) Then
                LastValueDictionary.Remove(sLine)
            End If
            LastValueDictionary.Add(sLine, LastValue)
        End If
        ' The map is returned only when at least one value was text, so callers can tell a numeric
        ' series by a Nothing VSP.
        If bIsNumber OrElse VGP.Count = 0 Then VGP = Nothing

        di.Count = iCount
        di.LastDate = LastValueDate
        di.FirstDate = FirstValueDate
        di.VSP = VGP
        ' With no points, MinValue and MaxValue keep their starting values Double.MaxValue and
        ' Double.MinValue.
        di.MaxValue = MaxValue
        di.MinValue = MinValue
        di.Topic = sTopic

        Return di
    End Function
#End Region

    ''' <summary>
    ''' Writes value as UTF-8 bytes without a byte order mark at the stream's current position,
    ''' without flushing.
    ''' </summary>
    Private Sub AddText(ByVal fs As FileStream, ByVal value As String)
        Dim UTF8NoBom As UTF8Encoding = New UTF8Encoding(False)
        Dim info As Byte() = UTF8NoBom.GetBytes(value)
        fs.Write(info, 0, info.Length)
    End Sub

    ''' <summary>
    ''' Builds a start-inclusive date filter for the configured external store. MySQL gets the
    ''' lowercase column lastdate, SQL Server gets LastDate, and any other option gets an Influx
    ''' time condition.
    ''' </summary>
    Public Function InfluxDateWhereGE(ByVal dStart As Date) As String
        If gExternalDatabase = ExternalDatabaseOption.MySQL Then
            Return "(" & "LastDate".ToLower & " >= " & SQLDate(dStart) & ")"
        ElseIf gExternalDatabase = ExternalDatabaseOption.SQLServer Then
            Return "(LastDate >= " & SQLDate(dStart) & ")"
        Else
            ' The "u" format gives date, space, time and a trailing Z; replacing the space with T
            ' yields an ISO 8601 timestamp. The date is formatted as given and not converted to
            ' UTC.
            Return "(time >= '" & Replace(dStart.ToString("u"), " ", "T") & "')"
        End If
    End Function
    ''' <summary>
    ''' End-exclusive twin of InfluxDateWhereGE, so GE and LT on shared bounds split ranges without
    ''' overlap.
    ''' </summary>
    Public Function InfluxDateWhereLT(ByVal dStart As Date) As String
        If gExternalDatabase = ExternalDatabaseOption.MySQL Then
            Return "(" & "LastDate".ToLower & " < " & SQLDate(dStart) & ")"
        ElseIf gExternalDatabase = ExternalDatabaseOption.SQLServer Then
            Return "(LastDate < " & SQLDate(dStart) & ")"
        Else
            Return "(time < '" & Replace(dStart.ToString("u"), " ", "T") & "')"
        End If
    End Function

    Public Function SQLiteDateWhereGE(ByVal dStart As Date) As String
        ' Both sides go through julianday, so the comparison is on numeric day values rather than
        ' on text.
        Return "(julianday(LastDate) >= julianday(" & SQLiteDate(dStart) & "))"
    End Function

    Public Function SQLiteDateWhereLT(ByVal dStart As Date) As String
        Return "(julianday(LastDate) < julianday(" & SQLiteDate(dStart) & "))"
    End Function
    Private Function SQLiteDate(ByVal dStart As Date) As String
        Return "DateTime('" & StdTime(dStart) & "')"
    End Function
    ''' <summary>
    ''' Wraps the StdTime text in the Pound delimiter used by the MySQL and SQL Server clauses.
    ''' </summary>
    Public Function SQLDate(ByVal dStart As Date) As String
        Return Pound & StdTime(dStart) & Pound
    End Function

    ''' <summary>
    ''' Rewrites YoLink rows in MQTT_MESSAGE in two passes, then records completion in the INI file.
    ''' The first pass drops the :state: segment from sources; the second merges each response
    ''' source into its report counterpart.
    ''' </summary>
    Public Sub FixYoLink()
        Dim SQL As String = "SELECT * FROM MQTT_MESSAGE WHERE Source Like 'YoLink/%'"

        Dim Responses As New List(Of String)
        Dim States As New List(Of String)

        Using sqlConnection1 As New SqliteConnection
            Using cmd As New SqliteCommand(SQL, sqlConnection1)
                sqlConnection1.ConnectionString = sConnectionStringSQLite
                sqlConnection1.Open()
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Dim Source As String
                    Dim FullMessage As String
                    While reader.Read()
                        Source = StringNotNull(reader, "Source")
                        FullMessage = ""
                        ' Sources are collected first and renamed only after the reader is closed.
                        If Source.Contains(":state:") Then
                            States.Add(Source)
                        End If
                    End While
                End Using
            End Using
        End Using
        ' String.Replace removes every :state: occurrence; single quotes are doubled to keep the
        ' SQL literals valid.
        For Each state As String In States
            Dim NewSource As String = state.Replace(":state:", ":")
            Dim xx As Integer = ExecuteCommand("UPDATE MQTT_MESSAGE SET Source= '" & Replace(NewSource, "'", "''") & "' WHERE Source='" & Replace(state, "'", "''") & "'")
        Next

        ' The table is read again because the first pass may have changed sources.
        Using sqlConnection1 As New SqliteConnection
            Using cmd As New SqliteCommand(SQL, sqlConnection1)
                sqlConnection1.ConnectionString = sConnectionStringSQLite
                sqlConnection1.Open()
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Dim Source As String
                    Dim FullMessage As String
                    While reader.Read()
                        Source = StringNotNull(reader, "Source")
                        FullMessage = ""
                        If Source.Contains("response") Then
                            Responses.Add(Source)
                        End If
                    End While
                End Using
            End Using
        End Using
        For Each response As String In Responses
            ' Replace changes every occurrence of response to report in the source.
            Dim report = response.Replace("response", "report")
            Dim ref As Integer = 0
            Using sqlConnection1 As New SqliteConnection
                Dim SQL2 As String = "SELECT Ref FROM MQTT_MESSAGE WHERE Source=@Source"
                Using cmd As New SqliteCommand(SQL2, sqlConnection1)
                    cmd.Parameters.AddWithValue("@Source", report)
                    sqlConnection1.ConnectionString = sConnectionStringSQLite
                    sqlConnection1.Open()
                    Using reader As SqliteDataReader = cmd.ExecuteReader()
                        ' If several rows share the report source, the last Ref read wins.
                        While reader.Read()
                            ref = IntegerNotNull(reader, "Ref", 0)
                        End While
                    End Using
                End Using
            End Using
            ' Ref 0 means no report row or a null Ref, and the response row is renamed. With Ref
            ' -1, the report row is deleted and the response row renamed into its place. Any other
            ' Ref keeps the report row and deletes the response row.
            If ref = 0 Then
                Dim xx As Integer = ExecuteCommand("UPDATE MQTT_MESSAGE SET SOURCE = '" & Replace(report, "'", "''") & "' WHERE Source='" & Replace(response, "'", "''") & "'")
            ElseIf ref = -1 Then
                Dim xx As Integer = ExecuteCommand("DELETE FROM MQTT_MESSAGE WHERE Source='" & Replace(report, "'", "''") & "'")
                xx = ExecuteCommand("UPDATE MQTT_MESSAGE SET SOURCE = '" & Replace(report, "'", "''") & "' WHERE Source='" & Replace(response, "'", "''") & "'")
            Else
                Dim xx As Integer = ExecuteCommand("DELETE FROM MQTT_MESSAGE WHERE Source='" & Replace(response, "'", "''") & "'")
            End If
        Next
        '
        ' flag as done
        hs.SaveINISetting("General", "YoLinkVersion2", "2", MQTT_INI_FILE)


    End Sub

End Module
