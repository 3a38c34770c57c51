Imports System.Text
Imports System.Net
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Class RestConnector

    ''' <summary>
    ''' Path of the PFX file written by CreateCert. It is shared so that the listener thread started
    ''' there can load the same certificate in ServiceMain.
    ''' </summary>
    Private Shared tempCert As String

    ''' <summary>
    ''' Performs a GET and returns the whole response body as text. On any failure the error is
    ''' logged and the empty string is returned, so no exception reaches the caller. sHeader holds
    ''' at most one header, in "Name: value" form.
    ''' </summary>
    Public Function SubmitGet(ByVal sURL As String, Optional ByVal sHeader As String = "") As String

        Dim response As HttpWebResponse = Nothing
        Dim rs As String = ""
        Try

            hsCommon.hsWritelog("branelorMQTT Debug", "SubmitGet URL " & sURL)
            ' The match is case-insensitive anywhere in the URL. The settings below are
            ' process-wide ServicePointManager state, so they stay in force for every later
            ' request in the process, including plain HTTP requests and those made by SubmitPost.
            If InStr(sURL, "https:", CompareMethod.Text) > 0 Then
                ' The callback accepts a server certificate only when the platform reported no
                ' policy errors.
                System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(
                    Function(ByVal se As Object, ByVal cert As X509Certificate, chain As X509Chain, sslerror As SslPolicyErrors) sslerror = SslPolicyErrors.None)
                System.Net.ServicePointManager.Expect100Continue = False
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or
                                                          System.Net.SecurityProtocolType.Tls11 Or
                                                          System.Net.SecurityProtocolType.Tls12
            End If

            Dim Request As System.Net.HttpWebRequest = WebRequest.Create(sURL)
            ' The new collection replaces the request's headers as a whole rather than adding to
            ' them.
            If sHeader <> "" Then
                Dim hc As New System.Net.WebHeaderCollection
                hc.Add(sHeader)
                Request.Headers = hc
            End If

            response = Request.GetResponse()
            Using sr As New StreamReader(response.GetResponseStream())
                rs = sr.ReadToEnd
            End Using

            hsCommon.hsWritelog("branelorMQTT Debug", "SubmitGet Return " & rs)
        Catch ex As Exception
            ' A WebException for an HTTP error status carries its own response. Closing it frees
            ' the underlying connection, which the Finally block cannot do because response is
            ' still Nothing at that point.
            If TypeOf ex Is WebException AndAlso DirectCast(ex, WebException).Response IsNot Nothing Then DirectCast(ex, WebException).Response.Close()
            hsCommon.hsWritelogEx("branelorMQTT Debug", "SubmitGet Error " & sURL, ex)
        Finally
            If Not response Is Nothing Then
                response.Close()
                response.Dispose()
            End If
        End Try

        Return rs

    End Function
    ''' <summary>
    ''' Sends data as a UTF-8 POST body and returns the response body, or the empty string if
    ''' getting or reading the response fails. Each oHeader entry is a "Name: value" string.
    ''' </summary>
    Public Function SubmitPost(ByVal sURL As String, data As String, Optional ByVal oHeader As List(Of String) = Nothing) As String

        Dim response As HttpWebResponse = Nothing
        Dim reStream As IO.Stream = Nothing
        Dim rs As String = ""

        hsCommon.hsWritelog("branelorMQTT Debug", "SubPost URL: " & sURL & " Data: " & data)

        If InStr(sURL, "https:", CompareMethod.Text) > 0 Then
            System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(
                Function(ByVal se As Object, ByVal cert As X509Certificate, chain As X509Chain, sslerror As SslPolicyErrors) sslerror = SslPolicyErrors.None)
            System.Net.ServicePointManager.Expect100Continue = False
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or
                                                      System.Net.SecurityProtocolType.Tls11 Or
                                                      System.Net.SecurityProtocolType.Tls12
        End If

        Dim uri As New Uri(sURL)
        Dim loginRequest As HttpWebRequest = CType(WebRequest.Create(uri), HttpWebRequest)
        With loginRequest
            .Method = "POST"
        End With

        ' Content-Type and Accept are pulled out of oHeader because WebHeaderCollection rejects
        ' them as restricted headers. They have to go through the ContentType and Accept
        ' properties instead.
        Dim [cType] As String = ""
        Dim cAccept As String = ""
        If Not oHeader Is Nothing Then
            Dim hCollection As New WebHeaderCollection
            For Each sHeader As String In oHeader
                ' Matching is case-sensitive. Only the text between the first and second colon is
                ' kept, so "Content-Type: text/plain" yields "text/plain", but a value that
                ' contains a colon is cut at it.
                If sHeader.StartsWith("Content-Type:") Then
                    Dim d() As String = sHeader.Split(":"c)
                    [cType] = d(1).Trim
                Else
                    If sHeader.StartsWith("Accept:") Then
                        Dim d() As String = sHeader.Split(":"c)
                        cAccept = d(1).Trim
                    Else
                        hCollection.Add(sHeader)
                    End If
                End If
            Next
            loginRequest.Headers = hCollection
        End If

        ' With no Content-Type entry the body is sent as JSON.
        If [cType] = "" Then
            loginRequest.ContentType = "application/json"
        Else
            loginRequest.ContentType = [cType]
        End If

        If cAccept <> "" Then
            loginRequest.Accept = cAccept
        End If

        ' ContentLength must be the byte count, not the character count: "é" is one character but
        ' two UTF-8 bytes.
        Dim byteData As Byte() = UTF8Encoding.UTF8.GetBytes(data)
        loginRequest.ContentLength = byteData.Length
        ' This block has no Catch, so a failure to open or write the request stream propagates to
        ' the caller instead of producing the empty string.
        Try
            reStream = loginRequest.GetRequestStream
            reStream.Write(byteData, 0, byteData.Length)
        Finally
            If Not reStream Is Nothing Then
                reStream.Close()
            End If
        End Try

        Try
            response = DirectCast(loginRequest.GetResponse(), HttpWebResponse)

            Using sReader As New IO.StreamReader(response.GetResponseStream)
                rs = sReader.ReadToEnd
            End Using
            hsCommon.hsWritelog("branelorMQTT Debug", "SubPost Return: " & rs)

        Catch ex As Exception
            If TypeOf ex Is WebException AndAlso DirectCast(ex, WebException).Response IsNot Nothing Then DirectCast(ex, WebException).Response.Close()
            hsCommon.hsWritelogEx("branelorMQTT Debug", "SubmitPost " & sURL & " Data=" & data, ex)
        Finally
            If Not response Is Nothing Then
                response.Close()
                response.Dispose()
            End If
        End Try


        Return rs

    End Function

    ''' <summary>
    ''' Generates a self-signed ECDsa certificate valid from one day before now to ten years after,
    ''' saves it as a PFX file, then runs a loopback TLS exchange with ServiceMain on port 1984
    ''' using that certificate.
    ''' </summary>
    Private Sub CreateCert()
        Dim req As Object = New System.Security.Cryptography.X509Certificates.CertificateRequest("cn=this.is.invalid", System.Security.Cryptography.ECDsa.Create(), System.Security.Cryptography.HashAlgorithmName.SHA256)
        Dim cert As Object = req.CreateSelfSigned(DateTime.UtcNow.AddDays(-1), DateTime.UtcNow.AddYears(10))

        Using cert
            'Create Pfx (PKCS #12) with self-signed certificate
            Dim CertPfxBytes As Object = cert.Export(System.Security.Cryptography.X509Certificates.X509ContentType.Pfx)
            ' The path is stored in the shared field before the server thread starts, because
            ' ServiceMain loads the certificate from it.
            tempCert = (IO.Path.Combine("C:\Cert", "MySelfSignedCert.pfx"))
            IO.File.WriteAllBytes(tempCert, CertPfxBytes)
        End Using

        'Create task and wait for connection
        Dim serverTask As New Threading.Thread(AddressOf ServiceMain)
        serverTask.Start()
        ' Gives the new thread time to start listening before Connect. If the listener is not up
        ' yet, Connect fails with a socket error.
        Threading.Thread.Sleep(100)

        'Create client connection
        Using connection As Object = New Net.Sockets.TcpClient()
            connection.Connect("localhost", 1984)

            'Wait for greeting so we know the server is waiting
            Dim stream As Object = connection.GetStream()
            ' The plaintext greeting is read off the raw stream before the SslStream wraps it, so
            ' those bytes are not taken as handshake data.
            ReadLine(stream)

            ' CheckCert returns True for every certificate, so the handshake against the
            ' self-signed certificate completes whatever policy errors it reports.
            Using sslStream As Object = New Net.Security.SslStream(stream, False, New Net.Security.RemoteCertificateValidationCallback(AddressOf CheckCert))
                sslStream.AuthenticateAsClient("this.is.invalid")

                'Commence secure communications
                Dim line As String = ReadLine(sslStream)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs on its own thread, accepts exactly one client, then stops listening.
    ''' </summary>
    Private Shared Sub ServiceMain()
        'Server task
        'Listen for a connection
        Dim tcpListener As Object = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 1984)
        tcpListener.Start()
        Using connection As Object = tcpListener.AcceptTcpClient()
            'Connected, secure self
            Dim stream As Object = connection.GetStream()
            'Send a greeting to anyone listening
            stream.Write(System.Text.Encoding.ASCII.GetBytes("GoTLS" & vbNewLine), 0, 7)
            ' The greeting just written is 7 bytes, "GoTLS" plus the two-character vbNewLine,
            ' which matches the count passed to Write. "Hello" plus vbNewLine below is also 7
            ' bytes. TLS then starts on the same stream.
            Using sslStream As Object = New Net.Security.SslStream(stream)
                Dim cert As Object = New System.Security.Cryptography.X509Certificates.X509Certificate2(tempCert)
                sslStream.AuthenticateAsServer(cert)
                'Send welcome
                sslStream.Write(System.Text.Encoding.ASCII.GetBytes("Hello" & vbNewLine), 0, 7)
            End Using
        End Using
        tcpListener.Stop()
    End Sub

    ''' <summary>
    ''' Returns whatever a single Read delivers, up to 100 bytes, decoded as ASCII. It does not look
    ''' for a line ending, so a line split across reads comes back partial, and bytes after a
    ''' newline are returned too. A closed stream gives the empty string.
    ''' </summary>
    Private Shared Function ReadLine(stream As IO.Stream) As String
        Const MaxLenLine As Integer = 100
        Dim buff(MaxLenLine - 1) As Byte
        Dim cb As Integer = stream.Read(buff, 0, MaxLenLine)
        Return System.Text.Encoding.ASCII.GetString(buff, 0, cb)
    End Function

    Private Shared Function CheckCert(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
        Return True
    End Function
End Class
