' Stand-in for the Hydrawise cloud (its OAuth token endpoint and GraphQL API), which can't be reached here.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' One Hydrawise account on 127.0.0.1. POST /oauth/access-token grants Bearer tokens for the
''' account's user name and password (grant_type password). POST /graph answers a query with the
''' account's controllers as {"data":{"me":{"controllers":[..]}}} (zones, runs, suspensions and flow
''' sensors, the fields of a query are not picked) and carries out the mutations startZone,
''' stopZone, suspendZone and resumeZone on the zone of the variable zoneId.
''' </summary>
Public Class HydrawiseCloud
    Inherits JsonServer

    Private ReadOnly sUser As String
    Private ReadOnly sPassword As String
    Private ReadOnly lControllers As New List(Of JObject)
    Private ReadOnly lTokens As New List(Of String)
    Private iNextId As Integer = 5000

    Public Sub New(iPort As Integer, sUser As String, sPassword As String)
        MyBase.New(iPort)
        Me.sUser = sUser
        Me.sPassword = sPassword
    End Sub

    Public Function AddController(sName As String) As Integer
        SyncLock Lock
            iNextId += 1
            lControllers.Add(New JObject From {{"id", iNextId}, {"name", sName}, {"online", True}, {"softwareVersion", "1.0"},
                {"status", New JObject From {{"summary", "All good!"}, {"online", True}}}, {"zones", New JArray}, {"sensors", New JArray}})
            Return iNextId
        End SyncLock
    End Function

    Public Function AddZone(iController As Integer, sName As String) As Integer
        SyncLock Lock
            iNextId += 1
            Dim aZones As JArray = CType(Controller(iController)("zones"), JArray)
            aZones.Add(New JObject From {{"id", iNextId}, {"name", sName}, {"number", New JObject From {{"value", aZones.Count + 1}, {"label", "Zone " & (aZones.Count + 1)}}},
                {"scheduledRuns", New JObject From {{"summary", "Every day at 6:00"}, {"currentRun", Nothing}, {"nextRun", Nothing}, {"status", ""}}},
                {"pastRuns", New JObject From {{"runs", New JArray}}}, {"status", New JObject From {{"relativeWaterBalance", 0}, {"suspendedUntil", Nothing}}}})
            Return iNextId
        End SyncLock
    End Function

    Public Function AddSensor(iController As Integer, sName As String) As Integer
        SyncLock Lock
            iNextId += 1
            CType(Controller(iController)("sensors"), JArray).Add(New JObject From {{"id", iNextId}, {"name", sName},
                {"model", New JObject From {{"id", 1}, {"name", "Flow meter"}, {"active", True}}},
                {"status", New JObject From {{"waterFlow", New JObject From {{"value", 0.0}, {"unit", "gal"}}}, {"active", False}}},
                {"flowSummary", New JObject From {{"totalWaterVolume", New JObject From {{"value", 0.0}, {"unit", "gal"}}}}}})
            Return iNextId
        End SyncLock
    End Function

    ''' <summary>A copy of a zone or sensor as the account holds it.</summary>
    Public Function Item(iId As Integer) As JObject
        SyncLock Lock
            Return CType(FindItem(iId).DeepClone, JObject)
        End SyncLock
    End Function

    ''' <summary>Water flows through a sensor; its total grows by the same amount.</summary>
    Public Sub SetFlow(iSensor As Integer, nFlow As Double)
        SyncLock Lock
            Dim o As JObject = FindItem(iSensor)
            o("status")("waterFlow")("value") = nFlow
            o("status")("active") = nFlow > 0
            o("flowSummary")("totalWaterVolume")("value") = CDbl(o("flowSummary")("totalWaterVolume")("value")) + nFlow
        End SyncLock
    End Sub

    Public Function FindId(sName As String) As Integer
        SyncLock Lock
            For Each oController As JObject In lControllers
                For Each o As JObject In CType(oController("zones"), JArray).Concat(CType(oController("sensors"), JArray))
                    If CStr(o("name")) = sName Then Return CInt(o("id"))
                Next
            Next
            Return 0
        End SyncLock
    End Function

    Private Function Controller(iId As Integer) As JObject
        Return lControllers.First(Function(o) CInt(o("id")) = iId)
    End Function

    Private Function FindItem(iId As Integer) As JObject
        For Each oController As JObject In lControllers
            For Each o As JObject In CType(oController("zones"), JArray).Concat(CType(oController("sensors"), JArray))
                If CInt(o("id")) = iId Then Return o
            Next
        Next
        Return Nothing
    End Function

    Protected Overrides Function Answer(oRequest As Request, ByRef iStatus As Integer, ByRef sLocation As String) As String
        If oRequest.Method = "POST" AndAlso oRequest.Path = "/oauth/access-token" Then
            Dim d As Dictionary(Of String, String) = Form(oRequest.Body)
            If Field(d, "grant_type") <> "password" OrElse Field(d, "username") <> sUser OrElse Field(d, "password") <> sPassword Then
                iStatus = 401
                Return "{""error"":""invalid_grant""}"
            End If
            Dim sToken As String = Guid.NewGuid.ToString("N")
            lTokens.Add(sToken)
            ' The token is reported to expire in 3600 seconds, but nothing ever removes it from
            ' lTokens, so every token granted stays accepted by /graph for the whole life of this
            ' server. An OAuth server rejects a token once its lifetime is over.
            Return New JObject From {{"access_token", sToken}, {"token_type", "bearer"}, {"expires_in", 3600}, {"refresh_token", Guid.NewGuid.ToString("N")}}.ToString(Formatting.None)
        ElseIf oRequest.Method = "POST" AndAlso oRequest.Path = "/graph" Then
            Dim sAuthorization As String = If(oRequest.Headers("Authorization"), "")
            If Not (sAuthorization.StartsWith("Bearer ") AndAlso lTokens.Contains(sAuthorization.Substring(7))) Then
                iStatus = 401
                Return "{""error"":""unauthorized""}"
            End If
            Dim oBody As JObject = JObject.Parse(oRequest.Body)
            Dim sQuery As String = CStr(oBody("query"))
            If sQuery.TrimStart.StartsWith("mutation") Then Return Mutation(sQuery, If(TryCast(oBody("variables"), JObject), New JObject)).ToString(Formatting.None)
            EndRuns()
            Return New JObject From {{"data", New JObject From {{"me", New JObject From {{"controllers", New JArray(lControllers.Select(Function(o) o.DeepClone))}}}}}}.ToString(Formatting.None)
        End If
        iStatus = 404
        Return "{""error"":""not found""}"
    End Function

    ''' <summary>Runs count down with the clock and end when their time is up.</summary>
    Private Sub EndRuns()
        For Each oController As JObject In lControllers
            For Each oZone As JObject In CType(oController("zones"), JArray)
                Dim oRun As JObject = TryCast(oZone("scheduledRuns")("currentRun"), JObject)
                If oRun Is Nothing Then Continue For
                Dim iLeft As Long = CLng(oRun("endTime")("timestamp")) - UnixSeconds()
                If iLeft <= 0 Then
                    oZone("scheduledRuns")("currentRun") = Nothing
                    oZone("scheduledRuns")("status") = ""
                Else
                    oRun("remainingTime") = iLeft
                End If
            Next
        Next
    End Sub

    Private Function Mutation(sQuery As String, oVariables As JObject) As JObject
        ' The operation is chosen by finding a name followed by "(" anywhere in the text, checked
        ' in this array's order. Only that one operation runs, on the single zoneId variable. A
        ' GraphQL server instead parses the document and runs each field of a mutation in turn.
        Dim sOperation As String = {"startZone", "stopZone", "suspendZone", "resumeZone"}.FirstOrDefault(Function(s) sQuery.Contains(s & "("))
        Dim oZone As JObject = If(oVariables("zoneId") Is Nothing, Nothing, FindItem(CInt(oVariables("zoneId"))))
        If sOperation Is Nothing OrElse oZone Is Nothing OrElse oZone("scheduledRuns") Is Nothing Then
            Return New JObject From {{"errors", New JArray(New JObject From {{"message", "unknown operation or zone"}})}}
        End If
        Dim iNow As Long = UnixSeconds()
        Select Case sOperation
            Case "startZone"
                Dim iDuration As Integer = If(oVariables("customRunDuration") Is Nothing, 300, CInt(oVariables("customRunDuration")))
                iNextId += 1
                Dim oRun As New JObject From {{"id", iNextId.ToString}, {"startTime", Time(iNow)}, {"endTime", Time(iNow + iDuration)},
                    {"normalDuration", iDuration}, {"duration", iDuration}, {"remainingTime", iDuration}, {"status", New JObject From {{"value", 1}, {"label", "Running"}}}}
                oZone("scheduledRuns")("currentRun") = oRun
                oZone("scheduledRuns")("status") = "Running"
                CType(oZone("pastRuns")("runs"), JArray).Add(oRun.DeepClone)
            Case "stopZone"
                oZone("scheduledRuns")("currentRun") = Nothing
                oZone("scheduledRuns")("status") = ""
            Case "suspendZone"
                Dim dUntil As Date = Date.Parse(CStr(oVariables("until")), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal)
                oZone("status")("suspendedUntil") = Time(New DateTimeOffset(dUntil, TimeSpan.Zero).ToUnixTimeSeconds)
            Case "resumeZone"
                oZone("status")("suspendedUntil") = Nothing
        End Select
        Return New JObject From {{"data", New JObject From {{sOperation, New JObject From {{"summary", sOperation & " done"}}}}}}
    End Function

    Private Shared Function Time(iUnix As Long) As JObject
        Return New JObject From {{"value", DateTimeOffset.FromUnixTimeSeconds(iUnix).UtcDateTime.ToString("ddd, dd MMM yy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)}, {"timestamp", iUnix}}
    End Function

End Class
