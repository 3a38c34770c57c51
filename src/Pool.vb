' Builds and maintains a fixed set of virtual devices for pool-controller MQTT topics under the
' "pool" root, and adjusts stored entries when topic names change. The constructor records the
' incoming topic and, while gPoolEquipment is still 0, classifies the equipment as 1 or 2.
' ProcessPayload drives the rest: when no "pool" parent exists it creates one and runs every
' Handle* method, each of which registers MqttReport entries in the receive dictionaries, saves
' them and feeds wildcard patterns into poolSubList, which then becomes the broker's subscription
' template. For topics not yet known it renames circuit and feature entries and moves
' intellichlor--40 entries to intellichlor--60. ChemControllerPayloadTemplate and
' ChlorinatorCommand shape outgoing payloads for existing devices.
#Region "Imports"
Imports System.Text
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
#End Region

Public Class Pool

#Region "Entry"

  ''' <summary>
  ''' Topic handed to the constructor; DetermineEquipment falls back to its path and ProcessPayload
  ''' uses it for the unknown-topic checks. ChlorinatorCommand declares a local of the same name
  ''' that hides this field.
  ''' </summary>
  Dim sTopic As String                     'Original handler-provided device address
  Dim iBroker As Integer                   'The Broker index for this topic

  ''' <summary>
  ''' Filled in ProcessPayload, either from ParentDictionary or by NewParent; every Handle* method
  ''' passes it as the parent of each child it creates, so it must be set before they run.
  ''' </summary>
  Dim iParentRef As Integer                'HS device reference of the parent for this stat or actreg report
  ''' <summary>
  ''' Scratch field overwritten for each device created; between creation and the end of that loop
  ''' pass it holds the reference being configured.
  ''' </summary>
  Dim iChildRef As Integer                 'HS device reference the addresses
  ''' <summary>
  ''' Set by ProcessPayload; ChlorinatorCommand declares a local with the same name.
  ''' </summary>
  Dim sPayload As String               'The last read payload for this source


  ''' <summary>
  ''' Key looked up in ParentDictionary for the parent device; HandleCircuits also uses it as the
  ''' name segment of circuit 6.
  ''' </summary>
  Const POOL_TOPIC As String = "pool"             'Source root toptic string - we add to the remainder in /pool branch

  ''' <summary>
  ''' Distinct subscription patterns collected by PoolSubscribe while devices are created, later
  ''' joined with commas into the subscription template. It lives on this instance, so only patterns
  ''' added through this object are included.
  ''' </summary>
  Dim poolSubList As New System.Collections.Generic.List(Of String)
  ''' <summary>
  ''' Setpoint sources for equipment 1. HandleChemControllers creates devices under these keys and
  ''' ChemControllerPayloadTemplate reads current values back from them, so both uses must name the
  ''' same strings.
  ''' </summary>
  Const EASYTOUCH_PH_SETPOINT_TOPIC as string = "pool/state/chemControllers/1/chemcontroller1/alarms/ph:setpoint"     'Easy Touch Payload phSetpoint
  Const EASYTOUCH_ORP_SETPOINT_TOPIC as string = "pool/state/chemControllers/1/chemcontroller1/alarms/orp:setpoint"   'Easy Touch Payload orpSetpoint

  ''' <summary>
  ''' Setpoint sources for equipment 2, used the same way as the pair above.
  ''' </summary>
  Const INTELLLICENTER_PH_SETPOINT_TOPIC as string = "pool/state/chemControllers/1/chemcontroller1/pHSetpoint:pHSetpoint"     'IntelliCenter Payload phSetpoint
  Const INTELLLICENTER_ORP_SETPOINT_TOPIC as string = "pool/state/chemControllers/1/chemcontroller1/orpSetpoint:orpSetpoint"   'IntelliCenter Payload orpSetpoint

  'New classes are only handed the Topic and Payload
  'Classes process the source on their own basis, returning, to the caller handler, a populated MQTT structure
  'That structure may have the Accept property set to False indicating that the source is not accepted


  Public Sub New(sSource As String, iBrokerIndex As Integer)
    sTopic = sSource
    iBroker = iBrokerIndex
    ' Detection runs only while gPoolEquipment is 0, so the first instance that manages to
    ' classify fixes the value for every later instance.
    If gPoolEquipment = 0 Then Call DetermineEquipment()
  End Sub

  ''' <summary>
  ''' Sets gPoolEquipment to 1 or 2. Its first two checks look for exactly the Source keys
  ''' HandleLightGroup creates for index "192" and index "5", so once those entries exist the
  ''' earlier choice is found again. Otherwise the decision falls back to the path of sTopic.
  ''' </summary>
  Private Sub DetermineEquipment()
    If MQTTReceiveDictionary.ContainsKey("pool/state/lightgroups/192/intellibrite/lightingTheme:lightingTheme:name") Then
      '"topic": "pool/state/lightgroups/192/intellibrite/lightingTheme",
      '"payload": "{\"friendlyName\":\"IntelliBrite\",\"id\":192,\"lightingTheme\":\"none\",\"name\":\"intellibrite\",\"stage\":30}"
      gPoolEquipment = 1   'IntelliTouch
    Else If MQTTReceiveDictionary.ContainsKey("pool/state/circuits/5/poollight/lightingTheme:lightingTheme:desc") Then
      '"topic": "pool/state/circuits/5/poollight/lightingTheme",
      '"payload": "{\"id\":5,\"lightingTheme\":\"Caribbean\",\"name\":\"Lights\",\"poolseq\":0,\"showInFeatures\":true,\"spaSeq\":0}"
      gPoolEquipment = 2   'IntelliCenter
    Else
      Dim arrPoolItems As String()
      Dim iIndex As Integer = 0
      arrPoolItems = sTopic.Split("/"c)
      ' A topic with fewer than four segments leaves gPoolEquipment at 0. ProcessPayload then
      ' returns at once, and detection is tried again on the next instance.
      If arrPoolItems.Length < 4 Then Exit Sub

      ' A non-numeric fourth segment leaves iIndex at 0. For example,
      ' "pool/state/circuits/12/aux10" gives 12 and selects 2, while "pool/state/circuits/3/aux2"
      ' gives 3 and decides nothing.
      If IsNumeric(arrPoolItems(3)) Then iIndex = CInt(arrPoolItems(3))
      If arrPoolItems(2) = "circuits" Then            'Circuits are used by both Intellitouch and Intellicenter
        ' Circuit ids below 10 are not conclusive, so gPoolEquipment stays 0.
        If iIndex < 10 Then
        Else
          gPoolEquipment = 2   'IntelliCenter
        End If
      ElseIf arrPoolItems(2) = "features" Then
        ' Feature 11 selects 1 and feature 129 selects 2; these match the start ids HandleFeature
        ' uses. Topics in any other branch, such as temps or pumps, leave the value at 0.
        If iIndex < 129 Then    'features/11 seem to appear in both touch and center
          gPoolEquipment = 1   'IntelliTouch
        Else
          gPoolEquipment = 2   'IntelliCenter
        End If
      Else
        'arr[0] = "pool" {     - base class ensures that all payloads begin with this
        'arr[1] = "state"
        'arr[2] = "temps" arr[2] = "circuits" or arr[2] = "features" or arr[2] = "pumps" or arr[2] = "chemControllers" or arr[2] = "chlorinators"
        'then arr[3] and arr[4] used below
      End If
    End If
  End Sub

  '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
  'Handler Payload process event
  'Handled by all classes
  Public Function ProcessPayload(sValue as String) As Boolean

    ' Nothing is created from topics while the equipment type is unknown. This is the only path
    ' that returns True.
    If gPoolEquipment = 0 Then Return True
    sPayload  = sValue
    Dim oMQTT As New MqttReport()
    ' The whole device set is built only when ParentDictionary has no "pool" entry. Otherwise
    ' iParentRef receives the existing reference and this block is skipped.
    If Not ParentDictionary.TryGetValue(POOL_TOPIC, iParentRef) Then
      ' The parent reference must exist before the Handle* calls below, because each one attaches
      ' its children to iParentRef. Each of them also goes through SaveReceivePool, so all must
      ' run before poolSubList is joined.
      iParentRef = hsCommon.NewParent(POOL_TOPIC)

      'Handles all Poolstate/Temps
      HandleTemps()

      'Handles Pool State Circuits
      HandleCircuits()

      'Handles Pool Circuits
      HandleFeatures()

      'Handles ChemControllers
      HandleChemControllers()

      'Handles Chlorinator items
      HandleChlorinator()

      'Handles Light Groups items
      HandleLightGroups()

      'Handles Pump items
      HandlePumps()

      ' Joins poolSubList with commas; for example, the list {"pool/state/temps/air",
      ' "pool/state/circuits/+/+"} gives "pool/state/temps/air,pool/state/circuits/+/+".
      Dim sb As New System.Text.StringBuilder
      Dim first As Boolean = True
      With sb
        For Each s As String In poolSubList
          If first = False Then
            .Append(",")
          Else
            first = False
          End If
          .Append(s)
        Next
      End With
      ' Stores the joined patterns in template slot 0 and writes them to the INI file wrapped in
      ' double quotes.
      gSubscriptionTemplate(0) = sb.ToString
      gSubscribeOption(0) = 2   ' Set to Template subscribe on refresh - because new pool devices are discovered after the broker is connected
      hs.SaveINISetting("General", "SubscriptionTemplate", """" & gSubscriptionTemplate(0) & """", MQTT_INI_FILE)
      hs.SaveINISetting("General", "NoDiscovery", """2""", MQTT_INI_FILE)
      sb = Nothing
      ' Subscribes once with the new template, right after the template and option above have been
      ' set.
      Call MqttAppModule.MQTTSubscribe(0, 20)
    End If

    ' Only topics not yet in the receive dictionary go through the rename and migration steps;
    ' known topics fall straight to the final Return False.
    If MqttAppModule.MQTTReceiveDictionary.ContainsKey(sTopic) = False Then
      call hsCommon.hsWritelog("branelorMQTT Debug", "New Pool Topic " & sTopic)

      Dim arr As String() = sTopic.Split("/"c)
      ' The rename check applies only to payloads containing "isOn" on five-segment circuit or
      ' feature topics. For example, "pool/state/circuits/3/waterfall" gives index "waterfall".
      If Microsoft.VisualBasic.InStr(sValue, "isOn") > 0 Then
        If arr.Length = 5 AndAlso (arr(2) = "circuits" OrElse arr(2) = "features") Then

          Dim index = arr(4)

          ' Keeping the first four segments plus a trailing slash gives a search of
          ' "pool/state/circuits/3/". The slash stops circuit 3 from also matching circuit 30.
          ReDim Preserve arr(3)
          Dim search = Join(arr, "/") & "/"
          Dim searchLen = search.Length

          'Check for items with same Topic root and the same item count (5) that need to be updated due to changed names
          Dim checks As List(Of String) = New List(Of String)
          ' The push of -24 before and the pop after, with Reset and Set of the lock, bracket the
          ' enumeration of the dictionary keys. Any exception thrown while enumerating is
          ' swallowed, and checks keeps whatever was gathered up to that point.
          gReceiveProtected.Push(-24)
          MQTTReceiveDictionaryLock.Reset()
          Try
            For Each key As String In MqttAppModule.MQTTReceiveDictionary.Keys
              If key.Length >= searchLen Then
                If key.StartsWith(search) Then
                  Dim items As String() = key.Split("/"c)
                  ' Only keys with exactly five segments under the same id are candidates, so
                  ' longer keys below that id are left alone.
                  If items.Length = 5 Then checks.Add(key)
                End If
              End If
            Next
          Catch
          End Try
          gReceiveProtected2 = -24
          If gReceiveProtected.Count > 0 Then
            gReceiveProtected.Pop()
          End If

          MQTTReceiveDictionaryLock.Set()

          ' For each candidate, the expected key is built from the search prefix, the new name and
          ' the old property suffix. For example, the old key "pool/state/circuits/3/aux2:isOn"
          ' with index "waterfall" gives "pool/state/circuits/3/waterfall:isOn". If the old key
          ' already equals it, nothing changes.
          For Each sRachetKey As String In checks
            Dim sRachetOldValue As MqttReport = MQTTReceiveDictionary(sRachetKey)
            Dim sItems As String() = sRachetKey.Split("/"c)
            Dim items2 As String() = sItems(sItems.Length - 1).Split(":"c)
            Dim items3 As String() = index.Split(":"c)
            Dim source As String = search & items3(0)
            If items2.Length > 1 Then source &= ":" & items2(1)
            If source = sRachetKey Then
            Else
              ' Do the key update
              MQTTReceiveDictionaryRemove(sRachetKey)
              ' The same report object is removed under its old key, its database row is deleted,
              ' and it is then re-added under the new Source. Its Ref and settings therefore carry
              ' over to the renamed entry.
              Database.DeleteFromDatabase(-1, sRachetKey)
              sRachetOldValue.Source = source
              call hsCommon.hsWritelog("branelorMQTT Debug", "New Pool Update Topic " & sRachetKey & " update to " & sRachetOldValue.Source)
              MqttAppModule.MQTTReceiveDictionaryAdd(sRachetOldValue.Source, sRachetOldValue)
              If MQTTReceiveRefDictionary.ContainsKey(sRachetOldValue.Ref) Then
                Dim arrSources As String() = MQTTReceiveRefDictionary(sRachetOldValue.Ref)
                If arrSources IsNot Nothing Then
                  Dim iSource As Integer
                  For iSource = 0 To arrSources.Length - 1
                    Dim srcSource As String = arrSources(iSource)
                    ' Every source of this device that starts with the search prefix is replaced,
                    ' not only the old key. Removing and then adding stores the edited array back
                    ' under the same Ref.
                    If srcSource.Length >= searchLen AndAlso srcSource.StartsWith(search) Then
                      arrSources(iSource) = sRachetOldValue.Source
                    End If
                  Next
                  MQTTReceiveRefDictionary.Remove(sRachetOldValue.Ref)
                  MQTTReceiveRefDictionary.Add(sRachetOldValue.Ref, arrSources)
                End If
                Dim oldName As String = CStr(hs.GetPropertyByRef(sRachetOldValue.Ref, EProperty.Name))
                Call hsCommon.hsWritelog("branelorMQTT Debug", "New Pool Update Device " & oldName & " / " & items2(0) & " update to " & index)
                ' The device name is edited by text substitution; for example, "Circuits-3-aux2"
                ' becomes "Circuits-3-waterfall". This only happens when the Ref is present in
                ' MQTTReceiveRefDictionary.
                hs.UpdatePropertyByRef(sRachetOldValue.Ref, EProperty.Name, Replace(oldName, items2(0), index))
              End If
              ' The report is marked dirty and saved again under its new key.
              sRachetOldValue.VGPIsDirty = True
              Database.SaveReceive(sRachetOldValue)
            End If
          Next
        End If
      End If

      ' When an unseen six-segment intellichlor--60 topic arrives, such as
      ' "pool/state/chlorinators/1/intellichlor--60/saltLevel", every stored entry with more than
      ' five segments and intellichlor--40 in segment 4 is moved to the --60 path. After one such
      ' move no --40 keys remain, so later runs find nothing.
      If arr.Length = 6 AndAlso arr(4) = "intellichlor--60" Then
        Dim items As New List(Of MqttReport)
        ' Same bracket as the rename scan above, using marker -25; a failed enumeration again
        ' leaves items partly filled.
        gReceiveProtected.Push(-25)
        MQTTReceiveDictionaryLock.Reset()

        Try
          For Each key As String In MqttAppModule.MQTTReceiveDictionary.Keys
            Dim src() As String = key.Split("/"c)
            ' search for all --40 devices, that have the correct length
            If src.Length > 5 AndAlso src(4) = "intellichlor--40" Then
              items.Add(MqttAppModule.MQTTReceiveDictionary(key))
            End If
          Next

        Catch
        End Try
        gReceiveProtected2 = -25
        If gReceiveProtected.Count > 0 Then
          gReceiveProtected.Pop()
        End If
        MQTTReceiveDictionaryLock.Set()

        For Each item As MqttReport In items
          Dim src As String = item.Source
          Dim split() As String = src.Split("/"c)
          ' Only segment 4 of the report's Source is rewritten, so ":property" suffixes in later
          ' segments are kept.
          split(4) = "intellichlor--60"
          item.Source = Join(split, "/")
          Dim ref As Integer = item.Ref
          If MQTTReceiveRefDictionary.ContainsKey(ref) Then
            Dim sources As String() = MQTTReceiveRefDictionary(ref)
            For i As Integer = 0 To sources.Length - 1
              ' Unlike the rename above, only the exact old source string is replaced in the Ref's
              ' source array.
              If sources(i) = src Then
                sources(i) = item.Source
              End If
            Next
            MQTTReceiveRefDictionary.Remove(ref)
            MQTTReceiveRefDictionary.Add(ref, sources)
          End If
          MQTTReceiveDictionaryRemove(src)
          Database.DeleteFromDatabase(-1, src)

          MQTTReceiveDictionaryAdd(item.Source, item)
          item.VGPIsDirty = True
          Database.SaveReceive(item)
          Dim items2 As String() = item.Source.Split(":"c)
          ' The device name becomes the topic part with slashes turned into underscores, for
          ' example "pool_state_chlorinators_1_intellichlor--60_saltLevel". This differs from the
          ' "Chlorinator-" names given at creation.
          hs.UpdatePropertyByRef(ref, EProperty.Name, items2(0).Replace("/", "_"))
        Next
      End If
    End If

    ' Once the equipment type is known, every payload ends here with False, whether or not devices
    ' were created or entries renamed.
    Return False
  End Function

  ''' <summary>
  ''' Drops the ":property" suffix and widens known shapes to MQTT wildcards. For example,
  ''' "pool/state/circuits/3/aux2:isOn" becomes "pool/state/circuits/+/+", and
  ''' ".../chlorinators/1/intellichlor--40/saltLevel:saltLevel" becomes
  ''' "pool/state/chlorinators/1/+/saltLevel", which covers both --40 and --60. Any other topic,
  ''' such as "pool/state/temps/air", is kept as it is, and duplicates are skipped.
  ''' </summary>
  Public Sub PoolSubscribe(sSource as String)
    Dim arr As String() = sSource.Split(":"c)
    Dim src As String = arr(0)
    Dim items() As String = src.Split("/"c)
    If items.Length = 5 Then
      If items(2) = "features" OrElse items(2) = "circuits" Then
        items(3) = "+"
        items(4) = "+"
        src = Join(items, "/")
      End If
    ElseIf items.Length = 6 Then
      If items(2) = "chlorinators" Then
        items(4) = "+"
        src = Join(items, "/")
      End If
    End If
    If poolSubList.Contains(src) = False Then poolSubList.Add(src)
  End Sub

  ''' <summary>
  ''' Registers the subscription pattern before saving, so every saved pool entry also reaches
  ''' poolSubList.
  ''' </summary>
  Private Sub SaveReceivePool(oMQTT As MqttReport)
    PoolSubscribe(oMQTT.Source)
    Database.SaveReceive(oMQTT)
  End Sub

  ''' <summary>
  ''' src, pub, content and type are parallel arrays indexed by i and must keep the same length and
  ''' order. Each source is created under the prefix "pool/state/temps/".
  ''' </summary>
  Private Sub HandleTemps()
    Dim topic As String = "pool/state/temps/"
    Dim src As String() = {
      "bodies/1/pool/heatMode:heatMode:desc",
      "bodies/2/spa/heatMode:heatMode:desc",
      "air:temp",
      "bodies/1/pool/temp:temp",
      "bodies/2/spa/temp:temp",
      "bodies/1/pool/setPoint:setPoint",
      "bodies/2/spa/setPoint:setPoint",
      "bodies/1/pool/heatStatus:heatStatus:desc",
      "bodies/2/spa/heatStatus:heatStatus:desc"
    }
    ' An empty topic means the device gets no outbound topic and is read-only; only heat mode and
    ' set point entries can publish.
    Dim pub As String() = {
      "pool/state/body/heatMode",
      "pool/state/body/heatMode",
      "",
      "",
      "",
      "pool/state/body/setPoint",
      "pool/state/body/setPoint",
      "",
      ""
    }
    ' Id 1 goes with the bodies/1/pool sources and id 2 with bodies/2/spa, so each body's command
    ' carries its own id.
    Dim content As String() = {
      "{""id"":1,""heatMode"":$$VALUE:}",
      "{""id"":2,""heatMode"":$$VALUE:}",
      "",
      "",
      "",
      "{""id"":1,""setPoint"":$$VALUE:}",
      "{""id"":2,""setPoint"":$$VALUE:}",
      "",
      ""
    }
    Dim type As StatusTypes() = {
      StatusTypes.Button,
      StatusTypes.Button,
      StatusTypes.Number,
      StatusTypes.Number,
      StatusTypes.Number,
      StatusTypes.Number,
      StatusTypes.Number,
      StatusTypes.Button,
      StatusTypes.Button
    }
    For i As Integer = 0 To src.Length - 1
      Dim oMQTT As New MqttReport()
      With oMQTT
        .Init()
        .Accept = True
        ' The binary match on "heat" catches heatMode and heatStatus, which are entries 0, 1, 7
        ' and 8. These get the value pairs 1 for Off and 2 for Heater.
        Dim isHeater As Boolean = (Microsoft.VisualBasic.InStr(src(i), "heat", CompareMethod.Binary) > 0)
        If isHeater Then
          .Payload = "Heater"
          Dim vgp As VGPItem
          vgp = New VGPItem
          vgp.HSValue = 1
          vgp.MQTTKey = "Off"
          vgp.HSStatus = "Off"
          vgp.HSControl = "Off"
          .AddVGP(vgp)
          vgp.HSValue = 2
          vgp.MQTTKey = "Heater"
          vgp.HSStatus = "Heater"
          vgp.HSControl = "Heater"
          .AddVGP(vgp)
        Else
          .Payload = ""    'What is filtered is set this way
        End If
        .PluginDevice = 1
        .Topic = pub(i)
        .Template = content(i)
        .StatusType = type(i)
        .Source = topic & src(i)

        ' Called before the report is added under the same Source below.
        Call MqttAppModule.RemoveExistingSource(.Source)

        'get first topic portion split by : (there may be a second portion that specifies the property)
        Dim sArr = .Source.Split(":"c)

        .Misc = MqttAppModule.DEFAULTMISC Or EnumMisc.ShowValues   'Set as virtual device - with VGP enabled

        ' The name is built from the source path without its suffix, for example
        ' "Temps-bodies_1_pool_heatMode". sArr(0) passes the topic without the ":property" part.
        iChildRef = hsCommon.UseNextVirtualDevice("Temps-" & Replace(src(i).Split(":"c)(0), "/", "_"), sArr(0), .Source, iParentRef, False)

        .Ref = iChildRef

        ' The order is: register in both dictionaries, save, and update properties. The graphics
        ' and controls below are changed only after that.
        MqttAppModule.MQTTReceiveDictionaryAdd(.Source, oMQTT)
        MqttAppModule.AddToMQTTRefDictionary(iChildRef, .Source)

        Call SaveReceivePool(oMQTT)
        Call hsCommon.UpdateDeviceProperties(oMQTT, False)

        If isHeater Then
          ' The graphic values 1 and 2 line up with the two VGP values added above.
          hs.AddStatusGraphicToFeature(iChildRef, New StatusGraphic("/images/HomeSeer/status/off.gif", 1, ""))
          hs.AddStatusGraphicToFeature(iChildRef, New StatusGraphic("/images/HomeSeer/status/on.gif", 2, ""))
        Else
          ThermometerIcons(iChildRef)
        End If

        Dim isSetpoint As Boolean = (Microsoft.VisualBasic.InStr(src(i), "setPoint", CompareMethod.Binary) > 0)
        ' The setPoint entries, 5 and 6, have their controls cleared and get a single whole-number
        ' text box limited to 60 to 105 and marked as a heat set point.
        If isSetpoint Then
          hs.ClearStatusControlsByRef(iChildRef)
          Dim range As ValueRange = New ValueRange(60, 105)
          range.Prefix = ""
          range.Suffix = ""
          range.DecimalPlaces = 0
          Dim sch As New StatusControl(Controls.EControlType.TextBox_Number)
          sch.IsRange = True
          sch.TargetRange = range
          sch.ControlUse = EControlUse.HeatSetPoint
          hs.AddStatusControlToFeature(iChildRef, sch)
          sch = Nothing
        Else
          If isHeater Then
            ' Only the heatMode rows, 0 and 1, get their controls rebuilt; the heatStatus rows
            ' keep what UpdateDeviceProperties created. The controls for values 1 and 2 must
            ' already exist to be fetched; they are given Off/On uses, then cleared and added
            ' back.
            If i < 2 Then 'Create buttons - heat modes
              Dim sc As StatusControl = hs.GetStatusControlForValue(iChildRef, 1)
              sc.ControlUse = EControlUse.Off
              Dim sc2 As StatusControl = hs.GetStatusControlForValue(iChildRef, 2)
              sc2.ControlUse = EControlUse.On
              hs.ClearStatusControlsByRef(iChildRef)
              hs.AddStatusControlToFeature(iChildRef, sc)
              hs.AddStatusControlToFeature(iChildRef, sc2)
            End If
          End If
        End If

      End With
    Next

  End Sub

  ''' <summary>
  ''' Creates circuits 1 to 9 for equipment 1, or 1 to 11 otherwise. Circuit 1 is "spa", circuit 6
  ''' is "pool", and the rest are auxN with N equal to i-1 below 6 and i-2 above. For example, i=5
  ''' gives aux4, i=7 gives aux5 with Source "pool/state/circuits/7/aux5:isOn", and i=11 gives aux9.
  ''' </summary>
  Private Sub HandleCircuits()

    Dim subTopic As String = "pool/state/circuits/"
    Dim iTopic As Integer = 0
    Dim endTopic As Integer
    If gPoolEquipment = 1 Then
      endTopic = 9
    Else
      endTopic = 11
    End If
    For i As Integer = 1 To endTopic
      Dim oMQTT As New MqttReport()
      With oMQTT
        .Init()
        If i < 6 Then iTopic = i - 1 Else iTopic = i - 2
        .Accept = True
        .Payload = "off"
        .PluginDevice = 1
        .Topic = "pool/state/circuits/setState"
        ' The circuit id goes straight into the command JSON, for example
        ' {"id":7,"isOn":"$$LABEL:"}.
        .Template = "{""id"":" & i.ToString & ",""isOn"":""$$LABEL:""}"
        .StatusType = StatusTypes.Button
        Dim subTopic2 As String
        If i = 1 Then subTopic2 = "spa" Else If i = 6 Then subTopic2 = POOL_TOPIC Else subTopic2 = "aux" & iTopic.ToString
        .Source = subTopic & i.ToString & "/" & subTopic2 & ":isOn"

        Call MqttAppModule.RemoveExistingSource(.Source)

        'get first topic portion split by : (there may be a second portion that specifies the property)
        Dim sArr = .Source.Split(":"c)

        .Misc = MqttAppModule.DEFAULTMISC Or EnumMisc.ShowValues   'Set as virtual device - with VGP enabled

        ' Device names follow the same pattern, for example "Circuits-7-aux5".
        iChildRef = hsCommon.UseNextVirtualDevice("Circuits-" & i.ToString & "-" & subTopic2, sArr(0), .Source, iParentRef, False)

        .Ref = iChildRef

        MqttAppModule.MQTTReceiveDictionaryAdd(.Source, oMQTT)
        MqttAppModule.AddToMQTTRefDictionary(iChildRef, .Source)

        Call SaveReceivePool(oMQTT)
        Call hsCommon.UpdateDeviceProperties(oMQTT, False)
      End With
    Next
  End Sub

  Private Sub HandleFeatures()
    ' Features start at id 11 for equipment 1 and at 129 otherwise, the same thresholds
    ' DetermineEquipment tests.
    If gPoolEquipment = 1 Then
      HandleFeature(11)
    Else
      HandleFeature(129)
    End If
  End Sub

  ''' <summary>
  ''' Creates nine features with ids jIndex to jIndex+8, named feature1 to feature9 by position.
  ''' With start 11, id 19 is replaced by id 20 "auxextra". With start 129, id 129 uses the segment
  ''' feature2, so ids 129 and 130 share that name segment with different ids.
  ''' </summary>
  Private Sub HandleFeature(jIndex as Integer)
    Dim subTopic As String = "pool/state/features/"
    For i As Integer = 0 To 8
      Dim iIndex As Integer = jIndex + i
      Dim oMQTT As New MqttReport()
      With oMQTT
        .Init()
        .Accept = True
        .Payload = "off"
        .PluginDevice = 1
        .Topic = "pool/state/features/setState"
        .StatusType = StatusTypes.Button
        Dim subTopic2 As String
        If iIndex = 19 Then 'auxextra
          subTopic2 = "Features-auxextra"
          .Source = subTopic & "20/auxextra:isOn"
          .Template = "{""id"":20,""isOn"":""$$LABEL:""}"
        Else
          subTopic2 = "Features-" & iIndex.ToString & "-feature" & (i + 1).ToString
          .Template = "{""id"":" & iIndex.ToString & ",""isOn"":""$$LABEL:""}"
          If iIndex = 129 Then  'feature2
            .Source = subTopic & iIndex.ToString & "/feature2:isOn"
          Else
            ' For example, id 11 at i=0 gives "pool/state/features/11/feature1:isOn" and the
            ' device name "Features-11-feature1".
            .Source = subTopic & iIndex.ToString & "/feature" & (i + 1).ToString & ":isOn"
          End If
        End If

        Call MqttAppModule.RemoveExistingSource(.Source)

        'get first topic portion split by : (there may be a second portion that specifies the property)
        Dim sArr = .Source.Split(":"c)

        .Misc = MqttAppModule.DEFAULTMISC Or EnumMisc.ShowValues   'Set as virtual device - with VGP enabled

        iChildRef = hsCommon.UseNextVirtualDevice(subTopic2, sArr(0), .Source, iParentRef, False)

        .Ref = iChildRef

        MqttAppModule.MQTTReceiveDictionaryAdd(.Source, oMQTT)
        MqttAppModule.AddToMQTTRefDictionary(iChildRef, .Source)

        Call SaveReceivePool(oMQTT)
        Call hsCommon.UpdateDeviceProperties(oMQTT, False)
      End With
    Next
  End Sub

  Private Sub HandleChemControllers()
    ' The five sources must stay in the order salt, pH level, ORP level, pH setpoint, ORP
    ' setpoint, because HandleChemController pairs positions 3 and 4 with its publish topics and
    ' templates.
    If gPoolEquipment = 1 Then
      HandleChemController({"pool/state/chlorinators/1/intellichlor--40/saltLevel:saltLevel", "pool/state/chemControllers/1/chemcontroller1/alarms/ph:level", "pool/state/chemControllers/1/chemcontroller1/alarms/orp:level", EASYTOUCH_PH_SETPOINT_TOPIC, EASYTOUCH_ORP_SETPOINT_TOPIC})
    Else
      HandleChemController({"pool/state/chlorinators/1/intellichlor--40/saltLevel:saltLevel", "pool/state/chemControllers/1/chemcontroller1/pHLevel:pHLevel", "pool/state/chemControllers/1/chemcontroller1/orpLevel:orpLevel",INTELLLICENTER_PH_SETPOINT_TOPIC, INTELLLICENTER_ORP_SETPOINT_TOPIC})
    End If
  End Sub

  ''' <summary>
  ''' pub, content and type each hold five entries indexed by the same i, so arrTopic must also hold
  ''' five entries in the order above. Only the two setpoints publish, and each sends a nested JSON
  ''' such as {"id":1,"ph":{"setpoint":$$VALUE:}}.
  ''' </summary>
  Private Sub HandleChemController(arrTopic As String())
    Dim pub() As String = {"", "", "", "pool/state/chemController", "pool/state/chemController"}
    Dim content() As String = {"", "", "", "{""id"":1,""ph"":{""setpoint"":$$VALUE:}}", "{""id"":1,""orp"":{""setpoint"":$$VALUE:}}"}
    Dim type As StatusTypes() = {StatusTypes.Number, StatusTypes.Number, StatusTypes.Number, StatusTypes.Number, StatusTypes.Number}

    For i As Integer = 0 To arrTopic.Length - 1
      Dim oMQTT As New MqttReport()
      With oMQTT
        .Init()
        .Accept = True
        .Payload = ""    'What is filtered is set this way
        .PluginDevice = 1
        .Topic = pub(i)
        .Template = content(i)
        .StatusType = type(i)
        .Source = arrTopic(i)

        Call MqttAppModule.RemoveExistingSource(.Source)

        'get first topic portion split by : (there may be a second portion that specifies the property)
        Dim sArr = .Source.Split(":"c)

        .Misc = MqttAppModule.DEFAULTMISC Or EnumMisc.ShowValues      'Set as virtual device - with VGP enabled

        iChildRef = hsCommon.UseNextVirtualDevice("ChemController-" & Replace(arrTopic(i).Split(":"c)(0), "/", "_"), sArr(0), .Source, iParentRef, False)

        .Ref = iChildRef

        MqttAppModule.MQTTReceiveDictionaryAdd(.Source, oMQTT)
        MqttAppModule.AddToMQTTRefDictionary(iChildRef, .Source)

        Call SaveReceivePool(oMQTT)
        Call hsCommon.UpdateDeviceProperties(oMQTT, False)

        ' The match is case-insensitive, so "/ph" catches "alarms/ph", "/pHLevel" and
        ' "/pHSetpoint". Every pH row gets a graphic for 7 to 7.8, but only the setpoint rows (i >
        ' 2) get the one-decimal text box.
        If Microsoft.VisualBasic.InStr(arrTopic(i), "/ph", CompareMethod.Text) > 0 Then
          hs.ClearStatusGraphicsByRef(iChildRef)
          hs.ClearStatusControlsByRef(iChildRef)
          Dim range As ValueRange = New ValueRange(7, 7.8)
          range.Prefix = ""
          range.Suffix = ""
          range.DecimalPlaces = 1
          Dim sch As New StatusControl(Controls.EControlType.TextBox_Number)
          sch.IsRange = True
          sch.TargetRange = range
          sch.ControlUse = EControlUse.NotSpecified
          If i > 2 Then hs.AddStatusControlToFeature(iChildRef, sch)
          hs.AddStatusGraphicToFeature(iChildRef, New StatusGraphic("/images/HomeSeer/status/water.gif", 7, 7.8))
        End If
        ' The match on "/orp" catches ORP level and setpoint in both topic sets. The range is 500
        ' to 900, and again only i > 2 gets an input control.
        If Microsoft.VisualBasic.InStr(arrTopic(i), "/orp") > 0 Then
          hs.ClearStatusGraphicsByRef(iChildRef)
          hs.ClearStatusControlsByRef(iChildRef)
          Dim range As ValueRange = New ValueRange(500, 900)
          range.Prefix = ""
          range.Suffix = ""
          range.DecimalPlaces = 1
          Dim sch As New StatusControl(Controls.EControlType.TextBox_Number)
          sch.IsRange = True
          sch.TargetRange = range
          sch.ControlUse = EControlUse.NotSpecified
          If i > 2 Then hs.AddStatusControlToFeature(iChildRef, sch)
          hs.AddStatusGraphicToFeature(iChildRef, New StatusGraphic("/images/HomeSeer/status/water.gif", 500, 900))
        End If

      End With
    Next
  End Sub

  Private Sub HandlePumps()
    ' The pump segment is "intelliflovs" for equipment 1 and "vs" otherwise, under pump 1.
    If gPoolEquipment = 1 Then
      HandlePump("intelliflovs")
    Else
      HandlePump("vs")
    End If
  End Sub

  ''' <summary>
  ''' Creates read-only watts and rpm devices with no outbound topic. The graphic spans the whole
  ''' Int32 range, so any reported value shows the icon.
  ''' </summary>
  Private Sub HandlePump(sIndex As String)
    Dim subTopic As String = "pool/state/pumps/1/" & sIndex & "/"
    Dim src As String() = {"watts:watts", "rpm:rpm"}
    Dim pub As String() = {"", ""}
    Dim content As String() = {"", ""}
    Dim type As StatusTypes() = {StatusTypes.Number, StatusTypes.Number}
    For i As Integer = 0 To src.Length - 1
      Dim oMQTT As New MqttReport()
      With oMQTT
        .Init()
        .Accept = True
        .Payload = ""    'What is filtered is set this way
        .PluginDevice = 1
        .Topic = ""
        .Template = content(i)
        .StatusType = type(i)
        .Source = subTopic & src(i)

        Call MqttAppModule.RemoveExistingSource(.Source)

        'get first topic portion split by : (there may be a second portion that specifies the property)
        Dim sArr = .Source.Split(":"c)

        .Misc = MqttAppModule.DEFAULTMISC Or EnumMisc.ShowValues 'Set as virtual device - with VGP enabled

        iChildRef = hsCommon.UseNextVirtualDevice("Pumps-" & Replace(src(i).Split(":"c)(0), "/", "_"), sArr(0), .Source, iParentRef, False)

        .Ref = iChildRef

        MqttAppModule.MQTTReceiveDictionaryAdd(.Source, oMQTT)
        MqttAppModule.AddToMQTTRefDictionary(iChildRef, .Source)

        Call SaveReceivePool(oMQTT)
        Call hsCommon.UpdateDeviceProperties(oMQTT, False)

        hs.AddStatusGraphicToFeature(iChildRef, New StatusGraphic("/images/HomeSeer/status/water.gif", -2147483648.0, 2147483647.0))
      End With
    Next
  End Sub

  Private Sub HandleChlorinator()
    Dim pub As String() = {"pool/state/chlorinator", "pool/state/chlorinator", "", "pool/state/chlorinator", "pool/state/chlorinator"}
    ' All five entries are created under intellichlor--40. The order is pool setpoint, spa
    ' setpoint, current output (read-only), superChlor button and superChlorHours, and the arrays
    ' below follow that order.
    Dim src As String() = {"pool/state/chlorinators/1/intellichlor--40/poolSetpoint:poolSetpoint", "pool/state/chlorinators/1/intellichlor--40/spaSetpoint:spaSetpoint", "pool/state/chlorinators/1/intellichlor--40/currentOutput:currentOutput", "pool/state/chlorinators/1/intellichlor--40/superChlor:superChlor", "pool/state/chlorinators/1/intellichlor--40/superChlorHours:superChlorHours"}
    Dim content As String() = {"{""id"":1,""poolSetpoint"":$$VALUE:}", "{""id"":1,""spaSetpoint"":$$VALUE:}", "", "{""id"":1,""superChlorinate"":$$VALUE:}", "{""id"":1,""superChlorHours"":$$VALUE:}"}
    ' The low and high limits are used only for i < 2 in this method, giving 60 to 105 for both
    ' setpoints.
    Dim tLowRange As Double() = {60, 60, 0, 0, 0}
    Dim tHighRange As Double() = {105, 105, 9999, 0, 24}
    Dim type As StatusTypes() = {StatusTypes.Number, StatusTypes.Number, StatusTypes.Number, StatusTypes.Button, StatusTypes.Number}
    For i As Integer = 0 To src.Length - 1
      Dim oMQTT As New MqttReport()
      With oMQTT
        .Init()
        .Payload = ""    'What is filtered is set this way
        .PluginDevice = 1
        .Topic = pub(i)
        .Template = content(i)
        .StatusType = type(i)
        .Source = src(i)

        Call MqttAppModule.RemoveExistingSource(.Source)

        'get first topic portion split by : (there may be a second portion that specifies the property)
        Dim sArr = .Source.Split(":"c)

        .Misc = MqttAppModule.DEFAULTMISC Or EnumMisc.ShowValues

        ' Only superChlor is a button. It starts as "off", with VGP value 0 for off and 1 for on,
        ' which match the payload strings the device reports.
        If type(i) = StatusTypes.Button Then
          .Payload = "off"
          Dim vgp As VGPItem
          vgp = New VGPItem
          vgp.HSValue = 0
          vgp.MQTTKey = "off"
          vgp.HSStatus = "off"
          .AddVGP(vgp)
          vgp.HSValue = 1
          vgp.MQTTKey = "on"
          vgp.HSStatus = "on"
          .AddVGP(vgp)
        End If

        .Accept = True
        iChildRef = hsCommon.UseNextVirtualDevice("Chlorinator-" & Replace(src(i).Split(":"c)(0), "/", "_"), sArr(0), .Source, iParentRef, False)

        .Ref = iChildRef

        MqttAppModule.MQTTReceiveDictionaryAdd(.Source, oMQTT)
        MqttAppModule.AddToMQTTRefDictionary(iChildRef, .Source)

        Call SaveReceivePool(oMQTT)
        Call hsCommon.UpdateDeviceProperties(oMQTT, False)

        If i < 2 Then
          ' The control matching value 90 is fetched, its target range is set from the tables, and
          ' it is then left as the only control on the device.
          Dim sc As StatusControl = hs.GetStatusControlForValue(iChildRef, 90)
          sc.TargetRange = New ValueRange(tLowRange(i), tHighRange(i))
          hs.ClearStatusControlsByRef(iChildRef)
          hs.AddStatusControlToFeature(iChildRef, sc)
        End If

        ' Only the last entry, superChlorHours, is passed to TextBoxButtonType.
        If i = src.Length - 1 Then TextBoxButtonType(oMQTT)

        hs.AddStatusGraphicToFeature(iChildRef, New StatusGraphic("/images/HomeSeer/status/water.gif", -2147483648.0, 2147483647.0))
      End With
    Next
  End Sub

  Private Sub HandleLightGroups()
    ' Equipment 1 uses light group 192 and the 24-theme list; any other type uses circuit 5 and
    ' the 12-theme list.
    If gPoolEquipment = 1 Then
      HandleLightGroup("192")
    Else
      HandleLightGroup("5")
    End If
  End Sub

  ''' <summary>
  ''' Creates one list device for lighting themes. Index "192" keeps the 24 names and command codes
  ''' and the lightgroups source. Any other index swaps in 12 names with values 0 to 11 and a
  ''' circuits/&lt;index&gt;/poollight source. vgpMqtt and vgpCommand are parallel, so each name's
  ''' HS value is the matching entry, for example "party" gives 177.
  ''' </summary>
  Private Sub HandleLightGroup(sIndex As String)
    Dim subTopic As String = "pool/state/lightgroups/"
    Dim oMQTT As New MqttReport()
    With oMQTT
      .Init()
      .Accept = True
      .Payload = ""
      .PluginDevice = 1
      .Topic = "pool/state/circuit/setTheme"
      ' The index becomes the command id, for example {"id":5,"theme":$$VALUE:}.
      .Template = "{""id"":" & sIndex & ",""theme"":$$VALUE:}"
      .StatusType = StatusTypes.List
      .Source = subTopic & sIndex & "/intellibrite/lightingTheme:lightingTheme:name"
      Dim vgpMqtt As String() = {"off", "on", "colorsync", "colorswim", "colorset", "party", "romance", "carribean", "american", "sunset", "royal", "save", "recall", "blue", "green", "red", "white", "magenta", "none", "thumper", "hold", "reset", "mode", "unknown"}
      Dim vgpCommand As Int32() = {0, 1, 128, 144, 160, 177, 178, 179, 180, 181, 182, 190, 191, 193, 194, 195, 196, 197, 198, 208, 209, 210, 211, 254}
      If sIndex <> "192" Then
        ReDim vgpMqtt(11)
        ReDim vgpCommand(11)
        vgpMqtt = {"White", "Green", "Blue", "Magenta", "Red", "Sammode", "Party", "Romance", "Caribbean", "American", "Sunset", "Royal"}
        vgpCommand = {0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11}
        .Source = "pool/state/circuits/" & sIndex & "/poollight/lightingTheme:lightingTheme:desc"
      End If
      ' VgpMax is the number of themes, e.g. 24 or 12.
      .VgpMax = vgpMqtt.Length
      For X As Integer = 0 To vgpMqtt.Length - 1
        Dim vgp As VGPItem
        vgp = New VGPItem
        vgp.HSValue = vgpCommand(X)
        vgp.MQTTKey = vgpMqtt(X)
        vgp.HSStatus = vgpMqtt(X)
        vgp.HSControl = vgpMqtt(X)
        .AddVGP(vgp)
      Next

      Call MqttAppModule.RemoveExistingSource(.Source)

      'get first topic portion split by : (there may be a second portion that specifies the property)
      Dim sArr = .Source.Split(":"c)

      .Misc = MqttAppModule.DEFAULTMISC Or 524288   'Set as virtual device

      iChildRef = hsCommon.UseNextVirtualDevice("LightGroup-Theme", sArr(0), .Source, iParentRef, False)

      .Ref = iChildRef

      MqttAppModule.MQTTReceiveDictionaryAdd(.Source, oMQTT)
      MqttAppModule.AddToMQTTRefDictionary(iChildRef, .Source)

      Call SaveReceivePool(oMQTT)
      Call hsCommon.UpdateDeviceProperties(oMQTT, False)

      ' Graphics are added for values 0 to count-1. For the 12-theme set these are exactly the
      ' theme values.
      For X As Integer = 0 To vgpMqtt.Length - 1
        hs.AddStatusGraphicToFeature(iChildRef, New StatusGraphic("/images/HomeSeer/status/custom-color.png", X, ""))
      Next


    End With
  End Sub


  'If specific templates are returned but the templte needs some changes - this routine makes those changes
  Friend Sub ChemControllerPayloadTemplate(oMQTT As MqttReport)
    ' Runs only for sources containing "chemController". It rebuilds the template as a full
    ' chem-controller JSON in which the value being set is $$VALUE: and the other setpoint is its
    ' last numeric payload. The defaults are pH 7.1 and ORP 720, with alkalinity 25, calcium
    ' hardness 25, cyanuric acid 0 and saturation index "-1.0" sent as a quoted string.
    If Microsoft.VisualBasic.inStr(oMQTT.Source, "chemController") > 0 Then
      Dim arr as String() = {"7.1", "720", "25", "25", "0", "-1.0"}
      Dim oWork As MqttReport
      Dim src As String
      Dim arrMQTT As String() = {"", ""}
      If gPoolEquipment = 1 Then
        arrMQTT(0) = EASYTOUCH_PH_SETPOINT_TOPIC
        arrMQTT(1) = EASYTOUCH_ORP_SETPOINT_TOPIC
      Else
        arrMQTT(0) = INTELLLICENTER_PH_SETPOINT_TOPIC
        arrMQTT(1) = INTELLLICENTER_ORP_SETPOINT_TOPIC
      End If
      For i As Integer = 0 To arrMQTT.Length - 1
        oWork = new MqttReport
        src = arrMQTT(i)
        ' A missing entry or a non-numeric payload keeps the default. For example, a stored ORP
        ' payload "650" replaces 720.
        If MQTTReceiveDictionary.TryGetValue(src, oWork) Then
          If Microsoft.VisualBasic.IsNumeric(oWork.Payload) Then
            arr(i) = oWork.Payload
          End If
        End If
      Next
      ' The "ph" test ignores case, so "pHSetpoint" and "pHLevel" match. If a source matched both
      ' tests, the ORP template would be the one kept, because it is written last. Example result
      ' for pH: {"id":1,"ph":{"setpoint":$$VALUE:},"orp":{"setpoint":650},"alkalinity":25,...}.
      If Microsoft.VisualBasic.InStr(oMQTT.Source, "ph", CompareMethod.Text) > 0 Then
        oMQTT.Template = "{""id"":1,""ph"":{""setpoint"":$$VALUE:},""orp"":{""setpoint"":" & arr(1) & "},""alkalinity"":" & arr(2) & ",""calciumHardness"":" & arr(3) & ",""cyanuricAcid"":" & arr(4) & ",""saturationIndex"":""" & arr(5) & """}"
      End If
      If Microsoft.VisualBasic.InStr(oMQTT.Source, "orp") > 0 Then
        oMQTT.Template = "{""id"":1,""ph"":{""setpoint"":" & arr(0) & "},""orp"":{""setpoint"":$$VALUE:},""alkalinity"":" & arr(2) & ",""calciumHardness"":" & arr(3) & ",""cyanuricAcid"":" & arr(4) & ",""saturationIndex"":""" & arr(5) & """}"
      End If
    End If
  End Sub

  ''' <summary>
  ''' Handles only sources containing "superChlorHours" and returns False for everything else. It
  ''' returns True without publishing when the report's broker has no client.
  ''' </summary>
  Friend Function ChlorinatorCommand(oMQTT As MqttReport, nValue As Double) As Boolean
    Dim myReport As MqttReport = oMQTT
    If Microsoft.VisualBasic.InStrRev(myReport.Source, "superChlorHours") > 0 Then
      Dim sPayload = "{""id"":1,""superChlorHours"":" & nValue.ToString & "}"
      If oMQTTClient(myReport.Broker) Is Nothing Then Return True
      ' This local holds the hours report's own Topic and hides the field of the same name.
      Dim sTopic As String = myReport.Topic
      Dim oReport As MqttReport = Nothing
      ' The superChlor report is looked up first under intellichlor--40 and then under --60, so it
      ' is found both before and after the migration in ProcessPayload.
      If MQTTReceiveDictionary.ContainsKey("pool/state/chlorinators/1/intellichlor--40/superChlor:superChlor") Then
        oReport = MqttAppModule.MQTTReceiveDictionary("pool/state/chlorinators/1/intellichlor--40/superChlor:superChlor")
      ElseIf MQTTReceiveDictionary.ContainsKey("pool/state/chlorinators/1/intellichlor--60/superChlor:superChlor") Then
        oReport = MqttAppModule.MQTTReceiveDictionary("pool/state/chlorinators/1/intellichlor--60/superChlor:superChlor")
      End If
      Dim sSuperChlorTopic As String
      Dim sSuperChlorOff As String
      Dim sSuperChlorOn As String
      ' When that report exists, its own topic and template are expanded with "0" and "1".
      ' Otherwise fixed JSON with "off"/"on" goes to "pool/state/chlorinator".
      If oReport IsNot Nothing Then
        sSuperChlorTopic = oReport.Topic
        sSuperChlorOff = ExpandedPayload("0", oReport, "", 0, "")
        sSuperChlorOff = ExpandedPayload(oReport.Template, oReport, "", 0, "0")
        sSuperChlorOn = ExpandedPayload(oReport.Template, oReport, "", 0, "1")
      Else
        'Default for super chlor topix
        sSuperChlorTopic = "pool/state/chlorinator"
        sSuperChlorOn = "{""id"":1,""superChlorinate"":""on""}"
        sSuperChlorOff = "{""id"":1,""superChlorinate"":""off""}"
      End If
      ' A positive value publishes the hours and then switches super chlorination on; zero or a
      ' negative value publishes the hours and then switches it off. For example, 4 sends
      ' {"id":1,"superChlorHours":4} followed by the on payload. Each publish is preceded by
      ' StatPublish with the report's History.
      If nValue > 0 Then
        '1. Set the superchlorinator on
        StatPublish(sTopic, sPayload, myReport.History)
        oMQTTClient(myReport.Broker).Publish(sTopic, sPayload, myReport.QOS, myReport.Retain)
        StatPublish(sSuperChlorTopic, sSuperChlorOn, myReport.History)
        oMQTTClient(myReport.Broker).Publish(sSuperChlorTopic, sSuperChlorOn, myReport.QOS, myReport.Retain)
      Else
        sPayload = ExpandedPayload(sPayload, oMQTT, "", 0, "")
        StatPublish(sTopic, sPayload, myReport.History)
        oMQTTClient(myReport.Broker).Publish(sTopic, sPayload, myReport.QOS, myReport.Retain)
        StatPublish(sSuperChlorTopic, sSuperChlorOff, myReport.History)
        oMQTTClient(myReport.Broker).Publish(sSuperChlorTopic, sSuperChlorOff, myReport.QOS, myReport.Retain)

      End If
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Returns False for every input, so callers get no command handling from this method.
  ''' </summary>
  Friend Function Command(oMQTT As MqttReport, value As Double, label As String) As Boolean

    Return False

  End Function

#End Region

End Class
