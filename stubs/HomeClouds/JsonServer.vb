' Stand-in plumbing for the cloud accounts of the Cloud page (YoLink, Hydrawise, Nexia), whose servers can't be reached here: a plain HTTP server on 127.0.0.1.
Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Answers each request on 127.0.0.1:Port through Answer and keeps every request it was sent
''' (Received). The account's state is kept by the inheriting class under Lock.
''' </summary>
Public MustInherit Class JsonServer
    Implements IDisposable

    Public Class Request
        Public Property Method As String
        Public Property Path As String
        Public Property Query As Specialized.NameValueCollection
        Public Property Headers As Specialized.NameValueCollection
        Public Property Body As String
    End Class

    Public ReadOnly Property Port As Integer
    ''' <summary>The address the links of the answers start with.</summary>
    Public ReadOnly Property BaseURL As String
    Protected ReadOnly Lock As New Object
    Private ReadOnly oListener As New HttpListener
    Private ReadOnly lReceived As New List(Of Request)

    Protected Sub New(iPort As Integer)
        Port = iPort
        BaseURL = "http://127.0.0.1:" & iPort
        oListener.Prefixes.Add(BaseURL & "/")
        oListener.Start()
        Dim t As New Threading.Thread(Sub()
                                          While oListener.IsListening
                                              Try
                                                  Serve(oListener.GetContext())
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

    ''' <summary>
    ''' The body of the answer; iStatus starts at 200, a redirect sets sLocation.
    ''' </summary>
    Protected MustOverride Function Answer(oRequest As Request, ByRef iStatus As Integer, ByRef sLocation As String) As String

    Private Sub Serve(oContext As HttpListenerContext)
        Dim oIn As HttpListenerRequest = oContext.Request
        Dim sBody As String = ""
        If oIn.HasEntityBody Then
            Using oReader As New StreamReader(oIn.InputStream, Encoding.UTF8)
                sBody = oReader.ReadToEnd()
            End Using
        End If
        Dim oRequest As New Request With {.Method = oIn.HttpMethod, .Path = oIn.Url.AbsolutePath, .Query = oIn.QueryString, .Headers = oIn.Headers, .Body = sBody}
        SyncLock lReceived
            lReceived.Add(oRequest)
        End SyncLock
        Console.WriteLine(oRequest.Method & " " & oIn.Url.PathAndQuery & " " & sBody)
        Dim iStatus As Integer = 200
        Dim sLocation As String = ""
        Dim sReply As String
        Try
            SyncLock Lock
                sReply = Answer(oRequest, iStatus, sLocation)
            End SyncLock
        Catch ex As Exception
            ' Any exception from Answer, such as a body that is not valid JSON, becomes status 400
            ' with {"error": message} for every cloud alike, not each service's own error reply.
            iStatus = 400
            sReply = New Newtonsoft.Json.Linq.JObject From {{"error", ex.Message}}.ToString(Newtonsoft.Json.Formatting.None)
        End Try
        Dim ab() As Byte = Encoding.UTF8.GetBytes(sReply)
        oContext.Response.StatusCode = iStatus
        If sLocation <> "" Then oContext.Response.RedirectLocation = sLocation
        oContext.Response.ContentType = "application/json"
        oContext.Response.ContentLength64 = ab.Length
        oContext.Response.OutputStream.Write(ab, 0, ab.Length)
        oContext.Response.Close()
    End Sub

    ''' <summary>Form fields "a=1&amp;b=x" by name.</summary>
    Protected Shared Function Form(sBody As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each sPair As String In sBody.Split("&"c)
            If sPair = "" Then Continue For
            Dim i As Integer = sPair.IndexOf("="c)
            Dim sName As String = Uri.UnescapeDataString(If(i < 0, sPair, sPair.Substring(0, i)))
            d(sName) = If(i < 0, "", Uri.UnescapeDataString(sPair.Substring(i + 1).Replace("+", " ")))
        Next
        Return d
    End Function

    Protected Shared Function Field(d As Dictionary(Of String, String), sName As String) As String
        Return If(d.ContainsKey(sName), d(sName), "")
    End Function

    Protected Shared Function UnixSeconds() As Long
        Return DateTimeOffset.UtcNow.ToUnixTimeSeconds
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        oListener.Stop()
    End Sub

End Class
