Imports System.Text

''' <summary>
''' The Interactive page. Like the other page classes it is made per page request with
''' SetPageId, queues element replacements with AjaxUpdate and hands them back from
''' postBackProc. A template is expanded as the Replacement script call does it, a
''' "topic=payload" line is published as the Publish event action does it, and a script command
''' runs through PluginFunction, as a script calls it, with its answer shown.
''' </summary>
Class InteractiveASP
    ''' <summary>
    ''' Stays "?" until SetPageId is called. Posted names start with it.
    ''' </summary>
    Dim MyPageId As String = "?"
    Dim dPostbackDate As Date = Now
    Dim AjaxUpdateList As New Specialized.NameValueCollection()
    Dim sScriptCommand As String = ""
    Dim sScriptParameters As String = ""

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
        ' Page name, user and rights are not used; every request gets the same page.
        Dim sFinal As String

        Try
            Dim fsg As New StringBuilder()
            FormatScreen(fsg)
            sFinal = fsg.ToString
            fsg = Nothing
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "Interactive_PAGE", ex)
            ' The error text goes back as the page body.
            sFinal = " Oops " & ex.Message
        End Try

        Return sFinal
    End Function

    ''' <summary>
    ''' One pane per job. Control names are MyPageId plus the INTERACTIVE_ letter; the answers go
    ''' into the two divs.
    ''' </summary>
    Private Sub FormatScreen(ByVal fsg As StringBuilder)
        fsg.Append("<form id='pageId'><input type='hidden' value='" & MyPageId & "'></form>")

        fsg.Append("<div class='tab-pane fade active show' role='tabpanel' aria-labelledby='settings-page1.tab' id='settings-page1'>")
        fsg.Append("<p><table  align='left' frame='void'><tr>")
        fsg.Append(FormatCell("Replacement Template", "Class=""tableheader"" ", "2", "Left"))
        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Template", "Class=""tablerowodd"" ", "1", "Left"))
        fsg.Append(FormatCell(JuiTextBox(MyPageId & INTERACTIVE_REPLACEMENT, "", "80", "A template with $$ tokens, expanded as the Replacement script call does it", INTERACTIVE_HTML), "Class=""tablerowodd"" ", "1", "Left"))
        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Expansion", "Class=""tableroweven"" ", "1", "Left"))
        fsg.Append(FormatCell("<div id='" & INTERACTIVEREPLACEMENTDIV & "'>&nbsp;</div>", "Class=""tableroweven"" ", "1", "Left"))
        fsg.Append("</tr></table>")
        fsg.Append("</div>")

        fsg.Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page2.tab' id='settings-page2'>")
        fsg.Append("<p><table  align='left' frame='void'><tr>")
        fsg.Append(FormatCell("Send MQTT Message", "Class=""tableheader"" ", "2", "Left"))
        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Topic=Payload", "Class=""tablerowodd"" ", "1", "Left"))
        fsg.Append(FormatCell(JuiTextBox(MyPageId & INTERACTIVE_SEND_MQTT, "", "80", "topic=payload, published as the Publish event action does it; \= is an = in the topic", INTERACTIVE_HTML), "Class=""tablerowodd"" ", "1", "Left"))
        fsg.Append("</tr></table>")
        fsg.Append("</div>")

        fsg.Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page3.tab' id='settings-page3'>")
        fsg.Append("<p><table  align='left' frame='void'><tr>")
        fsg.Append(FormatCell("Script Command", "Class=""tableheader"" ", "2", "Left"))
        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Command", "Class=""tablerowodd"" ", "1", "Left"))
        fsg.Append(FormatCell(JuiTextBox(MyPageId & INTERACTIVE_SCRIPT_COMMAND, "", "40", "The command a script calls through PluginFunction, e.g. Replacement", INTERACTIVE_HTML), "Class=""tablerowodd"" ", "1", "Left"))
        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Parameters", "Class=""tableroweven"" ", "1", "Left"))
        fsg.Append(FormatCell(JuiTextBox(MyPageId & INTERACTIVE_SCRIPT, "", "80", "The parameters the script passes, separated by ;", INTERACTIVE_HTML), "Class=""tableroweven"" ", "1", "Left"))
        fsg.Append("</tr><tr>")
        fsg.Append(FormatCell("Answer", "Class=""tablerowodd"" ", "1", "Left"))
        fsg.Append(FormatCell("<div id='" & INTERACTIVESCRIPTDIV & "'>&nbsp;</div>", "Class=""tablerowodd"" ", "1", "Left"))
        fsg.Append("</tr></table>")
        fsg.Append("</div>")
    End Sub

    ''' <summary>
    ''' Returns the queued element updates as a flat JSON array of name and value, and empties the
    ''' queue. An empty queue returns "".
    ''' </summary>
    Public Function postBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String
        Dim sUpdate As String = ""
        dPostbackDate = Now

        Try
            ' AjaxUpdate runs on the postback thread, so the lock keeps an update from landing
            ' between the read of a key's value and its removal, where it would be lost.
            SyncLock AjaxUpdateList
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
                        sb.Append(Replace(Replace(Replace(AjaxUpdateList.Item(s), "\", "\\"), """", "\" & """"), "'", "\'"))
                        AjaxUpdateList.Remove(s)
                        sb.Append("""")
                    End If
                Next

                If Not bIsFirstNameAdded Then sb.Append("]")
                sUpdate = sb.ToString
                sb = Nothing
            End SyncLock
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
        Dim sPage As String = ""
        Dim sValue As String = ""

        Try
            dPostbackDate = Now

            ' Split as on the Cloud page: only the first "=" ends the name, so a "topic=payload"
            ' value stays whole.
            Dim i As Integer = InStr(data, "=", CompareMethod.Binary)
            If (i > 0) Then
                sPage = data.Substring(MyPageId.Length, i - MyPageId.Length - 1)
                sValue = data.Substring(i)
            End If

            ' Polls ("updatecounts") match no letter and change nothing.
            If sPage = INTERACTIVE_REPLACEMENT Then
                AjaxUpdate(INTERACTIVEREPLACEMENTDIV, Net.WebUtility.HtmlEncode(gLocalMe.Replacement({sValue})))

            ElseIf sPage = INTERACTIVE_SEND_MQTT Then
                gLocalMe.HandleActionX(0, sValue)

            ElseIf sPage = INTERACTIVE_SCRIPT_COMMAND Then
                sScriptCommand = sValue
                RunScriptCommand()

            ElseIf sPage = INTERACTIVE_SCRIPT Then
                sScriptParameters = sValue
                RunScriptCommand()

            End If

        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "PostBack " & data, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Once a command is entered, it runs again on every change of it or its parameters, and the
    ''' answer replaces the last one.
    ''' </summary>
    Private Sub RunScriptCommand()
        If sScriptCommand = "" Then Exit Sub
        Dim oAnswer As Object = gLocalMe.PluginFunction(sScriptCommand, sScriptParameters.Split(";"c))
        AjaxUpdate(INTERACTIVESCRIPTDIV, Net.WebUtility.HtmlEncode(CStr(oAnswer)))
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
