' Playlist, serial-port, TCP-relay, Broadlink, Espresense and OpenMQTTGateway settings from the
' plugin's local page are turned into MqttReport entries, HomeSeer devices and INI entries. Each
' Accept routine updates an in-memory dictionary (TCPRelayDictionary, SerialDictionary or the
' Espresense room and device lists) and then rewrites the matching INI section, so the INI file
' mirrors the dictionary after every edit. Every device created here is registered in both
' MQTTReceiveDictionary (by source topic) and the ref dictionary, and removal clears both before
' deleting the HomeSeer device. Page refreshes are queued through AjaxUpdate, which keeps only the
' latest value per page element. WLED playlists are stored as ".wled" files in the data folder and
' listed through GetPlaylists.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports HomeSeerAPI
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports MQTTnet
Imports MQTTnet.Adapter
Imports NazmiyeRnD
Imports MinimalisticTelnet
Imports System.IO.Ports
Imports System.Web.UI.DataVisualization.Charting
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk

Partial Friend Class LocalASP

    ''' <summary>
    ''' Builds a motion-type Broadlink feature under a shared "Broadlink" parent, whose control
    ''' topic is the source topic plus "/set". The source must split on "/" into at least four
    ''' segments, because segments 2 and 3 form the device name. For example, a source "a/b/c/d"
    ''' gives the name "Broadlink-C-d".
    ''' </summary>
    Private Sub NewBroadlinkFeature(oMQTT As MqttReport)
        Dim sParent As String = "Broadlink"
        Dim iParRef As Integer
        ' The parent is created only once; later Broadlink features reuse the ref already stored
        ' in ParentDictionary.
        If Not ParentDictionary.TryGetValue(sParent, iParRef) Then iParRef = NewParent(sParent) ' if parent does not exist, create it and use its ref

        Dim sSource As String
        With oMQTT
            sSource = .Source
            .Accept = True
            .PluginDevice = 1
            .Topic = .Source & "/set"
            .Template = ""
            .StatusType = StatusTypes.Motion
            ' A single "None" value entry is added before the device is created, so the feature
            ' has a value list from the start.
            oMQTT.AddVGPNew("None", "None", "")

            Dim aSourceElements() As String = sSource.Split("/"c)
            Dim sName As String = "Broadlink-" & aSourceElements(2).ToUpper & "-" & aSourceElements(3)
            Dim iRef As Integer = UseNextVirtualDevice(sName, sSource, sName, iParRef, False)
            .Ref = iRef
            ' The report is registered under its source topic and its ref so that incoming
            ' messages and device commands can both find it.
            MQTTReceiveDictionaryAdd(sSource, oMQTT)
            AddToMQTTRefDictionary(iRef, sSource)
            .Misc = DEFAULTMISC
            UpdateDeviceProperties(oMQTT, False)
            hs.ClearStatusGraphicsByRef(iRef)
            ' One play graphic covers values 0 to 999 and replaces any graphics cleared on the
            ' line before.
            hs.AddStatusGraphicToFeature(iRef, New StatusGraphic("/images/HomeSeer/status/play.png", 0, 999))
        End With
    End Sub


    Private Sub BroadlinkFeedback(sText As String)
        ' An empty message is not written to the console but is still passed on, so the page
        ' feedback can be cleared.
        If sText <> "" Then Console.WriteLine(sText)
        BroadlinkUpdateFeedback(sText)
    End Sub

    ''' <summary>
    ''' Only the latest value per element is kept. A stored string under the same element name is
    ''' removed before the new value is added.
    ''' </summary>
    Friend Sub AjaxUpdate(sElementName As String, sValue As String)
        SyncLock AjaxUpdateList
            Dim sExistingValue As String = TryCast(AjaxUpdateList.Item(sElementName), String)
            If sExistingValue IsNot Nothing Then AjaxUpdateList.Remove(sElementName)
            AjaxUpdateList.Add(sElementName, sValue)
        End SyncLock
    End Sub
    Private Sub PublishPlaylist(sTopic As String)
        ' A WLED driver is only built when the topic has an IP entry. Otherwise the page shows a
        ' popup message instead.
        If WLEDIPDictionary.ContainsKey(sTopic) Then
            Dim olocalDriver As New WLED(sTopic, 0)
            ' The currently selected playlist, not one passed in, is sent.
            olocalDriver.SendWLEDPlaylist(gPlaylistSelect)
            olocalDriver = Nothing
        Else
            AjaxUpdate("PAGE_popmessage", "IP not identified for WLED Topic " & sTopic)
        End If
    End Sub

    ''' <summary>
    ''' Copies the sorted playlist names into an array for the dropdown and selects the entry equal
    ''' to sSelected. If there is no match, the first entry (position 0) is selected. Any failure,
    ''' including a missing playlist set, is logged and yields an empty string, so no dropdown is
    ''' rendered.
    ''' </summary>
    Private Function PlaylistSelect(sSelected As String) As String
        Dim oPlaylists As SortedSet(Of String) = GetPlaylists()
        Dim sPlaylist As String
        Try
            Dim aPlaylists(oPlaylists.Count - 1) As String
            Dim iPosition As Integer = 0
            Dim iSelected As Integer = 0
            For Each sPlaylist In oPlaylists
                aPlaylists(iPosition) = sPlaylist
                If sPlaylist = sSelected Then iSelected = iPosition
                iPosition += 1
            Next
            Return JuiDropdown(MyPageId & "O", aPlaylists, iSelected, "Select file that contains the WLED playlist", LOCAL_HTML)
        Catch ex As Exception
            HsWritelogEx(PLUGIN_NAME, "PlaylistSelect, Selected=" & sSelected, ex)
            Return ""
        End Try    'ok
    End Function

    ''' <summary>
    ''' Nothing is refreshed while no playlist is selected, because BuildPlaylistRow derives the
    ''' file name from the selection.
    ''' </summary>
    Private Sub PlaylistTableUpdate()
        If gPlaylistSelect <> "" Then
            AjaxUpdate("PlaylistWindowDiv", BuildPlaylistRow())
        End If
    End Sub
    Private Function PlaylistRow(sIn As String) As String
        ' The tooltip holds a sample playlist JSON, and the box itself holds the single line read
        ' from the selected file.
        Return JuiTextBox(MyPageId & "R", sIn, "92", "Example...{""ps"":[26,20,18,20],""dur"":[30,20,10,50],""transition"":0,""repeat"":10,""end"":21}. This example applies preset ID 26 For 3 seconds, then preset 20 for 2 seconds, then preset 18 for 1 second, lastly preset 20 again For 5 seconds. This repeats 10 times, then preset 21 Is applied.", LOCAL_HTML)
    End Function

    Private Function PlaylistNewEntry() As String
        Return JuiTextBox(MyPageId & "P", "", "20", "Playlist file contains a WLED playlist that can be published on command", LOCAL_HTML)    'ok
    End Function

    ''' <summary>
    ''' Writes the edited playlist text to the selected ".wled" file, replacing any previous file.
    ''' Empty text deletes the file and writes nothing. The file is written as UTF-8 without a
    ''' byte-order mark.
    ''' </summary>
    Private Sub AcceptPlaylistRow(sText As String)
        Dim sFileName As String = gDataPath & gPlaylistSelect & ".wled"
        Dim UTF8WithoutBOM As New System.Text.UTF8Encoding(False)

        If File.Exists(sFileName) Then
            File.Delete(sFileName)
        End If

        If sText <> "" Then
            Dim objWriter As New System.IO.StreamWriter(sFileName, False, UTF8WithoutBOM)   ' write to file as Utf-8
            objWriter.WriteLine(sText)
            objWriter.Close()
            objWriter = Nothing
        End If

        ' After saving, every WLED topic with a known IP reloads its playlist handling, so all
        ' controllers see the new file.
        For Each sTopic As String In WLEDIPDictionary.Keys
            If WLEDIPDictionary(sTopic) <> "" Then
                Dim olocalDriver As New WLED(sTopic, 0)
                olocalDriver.HandlePlaylist(sTopic)
                olocalDriver = Nothing
            End If
        Next
    End Sub
    ''' <summary>
    ''' For each WLED entry with a known IP, ensures a "Playlist" feature exists at
    ''' "&lt;key&gt;/Playlist" and then refreshes its value list. New features are saved and linked
    ''' to the parent ref stored under the same key, so ParentDictionary must already hold that key.
    ''' </summary>
    Private Sub UpdatePlaylist()
        For Each sIP As String In WLEDIPDictionary.Keys
            If WLEDIPDictionary(sIP) <> "" Then
                Dim sPlaylist As String = "Playlist"
                ' create playlist device
                Dim sPLSource As String = sIP & "/" & sPlaylist

                Dim oPLMQTT As New MqttReport
                ' TryGetValue overwrites the report created above. A new report is only built and
                ' registered when the topic is not yet known.
                If MQTTReceiveDictionary.TryGetValue(sPLSource, oPLMQTT) = False Then
                    oPLMQTT = New MqttReport
                    With oPLMQTT
                        .Init()
                        .StatusType = StatusTypes.Motion
                        .Source = sPLSource
                        .Accept = True
                        .PluginDevice = 1
                        .Topic = sPLSource & "/set"
                        .Misc = DEFAULTMISC Or EnumMisc.ShowValues
                        ' link to parent
                        Dim iParRef As Integer = ParentDictionary(sIP)
                        .Ref = UseNextVirtualDevice(sIP & "-" & sPlaylist, sPLSource, sPlaylist, iParRef, False)
                        MQTTReceiveDictionaryAdd(sPLSource, oPLMQTT)
                        AddToMQTTRefDictionary(.Ref, sPLSource)
                        SaveReceive(oPLMQTT)
                        UpdateDeviceProperties(oPLMQTT, False)
                    End With
                End If
                ' This runs for existing and new features alike, so the value list always tracks
                ' the current playlist files.
                UpdatePlaylistVSP(oPLMQTT)
            End If
        Next
    End Sub
    Private Sub UpdatePlaylistVSP(oMQTT As MqttReport)
        Dim oPlaylists As SortedSet(Of String) = GetPlaylists()
        ' With no playlist set, or with only one entry, every WLED playlist feature is deleted
        ' rather than updated. Each deletion removes the ref mapping, the HomeSeer device and the
        ' receive entry.
        If oPlaylists Is Nothing OrElse oPlaylists.Count <= 1 Then
            ' delete existing playlist devices ... if anything?
            For Each sIP As String In WLEDIPDictionary.Keys
                Dim oPLMQTT As New MqttReport
                Dim sDevice As String = sIP & "/" & "Playlist"
                If MQTTReceiveDictionary.TryGetValue(sDevice, oPLMQTT) Then
                    Dim iRef As Integer = oPLMQTT.Ref
                    If MQTTReceiveRefDictionary.ContainsKey(iRef) Then MQTTReceiveRefDictionary.Remove(iRef)
                    hs.DeleteDevice(iRef)
                    MQTTReceiveDictionaryRemove(sDevice)
                End If
            Next
        Else
            ' The value list is rebuilt from scratch, with one entry per non-empty playlist name,
            ' so removed files drop out of the list.
            oMQTT.ClearVGP()
            For Each sPlaylist As String In oPlaylists
                If sPlaylist <> "" Then oMQTT.AddVGPNew(sPlaylist, sPlaylist, "")
            Next
            UpdateDeviceProperties(oMQTT, False)
            hs.ClearStatusGraphicsByRef(oMQTT.Ref)
            ' One play graphic is added per value entry, using that entry's HomeSeer value and
            ' status text.
            For Each oItem As VGPItem In oMQTT.GetVGP.Values
                hs.AddStatusGraphicToFeature(oMQTT.Ref, New StatusGraphic("/images/HomeSeer/status/play.png", oItem.HSValue, oItem.HSStatus))
            Next
        End If

    End Sub
    ''' <summary>
    ''' Only the first line of the file is read, so a playlist must be stored on one line, as
    ''' AcceptPlaylistRow writes it.
    ''' </summary>
    Public Function BuildPlaylistRow() As String
        'return the contents of the selected playlist file
        Dim sFileName As String = gDataPath & gPlaylistSelect & ".wled"
        Try
            Using objReader As New System.IO.StreamReader(sFileName, Encoding.UTF8)
                Dim sText As String = objReader.ReadLine
                sText = PlaylistRow(sText)
                Return sText
            End Using
        Catch ex As Exception
            HsWritelogEx("zalreVex Debug", "BuildPlaylistRow " & sFileName, ex)
            ' On failure, such as a missing file, the error text is returned in place of the row,
            ' so it appears in the page area itself.
            Return ex.Message & " while using " & sFileName
        End Try
    End Function

    ''' <summary>
    ''' Creates, or returns the existing, text-type feature for a serial port under a shared
    ''' "Serial" parent. Colons in the port name become underscores, so "COM3" maps to "Serial/COM3"
    ''' with outgoing topic "Serial/COM3/Send", and "host:6639" maps to "Serial/host_6639". An empty
    ''' port, or any exception, returns Nothing, which AcceptSerialEntry treats as "do not open".
    ''' </summary>
    Private Function SetupMQTTSerialTopics(sPort As String) As MqttReport
        Try
            If sPort = "" Then Return Nothing

            ' set up parent device
            'Id of parent object

            Dim iParRef As Integer = -1
            Dim sParent As String
            Dim sSerial As String

            sSerial = "Serial/"
            ' The parent name is the prefix without its trailing slash: "Serial/" gives "Serial".
            sParent = sSerial.Substring(0, sSerial.Length - 1)
            If Not ParentDictionary.TryGetValue(sParent, iParRef) Then iParRef = NewParent(sParent) ' if parent does not exist, create it and use its ref

            Dim sTopic As String = sSerial & sPort.Replace(":", "_")
            Dim oMQTT As New MqttReport
            ' Buttons and graphics are only added when the feature is first created. An existing
            ' feature is returned unchanged.
            If MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) = False Then
                ' create device
                oMQTT = New MqttReport
                With oMQTT
                    .Init()
                    .Source = sTopic    'no need to match pattern as not subscribing
                    .Topic = sTopic & "/Send"
                    .Accept = True
                    .Ref = UseNextVirtualDevice(sTopic, .Source, "SERIAL", iParRef, False)
                    .PluginDevice = 1                           ' make it a plugin device
                    .StatusType = StatusTypes.Text
                    .Misc = DEFAULTMISC Or EnumMisc.ShowValues  ' allow feature to be updated externally
                    AddToMQTTRefDictionary(.Ref, sTopic)
                    MQTTReceiveDictionaryAdd(sTopic, oMQTT)
                    UpdateDeviceProperties(oMQTT, False)
                    Dim aOptions() As String = {"Close", "Open"}
                    Dim oVGPItem As VGPItem = New VGPItem
                    oVGPItem.MQTTKey = "Close"
                    ' Close and Open use the extreme integer values as their HomeSeer values,
                    ' which the loop below uses to tell them apart.
                    oVGPItem.HSValue = Int32.MinValue
                    .AddVGP(oVGPItem)
                    oVGPItem.MQTTKey = "Open"
                    oVGPItem.HSValue = Int32.MaxValue
                    .AddVGP(oVGPItem)
                    Dim iStatus As Double
                    Dim aImages() As String = {"off.gif", "on.gif"}
                    Dim sImagePath As String = "images/HomeSeer/status/"
                    For Each oVgp As KeyValuePair(Of String, VGPItem) In oMQTT.GetVGP
                        ' add status control
                        Dim oSCMU As New StatusControl(EControlType.Button)
                        Dim sFile As String
                        iStatus = oVgp.Value.HSValue
                        ' Int32.MinValue marks the Close entry, which gets an Off button and
                        ' off.gif. Every other value gets an On button and on.gif.
                        If iStatus = Int32.MinValue Then
                            oSCMU.ControlUse = EControlUse.Off
                            sFile = "off.gif"
                        Else
                            oSCMU.ControlUse = EControlUse.On
                            sFile = "on.gif"
                        End If
                        oSCMU.IsRange = False
                        oSCMU.TargetValue = iStatus
                        ' The button label falls back to the value key when no status text was
                        ' set.
                        If oVgp.Value.HSStatus <> "" Then
                            oSCMU.Label = oVgp.Value.HSStatus
                        Else
                            oSCMU.Label = oVgp.Key
                        End If
                        hs.AddStatusControlToFeature(.Ref, oSCMU)

                        Dim oSG As StatusGraphic = New StatusGraphic(sImagePath & sFile, iStatus, "")
                        hs.AddStatusGraphicToFeature(.Ref, oSG)
                    Next
                End With
                SaveReceive(oMQTT)
            End If
            Return oMQTT
        Catch ex As Exception
            HsWritelogEx(PLUGIN_NAME, "SetupMQTTSerialTopics", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes all devices and entries left from the MQTT form of a TCP relay: RELAY1–RELAY8,
    ''' INPUT1–INPUT8 and the entry keyed by the relay address itself. A ref of -1 means no HomeSeer
    ''' device exists, so only the dictionary and database entries are removed. Finally the relay's
    ''' ParentDictionary entry is dropped.
    ''' </summary>
    Private Sub RemoveMQTTTopics(sRelayIP As String)
        ' has been replaced by REST, searches for entries that sould not exist.
        Dim sTopic As String
        Dim oMQTT As New MqttReport

        ' Eight channels are checked, numbered 1 to 8 in the topic names.
        For i As Integer = 0 To 7
            sTopic = sRelayIP & "/RELAY" & (i + 1).ToString
            If MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) Then
                If oMQTT.Ref <> -1 Then
                    If MQTTReceiveRefDictionary.ContainsKey(oMQTT.Ref) Then MQTTReceiveRefDictionary.Remove(oMQTT.Ref)
                    hs.DeleteDevice(oMQTT.Ref)
                End If
                MQTTReceiveDictionaryRemove(sTopic)
                DeleteFromDatabase(oMQTT.Ref, oMQTT.Source)
            End If
            sTopic = sRelayIP & "/INPUT" & (i + 1).ToString
            ' A fresh report is used before each lookup so that a failed lookup cannot leave the
            ' previous topic's report in use.
            oMQTT = New MqttReport
            If MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) Then
                If oMQTT.Ref <> -1 Then
                    If MQTTReceiveRefDictionary.ContainsKey(oMQTT.Ref) Then MQTTReceiveRefDictionary.Remove(oMQTT.Ref)
                    hs.DeleteDevice(oMQTT.Ref)
                End If
                MQTTReceiveDictionaryRemove(sTopic)
                DeleteFromDatabase(oMQTT.Ref, oMQTT.Source)
            End If
        Next
        oMQTT = New MqttReport
        If MQTTReceiveDictionary.TryGetValue(sRelayIP, oMQTT) Then
            If oMQTT.Ref <> -1 Then
                If MQTTReceiveRefDictionary.ContainsKey(oMQTT.Ref) Then MQTTReceiveRefDictionary.Remove(oMQTT.Ref)
                hs.DeleteDevice(oMQTT.Ref)
            End If
            MQTTReceiveDictionaryRemove(sRelayIP)
            DeleteFromDatabase(oMQTT.Ref, sRelayIP)
        End If
        If ParentDictionary.ContainsKey(sRelayIP) Then ParentDictionary.Remove(sRelayIP)
    End Sub

    Private Sub RemoveMQTTSerialTopics(sPort As String)
        Dim bReceive As Boolean = False, bPublish As Boolean = False
        ' The trailing "#" wildcard covers every topic under the port, matching the
        ' colon-to-underscore naming used by SetupMQTTSerialTopics.
        RemoveObsolete("Serial/" & sPort.Replace(":", "_") & "/#", bPublish, bReceive)
    End Sub

    ''' <summary>
    ''' Handles an edit in the TCP relay table. Column 1 is the relay address, column 2 the port and
    ''' column 3 the poll setting. The whole "TCP" INI section is then rewritten from the dictionary
    ''' as "row;address;port;poll".
    ''' </summary>
    Private Sub AcceptEntry(sRow As String, sValue As String, iColumn As Integer)
        Dim oRelay As TCPRelay = Nothing
        Dim sRelayIP As String = ""

        ' Keeps the first relay found for the row and removes any other with the same row. The
        ' scan restarts after each removal because the dictionary cannot change inside its own For
        ' Each. For example, with three entries on row 2, two passes each remove one entry, and
        ' the third pass removes nothing and ends the loop.
        While True
            Dim bFound As Boolean = True
            Dim sRemove As String = ""
            For Each oTemp As KeyValuePair(Of String, TCPRelay) In TCPRelayDictionary
                If oTemp.Value.Row = sRow Then
                    If bFound Then
                        oRelay = oTemp.Value
                        sRelayIP = oRelay.RelayIP
                        bFound = False
                    Else
                        sRemove = oTemp.Key
                        Exit For
                    End If
                End If
            Next
            If sRemove <> "" Then
                TCPRelayDictionary.Remove(sRemove)
            Else
                Exit While
            End If
        End While
        ' Changing the address removes the old relay and its topics, but carries the old port and
        ' poll over to the new address.
        If iColumn = 1 Then
            ' new entry in this row
            Dim sPort As String = ""
            Dim sPoll As String = ""
            If Not oRelay Is Nothing Then
                sPort = oRelay.RelayPort    ' get stored values and then remove the old entries.
                sPoll = oRelay.RelayPoll
            End If
            If sRelayIP <> "" Then
                If TCPRelayDictionary.ContainsKey(sRelayIP) Then
                    ' Clearing the poll on the old object before removing it stops that relay's
                    ' polling.
                    TCPRelayDictionary(sRelayIP).RelayPoll = "" ' stop old POLL
                    TCPRelayDictionary.Remove(sRelayIP)
                End If
                RemoveMQTTTopics(sRelayIP)
            End If


            oRelay = New TCPRelay
            ' An empty new address leaves the row without a relay. An address already present is
            ' not added again, so the existing entry stays.
            If sValue <> "" Then
                ' add new relay
                With oRelay
                    .Row = sRow
                    .RelayIP = sValue
                    .RelayPort = sPort   ' gets recovered below with stored value, if any.
                    .RelayPoll = sPoll
                    If Not TCPRelayDictionary.ContainsKey(sValue) Then TCPRelayDictionary.Add(.RelayIP, oRelay)
                End With
            End If
        Else
            ' Port and poll edits are ignored until the row has an address.
            If oRelay Is Nothing Then
                Exit Sub
            Else
                If iColumn = 2 Then
                    oRelay.RelayPort = sValue
                ElseIf iColumn = 3 Then
                    oRelay.RelayPoll = sValue
                End If
            End If
        End If

        ' save what has been done so far.
        hs.ClearIniSection("TCP", MQTT_INI_FILE)
        For Each oRelay In TCPRelayDictionary.Values
            hs.SaveINISetting("TCP", oRelay.Row, oRelay.Row & ";" & oRelay.RelayIP & ";" & oRelay.RelayPort & ";" & oRelay.RelayPoll, MQTT_INI_FILE)
        Next

    End Sub

    ''' <summary>
    ''' Handles an edit in the serial table. The columns are: 1 port, 2 baud, 3 EOL, 4 rate, 5
    ''' protocol, 6 credentials and 7 decoder. As in AcceptEntry, duplicate rows are removed first
    ''' and one entry is kept. When the port and baud are set, the MQTT feature is ensured and the
    ''' port is opened, then the whole setup is saved.
    ''' </summary>
    Private Sub AcceptSerialEntry(sRow As String, sValue As String, iColumn As Integer)

        Dim oSerial As SerialDevice = Nothing
        Dim sPort As String = ""
        Dim sBaud As String = ""

        While True
            Dim bFound As Boolean = True
            Dim sRemove As String = ""
            For Each oTemp As KeyValuePair(Of String, SerialDevice) In SerialDictionary
                If oTemp.Value.Row = sRow Then
                    If bFound Then
                        oSerial = oTemp.Value
                        sPort = oSerial.Port
                        sBaud = oSerial.Baud
                        bFound = False
                    Else
                        sRemove = oTemp.Key
                        Exit For
                    End If
                End If
            Next
            If sRemove <> "" Then
                SerialDictionary.Remove(sRemove)
            Else
                Exit While
            End If
        End While
        ' Any column other than the port needs an existing entry on the row, so those edits are
        ' logged and dropped.
        If iColumn <> 1 AndAlso oSerial Is Nothing Then
            hsWritelog(PLUGIN_NAME, "Serial port parameters cannot be defined until port is identified.")
            Exit Sub
        End If
        If iColumn = 1 Then
            ' Replacing the port closes the old port and removes its dictionary entry and all of
            ' its topics before the new entry is made, which keeps the old baud.
            If Not oSerial Is Nothing Then
                oSerial.ClosePort()
                SerialDictionary.Remove(oSerial.Port)
                RemoveMQTTSerialTopics(sPort)
            End If
            If sValue <> "" Then
                oSerial = New SerialDevice
                oSerial.Row = sRow
                oSerial.Port = sValue
                oSerial.Baud = sBaud
                sPort = sValue
                If Not SerialDictionary.ContainsKey(sValue) Then SerialDictionary.Add(oSerial.Port, oSerial)
            Else
                sPort = ""
                sBaud = ""
            End If
        ElseIf iColumn = 2 Then
            ' The port is closed before the baud changes. It is reopened below only if the
            ' conditions for opening still hold.
            oSerial.ClosePort()
            oSerial.Baud = sValue
            sBaud = sValue
        ElseIf iColumn = 3 Then
            oSerial.EOL = sValue
        ElseIf iColumn = 4 Then
            oSerial.Rate = sValue
        ElseIf iColumn = 5 Then
            oSerial.Protocol = sValue
        ElseIf iColumn = 6 Then
            oSerial.Credentials = sValue
        ElseIf iColumn = 7 Then
            oSerial.Decoder = sValue
        End If

        If (Not oSerial Is Nothing) AndAlso sPort <> "" AndAlso (sBaud <> "" OrElse InStr(sPort, ":") > 0) Then 'port is recorded but not baud rate, unless port name includes a colon, in which case port is an IP address (eg 192.168.1.21:6639)

            ' setup receive
            Dim sSerial As String = "Serial/"
            Dim sTopic As String = sSerial & sPort.Replace(":", "_")
            Dim oMQTT As New MqttReport
            Dim bOpen As Boolean = False

            ' An existing feature follows the stored open flag, while a newly created feature is
            ' opened whenever its setup succeeded.
            If MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) Then
                ' topic exists, now set state of port
                bOpen = CBool(oSerial.DesiredOpen)

            Else
                ' topic does not exist; set it up.
                oMQTT = SetupMQTTSerialTopics(sPort)
                bOpen = oMQTT IsNot Nothing
            End If
            If bOpen = True Then
                Dim iBaud As Integer = 9600
                ' A non-numeric or empty baud falls back to 9600.
                If IsNumeric(sBaud) Then iBaud = CInt(sBaud)
                oSerial.OpenPort(sPort, iBaud)
            End If

        End If
        SaveSerialSetup()
    End Sub

    ''' <summary>
    ''' Rows are renumbered 0, 1, 2… in dictionary order and written back to each object, so row
    ''' keys in the INI and in memory stay in step after deletions. Each line is
    ''' "row;port;baud;EOL;rate;open flag;protocol;credentials;decoder", with the credentials passed
    ''' through CryptVBS before saving.
    ''' </summary>
    Public Sub SaveSerialSetup()

        ' save what has been done so far.
        hs.ClearIniSection("SERIAL", MQTT_INI_FILE)
        Dim i As Integer = 0
        For Each oSerial As SerialDevice In SerialDictionary.Values
            oSerial.Row = i.ToString
            hs.SaveINISetting("SERIAL", oSerial.Row, oSerial.Row & ";" & oSerial.Port & ";" & oSerial.Baud & ";" & oSerial.EOL & ";" & oSerial.Rate & ";" & oSerial.DesiredOpen & ";" & oSerial.Protocol & ";" & CryptVBS(oSerial.Credentials, "SERIAL") & ";" & oSerial.Decoder, MQTT_INI_FILE)
            i += 1
        Next
    End Sub
    ''' <summary>
    ''' Handles an Espresense table edit. Column 7 deletes room row iRow, columns 1 and 2 set a
    ''' room's radius and exit dwell, and columns 3 to 6 change the device on row iRow. The row
    ''' number is matched against the Index of rooms or devices, not against the list position.
    ''' </summary>
    Private Sub AcceptEspresenseEntry(sRow As String, sValue As String, iColumn As Integer)

        Dim oRoom As Espresense.EspresenseRoom
        Dim oDevice As Espresense.EspresenseDevice
        Dim iRow As Integer = CInt(sRow)

        Dim aRooms(Espresense.EspresenseRoomList.Count - 1) As String   ' used for loops to avoid changing the collection whilst looping
        Espresense.EspresenseRoomList.Keys.CopyTo(aRooms, 0)
        ' Deleting shifts every room above the row down by one. The room section is cleared and
        ' rewritten, so the deleted room's INI entry disappears. For example, with rooms 0–3 and
        ' row 1 deleted, rooms 2 and 3 become 1 and 2.
        If iColumn = 7 Then
            ' delete the row
            hs.ClearIniSection(Espresense.ESPRESENSE_ROOM_GROUP, MQTT_INI_FILE)
            For Each sKey As String In aRooms
                oRoom = Espresense.EspresenseRoomList(sKey)
                If oRoom.Index <> iRow Then
                    If oRoom.Index > iRow Then
                        oRoom.Index -= 1
                        Espresense.EspresenseRoomList.Remove(oRoom.Name)
                        Espresense.EspresenseRoomList.Add(oRoom.Name, oRoom)
                    End If
                    hs.SaveINISetting(Espresense.ESPRESENSE_ROOM_GROUP, oRoom.Name, oRoom.Index.ToString & ";" & oRoom.Radius.ToString & ";" & oRoom.ExitDwellSeconds.ToString, MQTT_INI_FILE)
                Else
                    Espresense.EspresenseRoomList.Remove(oRoom.Name)
                End If
            Next
            ' The index-to-name array is rebuilt at the new size. This relies on the remaining
            ' room indices being 0 to Count-1 with no gaps, which the renumbering above keeps.
            ReDim Espresense.EspresenseRoomIndex(Espresense.EspresenseRoomList.Count - 1)
            For Each oRoom In Espresense.EspresenseRoomList.Values
                Espresense.EspresenseRoomIndex(oRoom.Index) = oRoom.Name
            Next
            ' check assignments and devices
            For Each oDevice In Espresense.EspresenseDeviceList.Values
                With oDevice
                    ' A device in the deleted room is set Away (0). Room indices above the deleted
                    ' row are reduced by one, matching the renumbering of the rooms above.
                    If Espresense.EspresenseAssignedRoom(.Index) = iRow Then
                        Espresense.EspresenseAssignedRoom(.Index) = 0
                    ElseIf Espresense.EspresenseAssignedRoom(.Index) > iRow Then
                        Espresense.EspresenseAssignedRoom(.Index) -= 1
                    End If
                    Dim iRef As Integer = .Ref
                    If iRef > -1 Then
                        ' The HomeSeer Location2 property is renumbered the same way, but a device
                        ' in the deleted room gets -1 there rather than 0.
                        Dim iLocation As Integer = CInt(hs.GetPropertyByRef(iRef, EProperty.Location2))
                        If iLocation = iRow Then
                            hs.UpdatePropertyByRef(iRef, EProperty.Location2, CDbl(-1))
                        ElseIf iLocation > iRow Then
                            hs.UpdatePropertyByRef(iRef, EProperty.Location2, CDbl(iLocation - 1))
                        End If
                    End If

                End With
            Next
            ' The room features and the distance matrix are rebuilt at the reduced room count
            ' before the room table is refreshed.
            Espresense.MakeRoomVSPs("")
            Espresense.ResizeMatrix(Espresense.EspresenseRoomList.Count - 1, Espresense.EspresenseDeviceList.Count - 1)
            AjaxUpdate("EspresenseRoomDiv", MakeRoomTable())
        ElseIf iColumn < 3 Then

            ' Non-numeric input is ignored. The room is removed and re-added so the list holds the
            ' updated values, and only that room's INI line is rewritten.
            If IsNumeric(sValue) Then
                ' update radius
                Dim bUpdate As Boolean = False
                For Each sKey As String In aRooms
                    oRoom = Espresense.EspresenseRoomList(sKey)
                    If oRoom.Index = iRow Then
                        If iColumn = 1 Then
                            oRoom.Radius = CDbl(sValue)
                        ElseIf iColumn = 2 Then
                            oRoom.ExitDwellSeconds = CInt(sValue)
                        Else
                            bUpdate = True
                            Exit For
                        End If
                        Espresense.EspresenseRoomList.Remove(oRoom.Name) ' update the list to maintain current values
                        Espresense.EspresenseRoomList.Add(oRoom.Name, oRoom)
                        hs.SaveINISetting(Espresense.ESPRESENSE_ROOM_GROUP, oRoom.Name, oRoom.Index.ToString & ";" & oRoom.Radius.ToString & ";" & oRoom.ExitDwellSeconds.ToString, MQTT_INI_FILE)
                    End If
                Next
            End If

        Else
            Dim aDevices(Espresense.EspresenseDeviceList.Count - 1) As String   ' used for loops to avoid changing the collection whilst looping
            Dim iRefDel As Integer = -1
            Espresense.EspresenseDeviceList.Keys.CopyTo(aDevices, 0)
            For Each sKey As String In aDevices
                oDevice = Espresense.EspresenseDeviceList(sKey)
                If oDevice.Index = iRow Then
                    If iColumn = 3 Then
                        ' Any value other than the exact text "false" adds the device to HomeSeer.
                        ' "false" clears the ref, and the device itself is removed only after the
                        ' list is updated below.
                        If sValue <> "false" Then
                            Dim iRef As Integer
                            iRef = Espresense.AddExprenceDeviceToHS(oDevice)
                            oDevice.Ref = iRef
                        Else
                            iRefDel = oDevice.Ref
                            oDevice.Ref = -1
                        End If
                        AjaxUpdate("EspresenseRefDiv" & oDevice.Index.ToString, oDevice.Ref.ToString)
                    ElseIf iColumn = 4 Then
                        If IsNumeric(sValue) Then
                            oDevice.TxGain = CDbl(sValue)
                            ' A zero or negative gain is replaced by 1.
                            If oDevice.TxGain <= 0 Then oDevice.TxGain = 1
                        End If
                    ElseIf iColumn = 5 Then
                        oDevice.Sqlite = (sValue = "true")
                        If oDevice.Ref <> -1 Then
                            ' A recording is added when the device's own flag is set or when the
                            ' global history setting selects that store (1 for SQLite, 2 for
                            ' InfluxDB). Clearing a flag adds or removes nothing here.
                            If oDevice.Sqlite OrElse gDeviceHistoryAll = 1 Then Espresense.AddSqliteRecording(oDevice.Ref)
                        End If
                    ElseIf iColumn = 6 Then
                        oDevice.InfluxDB = (sValue = "true")
                        If oDevice.Ref <> -1 Then
                            If oDevice.InfluxDB OrElse gDeviceHistoryAll = 2 Then Espresense.AddInfluxRecording(oDevice.Ref)
                        End If
                    End If
                    Espresense.EspresenseDeviceList.Remove(oDevice.Name) ' update the list to maintain current values
                    Espresense.EspresenseDeviceList.Add(oDevice.Name, oDevice)
                    If iRefDel <> -1 Then Espresense.RemoveEspresenseDeviceFromHS(iRefDel)
                    ' Device settings are written to the INI only while the device has a HomeSeer
                    ' ref.
                    If oDevice.Ref <> -1 Then hs.SaveINISetting(Espresense.ESPRESENSE_DEVICE_GROUP, oDevice.Name, oDevice.Ref.ToString & ";" & oDevice.TxGain.ToString & ";" & oDevice.Sqlite.ToString & ";" & oDevice.InfluxDB.ToString, MQTT_INI_FILE)

                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' The topic setting is saved first, then split on ";". A new gateway object is created and
    ''' configured only when the first part is non-empty, so an empty value leaves any existing
    ''' gateway in place.
    ''' </summary>
    Private Sub AcceptOMGTopicEntry(sValue As String)

        hs.SaveINISetting("General", "OMGTopic", sValue, MQTT_INI_FILE)
        gArrOMGTopic = sValue.Split(";"c)
        If gArrOMGTopic(0) <> "" Then
            oOMG = New OpenMQTTGateway
            oOMG.SetupOMGConfiguration()
        End If
    End Sub
    Private Sub AcceptOMGEnableEntry(sValue As String)

        hs.SaveINISetting("General", "OMGEnable", sValue, MQTT_INI_FILE)
        ' The value is saved before it is converted, so non-numeric input is stored even though
        ' the conversion then fails. The gateway is reconfigured only if one already exists.
        gOMGEnable = CInt(sValue)
        If oOMG IsNot Nothing Then oOMG.SetupOMGConfiguration()
    End Sub
End Class
