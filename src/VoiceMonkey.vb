' Queues Voice Monkey announcement requests and sends them one at a time from a single thread-pool
' worker. Callers use VoiceMonkeyAction, which adds a device/payload pair to a synchronized queue
' and signals an AutoResetEvent. The worker started by StartVoiceMonkeyThread drains the queue and
' passes each item to VoiceMonkeySend. A ring of the last 26 send times limits the rate, and
' VoiceMonkeySend holds the worker after each request for a time based on the text length.
' StartVoiceMonkeyThread must run first, since VoiceMonkeyAction ignores calls until the queue
' exists.
Imports System.Threading

Module VoiceMonkey

    ''' <summary>
    ''' One queued request: the target device name and the raw payload, which is either plain text
    ''' or a JSON object.
    ''' </summary>
    Structure strVoiceMonkey
        Dim Monkey As String
        Dim Payload As String
    End Structure


    ''' <summary>
    ''' Set by the worker when it starts, and cleared when it leaves its loop on shutdown.
    ''' </summary>
    Public gVoiceMonkeyThreadActive As Boolean = False
    Public VoiceMonkeyQueue_Sync As Queue
    ''' <summary>
    ''' Synchronized wrapper over VoiceMonkeyQueue_Sync, so both refer to the same items; callers
    ''' still lock SyncRoot around Enqueue and Dequeue.
    ''' </summary>
    Public VoiceMonkeyQueue As Queue
    Public oVoiceMonkeyQueueWaiting As AutoResetEvent

    Public gMonkeyToken As String
    Public gMonkeySecret As String
    ''' <summary>
    ''' Next slot of gArrMonkeyTime to check and then overwrite; it wraps back to 0 after 25.
    ''' </summary>
    Public gMonkeyTimeIndex As Integer
    ''' <summary>
    ''' Indices 0 to 25 give 26 slots, each holding the time of one past send.
    ''' </summary>
    Public gArrMonkeyTime(25) As Date
    Public Const VOICEMONKEYX As String = "voicemonkey"
    ''' <summary>
    ''' The Voice Monkey API address, INI [General] MonkeyURL, read when the worker starts.
    ''' </summary>
    Public gMonkeyURL As String = "https://api-v2.voicemonkey.io"
    Private Const V2 As Boolean = True
    ''' <summary>
    ''' Builds the announcement URL from the payload, sends it with a GET, then blocks the calling
    ''' worker; an empty payload sends nothing and returns at once.
    ''' </summary>
    Public Sub VoiceMonkeySend(ByVal sMonkey As String, ByVal sPayload As String)

        If Not sPayload = "" Then

            Dim sImage As String = ""
            Dim sAnnouncement As String = ""
            Dim sNotification As String = ""
            Dim sVideo As String = ""
            Dim sVideo_Repeat As String = ""
            Dim sWebsite As String = ""
            Dim sVoice As String = ""
            Dim sLanguage As String = ""
            Dim sBackgroundAudio As String = ""
            Dim sNoBG As String = ""

            Dim sMediaWidth As String = ""
            Dim sMediaHeight As String = ""
            Dim sMediaScaling As String = ""
            Dim sMediaAlign As String = ""
            Dim sMediaRadius As String = ""

            ' A payload starting with { is read as JSON by key; any other text becomes the
            ' announcement itself, so Hello sends text=Hello with no optional parameters.
            If sPayload.StartsWith("{") Then
                sImage = hsCommon.GetJSONItem("image", sPayload)
                sAnnouncement = hsCommon.GetJSONItem("announcement", sPayload)
                sNotification = hsCommon.GetJSONItem("notification", sPayload)
                sVideo = hsCommon.GetJSONItem("video", sPayload)
                sVideo_Repeat = hsCommon.GetJSONItem("video_repeat", sPayload)
                sVoice = hsCommon.GetJSONItem("voice", sPayload)
                sLanguage = hsCommon.GetJSONItem("language", sPayload)
                sNoBG = hsCommon.GetJSONItem("no_bg", sPayload)
                'V2
                sImage = hsCommon.GetJSONItem("image", sPayload)
                sMediaWidth = hsCommon.GetJSONItem("media_width", sPayload)
                sMediaHeight = hsCommon.GetJSONItem("media_height", sPayload)
                sMediaScaling = hsCommon.GetJSONItem("media_scaling", sPayload)
                sMediaAlign = hsCommon.GetJSONItem("media_align", sPayload)
                sMediaRadius = hsCommon.GetJSONItem("media_radius", sPayload)
                sWebsite = hsCommon.GetJSONItem("websiteurl", sPayload)
                sBackgroundAudio = hsCommon.GetJSONItem("background_audio", sPayload)
            Else
                sAnnouncement = sPayload
            End If

            ' Only a case-insensitive true stays true; an empty value or any other value becomes
            ' false.
            If sNotification = "" Then
                sNotification = "false"
            ElseIf sNotification.ToLower = "true" Then
                sNotification = "true"
            Else
                sNotification = "false"
            End If

            Dim sb As New System.Text.StringBuilder
            Dim bUrlReady As Boolean = True

            If V2 Then

                ' The device and text parameters are always sent; each later parameter is added
                ' only when its value is non-empty.
                sb.Append(gMonkeyURL & "/announcement?device=")
                sb.Append(sMonkey)
                sb.Append("&text=")
                sb.Append(System.Uri.EscapeDataString(sAnnouncement))
                If Not sVoice = "" Then
                    sb.Append("&voice=")
                    sb.Append(sVoice)
                End If
                If Not sLanguage = "" Then
                    sb.Append("&language=")
                    sb.Append(sLanguage)
                End If
                If Not sBackgroundAudio = "" Then
                    sb.Append("&background_audio=")
                    sb.Append(sBackgroundAudio)
                End If

                If Not sWebsite = "" Then
                    sb.Append("&website=")
                    ' The website and text values are escaped. The other values go into the
                    ' query exactly as given.
                    sb.Append(System.Uri.EscapeDataString(sWebsite))
                End If


                If Not sNoBG = "" Then
                    sb.Append("&no_bg=")
                    sb.Append(sNoBG)
                End If

                If Not sImage = "" Then
                    sb.Append("&image=")
                    sb.Append(sImage)
                End If

                If Not sVideo = "" Then
                    sb.Append("&video=")
                    sb.Append(sVideo)
                End If

                If Not sVideo_Repeat = "" Then
                    sb.Append("&video_repeat=")
                    sb.Append(sVideo_Repeat)
                End If

                If Not sMediaWidth = "" Then
                    sb.Append("&media_width=")
                    sb.Append(sMediaWidth)
                End If

                If Not sMediaHeight = "" Then
                    sb.Append("&media_height=")
                    sb.Append(sMediaHeight)
                End If

                If Not sMediaScaling = "" Then
                    sb.Append("&media_scaling=")
                    sb.Append(sMediaScaling)
                End If

                If Not sMediaAlign = "" Then
                    sb.Append("&media_align=")
                    sb.Append(sMediaAlign)
                End If

                If Not sMediaRadius = "" Then
                    sb.Append("&media_radius=")
                    sb.Append(sMediaRadius)
                End If

            End If
            Dim url As String = sb.ToString
            sb = Nothing
            Dim convert As New RestConnector
            Dim html As String
            hsCommon.hsWritelog(PLUGIN_NAME, "Sending VoiceMonkey " & url)
            Dim bGetIt As Boolean = True
            ' The credential string is Authorization: followed by the token, an underscore and the
            ' secret.
            html = convert.SubmitGet(url, "Authorization:" & gMonkeyToken & "_" & gMonkeySecret)
            convert = Nothing

            Dim WaitTime As Integer = 2000
            ' Wait 2 seconds plus 120 ms per announcement character, so 50 characters give 2000 +
            ' 6000 = 8000 ms, and the next queued item does not start until then.
            WaitTime = WaitTime + (120 * (sAnnouncement.Length))
            Thread.Sleep(WaitTime)
        End If

    End Sub
    ''' <summary>
    ''' Must run before VoiceMonkeyAction can queue anything. The INI default is the current
    ''' gMonkeyURL, so a missing key keeps the built-in address.
    ''' </summary>
    Public Sub StartVoiceMonkeyThread()
        gMonkeyURL = hs.GetINISetting("General", "MonkeyURL", gMonkeyURL, MQTT_INI_FILE)

        VoiceMonkeyQueue_Sync = New Queue
        VoiceMonkeyQueue = Queue.Synchronized(VoiceMonkeyQueue_Sync)
        oVoiceMonkeyQueueWaiting = New AutoResetEvent(False)
        ThreadPool.QueueUserWorkItem(AddressOf VoiceMonkeyThread)
        ' Fill the ring with a far-past date so that the first 26 sends find no recent time and do
        ' not wait.
        For myVar As Integer = 0 To gArrMonkeyTime.Length - 1
            gArrMonkeyTime(myVar) = #1/1/1900#
        Next
        gMonkeyTimeIndex = 0
    End Sub
    Private Sub VoiceMonkeyThread()
        gVoiceMonkeyThreadActive = True

        Console.WriteLine("Voice Monkey Started")
        hsCommon.hsWritelog("branelorMQTT Debug", "Voice Monkey Started")

        Do Until gShutdown = True
            ' Drain every queued item before waiting, because several Set calls made while the
            ' worker is busy leave the AutoResetEvent signaled only once.
            Do While VoiceMonkeyQueue.Count > 0
                Dim myvoicemonkey As strVoiceMonkey
                ' The slot about to be overwritten holds the time of the send made 26 sends ago.
                ' If that was under 55 seconds back, sleep for the rest; a send 40 seconds back
                ' gives a 15000 ms sleep, which allows at most 26 sends per 55 seconds.
                Dim lDiffs As Long = DateDiff(DateInterval.Second, gArrMonkeyTime(gMonkeyTimeIndex), Now)
                If lDiffs < 55 Then
                    Thread.Sleep((55 - lDiffs) * 1000)
                End If
                SyncLock VoiceMonkeyQueue.SyncRoot
                    myvoicemonkey = VoiceMonkeyQueue.Dequeue
                End SyncLock
                VoiceMonkeySend(myvoicemonkey.Monkey, myvoicemonkey.Payload)
                hsCommon.hsWritelog("branelorMQTT Debug", "Running Voice Monkey Routine " & myvoicemonkey.Monkey & " with Payload " & myvoicemonkey.Payload)
                gArrMonkeyTime(gMonkeyTimeIndex) = Now
                gMonkeyTimeIndex = (gMonkeyTimeIndex + 1) Mod gArrMonkeyTime.Length
            Loop
            If Not gShutdown Then
                ' WaitOne has no timeout, so a waiting worker sees gShutdown only after the next
                ' Set.
                oVoiceMonkeyQueueWaiting.WaitOne()
            End If
        Loop
        gVoiceMonkeyThreadActive = False
        Console.WriteLine("Voice Monkey Shutdown")
        hsCommon.hsWritelog("branelorMQTT Debug", "Voice Monkey Shutdown")
    End Sub
    ''' <summary>
    ''' Entry point for callers: it does nothing until StartVoiceMonkeyThread has created the queue;
    ''' after that it enqueues the pair and wakes the worker.
    ''' </summary>
    Public Sub VoiceMonkeyAction(ByVal sMonkey As String, ByVal sPayload As String)
        If Not VoiceMonkeyQueue Is Nothing Then
            SyncLock VoiceMonkeyQueue.SyncRoot
                Dim myvoicemonkey As New strVoiceMonkey
                myvoicemonkey.Monkey = sMonkey
                myvoicemonkey.Payload = sPayload
                VoiceMonkeyQueue.Enqueue(myvoicemonkey)
                hsCommon.hsWritelog(PLUGIN_NAME, "Queuing VoiceMonkey " & sMonkey & " " & sPayload)
            End SyncLock
            ' Set runs after the lock is released; if the worker is busy, the signal stays set so
            ' its next WaitOne returns at once.
            oVoiceMonkeyQueueWaiting.Set()
        End If
    End Sub

End Module
