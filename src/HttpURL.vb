Option Strict Off
Option Explicit On

''' <summary>
''' One HTTP/UDP/WebSocket/TCP endpoint of the Cloud page's HTTP table, and the WebSocket client
''' used by Abode and Orbit. The settings are kept here; the connection work belongs to the
''' endpoint job and throws NotImplementedException until then.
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
    ''' The last URL sent to.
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
    ''' Missing entries are left empty.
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
    End Sub

    ''' <summary>
    ''' Sends sPayload to sURL (the endpoint's own address when empty) with method iType and
    ''' returns the response; a response starting with "~" is an error.
    ''' </summary>
    Public Function SendText(ByVal sPayload As String, Optional ByVal sURL As String = "", Optional ByVal iType As Integer = -1, Optional ByVal bReturnResult As Boolean = True) As String
        Throw New NotImplementedException("HttpURL.SendText")
    End Function

    Public Sub CreateWebSocket(ByVal sHost As String, ByVal asProtocols() As String, ByVal oCallback As wsCallback, ByVal oCallbackOpen As wsCallbackOpen, ByVal oCallbackClose As wsCallbackClose, ByVal oCallbackError As wsCallbackError)
        Throw New NotImplementedException("HttpURL.CreateWebSocket")
    End Sub

    Public Sub wsSendText(ByVal sText As String)
        Throw New NotImplementedException("HttpURL.wsSendText")
    End Sub

    Public Sub StopWebSocket()
        Throw New NotImplementedException("HttpURL.StopWebSocket")
    End Sub

    Public Sub StartPolling()
        Throw New NotImplementedException("HttpURL.StartPolling")
    End Sub

    Public Sub StopPolling()
        Throw New NotImplementedException("HttpURL.StopPolling")
    End Sub

    Public Sub StopExistingProtocol()
        Throw New NotImplementedException("HttpURL.StopExistingProtocol")
    End Sub

    Public Sub CreateTCPListener(ByVal sIP As String)
        Throw New NotImplementedException("HttpURL.CreateTCPListener")
    End Sub

    ''' <summary>
    ''' Called once a day.
    ''' </summary>
    Public Sub Daily()
        Throw New NotImplementedException("HttpURL.Daily")
    End Sub

    ''' <summary>
    ''' Requests a new OAuth2 token.
    ''' </summary>
    Public Sub NewToken()
        Throw New NotImplementedException("HttpURL.NewToken")
    End Sub

    ''' <summary>
    ''' The usage scale that an Emporia usage URL asks for.
    ''' </summary>
    Public Function EmporiaScale(ByVal sURL As String) As String
        Throw New NotImplementedException("HttpURL.EmporiaScale")
    End Function

    Public Sub Shutdown()
        Throw New NotImplementedException("HttpURL.Shutdown")
    End Sub

End Class
