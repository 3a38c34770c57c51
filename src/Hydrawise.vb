Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Net
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web.UI.DataVisualization.Charting

''' <summary>
''' One Hydrawise account (user name and password) with its controllers. A thread signs in and reads
''' the account's controllers, zones and flow sensors at the poll rate (INI HydrawisePollRate,
''' milliseconds) from the GraphQL API; each becomes a parent "Hydrawise/&lt;controller&gt;" or
''' "Hydrawise/&lt;controller&gt;/&lt;zone or sensor&gt;" whose features are kept by messages on that topic.
''' A zone's Run feature starts (minutes) or stops (0) it and shows the minutes left of its run; its
''' Suspend feature suspends it for a number of days or resumes it (0).
''' </summary>
Class Hydrawise

    ''' <summary>
    ''' The account's credentials, used only by SignIn in the form body of the token request.
    ''' </summary>
    Private ReadOnly sUsername As String
    Private ReadOnly sPassword As String
    ''' <summary>
    ''' Cleaned controller names in the order they were first seen. GetStatus only ever adds to this
    ''' list, so a controller that leaves the account stays listed.
    ''' </summary>
    Private ReadOnly lstControllerNames As New List(Of String)
    ''' <summary>
    ''' The service's address, a setting so that another server can stand in.
    ''' </summary>
    Private ReadOnly sURL As String
    ''' <summary>
    ''' Milliseconds the poll thread waits between reads. Setting oWake cuts the wait short.
    ''' </summary>
    Private ReadOnly iPollRate As Integer
    ''' <summary>
    ''' Bearer token, where "" means not signed in. GetStatus and Graph sign in first whenever they
    ''' find "", and Graph clears it on a 401 to force a new sign-in.
    ''' </summary>
    Private sAccessToken As String = ""
    ''' <summary>
    ''' The last complete reply, replaced whole by GetStatus. Readers copy the reference into a
    ''' local first, so each pass works on a single download even if the poll thread swaps it.
    ''' </summary>
    Private oDownload As HydrawiseDownload
    Private bShutdown As Boolean = False
    ''' <summary>
    ''' An AutoResetEvent releases one wait and then resets itself. Several Sets before the thread
    ''' waits therefore bring about just one early poll.
    ''' </summary>
    Private ReadOnly oWake As New AutoResetEvent(False)
    ''' <summary>
    ''' The single status query. Its field names must match the HydrawiseDownload classes that
    ''' JsonConvert fills. pastRuns feeds HydrawiseChart, while scheduledRuns and status feed the
    ''' zone features.
    ''' </summary>
    Const HYDRAWISE_QUERY As String = "query { me { controllers { id name online status { summary online } zones { id name number { value label } " &
        "scheduledRuns { summary status currentRun { id duration remainingTime startTime { value timestamp } endTime { value timestamp } status { value label } } nextRun { startTime { value timestamp } duration } } " &
        "pastRuns { runs { id duration normalDuration startTime { value timestamp } endTime { value timestamp } } } status { suspendedUntil { value timestamp } } } " &
        "sensors { id name status { waterFlow { value unit } active } flowSummary { totalWaterVolume { value unit } } } } } }"

    Public Sub New(ByVal username As String, ByVal password As String)
        sUsername = username
        sPassword = password
        sURL = hs.GetINISetting("General", "HydrawiseURL", "https://app.hydrawise.com/api/v2", MQTT_INI_FILE)
        Dim sRate As String = hs.GetINISetting("General", "HydrawisePollRate", "60000", MQTT_INI_FILE)
        ' A setting that is not numeric falls back to 60000 ms; a numeric one goes through
        ' LimitPollRate.
        If IsNumeric(sRate) Then iPollRate = LimitPollRate(CInt(sRate)) Else iPollRate = 60000
        ' As a background thread it does not keep the process alive on exit. Its first pass reads
        ' the account at once, without waiting a poll period.
        Dim t As New Thread(AddressOf HydrawiseThread) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>
    ''' Names of the account's controllers; sources of a controller start with
    ''' "Hydrawise/" and its name. Empty until the account has been read.
    ''' </summary>
    Public ReadOnly Property ControllerNames As List(Of String)
        Get
            Return lstControllerNames
        End Get
    End Property

    ''' <summary>
    ''' The zone flow chart of the last iDays days, drawn with oChart; returns the chart html. Each
    ''' zone is one series of the minutes it watered each day.
    ''' </summary>
    Public Function HydrawiseChart(ByVal iDays As Integer, ByVal oChart As Charting) As String
        Dim oLast As HydrawiseDownload = oDownload
        ' No chart is drawn before the first successful read, or for zero or negative days.
        If oLast Is Nothing OrElse iDays < 1 Then Return ""
        ' For example, iDays 7 on the 10th makes dFirst the 4th, so the window covers the 4th
        ' through the 10th inclusive.
        Dim dFirst As Date = Today.AddDays(1 - iDays)
        Dim lInfo As New List(Of ChartInfo)
        For Each oController As HydrawiseController In oLast.Data.Me.Controllers
            If oController.Zones Is Nothing Then Continue For
            For Each oZone As HydrawiseZone In oController.Zones
                ' One bucket per day, where index 0 is dFirst.
                Dim aMinutes(iDays - 1) As Double
                If oZone.pastRuns IsNot Nothing AndAlso oZone.pastRuns.Runs IsNot Nothing Then
                    For Each oRun As HydrawiseRun In oZone.pastRuns.Runs
                        If oRun.StartTime Is Nothing Then Continue For
                        ' The run's start, as a local date, minus dFirst gives its bucket: a run
                        ' on the 6th with dFirst the 4th lands in 2. The next line drops runs
                        ' before the window or after today.
                        Dim iDay As Integer = CInt((DateTimeOffset.FromUnixTimeSeconds(oRun.StartTime.Timestamp).LocalDateTime.Date - dFirst).TotalDays)
                        ' Duration is in seconds, so 1800 adds 30 minutes; several runs on the
                        ' same day add up.
                        If iDay >= 0 AndAlso iDay < iDays Then aMinutes(iDay) += oRun.Duration / 60
                    Next
                End If
                ' Clean gives the same name pieces as the zone topics, and the result names both
                ' the series and its ChartInfo.
                Dim sName As String = Clean(oController.Name) & " " & Clean(oZone.Name)
                With oChart.Chart1.Series.Add("1:" & sName)
                    For iDay As Integer = 0 To iDays - 1
                        ' X is the OLE Automation date of the day; Y is the minutes rounded to one
                        ' decimal, so 12.34 becomes 12.3.
                        .Points.AddXY(dFirst.AddDays(iDay).ToOADate, Math.Round(aMinutes(iDay), 1))
                    Next
                End With
                ' One ChartInfo is added per series, in the same order as the series, with empty Y
                ' limits and column bars.
                lInfo.Add(New ChartInfo With {.Name = sName, .Title = sName & " minutes", .YMax = "", .YMin = "", .SeriesType = SeriesChartType.Column})
            Next
        Next
        ' Controllers without zones give no series, and then no chart.
        If lInfo.Count = 0 Then Return ""
        ' MakeChart looks up the series' last values, which a chart drawn before any other has none of.
        If LastValueDictionary Is Nothing Then LastValueDictionary = New Dictionary(Of String, Double)
        ' LastDate is the day after today, so the range includes today's column. Count is the
        ' number of day buckets.
        oChart.LineInfo1 = New DataInfo With {.FirstDate = dFirst, .LastDate = Today.AddDays(1), .Count = iDays}
        Return oChart.MakeChart(lInfo.ToArray, Nothing, ReturnTypes.HTML)
    End Function

    ''' <summary>
    ''' sSource is "Hydrawise/&lt;controller&gt;/&lt;zone&gt;:Run" (minutes, 0 stops) or ":Suspend" (days, 0
    ''' resumes). The account is read again at once, so the features show the answer.
    ''' </summary>
    Public Sub SendHydrawiseCommand(ByVal sSource As String, ByVal nValue As Double)
        Try
            ' arr(0) is the zone topic and arr(1) the feature name. Names cannot add colons,
            ' because Clean replaced them.
            Dim arr() As String = sSource.Split(":"c)
            Dim oZone As HydrawiseZone = FindZone(arr(0))
            ' An unknown zone or a missing feature name is logged and nothing is sent. FindZone
            ' may run before the length test, since Split always yields arr(0).
            If oZone Is Nothing OrElse arr.Length < 2 Then
                hsWritelog("branelorMQTT Debug", "Hydrawise no zone for " & sSource)
                Exit Sub
            End If
            ' zoneId is the zone's Id as read at the last successful poll.
            Dim oVariables As New JObject From {{"zoneId", oZone.Id}}
            Dim sQuery As String = ""
            If arr(1) = "Run" Then
                If nValue <= 0 Then
                    sQuery = "mutation StopZone($zoneId: Int!) { stopZone(zoneId: $zoneId) { summary } }"
                Else
                    ' Minutes become seconds: 2.5 minutes is sent as 150.
                    oVariables("customRunDuration") = CInt(nValue * 60)
                    sQuery = "mutation StartZone($zoneId: Int!, $customRunDuration: Int) { startZone(zoneId: $zoneId, markRunAsScheduled: false, customRunDuration: $customRunDuration) { summary } }"
                End If
            ElseIf arr(1) = "Suspend" Then
                If nValue <= 0 Then
                    sQuery = "mutation ResumeZone($zoneId: Int!) { resumeZone(zoneId: $zoneId) { summary } }"
                Else
                    ' The end is now plus the days, in UTC and formatted with a trailing Z. So 1.5
                    ' days suspends for 36 hours.
                    oVariables("until") = Date.UtcNow.AddDays(nValue).ToString("yyyy-MM-dd'T'HH:mm:ss'Z'")
                    sQuery = "mutation SuspendZone($zoneId: Int!, $until: String!) { suspendZone(zoneId: $zoneId, until: $until) { summary } }"
                End If
            End If
            ' Any feature other than Run or Suspend builds no query, and nothing is sent.
            If sQuery = "" Then Exit Sub
            ' The answer is not checked here, since Graph logs its own failures. The early poll
            ' below runs whenever Graph returns without throwing.
            Graph(sQuery, oVariables)
            ' The poll thread reads the account at once, so Run and Suspend show the controller's
            ' new state instead of waiting out iPollRate.
            oWake.Set()
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "Hydrawise Command " & sSource, ex)
        End Try
    End Sub

    Public Sub Shutdown()
        ' The flag is set before the wake, so the loop sees it as soon as WaitOne returns and ends
        ' without another read.
        bShutdown = True
        oWake.Set()
    End Sub

    Private Sub HydrawiseThread()
        ' gShutdown stops every account, while bShutdown stops only this one.
        While Not bShutdown AndAlso Not gShutdown
            Try
                ' Errors are caught per pass, so one failed read does not end the thread; the next
                ' poll tries again.
                GetStatus()
            Catch ex As Exception
                hsWritelogEx("branelorMQTT Debug", "Hydrawise " & sUsername, ex)
            End Try
            ' Returns when the poll period elapses or when oWake is set by a command or by
            ' Shutdown.
            oWake.WaitOne(iPollRate)
        End While
    End Sub

    ''' <summary>
    ''' Names go into sources, where "/" and ":" separate levels and keys.
    ''' </summary>
    Private Function Clean(ByVal sName As String) As String
        ' Nothing becomes "", and "Front/Back:1" becomes "Front-Back-1".
        Return If(sName, "").Replace("/", "-").Replace(":", "-")
    End Function

    ''' <summary>
    ''' Rebuilds each zone's topic just as UpdateController does and compares it whole. The first
    ''' match, in download order, is returned.
    ''' </summary>
    Private Function FindZone(ByVal sZoneTopic As String) As HydrawiseZone
        Dim oLast As HydrawiseDownload = oDownload
        If oLast Is Nothing Then Return Nothing
        For Each oController As HydrawiseController In oLast.Data.Me.Controllers
            If oController.Zones Is Nothing Then Continue For
            For Each oZone As HydrawiseZone In oController.Zones
                If "Hydrawise/" & Clean(oController.Name) & "/" & Clean(oZone.Name) = sZoneTopic Then Return oZone
            Next
        Next
        Return Nothing
    End Function

    Private Sub GetStatus()
        ' Signs in only when there is no token. A refused sign-in skips this pass.
        If sAccessToken = "" AndAlso Not SignIn() Then Exit Sub
        Dim sReply As String = Graph(HYDRAWISE_QUERY, Nothing)
        ' "" means the request failed or carried errors, which Graph has already logged.
        If sReply = "" Then Exit Sub
        Dim oReply As HydrawiseDownload = JsonConvert.DeserializeObject(Of HydrawiseDownload)(sReply)
        ' An incomplete reply leaves the previous download and the published features as they
        ' were.
        If oReply Is Nothing OrElse oReply.Data Is Nothing OrElse oReply.Data.Me Is Nothing OrElse oReply.Data.Me.Controllers Is Nothing Then Exit Sub
        ' Stored before publishing, so FindZone and HydrawiseChart see the same data the features
        ' show.
        oDownload = oReply
        For Each oController As HydrawiseController In oReply.Data.Me.Controllers
            Dim sController As String = Clean(oController.Name)
            If Not lstControllerNames.Contains(sController) Then lstControllerNames.Add(sController)
            UpdateController(oController, sController)
        Next
    End Sub

    Private Sub UpdateController(ByVal oController As HydrawiseController, ByVal sController As String)
        Dim sPre As String = "Hydrawise/" & sController
        Dim oPayload As New JObject
        ' CloudParent and CloudFeature are called for every parent and feature on each poll. Each
        ' payload key matches the text after the colon in a feature's source.
        CloudParent(sPre, "Hydrawise " & oController.Name, "Hydrawise")
        CloudFeature(sPre & ":Online", "Online", "Hydrawise", StatusTypes.List, False)
        CloudFeature(sPre & ":Status", "Status", "Hydrawise", StatusTypes.Text, False)
        ' The Boolean is sent as "true" or "false".
        oPayload("Online") = oController.Online.ToString.ToLower
        oPayload("Status") = If(oController.Status IsNot Nothing, oController.Status.Summary, "")
        ' Sums the current flow values of the controller's sensors as reported, with no unit
        ' conversion.
        Dim nFlow As Double = 0
        If oController.Sensors IsNot Nothing Then
            For Each oSensor As HydrawiseSensor In oController.Sensors
                Dim sSensor As String = sPre & "/" & Clean(oSensor.Name)
                Dim oSensorPayload As New JObject
                CloudParent(sSensor, "Hydrawise " & oSensor.Name, "Hydrawise")
                CloudFeature(sSensor & ":Flow", "Flow", "Hydrawise", StatusTypes.Number, False)
                CloudFeature(sSensor & ":TotalWaterVolume", "Total Water Volume", "Hydrawise", StatusTypes.Number, False)
                If oSensor.Status IsNot Nothing AndAlso oSensor.Status.WaterFlow IsNot Nothing Then
                    oSensorPayload("Flow") = oSensor.Status.WaterFlow.Value
                    nFlow += oSensor.Status.WaterFlow.Value
                End If
                If oSensor.FlowSummary IsNot Nothing AndAlso oSensor.FlowSummary.TotalWaterVolume IsNot Nothing Then oSensorPayload("TotalWaterVolume") = oSensor.FlowSummary.TotalWaterVolume.Value
                ' The sensor record goes along for the optional Extra.
                SendPayload(sSensor, oSensorPayload, oSensor)
            Next
        End If
        ' The controller's flow is the sum of its sensors' flows; its chart is the zone flow chart.
        If gHydrawiseVirtualFlow = 1 Then
            CloudFeature(sPre & ":VirtualFlow", "Virtual Flow", "Hydrawise", StatusTypes.Number, False)
            oPayload("VirtualFlow") = nFlow
        End If
        ' The controller payload has no record, so it never carries Extra.
        SendPayload(sPre, oPayload, Nothing)

        ' A controller without zones stops after its own payload.
        If oController.Zones Is Nothing Then Exit Sub
        For Each oZone As HydrawiseZone In oController.Zones
            Dim sZone As String = sPre & "/" & Clean(oZone.Name)
            Dim oZonePayload As New JObject
            CloudParent(sZone, "Hydrawise " & oZone.Name, "Hydrawise")
            ' Run and Suspend are the writable features: 0 to 1440 minutes, a whole day, and 0 to
            ' 365 days.
            CloudFeature(sZone & ":Run", "Run", "Hydrawise", StatusTypes.Number, True, Nothing, 0, 1440)
            CloudFeature(sZone & ":Suspend", "Suspend", "Hydrawise", StatusTypes.Number, True, Nothing, 0, 365)
            CloudFeature(sZone & ":Schedule", "Schedule", "Hydrawise", StatusTypes.Text, False)
            CloudFeature(sZone & ":NextRun", "Next Run", "Hydrawise", StatusTypes.Text, False)
            Dim iRemaining As Integer = 0
            Dim sSchedule As String = ""
            Dim sNextRun As String = ""
            If oZone.ScheduledRuns IsNot Nothing Then
                sSchedule = If(oZone.ScheduledRuns.Summary, "")
                ' RemainingTime seconds are rounded up to whole minutes, so 61 s shows 2. Without
                ' a current run Run stays 0.
                If oZone.ScheduledRuns.CurrentRun IsNot Nothing Then iRemaining = CInt(Math.Ceiling(oZone.ScheduledRuns.CurrentRun.RemainingTime / 60))
                ' NextRun is kept as raw JSON. Only an object with a startTime object yields that
                ' start's value text; otherwise NextRun stays "".
                Dim oNext As JObject = TryCast(oZone.ScheduledRuns.NextRun, JObject)
                If oNext IsNot Nothing AndAlso oNext("startTime") IsNot Nothing AndAlso oNext("startTime").Type = JTokenType.Object Then sNextRun = CStr(oNext("startTime")("value"))
            End If
            Dim iSuspended As Integer = 0
            If oZone.Status IsNot Nothing AndAlso oZone.Status.SuspendedUntil IsNot Nothing Then
                ' Days left are rounded up and never below 0: 90000 s ahead gives 2, and a past
                ' time gives 0.
                iSuspended = Math.Max(0, CInt(Math.Ceiling((oZone.Status.SuspendedUntil.Timestamp - DateTimeOffset.UtcNow.ToUnixTimeSeconds) / 86400)))
            End If
            oZonePayload("Run") = iRemaining
            oZonePayload("Suspend") = iSuspended
            oZonePayload("Schedule") = sSchedule
            oZonePayload("NextRun") = sNextRun
            SendPayload(sZone, oZonePayload, oZone)
        Next
    End Sub

    ''' <summary>
    ''' With the additional properties chosen on the Cloud page, the whole record of the zone or
    ''' sensor rides along under "Extra", whose keys reach the association table without devices.
    ''' </summary>
    Private Sub SendPayload(ByVal sTopic As String, ByVal oPayload As JObject, ByVal oRecord As Object)
        ' The whole record is serialized, not just the fields shown as features.
        If gHydrawiseExtra = 1 AndAlso oRecord IsNot Nothing Then oPayload("Extra") = JObject.FromObject(oRecord)
        SendMQTTInternal(sTopic, oPayload.ToString(Formatting.None))
    End Sub

    Private Function SignIn() As Boolean
        Dim iStatus As Integer
        ' A password-grant form body. EscapeDataString keeps an & or = in the credentials from
        ' splitting the form fields.
        Dim sReply As String = Send(sURL & "/oauth/access-token", "grant_type=password&client_id=hydrawise_app&scope=all&username=" & Uri.EscapeDataString(sUsername) & "&password=" & Uri.EscapeDataString(sPassword), "application/x-www-form-urlencoded", iStatus)
        ' Cleared first, so a refused sign-in leaves no old token behind.
        sAccessToken = ""
        ' Only a 200 with a JSON object body counts as success; a body without access_token leaves
        ' "".
        If iStatus = 200 AndAlso sReply.StartsWith("{") Then sAccessToken = If(CStr(JObject.Parse(sReply)("access_token")), "")
        ' Logs the status, where 0 means no HTTP answer was received.
        If sAccessToken = "" Then hsWritelog("branelorMQTT Debug", "Hydrawise sign-in of " & sUsername & " refused: " & iStatus.ToString)
        Return sAccessToken <> ""
    End Function

    ''' <summary>
    ''' One GraphQL request; returns the answer, or "" when it failed or carried errors. A refused
    ''' token is renewed once.
    ''' </summary>
    Private Function Graph(ByVal sQuery As String, ByVal oVariables As JObject) As String
        ' The body is {"query": ..., "variables": ...}, and variables are left out when Nothing.
        Dim oBody As New JObject From {{"query", sQuery}}
        If oVariables IsNot Nothing Then oBody("variables") = oVariables
        ' At most two attempts; the second one happens only after a 401 on the first.
        For iTry As Integer = 0 To 1
            If sAccessToken = "" AndAlso Not SignIn() Then Return ""
            Dim iStatus As Integer
            Dim sReply As String = Send(sURL & "/graph", oBody.ToString(Formatting.None), "application/json", iStatus)
            If iStatus = 401 AndAlso iTry = 0 Then
                ' With the token cleared, the sign-in line above runs again on the second pass.
                sAccessToken = ""
                Continue For
            End If
            ' A 200 whose JSON carries "errors" is counted as a failure.
            If iStatus = 200 AndAlso sReply.StartsWith("{") AndAlso JObject.Parse(sReply)("errors") Is Nothing Then Return sReply
            hsWritelog("branelorMQTT Debug", "Hydrawise request answered " & iStatus.ToString & " " & sReply)
            ' Any other status, or a second 401, is logged once and not retried.
            Exit For
        Next
        Return ""
    End Function

    Private Function Send(ByVal sEndPoint As String, ByVal sBody As String, ByVal sContentType As String, ByRef iStatus As Integer) As String
        ' iStatus stays 0 unless an HTTP response arrives.
        iStatus = 0
        Try
            Dim oRequest As HttpWebRequest = DirectCast(WebRequest.Create(sEndPoint), HttpWebRequest)
            oRequest.Method = "POST"
            oRequest.ContentType = sContentType
            oRequest.Accept = "application/json"
            If sAccessToken <> "" Then oRequest.Headers.Add("Authorization", "Bearer " & sAccessToken)
            Dim ab() As Byte = System.Text.Encoding.UTF8.GetBytes(sBody)
            ' The length is counted in UTF-8 bytes, not characters.
            oRequest.ContentLength = ab.Length
            Using oStream As Stream = oRequest.GetRequestStream()
                oStream.Write(ab, 0, ab.Length)
            End Using
            Using oResponse As HttpWebResponse = DirectCast(oRequest.GetResponse(), HttpWebResponse)
                iStatus = CInt(oResponse.StatusCode)
                Using oReader As New StreamReader(oResponse.GetResponseStream())
                    Return oReader.ReadToEnd()
                End Using
            End Using
        Catch ex As WebException
            ' HttpWebRequest throws a WebException for non-success statuses, but its Response
            ' still holds the status and body. A 401 thus reaches Graph as a status rather than an
            ' exception.
            If ex.Response IsNot Nothing Then
                iStatus = CInt(CType(ex.Response, HttpWebResponse).StatusCode)
                Using oReader As New StreamReader(ex.Response.GetResponseStream())
                    Return oReader.ReadToEnd()
                End Using
            End If
            ' Without a response at all, such as a name lookup failure or a timeout, this logs and
            ' returns "" with iStatus 0.
            hsWritelogEx("branelorMQTT Debug", "Hydrawise " & sEndPoint, ex)
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "Hydrawise " & sEndPoint, ex)
        End Try
        Return ""
    End Function

End Class
