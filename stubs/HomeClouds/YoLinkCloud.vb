' Stand-in for the YoLink cloud (its OAuth token endpoint and authorization page, its HTTP API and the reports of its MQTT broker), which can't be reached here.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' One YoLink home on 127.0.0.1. POST /open/yolink/token grants Bearer tokens for the user's access
''' credentials (client_credentials), for a code of the authorization page (authorization_code) and
''' for a refresh token. POST /open/yolink/v2/api answers Home.getGeneralInfo, Home.getDeviceList,
''' &lt;Type&gt;.getState and every other &lt;Type&gt;.&lt;method&gt; of a device, whose params change its state.
''' Each change of a device's state is published as a report on
''' yl-home/&lt;home id&gt;/&lt;device id&gt;/report to the broker given (a mosquitto, say).
''' </summary>
Public Class YoLinkCloud
    Inherits JsonServer

    Public Class Device
        Public DeviceId As String
        Public DeviceUDID As String
        Public Name As String
        Public Token As String
        Public Type As String
        Public ModelName As String
        Public State As JObject
    End Class

    ''' <summary>
    ''' A new home id on each run, where a real YoLink home keeps one id.
    ''' </summary>
    Public ReadOnly HomeId As String = Guid.NewGuid.ToString("N")
    Public Property TokenSeconds As Integer = 7200
    Private ReadOnly sUaid As String
    Private ReadOnly sSecret As String
    Private ReadOnly sBrokerHost As String
    Private ReadOnly iBrokerPort As Integer
    Private oBroker As MQTTnet.Client.ClientSetup
    Private ReadOnly lDevices As New List(Of Device)
    Private ReadOnly dTokens As New Dictionary(Of String, Date)
    Private ReadOnly lRefresh As New List(Of String)
    Private ReadOnly lCodes As New List(Of String)

    ''' <summary>With sBrokerHost empty no report is published.</summary>
    Public Sub New(iPort As Integer, sUaid As String, sSecret As String, sBrokerHost As String, iBrokerPort As Integer)
        MyBase.New(iPort)
        Me.sUaid = sUaid
        Me.sSecret = sSecret
        Me.sBrokerHost = sBrokerHost
        Me.iBrokerPort = iBrokerPort
    End Sub

    Public Function AddDevice(sType As String, sName As String, sStateJson As String) As Device
        ' Device id, UDID and token are new for each device on each run, unlike a real device's,
        ' which stay fixed.
        Dim o As New Device With {.DeviceId = "d88b4c" & Guid.NewGuid.ToString("N").Substring(0, 10), .DeviceUDID = Guid.NewGuid.ToString("N"),
            .Name = sName, .Token = Guid.NewGuid.ToString("N").Substring(0, 16), .Type = sType, .ModelName = sType & "-1", .State = JObject.Parse(sStateJson)}
        SyncLock Lock
            lDevices.Add(o)
        End SyncLock
        Return o
    End Function

    ''' <summary>A copy of the device's state.</summary>
    Public Function State(sDeviceId As String) As JObject
        SyncLock Lock
            Return CType(Find(sDeviceId).State.DeepClone, JObject)
        End SyncLock
    End Function

    ''' <summary>The device changes by itself (a door opens, the temperature falls) and reports it.</summary>
    Public Sub Change(sDeviceId As String, sKey As String, oValue As JToken)
        SyncLock Lock
            Dim o As Device = Find(sDeviceId)
            o.State(sKey) = oValue
            Publish(o, o.Type & ".Report")
        End SyncLock
    End Sub

    ''' <summary>The code the authorization page hands to the redirect once the user agrees.</summary>
    Public Function AuthorizationCode() As String
        SyncLock Lock
            Dim s As String = Guid.NewGuid.ToString("N")
            lCodes.Add(s)
            Return s
        End SyncLock
    End Function

    Public Function Find(sDeviceId As String) As Device
        For Each o As Device In lDevices
            If o.DeviceId = sDeviceId OrElse o.Name = sDeviceId Then Return o
        Next
        Return Nothing
    End Function

    Protected Overrides Function Answer(oRequest As Request, ByRef iStatus As Integer, ByRef sLocation As String) As String
        If oRequest.Method = "GET" AndAlso oRequest.Path = "/oauth/v2/authorization.htm" Then
            iStatus = 302
            ' The page hands out a code at once and redirects, without the sign-in and consent a
            ' real authorization page asks of the user.
            sLocation = oRequest.Query("redirect_uri") & "?code=" & AuthorizationCode() & "&state=" & oRequest.Query("state")
            Return ""
        ElseIf oRequest.Method = "POST" AndAlso oRequest.Path = "/open/yolink/token" Then
            Return Token(Form(oRequest.Body), iStatus)
        ElseIf oRequest.Method = "POST" AndAlso oRequest.Path = "/open/yolink/v2/api" Then
            Dim sAuthorization As String = If(oRequest.Headers("Authorization"), "")
            Dim dExpires As Date
            If Not (sAuthorization.StartsWith("Bearer ") AndAlso dTokens.TryGetValue(sAuthorization.Substring(7), dExpires) AndAlso Date.UtcNow < dExpires) Then
                iStatus = 401
                Return "{""code"":""010104"",""desc"":""Token is expired""}"
            End If
            Return Api(JObject.Parse(oRequest.Body)).ToString(Formatting.None)
        End If
        iStatus = 404
        Return "{""error"":""not found""}"
    End Function

    Private Function Token(d As Dictionary(Of String, String), ByRef iStatus As Integer) As String
        Dim bGrant As Boolean = False
        Select Case Field(d, "grant_type")
            Case "client_credentials"
                bGrant = Field(d, "client_id") = sUaid AndAlso Field(d, "client_secret") = sSecret
            Case "authorization_code"
                bGrant = lCodes.Remove(Field(d, "code"))
            Case "refresh_token"
                bGrant = lRefresh.Remove(Field(d, "refresh_token"))
        End Select
        If Not bGrant Then
            iStatus = 401
            Return "{""error"":""invalid_grant""}"
        End If
        Dim sAccess As String = Guid.NewGuid.ToString("N")
        Dim sRefresh As String = Guid.NewGuid.ToString("N")
        dTokens(sAccess) = Date.UtcNow.AddSeconds(TokenSeconds)
        lRefresh.Add(sRefresh)
        Return New JObject From {{"access_token", sAccess}, {"token_type", "bearer"}, {"expires_in", TokenSeconds}, {"refresh_token", sRefresh}, {"scope", New JArray("create")}}.ToString(Formatting.None)
    End Function

    Private Function Api(oBody As JObject) As JObject
        Dim sMethod As String = CStr(oBody("method"))
        Dim oReply As New JObject From {{"code", "000000"}, {"time", DateTimeOffset.UtcNow.ToUnixTimeMilliseconds}, {"msgid", DateTimeOffset.UtcNow.ToUnixTimeMilliseconds}, {"method", sMethod}, {"desc", "Success"}}
        If sMethod = "Home.getGeneralInfo" Then
            oReply("data") = New JObject From {{"id", HomeId}}
        ElseIf sMethod = "Home.getDeviceList" Then
            Dim aDevices As New JArray
            For Each o As Device In lDevices
                aDevices.Add(New JObject From {{"deviceId", o.DeviceId}, {"deviceUDID", o.DeviceUDID}, {"name", o.Name}, {"token", o.Token}, {"type", o.Type}, {"parentDeviceId", Nothing}, {"modelName", o.ModelName}})
            Next
            oReply("data") = New JObject From {{"devices", aDevices}}
        Else
            Dim o As Device = Find(CStr(oBody("targetDevice")))
            If o Is Nothing OrElse CStr(oBody("token")) <> o.Token OrElse Not sMethod.StartsWith(o.Type & ".") Then
                oReply("code") = "000201"
                oReply("desc") = "Cannot find device or method"
                Return oReply
            End If
            ' Any method but getState merges its params into the state as sent and reports it,
            ' whereas a real device acts on each method by its own rules.
            If sMethod <> o.Type & ".getState" Then
                Dim oParams As JObject = TryCast(oBody("params"), JObject)
                If oParams IsNot Nothing Then o.State.Merge(oParams)
                Publish(o, sMethod)
            End If
            ' Every device answers as online, while the real cloud reports a device that can't be
            ' reached as offline.
            oReply("data") = New JObject From {{"state", o.State.DeepClone}, {"online", True}, {"deviceId", o.DeviceId}}
        End If
        Return oReply
    End Function

    Private Sub Publish(o As Device, sEvent As String)
        If sBrokerHost = "" Then Exit Sub
        Dim oReport As New JObject From {{"event", sEvent}, {"time", DateTimeOffset.UtcNow.ToUnixTimeMilliseconds}, {"msgid", DateTimeOffset.UtcNow.ToUnixTimeMilliseconds}, {"data", o.State.DeepClone}, {"deviceId", o.DeviceId}}
        Try
            If oBroker Is Nothing OrElse Not oBroker.isConnected Then
                If oBroker IsNot Nothing Then oBroker.Disconnect()
                oBroker = New MQTTnet.Client.ClientSetup(sBrokerHost, iBrokerPort, False, Nothing, Nothing, Security.Authentication.SslProtocols.None, MQTTnet.Formatter.MqttProtocolVersion.V311, Nothing)
                ' Connects with an empty user name and password to the broker given; the YoLink
                ' broker takes the access token as its user name.
                oBroker.Connect("yolink-cloud-" & HomeId, "", "", False, 0, False, "", "", True, 60)
            End If
            oBroker.Publish("yl-home/" & HomeId & "/" & o.DeviceId & "/report", oReport.ToString(Formatting.None), 0, False)
        Catch ex As Exception
            Console.WriteLine("report not published: " & ex.Message)
        End Try
    End Sub

End Class
