' Stand-in for the Voice Monkey announcement API (api-v2.voicemonkey.io), which can't be reached here.
Imports System.Net
Imports System.Text

''' <summary>
''' Answers GET /announcement?device=..&amp;text=.. on 127.0.0.1 and records what it is asked to
''' say. With Authorization set (token_secret), a request whose Authorization header differs is
''' refused and not recorded.
''' </summary>
Public Class VoiceMonkeyApi
    Implements IDisposable

    Public Class Announcement
        Public Property Device As String
        Public Property Text As String
        Public Property Voice As String
        Public Property Language As String
        Public Property Query As String
    End Class

    Public Property Authorization As String = ""
    Private ReadOnly oListener As New HttpListener
    Private ReadOnly lAnnouncements As New List(Of Announcement)

    Public Sub New(iPort As Integer)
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

    Public Function Announcements() As List(Of Announcement)
        SyncLock lAnnouncements
            Return New List(Of Announcement)(lAnnouncements)
        End SyncLock
    End Function

    Private Sub Answer(oContext As HttpListenerContext)
        Dim oIn As HttpListenerRequest = oContext.Request
        Dim iStatus As Integer = 200
        Dim sReply As String
        If oIn.Url.AbsolutePath <> "/announcement" Then
            iStatus = 404
            sReply = "{""success"":false,""error"":""not found""}"
        ElseIf Authorization <> "" AndAlso oIn.Headers("Authorization") <> Authorization Then
            iStatus = 401
            sReply = "{""success"":false,""error"":""unauthorized""}"
        Else
            Dim oQuery As Specialized.NameValueCollection = oIn.QueryString
            Dim o As New Announcement With {.Device = oQuery("device"), .Text = oQuery("text"), .Voice = oQuery("voice"), .Language = oQuery("language"), .Query = oIn.Url.Query}
            SyncLock lAnnouncements
                lAnnouncements.Add(o)
            End SyncLock
            Console.WriteLine("announcement " & o.Device & ": " & o.Text)
            sReply = "{""success"":true}"
        End If
        Dim ab() As Byte = Encoding.UTF8.GetBytes(sReply)
        oContext.Response.StatusCode = iStatus
        oContext.Response.ContentType = "application/json"
        oContext.Response.ContentLength64 = ab.Length
        oContext.Response.OutputStream.Write(ab, 0, ab.Length)
        oContext.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oListener.Stop()
    End Sub

End Class
