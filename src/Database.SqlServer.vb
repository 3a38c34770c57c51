' Runs queries against SQL Server and returns the rows as JSON array text, sends HTTP POST and GET
' requests and returns the body text, renames stored channel sources in the SQLite MQTT_MESSAGE
' table once, and prunes old topic rows. The SQL helpers share the module's connection strings.
' The one-time rename is gated by an INI flag that is written after every pass. Pruning either
' hands large jobs to an external process and waits for it to exit, or deletes rows from both
' SQLite tables and from MQTTReceiveDictionary.
#Region "Imports"
Imports System.Data.SqlTypes
Imports System.Text
Imports System.Net
Imports MQTTnet.Client
Imports Newtonsoft.Json

Imports VALNEVIA.MqttAppModule

Imports System.Data.SqlClient
Imports Mono.Data.Sqlite

#End Region

Partial Module Database

#Region "SQLServer"

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Builds one JSON object per row, with each column name mapped to its value's ToString text,
    ''' and joins the objects into an array. For example, two rows with columns A and B give
    ''' [{"A":"1","B":"x"},{"A":"2","B":"y"}], and no rows give "[]". On any failure the exception
    ''' message comes back in place of JSON.
    ''' </summary>
    Public Function GetSQLServer(sSQL As String) As String
        Try
            Dim sb As New System.Text.StringBuilder
            sb.Append("[")

            Using SQL As New SqlConnection
                Using CMD As New SqlCommand(sSQL, SQL)
                    ' The command was already bound to this connection object, so setting the
                    ' connection string here, before Open, is enough.
                    SQL.ConnectionString = sConnectionStringSQLServer
                    SQL.Open()
                    ' Empty before the first row and a comma afterwards, so objects are separated
                    ' without a leading or trailing comma; bFirstTime does the same for columns
                    ' inside one object.
                    Dim sLabel As String = ""
                    Using RS As SqlDataReader = CMD.ExecuteReader()
                        While RS.Read()
                            sb.Append(sLabel)
                            sb.Append("{")
                            Dim bFirstTime As Boolean = True

                            For i As Integer = 0 To RS.FieldCount - 1
                                If bFirstTime = False Then
                                    sb.Append(",")
                                Else
                                    bFirstTime = False
                                End If
                                sb.Append(JsonConvert.ToString(RS.GetName(i)))
                                sb.Append(":")
                                ' Every value becomes a JSON string, numbers and booleans
                                ' included; a database null gives "" because DBNull's ToString is
                                ' empty.
                                sb.Append(JsonConvert.ToString(RS(i).ToString()))
                            Next
                            sb.Append("}")
                            sLabel = ","
                        End While
                    End Using

                End Using
            End Using

            sb.Append("]")
            Return sb.ToString()
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex Debug", "GetSQLServer Error " + sSQL, ex)
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Posts data as a UTF-8 form body with a 5-second timeout and returns the response body. It
    ''' returns "" when the response cannot be read. Errors are only logged, and a failed body write
    ''' still goes on to request a response.
    ''' </summary>
    Private Function SubmitPost(sURL As String, ByVal data As String, Optional sHeader As String = "") As String
        Dim HttpWReq As HttpWebRequest
        Dim HttpWResp As HttpWebResponse = Nothing
        Dim st As IO.Stream = Nothing
        Dim sb As String = ""
        Dim eURL As New Uri(sURL)
        HttpWReq = HttpWebRequest.Create(eURL)
        HttpWReq.Method = "POST"
        HttpWReq.Timeout = 5000

        If sHeader <> "" Then
            Dim hwc As New Net.WebHeaderCollection()
            hwc.Add(sHeader)
            ' Assigning Headers replaces the whole collection, so this must come before
            ' ContentType, Accept and UserAgent are set, or those values would be discarded.
            ' sHeader must be one "name: value" string.
            HttpWReq.Headers = hwc
        End If

        Dim byteArray() As Byte = Encoding.UTF8.GetBytes(data)

        ' Length is the byte count, not the character count; "é" is one character but two UTF-8
        ' bytes.
        HttpWReq.ContentLength = byteArray.Length
        HttpWReq.ContentType = "application/x-www-form-urlencoded"
        HttpWReq.Accept = "*/*"
        HttpWReq.UserAgent = "zalreVex"
        ' Sends the body at once instead of waiting for a 100 Continue reply.
        HttpWReq.ServicePoint.Expect100Continue = False
        HttpWReq.KeepAlive = True

        Try
            st = HttpWReq.GetRequestStream
            If st IsNot Nothing Then
                st.Write(byteArray, 0, byteArray.Length)
            Else
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex Debug", "InfluxDB Post Request Error", ex)
        Finally
            ' Closing the request stream completes the body before GetResponse is called.
            If st IsNot Nothing Then st.Close()
        End Try

        ' sRet only carries an error message into the log; the method returns sb.
        Dim sRet As String = ""
        Try
            HttpWResp = HttpWReq.GetResponse
            If HttpWResp IsNot Nothing Then
                Using srIn As New IO.StreamReader(HttpWResp.GetResponseStream())
                    sb = srIn.ReadToEnd
                End Using
            Else
                hsCommon.hsWritelog("zalreVex Debug", "InfluxDB Post No Response")
            End If
        Catch ex As Exception
            sRet = ex.Message
            hsCommon.hsWritelogEx("zalreVex Debug", "InfluxDB Post Response Error " + sURL + " Data=" + data, ex)
        Finally
            If HttpWResp Is Nothing Then
                hsCommon.hsWritelog("zalreVex Debug", "InfluxDB Post Finally no Response " + sRet)
            Else
                HttpWResp.Close()
                HttpWResp.Dispose()
            End If
        End Try

        Return sb

    End Function

    ''' <summary>
    ''' Fetches sURL with a 5-second timeout and returns the body text. When a header is given, it
    ''' is passed through InfluxHeader before being added.
    ''' </summary>
    Public Function SubmitGet(sURL As String, sHeader As String) As String
        Dim HttpWReq As HttpWebRequest
        Dim HttpWResp As HttpWebResponse = Nothing
        Dim sHTML As String = ""
        Try
            HttpWReq = HttpWebRequest.Create(sURL)
            HttpWReq.Method = "GET"
            HttpWReq.Timeout = 5000
            HttpWReq.ContentType = "application/json"

            If sHeader <> "" Then
                Dim hwc As New Net.WebHeaderCollection()
                hwc.Add(InfluxHeader(sHeader))
                HttpWReq.Headers = hwc
            End If
            ' GetResponse throws for HTTP error statuses, leaving HttpWResp as Nothing, so every
            ' such failure ends up returning "404" from the Finally block.
            HttpWResp = HttpWReq.GetResponse
            If HttpWResp Is Nothing Then
                hsCommon.hsWritelog("zalreVex Debug", "SubmitGet No Response")
            Else
                Using srIn As New IO.StreamReader(HttpWResp.GetResponseStream())
                    sHTML = srIn.ReadToEnd
                End Using
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex Debug", "SubmitGet " + sURL, ex)
            ' Only reached when the failure comes after a response object exists, for example
            ' while reading the stream; the result is then the status enum name, such as "OK".
            If HttpWResp IsNot Nothing Then
                sHTML = HttpWResp.StatusCode.ToString()
            End If
        Finally
            If HttpWResp Is Nothing Then
                hsCommon.hsWritelog("zalreVex Debug", "SubmitGet Finally no Response")
                sHTML = "404"
            Else
                HttpWResp.Close()
                HttpWResp.Dispose()
            End If
        End Try
        Return sHTML
    End Function

    ''' <summary>
    ''' Runs once per INI file. If any HTTP section value mentions emporiaenergy, each Main channel
    ''' source gets its device's deviceGid payload appended. For example,
    ''' "...:devices:03:channelUsages:Main:x" with a payload of 12345 becomes
    ''' "...:devices:03:channelUsages:Main-12345:x".
    ''' </summary>
    Public Sub CheckEmporiaDatabaseFormat()
        Dim sCharged As String = hs.GetINISetting("General", "ReformatedEmporiaDatabase", "0", MQTT_INI_FILE)
        If sCharged = "0" Then
            Dim bEmporiaBeingUsed As Boolean = False
            Dim dURL As Dictionary(Of String, String) = hs.GetIniSection("HTTP", MQTT_INI_FILE)
            For Each sURL In dURL.Values
                If sURL.Contains("emporiaenergy") Then
                    bEmporiaBeingUsed = True
                    Exit For
                End If
            Next
            If bEmporiaBeingUsed = True Then
                Try
                    Dim dChannel As New Dictionary(Of String, String)
                    ' In LIKE, "__" matches exactly two characters, so only two-character device
                    ' indexes are read.
                    Dim sSQLchannel As String = "SELECT Source,Payload FROM MQTT_MESSAGE WHERE (Source Like 'URL/api.emporiaenergy.com.GET:deviceListUsages:devices:__:deviceGid')"
                    Using sqlConnection = New SqliteConnection
                        Using sqlCommand = New SqliteCommand(sSQLchannel, sqlConnection)
                            sqlConnection.ConnectionString = sConnectionStringSQLite
                            sqlConnection.Open()
                            Using MyReader As SqliteDataReader = sqlCommand.ExecuteReader()
                                While MyReader.Read()
                                    Dim sSource As String = CType(MyReader("Source"), String)
                                    ' The trailing ":deviceGid" is 10 characters, so the two
                                    ' characters before it are the index;
                                    ' "...devices:03:deviceGid" gives "03". Only the first payload
                                    ' per index is kept.
                                    Dim sIndex As String = sSource.Substring(sSource.Length - 12, 2)
                                    If dChannel.ContainsKey(sIndex) = False Then
                                        dChannel.Add(sIndex, CType(MyReader("Payload"), String))
                                    End If
                                End While
                            End Using
                        End Using
                    End Using
                    Dim Source As New Dictionary(Of String, String)
                    Dim sSQL As String = "SELECT Source FROM MQTT_MESSAGE WHERE (Source Like 'URL/api.emporiaenergy.com.GET:deviceListUsages:devices:__:channelUsages:Main:%')"
                    Using sqlConnection = New SqliteConnection
                        Using sqlCommand = New SqliteCommand(sSQL, sqlConnection)
                            sqlConnection.ConnectionString = sConnectionStringSQLite
                            sqlConnection.Open()
                            Using MyReader As SqliteDataReader = sqlCommand.ExecuteReader()
                                While MyReader.Read()
                                    Dim Sour As String = CType(MyReader("Source"), String)
                                    ' Split on ":", words(3) is the device index and words(5) is
                                    ' "Main", because the host part before the first colon
                                    ' contains no colon.
                                    Dim words() As String = Sour.Split(New Char() {":"c})
                                    If dChannel.ContainsKey(words(3)) Then
                                        Dim sName As String = dChannel(words(3))
                                        words(5) = words(5) + "-" + sName
                                        Dim NewSource As String = Join(words, ":")
                                        ' A repeated Source value would make Add throw, which ends
                                        ' the pass before any UPDATE runs.
                                        Source.Add(CType(MyReader("Source"), String), NewSource)
                                    End If
                                End While
                            End Using
                        End Using
                    End Using
                    ' The updates run only after both readers are closed, and single quotes are
                    ' doubled to keep them inside the SQL literals.
                    For Each kvp In Source
                        Dim sql As String = "UPDATE MQTT_MESSAGE SET Source='" + kvp.Value.Replace("'", "''") + "' WHERE Source='" + kvp.Key.Replace("'", "''") + "'"
                        Dim ret As Integer = ExecuteCommand(sql)
                    Next

                Catch ex As Exception
                    hsCommon.hsWritelogEx("zalreVex Debug", "CheckEmporiaDatabaseFormat", ex)
                End Try
            End If
            ' The flag is written outside the Try, so a failed rewrite is not retried on the next
            ' call.
            hs.SaveINISetting("General", "ReformatedEmporiaDatabase", "1", MQTT_INI_FILE)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Column types in the codes MakeTable and AddField read (adDate, adVarWChar, adReal,
    ''' adInteger, adBoolean).
    ''' </summary>
    Public Enum MqttDataTypeEnum As Short
        Varchar_50 = adDate
        Varchar_2000 = adVarWChar
        [Double] = adReal
        [Integer] = adInteger
        TinyInt = adBoolean
    End Enum

    Public Enum TableID
        Message
        History
        VGP
        Transform
        Ref
        Sign
        Beacon
        Custom
        MySQL
        SQLServer
    End Enum

    Public Function TopicRecordCount() As Integer
        Dim sSQL As String = "Select count(Source) As extant FROM MQTT_MESSAGE"
        Return ExecuteScalar(sSQL)
    End Function

    ''' <summary>
    ''' Trims the in-memory topics down to 75% of gTopicLimit. With a limit of 10000 and 9000
    ''' topics, this asks for 1500 removals. The Double-to-Integer conversion rounds, so 10001 ×
    ''' 0.75 gives 7501.
    ''' </summary>
    Public Sub RemoveRecordsThread()
        Dim iToRemove As Integer = gTopicLimit * 0.75
        RemoveRecords(MQTTReceiveDictionary.Count - iToRemove)
    End Sub

    Public Sub RemoveRecords(iRecordCount As Integer)
        Try
            ' Large removals go to an external process. The loop polls once a second until
            ' GetProcessById throws because the process ID no longer exists, then returns without
            ' doing any local deletion.
            If iRecordCount >= 1000 Then
                Dim iPID As Integer = hsCommon.StartProcess("RemoveUnusedTopics.exe")
                While True
                    Threading.Thread.Sleep(1000)
                    Dim p As Process = Nothing
                    Try
                        p = Process.GetProcessById(iPID)
                    Catch exGone As ArgumentException
                    End Try
                    If p Is Nothing Then Exit While
                End While
                Exit Sub
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex Debug", "RemoveRecords0", ex)
        End Try

        Dim colCandidate As New List(Of String)
        Try
            BackupUnderway()
            Using sqlConnection As New SqliteConnection
                ' Candidates are rows not accepted, oldest LastDate first.
                Dim sql As String = "SELECT Source FROM MQTT_MESSAGE WHERE Accept=0 AND Source<>'' ORDER BY LastDate"
                Using sqlCommand As New SqliteCommand(sql, sqlConnection)
                    sqlConnection.ConnectionString = sConnectionStringSQLite
                    sqlConnection.Open()
                    Using MyReader As SqliteDataReader = sqlCommand.ExecuteReader()
                        While MyReader.Read()
                            ' A row is added before the count is checked, so a count of zero or
                            ' less still selects one row when any exists.
                            colCandidate.Add(MyReader(0))
                            iRecordCount -= 1
                            If iRecordCount <= 0 Then Exit While
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex Debug", "RemoveRecords1", ex)
        End Try

        Try
            For Each sTopic As String In colCandidate
                ' Each topic is deleted from both MQTT_MESSAGE and MQTT_VGP, one statement per
                ' table.
                ExecuteCommand("DELETE FROM MQTT_MESSAGE WHERE Source='" + sTopic.Replace("'", "''") + "'")
                ExecuteCommand("DELETE FROM MQTT_VGP WHERE Source='" + sTopic.Replace("'", "''") + "'")
                ' Stored sources hold ' as ^1 and " as ^2; decoding them gives the key used in
                ' MQTTReceiveDictionary.
                Dim sT As String = sTopic.Replace("^1", "'").Replace("^2", """")
                If MQTTReceiveDictionary.ContainsKey(sT) Then
                    MQTTReceiveDictionaryRemove(sT)
                End If
            Next
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex Debug", "RemoveRecords2", ex)
        End Try
    End Sub

End Module
