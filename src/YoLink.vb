Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Net
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports HomeSeer.PluginSdk.Devices

''' <summary>
''' The YoLink cloud account. The access token comes from the user's access credentials (UAID and
''' secret key from the Cloud page) or from the code of the account's authorization page. The
''' account's devices are read over the HTTP API and each gets a parent "YoLink/&lt;device id&gt;/report"
''' with one feature per state key; their reports arrive through YoLink's MQTT broker and go through
''' SendMQTTInternal like any message, so the state keys read "YoLink/&lt;id&gt;/report:data:&lt;key&gt;".
''' </summary>
Public Class YoLink

    Private bAuthorized As Boolean = False
    Private sAccessToken As String = ""
    Private sRefreshToken As String = ""
    Private dExpires As Date = Date.MinValue
    Private sHomeId As String = ""
    ''' <summary>
    ''' The service's address and its broker, settings so that another server can stand in.
    ''' </summary>
    Friend ReadOnly sURL As String
    Private ReadOnly sMQTTHost As String
    Private ReadOnly iMQTTPort As Integer
    Private oClient As MQTTnet.Client.ClientSetup
    Private ReadOnly dDevices As New Dictionary(Of String, YoLinkDevices)
    Private ReadOnly oLock As New Object
    Private ReadOnly oDeviceLock As New Object
    Const YOLINK_REDIRECT As String = "http://plugin-auth.example/AuthCapture.htm"
    ''' <summary>
    ''' Device types whose state is set from HomeSeer, with their two state words: the first is
    ''' value 0, the second value 1.
    ''' </summary>
    Private ReadOnly dSettable As New Dictionary(Of String, String()) From {
        {"Outlet", {"closed", "open"}}, {"Switch", {"closed", "open"}}, {"MultiOutlet", {"closed", "open"}},
        {"Manipulator", {"closed", "open"}}, {"Siren", {"closed", "open"}}, {"Lock", {"locked", "unlocked"}}}

    Public Sub New()
        sURL = hs.GetINISetting("General", "YoLinkURL", "https://api.yosmart.com", MQTT_INI_FILE)
        sMQTTHost = hs.GetINISetting("General", "YoLinkMQTTHost", "api.yosmart.com", MQTT_INI_FILE)
        Dim sPort As String = hs.GetINISetting("General", "YoLinkMQTTPort", "8003", MQTT_INI_FILE)
        If IsNumeric(sPort) Then iMQTTPort = CInt(sPort) Else iMQTTPort = 8003
        ' The last token is kept, encrypted like the secret key, so a restart needs no new one.
        sAccessToken = DeCryptVBS(hs.GetINISetting("General", YOLINKACCESS, "", MQTT_INI_FILE), "YoLink")
        sRefreshToken = DeCryptVBS(hs.GetINISetting("General", YOLINKREFRESH, "", MQTT_INI_FILE), "YoLink")
        Date.TryParse(hs.GetINISetting("General", YOLINKEXPIRES, "", MQTT_INI_FILE), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, dExpires)
        If gYoLinkDisconnect Then Exit Sub
        ' The token is fetched before New returns, so the Cloud page's sync button finds the
        ' account authorized when the credentials are set.
        If GetToken(False) Then ThreadPool.QueueUserWorkItem(Sub() Connect(False))
    End Sub

    ''' <summary>
    ''' True once an access token has been obtained for the account; without one, credentials
    ''' entered on the Cloud page since are tried first.
    ''' </summary>
    Public ReadOnly Property Authorized As Boolean
        Get
            If Not bAuthorized AndAlso Not gYoLinkDisconnect AndAlso gYoLinkCSID <> "" AndAlso gYoLinkSecKey <> "" Then GetToken(False)
            Return bAuthorized
        End Get
    End Property

    ''' <summary>
    ''' sMessage is the control string for ":message" sources and empty for the others. sSource is
    ''' "YoLink/&lt;device id&gt;/report:data:&lt;key&gt;"; a state key is set to the state word of the value.
    ''' </summary>
    Public Sub Command(ByVal sSource As String, ByVal nValue As Double, ByVal sMessage As String)
        Try
            Dim sId As String = sSource.Split("/"c)(1)
            Dim sKey As String = sSource.Substring(sSource.LastIndexOf(":") + 1)
            Dim oDevice As YoLinkDevices = Nothing
            If Not dDevices.TryGetValue(sId, oDevice) Then
                hsWritelog("branelorMQTT Debug", "YoLink Command for unknown device " & sSource)
                Exit Sub
            End If
            Dim oParams As New JObject
            Dim sMethod As String
            If sKey = "message" Then
                sMethod = oDevice.Type & ".playAudio"
                oParams("message") = sMessage
            Else
                Dim sWord As String = ""
                Dim oReport As MqttReport = Nothing
                If MQTTReceiveDictionary.TryGetValue(sSource, oReport) Then
                    For Each kvp As KeyValuePair(Of String, VGPItem) In oReport.GetVGP
                        If kvp.Value.HSValue = CInt(nValue) Then sWord = kvp.Value.MQTTKey
                    Next
                End If
                If sWord = "" Then
                    hsWritelog("branelorMQTT Debug", "YoLink Command no state for value " & nValue.ToString & " of " & sSource)
                    Exit Sub
                End If
                sMethod = oDevice.Type & ".setState"
                oParams(sKey) = sWord
            End If
            Dim oReply As JObject = Api(sMethod, oParams, oDevice)
            ' The answer carries the new state, shown at once; the broker's report follows.
            If oReply IsNot Nothing Then Report(oDevice, Flatten(oReply("data")), sMethod)
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "YoLink Command " & sSource, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The authorization page hands its code back behind two marker characters; the code is
    ''' exchanged for the account's token and the account's devices are then synced.
    ''' </summary>
    Public Sub GetAccessToken(ByVal sToken As String)
        Dim sCode As String = sToken.Substring(2)
        If TokenRequest("grant_type=authorization_code&code=" & Uri.EscapeDataString(sCode) & "&client_id=" & YoLinkConstant.YOLINK_USER & "&client_secret=" & YoLinkConstant.YOLINK_PASS & "&redirect_uri=" & Uri.EscapeDataString(YOLINK_REDIRECT)) Then
            ThreadPool.QueueUserWorkItem(Sub() Connect(True))
        End If
    End Sub

    ''' <summary>
    ''' Matches the codes of the Cloud page with the account's devices (a code is a device's UDID),
    ''' stores each found device id as the code's value and follows those devices.
    ''' </summary>
    Public Sub SendYoLinkQR()
        If Not JoinBroker() Then Exit Sub
        Dim aDevices() As YoLinkDevices = DeviceList()
        If aDevices Is Nothing Then Exit Sub
        ' The start and the Cloud page's sync may go over the code list at once; one goes at a time.
        SyncLock oDeviceLock
            Dim bChanged As Boolean = False
            For Each sCode As String In YoLinkList.Keys.ToList
                Dim sValue As String = YoLinkList(sCode).Replace("""", "")
                For Each oDevice As YoLinkDevices In aDevices
                    If oDevice.DeviceUDID = sCode OrElse oDevice.DeviceId = sValue Then
                        If sValue <> oDevice.DeviceId Then
                            YoLinkList(sCode) = oDevice.DeviceId
                            bChanged = True
                        End If
                        AddDevice(oDevice)
                    End If
                Next
            Next
            ' Devices whose code was removed from the page are no longer followed.
            For Each sId As String In dDevices.Keys.ToList
                If Not YoLinkList.ContainsValue(sId) Then dDevices.Remove(sId)
            Next
            If bChanged Then SaveYoLinkList()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Follows every device of the account. Each joins the Cloud page's code list under its UDID,
    ''' so the page lists it and the next start loads it again.
    ''' </summary>
    Public Sub SyncAccount()
        If Not JoinBroker() Then Exit Sub
        Dim aDevices() As YoLinkDevices = DeviceList()
        If aDevices Is Nothing Then Exit Sub
        SyncLock oDeviceLock
            For Each oDevice As YoLinkDevices In aDevices
                If Not YoLinkList.ContainsValue(oDevice.DeviceId) Then YoLinkList(oDevice.DeviceUDID) = oDevice.DeviceId
                AddDevice(oDevice)
            Next
            SaveYoLinkList()
        End SyncLock
    End Sub

    ''' <summary>
    ''' A new token is fetched (the credentials may have changed) before the broker is joined again.
    ''' </summary>
    Public Sub Reconnect()
        Disconnect()
        dExpires = Date.MinValue
        If gYoLinkDisconnect Then Exit Sub
        ThreadPool.QueueUserWorkItem(Sub()
                                         If GetToken(False) Then Connect(False)
                                     End Sub)
    End Sub

    Public Sub Disconnect()
        SyncLock oLock
            If oClient IsNot Nothing Then
                RemoveHandler oClient.MqttMsgPublishReceived, AddressOf ReportReceived
                RemoveHandler oClient.MqttBrokerConnected, AddressOf BrokerConnected
                Try
                    oClient.Disconnect()
                Catch ex As Exception
                    hsWritelogEx("branelorMQTT Debug", "YoLink Disconnect", ex)
                End Try
                oClient = Nothing
            End If
        End SyncLock
    End Sub

    Public Sub Shutdown()
        Disconnect()
    End Sub

    ''' <summary>
    ''' Joins the home's broker topic and then follows the page's codes, or with bSync every device
    ''' of the account.
    ''' </summary>
    Private Sub Connect(ByVal bSync As Boolean)
        If Not JoinBroker() Then Exit Sub
        If bSync Then SyncAccount() Else SendYoLinkQR()
    End Sub

    ''' <summary>
    ''' Reads the home's id and subscribes to its reports on the broker, once per connection.
    ''' </summary>
    Private Function JoinBroker() As Boolean
        Try
            SyncLock oLock
                If oClient IsNot Nothing Then Return True
                If gYoLinkDisconnect OrElse gShutdown Then Return False
                Dim oInfo As JObject = Api("Home.getGeneralInfo", Nothing, Nothing)
                If oInfo Is Nothing Then Return False
                sHomeId = CStr(oInfo("data")("id"))
                oClient = New MQTTnet.Client.ClientSetup(sMQTTHost, iMQTTPort, False, Nothing, Nothing, System.Security.Authentication.SslProtocols.None, MQTTnet.Formatter.MqttProtocolVersion.V311, Nothing)
                AddHandler oClient.MqttMsgPublishReceived, AddressOf ReportReceived
                AddHandler oClient.MqttBrokerConnected, AddressOf BrokerConnected
                ' One client id per home; several instances on one account each need their own.
                Dim sId As String = PLUGIN_NAME & "-" & sHomeId
                If gYoLinkMultipleClients = 1 Then sId &= "-" & Guid.NewGuid.ToString("N").Substring(0, 8)
                Try
                    ' The broker takes the access token as user name.
                    If oClient.Connect(sId, sAccessToken, "", False, 0, False, "", "", True, 60) = 0 Then BrokerConnected(oClient, True)
                Catch ex As Exception
                    ' The client keeps trying and subscribes once it gets through.
                    hsWritelogEx("branelorMQTT Debug", "YoLink broker " & sMQTTHost & ":" & iMQTTPort.ToString, ex)
                End Try
                Return True
            End SyncLock
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "YoLink Connect", ex)
            Return False
        End Try
    End Function

    Private Sub BrokerConnected(sender As Object, connected As Boolean)
        If connected Then
            Try
                CType(sender, MQTTnet.Client.ClientSetup).Subscribe({"yl-home/" & sHomeId & "/+/report"}, {0})
            Catch ex As Exception
                hsWritelogEx("branelorMQTT Debug", "YoLink Subscribe", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A report of the broker: {"event":..,"deviceId":..,"data":{..}} for one of the followed devices.
    ''' </summary>
    Private Sub ReportReceived(sender As Object, e As MQTTnet.MqttApplicationMessage)
        Try
            Dim o As JObject = JObject.Parse(System.Text.Encoding.UTF8.GetString(e.Payload))
            Dim oDevice As YoLinkDevices = Nothing
            If dDevices.TryGetValue(CStr(o("deviceId")), oDevice) Then Report(oDevice, Flatten(o("data")), CStr(o("event")))
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "YoLink Report " & e.Topic, ex)
        End Try
    End Sub

    ''' <summary>
    ''' A device's state as one flat object: the keys of a "state" object stand beside the others.
    ''' </summary>
    Private Function Flatten(ByVal oToken As JToken) As JObject
        Dim oData As New JObject
        Dim o As JObject = TryCast(oToken, JObject)
        If o Is Nothing Then Return oData
        For Each p As JProperty In o.Properties
            If p.Name = "state" AndAlso p.Value.Type = JTokenType.Object Then
                For Each q As JProperty In CType(p.Value, JObject).Properties
                    oData(q.Name) = q.Value
                Next
            Else
                oData(p.Name) = p.Value
            End If
        Next
        Return oData
    End Function

    ''' <summary>
    ''' Makes the features of new keys and passes the state on as the message
    ''' "YoLink/&lt;id&gt;/report", which also carries the device's name and type for the Cloud page.
    ''' </summary>
    Private Sub Report(ByVal oDevice As YoLinkDevices, ByVal oData As JObject, ByVal sEvent As String)
        For Each p As JProperty In oData.Properties.ToList
            If p.Value.Type <> JTokenType.Object AndAlso p.Value.Type <> JTokenType.Array Then AddFeature(oDevice, p.Name, p.Value.ToString)
        Next
        oData("name") = oDevice.Name
        oData("type") = oDevice.Type
        Dim oReport As New JObject From {{"event", sEvent}, {"deviceId", oDevice.DeviceId}, {"data", oData}}
        SendMQTTInternal("YoLink/" & oDevice.DeviceId & "/report", oReport.ToString(Formatting.None))
    End Sub

    ''' <summary>
    ''' Follows the device and reads its state. Its callers hold oDeviceLock, since the start and
    ''' the Cloud page may add the same device at once.
    ''' </summary>
    Private Sub AddDevice(ByVal oDevice As YoLinkDevices)
        dDevices(oDevice.DeviceId) = oDevice
        CloudParent("YoLink/" & oDevice.DeviceId & "/report", "YoLink " & oDevice.Name, "YoLink")
        If oDevice.Type = "SpeakerHub" Then AddFeature(oDevice, "message", "")
        Dim oState As JObject = Api(oDevice.Type & ".getState", Nothing, oDevice)
        If oState IsNot Nothing Then Report(oDevice, Flatten(oState("data")), oDevice.Type & ".getState")
    End Sub

    ''' <summary>
    ''' One feature per state key: the state of a settable type with its two words and controls, a
    ''' message box for a speaker, numbers as numbers, any other value as a list that grows with the
    ''' values seen.
    ''' </summary>
    Private Sub AddFeature(ByVal oDevice As YoLinkDevices, ByVal sKey As String, ByVal sValue As String)
        Dim sSource As String = "YoLink/" & oDevice.DeviceId & "/report:data:" & sKey
        If sKey = "name" OrElse sKey = "type" OrElse sKey = "deviceId" OrElse IsCloudFeature(sSource) Then Exit Sub
        If sKey = "state" AndAlso dSettable.ContainsKey(oDevice.Type) Then
            Dim aWords() As String = dSettable(oDevice.Type)
            Dim lItems As New List(Of VGPItem)
            For i As Integer = 0 To aWords.Length - 1
                lItems.Add(New VGPItem With {.MQTTKey = aWords(i), .HSValue = i, .HSStatus = aWords(i), .HSControl = aWords(i)})
            Next
            CloudFeature(sSource, sKey, "YoLink", StatusTypes.List, True, lItems)
        ElseIf sKey = "message" Then
            CloudFeature(sSource, sKey, "YoLink", StatusTypes.Text, True)
        ElseIf IsNumeric(sValue) Then
            CloudFeature(sSource, sKey, "YoLink", StatusTypes.Number, False)
        Else
            CloudFeature(sSource, sKey, "YoLink", StatusTypes.List, False)
        End If
    End Sub

    Private Function DeviceList() As YoLinkDevices()
        Dim o As JObject = Api("Home.getDeviceList", Nothing, Nothing)
        If o Is Nothing Then Return Nothing
        Dim oList As YoLinkDeviceList = o.ToObject(Of YoLinkDeviceList)()
        If oList.Data Is Nothing OrElse oList.Data.Devices Is Nothing Then Return New YoLinkDevices() {}
        Return oList.Data.Devices
    End Function

    Private Sub SaveYoLinkList()
        hs.ClearIniSection("YOLINK", MQTT_INI_FILE)
        For Each kvp As KeyValuePair(Of String, String) In YoLinkList
            ' Values are saved wrapped in double quotes, as the Cloud page saves them.
            hs.SaveINISetting("YOLINK", kvp.Key, """" & kvp.Value & """", MQTT_INI_FILE)
        Next
    End Sub

    ''' <summary>
    ''' A valid token is kept. Otherwise the user's access credentials get a new one, or without
    ''' them the refresh token of the authorization page's grant.
    ''' </summary>
    Private Function GetToken(ByVal bForce As Boolean) As Boolean
        If Not bForce AndAlso sAccessToken <> "" AndAlso Date.UtcNow < dExpires Then
            bAuthorized = True
            Return True
        End If
        If gYoLinkCSID <> "" AndAlso gYoLinkSecKey <> "" Then
            Return TokenRequest("grant_type=client_credentials&client_id=" & Uri.EscapeDataString(gYoLinkCSID) & "&client_secret=" & Uri.EscapeDataString(gYoLinkSecKey))
        ElseIf sRefreshToken <> "" Then
            Return TokenRequest("grant_type=refresh_token&client_id=" & YoLinkConstant.YOLINK_USER & "&refresh_token=" & Uri.EscapeDataString(sRefreshToken))
        End If
        Return False
    End Function

    Private Function TokenRequest(ByVal sBody As String) As Boolean
        Dim iStatus As Integer
        Dim sReply As String = Send(sURL & "/open/yolink/token", sBody, "application/x-www-form-urlencoded", False, iStatus)
        Dim sToken As String = ""
        If iStatus = 200 AndAlso sReply.StartsWith("{") Then
            Dim o As JObject = JObject.Parse(sReply)
            sToken = CStr(o("access_token"))
            If sToken <> "" Then
                sAccessToken = sToken
                If CStr(o("refresh_token")) <> "" Then sRefreshToken = CStr(o("refresh_token"))
                ' A minute early, so a token is never used as it runs out.
                dExpires = Date.UtcNow.AddSeconds(CDbl(If(o("expires_in"), 7200)) - 60)
                hs.SaveINISetting("General", YOLINKACCESS, CryptVBS(sAccessToken, "YoLink"), MQTT_INI_FILE)
                hs.SaveINISetting("General", YOLINKREFRESH, CryptVBS(sRefreshToken, "YoLink"), MQTT_INI_FILE)
                hs.SaveINISetting("General", YOLINKEXPIRES, dExpires.ToString("o"), MQTT_INI_FILE)
            End If
        End If
        If sToken = "" Then hsWritelog("branelorMQTT Debug", "YoLink token refused: " & iStatus.ToString & " " & sReply)
        bAuthorized = (sToken <> "")
        Return bAuthorized
    End Function

    ''' <summary>
    ''' One call of the HTTP API; Nothing unless the answer's code is "000000". A refused token is
    ''' renewed once.
    ''' </summary>
    Private Function Api(ByVal sMethod As String, ByVal oParams As JObject, ByVal oDevice As YoLinkDevices) As JObject
        Dim oBody As New JObject From {{"method", sMethod}, {"time", DateTimeOffset.UtcNow.ToUnixTimeMilliseconds}}
        If oDevice IsNot Nothing Then
            oBody("targetDevice") = oDevice.DeviceId
            oBody("token") = oDevice.Token
        End If
        If oParams IsNot Nothing Then oBody("params") = oParams
        For iTry As Integer = 0 To 1
            If Not bAuthorized AndAlso Not GetToken(False) Then Return Nothing
            Dim iStatus As Integer
            Dim sReply As String = Send(sURL & "/open/yolink/v2/api", oBody.ToString(Formatting.None), "application/json", True, iStatus)
            If iStatus = 401 AndAlso iTry = 0 Then
                bAuthorized = False
                dExpires = Date.MinValue
                Continue For
            End If
            If sReply.StartsWith("{") Then
                Dim o As JObject = JObject.Parse(sReply)
                If CStr(o("code")) = "000000" Then Return o
                hsWritelog("branelorMQTT Debug", "YoLink " & sMethod & ": " & CStr(o("code")) & " " & CStr(o("desc")))
            Else
                hsWritelog("branelorMQTT Debug", "YoLink " & sMethod & " answered " & iStatus.ToString)
            End If
            Exit For
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' POSTs sBody and returns the answer's body ("" when there is none); iStatus is the HTTP status,
    ''' 0 when the server was not reached.
    ''' </summary>
    Private Function Send(ByVal sEndPoint As String, ByVal sBody As String, ByVal sContentType As String, ByVal bBearer As Boolean, ByRef iStatus As Integer) As String
        iStatus = 0
        Try
            Dim oRequest As HttpWebRequest = DirectCast(WebRequest.Create(sEndPoint), HttpWebRequest)
            oRequest.Method = "POST"
            oRequest.ContentType = sContentType
            oRequest.Accept = "application/json"
            If bBearer Then oRequest.Headers.Add("Authorization", "Bearer " & sAccessToken)
            Dim ab() As Byte = System.Text.Encoding.UTF8.GetBytes(sBody)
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
            If ex.Response IsNot Nothing Then
                iStatus = CInt(CType(ex.Response, HttpWebResponse).StatusCode)
                Using oReader As New StreamReader(ex.Response.GetResponseStream())
                    Return oReader.ReadToEnd()
                End Using
            End If
            hsWritelogEx("branelorMQTT Debug", "YoLink " & sEndPoint, ex)
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "YoLink " & sEndPoint, ex)
        End Try
        Return ""
    End Function

End Class

''' <summary>
''' Devices of the cloud accounts (YoLink, Hydrawise, Nexia): a parent for a source prefix and
''' accepted features under it, whose values arrive as messages through SendMQTTInternal.
''' </summary>
Module CloudAccountDevices

    ''' <summary>
    ''' The parent device of sParent, made and named on first use.
    ''' </summary>
    Public Function CloudParent(ByVal sParent As String, ByVal sName As String, ByVal sLocation As String) As Integer
        Dim iRef As Integer
        If ParentDictionary.TryGetValue(sParent, iRef) AndAlso hs.DoesRefExist(iRef) Then Return iRef
        iRef = NewParent(sParent)
        hs.UpdatePropertyByRef(iRef, EProperty.Name, sName)
        hs.UpdatePropertyByRef(iRef, EProperty.Location, sLocation)
        hs.UpdatePropertyByRef(iRef, EProperty.Location2, sLocation)
        Return iRef
    End Function

    ''' <summary>
    ''' True when sSource already has its accepted feature.
    ''' </summary>
    Public Function IsCloudFeature(ByVal sSource As String) As Boolean
        Dim oReport As MqttReport = Nothing
        Return MQTTReceiveDictionary.TryGetValue(sSource, oReport) AndAlso oReport.Accept AndAlso oReport.Ref <> -1
    End Function

    ''' <summary>
    ''' An accepted feature for sSource under the parent that its prefix names. A controllable one
    ''' gets a topic, which gives it its controls; SetIOMulti hands its controls to the account by
    ''' the source. A list takes lItems as its values, or grows with the values received.
    ''' </summary>
    Public Function CloudFeature(ByVal sSource As String, ByVal sName As String, ByVal sLocation As String, ByVal iType As StatusTypes, ByVal bControl As Boolean, Optional ByVal lItems As List(Of VGPItem) = Nothing, Optional ByVal nMin As Double = Int32.MinValue, Optional ByVal nMax As Double = Int32.MaxValue) As MqttReport
        Dim oReport As MqttReport = Nothing
        If MQTTReceiveDictionary.TryGetValue(sSource, oReport) Then
            If oReport.Accept AndAlso oReport.Ref <> -1 Then Return oReport
            ' An entry made by an earlier message has no device and is made again.
            MQTTReceiveDictionaryRemove(sSource)
        End If
        oReport = New MqttReport
        With oReport
            .Init()
            .Source = sSource
            MQTTReceiveDictionaryAdd(sSource, oReport)
            .Ref = AddAssociatedDevice(oReport, sSource)
            .StatusType = iType
            If bControl Then .Topic = sSource.Replace(":", "/") & "/set"
            .Misc = DEFAULTMISC
            If lItems IsNot Nothing Then
                .VgpMax = Math.Max(.VgpMax, lItems.Count)
                For Each oItem As VGPItem In lItems
                    .AddVGP(oItem)
                Next
            End If
            .PluginDevice = 1
            .Accept = True
            .StorePayload = 0
        End With
        If iType = StatusTypes.Number Then
            If bControl Then oReport.Misc = CInt((DEFAULTMISC Or &H100L) And &H7FFFFFEFL)
            NumberType(oReport.Ref, bControl, oReport, nMin, nMax)
        Else
            UpdateDeviceProperties(oReport, False)
        End If
        SaveReceive(oReport)
        hs.UpdatePropertyByRef(oReport.Ref, EProperty.Name, sName)
        hs.UpdatePropertyByRef(oReport.Ref, EProperty.Location, sLocation)
        hs.UpdatePropertyByRef(oReport.Ref, EProperty.Location2, sLocation)
        Return oReport
    End Function

End Module
