' Connects a HomeSeer MQTT plugin to the Sense web API. It logs in with stored credentials, polls
' device, status and timeline data on a background loop, and republishes each response on internal
' MQTT topics. A websocket realtime feed runs beside the poll loop. Its updates are flattened into
' one JSON object of wattages, and each new key gets its own HomeSeer feature. The token, monitor
' id and user id are cached in the INI file and used by every request, while the bGetToken flag
' lets failed requests, websocket errors and callers make the loop log in again before its next
' poll. A separate on-demand path fetches trend history into arrays and renders them as an HTML
' chart with period buttons.
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports HomeSeer.PluginSdk.Devices

Friend Class Sense
    ''' <summary>
    ''' Shared by every request built in SenseRequest, so cookies set by one response are sent again
    ''' on later requests.
    ''' </summary>
    Private cookieContainer As New CookieContainer
    Private sToken As String
    Private sMonitorId As String
    Private sUserId As String
    Private sAccountId As String
    ''' <summary>
    ''' While True, the poll loop stops fetching data and calls GetToken on each pass instead. It is
    ''' raised by 401 errors, websocket errors, an "Unauthorized" realtime message or
    ''' GetSenseAuthorization, and cleared only when a login succeeds or the thread is restarted.
    ''' </summary>
    Private bGetToken As Boolean
    ''' <summary>
    ''' Nothing means no realtime feed is open; the poll loop opens a new one on its next pass
    ''' whenever it finds this empty.
    ''' </summary>
    Private ws As WebSocketSharp.WebSocket
    Private realTimeData As SenseRealTimeModel
    Private trendData As SenseTrendModel
    ''' <summary>
    ''' Rows are trend steps and columns are series: column 0 holds the totals and column n holds
    ''' device n-1. StripTrendData resizes it for each fetched trend.
    ''' </summary>
    Private senseHistory(30, 0) As Double
    Private senseXLabels() As String
    ''' <summary>
    ''' Starts empty, so SenseChart finds no series until a trend has been stripped; index 0 is
    ''' always "Total" after a strip.
    ''' </summary>
    Private senseNames() As String = New String() {}
    Private senseTrendSteps As Integer = 0
    Private senseTrendFirstDate As Date
    Private senseTrendLastDate As Date
    Private senseTrendPeriod As String
    ''' <summary>
    ''' Loads the token, monitor, user and account ids cached by an earlier GetSenseToken, so
    ''' polling can start without logging in. The token is stored encrypted and decrypted here.
    ''' </summary>
    Public Sub New()
        sToken = DeCryptVBS(hs.GetINISetting("General", "SenseToken", "", MQTT_INI_FILE), "MQTT")
        sMonitorId = hs.GetINISetting("General", "SenseSensorMonitor", "", MQTT_INI_FILE)
        sUserId = hs.GetINISetting("General", "SenseSensorUser", "", MQTT_INI_FILE)
        sAccountId = hs.GetINISetting("General", "SenseSensorAccount", "", MQTT_INI_FILE)
        senseTrendPeriod = hs.GetINISetting("General", "SensePeriod", "DAY", MQTT_INI_FILE)
        hsWritelog("branelorMQTT Debug", "Sense Start")
    End Sub

    Public Property TrendPeriod() As String
        Get
            Return senseTrendPeriod
        End Get
        Set(ByVal value As String)
            senseTrendPeriod = value
        End Set
    End Property

    ''' <summary>
    ''' Only raises the flag; the login itself happens on the poll thread's next pass, which keeps
    ''' all token fetching on that thread.
    ''' </summary>
    Public Sub GetSenseAuthorization()

        bGetToken = True
    End Sub
    ''' <summary>
    ''' Clears any pending re-login request first, so the new loop starts polling straight away when
    ''' cached credentials exist.
    ''' </summary>
    Public Sub StartSenseThread()

        bGetToken = False
        Threading.ThreadPool.QueueUserWorkItem(Sub() SenseThread())
    End Sub
    ''' <summary>
    ''' Leaves bGetToken set when the login fails, so each later poll pass tries again after the
    ''' poll delay.
    ''' </summary>
    Private Sub GetToken()

        Dim sErr As String = GetSenseToken()
        If sErr = "" Then bGetToken = False
    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread until shutdown or a disconnect request. Each pass either polls,
    ''' when a token and monitor id exist and no re-login is pending, or logs in. gSenseThreadActive
    ''' lets other code see whether the loop is still running.
    ''' </summary>
    Private Sub SenseThread()


        gSenseThreadActive = True
        Dim iLoop As Integer = 0

        Try
            While Not gShutdown AndAlso gSenseDisconnect = 0
                hsWritelog("branelorMQTT Debug", "Sense Thread " & (sToken = "").ToString & " " & sMonitorId & " " & bGetToken.ToString)
                If sToken <> "" AndAlso sMonitorId <> "" AndAlso Not bGetToken Then
                    hsWritelog("branelorMQTT Debug", "Sense Thread ws " & (ws Is Nothing).ToString)
                    ' Reopens the realtime feed here because the websocket handlers clear ws on
                    ' close and after each realtime update.
                    If ws Is Nothing Then StartSenseRealTime()

                    Dim sResp As String = ""
                    Dim sTopic As String = ""
                    ' The index of gSenseEnable selects the data kind: 0 devices, 1 status, 2
                    ' timeline. Each enabled kind is fetched and published in that order.
                    For iType As Integer = 0 To gSenseEnable.Length - 1

                        If gSenseEnable(iType) Then
                            Select Case iType
                                Case 0
                                    sTopic = "sense/devices/" & sMonitorId
                                    sResp = GetSenseDevices()
                                Case 1
                                    sTopic = "sense/status/" & sMonitorId
                                    sResp = GetSenseStatus()
                                Case 2
                                    ' The timeline topic is keyed by the user id, unlike the other
                                    ' two, which use the monitor id.
                                    sTopic = "sense/timeline/" & sUserId
                                    sResp = GetSenseTimeline()
                            End Select
                            ' An empty response means the request failed, so nothing is published
                            ' for that kind on this pass.
                            If sResp <> "" Then
                                If sResp.StartsWith("[") Then
                                    ' Strips one outer pair of brackets so a single-element array
                                    ' is published as its element, e.g. "[{a}]" of length 5
                                    ' becomes Substring(1, 3) = "{a}".
                                    sResp = sResp.Substring(1, sResp.Length - 2)
                                End If

                                SendMQTTInternal(sTopic, sResp)

                            End If
                        End If
                    Next


                Else
                    GetToken()

                End If
                ' The delay runs after every pass, whether it polled or logged in, so failed
                ' logins are also spaced by gSensePollrate milliseconds.
                Threading.Thread.Sleep(gSensePollrate)

            End While
        Catch e As Exception
            hsWritelogEx("branelorMQTT Debug", "Sense thread exit on error", e)
        End Try

        gSenseThreadActive = False

    End Sub
    ''' <summary>
    ''' Publishes one usage history fetch, with the same bracket stripping as the poll loop.
    ''' </summary>
    Private Sub GetSenseHistory(sGranularity As String)

        Dim sTopic As String = "sense/usasge/" & sMonitorId & "/" & sGranularity

        Dim sResp As String = ""

        sResp = GetSenseUsage(sGranularity)
        If sResp <> "" Then
            If sResp.StartsWith("[") Then
                sResp = sResp.Substring(1, sResp.Length - 2)
            End If

            SendMQTTInternal(sTopic, sResp)

        End If
    End Sub
    ''' <summary>
    ''' Fetches a trend for the given scale and, when it parses, copies it into the chart arrays
    ''' through StripTrendData. It returns False on an empty response or a failed parse, leaving the
    ''' previous arrays in place.
    ''' </summary>
    Public Function GetSenseTrend(sGranularity As String) As Boolean

        Dim sTopic As String = "sense/trend/" & sMonitorId & "/" & sGranularity
        Dim sResp As String = ""

        sResp = GetSenseTrends(sGranularity)
        If sResp = "" Then Return False
        trendData = ToClass(Of SenseTrendModel)(sResp, Nothing)

        If trendData IsNot Nothing Then
            StripTrendData()
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Builds a request carrying the fixed client-version header, an optional extra header (the
    ''' bearer token for data calls), a form content type and the shared cookie container. It
    ''' returns Nothing if building fails.
    ''' </summary>
    Private Function SenseRequest(sEndPoint As String, sHeader As String) As HttpWebRequest

        Dim myHttpWebRequest As HttpWebRequest
        Try
            Dim scheme As String = "https://"
            Dim host As String = "api.sense.com"

            ' An INI "SenseURL" value replaces the default base address; the endpoint path is
            ' appended to it.
            Dim sUrl As String = hs.GetINISetting("General", "SenseURL", scheme & host, MQTT_INI_FILE) & sEndPoint
            Dim myUri As New Uri(sUrl)

            ' Sets the TLS versions on ServicePointManager, which affects all later HttpWebRequest
            ' connections in the process, not just this one.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            myHttpWebRequest = DirectCast(WebRequest.Create(myUri), HttpWebRequest)
            Dim ReqHeader As New WebHeaderCollection
            ReqHeader.Add("Sense-Client-Version:1.3.7-9be446d")
            If sHeader <> "" Then
                ReqHeader.Add(sHeader)
            End If
            myHttpWebRequest.Headers = ReqHeader
            myHttpWebRequest.ContentType = "application/x-www-form-urlencoded"
            ' The Host header is always the default host, whatever base address the INI supplies.
            myHttpWebRequest.Host = host

            myHttpWebRequest.UserAgent = "okhttp/3.4.1"
            Dim myCookie As New Cookie("sessionvariable", "sensewebsession")
            cookieContainer.Add(myUri, myCookie)
            myHttpWebRequest.CookieContainer = cookieContainer

        Catch e As Exception
            hsWritelogEx("branelorMQTT Debug", "SenseRequest", e)
            myHttpWebRequest = Nothing
        End Try

        Return myHttpWebRequest

    End Function

    ''' <summary>
    ''' Logs in with the configured username and password and returns "" on success or an error
    ''' message. On success it replaces the cached token and ids in memory and in the INI file,
    ''' which is what lets the poll loop resume.
    ''' </summary>
    Public Function GetSenseToken() As String

        Dim myHttpWebRequest As HttpWebRequest
        Dim myHttpWebResponse As HttpWebResponse = Nothing
        Dim myWriter As IO.Stream = Nothing

        Dim sResp As String = ""
        Dim sErr As String = ""
        Dim sEndPoint As String = "/apiservice/api/v1/authenticate"
        ' Both values are percent-escaped so characters such as "&" or "=" in a password cannot
        ' split the form fields.
        Dim sSend As String = "email=" & System.Uri.EscapeDataString(gSenseUsername) & "&password=" + System.Uri.EscapeDataString(gSensePassword)
        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(sSend)

        myHttpWebRequest = SenseRequest(sEndPoint, "")

        myHttpWebRequest.Method = "POST"
        myHttpWebRequest.SendChunked = True
        myHttpWebRequest.TransferEncoding = "compress"
        myHttpWebRequest.ContentLength = byteArray.Length

        Try
            myWriter = myHttpWebRequest.GetRequestStream()
            myWriter.Write(byteArray, 0, byteArray.Length)
        Catch e As Exception
            sErr = e.Message
            hsWritelogEx("branelorMQTT Debug", "Sense Auth 1", e)
        Finally
            If (Not (myWriter Is Nothing)) Then
                myWriter.Close()
            End If
        End Try

        hsWritelog("branelorMQTT Debug", "GetSenseToken " & sErr)

        ' The response is read only if the body was written without error; otherwise sErr already
        ' holds the write failure.
        If sErr = "" Then
            Try

                myHttpWebResponse = DirectCast(myHttpWebRequest.GetResponse(), HttpWebResponse)

                Using srReader As New IO.StreamReader(myHttpWebResponse.GetResponseStream())
                    sResp = srReader.ReadToEnd()
                End Using
                myHttpWebResponse.Cookies = cookieContainer.GetCookies(myHttpWebResponse.ResponseUri)

            Catch e As Exception
                sErr = e.Message
                hsWritelogEx("branelorMQTT Debug", "Sense Auth 2", e)
            Finally
                If myHttpWebResponse IsNot Nothing Then
                    myHttpWebResponse.Close()
                    myHttpWebResponse.Dispose()
                End If
            End Try
        End If
        hsWritelog("branelorMQTT Debug", "Sense Auth Response: " & sResp.Length.ToString & " bytes")
        If sErr = "" Then

            ' This local sToken hides the field of the same name, which is why the field is
            ' written through Me.sToken below.
            Dim sToken As String = GetJSONItem("access_token", sResp)

            Dim sId As String = ""
            If sToken <> "" Then
                ' The monitor id is cut out of the raw JSON text rather than parsed. Only the
                ' first monitor in the array is taken, and only when "id" is its first key.
                Dim sToStr = """monitors"":[{""id"":"
                Dim iPos As Integer = InStr(sResp, sToStr)
                If iPos > 0 Then
                    iPos += sToStr.Length
                    Dim iPosEnd As Integer = InStr(iPos, sResp, ",")
                    If iPosEnd > 0 Then

                        ' InStr positions are 1-based and Substring is 0-based. Example: with the
                        ' 18-character marker found at position 1, iPos becomes 19, the first id
                        ' digit. For id 123 the comma is at 22, so Substring(18, 3) gives "123".
                        sId = sResp.Substring(iPos - 1, iPosEnd - iPos)
                    End If

                End If
            End If

            ' Both the token and a monitor id are required; missing either keeps the old cached
            ' values and returns an error.
            If sToken = "" OrElse sId = "" Then
                sErr = "Sense Authorization Token or Monitor Id not available"
            Else

                Me.sToken = sToken
                sMonitorId = sId
                sUserId = GetJSONItem("user_id", sResp)
                sAccountId = GetJSONItem("account_id", sResp)
                hs.SaveINISetting("General", "SenseToken", CryptVBS(Me.sToken, "MQTT"), MQTT_INI_FILE)
                hs.SaveINISetting("General", "SenseSensorMonitor", sMonitorId, MQTT_INI_FILE)
                hs.SaveINISetting("General", "SenseSensorUser", sUserId, MQTT_INI_FILE)
                hs.SaveINISetting("General", "SenseSensorAccount", sAccountId, MQTT_INI_FILE)
            End If
        End If

        Return sErr

    End Function
    ''' <summary>
    ''' Returns the monitor's device list JSON, or "" on failure. GetSenseStatus, GetSenseUsage,
    ''' GetSenseTrends and GetSenseTimeline follow the same request and error pattern.
    ''' </summary>
    Private Function GetSenseDevices() As String

        Dim sHeader As String = "Authorization:bearer " & sToken
        Dim myHttpWebRequest As HttpWebRequest
        Dim myHttpWebResponse As HttpWebResponse = Nothing
        Dim myWriter As IO.Stream = Nothing

        Dim sResp As String = ""
        Dim sErr As String = ""

        myHttpWebRequest = SenseRequest("/apiservice/api/v1/app/monitors/" & sMonitorId & "/devices", sHeader)

        myHttpWebRequest.Method = "GET"

        Try
            myHttpWebResponse = DirectCast(myHttpWebRequest.GetResponse(), HttpWebResponse)

            If myHttpWebResponse IsNot Nothing Then
                Using srReader As New IO.StreamReader(myHttpWebResponse.GetResponseStream())
                    sResp = srReader.ReadToEnd()

                End Using
            Else
                sErr = "Sense Status no Response"
                hsWritelog("branelorMQTT Debug", "Sense Get Device No Response")
            End If


        Catch e As Exception

            sErr = e.Message
            hsWritelogEx("branelorMQTT Debug", "Sense Get Device Response Error", e)

            ' A 401 is detected only from the exception message text. Setting bGetToken makes the
            ' next poll pass log in instead of fetching data.
            If InStr(sErr, "401") > 0 Then bGetToken = True

        Finally
            ' Runs after the catch too, so a failed request is logged here as well, and sResp
            ' stays "" for the caller.
            If myHttpWebResponse Is Nothing Then
                sErr = "Sense Get Device Finally no Response"
                hsWritelog("branelorMQTT Debug", sErr)

            Else
                myHttpWebResponse.Close()
                myHttpWebResponse.Dispose()
            End If
        End Try

        hsWritelog("branelorMQTT Debug", "Sense Device Response: " & sResp)

        Return sResp

    End Function
    ''' <summary>
    ''' Returns the monitor status JSON, or "" on failure, and flags a re-login on a 401.
    ''' </summary>
    Private Function GetSenseStatus() As String

        Dim sHeader As String = "Authorization:bearer " & sToken
        Dim myHttpWebRequest As HttpWebRequest
        Dim myHttpWebResponse As HttpWebResponse = Nothing
        Dim myWriter As IO.Stream = Nothing

        Dim sResp As String = ""
        Dim sErr As String = ""

        myHttpWebRequest = SenseRequest("/apiservice/api/v1/app/monitors/" & sMonitorId & "/status", sHeader)

        myHttpWebRequest.Method = "GET"

        Try
            myHttpWebResponse = DirectCast(myHttpWebRequest.GetResponse(), HttpWebResponse)

            If myHttpWebResponse IsNot Nothing Then
                Using srReader As New IO.StreamReader(myHttpWebResponse.GetResponseStream())
                    sResp = srReader.ReadToEnd()

                End Using
            Else
                sErr = "Sense Status no Response"
                hsWritelog("branelorMQTT Debug", "Sense Get Status No Response")
            End If


        Catch e As Exception

            sErr = e.Message
            If InStr(sErr, "401") > 0 Then bGetToken = True
            hsWritelogEx("branelorMQTT Debug", "Sense Get Status Response Error", e)

        Finally
            If myHttpWebResponse Is Nothing Then
                sErr = "Sense Get Status Finally no Response"
                hsWritelog("branelorMQTT Debug", sErr)

            Else
                myHttpWebResponse.Close()
                myHttpWebResponse.Dispose()
            End If
        End Try


        hsWritelog("branelorMQTT Debug", "Sense Status Response: " & sResp)
        Return sResp

    End Function

    ''' <summary>
    ''' Computes a start time from the granularity and asks for 100 frames of usage from that point.
    ''' Plain names start a fixed span back from now, while "THIS" names start at the beginning of
    ''' the current period.
    ''' </summary>
    Private Function GetSenseUsage(sGranularity As String) As String

        Dim sHeader As String = "Authorization:bearer " & sToken
        Dim myHttpWebRequest As HttpWebRequest
        Dim myHttpWebResponse As HttpWebResponse = Nothing
        Dim myWriter As IO.Stream = Nothing

        Dim sResp As String = ""
        Dim sErr As String = ""
        Dim sStart As String
        Dim sFrames As String
        Dim dDate As Date = Now
        Dim iYear As Integer = dDate.Year
        Dim iMonth As Integer = dDate.Month
        Dim iDay As Integer = dDate.Day
        Dim iHour As Integer = dDate.Hour
        Dim iMinute As Integer = dDate.Minute
        ' Midnight of today, the base for the "THIS" cases that truncate the current time.
        Dim dBaseDate As Date = DateSerial(iYear, iMonth, iDay)

        Select Case sGranularity
            Case "SECOND"
                dDate = DateAdd(DateInterval.Second, -1, dDate)
            Case "MINUTE"
                dDate = DateAdd(DateInterval.Minute, -1, dDate)
            Case "THISMINUTE"
                ' Adds today's elapsed whole minutes to midnight, so 14:37:52 becomes 14:37:00.
                dDate = DateAdd(DateInterval.Minute, iHour * 60 + iMinute, dBaseDate)
            Case "HOUR"
                dDate = DateAdd(DateInterval.Hour, -1, dDate)
            Case "THISHOUR"
                dDate = DateAdd(DateInterval.Hour, iHour, dBaseDate)
            Case "DAY"
                dDate = DateAdd(DateInterval.Day, -1, dDate)
            Case "THISDAY"
                dDate = dBaseDate
            Case "WEEK"
                ' Goes back 14 days, not 7.
                dDate = DateAdd(DateInterval.Day, -14, dDate)
            Case "THISWEEK"

                ' Counts the days since the last Sunday. Example: on a Wednesday that is day 10 of
                ' the year, diff is 3 and the offset is 10 - 1 - 3 = 6, so January 1 plus 6 days
                ' gives January 7, that Sunday.
                Dim diffFirstWeekDay As Integer = (7 + (dDate.DayOfWeek - DayOfWeek.Sunday)) Mod 7
                Dim firstDayofweekofYear As Integer = dDate.DayOfYear - 1 - diffFirstWeekDay
                dDate = DateAdd(DateInterval.Day, firstDayofweekofYear, DateSerial(iYear, 1, 1))

            Case "MONTH"
                dDate = DateAdd(DateInterval.Month, -1, dDate)
            Case "THISMONTH"
                dDate = DateSerial(iYear, iMonth, 1)
            Case "THISYEAR"
                dDate = DateSerial(iYear, 1, 1)
            ' Any other granularity, such as "YEAR", starts one year back.
            Case Else
                dDate = DateAdd(DateInterval.Year, -1, dDate)

        End Select
        ' Converted from local time to UTC and written as year-month-day T
        ' hour:minute:second.milliseconds Z before being escaped into the query string.
        sStart = dDate.ToUniversalTime().ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff'Z'")
        sFrames = "100"

        ' "THIS" is removed so the API receives the base granularity, e.g. "THISHOUR" is sent as
        ' "HOUR".
        myHttpWebRequest = SenseRequest("/apiservice/api/v1/app/history/usage?monitor_id=" & sMonitorId & "&granularity=" & sGranularity.Replace("THIS", "") & "&start=" & System.Uri.EscapeDataString(sStart) & "&frames=" & sFrames, sHeader)

        myHttpWebRequest.Method = "GET"

        Try
            myHttpWebResponse = DirectCast(myHttpWebRequest.GetResponse(), HttpWebResponse)

            If myHttpWebResponse IsNot Nothing Then
                Using srReader As New IO.StreamReader(myHttpWebResponse.GetResponseStream())
                    sResp = srReader.ReadToEnd()
                End Using
            Else
                sErr = "Sense Get Usage no Response"
                hsWritelog("branelorMQTT Debug", "Sense Get Usage No Response")
            End If


        Catch e As Exception

            sErr = e.Message
            hsWritelogEx("branelorMQTT Debug", "Sense Get Usage Response Error", e)
            If InStr(sErr, "401") > 0 Then bGetToken = True

        Finally
            If myHttpWebResponse Is Nothing Then
                sErr = "Sense Get Usage Finally no Response"
                hsWritelog("branelorMQTT Debug", sErr)

            Else
                myHttpWebResponse.Close()
                myHttpWebResponse.Dispose()
            End If
        End Try

        hsWritelog("branelorMQTT Debug", "Sense Usage Response: " & sResp)
        Return sResp

    End Function

    ''' <summary>
    ''' Requests trends at the given scale with the current UTC time as start. It returns the raw
    ''' JSON or "", and flags a re-login on a 401.
    ''' </summary>
    Private Function GetSenseTrends(sGranularity As String) As String

        Dim sHeader As String = "Authorization:bearer " & sToken
        Dim myHttpWebRequest As HttpWebRequest
        Dim myHttpWebResponse As HttpWebResponse = Nothing
        Dim myWriter As IO.Stream = Nothing

        Dim sResp As String = ""
        Dim sErr As String = ""
        Dim sStart As String

        sStart = Now.ToUniversalTime().ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff'Z'")

        myHttpWebRequest = SenseRequest("/apiservice/api/v1/app/history/trends?monitor_id=" & sMonitorId & "&scale=" & sGranularity & "&start=" & System.Uri.EscapeDataString(sStart), sHeader)

        myHttpWebRequest.Method = "GET"

        Try
            myHttpWebResponse = DirectCast(myHttpWebRequest.GetResponse(), HttpWebResponse)

            If myHttpWebResponse IsNot Nothing Then
                Using srReader As New IO.StreamReader(myHttpWebResponse.GetResponseStream())
                    sResp = srReader.ReadToEnd()
                End Using
            Else
                sErr = "Sense Get Trend no Response"
                hsWritelog("branelorMQTT Debug", "Sense Get Trends No Response")
            End If


        Catch e As Exception

            sErr = e.Message
            hsWritelogEx("branelorMQTT Debug", "Sense Get Trend Response Error", e)
            If InStr(sErr, "401") > 0 Then bGetToken = True

        Finally
            If myHttpWebResponse Is Nothing Then
                sErr = "Sense Get Trend Finally no Response"
                hsWritelog("branelorMQTT Debug", sErr)

            Else
                myHttpWebResponse.Close()
                myHttpWebResponse.Dispose()
            End If
        End Try

        hsWritelog("branelorMQTT Debug", "Sense Trend Response: " & sResp)
        Return sResp

    End Function

    ''' <summary>
    ''' Requests the user's timeline, keyed by user id rather than monitor id. It returns the JSON
    ''' or "", and flags a re-login on a 401.
    ''' </summary>
    Private Function GetSenseTimeline() As String

        Dim sHeader As String = "Authorization:bearer " & sToken
        Dim myHttpWebRequest As HttpWebRequest
        Dim myHttpWebResponse As HttpWebResponse = Nothing
        Dim myWriter As IO.Stream = Nothing

        Dim sResp As String = ""
        Dim sErr As String = ""

        myHttpWebRequest = SenseRequest("/apiservice/api/v1/users/" & sUserId & "/timeline", sHeader)

        myHttpWebRequest.Method = "GET"

        Try
            myHttpWebResponse = DirectCast(myHttpWebRequest.GetResponse(), HttpWebResponse)

            If myHttpWebResponse IsNot Nothing Then
                Using srReader As New IO.StreamReader(myHttpWebResponse.GetResponseStream())
                    sResp = srReader.ReadToEnd()
                End Using
            Else
                sErr = "Sense Get Timeline no Response"
                hsWritelog("branelorMQTT Debug", "Sense Get Trends No Response")
            End If


        Catch e As Exception

            sErr = e.Message
            hsWritelogEx("branelorMQTT Debug", "Sense Get Timeline Response Error", e)
            If InStr(sErr, "401") > 0 Then bGetToken = True

        Finally
            If myHttpWebResponse Is Nothing Then
                sErr = "Sense Get Timeline Finally no Response"
                hsWritelog("branelorMQTT Debug", sErr)

            Else
                myHttpWebResponse.Close()
                myHttpWebResponse.Dispose()
            End If
        End Try

        hsWritelog("branelorMQTT Debug", "Sense Timeline Response: " & sResp)
        Return sResp

    End Function

    ''' <summary>
    ''' Opens the realtime websocket, passing the current token in the query string and the monitor
    ''' id in the path. The base address can be overridden in the INI. Only websocket exceptions are
    ''' caught here.
    ''' </summary>
    Public Sub StartSenseRealTime()
        Try
            hsWritelog("branelorMQTT Debug", "Sense StartRealTime")
            Dim sURL As String = hs.GetINISetting("General", "SenseRealtimeURL", "wss://clientrt.sense.com", MQTT_INI_FILE) & "/monitors/" & sMonitorId & "/realtimefeed?access_token=" & sToken

            ws = New WebSocketSharp.WebSocket(sURL)
            AddHandler ws.OnOpen, AddressOf wsOpen
            AddHandler ws.OnClose, AddressOf wsClose
            AddHandler ws.OnError, AddressOf wsError
            AddHandler ws.OnMessage, AddressOf wsMessage
            ' Secure connections are limited to TLS 1.2.
            If ws.IsSecure Then ws.SslConfiguration.EnabledSslProtocols = System.Security.Authentication.SslProtocols.Tls12
            ws.Connect()
        Catch e As WebSocketSharp.WebSocketException
            hsWritelogEx(PLUGIN_NAME, "Sense RealTime Error", e)
        End Try

    End Sub
    Private Sub wsOpen(sender As Object, e As EventArgs)

        hsWritelog("branelorMQTT Debug", "Sense wsOpen")

    End Sub
    ''' <summary>
    ''' Clearing ws makes the poll loop open a fresh connection on its next pass.
    ''' </summary>
    Private Sub wsClose(sender As Object, e As WebSocketSharp.CloseEventArgs)

        hsWritelog("branelorMQTT Debug", "Sense wsClose " & e.Code.ToString & " " & e.Reason)

        ws = Nothing

    End Sub
    ''' <summary>
    ''' Handles each realtime message on the websocket's event thread. It publishes flattened
    ''' wattages for realtime updates and the raw text for any other message, on the monitor's
    ''' realtime topic.
    ''' </summary>
    Public Sub wsMessage(sender As Object, e As WebSocketSharp.MessageEventArgs)

        Dim sData As String = e.Data

        hsWritelog("branelorMQTT Debug", "Sense Realtime: " & sData)
        If sData <> "" Then
            ' Logs in again at once on this event thread rather than waiting for the poll loop;
            ' the flag stays set if the login fails.
            If InStrRev(sData, "Unauthorized") > 0 Then
                bGetToken = True
                GetToken()
            End If

            ' Each realtime update closes the socket after it arrives, so the poll loop reconnects
            ' and readings come in about once per poll interval.
            If InStrRev(sData, "realtime_update") > 0 Then StopWebSocket()

            realTimeData = ToClass(Of SenseRealTimeModel)(sData, Nothing)
            ' Only realtime updates are flattened; other message types are published exactly as
            ' received.
            If realTimeData.OType = "realtime_update" Then
                sData = StripRealTimeData()
            End If
            Dim sTopic As String = "sense/realtime/" & sMonitorId
            SendMQTTInternal(sTopic, sData)

        End If

    End Sub
    ''' <summary>
    ''' Any websocket error makes the poll loop log in again before its next poll.
    ''' </summary>
    Public Sub wsError(sender As Object, e As WebSocketSharp.ErrorEventArgs)

        bGetToken = True
        hsWritelog(PLUGIN_NAME, "Sense RealTime Error " & e.Message)

    End Sub

    ''' <summary>
    ''' Errors from Close are ignored, and ws is always cleared so the poll loop can open a new
    ''' socket.
    ''' </summary>
    Public Sub StopWebSocket()
        Try
            hsWritelog("branelorMQTT Debug", "Sense StopWebSocket")
            If ws IsNot Nothing Then
                ws.Close()
            End If
        Catch

        End Try
        ws = Nothing

    End Sub
    ''' <summary>
    ''' Blocks the caller and retries Connect every 5 seconds until the socket reports it is alive.
    ''' </summary>
    Private Sub wsReconnect()

        hsWritelog("branelorMQTT Debug", "Sense wsReconnect")

        Do Until ws.IsAlive
            Threading.Thread.Sleep(5000)
            ws.Connect()
        Loop

    End Sub
    ''' <summary>
    ''' Copies parsed trend data into the chart arrays. Column 0 gets the totals, column n gets
    ''' device n-1, and the names array uses the same indexes. Failures are only logged, and arrays
    ''' resized before the failure stay resized.
    ''' </summary>
    Public Sub StripTrendData()

        Try


            senseTrendSteps = trendData.Steps
            ' Room for 366 steps and one column per device plus the totals; a trend with more
            ' steps than that makes the copy throw into the catch.
            ReDim senseHistory(365, trendData.Consumption.Devices.Length)
            ReDim senseXLabels(senseTrendSteps - 1)
            ReDim senseNames(trendData.Consumption.Devices.Length)
            senseTrendFirstDate = DateTime.Parse(trendData.Start).ToLocalTime()
            senseTrendLastDate = DateTime.Parse(trendData.Oend).ToLocalTime()

            senseNames(0) = "Total"
            Dim iStep As Integer
            For iStep = 0 To trendData.Consumption.Totals.Length - 1
                senseHistory(iStep, 0) = trendData.Consumption.Totals(iStep)
            Next

            For iDevice As Integer = 0 To trendData.Consumption.Devices.Length - 1
                senseNames(iDevice + 1) = trendData.Consumption.Devices(iDevice).Name
                For iStep = 0 To trendData.Consumption.Devices(iDevice).History.Length - 1
                    Dim dHistory = trendData.Consumption.Devices(iDevice).History(iStep)
                    senseHistory(iStep, iDevice + 1) = dHistory
                Next
            Next

            ' A week scale uses fixed weekday labels; other scales number the steps from 1, e.g.
            ' 24 steps give "1" to "24".
            If trendData.Scale = "week" Then
                senseXLabels = New String() {"Mon", "Tue", "Wed", "Thu", "Fri", "Sat", "Sun"}
            Else
                For iStep = 1 To senseTrendSteps
                    senseXLabels(iStep - 1) = iStep.ToString
                Next
            End If
        Catch e As Exception
            hsWritelogEx("branelorMQTT Debug", "Strip SenseTrend", e)
        End Try


    End Sub

    ''' <summary>
    ''' Builds one flat JSON object: solar percentage, total watts, then one "&lt;device name&gt;
    ''' Watts" entry per device. Example: {"solar_pct":0,"Total Watts":512,"Fridge Watts":90}. Any
    ''' key not yet known gets a HomeSeer feature on first sight.
    ''' </summary>
    Public Function StripRealTimeData() As String

        ' Matches the source key format that AddSenseDevice registers: realtime topic, colon, then
        ' the JSON key.
        Dim sKey As String = "sense/realtime/" & sMonitorId & ":"
        Dim sStrip As String

        Dim sb As New System.Text.StringBuilder
        sb.Append("{")
        sb.Append("""solar_pct"":")
        sb.Append(realTimeData.payload.Solar_pct.ToString)

        Dim sTyp As String = "Total Watts"
        sb.Append(",""")
        sb.Append(sTyp)
        sb.Append(""":")
        sb.Append(realTimeData.payload.W.ToString)
        If Not MQTTReceiveDictionary.ContainsKey(sKey & sTyp) Then
            AddSenseDevice(sTyp)
        End If

        For iDevice As Integer = 0 To realTimeData.payload.Devices.Length - 1

            sb.Append(",""")
            sTyp = realTimeData.payload.Devices(iDevice).Name & " Watts"
            sb.Append(sTyp)
            sb.Append(""":")
            sb.Append(realTimeData.payload.Devices(iDevice).W.ToString)
            If Not MQTTReceiveDictionary.ContainsKey(sKey & sTyp) Then
                AddSenseDevice(sTyp)
            End If


        Next

        sb.Append("}")

        sStrip = sb.ToString

        Return sStrip
    End Function
    ''' <summary>
    ''' Creates a HomeSeer feature for one realtime JSON key under the monitor's parent device,
    ''' creating that parent once. It registers the feature in the MQTT lookup tables, saves it, and
    ''' sets up a watt display.
    ''' </summary>
    Private Sub AddSenseDevice(sKey As String)

        Dim mr As New MqttReport
        Dim iParent As Integer
        Dim sParent As String = "sense/realtime/" & sMonitorId

        Dim sSource As String = sParent & ":" & sKey

        Dim sUnits As String = " W"

        ' Reuses the monitor's parent device if one exists. Both locations are set to "Sense" only
        ' when the parent is first created.
        If Not ParentDictionary.TryGetValue(sParent, iParent) Then
            iParent = NewParent(sParent)

            hs.UpdatePropertyByRef(iParent, EProperty.Location, "Sense")
            hs.UpdatePropertyByRef(iParent, EProperty.Location2, "Sense")
        End If


        With mr
            .Init()
            .Source = sSource
            .StatusType = StatusTypes.Status
            .PluginDevice = Enums.PluginDevice.Field
            ' Registered before the feature is created, so later realtime messages find this key
            ' and do not call AddSenseDevice again.
            MQTTReceiveDictionaryAdd(sSource, mr)

            .Ref = AddAssociatedDevice(mr, sSource)
            ' Removes any earlier block on events for this feature.
            If EventBlacklist.Contains(.Ref) Then EventBlacklist.Remove(.Ref)

            AddToMQTTRefDictionary(.Ref, mr.Source)
            .Accept = True

            .Misc = (DEFAULTMISC Or 256L)

            ' The payload is not stored, and the feature string is cleared so only the numeric
            ' value is shown.
            .StorePayload = enumStorePayload.NoStore
            hs.UpdateFeatureValueStringByRef(mr.Ref, "")
        End With

        Database.SaveReceive(mr)

        Dim iMisc As UInteger = mr.Misc
        hs.UpdatePropertyByRef(mr.Ref, EProperty.Misc, iMisc)

        hs.ClearStatusGraphicsByRef(mr.Ref)
        Dim sImgURL As String = "/images/HomeSeer/status/"
        ' A single graphic covers every integer value. It is then read back and re-added with
        ' gSensePrecision decimal places and a suffix token that draws the " W" units from
        ' AdditionalStatusData.
        hs.AddStatusGraphicToFeature(mr.Ref, New StatusGraphic(sImgURL & "electricity.gif", Integer.MinValue, Integer.MaxValue))
        Dim lstStatusGraphics = CType(hs.GetPropertyByRef(mr.Ref, EProperty.StatusGraphics), List(Of StatusGraphic))
        For Each sg In lstStatusGraphics
            With sg
                .TargetRange.DecimalPlaces = gSensePrecision
                .TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                .HasAdditionalData = True
                hs.AddStatusGraphicToFeature(mr.Ref, sg)
            End With
        Next

        hs.UpdatePropertyByRef(mr.Ref, EProperty.AdditionalStatusData, New List(Of String) From {sUnits})

        hs.UpdatePropertyByRef(mr.Ref, EProperty.Location, "Sense")
        hs.UpdatePropertyByRef(mr.Ref, EProperty.Location2, "Sense")
        hs.UpdatePropertyByRef(mr.Ref, EProperty.Name, sKey)

    End Sub


    ''' <summary>
    ''' Serializes data to JSON. It returns "" for Nothing, "null" for an empty object when
    ''' isEmptyToNull is set, and Nothing if serialization throws.
    ''' </summary>
    Function FromClass(Of T)(ByVal data As T, Optional ByVal isEmptyToNull As Boolean = False, Optional ByVal jsonSettings As JsonSerializerSettings = Nothing) As String

        Dim sJson As String = String.Empty
        Try
            If Not EqualityComparer(Of T).Default.Equals(data, Nothing) Then sJson = JsonConvert.SerializeObject(data, jsonSettings)
            Return If(isEmptyToNull, If(sJson = "{}", "null", sJson), sJson)
        Catch e As Exception
            hsWritelogEx("branelorMQTT Debug", "Serialize failure " & data.ToString, e)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Renders one chart for the feature named in the title, next to the total, using freshly
    ''' fetched trend data. It then adds Day, Week, Month and Year buttons whose hidden form payload
    ''' is a digit 1 to 4 followed by the title. It returns "" when the title has no colon or no
    ''' series matches.
    ''' </summary>
    Function SenseChart(sChartTitle As String, Chart1 As System.Web.UI.DataVisualization.Charting.Chart) As String

        Dim sType As String
        ' Searches from position 15 onward, past a realtime topic prefix, for the colon before the
        ' feature name.
        Dim iPos = InStr(15, sChartTitle, ":")

        If iPos > 0 Then
            ' Takes the text after the colon and drops its last 6 characters, " Watts". Example:
            ' in "sense/realtime/M1:Fridge Watts" the colon is at 18 and the length is 30, so
            ' Substring(18, 6) gives "Fridge".
            sType = sChartTitle.Substring(iPos, sChartTitle.Length - iPos - 6)
        Else
            Return ""
        End If

        Dim iGo As Integer

        ' The result is ignored; if the fetch fails, the arrays still hold the last successful
        ' trend, or stay empty before any.
        Call GetSenseTrend(senseTrendPeriod)


        Dim diUsage As DataInfo
        With diUsage
            .FirstDate = senseTrendFirstDate
            .LastDate = senseTrendLastDate
            .MinValue = 0
            .MaxValue = 0
            .Count = senseTrendSteps
        End With

        Dim diPower As DataInfo

        Dim ivType As DateInterval
        ' The step count picks the x-axis unit: 12 steps are months, 24 are hours, and any other
        ' count is days.
        If senseTrendSteps = 12 Then
            ivType = DateInterval.Month
        ElseIf senseTrendSteps = 24 Then
            ivType = DateInterval.Hour
        Else
            ivType = DateInterval.Day
        End If

        Dim iSeriesCount As Integer
        If sType = "Total" Then
            iSeriesCount = 0
        Else
            iSeriesCount = 1
        End If
        ' One slot for the total alone, or two slots when a device is charted with the total after
        ' it.
        Dim ciChart(iSeriesCount) As ChartInfo

        Dim bFound As Boolean = False
        ' Walks backward, so a matching device (index 1 or above) is found before the total at
        ' index 0.
        For iGo = senseNames.Length - 1 To 0 Step -1

            If sType = senseNames(iGo) OrElse "Total" = senseNames(iGo) Then

                Dim iType As Integer
                ' The device goes into slot 0 and the total into the last slot. Once the total is
                ' placed in slot 1 the loop stops, which also skips a duplicate name.
                If senseNames(iGo) = "Total" Then
                    iType = iSeriesCount
                Else
                    iType = 0
                End If

                With Chart1.Series.Add("1:" & senseNames(iGo))
                    For iX = 0 To senseTrendSteps - 1
                        ' Each point's x value is the first trend date stepped by the chosen unit,
                        ' given as an OLE date for the chart.
                        .Points.AddXY(DateAdd(ivType, iX, senseTrendFirstDate).ToOADate, senseHistory(iX, iGo))
                    Next
                End With

                With ciChart(iType)
                    .Name = senseNames(iGo)
                    .Title = "[" & senseTrendPeriod & "] " & senseNames(iGo)
                    .YMax = ""
                    .YMin = ""
                    .SeriesType = System.Web.UI.DataVisualization.Charting.SeriesChartType.Column
                End With

                bFound = True
                If iType >= 1 Then Exit For
            End If
        Next

        If bFound Then

            Dim sb As New StringBuilder
            sb.Append("<table align='center'><tr><td colspan='4'>")
            ' A new value for each chart built, passed to Charting.
            gChartModulo += 1
            Using cc As New Charting(sChartTitle, "", "", "", "", 0, gChartModulo)
                cc.LineInfo1 = diUsage
                cc.LineInfo2 = diPower

                sb.Append(cc.MakeChart(ciChart, Nothing, ReturnTypes.HTML))
            End Using
            sb.Append("</td></tr><tr><td align='center'>")
            sb.Append("<Input type='button' value='Day' onclick='{Day.submit();}'>")
            sb.Append("</td><td align='center'>")
            sb.Append("<Input type='button' value='Week' onclick='{Week.submit();}'>")
            sb.Append("</td><td align='center'>")
            sb.Append("<Input type='button' value='Month' onclick='{Month.submit();}'>")
            sb.Append("</td><td align='center'>")
            sb.Append("<Input type='button' value='Year' onclick='{Year.submit();}'>")
            sb.Append("</td></tr></table>")
            sb.Append("<form name='Day'><input type='hidden' name='Payload' value='1")
            sb.Append(sChartTitle)
            sb.Append("'></form>")
            sb.Append("<form name='Week'><input type='hidden' name='Payload' value='2")
            sb.Append(sChartTitle)
            sb.Append("'></form>")
            sb.Append("<form name='Month'><input type='hidden' name='Payload' value='3")
            sb.Append(sChartTitle)
            sb.Append("'></form>")
            sb.Append("<form name='Year'><input type='hidden' name='Payload' value='4")
            sb.Append(sChartTitle)
            sb.Append("'></form>")

            Return sb.ToString

        Else
            Return ""
        End If

    End Function

End Class
