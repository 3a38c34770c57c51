Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Threading

Partial Module Database

    ''' <summary>
    ''' Builds one UPDATE for a MQTT_MESSAGE row that rewrites every stored column of the report.
    ''' When sKey is "Ref", the row is matched by the numeric Ref; for any other key, it is matched
    ''' by the encoded Source text. The statement text is assembled by hand in a StringBuilder and
    ''' run through ExecuteCommand.
    ''' </summary>
    Private Sub UpdateRecord(ByVal oMqtt As MqttReport, sKey As String)
        ' A Ref key needs a Ref of zero or more, and any other key needs a non-empty Source. If
        ' the required key is missing, nothing is written and nothing is logged.
        If sKey = "Ref" Then
            If oMqtt.Ref < 0 Then Exit Sub
        Else
            If oMqtt.Source Is Nothing OrElse oMqtt.Source = "" Then Exit Sub
        End If

        Dim sSql As String = ""
        Try
            Dim sb As New Text.StringBuilder
            ' A missing Regex array becomes pattern "", replacement "" and match "0", so the
            ' Regex(0) to Regex(2) reads below cannot go out of range.
            If oMqtt.Regex Is Nothing Then oMqtt.Regex = {"", "", "0"}
            sb.Append("UPDATE ")
            sb.Append("MQTT_MESSAGE")
            sb.Append(" SET ")
            sb.Append("Source='")
            ' Source, Topic, Payload and Template store a single quote as ^1 and a double quote as
            ' ^2, so the literal holds no quote characters. For example, it's "x" is stored as
            ' it^1s ^2x^2. ReadVGP and ReadTransform use the same pairs.
            sb.Append(Replace(Replace(oMqtt.Source, "'", "^1"), """", "^2"))
            sb.Append("',Topic='")
            sb.Append(Replace(Replace(oMqtt.Topic, "'", "^1"), """", "^2"))
            sb.Append("',Payload='")
            sb.Append(Replace(Replace(oMqtt.Payload, "'", "^1"), """", "^2"))
            sb.Append("',Template='")
            sb.Append(Replace(Replace(oMqtt.Template, "'", "^1"), """", "^2"))
            sb.Append("',Pattern='")
            ' The regex pattern and replacement use ~1 and ~2 instead of ^1 and ^2. Whatever reads
            ' them back must reverse that pair, not the ^ pair.
            sb.Append(Replace(Replace(oMqtt.Regex(0), "'", "~1"), """", "~2"))
            sb.Append("',Replace='")
            sb.Append(Replace(Replace(oMqtt.Regex(1), "'", "~1"), """", "~2"))
            sb.Append("',Match='")
            ' Match, ElevateKeys, RefList and Tag are stored verbatim, with single quotes doubled
            ' as standard SQL escaping.
            sb.Append(Replace(oMqtt.Regex(2), "'", "''"))
            sb.Append("',LastDate=")
            ' The date literal is the StdTime text with Pound placed on each side.
            sb.Append(Pound)
            sb.Append(hsCommon.StdTime(oMqtt.LastDate))
            sb.Append(Pound)
            sb.Append(",Reject=")
            ' Every Boolean column goes through SQLBoolean, so flags are written in one form for
            ' both UPDATE and INSERT.
            sb.Append(SQLBoolean(oMqtt.Reject))
            sb.Append(",Express=")
            sb.Append(SQLBoolean(oMqtt.Express))
            sb.Append(",Elevate=")
            sb.Append(oMqtt.Elevate.ToString)
            sb.Append(",ElevateKeys='")
            sb.Append(Replace(oMqtt.ElevateKeys, "'", "''"))
            sb.Append("',URIEncode=")
            sb.Append(oMqtt.URIEncode.ToString)
            sb.Append(",Accept=")
            sb.Append(SQLBoolean(oMqtt.Accept))
            sb.Append(",RetainFlag=")
            sb.Append(SQLBoolean(oMqtt.Retain))
            sb.Append(",PluginDevice=")
            sb.Append(oMqtt.PluginDevice.ToString)
            sb.Append(",Subscribe=")
            sb.Append(SQLBoolean(oMqtt.Subscribe))
            sb.Append(",Chart=")
            ' Chart and InfluxDB share the Chart column as a two-bit number: 1 means chart only, 2
            ' means InfluxDB only, 3 means both and 0 means neither. AddRecord writes the same
            ' codes, so the two must change together.
            If oMqtt.Chart Then
                If oMqtt.InfluxDB Then
                    sb.Append("3")
                Else
                    sb.Append("1")
                End If
            Else
                If oMqtt.InfluxDB Then
                    sb.Append("2")
                Else
                    sb.Append("0")
                End If
            End If
            sb.Append(",History=")
            sb.Append(SQLBoolean(oMqtt.History))
            sb.Append(",StorePayload=")
            sb.Append(oMqtt.StorePayload.ToString)
            sb.Append(",Ref=")
            sb.Append(oMqtt.Ref.ToString)
            sb.Append(",ChangeType=")
            sb.Append(oMqtt.ChangeType.ToString)
            sb.Append(",Misc=")
            ' Misc is appended unquoted and without ToString, so its text must already form a
            ' valid SQL value.
            sb.Append(oMqtt.Misc)
            sb.Append(",QOS=")
            sb.Append(oMqtt.QOS.ToString)
            sb.Append(",StatusType=")
            sb.Append(oMqtt.StatusType.ToString)
            sb.Append(",Broker=")
            sb.Append(oMqtt.Broker.ToString)
            sb.Append(",RefList='")
            sb.Append(Replace(oMqtt.RefList, "'", "''"))
            sb.Append("',Energy=")
            sb.Append(oMqtt.Energy.ToString)
            sb.Append(",VgpMax=")
            sb.Append(oMqtt.VgpMax.ToString)
            sb.Append(",Tag='")
            sb.Append(Replace(oMqtt.Tag, "'", "''"))
            sb.Append("',MinSecs=")
            sb.Append(oMqtt.MinSecs.ToString)
            sb.Append(" ")
            sb.Append(" WHERE ")
            sb.Append("(")

            ' With the Ref key, Ref also appears in the SET list and is rewritten with its own
            ' value. With the Source key, the WHERE literal uses the same ^1/^2 encoding as the
            ' stored Source, so it matches rows that AddRecord wrote.
            If sKey = "Ref" Then
                sb.Append("Ref")
                sb.Append("=")
                sb.Append(oMqtt.Ref.ToString)
                sb.Append(")")
            Else
                sb.Append("Source")
                sb.Append("='")
                sb.Append(Replace(Replace(oMqtt.Source, "'", "^1"), """", "^2"))
                sb.Append("')")
            End If

            sSql = sb.ToString

            ' The affected-row count is discarded, so an update that matches no row passes
            ' silently and does not insert one. ExecuteCommand logs and swallows its own database
            ' errors.
            Dim iResult As Integer = ExecuteCommand(sSql)
            sb = Nothing
        Catch ex As Exception
            ' sSql is still empty if the failure happened before the statement text was complete.
            hsCommon.hsWritelog(PLUGIN_NAME, "UpdateRecord Key=" & oMqtt.Source & ", Ref=" & oMqtt.Ref.ToString & " " & ex.ToString & " | SQL=" & sSql)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one new MQTT_MESSAGE row using the same encodings and Chart codes as UpdateRecord.
    ''' No check is made for an existing row; MessageSourceExists and MessageRefExists in the schema
    ''' code perform that query.
    ''' </summary>
    Private Sub AddRecord(ByVal oMQTT As MqttReport)
        Try
            Dim sb As New Text.StringBuilder
            If oMQTT.Regex Is Nothing Then oMQTT.Regex = {"", "", "0"}
            sb.Append("INSERT INTO ")
            sb.Append("MQTT_MESSAGE")
            ' The column list order must match the value order appended below. Here Chart follows
            ' StatusType and MinSecs precedes Tag, which differs from the order of the SET list in
            ' UpdateRecord.
            sb.Append(" (Source, Topic, Payload, Template, Pattern, Replace, Match, LastDate, Reject, Express, Elevate, ElevateKeys, URIEncode, ")
            sb.Append("Accept, RetainFlag, PluginDevice, Subscribe, History, StorePayload, Ref, Misc, QOS, StatusType, " _
                      & "Chart, ChangeType, Broker, RefList, Energy, VgpMax, MinSecs, Tag)")
            sb.Append(" Values ('")
            sb.Append(Replace(Replace(oMQTT.Source, "'", "^1"), """", "^2"))
            sb.Append("','")
            sb.Append(Replace(Replace(oMQTT.Topic, "'", "^1"), """", "^2"))
            sb.Append("','")
            sb.Append(Replace(Replace(oMQTT.Payload, "'", "^1"), """", "^2"))
            sb.Append("','")
            sb.Append(Replace(Replace(oMQTT.Template, "'", "^1"), """", "^2"))
            sb.Append("','")
            sb.Append(Replace(Replace(oMQTT.Regex(0), "'", "~1"), """", "~2"))
            sb.Append("','")
            sb.Append(Replace(Replace(oMQTT.Regex(1), "'", "~1"), """", "~2"))
            sb.Append("','")
            sb.Append(Replace(oMQTT.Regex(2), "'", "''"))
            sb.Append("',")
            sb.Append(Pound)
            sb.Append(hsCommon.StdTime(oMQTT.LastDate))
            sb.Append(Pound)

            sb.Append(",")
            sb.Append(SQLBoolean(oMQTT.Reject))
            sb.Append(",")
            sb.Append(SQLBoolean(oMQTT.Express))
            sb.Append(",")
            sb.Append(oMQTT.Elevate.ToString)
            sb.Append(",'")
            sb.Append(Replace(oMQTT.ElevateKeys, "'", "''"))
            sb.Append("',")
            sb.Append(oMQTT.URIEncode.ToString)
            sb.Append(",")
            sb.Append(SQLBoolean(oMQTT.Accept))
            sb.Append(",")
            sb.Append(SQLBoolean(oMQTT.Retain))
            sb.Append(",")
            sb.Append(oMQTT.PluginDevice.ToString)
            sb.Append(",")
            sb.Append(SQLBoolean(oMQTT.Subscribe))
            sb.Append(",")
            sb.Append(SQLBoolean(oMQTT.History))
            sb.Append(",")
            sb.Append(oMQTT.StorePayload.ToString)
            sb.Append(",")
            sb.Append(oMQTT.Ref.ToString)
            sb.Append(",")
            sb.Append(oMQTT.Misc.ToString)
            sb.Append(",")
            sb.Append(oMQTT.QOS.ToString)
            sb.Append(",")
            sb.Append(oMQTT.StatusType.ToString)
            sb.Append(",")
            If oMQTT.Chart Then
                If oMQTT.InfluxDB Then
                    sb.Append("3")
                Else
                    sb.Append("1")
                End If
            Else
                If oMQTT.InfluxDB Then
                    sb.Append("2")
                Else
                    sb.Append("0")
                End If
            End If
            sb.Append(",")
            sb.Append(oMQTT.ChangeType.ToString)
            sb.Append(",")
            sb.Append(oMQTT.Broker.ToString)
            sb.Append(",'")
            sb.Append(Replace(oMQTT.RefList, "'", "''"))
            sb.Append("',")
            sb.Append(oMQTT.Energy.ToString)
            sb.Append(",")
            sb.Append(oMQTT.VgpMax.ToString)
            sb.Append(",")
            sb.Append(oMQTT.MinSecs.ToString)
            sb.Append(",'")
            sb.Append(Replace(oMQTT.Tag, "'", "''"))
            sb.Append("')")

            Dim iResult As Integer = ExecuteCommand(sb.ToString)
            sb = Nothing
        Catch ex As Exception
            hsCommon.hsWritelog(PLUGIN_NAME, "AddRecord with source key" & oMQTT.Source & ", Ref " & oMQTT.Ref.ToString & " " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' The defaults are set before any database access. An empty source, a missing row or a failure
    ''' all return AccumReset 2, both devices -1, RateSensitivity 0.75, PerHour and
    ''' FilterSensitivity 1.
    ''' </summary>
    Public Function ReadTransform(sSource As String) As Transform
        ReadTransform.AccumReset = 2
        ReadTransform.AccumDevice = -1
        ReadTransform.AccumMidnight = 0
        ReadTransform.RateDevice = -1
        ReadTransform.RateSensitivity = 0.75
        ReadTransform.RateInterval = RateIntervals.PerHour
        ReadTransform.FilterSensitivity = 1
        ReadTransform.Expression = ""

        ' An empty source skips the query and returns the defaults unchanged.
        If sSource = "" Then
            Exit Function
        End If

        Dim sSql As String = "SELECT * FROM tblTransform WHERE Source='" &
                Replace(Replace(sSource, "'", "^1"), """", "^2") & "'"
        ' Waits out any backup copy before the SQLite file is opened.
        BackupUnderway()
        Try
            Using cn As New SqliteConnection
                Using cmd As New SqliteCommand(sSql, cn)
                    cn.ConnectionString = sConnectionStringSQLite
                    cn.Open()
                    Using dr As SqliteDataReader = cmd.ExecuteReader
                        Do While dr.Read
                            ' A NULL column takes the fallback given here, not the preset default.
                            ' A NULL RateDevice therefore reads as 0, not -1.
                            ReadTransform.RateDevice = IntegerNotNull(dr, "RateDevice", 0)
                            ReadTransform.RateSensitivity = DoubleNotNull(dr, "RateSensitivity", 0.75)
                            ReadTransform.RateInterval = IntegerNotNull(dr, "RateInterval", 0)
                            ReadTransform.AccumDevice = IntegerNotNull(dr, "AccumDevice", 0)
                            ReadTransform.AccumReset = IntegerNotNull(dr, "AccumReset", 0)
                            ' A negative stored AccumReset is treated as 2, the same value a
                            ' missing row gives.
                            If ReadTransform.AccumReset < 0 Then
                                ReadTransform.AccumReset = 2
                            End If
                            ReadTransform.AccumMidnight = DoubleNotNull(dr, "AccumMidnight", 0)
                            ' Any nonzero reset adds the source to AccumResetList once. Nothing
                            ' here removes it, so a source whose reset later becomes 0 stays in
                            ' the list.
                            If ReadTransform.AccumReset <> 0 Then
                                If Not AccumResetList.Contains(sSource) Then
                                    AccumResetList.Add(sSource)
                                End If
                            End If
                            ReadTransform.Expression = StringNotNull(dr, "Expression")
                            ReadTransform.FilterSensitivity = DoubleNotNull(dr, "FilterSensitivity", 1)
                            ' Only the first matching row is used. Leaving the function returns
                            ' the fields assigned so far.
                            Exit Function
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' If a read fails part-way, the fields already assigned keep their row values and the
            ' rest keep their defaults.
            hsCommon.hsWritelogEx("branelorMQTT Debug", "ReadTransform " & sSource, ex)
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Follows the same pattern as ReadTransform: default to white, duration 65535, row 1, scale
    ''' 100 and empty text, then overwrite from the first row for this Ref. A NULL column reads as 0
    ''' or an empty string, not as these defaults.
    ''' </summary>
    Public Function ReadSign(iRef As Integer) As Sign
        Dim sSQL As String = "SELECT * FROM tblSign WHERE Ref=" & iRef.ToString

        ReadSign.Color = "FFFFFF"
        ReadSign.Duration = 65535
        ReadSign.Row = 1
        ReadSign.Text = ""
        ReadSign.ImageScale = 100

        BackupUnderway()
        Try
            Using cn As New SqliteConnection
                Using cmd As New SqliteCommand(sSQL, cn)
                    cn.ConnectionString = sConnectionStringSQLite
                    cn.Open()
                    Using dr As SqliteDataReader = cmd.ExecuteReader
                        Do While dr.Read
                            ReadSign.Row = IntegerNotNull(dr, "SignRow", 0)
                            ReadSign.Color = StringNotNull(dr, "SignColor")
                            ReadSign.Duration = IntegerNotNull(dr, "SignDuration", 0)
                            ReadSign.ImageScale = IntegerNotNull(dr, "SignImageScale", 0)
                            ReadSign.Text = StringNotNull(dr, "SignText")
                            Exit Function
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "ReadSign " & iRef.ToString, ex)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Blocks the calling thread while gBackupUnderway is set, checking once a second. The inner
    ''' loop runs 0 To 50, which is 51 sleeps, or about 51 seconds. After that the flag is forced to
    ''' False and a log entry is written, which ends the outer loop.
    ''' </summary>
    Private Sub BackupUnderway()
        ' backups are held up when a resetaccumulator underway or save underway in client. Check we timeout here
        Dim i As Integer
        While gBackupUnderway
            For i = 0 To 50
                Thread.Sleep(1000)
                ' Another thread clearing the flag ends the wait at once, leaving both loops.
                If Not gBackupUnderway Then Exit While
            Next

            gBackupUnderway = False
            hsCommon.hsWritelog("branelorMQTT Debug", "Backup file copy exceeding 50 seconds")
        End While
    End Sub

    ''' <summary>
    ''' Assigns BeaconTimeout and BeaconRSSI on oMQTT from every row with this Ref. With several
    ''' rows, the last row's values remain. With none, the fields keep whatever they held.
    ''' </summary>
    Public Sub ReadBeacon(oMQTT As MqttReport)
        Dim iRef As Integer = oMQTT.Ref
        Dim sSQL As String = "SELECT * FROM tblBeacon WHERE Ref=" & iRef.ToString

        Dim oSign As Sign
        oSign.Color = "FFFFFF"
        oSign.Duration = 65535
        oSign.Row = 1
        oSign.Text = ""
        oSign.ImageScale = 100

        BackupUnderway()
        Try
            Using cn As New SqliteConnection
                Using cmd As New SqliteCommand(sSQL, cn)
                    cn.ConnectionString = sConnectionStringSQLite
                    cn.Open()
                    Using dr As SqliteDataReader = cmd.ExecuteReader
                        Do While dr.Read
                            With oMQTT
                                .BeaconTimeout = IntegerNotNull(dr, "BeaconTimeout", 0)
                                .BeaconRSSI = IntegerNotNull(dr, "BeaconRSSI", 0)
                            End With
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "ReadBeacon " & iRef.ToString, ex)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Loads all MQTT_VGP rows for one source. Each row maps an MQTT key to a control text, a
    ''' status text and a value. The method returns Nothing for an empty source, for no matching
    ''' rows and on any error.
    ''' </summary>
    Public Function ReadVGP(sSource As String) As VGPItem()
        Try
            Dim l_VGPItem() As VGPItem = Nothing
            Dim oVGP As VGPItem

            If sSource = "" Then Return l_VGPItem

            Dim sSql As String = "SELECT * FROM MQTT_VGP" & " WHERE " & "Source" & "='" &
                                 Replace(Replace(sSource, "'", "^1"), """", "^2") & "'"
            BackupUnderway()
            Dim iIndex As Integer = -1
            Using cn As New SqliteConnection
                Using cmd As New SqliteCommand(sSql, cn)
                    cn.ConnectionString = sConnectionStringSQLite
                    cn.Open()
                    Using dr As SqliteDataReader = cmd.ExecuteReader
                        Dim sKey As String
                        Dim aStatus() As String
                        Do While dr.Read
                            sKey = StringNotNull(dr, "Item")
                            ' Item is stored with the ^1/^2 quote encoding, and this reverses it.
                            If sKey <> "" Then sKey = Replace(Replace(sKey, "^1", "'"), "^2", """")
                            aStatus = StringNotNull(dr, "Status").Split(";"c)
                            ' Status holds "control;status". "A;B" gives control A and status B.
                            ' ";B" gives the Item key for both, dropping B. "A" alone gives A for
                            ' both. "A;B;C" is trimmed to two parts and then both become A.
                            If aStatus.Length = 2 Then
                                If aStatus(0) = "" Then
                                    aStatus(0) = sKey
                                    aStatus(1) = sKey
                                End If
                            Else
                                ReDim Preserve aStatus(1)
                                aStatus(1) = aStatus(0)
                            End If
                            If aStatus(0) <> "" Then aStatus(0) = Replace(Replace(aStatus(0), "^1", "'"), "^2", """")
                            If aStatus(1) <> "" Then aStatus(1) = Replace(Replace(aStatus(1), "^1", "'"), "^2", """")
                            ' Resets oVGP to its default before each row, so no field carries over
                            ' from the previous row.
                            oVGP = Nothing
                            oVGP.MQTTKey = sKey
                            oVGP.HSControl = aStatus(0)
                            oVGP.HSStatus = aStatus(1)
                            oVGP.HSValue = DoubleNotNull(dr, "Value", 0)

                            ' The array grows by one element per row through ReDim Preserve, and
                            ' iIndex always holds the last filled index.
                            iIndex += 1
                            ReDim Preserve l_VGPItem(iIndex)
                            l_VGPItem(iIndex) = oVGP
                        Loop
                    End Using
                End Using
            End Using
            ' No rows returns Nothing rather than an empty array, so callers test for Nothing, not
            ' for Length 0.
            If iIndex = -1 Then
                Return Nothing
            Else
                Return l_VGPItem
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "ReadVGP " & sSource, ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Runs a non-query against the history SQLite database and returns the affected-row count. It
    ''' returns 0 after logging any failure, so 0 can mean either no rows or an error.
    ''' </summary>
    Public Function ExecuteHistoryCommand(sCommand As String) As Integer
        BackupUnderway()
        Try
            Using cn As New SqliteConnection
                cn.ConnectionString = sConnectionStringHistory
                cn.Open()
                Using cmd As New SqliteCommand(sCommand, cn)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch objException As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "ExecuteHistoryCommand " & sCommand, objException)
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Opens a fresh connection to the main SQLite database for each call, after the backup wait.
    ''' The result is the affected-row count, or 0 after a logged failure.
    ''' </summary>
    Public Function ExecuteCommand(sCommand As String) As Integer

        Try
            BackupUnderway()
            Using cn As New SqliteConnection
                cn.ConnectionString = sConnectionStringSQLite
                cn.Open()
                Using cmd As New SqliteCommand(sCommand, cn)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch objException As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "ExecuteCommand " & sCommand, objException)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Does the same work against MySQL without the BackupUnderway wait, because the wait only
    ''' guards the SQLite files.
    ''' </summary>
    Public Function ExecuteCommandMySQL(sCommand As String) As Integer

        Try
            Using cn As New MySqlConnection
                cn.ConnectionString = sConnectionStringMySQL
                cn.Open()
                Using cmd As New MySqlCommand(sCommand, cn)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch objException As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "ExecuteCommandMySQL " & sCommand, objException)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The SQL Server counterpart, which also skips the backup wait and returns 0 after logging a
    ''' failure.
    ''' </summary>
    Public Function ExecuteCommandSQLServer(sCommand As String) As Integer
        Try

            Using cn As New SqlConnection
                cn.ConnectionString = sConnectionStringSQLServer
                cn.Open()
                Using cmd As New SqlCommand(sCommand, cn)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch objException As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "ExecuteCommandSQLServer " & sCommand, objException)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Performs the same history-database non-query as ExecuteHistoryCommand. Here the backup wait
    ''' sits inside the Try, so an error during the wait is logged under this name.
    ''' </summary>
    Private Function HistoryExecuteCommand(sCommand As String) As Integer

        Try
            BackupUnderway()
            Using cn As New SqliteConnection
                cn.ConnectionString = sConnectionStringHistory
                cn.Open()
                Using cmd As New SqliteCommand(sCommand, cn)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch objException As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "HistoryExecuteCommand " & sCommand, objException)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Matches ExecuteCommandMySQL apart from the log label.
    ''' </summary>
    Public Function MySQLExecuteCommand(sCommand As String) As Integer

        Try
            Using cn As New MySqlConnection
                cn.ConnectionString = sConnectionStringMySQL
                cn.Open()
                Using cmd As New MySqlCommand(sCommand, cn)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch objException As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "MySQLExecuteCommand " & sCommand, objException)
            Return 0
        End Try
    End Function
    Public Function SQLServerExecuteCommand(sCommand As String) As Integer

        Try
            Using cn As New SqlConnection
                cn.ConnectionString = sConnectionStringSQLServer
                cn.Open()
                Using cmd As New SqlCommand(sCommand, cn)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch objException As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SQLServerExecuteCommand " & sCommand, objException)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Turns the request items into an INSERT through ASQLCommand, runs it on MySQL and returns the
    ''' affected-row count as text. For example, one inserted row gives "1".
    ''' </summary>
    Public Function WriteMySQL(RequestItem() As String) As String
        Dim sSQL As String = ASQLCommand(RequestItem)
        Return (MySQLExecuteCommand(sSQL)).ToString
    End Function

    ''' <summary>
    ''' The SQL Server counterpart, which uses the same ASQLCommand statement.
    ''' </summary>
    Public Function WriteSQLServer(RequestItem() As String) As String
        Dim sSQL As String = ASQLCommand(RequestItem)
        Return (SQLServerExecuteCommand(sSQL)).ToString
    End Function

End Module
