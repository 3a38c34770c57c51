' Stand-in for an InfluxDB 2 server: its HTTP API as the plugin calls it, over the points kept in memory.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Answers a small set of InfluxDB 2 HTTP routes from points kept in memory. A listener thread
''' hands each request to the thread pool, so every route takes oLock before it touches the shared
''' point and bucket lists.
''' </summary>
Public Class InfluxServer

    ''' <summary>One written point: its bucket, measurement, tags, fields and time (UTC).</summary>
    Public Class Point
        Public Bucket As String
        Public Measurement As String
        Public Tags As New Dictionary(Of String, String)
        Public Fields As New Dictionary(Of String, String)
        Public Time As Date
    End Class

    Private ReadOnly oListener As New HttpListener
    Private ReadOnly oLock As New Object
    Private ReadOnly lPoints As New List(Of Point)
    Private ReadOnly lBuckets As New List(Of String)

    Public Sub New(iPort As Integer)
        oListener.Prefixes.Add("http://127.0.0.1:" & iPort & "/")
    End Sub

    ''' <summary>The points written so far.</summary>
    Public ReadOnly Property Points As List(Of Point)
        Get
            SyncLock oLock
                Return New List(Of Point)(lPoints)
            End SyncLock
        End Get
    End Property

    Public Sub Start()
        oListener.Start()
        Dim oThread As New Threading.Thread(Sub()
                                                While oListener.IsListening
                                                    Dim oContext As HttpListenerContext
                                                    Try
                                                        oContext = oListener.GetContext()
                                                    Catch
                                                        Exit While
                                                    End Try
                                                    Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(oContext))
                                                End While
                                            End Sub) With {.IsBackground = True}
        oThread.Start()
    End Sub

    Public Sub [Stop]()
        oListener.Close()
    End Sub

    Private Sub Answer(oContext As HttpListenerContext)
        Dim iStatus As Integer = 200
        Dim sReply As String = ""
        Dim sType As String = "application/json"
        Try
            Dim oRequest As HttpListenerRequest = oContext.Request
            Dim sBody As String
            Using oReader As New StreamReader(oRequest.InputStream, Encoding.UTF8)
                sBody = oReader.ReadToEnd()
            End Using
            Select Case oRequest.HttpMethod & " " & oRequest.Url.AbsolutePath
                ' This stub accepts a write without checking org or the Authorization token,
                ' unlike InfluxDB 2, which needs both.
                Case "POST /api/v2/write"
                    Dim sBucket As String = oRequest.QueryString("bucket")
                    ' Any bucket name is accepted here, even one never created, unlike InfluxDB 2,
                    ' which answers 404 for an unknown bucket.
                    If String.IsNullOrEmpty(sBucket) Then
                        iStatus = 400
                        sReply = "{""code"":""invalid"",""message"":""bucket is required""}"
                    Else
                        Dim lNew As New List(Of Point)
                        For Each sLine As String In sBody.Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                            If sLine.Trim = "" OrElse sLine.StartsWith("#") Then Continue For
                            ' Field values are kept as text with only the i or u suffix and the
                            ' quotes removed, so numbers, booleans and strings are not told apart.
                            lNew.Add(ParseLine(sBucket, sLine.TrimEnd(ControlChars.Cr), oRequest.QueryString("precision")))
                        Next
                        SyncLock oLock
                            lPoints.AddRange(lNew)
                        End SyncLock
                        iStatus = 204
                    End If
                Case "GET /api/v2/buckets"
                    Dim sName As String = oRequest.QueryString("name")
                    ' Each bucket entry carries only its name here, with no id or org fields. The
                    ' list holds only buckets created through this stub, not the system buckets
                    ' InfluxDB 2 adds.
                    Dim oBuckets As New JArray
                    SyncLock oLock
                        For Each sBucket As String In lBuckets
                            If String.IsNullOrEmpty(sName) OrElse sName = sBucket Then oBuckets.Add(New JObject From {{"name", sBucket}})
                        Next
                    End SyncLock
                    sReply = New JObject From {{"buckets", oBuckets}}.ToString(Formatting.Indented)
                Case "POST /api/v2/buckets"
                    Dim oBucket As JObject = JObject.Parse(sBody)
                    SyncLock oLock
                        ' Creating a name that already exists still gives 201 in this stub, unlike
                        ' InfluxDB 2, which refuses a duplicate name with 422.
                        If Not lBuckets.Contains(CStr(oBucket("name"))) Then lBuckets.Add(CStr(oBucket("name")))
                    End SyncLock
                    iStatus = 201
                    sReply = oBucket.ToString(Formatting.Indented)
                Case "POST /api/v2/query"
                    sReply = Query(sBody)
                    sType = "text/csv"
                Case Else
                    iStatus = 404
                    sReply = "{""code"":""not found"",""message"":""path not found""}"
            End Select
        Catch ex As Exception
            iStatus = 400
            sReply = New JObject From {{"code", "invalid"}, {"message", ex.Message}}.ToString(Formatting.None)
        End Try
        Try
            Dim bReply As Byte() = Encoding.UTF8.GetBytes(sReply)
            oContext.Response.StatusCode = iStatus
            oContext.Response.ContentType = sType & "; charset=utf-8"
            If bReply.Length > 0 Then oContext.Response.OutputStream.Write(bReply, 0, bReply.Length)
            oContext.Response.Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' One line of line protocol: measurement[,tag=value...] field=value[,field=value...] [time].
    ''' A backslash escapes the next character; a point without a time gets the time of arrival.
    ''' </summary>
    Private Shared Function ParseLine(sBucket As String, sLine As String, sPrecision As String) As Point
        Dim lParts As List(Of String) = SplitUnescaped(sLine, " "c)
        If lParts.Count < 2 Then Throw New FormatException("unable to parse '" & sLine & "': missing fields")
        Dim oPoint As New Point With {.Bucket = sBucket, .Time = Date.UtcNow}
        Dim lKey As List(Of String) = SplitUnescaped(lParts(0), ","c)
        oPoint.Measurement = Unescape(lKey(0))
        For i As Integer = 1 To lKey.Count - 1
            Dim lPair As List(Of String) = SplitUnescaped(lKey(i), "="c)
            If lPair.Count <> 2 Then Throw New FormatException("unable to parse '" & sLine & "': bad tag")
            oPoint.Tags(Unescape(lPair(0))) = Unescape(lPair(1))
        Next
        For Each sField As String In SplitUnescaped(lParts(1), ","c)
            Dim lPair As List(Of String) = SplitUnescaped(sField, "="c)
            If lPair.Count <> 2 Then Throw New FormatException("unable to parse '" & sLine & "': bad field")
            Dim sValue As String = lPair(1)
            If sValue.EndsWith("i") OrElse sValue.EndsWith("u") Then sValue = sValue.Substring(0, sValue.Length - 1)
            If sValue.StartsWith("""") Then sValue = sValue.Trim(""""c)
            oPoint.Fields(Unescape(lPair(0))) = sValue
        Next
        If lParts.Count > 2 Then
            Dim iTicks As Long = Long.Parse(lParts(2), CultureInfo.InvariantCulture)
            Select Case sPrecision
                Case "s" : iTicks *= TimeSpan.TicksPerSecond
                Case "ms" : iTicks *= TimeSpan.TicksPerMillisecond
                Case "us" : iTicks *= 10
                Case Else : iTicks \= 100
            End Select
            oPoint.Time = New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddTicks(iTicks)
        End If
        Return oPoint
    End Function

    Private Shared Function SplitUnescaped(sText As String, cSeparator As Char) As List(Of String)
        Dim lResult As New List(Of String)
        Dim sb As New StringBuilder
        Dim bQuoted As Boolean = False
        Dim i As Integer = 0
        While i < sText.Length
            Dim c As Char = sText(i)
            If c = "\"c AndAlso i + 1 < sText.Length Then
                sb.Append(c).Append(sText(i + 1))
                i += 2
                Continue While
            End If
            If c = """"c Then bQuoted = Not bQuoted
            If c = cSeparator AndAlso Not bQuoted Then
                lResult.Add(sb.ToString)
                sb.Clear()
            Else
                sb.Append(c)
            End If
            i += 1
        End While
        lResult.Add(sb.ToString)
        Return lResult
    End Function

    Private Shared Function Unescape(sText As String) As String
        Return Regex.Replace(sText, "\\(.)", "$1")
    End Function

    ''' <summary>
    ''' A Flux query of the shape the plugin sends: from(bucket) |> range(start, stop) |> filter on
    ''' _measurement, _field and device |> keep |> sort(columns, desc) and an optional count(). The
    ''' answer is the CSV InfluxDB gives: a header row, then one row per value (or per device for a
    ''' count), each starting with an empty annotation column, lines ended by CR LF.
    ''' </summary>
    Private Function Query(sFlux As String) As String
        ' Flux is not run here: regexes pick out one bucket, one range, equality filters, one sort
        ' and a count. Any other part of the query is ignored rather than rejected.
        Dim sBucket As String = Regex.Match(sFlux, "from\(\s*bucket:\s*""((?:[^""\\]|\\.)*)""").Groups(1).Value
        Dim oRange As Match = Regex.Match(sFlux, "range\(\s*start:\s*([^,\s)]+)\s*(?:,\s*stop:\s*([^,\s)]+))?")
        Dim dStart As Date = If(oRange.Success, ParseTime(oRange.Groups(1).Value), Date.MinValue)
        Dim dStop As Date = If(oRange.Success AndAlso oRange.Groups(2).Success, ParseTime(oRange.Groups(2).Value), Date.MaxValue)
        Dim oFilters As New Dictionary(Of String, String)
        For Each oFilter As Match In Regex.Matches(sFlux, "filter\(fn:\s*\(r\)\s*=>\s*r(?:\.(\w+)|\[""(\w+)""\])\s*==\s*""((?:[^""\\]|\\.)*)""\s*\)")
            oFilters(If(oFilter.Groups(1).Success, oFilter.Groups(1).Value, oFilter.Groups(2).Value)) = Unescape(oFilter.Groups(3).Value)
        Next
        Dim oSort As Match = Regex.Match(sFlux, "sort\(\s*columns:\s*\[""(\w+)""\]\s*(?:,\s*desc:\s*(true|false))?")

        Dim lRows As New List(Of KeyValuePair(Of Point, String))
        SyncLock oLock
            For Each oPoint As Point In lPoints
                If oPoint.Bucket <> sBucket OrElse oPoint.Time < dStart OrElse oPoint.Time >= dStop Then Continue For
                Dim bKeep As Boolean = True
                For Each oFilter In oFilters
                    Select Case oFilter.Key
                        Case "_measurement" : bKeep = bKeep AndAlso oPoint.Measurement = oFilter.Value
                        Case "_field" : bKeep = bKeep AndAlso oPoint.Fields.ContainsKey(oFilter.Value)
                        Case Else : bKeep = bKeep AndAlso oPoint.Tags.ContainsKey(oFilter.Key) AndAlso oPoint.Tags(oFilter.Key) = oFilter.Value
                    End Select
                Next
                If Not bKeep Then Continue For
                Dim sField As String = If(oFilters.ContainsKey("_field"), oFilters("_field"), oPoint.Fields.Keys.First)
                lRows.Add(New KeyValuePair(Of Point, String)(oPoint, oPoint.Fields(sField)))
            Next
        End SyncLock

        Dim sb As New StringBuilder
        If Regex.IsMatch(sFlux, "\|>\s*count\(\)") Then
            If lRows.Count = 0 Then Return vbCrLf
            sb.Append(",result,table,device,_value").Append(vbCrLf)
            Dim iTable As Integer = 0
            For Each oGroup In lRows.GroupBy(Function(r) Device(r.Key))
                sb.Append(",count,").Append(iTable).Append(",").Append(oGroup.Key).Append(",").Append(oGroup.Count).Append(vbCrLf)
                iTable += 1
            Next
            Return sb.Append(vbCrLf).ToString
        End If

        If lRows.Count = 0 Then Return vbCrLf
        Dim sColumn As String = If(oSort.Success, oSort.Groups(1).Value, "_time")
        Dim bDescending As Boolean = oSort.Success AndAlso oSort.Groups(2).Value = "true"
        Dim lSorted As List(Of KeyValuePair(Of Point, String))
        Select Case sColumn
            Case "_value" : lSorted = lRows.OrderBy(Function(r) Val(r.Value)).ToList
            Case "device" : lSorted = lRows.OrderBy(Function(r) Device(r.Key)).ThenBy(Function(r) r.Key.Time).ToList
            Case Else : lSorted = lRows.OrderBy(Function(r) r.Key.Time).ToList
        End Select
        If bDescending Then lSorted.Reverse()
        sb.Append(",result,table,_time,_value,device").Append(vbCrLf)
        For Each oRow In lSorted
            sb.Append(",_result,0,").Append(oRow.Key.Time.ToString("yyyy-MM-dd'T'HH:mm:ss.fffffff'Z'", CultureInfo.InvariantCulture))
            sb.Append(",").Append(oRow.Value).Append(",").Append(Device(oRow.Key)).Append(vbCrLf)
        Next
        Return sb.Append(vbCrLf).ToString
    End Function

    Private Shared Function Device(oPoint As Point) As String
        Return If(oPoint.Tags.ContainsKey("device"), oPoint.Tags("device"), "")
    End Function

    Private Shared Function ParseTime(sTime As String) As Date
        Return Date.Parse(sTime, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal)
    End Function

End Class
