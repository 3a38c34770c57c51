Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports HomeSeer.PluginSdk.Devices

''' <summary>
''' One HTTP/UDP/WebSocket/TCP endpoint of the Cloud page's HTTP table, and the WebSocket client
''' used by Abode and Orbit. A row polls its address (GET, POST or PUT) or listens on it (UDP, a
''' WebSocket, TCP In), and what comes back is handed in as a message on
''' "URL/&lt;address without scheme, ':' as '-'&gt;.&lt;GET|POST|UDP|WS|TCP|PUT&gt;". Its Control
''' feature ("URL/&lt;address&gt;:Control") keeps whether the row runs: MinDispValue Int32.MinValue is
''' stopped, anything else runs.
''' </summary>
Public Class HttpURL

    Public Delegate Sub wsCallback(ByVal sData As String)
    Public Delegate Sub wsCallbackOpen()
    Public Delegate Sub wsCallbackClose()
    Public Delegate Sub wsCallbackError()

    Private sRow As String = ""
    Private sIPRaw As String = ""
    Private sPoll As String = ""
    Private iProtocol As Integer = 0
    Private sHeader As String = ""
    Private iAuth As Integer = 0
    Private sUserPass As String = ""
    Private sEndpointRaw As String = ""
    Private soAuthURL As String = ""
    Private soAuthPayload As String = ""
    Private sLastURL As String = ""
    Private sJWT As String = ""
    Private dJWTExpires As Date = Date.MaxValue

    ' The running side: the settings it was started with, the poll timer and the open sockets.
    Private bActive As Boolean = False
    Private sStarted As String = ""
    Private oPollTimer As Timer
    Private iPollBusy As Integer = 0
    Private oUdp As UdpClient
    Private oListener As TcpListener
    Private ReadOnly lClients As New List(Of Stream)
    Private oWs As WebSocketSharp.WebSocket
    Private ReadOnly oWsOpened As New ManualResetEvent(False)
    Private oWsCallback As wsCallback
    Private oWsCallbackOpen As wsCallbackOpen
    Private oWsCallbackClose As wsCallbackClose
    Private oWsCallbackError As wsCallbackError

    Public Sub New()
    End Sub

    Public Property Row As String
        Get
            Return sRow
        End Get
        Set(value As String)
            sRow = value
        End Set
    End Property

    ''' <summary>
    ''' The address as entered, which may hold "$$" tags.
    ''' </summary>
    Public Property HttpIPRaw As String
        Get
            Return sIPRaw
        End Get
        Set(value As String)
            sIPRaw = value
        End Set
    End Property

    ''' <summary>
    ''' The address with its "$$" tags expanded.
    ''' </summary>
    Public ReadOnly Property HttpIP As String
        Get
            If InStr(sIPRaw, "$$") = 0 Then Return sIPRaw
            Return ExpandedPayload(sIPRaw)
        End Get
    End Property

    Public ReadOnly Property HttpPoll As String
        Get
            Return sPoll
        End Get
    End Property

    ''' <summary>
    ''' HTTP_GET, HTTP_POST, HTTP_UDP, HTTP_WS or HTTP_TCPIN.
    ''' </summary>
    Public ReadOnly Property HttpProtocol As Integer
        Get
            Return iProtocol
        End Get
    End Property

    ''' <summary>
    ''' Header entries joined with "|". For WebSocket and TCP In it holds the response script.
    ''' </summary>
    Public ReadOnly Property HttpHeader As String
        Get
            Return sHeader
        End Get
    End Property

    ''' <summary>
    ''' AUTH_NONE to AUTH_SECRETKEY.
    ''' </summary>
    Public ReadOnly Property HttpAuth As Integer
        Get
            Return iAuth
        End Get
    End Property

    ''' <summary>
    ''' "user:password", or for WebSocket and TCP In the certificate file.
    ''' </summary>
    Public ReadOnly Property HttpUserPass As String
        Get
            Return sUserPass
        End Get
    End Property

    Public ReadOnly Property HttpEndpointRaw As String
        Get
            Return sEndpointRaw
        End Get
    End Property

    Public ReadOnly Property HttpoAuthURL As String
        Get
            Return soAuthURL
        End Get
    End Property

    Public ReadOnly Property HttpoAuthPayload As String
        Get
            Return soAuthPayload
        End Get
    End Property

    ''' <summary>
    ''' The last URL polled.
    ''' </summary>
    Public Property HttpLastURL As String
        Get
            Return sLastURL
        End Get
        Set(value As String)
            sLastURL = value
        End Set
    End Property

    ''' <summary>
    ''' The current OAuth2 token; empty until one has been obtained.
    ''' </summary>
    Public ReadOnly Property JWT As String
        Get
            Return sJWT
        End Get
    End Property

    ''' <summary>
    ''' Takes the ten settings in the order stored in the HTTP section of the INI file: row,
    ''' address, poll, protocol, header, auth, user:password, endpoint, OAuth2 URL, OAuth2 payload.
    ''' Missing entries are left empty. A row with an address (re)starts on the new settings unless
    ''' its Control feature holds it stopped; a row whose address is cleared stops.
    ''' </summary>
    Public Sub Update(ByVal asSettings() As String)
        If asSettings Is Nothing Then Exit Sub
        Dim a(9) As String
        For i As Integer = 0 To Math.Min(asSettings.Length, 10) - 1
            a(i) = If(asSettings(i), "")
        Next
        For i As Integer = asSettings.Length To 9
            a(i) = ""
        Next
        sRow = a(0)
        sIPRaw = a(1)
        sPoll = a(2)
        If IsNumeric(a(3)) Then iProtocol = CInt(a(3)) Else iProtocol = 0
        sHeader = a(4)
        If IsNumeric(a(5)) Then iAuth = CInt(a(5)) Else iAuth = 0
        sUserPass = a(6)
        sEndpointRaw = a(7)
        soAuthURL = a(8)
        soAuthPayload = a(9)
        If sIPRaw = "" Then
            Shutdown()
        ElseIf sRow <> "" AndAlso ControlState() <> Int32.MinValue Then
            StartProtocol()
        End If
    End Sub

    ''' <summary>
    ''' Sends sPayload to sURL (the endpoint's own address when empty) with method iType (the row's
    ''' protocol when -1) and returns the response; a response starting with "~" is an error. GET
    ''' puts the payload in the query string, POST and PUT in the body; UDP sends it as a datagram,
    ''' a WebSocket row on its socket and a TCP In row to the clients connected to it, and these
    ''' return "". The response is returned whatever bReturnResult says; the callers that pass
    ''' False read it themselves (Emporia) or only need to know of an error.
    ''' </summary>
    Public Function SendText(ByVal sPayload As String, Optional ByVal sURL As String = "", Optional ByVal iType As Integer = -1, Optional ByVal bReturnResult As Boolean = True) As String
        If sURL = "" Then sURL = HttpIP
        If iType = -1 Then iType = iProtocol
        Try
            If iType = HTTP_UDP Then
                Dim oEnd As IPEndPoint = EndPointOf(sURL)
                Dim ab() As Byte = Encoding.UTF8.GetBytes(sPayload)
                Dim o As UdpClient = oUdp
                If o IsNot Nothing Then
                    o.Send(ab, ab.Length, oEnd)
                Else
                    Using oOnce As New UdpClient()
                        oOnce.Send(ab, ab.Length, oEnd)
                    End Using
                End If
                Return ""
            ElseIf iType = HTTP_WS Then
                wsSendText(sPayload)
                Return ""
            ElseIf iType = HTTP_TCPIN Then
                SendToClients(sPayload & vbCrLf)
                Return ""
            End If

            Dim sReply As String = SendHttp(sPayload, sURL, iType)
            ' A token the server no longer takes is renewed once and the request repeated.
            If sReply.StartsWith("~401") AndAlso iAuth = AUTH_OAUTH2 AndAlso soAuthURL <> "" Then
                NewToken()
                sReply = SendHttp(sPayload, sURL, iType)
            End If
            Return sReply
        Catch ex As Exception
            hsCommon.hsWritelog(PLUGIN_DEBUG, "HttpURL SendText " & sURL & " " & ex.Message)
            Return "~" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' One HTTP request with the default headers, the row's "key:value" headers ("$$" tags
    ''' expanded) and its authorization.
    ''' </summary>
    Private Function SendHttp(ByVal sPayload As String, ByVal sURL As String, ByVal iType As Integer) As String
        If iType = HTTP_GET AndAlso sPayload <> "" Then
            If "?&/".Contains(sPayload.Substring(0, 1)) Then
                sURL &= sPayload
            ElseIf InStr(sURL, "?") > 0 Then
                sURL &= "&" & sPayload
            Else
                sURL &= "?" & sPayload
            End If
        End If
        If iAuth = AUTH_OAUTH2 AndAlso soAuthURL <> "" AndAlso (sJWT = "" OrElse Now >= dJWTExpires) Then NewToken()
        If InStr(sURL, "https:", CompareMethod.Text) > 0 Then
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
        End If

        Dim oRequest As HttpWebRequest = WebRequest.Create(sURL)
        If iType = HTTP_POST Then
            oRequest.Method = "POST"
        ElseIf iType = HTTP_PUT Then
            oRequest.Method = "PUT"
        Else
            oRequest.Method = "GET"
        End If
        oRequest.ContentType = "application/x-www-form-urlencoded"
        oRequest.Accept = "*/*"
        oRequest.UserAgent = PLUGIN_NAME
        oRequest.KeepAlive = True
        oRequest.Timeout = 5000
        oRequest.Headers.Add("Accept-Encoding", "identity;q=1.0,*;q=0")
        If iAuth <> AUTH_SECRETKEY Then
            For Each sItem As String In sHeader.Split("|"c)
                Dim i As Integer = InStr(sItem, ":")
                If i > 1 Then SetHeader(oRequest, sItem.Substring(0, i - 1).Trim, ExpandedPayload(sItem.Substring(i).Trim))
            Next
        End If
        If iAuth = AUTH_BASIC Then
            oRequest.Headers("Authorization") = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(sUserPass))
        ElseIf iAuth = AUTH_TOKEN Then
            oRequest.Headers("Authorization") = sUserPass
        ElseIf iAuth = AUTH_BEARER Then
            oRequest.Headers("Authorization") = "Bearer " & sUserPass
        ElseIf iAuth = AUTH_DIGEST Then
            Dim i As Integer = InStr(sUserPass, ":")
            Dim oCache As New CredentialCache()
            oCache.Add(New Uri(sURL), "Digest", New NetworkCredential(If(i > 0, sUserPass.Substring(0, i - 1), sUserPass), If(i > 0, sUserPass.Substring(i), "")))
            oRequest.Credentials = oCache
        ElseIf iAuth = AUTH_OAUTH2 AndAlso sJWT <> "" Then
            oRequest.Headers("Authorization") = "Bearer " & sJWT
        End If

        If oRequest.Method <> "GET" Then
            Dim ab() As Byte = Encoding.UTF8.GetBytes(sPayload)
            oRequest.ContentLength = ab.Length
            Using oStream As Stream = oRequest.GetRequestStream()
                oStream.Write(ab, 0, ab.Length)
            End Using
        End If
        Return ReadResponse(oRequest)
    End Function

    ''' <summary>
    ''' The body of the response, or "~" with the status code and body of a refused request.
    ''' </summary>
    Private Function ReadResponse(ByVal oRequest As HttpWebRequest) As String
        Try
            Using oResponse As WebResponse = oRequest.GetResponse()
                Using oReader As New StreamReader(oResponse.GetResponseStream(), Encoding.UTF8)
                    Return oReader.ReadToEnd()
                End Using
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Using oResponse As HttpWebResponse = ex.Response
                Using oReader As New StreamReader(oResponse.GetResponseStream(), Encoding.UTF8)
                    Return "~" & CInt(oResponse.StatusCode).ToString & " " & oReader.ReadToEnd()
                End Using
            End Using
        End Try
    End Function

    ''' <summary>
    ''' Headers that HttpWebRequest keeps as properties are set through them; KeepAlive and Timeout
    ''' are the request's own settings.
    ''' </summary>
    Private Sub SetHeader(ByVal oRequest As HttpWebRequest, ByVal sName As String, ByVal sValue As String)
        Select Case sName.ToLower
            Case "content-type"
                oRequest.ContentType = sValue
            Case "accept"
                oRequest.Accept = sValue
            Case "user-agent"
                oRequest.UserAgent = sValue
            Case "keepalive"
                oRequest.KeepAlive = (sValue.ToLower = "true")
            Case "timeout"
                If IsNumeric(sValue) Then oRequest.Timeout = CInt(sValue)
            Case "host"
                oRequest.Host = sValue
            Case "referer"
                oRequest.Referer = sValue
            Case Else
                oRequest.Headers(sName) = sValue
        End Select
    End Sub

    ''' <summary>
    ''' Opens a WebSocket on sHost. Entries of asProtocols without "=" are subprotocols; "Origin=x"
    ''' sets the origin and any other "name=value" is sent as a cookie. Connecting is asynchronous:
    ''' the callbacks are called later (none of them for a socket that has since been replaced).
    ''' </summary>
    Public Sub CreateWebSocket(ByVal sHost As String, ByVal asProtocols() As String, ByVal oCallback As wsCallback, ByVal oCallbackOpen As wsCallbackOpen, ByVal oCallbackClose As wsCallbackClose, ByVal oCallbackError As wsCallbackError)
        StopWebSocket()
        Dim lProtocols As New List(Of String)
        Dim lCookies As New List(Of String)
        Dim sOrigin As String = ""
        If asProtocols IsNot Nothing Then
            For Each s As String In asProtocols
                If InStr(s, "=") = 0 Then
                    lProtocols.Add(s)
                ElseIf s.StartsWith("Origin=", StringComparison.OrdinalIgnoreCase) Then
                    sOrigin = s.Substring(7)
                Else
                    lCookies.Add(s)
                End If
            Next
        End If
        oWsCallback = oCallback
        oWsCallbackOpen = oCallbackOpen
        oWsCallbackClose = oCallbackClose
        oWsCallbackError = oCallbackError

        Dim o As New WebSocketSharp.WebSocket(sHost, lProtocols.ToArray)
        If sOrigin <> "" Then o.Origin = sOrigin
        For Each s As String In lCookies
            Dim i As Integer = InStr(s, "=")
            o.SetCookie(New WebSocketSharp.Net.Cookie(s.Substring(0, i - 1), s.Substring(i)))
        Next
        If o.IsSecure Then o.SslConfiguration.EnabledSslProtocols = System.Security.Authentication.SslProtocols.Tls12
        AddHandler o.OnOpen, AddressOf wsOpen
        AddHandler o.OnMessage, AddressOf wsMessage
        AddHandler o.OnClose, AddressOf wsClose
        AddHandler o.OnError, AddressOf wsError
        oWsOpened.Reset()
        oWs = o
        o.ConnectAsync()
    End Sub

    Private Sub wsOpen(sender As Object, e As EventArgs)
        If sender IsNot oWs Then Exit Sub
        oWsOpened.Set()
        If oWsCallbackOpen IsNot Nothing Then oWsCallbackOpen()
    End Sub

    Private Sub wsMessage(sender As Object, e As WebSocketSharp.MessageEventArgs)
        If sender IsNot oWs OrElse oWsCallback Is Nothing Then Exit Sub
        If e.IsText Then
            oWsCallback(e.Data)
        ElseIf e.IsBinary Then
            oWsCallback(Encoding.UTF8.GetString(e.RawData))
        End If
    End Sub

    Private Sub wsClose(sender As Object, e As WebSocketSharp.CloseEventArgs)
        If sender IsNot oWs Then Exit Sub
        oWsOpened.Reset()
        If oWsCallbackClose IsNot Nothing Then oWsCallbackClose()
    End Sub

    Private Sub wsError(sender As Object, e As WebSocketSharp.ErrorEventArgs)
        If sender IsNot oWs Then Exit Sub
        hsCommon.hsWritelog(PLUGIN_DEBUG, "HttpURL WebSocket " & sIPRaw & " error " & e.Message)
        If oWsCallbackError IsNot Nothing Then oWsCallbackError()
    End Sub

    ''' <summary>
    ''' Sends on the socket, waiting up to ten seconds for a socket still connecting to open.
    ''' </summary>
    Public Sub wsSendText(ByVal sText As String)
        Dim o As WebSocketSharp.WebSocket = oWs
        If o Is Nothing Then Exit Sub
        If o.ReadyState <> WebSocketSharp.WebSocketState.Open Then oWsOpened.WaitOne(10000)
        If o.ReadyState = WebSocketSharp.WebSocketState.Open Then
            o.Send(sText)
        Else
            hsCommon.hsWritelog(PLUGIN_DEBUG, "HttpURL WebSocket " & o.Url.ToString & " not open, not sent: " & sText)
        End If
    End Sub

    Public Sub StopWebSocket()
        Dim o As WebSocketSharp.WebSocket = oWs
        oWs = Nothing
        oWsOpened.Reset()
        If o IsNot Nothing Then o.CloseAsync()
    End Sub

    ''' <summary>
    ''' Starts the row and keeps it running after a restart (the Control feature's "Start
    ''' Polling" or "Open").
    ''' </summary>
    Public Sub StartPolling()
        SetControlState(Int32.MaxValue)
        StartProtocol()
    End Sub

    ''' <summary>
    ''' Stops the row and keeps it stopped after a restart.
    ''' </summary>
    Public Sub StopPolling()
        SetControlState(Int32.MinValue)
        bActive = False
        StopExistingProtocol()
    End Sub

    ''' <summary>
    ''' Closes what the row has open (poll timer, UDP socket, TCP listener and clients,
    ''' WebSocket).
    ''' </summary>
    Public Sub StopExistingProtocol()
        Dim oTimer As Timer = oPollTimer
        oPollTimer = Nothing
        If oTimer IsNot Nothing Then oTimer.Dispose()
        Dim oU As UdpClient = oUdp
        oUdp = Nothing
        If oU IsNot Nothing Then oU.Close()
        Dim oL As TcpListener = oListener
        oListener = Nothing
        If oL IsNot Nothing Then oL.Stop()
        SyncLock lClients
            For Each oStream As Stream In lClients
                oStream.Close()
            Next
            lClients.Clear()
        End SyncLock
        StopWebSocket()
    End Sub

    ''' <summary>
    ''' (Re)starts the row for its protocol. A row already running on the same settings is left
    ''' as it is, so start-up's Update followed by StartPolling opens it once.
    ''' </summary>
    Private Sub StartProtocol()
        Dim sSettings As String = String.Join("|", {sIPRaw, sPoll, iProtocol.ToString, sHeader, iAuth.ToString, sUserPass, sEndpointRaw})
        If bActive AndAlso sSettings = sStarted Then Exit Sub
        StopExistingProtocol()
        bActive = True
        sStarted = sSettings
        Try
            Dim iInterval As Integer = 0
            If IsNumeric(sPoll) Then iInterval = CInt(sPoll)
            If iProtocol = HTTP_UDP Then
                Dim oEnd As IPEndPoint = EndPointOf(HttpIP)
                ' The datagrams come in on the address's own port, so a device that answers or
                ' sends to that port is heard; a port in use here leaves a free one.
                Try
                    oUdp = New UdpClient()
                    oUdp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                    oUdp.Client.Bind(New IPEndPoint(IPAddress.Any, oEnd.Port))
                Catch ex As SocketException
                    oUdp = New UdpClient(0)
                End Try
                oUdp.BeginReceive(AddressOf UdpReceive, oUdp)
            ElseIf iProtocol = HTTP_WS Then
                CreateWebSocket(HttpIP, Nothing, AddressOf RowWsMessage, Nothing, Nothing, Nothing)
                ' A dropped socket is opened again on the next check.
                iInterval = 30000
            ElseIf iProtocol = HTTP_TCPIN Then
                CreateTCPListener(HttpIP)
                iInterval = 0
            End If
            If iInterval > 0 Then oPollTimer = New Timer(AddressOf PollTick, Nothing, If(iProtocol = HTTP_WS, iInterval, 0), iInterval)
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "HttpURL start " & sIPRaw, ex)
        End Try
    End Sub

    ''' <summary>
    ''' One poll: GET/POST/PUT request the address with the endpoint (or each line of an endpoint
    ''' ".pub" list, a line holding "//" being a whole URL) and hand each reply in as a message;
    ''' UDP sends the endpoint text; a WebSocket row reopens a dropped socket.
    ''' </summary>
    Private Sub PollTick(ByVal state As Object)
        If Interlocked.Exchange(iPollBusy, 1) = 1 Then Exit Sub
        Try
            If iProtocol = HTTP_WS Then
                Dim o As WebSocketSharp.WebSocket = oWs
                If bActive AndAlso (o Is Nothing OrElse o.ReadyState = WebSocketSharp.WebSocketState.Closed) Then
                    CreateWebSocket(HttpIP, Nothing, AddressOf RowWsMessage, Nothing, Nothing, Nothing)
                End If
            ElseIf iProtocol = HTTP_UDP Then
                If sEndpointRaw <> "" Then SendText(ExpandedPayload(sEndpointRaw))
            Else
                Dim lURL As New List(Of String)
                If sEndpointRaw.EndsWith(".pub") Then
                    Dim sFile As String = sEndpointRaw
                    If Not File.Exists(sFile) Then sFile = gDataPath & sEndpointRaw
                    Dim asLines() As String = GetPublistContents(sFile)
                    If asLines IsNot Nothing Then
                        For Each s As String In asLines
                            lURL.Add(If(InStr(s, "//") > 0, s, HttpIP & s))
                        Next
                    End If
                Else
                    lURL.Add(HttpIP & ExpandedPayload(sEndpointRaw))
                End If
                For Each sURL As String In lURL
                    sLastURL = sURL
                    Dim sReply As String = SendText("", sURL)
                    If sReply.StartsWith("~") Then
                        hsCommon.hsWritelog(PLUGIN_NAME, "Error response " & sReply.Substring(1) & " when polling URL " & sURL)
                    Else
                        SendMQTTInternal(ReplyTopic(), sReply)
                    End If
                Next
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "HttpURL poll " & sIPRaw, ex)
        Finally
            iPollBusy = 0
        End Try
    End Sub

    Private Sub UdpReceive(ByVal ar As IAsyncResult)
        Dim o As UdpClient = ar.AsyncState
        Try
            Dim oFrom As New IPEndPoint(IPAddress.Any, 0)
            Dim ab() As Byte = o.EndReceive(ar, oFrom)
            RowReceive(Encoding.UTF8.GetString(ab).TrimEnd(vbCr, vbLf))
            o.BeginReceive(AddressOf UdpReceive, o)
        Catch ex As ObjectDisposedException
            ' closed by StopExistingProtocol
        Catch ex As Exception
            hsCommon.hsWritelog(PLUGIN_DEBUG, "HttpURL UDP " & sIPRaw & " " & ex.Message)
            If o Is oUdp Then o.BeginReceive(AddressOf UdpReceive, o)
        End Try
    End Sub

    Private Sub RowWsMessage(ByVal sData As String)
        RowReceive(sData)
        Dim sReply As String = ScriptReply(sData)
        If sReply <> "" Then wsSendText(sReply)
    End Sub

    ''' <summary>
    ''' What a UDP, WebSocket or TCP In row receives becomes a message of the row.
    ''' </summary>
    Private Sub RowReceive(ByVal sData As String)
        hsCommon.hsWritelog(PLUGIN_DEBUG, "HttpURL " & sIPRaw & " received " & sData)
        SendMQTTInternal(ReplyTopic(), sData)
    End Sub

    ''' <summary>
    ''' For WebSocket and TCP In rows the header slot names a response script, called with the
    ''' address and the received text; what it returns goes back on the same stream.
    ''' </summary>
    Private Function ScriptReply(ByVal sData As String) As String
        If sHeader = "" Then Return ""
        Dim o As Object = hs.RunScriptFunc(sHeader, "Main", {HttpIP, sData}, True, False)
        If o Is Nothing Then Return ""
        Return o.ToString
    End Function

    Private Function ReplyTopic() As String
        Dim s As String = sIPRaw
        Dim i As Integer = InStr(s, "//")
        If i > 0 Then s = s.Substring(i + 1)
        Return "URL/" & s.Replace(":", "-") & "." & {"GET", "POST", "UDP", "WS", "TCP", "PUT"}(Math.Max(0, Math.Min(iProtocol, 5)))
    End Function

    ''' <summary>
    ''' "host:port", with or without a scheme or path, as an address and port.
    ''' </summary>
    Private Function EndPointOf(ByVal sAddress As String) As IPEndPoint
        Dim i As Integer = InStr(sAddress, "//")
        If i > 0 Then sAddress = sAddress.Substring(i + 1)
        i = InStr(sAddress, "/")
        If i > 0 Then sAddress = sAddress.Substring(0, i - 1)
        Dim iPort As Integer = 0
        i = InStrRev(sAddress, ":")
        If i > 0 Then
            If IsNumeric(sAddress.Substring(i)) Then iPort = CInt(sAddress.Substring(i))
            sAddress = sAddress.Substring(0, i - 1)
        End If
        Dim oAddress As IPAddress = Nothing
        If Not IPAddress.TryParse(sAddress, oAddress) Then
            oAddress = Dns.GetHostAddresses(sAddress).First(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
        End If
        Return New IPEndPoint(oAddress, iPort)
    End Function

    ''' <summary>
    ''' Listens on sIP ("address:port"; an address this host does not hold, such as the WAN
    ''' address behind a router, listens on every interface). Each line a client sends becomes a
    ''' message; a client that sends an HTTP request (a webhook) has its body taken and gets an
    ''' HTTP answer. With a certificate file set, clients talk TLS.
    ''' </summary>
    Public Sub CreateTCPListener(ByVal sIP As String)
        Dim oEnd As IPEndPoint = EndPointOf(sIP)
        Dim o As TcpListener
        Try
            o = New TcpListener(oEnd.Address, oEnd.Port)
            o.Start()
        Catch ex As SocketException
            o = New TcpListener(IPAddress.Any, oEnd.Port)
            o.Start()
        End Try
        oListener = o
        Dim t As New Thread(Sub()
                                Do
                                    Dim c As TcpClient
                                    Try
                                        c = o.AcceptTcpClient()
                                    Catch
                                        Exit Do
                                    End Try
                                    Dim tc As New Thread(Sub() TcpClientLoop(c)) With {.IsBackground = True}
                                    tc.Start()
                                Loop
                            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub TcpClientLoop(ByVal c As TcpClient)
        Dim oStream As Stream = c.GetStream()
        Try
            If sUserPass <> "" AndAlso File.Exists(sUserPass) Then
                Dim oSsl As New Security.SslStream(oStream, False)
                oSsl.AuthenticateAsServer(New System.Security.Cryptography.X509Certificates.X509Certificate2(sUserPass))
                oStream = oSsl
            End If
            SyncLock lClients
                lClients.Add(oStream)
            End SyncLock
            Dim oReader As New StreamReader(oStream, Encoding.UTF8)
            Dim sLine As String = oReader.ReadLine()
            If sLine IsNot Nothing AndAlso System.Text.RegularExpressions.Regex.IsMatch(sLine, "^[A-Z]+ \S+ HTTP/1\.[01]$") Then
                Dim iLength As Integer = 0
                Dim sField As String = oReader.ReadLine()
                Do While sField IsNot Nothing AndAlso sField <> ""
                    If sField.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then iLength = CInt(sField.Substring(15).Trim)
                    sField = oReader.ReadLine()
                Loop
                Dim ac(Math.Max(iLength, 1) - 1) As Char
                Dim iRead As Integer = 0
                Do While iRead < iLength
                    Dim n As Integer = oReader.Read(ac, iRead, iLength - iRead)
                    If n <= 0 Then Exit Do
                    iRead += n
                Loop
                Dim sBody As String = New String(ac, 0, iRead)
                ' A GET webhook carries its data in the query string.
                If sBody = "" AndAlso InStr(sLine, "?") > 0 Then sBody = sLine.Split(" "c)(1).Substring(InStr(sLine.Split(" "c)(1), "?"))
                RowReceive(sBody)
                Dim ab() As Byte = Encoding.UTF8.GetBytes(ScriptReply(sBody))
                Dim abHead() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Content-Length: " & ab.Length.ToString & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                oStream.Write(abHead, 0, abHead.Length)
                oStream.Write(ab, 0, ab.Length)
            Else
                Do While sLine IsNot Nothing
                    If sLine <> "" Then
                        RowReceive(sLine)
                        Dim sReply As String = ScriptReply(sLine)
                        If sReply <> "" Then
                            Dim ab() As Byte = Encoding.UTF8.GetBytes(sReply & vbCrLf)
                            SyncLock oStream
                                oStream.Write(ab, 0, ab.Length)
                            End SyncLock
                        End If
                    End If
                    sLine = oReader.ReadLine()
                Loop
            End If
        Catch ex As Exception
            hsCommon.hsWritelog(PLUGIN_DEBUG, "HttpURL TCP " & sIPRaw & " " & ex.Message)
        Finally
            SyncLock lClients
                lClients.Remove(oStream)
            End SyncLock
            c.Close()
        End Try
    End Sub

    Private Sub SendToClients(ByVal sText As String)
        Dim ab() As Byte = Encoding.UTF8.GetBytes(sText)
        SyncLock lClients
            For Each oStream As Stream In lClients
                SyncLock oStream
                    oStream.Write(ab, 0, ab.Length)
                End SyncLock
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' The feature "URL/&lt;address&gt;:Control" that SetupHttpTopics makes for the row keeps
    ''' whether it runs in its MinDispValue.
    ''' </summary>
    Private Function ControlState() As Double
        Dim oMQTT As MqttReport = Nothing
        If MQTTReceiveDictionary.TryGetValue(ControlSource(), oMQTT) AndAlso oMQTT.Ref > 0 Then
            Return hs.GetPropertyByRef(oMQTT.Ref, EProperty.MinDispValue)
        End If
        Return 0
    End Function

    Private Sub SetControlState(ByVal dState As Double)
        Dim oMQTT As MqttReport = Nothing
        If MQTTReceiveDictionary.TryGetValue(ControlSource(), oMQTT) AndAlso oMQTT.Ref > 0 Then
            hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.MinDispValue, dState)
        End If
    End Sub

    Private Function ControlSource() As String
        Dim s As String = sIPRaw
        Dim i As Integer = InStr(s, "//")
        If i > 0 Then s = s.Substring(i + 1)
        Return "URL/" & s.Replace(":", "-") & ":Control"
    End Function

    ''' <summary>
    ''' Called once a day: an OAuth2 row takes a fresh token.
    ''' </summary>
    Public Sub Daily()
        If iAuth = AUTH_OAUTH2 AndAlso soAuthURL <> "" Then NewToken()
    End Sub

    ''' <summary>
    ''' Requests a new OAuth2 token: the JSON payload's fields are posted form-encoded to the
    ''' OAuth2 URL, and the answer's access_token is kept (JWT) until shortly before expires_in
    ''' runs out.
    ''' </summary>
    Public Sub NewToken()
        If soAuthURL = "" Then Exit Sub
        Try
            Dim sBody As String = soAuthPayload
            If sBody.TrimStart.StartsWith("{") Then
                Dim lFields As New List(Of String)
                For Each oProperty As Newtonsoft.Json.Linq.JProperty In Newtonsoft.Json.Linq.JObject.Parse(sBody).Properties
                    lFields.Add(Uri.EscapeDataString(oProperty.Name) & "=" & Uri.EscapeDataString(oProperty.Value.ToString))
                Next
                sBody = String.Join("&", lFields)
            End If
            Dim sURL As String = ExpandedPayload(soAuthURL)
            If InStr(sURL, "https:", CompareMethod.Text) > 0 Then
                ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
            End If
            Dim oRequest As HttpWebRequest = WebRequest.Create(sURL)
            oRequest.Method = "POST"
            oRequest.ContentType = "application/x-www-form-urlencoded"
            oRequest.Accept = "application/json"
            oRequest.UserAgent = PLUGIN_NAME
            oRequest.Timeout = 5000
            Dim ab() As Byte = Encoding.UTF8.GetBytes(sBody)
            oRequest.ContentLength = ab.Length
            Using oStream As Stream = oRequest.GetRequestStream()
                oStream.Write(ab, 0, ab.Length)
            End Using
            Dim sReply As String = ReadResponse(oRequest)
            If sReply.StartsWith("~") Then
                hsCommon.hsWritelog(PLUGIN_NAME, "oAuth2 token request to " & sURL & " refused: " & sReply.Substring(1))
                Exit Sub
            End If
            Dim oToken As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(sReply)
            sJWT = CStr(oToken("access_token"))
            If oToken("expires_in") IsNot Nothing Then
                dJWTExpires = Now.AddSeconds(CDbl(oToken("expires_in")) - 60)
            Else
                dJWTExpires = Date.MaxValue
            End If
            hsCommon.hsWritelog(PLUGIN_NAME, "oAuth2 token obtained for " & sIPRaw)
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "oAuth2 token " & sIPRaw, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The factor that turns an Emporia usage (kWh over the URL's "scale" interval) into watts;
    ''' "1" when the URL names no scale or an energy unit other than kWh.
    ''' </summary>
    Public Function EmporiaScale(ByVal sURL As String) As String
        If sURL Is Nothing Then Return "1"
        Dim oUnit As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(sURL, "[?&]energyUnit=([^&]*)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If oUnit.Success AndAlso oUnit.Groups(1).Value.ToUpper <> "KILOWATTHOURS" Then Return "1"
        Dim oScale As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(sURL, "[?&]scale=([^&]*)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not oScale.Success Then Return "1"
        Select Case oScale.Groups(1).Value.ToUpper
            Case "1S"
                Return "3600000"
            Case "1MIN"
                Return "60000"
            Case "15MIN"
                Return "4000"
            Case "1H"
                Return "1000"
            Case "1D"
                Return (1000 / 24).ToString(Globalization.CultureInfo.InvariantCulture)
            Case Else
                Return "1"
        End Select
    End Function

    Public Sub Shutdown()
        bActive = False
        StopExistingProtocol()
    End Sub

End Class
