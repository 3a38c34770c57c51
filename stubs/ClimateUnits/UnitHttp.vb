' Stand-in helper: the little HTTP/1.0 server that the Daikin unit and the Venstar thermostat answer with.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>One request as the units see it: method, path, query, headers (lower-case names) and body.</summary>
Public Class UnitRequest
    Public Method As String
    Public Path As String
    Public Query As New Dictionary(Of String, String)
    Public Headers As New Dictionary(Of String, String)
    Public Body As String
End Class

''' <summary>
''' Answers each request on address:port with the handler's reply (status line text and body) and closes
''' the connection.
''' </summary>
Public Class UnitHttp
    Implements IDisposable

    Private ReadOnly oListener As TcpListener
    Private ReadOnly fHandler As Func(Of UnitRequest, KeyValuePair(Of String, String))

    Public Sub New(sAddress As String, iPort As Integer, handler As Func(Of UnitRequest, KeyValuePair(Of String, String)))
        fHandler = handler
        oListener = New TcpListener(IPAddress.Parse(sAddress), iPort)
        oListener.Start()
        Dim oThread As New Thread(AddressOf Accept) With {.IsBackground = True}
        oThread.Start()
    End Sub

    ''' <summary>"a=1&amp;b=2" as names and URL-decoded values.</summary>
    Public Shared Function ParseForm(sText As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each sPair As String In sText.Split("&"c)
            If sPair = "" Then Continue For
            Dim i As Integer = sPair.IndexOf("="c)
            ' A plus in a name stays a plus here, although form decoding turns it into a space in
            ' names just as in values.
            If i < 0 Then d(Uri.UnescapeDataString(sPair)) = "" Else d(Uri.UnescapeDataString(sPair.Substring(0, i))) = Uri.UnescapeDataString(sPair.Substring(i + 1).Replace("+", " "))
        Next
        Return d
    End Function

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
                Dim oRequest As New UnitRequest With {.Method = asRequest(0).ToUpper}
                Dim iQuery As Integer = asRequest(1).IndexOf("?"c)
                oRequest.Path = If(iQuery < 0, asRequest(1), asRequest(1).Substring(0, iQuery))
                If iQuery >= 0 Then oRequest.Query = ParseForm(asRequest(1).Substring(iQuery + 1))
                For Each sLine As String In asLines.Skip(1)
                    Dim i As Integer = sLine.IndexOf(":"c)
                    If i > 0 Then oRequest.Headers(sLine.Substring(0, i).Trim.ToLower) = sLine.Substring(i + 1).Trim
                Next
                Dim iLength As Integer = 0
                ' Without Content-Length the body is taken as empty, so a chunked request body is
                ' not read here.
                If oRequest.Headers.ContainsKey("content-length") Then iLength = CInt(oRequest.Headers("content-length"))
                Dim aBody(iLength - 1) As Byte
                Dim iRead As Integer = 0
                While iRead < iLength
                    Dim n As Integer = oStream.Read(aBody, iRead, iLength - iRead)
                    If n <= 0 Then Exit While
                    iRead += n
                End While
                oRequest.Body = Encoding.UTF8.GetString(aBody, 0, iRead)
                Dim oReply As KeyValuePair(Of String, String) = fHandler(oRequest)
                Dim aReply() As Byte = Encoding.UTF8.GetBytes(If(oReply.Value, ""))
                Dim aHeader() As Byte = Encoding.ASCII.GetBytes("HTTP/1.0 " & oReply.Key & vbCrLf & "Content-Length: " & aReply.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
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
