Imports Newtonsoft.Json

Imports Microsoft.VisualBasic
Imports System
Imports Mono.Data.Sqlite
Imports System.Reflection
Imports System.Text
Imports System.Web.HttpUtility
Imports System.Threading
Imports System.Data.SqlClient
Imports MQTTnet.Client

Partial Module Database

    ''' <summary>
    ''' Creates a table or brings an existing one up to date. iTableID picks three things: which
    ''' existence checks run, which schema lists record the table and its columns, and which command
    ''' executor runs the SQL. arrFieldIn and KeyType are parallel arrays read by the same index, so
    ''' KeyType must have at least as many entries as arrFieldIn. If it is shorter, the index error
    ''' is caught and logged at the end and the statement is never run.
    ''' </summary>
    Public Sub MakeTable(iTableID As Integer, sTableIn As String, arrFieldIn() As String, KeyType() As Short)
        Dim sTable As String
		Dim sFieldUse As String
		' sField is a separate array, so lowercasing names for ID 8 leaves the caller's arrFieldIn
		' untouched.
		Dim sField() As String = New String(arrFieldIn.Length - 1) {}
        Dim bTableExists As Boolean
        ' For ID 8 the table and column names are lowercased. The MySQL schema entries added below
        ' are lowercased too, so later lookups must compare in lower case.
        If (iTableID = 8) Then
			sFieldUse = "DATETIME NULL"
			sTable = sTableIn.ToLower
            For i As Integer = 0 To arrFieldIn.Length - 1
                sField(i) = arrFieldIn(i).ToLower
            Next
        Else
            sTable = sTableIn
            For i As Integer = 0 To arrFieldIn.Length - 1
                sField(i) = arrFieldIn(i)
            Next
            ' sFieldUse is the column type used only for KeyType 7. It is DATETIME NULL for IDs 8
            ' and 9 and TEXT NULL for every other ID, which matches the KeyType 7 mapping in
            ' AddField.
            If (iTableID = 9) Then
				sFieldUse = "DATETIME NULL"
			Else
                sFieldUse = "TEXT NULL"
            End If
		End If
        Try
            ' Any ID not tested here, including 5, falls through to SignTableExists. The result
            ' decides between CREATE TABLE and adding the missing columns one by one.
            If (iTableID = 1) Then
                bTableExists = HistoryTableExists(sTable)
            ElseIf (iTableID = 0) Then
                bTableExists = TableExists(sTable)
            ElseIf (iTableID = 4) Then
                bTableExists = RefTableExists(sTable)
            ElseIf (iTableID = 2) Then
                bTableExists = VGPTableExists(sTable)
            ElseIf (iTableID = 3) Then
                bTableExists = TransformTableExists(sTable)
            ElseIf (iTableID = 6) Then
                bTableExists = BeaconTableExists(sTable)
            ElseIf (iTableID = 7) Then
                bTableExists = CustomTableExists(sTable)
            ElseIf (iTableID = 8) Then
                bTableExists = TableExistsMySQL(sTable)
			ElseIf (iTableID = 9) Then
				bTableExists = TableExistsSQLServer(sTable)
			Else
                bTableExists = SignTableExists(sTable)
            End If
            ' The bare table name is recorded first. Each column is then recorded below as
            ' "table~column". For example, table Foo with field Bar under ID 0 adds "Foo" and
            ' "Foo~Bar" to SchemaList.
            If Not bTableExists Then
                If (iTableID = 1) Then
                    SchemaListHistory.Add(sTable)
                ElseIf (iTableID = 4) Then
                    SchemaListHistory.Add(sTable)
                ElseIf (iTableID = 0) Then
                    SchemaList.Add(sTable)
                ElseIf (iTableID = 7) Then
                    SchemaListCustom.Add(sTable)
                ElseIf (iTableID = 8) Then
					SchemaListMySQL.Add(sTable.ToLower)
				ElseIf (iTableID = 9) Then
					SchemaListSQLServer.Add(sTable)
				Else
                    SchemaListVGP.Add(sTable)
                End If
                Dim sSQL As String
                Dim sb As StringBuilder = New StringBuilder()
                sb.Append("CREATE TABLE ")
                sb.Append(sTable)
                sb.Append(" (")
                ' A single CREATE TABLE statement is built from every non-empty field. Each field
                ' becomes " name type", and a comma goes before every field except index 0.
                For i As Integer = 0 To UBound(sField)
                    ' Empty names are skipped: they get no column and no schema entry.
                    If Not sField(i) = "" Then
                        If Not (i = 0) Then
                            sb.Append(",")
                        End If
                        sb.Append(" ")
                        sb.Append(sField(i))
                        sb.Append(" ")
                        ' A KeyType outside 7, 202, 3, 10, 11 and 9 appends no type text, so that
                        ' column is created with only its name.
                        If KeyType(i) = 7 Then
                            sb.Append(sFieldUse)
                        ElseIf KeyType(i) = 202 Then
                            sb.Append(" TEXT NULL ")
                        ElseIf (KeyType(i) = 3) Then
                            sb.Append(" INT NULL ")
                        ElseIf (KeyType(i) = 10) Then
                            sb.Append(" FLOAT NULL ")
                        ElseIf (KeyType(i) = 11) Then
                            sb.Append(" INT NULL ")
                        ElseIf (KeyType(i) = 9) Then
                            sb.Append(" REAL NULL ")
                        End If
                        ' Column entries use the "table~column" form, built with the same
                        ' lowercased names for ID 8.
                        If iTableID = 1 Then
                            SchemaListHistory.Add(sTable + "~" + sField(i))
                        ElseIf iTableID = 4 Then
                            SchemaListRef.Add(sTable + "~" + sField(i))
                        ElseIf iTableID = 3 Then
                            SchemaListTransform.Add(sTable + "~" + sField(i))
                        ElseIf iTableID = 5 Then
                            SchemaListSign.Add(sTable + "~" + sField(i))
                        ElseIf iTableID = 6 Then
                            SchemaListBeacon.Add(sTable + "~" + sField(i))
                        ElseIf iTableID = 0 Then
                            SchemaList.Add(sTable + "~" + sField(i))
                        ElseIf iTableID = 7 Then
                            SchemaListCustom.Add(sTable + "~" + sField(i))
                        ElseIf iTableID = 8 Then
                            SchemaListMySQL.Add((sTable + "~" + sField(i)).ToLower)
						ElseIf iTableID = 9 Then
							SchemaListSQLServer.Add((sTable + "~" + sField(i)))
						Else
                            SchemaListVGP.Add(sTable + "~" + sField(i))
                        End If
                    End If
                Next
                sb.Append(")")
                sSQL = sb.ToString
                hsCommon.hsWritelog("branelorMQTT Debug", "MakeTable " + sSQL)
                sb = Nothing
                ' IDs 1, 4 and 7 run through the history executor. IDs 8 and 9 have their own
                ' executors, and every other ID, including 0, uses ExecuteCommand.
                If (iTableID = 1) OrElse (iTableID = 4) OrElse (iTableID = 7) Then
                    HistoryExecuteCommand(sSQL)
                ElseIf (iTableID = 8) Then
					ExecuteCommandMySQL(sSQL)
				ElseIf (iTableID = 9) Then
					ExecuteCommandSQLServer(sSQL)
				ElseIf (iTableID = 0) Then
                    ExecuteCommand(sSQL)
                Else
                    ExecuteCommand(sSQL)
                End If
            Else
                ' The table exists, so each field is checked with the matching column test and
                ' only missing columns are added through AddField, which also records them. An ID
                ' with no branch here, such as 8 or 9 missing from none but e.g. an unlisted
                ' value, checks and adds nothing.
                Dim sFieldMake As String
                For i As Integer = 0 To UBound(sField)
                    sFieldMake = sField(i)
                    If (iTableID = 1) Then
                        If Not HistoryColumnExists(sTable, sFieldMake) Then
                            AddField(iTableID, sTable, sFieldMake, KeyType(i))
                        End If
                    ElseIf (iTableID = 7) Then
                        If Not CustomColumnExists(sTable, sFieldMake) Then
                            AddField(iTableID, sTable, sFieldMake, KeyType(i))
                        End If
                    ElseIf (iTableID = 4) Then
                        If Not RefColumnExists(sTable, sFieldMake) Then
                            AddField(iTableID, sTable, sFieldMake, KeyType(i))
                        End If
                    ElseIf (iTableID = 0) Then
                        If Not ColumnExists(sTable, sFieldMake) Then
                            hsCommon.hsWritelog("branelorMQTT Debug", "MakeTableField " + sFieldMake)
                            AddField(iTableID, sTable, sFieldMake, KeyType(i))
                        End If
                    ElseIf (iTableID = 2) Then
                        If Not VGPColumnExists(sTable, sFieldMake) Then
                            AddField(iTableID, sTable, sFieldMake, KeyType(i))
                        End If
                    ElseIf (iTableID = 3) Then
                        If Not TransformColumnExists(sTable, sFieldMake) Then
                            AddField(iTableID, sTable, sFieldMake, KeyType(i))
                        End If
                    ElseIf (iTableID = 6) Then
                        If Not BeaconColumnExists(sTable, sFieldMake) Then
                            AddField(iTableID, sTable, sFieldMake, KeyType(i))
                        End If
                    ElseIf (iTableID = 8) Then
                        If Not MySQLColumnExists(sTable, sFieldMake) Then
                            AddField(iTableID, sTable, sFieldMake, KeyType(i))
                        End If
					ElseIf (iTableID = 9) Then
						If Not SQLServerColumnExists(sTable, sFieldMake) Then
							AddField(iTableID, sTable, sFieldMake, KeyType(i))
						End If
					ElseIf (iTableID = 5) Then
                        If Not SignColumnExists(sTable, sFieldMake) Then
                            AddField(iTableID, sTable, sFieldMake, KeyType(i))
                        End If
                    End If
                Next

            End If
        Catch ex As Exception
            ' Any failure while checking, building or executing ends up here. The error is logged
            ' under the caller's original table name, and nothing is rethrown.
            hsCommon.hsWritelogEx(PLUGIN_NAME, "MakeTable " + sTableIn, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one column with ALTER TABLE ... ADD, then records "table~column" in the schema list
    ''' picked by iTableID. If the execute call throws, the list entry is skipped and the error is
    ''' logged instead.
    ''' </summary>
    Private Sub AddField(iTableID As Integer, sTableIn As String, sFieldIn As String, iType As Short)
        Try
            Dim sTable As String
            Dim sField As String
			' As in MakeTable, ID 8 lowercases both names so that they match the lowercased MySQL
			' schema entries.
			If (iTableID = 8) Then
                sTable = sTableIn.ToLower
				sField = sFieldIn.ToLower
			Else
                sTable = sTableIn
                sField = sFieldIn
			End If
            Dim sb As StringBuilder = New StringBuilder()
            sb.Append("ALTER TABLE ")
            sb.Append(sTable)
            sb.Append(" ADD ")
            sb.Append(sField)
            ' Type 7 becomes DATETIME NULL only for IDs 8 and 9 and TEXT NULL otherwise. The other
            ' codes use the same mapping as MakeTable, and an unknown code appends no type.
            If (iType = 7) Then
				If ((iTableID = 8) OrElse (iTableID = 9)) Then
					sb.Append(" DATETIME NULL")
				Else
					sb.Append(" TEXT NULL")
				End If
            ElseIf (iType = 202) Then
                sb.Append(" TEXT NULL ")
            ElseIf (iType = 3) Then
                sb.Append(" INT NULL ")
            ElseIf (iType = 10) Then
                sb.Append(" FLOAT NULL ")
            ElseIf (iType = 11) Then
                sb.Append(" INT NULL ")
            ElseIf (iType = 9) Then
                sb.Append(" REAL NULL ")
            End If
            ' The executor per ID matches MakeTable: IDs 1, 7 and 4 go to the history executor, 8
            ' and 9 to their own executors, and the rest to ExecuteCommand. Any ID not listed
            ' falls to SchemaList.
            If (iTableID = 1) Then
                HistoryExecuteCommand(sb.ToString)
                SchemaListHistory.Add(sTable + "~" + sField)
            ElseIf (iTableID = 7) Then
                HistoryExecuteCommand(sb.ToString)
                SchemaListCustom.Add(sTable + "~" + sField)
            ElseIf (iTableID = 4) Then
                HistoryExecuteCommand(sb.ToString)
                SchemaListRef.Add(sTable + "~" + sField)
            ElseIf (iTableID = 3) Then
                ExecuteCommand(sb.ToString)
                SchemaListTransform.Add(sTable + "~" + sField)
            ElseIf (iTableID = 5) Then
                ExecuteCommand(sb.ToString)
                SchemaListSign.Add(sTable + "~" + sField)
            ElseIf (iTableID = 6) Then
                ExecuteCommand(sb.ToString)
                SchemaListBeacon.Add(sTable + "~" + sField)
            ElseIf (iTableID = 2) Then
                ExecuteCommand(sb.ToString)
                SchemaListVGP.Add(sTable + "~" + sField)
            ElseIf (iTableID = 8) Then
                ExecuteCommandMySQL(sb.ToString)
                SchemaListMySQL.Add(sTable + "~" + sField)
			ElseIf (iTableID = 9) Then
				ExecuteCommandSQLServer(sb.ToString)
				SchemaListSQLServer.Add(sTable + "~" + sField)
			Else
                ExecuteCommand(sb.ToString)
                SchemaList.Add(sTable + "~" + sField)
            End If
            sb = Nothing
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "AddField " + sTableIn + "," + sFieldIn, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Turns a Boolean into the SQL literal "1" or "0". The result fits the unquoted Publish value
    ''' that SaveHistory writes.
    ''' </summary>
    Private Function SQLBoolean(ByVal b As Boolean) As String
        If b Then
            Return "1"
        Else
            Return "0"
        End If
    End Function

#Region "History Processing"
    ''' <summary>
    ''' Returns the highest Sequence in MQTT_HISTORY, or 0 when there is none. MAX over an empty
    ''' table yields a null value, which fails IsNumeric and so gives 0.
    ''' </summary>
    Private Function GetLastHistoryRecord() As Long
        Try
            Dim vReturn As Object = HistoryExecuteScalar("SELECT MAX(Sequence) FROM MQTT_HISTORY")
            If vReturn IsNot Nothing Then
                If IsNumeric(vReturn) Then
                    ' The Object returned by the scalar query is converted to Long implicitly on
                    ' return.
                    Return vReturn
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
            'vReturn will be nothing if SQLite for History is first time ever
        Catch ex As Exception
            ' While bNewHistoryDatabase is set, errors are swallowed silently. Otherwise they are
            ' logged, except for the DBNull conversion message, and only when history is kept:
            ' more than zero days and at least one retain flag set.
            If bNewHistoryDatabase = False Then
                If ex.Message = "Line 0 Conversion from type 'DBNull' to type 'Long' is not valid" Then
                Else
                    If gDaysOfHistory > 0 AndAlso (gRetainPublishHistory OrElse gRetainCheckedHistory) Then
                        hsWritelogEx(PLUGIN_NAME, "GetLastHistoryRecord", ex)
                    End If

                End If
                bNewHistoryDatabase = False
            End If
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Does the same for MQTT_Custom: the highest Sequence, or 0 on null, non-numeric or error.
    ''' Unlike the history version, logging here does not depend on the retention settings.
    ''' </summary>
    Private Function GetLastCustomRecord() As Long
        Try
            Dim vReturn As Object = HistoryExecuteScalar("SELECT MAX(Sequence) FROM MQTT_Custom")
            If vReturn IsNot Nothing Then
                If IsNumeric(vReturn) Then
                    Return vReturn
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
            'vReturn will be nothing if SQLite for History is first time ever
        Catch ex As Exception
            ' While bNewCustomDatabase is set, the error is neither logged nor clears the flag.
            ' The DBNull conversion message is never logged.
            If bNewCustomDatabase = False Then
                If ex.Message = "Line 0 Conversion from type 'DBNull' to type 'Long' is not valid" Then
                Else
                    hsWritelogEx(PLUGIN_NAME, "GetLastCustomRecord", ex)
                End If
                bNewCustomDatabase = False
            End If
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Adds one row to tblRef with the device reference, the current time and the value. The row
    ''' goes through the history executor, and errors are logged rather than thrown.
    ''' </summary>
    Public Sub SaveRefDevice(iRef As Integer, nValue As Double)
        Try
            Dim sSQL As String
            Dim dtNow As DateTime
            ' When gSQLDateFormat is 1, the time is stored in UTC; any other value stores local
            ' time. SaveHistory uses the same rule.
            If (gSQLDateFormat = 1) Then
                dtNow = Now.ToUniversalTime
            Else
                dtNow = Now
            End If
            Dim sb As StringBuilder = New StringBuilder()
            sb.Append("INSERT INTO ")
            sb.Append("tblRef")
            sb.Append(" (")
            sb.Append("Ref")
            sb.Append(",")
            sb.Append("LastDate")
            sb.Append(",")
            sb.Append("Value")
            sb.Append(")")
            sb.Append(" Values (")
            sb.Append(iRef.ToString)
            sb.Append(",'")
            ' The fixed pattern with InvariantCulture gives a zero-padded, 24-hour text that sorts
            ' in time order, whatever the current culture.
            sb.Append(dtNow.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
            sb.Append("','")
            ' The value is written as a quoted string, using Double.ToString with the current
            ' culture.
            sb.Append(nValue.ToString)
            sb.Append("')")
            sSQL = sb.ToString
            sb = Nothing
            HistoryExecuteCommand(sSQL)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SaveRefDevice" + iRef.ToString + ", Value=" + nValue.ToString, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one MQTT message to MQTT_HISTORY. PopulateHistoryTable reads these rows back and
    ''' reverses the quote escaping done here.
    ''' </summary>
    Public Sub SaveHistory(sPublish As String, sTopic As String, sPayload As String)
        Try
            Dim dtNow As DateTime
            If (gSQLDateFormat = 1) Then
                dtNow = Now.ToUniversalTime
            Else
                dtNow = Now
            End If
            ' iSequence is module state shared by every call. It is incremented before the insert,
            ' so each row gets one more than the previous call's number, and the counter still
            ' moves on even if the insert fails.
            iSequence += 1
            Dim sb As StringBuilder = New StringBuilder()
            sb.Append("INSERT INTO ")
            sb.Append("MQTT_HISTORY")
            sb.Append(" (")
            sb.Append("Sequence")
            sb.Append(",")
            sb.Append("Publish")
            sb.Append(",")
            sb.Append("LastDate")
            sb.Append(",")
            sb.Append("Topic")
            sb.Append(",")
            sb.Append("Payload")
            sb.Append(")")
            sb.Append(" Values (")
            sb.Append(iSequence)
            sb.Append(",")
            ' Publish is added without quotes, so sPublish must be a numeric literal such as the
            ' "1" or "0" from SQLBoolean. PopulateHistoryTable treats 1 as "P" and anything else
            ' as "S".
            sb.Append(sPublish)
            sb.Append(",'")
            sb.Append(StdTime(dtNow))
            sb.Append("','")
            ' Single quotes become ^1 and double quotes become ^2, so a topic like a'b is stored
            ' as a^1b. An empty topic or payload is stored as ''.
            If Not sTopic = "" Then
                'protect the topic
                sb.Append(Replace(Replace(sTopic, "'", "^1"), """", "^2"))
            End If
            sb.Append("','")
            If Not sPayload = "" Then
                'protect the payload
                sb.Append(Replace(Replace(sPayload, "'", "^1"), """", "^2"))
            End If
            sb.Append("')")
            HistoryExecuteCommand(sb.ToString)
            sb = Nothing
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SaveHistory Topic " + sTopic, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Fills arrHistoryTable with one HTML table row per history record. Each row holds the row
    ''' index, P or S, the date, the topic and the payload, with the quote escaping undone and the
    ''' text HTML-encoded.
    ''' </summary>
    Public Sub PopulateHistoryTable(sSQL As String, sSQLCount As String, ByRef arrHistoryTable() As String)
        Dim sb As StringBuilder = New StringBuilder()
        Try
            Dim iRows As Integer
            Dim sStyle As String
            Dim sPublish As String

            ' The count query sizes the array before reading, so sSQLCount must count exactly the
            ' rows sSQL returns. With fewer rows, the extra slots stay Nothing. With more, the
            ' index error is logged and the rows built so far remain.
            iRows = HistoryExecuteScalar(sSQLCount)
            If iRows = 0 Then
                ' With no rows, the result is a one-element array whose only entry is Nothing, not
                ' an empty array.
                ReDim arrHistoryTable(0)
                Exit Sub
            End If
            ReDim arrHistoryTable(iRows - 1)
            Dim i As Integer = 0
            BackupUnderway()            'lock out the backups
            With sb
                Using connection As New SqliteConnection
                    Using command As New SqliteCommand(sSQL, connection)
                        connection.ConnectionString = sConnectionStringHistory
                        connection.Open()
                        Using reader As SqliteDataReader = command.ExecuteReader()
                            Do While reader.Read
                                With sb
                                    .Append("<tr>")
                                    ' Published rows use arrNonPluginStyle and the others use
                                    ' arrPluginStyle. i Mod 2 switches between entries 0 and 1, so
                                    ' rows 0, 2, 4 share one style and rows 1, 3 the other.
                                    If reader("Publish") = 1 Then
                                        sPublish = "P"
                                        sStyle = arrNonPluginStyle(i Mod 2)
                                    Else
                                        sPublish = "S"
                                        sStyle = arrPluginStyle(i Mod 2)
                                    End If
                                    .Append(FormatCell((i).ToString, sStyle, "1", "Center"))
                                    .Append(FormatCell(sPublish, sStyle, "1", "Center"))
                                    ' LastDate goes into the cell as read, without HtmlEncode,
                                    ' while the topic and payload are encoded after the ^1 and ^2
                                    ' markers are turned back into quotes.
                                    .Append(FormatCell(reader("LastDate"), sStyle, "1", "Left"))
                                    Dim sTopic As String = StringNotNull(reader, "Topic")
                                    If Not sTopic = "" Then
                                        sTopic = Replace(Replace(sTopic, "^1", "'"), "^2", """")
                                    End If
                                    .Append(FormatCell(HtmlEncode(sTopic), sStyle, "1", "Left"))
                                    Dim sPayload As String = StringNotNull(reader, "Payload")
                                    If Not sPayload = "" Then
                                        sPayload = Replace(Replace(sPayload, "^1", "'"), "^2", """")
                                    End If
                                    .Append(FormatCell(HtmlEncode(sPayload), sStyle, "1", "Left"))
                                    .Append("</tr>")
                                    ' One StringBuilder is reused. Clear after each row means each
                                    ' array entry holds exactly one <tr> element.
                                    arrHistoryTable(i) = .ToString
                                    .Clear()
                                    i += 1
                                End With
                            Loop
                        End Using
                    End Using
                End Using
            End With
            sb = Nothing
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PopulateHistoryTable " + sSQL, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the same kind of row array from tblRef-style records, with the index, LastDate, Ref
    ''' and Value. Every row uses arrNonPluginStyle entries 0 and 1 alternately, and the count query
    ''' sets the array size as in PopulateHistoryTable.
    ''' </summary>
    Public Sub PopulateDeviceHistoryTable(sSQL As String, sSQLCount As String, ByRef arrHistoryTable() As String)
        Dim sb As StringBuilder = New StringBuilder()
        Try
            Dim iRows As Integer
            Dim sStyle As String

            iRows = HistoryExecuteScalar(sSQLCount)
            If iRows = 0 Then
                ReDim arrHistoryTable(0)
                Exit Sub
            End If
            ReDim arrHistoryTable(iRows - 1)
            Dim i As Integer = 0
            With sb
                BackupUnderway()            'lock out the backups
                Using connection As New SqliteConnection
                    Using command As New SqliteCommand(sSQL, connection)
                        connection.ConnectionString = sConnectionStringHistory
                        connection.Open()
                        Using reader As SqliteDataReader = command.ExecuteReader()
                            Do While reader.Read
                                With sb
                                    .Append("<tr>")
                                    sStyle = arrNonPluginStyle(i Mod 2)
                                    .Append(FormatCell((i).ToString, sStyle, "1", "Center"))
                                    .Append(FormatCell(reader("LastDate"), sStyle, "1", "Left"))
                                    ' Ref and Value are shown with ToString and are not
                                    ' HTML-encoded.
                                    .Append(FormatCell(reader("Ref").ToString, sStyle, "1", "Left"))
                                    .Append(FormatCell(reader("Value").ToString, sStyle, "1", "Left"))
                                    .Append("</tr>")
                                    arrHistoryTable(i) = .ToString
                                    .Clear()
                                    i += 1
                                End With
                            Loop
                        End Using
                    End Using
                End Using
            End With
            sb = Nothing
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PopulateDeviceHistoryTable " + sSQL, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads from MySQL and renders every column the query returns, in column order, after the row
    ''' index. Any SELECT works, as long as sSQLCount counts its rows for sizing the array.
    ''' </summary>
    Public Sub PopulateMySQLHistoryTable(sSQL As String, sSQLCount As String, ByRef arrHistoryTable() As String)
        Dim sb As StringBuilder = New StringBuilder()

        Try
            Dim iRows As Integer
            Dim sStyle As String

            iRows = MySQLExecuteScalar(sSQLCount)
            If iRows = 0 Then
                ReDim arrHistoryTable(0)
                Exit Sub
            End If
            ReDim arrHistoryTable(iRows - 1)
            Dim i As Integer = 0
            With sb
                Using connection As New MySql.Data.MySqlClient.MySqlConnection
                    Using command As New MySql.Data.MySqlClient.MySqlCommand(sSQL, connection)
                        ' The connection string is DBProvider followed by gInfluxBucket, which is
                        ' the same pair the SQL Server version uses. No backup lockout call is
                        ' made before this reader opens.
                        connection.ConnectionString = DBProvider & gInfluxBucket
                        connection.Open()
                        Using reader As MySql.Data.MySqlClient.MySqlDataReader = command.ExecuteReader()
                            Do While reader.Read
                                With sb
                                    .Append("<tr>")
                                    sStyle = arrNonPluginStyle(i Mod 2)
                                    .Append(FormatCell((i).ToString, sStyle, "1", "Center"))
                                    For iField As Integer = 0 To reader.FieldCount - 1
                                        Dim sCell As String
                                        ' DBNull cells become empty strings. Every cell is
                                        ' HTML-encoded before FormatCell.
                                        If IsDBNull(reader.Item(iField)) Then
                                            sCell = ""
                                        Else
                                            sCell = reader.Item(iField).ToString
                                        End If
                                        .Append(FormatCell(HtmlEncode(sCell), sStyle, "1", "Left"))
                                    Next
                                    .Append("</tr>")
                                    arrHistoryTable(i) = .ToString
                                    .Clear()
                                    i += 1
                                End With
                            Loop
                        End Using
                    End Using
                End Using
            End With
            sb = Nothing
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PopulateMySQLHistoryTable " + sSQL, ex)
        End Try
    End Sub
	''' <summary>
	''' Does the same as PopulateMySQLHistoryTable, but through SqlClient and
	''' SQLServerExecuteScalar. Rows alternate arrNonPluginStyle entries, and an empty count gives a
	''' one-element array holding Nothing.
	''' </summary>
	Public Sub PopulateSQLServerHistoryTable(sSQL As String, sSQLCount As String, ByRef arrHistoryTable() As String)
		Dim sb As StringBuilder = New StringBuilder()

		Try
			Dim iRows As Integer
			Dim sStyle As String

			iRows = SQLServerExecuteScalar(sSQLCount)
			If iRows = 0 Then
				ReDim arrHistoryTable(0)
				Exit Sub
			End If
			ReDim arrHistoryTable(iRows - 1)
			Dim i As Integer = 0
			With sb
				Using connection As New SqlConnection
					Using command As New SqlCommand(sSQL, connection)
						connection.ConnectionString = DBProvider & gInfluxBucket
						connection.Open()
						Using reader As SqlDataReader = command.ExecuteReader()
							Do While reader.Read
								With sb
									.Append("<tr>")
									sStyle = arrNonPluginStyle(i Mod 2)
									.Append(FormatCell((i).ToString, sStyle, "1", "Center"))
									' Every returned column becomes one left-aligned cell, so the
									' HTML table's column count follows the SELECT list of sSQL.
									For iField As Integer = 0 To reader.FieldCount - 1
										Dim sCell As String
										If IsDBNull(reader.Item(iField)) Then
											sCell = ""
										Else
											sCell = reader.Item(iField).ToString
										End If
										.Append(FormatCell(HtmlEncode(sCell), sStyle, "1", "Left"))
									Next
									.Append("</tr>")
									arrHistoryTable(i) = .ToString
									.Clear()
									i += 1
								End With
							Loop
						End Using
					End Using
				End Using
			End With
			sb = Nothing
		Catch ex As Exception
			hsWritelogEx(PLUGIN_NAME, "PopulateSQLServerHistoryTable " + sSQL, ex)
		End Try
	End Sub
#End Region

End Module
