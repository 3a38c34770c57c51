' Stand-in for the outside HTTP servers that the Cloud page's HTTP rows poll and send to, and for their OAuth2 token endpoint, which can't be had here.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' A plain HTTP server on 127.0.0.1. It keeps every request it is sent (Received), holds one JSON
''' document per path, answers a GET with what it holds for the path and merges what a POST or PUT
''' sends (JSON, or form fields) into it. With BasicUserPass set it asks for that Basic
''' authorization; with ClientId/ClientSecret set, POST /token grants Bearer tokens for that client
''' (form or JSON fields client_id, client_secret) and every other path asks for one of them.
''' </summary>
Public Class HttpEndpoint
    Implements IDisposable

    Public Class Request
        Public Property Method As String
        Public Property Path As String
        Public Property Query As String
        Public Property Headers As Specialized.NameValueCollection
        Public Property Body As String
    End Class

    Public ReadOnly Property Port As Integer
    Public Property BasicUserPass As String = ""
    Public Property ClientId As String = ""
    Public Property ClientSecret As String = ""
    Public Property TokenSeconds As Integer = 3600

    Private ReadOnly oListener As New HttpListener
    Private ReadOnly lReceived As New List(Of Request)
    Private ReadOnly dHeld As New Dictionary(Of String, JObject)
    Private ReadOnly lTokens As New List(Of String)

    Public Sub New(iPort As Integer)
        Port = iPort
        oListener.Prefixes.Add("http://127.0.0.1:" & iPort & "/")
        oListener.Start()
        Dim t As New Threading.Thread(Sub()
                                          While oListener.IsListening
                                              Try
                                                  Answer(oListener.GetContext())
                                              Catch ex As Exception
                                                  If Not oListener.IsListening Then Exit While
                                              End Try
                                          End While
                                      End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>The requests so far, oldest first.</summary>
    Public Function Received() As List(Of Request)
        SyncLock lReceived
            Return New List(Of Request)(lReceived)
        End SyncLock
    End Function

    ''' <summary>What the endpoint holds for a path (as a PUT to it would leave it).</summary>
    Public Sub Hold(sPath As String, sJson As String)
        SyncLock dHeld
            dHeld(sPath) = JObject.Parse(sJson)
        End SyncLock
    End Sub

    Public Function Held(sPath As String) As String
        SyncLock dHeld
            Return If(dHeld.ContainsKey(sPath), dHeld(sPath).ToString(Newtonsoft.Json.Formatting.None), "")
        End SyncLock
    End Function

    ''' <summary>Tokens granted so far.</summary>
    Public Function Tokens() As List(Of String)
        SyncLock lTokens
            Return New List(Of String)(lTokens)
        End SyncLock
    End Function

    Private Sub Answer(oContext As HttpListenerContext)
        Dim oIn As HttpListenerRequest = oContext.Request
        Dim sBody As String = ""
        If oIn.HasEntityBody Then
            Using oReader As New StreamReader(oIn.InputStream, Encoding.UTF8)
                sBody = oReader.ReadToEnd()
            End Using
        End If
        Dim oRequest As New Request With {.Method = oIn.HttpMethod, .Path = oIn.Url.AbsolutePath, .Query = oIn.Url.Query.TrimStart("?"c), .Headers = oIn.Headers, .Body = sBody}
        SyncLock lReceived
            lReceived.Add(oRequest)
        End SyncLock
        Console.WriteLine(oRequest.Method & " " & oIn.Url.PathAndQuery & " " & sBody)

        Dim iStatus As Integer = 200
        Dim sReply As String
        Dim sAuthorization As String = If(oIn.Headers("Authorization"), "")
        If oRequest.Method = "POST" AndAlso oRequest.Path = "/token" AndAlso ClientId <> "" Then
            Dim oFields As JObject = Fields(sBody)
            If CStr(oFields("client_id")) = ClientId AndAlso CStr(oFields("client_secret")) = ClientSecret Then
                Dim sToken As String = Guid.NewGuid.ToString("N")
                SyncLock lTokens
                    lTokens.Add(sToken)
                End SyncLock
                sReply = New JObject From {{"access_token", sToken}, {"token_type", "Bearer"}, {"expires_in", TokenSeconds}}.ToString(Newtonsoft.Json.Formatting.None)
            Else
                iStatus = 401
                sReply = "{""error"":""invalid_client""}"
            End If
        ElseIf BasicUserPass <> "" AndAlso sAuthorization <> "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(BasicUserPass)) Then
            iStatus = 401
            sReply = "{""error"":""unauthorized""}"
        ElseIf ClientId <> "" AndAlso Not (sAuthorization.StartsWith("Bearer ") AndAlso Tokens.Contains(sAuthorization.Substring(7))) Then
            iStatus = 401
            sReply = "{""error"":""invalid_token""}"
        Else
            SyncLock dHeld
                If oRequest.Method = "POST" OrElse oRequest.Method = "PUT" Then
                    If Not dHeld.ContainsKey(oRequest.Path) Then dHeld(oRequest.Path) = New JObject
                    dHeld(oRequest.Path).Merge(Fields(sBody))
                End If
                If dHeld.ContainsKey(oRequest.Path) Then
                    sReply = dHeld(oRequest.Path).ToString(Newtonsoft.Json.Formatting.None)
                Else
                    iStatus = 404
                    sReply = "{""error"":""not found""}"
                End If
            End SyncLock
        End If

        Dim ab() As Byte = Encoding.UTF8.GetBytes(sReply)
        oContext.Response.StatusCode = iStatus
        oContext.Response.ContentType = "application/json"
        oContext.Response.ContentLength64 = ab.Length
        oContext.Response.OutputStream.Write(ab, 0, ab.Length)
        oContext.Response.Close()
    End Sub

    ''' <summary>A JSON object body as it is; form fields "a=1&amp;b=x" as {"a":"1","b":"x"}.</summary>
    Private Shared Function Fields(sBody As String) As JObject
        If sBody.TrimStart.StartsWith("{") Then Return JObject.Parse(sBody)
        Dim o As New JObject
        For Each sPair As String In sBody.Split("&"c)
            If sPair = "" Then Continue For
            Dim i As Integer = sPair.IndexOf("="c)
            If i < 0 Then
                o(Uri.UnescapeDataString(sPair)) = ""
            Else
                o(Uri.UnescapeDataString(sPair.Substring(0, i))) = Uri.UnescapeDataString(sPair.Substring(i + 1).Replace("+", " "))
            End If
        Next
        Return o
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        oListener.Stop()
    End Sub

End Class
