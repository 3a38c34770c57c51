' Builds and maintains the plugin's SQLite storage: a main database with the MQTT_MESSAGE,
' MQTT_VGP, tblTransform, tblSign and tblBeacon tables, and a history database with the history,
' tblRef and custom tables, plus optional MySQL or SQL Server setup. CreateDatabaseEnvironment
' must run first, since it sets the connection strings and file paths, creates missing files,
' loads existing schemas and runs any pending table rebuild. The save and delete routines then
' build SQL text and pass it to ExecuteCommand or the history executors. Rows are keyed either by
' Source text or by device Ref. The VGP, transform, sign and beacon savers delete the old rows for
' a key and then insert fresh ones.
#Region "Imports"
Imports Mono.Data.Sqlite
Imports HomeSeer.PluginSdk.Devices
Imports System.Text

#End Region

Partial Module Database
    'ADODB database constants
    Public Const adStateClosed As Short = &H0
    Public Const adStateConnecting As Short = &H2
    Public Const adStateExecuting As Short = &H4
    Public Const adStateFetching As Short = &H8
    Public Const adStateOpen As Short = &H1
    ''' <summary>
    ''' The type codes from here on describe column types. Each arr*KeyType array below gives the
    ''' type of the field at the same index in its matching field array.
    ''' </summary>
    Public Const adOpenDynamic As Short = 2
    Public Const adLockOptimistic As Short = 3
    Public Const adCmdTable As Short = 2
    Public Const adCmdText As Short = 1
    Public Const adInteger As Short = 3
    Public Const adDate As Short = 7
    Public Const adFloat As Short = 10
    Public Const adLongVarWChar As Short = 203
    Public Const adVarWChar As Short = 202
    Public Const adKeyPrimary As Short = 1
    Public Const adColNullable As Short = 2
    Public Const adBoolean As Short = 11
    Public Const adUseClient As Short = 3
    Public Const adUseServer As Short = 2
    Public Const adReal As Short = 9
    Public Const MQTT_CUSTOM_TABLE As String = "MQTT_Custom"
    ''' <summary>
    ''' Pound and Quote both hold a single quote. Quote wraps every text literal in the generated
    ''' SQL and is also the character that sources replace with ^1.
    ''' </summary>
    Private Pound As String = "'"
    Private Quote As String = "'"
    ''' <summary>
    ''' arrField and arrKeyType pair by index, and both hold 31 entries. For example, index 6 is
    ''' LastDate with adDate and index 11 is Ref with adInteger. A new column must be added to both
    ''' arrays at the same position.
    ''' </summary>
    Private ReadOnly arrField() As String = {"Source", "Topic", "Payload", "Pattern", "Replace", "Match", "LastDate", "Reject", "Accept", "Subscribe", "QOS", "Ref", _
                                             "RetainFlag", "PluginDevice", "StatusType", "History", "Template", "MISC", "Chart", "ChangeType", "Express", "Broker", "Elevate", "URIEncode", _
                                             "ElevateKeys", "StorePayload", "RefList", "Energy", "VgpMax", "Tag", "MinSecs"}
    Private ReadOnly arrKeyType() As Short = {adVarWChar, adVarWChar, adVarWChar, adVarWChar, adVarWChar, adVarWChar, adDate, adBoolean, adBoolean, adBoolean, adInteger, adInteger, _
                                               adBoolean, adBoolean, adInteger, adBoolean, adVarWChar, adInteger, adBoolean, adInteger, adBoolean, adInteger, adBoolean, adInteger, adVarWChar, adInteger, adVarWChar, adInteger, adInteger, adVarWChar, adInteger}
    ''' <summary>
    ''' The VGP, Ref, Transform, Sign and Beacon pairs list their columns in the same order as the
    ''' INSERT statements in SaveVGP, RebuildRefTable, SaveTransform, SaveSign and SaveBeacon.
    ''' </summary>
    Private ReadOnly arrVGPField() As String = {"Source", "Item", "Value", "Status"}
    Private ReadOnly arrVGPKeyType() As Short = {adVarWChar, adVarWChar, adInteger, adVarWChar}
    Private ReadOnly arrRefField() As String = {"LastDate", "Ref", "Value"}
    Private ReadOnly arrRefKeyType() As Short = {adDate, adInteger, adReal}
    ''' <summary>
    ''' Stays Nothing until CreateCustomDatabase2 fills it, so that method treats Nothing as meaning
    ''' setup has not happened yet. Before setup, SaveToCustomDatabase2 fails on .Length and returns
    ''' the error as text.
    ''' </summary>
    Private arrCustomField() As String = Nothing
    Private arrMySQLField() As String = Nothing
    Private ReadOnly arrTransformField() As String = {"Source", "RateDevice", "RateSensitivity", "RateInterval", "AccumDevice", "AccumReset", "AccumMidnight", "Expression", "FilterSensitivity"}
    Private ReadOnly arrTransformKeyType() As Short = {adVarWChar, adInteger, adVarWChar, adInteger, adVarWChar, adInteger, adVarWChar, adVarWChar, adVarWChar}
    Private ReadOnly arrSignField() As String = {"Ref", "SignRow", "SignColor", "SignDuration", "SignImageScale", "SignText"}
    Private ReadOnly arrSignKeyType() As Short = {adInteger, adInteger, adVarWChar, adInteger, adInteger, adVarWChar}
    Private ReadOnly arrBeaconField() As String = {"Ref", "BeaconTimeout", "BeaconRSSI"}
    Private ReadOnly arrBeaconKeyType() As Short = {adInteger, adInteger, adInteger}
    ''' <summary>
    ''' Prefix joined with a file path to form the SQLite connection strings in
    ''' CreateDatabaseEnvironment.
    ''' </summary>
    Private Const DBProviderSQLite As String = "Data Source="
    Private DBProvider As String
    ' MQTT
    Private sDatabase As String
    Private sConnectionStringSQLite As String
    Private SchemaList As List(Of String)
    Private SchemaListRef As List(Of String)
    Private SchemaListVGP As List(Of String)
    Private SchemaListTransform As List(Of String)
    Private SchemaListSign As List(Of String)
    Private SchemaListBeacon As List(Of String)
    ''' <summary>
    ''' Set only when CreateDatabaseEnvironment has to create the history file.
    ''' </summary>
    Private bNewHistoryDatabase As Boolean = False
    Private bNewCustomDatabase As Boolean = False
    ' History/Custom
    Private sDatabaseHistory As String
    Private sConnectionStringHistory As String
    Private sConnectionStringMySQL As String
    Private sConnectionStringSQLServer As String
    Private SchemaListHistory As List(Of String)
    Private SchemaListCustom As List(Of String)
    Private SchemaListMySQL As List(Of String)
    Private SchemaListSQLServer As List(Of String)
    Private arrCustomKeyType() As Short
    Private arrMySQLKeyType() As Short
    ''' <summary>
    ''' iSequence is seeded from GetLastHistoryRecord. iCustomSequence is seeded from
    ''' GetLastCustomRecord and then raised by one before each custom insert, so if seeding returns
    ''' 41 the next custom row gets Sequence 42.
    ''' </summary>
    Private iSequence As Long = 0
    Private iCustomSequence As Long = 0
    ' Database migration
    Private bRebuildTable As Boolean = False
    Private bChangeVarToReal As Boolean = False
    Private missingDevices As New List(Of MqttReport)

    ''' <summary>
    ''' Builds the custom column list with Sequence (integer) and LastDate (date) first, followed by
    ''' each caller field as text. For example, fields {"A","B"} give Sequence, LastDate, A, B, a
    ''' length of 4. The work runs only once: later calls are ignored even if they pass different
    ''' fields, and the result is always an empty string.
    ''' </summary>
    Public Function CreateCustomDatabase2(ByVal arrFields() As String) As String
        If arrCustomField Is Nothing Then
            ' The upper bound is arrFields.Length + 1, so the array length is the field count plus
            ' the two fixed columns.
            ReDim arrCustomField(arrFields.Length + 1 + 1 - 1)
            ReDim arrCustomKeyType(arrFields.Length + 1 + 1 - 1)
            arrCustomField(0) = "Sequence"
            arrCustomKeyType(0) = adInteger
            arrCustomField(1) = "LastDate"
            arrCustomKeyType(1) = adDate
            For i As Integer = 0 To arrFields.Length() - 1
                arrCustomField(i + 2) = arrFields(i)
                arrCustomKeyType(i + 2) = adVarWChar
            Next
            SchemaListCustom = New List(Of String)
            ' The existing custom schema is read from the history database before the table is
            ' created, and the sequence is seeded only after that.
            GetSchema(sConnectionStringHistory, SchemaListCustom)
            CreateCustomTable()
            iCustomSequence = GetLastCustomRecord()
        End If
        Return ""
    End Function

    Public Function SaveToCustomDatabase2(ByVal arrValue() As String) As String
        Try
            ' Callers pass values only for their own fields, because Sequence and LastDate are
            ' filled in here. That is why 2 is added: with fields A and B, arrValue must hold
            ' exactly 2 values.
            If arrValue.Length + 2 <> arrCustomField.Length Then
                Return "List of values length does not match fields in custom database for " + Join(arrValue, ",")
            End If
            iCustomSequence = iCustomSequence + 1
            Dim sSQL As New StringBuilder
            sSQL.Append("INSERT INTO ")
            sSQL.Append(MQTT_CUSTOM_TABLE)
            sSQL.Append(" (")
            sSQL.Append("Sequence")
            ' Starts at 1 because Sequence, at index 0, was appended just above.
            For i As Integer = 1 To arrCustomField.Length - 1
                sSQL.Append(",")
                sSQL.Append(arrCustomField(i))
            Next
            sSQL.Append(")")
            sSQL.Append(" Values (")
            ' Sequence is written as a bare number. LastDate is quoted and taken from
            ' StdTime(Now), so it records the time of the insert.
            sSQL.Append(iCustomSequence)
            sSQL.Append(",")
            sSQL.Append(Quote)
            sSQL.Append(StdTime(Now))
            sSQL.Append(Quote)
            For i As Integer = 0 To arrValue.Length - 1
                sSQL.Append(",")
                sSQL.Append(Quote)
                ' Doubling single quotes keeps a value inside one SQL literal; for example, it's
                ' becomes 'it''s'. Custom values are stored as typed, without the ^1/^2 mapping
                ' used for sources.
                sSQL.Append(Replace(arrValue(i), "'", "''"))
                sSQL.Append(Quote)
            Next
            sSQL.Append(")")

            HistoryExecuteCommand(sSQL.ToString)

            sSQL = Nothing
            Return ""
        Catch ex As Exception
            ' Errors are returned as text instead of thrown, so an empty string means the row was
            ' written.
            Return "SaveToCustomDatabase " + Join(arrValue, ",") + " " + ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Runs setup in a fixed order. It first sets paths and connection strings, then creates a
    ''' missing history file, then either creates the main file or loads every schema when the file
    ''' already exists. After that it creates or rebuilds the tables and seeds the history sequence.
    ''' External database setup comes last.
    ''' </summary>
    Public Sub CreateDatabaseEnvironment()
        Try
            SetConnectionString()
            sDatabase = gDataPath & "zalreVex.db"
            sConnectionStringSQLite = DBProviderSQLite & gDataPath & "zalreVex.db;Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
            SchemaList = New List(Of String) ' Setup array to hold database structure
            SchemaListRef = New List(Of String) ' To create and access index fields
            SchemaListVGP = New List(Of String) ' To create and access index fields
            SchemaListTransform = New List(Of String)
            SchemaListSign = New List(Of String)
            SchemaListBeacon = New List(Of String)

            sDatabaseHistory = gHistoryPath & "zalreVexhistory.db"
            sConnectionStringHistory = DBProviderSQLite & gHistoryPath & "zalreVexhistory.db;Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
            SchemaListHistory = New List(Of String)
            ' When the main file is new, GetAllSchema is skipped, so every schema list stays empty
            ' even if the history file already existed.
            If Not System.IO.File.Exists(sDatabaseHistory) Then
                SqliteConnection.CreateFile(sDatabaseHistory)
                bNewHistoryDatabase = True
            End If

            If Not System.IO.File.Exists(sDatabase) Then
                SqliteConnection.CreateFile(sDatabase)
            Else
                GetAllSchema()
            End If
            CreateMqttTable() ' Create table in zalreVex database if it doesn't exist
            ' RebuildRefTable runs here, before the CreateRefTable call further down.
            If bRebuildTable Then
                RebuildMQTTTable()
            End If
            If bChangeVarToReal Then
                RebuildRefTable()
            End If
            CreateVGPTable()
            CreateTransformTable()
            CreateSignTable()
            CreateBeaconTable()
            CreateHistoryTable() ' Create table in zalreVexhistory database if it doesn't exist
            CreateRefTable()
            ' This cleanup runs only after MQTT_MESSAGE is known to exist.
            ExecuteCommand("delete from MQTT_MESSAGE where ref =''") ' Remove old version Value trigger with no Ref
            iSequence = GetLastHistoryRecord() ' Retrieve last sequence number 
            ' External MySQL or SQL Server setup runs only after the local tables and the sequence
            ' are ready.
            If gExternalDatabase = ExternalDatabaseOption.MySQL Then
                CreateMySQL()
            ElseIf gExternalDatabase = ExternalDatabaseOption.SQLServer Then
                CreateSQLServer()
            End If
        Catch ex As Exception
            ' Any exception stops the remaining steps; it is only logged, not rethrown.
            hsWritelogEx(PLUGIN_NAME, "CreateDatabaseEnvironment Main", ex)
        End Try
    End Sub

    ''' <summary>
    ''' SchemaListHistory and SchemaListRef are read from the history connection; the other four
    ''' lists are read from the main database.
    ''' </summary>
    Private Sub GetAllSchema()
        GetSchema(sConnectionStringSQLite, SchemaList)
        GetSchema(sConnectionStringHistory, SchemaListHistory)
        GetSchema(sConnectionStringHistory, SchemaListRef)
        GetSchema(sConnectionStringSQLite, SchemaListVGP)
        GetSchema(sConnectionStringSQLite, SchemaListTransform)
        GetSchema(sConnectionStringSQLite, SchemaListSign)
        GetSchema(sConnectionStringSQLite, SchemaListBeacon)
    End Sub

#Region "Rebuild"
    ''' <summary>
    ''' Rebuilds tblRef under the current column types. The old table is renamed, SchemaListRef is
    ''' cleared so CreateRefTable works from an empty list instead of the schema read before the
    ''' rename, the three columns are copied across, the old table is dropped and the schema is
    ''' reloaded.
    ''' </summary>
    Private Sub RebuildRefTable()
        ExecuteHistoryCommand("ALTER TABLE tblRef RENAME TO tblRefOld")
        SchemaListRef.Clear()
        CreateRefTable()
        ' Only LastDate, Ref and Value are copied. The copied values take the new table's declared
        ' types, such as adReal for Value in arrRefKeyType.
        ExecuteHistoryCommand("INSERT INTO tblRef (" & "LastDate" & "," & "Ref" & "," & "Value" & ") SELECT " & "LastDate" & "," & "Ref" & "," & "Value" & " FROM tblRefOld")
        ExecuteHistoryCommand("DROP TABLE tblRefOld")
        GetSchema(sConnectionStringHistory, SchemaListRef)
    End Sub

    ''' <summary>
    ''' The receive and send dictionaries are loaded from the old table before the DROP. Without
    ''' that step, every row would be lost instead of written back into the recreated table.
    ''' </summary>
    Private Sub RebuildMQTTTable()
        PopulateMqttReceiveDictionary(False)
        GetMQTTSend(False)
        ExecuteCommand("DROP TABLE MQTT_MESSAGE")
        SchemaList.Clear()
        GetSchema(sConnectionStringSQLite, SchemaList)
        CreateMqttTable()
        ' The push and the lock reset bracket the rewrite. The pop and Set below run even if
        ' saving fails, because each record's errors are caught and logged.
        gReceiveProtected.Push(-19)
        MQTTReceiveDictionaryLock.Reset()
        Try
            For Each oReport As MqttReport In MQTTReceiveDictionary.Values
                Try
                    ' ElevateKeys is cleared on each record before it is written back, so no
                    ' rebuilt row keeps its old value.
                    oReport.ElevateKeys = ""
                    SaveReceive(oReport)
                Catch ex As Exception
                    hsWritelogEx(PLUGIN_NAME, "RebuildMQTTTable " & oReport.Source, ex)
                End Try
            Next
        Catch
        End Try
        gReceiveProtected2 = -19
        ' Pop is guarded by Count because Pop on an empty stack throws.
        If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
        MQTTReceiveDictionaryLock.Set()
        ' The same bracket wraps the send dictionary. Those records go through SaveNonPlugin, so
        ' they are keyed by Ref and skipped when the Ref is -1 or the device belongs to this
        ' plugin.
        gSendProtected.Push(-19)
        MQTTSendDictionaryLock.Reset()
        Try
            For Each oReport As MqttReport In MQTTSendDictionary.Values
                Try
                    oReport.ElevateKeys = ""
                    SaveNonPlugin(oReport)
                Catch ex As Exception
                    hsWritelogEx(PLUGIN_NAME, "RebuildMQTTTable " & oReport.Ref.ToString, ex)
                End Try
            Next
        Catch
        End Try
        If gSendProtected.Count > 0 Then gSendProtected.Pop()
        MQTTSendDictionaryLock.Set()
    End Sub

#End Region

#Region "MQTT VGP"
    ''' <summary>
    ''' Replaces every stored VGP row for a source. Sources are stored with ' mapped to ^1 and "
    ''' mapped to ^2, so a'b"c is saved as a^1b^2c. Every lookup must apply the same mapping to
    ''' match.
    ''' </summary>
    Public Sub SaveVGP(ByVal sSource As String, ByVal VGPList As Dictionary(Of String, VGPItem))
        Dim sSourceNew As String
        If sSource <> "" Then
            sSourceNew = Replace(Replace(sSource, Quote, "^1"), """", "^2")
        Else
            sSourceNew = ""
        End If
        ' An empty source becomes '' and so deletes and inserts under an empty Source.
        Dim sSQL As String = "DELETE FROM MQTT_VGP WHERE Source=" & Quote & sSourceNew & Quote
        Try
            ExecuteCommand(sSQL) 'delete any existing VGP list for this source
            Dim sVGPSQL As New StringBuilder
            ' Writes one row per dictionary entry, with the key in Item. An empty dictionary only
            ' deletes.
            For Each oItem As KeyValuePair(Of String, VGPItem) In VGPList
                sVGPSQL.Clear()
                sVGPSQL.Append("INSERT INTO ")
                sVGPSQL.Append("MQTT_VGP")
                sVGPSQL.Append(" (Source, Item, Value, Status)")
                sVGPSQL.Append(" Values (" & Quote)
                sVGPSQL.Append(sSourceNew)
                sVGPSQL.Append(Quote & "," & Quote)
                If oItem.Key <> "" Then sVGPSQL.Append(Replace(Replace(oItem.Key, Quote, "^1"), """", "^2"))
                ' HSValue is written unquoted, as a number with a point for its decimals.
                sVGPSQL.Append(Quote & "," & oItem.Value.HSValue.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Quote)
                ' Status holds the control and status text joined by a semicolon, for example
                ' On;Active. It gets the same ^1/^2 mapping as the source.
                Dim sTemp As String = oItem.Value.HSControl + ";" + oItem.Value.HSStatus
                sVGPSQL.Append(Replace(Replace(sTemp, Quote, "^1"), """", "^2"))
                sVGPSQL.Append(Quote & ")")
                ExecuteCommand(sVGPSQL.ToString)
            Next
            sVGPSQL = Nothing
        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "SaveVGP " & sSource, ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Removes MQTT_MESSAGE rows with Accept=0 and Reject=0 and either Chart=0 or
    ''' PluginDevice&gt;0. The VGP and transform rows go first, because their subqueries select
    ''' sources from MQTT_MESSAGE; deleting the messages first would leave those subqueries empty
    ''' and the child rows behind.
    ''' </summary>
    Public Sub DeleteUnassociated()
        Dim sQual As String = " WHERE (" & "Accept=0 AND Reject=0 AND (Chart=0 OR PluginDevice>0))"
        Dim sSQL As String = "DELETE FROM " & "MQTT_VGP" & " WHERE Source IN (SELECT Source FROM " & "MQTT_MESSAGE" & sQual & ")"
        ExecuteCommand(sSQL) ' Delete any VGP list
        sSQL = "DELETE FROM " & "tblTransform" & " WHERE Source IN (SELECT Source FROM " & "MQTT_MESSAGE" & sQual & ")"
        ExecuteCommand(sSQL) ' Delete any transform
        sSQL = "DELETE FROM " & "MQTT_MESSAGE" & sQual
        ExecuteCommand(sSQL)
    End Sub

    ''' <summary>
    ''' A Ref of -1 means there is no device, so nothing is deleted.
    ''' </summary>
    Public Sub DeleteRefRecord(ByVal iRef As Integer)
        If iRef = -1 Then Exit Sub
        Dim sSQL As String = "DELETE FROM " & "MQTT_MESSAGE" & " WHERE Ref=" & iRef.ToString()
        Try
            ExecuteCommand(sSQL)
        Catch
        End Try
    End Sub

    Public Sub DeleteSourceRecord(ByVal sSource As String)
        If sSource = "" Then Exit Sub
        ' The source is mapped with ^1/^2 in the same way as on save, so the WHERE clause matches
        ' the stored text.
        Dim sSQL As String = "DELETE FROM " & "MQTT_MESSAGE" & " WHERE Source='" + Replace(Replace(sSource, Quote, "^1"), """", "^2") & Quote
        Try
            ExecuteCommand(sSQL)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Either key or both may be given. A non-empty source clears MQTT_MESSAGE, tblTransform and
    ''' MQTT_VGP; a Ref other than -1 clears MQTT_MESSAGE, tblSign and tblBeacon. Each delete has
    ''' its own Try, so one failure does not skip the rest.
    ''' </summary>
    Public Sub DeleteFromDatabase(ByVal iRef As Integer, ByVal sSource As String)
        Dim sSQL As String
        If sSource <> "" Then
            Dim sQual As String = " WHERE Source=" & Quote & Replace(Replace(sSource, Quote, "^1"), """", "^2") & Quote
            sSQL = "DELETE FROM " & "MQTT_MESSAGE" & sQual
            Try
                ExecuteCommand(sSQL)
            Catch
            End Try
            Try
                sSQL = "DELETE FROM " & "tblTransform" & sQual
                ExecuteCommand(sSQL)
            Catch
            End Try
            Try
                sSQL = "DELETE FROM " & "MQTT_VGP" & sQual
                ExecuteCommand(sSQL) ' Delete any VGP entries
            Catch
            End Try
        End If
        If iRef <> -1 Then
            sSQL = "DELETE FROM " & "MQTT_MESSAGE" & " WHERE Ref=" & iRef.ToString()
            Try
                ExecuteCommand(sSQL)
            Catch
            End Try
            sSQL = "DELETE FROM " & "tblSign" & " WHERE Ref=" & iRef.ToString()
            Try
                ExecuteCommand(sSQL)
            Catch

            End Try
            sSQL = "DELETE FROM " & "tblBeacon" & " WHERE Ref=" & iRef.ToString()
            Try
                ExecuteCommand(sSQL)
            Catch

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Keeps one transform row per source by deleting and then inserting. The columns follow
    ''' arrTransformField order. RateSensitivity, AccumMidnight, Expression and FilterSensitivity
    ''' are quoted, while RateDevice, RateInterval, AccumDevice and AccumReset are written bare.
    ''' </summary>
    Public Sub SaveTransform(ByVal sSource As String, ByVal oTransform As Transform)
        If sSource = "" Then Exit Sub
        Dim sSQL As String = "DELETE FROM " & "tblTransform" & " WHERE Source='" + Replace(Replace(sSource, Quote, "^1"), """", "^2") & Quote
        Try
            ExecuteCommand(sSQL)
            Dim sTransformSQL As New StringBuilder
            sTransformSQL.Append("INSERT INTO ")
            sTransformSQL.Append("tblTransform")
            sTransformSQL.Append(" (")
            sTransformSQL.Append("Source")
            sTransformSQL.Append(",")
            sTransformSQL.Append("RateDevice")
            sTransformSQL.Append(",")
            sTransformSQL.Append("RateSensitivity")
            sTransformSQL.Append(",")
            sTransformSQL.Append("RateInterval")
            sTransformSQL.Append(",")
            sTransformSQL.Append("AccumDevice")
            sTransformSQL.Append(",")
            sTransformSQL.Append("AccumReset")
            sTransformSQL.Append(",")
            sTransformSQL.Append("AccumMidnight")
            sTransformSQL.Append(",")
            sTransformSQL.Append("Expression")
            sTransformSQL.Append(",")
            sTransformSQL.Append("FilterSensitivity")
            sTransformSQL.Append(")")
            sTransformSQL.Append(" Values (")
            sTransformSQL.Append(Quote)
            sTransformSQL.Append(Replace(Replace(sSource, Quote, "^1"), """", "^2"))
            sTransformSQL.Append(Quote)
            sTransformSQL.Append(",")
            sTransformSQL.Append(oTransform.RateDevice.ToString())
            sTransformSQL.Append(",")
            sTransformSQL.Append(Quote)
            sTransformSQL.Append(oTransform.RateSensitivity.ToString())
            sTransformSQL.Append(Quote)
            sTransformSQL.Append(",")
            ' CInt converts RateInterval before it is written. A fractional value is rounded with
            ' halves going to even, so 2.5 is stored as 2.
            sTransformSQL.Append(CInt(oTransform.RateInterval).ToString())
            sTransformSQL.Append(",")
            sTransformSQL.Append(oTransform.AccumDevice.ToString())
            sTransformSQL.Append(",")
            sTransformSQL.Append(oTransform.AccumReset.ToString())
            sTransformSQL.Append(",")
            sTransformSQL.Append(Quote)
            sTransformSQL.Append(oTransform.AccumMidnight.ToString())
            sTransformSQL.Append(Quote)
            sTransformSQL.Append(",")
            sTransformSQL.Append(Quote)
            ' Expression keeps its quotes by doubling them rather than by the ^1/^2 mapping, so it
            ' reads back exactly as typed.
            sTransformSQL.Append(Replace(oTransform.Expression, "'", "''"))
            sTransformSQL.Append(Quote)
            sTransformSQL.Append(",")
            sTransformSQL.Append(Quote)
            sTransformSQL.Append(oTransform.FilterSensitivity.ToString())
            sTransformSQL.Append(Quote)
            sTransformSQL.Append(")")
            ExecuteCommand(sTransformSQL.ToString)
            sTransformSQL = Nothing
        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "SaveTransform " & sSource, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps one sign row per Ref. Row, Duration and ImageScale are written bare, while Color and
    ''' Text are quoted.
    ''' </summary>
    Public Sub SaveSign(ByVal iRef As Integer, ByVal oSign As Sign)
        Dim sSQL As String = "DELETE FROM " & "tblSign" & " WHERE Ref=" & iRef.ToString()
        Try
            ExecuteCommand(sSQL)
            Dim sSignSQL As New StringBuilder
            sSignSQL.Append("INSERT INTO ")
            sSignSQL.Append("tblSign")
            sSignSQL.Append(" (")
            sSignSQL.Append("Ref")
            sSignSQL.Append(",")
            sSignSQL.Append("SignRow")
            sSignSQL.Append(",")
            sSignSQL.Append("SignColor")
            sSignSQL.Append(",")
            sSignSQL.Append("SignDuration")
            sSignSQL.Append(",")
            sSignSQL.Append("SignImageScale")
            sSignSQL.Append(",")
            sSignSQL.Append("SignText")
            sSignSQL.Append(")")
            sSignSQL.Append(" Values (")
            sSignSQL.Append(iRef.ToString())
            sSignSQL.Append(",")
            sSignSQL.Append(oSign.Row.ToString())
            sSignSQL.Append(",")
            sSignSQL.Append(Quote)
            ' A Nothing color is stored as FFFFFF, and a Nothing text at the Text step below is
            ' stored as an empty string.
            If oSign.Color Is Nothing Then
                sSignSQL.Append("FFFFFF")
            Else
                sSignSQL.Append(Replace(oSign.Color, "'", "''"))
            End If
            sSignSQL.Append(Quote)
            sSignSQL.Append(",")
            sSignSQL.Append(oSign.Duration.ToString())
            sSignSQL.Append(",")
            sSignSQL.Append(oSign.ImageScale.ToString())
            sSignSQL.Append(",")
            sSignSQL.Append(Quote)
            If Not oSign.Text Is Nothing Then sSignSQL.Append(Replace(oSign.Text, "'", "''"))
            sSignSQL.Append(Quote)
            sSignSQL.Append(")")
            ExecuteCommand(sSignSQL.ToString)
            sSignSQL = Nothing
        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "SaveSign " & iRef.ToString, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps one beacon row per Ref, taken from the report. The timeout is written bare and the
    ''' RSSI is quoted.
    ''' </summary>
    Public Sub SaveBeacon(ByVal oMQTT As MqttReport)
        Dim iRef As Integer = oMQTT.Ref
        Dim sSQL As String = "DELETE FROM " & "tblBeacon" & " WHERE Ref=" & iRef.ToString()
        Try
            ExecuteCommand(sSQL)
            Dim sBeaconSQL As New StringBuilder
            sBeaconSQL.Append("INSERT INTO ")
            sBeaconSQL.Append("tblBeacon")
            sBeaconSQL.Append(" (")
            sBeaconSQL.Append("Ref")
            sBeaconSQL.Append(",")
            sBeaconSQL.Append("BeaconTimeout")
            sBeaconSQL.Append(",")
            sBeaconSQL.Append("BeaconRSSI")
            sBeaconSQL.Append(")")
            sBeaconSQL.Append(" Values (")
            sBeaconSQL.Append(iRef.ToString())
            sBeaconSQL.Append(",")
            sBeaconSQL.Append(oMQTT.BeaconTimeout.ToString())
            sBeaconSQL.Append(",")
            sBeaconSQL.Append(Quote)
            sBeaconSQL.Append(oMQTT.BeaconRSSI.ToString())
            sBeaconSQL.Append(Quote)
            sBeaconSQL.Append(")")
            ExecuteCommand(sBeaconSQL.ToString)
            sBeaconSQL = Nothing
        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "SaveBeacon " & iRef.ToString, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves a report keyed by Ref. Reports with Ref -1, or whose device Interface property equals
    ''' PLUGIN_NAME, are skipped; the second case is logged. An existing row for that Ref is
    ''' updated, otherwise a new row is added.
    ''' </summary>
    Public Sub SaveNonPlugin(ByVal oMqtt As MqttReport)
        If oMqtt.Ref = -1 Then Exit Sub
        If hs.GetPropertyByRef(oMqtt.Ref, EProperty.Interface) = PLUGIN_NAME Then
            hsWritelog(PLUGIN_NAME, "SaveNonPlugin for Ref " & oMqtt.Ref.ToString & " Topic " & oMqtt.Source & " not saved because it it owned by " & PLUGIN_NAME)
            Exit Sub
        End If
        If MessageRefExists(oMqtt.Ref.ToString) Then
            UpdateRecord(oMqtt, "Ref")
        Else
            AddRecord(oMqtt)
        End If
    End Sub

    ''' <summary>
    ''' Saves a report keyed by Source, and an empty source is ignored. The VGP list is written only
    ''' when VGPIsDirty is set, and the flag is cleared afterwards, so repeated saves do not rewrite
    ''' MQTT_VGP.
    ''' </summary>
    Public Sub SaveReceive(ByVal oMqtt As MqttReport)
        If oMqtt.Source = "" Then Exit Sub
        If MessageSourceExists(oMqtt.Source) Then
            UpdateRecord(oMqtt, "Source")
        Else
            AddRecord(oMqtt)
        End If
        If oMqtt.VGPIsDirty Then
            SaveVGP(oMqtt.Source, oMqtt.GetVGP)
            oMqtt.VGPIsDirty = False
        End If
    End Sub

End Module
