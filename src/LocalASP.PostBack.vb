Imports Broadlink.NET
Imports System.Web
Imports System.IO

Partial Class LocalASP

    ''' <summary>
    ''' Decodes one postback and routes it through three stages. The first key carrying the MyPageId
    ''' prefix supplies ID and value. ID then goes either to the Broadlink IP rows or to the
    ''' per-unit Broadlink handlers, then to the other Broadlink IDs handled here, and finally to a
    ''' dispatch on the first character of ID for the other device pages. Each later stage runs only
    ''' while broadlinkHandled is still False, so an ID claimed earlier never reaches the letter
    ''' dispatch.
    ''' </summary>
    Public Sub postBackProcThread(ByVal data As String)

        'Examine the data that we got back from the client, parse it and act on it.
        ' all the keys will be prefixed with idx_ as to avoid  conflict with other plugins running in the system
        ' the data will be on the form idx_=<id>&idx_<key1>=val1&idx_<key2>=val2&idx_<keyN>=valN&<non id data>
        'Note that this routine can also be called locally.


        Dim collection As System.Collections.Specialized.NameValueCollection
        ' Stays empty when no key qualifies, which makes the sub return at the ID check below.
        Dim ID As String = ""
        Dim value As String = ""


        ' Every failure below, such as a non-numeric value passed to CInt or an index past an
        ' array end, lands in the Catch. The Catch logs it with the raw data and returns without
        ' rethrowing.
        Try
            ' Stamped on every call before parsing, so it records the call even when no key
            ' matches or parsing fails.
            dPostbackDate = Now
            ' ParseQueryString turns a raw + into a space, so each + is first swapped for a tilde,
            ' and the tilde is turned back into + when the value is read. Percent-encoded
            ' characters are decoded as usual, and keys keep the tilde.
            collection = HttpUtility.ParseQueryString(Replace(data, "+", Chr(126)))

            ' Only the first key carrying the MyPageId prefix is used; later pairs in the same
            ' postback are ignored.
            For Each key As String In collection
                ' ParseQueryString gives a Nothing key to a segment without an equals sign.
                If key Is Nothing Then Continue For
                If key = "id" Then Continue For

                ' A key no longer than the prefix would leave an empty ID, so only keys with at
                ' least one character after MyPageId pass. This also guarantees that ID has a
                ' first character for the letter dispatch.
                If key.Length <= MyPageId.Length Then Continue For

                If key.StartsWith(MyPageId) Then
                    ' For example, the key MyPageId & "BroadlinkIP2" gives the ID "BroadlinkIP2".
                    ID = key.Substring(MyPageId.Length)
                    ' If the key occurs more than once, NameValueCollection returns all its values
                    ' joined by commas.
                    value = collection(key).Replace(Chr(126), "+")
                    Exit For
                End If

            Next

            If ID = "" Then Exit Sub

            ' Polling request: each table is rebuilt and pushed only when its list count differs
            ' from the count cached at the last push, so a poll with no change sends nothing. The
            ' ID still passes through the Broadlink stage and the letter dispatch below.
            If ID = "updatecounts" Then
                If iNumerOfEspresenseRooms <> Espresense.EspresenseRoomList.Count Then
                    iNumerOfEspresenseRooms = Espresense.EspresenseRoomList.Count
                    AjaxUpdate("EspresenseRoomDiv", MakeRoomTable())
                End If
                If iNumberOfEspresnseFingerprints <> Espresense.EspresenseDeviceList.Count Then
                    iNumberOfEspresnseFingerprints = Espresense.EspresenseDeviceList.Count
                    AjaxUpdate("EspresenseFingerprintDiv", MakeFingerprintTable())
                End If

            Else
                ' Any other postback clears the discovery feedback of each Broadlink row, so
                ' gArrDiscoveryFeedback must be at least as long as gArrBroadlinkIP here.
                For i = 0 To gArrBroadlinkIP.Length - 1
                    gArrDiscoveryFeedback(i) = ""
                Next
            End If

            Dim broadlinkHandled As Boolean = False
            ' IP field edits. Row 0 has no suffix, so "BroadlinkIP" is row 0 and "BroadlinkIP3" is
            ' row 3.
            If ID.StartsWith("BroadlinkIP") Then
                Dim row As Integer
                If ID = "BroadlinkIP" Then
                    row = 0
                Else
                    ' The suffix is converted to Integer implicitly; a non-numeric suffix raises
                    ' an exception that the outer Catch logs.
                    row = ID.Substring("BroadlinkIP".Length)
                End If
                broadlinkHandled = True
                ' A row equal to the length is the trailing blank row, one past the last stored
                ' address. The feedback array grows to cover it. A blank value changes nothing
                ' else, while a filled one needs RedimBroadlink(row) to make index row valid
                ' before the write.
                If row = gArrBroadlinkIP.Length Then
                    ReDim Preserve gArrDiscoveryFeedback(row)
                    gArrDiscoveryFeedback(row) = ""

                    If value = "" Then
                        'Ignore extra blank row
                    Else
                        'Additional row added on page by user
                        RedimBroadlink(row)
                        gArrBroadlinkIP(row) = value
                    End If
                ElseIf gArrBroadlinkIP.Length > 1 Then
                    ' Last stored row: clearing it passes Length - 2 to RedimBroadlink, one less
                    ' than the current upper bound, matching the upper-bound argument used when a
                    ' row is added.
                    If row = gArrBroadlinkIP.Length - 1 Then
                        ' last row edited on screen
                        If value = "" Then
                            If gArrBroadlinkIP.Length - 1 >= 0 Then
                                RedimBroadlink(gArrBroadlinkIP.Length - 2)
                            End If
                        Else
                            gArrBroadlinkIP(row) = value
                        End If


                    ElseIf gArrBroadlinkIP.Length > row Then
                        If value = "" Then
                            ' scroll up through rows past this one
                            For i = row To gArrBroadlinkIP.Length - 2
                                gArrBroadlinkIP(i) = gArrBroadlinkIP(i + 1)
                            Next
                            RedimBroadlink(gArrBroadlinkIP.Length - 2)

                        Else
                            gArrBroadlinkIP(row) = value
                        End If

                    End If
                Else
                    ' first row on screen, first entry
                    If oBroadlinkUI(0) Is Nothing Then
                        ' Unit 0 gets its UI object here because the per-unit loop below is
                        ' skipped for IP edits.
                        oBroadlinkUI(0) = New BroadlinkUI(0)
                    End If
                    ' With at most one entry stored, the value goes into row 0 whatever the row
                    ' number, and then RedimBroadlink(1) is called.
                    gArrBroadlinkIP(0) = value
                    RedimBroadlink(1)
                End If

                Dim IpList(gArrBroadlinkIP.Length - 1) As Object
                If gArrBroadlinkIP(gArrBroadlinkIP.Length - 1) = "" Then
                    If IpList.Length > 1 Then
                        ReDim IpList(IpList.Length - 2)
                    End If
                End If
                For i = 0 To IpList.Length - 1
                    IpList(i) = gArrBroadlinkIP(i)
                Next

                hs.SaveINISetting("General", "BroadlinkEndPoint", Chr(34) & Join(IpList, ";") & Chr(34), MQTT_INI_FILE)
                ' Every row through gBroadlinkIpMaxRow inclusive is refreshed after the save; this
                ' bound is a separate variable from the array length.
                For i = 0 To gBroadlinkIpMaxRow
                    BroadlinkUpdateIP(i)
                Next

            Else
                Dim BroadlinkIndex As String
                ' Non-IP IDs are offered to each Broadlink unit. The suffix for row 0 is empty and
                ' for row i is i, the same numbering the IP fields use.
                For i = 0 To gArrBroadlinkIP.Length - 1
                    If i = 0 Then
                        BroadlinkIndex = ""
                    Else
                        BroadlinkIndex = i.ToString
                    End If


                    ' A UI object is created only for a row with a stored address. A newly created
                    ' unit receives the same postback twice, once here and once in the call below.
                    If oBroadlinkUI(i) Is Nothing Then
                        If gArrBroadlinkIP(i) <> "" Or ID = "BroadlinkIP" & BroadlinkIndex Then
                            oBroadlinkUI(i) = New BroadlinkUI(i)
                            oBroadlinkUI(i).BroadlinkPostBack(ID, value, Me) 'Required to update state of enable checkboxes
                        End If
                    End If
                    If oBroadlinkUI(i) IsNot Nothing Then
                        ' Or, unlike OrElse, evaluates both sides, so every unit sees the postback
                        ' even after an earlier unit has claimed it. The flag ends True if any
                        ' unit returned True.
                        broadlinkHandled = broadlinkHandled Or oBroadlinkUI(i).BroadlinkPostBack(ID, value, Me)
                    End If
                Next
            End If

            ' Broadlink IDs that no unit claimed are handled here, using the active unit and the
            ' shared appliance and library selection.
            If broadlinkHandled = False Then
                If ID = "Broadlink_Filename" Then
                    BroadlinkFeedback("")
                    BroadlinkCodeName(value)
                    broadlinkHandled = True
                ElseIf ID = "Broadlink_Appliance" Then
                    BroadlinkFeedback("")
                    BroadlinkApplianceName(value)
                    broadlinkHandled = True
                ElseIf ID = "Broadlink_Play_Code" Then
                    ' Replays the last learned code through the active unit. This branch returns
                    ' at once, skipping the letter dispatch and the cleanup at the end of the sub.
                    If sLastLearnedCode <> "" Then
                        BroadlinkFeedback("")
                        oBroadlinkUI(gBroadlinkActiveUnit).BroadlinkPlayCodeAsync(sLastLearnedCode)
                    Else
                        BroadlinkFeedback("Last learned code not available")
                    End If
                    Exit Sub
                ElseIf ID = "BroadlinkAutoAssignment" Then
                    ' TryParse leaves 0 in the global when value is not a whole number, while the
                    ' INI file still receives the raw text.
                    Integer.TryParse(value, gBroadlinkAutoAssignment)
                    hs.SaveINISetting("General", "BroadlinkAutoAssignment", Chr(34) & value & Chr(34), MQTT_INI_FILE)
                    broadlinkHandled = True

                ElseIf ID = "BroadlinkManualIRAssignment" Then
                    ' The manual assignments use gBroadlinkActiveUnit as an index into the address
                    ' list, so the active unit must be a stored row. The IR or RF prefix joined to
                    ' the appliance name forms the name passed to AssignCode.
                    AssignCode("IR/" & gBroadlinkApplianceName, IPOnly(gArrBroadlinkIP(gBroadlinkActiveUnit)))
                    broadlinkHandled = True

                ElseIf ID = "BroadlinkManualRFAssignment" Then
                    AssignCode("RF/" & gBroadlinkApplianceName, IPOnly(gArrBroadlinkIP(gBroadlinkActiveUnit)))
                    broadlinkHandled = True

                ElseIf ID = "BroadlinkHSModel" Then
                    ' The previous model is kept so SwapHSModel runs only when the parsed value
                    ' actually changes; sending the same model again only rewrites the INI entry.
                    Dim oldValue As Integer = gBroadlinkHSModel
                    Integer.TryParse(value, gBroadlinkHSModel)
                    hs.SaveINISetting("General", "BroadlinkHSModel", Chr(34) & value & Chr(34), MQTT_INI_FILE)
                    If oldValue <> gBroadlinkHSModel Then
                        SwapHSModel()
                    End If
                    broadlinkHandled = True

                ElseIf ID = "BroadlinkManualRemove" Then
                    RemoveCode(gBroadlinkApplianceName)
                    broadlinkHandled = True

                ElseIf ID = "BroadlinkActiveUnit" Then
                    ' The active unit is parsed and saved without a range check, and later play
                    ' and assignment requests index the unit and address arrays with it.
                    Integer.TryParse(value, gBroadlinkActiveUnit)
                    hs.SaveINISetting("General", "BroadlinkActiveUnit", Chr(34) & value & Chr(34), MQTT_INI_FILE)
                    broadlinkHandled = True


                ElseIf ID = "Broadlink_Import" Then
                    BroadlinkFeedback("")
                    BroadlinkImport(value)
                    broadlinkHandled = True

                ElseIf ID = "BroadlinkSSID" Then
                    ' SSID, password and security mode are held only in memory until the join
                    ' request below uses them.
                    gBroadlinkSSID = value
                    broadlinkHandled = True

                ElseIf ID = "BroadlinkPassword" Then
                    gBroadlinkPassword = value
                    broadlinkHandled = True

                ElseIf ID = "BroadlinkSecurity" Then
                    Integer.TryParse(value, gBroadlinkSecurityMode)
                    broadlinkHandled = True

                ElseIf ID = "BroadlinkJoinNetwork" Then
                    ' The feedback differs depending on whether an SSID was entered, but
                    ' SetupAsync is called in both cases with whatever credentials are held.
                    If gBroadlinkSSID = "" Then
                        BroadlinkFeedback("Network credentials not entered (SSID etc)")
                    Else
                        BroadlinkFeedback("Put Broadlink device in AP mode and join WiFi network BroadlinkProv")
                    End If

                    BroadlinkDevice.SetupAsync(gBroadlinkSSID, gBroadlinkPassword, gBroadlinkSecurityMode)
                    broadlinkHandled = True

                ElseIf ID = "Broadlink_Scan" Then
                    BroadlinkFeedback("")
                    For i = 0 To gArrBroadlinkIP.Length - 1
                        ' Only rows with both a UI object and a non-Nothing address are scanned.
                        If oBroadlinkUI(i) IsNot Nothing AndAlso gArrBroadlinkIP(i) IsNot Nothing Then
                            oBroadlinkUI(i).BroadlinkScanAsync(Me)
                        End If
                    Next

                    broadlinkHandled = True

                ElseIf ID = "BroadlinkLibrary" Then
                    ' Selection of codes on Learned Codes table.
                    sSelectedLibraryItem = value
                    ' The selected item names an INI section by its first two characters and a key
                    ' by everything after the third character, so the character at index 2 is
                    ' skipped. A value shorter than three characters raises an exception. The
                    ' stored entry is split on |, with field 1 giving the repeat and field 2 the
                    ' pulse: "x|2|100" gives repeat "2" and pulse "100", and a missing field is
                    ' left blank.
                    Dim pageSection = hs.GetINISetting(value.Substring(0, 2), value.Substring(3), "", "BROADLINK.ini") 'Rld:f|1|50
                    Dim pageSectionItems = pageSection.Split("|")
                    If pageSectionItems.Length > 1 Then
                        sSelectedRepeat = pageSectionItems(1)
                        If pageSectionItems.Length > 2 Then
                            sSelectedPulse = pageSectionItems(2)
                        Else
                            sSelectedPulse = ""
                        End If
                    Else
                        sSelectedRepeat = ""
                        sSelectedPulse = ""
                    End If

                    ' Both editors are rebuilt so the page shows the values just read for the new
                    ' selection.
                    AjaxUpdate("BroadlinkPulseDiv", BroadlinkEditPulseJui())
                    AjaxUpdate("BroadlinkRepeatDiv", BroadlinkEditRepeatJui())

                ElseIf ID = "BroadlinkPulse" Then
                    'Selection of pulse length in params for selected code.
                    sSelectedPulse = value
                    UpdateCodeIni()

                ElseIf ID = "BroadlinkRepeat" Then
                    'Selection of repeat length in params for selected code.
                    sSelectedRepeat = value
                    UpdateCodeIni()

                ElseIf ID = "BroadlinkDeleteCode" Then
                    ' Selection, pulse and repeat are cleared together, leaving no item selected
                    ' after the deletion.
                    DeleteFromLibrary(sSelectedLibraryItem)
                    sSelectedLibraryItem = ""
                    sSelectedPulse = ""
                    sSelectedRepeat = ""

                End If

            End If

            ' Letter dispatch for the other device pages: the first character of ID picks the
            ' handler, and the rest, parm, is passed on, usually as a row number. The comparison
            ' is case-sensitive, so "b" and "B" reach different handlers.
            If broadlinkHandled = False Then

                Dim parm, devType As String

                devType = ID.Substring(0, 1)
                parm = ID.Substring(1)

                ' These whole-word IDs must be tested before the letter cases because their first
                ' letters, R and E, are also letter codes. If they were moved below, they would go
                ' to the R and E handlers instead.
                If ID = "RefreshEspresenseInfo" Then
                    AjaxUpdate("EspresenceInfoDiv", BuildEspresenseInfoTable())

                ElseIf ID = "EspresenseRawData" Then
                    Dim rawData As String = CheckToInteger(value)
                    ' The flag is on only when CheckToInteger returns "1", and that text is saved
                    ' under a key named after the ID itself.
                    Espresense.gEspresenseRawData = (rawData = "1")
                    hs.SaveINISetting("General", ID, rawData, MQTT_INI_FILE)

                ElseIf ID = "EspresenseInhibit" Then
                    Dim inhibit As String = CheckToInteger(value)
                    Espresense.gEspresenseInhibit = (inhibit = "1")
                    hs.SaveINISetting("General", ID, inhibit, MQTT_INI_FILE)
                    ' Switching inhibit on removes the Espresense devices that are not associated;
                    ' switching it off removes nothing.
                    If Espresense.gEspresenseInhibit = True Then
                        Espresense.RemoveUnassociatedEspresense()
                    End If

                ElseIf devType = "n" Then 'Register BRANELOR command
                    AcceptCommandEntry(parm, value)

                ElseIf devType = "p" Then 'Register PowerView command
                    AcceptPowerViewEntry(parm, value)

                ElseIf devType = "A" Then 'sonoff 4CH
                    AcceptEntry(parm, value, 1)

                ElseIf devType = "B" Then 'SonOff 4CH Pro
                    AcceptEntry(parm, value, 2)

                ElseIf devType = "C" Then 'iTead Sonoff B1
                    AcceptEntry(parm, value, 3)

                ElseIf devType = "o" Then 'Midea Portable AC & Dehumidifier
                    AcceptMideaEntry(parm, value)

                ElseIf devType = "l" Then 'Add Venstar Thermostat
                    AcceptVenstarEntry(parm, value)

                ElseIf devType = "m" Then 'Venstar Thermostat Model
                    AcceptVenstarModelEntry(parm, value)

                ElseIf devType = "M" Then 'AirTouch AC/Pool/Spa
                    AcceptAirTouchEntry(parm, value)

                ElseIf devType = "D" Then 'Daikin AC
                    AcceptDaikinEntry(parm, value)

                ElseIf devType = "b" Then 'Daikin AC Key
                    AcceptDaikinKeyEntry(parm, value)

                ElseIf devType = "V" Then  'Espresense device 1
                    AcceptEspresenseEntry(parm, value, 1)

                ElseIf devType = "W" Then  'Espresense device 2
                    AcceptEspresenseEntry(parm, value, 2)

                ElseIf devType = "X" Then  'Espresense device 3
                    AcceptEspresenseEntry(parm, value, 3)

                ElseIf devType = "Y" Then  'Espresense device 4
                    AcceptEspresenseEntry(parm, value, 4)

                ElseIf devType = "Z" Then  'Espresense device 5
                    AcceptEspresenseEntry(parm, value, 5)

                ElseIf devType = "a" Then  'Espresense device 6
                    AcceptEspresenseEntry(parm, value, 6)

                ElseIf devType = "i" Then  'Espresense device 7
                    AcceptEspresenseEntry(parm, value, 7)

                ElseIf devType = "N" Then 'Daikin Protocol (Old/New) IR/RF Generic
                    AcceptDaikinProtocolEntry(parm, value)

                ElseIf devType = "J" Then ' WLED definitions True / on / retain
                    AcceptWLEDEntry(parm, value, True)

                ElseIf devType = "I" Then ' WLED definitions False / off / not retain
                    AcceptWLEDEntry(parm, value, False)

                ElseIf devType = "E" Then
                    'Serial port 1
                    AcceptSerialEntry(parm, value, 1)

                ElseIf devType = "F" Then
                    'Serial port 2
                    AcceptSerialEntry(parm, value, 2)

                ElseIf devType = "G" Then
                    'Serial port 3
                    AcceptSerialEntry(parm, value, 3)

                ElseIf devType = "H" Then
                    'Serial port 4
                    AcceptSerialEntry(parm, value, 4)

                ElseIf devType = "g" Then
                    'Serial port 5
                    Dim mode As String
                    ' The dropdown sends a position, which is mapped to a name and then to a mode
                    ' digit, so the array must follow the order in SerialProtocolEntry. For
                    ' example, "2" gives "SSH" and mode "2". A blank, non-numeric or out-of-range
                    ' position raises an exception.
                    value = {"Raw", "Telnet", "SSH"}(CInt(value))
                    If value = "Telnet" Then
                        mode = "1"
                    ElseIf value = "SSH" Then
                        mode = "2"
                    Else
                        mode = "0"
                    End If
                    AcceptSerialEntry(parm, mode, 5)

                ElseIf devType = "h" Then
                    'Serial port 6
                    AcceptSerialEntry(parm, value, 6)

                ElseIf devType = "q" Then ' Serial sensor generic
                    Dim Protocol As String
                    ' The position follows the order in SerialDecoderEntry and is mapped back to
                    ' the decoder name, with None saved as empty text; for example, "1" gives
                    ' "LD2410C".
                    value = {"None", "LD2410C", "HEX", "Jacuzzi"}(CInt(value))
                    If value = "LD2410C" Then
                        Protocol = value
                    ElseIf value = "HEX" Then
                        Protocol = value
                    ElseIf value = "Jacuzzi" Then
                        Protocol = value
                    Else
                        Protocol = ""
                    End If
                    AcceptSerialEntry(parm, Protocol, 7)

                ElseIf devType = "L" Then ' OMG Aircmdr
                    ' parm 0 and 1 pick the two OMG handlers; any other parm is ignored.
                    If parm = "0" Then
                        AcceptOMGTopicEntry(value)
                    ElseIf parm = "1" Then
                        AcceptOMGEnableEntry(value)
                    End If

                ElseIf devType = "K" Then
                    ' parm 0, 1 and 2 pick the beacon, RSSI and timeout handlers; other values are
                    ' ignored.
                    If parm = "0" Then
                        AcceptBeaconEntry(value)
                    ElseIf parm = "1" Then
                        AcceptBeaconRSSIEntry(value)
                    ElseIf parm = "2" Then
                        AcceptBeaconTimeoutEntry(value)
                    End If

                ElseIf devType = "O" Then
                    ' playlist selected
                    value = GetPlaylists().ElementAt(CInt(value))
                    ' Only a name without invalid file-name characters becomes the selection, but
                    ' the entry area and the table are refreshed either way.
                    If IsPlaylistFileName(value) Then
                        gPlaylistSelect = value
                    End If
                    AjaxUpdate("PlaylistNewDiv", PlaylistNewEntry)
                    PlaylistTableUpdate()
                ElseIf devType = "P" Then
                    'new playlist
                    Dim sName As String = gDataPath & value & ".wled"
                    ' The new name is checked for invalid file-name characters and against an
                    ' existing .wled file in gDataPath. A valid new name only becomes the
                    ' selection; no file is created here.
                    If Not IsPlaylistFileName(value) Then
                        AjaxUpdate("PAGE_popmessage", value & " is not a valid playlist name")
                    ElseIf File.Exists(sName) Then
                        AjaxUpdate("PAGE_popmessage", value & " already exists, select different name is new playlist is to be defined")
                    Else
                        gPlaylistSelect = value
                    End If

                ElseIf devType = "R" Then
                    AcceptPlaylistRow(value)

                ElseIf devType = "Q" Then
                    ' Position 0 means no device and publishes empty text. Position n picks the
                    ' nth key of WLEDIPDictionary in its enumeration order.
                    value = If(CInt(value) = 0, "", WLEDIPDictionary.Keys.ElementAt(CInt(value) - 1))
                    PublishPlaylist(value)

                ElseIf devType = "S" Then
                    ' GW1000 rows live in six parallel arrays indexed by row. An edit to a row
                    ' past the end first grows all six together with ReDim Preserve, so every
                    ' array keeps the same length; the T, U and c branches below repeat this step.
                    Dim row As Integer = CInt(parm)
                    If row >= gGW1000_IP.Length Then
                        ReDim Preserve gGW1000_IP(row)
                        ReDim Preserve gGW1000_Port(row)
                        ReDim Preserve gGW1000_Disconnect(row)
                        ReDim Preserve gGW1000_Timeout(row)
                        ReDim Preserve gGW1000Topic(row)
                        ReDim Preserve oGW1000(row)
                    End If

                    gGW1000_IP(row) = value
                    ' A blank IP deletes the row. Its connection is shut down, every later row in
                    ' all six arrays moves up one place, and each moved object's iUnit is
                    ' renumbered to its new index.
                    If value = "" Then
                        If Not oGW1000(row) Is Nothing Then oGW1000(row).Shutdown()
                        If row <= gGW1000_IP.Length - 2 Then
                            For i = row To gGW1000_IP.Length - 2
                                gGW1000_IP(i) = gGW1000_IP(i + 1)
                                gGW1000_Port(i) = gGW1000_Port(i + 1)
                                gGW1000_Disconnect(i) = gGW1000_Disconnect(i + 1)
                                gGW1000_Timeout(i) = gGW1000_Timeout(i + 1)
                                gGW1000Topic(i) = gGW1000Topic(i + 1)
                                oGW1000(i) = oGW1000(i + 1)
                                If oGW1000(i) IsNot Nothing Then oGW1000(i).iUnit = i
                            Next
                        End If

                        ' The IP array is shrunk first, and the other five are sized from its new
                        ' length to keep them equal. For example, with three rows and row 0
                        ' cleared, rows 1 and 2 move to 0 and 1, and every array ends with two
                        ' entries.
                        ReDim Preserve gGW1000_IP(gGW1000_IP.Length - 2)
                        ReDim Preserve gGW1000_Port(gGW1000_IP.Length - 1)
                        ReDim Preserve gGW1000_Disconnect(gGW1000_IP.Length - 1)
                        ReDim Preserve gGW1000_Timeout(gGW1000_IP.Length - 1)
                        ReDim Preserve gGW1000Topic(gGW1000_IP.Length - 1)
                        ReDim Preserve oGW1000(gGW1000_IP.Length - 1)

                        ' The port, disconnect and timeout lists are rewritten because their rows
                        ' shifted. Disconnect values are converted to text first so Join can
                        ' combine them.
                        hs.SaveINISetting("General", "GW1000Port", Chr(34) & Join(gGW1000_Port, ",") & Chr(34), MQTT_INI_FILE)
                        Dim tmpDisconnect(gGW1000_Disconnect.Length - 1) As String
                        For i = 0 To tmpDisconnect.Length - 1
                            tmpDisconnect(i) = gGW1000_Disconnect(i).ToString
                        Next
                        hs.SaveINISetting("General", "GW1000Disconnect", Chr(34) & Join(tmpDisconnect, ",") & Chr(34), MQTT_INI_FILE)
                        hs.SaveINISetting("General", "GW1000Timeout", Chr(34) & Join(gGW1000_Timeout, ",") & Chr(34), MQTT_INI_FILE)

                    Else
                        ' A non-blank IP restarts an existing connection only when its disconnect
                        ' flag is 0.
                        If Not oGW1000(row) Is Nothing AndAlso gGW1000_Disconnect(row) = 0 Then
                            oGW1000(row).Restart()
                        End If
                    End If

                    ' The IP list is saved after both paths, as comma-separated text in double
                    ' quotes.
                    hs.SaveINISetting("General", "GW1000IP", Chr(34) & Join(gGW1000_IP, ",") & Chr(34), MQTT_INI_FILE)
                ElseIf devType = "T" Then
                    Dim row As Integer = CInt(parm)

                    If row >= gGW1000_IP.Length Then
                        ReDim Preserve gGW1000_IP(row)
                        ReDim Preserve gGW1000_Port(row)
                        ReDim Preserve gGW1000_Disconnect(row)
                        ReDim Preserve gGW1000_Timeout(row)
                        ReDim Preserve gGW1000Topic(row)
                        ReDim Preserve oGW1000(row)
                    End If

                    ' Port edits are acted on only when the text differs from the stored port.
                    If gGW1000_Port(row) <> value Then
                        Dim gw1000Port = 0
                        If IsNumeric(value) Then
                            gw1000Port = CInt(value)
                            Dim lstAvailablePorts As List(Of Integer)
                            ' Asks for one free port at or above the requested one. If that port
                            ' is the requested one, it is free. Otherwise the requested port is
                            ' still stored and the popup suggests the higher port: asking for 8080
                            ' while it is taken and 8081 is free stores 8080 and suggests 8081.
                            lstAvailablePorts = Network.GetAvailablePort(gw1000Port, 1)
                            If Not lstAvailablePorts Is Nothing AndAlso lstAvailablePorts.Count > 0 Then
                                If lstAvailablePorts(0) = gw1000Port Then
                                    gGW1000_Port(row) = value
                                Else
                                    gGW1000_Port(row) = value
                                    AjaxUpdate("PAGE_popmessage", "GW1000 port in use, suggest port " & lstAvailablePorts(0))
                                End If
                                hs.SaveINISetting("General", "GW1000Port", Chr(34) & Join(gGW1000_Port, ",") & Chr(34), MQTT_INI_FILE)
                                If Not oGW1000(row) Is Nothing AndAlso gGW1000_Disconnect(row) = 0 Then
                                    oGW1000(row).Restart()
                                End If

                            Else
                                ' An empty list means no free port exists from the requested one
                                ' up to 65535, and the stored port is left unchanged.
                                AjaxUpdate("PAGE_popmessage", "GW1000 port " & value & " in use, no higher numbered ports available.")
                            End If
                        Else
                            AjaxUpdate("PAGE_popmessage", "GW1000 port " & value & " is not a number ")
                        End If

                    End If
                ElseIf devType = "U" Then
                    Dim row As Integer = CInt(parm)
                    If row >= gGW1000_IP.Length Then
                        ReDim Preserve gGW1000_IP(row)
                        ReDim Preserve gGW1000_Port(row)
                        ReDim Preserve gGW1000_Disconnect(row)
                        ReDim Preserve gGW1000_Timeout(row)
                        ReDim Preserve gGW1000Topic(row)
                        ReDim Preserve oGW1000(row)
                    End If

                    ' The disconnect flag is stored as an integer. The text "0" starts the
                    ' connection, creating the GW1000 object for this row if needed, and any other
                    ' value stops an existing one.
                    gGW1000_Disconnect(row) = CInt(value)
                    Dim tmpStr(gGW1000_Disconnect.Length - 1) As String
                    For i = 0 To tmpStr.Length - 1
                        tmpStr(i) = gGW1000_Disconnect(i).ToString
                    Next
                    hs.SaveINISetting("General", "GW1000Disconnect", Chr(34) & Join(tmpStr, ",") & Chr(34), MQTT_INI_FILE)
                    If value = "0" Then
                        If oGW1000(row) Is Nothing Then
                            oGW1000(row) = New GW1000(row)
                        End If
                        oGW1000(row).StartGW1000()
                    Else
                        If oGW1000(row) IsNot Nothing Then oGW1000(row).StopGW1000()
                    End If
                ElseIf devType = "c" Then
                    Dim row As Integer = CInt(parm)

                    If row >= gGW1000_IP.Length Then
                        ReDim Preserve gGW1000_IP(row)
                        ReDim Preserve gGW1000_Port(row)
                        ReDim Preserve gGW1000_Disconnect(row)
                        ReDim Preserve gGW1000_Timeout(row)
                        ReDim Preserve gGW1000Topic(row)
                        ReDim Preserve oGW1000(row)
                    End If

                    ' The new timeout is saved for every row and applied at once through
                    ' SetupGW1000Timer, but only when the row has an object and its disconnect
                    ' flag is 0.
                    gGW1000_Timeout(row) = CInt(value)
                    hs.SaveINISetting("General", "GW1000Timeout", Chr(34) & Join(gGW1000_Timeout, ",") & Chr(34), MQTT_INI_FILE)
                    If Not oGW1000(row) Is Nothing AndAlso gGW1000_Disconnect(row) = 0 Then
                        oGW1000(row).SetupGW1000Timer()
                    End If

                ElseIf devType = "d" Then
                    AcceptEpsonEntry(parm, value)

                ElseIf devType = "e" Then
                    AcceptEpsonPollEntry(parm, value)

                ElseIf devType = "f" Then
                    AcceptEpsonDisconnectEntry(parm, value)

                ElseIf devType = "j" Then
                    AcceptResourceEntry(parm, value)

                ElseIf devType = "k" Then
                    AcceptProcessEntry(parm, value)

                End If

            End If

            collection = Nothing

        Catch ex As Exception
            ' The log entry carries the full raw postback data along with the exception.
            hsWritelogEx(PLUGIN_NAME, "PostBack " & data, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rejects Nothing and any name containing a character from Path.GetInvalidFileNameChars. An
    ''' empty name passes, since IndexOfAny on empty text returns -1.
    ''' </summary>
    Private Function IsPlaylistFileName(ByVal name As String) As Boolean
        Return name IsNot Nothing AndAlso name.IndexOfAny(Path.GetInvalidFileNameChars()) < 0
    End Function

End Class
