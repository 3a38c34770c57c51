' Stand-in helper: the little HTTP/1.0 server that the relay board and the WLED light answer with.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Answers each request on address:port with the handler's reply (method, path with query, body) and
''' closes the connection.
''' </summary>
Public Class SmallHttp
    Implements IDisposable

    Private ReadOnly oListener As TcpListener
    Private ReadOnly fHandler As Func(Of String, String, String, String)

    Public Sub New(sAddress As String, iPort As Integer, handler As Func(Of String, String, String, String))
        fHandler = handler
        oListener = New TcpListener(IPAddress.Parse(sAddress), iPort)
        oListener.Start()
        Dim oThread As New Thread(AddressOf Accept) With {.IsBackground = True}
        oThread.Start()
    End Sub

    Private Sub Accept()
        Try
            Do
                Dim oClient As TcpClient = oListener.AcceptTcpClient()
                ThreadPool.QueueUserWorkItem(Sub() Answer(oClient))
            Loop
        Catch
        End Try
    End Sub

    Private Sub Answer(oClient As TcpClient)
        Try
            Using oClient
                Dim oStream = oClient.GetStream()
                Dim aHead As New List(Of Byte)
                Do
                    Dim b As Integer = oStream.ReadByte()
                    If b < 0 Then Exit Sub
                    aHead.Add(CByte(b))
                Loop Until aHead.Count >= 4 AndAlso Encoding.ASCII.GetString(aHead.ToArray, aHead.Count - 4, 4) = vbCrLf & vbCrLf
                Dim asLines() As String = Encoding.ASCII.GetString(aHead.ToArray).Split({vbCrLf}, StringSplitOptions.None)
                Dim asRequest() As String = asLines(0).Split(" "c)
                Dim iLength As Integer = 0
                For Each sLine As String In asLines
                    ' Only Content-Length sizes the body, so a chunked request body is never read
                    ' and the handler gets an empty string.
                    If sLine.ToLower.StartsWith("content-length:") Then iLength = CInt(sLine.Substring(15).Trim)
                Next
                Dim aBody(iLength - 1) As Byte
                Dim iRead As Integer = 0
                While iRead < iLength
                    Dim n As Integer = oStream.Read(aBody, iRead, iLength - iRead)
                    If n <= 0 Then Exit While
                    iRead += n
                End While
                Dim sReply As String = fHandler(asRequest(0), asRequest(1), Encoding.UTF8.GetString(aBody, 0, iRead))
                Dim sStatus As String = If(sReply Is Nothing, "404 Not Found", "200 OK")
                Dim aReply() As Byte = Encoding.UTF8.GetBytes(If(sReply, ""))
                ' Replies are always HTTP/1.0 and the connection closes after each one, whatever
                ' version or keep-alive the client asked for.
                Dim aHeader() As Byte = Encoding.ASCII.GetBytes("HTTP/1.0 " & sStatus & vbCrLf & "Content-Length: " & aReply.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                oStream.Write(aHeader, 0, aHeader.Length)
                oStream.Write(aReply, 0, aReply.Length)
            End Using
        Catch
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oListener.Stop()
    End Sub

End Class
