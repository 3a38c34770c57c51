Imports System.Text

''' <summary>
''' The Interactive page. Like the other page classes it is made per page request with
''' SetPageId, queues element replacements with AjaxUpdate and hands them back from
''' postBackProc. Building the page and handling its posts belong to the Interactive page job and
''' throw NotImplementedException until then.
''' </summary>
Class InteractiveASP
    ''' <summary>
    ''' Stays "?" until SetPageId is called. Posted names start with it.
    ''' </summary>
    Dim MyPageId As String = "?"
    Dim dPostbackDate As Date = Now
    Dim AjaxUpdateList As New Specialized.NameValueCollection()

    Sub New(ByVal pagename As String)
    End Sub

    Sub New()
    End Sub

    ''' <summary>
    ''' Time of the last postback or poll.
    ''' </summary>
    Public ReadOnly Property PostbackDate() As Date
        Get
            Return dPostbackDate
        End Get
    End Property

    Public WriteOnly Property SetPageId As String
        Set(value As String)
            MyPageId = value
        End Set
    End Property

    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As Dictionary(Of String, String)) As String
        dPostbackDate = Now
        Throw New NotImplementedException("InteractiveASP.GetPagePlugin")
    End Function

    ''' <summary>
    ''' Returns the queued element updates as a flat JSON array of name and value, and empties the
    ''' queue. An empty queue returns "".
    ''' </summary>
    Public Function postBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String
        Dim sUpdate As String = ""
        dPostbackDate = Now

        Try
            Dim arr() As String = AjaxUpdateList.AllKeys
            Dim sb As New StringBuilder()
            Dim bIsFirstNameAdded As Boolean = True

            For Each s As String In arr
                If s IsNot Nothing Then
                    If bIsFirstNameAdded Then
                        sb.Append("[")
                        bIsFirstNameAdded = False
                    Else
                        sb.Append(",")
                    End If

                    sb.Append("""")
                    sb.Append(s)
                    sb.Append("""")
                    sb.Append(",")
                    sb.Append("""")
                    sb.Append(Replace(Replace(AjaxUpdateList.Item(s), """", "\" & """"), "'", "\'"))
                    AjaxUpdateList.Remove(s)
                    sb.Append("""")
                End If
            Next

            If Not bIsFirstNameAdded Then sb.Append("]")
            sUpdate = sb.ToString
            sb = Nothing
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "Interactive Postback Ajax", ex)
            AjaxUpdateList = New Specialized.NameValueCollection()
        End Try

        Return sUpdate
    End Function

    ''' <summary>
    ''' Handles a post in the background; data is MyPageId, the control name, "=" and the value.
    ''' </summary>
    Public Sub postBackProcThread(ByVal data As String)
        dPostbackDate = Now
        Throw New NotImplementedException("InteractiveASP.postBackProcThread")
    End Sub

    ''' <summary>
    ''' Queues a replacement of the element's content; only the latest value per element is sent.
    ''' </summary>
    Public Sub AjaxUpdate(ByVal sElementName As String, ByVal sValue As String)
        Dim sExistingValue As String = AjaxUpdateList.Item(sElementName)
        If sExistingValue IsNot Nothing Then AjaxUpdateList.Remove(sElementName)
        AjaxUpdateList.Add(sElementName, sValue)
    End Sub

End Class
