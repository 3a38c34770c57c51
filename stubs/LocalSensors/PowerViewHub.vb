' Stand-in for a Hunter Douglas PowerView shade hub: its local HTTP API, Gen2 (/api) and Gen3 (/home) over the same shades.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' A hub with the rooms, shades, scenes and scene collections a host gives it. Gen2 names are
''' base64 text and positions run 0 to 65535; Gen3 gives the plain name as ptName and positions
''' from 0 to 1. Moving a shade or running a scene changes the positions it reports; every change
''' asked of it is kept in Commands as "&lt;method&gt; &lt;path&gt; &lt;body&gt;".
''' </summary>
Public Class PowerViewHub
    Implements IDisposable

    Public Class Room
        Public Id As Integer
        Public Name As String
    End Class

    Public Class Shade
        Public Id As Integer
        Public Name As String
        Public RoomId As Integer
        ''' <summary>0 closed to 1 open.</summary>
        Public Position As Double
    End Class

    Public Class Scene
        Public Id As Integer
        Public Name As String
        Public RoomId As Integer
        ''' <summary>Shade id to the position the scene moves it to.</summary>
        Public ReadOnly Positions As New Dictionary(Of Integer, Double)
    End Class

    Public Class SceneCollection
        Public Id As Integer
        Public Name As String
        Public ReadOnly SceneIds As New List(Of Integer)
    End Class

    Public ReadOnly Rooms As New List(Of Room)
    Public ReadOnly Shades As New List(Of Shade)
    Public ReadOnly Scenes As New List(Of Scene)
    Public ReadOnly SceneCollections As New List(Of SceneCollection)
    Public ReadOnly Commands As New List(Of String)

    Private ReadOnly oListener As New HttpListener
    Private iNextId As Integer = 1000

    Public Sub New(sAddress As String, iPort As Integer)
        oListener.Prefixes.Add("http://" & sAddress & ":" & iPort & "/")
        oListener.Start()
        Dim oThread As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        oThread.Start()
    End Sub

    Public Function AddRoom(sName As String) As Room
        SyncLock Commands
            Dim o As New Room With {.Id = NextId(), .Name = sName}
            Rooms.Add(o)
            Return o
        End SyncLock
    End Function

    Public Function AddShade(sName As String, oRoom As Room, nPosition As Double) As Shade
        SyncLock Commands
            Dim o As New Shade With {.Id = NextId(), .Name = sName, .RoomId = If(oRoom Is Nothing, 0, oRoom.Id), .Position = nPosition}
            Shades.Add(o)
            Return o
        End SyncLock
    End Function

    Public Function AddScene(sName As String, oRoom As Room) As Scene
        SyncLock Commands
            Dim o As New Scene With {.Id = NextId(), .Name = sName, .RoomId = If(oRoom Is Nothing, 0, oRoom.Id)}
            Scenes.Add(o)
            Return o
        End SyncLock
    End Function

    Public Function AddSceneCollection(sName As String) As SceneCollection
        SyncLock Commands
            Dim o As New SceneCollection With {.Id = NextId(), .Name = sName}
            SceneCollections.Add(o)
            Return o
        End SyncLock
    End Function

    Private Function NextId() As Integer
        iNextId += 1
        Return iNextId
    End Function

    Private Sub Listen()
        While oListener.IsListening
            Dim oContext As HttpListenerContext
            Try
                oContext = oListener.GetContext()
            Catch
                Exit While
            End Try
            Dim iStatus As Integer = 200
            Dim sReply As String
            Try
                Dim sBody As String = ""
                Using oReader As New StreamReader(oContext.Request.InputStream, Encoding.UTF8)
                    sBody = oReader.ReadToEnd()
                End Using
                SyncLock Commands
                    sReply = Answer(oContext.Request.HttpMethod, oContext.Request.Url.AbsolutePath, oContext.Request.Url.Query, oContext.Request.QueryString, sBody)
                End SyncLock
                If sReply Is Nothing Then iStatus = 404 : sReply = "{""errMsg"":""not found""}"
            Catch ex As Exception
                iStatus = 400
                sReply = "{""errMsg"":""" & ex.Message.Replace("""", "'") & """}"
            End Try
            Try
                Dim bReply As Byte() = Encoding.UTF8.GetBytes(sReply)
                oContext.Response.StatusCode = iStatus
                oContext.Response.ContentType = "application/json"
                oContext.Response.ContentLength64 = bReply.Length
                oContext.Response.OutputStream.Write(bReply, 0, bReply.Length)
                oContext.Response.Close()
            Catch
            End Try
        End While
    End Sub

    Private Function Answer(sMethod As String, sPath As String, sQuery As String, oQuery As Specialized.NameValueCollection, sBody As String) As String
        Dim sParts() As String = sPath.Trim("/"c).Split("/"c)
        If sMethod = "PUT" OrElse oQuery.Count > 0 Then Commands.Add(sMethod & " " & sPath & sQuery & " " & sBody)
        Select Case sMethod & " " & String.Join("/", sParts.Take(2))
            ' Gen2
            Case "GET api/rooms"
                Return Listed("room", Rooms.Select(Function(r) New JObject From {{"id", r.Id}, {"name", B64(r.Name)}, {"order", 0}, {"colorId", 0}, {"iconId", 0}, {"type", 0}})).ToString
            Case "GET api/shades"
                If sParts.Length > 2 Then Return New JObject From {{"shade", Gen2Shade(FindShade(sParts(2)))}}.ToString
                Return Listed("shade", Shades.Select(AddressOf Gen2Shade)).ToString
            Case "PUT api/shades"
                Dim oShade As Shade = FindShade(sParts(2))
                Dim oPositions As JObject = JObject.Parse(sBody)("shade")("positions")
                ' Only posKind1 1, the primary rail, is applied; other position kinds such as
                ' tilt, which a real Gen2 hub acts on, are ignored.
                If CInt(oPositions("posKind1")) = 1 Then oShade.Position = CDbl(oPositions("position1")) / 65535
                Return New JObject From {{"shade", Gen2Shade(oShade)}}.ToString
            Case "GET api/scenes"
                If oQuery("sceneId") IsNot Nothing Then Return New JObject From {{"scene", New JObject From {{"shadeIds", New JArray(Run(CInt(oQuery("sceneId"))))}}}}.ToString
                Return Listed("scene", Scenes.Select(Function(s) New JObject From {{"id", s.Id}, {"name", B64(s.Name)}, {"roomId", s.RoomId}, {"networkNumber", 0}, {"order", 0}, {"colorId", 0}, {"iconId", 0}})).ToString
            Case "GET api/scenecollections"
                If oQuery("sceneCollectionId") IsNot Nothing Then
                    Dim oCollection As SceneCollection = SceneCollections.First(Function(c) c.Id = CInt(oQuery("sceneCollectionId")))
                    Return New JObject From {{"sceneCollection", New JObject From {{"shadeIds", New JArray(oCollection.SceneIds.SelectMany(AddressOf Run).Distinct)}}}}.ToString
                End If
                Return Listed("sceneCollection", SceneCollections.Select(Function(c) New JObject From {{"id", c.Id}, {"name", B64(c.Name)}, {"order", 0}, {"colorId", 0}, {"iconId", 0}})).ToString
            ' Gen3
            Case "GET home/rooms"
                Return New JArray(Rooms.Select(Function(r) New JObject From {{"id", r.Id}, {"name", B64(r.Name)}, {"ptName", r.Name}, {"color", "0,0,0,0"}, {"icon", 0}, {"type", 0}, {"shadeGroups", New JArray}})).ToString
            Case "GET home/shades"
                Return New JArray(Shades.Select(AddressOf Gen3Shade)).ToString
            Case "PUT home/shades"
                Dim nPrimary As Double = CDbl(JObject.Parse(sBody)("positions")("primary"))
                Dim oResponses As New JArray
                For Each sId As String In oQuery("ids").Split(","c)
                    ' Only primary is read from the body; a secondary or tilt sent with it is
                    ' dropped, unlike on a real Gen3 hub.
                    FindShade(sId).Position = nPrimary
                    oResponses.Add(New JObject From {{"id", CInt(sId)}, {"err", 0}})
                Next
                Return New JObject From {{"responses", oResponses}}.ToString
            Case "GET home/scenes"
                Return New JArray(Scenes.Select(Function(s) New JObject From {{"id", s.Id}, {"name", B64(s.Name)}, {"ptName", s.Name}, {"roomIds", New JArray(s.RoomId)}})).ToString
            Case "PUT home/scenes"
                If sParts.Length = 4 AndAlso sParts(3) = "activate" Then Return New JObject From {{"shadeIds", New JArray(Run(CInt(sParts(2))))}}.ToString
        End Select
        Return Nothing
    End Function

    ''' <summary>Gen2 lists: {"&lt;kind&gt;Ids":[...],"&lt;kind&gt;Data":[...]}.</summary>
    Private Function Listed(sKind As String, oItems As IEnumerable(Of JObject)) As JObject
        Dim aItems As JObject() = oItems.ToArray
        Return New JObject From {{sKind & "Ids", New JArray(aItems.Select(Function(o) o("id")))}, {sKind & "Data", New JArray(aItems)}}
    End Function

    Private Function Gen2Shade(o As Shade) As JObject
        ' The type, battery and timeout values are fixed here; a real hub reports each shade's
        ' own.
        Return New JObject From {{"id", o.Id}, {"type", 5}, {"name", B64(o.Name)}, {"roomId", o.RoomId}, {"groupId", 0}, {"order", 0},
            {"batteryStatus", 3}, {"batteryStrength", 180}, {"timedOut", False},
            {"positions", New JObject From {{"posKind1", 1}, {"position1", CInt(Math.Round(o.Position * 65535))}}}}
    End Function

    Private Function Gen3Shade(o As Shade) As JObject
        Return New JObject From {{"id", o.Id}, {"type", 5}, {"name", B64(o.Name)}, {"ptName", o.Name}, {"roomId", o.RoomId}, {"capabilities", 0},
            {"powerType", 0}, {"batteryStatus", 3}, {"signalStrength", -50}, {"bleName", "PV:" & o.Id}, {"shadeGroupIds", New JArray},
            {"positions", New JObject From {{"primary", o.Position}, {"secondary", 0}, {"tilt", 0}, {"velocity", 0}}}}
    End Function

    Private Function FindShade(sId As String) As Shade
        Return Shades.First(Function(s) s.Id = CInt(sId))
    End Function

    ''' <summary>Moves the scene's shades; the ids of the shades moved.</summary>
    Private Function Run(iScene As Integer) As IEnumerable(Of Integer)
        Dim oScene As Scene = Scenes.First(Function(s) s.Id = iScene)
        For Each kv As KeyValuePair(Of Integer, Double) In oScene.Positions
            ' Positions jump to the scene's values at once, whereas real shades reach them only
            ' after moving.
            FindShade(kv.Key.ToString).Position = kv.Value
        Next
        Return oScene.Positions.Keys.ToList
    End Function

    Private Shared Function B64(sText As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(sText))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            oListener.Stop()
            oListener.Close()
        Catch
        End Try
    End Sub

End Class
