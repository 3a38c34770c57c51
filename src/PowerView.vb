Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports HomeSeer.PluginSdk.Devices
Imports Newtonsoft.Json.Linq

''' <summary>
''' The PowerView shade hub at gPowerViewIP, polled every gPowerViewInterval ms. gPowerViewURL picks
''' the hub generation in the order of the Local page radio: 0 Gen3 (/home), 1 Gen2 (/api). Each
''' shade becomes a device "PowerView/Shade&lt;id&gt;" with a position feature in percent (0 closed,
''' 100 open), placed in its room; each scene (and Gen2 scene collection) a Run feature under
''' "PowerView/Scenes". Controls come back through SendCommand.
''' </summary>
Public Class PowerView
    Private WithEvents oPollTimer As Timers.Timer
    Private bPollBusy As Boolean = False
    Private ReadOnly sIP As String
    Private ReadOnly bGen2 As Boolean
    ''' <summary>
    ''' Room id to room name, refreshed on every poll.
    ''' </summary>
    Private ReadOnly dictRooms As New Dictionary(Of String, String)
    Private Const SHADE_GROUP As String = "PowerView/Shade"
    Private Const SCENE_GROUP As String = "PowerView/Scenes"
    Private Const COLLECTION_GROUP As String = "PowerView/SceneCollections"
    ''' <summary>
    ''' Full travel of a Gen2 position; Gen3 positions run from 0 to 1.
    ''' </summary>
    Private Const GEN2_MAX As Double = 65535

    Public Sub New()
        sIP = gPowerViewIP
        bGen2 = (gPowerViewURL = 1)
        oPollTimer = New Timers.Timer(gPowerViewInterval) With {.AutoReset = True, .Enabled = True}
        ThreadPool.QueueUserWorkItem(Sub() Poll())
    End Sub

    Private Sub oPollTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles oPollTimer.Elapsed
        ' A page edit replaces oPowerView, so the link that is no longer current stops itself.
        If gShutdown OrElse oPowerView IsNot Me Then
            Shutdown()
        Else
            Poll()
        End If
    End Sub

    Public Sub Shutdown()
        If oPollTimer IsNot Nothing Then
            oPollTimer.Stop()
            oPollTimer.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' sSource is the feature's source: "PowerView/Shade&lt;id&gt;:position" moves the shade to
    ''' nValue percent; "PowerView/Scenes:&lt;id&gt;" and "PowerView/SceneCollections:&lt;id&gt;" run
    ''' the scene.
    ''' </summary>
    Public Sub SendCommand(ByVal sSource As String, ByVal nValue As Double)
        Try
            Dim sParts() As String = sSource.Split(":"c)
            If sParts.Length < 2 Then Exit Sub
            Dim sAnswer As String
            If sParts(0).StartsWith(SHADE_GROUP) Then
                Dim sId As String = sParts(0).Substring(SHADE_GROUP.Length)
                Dim nPercent As Double = Math.Min(100, Math.Max(0, nValue))
                If bGen2 Then
                    sAnswer = HubRequest("PUT", "/api/shades/" & sId, "{""shade"":{""positions"":{""posKind1"":1,""position1"":" & CInt(nPercent / 100 * GEN2_MAX).ToString & "}}}")
                Else
                    sAnswer = HubRequest("PUT", "/home/shades/positions?ids=" & sId, "{""positions"":{""primary"":" & (nPercent / 100).ToString(Globalization.CultureInfo.InvariantCulture) & "}}")
                End If
            ElseIf sParts(0) = SCENE_GROUP Then
                If bGen2 Then
                    sAnswer = HubRequest("GET", "/api/scenes?sceneId=" & sParts(1), "")
                Else
                    sAnswer = HubRequest("PUT", "/home/scenes/" & sParts(1) & "/activate", "")
                End If
            ElseIf sParts(0) = COLLECTION_GROUP Then
                sAnswer = HubRequest("GET", "/api/scenecollections?sceneCollectionId=" & sParts(1), "")
            Else
                Exit Sub
            End If
            hsWritelog("branelorMQTT Debug", "PowerView " & sSource & "=" & nValue.ToString & " answered " & sAnswer)
            ' The hub reports where the shades went on the next read, which is done at once.
            ThreadPool.QueueUserWorkItem(Sub() Poll())
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PowerView SendCommand " & sSource, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads rooms, shades and scenes. A poll still running when the next one is due is not
    ''' overlapped.
    ''' </summary>
    Private Sub Poll()
        If bPollBusy Then Exit Sub
        bPollBusy = True
        Try
            If bGen2 Then
                PollGen2()
            Else
                PollGen3()
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "PowerView poll " & sIP, ex)
        End Try
        bPollBusy = False
    End Sub

    Private Sub PollGen2()
        ' The hub's lists come as objects of id and data arrays; they are read under the key
        ' their classes name. Gen2 names are base64 text.
        Dim oRooms As PowerViewRoomsGen2 = ToClass(Of PowerViewRoomsGen2)("{""Rooms"":" & HubRequest("GET", "/api/rooms", "") & "}")
        If oRooms IsNot Nothing AndAlso oRooms.Rooms IsNot Nothing AndAlso oRooms.Rooms.RoomData IsNot Nothing Then
            For Each oRoom As PowerViewRoomDataGen2 In oRooms.Rooms.RoomData
                dictRooms(oRoom.Id.ToString) = FromBase64(oRoom.Name)
            Next
        End If
        Dim oShades As PowerViewDevicesGen2 = ToClass(Of PowerViewDevicesGen2)("{""Devices"":" & HubRequest("GET", "/api/shades", "") & "}")
        If oShades IsNot Nothing AndAlso oShades.Devices IsNot Nothing AndAlso oShades.Devices.ShadeData IsNot Nothing Then
            For Each oShade As PowerViewShadeDataGen2 In oShades.Devices.ShadeData
                Dim nPosition As Double = 0
                If oShade.Positions IsNot Nothing Then nPosition = Math.Round(oShade.Positions.Position1 / GEN2_MAX * 100)
                UpdateShade(oShade.Id.ToString, FromBase64(oShade.Name), oShade.RoomId.ToString, nPosition)
            Next
        End If
        Dim oScenes As PowerViewScenesGen2 = ToClass(Of PowerViewScenesGen2)("{""Scenes"":" & HubRequest("GET", "/api/scenes", "") & "}")
        If oScenes IsNot Nothing AndAlso oScenes.Scenes IsNot Nothing AndAlso oScenes.Scenes.SceneData IsNot Nothing Then
            For Each oScene As PowerViewSceneDataGen2 In oScenes.Scenes.SceneData
                AddScene(SCENE_GROUP, oScene.Id.ToString, FromBase64(oScene.Name), oScene.RoomId.ToString)
            Next
        End If
        Dim oCollections As PowerViewSceneCollectionsGen2 = ToClass(Of PowerViewSceneCollectionsGen2)("{""Scenes"":" & HubRequest("GET", "/api/scenecollections", "") & "}")
        If oCollections IsNot Nothing AndAlso oCollections.Scenes IsNot Nothing AndAlso oCollections.Scenes.SceneCollectionData IsNot Nothing Then
            For Each oCollection As PowerViewSceneCollectionDataGen2 In oCollections.Scenes.SceneCollectionData
                AddScene(COLLECTION_GROUP, oCollection.Id.ToString, FromBase64(oCollection.Name), "")
            Next
        End If
    End Sub

    Private Sub PollGen3()
        ' Gen3 answers plain arrays with the readable name in ptName.
        Dim oRooms As PowerViewRooms = ToClass(Of PowerViewRooms)("{""Rooms"":" & HubRequest("GET", "/home/rooms", "") & "}")
        If oRooms IsNot Nothing AndAlso oRooms.Rooms IsNot Nothing Then
            For Each oRoom As PowerViewRoom In oRooms.Rooms
                dictRooms(oRoom.Id.ToString) = oRoom.PtName
            Next
        End If
        Dim oShades As PowerViewDevices = ToClass(Of PowerViewDevices)("{""Devices"":" & HubRequest("GET", "/home/shades", "") & "}")
        If oShades IsNot Nothing AndAlso oShades.Devices IsNot Nothing Then
            For Each oShade As PowerViewDevice In oShades.Devices
                Dim nPosition As Double = 0
                If oShade.Positions IsNot Nothing AndAlso oShade.Positions.Primary IsNot Nothing Then nPosition = Math.Round(CDbl(oShade.Positions.Primary) * 100)
                UpdateShade(oShade.Id.ToString, oShade.PtName, oShade.RoomId, nPosition)
            Next
        End If
        Dim sScenes As String = HubRequest("GET", "/home/scenes", "")
        If sScenes.StartsWith("[") Then
            For Each oScene As JObject In JArray.Parse(sScenes)
                AddScene(SCENE_GROUP, CStr(oScene("id")), CStr(oScene("ptName")), "")
            Next
        End If
    End Sub

    ''' <summary>
    ''' Makes the shade's device and position feature the first time it is seen, then sets the
    ''' position.
    ''' </summary>
    Private Sub UpdateShade(sId As String, sName As String, sRoomId As String, nPosition As Double)
        Dim sParent As String = SHADE_GROUP & sId
        Dim sSource As String = sParent & ":position"
        Dim oReport As New MqttReport
        If Not MQTTReceiveDictionary.TryGetValue(sSource, oReport) OrElse oReport.Ref = -1 Then
            Dim iParent As Integer
            If Not ParentDictionary.TryGetValue(sParent, iParent) Then iParent = NewParent(sParent)
            Dim sRoom As String = ""
            If sRoomId IsNot Nothing Then dictRooms.TryGetValue(sRoomId, sRoom)
            hs.UpdatePropertyByRef(iParent, EProperty.Name, sName)
            hs.UpdatePropertyByRef(iParent, EProperty.Location, If(sRoom, ""))
            hs.UpdatePropertyByRef(iParent, EProperty.Location2, "PowerView")
            oReport = NewFeature(sSource, "position", iParent, StatusTypes.Slider0, {})
        End If
        oReport.Payload = nPosition.ToString
        oReport.LastDate = Now
        If oReport.Accept Then SetDeviceValueString(oReport)
    End Sub

    ''' <summary>
    ''' A scene is a feature with one Run button; it is made once and keeps no state.
    ''' </summary>
    Private Sub AddScene(sGroup As String, sId As String, sName As String, sRoomId As String)
        Dim sSource As String = sGroup & ":" & sId
        Dim oReport As New MqttReport
        If MQTTReceiveDictionary.TryGetValue(sSource, oReport) AndAlso oReport.Ref <> -1 Then Exit Sub
        Dim iParent As Integer
        If Not ParentDictionary.TryGetValue(sGroup, iParent) Then
            iParent = NewParent(sGroup)
            hs.UpdatePropertyByRef(iParent, EProperty.Location2, "PowerView")
        End If
        Dim oRun As New VGPItem With {.MQTTKey = "1", .HSValue = 1, .HSControl = "Run", .HSStatus = "Run"}
        oReport = NewFeature(sSource, sName, iParent, StatusTypes.List, {oRun})
        Dim sRoom As String = ""
        If sRoomId <> "" AndAlso dictRooms.TryGetValue(sRoomId, sRoom) Then hs.UpdatePropertyByRef(oReport.Ref, EProperty.Location, sRoom)
    End Sub

    Private Function NewFeature(sSource As String, sName As String, iParent As Integer, eType As StatusTypes, aItems As VGPItem()) As MqttReport
        Dim oReport As New MqttReport
        If MQTTReceiveDictionary.ContainsKey(sSource) Then MQTTReceiveDictionaryRemove(sSource)
        With oReport
            .Init()
            .Source = sSource
            ' The topic only marks the feature as controllable; SetIOMulti hands PowerView
            ' sources to SendCommand before anything is published.
            .Topic = sSource
            .StatusType = eType
            .Accept = True
            .PluginDevice = 1
            .Misc = CInt(DEFAULTMISC Or 256L)
            For Each oItem As VGPItem In aItems
                .AddVGP(oItem)
            Next
            .Ref = UseNextVirtualDevice(sSource.Replace(":", "-"), sSource, sName, iParent, False)
            hs.UpdatePropertyByRef(.Ref, EProperty.Name, sName)
            AddToMQTTRefDictionary(.Ref, .Source)
            MQTTReceiveDictionaryAdd(.Source, oReport)
            UpdateDeviceProperties(oReport, False)
        End With
        Database.SaveReceive(oReport)
        Return oReport
    End Function

    ''' <summary>
    ''' One request to the hub; the answer's text, or "" when the hub can't be reached.
    ''' </summary>
    Private Function HubRequest(sMethod As String, sPath As String, sBody As String) As String
        Try
            Dim oRequest As HttpWebRequest = CType(WebRequest.Create("http://" & sIP & sPath), HttpWebRequest)
            oRequest.Method = sMethod
            oRequest.Timeout = 10000
            If sBody <> "" Then
                Dim bData As Byte() = Encoding.UTF8.GetBytes(sBody)
                oRequest.ContentType = "application/json"
                oRequest.ContentLength = bData.Length
                Using oStream As Stream = oRequest.GetRequestStream()
                    oStream.Write(bData, 0, bData.Length)
                End Using
            End If
            Using oResponse As WebResponse = oRequest.GetResponse()
                Using oReader As New StreamReader(oResponse.GetResponseStream())
                    Return oReader.ReadToEnd()
                End Using
            End Using
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "PowerView " & sMethod & " " & sIP & sPath, ex)
            Return ""
        End Try
    End Function

    Private Function FromBase64(sText As String) As String
        If String.IsNullOrEmpty(sText) Then Return ""
        Try
            Return Encoding.UTF8.GetString(Convert.FromBase64String(sText))
        Catch
            Return sText
        End Try
    End Function

End Class
