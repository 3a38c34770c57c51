' Saves each settings-page edit for beacons, Epson printers, resource and process monitoring, a
' command terminal, PowerView, Midea, AirTouch and Venstar. Each Accept method gets a row key and
' the entered text. It writes the value to the MQTT INI file through hs.SaveINISetting, updates
' the matching global in MqttAppModule, and then creates, rebuilds or drops the device object that
' uses it. Row keys are either numeric positions in a list or letter codes such as "P" for poll
' rate. Several handlers call RemoveObsolete for topics of a removed device and AjaxUpdate to
' redraw parts of the page.
Imports MQTTnet
Imports System.Threading
Imports System.Security.Cryptography.X509Certificates

Partial Friend Class LocalASP

    ''' <summary>
    ''' gBeaconEnable is set before any watcher work, so the stop and start calls below run with the
    ''' new mode. Mode "0" tears everything down and drops BeaconCommon. Modes from "3" stop
    ''' scanning but build a fresh BeaconCommon. Any other value keeps or creates BeaconCommon and
    ''' scans. On Linux scanning goes through StartBLEMQTT; on other platforms it goes through a
    ''' BLEWindows watcher.
    ''' </summary>
    Private Sub AcceptBeaconEntry(ByVal sValue As String)
        MqttAppModule.hs.SaveINISetting("General", "BeaconEnable", sValue, MqttAppModule.MQTT_INI_FILE)
        MqttAppModule.gBeaconEnable = CInt(sValue)
        If gLinux Then
            If sValue = "0" Then
                StopBLEMQTT()
                oBLECommon = Nothing
            ElseIf sValue >= "3" Then
                ' Scanning is stopped before BeaconCommon is replaced, so the old scanner is down
                ' before the new object exists.
                StopBLEMQTT()
                oBLECommon = New BeaconCommon
            Else
                Dim bT As String
                If sValue = "1" Then
                    bT = "1"
                Else
                    bT = "0"
                End If

                ' An existing BeaconCommon is kept rather than rebuilt, so switching between the
                ' remaining modes reuses the same instance.
                If oBLECommon Is Nothing Then
                    oBLECommon = New BeaconCommon
                End If

                Dim bRet As Boolean = StartBLEMQTT()
            End If
        Else
            If sValue = "0" Then
                If oBLEWatcher IsNot Nothing Then
                    ' The watcher receives the new mode before it is stopped and released.
                    oBLEWatcher.BeaconEnable = gBeaconEnable
                    oBLEWatcher.StopBleDeviceWatcher()
                    oBLEWatcher = Nothing
                End If
                oBLECommon = Nothing
            ElseIf sValue >= "3" Then
                If oBLEWatcher IsNot Nothing Then
                    oBLEWatcher.BeaconEnable = gBeaconEnable
                    oBLEWatcher.StopBleDeviceWatcher()
                    oBLEWatcher = Nothing
                End If

                oBLECommon = New BeaconCommon
            Else
                ' Both objects are created only when absent, so repeated edits keep one watcher;
                ' the mode is pushed to it whether it is new or reused.
                If oBLECommon Is Nothing Then
                    oBLECommon = New BeaconCommon
                End If
                If oBLEWatcher Is Nothing Then
                    oBLEWatcher = New BLEWindows()
                End If

                oBLEWatcher.BeaconEnable = gBeaconEnable
            End If
        End If
    End Sub

    ''' <summary>
    ''' CInt rounds numeric text, so "-70.6" is stored in gBeaconRSSI as -71, while the INI keeps
    ''' the text as typed.
    ''' </summary>
    Private Sub AcceptBeaconRSSIEntry(ByVal sValue As String)
        MqttAppModule.hs.SaveINISetting("General", "BeaconRSSI", sValue, MqttAppModule.MQTT_INI_FILE)
        MqttAppModule.gBeaconRSSI = CInt(sValue)
    End Sub

    ''' <summary>
    ''' Text that fails to parse counts as 0. Zero and negative values leave both the INI entry and
    ''' gBeaconTimeout unchanged. A value such as "2.5" is saved as typed but held as CInt(2.5) = 2,
    ''' because VB rounds halves to even.
    ''' </summary>
    Private Sub AcceptBeaconTimeoutEntry(ByVal sValue As String)
        Dim dRet As Double
        If Not Double.TryParse(sValue, dRet) Then dRet = 0

        If dRet > 0 Then
            MqttAppModule.hs.SaveINISetting("General", "BeaconTimeout", sValue, MqttAppModule.MQTT_INI_FILE)
            MqttAppModule.gBeaconTimeout = CInt(dRet)
        End If

        ' This runs even when the input was rejected, so BeaconCommon then gets the previous
        ' timeout again.
        If oBLECommon IsNot Nothing Then oBLECommon.BeaconTimeout = gBeaconTimeout
    End Sub

#Region "EPSON"
    ''' <summary>
    ''' Replaces, adds or deletes the printer shown at a given row. The row is the position of its
    ''' key in the enumeration of EpsonDictionary keys, and each key is the printer address. The old
    ''' entry's Poll and Disconnect values carry over to the new address. If the row is past the
    ''' end, sOldIP stays empty and a new printer is added with an empty poll value and Disconnect
    ''' 0. An empty value only deletes.
    ''' </summary>
    Private Sub AcceptEpsonEntry(ByVal sRow As String, ByVal sValue As String)
        Dim row As Integer = CInt(sRow)
        Dim iCount As Integer = 0
        Dim sIP As String = ""
        Dim sPoll As String = ""
        Dim sOldIP As String = ""
        Dim iDisconnect As Integer = 0
        ' If the same IP is already listed at any row, nothing changes.
        If EpsonDictionary.ContainsKey(sValue) Then Exit Sub
        For Each s As String In EpsonDictionary.Keys
            If s = sValue Then Exit Sub
            If iCount = row Then
                sOldIP = s
                Dim Epson As Epson = EpsonDictionary(s)
                sPoll = Epson.Poll
                iDisconnect = Epson.Disconnect
                Epson = Nothing
                Exit For
            End If
            iCount += 1
        Next

        Dim bRemoveBase As Boolean = False
        Dim bRemoveDevice As Boolean = False
        ' Its devices are keyed by host alone, as Epson.New keys a host:port entry.
        Dim sOldID As String = Split(sOldIP, ":")(0)
        ' The old printer is shut down before it leaves the dictionary. Then topics both below and
        ' at its Epson/host base are passed to RemoveObsolete, with both flags still False.
        If sOldIP <> "" Then
            EpsonDictionary(sOldIP).Shutdown()
            EpsonDictionary.Remove(sOldIP)
            RemoveObsolete("Epson/" & sOldID & ":#", bRemoveDevice, bRemoveBase)
            RemoveObsolete("Epson/" & sOldID, bRemoveDevice, bRemoveBase)
        End If

        If sValue <> "" Then
            EpsonDictionary.Add(sValue, New Epson(sValue, sPoll, iDisconnect))
        Else
            RemoveObsolete("Epson/" & sOldID & ":#", bRemoveDevice, bRemoveBase)
            RemoveObsolete("Epson/" & sOldID, bRemoveDevice, bRemoveBase)
        End If

        ' The section is cleared and fully rewritten from the dictionary, so the INI key of a
        ' replaced address does not linger. Each entry is saved as a quoted "poll;disconnect"
        ' pair.
        hs.ClearIniSection("EPSON", MQTT_INI_FILE)
        For Each s As String In EpsonDictionary.Keys
            Dim oEpson As Epson = EpsonDictionary(s)
            hs.SaveINISetting("EPSON", s, """" & oEpson.Poll & ";" & oEpson.Disconnect.ToString & """", MQTT_INI_FILE)
            oEpson = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Finds the address at the given row the same way as AcceptEpsonEntry. It then rebuilds that
    ''' printer with the new poll value instead of changing it in place, keeping its Disconnect
    ''' setting. A row past the end changes nothing.
    ''' </summary>
    Private Sub AcceptEpsonPollEntry(ByVal sRow As String, ByVal sValue As String)
        Dim row As Integer = CInt(sRow)
        Dim iCount As Integer = 0
        Dim sIP As String = ""
        For Each s As String In EpsonDictionary.Keys
            If iCount = row Then
                sIP = s
                Exit For
            End If
            iCount += 1
        Next

        If sIP <> "" Then
            Dim iDisconnect As Integer = 0
            Dim Epson As Epson = EpsonDictionary(sIP)
            ' The old instance is shut down and its Disconnect value read before the dictionary
            ' entry is replaced with a new Epson under the same key.
            Epson.Shutdown()
            iDisconnect = Epson.Disconnect
            Epson = Nothing
            EpsonDictionary.Remove(sIP)
            EpsonDictionary.Add(sIP, New Epson(sIP, sValue, iDisconnect))
            Epson = EpsonDictionary(sIP)
            hs.SaveINISetting("EPSON", sIP, """" & sValue & ";" & iDisconnect.ToString & """", MQTT_INI_FILE)
            Epson = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Only the exact text "true" sets Disconnect to 1; any other text sets 0. The live object is
    ''' changed without a restart, and its INI pair is rewritten with the current Poll.
    ''' </summary>
    Private Sub AcceptEpsonDisconnectEntry(ByVal sRow As String, ByVal sValue As String)
        Dim row As Integer = CInt(sRow)
        Dim iCount As Integer = 0
        Dim sIP As String = ""
        For Each s As String In EpsonDictionary.Keys
            If iCount = row Then
                sIP = s
                Exit For
            End If
            iCount += 1
        Next

        If sIP <> "" Then
            Dim Epson As Epson = EpsonDictionary(sIP)
            If sValue = "true" Then
                Epson.Disconnect = 1
            Else
                Epson.Disconnect = 0
            End If
            hs.SaveINISetting("EPSON", sIP, """" & Epson.Poll & ";" & Epson.Disconnect.ToString & """", MQTT_INI_FILE)
            Epson = Nothing
        End If
    End Sub
#End Region

#Region "Resource Monitoring"
    ''' <summary>
    ''' The row indexes gResourceEnabled directly, and gAnyResources is recomputed after every edit.
    ''' All flags are saved as one ";"-joined string, so True, False, True becomes "1;0;1".
    ''' </summary>
    Private Sub AcceptResourceEntry(ByVal sRow As String, ByVal sValue As String)
        gResourceEnabled(CInt(sRow)) = sValue = "true"
        gAnyResources = gResourceEnabled.Contains(True)
        Dim sEnabled(gResourceEnabled.Length - 1) As Object

        For i As Integer = 0 To gResourceEnabled.Length - 1
            If gResourceEnabled(i) Then
                sEnabled(i) = "1"
            Else
                sEnabled(i) = "0"
            End If
        Next
        hs.SaveINISetting("General", "Resource", Join(sEnabled, ";"), MQTT_INI_FILE)
    End Sub

    ''' <summary>
    ''' Edits the list of extra processes to monitor. Each name has a "proc.&lt;name&gt;" entry in
    ''' PluginList. Clearing a row removes that entry and closes the gap: {"a","b",""} with row 0
    ''' cleared becomes {"b",""}. Editing the last row grows the array by one, leaving a blank
    ''' trailing slot for the next entry.
    ''' </summary>
    Private Sub AcceptProcessEntry(ByVal sRow As String, ByVal sValue As String)
        Dim row As Integer = CInt(sRow)
        Dim sOldProcess As String = gArrExtraProcess(row)
        gArrExtraProcess(row) = sValue
        Dim sPlugin As String
        If sValue = "" Then
            sPlugin = "proc." & sOldProcess
            If PluginList.ContainsKey(sPlugin) Then PluginList.Remove(sPlugin)
            ' When the last row is cleared it is dropped, unless it is row 0. In that case the
            ' single slot stays, already set to "".
            If row = gArrExtraProcess.Length - 1 Then
                If row > 0 Then ReDim Preserve gArrExtraProcess(row - 1)
            Else
                For i As Integer = row To gArrExtraProcess.Length - 2
                    gArrExtraProcess(i) = gArrExtraProcess(i + 1)
                Next
                ReDim Preserve gArrExtraProcess(gArrExtraProcess.Length - 2)
            End If
        Else
            sPlugin = "proc." & sOldProcess
            ' The row already holds the new name, so IndexOf checks only the other rows. The old
            ' plugin entry is kept if another row still names the same process.
            If sOldProcess <> "" AndAlso Array.IndexOf(gArrExtraProcess, sOldProcess) < 0 AndAlso PluginList.ContainsKey(sPlugin) Then PluginList.Remove(sPlugin)
            ' A zeroed Resource is registered for the new name unless one exists, so duplicate
            ' names share one PluginList entry.
            Dim NewResource As Resource = New Resource
            NewResource.CPU = New TimeSpan
            NewResource.HandleCount = 0
            NewResource.NonpagedRAM = 0
            NewResource.PagedRAM = 0
            NewResource.ThreadCount = 0
            NewResource.VirtualRAM = 0
            If Not PluginList.ContainsKey("proc." & sValue) Then PluginList.Add("proc." & sValue, NewResource)

            If row = gArrExtraProcess.Length - 1 Then
                ReDim Preserve gArrExtraProcess(row + 1)
            End If
        End If
        hs.SaveINISetting("General", "ExtraProcess", Join(gArrExtraProcess, ";"), MQTT_INI_FILE)
        ' The process section of the page is redrawn from the updated array.
        AjaxUpdate("ExtraProcessDiv", ExtraProcesses())
    End Sub
#End Region

#Region "APSCommand"
    ''' <summary>
    ''' Row "0" sets the command path and row "1" the interval; any other row is ignored.
    ''' Non-numeric interval text becomes "0", and numeric text is rounded by CInt. The value is
    ''' saved in quotes. After every accepted edit where both interval and path are set, a new
    ''' CommandTerminal replaces oCommand.
    ''' </summary>
    Private Sub AcceptCommandEntry(ByVal sRow As String, ByVal sValueIn As String)
        Dim sValue As String = sValueIn
        Dim sProperty As String

        If sRow = "0" Then
            gAPSCommandPath = sValue
            sProperty = "CommandAPSPath"
        ElseIf sRow = "1" Then
            If Not IsNumeric(sValue) Then sValue = "0"
            gAPSCommandInterval = CInt(sValue)
            sProperty = "CommandAPSInterval"
        Else
            Exit Sub
        End If
        hs.SaveINISetting("General", sProperty, """" & sValue & """", MQTT_INI_FILE)
        If (gAPSCommandInterval > 0) AndAlso (gAPSCommandPath <> "") Then oCommand = New CommandTerminal
    End Sub
#End Region

#Region "PowerView"
    ''' <summary>
    ''' Works like AcceptCommandEntry, with a third row. Row "2" goes through CInt without the
    ''' IsNumeric guard, so it expects numeric text. A new PowerView is built after every accepted
    ''' edit once the interval is positive and an IP is set.
    ''' </summary>
    Private Sub AcceptPowerViewEntry(ByVal sRow As String, ByVal sValueIn As String)
        Dim sValue As String = sValueIn
        Dim sProperty As String

        If sRow = "0" Then
            gPowerViewIP = sValue
            sProperty = "PowerViewIP"
        ElseIf sRow = "1" Then
            If Not IsNumeric(sValue) Then sValue = "0"
            gPowerViewInterval = CInt(sValue)
            sProperty = "PowerViewInterval"
        ElseIf sRow = "2" Then
            gPowerViewURL = CInt(sValue)
            sProperty = "PowerViewURL"
        Else
            Exit Sub
        End If
        hs.SaveINISetting("General", sProperty, """" & sValue & """", MQTT_INI_FILE)
        If (gPowerViewInterval > 0) AndAlso (gPowerViewIP <> "") Then oPowerView = New PowerView
    End Sub
#End Region

#Region "Midea"
    ''' <summary>
    ''' Letter codes choose the field: P poll rate in milliseconds, D discovery, A account, F
    ''' folder, I IP, W password. An empty poll rate is treated as "0".
    ''' </summary>
    Private Sub AcceptMideaEntry(sRow As String, sValueIn As String)
        Dim sValue As String = sValueIn

        If sRow = "P" Then
            If sValue = "" Then sValue = "0"

            If IsNumeric(sValue) Then
                hs.SaveINISetting("General", "MideaPollRate", sValue, MQTT_INI_FILE)
                gMideaPollRate = CInt(sValue)
            Else
                If sValue <> "" Then AjaxUpdate("PAGE_popmessage", "Midea polling rate must be numer in millisecond units")
            End If
        End If
        If sRow = "D" Then MideaDiscover()
        If sRow = "A" Then
            hs.SaveINISetting("General", "MideaAccount", sValue, MQTT_INI_FILE)
            gMideaAccount = sValue
        End If
        If sRow = "F" Then
            ' A trailing separator is added to a non-empty folder, so "data" becomes "data" &
            ' slash. An empty folder stays empty.
            Dim f As String = sValue
            If sValue <> "" Then
                If Not sValue.EndsWith(slash) Then f &= slash
            End If
            gMideaFolder = f
            hs.SaveINISetting("General", "MideaFolder", f, MQTT_INI_FILE)
        End If
        If sRow = "I" Then
            hs.SaveINISetting("General", "MideaIP", sValue, MQTT_INI_FILE)
            gMideaIP = sValue
        End If
        If sRow = "W" Then
            ' The password is kept as entered in gMideaPassword and is passed through
            ' hsCommon.CryptVBS before it is written to the INI file.
            gMideaPassword = sValue
            Dim s As String = hsCommon.CryptVBS(sValue, "MQTT")
            hs.SaveINISetting("General", "MideaPassword", s, MQTT_INI_FILE)
        End If

        ' This runs after every code, D included. Once password, account and a positive poll rate
        ' are all set, each edit builds a new Midea. Otherwise any existing instance is dropped.
        If (gMideaPassword <> "") AndAlso (gMideaAccount <> "") AndAlso (gMideaPollRate > 0) Then
            oMidea = New Midea()
        Else
            If oMidea Is Nothing Then Exit Sub
            oMidea = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Does nothing until a Midea instance exists, that is, until account, password and poll rate
    ''' have been set.
    ''' </summary>
    Private Sub MideaDiscover()
        If oMidea IsNot Nothing Then
            oMidea.MideaDiscover()
        End If
    End Sub
#End Region

#Region "AirTouch"
    ''' <summary>
    ''' oAirTouch holds one device per IP, and the INI key AirTouchIP holds the quoted ";"-joined
    ''' list in the same order. Row "P" sets the poll rate. Numeric rows edit, add or remove the IP
    ''' at that position.
    ''' </summary>
    Private Sub AcceptAirTouchEntry(sRow As String, sValue As String)
        Dim iDevice As Integer = 0
        Dim iRow As Integer

        If sRow = "P" Then
            ' Zero or non-numeric text disables polling by storing 0. Other values pass through
            ' LimitPollRate first.
            If (IsNumeric(sValue)) AndAlso (sValue <> "0") Then
                gAirTouchPollRate = MqttAppModule.LimitPollRate(CInt(sValue))
            Else
                gAirTouchPollRate = 0
            End If

            hs.SaveINISetting("General", "AirTouchPollRate", gAirTouchPollRate.ToString, MQTT_INI_FILE)

            If oAirTouch IsNot Nothing Then
                ' Each device is shut down and replaced by a new one with the same IP. Arrays
                ' allow elements to be assigned while For Each runs, and iDevice tracks the
                ' position.
                For Each Device As AirTouch In oAirTouch
                    Dim sIP As String = Device.IP
                    Device.Shutdown()
                    oAirTouch(iDevice) = New AirTouch(sIP)
                    iDevice += 1
                Next
            End If
        Else
            iRow = CInt(sRow)
            ' This snapshot of position to IP is taken before any change and is used to rebuild
            ' the array and the saved list.
            Dim EntryDict As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)

            If oAirTouch IsNot Nothing Then
                For Each Device As AirTouch In oAirTouch
                    EntryDict.Add(iDevice, Device.IP)
                    iDevice += 1
                Next
            Else
                ' With no devices yet, a non-empty value at any row creates the first device at
                ' index 0; an empty value does nothing.
                If sValue <> "" Then
                    ReDim oAirTouch(0)
                    oAirTouch(0) = New AirTouch(sValue)
                    hs.SaveINISetting("General", "AirTouchIP", """" & sValue & """", MQTT_INI_FILE)
                End If

                Exit Sub
            End If

            ' A deletion shuts down every device, then rebuilds the survivors in order. For IPs
            ' A;B;C with row 1 cleared, devices for A and C are created, "A;C" is saved, and
            ' topics under AirTouch/B are removed. Removing the only device clears all AirTouch
            ' topics instead.
            If sValue = "" Then
                If Not EntryDict.ContainsKey(iRow) Then Exit Sub
                Dim sIP As String = EntryDict(iRow)
                For Each Device As AirTouch In oAirTouch
                    Device.Shutdown()
                    Device = Nothing
                Next
                If EntryDict.Count = 1 Then
                    oAirTouch = Nothing
                    RemoveObsolete("AirTouch/#", False, False)
                    hs.SaveINISetting("General", "AirTouchIP", """""", MQTT_INI_FILE)
                Else
                    ReDim oAirTouch(EntryDict.Count - 2)
                    Dim sNewArray(EntryDict.Count - 2) As String
                    Dim iNew As Integer = 0
                    For iDevice = 0 To EntryDict.Count - 1
                        If iDevice <> iRow Then
                            oAirTouch(iNew) = New AirTouch(EntryDict(iDevice))
                            sNewArray(iNew) = EntryDict(iDevice)
                            iNew += 1
                        Else
                            RemoveObsolete("AirTouch/" & EntryDict(iDevice) & "/#", False, False)
                        End If
                    Next iDevice

                    hs.SaveINISetting("General", "AirTouchIP", """" & Join(sNewArray, ";") & """", MQTT_INI_FILE)
                End If
            Else
                ' An edit inside the list replaces one device and clears the old IP's topics. A
                ' row past the end always appends exactly one device: with two devices, row 5
                ' becomes index 2.
                If iRow < oAirTouch.Length Then
                    oAirTouch(iRow).Shutdown()
                    RemoveObsolete("AirTouch/" & EntryDict(iRow) & "/#", False, False)
                    oAirTouch(iRow) = New AirTouch(sValue)
                    EntryDict(iRow) = sValue
                    Dim sNewArray(EntryDict.Count - 1) As String
                    For iDevice = 0 To EntryDict.Count - 1
                        sNewArray(iDevice) = EntryDict(iDevice)
                    Next
                    hs.SaveINISetting("General", "AirTouchIP", """" & Join(sNewArray, ";") & """", MQTT_INI_FILE)
                Else
                    ReDim Preserve oAirTouch(oAirTouch.Length)
                    iRow = oAirTouch.Length - 1
                    oAirTouch(iRow) = New AirTouch(sValue)
                    Dim sIPs(iRow) As String
                    For iDevice = 0 To iRow
                        sIPs(iDevice) = oAirTouch(iDevice).IP
                    Next
                    hs.SaveINISetting("General", "AirTouchIP", """" & Join(sIPs, ";") & """", MQTT_INI_FILE)
                End If
            End If
        End If
    End Sub
#End Region

#Region "Venstar"
    ''' <summary>
    ''' "P" pushes a poll rate straight to a running Venstar, "D" starts discovery, and numeric rows
    ''' edit the IP list, which is saved ","-joined.
    ''' </summary>
    Private Sub AcceptVenstarEntry(ByVal sRow As String, ByVal sValueIn As String)
        Dim sValue As String = sValueIn
        If sRow = "P" Then
            If sValue = "" Then sValue = "0"

            If IsNumeric(sValue) Then
                hs.SaveINISetting("General", "VenstarPollRate", sValue, MQTT_INI_FILE)
                If oVenstar IsNot Nothing Then oVenstar.PollRateMS = CInt(sValue)
            Else
                If sValue <> "" Then AjaxUpdate("PAGE_popmessage", "Venstar polling rate must be numer in millisecond units")
            End If
        ElseIf sRow = "D" Then
            ' Discovery needs this machine's addresses. The search is started but not awaited; a
            ' one-shot timer waits 5000 ms per local address (two addresses give 10000 ms) and
            ' then redraws the rows through maxWaitTimerElapsed.
            Dim myIPs As System.Net.IPAddress() = hsCommon.GetMyIPs()
            If myIPs Is Nothing Then
                AjaxUpdate("PAGE_popmessage", "Unable to find IPV4 address of this computer.  Unable to perform discovery.")
                Exit Sub
            End If
            Dim oTask As Object

            Dim Discovery As UPnPDevDiscovery = New UPnPDevDiscovery
            oTask = Discovery.SearchDevicesAsync(myIPs, "venstar:thermostat:ecp")
            Discovery = Nothing

            Dim maxWaitTimer As New System.Timers.Timer
            maxWaitTimer.Interval = 5000 * myIPs.Length
            maxWaitTimer.AutoReset = False
            maxWaitTimer.Enabled = True
            AddHandler maxWaitTimer.Elapsed, AddressOf maxWaitTimerElapsed
        Else
            Dim iRow As Integer = CInt(sRow)
            Dim iPIndex As Integer = 0
            Dim iNIndex As Integer = 0

            Dim sProperty As String = ""
            Dim sNewValue As String = ""

            ' With no Venstar or no IP list yet, the value is written to the INI file before New
            ' Venstar runs, and any row number is ignored.
            If (oVenstar Is Nothing) OrElse (oVenstar.IP Is Nothing) Then
                hs.SaveINISetting("General", "VenstarIP", sValue, MQTT_INI_FILE)
                oVenstar = New Venstar
            Else
                Dim sCurent() As String = oVenstar.IP
                Dim sNew As List(Of String) = New List(Of String)
                Dim sOldIP As String = ""

                ' A row past the end leaves sOldIP empty, so no topics are removed for it.
                If iRow <= sCurent.Length - 1 Then
                    sOldIP = sCurent(iRow)
                End If
                ' Clearing blanks the row, then keeps the remaining non-empty IPs once each in
                ' order: {A,B,A} with row 1 cleared becomes {A}. If none remain, Venstar is
                ' dropped.
                If sValue = "" Then
                    sCurent(iRow) = ""
                    For Each s As String In sCurent
                        If (s <> "") AndAlso (Not sNew.Contains(s)) Then sNew.Add(s)
                    Next
                    If sNew.Count = 0 Then
                        sCurent = Nothing
                        oVenstar = Nothing
                    Else
                        ' sNew never has more items than sCurent, so CopyTo fits before the array
                        ' is trimmed to sNew.Count.
                        sNew.CopyTo(sCurent)
                        ReDim Preserve sCurent(sNew.Count - 1)
                    End If
                Else
                    ' As with AirTouch, a row past the end appends one IP whatever its number.
                    If iRow >= sCurent.Length Then
                        ReDim Preserve sCurent(sCurent.Length)
                        sCurent(sCurent.Length - 1) = sValue
                    Else
                        sCurent(iRow) = sValue
                    End If
                End If

                hs.SaveINISetting("General", "VenstarIP", Join(sCurent, ","), MQTT_INI_FILE)
                ' sNew is filled only when clearing, so on an edit any previous IP at that row has
                ' its topics removed.
                If (sOldIP <> "") AndAlso (Not sNew.Contains(sOldIP)) Then
                    RemoveObsolete("Venstar/" & sOldIP & "/#", False, False)
                End If
                If oVenstar IsNot Nothing Then oVenstar.IP = sCurent
                ' The timer handler is reused here to redraw the IP rows right away.
                maxWaitTimerElapsed()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates the model triple stored for one thermostat as "field0;field1;field2". The value must
    ''' contain "-": "abc-xyz" sets field 0 to "abc" and field 2 to "x", keeping field 1, so ";;"
    ''' becomes "abc;;x". Info is first sized to the IP count, and all triples are saved ","-joined.
    ''' </summary>
    Private Sub AcceptVenstarModelEntry(ByVal sRow As String, ByVal sValue As String)
        Dim iRow As Integer = CInt(sRow)
        Dim iPIndex As Integer = 0
        Dim iNIndex As Integer = 0

        Dim sProperty As String = ""
        Dim sNewValue As String = ""

        If (oVenstar Is Nothing) OrElse (oVenstar.IP Is Nothing) Then
            AjaxUpdate("PAGE_popmessage", "No IP has yet been defined for Venstar Thermostat.")
        Else
            Dim Info() As String = oVenstar.Info
            ReDim Preserve Info(oVenstar.IP.Length - 1)
            If iRow >= Info.Length Then
                AjaxUpdate("PAGE_popmessage", "No IP has yet been defined for Venstar Thermostat.")
            Else
                Dim sInfo As String = Info(iRow)
                If sInfo Is Nothing Then sInfo = ";;"
                Dim sLine() As String = sInfo.Split(CChar(";"))
                ReDim Preserve sLine(2)
                Dim n() As String = sValue.Split(CChar("-"))
                sLine(0) = n(0)
                sLine(2) = n(1).Substring(0, 1)
                Info(iRow) = Join(sLine, ";")
                oVenstar.Info = Info
                hs.SaveINISetting("General", "VenstarModel", Join(Info, ","), MQTT_INI_FILE)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Redraws the Venstar IP rows and gives any IP without model info the default "colortouch;;r".
    ''' Without a Venstar object, the IP list is read from the INI file, accepting ";" or "," as
    ''' separator. The loop runs to sIP.Length + 2, so two IPs give rows 0 to 4, ending in three
    ''' blank rows with "colortouch;;c".
    ''' </summary>
    Private Sub maxWaitTimerElapsed()
        Dim sIP() As String
        Dim sInfo() As String

        If oVenstar IsNot Nothing Then
            sIP = oVenstar.IP
            sInfo = oVenstar.Info
            If sInfo.Length < sIP.Length Then
                ReDim Preserve sInfo(sIP.Length - 1)
                ' Only the newly added slots, from the old Info length on, get the default;
                ' existing entries stay as they are.
                For i As Integer = oVenstar.Info.Length To sInfo.Length - 1
                    sInfo(i) = "colortouch;;r"
                Next
                oVenstar.Info = sInfo
            End If
        Else
            Dim sLine As String = hs.GetINISetting("General", "VenstarIP", "", MQTT_INI_FILE)

            If sLine <> "" Then
                sIP = sLine.Replace(";", ",").Split(CChar(","))
            Else
                ReDim sIP(2) : sIP(0) = "" : sIP(1) = "" : sIP(2) = ""
            End If
        End If

        For i As Integer = 0 To sIP.Length + 2
            Dim sCur As String
            Dim sInfo1 As String
            If i >= sIP.Length Then
                sCur = ""
                sInfo1 = "colortouch;;c"
            Else
                sCur = sIP(i)
                If oVenstar IsNot Nothing Then
                    sInfo1 = oVenstar.Info(i)
                Else
                    sInfo1 = "colortouch;;c"
                End If
            End If
            AjaxUpdate("VenstarIPDiv" & i.ToString, VenstarIPEntry(i, sCur, sInfo1))
            AjaxUpdate("PAGE_select", "true")
        Next
    End Sub
#End Region

End Class
