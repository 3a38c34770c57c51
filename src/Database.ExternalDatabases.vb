' Loads and saves per-device MQTT publish settings in the local SQLite MQTT_MESSAGE table. It also
' prepares and queries the external history store: InfluxDB over HTTP, MySQL or SQL Server, as
' chosen by gExternalDatabase. AddToMQTTSend builds an MqttReport the first time a device is asked
' for and caches it in MQTTSendDictionary. While doing so it fills shared state: the history
' device lists, the Influx field names, the callback flags, and the log and wildcard topic maps.
' SaveMessageDictionaries writes the receive and send dictionaries back with their lock events
' reset, and CreateInflux sends setup to the right database routine.
Imports HomeSeer.PluginSdk.Devices
Imports Mono.Data.Sqlite
Imports System.Text
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Security.Cryptography
Imports System.Linq
Imports System.Linq.Enumerable
Imports System.Threading
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.WebRequestMethods
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient

Partial Module Database

    ''' <summary>
    ''' Returns the cached or newly loaded send report for a device, or Nothing for the plugin's own
    ''' devices. A device with no MQTT_MESSAGE row is written back through SaveNonPlugin with the
    ''' defaults from Init. If anything throws, the error is logged and the partly filled report is
    ''' returned without being added to MQTTSendDictionary.
    ''' </summary>
    Public Function AddToMQTTSend(iRef As Integer) As MqttReport
        Dim sKey As String = ""
        Dim mrpt As MqttReport = Nothing
        Dim bNonPlugin As Boolean
        ' The default-topic path further down needs both a wildcard template and a default topic
        ' template; if either is empty, bDefaultTopic is False and wildcard handling is skipped
        ' entirely.
        Dim bWildcardTemplate As Boolean = Not gWildcardTemplate = ""
        Dim bDefaultTopicTemplate As Boolean = Not gDefaultTopicTemplate = ""
        Dim bDefaultTopic As Boolean = bDefaultTopicTemplate And bWildcardTemplate

        Try
            ' Only devices whose Interface property differs from PLUGIN_NAME get a send report
            ' here; the plugin's own devices return Nothing.
            bNonPlugin = hs.GetPropertyByRef(iRef, EProperty.Interface) <> PLUGIN_NAME
            If Not bNonPlugin Then Return Nothing
            mrpt = New MqttReport
            ' A hit returns the existing report, so the database is read at most once per device
            ' while it stays in the dictionary.
            If MQTTSendDictionary.TryGetValue(iRef, mrpt) Then Return mrpt 'already in database
            mrpt = New MqttReport
            With mrpt
                .Init()
                .Ref = iRef

                'Read from database
                BackupUnderway()
                Using cn As New SqliteConnection
                    ' The ref is an Integer, so concatenating it into the SQL is purely numeric;
                    ' only the first matching row is read.
                    Using cmd As New SqliteCommand("Select * FROM MQTT_MESSAGE WHERE Ref=" & iRef.ToString, cn)
                        cn.ConnectionString = sConnectionStringSQLite
                        cn.Open()
                        Using rstSub As SqliteDataReader = cmd.ExecuteReader()
                            If rstSub.Read() Then
                                'query row exists in table
                                'fetch data from table and store in structure
                                .Reject = BooleanNotNull(rstSub, "Reject")
                                .Express = BooleanNotNull(rstSub, "Express")
                                'UPGRADE 8.10
                                .Elevate = IntegerNotNull(rstSub, "Elevate")
                                .ElevateKeys = StringNotNull(rstSub, "ElevateKeys")
                                'UPGRADE 8.10
                                .StorePayload = IntegerNotNull(rstSub, "StorePayload")
                                .URIEncode = IntegerNotNull(rstSub, "URIEncode")
                                'UPGRADE 3.4
                                .Accept = BooleanNotNull(rstSub, "Accept")
                                .History = BooleanNotNull(rstSub, "History")
                                .Tag = StringNotNull(rstSub, "Tag")
                                ' Chart is a bit field: bit 1 enables the SQLite chart history and
                                ' bit 2 enables InfluxDB. For example, a stored 3 sets both flags,
                                ' and 2 sets only InfluxDB.
                                Dim v1 As Integer = IntegerNotNull(rstSub, "Chart", 0)
                                .Chart = (v1 And 1) = 1
                                ' gDeviceHistoryAll = 1 forces every device into the SQLite
                                ' history list even when its own Chart bit is clear; the Contains
                                ' check keeps the list free of duplicates.
                                If .Chart OrElse gDeviceHistoryAll = 1 Then
                                    If Not SQLiteDeviceList.Contains(iRef) Then
                                        SQLiteDeviceList.Add(iRef)
                                    End If
                                End If
                                .InfluxDB = (v1 And 2) = 2
                                If .InfluxDB OrElse gDeviceHistoryAll = 2 Then
                                    If Not InfluxFieldNameDictionary.ContainsKey(iRef) Then
                                        AddDeviceToInfluxDictionary(iRef, .Tag)
                                    End If
                                End If
                                .Broker = IntegerNotNull(rstSub, "Broker")
                                ' Text columns store quotes as escape codes: ^1 becomes a single
                                ' quote and ^2 a double quote, so a stored a^1b^2 reads back as
                                ' a'b".
                                .Source = Replace(Replace(StringNotNull(rstSub, "Source"), "^1", "'"), "^2", """")
                                If Not .Source = "" Then
                                    .Transform = ReadTransform(.Source)
                                End If
                                .StatusType = IntegerNotNull(rstSub, "StatusType")
                                'below must be done after Source field populated from database
                                If .StatusType = StatusTypes.Sign AndAlso Not iRef = -1 Then
                                    .Sign = ReadSign(iRef)
                                End If
                                .Topic = StringNotNull(rstSub, "Topic")
                                ' Topic, Template and Payload use the same ^1/^2 unescaping as
                                ' Source; empty values skip the Replace calls.
                                If Not .Topic = "" Then .Topic = Replace(Replace(.Topic, "^1", "'"), "^2", """")
                                .Template = StringNotNull(rstSub, "Template")
                                If Not .Template = "" Then .Template = Replace(Replace(.Template, "^1", "'"), "^2", """")
                                .Payload = StringNotNull(rstSub, "Payload")
                                If Not .Payload = "" Then .Payload = Replace(Replace(.Payload, "^1", "'"), "^2", """")
                                .ChangeType = IntegerNotNull(rstSub, "ChangeType")
                                If .Accept Then
                                    If (.ChangeType And 0) <> 0 Then  'change types have changed, translate update database
                                        If .ChangeType = 0 Then
                                            .ChangeType = 256
                                        ElseIf .ChangeType = 1 Then
                                            .ChangeType = 259
                                        ElseIf .ChangeType = 2 Then
                                            .ChangeType = 260
                                        ElseIf .ChangeType = 3 Then
                                            .ChangeType = 271
                                        ElseIf .ChangeType = 4 Then
                                            .ChangeType = 264
                                        ElseIf .ChangeType = 5 Then
                                            .ChangeType = 263
                                        ElseIf .ChangeType = 6 Then
                                            .ChangeType = 267
                                        ElseIf .ChangeType = 7 Then
                                            .ChangeType = 268
                                        End If
                                        .IsDirty = True
                                    End If
                                    ' The global callback flags are only ever OR-ed here, so once
                                    ' any accepted device needs a given change type, the flag
                                    ' stays True for the session.
                                    gSetCallback = gSetCallback Or (.ChangeType And VALUESET) <> 0
                                    gValueCallback = gValueCallback Or (.ChangeType And VALUECHANGE) <> 0
                                    gStringCallback = gStringCallback Or (.ChangeType And STRINGCHANGE) <> 0
                                    gLogCallback = gLogCallback Or (.ChangeType And LOGCHANGE) <> 0
                                    If gLogCallback Then
                                        ' The log lookup key is Location2, Location and Name
                                        ' joined with no separator, e.g. Floor, Room and Lamp give
                                        ' FloorRoomLamp. Devices sharing that text keep only the
                                        ' first ref added.
                                        Dim sX As String = hs.GetPropertyByRef(iRef, EProperty.Location2) & hs.GetPropertyByRef(iRef, EProperty.Location) & hs.GetPropertyByRef(iRef, EProperty.Name)
                                        If Not LogDeviceDictionary.ContainsKey(sX) Then LogDeviceDictionary.Add(sX, .Ref)
                                    End If
                                End If
                                If Not .Topic = "" Then
                                    ' ExpandSendTopic reads from the report itself, so it must run
                                    ' after Topic and the fields it may use are filled in.
                                    Dim sTopic As String = ExpandSendTopic(mrpt)
                                    AddToMQTTSendTopicList(sTopic)
                                End If

                                .QOS = ByteNotNull(rstSub, "QOS")
                                .Retain = BooleanNotNull(rstSub, "RetainFlag")
                                .PluginDevice = 0
                                ' Dots in the stored LastDate are turned into colons before
                                ' parsing, so 10.15.00 is read as 10:15:00. A missing value
                                ' becomes an empty string, which CDate cannot parse, so the catch
                                ' block handles it.
                                .LastDate = CDate(StringNotNull(rstSub, "LastDate").Replace(".", ":"))

                                ' Wildcard defaults apply only to devices not already accepted
                                ' from their own row. With gWildcardWhen set, they overwrite the
                                ' stored topic, template, QOS and retain settings.
                                If Not .Accept AndAlso bDefaultTopic Then
                                    If gWildcardWhen Then 'always add
                                        .Topic = gDefaultTopicTemplate
                                        .StatusType = StatusTypes.StatusOnly
                                        .QOS = gDefaultQOS
                                        .Retain = gDefaultRetain
                                        .Template = gDefaultPayloadTemplate
                                        .Accept = True
                                        gValueCallback = True
                                        If (hs.GetPropertyByRef(iRef, EProperty.Misc) And EMiscFlag.StatusOnly) <> 0 Then
                                            .Source = ""
                                        Else
                                            Dim sSource As String = GetWildcardTopic(iRef)
                                            .Source = sSource
                                            ' The receive entry for this wildcard topic is swapped
                                            ' to the new report only if one already exists, so
                                            ' incoming messages reach this instance; absent topics
                                            ' are not added here.
                                            If MQTTReceiveDictionary.ContainsKey(sSource) Then
                                                MQTTReceiveDictionaryRemove(sSource)
                                                MQTTReceiveDictionaryAdd(sSource, mrpt)

                                            End If
                                        End If
                                    Else
                                        ' Without gWildcardWhen the device is only recorded under
                                        ' its wildcard topic; the first ref registered for a topic
                                        ' is kept.
                                        Dim s As String = GetWildcardTopic(iRef)
                                        If Not gWildcardTopicList.ContainsKey(s) Then gWildcardTopicList.Add(s, iRef)

                                    End If
                                End If

                            Else
                                'not in sqlite database so save override device
                                SaveNonPlugin(mrpt)
                            End If
                        End Using
                    End Using
                End Using
            End With

            ' The report is cached only when loading finished without an exception.
            MQTTSendDictionaryAdd(CStr(iRef), mrpt)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "AddToMQTTSend Key=" & sKey, ex)
        End Try
        Return mrpt

    End Function
    ''' <summary>
    ''' Saves dirty receive reports, then every accepted send report. Each dictionary's lock event
    ''' is reset before its loop and set again afterwards, and a marker is pushed on the matching
    ''' protected stack for the duration. A failure part-way logs once and abandons the rest of that
    ''' dictionary's loop, but the second phase still runs.
    ''' </summary>
    Public Sub SaveMessageDictionaries()
        gReceiveProtected.Push(-22)
        MQTTReceiveDictionaryLock.Reset()
        Try
            For Each mRpt As MqttReport In MQTTReceiveDictionary.Values
                ' Reports with PluginDevice = 0 are skipped, as are clean ones, so only changed
                ' receive topics tied to a device are written.
                If Not mRpt.PluginDevice = 0 AndAlso mRpt.IsDirty Then
                    SaveReceive(mRpt)
                End If
            Next
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Not all subscribed topics have been saved to database", ex)
        End Try
        gReceiveProtected2 = -22
        ' The Count guard keeps Pop from throwing on an empty stack.
        If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
        MQTTReceiveDictionaryLock.Set()

        gSendProtected.Push(-1)
        MQTTSendDictionaryLock.Reset()
        Try
            For Each mRpt As MqttReport In MQTTSendDictionary.Values
                ' Send reports are saved whenever Accept is set, whether or not IsDirty is set, so
                ' accepted entries are rewritten on every call.
                If mRpt.Accept Then
                    SaveNonPlugin(mRpt)
                End If
            Next
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Not all non-plugin topics have been saved to database", ex)
        End Try
        If gSendProtected.Count > 0 Then gSendProtected.Pop()
        MQTTSendDictionaryLock.Set()

    End Sub
    ''' <summary>
    ''' Produces the 1/0 text form of a Boolean for building SQL values.
    ''' </summary>
    Public Function BooleanToIntegerString(b As Boolean) As String
        If b Then Return "1"

        Return "0"

    End Function

    ''' <summary>
    ''' The NotNull readers below return a fixed default for DBNull and otherwise convert with the
    ''' VB conversion functions, which throw on values that cannot convert, e.g. ByteNotNull on 300.
    ''' </summary>
    Public Function BooleanNotNull(rst As SqliteDataReader, sField As String) As Boolean
        If IsDBNull(rst(sField)) Then Return False
        Return CBool(rst(sField))
    End Function
    Public Function ByteNotNull(rst As SqliteDataReader, sField As String) As Byte
        If IsDBNull(rst(sField)) Then Return 0
        Return CByte(rst(sField))
    End Function
    ''' <summary>
    ''' The optional default lets callers choose what a NULL column means, e.g. IntegerNotNull(rst,
    ''' "Chart", 0).
    ''' </summary>
    Public Function IntegerNotNull(rst As SqliteDataReader, sField As String, Optional iDefault As Integer = 0) As Integer
        If IsDBNull(rst(sField)) Then Return iDefault
        Return CInt(rst(sField))
    End Function
    Public Function UIntegerNotNull(rst As SqliteDataReader, sField As String, Optional iDefault As UInteger = 0) As UInteger
        If IsDBNull(rst(sField)) Then Return iDefault
        Return CUInt(rst(sField))
    End Function
    Public Function DoubleNotNull(rst As SqliteDataReader, sField As String, Optional nDefault As Double = 0.0) As Double
        If IsDBNull(rst(sField)) Then Return nDefault
        Return CDbl(rst(sField))
    End Function
    Public Function StringNotNull(rst As SqliteDataReader, sField As String) As String
        If IsDBNull(rst(sField)) Then Return ""

        Return CStr(rst(sField))
    End Function
    ''' <summary>
    ''' Both NULL and text that IsDate rejects give 1 January 1900, so that value marks a missing or
    ''' unreadable date.
    ''' </summary>
    Public Function DateNotNull(rst As SqliteDataReader, sField As String) As Date
        If IsDBNull(rst(sField)) Then Return New Date(1900, 1, 1)
        If IsDate(rst(sField)) Then Return CDate(CStr(rst(sField)))
        Return New Date(1900, 1, 1)

    End Function

    ''' <summary>
    ''' Only an empty string, 0 and false in any letter case give False; any other text, including
    ''' no or a padded 0, gives True.
    ''' </summary>
    Public Function StringToBoolean(s As String) As Boolean
        If s = "" Then Return False
        If s = "0" Then Return False
        If LCase(s) = "false" Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Non-numeric text gives 0; numeric text outside 0 to 255 makes CByte throw an
    ''' OverflowException, which is not caught here.
    ''' </summary>
    Private Function StringToByte(s As String) As Byte
        If IsNumeric(s) Then Return CByte(s)

        Return 0
    End Function

    ''' <summary>
    ''' Makes sure the MySQL database named by gInfluxBucket exists, then loads its schema and
    ''' builds the history table. The first connection attempt includes the database name; if it
    ''' fails, the code reconnects to the server alone and issues CREATE DATABASE.
    ''' </summary>
    Public Sub CreateMySQL()
        If gInfluxBucket = "" Then Exit Sub
        Dim Conn As MySqlConnection = Nothing
        Try
            ' The working connection string is DBProvider followed by the bucket name, and it is
            ' kept in sConnectionStringMySQL for GetMySQL and the schema read below.
            sConnectionStringMySQL = DBProvider & gInfluxBucket
            Conn = New MySqlConnection(sConnectionStringMySQL)
            Conn.Open()
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
        Catch ex As Exception
            Try
                If Not Conn Is Nothing Then
                    Conn.Close()
                    Conn.Dispose()

                End If
                Dim sServer As String
                If gInfluxIP = "" Then
                    sServer = "localhost"
                Else
                    sServer = gInfluxIP
                End If

                ' In this fallback connection the Influx settings are reused as MySQL credentials:
                ' gInfluxOrg as user and gInfluxToken as password, with localhost used when no
                ' address is set.
                Conn = New MySqlConnection("SERVER=" & sServer & ";UID=" & gInfluxOrg & ";PASSWORD=" & gInfluxToken & ";")
                Conn.Open()
                ' Backticks in the name are doubled so it stays one quoted identifier, e.g. a`b is
                ' sent as `a``b`.
                Dim cm As New MySqlCommand("CREATE DATABASE `" & gInfluxBucket.Replace("`", "``") & "`", Conn)
                cm.ExecuteNonQuery()
                cm.Dispose()
                cm = Nothing

                Conn.Close()
                Conn.Dispose()
                Conn = Nothing
            Catch ex2 As Exception
                hsWritelogEx("branelorMQTT Debug", "CreateMySQL2", ex2)
            End Try

        End Try
        ' Runs whether or not creation succeeded; the schema list is rebuilt from scratch before
        ' MakeTable uses it.
        SchemaListMySQL = New List(Of String)
        GetSchemaMySQL(sConnectionStringMySQL, SchemaListMySQL)
        Dim FieldList As Dictionary(Of String, Short) = GetSQLFields()
        ' The dictionary is copied into two parallel arrays in enumeration order, so FieldNames(i)
        ' and FieldDefinitions(i) always describe the same column. An empty dictionary yields
        ' zero-length arrays.
        Dim FieldNames(FieldList.Count - 1) As String
        Dim FieldDefinitions(FieldList.Count - 1) As Short
        Dim i As Integer = 0
        For Each kvp As KeyValuePair(Of String, Short) In FieldList
            FieldNames(i) = kvp.Key
            FieldDefinitions(i) = kvp.Value
            i += 1
        Next
        MakeTable(8, gInfluxTable, FieldNames, FieldDefinitions)

    End Sub
    ''' <summary>
    ''' Same flow as CreateMySQL for SQL Server. The fallback connects with Windows integrated
    ''' security to gInfluxIP, or to localhost, and creates the database. Errors in that fallback
    ''' are not caught here and propagate to the caller.
    ''' </summary>
    Public Sub CreateSQLServer()
        If gInfluxBucket = "" Then Exit Sub
        Dim Conn As SqlConnection = Nothing
        sConnectionStringSQLServer = DBProvider & gInfluxBucket
        Try
            Conn = New SqlConnection(sConnectionStringSQLServer)
            Conn.Open()
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
        Catch ex As Exception
            If Not Conn Is Nothing Then
                Conn.Close()
                Conn.Dispose()

            End If
            Dim sServer As String
            If gInfluxIP = "" Then
                sServer = "localhost"
            Else
                sServer = gInfluxIP
            End If

            Conn = New SqlConnection("Integrated Security=SSPI; Data Source=" & sServer)
            Conn.Open()
            ' Closing brackets are doubled so the name stays one bracketed identifier, e.g. a]b is
            ' sent as [a]]b].
            Dim cm As New SqlCommand("CREATE DATABASE [" & gInfluxBucket.Replace("]", "]]") & "]", Conn)
            cm.ExecuteNonQuery()
            cm.Dispose()
            cm = Nothing

            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
        End Try
        SchemaListSQLServer = New List(Of String)
        GetSchemaSQLServer(sConnectionStringSQLServer, SchemaListSQLServer)
        Dim FieldList As Dictionary(Of String, Short) = GetSQLFields()
        Dim FieldNames(FieldList.Count - 1) As String
        Dim FieldDefinitions(FieldList.Count - 1) As Short
        Dim i As Integer = 0
        For Each kvp As KeyValuePair(Of String, Short) In FieldList
            FieldNames(i) = kvp.Key
            FieldDefinitions(i) = kvp.Value
            i += 1
        Next
        MakeTable(9, gInfluxTable, FieldNames, FieldDefinitions)

    End Sub
    ''' <summary>
    ''' MySQL and SQL Server go to their own routines; any other choice is treated as InfluxDB over
    ''' HTTP and needs gInfluxIP to be non-empty.
    ''' </summary>
    Public Sub CreateInflux()
        Dim sPost As String, sURL As String
        If gExternalDatabase = ExternalDatabaseOption.MySQL Then
            CreateMySQL()
        ElseIf gExternalDatabase = ExternalDatabaseOption.SQLServer Then
            CreateSQLServer()
        ElseIf Not gInfluxIP = "" Then
            Dim s As New StringBuilder
            s.Append("http://")
            s.Append(gInfluxIP)
            If InStr(gInfluxIP, ":") = 0 Then s.Append(":8086")
            sURL = s.ToString & "/api/v2/buckets?name=" & gInfluxBucket

            Dim sResponse As String = SubmitGet(sURL, gInfluxToken)
            Dim iCreate As Integer = 0
            ' A numeric reply from SubmitGet chooses the older /query endpoint. A reply lacking
            ' the text "name": "<bucket>" chooses the /api/v2/buckets endpoint. Otherwise the
            ' bucket already exists and nothing is posted.
            If IsNumeric(sResponse) Then iCreate = 18 Else If InStr(sResponse, "" & Chr(34) & "name" & Chr(34) & ": " & Chr(34) & gInfluxBucket & Chr(34) & "") = 0 Then iCreate = 20 Else Exit Sub
            If iCreate = 18 Then
                s.Append("/query")
                sPost = "q=CREATE DATABASE " & gInfluxBucket
            Else
                s.Append("/api/v2/buckets")
                ' The v2 body is JSON of the form
                ' {"name":"<bucket>","orgID":"<org>","retentionRules":[]}, with the bucket and org
                ' inserted unescaped.
                sPost = "{" & Chr(34) & "name" & Chr(34) & ":" & Chr(34) & gInfluxBucket & Chr(34) & "," & Chr(34) & "orgID" & Chr(34) & ":" & Chr(34) & gInfluxOrg & Chr(34) & "," & Chr(34) & "retentionRules" & Chr(34) & ":[]}"
            End If
            sURL = s.ToString
            s = Nothing
            SubmitPost(sURL, sPost, InfluxHeader(gInfluxToken))
        End If

    End Sub
    ''' <summary>
    ''' Builds one header line for Influx requests. Exactly one colon means user:password and gives
    ''' a Basic header from BasicAuthentication, so u:p becomes Basic. No colon, or more than one,
    ''' sends the whole text as a token, e.g. abc gives Authorization: Token abc. Empty input gives
    ''' an empty string.
    ''' </summary>
    Public Function InfluxHeader(sHeaderIn As String) As String
        If Not sHeaderIn = "" Then
            Dim S As String()
            S = sHeaderIn.Split(":"c)
            If S.Length = 2 Then
                Return "Authorization: " & BasicAuthentication(S(0), S(1))
            End If

            Return "Authorization: Token " & sHeaderIn
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Runs a query as a GET against the /query endpoint with the bucket as db and returns the raw
    ''' response body. Any failure is logged and an empty string is returned.
    ''' </summary>
    Public Function GetInflux(sQuery As String) As String
        Dim s As New StringBuilder
        s.Append("http://")
        s.Append(gInfluxIP)
        If InStr(gInfluxIP, ":") = 0 Then s.Append(":8086")
        ' Only spaces are turned into %20; every other character of the query goes into the URL as
        ' given.
        Dim sURL As String = s.ToString & "/query?q=" & Replace(sQuery, " ", "%20") & "&db=" & gInfluxBucket
        Dim response As HttpWebResponse = Nothing
        Dim sResponse As String = ""
        Try
            Dim rQuery As HttpWebRequest = CType(WebRequest.Create(sURL), HttpWebRequest)
            rQuery.Method = "GET"
            rQuery.Timeout = 5000
            rQuery.ContentType = "application/x-wwww-form-urlencoded"
            ' The authorization header is added only when a token is configured, so an empty
            ' gInfluxToken sends an anonymous request.
            If Not gInfluxToken = "" Then
                Dim oHeaders As New WebHeaderCollection
                oHeaders.Add(InfluxHeader(gInfluxToken))
                rQuery.Headers = oHeaders
            End If
            rQuery.Accept = "*/*"
            rQuery.UserAgent = "branelorMQTT"
            rQuery.ServicePoint.Expect100Continue = False
            rQuery.KeepAlive = True
            response = CType(rQuery.GetResponse(), HttpWebResponse)
            Using sr As New StreamReader(response.GetResponseStream())
                sResponse = sr.ReadToEnd()
            End Using
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "GetInflux " & sURL, ex)
        Finally
            If response IsNot Nothing Then
                response.Close()
                response.Dispose()
            End If
        End Try
        Return sResponse

    End Function
    ''' <summary>
    ''' POSTs a Flux query to /api/v2/query for the configured bucket and org and returns the raw
    ''' response body. On failure it returns the exception message, so callers get error text
    ''' instead of data.
    ''' </summary>
    Public Function GetInflux2(sQuery As String) As String
        Dim s As New StringBuilder
        s.Append("http://")
        s.Append(gInfluxIP)
        If InStr(gInfluxIP, ":") = 0 Then s.Append(":8086")
        s.Append("/api/v2/query?database=")
        s.Append(gInfluxBucket)
        s.Append("&org=")
        s.Append(gInfluxOrg)
        Dim sURL As String = s.ToString

        Dim response As HttpWebResponse = Nothing
        Dim sResponse As String = ""
        Dim rQuery As HttpWebRequest = CType(WebRequest.Create(sURL), HttpWebRequest)

        rQuery.Method = "POST"
        rQuery.Timeout = 5000
        ' The identity Accept-Encoding header is sent only along with the token header; without a
        ' token neither is set.
        If Not gInfluxToken = "" Then
            Dim oHeaders As New WebHeaderCollection
            oHeaders.Add(InfluxHeader(gInfluxToken))
            oHeaders.Add("Accept-Encoding: identity")
            rQuery.Headers = oHeaders
        End If
        rQuery.Accept = "*/*"
        rQuery.UserAgent = "branelorMQTT"
        rQuery.ContentType = "application/vnd.flux"
        rQuery.ServicePoint.Expect100Continue = False
        rQuery.KeepAlive = True

        ' The query is sent as UTF-8 bytes in the request body with the Flux content type set
        ' above.
        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(sQuery)

        Dim dataStream As Stream = Nothing

        ' A failed body write is only logged; the response is still requested, and any error there
        ' is caught below.
        Try
            dataStream = rQuery.GetRequestStream()
            If Not dataStream Is Nothing Then
                dataStream.Write(byteArray, 0, byteArray.Length)
            Else
            End If

        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "GetInflux2 Post Request Error ", ex)
        Finally
            If Not dataStream Is Nothing Then dataStream.Close()
        End Try
        Dim sResult As String = ""
        Try
            response = CType(rQuery.GetResponse(), HttpWebResponse)
            If Not response Is Nothing Then
                Using sr As New StreamReader(response.GetResponseStream())
                    sResponse = sr.ReadToEnd()

                End Using
            Else
                hsWritelog("branelorMQTT Debug", "GetInflux2 Post No Response")
                sResponse = "No Reponse"
            End If

        Catch ex As Exception
            ' The exception text becomes the return value; the Finally block reassigns it when no
            ' response object was obtained.
            sResult = ex.Message
            sResponse = sResult
            hsWritelogEx("branelorMQTT Debug", "GetInflux2 Post Response Error " & sURL & " Data=" & sQuery, ex)
        Finally
            If response Is Nothing Then
                hsWritelog("branelorMQTT Debug", "GetInflux2 Post Finally no Response " & sResult)
                sResponse = sResult
            Else
                response.Close()
                response.Dispose()
            End If
        End Try
        Return sResponse
    End Function

    ''' <summary>
    ''' Runs a MySQL query and returns the rows as a JSON array of objects keyed by column name,
    ''' with every value written as a JSON string. For example, a row id=5, name=x gives
    ''' [{"id":"5","name":"x"}], and no rows give []. On error the exception message is returned
    ''' instead.
    ''' </summary>
    Public Function GetMySQL(sSQL As String) As String
        Dim s As StringBuilder
        Try
            s = New StringBuilder
            s.Append("[")
            Using cn As New MySqlConnection
                Using cmd As New MySqlCommand(sSQL, cn)
                    cn.ConnectionString = sConnectionStringMySQL
                    cn.Open()
                    Dim k As String = ""
                    Using rst As MySqlDataReader = cmd.ExecuteReader()
                        While rst.Read()
                            s.Append(k)
                            s.Append("{")
                            Dim b As Boolean = True
                            For i1 As Integer = 0 To rst.FieldCount - 1
                                ' The flag b puts commas between fields but not before the first;
                                ' k does the same between row objects.
                                If Not b Then s.Append(",") Else b = False
                                s.Append("""")
                                s.Append(rst.GetName(i1))
                                s.Append("""")
                                s.Append(":")
                                ' Each value is converted to text and then JSON-quoted and
                                ' escaped, so numbers and NULLs also arrive as strings; DBNull
                                ' becomes an empty string.
                                s.Append(JsonConvert.ToString(Convert.ToString(rst(i1))))
                            Next
                            s.Append("}")
                            k = ","
                        End While
                    End Using
                End Using
            End Using
            s.Append("]")
            Return s.ToString
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "GetMySQL Error " & sSQL, ex)
            Return ex.Message
        End Try
    End Function

End Module
