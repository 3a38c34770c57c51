' Stand-in for the web side of the cloud accounts of the Cloud page (Switchbot, Orbit B-hyve, Abode, Sense, TankUtility, NuHeat, Solcast), which can't be had here: a plain HTTP/1.1 server and a WebSocket server on 127.0.0.1.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports WebSocketSharp
Imports WebSocketSharp.Server

''' <summary>One request as the server read it.</summary>
Public Class CloudRequest
    Public Property Method As String
    Public Property Path As String
    Public Property Query As New NameValueCollection
    Public Property Headers As New NameValueCollection(StringComparer.OrdinalIgnoreCase)
    Public Property Body As String = ""

    ''' <summary>The body's form fields (application/x-www-form-urlencoded).</summary>
    Public Function Form() As NameValueCollection
        Dim o As New NameValueCollection
        For Each s As String In Body.Split("&"c)
            Dim i As Integer = s.IndexOf("="c)
            If i > 0 Then o(Uri.UnescapeDataString(s.Substring(0, i).Replace("+", " "))) = Uri.UnescapeDataString(s.Substring(i + 1).Replace("+", " "))
        Next
        Return o
    End Function

    ''' <summary>The body as JSON, or Nothing when it is none.</summary>
    Public Function Json() As JToken
        Try
            Return JToken.Parse(Body)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class

''' <summary>An answer: status, JSON (or other) body and any extra header lines.</summary>
Public Class CloudReply
    Public Property Status As Integer = 200
    Public Property Body As String = ""
    Public Property ContentType As String = "application/json"
    Public Property Headers As New List(Of String)

    Public Sub New()
    End Sub

    Public Sub New(iStatus As Integer, sBody As String)
        Status = iStatus
        Body = sBody
    End Sub

    Public Sub New(oJson As JToken)
        Body = oJson.ToString(Newtonsoft.Json.Formatting.None)
    End Sub
End Class

''' <summary>
''' One cloud account: answers HTTP requests on Port (Answer) and, when a WebSocket port is given,
''' holds WebSocket clients on the paths the account adds (SocketOpened, SocketMessage, Broadcast).
''' Every request and socket message is kept in Received ("METHOD path body" / "WS path text").
''' </summary>
Public MustInherit Class CloudAccount
    Implements IDisposable

    Private Shared ReadOnly dAccounts As New Dictionary(Of Integer, CloudAccount)
    Private ReadOnly oListener As TcpListener
    Private oWs As WebSocketServer
    Private ReadOnly lReceived As New List(Of String)
    Private bStopped As Boolean
    Public ReadOnly Property Port As Integer
    Public ReadOnly Property WsPort As Integer
    ''' <summary>Whether what comes and goes is also written to the console (the command line sets it).</summary>
    Public Shared Property Echo As Boolean

    ''' <summary>One WebSocket client; what it does goes to the account of its port.</summary>
    Public Class Channel
        Inherits WebSocketBehavior

        Private Function Account() As CloudAccount
            Dim o As CloudAccount = Nothing
            SyncLock dAccounts
                dAccounts.TryGetValue(-Context.ServerEndPoint.Port, o)
            End SyncLock
            Return o
        End Function

        Protected Overrides Sub OnOpen()
            Dim o As CloudAccount = Account()
            If o IsNot Nothing Then o.Opened(Me)
        End Sub

        Protected Overrides Sub OnMessage(e As MessageEventArgs)
            Dim o As CloudAccount = Account()
            If o IsNot Nothing Then o.Message(Me, e.Data)
        End Sub

        ''' <summary>The path the client asked for, without the query.</summary>
        Public ReadOnly Property Path As String
            Get
                Return Context.RequestUri.AbsolutePath
            End Get
        End Property

        Public ReadOnly Property QueryString As NameValueCollection
            Get
                Return Context.QueryString
            End Get
        End Property

        Public ReadOnly Property RequestHeaders As NameValueCollection
            Get
                Return Context.Headers
            End Get
        End Property

        ''' <summary>The value of a cookie the client sent, without quotes, or "".</summary>
        Public Function Cookie(sName As String) As String
            Dim o As WebSocketSharp.Net.Cookie = Context.CookieCollection(sName)
            If o Is Nothing Then Return ""
            Return o.Value.Trim(""""c)
        End Function

        Public Sub SendText(sText As String)
            Send(sText)
        End Sub

        Public Sub CloseSocket()
            Sessions.CloseSession(ID)
        End Sub
    End Class

    Protected Sub New(iPort As Integer, Optional iWsPort As Integer = 0)
        Port = iPort
        WsPort = iWsPort
        oListener = New TcpListener(IPAddress.Loopback, iPort)
        oListener.Start()
        Dim t As New Threading.Thread(AddressOf Accept) With {.IsBackground = True}
        t.Start()
        If iWsPort > 0 Then
            SyncLock dAccounts
                dAccounts(-iWsPort) = Me
            End SyncLock
            oWs = New WebSocketServer(IPAddress.Loopback, iWsPort)
        End If
    End Sub

    ''' <summary>The base URL of the HTTP side, e.g. "http://127.0.0.1:8080".</summary>
    Public ReadOnly Property Url As String
        Get
            Return "http://127.0.0.1:" & Port
        End Get
    End Property

    ''' <summary>The base URL of the WebSocket side, e.g. "ws://127.0.0.1:8081".</summary>
    Public ReadOnly Property WsUrl As String
        Get
            Return "ws://127.0.0.1:" & WsPort
        End Get
    End Property

    ''' <summary>Requests and socket messages so far, oldest first.</summary>
    Public Function Received() As List(Of String)
        SyncLock lReceived
            Return New List(Of String)(lReceived)
        End SyncLock
    End Function

    Protected Sub Keep(sLine As String)
        SyncLock lReceived
            lReceived.Add(sLine)
        End SyncLock
        If Echo Then Console.WriteLine(Me.GetType.Name & " " & sLine)
    End Sub

    ''' <summary>Adds a WebSocket path; the server starts with the first one.</summary>
    Protected Sub AddSocketPath(sPath As String)
        oWs.AddWebSocketService(Of Channel)(sPath)
        If Not oWs.IsListening Then oWs.Start()
    End Sub

    ''' <summary>Sends text to every client of a path.</summary>
    Protected Sub Broadcast(sPath As String, sText As String)
        Dim o As WebSocketServiceHost = Nothing
        If oWs IsNot Nothing AndAlso oWs.WebSocketServices.TryGetServiceHost(sPath, o) Then
            Keep("WS> " & sPath & " " & sText)
            o.Sessions.Broadcast(sText)
        End If
    End Sub

    ''' <summary>How many clients a path holds.</summary>
    Public Function Clients(sPath As String) As Integer
        Dim o As WebSocketServiceHost = Nothing
        If oWs IsNot Nothing AndAlso oWs.WebSocketServices.TryGetServiceHost(sPath, o) Then Return o.Sessions.Count
        Return 0
    End Function

    Private Sub Opened(oChannel As Channel)
        Keep("WS open " & oChannel.Path)
        SocketOpened(oChannel)
    End Sub

    Private Sub Message(oChannel As Channel, sText As String)
        Keep("WS " & oChannel.Path & " " & sText)
        SocketMessage(oChannel, sText)
    End Sub

    Protected MustOverride Function Answer(oRequest As CloudRequest) As CloudReply

    ''' <summary>Whether answers go out gzip-compressed to a client that accepts gzip.</summary>
    Protected Overridable ReadOnly Property Compresses As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overridable Sub SocketOpened(oChannel As Channel)
    End Sub

    Protected Overridable Sub SocketMessage(oChannel As Channel, sText As String)
    End Sub

    Private Sub Accept()
        While Not bStopped
            Try
                Dim c As TcpClient = oListener.AcceptTcpClient()
                Dim t As New Threading.Thread(Sub() Serve(c)) With {.IsBackground = True}
                t.Start()
            Catch ex As Exception
                If bStopped Then Exit While
            End Try
        End While
    End Sub

    ''' <summary>Reads one request (Content-Length or chunked body), answers it and closes.</summary>
    Private Sub Serve(c As TcpClient)
        Try
            Using c
                Dim s As Stream = c.GetStream()
                Dim sLine As String = ReadLine(s)
                If String.IsNullOrEmpty(sLine) Then Exit Sub
                Dim asFirst As String() = sLine.Split(" "c)
                Dim o As New CloudRequest With {.Method = asFirst(0)}
                Dim sTarget As String = asFirst(1)
                Dim iQuery As Integer = sTarget.IndexOf("?"c)
                o.Path = If(iQuery >= 0, sTarget.Substring(0, iQuery), sTarget)
                If iQuery >= 0 Then
                    For Each sPair As String In sTarget.Substring(iQuery + 1).Split("&"c)
                        Dim i As Integer = sPair.IndexOf("="c)
                        If i > 0 Then o.Query(Uri.UnescapeDataString(sPair.Substring(0, i))) = Uri.UnescapeDataString(sPair.Substring(i + 1))
                    Next
                End If
                sLine = ReadLine(s)
                While Not String.IsNullOrEmpty(sLine)
                    Dim i As Integer = sLine.IndexOf(":"c)
                    If i > 0 Then o.Headers.Add(sLine.Substring(0, i).Trim, sLine.Substring(i + 1).Trim)
                    sLine = ReadLine(s)
                End While
                If (o.Headers("Expect") & "").ToLower.Contains("100-continue") Then
                    Dim b As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                    s.Write(b, 0, b.Length)
                End If
                Dim oBody As New MemoryStream
                If (o.Headers("Transfer-Encoding") & "").ToLower.Contains("chunked") Then
                    Do
                        Dim iSize As Integer = Convert.ToInt32(ReadLine(s).Split(";"c)(0).Trim, 16)
                        If iSize = 0 Then
                            ReadLine(s)
                            Exit Do
                        End If
                        CopyBytes(s, oBody, iSize)
                        ReadLine(s)
                    Loop
                ElseIf o.Headers("Content-Length") IsNot Nothing Then
                    CopyBytes(s, oBody, CInt(o.Headers("Content-Length")))
                End If
                o.Body = Encoding.UTF8.GetString(oBody.ToArray)
                Keep(o.Method & " " & sTarget & If(o.Body <> "", " " & o.Body, ""))

                Dim oReply As CloudReply
                Try
                    oReply = Answer(o)
                Catch ex As Exception
                    oReply = New CloudReply(500, "{""message"":""" & ex.Message.Replace("""", "'") & """}")
                End Try
                If oReply Is Nothing Then oReply = New CloudReply(404, "{""message"":""Not Found""}")
                Dim abBody As Byte() = Encoding.UTF8.GetBytes(oReply.Body)
                If Compresses AndAlso (o.Headers("Accept-Encoding") & "").Contains("gzip") Then
                    Using oZipped As New MemoryStream
                        Using oZip As New Compression.GZipStream(oZipped, Compression.CompressionMode.Compress)
                            oZip.Write(abBody, 0, abBody.Length)
                        End Using
                        abBody = oZipped.ToArray
                    End Using
                    oReply.Headers.Add("Content-Encoding: gzip")
                End If
                Dim sb As New StringBuilder
                ' Every status below 300 goes out with the reason phrase OK and every other status
                ' with Error, so a 404 reads "404 Error" here; a common HTTP/1.1 server sends the
                ' standard phrase for the code, such as Not Found.
                sb.Append("HTTP/1.1 " & oReply.Status & " " & If(oReply.Status < 300, "OK", "Error") & vbCrLf)
                sb.Append("Content-Type: " & oReply.ContentType & vbCrLf)
                sb.Append("Content-Length: " & abBody.Length & vbCrLf)
                For Each sHeader As String In oReply.Headers
                    sb.Append(sHeader & vbCrLf)
                Next
                ' Each connection carries only one request and is closed after the answer, whereas
                ' HTTP/1.1 servers by default keep a connection open for further requests.
                sb.Append("Connection: close" & vbCrLf & vbCrLf)
                Dim abHead As Byte() = Encoding.ASCII.GetBytes(sb.ToString)
                s.Write(abHead, 0, abHead.Length)
                s.Write(abBody, 0, abBody.Length)
                s.Flush()
            End Using
        Catch ex As Exception
            Console.WriteLine(Me.GetType.Name & " request failed: " & ex.Message)
        End Try
    End Sub

    Private Shared Function ReadLine(s As Stream) As String
        Dim o As New MemoryStream
        Do
            Dim i As Integer = s.ReadByte()
            If i < 0 Then
                If o.Length = 0 Then Return Nothing
                Exit Do
            End If
            If i = 10 Then Exit Do
            If i <> 13 Then o.WriteByte(CByte(i))
        Loop
        Return Encoding.UTF8.GetString(o.ToArray)
    End Function

    Private Shared Sub CopyBytes(s As Stream, oTo As Stream, iCount As Integer)
        Dim ab(8191) As Byte
        While iCount > 0
            Dim n As Integer = s.Read(ab, 0, Math.Min(ab.Length, iCount))
            If n <= 0 Then Exit While
            oTo.Write(ab, 0, n)
            iCount -= n
        End While
    End Sub

    ''' <summary>A new random id, as the clouds hand out for tokens and sessions.</summary>
    Protected Shared Function NewId() As String
        Return Guid.NewGuid.ToString("N")
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        bStopped = True
        oListener.Stop()
        If oWs IsNot Nothing Then
            oWs.Stop()
            SyncLock dAccounts
                dAccounts.Remove(-WsPort)
            End SyncLock
        End If
    End Sub

End Class
