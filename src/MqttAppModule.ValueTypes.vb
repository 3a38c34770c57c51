Option Strict Off
Option Explicit On

Imports System.Runtime.CompilerServices
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls

Partial Module MqttAppModule

    ''' <summary>
    ''' Topics injected through SendMQTTInternal, each with the number of times it was sent.
    ''' </summary>
    Public RcvdTopicsWithCount As New Dictionary(Of String, Long)

    ''' <summary>
    ''' The plugin's name, used as the log prefix and as the plugin's html folder.
    ''' </summary>
    Public ReadOnly Property MyName As String
        Get
            Return PLUGIN_NAME
        End Get
    End Property

    ''' <summary>
    ''' "$$" tags in a topic are expanded the same way as in a payload. As in DoHsEvent, a "//"
    ''' left by an empty tag, or written as in a relay's "&lt;ip&gt;//SET/RELAYn", becomes "/"
    ''' unless the topic is a URL.
    ''' </summary>
    Public Function ExpandedTopic(ByVal sTopicIn As String, ByVal oMQTT As MqttReport) As String
        If sTopicIn = "" Then Return sTopicIn
        Dim sTopic As String = If(InStr(sTopicIn, "$$") = 0, sTopicIn, ExpandedPayload(sTopicIn, oMQTT, "", 0, ""))
        If IsHTTP(sTopic) Then Return sTopic
        Return Replace(sTopic, "//", "/")
    End Function

    ''' <summary>
    ''' The publish topic of the report with its "$$" tags expanded.
    ''' </summary>
    Public Function ExpandSendTopic(ByVal oMQTT As MqttReport) As String
        If oMQTT Is Nothing Then Return ""
        Return ExpandedTopic(oMQTT.Topic, oMQTT)
    End Function

    Public Sub UpdateRcvdTopicsWithCount(ByVal sTopic As String)
        If sTopic = "" Then Exit Sub
        SyncLock RcvdTopicsWithCount
            If RcvdTopicsWithCount.ContainsKey(sTopic) Then
                RcvdTopicsWithCount(sTopic) += 1
            Else
                RcvdTopicsWithCount.Add(sTopic, 1)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' ChartList holds the topics that keep history and ChartRefList the refs of the devices that
    ''' keep history, in SQLite or in InfluxDB.
    ''' </summary>
    Public Sub BuildChartList()
        Dim oTopics As New SortedSet(Of String)
        Dim oRefs As New SortedSet(Of Integer)
        Try
            Dim aReports() As KeyValuePair(Of String, MqttReport) = MQTTReceiveDictionary.ToArray
            For Each kvp As KeyValuePair(Of String, MqttReport) In aReports
                With kvp.Value
                    If .Chart OrElse .InfluxDB OrElse gDeviceHistoryAll <> 0 Then
                        oTopics.Add(kvp.Key)
                        If .Ref <> -1 Then oRefs.Add(.Ref)
                    End If
                End With
            Next
            For Each iRef As Integer In SQLiteDeviceList.ToArray
                oRefs.Add(iRef)
            Next
            For Each iRef As Integer In InfluxFieldNameDictionary.Keys.ToArray
                oRefs.Add(iRef)
            Next
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "BuildChartList", ex)
        End Try
        ChartList = oTopics
        ChartRefList = oRefs
    End Sub

    ''' <summary>
    ''' A numeric feature. A publishing feature gets a number box for nMin to nMax. A feature
    ''' without graphics gets one graphic for the whole range; existing graphics are kept.
    ''' </summary>
    Public Sub NumberType(ByVal iRef As Integer, ByVal bControlable As Boolean, ByVal oMQTT As MqttReport, ByVal nMin As Double, ByVal nMax As Double)
        hs.ClearStatusControlsByRef(iRef)
        oMQTT.StorePayload = 0
        If bControlable Then
            Dim oStatuscontrol As New StatusControl(EControlType.TextBoxNumber)
            oStatuscontrol.IsRange = True
            Dim oValueRange As New ValueRange(nMin, nMax)
            oValueRange.Prefix = ""
            oValueRange.Suffix = ""
            oStatuscontrol.TargetRange = oValueRange
            oStatuscontrol.ControlUse = EControlUse.NotSpecified
            hs.AddStatusControlToFeature(iRef, oStatuscontrol)
        End If
        If hs.GetStatusGraphicCountByRef(iRef) = 0 Then
            hs.AddStatusGraphicToFeature(iRef, New StatusGraphic("/images/HomeSeer/status/nostatus.gif", nMin, nMax))
        End If
    End Sub

    ''' <summary>
    ''' A text feature. A publishing feature gets a text box whose string is sent.
    ''' </summary>
    Public Sub TextType(ByVal iRef As Integer, ByVal bControlable As Boolean)
        hs.ClearStatusControlsByRef(iRef)
        If bControlable Then
            Dim oStatuscontrol As New StatusControl(EControlType.TextBoxString)
            oStatuscontrol.IsRange = False
            oStatuscontrol.Label = ""
            oStatuscontrol.ControlUse = EControlUse.NotSpecified
            hs.AddStatusControlToFeature(iRef, oStatuscontrol)
        End If
    End Sub

    ''' <summary>
    ''' A feature whose value is one of the listed items. VGPList becomes the report's list when
    ''' it is another dictionary. Each item gets a graphic with its status text and, when the
    ''' feature publishes, a button with its control text. An image already set for a value is
    ''' kept.
    ''' </summary>
    Public Sub ListType(ByVal iRef As Integer, ByVal bControlable As Boolean, ByVal VGPList As Dictionary(Of String, VGPItem), ByVal oMQTT As MqttReport)
        If VGPList Is Nothing Then Exit Sub
        oMQTT.StorePayload = 0
        If Not ReferenceEquals(VGPList, oMQTT.GetVGP) Then
            oMQTT.ClearVGP()
            If oMQTT.VgpMax < VGPList.Count Then oMQTT.VgpMax = VGPList.Count
            For Each kvp As KeyValuePair(Of String, VGPItem) In VGPList
                Dim oItem As VGPItem = kvp.Value
                If oItem.MQTTKey = "" Then oItem.MQTTKey = kvp.Key
                oMQTT.AddVGP(oItem)
            Next
        End If

        Dim dictImages As New Dictionary(Of Double, String)
        Dim SGs As List(Of StatusGraphic) = hs.GetStatusGraphicsByRef(iRef)
        If SGs IsNot Nothing Then
            For Each g As StatusGraphic In SGs
                If Not g.IsRange AndAlso Not dictImages.ContainsKey(g.Value) Then dictImages.Add(g.Value, g.Graphic)
            Next
        End If

        hs.ClearStatusControlsByRef(iRef)
        hs.ClearStatusGraphicsByRef(iRef)

        For Each kvp As KeyValuePair(Of String, VGPItem) In oMQTT.GetVGP
            Dim sKey As String = kvp.Value.MQTTKey
            If sKey = "" Then sKey = kvp.Key
            If bControlable Then
                Dim sc As New StatusControl(EControlType.Button)
                sc.IsRange = False
                sc.TargetValue = kvp.Value.HSValue
                If kvp.Value.HSControl <> "" Then
                    sc.Label = kvp.Value.HSControl
                Else
                    sc.Label = sKey
                End If
                sc.ControlUse = EControlUse.NotSpecified
                hs.AddStatusControlToFeature(iRef, sc)
            End If

            Dim sLabel As String = kvp.Value.HSStatus
            If sLabel = "" Then sLabel = sKey
            Dim sImage As String = "/images/HomeSeer/status/nostatus.gif"
            If dictImages.ContainsKey(kvp.Value.HSValue) Then sImage = dictImages(kvp.Value.HSValue)
            hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sImage, CDbl(kvp.Value.HSValue), sLabel))
        Next
    End Sub

    ''' <summary>
    ''' A status-only feature: no controls. A feature without graphics gets one per listed item,
    ''' or one for the whole range when nothing is listed.
    ''' </summary>
    Public Sub SetInitialProperties(ByVal oMQTT As MqttReport, ByVal iRef As Integer)
        hs.ClearStatusControlsByRef(iRef)
        If hs.GetStatusGraphicCountByRef(iRef) > 0 Then Exit Sub
        Dim sImage As String = "/images/HomeSeer/status/nostatus.gif"
        If oMQTT.GetVGP.Count = 0 Then
            hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sImage, SERIALCLOSE, SERIALOPEN))
        Else
            For Each kvp As KeyValuePair(Of String, VGPItem) In oMQTT.GetVGP
                Dim sLabel As String = kvp.Value.HSStatus
                If sLabel = "" Then sLabel = kvp.Value.MQTTKey
                If sLabel = "" Then sLabel = kvp.Key
                hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sImage, CDbl(kvp.Value.HSValue), sLabel))
            Next
        End If
    End Sub

    ''' <summary>
    ''' A comma separated payload whose parts are the child features listed in RefList (or in
    ''' the stored key). The parent only shows the text. Each child gets a number box when the
    ''' feature publishes and one graphic for its range.
    ''' </summary>
    Public Sub CSVType(ByVal oMQTT As MqttReport, ByVal bControlable As Boolean)
        Dim iRef As Integer = oMQTT.Ref
        ' This fills RefList from the stored key when it is empty.
        SyncMiscToParent(oMQTT)
        hs.ClearStatusControlsByRef(iRef)

        Dim sRefList As String = oMQTT.RefList
        If sRefList = "" Then Exit Sub
        For Each s1 As String In sRefList.Split(",")
            If Not IsNumeric(s1) Then Continue For
            Dim iSubRef As Integer = CInt(s1)
            If Not hs.DoesRefExist(iSubRef) Then Continue For
            hs.ClearStatusControlsByRef(iSubRef)
            If bControlable Then
                Dim oStatuscontrol As New StatusControl(EControlType.TextBoxNumber)
                oStatuscontrol.IsRange = True
                Dim oValueRange As New ValueRange(SERIALCLOSE, SERIALOPEN)
                oValueRange.Prefix = ""
                oValueRange.Suffix = ""
                oStatuscontrol.TargetRange = oValueRange
                oStatuscontrol.ControlUse = EControlUse.NotSpecified
                hs.AddStatusControlToFeature(iSubRef, oStatuscontrol)
            End If
            If hs.GetStatusGraphicCountByRef(iSubRef) = 0 Then
                hs.AddStatusGraphicToFeature(iSubRef, New StatusGraphic("/images/HomeSeer/status/nostatus.gif", SERIALCLOSE, SERIALOPEN))
            End If
        Next
    End Sub

    ''' <summary>
    ''' An image topic: the received picture is saved by SaveJPG, which counts the value up and
    ''' puts the thumbnail link in the status string. There are no controls.
    ''' </summary>
    Public Sub JpgFileType(ByVal iRef As Integer, ByVal oMQTT As MqttReport)
        hs.ClearStatusControlsByRef(iRef)
        hs.ClearStatusGraphicsByRef(iRef)
        oMQTT.StorePayload = 0
        If Not JpgList.Contains(oMQTT.Source) Then JpgList.Add(oMQTT.Source)
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic("/images/HomeSeer/status/nostatus.gif", SERIALCLOSE, SERIALOPEN))
    End Sub

    ''' <summary>
    ''' A number box for the value, plus an Off button that sends 0. The range of an existing
    ''' number box is kept.
    ''' </summary>
    Public Sub TextBoxButtonType(ByVal oMQTT As MqttReport)
        Dim iRef As Integer = oMQTT.Ref
        If Not hs.DoesRefExist(iRef) Then Exit Sub
        Dim oValueRange As ValueRange = Nothing
        Dim colControls As StatusControlCollection = hs.GetStatusControlCollectionByRef(iRef)
        If colControls IsNot Nothing Then
            For Each sc As StatusControl In colControls.Values
                If sc.IsRange AndAlso sc.TargetRange IsNot Nothing Then
                    oValueRange = sc.TargetRange
                    Exit For
                End If
            Next
        End If
        If oValueRange Is Nothing Then
            oValueRange = New ValueRange(SERIALCLOSE, SERIALOPEN)
            oValueRange.Prefix = ""
            oValueRange.Suffix = ""
        End If
        hs.ClearStatusControlsByRef(iRef)

        Dim oTextBox As New StatusControl(EControlType.TextBoxNumber)
        oTextBox.IsRange = True
        oTextBox.TargetRange = oValueRange
        oTextBox.ControlUse = EControlUse.NotSpecified
        hs.AddStatusControlToFeature(iRef, oTextBox)

        Dim oButton As New StatusControl(EControlType.Button)
        oButton.IsRange = False
        oButton.TargetValue = 0
        oButton.Label = "Off"
        oButton.ControlUse = EControlUse.Off
        hs.AddStatusControlToFeature(iRef, oButton)
    End Sub

    ''' <summary>
    ''' The value as JSON text, indented when bIndented is set. oSettings may be a
    ''' JsonSerializerSettings or Nothing.
    ''' </summary>
    <Extension()>
    Public Function ToJson(Of T)(ByVal value As T, ByVal bIndented As Boolean, ByVal oSettings As Object) As String
        Dim eFormatting As Newtonsoft.Json.Formatting = If(bIndented, Newtonsoft.Json.Formatting.Indented, Newtonsoft.Json.Formatting.None)
        Dim oJsonSettings As Newtonsoft.Json.JsonSerializerSettings = TryCast(oSettings, Newtonsoft.Json.JsonSerializerSettings)
        Return Newtonsoft.Json.JsonConvert.SerializeObject(value, eFormatting, oJsonSettings)
    End Function

End Module
