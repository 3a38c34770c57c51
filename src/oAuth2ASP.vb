''' <summary>
''' Serves a plugin web page and handles OAuth2 requests. Page rendering runs from GetPagePlugin to
''' MqttPage to oAuth2_ASP, which fetches the authorization endpoint through RestConnector.SubmitGet
''' and returns its body as the page, or the empty string on failure. postBackProc picks the first
''' posted field whose name starts with the page id set through SetPageId, so SetPageId has to be
''' called first. oAuth2 separately exchanges an authorization code for a token by form POST and
''' returns the raw response.
''' </summary>
Public Class oAuth2ASP
    Private iCount As Integer = 0

    Sub New(ByVal pagename As String)
    End Sub

    Sub New()
    End Sub

    Public ReadOnly Property PostbackDate() As DateTime
        Get
            Return Now
        End Get
    End Property
    Private myPageId As String
    Public WriteOnly Property SetPageId() As String
        Set(ByVal value As String)
            myPageId = value
        End Set
    End Property
    Public Function postBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String

        Dim retVal As String = "0"
        Dim sImageName As String = ""
        Dim sValue As String = ""
        Try
            ' ParseQueryString decodes '+' as a space, so pluses are swapped for '~' first and
            ' restored in the value. As a result, a literal '~' in the data also comes back as
            ' '+'.
            Dim parts As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Replace(data, "+", "~"))
            For Each name As String In parts
                If name Is Nothing Then
                    Continue For
                End If
                If name = "id" Then Continue For
                ' A name must be strictly longer than the page id. With page id "mqtt_", the name
                ' "mqtt_img1" gives image name "img1". If SetPageId was never called, this line
                ' throws and the Catch returns the empty string.
                If name.Length <= myPageId.Length Then Continue For
                If name.StartsWith(myPageId) Then
                    sImageName = name.Substring(myPageId.Length)
                    sValue = parts(name).Replace("~", "+")
                    Exit For
                End If
            Next name

            ' Both this branch and the next return the empty string, so a matching field changes
            ' nothing the caller sees.
            If sImageName = "" Then
                Return ""
            End If

            Return ""
        Catch ex As Exception
            hsCommon.hsWritelogEx(MqttAppModule.PLUGIN_NAME, "PostBack " & data, ex)

            Return ""
        End Try

    End Function

    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As System.Collections.Generic.Dictionary(Of String, String)) As String
        Return MqttPage(queryString)
    End Function
    Private Function MqttPage(ByVal sQueryString As Dictionary(Of String, String)) As String
        Try
            Return oAuth2_ASP()
        Catch ex As Exception
            hsCommon.hsWritelogEx(MqttAppModule.PLUGIN_NAME, "oAuth2_PAGE", ex)
            ' The exception message is returned as the page content, prefixed with " Oops ".
            Return " Oops " & ex.Message
        End Try

    End Function
    Private Function oAuth2_ASP() As String
        Try
            Dim rc As New RestConnector
            Return rc.SubmitGet("https://discord.com/api/oauth2/authorize?client_id=YOUR_CLIENT_ID&redirect_uri=http%3A%2F%2F192.168.0.7%3A1234%2FmcsMQTT%2FoAuth2.html&response_type=code&scope=identify")
        Catch ex As Exception
            hsCommon.hsWritelogEx(MqttAppModule.PLUGIN_NAME, "oAuth2_ASP", ex)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Returns the token endpoint's response body, or the empty string if getting or reading the
    ''' response fails. Errors while sending the request body are not caught here.
    ''' </summary>
    Public Function oAuth2(ByVal code As String) As String

        Dim client_id As String = "YOUR_CLIENT_ID"
        Dim client_secret As String = "YOUR_CLIENT_SECRET"
        Const grant_type As String = "authorization_code"
        Dim result As String = ""
        Const redirect_uri As String = "http%3A%2F%2F192.168.0.7%3A1234%2FmcsMQTT%2FoAuth2.html"
        Dim discord_url As String = "https://discord.com/api"

        'Build uri
        Dim Uri = New Uri(discord_url & "/oauth2/token")
        Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(Uri)

        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"

        ' Only redirect_uri is already percent-encoded. code and the other values are appended as
        ' they are, so code must not contain '&', '=' or other characters that need form encoding.
        Dim sb = New System.Text.StringBuilder()

        With sb
            .Append("client_id=")
            .Append(client_id)
            .Append("&client_secret=")
            .Append(client_secret)
            .Append("&grant_type=")
            .Append(grant_type)
            .Append("&code=")
            .Append(code)
            .Append("&redirect_uri=")
            .Append(redirect_uri)
        End With

        Dim postDataString As String = sb.ToString()

        Console.WriteLine("Post to " & discord_url & "/oauth2/token")
        Dim byteData = System.Text.Encoding.UTF8.GetBytes(postDataString)

        'Set length of post data to request content length.
        request.ContentLength = byteData.Length

        'Write post data into request stream.
        Using dataStream = request.GetRequestStream()
            dataStream.Write(byteData, 0, byteData.Length)
            dataStream.Close()
        End Using

        Try
            Using response = request.GetResponse()
                Using reader = New System.IO.StreamReader(response.GetResponseStream())
                    result = reader.ReadToEnd()
                End Using
            End Using
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "oAuth2 ", ex)
            result = ""
        End Try
        Return result

    End Function
End Class
