' Generates an OpenLayers map script with one text-labelled point per markerList entry, writes it
' to the plugin's html folder, and serves page markup containing the "map" div it targets.
' GetPagePlugin returns the markup and regenerates the script on each request. postBackProcThread
' always records the poll time, but rebuilds only when gOwnTracksMarkerUpdate is set, then leaves
' a refresh reply in sPageRefresh. postBackProc hands that reply out exactly once. BuildMap clears
' the update flag after writing, so later thread calls do nothing until the flag is set again.
Imports System.Text

Public Class OwnTracks
    ''' <summary>
    ''' Both constructors set this to "?" and ignore pagename, so it changes only through SetPageId;
    ''' GetPagePlugin writes it into a hidden form field.
    ''' </summary>
    Dim MyPageId As String
    ' The reply postBackProcThread leaves for the page's next poll.
    Dim sPageRefresh As String = ""
    Public Sub New(pagename As String)
        MyPageId = "?"
    End Sub
    Public Sub New()
        MyPageId = "?"
    End Sub

    Public WriteOnly Property SetPageId As String
        Set(value As String)
            MyPageId = value
        End Set
    End Property
    Public ReadOnly Property PostbackDate As Date
        Get
            ' Reads the shared timestamp that postBackProcThread sets on every call, including
            ' calls that skip the rebuild.
            Return gOwnTracksPostbackDate
        End Get
    End Property
    Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As Dictionary(Of String, String)) As String
        Dim stb As New StringBuilder

        ' The id is concatenated inside a single-quoted attribute value without escaping.
        stb.Append("<form id='pageId'><input type='hidden' value='" & MyPageId & "'></form>")
        stb.Append("<div class='tab-pane fade active show' role='tabpanel' aria-labelledby='settings-page1.tab' id='settings-page1'>")


        stb.Append("<div id=""map""></div>")
        stb.Append("</div>")

        ' Rebuilding here rewrites OwnTracks.js and clears gOwnTracksMarkerUpdate, so a pending
        ' update is absorbed by the page load.
        BuildMap()

        Return stb.ToString
    End Function
    Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String

        ' Exchange returns the pending reply and leaves "" in one atomic step, so one poll
        ' receives a refresh and later polls get "" until postBackProcThread stores another.
        Return Threading.Interlocked.Exchange(sPageRefresh, "")
    End Function
    Sub postBackProcThread(data As String)
        ' Set before the flag check so PostbackDate reflects every call, not only rebuilds.
        gOwnTracksPostbackDate = Now
        If gOwnTracksMarkerUpdate = False Then Exit Sub     'Only do Updates when necessary

        BuildMap()

        Dim stb As New StringBuilder
        ' Produces the JSON array ["PAGE_refresh","true"].
        stb.Append("[")
        stb.Append("""PAGE_refresh""")
        stb.Append(",")
        stb.Append("""true""")
        stb.Append("]")
        sPageRefresh = stb.ToString

    End Sub

    Public Sub BuildMap()
        Dim ostr As String
        Dim filestr As String

        Dim stb As New StringBuilder
        stb.Append("var baseMapLayer = new ol.layer.Tile({source: new ol.source.OSM()});")
        stb.Append(vbCrLf)
        ' This centre and zoom show until the final fit call, made when markers exist, moves the view onto them.
        stb.Append("var map = new ol.Map({target: 'map',layers: [baseMapLayer],view: new ol.View({center: ol.proj.fromLonLat([-74.0061, 40.712]),zoom: 1,maxZoom: 18}) });")
        stb.Append(vbCrLf)

        ' The counter makes each marker's script names unique: marker0, vectorSource0,
        ' marker0Layer, then marker1, and so on.
        Dim mcount As Integer = 0
        For Each m In markerList
            'var marker <name> = new ol.Feature({geometry: new ol.geom.Point(ol.proj.fromLonLat([45.123, -90.456])),});
            Dim markername As String = "marker" & mcount.ToString
            stb.Append("var ")
            stb.Append(markername)
            stb.Append(" = new ol.Feature({geometry: new ol.geom.Point(ol.proj.fromLonLat([")
            ' Longitude is written before latitude because fromLonLat expects [lon, lat].
            stb.Append(m.Value.Lon)
            stb.Append(",")
            stb.Append(m.Value.Lat)
            stb.Append("])),});")
            stb.Append(vbCrLf)

            'marker99.setStyle(new ol.style.Style({text: new ol.style.Text(({text: '@ home',textAlign: 'left',rotation: '-0.5',font: 'bold 20px serif'})) }));
            stb.Append(markername)
            stb.Append(".setStyle(new ol.style.Style({text: new ol.style.Text(({text: ")
            ' JsonConvert.ToString with a single-quote delimiter yields an escaped script string
            ' literal, so key Bob becomes '@ Bob' and quotes in names cannot end the literal
            ' early.
            stb.Append(Newtonsoft.Json.JsonConvert.ToString("@ " & m.Key, "'"c))
            stb.Append(",textAlign: 'left',rotation: '-0.5',font: 'bold 20px serif'})) }));")
            stb.Append(vbCrLf)

            'var vectorSource0 = new ol.source.Vector({features: [marker0]});
            Dim vectorname As String = "vectorSource" & mcount.ToString
            stb.Append("var ")
            stb.Append(vectorname)
            stb.Append(" = new ol.source.Vector({features: [")
            stb.Append(markername)
            stb.Append("]});")
            stb.Append(vbCrLf)

            'var marker0Layer = new ol.layer.Vector({source: vectorSource0,});
            stb.Append("var ")
            stb.Append(markername)
            stb.Append("Layer = new ol.layer.Vector({source: ")
            stb.Append(vectorname)
            stb.Append(",});")
            stb.Append(vbCrLf)

            'map.addLayer(marker0Layer);
            stb.Append("map.addLayer(")
            stb.Append(markername)
            stb.Append("Layer);")
            ' The first marker declares theExtent and each later one widens it; with points at lon
            ' 1 and 5, the final extent spans 1 to 5.
            If mcount = 0 Then
                'var theExtent = <markerName>Layer.getSource().getExtent();
                stb.Append("var theExtent = ")
                stb.Append(markername)
                stb.Append("Layer.getSource().getExtent();")
            Else
                'var thisExtent = <markerName>Layer.getSource().getExtent();ol.extent.extend(theExtent,thisExtent);
                stb.Append("var thisExtent = ")
                stb.Append(markername)
                stb.Append("Layer.getSource().getExtent();")
                stb.Append("ol.extent.extend(theExtent,thisExtent);")
            End If
            stb.Append(vbCrLf)
            mcount += 1
        Next
        'map.getView().fit(theExtent, map.getSize());
        If mcount > 0 Then
            stb.Append("map.getView().fit(theExtent, map.getSize());")
        End If

        ostr = stb.ToString()   'Contents of the Map JS File.
        stb = Nothing

        'Put the JS file into the html folder
        filestr = hs.GetAppPath() & slash & "html" & slash & PLUGIN_NAME & slash & "OwnTracks.js"
        If IO.File.Exists(filestr) Then IO.File.Delete(filestr)
        ' UTF8Encoding(False) writes the script without a byte-order mark.
        Dim encoding As New System.Text.UTF8Encoding(False)

        Dim writer As New IO.StreamWriter(filestr, False, encoding)
        writer.WriteLine(ostr)
        writer.Close()
        writer = Nothing

        'Mark the update as done
        gOwnTracksMarkerUpdate = False


    End Sub

End Class
