Partial Class LocalASP
    Private bPageBuilt As Boolean = False 'page has not been built yet
    Private MyPageId As String = "?"
    Private dPostbackDate As Date = Now

    Public Sub New(pagename As String)

    End Sub

    Public Sub New()

    End Sub

    Public ReadOnly Property PostbackDate As Date
        Get
            Return dPostbackDate
        End Get
    End Property
    Public WriteOnly Property SetPageId As String
        Set(value As String)
            MyPageId = value
        End Set
    End Property

    Dim arrPlaylist As String() = Nothing

    Dim AjaxUpdateList As New Specialized.NameValueCollection
    Dim sLastLearnedCode As String = ""

    Public Function postBackProc(page As String, data As String, user As String, ByVal userRights As Integer) As String
        Dim postbackresponse As String = ""

        dPostbackDate = Now
        Try
            ' AjaxUpdate runs on the postback thread, so the lock keeps an update from landing
            ' between the read of a key's value and its removal, where it would be lost.
            SyncLock AjaxUpdateList
                Dim AllKeys() As String = AjaxUpdateList.AllKeys
                Dim sb As New Text.StringBuilder
                Dim first As Boolean = True

                ' Builds a flat array of alternating keys and values. For example, a=1 and b=2 give
                ' ["a","1","b","2"].
                For Each sKey As String In AllKeys
                    If sKey Is Nothing Then Continue For
                    If first Then
                        sb.Append("[")
                        first = False
                    Else
                        sb.Append(",")
                    End If
                    sb.Append("""")
                    sb.Append(sKey)
                    sb.Append("""")
                    sb.Append(",")
                    sb.Append("""")

                    ' Escapes double and single quotes with a backslash so a value cannot end the JSON
                    ' string early. Backslashes already in the value are doubled first.
                    sb.Append(Replace(Replace(Replace(AjaxUpdateList(sKey), "\", "\\"), """", "\"""), "'", "\'"))
                    ' Each key is dropped once it is written, so the next poll gets only newer
                    ' updates.
                    AjaxUpdateList.Remove(sKey)
                    sb.Append("""")
                Next

                ' An empty queue returns an empty string, not "[]".
                If first = False Then
                    sb.Append("]")
                End If
                postbackresponse = sb.ToString
                sb = Nothing
            End SyncLock

        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "MQTT Postback Ajax", ex)
            ' On error the whole queue is discarded and an empty response is returned.
            AjaxUpdateList = New Specialized.NameValueCollection

        End Try

        Return postbackresponse

    End Function

    Dim sSelectedLibraryItem As String = ""
    Dim sSelectedPulse As String = ""
    Dim sSelectedRepeat As String = ""

    ''' <summary>
    ''' These counts are taken once, when the page object is created, and are not refreshed.
    ''' </summary>
    Dim iNumerOfEspresenseRooms As Integer = Espresense.EspresenseRoomList.Count
    Dim iNumberOfEspresnseFingerprints As Integer = Espresense.EspresenseDeviceList.Count

    Dim gBroadlinkIpMaxRow As Integer = 0
End Class
