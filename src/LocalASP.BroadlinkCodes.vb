#Region "Imports"
Imports System.Globalization
Imports System.IO
Imports MQTTnet
Imports MQTTnet.Client.Options
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls

#End Region
Partial Class LocalASP

    ''' <summary>
    ''' Rewrites the selected library code with its repeat and pulse fields. sSelectedLibraryItem
    ''' must be longer than 7 characters. Its first two characters name the INI section, since
    ''' AddCommand saves codes under "IR" or "RF", and the key starts after the third character.
    ''' Only the code before the first '|' is kept, and repeat and pulse are appended only when
    ''' either is non-zero. So "ABCD|2|0" with repeat "5" and pulse "x" becomes "ABCD|5|0", while
    ''' two zeros leave just "ABCD".
    ''' </summary>
    Private Sub UpdateCodeIni()
        If sSelectedLibraryItem.Length > 7 Then
            Dim sIni As String = MqttAppModule.hs.GetINISetting(sSelectedLibraryItem.Substring(0, 2), sSelectedLibraryItem.Substring(3), "", "BROADLINK.ini")
            Dim arrIni() As String = sIni.Split("|"c)
            Dim sCode As String = arrIni(0)
            Dim sRepeat As String = "0"
            Dim sPulse As String = "0"
            ' A non-numeric repeat or pulse counts as "0".
            If IsNumeric(sSelectedRepeat) Then sRepeat = sSelectedRepeat
            If IsNumeric(sSelectedPulse) Then sPulse = sSelectedPulse
            If sRepeat <> "0" OrElse sPulse <> "0" Then
                sCode = sCode & "|" & sRepeat & "|" & sPulse
                sSelectedPulse = sPulse
                sSelectedRepeat = sRepeat
            Else
                ' With both at zero the stored code has no extra fields, and the selected values
                ' are blanked.
                sSelectedPulse = ""
                sSelectedRepeat = ""
            End If
            MqttAppModule.hs.SaveINISetting(sSelectedLibraryItem.Substring(0, 2), sSelectedLibraryItem.Substring(3), sCode, "BROADLINK.ini")
            AjaxUpdate("BroadlinkPulseDiv", BroadlinkEditPulseJui())
            AjaxUpdate("BroadlinkRepeatDiv", BroadlinkEditRepeatJui())
        Else
            AjaxUpdate("PAGE_popmessage", "Item from library first needs to be selected before being edited")
        End If
    End Sub

    ''' <summary>
    ''' The name applies to the next code that AddCommand stores. AddCommand clears it after each
    ''' save, so every code needs a name set before it.
    ''' </summary>
    Private Sub BroadlinkCodeName(ByVal sValue As String)
        MqttAppModule.gBroadlinkCodeName = sValue
        BroadlinkClearProntoTextBox()
    End Sub

    Private Sub BroadlinkApplianceName(ByVal sValue As String)
        ' The appliance name becomes the first half of each stored key, "Appliance|Code", in
        ' AddCommand.
        MqttAppModule.gBroadlinkApplianceName = sValue
        MqttAppModule.hs.SaveINISetting("General", "Broadlink_Appliance", """" & MqttAppModule.gBroadlinkApplianceName & """", MqttAppModule.MQTT_INI_FILE)
    End Sub

    ''' <summary>
    ''' sValue is either a path to a text file or a single Pronto code. In a file, each non-blank
    ''' line shorter than 50 characters is taken as a code name, with spaces turned into
    ''' underscores, and each longer line is converted as a Pronto code. AddCommand clears the name
    ''' after each stored code, so a file must alternate name and code lines. A second code with no
    ''' name line before it is converted but not stored.
    ''' </summary>
    Private Sub BroadlinkImport(ByVal sValue As String)
        Dim bFileExists As Boolean = False
        ' Any exception here leaves bFileExists False, so the value is then treated as a code.
        Try
            If File.Exists(sValue) Then bFileExists = True
        Catch ex As Exception
        End Try
        If bFileExists Then
            Dim sText As String = My.Computer.FileSystem.ReadAllText(sValue)
            ' CR characters are dropped first, so CRLF and LF line endings split into the same
            ' lines.
            Dim arrLines() As String = sText.Replace(vbCr, "").Split(ControlChars.Lf)
            For i As Integer = 0 To arrLines.Length - 1
                If arrLines(i) <> "" Then
                    If arrLines(i).Length < 50 Then
                        MqttAppModule.gBroadlinkCodeName = arrLines(i).Replace(" ", "_")
                    Else
                        ConvertToBroadlink(arrLines(i))
                    End If
                End If
            Next
        Else
            ' A typed code is refused without a name, since AddCommand would discard it.
            If MqttAppModule.gBroadlinkCodeName = "" Then
                BroadlinkFeedback("Code name has not been entered")
            Else
                ConvertToBroadlink(sValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Converts a space-separated Pronto hex code into a Broadlink byte packet and hands it to
    ''' AddCommand. Word 1 is the carrier frequency word and words 4 onward are burst durations;
    ''' words 0, 2 and 3 are not read. The frequency word times 0.241246 is the carrier period in
    ''' microseconds, and dPeriod is its reciprocal, so dividing a duration word by dPeriod gives
    ''' microseconds. Frequency word 006D (109) gives about 26.3 µs, and duration word 0022 (34)
    ''' then gives 894 µs.
    ''' </summary>
    Private Sub ConvertToBroadlink(ByVal sValue As String)
        If sValue.Length < 4 Then
            BroadlinkFeedback("Pronto code must contain at lease four bytes")
        Else
            ' Words must be separated by single spaces. A doubled space yields an empty word,
            ' which then fails the hex check.
            Dim arrPronto() As String = sValue.Split(" "c)
            If arrPronto.Length < 4 Then
                BroadlinkFeedback("Pronto code cannot be under four bytes")
            Else
                ' iCount starts as the number of duration words and grows to the number of bytes
                ' after the 4-byte header.
                Dim iCount As UShort = CUShort(arrPronto.Length - 4)
                Dim dValue As Double
                Dim iValue As Integer
                If Not Integer.TryParse(arrPronto(1), NumberStyles.HexNumber, CultureInfo.InvariantCulture, iValue) Then
                    BroadlinkFeedback("Pronto frequency " & arrPronto(1) & " is not valid hex")
                Else
                    dValue = iValue
                    Dim dPeriod As Double = 1 / (dValue * 0.241246)
                    Dim arrDurations(iCount + 6 - 1) As Double
                    Dim iDuration As Integer = 0
                    Dim arrBytes() As Byte
                    Dim iIndex As Integer
                    Dim iRemainder As Integer
                    ' Any word that is not hex aborts the whole conversion before anything is
                    ' stored.
                    For iWord As Integer = 4 To arrPronto.Length - 1
                        If Not Integer.TryParse(arrPronto(iWord), NumberStyles.HexNumber, CultureInfo.InvariantCulture, iValue) Then
                            BroadlinkFeedback("Pronto code " & arrPronto(iWord) & " is not valid hex")
                            Return
                        End If
                        dValue = iValue
                        arrDurations(iDuration) = Math.Round(dValue / dPeriod, 0)
                        iDuration += 1
                    Next
                    ' The packet holds 4 header bytes, one byte per duration and 2 trailing bytes.
                    ' Durations that need more space grow it below.
                    ReDim arrBytes(iCount + 4 + 2 - 1)
                    iIndex = 4
                    For iCode As Integer = 0 To iCount - 1
                        ' A Broadlink tick is 8192/269, about 30.45 µs, so 894 µs becomes 29
                        ' ticks. A value under 256 takes one byte.
                        Dim iTicks As Integer = CInt(arrDurations(iCode) * 269 / 8192)
                        If iTicks < 256 Then
                            arrBytes(iIndex) = CByte(iTicks)
                            iIndex += 1
                        Else
                            ' A longer duration is written as a 0 byte followed by the tick count,
                            ' high byte first, so 300 ticks become 0, 1, 44. ReDim to Length + 1
                            ' adds two elements, and iCount grows by the same two bytes.
                            ReDim Preserve arrBytes(arrBytes.Length + 1)
                            arrBytes(iIndex) = 0
                            arrBytes(iIndex + 1) = CByte((iTicks >> 8) And 255)
                            arrBytes(iIndex + 2) = CByte(iTicks And 255)
                            iIndex += 3
                            iCount = CUShort(iCount + 2)
                        End If
                    Next
                    iCount = CUShort(iCount + 2)
                    ' Bytes 0 and 1 and the two trailer bytes are fixed values. Bytes 2 and 3
                    ' receive the length once padding is known.
                    arrBytes(0) = 38
                    arrBytes(1) = 0
                    arrBytes(iIndex) = 13
                    arrBytes(iIndex + 1) = 5
                    iIndex = arrBytes.Length
                    ' The packet is zero-padded until its length plus 4 is a multiple of 16, and
                    ' each pad byte is counted in iCount. With 10 short durations the packet is 16
                    ' bytes and (16 + 4) Mod 16 is 4. Twelve pad bytes then bring it to 28 and
                    ' iCount to 24, the length without the header.
                    iRemainder = (arrBytes.Length + 4) Mod 16
                    If iRemainder > 0 Then
                        ReDim Preserve arrBytes(arrBytes.Length + (16 - iRemainder) - 1)
                        While iIndex < arrBytes.Length
                            arrBytes(iIndex) = 0
                            iIndex += 1
                            iCount = CUShort(iCount + 1)
                        End While
                    End If
                    ' The count is stored low byte first in bytes 2 and 3.
                    arrBytes(2) = CByte(iCount And 255)
                    arrBytes(3) = CByte((iCount >> 8) And 255)
                    ' AddCommand files PRONTO codes under the IR section.
                    MqttAppModule.gBroadlinkLeanType = MqttAppModule.BroadlinkLeanType.PRONTO
                    AddCommand(arrBytes)
                End If
            End If
        End If
    End Sub

    Private Sub BroadlinkSaveFile()
    End Sub

    ''' <summary>
    ''' Rebuilds every Broadlink receive entry and HomeSeer device for the current
    ''' gBroadlinkHSModel. Model 0 keys end at the appliance, "Broadlink/IP/Type/Appliance" (4
    ''' parts), and model 1 keys add the code name (5 parts), as SyncBroadlinkToIni builds them. Old
    ''' entries are first taken out and their devices deleted. They are then recreated from
    ''' BROADLINK.ini, and entries that had a device are reassigned through AssignCode with the IP
    ''' from part 1.
    ''' </summary>
    Private Sub SwapHSModel()
        Dim iMinParts As Integer
        ' The part threshold is 4 when the model is 1 and 5 otherwise. A shorter key keeps its
        ' device, though an entry that had one still leaves the receive dictionary.
        If MqttAppModule.gBroadlinkHSModel = 1 Then
            iMinParts = 4
        Else
            iMinParts = 5
        End If
        Dim dictBroadlink As New Dictionary(Of String, MqttReport)
        Dim sPrefix As String = "Broadlink/"
        ' The Broadlink entries are copied out under a protected scan, so the removals below never
        ' change MQTTReceiveDictionary while it is enumerated. The marker pushed onto
        ' gReceiveProtected and stored in gReceiveProtected2 identifies this call site. Exceptions
        ' in the scan are swallowed so the stack is always popped and the lock set again, though
        ' the copy may then be partial.
        MqttAppModule.gReceiveProtected.Push(-78)
        MqttAppModule.MQTTReceiveDictionaryLock.Reset()
        Try
            For Each kvp As KeyValuePair(Of String, MqttReport) In MqttAppModule.MQTTReceiveDictionary
                If kvp.Key.Length > sPrefix.Length AndAlso kvp.Key.StartsWith(sPrefix) Then dictBroadlink.Add(kvp.Key, kvp.Value)
            Next
        Catch ex As Exception
        End Try
        MqttAppModule.gReceiveProtected2 = -78
        If MqttAppModule.gReceiveProtected.Count > 0 Then MqttAppModule.gReceiveProtected.Pop()
        MqttAppModule.MQTTReceiveDictionaryLock.Set()
        For Each kvp As KeyValuePair(Of String, MqttReport) In dictBroadlink
            Dim arrParts() As String = kvp.Key.Split("/"c)
            ' An entry with a device always leaves the receive dictionary. Its device and
            ' reference mapping are deleted only for keys with enough parts.
            If kvp.Value.Ref <> -1 Then
                MqttAppModule.MQTTReceiveDictionaryRemove(kvp.Key)
                If arrParts.Length >= iMinParts Then
                    MqttAppModule.RemoveFromMQTTRefDictionary(kvp.Value.Ref, kvp.Key)
                    MqttAppModule.DeleteDeviceAndParentLink(kvp.Value.Ref, False)
                End If
            Else
                If arrParts.Length >= iMinParts Then MqttAppModule.MQTTReceiveDictionaryRemove(kvp.Key)
            End If
        Next
        ' SyncBroadlinkToIni and AssignCode run once per old key, so an appliance with several
        ' codes is synced and assigned more than once.
        For Each kvp As KeyValuePair(Of String, MqttReport) In dictBroadlink
            Dim arrParts() As String = kvp.Key.Split("/"c)
            If kvp.Value.Ref <> -1 Then
                If arrParts.Length >= iMinParts Then
                    SyncBroadlinkToIni(arrParts(2), arrParts(3))
                    AssignCode(arrParts(2) & "/" & arrParts(3), arrParts(1))
                End If
            Else
                If arrParts.Length >= iMinParts Then SyncBroadlinkToIni(arrParts(2), arrParts(3))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates or refreshes the HomeSeer devices for one appliance on one unit; sSelectedAppliance
    ''' is "Type/Appliance" and sIP the unit address. SyncBroadlinkToIni runs first so the receive
    ''' entries exist and carry the current codes. In model 0 the appliance is one feature with a
    ''' select-list control per code, under a parent keyed "Broadlink/IP/Type". In model 1 each code
    ''' is its own button feature under a parent keyed by the full appliance key.
    ''' </summary>
    Private Sub AssignCode(ByVal sSelectedAppliance As String, ByVal sIP As String)
        If sSelectedAppliance = "" Then
            BroadlinkFeedback("No IR/RF code selected for assignment")
        Else
            Dim sBase As String = "Broadlink/" & sIP & "/"
            Dim arrAppliance() As String = sSelectedAppliance.Split("/"c)
            Dim sKey As String = sBase & sSelectedAppliance
            SyncBroadlinkToIni(arrAppliance(0), arrAppliance(1))
            If MqttAppModule.gBroadlinkHSModel = 0 Then
                Dim oReport As New MqttReport
                If MqttAppModule.MQTTReceiveDictionary.TryGetValue(sKey, oReport) Then
                    Dim sParent As String = sBase & arrAppliance(0)
                    Dim iParent As Integer
                    ' A parent recorded in ParentDictionary but no longer present in HomeSeer is
                    ' dropped and recreated.
                    If Not MqttAppModule.ParentDictionary.TryGetValue(sParent, iParent) Then
                        iParent = hsCommon.NewParent(sParent)
                    Else
                        If Not MqttAppModule.hs.DoesRefExist(iParent) Then
                            MqttAppModule.ParentDictionary.Remove(sParent)
                            iParent = hsCommon.NewParent(sParent)
                        End If
                    End If
                    ' Ref -1 marks an entry without a device. A virtual device named after the
                    ' key, with '/' replaced by '-', is created and recorded in the reference map.
                    If oReport.Ref = -1 Then
                        Dim sName As String = sKey.Replace("/", "-")
                        Dim iRef As Integer = hsCommon.UseNextVirtualDevice(sName, sKey, sName, iParent, False)
                        oReport.Ref = iRef
                        oReport.Accept = True
                        MqttAppModule.AddToMQTTRefDictionary(iRef, sKey)
                        hsCommon.UpdateDeviceProperties(oReport, False)
                    End If
                    Dim dictVGP As Dictionary(Of String, MqttAppModule.VGPItem) = oReport.GetVGP
                    ' Controls and graphics are cleared first, so each call rebuilds the list from
                    ' the entry's current codes instead of adding to it.
                    MqttAppModule.hs.ClearStatusControlsByRef(oReport.Ref)
                    MqttAppModule.hs.ClearStatusGraphicsByRef(oReport.Ref)
                    For Each kvp As KeyValuePair(Of String, MqttAppModule.VGPItem) In dictVGP
                        AddVSP(kvp.Value.HSStatus, kvp.Value.HSValue, oReport.Ref)
                        MqttAppModule.hs.AddStatusGraphicToFeature(oReport.Ref, New StatusGraphic("/images/HomeSeer/status/play.png", CDbl(kvp.Value.HSValue), ""))
                    Next
                    ' The model 0 feature value is reset to 0 after the rebuild.
                    MqttAppModule.hs.UpdatePropertyByRef(oReport.Ref, EProperty.Value, 0.0)
                    Database.SaveReceive(oReport)
                Else
                    BroadlinkFeedback("Appliance " & sKey & " missing.  No HS device created")
                End If
            Else
                ' Model 1 collects every receive key that starts with the appliance key and is
                ' longer than it, which are the per-code keys, under the same protected scan as
                ' SwapHSModel.
                Dim hsAssociated As HashSet(Of Integer) = Nothing
                Dim listKeys As New List(Of String)
                MqttAppModule.gReceiveProtected.Push(-59)
                MqttAppModule.MQTTReceiveDictionaryLock.Reset()
                Try
                    For Each sReceiveKey As String In MqttAppModule.MQTTReceiveDictionary.Keys
                        If sReceiveKey.Length > sKey.Length AndAlso sReceiveKey.StartsWith(sKey) Then listKeys.Add(sReceiveKey)
                    Next
                Catch ex As Exception
                End Try
                MqttAppModule.gReceiveProtected2 = -59
                If MqttAppModule.gReceiveProtected.Count > 0 Then MqttAppModule.gReceiveProtected.Pop()
                MqttAppModule.MQTTReceiveDictionaryLock.Set()
                Dim sParent As String = sBase & sSelectedAppliance
                Dim iParent As Integer
                If Not MqttAppModule.ParentDictionary.TryGetValue(sParent, iParent) Then
                    iParent = hsCommon.NewParent(sParent)
                Else
                    If Not MqttAppModule.hs.DoesRefExist(iParent) Then
                        MqttAppModule.ParentDictionary.Remove(sParent)
                        iParent = hsCommon.NewParent(sParent)
                    End If
                    ' Associated devices are read only when the parent already existed. Each
                    ' feature still backed by a code is removed from this set, and whatever
                    ' remains at the end is deleted.
                    hsAssociated = CType(MqttAppModule.hs.GetPropertyByRef(iParent, EProperty.AssociatedDevices), HashSet(Of Integer))
                End If
                For Each sReceiveKey As String In listKeys
                    Dim oReport As MqttReport = MqttAppModule.MQTTReceiveDictionary(sReceiveKey)
                    If oReport.Ref = -1 Then
                        Dim sName As String = sReceiveKey.Replace("/", "-")
                        Dim iRef As Integer = hsCommon.UseNextVirtualDevice(sName, sKey, sName, iParent, False)
                        oReport.Ref = iRef
                        oReport.Accept = True
                        MqttAppModule.AddToMQTTRefDictionary(iRef, sReceiveKey)
                        hsCommon.UpdateDeviceProperties(oReport, False)
                    ElseIf hsAssociated IsNot Nothing Then
                        hsAssociated.Remove(oReport.Ref)
                    End If
                    Dim dictVGP As Dictionary(Of String, MqttAppModule.VGPItem) = oReport.GetVGP
                    MqttAppModule.hs.ClearStatusControlsByRef(oReport.Ref)
                    For Each kvp As KeyValuePair(Of String, MqttAppModule.VGPItem) In dictVGP
                        ' SyncBroadlinkToIni gives each model 1 entry a single code, so this loop
                        ' adds one button and sets the value to that code's number.
                        AddToggle(kvp.Value.HSStatus, kvp.Value.HSValue, oReport.Ref)
                        MqttAppModule.hs.ClearStatusGraphicsByRef(oReport.Ref)
                        MqttAppModule.hs.AddStatusGraphicToFeature(oReport.Ref, New StatusGraphic("/images/HomeSeer/status/play.png", CDbl(kvp.Value.HSValue), ""))
                        MqttAppModule.hs.UpdatePropertyByRef(oReport.Ref, EProperty.Value, CDbl(kvp.Value.HSValue))
                    Next
                    Database.SaveReceive(oReport)
                Next
                If hsAssociated IsNot Nothing Then
                    For Each iFeature As Integer In hsAssociated
                        MqttAppModule.hs.DeleteFeature(iFeature)
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the HomeSeer devices of one appliance on the active unit, looking under IR first and
    ''' then RF. The receive entry is kept but marked not accepted with Ref -1, so a later
    ''' AssignCode can create its device again.
    ''' </summary>
    Private Sub RemoveCode(ByVal sSelectedAppliance As String)
        If sSelectedAppliance = "" Then
            BroadlinkFeedback("No IR/RF appliance selected for removal")
        Else
            Dim sIP As String = hsCommon.IPOnly(MqttAppModule.gArrBroadlinkIP(MqttAppModule.gBroadlinkActiveUnit))
            Dim sBase As String = "Broadlink/" & sIP & "/"
            Dim sKey As String = sBase & "IR/" & sSelectedAppliance
            Dim oReport As New MqttReport
            If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sKey, oReport) Then
                oReport = New MqttReport
                oReport.Init()
                sKey = sBase & "RF/" & sSelectedAppliance
                If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sKey, oReport) Then
                    ' When neither type has the appliance, only a log line is written.
                    hsCommon.hsWritelog("branelorMQTT Debug", "Unable for find Broadlink Appliance " & sSelectedAppliance & " for " & sKey)
                    Return
                End If
            End If
            If MqttAppModule.gBroadlinkHSModel = 0 Then
                MqttAppModule.RemoveFromMQTTRefDictionary(oReport.Ref, sKey)
                MqttAppModule.hs.DeleteFeature(oReport.Ref)
            Else
                ' In model 1 the parent is keyed by the appliance key itself, so all its code
                ' features are deleted along with it.
                Dim sParent As String = sKey
                Dim iParent As Integer
                If Not MqttAppModule.ParentDictionary.TryGetValue(sParent, iParent) Then
                    BroadlinkFeedback("Unable for find parent for " & sParent)
                    Return
                End If
                Dim hsAssociated As HashSet(Of Integer) = CType(MqttAppModule.hs.GetPropertyByRef(iParent, EProperty.AssociatedDevices), HashSet(Of Integer))
                For Each iFeature As Integer In hsAssociated
                    MqttAppModule.RemoveFromMQTTRefDictionary(iFeature, sKey)
                    MqttAppModule.hs.DeleteFeature(iFeature)
                Next
                MqttAppModule.hs.DeleteDevice(iParent)
                MqttAppModule.ParentDictionary.Remove(sParent)
            End If
            oReport.Accept = False
            oReport.Ref = -1
            Database.SaveReceive(oReport)
        End If
    End Sub

    ''' <summary>
    ''' Stores a learned or converted code in BROADLINK.ini and refreshes the appliance's entries.
    ''' The learning flag is cleared first, even when no code name is set and the code is dropped.
    ''' The section is the learned type, with PRONTO filed as IR, and the key is "Appliance|Code",
    ''' for example "TV|Power" in section IR.
    ''' </summary>
    Public Sub AddCommand(ByVal data() As Byte)
        MqttAppModule.gLearningInProcess = False
        If MqttAppModule.gBroadlinkCodeName <> "" Then
            Dim sType As String
            If MqttAppModule.gBroadlinkLeanType = MqttAppModule.BroadlinkLeanType.IR Then
                sType = "IR"
            ElseIf MqttAppModule.gBroadlinkLeanType = MqttAppModule.BroadlinkLeanType.RF Then
                sType = "RF"
            ElseIf MqttAppModule.gBroadlinkLeanType = MqttAppModule.BroadlinkLeanType.PRONTO Then
                sType = "IR"
            Else
                BroadlinkFeedback("Add Code, but no learn operation started")
                Return
            End If
            BroadlinkFeedback("Learn complete")
            ' sLastLearnedCode records type, appliance and code joined by '|'.
            sLastLearnedCode = sType & "|" & MqttAppModule.gBroadlinkApplianceName & "|" & MqttAppModule.gBroadlinkCodeName
            ' The learn type is reset, so a later call that has a name but no new learn operation
            ' reports that none was started.
            MqttAppModule.gBroadlinkLeanType = MqttAppModule.BroadlinkLeanType.Unknown
            Dim sHex As String = Broadlink.NET.ByteArrayExtensions.ByteToHex(data)
            MqttAppModule.hs.SaveINISetting(sType, MqttAppModule.gBroadlinkApplianceName & "|" & MqttAppModule.gBroadlinkCodeName, sHex, "BROADLINK.ini")
            SyncBroadlinkToIni(sType, MqttAppModule.gBroadlinkApplianceName)
            ' A setting of 0 assigns the appliance at once on the active unit.
            If MqttAppModule.gBroadlinkAutoAssignment = 0 Then AssignCode(sType & "/" & MqttAppModule.gBroadlinkApplianceName, hsCommon.IPOnly(MqttAppModule.gArrBroadlinkIP(MqttAppModule.gBroadlinkActiveUnit)))
            MqttAppModule.gBroadlinkCodeName = ""
            BroadlinkUpdateCodeSelect()
            BroadlinkUpdateRFLearnButton(0)
        End If
    End Sub

    ''' <summary>
    ''' Builds or refreshes the receive entries for one appliance from a BROADLINK.ini section, for
    ''' every unit with a non-empty IP. Model 0 makes one list entry per appliance whose values are
    ''' "None" plus each code of the appliance. Model 1 makes one toggle entry per code with a
    ''' single "Send" value. Each entry is saved to the database.
    ''' </summary>
    Private Sub SyncBroadlinkToIni(ByVal sFileType As String, ByVal sAppliance As String)
        For iUnit As Integer = 0 To MqttAppModule.gArrBroadlinkIP.Length - 1
            If MqttAppModule.gArrBroadlinkIP(iUnit) <> "" Then
                If MqttAppModule.gBroadlinkHSModel = 0 Then
                    Dim sKey As String = "Broadlink/" & hsCommon.IPOnly(MqttAppModule.gArrBroadlinkIP(iUnit)) & "/" & sFileType & "/" & sAppliance
                    Dim oReport As New MqttReport
                    If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sKey, oReport) Then
                        oReport = New MqttReport
                        With oReport
                            .Init()
                            .Source = sKey
                            .PluginDevice = 1
                            .Topic = .Source & "/set"
                            .Template = ""
                            .StatusType = StatusTypes.List
                            .Misc = 512
                        End With
                        MqttAppModule.MQTTReceiveDictionaryAdd(sKey, oReport)
                    End If
                    oReport.ClearVGP()
                    oReport.AddVGPNew("None", "None", "")
                    ' iCount starts at 2 and VgpMax is set after each code, so an appliance with
                    ' two codes ends with VgpMax 4. With no codes, VgpMax is not changed here.
                    Dim iCount As Integer = 2
                    For Each sIniKey As String In MqttAppModule.hs.GetIniSection(sFileType, "BROADLINK.ini").Keys
                        Dim arrIniKey() As String = sIniKey.Split("|"c)
                        ' Keys are "Appliance|Code", and the code part becomes the label.
                        If arrIniKey(0) = sAppliance Then
                            oReport.AddVGPNew(sIniKey, arrIniKey(1), "")
                            iCount += 1
                            oReport.VgpMax = iCount
                        End If
                    Next
                    Database.SaveReceive(oReport)
                Else
                    ' Codes are numbered 1, 2 and so on in section order, restarting for each
                    ' unit. Each number is the HSValue that AssignCode uses as the button's
                    ' target.
                    Dim iValue As Integer = 1
                    For Each sIniKey As String In MqttAppModule.hs.GetIniSection(sFileType, "BROADLINK.ini").Keys
                        Dim arrIniKey() As String = sIniKey.Split("|"c)
                        If arrIniKey(0) = sAppliance Then
                            Dim sKey As String = "Broadlink/" & hsCommon.IPOnly(MqttAppModule.gArrBroadlinkIP(iUnit)) & "/" & sFileType & "/" & arrIniKey(0) & "/" & arrIniKey(1)
                            Dim oReport As New MqttReport
                            Dim oVGP As MqttAppModule.VGPItem
                            If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sKey, oReport) Then
                                oReport = New MqttReport
                                With oReport
                                    .Init()
                                    .Source = sKey
                                    .PluginDevice = 1
                                    .Topic = .Source & "/set"
                                    .Template = ""
                                    .StatusType = StatusTypes.Toggle
                                    .Misc = 512
                                End With
                                MqttAppModule.MQTTReceiveDictionaryAdd(sKey, oReport)
                            End If
                            oReport.ClearVGP()
                            oReport.VgpMax = 1
                            oVGP = New MqttAppModule.VGPItem
                            oVGP.MQTTKey = sIniKey
                            oVGP.HSValue = iValue
                            oVGP.HSControl = "Send"
                            oVGP.HSStatus = "Send"
                            oReport.AddVGP(oVGP)
                            iValue += 1
                            Database.SaveReceive(oReport)
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Makes sure a "Broadlink" parent device exists, then resynchronises IR and RF before
    ''' refreshing the code selector.
    ''' </summary>
    Private Sub BroadlinkSync()
        Dim sParent As String = "Broadlink"
        Dim iParent As Integer
        If Not MqttAppModule.ParentDictionary.TryGetValue(sParent, iParent) Then iParent = hsCommon.NewParent(sParent)
        BroadlinkSyncOne("IR")
        BroadlinkSyncOne("RF")
        BroadlinkUpdateCodeSelect()
    End Sub

    ''' <summary>
    ''' Resynchronises every appliance entry of one type ("IR" or "RF") on each unit with the INI
    ''' section of the same name in upper case. Existing entries under the unit's type path are
    ''' first reset to a single "None" value, then each code is appended again. Section keys not
    ''' made of exactly two '|' parts are migrated to appliance "Generic". An entry still keyed by
    ''' the bare type path is moved to ".../Generic" along with its device reference.
    ''' </summary>
    Private Sub BroadlinkSyncOne(ByVal sTopic As String)
        Dim oReport As MqttReport
        Dim dictIni As Dictionary(Of String, String) = MqttAppModule.hs.GetIniSection(sTopic.ToUpper(), "BROADLINK.ini")
        For iUnit As Integer = 0 To MqttAppModule.gArrBroadlinkIP.Length - 1
            If MqttAppModule.gArrBroadlinkIP(iUnit) = "" Then Continue For
            Dim sBase As String = "Broadlink/" & hsCommon.IPOnly(MqttAppModule.gArrBroadlinkIP(iUnit)) & "/" & sTopic
            Dim dictNew As New Dictionary(Of String, String)
            Dim bRenamed As Boolean
            MqttAppModule.gReceiveProtected.Push(-72)
            MqttAppModule.MQTTReceiveDictionaryLock.Reset()
            Try
                For Each sReceiveKey As String In MqttAppModule.MQTTReceiveDictionary.Keys
                    ' The reset changes only each entry's contents, never the dictionary's keys,
                    ' so it is done during the protected scan.
                    If sReceiveKey.Length >= sBase.Length Then
                        If sReceiveKey.StartsWith(sBase) Then
                            oReport = MqttAppModule.MQTTReceiveDictionary(sReceiveKey)
                            oReport.ClearVGP()
                            MqttAppModule.hs.ClearStatusControlsByRef(oReport.Ref)
                            oReport.VgpMax = 1
                            oReport.AddVGPNew("None", "None", "")
                            AddVSP("None", 0.0, oReport.Ref)
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
            MqttAppModule.gReceiveProtected2 = -72
            If MqttAppModule.gReceiveProtected.Count > 0 Then MqttAppModule.gReceiveProtected.Pop()
            MqttAppModule.MQTTReceiveDictionaryLock.Set()
            bRenamed = False
            If dictIni.Count > 0 Then
                For Each kvp As KeyValuePair(Of String, String) In dictIni
                    Dim arrKey() As String = kvp.Key.Split("|"c)
                    ' Any other key is wrapped whole, so "Power" becomes "Generic|Power".
                    If arrKey.Length = 2 Then
                        dictNew.Add(kvp.Key, kvp.Value)
                    Else
                        ReDim arrKey(1)
                        arrKey(0) = "Generic"
                        arrKey(1) = kvp.Key
                        bRenamed = True
                        Dim sNewKey As String = Join(arrKey, "|")
                        dictNew.Add(sNewKey, kvp.Value)
                        ' The move happens only when the bare type path has an entry. The old
                        ' record is deleted even when ".../Generic" already exists and nothing was
                        ' moved.
                        If MqttAppModule.MQTTReceiveDictionary.ContainsKey(sBase) Then
                            Dim sNewSource As String = sBase & "/" & arrKey(0)
                            If Not MqttAppModule.MQTTReceiveDictionary.ContainsKey(sNewSource) Then
                                Dim oOldReport As MqttReport = MqttAppModule.MQTTReceiveDictionary(sBase)
                                Dim iRef As Integer = oOldReport.Ref
                                If MqttAppModule.MQTTReceiveRefDictionary.ContainsKey(iRef) Then
                                    MqttAppModule.RemoveFromMQTTRefDictionary(iRef, sBase)
                                    MqttAppModule.AddToMQTTRefDictionary(iRef, sNewSource)
                                End If
                                oOldReport.Source = sNewSource
                                MqttAppModule.MQTTReceiveDictionaryAdd(sNewSource, oOldReport)
                                Database.SaveReceive(oOldReport)
                            End If
                            MqttAppModule.MQTTReceiveDictionaryRemove(sBase)
                            Database.DeleteSourceRecord(sBase)
                        End If
                    End If
                Next
                ' The section is rewritten only when a key was renamed, which drops the old key
                ' forms.
                If bRenamed Then
                    MqttAppModule.hs.ClearIniSection(sTopic.ToUpper(), "BROADLINK.ini")
                    For Each kvp As KeyValuePair(Of String, String) In dictNew
                        MqttAppModule.hs.SaveINISetting(sTopic.ToUpper(), kvp.Key, kvp.Value, "BROADLINK.ini")
                    Next
                End If
                For Each sCodeKey As String In dictNew.Keys
                    Dim arrCode() As String = sCodeKey.Split("|"c)
                    Dim sSource As String = sBase & "/" & arrCode(0)
                    oReport = New MqttReport
                    ' A missing appliance entry is created with Init and its Source, then passed
                    ' to NewBroadlinkFeature.
                    If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sSource, oReport) Then
                        oReport = New MqttReport
                        oReport.Init()
                        oReport.Source = sSource
                        NewBroadlinkFeature(oReport)
                    End If
                    Dim dictVGP As Dictionary(Of String, MqttAppModule.VGPItem) = oReport.GetVGP
                    ' Each code gets a VgpMax one past the entry's current value count, and its
                    ' select-list control gets the same number as its target value.
                    oReport.VgpMax = dictVGP.Count + 1
                    oReport.AddVGPNew(sCodeKey, arrCode(1), "")
                    Database.SaveReceive(oReport)
                    AddVSP(sCodeKey, oReport.VgpMax, oReport.Ref)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds one text select-list entry to a feature. Any failure is caught and written to the
    ''' console with the ref and whether it is a device, so a bad ref does not stop the calling
    ''' rebuild loop.
    ''' </summary>
    Public Sub AddVSP(ByVal sKey As String, ByVal Value As Double, ByVal iRef As Integer)
        Try
            Dim oControl As New StatusControl(EControlType.TextSelectList)
            oControl.ControlUse = EControlUse.On
            oControl.IsRange = False
            oControl.TargetValue = Value
            oControl.Label = sKey
            MqttAppModule.hs.AddStatusControlToFeature(iRef, oControl)
        Catch ex As Exception
            Console.WriteLine(ex.Message & " " & iRef.ToString() & " isDevice " & MqttAppModule.hs.IsRefDevice(iRef).ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Adds one button for a model 1 code feature. Unlike AddVSP, errors here reach the caller.
    ''' </summary>
    Public Sub AddToggle(ByVal sKey As String, ByVal Value As Double, ByVal iRef As Integer)
        Dim oControl As New StatusControl(EControlType.Button)
        oControl.ControlUse = EControlUse.On
        oControl.IsRange = False
        oControl.TargetValue = Value
        oControl.Label = sKey
        MqttAppModule.hs.AddStatusControlToFeature(iRef, oControl)
    End Sub

    End Class
