' Builds the SQL INSERT text for one reading sent to an external table, and keeps in-memory schema
' lists so that table and column checks are list lookups rather than database queries. The three
' GetSchema routines open a SQLite, MySQL or SQL Server connection, walk every table and its
' columns, and append entries to the list they are given. Each entry is either a bare table name
' or "table~column". They also set bRebuildTable or bChangeVarToReal when certain column types are
' found. The Exists helpers then only test membership in one of these lists. The scalar helpers
' open a new connection for each command, and the Create routines pass a fixed table name with its
' field and type arrays to MakeTable.
Imports System.Globalization
Imports System.Text
Imports MySql.Data.MySqlClient
Partial Module Database
    ''' <summary>
    ''' Expects RequestItem(0) to be an integer ref, RequestItem(1) to be "device[,tag]" and
    ''' RequestItem(2) to be a number. The result has three fixed columns followed by one column per
    ''' key in gInfluxFields. For example, {"12","Kitchen,t1","21,5"} with gDecimal "," and no extra
    ''' fields gives INSERT INTO &lt;table&gt; (LastDate,device,value) Values
    ''' ('&lt;now&gt;','Kitchen',21.5). Any exception is logged and the function returns Nothing.
    ''' </summary>
    Function ASQLCommand(ByVal RequestItem() As String) As String
        Dim sSQL As String
        Dim sTable As String = gInfluxTable
        Dim sTimestamp As String = "LastDate"
        Try
            Dim sKV As String = RequestItem(1)
            Dim arrVar() As String = RequestItem(1).Split(","c)
            Dim arrKey As New List(Of String)
            Dim arrValue As New List(Of String)
            ' gInfluxFields is a comma list of key=template pairs. The whole list is expanded
            ' once, using a report that carries this ref and tag. It is split afterwards, so a
            ' comma produced by the expansion starts a new pair.
            If gInfluxFields <> "" Then
                Dim mr As New MqttReport
                mr.Init()
                mr.Ref = Convert.ToInt32(RequestItem(0))
                ' The tag must be set on mr before the field list is expanded on the next line,
                ' because that expansion is given the same mr.
                If arrVar.Length > 1 Then mr.Tag = ExpandedPayload(arrVar(1), mr, "", 0, "")
                Dim sPayload As String = ExpandedPayload(gInfluxFields, mr, "", 0, "")
                Dim arrPair() As String = sPayload.Split(","c)
                For n = 0 To arrPair.Length - 1
                    ' InStr is 1-based and finds the first "=". For "room=a=b", iSplit is 5, the
                    ' key is "room" and the value is "a=b". A pair with no "=" is dropped, which
                    ' keeps the key and value lists the same length.
                    Dim iSplit As Integer = InStr(arrPair(n), "=")
                    If iSplit > 0 Then
                        arrKey.Add(arrPair(n).Substring(0, iSplit - 1).Trim)
                        arrValue.Add(arrPair(n).Substring(iSplit).Trim)
                    End If
                Next
            End If
            ' For MySQL the table and timestamp column names are lowercased, the same way
            ' TableExistsMySQL and MySQLColumnExists lowercase before comparing.
            If gExternalDatabase = ExternalDatabaseOption.MySQL Then
                sTable = sTable.ToLower
                sTimestamp = sTimestamp.ToLower
            End If
            Dim LastDate As Date
            ' A gInfluxDateFormat of 1 stamps the row in UTC; any other value uses local time.
            If gInfluxDateFormat = 1 Then
                LastDate = Now.ToUniversalTime
            Else
                LastDate = Now
            End If
            Dim sbCommand As New System.Text.StringBuilder
            sbCommand.Append("INSERT INTO ")
            sbCommand.Append(sTable)
            sbCommand.Append(" (")
            sbCommand.Append(sTimestamp)
            sbCommand.Append(",")
            sbCommand.Append("device")
            sbCommand.Append(",")
            sbCommand.Append("value")
            ' Keys are written in the order they were added, which is the order the values are
            ' written in further down, so each column lines up with its value.
            If arrKey.Count > 0 Then
                For Each sField As String In arrKey
                    sbCommand.Append(",")
                    If gExternalDatabase = ExternalDatabaseOption.MySQL Then
                        sbCommand.Append(sField.ToLower)
                    Else
                        sbCommand.Append(sField)
                    End If
                Next sField
            End If
            sbCommand.Append(")")
            sbCommand.Append(" Values ('")
            ' The invariant culture keeps the text as digits with "-" and ":" separators and a
            ' 24-hour clock, whatever the machine's culture.
            sbCommand.Append(LastDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
            sbCommand.Append("','")
            ' Only the device part of RequestItem(1) is stored, with each single quote doubled so
            ' it stays inside the string literal.
            sbCommand.Append(arrVar(0).Replace("'", "''"))
            sbCommand.Append("',")
            ' The local decimal separator is swapped for "." before an invariant parse, so "21,5"
            ' becomes 21.5 when gDecimal is ",". Text that does not parse throws, which ends in
            ' the Catch and a Nothing result.
            Dim dValue As Double = Double.Parse(RequestItem(2).Replace(gDecimal, "."), NumberStyles.Float, CultureInfo.InvariantCulture)
            ' The "R" format writes text that parses back to the same double, and the number is
            ' left unquoted so it goes in as a numeric literal.
            sbCommand.Append(dValue.ToString("R", CultureInfo.InvariantCulture))
            ' Every extra value is quoted as text, which matches the Varchar_2000 type that
            ' GetSQLFields gives these columns.
            If arrValue.Count > 0 Then
                For Each sValue In arrValue
                    sbCommand.Append(",'")
                    sbCommand.Append(sValue.Replace("'", "''"))
                    sbCommand.Append("'")
                Next sValue
            End If
            sbCommand.Append(")")
            sSQL = sbCommand.ToString
            sbCommand = Nothing
            Return sSQL
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "ASQLCommand" & Join(RequestItem, ";"), ex)
        End Try
        ' This line is reached only after an exception has been logged.
        Return Nothing
    End Function
    Private Function TableExistsMySQL(ByVal sTable As String) As Boolean
        Try
            ' The name is lowercased before lookup, so it matches only entries stored in
            ' lowercase. List.Contains compares strings case-sensitively.
            Return SchemaListMySQL.Contains(sTable.ToLower)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "TableExistsMySQL " & sTable, ex)
            Return False
        End Try
    End Function
    Private Function TableExistsSQLServer(ByVal sTable As String) As Boolean
        Try
            Return SchemaListSQLServer.Contains(sTable)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "TableExistsSQLServer " & sTable, ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lookups here and in the other TableExists helpers match a bare table-name entry exactly and
    ''' case-sensitively. Any exception, such as the list not yet being created, is logged and
    ''' reported as False.
    ''' </summary>
    Private Function TableExists(ByVal sTable As String) As Boolean
        Try
            Return SchemaList.Contains(sTable)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "TableExists " & sTable, ex)
            Return False
        End Try
    End Function
    Private Function VGPTableExists(ByVal sTable As String) As Boolean
        Try
            Return SchemaListVGP.Contains(sTable)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "VGPTableExists " & sTable, ex)
            Return False
        End Try
    End Function
    Private Function TransformTableExists(ByVal sTable As String) As Boolean
        Try
            Return SchemaListTransform.Contains(sTable)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "TransformTableExists " & sTable, ex)
            Return False
        End Try
    End Function
    Private Function SignTableExists(ByVal sTable As String) As Boolean
        Try
            Return SchemaListSign.Contains(sTable)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SignTableExists " & sTable, ex)
            Return False
        End Try
    End Function
    Private Function BeaconTableExists(ByVal sTable As String) As Boolean
        Try
            Return SchemaListBeacon.Contains(sTable)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "BeaconTableExists " & sTable, ex)
            Return False
        End Try
    End Function
    Private Function RefTableExists(ByVal sTable As String) As Boolean
        Try
            Return SchemaListRef.Contains(sTable)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "RefTableExists " & sTable, ex)
            Return False
        End Try
    End Function
    Private Function HistoryTableExists(ByVal sTable As String) As Boolean
        Try
            Return SchemaListHistory.Contains(sTable)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "HistoryTableExists " & sTable, ex)
            Return False
        End Try
    End Function
    Private Function CustomTableExists(ByVal sTable As String) As Boolean
        Try
            Return SchemaListCustom.Contains(sTable)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "CustomTableExists " & sTable, ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Appends to SchemaList without clearing it, so scanning twice into the same list duplicates
    ''' its entries. If an error occurs partway, the entries added so far stay in the list. The two
    ''' flags this routine sets are only ever set to True here, never reset.
    ''' </summary>
    Private Sub GetSchema(ByVal sConnectionString As String, ByVal SchemaList As List(Of String))
        Dim dt As System.Data.DataTable
        ' The array has four slots, the restrictions for the "Columns" schema. Slot 2 is the
        ' table-name filter and is overwritten for each table.
        Dim saTables(3) As String
        Try
            Using sqlConnection As New Mono.Data.Sqlite.SqliteConnection()
                sqlConnection.ConnectionString = sConnectionString
                Call sqlConnection.Open()
                dt = sqlConnection.GetSchema("Tables")
                For Each dr As System.Data.DataRow In dt.Rows
                    Dim sTableName As String = dr("TABLE_NAME").ToString()
                    saTables(2) = sTableName
                    Dim dtFields As System.Data.DataTable = sqlConnection.GetSchema("Columns", saTables)
                    ' The table's bare name is added before its "table~column" entries. These are
                    ' the two key forms the TableExists and ColumnExists helpers look up.
                    SchemaList.Add(sTableName)
                    For Each drField As System.Data.DataRow In dtFields.Rows
                        Dim fld As System.Data.DataColumn = dtFields.Columns("COLUMN_NAME")
                        Dim sFieldName As String = drField(fld).ToString()
                        SchemaList.Add(sTableName & "~" & sFieldName)
                        ' Finding an ElevateKeys column of type int, in any table, sets
                        ' bRebuildTable.
                        If sFieldName = "ElevateKeys" Then
                            Dim fldType As DataColumn = dtFields.Columns("DATA_TYPE")
                            Dim sFieldType As String = drField(fldType).ToString()
                            If sFieldType = "int" Then
                                bRebuildTable = True
                            End If
                        End If
                        If sTableName = "tblRef" Then
                            If sFieldName = "Value" Then
                                Dim fldType As DataColumn = dtFields.Columns("DATA_TYPE")
                                Dim sFieldType As String = drField(fldType).ToString()
                                ' StartsWith is used so a type reported with a length suffix still
                                ' counts as varchar.
                                If sFieldType.StartsWith("varchar") Then
                                    bChangeVarToReal = True
                                End If
                            End If
                        End If
                    Next
                Next
                dt.Dispose()
                dt = Nothing
            End Using
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "GetSchema", ex)
        End Try
    End Sub
    ''' <summary>
    ''' This does the same scan as GetSchema over a MySQL connection, but only the ElevateKeys check
    ''' is made. Names are added as the server reports them, without lowercasing.
    ''' </summary>
    Private Sub GetSchemaMySQL(ByVal sConnectionString As String, ByVal SchemaList As List(Of String))
        Dim dt As System.Data.DataTable
        Dim saTables(3) As String
        Try
            Using c As New MySql.Data.MySqlClient.MySqlConnection()
                c.ConnectionString = sConnectionString
                c.Open()
                dt = c.GetSchema("Tables")
                For Each dr As System.Data.DataRow In dt.Rows
                    Dim sTableName As String = dr("TABLE_NAME").ToString()
                    saTables(2) = sTableName
                    Dim dtFields As System.Data.DataTable = c.GetSchema("Columns", saTables)
                    SchemaList.Add(sTableName)
                    For Each drField As System.Data.DataRow In dtFields.Rows
                        Dim fld As System.Data.DataColumn = dtFields.Columns("COLUMN_NAME")
                        Dim sFieldName As String = drField(fld).ToString()
                        SchemaList.Add(sTableName & "~" & sFieldName)
                        If sFieldName = "ElevateKeys" Then
                            Dim fldType As DataColumn = dtFields.Columns("DATA_TYPE")
                            Dim sFieldType As String = drField(fldType).ToString()
                            If sFieldType = "int" Then
                                bRebuildTable = True
                            End If
                        End If
                    Next
                Next
                dt.Dispose()
                dt = Nothing
            End Using
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "GetSchemaMySQL", ex)
        End Try
    End Sub
    ''' <summary>
    ''' This does the same scan over a SQL Server connection, again with only the ElevateKeys check.
    ''' </summary>
    Private Sub GetSchemaSQLServer(ByVal sConnectionString As String, ByVal SchemaList As List(Of String))
        Dim dt As System.Data.DataTable
        Dim saTables(3) As String
        Try
            Using c As New SqlClient.SqlConnection
                c.ConnectionString = sConnectionString
                c.Open()
                dt = c.GetSchema("Tables")
                For Each dr As System.Data.DataRow In dt.Rows
                    Dim sTableName As String = dr("TABLE_NAME").ToString()
                    saTables(2) = sTableName
                    Dim dtFields As System.Data.DataTable = c.GetSchema("Columns", saTables)
                    SchemaList.Add(sTableName)
                    For Each drField As System.Data.DataRow In dtFields.Rows
                        Dim fld As System.Data.DataColumn = dtFields.Columns("COLUMN_NAME")
                        Dim sFieldName As String = drField(fld).ToString()
                        SchemaList.Add(sTableName & "~" & sFieldName)
                        If sFieldName = "ElevateKeys" Then
                            Dim fldType As DataColumn = dtFields.Columns("DATA_TYPE")
                            Dim sFieldType As String = drField(fldType).ToString()
                            If sFieldType = "int" Then
                                bRebuildTable = True
                            End If
                        End If
                    Next
                Next
                dt.Dispose()
                dt = Nothing
            End Using
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "GetSchemaSQLServer", ex)
        End Try
    End Sub
    Private Function ColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean
        Try
            ' The key is built the same way the schema scans build it, for example
            ' "MQTT_MESSAGE~Ref". The match is case-sensitive.
            Return SchemaList.Contains(sTable & "~" & sColumn)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "ColumnExists " & sTable & " " & sColumn, ex)
            Return False
        End Try
    End Function
    Private Function VGPColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean
        Try
            Return SchemaListVGP.Contains(sTable & "~" & sColumn)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "VGPColumnExists " & sTable & " " & sColumn, ex)
            Return False
        End Try
    End Function
    Private Function TransformColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean
        Try
            Return SchemaListTransform.Contains(sTable & "~" & sColumn)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "TransformColumnExists " & sTable & " " & sColumn, ex)
            Return False
        End Try
    End Function
    Private Function SignColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean
        Try
            Return SchemaListSign.Contains(sTable & "~" & sColumn)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SignColumnExists " & sTable & " " & sColumn, ex)
            Return False
        End Try
    End Function
    Private Function BeaconColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean
        Try
            Return SchemaListBeacon.Contains(sTable & "~" & sColumn)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "BeaconColumnExists " & sTable & " " & sColumn, ex)
            Return False
        End Try
    End Function
    Private Function HistoryColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean
        Try
            Return SchemaListHistory.Contains(sTable & "~" & sColumn)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "HistoryColumnExists " & sTable & " " & sColumn, ex)
            Return False
        End Try
    End Function
    Private Function CustomColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean
        Try
            Return SchemaListCustom.Contains(sTable & "~" & sColumn)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "CustomColumnExists " & sTable & " " & sColumn, ex)
            Return False
        End Try
    End Function
    Private Function MySQLColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean
        Try
            ' The whole key is lowercased, so "tblRef~Value" is looked up as "tblref~value".
            Return SchemaListMySQL.Contains((sTable & "~" & sColumn).ToLower)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "MySQLColumnExists " & sTable & " " & sColumn, ex)
            Return False
        End Try
    End Function
    Private Function SQLServerColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean
        Try
            Return SchemaListSQLServer.Contains(sTable & "~" & sColumn)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "MySQLColumnExists " & sTable & " " & sColumn, ex)
            Return False
        End Try
    End Function
    Private Function RefColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean
        Try
            Return SchemaListRef.Contains(sTable & "~" & sColumn)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "RefColumnExists " & sTable & " " & sColumn, ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' An empty source returns False without running a query. The scalar result is converted to
    ''' Integer, and a failed query returns Nothing, which converts to 0 and so gives False.
    ''' </summary>
    Private Function MessageSourceExists(ByVal sSource As String) As Boolean
        Dim sSQL As String
        Dim iCount As Integer = 0
        If sSource <> "" Then
            ' Quotes are replaced with the markers ^1 and ^2 before the literal is built, so no
            ' quote reaches the SQL text. The match is therefore made against the encoded form of
            ' the source.
            Dim sSource2 As String = Replace(Replace(sSource, "'", "^1"), """", "^2")
            sSQL = "SELECT count(Source) as extant FROM MQTT_MESSAGE WHERE (Source='" & sSource2 & "')"
            Try
                iCount = ExecuteScalar(sSQL)
                Return iCount > 0
            Catch ex As Exception
                hsWritelog(PLUGIN_NAME, "MessageSourceExists " & sSQL & " " & ex.ToString)
                Return iCount > 0
            End Try
        Else
            Return False
        End If
    End Function
    Private Function MessageRefExists(ByVal sRef As String) As Boolean
        Dim sSQL As String
        Dim iCount As Integer
        ' Val reads only the leading number, so "42abc" becomes 42 and "abc" becomes 0. This means
        ' only a number is placed in the WHERE clause.
        sSQL = "SELECT count(Ref) as extant FROM MQTT_MESSAGE WHERE (Ref=" & Val(sRef).ToString(CultureInfo.InvariantCulture) & ")"
        Try
            iCount = ExecuteScalar(sSQL)
            Return iCount > 0
        Catch ex As Exception
            hsWritelog(PLUGIN_NAME, "MessageRefExists " & sSQL & " " & ex.ToString)
            Return iCount > 0
        End Try
    End Function
    ''' <summary>
    ''' Runs against the main SQLite database after calling BackupUnderway. Each call opens its own
    ''' connection and closes it on exit. It returns the first column of the first row, or Nothing
    ''' after logging an error.
    ''' </summary>
    Private Function ExecuteScalar(ByVal sCommand As String) As Object
        BackupUnderway()
        Try
            Using sqlConnection As New Mono.Data.Sqlite.SqliteConnection()
                sqlConnection.ConnectionString = sConnectionStringSQLite
                sqlConnection.Open()
                Using sqlCommand As New Mono.Data.Sqlite.SqliteCommand(sCommand, sqlConnection)
                    Return sqlCommand.ExecuteScalar
                End Using
            End Using
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "ExecuteScalar " & sCommand, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' This is the same as ExecuteScalar, but runs against the history SQLite database.
    ''' </summary>
    Private Function HistoryExecuteScalar(ByVal sCommand As String) As Object
        BackupUnderway()
        Try
            Using sqlConnection As New Mono.Data.Sqlite.SqliteConnection()
                sqlConnection.ConnectionString = sConnectionStringHistory
                sqlConnection.Open()
                Using sqlCommand As New Mono.Data.Sqlite.SqliteCommand(sCommand, sqlConnection)
                    Return sqlCommand.ExecuteScalar
                End Using
            End Using
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "HistoryExecuteScalar " & sCommand, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike the two SQLite helpers above, the MySQL and SQL Server helpers do not call
    ''' BackupUnderway before connecting.
    ''' </summary>
    Private Function MySQLExecuteScalar(sCommand As String) As Object
        Try
            Using s As New MySqlConnection
                s.ConnectionString = sConnectionStringMySQL
                s.Open()
                Using c As New MySqlCommand(sCommand, s)
                    Return c.ExecuteScalar()
                End Using
            End Using
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "MySQLExecuteScalar " & sCommand, ex)
            Return Nothing
        End Try
    End Function
    Private Function SQLServerExecuteScalar(ByVal sCommand As String) As Object
        Try
            Using sqlConnection As New SqlClient.SqlConnection()
                sqlConnection.ConnectionString = sConnectionStringSQLServer
                sqlConnection.Open()
                Using sqlCommand As New SqlClient.SqlCommand(sCommand, sqlConnection)
                    Return sqlCommand.ExecuteScalar
                End Using
            End Using
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SQLServerExecuteScalar " & sCommand, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Turns a Boolean into the "1" or "0" text used in SQL literals.
    ''' </summary>
    Private Function BooleanValue(ByVal b As Boolean) As String
        If b Then
            Return "1"
        Else
            Return "0"
        End If
    End Function
    ''' <summary>
    ''' Maps column names to MqttDataTypeEnum values for the external table, using the same three
    ''' fixed columns as ASQLCommand. Extra keys come from the unexpanded gInfluxFields, parsed with
    ''' the same first-"=" rule, and every one is typed Varchar_2000. A repeated key, or a key equal
    ''' to LastDate, Device or Value, makes Dictionary.Add throw, and nothing in this function
    ''' catches it.
    ''' </summary>
    Function GetSQLFields() As Dictionary(Of String, Short)
        Dim d As New Dictionary(Of String, Short)
        d.Add("LastDate", MqttDataTypeEnum.Varchar_50)
        d.Add("Device", MqttDataTypeEnum.Varchar_2000)
        d.Add("Value", MqttDataTypeEnum.Double)
        If gInfluxFields <> "" Then
            Dim arrPair() As String = gInfluxFields.Split(","c)
            For n = 0 To arrPair.Length - 1
                Dim iSplit As Integer = InStr(arrPair(n), "=")
                If iSplit > 0 Then
                    d.Add(arrPair(n).Substring(0, iSplit - 1).Trim, MqttDataTypeEnum.Varchar_2000)
                End If
            Next
        End If
        Return d
    End Function
    ''' <summary>
    ''' Each Create routine passes a TableID, a fixed table name and field and type arrays, paired
    ''' by position, to MakeTable. The custom table's name comes from MQTT_CUSTOM_TABLE.
    ''' </summary>
    Public Sub CreateCustomTable()
        MakeTable(TableID.Custom, MQTT_CUSTOM_TABLE, arrCustomField, arrCustomKeyType)
    End Sub
    Public Sub CreateVGPTable()
        MakeTable(TableID.VGP, "MQTT_VGP", arrVGPField, arrVGPKeyType)
    End Sub
    Public Sub CreateRefTable()
        MakeTable(TableID.Ref, "tblRef", arrRefField, arrRefKeyType)
    End Sub
    Public Sub CreateTransformTable()
        MakeTable(TableID.Transform, "tblTransform", arrTransformField, arrTransformKeyType)
    End Sub
    Public Sub CreateSignTable()
        MakeTable(TableID.Sign, "tblSign", arrSignField, arrSignKeyType)
    End Sub
    Public Sub CreateBeaconTable()
        MakeTable(TableID.Beacon, "tblBeacon", arrBeaconField, arrBeaconKeyType)
    End Sub
    Public Sub CreateMqttTable()
        MakeTable(TableID.Message, "MQTT_MESSAGE", arrField, arrKeyType)
    End Sub
    Public Sub CreateHistoryTable()
        ' The history table's field and type arrays are local and paired by position: Sequence is
        ' Integer, Publish is TinyInt, LastDate is Varchar_50, and Topic and Payload are
        ' Varchar_2000.
        Dim arrField() As String = {"Sequence", "Publish", "LastDate", "Topic", "Payload"}
        Dim arrKeyType() As Short = {MqttDataTypeEnum.Integer, MqttDataTypeEnum.TinyInt, MqttDataTypeEnum.Varchar_50, MqttDataTypeEnum.Varchar_2000, MqttDataTypeEnum.Varchar_2000}
        MakeTable(TableID.History, "MQTT_HISTORY", arrField, arrKeyType)
    End Sub
End Module
