' Serves the plugin's tabbed settings page for a set of cloud and network connections, and applies
' each field the browser posts back. GetPagePlugin renders the page through FormatScreen, which
' names every input as MyPageId plus a command letter and a row or column. postBackProcThread
' strips that prefix and uses the letter to choose a handler. The handler updates the shared
' global setting, writes it to the plugin INI file, and starts, restarts or stops the matching
' client. Handlers queue changed page fragments with AjaxUpdate, and the page's next poll reaches
' postBackProc, which drains the queue into one string.
Imports System.Text
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices

Class CloudASP
    Dim bPageBuilt As Boolean = False
    ''' <summary>
    ''' Prefix of every input id on the page. FormatScreen writes it ahead of each element name, and
    ''' postBackProcThread cuts exactly this many characters off the posted text. It must therefore
    ''' be set through SetPageId before the page is built, and must keep the same length between
    ''' render and postback, or every posted field is cut in the wrong place.
    ''' </summary>
    Dim MyPageId As String = "?"
    ''' <summary>
    ''' Time of the latest postback of either kind, both poll and field edit, exposed through
    ''' PostbackDate.
    ''' </summary>
    Dim dPostbackDate As Date = Now
    Dim arrPlaylist() As String = Nothing
    ''' <summary>
    ''' Pending page updates, keyed by element id with the new content as value. AjaxUpdate fills it
    ''' and postBackProc empties it, so each queued value reaches the page once.
    ''' </summary>
    Dim AjaxUpdateList As New Specialized.NameValueCollection()
    Dim sLastLearnedCode As String = ""
    Dim sSelectedLibraryItem As String = ""


    Sub New(ByVal pagename As String)
    End Sub

    Sub New()
    End Sub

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

    ''' <summary>
    ''' Answers the page's poll. Pending updates are flattened into one bracketed list of quoted
    ''' strings that alternate id and content, so ids a and b with values 1 and 2 give
    ''' ["a","1","b","2"]. An empty queue returns an empty string rather than []. The page, data,
    ''' user and rights arguments are not read; only the time is recorded.
    ''' </summary>
    Public Function postBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String
        Dim sUpdate As String = ""
        dPostbackDate = Now

        Try
            ' Enumerate the list and create updates

            ' AjaxUpdate runs on the postback thread, so the lock keeps an update from landing
            ' between the read of a key's value and its removal, where it would be lost.
            SyncLock AjaxUpdateList
                ' AllKeys returns its own array, so removing keys inside the loop does not disturb
                ' the enumeration.
                Dim arr() As String = AjaxUpdateList.AllKeys
                Dim sb As New Text.StringBuilder()
                Dim bIsFirstNameAdded As Boolean = True

                For Each s As String In arr
                    ' A NameValueCollection can hold a Nothing key; such an entry is skipped and
                    ' stays in the queue.
                    If s IsNot Nothing Then
                        ' The flag stays True until the first real key, so the opening bracket is
                        ' written once and a comma goes before each later id.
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
                        ' Backslashes are doubled, then double and single quotes are backslash-escaped
                        ' so the value stays inside its quoted string.
                        sb.Append(Replace(Replace(Replace(AjaxUpdateList.Item(s), "\", "\\"), """", "\" & """"), "'", "\'"))
                        ' Each key is removed as soon as its value is written, which keeps the
                        ' same update from being sent on the next poll.
                        AjaxUpdateList.Remove(s)
                        sb.Append("""")
                    End If
                Next

                ' With no keys the bracket was never opened, so it is not closed either and the
                ' result stays an empty string.
                If Not bIsFirstNameAdded Then sb.Append("]")
                sUpdate = sb.ToString
                sb = Nothing
            End SyncLock
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "MQTT Postback Ajax", ex)
            ' On failure the queue is replaced, so every pending update is dropped. sUpdate is
            ' only assigned after the loop finishes, so a failure returns an empty string and no
            ' half-built list.
            AjaxUpdateList = New Specialized.NameValueCollection()
        End Try

        Return sUpdate
    End Function

    ''' <summary>
    ''' Handles one posted field. data is MyPageId, then the element name, then '=' and the value.
    ''' With MyPageId 'cld' and data 'cldM2=60000', InStr finds '=' at 1-based position 6. sPage is
    ''' then Substring(3, 6 - 3 - 1) = 'M2', and sValue is Substring(6) = '60000'. The first
    ''' character of sPage picks the handler, and the rest, sRow, carries the row or column, here
    ''' '2'.
    ''' </summary>
    Public Sub postBackProcThread(ByVal data As String)
        Dim sCommand As String
        Dim sIndex As String = "0"
        Dim sPage As String = ""
        Dim sValue As String = "" ' gets url segment 

        Try
            dPostbackDate = Now

            ' InStr is 1-based, so i is also the 0-based index of the character after '='. Only
            ' the first '=' splits, so a value that itself contains '=' keeps it.
            Dim i As Integer = InStr(data, "=", CompareMethod.Binary)

            If (i > 0) Then
                sPage = data.Substring(MyPageId.Length, i - MyPageId.Length - 1)
                sValue = data.Substring(i)
            End If

            ' Text with no '=' leaves sPage empty, and so does a post with nothing between the
            ' prefix and '='; either one is ignored.
            If sPage = "" Then
                Exit Sub
            End If

            If sPage <> "updatecounts" Then
                sPage = sPage
                ' Every field except updatecounts clears the five discovery feedback slots. An
                ' updatecounts post starts with 'u', which matches no branch below, so it only
                ' refreshes dPostbackDate.
                gArrDiscoveryFeedback = {"", "", "", "", ""}
            End If

            ' Letters are matched case by case: 'd' goes to the Orbit handler while 'D' is an HTTP
            ' poll field, and 'f' and 'F' are likewise different. A new letter must not collide
            ' with either case of an existing one.
            sCommand = sPage.Substring(0, 1)
            ' For single-service sections sRow is the column, so 'M2' gives 2. For the HTTP,
            ' geofence and YoLink letters it is the row, and HTTP header boxes add ',index', as in
            ' 'F3,1'. Branches that apply CInt throw on an empty or non-numeric sRow, and the
            ' Catch below logs that.
            Dim sRow As String = sPage.Substring(1)

            ' K and L carry no row. Each value is stored in its global and saved, and once both
            ' token and secret are non-empty, the background thread is started if it is not
            ' already active.
            If sCommand = "L" Then
                ' Voice Monkey Secret

                VoiceMonkey.gMonkeySecret = sValue
                hs.SaveINISetting("General", "MonkeySecret", sValue, MQTT_INI_FILE)

                If Not VoiceMonkey.gVoiceMonkeyThreadActive Then
                    If VoiceMonkey.gMonkeySecret <> "" AndAlso VoiceMonkey.gMonkeyToken <> "" Then VoiceMonkey.StartVoiceMonkeyThread()
                End If

            ElseIf sCommand = "K" Then
                ' Voice Monkey Token

                VoiceMonkey.gMonkeyToken = sValue
                hs.SaveINISetting("General", "MonkeyToken", sValue, MQTT_INI_FILE)

                If Not VoiceMonkey.gVoiceMonkeyThreadActive Then
                    If VoiceMonkey.gMonkeySecret <> "" AndAlso VoiceMonkey.gMonkeyToken <> "" Then VoiceMonkey.StartVoiceMonkeyThread()
                End If

            ElseIf sCommand = "U" Then
                ' The five fields U, V, W, X and Y reach AcceptEcoNetEntry as columns 0 to 4,
                ' chosen by the letter rather than by a row digit.
                AcceptEcoNetEntry(sValue, 0)

            ElseIf sCommand = "V" Then
                AcceptEcoNetEntry(sValue, 1)

            ElseIf sCommand = "W" Then
                AcceptEcoNetEntry(sValue, 2)

            ElseIf sCommand = "X" Then
                AcceptEcoNetEntry(sValue, 3)

            ElseIf sCommand = "Y" Then
                AcceptEcoNetEntry(sValue, 4)

            ElseIf sCommand = "Q" Then
                ' From here each letter passes its column number to a service handler. 'f' passes
                ' sRow whole, because the Hydrawise fields need both a column and an account row.
                ' 'e', 'A' and 'B' pass the row string first.
                AcceptAbodeEntry(sValue, CInt(sRow))

            ElseIf sCommand = "d" Then
                AcceptOrbitEntry(sValue, CInt(sRow))

            ElseIf sCommand = "f" Then
                AcceptHydrawiseEntry(sValue, sRow)

            ElseIf sCommand = "N" Then
                AcceptHubspaceEntry(sValue, CInt(sRow))

            ElseIf sCommand = "O" Then
                AcceptSwitchbotEntry(sValue, CInt(sRow))

            ElseIf sCommand = "M" Then
                AcceptSenseEntry(sValue, CInt(sRow))

            ElseIf sCommand = "P" Then
                AcceptTankUtilityEntry(sValue, CInt(sRow))

            ElseIf sCommand = "c" Then
                AcceptNuHeatEntry(sValue, CInt(sRow))

            ElseIf sCommand = "h" Then
                AcceptNexiaEntry(sValue, CInt(sRow))

            ElseIf sCommand = "i" Then
                AcceptCarrierEntry(sValue, CInt(sRow))

            ElseIf sCommand = "j" Then
                AcceptOmnilogicEntry(sValue, CInt(sRow))

            ElseIf sCommand = "e" Then
                AcceptSolarEntry(sRow, sValue)

            ElseIf sCommand = "A" Then
                AcceptYoLinkEntry(sRow, sValue)

            ElseIf sCommand = "B" Then
                AcceptYoLinkServerEntry(sRow, sValue)

            ElseIf sCommand = "C" Then
                ' The ten HTTP letters map to AcceptHttpURLEntry columns 0 to 9: C is the IP, D
                ' the poll interval, E the protocol, F a header or script, R authorization, S
                ' user/pass or certificate, T the endpoint, Z the oAuth URL, a the oAuth payload,
                ' and b the new-token button.
                AcceptHttpURLEntry(sRow, sValue, 0)

            ElseIf sCommand = "D" Then
                AcceptHttpURLEntry(sRow, sValue, 1)

            ElseIf sCommand = "E" Then
                AcceptHttpURLEntry(sRow, sValue, 2)

            ElseIf sCommand = "F" Then
                AcceptHttpURLEntry(sRow, sValue, 3)

            ElseIf sCommand = "R" Then
                AcceptHttpURLEntry(sRow, sValue, 4)

            ElseIf sCommand = "S" Then
                AcceptHttpURLEntry(sRow, sValue, 5)

            ElseIf sCommand = "T" Then
                AcceptHttpURLEntry(sRow, sValue, 6)

            ElseIf sCommand = "Z" Then
                AcceptHttpURLEntry(sRow, sValue, 7)

            ElseIf sCommand = "a" Then
                AcceptHttpURLEntry(sRow, sValue, 8)

            ElseIf sCommand = "b" Then
                AcceptHttpURLEntry(sRow, sValue, 9)

            ElseIf sCommand = "G" Then
                ' G to J are the geofence name, latitude, longitude and boundary distance for the
                ' row in sRow.
                AcceptGeofenceEntry(sRow, sValue, 0)

            ElseIf sCommand = "H" Then
                AcceptGeofenceEntry(sRow, sValue, 1)

            ElseIf sCommand = "I" Then
                AcceptGeofenceEntry(sRow, sValue, 2)

            ElseIf sCommand = "J" Then
                AcceptGeofenceEntry(sRow, sValue, 3)

            End If

        Catch ex As Exception
            ' Any exception, including a failed CInt on the row text, is logged and the posted
            ' field is dropped without a reply to the page.
            hsCommon.hsWritelogEx(PLUGIN_NAME, "PostBack " & data, ex)
        End Try

    End Sub

    ' Active ajax data 
    Friend Sub AjaxUpdate(ByVal sElementName As String, ByVal sValue As String)
        ' Called from HS thread

        ' Build new list of javascript instructions
        If AjaxUpdateList(sElementName) IsNot Nothing Then
            ' NameValueCollection.Add on an existing key appends the new value to a comma-joined
            ' list. Removing the old entry first means only the newest content for an element is
            ' sent.
            AjaxUpdateList.Remove(sElementName)
        End If

        AjaxUpdateList.Add(sElementName, sValue)
    End Sub

    ''' <summary>
    ''' Columns come from ids Q0 to Q4: 0 email, 1 password, 2 connect radio, 3 refresh button, 4
    ''' video folder. Each setting is kept in its global and saved under General. The global holds
    ''' the password as typed, but the INI receives the CryptVBS result. SetAbodeConnectionStatus
    ''' runs after every column, including the refresh button, which saves nothing.
    ''' </summary>
    Private Sub AcceptAbodeEntry(ByVal sValue As String, ByVal iColumn As Integer)
        Dim sSource As String = sValue
        Dim sName As String = ""

        If iColumn = 0 Then
            sName = "AbodeUsername"
            gAbodeUsername = sValue
        ElseIf iColumn = 1 Then
            sName = "AbodePassword"
            gAbodePassword = sValue
            sSource = CryptVBS(sValue, "MQTT")
        ElseIf iColumn = 2 Then
            sName = "AbodeDisconnect"
            ' Any value other than '0' counts as disconnect. The saved text is the normalised 0 or
            ' 1 rather than the posted value; the other handlers below repeat this pattern.
            If sValue = "0" Then
                gAbodeDisconnect = 0
            Else
                gAbodeDisconnect = 1
            End If
            sSource = gAbodeDisconnect.ToString
        ElseIf iColumn = 3 Then
            ' The refresh button acts only on an existing client; with none, nothing is requested.
            If oAbode IsNot Nothing Then
                oAbode.GetState()
            End If
        ElseIf iColumn = 4 Then
            sName = "AbodeCamFolder"
            gAbodeCamFolder = sValue
        End If

        ' An empty sName, as for the refresh button or an unknown column, skips the INI write.
        If sName <> "" Then hs.SaveINISetting("General", sName, sSource, MQTT_INI_FILE)

        SetAbodeConnectionStatus()
    End Sub

    ''' <summary>
    ''' Columns come from ids d0, d1, d3 and d4; no column 2 exists. Apart from the refresh button,
    ''' every change saves the setting and then tears down and rebuilds the client, so even an email
    ''' edit restarts the connection with the new values.
    ''' </summary>
    Private Sub AcceptOrbitEntry(ByVal sValue As String, ByVal iColumn As Integer)
        Dim sSource As String = sValue
        Dim sName As String = ""

        If iColumn = 0 Then
            sName = "OrbitUsername"
            gOrbitUsername = sValue
        ElseIf iColumn = 1 Then
            sName = "OrbitPassword"
            gOrbitPassword = sValue
            sSource = CryptVBS(sValue, "MQTT")
        ElseIf iColumn = 3 Then
            sName = "OrbitDisconnect"
            If sValue = "0" Then
                gOrbitDisconnect = 0
            Else
                gOrbitDisconnect = 1
            End If
            sSource = gOrbitDisconnect.ToString
        ElseIf iColumn = 4 Then
            If oOrbit IsNot Nothing Then
                oOrbit.GetState()
            End If
            ' Returning here keeps the refresh button from restarting the client it has just asked
            ' for data.
            Return
        End If

        If sName <> "" Then hs.SaveINISetting("General", sName, sSource, MQTT_INI_FILE)

        If oOrbit IsNot Nothing Then
            ' The old client is shut down and released before any replacement is built, so the two
            ' never sit in oOrbit one after the other without a shutdown in between.
            oOrbit.Shutdown()
            oOrbit = Nothing
        End If

        ' A client is built again only when both credentials are set and connect is chosen, so
        ' choosing disconnect leaves oOrbit empty.
        If gOrbitUsername <> "" AndAlso gOrbitPassword <> "" AndAlso gOrbitDisconnect = 0 Then oOrbit = New Orbit        ' creating one starts the thread
    End Sub

    ''' <summary>
    ''' sColumnController is the text after 'f'. Its first character is the column, and for account
    ''' fields its second is the account row, so 'f03' edits account 3's email and 'f8' asks for a
    ''' chart. Columns 10 and 11 arrive as 'a' and 'b' because one character cannot hold two digits.
    ''' The name, password and client arrays are kept the same length, and each settings change ends
    ''' by rebuilding one client per complete account.
    ''' </summary>
    Private Sub AcceptHydrawiseEntry(ByVal sValue As String, ByVal sColumnController As String)
        Dim iColumn As Integer
        If sColumnController.Substring(0, 1) = "a" Then
            iColumn = 10
        ElseIf sColumnController.Substring(0, 1) = "b" Then
            iColumn = 11
        Else
            ' TryParse leaves iColumn at 0 for any other non-digit first character.
            Integer.TryParse(sColumnController.Substring(0, 1), iColumn)
        End If

        Dim iRow As Integer
        Dim sSource As String = sValue
        Dim sName As String = ""

        If iColumn = 0 Then
            ' Only one character is read, so account rows run 0 to 9.
            Integer.TryParse(sColumnController.Substring(1, 1), iRow)
            sName = "HydrawiseUsername"

            ' An account past the end grows all three arrays together, so the loops below can
            ' index them with the same i.
            If gArrHydrawiseUsername.Length <= iRow Then
                ReDim Preserve gArrHydrawiseUsername(iRow)
                ReDim Preserve gArrHydrawisePassword(iRow)
                ReDim Preserve oArrHydrawise(iRow)
            End If

            gArrHydrawiseUsername(iRow) = sValue

            Dim sb As New List(Of String)
            ' Rebuild without blanks
            For i As Integer = 0 To gArrHydrawiseUsername.Length - 1
                ' Blank usernames are squeezed out, each password moving with its name.
                ' {"u1","","u3"} becomes {"u1","u3"} once the ReDim below trims the arrays to
                ' sb.Count slots. If every name is blank, one blank slot remains. Every client is
                ' shut down first, as the trim would lose those past the new end while they run.
                If oArrHydrawise(i) IsNot Nothing Then oArrHydrawise(i).Shutdown()
                If gArrHydrawiseUsername(i) <> "" Then
                    gArrHydrawisePassword(sb.Count) = gArrHydrawisePassword(i)
                    sb.Add(gArrHydrawiseUsername(i))
                End If
            Next

            ' determine last value
            iRow = 0
            ' With no names kept iRow stays 0. The arrays then shrink to a single blank slot
            ' rather than to none, which keeps the restart loop and the page's account loop able
            ' to index slot 0.
            If sb.Count > 0 Then
                For Each s In sb
                    gArrHydrawiseUsername(iRow) = s
                    iRow += 1
                Next
                iRow -= 1
            End If

            ReDim Preserve gArrHydrawiseUsername(iRow)
            ReDim Preserve gArrHydrawisePassword(iRow)
            ReDim Preserve oArrHydrawise(iRow)
            ' Saved as one ";"-joined list, e.g. "u1;u3", and the passwords again in the same order.
            sSource = Join(gArrHydrawiseUsername, ";")
            ' Passwords are saved with the names because squeezing out blanks moved them. Each
            ' password passes through CryptVBS on its own, and the results are joined with ';' in
            ' the new account order.
            hs.SaveINISetting("General", "HydrawisePassword", Join(Array.ConvertAll(gArrHydrawisePassword, Function(sPassword) CryptVBS(sPassword, "MQTT")), ";"), MQTT_INI_FILE)

        ElseIf iColumn = 1 Then
            Integer.TryParse(sColumnController.Substring(1, 1), iRow)
            sName = "HydrawisePassword"

            ' The arrays grow here too, so a password can arrive before its email.
            If gArrHydrawiseUsername.Length <= iRow Then
                ReDim Preserve gArrHydrawiseUsername(iRow)
                ReDim Preserve gArrHydrawisePassword(iRow)
                ReDim Preserve oArrHydrawise(iRow)
            End If

            gArrHydrawisePassword(iRow) = sValue
            ' Every password is saved, not just the edited one: the list of CryptVBS results is
            ' joined with ';' in account order and stored as one setting.
            Dim arr(gArrHydrawisePassword.Length - 1) As Object
            For i As Integer = 0 To arr.Length - 1
                arr(i) = CryptVBS(gArrHydrawisePassword(i), "MQTT")
            Next

            sSource = Join(arr, ";")

        ElseIf iColumn = 3 Then
            sName = "HydrawiseDisconnect"
            If sValue = "0" Then
                gHydrawiseDisconnect = 0
            Else
                gHydrawiseDisconnect = 1
            End If
            sSource = gHydrawiseDisconnect.ToString

        ElseIf iColumn = 4 Then
            sName = "HydrawiseExtra"
            If sValue = "0" Then
                gHydrawiseExtra = 0
            Else
                gHydrawiseExtra = 1
            End If
            sSource = gHydrawiseExtra.ToString

        ElseIf iColumn = 8 Then

            ' Chart columns 8 to 11 draw 7, 14, 28 and 56 days. Each running client adds one chart
            ' titled by its controller names, each followed by a space, then the period, such as
            ' 'Front Back One Week Zone Flow'. The result replaces HydrawsieChartDiv, the id
            ' FormatScreen writes with the same spelling. Return skips the save and restart.
            Dim sb As New Text.StringBuilder

            For Each h In oArrHydrawise
                If h IsNot Nothing Then
                    Dim sZone As New Text.StringBuilder
                    For Each s In h.ControllerNames
                        sZone.Append(s)
                        sZone.Append(" ")
                    Next
                    sb.Append(h.HydrawiseChart(7, New Charting(sZone.ToString & "One Week Zone Flow", "", "", "", "", 0, gChartModulo)))
                End If
            Next

            AjaxUpdate("HydrawsieChartDiv", sb.ToString)
            Return

        ElseIf iColumn = 9 Then
            Dim sb As New Text.StringBuilder

            For Each h In oArrHydrawise
                If h IsNot Nothing Then
                    Dim sZone As New Text.StringBuilder
                    For Each s In h.ControllerNames
                        sZone.Append(s)
                        sZone.Append(" ")
                    Next
                    ' Same as column 8 with a 14-day span.
                    sb.Append(h.HydrawiseChart(14, New Charting(sZone.ToString & "Two Week Zone Flow", "", "", "", "", 0, gChartModulo)))
                End If
            Next

            AjaxUpdate("HydrawsieChartDiv", sb.ToString)
            Return

        ElseIf iColumn = 10 Then

            Dim sb As New Text.StringBuilder

            For Each h In oArrHydrawise
                If h IsNot Nothing Then
                    Dim sZone As New Text.StringBuilder
                    For Each s In h.ControllerNames
                        sZone.Append(s)
                        sZone.Append(" ")
                    Next
                    ' Same as column 8 with a 28-day span.
                    sb.Append(h.HydrawiseChart(28, New Charting(sZone.ToString & "Four Week Zone Flow", "", "", "", "", 0, gChartModulo)))
                End If
            Next

            AjaxUpdate("HydrawsieChartDiv", sb.ToString)
            Return

        ElseIf iColumn = 11 Then

            Dim sb As New Text.StringBuilder

            For Each h In oArrHydrawise
                If h IsNot Nothing Then
                    Dim sZone As New Text.StringBuilder
                    For Each s In h.ControllerNames
                        sZone.Append(s)
                        sZone.Append(" ")
                    Next
                    ' Same as column 8 with a 56-day span.
                    sb.Append(h.HydrawiseChart(56, New Charting(sZone.ToString & "Eight Week Zone Flow", "", "", "", "", 0, gChartModulo)))
                End If
            Next

            AjaxUpdate("HydrawsieChartDiv", sb.ToString)
            Return
        End If

        If sName <> "" Then hs.SaveINISetting("General", sName, sSource, MQTT_INI_FILE)

        ' Every account slot is visited: each existing client is shut down, then a new one is
        ' built only when that slot has both a name and a password and connect is chosen. A
        ' disconnect therefore leaves every slot empty.
        For i As Integer = 0 To gArrHydrawiseUsername.Length - 1

            If oArrHydrawise(i) IsNot Nothing Then
                oArrHydrawise(i).Shutdown()
                oArrHydrawise(i) = Nothing
            End If

            If gArrHydrawiseUsername(i) <> "" AndAlso gArrHydrawisePassword(i) <> "" AndAlso gHydrawiseDisconnect = 0 Then
                oArrHydrawise(i) = New Hydrawise(gArrHydrawiseUsername(i), gArrHydrawisePassword(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Columns come from ids N0 to N5: email, password, Python path, script path, poll rate and
    ''' connect radio. A client runs only with both credentials, connect chosen and a poll rate
    ''' above zero. The Python paths are saved but are not part of that test.
    ''' </summary>
    Private Sub AcceptHubspaceEntry(ByVal sValue As String, ByVal iColumn As Integer)
        Dim sSource As String = sValue
        Dim sName As String = ""

        If iColumn = 0 Then
            sName = "HubspaceUsername"
            gHubspaceUsername = sValue
        ElseIf iColumn = 1 Then
            sName = "HubspacePassword"
            gHubspacePassword = sValue
            sSource = CryptVBS(sValue, "MQTT")
        ElseIf iColumn = 4 Then
            sName = "HubspacePollrate"
            If IsNumeric(sValue) Then
                gHubspacePollrate = LimitPollRate(CInt(sValue))
            Else
                ' A non-numeric poll rate becomes 0, which fails the poll-rate test below and so
                ' stops or blocks the client.
                gHubspacePollrate = 0
            End If
            sSource = gHubspacePollrate.ToString

        ElseIf iColumn = 5 Then
            sName = "HubspaceDisconnect"
            If sValue = "0" Then
                gHubspaceDisconnect = 0
            Else
                gHubspaceDisconnect = 1
                ' Choosing disconnect shuts the client down at once, before the general check
                ' below.
                If oHubspace IsNot Nothing Then
                    oHubspace.Shutdown(True)
                    oHubspace = Nothing
                End If

            End If
            sSource = gHubspaceDisconnect.ToString
        ElseIf iColumn = 2 Then
            sName = "HubspacePython"
            gHubspacePythonPath = sValue
        ElseIf iColumn = 3 Then
            sName = "HubspacePythonScript"
            gHubspaceScriptPath = sValue
        End If

        If sName <> "" Then hs.SaveINISetting("General", sName, sSource, MQTT_INI_FILE)

        ' The running flag picks the path. While the thread is active, the client is shut down
        ' once any requirement fails. While it is inactive, a client is built only if every
        ' requirement holds and oHubspace is empty.
        If gHubspaceThreadActive Then
            If Not (gHubspaceUsername <> "" AndAlso gHubspacePassword <> "" AndAlso gHubspaceDisconnect = 0 AndAlso gHubspacePollrate > 0) Then
                If oHubspace IsNot Nothing Then
                    oHubspace.Shutdown(True)
                    oHubspace = Nothing
                End If
            End If

        Else
            If gHubspaceUsername <> "" AndAlso gHubspacePassword <> "" AndAlso gHubspaceDisconnect = 0 AndAlso gHubspacePollrate > 0 Then
                If oHubspace Is Nothing Then oHubspace = New Hubspace("")          ' creating one starts the thread
            End If
        End If

    End Sub

    ''' <summary>
    ''' Columns come from ids O0 to O5: token, secret, poll rate, webhook, autocreate verbosity and
    ''' connect radio. The poll rate floor is 100000 ms, and 86400000 ms a day divided by 100000 is
    ''' the 864 requests the message quotes. A lower value is raised to the floor with a message; a
    ''' non-numeric one is replaced silently. The webhook column only shows a message and saves
    ''' nothing.
    ''' </summary>
    Private Sub AcceptSwitchbotEntry(ByVal sValue As String, ByVal iColumn As Integer)
        Dim sSource As String = sValue
        Dim sName As String = ""

        If iColumn = 0 Then
            sName = "SwitchbotToken"
            gSwitchbotToken = sValue
        ElseIf iColumn = 1 Then
            sName = "SwitchbotSecret"
            gSwitchbotSecret = sValue
            sSource = CryptVBS(sValue, "MQTT")
        ElseIf iColumn = 2 Then
            sName = "SwitchbotPollRate"
            If IsNumeric(sValue) Then
                gSwitchbotPollrate = CInt(sValue)
                If gSwitchbotPollrate < 100000 Then
                    AjaxUpdate("PAGE_popmessage", "Minimum polling interval is 100,000 milliseconds 864 requests/day")
                    gSwitchbotPollrate = 100000
                End If
            Else
                gSwitchbotPollrate = 100000
            End If
            sSource = gSwitchbotPollrate.ToString

        ElseIf iColumn = 3 Then
            AjaxUpdate("PAGE_popmessage", "Webhood has not yet been implemented")

        ElseIf iColumn = 4 Then
            sName = "SwitchbotAutocreate"
            ' CInt throws on non-numeric text, which the dispatcher's Catch logs. HideShow
            ' receives True when the minimum set, value 0, is chosen.
            gSwitchbotAutocreate = CInt(sValue)
            sSource = gSwitchbotAutocreate.ToString
            If oSwitchbot IsNot Nothing Then oSwitchbot.HideShow((sValue = "0"))

        ElseIf iColumn = 5 Then
            sName = "SwitchbotDisconnect"
            If sValue = "0" Then
                gSwitchbotDisconnect = 0
            Else
                gSwitchbotDisconnect = 1
                If oSwitchbot IsNot Nothing Then
                    ' Disconnect releases the reference without calling any shutdown method on the
                    ' client.
                    oSwitchbot = Nothing
                End If

            End If
            sSource = gSwitchbotDisconnect.ToString
        End If

        If sName <> "" Then hs.SaveINISetting("General", sName, sSource, MQTT_INI_FILE)

        ' With no client, one is built when token, secret, connect and a positive poll rate are
        ' all present. An existing client is released as soon as any of them is absent.
        If oSwitchbot Is Nothing Then
            If gSwitchbotToken <> "" AndAlso gSwitchbotSecret <> "" AndAlso gSwitchbotDisconnect = 0 AndAlso gSwitchbotPollrate > 0 Then
                oSwitchbot = New Switchbot        ' creating one starts the thread
            End If
        Else
            If Not (gSwitchbotToken <> "" AndAlso gSwitchbotSecret <> "" AndAlso gSwitchbotDisconnect = 0 AndAlso gSwitchbotPollrate > 0) Then
                If oSwitchbot IsNot Nothing Then
                    oSwitchbot = Nothing
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Columns come from ids P0, P1 and P3. This handler only ever starts a thread: when none is
    ''' active, and both credentials are set with connect chosen, a new client is built and its
    ''' thread started. An active thread is left running whatever was changed.
    ''' </summary>
    Private Sub AcceptTankUtilityEntry(ByVal sValue As String, ByVal iColumn As Integer)
        Dim sSource As String = sValue
        Dim sName As String = ""

        If iColumn = 0 Then
            sName = "TankUtilityUsername"
            gTankUtilityUsername = sValue
        ElseIf iColumn = 1 Then
            sName = "TankUtilityPassword"
            gTankUtilityPassword = sValue
            sSource = CryptVBS(sValue, "MQTT")
        ElseIf iColumn = 3 Then
            sName = "TankUtilityDisconnect"
            If sValue = "0" Then
                gTankUtilityDisconnect = 0
            Else
                gTankUtilityDisconnect = 1
            End If
            sSource = gTankUtilityDisconnect.ToString
        End If

        If sName <> "" Then hs.SaveINISetting("General", sName, sSource, MQTT_INI_FILE)

        If Not gTankUtilityThreadActive Then
            If gTankUtilityUsername <> "" AndAlso gTankUtilityPassword <> "" AndAlso gTankUtilityDisconnect = 0 Then
                oTankUtility = New TankUtility
                oTankUtility.StartTankUtilityThread()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Columns come from ids M0 to M7: email, password, poll rate, connect radio, display
    ''' precision, then one checkbox per extra download, M5 to M7. Every branch sets sName, so the
    ''' INI write below always runs. A non-numeric poll rate becomes 60000.
    ''' </summary>
    Private Sub AcceptSenseEntry(ByVal sValue As String, ByVal iColumn As Integer)
        Dim sSource As String = sValue
        Dim sName As String

        If iColumn = 0 Then
            sName = "SenseUsername"
            gSenseUsername = sValue
        ElseIf iColumn = 1 Then
            sName = "SensePassword"
            gSensePassword = sValue
            sSource = CryptVBS(sValue, "MQTT")
        ElseIf iColumn = 2 Then
            sName = "SensePollrate"
            If IsNumeric(sValue) Then
                gSensePollrate = LimitPollRate(CInt(sValue))
            Else
                gSensePollrate = 60000
            End If
            sSource = gSensePollrate.ToString
        ElseIf iColumn = 3 Then
            sName = "SenseDisconnect"
            If sValue = "0" Then
                gSenseDisconnect = 0
            Else
                gSenseDisconnect = 1
            End If
            sSource = gSenseDisconnect.ToString

        ElseIf iColumn = 4 Then
            sName = "SensePrecision"

            If IsNumeric(sValue) Then
                gSensePrecision = CInt(sValue)
                ' Existing devices are updated at once, so a precision change does not wait for
                ' new readings.
                UpdateSensePrecision()
            End If
            ' Non-numeric precision keeps the previous value, but that value is still saved.
            sSource = gSensePrecision.ToString

        Else
            ' Checkbox columns map to gSenseEnable(iColumn - 5). The posted 'true' is stored as 1
            ' and any other text as 0, and the whole array is saved ';'-joined, so {1,0,1} becomes
            ' '1;0;1'.
            Dim mode As Integer
            If sValue = "true" Then mode = 1 Else mode = 0
            Dim j As Integer = iColumn - 5
            gSenseEnable(j) = mode
            sName = "SenseEnable"
            Dim arr(gSenseEnable.Length - 1) As String

            For i As Integer = 0 To gSenseEnable.Length - 1
                arr(i) = gSenseEnable(i).ToString
            Next

            sSource = Join(arr, ";")
        End If

        hs.SaveINISetting("General", sName, sSource, MQTT_INI_FILE)

        ' The thread is only started here when it is not already active; a running thread is not
        ' stopped by any change in this handler.
        If Not gSenseThreadActive Then
            If gSenseUsername <> "" AndAlso gSensePassword <> "" AndAlso gSenseDisconnect = 0 Then
                oSense.StartSenseThread()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Applies gSensePrecision to existing devices. For each received topic starting with
    ''' sense/realtime that has a device ref, a numeric status type and PluginDevice 1, the status
    ''' graphics are read, cleared and added back with DecimalPlaces changed. The list is fetched
    ''' before the clear so the same graphics can be re-added. An error ends the whole pass and is
    ''' logged.
    ''' </summary>
    Private Sub UpdateSensePrecision()
        Try
            For Each kvp As KeyValuePair(Of String, MqttReport) In MQTTReceiveDictionary
                If kvp.Key.StartsWith("sense/realtime") Then
                    If kvp.Value.Ref > -1 AndAlso kvp.Value.StatusType = StatusTypes.Number AndAlso kvp.Value.PluginDevice = 1 Then
                        Dim sgl As List(Of Devices.StatusGraphic) = hs.GetPropertyByRef(kvp.Value.Ref, EProperty.StatusGraphics)
                        If sgl IsNot Nothing Then
                            hs.ClearStatusGraphicsByRef(kvp.Value.Ref)
                            For Each sg As Devices.StatusGraphic In sgl
                                sg.TargetRange.DecimalPlaces = gSensePrecision
                                hs.AddStatusGraphicToFeature(kvp.Value.Ref, sg)
                            Next
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "UpdateSensePrecision", ex)
        End Try


    End Sub

    ''' <summary>
    ''' Columns come from ids c0 to c4. Any column above 3 is the house id list: the raw text is
    ''' saved and split on ';', so '12;34' becomes {'12','34'}. An empty entry saves empty text but
    ''' keeps the previous array. sName is set in every branch, and ActivateNuHeat runs after every
    ''' change.
    ''' </summary>
    Private Sub AcceptNuHeatEntry(ByVal sValue As String, ByVal iColumn As Integer)
        Dim sSource As String = sValue
        Dim sName As String

        If iColumn = 0 Then
            sName = "NuHeatUsername"
            gNuHeatUsername = sValue
        ElseIf iColumn = 1 Then
            sName = "NuHeatPassword"
            gNuHeatPassword = sValue
            sSource = CryptVBS(sValue, "MQTT")
        ElseIf iColumn = 2 Then
            sName = "NuHeatPollRate"
            If IsNumeric(sValue) Then
                gNuHeatPollrate = LimitPollRate(CInt(sValue))
            Else
                gNuHeatPollrate = 0
            End If
            sSource = gNuHeatPollrate.ToString
        ElseIf iColumn = 3 Then
            sName = "NuHeatDisconnect"
            If sValue = "0" Then
                gNuHeatDisconnect = 0
            Else
                gNuHeatDisconnect = 1
            End If
            sSource = gNuHeatDisconnect.ToString
        Else
            sName = "NuHeatSerialNumber"
            gNuHeatSerialNumber = sValue
            If sValue <> "" Then gArrNuHeatSerialNumber = sValue.Split(New Char() {";"c})
        End If

        hs.SaveINISetting("General", sName, sSource, MQTT_INI_FILE)
        oNuHeat.ActivateNuHeat()
    End Sub

    ''' <summary>
    ''' Ids h0 to h5. Column 4 is the ';'-separated house id list, handled as in the NuHeat handler,
    ''' and any higher column is the brand. The brand is kept as posted text, and FormatScreen turns
    ''' it with CInt into an index of gArrNexiaBrand. ActivateNexia runs after every change.
    ''' </summary>
    Private Sub AcceptNexiaEntry(ByVal sValue As String, ByVal iColumn As Integer)

        Dim sSource As String = sValue
        Dim sName As String

        If iColumn = 0 Then
            sName = "NexiaUsername"
            gNexiaUsername = sValue
        ElseIf iColumn = 1 Then
            sName = "NexiaPassword"
            gNexiaPassword = sValue
            sSource = CryptVBS(sValue, "MQTT")
        ElseIf iColumn = 2 Then
            sName = "NexiaPollRate"
            If IsNumeric(sValue) Then
                gNexiaPollrate = LimitPollRate(CInt(sValue))
            Else
                gNexiaPollrate = 0
            End If
            sSource = gNexiaPollrate.ToString
        ElseIf iColumn = 3 Then
            sName = "NexiaDisconnect"
            If sValue = "0" Then
                gNexiaDisconnect = 0
            Else
                gNexiaDisconnect = 1
            End If
            sSource = gNexiaDisconnect.ToString
        ElseIf iColumn = 4 Then
            sName = "NexiaSerialNumber"
            gNexiaSerialNumber = sValue
            If sValue <> "" Then gArrNexiaSerialNumber = sValue.Split(New Char() {";"c})
        Else
            sName = "NexiaBrand"
            gNexiaBrand = sValue
        End If

        hs.SaveINISetting("General", sName, sSource, MQTT_INI_FILE)
        oNexia.ActivateNexia()
    End Sub

    ''' <summary>
    ''' Columns come from ids i0 to i5, and an unknown column leaves sName empty so nothing is saved
    ''' or restarted. The client needs both credentials, connect chosen, a positive poll rate and
    ''' both Python paths.
    ''' </summary>
    Private Sub AcceptCarrierEntry(ByVal sValue As String, ByVal iColumn As Integer)
        Dim sSource As String = sValue
        Dim sName As String = ""

        If iColumn = 0 Then
            sName = "CarrierUsername"
            gCarrierUsername = sValue
        ElseIf iColumn = 1 Then
            sName = "CarrierPassword"
            gCarrierPassword = sValue
            sSource = CryptVBS(sValue, "MQTT")
        ElseIf iColumn = 2 Then
            sName = "CarrierPollrate"
            If IsNumeric(sValue) Then
                gCarrierPollrate = LimitPollRate(CInt(sValue))
            Else
                gCarrierPollrate = 0
            End If
            sSource = gCarrierPollrate.ToString
        ElseIf iColumn = 3 Then
            sName = "CarrierDisconnect"
            If sValue = "0" Then
                gCarrierDisconnect = 0
            Else
                gCarrierDisconnect = 1
            End If
            sSource = gCarrierDisconnect.ToString
        ElseIf iColumn = 4 Then
            sName = "CarrierPython"
            gCarrierPythonPath = sValue
        ElseIf iColumn = 5 Then
            sName = "CarrierPythonScript"
            gCarrierScriptPath = sValue
        End If

        If sName <> "" Then
            hs.SaveINISetting("General", sName, sSource, MQTT_INI_FILE)

            ' bConnect gathers all six requirements. The running flag then decides between
            ' building a client when none exists and shutting down and releasing one whose
            ' requirements no longer all hold.
            Dim bConnect As Boolean = gCarrierUsername <> "" AndAlso gCarrierPassword <> "" AndAlso gCarrierDisconnect = 0 AndAlso gCarrierPollrate > 0 AndAlso gCarrierPythonPath <> "" AndAlso gCarrierScriptPath <> ""
            If Not gCarrierThreadActive Then
                If bConnect Then
                    If oCarrier Is Nothing Then
                        oCarrier = New Carrier("")        ' creating one starts the thread
                    End If
                End If
            Else
                If Not bConnect Then
                    If oCarrier IsNot Nothing Then
                        oCarrier.Shutdown(True)
                        oCarrier = Nothing
                    End If
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Follows the same rules as the Carrier handler, for ids j0 to j5.
    ''' </summary>
    Private Sub AcceptOmnilogicEntry(ByVal sValue As String, ByVal iColumn As Integer)
        Dim sSource As String = sValue
        Dim sName As String = ""

        If iColumn = 0 Then
            sName = "OmnilogicUsername"
            gOmnilogicUsername = sValue
        ElseIf iColumn = 1 Then
            sName = "OmnilogicPassword"
            gOmnilogicPassword = sValue
            sSource = CryptVBS(sValue, "MQTT")
        ElseIf iColumn = 2 Then
            sName = "OmnilogicPollrate"
            If IsNumeric(sValue) Then
                gOmnilogicPollrate = LimitPollRate(CInt(sValue))
            Else
                gOmnilogicPollrate = 0
            End If
            sSource = gOmnilogicPollrate.ToString
        ElseIf iColumn = 3 Then
            sName = "OmnilogicDisconnect"
            If sValue = "0" Then
                gOmnilogicDisconnect = 0
            Else
                gOmnilogicDisconnect = 1
            End If
            sSource = gOmnilogicDisconnect.ToString
        ElseIf iColumn = 4 Then
            sName = "OmnilogicPython"
            gOmnilogicPythonPath = sValue
        ElseIf iColumn = 5 Then
            sName = "OmnilogicPythonScript"
            gOmnilogicScriptPath = sValue
        End If

        If sName <> "" Then

            hs.SaveINISetting("General", sName, sSource, MQTT_INI_FILE)

            ' As in the Carrier handler, both Python paths must be set for bConnect to be True.
            Dim bConnect As Boolean = gOmnilogicUsername <> "" AndAlso gOmnilogicPassword <> "" AndAlso gOmnilogicDisconnect = 0 AndAlso gOmnilogicPollrate > 0 AndAlso gOmnilogicPythonPath <> "" AndAlso gOmnilogicScriptPath <> ""

            If Not gOmnilogicThreadActive Then
                If bConnect Then
                    If oOmnilogic Is Nothing Then
                        oOmnilogic = New Omnilogic("")        ' creating one starts the thread
                    End If
                End If
            Else
                If Not bConnect Then
                    If oOmnilogic IsNot Nothing Then
                        oOmnilogic.Shutdown(True)
                        oOmnilogic = Nothing
                    End If
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Columns 0 to 4 come from letters U, V, W, X and Y. A new email or password stops the old
    ''' client and starts one with the new value. Column 3 only starts a client. Column 4 applies a
    ''' numeric timer to the running client. Both columns 3 and 4 return before the INI write, so
    ''' neither value is saved by this handler.
    ''' </summary>
    Private Sub AcceptEcoNetEntry(ByVal sValue As String, ByVal iColumn As Integer)
        Dim sSource As String = sValue
        Dim sName As String = ""

        If iColumn = 0 Then
            sName = "EcoNetUsername"
            gEcoNetUsername = sValue
            StopEcoNet()                '' acceptance by user of this value should result in stopping and restarting
            StartEcoNet()
        ElseIf iColumn = 1 Then
            sName = "EcoNetPassword"
            gEcoNetPassword = sValue
            ' The global keeps the password as typed for the restart that follows; only the saved
            ' text is the CryptVBS result.
            sSource = CryptVBS(sValue, "MQTT")
            StopEcoNet()
            StartEcoNet()
        ElseIf iColumn = 2 Then
            sName = "EcoNetDisconnect"
            If sValue = "0" Then
                gEcoNetDisconnect = 0
                ' Connect starts a client at once, and disconnect stops it.
                StartEcoNet()
            Else
                gEcoNetDisconnect = 1
                StopEcoNet()
            End If
            sSource = gEcoNetDisconnect.ToString
        ElseIf iColumn = 3 Then
            StartEcoNet()
            Return

        Else
            ' Non-numeric timer text leaves gEcoNetTimerMs unchanged and shows a message instead.
            If IsNumeric(sValue) Then
                gEcoNetTimerMs = CInt(sValue)
                TimerEcoNet()
            Else
                AjaxUpdate("PAGE_popmessage", "EcoNet polling timer must be a number in milliseconds")
            End If
            Return
        End If


        If sName <> "" Then hs.SaveINISetting("General", sName, sSource, MQTT_INI_FILE)

    End Sub

    ''' <summary>
    ''' Builds a new EcoNet object only with connect chosen and both credentials set, replacing the
    ''' reference. It does not look at an existing oEcoNet; the credential branches call StopEcoNet
    ''' first.
    ''' </summary>
    Private Sub StartEcoNet()
        If gEcoNetDisconnect = 0 AndAlso gEcoNetPassword <> "" AndAlso gEcoNetUsername <> "" Then
            oEcoNet = New EcoNet
        End If
    End Sub

    Private Sub StopEcoNet()
        If oEcoNet IsNot Nothing Then
            ' The stop ends before any start that follows it, so it cannot kill the new process.
            EcoNetStopThread()
        End If
    End Sub

    Private Sub TimerEcoNet()
        If oEcoNet IsNot Nothing Then
            oEcoNet.SetupTimer()
        End If
    End Sub


    ''' <summary>
    ''' Reached only through StopEcoNet, which has already checked that oEcoNet is set.
    ''' </summary>
    Private Sub EcoNetStopThread()
        oEcoNet.StopEcoNet()
    End Sub

    ''' <summary>
    ''' Edits one field of an HTTP row in HttpURLDictionary, keyed by the row text. A change is made
    ''' by passing o.Update the row's full field list with one slot replaced, in the order row, IP,
    ''' poll, protocol, header, auth, user/pass, endpoint, oAuth URL, oAuth payload. Afterwards the
    ''' row's four divs are redrawn through AjaxUpdate, and the whole HTTP INI section is rewritten
    ''' from the dictionary.
    ''' </summary>
    Private Sub AcceptHttpURLEntry(ByVal sRowIn As String, ByVal sValue As String, ByVal iColumn As Integer)
        Dim o As HttpURL
        Dim sArr() As String = Split(sRowIn, ",")

        ' Header boxes post 'row,index' while every other field posts only the row. ReDim Preserve
        ' gives the array a second slot, so '3' reads as row 3, header 0, and '3,1' as row 3,
        ' header 1. A non-numeric second part also reads as 0.
        ReDim Preserve sArr(1)
        If Not IsNumeric(sArr(1)) Then
            sArr(1) = "0"
        End If

        Dim sRow As String = sArr(0)
        Dim iHeader As Integer = CInt(sArr(1))
        Dim sExistingIP As String = ""


        If HttpURLDictionary.ContainsKey(sRow) Then
            o = HttpURLDictionary(sRow)
            sExistingIP = o.HttpIPRaw

            ' Column 9 is the New JWT button. It asks the row for a fresh token and returns before
            ' anything is saved or redrawn.
            If iColumn = 9 Then
                o.NewToken()
                Return
            ElseIf iColumn = 8 Then     ' oAuthPayload
                o.Update({sRow, o.HttpIPRaw, o.HttpPoll, o.HttpProtocol.ToString, o.HttpHeader.ToString, o.HttpAuth.ToString, o.HttpUserPass, o.HttpEndpointRaw, o.HttpoAuthURL, sValue})
            ElseIf iColumn = 7 Then     ' oAuthURL
                o.Update({sRow, o.HttpIPRaw, o.HttpPoll, o.HttpProtocol.ToString, o.HttpHeader.ToString, o.HttpAuth.ToString, o.HttpUserPass, o.HttpEndpointRaw, sValue, o.HttpoAuthPayload})
            ElseIf iColumn = 6 Then     ' EndpointRaw
                ' Case-insensitive match on the IP text. A new endpoint can change what
                ' EmporiaScale returns. When the old and new results differ, every accepted
                ' ':usage' record from that API has its transform expression rewritten to
                ' '$$PAYLOAD:*' plus the new result, and both record and transform are saved.
                If InStr(o.HttpIPRaw, "emporiaenergy", CompareMethod.Text) > 0 Then
                    Dim sLast1 As String = o.EmporiaScale(o.HttpLastURL)
                    Dim sLast2 As String = sLast1
                    ' For a '.pub' list file, the first line naming the AppAPI path is used and
                    ' becomes HttpLastURL. If no line matches, sLast2 keeps the old result and no
                    ' transform is rewritten.
                    If sValue.EndsWith(".pub") Then
                        Dim lst() As String = GetPubListContents(sValue)
                        If lst IsNot Nothing Then
                            For Each s In lst
                                If InStr(s, "emporiaenergy.com/AppAPI", CompareMethod.Text) > 0 Then
                                    sLast2 = o.EmporiaScale(s)
                                    o.HttpLastURL = s
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        sLast2 = o.EmporiaScale(sValue)
                    End If
                    If sLast1 <> sLast2 Then
                        For Each rec In MQTTReceiveDictionary.Values
                            If rec.Accept AndAlso rec.Source.EndsWith(":usage") AndAlso rec.Source.StartsWith("URL/api.emporiaenergy.com.GET") Then
                                Dim t As Transform = rec.Transform
                                t.Expression = "$$PAYLOAD:*" & sLast2
                                rec.Transform = t

                                Database.SaveReceive(rec)
                                Database.SaveTransform(rec.Source, t)
                            End If
                        Next
                    End If
                End If
                o.Update({sRow, o.HttpIPRaw, o.HttpPoll, o.HttpProtocol.ToString, o.HttpHeader.ToString, o.HttpAuth.ToString, o.HttpUserPass, sValue, o.HttpoAuthURL, o.HttpoAuthPayload})
            ElseIf iColumn = 5 Then     ' UserPass
                o.Update({sRow, o.HttpIPRaw, o.HttpPoll, o.HttpProtocol.ToString, o.HttpHeader.ToString, o.HttpAuth.ToString, sValue, o.HttpEndpointRaw, o.HttpoAuthURL, o.HttpoAuthPayload})
            ElseIf iColumn = 4 Then     ' Auth()
                o.Update({sRow, o.HttpIPRaw, o.HttpPoll, o.HttpProtocol.ToString, o.HttpHeader.ToString, sValue, o.HttpUserPass, o.HttpEndpointRaw, o.HttpoAuthURL, o.HttpoAuthPayload})
            ElseIf iColumn = 3 Then     ' Header
                ' For protocols from HTTP_WS up, this slot holds the response script from
                ' HttpScriptEntry and is stored as posted. For the others it is a '|'-joined
                ' header list edited at slot iHeader: with 'A:1|B:2', index 2 and value 'C:3' give
                ' 'A:1|B:2|C:3', and clearing index 0 gives 'B:2'. Repeats are dropped, keeping
                ' the first.
                Dim sHeader As String
                If o.HttpProtocol >= HTTP_WS Then
                    sHeader = sValue
                Else
                    sHeader = o.HttpHeader
                    Dim arr() As String
                    If sHeader <> "" Then
                        arr = o.HttpHeader.Split("|")
                        If iHeader >= arr.Length Then
                            ReDim Preserve arr(iHeader)
                        End If
                        arr(iHeader) = sValue

                        Dim sb As New List(Of String)

                        ' Rebuild without blanks
                        For Each s In arr
                            If s <> "" AndAlso Not sb.Contains(s) Then sb.Add(s)
                        Next

                        If sb.Count > 0 Then
                            ReDim arr(sb.Count - 1)
                            Dim ipos As Integer = 0
                            For Each s In sb
                                arr(ipos) = s
                                ipos += 1
                            Next
                        Else
                            ' If every slot ended blank, the posted value must itself be empty, so
                            ' the header clears.
                            ReDim arr(0)
                            arr(0) = sValue
                        End If
                    Else
                        ReDim arr(0)
                        arr(0) = sValue
                    End If
                    ' Joins the slots again with '|', skipping blanks so no leading, trailing or
                    ' doubled bars appear.
                    Dim sb2 As New Text.StringBuilder
                    Dim bAdd As Boolean = False
                    For Each s In arr
                        If s <> "" Then
                            If bAdd Then sb2.Append("|")
                            sb2.Append(s)
                            bAdd = True
                        End If
                    Next

                    sHeader = sb2.ToString
                End If

                o.Update({sRow, o.HttpIPRaw, o.HttpPoll, o.HttpProtocol.ToString, sHeader, o.HttpAuth.ToString, o.HttpUserPass, o.HttpEndpointRaw, o.HttpoAuthURL, o.HttpoAuthPayload})
            ElseIf iColumn = 2 Then      ' Poll
                o.Update({sRow, o.HttpIPRaw, o.HttpPoll, sValue, o.HttpHeader, o.HttpAuth.ToString, o.HttpUserPass, o.HttpEndpointRaw, o.HttpoAuthURL, o.HttpoAuthPayload})
                ' After a protocol change the topics are set up again for the row's IP under its
                ' new protocol.
                SetupHttpTopics(o.HttpIPRaw, o.HttpProtocol)
            ElseIf iColumn = 1 Then      ' HTTP Protocol
                o.Update({sRow, o.HttpIPRaw, sValue, CStr(o.HttpProtocol), o.HttpHeader, o.HttpAuth.ToString, o.HttpUserPass, o.HttpEndpointRaw, o.HttpoAuthURL, o.HttpoAuthPayload})


            Else        ' HTTP#PROVIDER=IP
                Dim s As String = o.HttpIP
                Dim i As Integer = InStr(s, "//", CompareMethod.Binary)
                If i > 0 Then
                    s = s.Substring(i + 1)
                End If
                Dim sParent As String = "URL/" & s
                RemoveObsolete(sParent, False, False)
                If ParentDictionary.ContainsKey(sParent) Then
                    ParentDictionary.Remove(sParent)
                End If

                o.Update({sRow, sValue, o.HttpPoll, CStr(o.HttpProtocol), o.HttpHeader, o.HttpAuth.ToString, o.HttpUserPass, o.HttpEndpointRaw, o.HttpoAuthURL, o.HttpoAuthPayload})
                ' An emptied IP deletes the row and renumbers the rest from 0 in key order, so
                ' rows '0', '1', '2' with '1' cleared become '0' and '1'. Each object's Row is
                ' rewritten to match its new key. PAGE_refresh is queued because every row id on
                ' the page shifts.
                If sValue = "" Then
                    HttpURLDictionary.Remove(sRow)
                    Dim dict As New SortedDictionary(Of String, HttpURL)

                    For Each kvp As KeyValuePair(Of String, HttpURL) In HttpURLDictionary
                        If kvp.Value.HttpIP <> "" Then
                            dict.Add(kvp.Key, kvp.Value)
                        End If
                    Next

                    HttpURLDictionary.Clear()

                    Dim i2 As Integer = 0
                    For Each v As HttpURL In dict.Values
                        v.Row = i2.ToString
                        HttpURLDictionary.Add(i2.ToString, v)
                        i2 += 1
                    Next

                    AjaxUpdate("PAGE_refresh", CStr(True))

                ElseIf o.HttpProtocol < HTTP_WS Then
                    SetupHttpTopics(o.HttpIPRaw, o.HttpProtocol)
                End If
            End If

        Else
            ' A row not yet in the dictionary is built from whichever field arrived. Blank rows on
            ' the page show only the IP box, so this is normally column 0, which starts the row as
            ' HTTP_GET with AUTH_NONE.
            o = New HttpURL()
            If iColumn = 8 Then     ' oAuthPayload

                o.Update({sRow, "", "", HTTP_GET.ToString, sValue, AUTH_OAUTH2.ToString, "", "", "", sValue})
            ElseIf iColumn = 7 Then     ' oAuthURL
                o.Update({sRow, "", "", HTTP_GET.ToString, sValue, sValue, AUTH_OAUTH2.ToString, "", "", sValue, ""})
            ElseIf iColumn = 6 Then     ' EndpointRaw
                o.Update({sRow, "", "", HTTP_GET.ToString, sValue, AUTH_NONE.ToString, "", sValue, "", ""})
            ElseIf iColumn = 5 Then     ' UserPass
                o.Update({sRow, "", "", HTTP_GET.ToString, sValue, AUTH_NONE.ToString, sValue, "", "", ""})
            ElseIf iColumn = 4 Then     ' Auth
                o.Update({sRow, "", "", HTTP_GET.ToString, sValue, sValue, "", "", "", ""})
            ElseIf iColumn = 3 Then     ' Header
                o.Update({sRow, "", "", HTTP_GET.ToString, sValue, AUTH_NONE.ToString, "", "", "", ""})
            ElseIf iColumn = 2 Then      ' Poll
                o.Update({sRow, "", "", sValue, "", AUTH_NONE.ToString, "", "", "", ""})
            ElseIf iColumn = 1 Then      ' HTTP Protocol
                o.Update({sRow, "", sValue, HTTP_GET.ToString, "", AUTH_NONE.ToString, "", "", "", ""})

            Else        ' HTTP#PROVIDER=IP
                ' SetupHttpTopics runs before Update, while the new object still holds its initial
                ' protocol.
                SetupHttpTopics(sValue, o.HttpProtocol)
                o.Update({sRow, sValue, "", HTTP_GET.ToString, "", AUTH_NONE.ToString, "", "", "", ""})
            End If

            HttpURLDictionary.Add(sRow, o)
        End If

        ' sExistingIP is read again after the change, so the divs reflect the new IP. A blank IP
        ' hides the protocol, auth and header inputs, and the auth choice is offered only for
        ' protocols up to HTTP_POST.
        sExistingIP = o.HttpIPRaw
        AjaxUpdate("HTTPProtocolDiv" & sRow, HttpProtocolEntry(CInt(sRow), o.HttpProtocol, (sExistingIP <> "")))
        AjaxUpdate("HTTPAuthDiv" & sRow, HttpAuthEntry(CInt(sRow), o.HttpAuth, ((sExistingIP <> "") AndAlso (o.HttpProtocol <= HTTP_POST))))
        If o.HttpProtocol < HTTP_WS Then
            AjaxUpdate("HTTPHeaderDiv" & sRow, HttpHeaderAndUserEntry(CInt(sRow), o.HttpHeader, o.HttpUserPass, o.HttpoAuthURL, o.HttpoAuthPayload, ((o.HttpProtocol < HTTP_WS) AndAlso (sExistingIP <> "")), o.HttpAuth))
        Else
            AjaxUpdate("HTTPHeaderDiv" & sRow, HttpScriptEntry(CInt(sRow), o.HttpHeader, o.HttpUserPass, (sExistingIP <> "")))
        End If
        AjaxUpdate("HTTPIPDiv" & sRow, HttpIPandPollEntry(CInt(sRow), sExistingIP, o.HttpPoll, o.HttpEndpointRaw, (o.HttpProtocol < HTTP_WS)))

        ' The section is cleared and rewritten so deleted and renumbered rows leave no stale keys.
        ' Each row is saved under its Row as nine '|'-separated fields, with the user/pass and
        ' oAuth payload passed through CryptVBS.
        hs.ClearIniSection("HTTP", MQTT_INI_FILE)
        For Each o In HttpURLDictionary.Values
            hs.SaveINISetting("HTTP", o.Row, o.HttpIPRaw & "|" & o.HttpPoll & "|" & o.HttpProtocol.ToString & "|" & o.HttpHeader & "|" & o.HttpAuth.ToString & "|" & CryptVBS(o.HttpUserPass.ToString, "HTTP") & "|" & o.HttpEndpointRaw & "|" & o.HttpoAuthURL & "|" & CryptVBS(o.HttpoAuthPayload, "HTTP"), MQTT_INI_FILE)
        Next

    End Sub

    ''' <summary>
    ''' An existing row is taken out and added back after the change. A new row is created only from
    ''' a name or a numeric value, and the other fields default to Lat 0, Lon 0 and Distance 500. A
    ''' non-numeric latitude typed into a blank row therefore creates nothing.
    ''' </summary>
    Private Sub AcceptGeofenceEntry(ByVal sRow As String, ByVal sValue As String, ByVal iColumn As Integer)
        If GeoFenceList.ContainsKey(sRow) Then
            Dim gf As GeoFence = GeoFenceList(sRow)
            ' The edited record is written back under the same key after the change. A latitude,
            ' longitude or distance that is not a number leaves that field as it was.
            GeoFenceList.Remove(sRow)
            If iColumn = 0 Then
                gf.Name = sValue
            ElseIf iColumn = 1 Then
                If IsNumeric(sValue) Then gf.Lat = Convert.ToDouble(sValue)
            ElseIf iColumn = 2 Then
                If IsNumeric(sValue) Then gf.Lon = Convert.ToDouble(sValue)
            ElseIf IsNumeric(sValue) Then
                gf.Distance = Convert.ToDouble(sValue)
            End If
            GeoFenceList.Add(sRow, gf)
        Else
            Dim gf As New GeoFence
            gf.Row = sRow
            If iColumn = 0 Then
                gf.Name = sValue
                gf.Lat = 0
                gf.Lon = 0
                gf.Distance = 500
                GeoFenceList.Add(sRow, gf)
            ElseIf iColumn = 1 AndAlso IsNumeric(sValue) Then
                gf.Name = ""
                gf.Lat = Convert.ToDouble(sValue)
                gf.Lon = 0
                gf.Distance = 500
                GeoFenceList.Add(sRow, gf)
            ElseIf iColumn = 2 AndAlso IsNumeric(sValue) Then
                gf.Name = ""
                gf.Lat = 0
                gf.Lon = Convert.ToDouble(sValue)
                gf.Distance = 500
                GeoFenceList.Add(sRow, gf)
            Else
                If IsNumeric(sValue) Then
                    gf.Name = ""
                    gf.Lat = 0
                    gf.Lon = 0
                    gf.Distance = Convert.ToDouble(sValue)
                    GeoFenceList.Add(sRow, gf)
                End If
            End If
        End If

        ' The GEOFENCE section is rewritten in full, one entry per row as
        ' 'row;name;lat;lon;distance', so row 2 named Home with defaults is saved as
        ' '2;Home;0;0;500'.
        hs.ClearIniSection("GEOFENCE", MQTT_INI_FILE)
        For Each gf As GeoFence In GeoFenceList.Values
            hs.SaveINISetting("GEOFENCE", gf.Row, gf.Row & ";" & gf.Name & ";" & gf.Lat.ToString & ";" & gf.Lon.ToString & ";" & gf.Distance.ToString, MQTT_INI_FILE)
        Next

    End Sub

    ''' <summary>
    ''' Rows come from ids A0, A1 and so on. A non-empty value must be exactly 32 characters or the
    ''' post is ignored, while an empty value clears the row.
    ''' </summary>
    Private Sub AcceptYoLinkEntry(ByVal sRow As String, ByVal sValue As String)
        If sValue <> "" AndAlso sValue.Length <> 32 Then
            Return
        End If

        ' CInt throws on a non-numeric row, which the dispatcher logs.
        Dim iRow As Integer = CInt(sRow)
        ' A row at or past the count appends the code, paired with any value already stored for it
        ' in the YOLINK section. Clearing a box that holds no code changes nothing.
        If iRow >= YoLinkList.Count Then
            If sValue <> "" Then
                YoLinkList.Add(sValue, hs.GetINISetting("YOLINK", sValue, "", MQTT_INI_FILE))
            Else
                Return
            End If
        Else
            ' An existing row is found by its position in the key order. It is removed and
            ' replaced by the new code with an empty value, or removed outright when the box was
            ' cleared.
            Dim i As Integer = 0
            For Each s As String In YoLinkList.Keys
                If iRow = i Then
                    YoLinkList.Remove(s)
                    If sValue <> "" Then YoLinkList.Add(sValue, "")
                    ' Exit For right after the change leaves the loop before the enumerator moves
                    ' over the changed collection.
                    Exit For
                End If
                i += 1
            Next
        End If

        ' The section is rewritten in full, each value wrapped in double quotes.
        hs.ClearIniSection("YOLINK", MQTT_INI_FILE)
        For Each kvp As KeyValuePair(Of String, String) In YoLinkList
            hs.SaveINISetting("YOLINK", kvp.Key, """" & kvp.Value & """", MQTT_INI_FILE)
        Next

        ' The first code creates the client; later changes ask the existing one to send the QR
        ' list again.
        If oYoLink Is Nothing Then
            oYoLink = New YoLink
        Else
            oYoLink.SendYoLinkQR()
        End If
    End Sub


    ''' <summary>
    ''' Rows: 0 single or multiple clients, 2 client name, 3 UAID, 4 secret key, 5 connect, 8 sync
    ''' button; row 1 does nothing. Credential rows request a reconnect only when
    ''' gYoLinkServerCredentials is 1 and name, UAID and key are all set. The secret key is saved as
    ''' its CryptVBS result.
    ''' </summary>
    Private Sub AcceptYoLinkServerEntry(ByVal sRow As String, ByVal sValue As String)
        Dim iRow As Integer = CInt(sRow)

        Dim sName As String = ""
        Dim sParam As String = sValue
        Dim bRefresh As Boolean = False

        Select Case iRow
            Case 0  ' multiple clients
                ' CInt throws on non-numeric text; the radio posts its option index, so 0 or 1.
                gYoLinkMultipleClients = CInt(sValue)
                sName = "YoLinkMultipleClients"
                bRefresh = True
            Case 1  ' obsolete server user name
            Case 2  ' client name
                gYoLinkCSName = sValue
                sName = "YoLinkCSName"
                If gYoLinkServerCredentials = 1 AndAlso gYoLinkCSName <> "" AndAlso gYoLinkCSID <> "" AndAlso gYoLinkSecKey <> "" Then
                    bRefresh = True
                End If
            Case 3  ' client id
                gYoLinkCSID = sValue
                sName = "YoLinkCSID"
                If gYoLinkServerCredentials = 1 AndAlso gYoLinkCSName <> "" AndAlso gYoLinkCSID <> "" AndAlso gYoLinkSecKey <> "" Then
                    bRefresh = True
                End If
            Case 4  ' SecKey
                gYoLinkSecKey = sValue
                sName = "YoLinkSecKey"
                If gYoLinkServerCredentials = 1 AndAlso gYoLinkCSName <> "" AndAlso gYoLinkCSID <> "" AndAlso gYoLinkSecKey <> "" Then
                    bRefresh = True
                End If
                sParam = CryptVBS(sValue, "YoLink")
            Case 5  ' disconnect
                ' Only '1' means disconnect; any other text connects. Disconnect takes effect at
                ' once, while connect only requests a reconnect.
                gYoLinkDisconnect = (sValue = "1")
                sName = "YoLinkServerDisconnect"
                If Not gYoLinkDisconnect Then
                    bRefresh = True
                Else
                    If oYoLink IsNot Nothing Then
                        oYoLink.Disconnect()
                    End If
                End If
            Case 8  ' sync account
                If oYoLink Is Nothing Then
                    oYoLink = New YoLink
                End If
                ' Without authorization, the browser is sent to the service's authorization page
                ' through PAGE_newpage. With it, SyncAccount is called directly.
                If Not oYoLink.Authorized Then
                    Dim sAuthCapture As String = oYoLink.sURL & "/oauth/v2/authorization.htm"
                    Dim sParams As String = "?response_type=code&redirect_uri=http://plugin-auth.example/AuthCapture.htm&client_id=" & YoLinkConstant.YOLINK_USER & "&client_secret=" & YoLinkConstant.YOLINK_PASS & "&state=1"
                    AjaxUpdate("PAGE_newpage", sAuthCapture & sParams)
                Else
                    oYoLink.SyncAccount()
                End If
        End Select

        If sName <> "" Then hs.SaveINISetting("General", sName, sParam, MQTT_INI_FILE)

        ' A reconnect is requested only on an existing client; none is created here.
        If bRefresh Then
            If oYoLink IsNot Nothing Then
                oYoLink.Reconnect()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rows: 0 resource id, 1 MQTT IP, 2 connect, 3 API key, 4 daily quota. Setting the id or key
    ''' builds the client once both are present, or zeroes SecondsToDownloadForecast on an existing
    ''' one.
    ''' </summary>
    Private Sub AcceptSolarEntry(ByVal sRow As String, ByVal sValue As String)
        Dim iRow As Integer = CInt(sRow)

        Dim sName As String = ""
        Dim sParam As String = sValue
        Dim bRefresh As Boolean = False

        Select Case iRow
            Case 0
                gSolarResourceID = sValue
                sName = "SolarResourceId"
                If oSolar Is Nothing Then
                    If sValue <> "" AndAlso gSolarApiKey <> "" Then
                        oSolar = New Solar
                    End If
                Else
                    oSolar.SecondsToDownloadForecast = 0
                End If

            Case 1
                gSolarMQTTIP = sValue
                sName = "SolarMQTTIP"
                bRefresh = True

            Case 3
                gSolarApiKey = sValue
                sName = "SolarApiKey"

                If oSolar Is Nothing Then
                    If sValue <> "" AndAlso gSolarResourceID <> "" Then
                        oSolar = New Solar
                    End If
                Else
                    oSolar.SecondsToDownloadForecast = 0
                End If

            Case 4
                If IsNumeric(sValue) Then
                    gSolarQuota = CInt(sValue)
                    ' 160 / 3 is 53.33, so a quota of 54 or more becomes 53 while 53 itself is
                    ' kept; for example 60 is saved as 53.
                    If gSolarQuota > 160 / 3 Then gSolarQuota = 53
                    sName = "SolarQuota"
                    If oSolar IsNot Nothing Then oSolar.SecondsToDownloadForecast = 0
                Else
                    AjaxUpdate("PAGE_popmessage", "Quota value must be numeric")
                End If

            Case 2
                gSolarDisconnect = CInt(sValue)
                sName = "SolarDisconnect"
                If gSolarDisconnect = 0 Then
                    ' Choosing connect builds a client even when the id or key is still empty.
                    If oSolar Is Nothing Then oSolar = New Solar
                    oSolar.SecondsToDownloadForecast = 0
                    bRefresh = True
                Else
                    If oSolar IsNot Nothing Then
                        oSolar.Disconnect()
                    End If
                End If

        End Select

        If sName <> "" Then hs.SaveINISetting("General", sName, sParam, MQTT_INI_FILE)

        ' The final reconnect or creation happens only for the MQTT IP and connect rows, and only
        ' with connect chosen and an IP set.
        If gSolarDisconnect = 0 AndAlso gSolarMQTTIP <> "" AndAlso bRefresh Then
            If oSolar IsNot Nothing Then
                oSolar.Reconnect()
            Else
                oSolar = New Solar
            End If
        End If

    End Sub

    ''' <summary>
    ''' The page name, user and rights are not used; every request gets the same page.
    ''' </summary>
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As Dictionary(Of String, String)) As String
        Return MqttPage(queryString)
    End Function

    Private Function MqttPage(ByVal sQueryString As Dictionary(Of String, String)) As String
        Dim sFinal As String

        Try
            sFinal = Cloud_ASP()

        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "Cloud_PAGE", ex)
            ' An exception shows its message in place of the page instead of a blank result.
            sFinal = " Oops " & ex.Message
        End Try

        Return sFinal
    End Function

    Private Function Cloud_ASP() As String

        Try

            ' FormatScreen catches its own errors, so a failure midway still returns the markup
            ' built up to that point.
            Dim fsg As New Text.StringBuilder()
            FormatScreen(fsg)
            Dim sFinal As String = fsg.ToString
            fsg = Nothing
            Return sFinal

        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "Cloud_ASP", ex)
            Return ""

        End Try
    End Function

    'format the settings screen
    Private Sub FormatScreen(ByVal fsg As Text.StringBuilder)
        ' Writes fourteen tab panes, settings-page1 to settings-page14: HTTP rows, YoLink, Voice
        ' Monkey, geofences, Sense, Hubspace, Switchbot, TankUtility, EcoNet, Abode, Orbit with
        ' Hydrawise, Solar, NuHeat with Nexia and Carrier, and Omnilogic. Each input id is
        ' MyPageId plus the letter and row or column that postBackProcThread dispatches on. The
        ' HTTP and chart div ids are the ones AjaxUpdate replaces, so renaming either side breaks
        ' the round trip.
        Try

            ' Rows alternate between these two classes as iProvider cycles 0, 1, 0 through
            ' (iProvider + 1) Mod 2.
            Dim arrProvider() As String = {"Class=""tablerowodd"" ", "Class=""tableroweven"" "}
            Dim iProvider As Integer = 0
            Dim iProviderMax As Integer = -1

            Dim cfg As Text.StringBuilder = fsg
            Dim sb As New Text.StringBuilder
            Dim sbIP As New Text.StringBuilder()

            cfg.Append("<form id='pageId'><input type='hidden' value='" & MyPageId & "'></form>")

            cfg.Append("<div class='tab-pane fade active show' role='tabpanel' aria-labelledby='settings-page1.tab' id='settings-page1'>")
            cfg.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            cfg.Append("<td>")
            cfg.Append("<p><table  align='left' frame='void'><tr>")

            cfg.Append(FormatCell("Server", "Class=""tableheader"" ", "1", "Left"))
            cfg.Append(FormatCell("Protocol", "Class=""tableheader"" ", "1", "Left"))
            cfg.Append(FormatCell("Authorization", "Class=""tableheader"" ", "1", "Left"))
            cfg.Append(FormatCell("Additional Parameters", "Class=""tableheader"" ", "1", "Left"))

            iProvider = 0
            iProviderMax = -1

            ' Each existing HTTP row becomes four cells whose divs, HTTPIPDiv, HTTPProtocolDiv,
            ' HTTPAuthDiv and HTTPHeaderDiv plus the row number, are the ones AcceptHttpURLEntry
            ' replaces after an edit. iProviderMax tracks the highest row number so the blank rows
            ' continue from it.
            For Each kvp As KeyValuePair(Of String, HttpURL) In HttpURLDictionary
                cfg.Append("<tr>")
                Dim arrHeaders() As String = kvp.Value.HttpHeader.Split("|")
                Dim iRow As Integer = CInt(kvp.Value.Row)
                If iRow > iProviderMax Then iProviderMax = iRow

                sbIP.Clear()

                sbIP.Append("<div id='")
                sbIP.Append("HTTPIPDiv" & kvp.Value.Row)
                sbIP.Append("'>")
                sbIP.Append(HttpIPandPollEntry(iRow, kvp.Value.HttpIPRaw, kvp.Value.HttpPoll, kvp.Value.HttpEndpointRaw, ((kvp.Value.HttpProtocol < HTTP_WS) AndAlso (kvp.Value.HttpIPRaw <> ""))))
                sbIP.Append("</div>")
                cfg.Append(FormatCell(sbIP.ToString, arrProvider(iProvider), "1", "Left"))

                sbIP.Clear()
                sbIP.Append("<div id='")
                sbIP.Append("HTTPProtocolDiv" & kvp.Value.Row)
                sbIP.Append("'>")
                sbIP.Append(HttpProtocolEntry(iRow, kvp.Value.HttpProtocol, (kvp.Value.HttpIPRaw <> "")))
                sbIP.Append("</div>")
                cfg.Append(FormatCell(sbIP.ToString, arrProvider(iProvider), "1", "Left"))

                sbIP.Clear()
                sbIP.Append("<div id='")
                sbIP.Append("HTTPAuthDiv" & kvp.Value.Row)
                sbIP.Append("'>")
                sbIP.Append(HttpAuthEntry(iRow, kvp.Value.HttpAuth, ((kvp.Value.HttpIPRaw <> "") AndAlso (kvp.Value.HttpProtocol <= HTTP_POST))))
                sbIP.Append("</div>")
                cfg.Append(FormatCell(sbIP.ToString, arrProvider(iProvider), "1", "Left"))

                sbIP.Clear()
                sbIP.Append("<div id='")
                sbIP.Append("HTTPHeaderDiv" & kvp.Value.Row)
                sbIP.Append("'>")
                ' Protocols below HTTP_WS show headers and credentials; the others show a script
                ' box and a certificate box.
                If kvp.Value.HttpProtocol < HTTP_WS Then
                    sbIP.Append(HttpHeaderAndUserEntry(iRow, kvp.Value.HttpHeader, kvp.Value.HttpUserPass, kvp.Value.HttpoAuthURL, kvp.Value.HttpoAuthPayload, ((kvp.Value.HttpProtocol <= HTTP_UDP) AndAlso (kvp.Value.HttpIPRaw <> "")), kvp.Value.HttpAuth))
                Else
                    sbIP.Append(HttpScriptEntry(iRow, kvp.Value.HttpHeader, kvp.Value.HttpUserPass, (kvp.Value.HttpIPRaw <> "")))
                End If

                sbIP.Append("</div>")
                cfg.Append(FormatCell(sbIP.ToString, arrProvider(iProvider), "1", "Left"))


                iProvider = (iProvider + 1) Mod 2
                cfg.Append("</tr>")

            Next

            ' Five blank rows follow, numbered from the highest row plus one, so rows 0 to 2 give
            ' blanks 3 to 7, and an empty table gives 0 to 4. Only the IP box is drawn. The other
            ' divs hold '&nbsp;' so their ids already exist for AjaxUpdate to fill once an IP is
            ' entered.
            For i As Integer = iProviderMax + 1 To iProviderMax + 5
                cfg.Append("<tr>")

                sbIP.Clear()
                sbIP.Append("<div id='")
                sbIP.Append("HTTPIPDiv" & i.ToString)
                sbIP.Append("'>")
                sbIP.Append(HttpIPandPollEntry(i, "", "", "", False))
                sbIP.Append("</div>")
                cfg.Append(FormatCell(sbIP.ToString, arrProvider(iProvider), "1", "Left"))

                sbIP.Clear()
                sbIP.Append("<div id='")
                sbIP.Append("HTTPProtocolDiv" & i.ToString)
                sbIP.Append("'>")
                sbIP.Append("&nbsp;")
                sbIP.Append("</div>")
                cfg.Append(FormatCell(sbIP.ToString, arrProvider(iProvider), "1", "Left"))

                sbIP.Clear()
                sbIP.Append("<div id='")
                sbIP.Append("HTTPAuthDiv" & i.ToString)
                sbIP.Append("'>")
                sbIP.Append("&nbsp;")
                sbIP.Append("</div>")
                cfg.Append(FormatCell(sbIP.ToString, arrProvider(iProvider), "1", "Left"))

                sbIP.Clear()
                sbIP.Append("<div id='")
                sbIP.Append("HTTPHeaderDiv" & i.ToString)
                sbIP.Append("'>")
                sbIP.Append("&nbsp;")
                sbIP.Append("</div>")
                cfg.Append(FormatCell(sbIP.ToString, arrProvider(iProvider), "1", "Left"))


                iProvider = (iProvider + 1) Mod 2
                cfg.Append("</tr>")

            Next

            sb.Append("</table>")
            sb.Append("</td>")
            sb.Append("</table>")
            cfg.Append(sb.ToString)

            ' YoLink Server     

            cfg.Append("</div>")
            sb.Clear()

            cfg.Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page2.tab' id='settings-page2'>")
            sb.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            sb.Append("<td>")
            sb.Append("<p><table  align='left' frame='void'><tr>")
            sb.Append(FormatCell("YoLink Cloud Server Configuration", "Class=""tableheader"" ", "2", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("branelorMQTT Clients", "Class=""tablerowodd"" ", "1", "Left"))
            ' B0 posts to row 0 of AcceptYoLinkServerEntry and B5 below to row 5, where '1' means
            ' disconnect.
            sb.Append(FormatCell(JuiRadio(MyPageId & "B0", {"Single branelorMQTT", "Multiple branelorMQTT"}, gYoLinkMultipleClients, "Select single unless multiple instances of branelorMQTT will be accessing the same YoLink device", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))

            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Yolink Server Connection", "Class=""tableroweven"" ", "1", "Left"))
            Dim iMode As Integer
            ' gYoLinkDisconnect is Boolean and is turned into the radio index 0 or 1.
            If gYoLinkDisconnect Then iMode = 1 Else iMode = 0
            sb.Append(FormatCell(JuiRadio(MyPageId & "B5", {"Connect to YoLink Server", "Disconnect from YoLink Server"}, iMode, "Enable or disable communication with the YoLink Server.", CLOUD_HTML), "Class=""tableroweven"" ", "1", "Left"))
            ' The account's User Access Credentials, read by AcceptYoLinkServerEntry rows 3 and 4.
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("YoLink UAID", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "B3", gYoLinkCSID, "50", "UAID of the User Access Credentials made in the YoLink app (Account, Advanced Settings, Personal Access Credentials).", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("YoLink Secret Key", "Class=""tableroweven"" ", "1", "Left"))
            sb.Append(FormatCell(JuiPassword(MyPageId & "B4", gYoLinkSecKey, "50", "Secret Key of the same User Access Credentials.", CLOUD_HTML), "Class=""tableroweven"" ", "1", "Left"))
            sb.Append("</table>")

            sb.Append("</td>")
            sb.Append("</tr><tr>")

            sb.Append("<td>")

            ' YoLink devices based on QR codes
            sb.Append("<p><table  align='left' frame='void'><tr>")
            sb.Append(FormatCell("YoLink 32 Character Device QR Code", "Class=""tableheader"" ", "1", "Left"))
            sb.Append(FormatCell("Device Id", "Class=""tableheader"" ", "1", "Left"))
            sb.Append(FormatCell("Device Type", "Class=""tableheader"" ", "1", "Left"))
            sb.Append(FormatCell("Device Name", "Class=""tableheader"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell(JuiButton(MyPageId & "B8", "Get All Devices That Have Been Setup in Your YoLink Account", "Using this button will present an authhorization screen to allow branelorSolutions (branelorMQTT) to collect the list of YoLink devices that have been setup in your account.  This can be done in lieu of listing the QR codes that the plugin is being asked to manage.", CLOUD_HTML), "Class=""tableroweven"" ", "4", "Left"))

            iProvider = 0
            Dim iCount As Integer = 0
            ' One row per stored QR code. YoLinkEntry names its box 'A' plus the position, the
            ' same position AcceptYoLinkEntry counts to find the key to replace.
            For Each s As String In YoLinkList.Keys
                sb.Append("<tr>")

                sb.Append(FormatCell(YoLinkEntry(iCount, s), arrProvider(iProvider), "1", "Left"))

                ' Now get details (id and name) of the YoLink device
                Dim value As String = YoLinkList(s)
                Dim id As String = ""
                Dim sDeviceName As String = ""
                If value <> "" Then

                    Dim k As String = "YoLink/" & value & "/report:data:type"
                    Dim rpt As New MqttReport
                    If MQTTReceiveDictionary.TryGetValue(k, rpt) Then
                        id = rpt.Payload
                    End If
                    k = "YoLink/" & value & "/report:data:name"
                    rpt = New MqttReport()
                    If MQTTReceiveDictionary.TryGetValue(k, rpt) Then
                        sDeviceName = rpt.Payload
                    End If
                End If

                sb.Append(FormatCell(value, arrProvider(iProvider), "1", "Left"))
                sb.Append(FormatCell(id, arrProvider(iProvider), "1", "Left"))
                sb.Append(FormatCell(sDeviceName, arrProvider(iProvider), "1", "Left"))

                iProvider = (iProvider + 1) Mod 2
                iCount += 1

                sb.Append("</tr>")
            Next


            ' Five blank QR boxes continue from the count, so three codes give boxes A3 to A7.
            For i As Integer = YoLinkList.Count To YoLinkList.Count + 4
                sb.Append("<tr>")
                sb.Append(FormatCell(YoLinkEntry(i, ""), arrProvider(iProvider), "1", "Left"))
                iProvider = (iProvider + 1) Mod 2
                sb.Append("</tr>")
            Next
            sb.Append("</table>")
            sb.Append("</td>")

            sb.Append("</table>")

            cfg.Append(sb.ToString)

            ' Voice Monkey - Google
            cfg.Append("</div>")
            sb.Clear()

            cfg.Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page3.tab' id='settings-page3'>")
            sb.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            sb.Append("<td>")
            sb.Append("<p><table  align='left' frame='void'><tr>")
            sb.Append(FormatCell("Voice Monkey", "Class=""tableheader"" ", "2", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Token", "Class=""tableroweven"" ", "1", "Left"))
            ' K and L post with no row, reaching the token and secret branches of the dispatcher.
            sb.Append(FormatCell(JuiPassword(MyPageId & "K", VoiceMonkey.gMonkeyToken, "50", "Enter token from voicemonkey.io dashboard", CLOUD_HTML), "Class=""tableroweven"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Secret Token", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiPassword(MyPageId & "L", VoiceMonkey.gMonkeySecret, "50", "Enter secret from voicemonkey.io dashboard", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</table>")
            sb.Append("</table>")
            sb.Append("</td>")
            sb.Append("</table>")

            cfg.Append(sb.ToString)

            ' Geofence    
            cfg.Append("</div>")
            sb.Clear()

            cfg.Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page4.tab' id='settings-page4'>")
            cfg.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            cfg.Append("<td>")
            cfg.Append("<p><table  align='left' frame='void'><tr>")

            cfg.Append(FormatCell("Geofence Location Name", "Class=""tableheader"" ", "1", "Left"))
            cfg.Append(FormatCell("Latitude", "Class=""tableheader"" ", "1", "Left"))
            cfg.Append(FormatCell("Longitude", "Class=""tableheader"" ", "1", "Left"))
            Dim sDistanceHdr As String
            ' The boundary label follows the global temperature scale, feet with Fahrenheit and
            ' metres otherwise; the stored distance is shown as it is.
            If gGlobalTempScaleF Then
                sDistanceHdr = "Boundary (ft)"
            Else
                sDistanceHdr = "Boundary (m)"
            End If
            cfg.Append(FormatCell(sDistanceHdr, "Class=""tableheader"" ", "1", "Left"))

            iProvider = 0
            iProviderMax = -1

            For Each r As GeoFence In GeoFenceList.Values
                cfg.Append("<tr>")
                Dim iRow As Integer = CInt(r.Row)
                If iRow > iProviderMax Then iProviderMax = iRow

                cfg.Append(FormatCell(GeofenceNameEntry(iRow, r.Name), arrProvider(iProvider), "1", "Left"))

                cfg.Append(FormatCell(GeofenceLatEntry(iRow, r.Lat.ToString), arrProvider(iProvider), "1", "Left"))
                cfg.Append(FormatCell(GeofenceLonEntry(iRow, r.Lon.ToString), arrProvider(iProvider), "1", "Left"))
                cfg.Append(FormatCell(GeofenceDistanceEntry(iRow, r.Distance.ToString), arrProvider(iProvider), "1", "Left"))

                iProvider = (iProvider + 1) Mod 2
                cfg.Append("</tr>")
            Next

            For i As Integer = iProviderMax + 1 To iProviderMax + 5
                cfg.Append("<tr>")

                cfg.Append(FormatCell(GeofenceNameEntry(i, ""), arrProvider(iProvider), "1", "Left"))
                cfg.Append(FormatCell(GeofenceLatEntry(i, ""), arrProvider(iProvider), "1", "Left"))
                cfg.Append(FormatCell(GeofenceLonEntry(i, ""), arrProvider(iProvider), "1", "Left"))
                cfg.Append(FormatCell(GeofenceDistanceEntry(i, ""), arrProvider(iProvider), "1", "Left"))

                iProvider = (iProvider + 1) Mod 2
                cfg.Append("</tr>")
            Next

            cfg.Append("</table>")
            cfg.Append("</td>")
            cfg.Append("</table>")

            cfg.Append("</div>")
            sb.Clear()


            ' Sense Server Tab

            cfg.Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page5.tab' id='settings-page5'>")
            sb.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            sb.Append("<td>")
            ' sense energy
            sb.Append("<p><table  align='left' frame='void'><tr>")
            sb.Append(FormatCell("Sense Energy Connect Parameters", "Class=""tableheader"" ", "2", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Email", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "M0", gSenseUsername, "50", "Enter email used to setup account with Sense Energy.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Password", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiPassword(MyPageId & "M1", gSensePassword, "50", "Enter password used to setup account with Sense Energy", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Polling Rate (milliseconds)", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "M2", gSensePollrate, "20", "Enter rate in milliseconds at which the Sense server will be polled For data.  Min And max are 10000 and 3600000 which is each minute and each hour.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Display Precision", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "M4", gSensePrecision, "20", "Enter number of digits of precions to show for wattage.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))

            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Disconnect", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiRadio(MyPageId & "M3", {"Connect To Sense Server", "Disconnect from Sense Server"}, gSenseDisconnect, "When setup, branelorMQTT will be requesting upates from Sense server at the specified polling rate unless disabled.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))

            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Additional Download", "Class=""tablerowodd"" ", "1", "Left"))

            Dim sbTemp As New Text.StringBuilder

            Dim arrEnable() As String = {"Devices", "Status", "Timeline"}
            ' Checkbox ids are M5 to M7, matching the iColumn - 5 index that AcceptSenseEntry
            ' uses.
            For i As Integer = 0 To gSenseEnable.Length - 1
                Dim j As String = (i + 5).ToString
                sbTemp.Append(JuiCheckbox(MyPageId & "M" & j, arrEnable(i), (gSenseEnable(i) = 1), "Enable download of this data from Sense server", CLOUD_HTML))
            Next

            sb.Append(FormatCell(sbTemp.ToString, "Class=""tablerowodd"" ", "1", "Left"))
            sbTemp = Nothing

            sb.Append("</tr></table>")

            sb.Append("</td>")
            sb.Append("</tr></table>")

            cfg.Append(sb.ToString)

            cfg.Append("</div>")
            sb.Clear()


            cfg.Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page6.tab' id='settings-page6'>")
            sb.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            sb.Append("<td>")
            ' Hubspace
            sb.Append("<p><table  align='left' frame='void'><tr>")
            sb.Append(FormatCell("Hubspace Connect Parameters", "Class=""tableheader"" ", "2", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Email", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "N0", gHubspaceUsername, "50", "Enter email used to setup account with Hubspace.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Password", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiPassword(MyPageId & "N1", gHubspacePassword, "50", "Enter password used to setup account with Hubspace", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Python Path", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "N2", gHubspacePythonPath, "50", "Enter path where python.exe is located including the name of executable python such as C:\Python37-32\python.exe", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Python Script Path", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "N3", gHubspaceScriptPath, "50", "Enter path where HubspaceRequest.py was placed such as C:\Python37-32\Scripts\HubspaceRequest.py", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Polling Rate (milliseconds)", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "N4", gHubspacePollrate, "20", "Enter rate in milliseconds at which the Hubspace server will be polled For data.  Each minute is 60000.  Each hour is 3600000. etc.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))

            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Disconnect", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiRadio(MyPageId & "N5", {"Connect To Hubspace Server", "Disconnect from Hubspace Server"}, gHubspaceDisconnect, "When setup, branelorMQTT will be requesting upates from Hubspace server at the specified polling rate unless disabled.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))

            sb.Append("</tr></table>")

            sb.Append("</td>")
            sb.Append("</tr></table>")

            cfg.Append(sb.ToString)

            cfg.Append("</div>")
            sb.Clear()

            ' Switchbot
            cfg.Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page7.tab' id='settings-page7'>")
            sb.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            sb.Append("<td>")
            ' Switchbot
            sb.Append("<p><table  align='left' frame='void'><tr>")
            sb.Append(FormatCell("Switchbot Connect Parameters", "Class=""tableheader"" ", "2", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Token", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "O0", gSwitchbotToken, "50", "Enter token from Switchbot App.  Go to Profile > Preference b) Tap App Version 10 times. Developer Options will show up c) Tap Developer Options d) Tap Get Token", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Secret Key", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiPassword(MyPageId & "O1", gSwitchbotSecret, "50", "Enter secret from Switchbot App.  Secret is obtained the same way as token.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Polling Rate (milliseconds)", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "O2", gSwitchbotPollrate, "20", "Enter rate in milliseconds at which the Switchbot server will be polled for data. Minimum interval is 100000 due to Switchbot server limit of 1000 requests per day.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("WAN-Visible Webhook URL", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "O3", gSwitchbotWebhook, "20", "Enter address to which Switchbot server will push event updates to HS.  This URL needs to be routable from the WAN to LAN on which HS resides.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Autocreate Verbosity", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiRadio(MyPageId & "O4", {"Minimum Operational Set", "All Available Properties"}, gSwitchbotAutocreate, "The Association table will contain all data returned from Switchbot. When branelorMQTT observes a Switchbot device it will create associaitons with HS for either all data available or just a subset the reflects the essential status.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")

            Dim sCount As String
            ' The disconnect label also shows the running client's request count for today, plus a
            ' warning once GetLimit is True.
            If oSwitchbot IsNot Nothing Then
                sCount = "<br>" & oSwitchbot.GetCount.ToString & " requests today"
                If oSwitchbot.GetLimit Then sCount &= "<br>over daily limit"
            Else
                sCount = ""
            End If

            sb.Append(FormatCell("Server Disconnect" & sCount, "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiRadio(MyPageId & "O5", {"Connect To Switchbot Server", "Disconnect from Switchbot Server"}, gSwitchbotDisconnect, "When setup, branelorMQTT will be requesting upates from Switchbot server at the specified polling rate unless disabled.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))

            sb.Append("</tr></table>")

            sb.Append("</td>")
            sb.Append("</tr></table>")

            cfg.Append(sb.ToString)

            cfg.Append("</div>")
            sb.Clear()

            ' TankUtility
            cfg.Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page8.tab' id='settings-page8'>")
            sb.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            sb.Append("<td>")
            sb.Append("<p><table  align='left' frame='void'><tr>")
            sb.Append(FormatCell("TankUtility Connect Parameters", "Class=""tableheader"" ", "2", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Email", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "P0", gTankUtilityUsername, "50", "Enter email used to setup account with TankUtility.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Password", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiPassword(MyPageId & "P1", gTankUtilityPassword, "50", "Enter password used to setup account with TankUtility.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Disconnect", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiRadio(MyPageId & "P3", {"Connect To TankUtility Server", "Disconnect from TankUtility Server"}, gTankUtilityDisconnect, "When setup, branelorMQTT will be requesting upates from TankUtility server at the specified polling rate unless disabled.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))

            sb.Append("</tr></table>")

            sb.Append("</td>")
            sb.Append("</tr></table>")

            cfg.Append(sb.ToString)

            cfg.Append("</div>")
            sb.Clear()


            cfg.Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page9.tab' id='settings-page9'>")
            sb.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            sb.Append("<td>")
            ' ECONET
            sb.Append("<p><table  align='left' frame='void'><tr>")
            sb.Append(FormatCell("Rheem EcoNet Connect Parameters", "Class=""tableheader"" ", "2", "Left"))

            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Email", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "U", gEcoNetUsername, "50", "Enter email used to setup account with Rheem EcoNet.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Password", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiPassword(MyPageId & "V", gEcoNetPassword, "50", "Enter password used to setup account with Rheem EcoNet.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Status Polling Milliseconds", "Class=""tablerowodd"" ", "0", "Left"))
            ' The timer box posts as Y, which AcceptEcoNetEntry treats as column 4.
            sb.Append(FormatCell(JuiTextBox(MyPageId & "Y", gEcoNetTimerMs, "50", "Time interval in milliseconds to request status.  Status is pushed when a change occurs due to equipment or HomeSeer control.  Status is not pushed from control performed by Rheem EcoNet App.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Disconnect", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiRadio(MyPageId & "W", {"Connect To EcoNet Server", "Disconnect from EcoNet Server"}, gEcoNetDisconnect, "When setup, branelorMQTT will be connected to the EcoNet server ready to accept status updates unless disabled.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))

            sb.Append("</tr></table>")

            sb.Append("</td>")
            sb.Append("</tr></table>")

            cfg.Append(sb.ToString)

            cfg.Append("</div>")
            sb.Clear()

            cfg.Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page10.tab' id='settings-page10'>")
            sb.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            sb.Append("<td>")
            ' Abode
            sb.Append("<p><table  align='left' frame='void'><tr>")
            sb.Append(FormatCell("Abode Connect Parameters", "Class=""tableheader"" ", "2", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Email", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "Q0", gAbodeUsername, "50", "Enter email used to setup account with Abode.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Password", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiPassword(MyPageId & "Q1", gAbodePassword, "50", "Enter password used to setup account with Abode.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))

            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Video Storage Path", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "Q4", gAbodeCamFolder, "50", "Enter path to folder where Cam caputures will be saved.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Refresh Devices", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiButton(MyPageId & "Q3", "Find & Refresh Panel Devices", "Press to find any newly added panel devices and refresh state of existing devices.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Disconnect", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiRadio(MyPageId & "Q2", {"Connect To Abode Server", "Disconnect from Abode Server"}, gAbodeDisconnect, "When fully setup, branelorMQTT will be accepting upates and providing control with Abode server.  When disabled no contact with the Abode server will exist.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))

            sb.Append("</tr></table>")

            sb.Append("</td>")
            sb.Append("</tr></table>")

            cfg.Append(sb.ToString)

            cfg.Append("</div>")
            sb.Clear()

            cfg.Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page11.tab' id='settings-page11'>")
            sb.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            sb.Append("<td>")
            ' Orbit
            sb.Append("<p><table  align='left' frame='void'><tr>")
            sb.Append(FormatCell("Orbit B-Hyve Connect Parameters", "Class=""tableheader"" ", "2", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Email", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "d0", gOrbitUsername, "50", "Enter email used to setup account with Orbit.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Password", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiPassword(MyPageId & "d1", gOrbitPassword, "50", "Enter password used to setup account with Orbit.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Refresh from Server", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiButton(MyPageId & "d4", "Refresh from Orbit Cloud Server", "Request from Orbit Server the Devices, Timelines and Landscape information.  Most current status is included in these responses.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))

            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Disconnect", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiRadio(MyPageId & "d3", {"Connect To Orbit Server", "Disconnect from Orbit Server"}, gOrbitDisconnect, "When fully setup, branelorMQTT will be accepting upates And providing control with Orbit server.  When disabled no contact with the Orbit server will exist.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr></table>")

            sb.Append("</td>")
            sb.Append("</tr><tr>")
            sb.Append("<td>")

            ' Hydrawise
            sb.Append("<p><table  align='left' frame='void'><tr>")
            sb.Append(FormatCell("Hunter Hydrawise Connect Parameters", "Class=""tableheader"" ", "2", "Left"))

            Dim name As String
            Dim password As String
            ' Runs one past the last account so an empty pair is offered for a new one, and stops
            ' after the first blank email, so at most one empty pair shows. Two accounts give
            ' boxes f00 and f10, f01 and f11, then a blank f02 and f12.
            For i As Integer = 0 To gArrHydrawiseUsername.Length
                If i = gArrHydrawiseUsername.Length Then
                    name = ""
                    password = ""
                Else
                    name = gArrHydrawiseUsername(i)
                    password = gArrHydrawisePassword(i)
                End If

                sb.Append("</tr><tr>")
                sb.Append(FormatCell("Account " & (i + 1).ToString & " Email", "Class=""tablerowodd"" ", "1", "Left"))
                sb.Append(FormatCell(JuiTextBox(MyPageId & "f0" & i.ToString, name, "50", "Enter email used to setup account with Hydrawise.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
                sb.Append("</tr><tr>")
                sb.Append(FormatCell("Account " & (i + 1).ToString & " Password", "Class=""tablerowodd"" ", "1", "Left"))
                sb.Append(FormatCell(JuiPassword(MyPageId & "f1" & i.ToString, password, "50", "Enter password used to setup account with Hydrawise.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
                If name = "" Then Exit For
            Next

            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Additional Properties", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiRadio(MyPageId & "f4", {"Exclude from Association Table", "Include in Association Table"}, gHydrawiseExtra, "Additional information is available from Hydrawise server that is not included in HS Devices that are automatically created.  This selection will put these in the Association Table for user association to HS as desired.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))

            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Disconnect", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiRadio(MyPageId & "f3", {"Connect To Hydrawise Server", "Disconnect from Hydrawise Server"}, gHydrawiseDisconnect, "When fully setup, branelorMQTT will be accepting upates And providing control with Hydrawise server.  When disabled no contact with the Hydrawise server will exist.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))

            ' HydrawsieChartDiv starts as a blank placeholder that the chart buttons f8, f9, fa
            ' and fb fill through AcceptHydrawiseEntry.
            Dim sChart As New Text.StringBuilder
            sChart.Append("</tr><tr>")

            sChart.Append("<td colspan=2>")
            sChart.Append("<p><table  align='center' frame='void'><tr>")
            sChart.Append("<div id='")
            sChart.Append("HydrawsieChartDiv")
            sChart.Append("'>")
            sChart.Append("&nbsp;")
            sChart.Append("</div>")
            sChart.Append("</tr></table>")
            sChart.Append("</td>")
            sChart.Append("</tr><tr>")

            sChart.Append("<td colspan=2>")
            sChart.Append("<p><table  align='center' frame='void'><tr>")
            sChart.Append(FormatCell(JuiButton(MyPageId & "f8", "1 Week Flow", "Show chart for past one week zone flow", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Center"))
            sChart.Append(FormatCell(JuiButton(MyPageId & "f9", "2 Week Flow", "Show chart for past two week zone flow", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Center"))
            sChart.Append(FormatCell(JuiButton(MyPageId & "fa", "4 Week Flow", "Show chart for past four week zone flow", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Center"))
            sChart.Append(FormatCell(JuiButton(MyPageId & "fb", "8 Week Flow", "Show chart for past eight week zone flow", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Center"))
            sChart.Append("</tr></table>")
            sChart.Append("</td>")
            sb.Append(sChart.ToString)
            sChart = Nothing
            sb.Append("</tr></table>")

            sb.Append("</td>")
            sb.Append("</tr></table>")

            cfg.Append(sb.ToString)

            cfg.Append("</div>")
            sb.Clear()


            cfg.Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page12.tab' id='settings-page12'>")
            sb.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            sb.Append("<td>")
            ' Solar
            sb.Append("<p><table  align='left' frame='void'><tr>")
            sb.Append(FormatCell("Solar Setup Parameters", "Class=""tableheader"" ", "2", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Solcast Resource Id", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "e0", gSolarResourceID, "50", "Enter resource Id from Solcast account.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Solcast API Key", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "e3", gSolarApiKey, "50", "API Key associated with Solcast account.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))

            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Solcast Daily Download Quota", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "e4", gSolarQuota, "50", "Maximum number of daily downloads allowed on your Solcast rate plan.  Maximum download rate used by branelorMQTT is 30 minute interval or quota of 52 with 10% margin.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))

            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Solar Assistant MQTT Server IP", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "e1", gSolarMQTTIP, "50", "Enter IP of Solar_Assistant MQTT Server.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Solar Connections", "Class=""tableroweven"" ", "1", "Left"))
            sb.Append(FormatCell(JuiRadio(MyPageId & "e2", {"Connect to Solcast and Solar_Assistant Servers", "Disconnect from Solcast and Solar_Assistant Servers"}, gSolarDisconnect, "Enable or disable communication with the Solar Energy Servers.", CLOUD_HTML), "Class=""tableroweven"" ", "1", "Left"))
            sb.Append("</table>")

            sb.Append("</td>")
            sb.Append("</table>")

            cfg.Append(sb.ToString)

            cfg.Append("</div>")
            sb.Clear()

            ' NuHeat
            cfg.Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page13.tab' id='settings-page13'>")
            sb.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            sb.Append("<td>")

            sb.Append("<p><table  align='left' frame='void'><tr>")
            sb.Append(FormatCell("NuHeat Thermostat Connect Parameters", "Class=""tableheader"" ", "2", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Email", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "c0", gNuHeatUsername, "50", "Enter email used to setup account with NuHeat.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Password", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiPassword(MyPageId & "c1", gNuHeatPassword, "50", "Enter password used to setup account with NuHeat.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("House(s) Id (semicolon-separated)", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "c4", gNuHeatSerialNumber, "50", "Enter numeric Id of House Id for thermostat.  Use semicolon to separate multiple thermostats.  Id can be obtained from NuHeat account browser page or App.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Polling Rate (milliseconds)", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "c2", gNuHeatPollrate, "20", "Enter rate in milliseconds at which the NuHeat server will be polled For data.  Min And max are 10000 and 3600000 which is each minute and each hour.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Disconnect", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiRadio(MyPageId & "c3", {"Connect to NuHeat Server", "Disconnect from NuHeat Server"}, gNuHeatDisconnect, "When setup, branelorMQTT will be requesting updates from NuHeat server at the specified polling rate unless disabled.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr></table>")
            sb.Append("</td>")
            sb.Append("</tr></table>")


            ' Nexia
            sb.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            sb.Append("<td>")

            sb.Append("<p><table  align='left' frame='void'><tr>")
            sb.Append(FormatCell("Nexia/ASAir/Trane Thermostat Connect Parameters", "Class=""tableheader"" ", "2", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Email", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "h0", gNexiaUsername, "50", "Enter email used to setup account with Nexia.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Password", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiPassword(MyPageId & "h1", gNexiaPassword, "50", "Enter password used to setup account with Nexia.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("House(s) Id (semicolon-separated)", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "h4", gNexiaSerialNumber, "50", "Enter numeric Id of House for thermostats.  Use semicolon to separate multiple Houses.  Id can be obtained from Nexia account browser page or App.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")

            sb.Append(FormatCell("Brand", "Class=""tablerowodd"" ", "1", "Left"))
            ' The brand radio takes gArrNexiaBrand as its options and CInt(gNexiaBrand) as the
            ' selected index. The connect labels below name the same brand.
            sb.Append(FormatCell(JuiRadio(MyPageId & "h5", gArrNexiaBrand, CInt(gNexiaBrand), "Access to the cloud server depends upon the brand of thermostat.  Select the appropriate brand.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Polling Rate (milliseconds)", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "h2", gNexiaPollrate, "20", "Enter rate in milliseconds at which the Nexia server will be polled For data.  Min And max are 10000 and 3600000 which is each minute and each hour.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Disconnect", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiRadio(MyPageId & "h3", {"Connect to " & gArrNexiaBrand(CInt(gNexiaBrand)) & " Server", "Disconnect from " & gArrNexiaBrand(CInt(gNexiaBrand)) & " Server"}, gNexiaDisconnect, "When setup, branelorMQTT will be requesting updates from server at the specified polling rate unless disabled.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))

            sb.Append("</tr></table>")
            sb.Append("</td>")
            sb.Append("</tr></table>")

            ' Carrier
            sb.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            sb.Append("<td>")

            sb.Append("<p><table  align='left' frame='void'><tr>")
            sb.Append(FormatCell("Carrier/Bryant/Ion Thermostat Connect Parameters", "Class=""tableheader"" ", "2", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Email", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "i0", gCarrierUsername, "50", "Enter email used to setup account with Carrier/Bryant/Ion.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Password", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiPassword(MyPageId & "i1", gCarrierPassword, "50", "Enter password used to setup account with Carrier/Bryant/Ion.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Python Path", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "i4", gCarrierPythonPath, "50", "Enter path where python.exe is located including the name of executable python such as C:\Python37-32\python.exe", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Python Script Path", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "i5", gCarrierScriptPath, "50", "Enter path where CarrierRequest.py was placed such as C:\Python37-32\Scripts\CarrierRequest.py", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Polling Rate (milliseconds)", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "i2", gCarrierPollrate, "20", "Enter rate in milliseconds at which the Carrier/Bryant/Ion server will be polled For data.  Min And max are 10000 and 3600000 which is each minute and each hour.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Disconnect", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiRadio(MyPageId & "i3", {"Connect to Carrier/Bryant/Ion Server", "Disconnect from Carrier/Bryant/Ion Server"}, gCarrierDisconnect, "When setup, branelorMQTT will be requesting updates from Carrier server at the specified polling rate unless disabled.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr></table>")
            sb.Append("</td>")
            sb.Append("</tr></table>")

            cfg.Append(sb.ToString)
            cfg.Append("</div>")
            sb.Clear()

            ' Omnilogic
            cfg.Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page14.tab' id='settings-page14'>")
            sb.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            sb.Append("<td>")

            sb.Append("<p><table  align='left' frame='void'><tr>")
            sb.Append(FormatCell("Hayward Omnilogic Connect Parameters", "Class=""tableheader"" ", "2", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Email", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "j0", gOmnilogicUsername, "50", "Enter email used to setup account with Hayward Omnilogic.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Account Password", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiPassword(MyPageId & "j1", gOmnilogicPassword, "50", "Enter password used to setup account with Hayward Omnilogic", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Python Path", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "j4", gOmnilogicPythonPath, "50", "Enter path where python.exe is located including the name of executable python such as C:\Python37-32\python.exe", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Python Script Path", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "j5", gOmnilogicScriptPath, "50", "Enter path where OmnilogicRequest.py was placed such as C:\Python37-32\Scripts\OmnilogicRequest.py", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Polling Rate (milliseconds)", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiTextBox(MyPageId & "j2", gOmnilogicPollrate, "20", "Enter rate in milliseconds at which the Omnilogic/Bryant/Ion server will be polled for data.  Min And max are 10000 and 3600000 which is each minute and each hour.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr><tr>")
            sb.Append(FormatCell("Server Disconnect", "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append(FormatCell(JuiRadio(MyPageId & "j3", {"Connect to Omnilogic Server", "Disconnect from Omnilogic Server"}, gOmnilogicDisconnect, "When setup, branelorMQTT will be requesting updates from Omnilogic server at the specified polling rate unless disabled.", CLOUD_HTML), "Class=""tablerowodd"" ", "1", "Left"))
            sb.Append("</tr></table>")
            sb.Append("</td>")
            sb.Append("</tr></table>")

            cfg.Append(sb.ToString)
            cfg.Append("</div>")

            cfg = Nothing

        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "Cloud FormatScreen", ex)
        End Try
    End Sub

    Private Function YoLinkEntry(ByVal iRow As Integer, ByVal sQRCode As String) As String
        ' Id 'A' plus the row posts to AcceptYoLinkEntry, which ignores any non-empty code that is
        ' not 32 characters.
        Return JuiTextBox(MyPageId & "A" & iRow.ToString, sQRCode, "40", "32 character code obtained by scanning QR Code on YoLink device", CLOUD_HTML)
    End Function

    ''' <summary>
    ''' The IP box always shows. The poll box shows only when polling is allowed and an IP exists,
    ''' and the endpoint box only once the poll value is numeric.
    ''' </summary>
    Private Function HttpIPandPollEntry(ByVal iRow As Integer, ByVal sIP As String, ByVal sPoll As String, ByVal sEndPoint As String, ByVal bIncludePoll As Boolean) As String
        Dim sb As New Text.StringBuilder
        sb.Append("URL")
        sb.Append(HttpIPEntry(iRow, sIP))
        If bIncludePoll AndAlso sIP <> "" Then
            sb.Append("<br>Poll (milliseconds)<br>")
            sb.Append(HttpPollEntry(iRow, sPoll))
            If IsNumeric(sPoll) Then
                sb.Append("<br>Polling Endpoint")
                sb.Append(HttpEndpointEntry(iRow, sEndPoint))
            End If
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' With AUTH_SECRETKEY only the secret box shows. Otherwise the header boxes come first, then
    ''' the oAuth2 URL and payload, a user:pass box for AUTH_BASIC, or a token box for any other
    ''' mode. Secret, user:pass and token all use id S, so each lands in the same user/pass field.
    ''' </summary>
    Private Function HttpHeaderAndUserEntry(ByVal iRow As Integer, ByVal sHeader As String, ByVal sUserPass As String, ByVal soAuthURL As String, ByVal soAuthPayload As String, ByVal bIncludeHeaderOrUser As Boolean, ByVal iAuth As Integer) As String
        Dim sb As New Text.StringBuilder
        If bIncludeHeaderOrUser Then

            If iAuth = AUTH_SECRETKEY Then
                sb.Append("Secret Key<br>")
                sb.Append(HttpUserPassEntry(iRow, sUserPass))
            Else
                sb.Append("Header<br>")
                sb.Append(HttpHeaderEntry(iRow, sHeader, bIncludeHeaderOrUser))
                If iAuth = AUTH_OAUTH2 Then
                    sb.Append("<br>oAuth2 URL and Data Payload<br>")
                    sb.Append(HttpoAuth2Entry(iRow, soAuthURL, soAuthPayload))
                ElseIf iAuth = AUTH_BASIC Then
                    sb.Append("<br>Username:Password<br>")
                    sb.Append(HttpUserPassEntry(iRow, sUserPass))
                Else
                    sb.Append("<br>Token<br>")
                    sb.Append(HttpUserPassEntry(iRow, sUserPass))
                End If
            End If

            Return sb.ToString
        Else
            Return "&nbsp;"
        End If
    End Function

    Private Function HttpIPEntry(ByVal iRow As Integer, ByVal sIP As String) As String
        Return JuiTextBox(MyPageId & "C" & iRow.ToString, sIP, "50", "Used as the address to establish connection.  HTTP protocols normally start with 'http://' or 'https://'.  UDP protocols and TCP normally start without protocol prefix.  WebHook protocol normally start with 'ws://'", CLOUD_HTML)
    End Function

    Private Function HttpUserPassEntry(ByVal iRow As Integer, ByVal sUserPass As String) As String
        Return JuiPassword(MyPageId & "S" & iRow.ToString, sUserPass, "30", "Secret Key for UDP; Username and password separated by colon for Basic Authentication (.e.g. myuser:mypass);  Token when Token or Bearer authentication is selected.", CLOUD_HTML)
    End Function

    Private Function HttpoAuth2Entry(ByVal iRow As Integer, ByVal soAuthURL As String, ByVal soAuthPayload As String) As String
        Dim sOut As String
        Dim sb As New Text.StringBuilder
        sb.Append(JuiTextBox(MyPageId & "Z" & iRow.ToString, soAuthURL, "30", "URL to be used when authentication is needed per oAuth2 authencation method.  A token will be returned with a call to this URL from which subsequent access to the primary URL can be made using this token for authentication.", CLOUD_HTML))
        sb.Append("<br>")
        sb.Append(JuiPassword(MyPageId & "a" & iRow.ToString, soAuthPayload, "30", "JSON text with the parameters necessary to perform authentication.  Included will be the client token, client secret, grant type, and typically username and password. An example is {""grant_type"":""password"",""client_id"":""12345"",""client_secret"":""ABCDE"",""username"":""xxx@gmail.com"",""password"":""xxxxx""}", CLOUD_HTML))
        sOut = sb.ToString
        Return sOut
    End Function

    Private Function HttpEndpointEntry(ByVal iRow As Integer, ByVal sEndpoint As String) As String
        Return JuiTextBox(MyPageId & "T" & iRow.ToString, sEndpoint, "30", "Endpoint to add as suffix to URL IP when polling for updates.  Alternately if text ends in .pub then it is a publication list file in \data\branelorMQTT subfolder that can containe one or more endpoints.", CLOUD_HTML)
    End Function

    Private Function HttpPollEntry(ByVal iRow As Integer, ByVal sPoll As String) As String
        Return JuiTextBox(MyPageId & "D" & iRow.ToString, sPoll, "10", "Enter Input polling interval in milliseconds if periodic requests to this URL is desired.  If this URL is setup to be used only from Device change requests from HS then set to 0.", CLOUD_HTML)
    End Function

    Private Function HttpProtocolEntry(ByVal iRow As Integer, ByVal iProtocol As Integer, ByVal bNonBlankIP As Boolean) As String
        If bNonBlankIP Then
            ' The radio's option order must follow the protocol numbers, because iProtocol is
            ' passed straight in as the selected index.
            Return JuiRadio(MyPageId & "E" & iRow.ToString, {"GET", "POST", "UDP", "WebSocket", "TCP In Webhook"}, CInt(iProtocol.ToString), "Select protocol to use when communicating to the server.  GET is command/response and uses URL querystring to send data.  POST is command/response and uses body to send data.  UDP uses datagram and can be listen-only. WS listens as a WebSocket request.  TCP In Webhook listens on specified NIC IP and port.", CLOUD_HTML)
        Else
            Return "&nbsp;"
        End If
    End Function

    Private Function HttpAuthEntry(ByVal iRow As Integer, ByVal iProtocol As Integer, ByVal bNonBlankIP As Boolean) As String
        If bNonBlankIP Then
            Dim sb As New Text.StringBuilder
            ' iProtocol here holds the auth mode, used as the radio index. OAuth2 adds the New JWT
            ' button, id b, which AcceptHttpURLEntry treats as column 9.
            sb.Append(JuiRadio(MyPageId & "R" & iRow.ToString, {"None", "Basic", "Token", "Bearer", "Digest", "OAuth2"}, CInt(iProtocol.ToString), "Select authorization approach.  This will be included in the Headers as requred with the Authentication key.", CLOUD_HTML))
            If iProtocol = AUTH_OAUTH2 Then
                sb.Append("<br>")
                sb.Append(JuiButton(MyPageId & "b" & iRow.ToString, "New JWT", "Manually generate a new oAuth2 token.  This is not normally needed as tokens are monitored for expiration and new tokens generated before they expire.", CLOUD_HTML))
            End If

            Return sb.ToString
        Else
            Return "&nbsp;"
        End If
    End Function

    Private Function HttpScriptEntry(ByVal iRow As Integer, ByVal sScript As String, ByVal sCertificate As String, ByVal bIncludeScript As Boolean) As String
        ' Listening rows reuse two fields: F with no index is the script, stored in the header
        ' slot, and S is the certificate file, stored in the user/pass slot.
        If Not bIncludeScript Then Return "&nbsp;"

        Dim sCertstring As String = "File name including path to location of the .crt certificate file"
        Dim sList As String = "Script (e.g. TCPscript.vb located in \scripts subfolder) to be called that accepts two parameters (URL,ReceivedText of the input stream record) and returns a string for any response that should be delivered on same stream.  A empty string is not returned in the stream."
        Return "Response Script<br>" & JuiTextBox(MyPageId & "F" & iRow.ToString, sScript, "50", sList, CLOUD_HTML) & "Certificate File for SSL<br>" & JuiTextBox(MyPageId & "S" & iRow.ToString, sCertificate, "50", sCertstring, CLOUD_HTML)
    End Function

    ''' <summary>
    ''' Drops blanks and repeats, then keeps one empty box at the end for a new header. For row 3,
    ''' 'A:1||A:1|B:2' gives boxes F3,0 holding 'A:1', F3,1 holding 'B:2' and an empty F3,2. Typing
    ''' into the last box posts index 2, which AcceptHttpURLEntry appends.
    ''' </summary>
    Private Function HttpHeaderEntry(ByVal iRow As Integer, ByVal sHeader As String, ByVal bIncludeHeaders As Boolean) As String
        If Not bIncludeHeaders Then
            Return "&nbsp;"
        End If

        Dim sList As String
        Dim arrHeaders() As String
        If sHeader <> "" Then
            arrHeaders = sHeader.Split("|")


            Dim lst As New List(Of String)

            ' check to see if sheaders contains multiples and or blanks...clean up if so
            ' Rebuild without blanks
            For i As Integer = 0 To arrHeaders.Length - 1
                If Not lst.Contains(arrHeaders(i)) AndAlso arrHeaders(i) <> "" Then lst.Add(arrHeaders(i))
            Next

            ' ReDim to lst.Count gives Count + 1 slots, and the last slot is the one left empty
            ' for the new box.
            ReDim arrHeaders(lst.Count)
            Dim j As Integer = 0
            For Each s In lst
                arrHeaders(j) = s
                j += 1
            Next

            arrHeaders(arrHeaders.Length - 1) = ""
        Else
            ReDim arrHeaders(0)
            arrHeaders(0) = ""
        End If


        Dim sbHeader As New Text.StringBuilder
        sList = "Default headers are Content-Type:application/x-www-form-urlencoded, Accept:*/*, User-Agent:branelorMQTT, KeepAlive:True, Timeout:5000, Accept-Encoding:identity;q=1.0,*;q=0.  Enter additional headers or redefine any default with syntax key:value"
        Dim bIncludeHeader As Boolean = True
        For i As Integer = 0 To arrHeaders.Length - 1
            ' Each box id carries the row and, after a comma, its slot index, which
            ' AcceptHttpURLEntry reads as iHeader.
            sbHeader.Append(JuiTextBox(MyPageId & "F" & iRow.ToString & "," & i.ToString, arrHeaders(i), "50", sList, CLOUD_HTML))
        Next

        Return sbHeader.ToString
    End Function

    Private Function GeofenceNameEntry(ByVal iRow As Integer, ByVal sName As String) As String
        Return JuiTextBox(MyPageId & "G" & iRow.ToString, sName, "10", "Enter name to assigne to this waypoint location.  Distance and Here-Away subtopics will be created under this name.", CLOUD_HTML)
    End Function

    Private Function GeofenceLatEntry(ByVal iRow As Integer, ByVal sLat As String) As String
        Return JuiTextBox(MyPageId & "H" & iRow.ToString, sLat, "15", "Enter latitude of this location.", CLOUD_HTML)
    End Function

    Private Function GeofenceLonEntry(ByVal iRow As Integer, ByVal sLon As String) As String
        Return JuiTextBox(MyPageId & "I" & iRow.ToString, sLon, "15", "Enter longitude of this location.", CLOUD_HTML)
    End Function

    Private Function GeofenceDistanceEntry(ByVal iRow As Integer, ByVal sDistance As String) As String
        Return JuiTextBox(MyPageId & "J" & iRow.ToString, sDistance, "10", "Enter distance from location that establishes geofence boundary.  20% hysteresis margin is used when determining here vs. away.", CLOUD_HTML)
    End Function

End Class
