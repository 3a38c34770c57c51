' Builds the HTML for the cells of a topic table, one row at a time. Each Column function wraps
' markup from a matching Entry helper, or a checkbox, in a div whose id is a prefix plus the row
' index, so a single cell can be found and replaced. Checkbox ids join MyPageId, a letter and the
' index. The Entry helpers build anchors whose onClick opens a popup URL under PLUGIN_NAME. Text
' values go through JsStringEncode so they can sit inside a single-quoted script string within a
' double-quoted attribute.
Imports System.Text
Imports System.Net

Friend Partial Class MQTTASP

    Private Function ObsoleteHeader() As String

        ' The button appears only when ObsoleteList has at least one entry; otherwise the header
        ' shows a plain centered marker.
        Dim ObsoleteCandidates As Boolean = ObsoleteList.Count > 0

        Dim sHTML As String
        Dim stb As New StringBuilder

        ' The header div id "V" has no index because there is one header, not one per row.
        stb.Append("<div id='" & "V" & "'>")

        If ObsoleteCandidates Then
            stb.Append(JuiButton(MyPageId & "ObsoleteButton", "Delete<br>Marked", "Click to delete all rows marked as obsolete", ""))
        Else
            stb.Append("<center>o</center>")
        End If

        stb.Append("</div>")

        sHTML = stb.ToString
        stb = Nothing

        Return sHTML
    End Function

    Private Function SequenceColumn(sIndex As String, oMQTT As MqttReport) As String
        Dim sHTML As String
        Dim stb As New StringBuilder

        stb.Append("<div id='" & "Y" & sIndex & "'>")

        stb.Append(HRefEntry(oMQTT, sIndex))

        stb.Append("</div>")

        sHTML = stb.ToString
        stb = Nothing

        Return sHTML
    End Function

    Private Function ObsoleteColumn(sIndex As String, bState As Boolean, bEnable As Boolean) As String

        Dim sHTML As String
        Dim stb As New StringBuilder

        stb.Append("<div id='" & "U" & sIndex & "'>")

        ' The checked state comes from the bState argument, not from a report field, so the caller
        ' decides which rows start marked.
        stb.Append(JuiCheckbox(MyPageId & "M" & sIndex, "", bState, "Check to remove obsolete topic from Association table and database", ""))

        stb.Append("</div>")

        sHTML = stb.ToString
        stb = Nothing

        Return sHTML
    End Function

    Private Function RejectColumn(sIndex As String, oMQTT As MqttReport) As String
        Dim sHTML As String
        Dim stb As New StringBuilder

        stb.Append("<div id='" & "P" & sIndex & "'>")
        ' The initial state mirrors the row's Reject flag.
        stb.Append(JuiCheckbox(MyPageId & "R" & sIndex, "", oMQTT.Reject, "Check to remove topic row from page unless overridden by show rejected checkbox", ""))
        stb.Append("</div>")

        sHTML = stb.ToString
        stb = Nothing

        Return sHTML
    End Function

    Private Function ExpressColumn(sIndex As String, oMQTT As MqttReport) As String
        Dim sHTML As String
        Dim stb As New StringBuilder

        stb.Append("<div id='" & "J" & sIndex & "'>")

        ' Rows with an empty Source get a non-breaking space so the div still has content and
        ' keeps its height.
        If oMQTT.Source = "" Then
            stb.Append("&nbsp;")
        Else
            stb.Append(ExpressEntry(oMQTT.Express, sIndex))
        End If

        stb.Append("</div>")

        sHTML = stb.ToString
        stb = Nothing

        Return sHTML
    End Function

    Private Function AcceptColumn(sIndex As String, oMQTT As MqttReport, sToolTip As String) As String
        Dim sHTML As String
        Dim stb As New StringBuilder

        stb.Append("<div id='" & "B" & sIndex & "'>")
        stb.Append(AcceptEntry(oMQTT, sIndex, sToolTip))
        stb.Append("</div>")

        sHTML = stb.ToString
        stb = Nothing

        Return sHTML
    End Function

    Private Function RefColumn(sIndex As String, oMQTT As MqttReport) As String
        Dim sHTML As String
        Dim stb As New StringBuilder

        stb.Append("<div id='" & "I" & sIndex & "'>")
        stb.Append(RefEntry(oMQTT, sIndex))
        stb.Append("</div>")

        sHTML = stb.ToString
        stb = Nothing

        Return sHTML
    End Function

    Private Function TopicColumn(sIndex As String, oMQTT As MqttReport) As String
        Dim sHTML As String
        Dim stb As New StringBuilder

        stb.Append("<div id='" & "K" & sIndex & "'>")
        stb.Append(TopicEntry(oMQTT, sIndex))
        stb.Append("</div>")

        sHTML = stb.ToString
        stb = Nothing

        Return sHTML
    End Function

    Private Function HSTopicColumn(sIndex As String, oMQTT As MqttReport) As String
        Dim sHTML As String

        Dim stb As New StringBuilder

        ' This uses the same "K" prefix as TopicColumn, so either cell fills the same id slot for
        ' a row.
        stb.Append("<div id='" & "K" & sIndex & "'>")
        stb.Append(HSTopicEntry(oMQTT, sIndex))
        stb.Append("</div>")

        sHTML = stb.ToString
        stb = Nothing

        Return sHTML
    End Function

    Private Function PayloadColumn(sIndex As String, oMQTT As MqttReport) As String
        Dim sHTML As String
        Dim stb As New StringBuilder

        stb.Append("<div id='" & "O" & sIndex & "'>")
        stb.Append(PayloadEntry(oMQTT))
        stb.Append("</div>")

        sHTML = stb.ToString
        stb = Nothing

        Return sHTML
    End Function

    Private Function HistoryColumn(sIndex As String, oMQTT As MqttReport) As String
        Dim sHTML As String
        Dim stb As New StringBuilder

        stb.Append("<div id='" & "HistoryCellDiv" & sIndex & "'>")
        stb.Append(HistoryCellEntry(oMQTT, sIndex))
        stb.Append("</div>")

        sHTML = stb.ToString
        stb = Nothing

        Return sHTML
    End Function

    Private Function ChartColumn(sIndex As String, oMQTT As MqttReport) As String
        Dim sHTML As String
        Dim stb As New StringBuilder

        stb.Append("<div id='" & "ChartCellDiv" & sIndex & "'>")
        stb.Append(ChartCellEntry(oMQTT, sIndex))
        stb.Append("</div>")

        sHTML = stb.ToString
        stb = Nothing

        Return sHTML
    End Function

    Private Function InfluxColumn(sIndex As String, oMQTT As MqttReport) As String
        Dim sHTML As String
        Dim stb As New StringBuilder

        stb.Append("<div id='" & "InfluxCellDiv" & sIndex & "'>")
        stb.Append(InfluxCellEntry(oMQTT, sIndex))
        stb.Append("</div>")

        sHTML = stb.ToString
        stb = Nothing

        Return sHTML
    End Function

    Private Function DateColumn(sIndex As String, oMQTT As MqttReport) As String

        Dim sLast As String

        ' IsDate guards the formatting; a value that is not a date shows as a blank. The pattern
        ' is 24-hour, so a time of 3:05:09 PM renders as 15:05:09.
        If IsDate(oMQTT.LastDate) Then
            sLast = oMQTT.LastDate.ToString("yyyy-MM-dd HH:mm:ss")
        Else
            sLast = "&nbsp;"
        End If

        Dim sHTML As String
        Dim stb As New StringBuilder

        stb.Append("<div id='" & "G" & sIndex & "'>")
        ' DateEntry receives text that is already formatted and only decides whether to wrap it in
        ' a chart link.
        stb.Append(DateEntry(oMQTT.Ref, sLast))

        stb.Append("</div>")

        sHTML = stb.ToString
        stb = Nothing

        Return sHTML
    End Function


    Private Function HRefEntry(oMQTTReport As MqttReport, sIndex As String) As String
        Dim sHTML As String
        Dim stb As New StringBuilder

        Dim iRef As String

        ' Chr(34) supplies the double quotes around the attribute values. The href is "#" and the
        ' handler returns false, so the click opens the popup without navigating.
        stb.Append("<a " & "href=" & Chr(34) & "#" & Chr(34) & " onClick=" & Chr(34))
        ' Plugin devices are identified by their Source string, and all other rows by the numeric
        ' Ref.
        If oMQTTReport.PluginDevice Then
            ' if this is a Plugin Device the Source column will always be the device link
            iRef = oMQTTReport.Source.Replace("?", "^3").Replace("&", "^4")
            stb.Append("PluginPopup('")
        Else
            iRef = oMQTTReport.Ref.ToString
            stb.Append("NonPluginPopup('")
        End If
        stb.Append("/" & PLUGIN_NAME & "/")

        stb.Append("Popup.html?" & "Edit" & "=" & JsStringEncode(iRef))

        stb.Append("'); return false;" & Chr(34) & ">")

        stb.Append(sIndex)
        stb.Append("</a>")

        sHTML = stb.ToString
        stb = Nothing

        Return sHTML
    End Function

    Private Function SignRef(oMQTTReport As MqttReport) As String

        ' A missing report yields an empty string, the same as a non-sign row.
        If oMQTTReport Is Nothing Then Return ""

        Dim stb As New StringBuilder

        ' Only rows whose StatusType is Sign get the configuration link.
        If oMQTTReport.StatusType = StatusTypes.Sign Then
            Dim iRef As String

            iRef = oMQTTReport.Ref.ToString

            stb.Append("<a " & "href=" & Chr(34) & "#" & Chr(34) & " onClick=" & Chr(34))
            stb.Append("SignPopup('")
            stb.Append("/" & PLUGIN_NAME & "/")
            ' Ref is an integer, so its text holds only digits and possibly a minus sign, and it
            ' is appended without JsStringEncode.
            stb.Append("Popup.html?" & "Sign" & "=" & iRef)
            stb.Append("'); return false;" & Chr(34) & ">")
            stb.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Configure Sign Parameters</a>")

            Return stb.ToString

        End If

        Return ""

    End Function

    Private Function ChartCellEntry(oMQTTReport As MqttReport, sIndex As String) As String

        Dim sHTML As String

        ' A Ref of -1 gets a blank cell instead of a checkbox; InfluxCellEntry applies the same
        ' rule.
        If oMQTTReport.Ref <> -1 Then
            sHTML = JuiCheckbox(MyPageId & "X" & sIndex, "", oMQTTReport.Chart, "Check to include device in SQLite recording", "")
        Else
            sHTML = "&nbsp;"
        End If

        Return sHTML

    End Function

    Private Function InfluxCellEntry(oMQTTReport As MqttReport, sIndex As String) As String

        Dim sHTML As String

        If oMQTTReport.Ref <> -1 Then
            sHTML = JuiCheckbox(MyPageId & "W" & sIndex, "", oMQTTReport.InfluxDB, "Check to include device in InfluxDB recording", "")
        Else
            sHTML = "&nbsp;"
        End If

        Return sHTML

    End Function

    Private Function HistoryCellEntry(oMQTTReport As MqttReport, sIndex As String) As String

        Dim sHTML As String

        ' Both strings must be non-Nothing and at least one must be non-empty. Source must also
        ' not begin with "MQTT/Statistics/". The length test runs first so Substring is never
        ' asked for more characters than exist. For example, "MQTT/Statistics/rate" has 20
        ' characters and starts with the prefix, so it gets a blank. A Source that is exactly the
        ' 16-character prefix passes on the length test.
        If oMQTTReport.Source IsNot Nothing AndAlso oMQTTReport.Topic IsNot Nothing AndAlso (oMQTTReport.Source <> "" OrElse oMQTTReport.Topic <> "") _
            AndAlso (oMQTTReport.Source.Length <= "MQTT/Statistics/".Length OrElse oMQTTReport.Source.Substring(0, "MQTT/Statistics/".Length) <> "MQTT/Statistics/") Then

            sHTML = JuiCheckbox(MyPageId & "H" & sIndex, "", oMQTTReport.History, "Check to include topic in History recording", "")
        Else
            sHTML = "&nbsp;"
        End If

        Return sHTML

    End Function

    Private Function DateEntry(iRef As Integer, sDate As String) As String

        ' The date becomes a link only for refs listed in ChartRefList, and a Nothing list means
        ' no links.
        If ChartRefList IsNot Nothing AndAlso ChartRefList.Contains(iRef) Then

            Dim sHTML As String

            Dim stb As New StringBuilder

            stb.Append("<a " & "href=" & Chr(34) & "#" & Chr(34) & " onClick=" & Chr(34))
            stb.Append("ChartPopup('")
            stb.Append("/" & PLUGIN_NAME & "/")
            stb.Append("Popup.html?" & "Payload" & "=" & iRef.ToString)
            stb.Append("'); return false;" & Chr(34) & ">")
            stb.Append(sDate)
            stb.Append("</a>")

            sHTML = stb.ToString
            stb = Nothing

            Return sHTML
        End If

        ' Without a chart entry, the formatted date, or the &nbsp; placeholder, is returned as
        ' plain markup.
        Return sDate

    End Function

    Private Function PayloadEntry(oMQTT As MqttReport) As String

        Dim sHTML As String
        Dim stb As New StringBuilder

        stb.Append("<a " & "href=" & Chr(34) & "#" & Chr(34) & " onClick=" & Chr(34))
        stb.Append("ChartPopup('")
        stb.Append("/" & PLUGIN_NAME & "/")
        ' The payload popup is keyed by the encoded Source rather than by Ref.
        stb.Append("Popup.html?" & "Payload" & "=" & JsStringEncode(oMQTT.Source))
        stb.Append("'); return false;" & Chr(34) & ">")

        Dim sPayload As String

        ' In VB, a Nothing string compares equal to "", so a missing payload takes the else branch
        ' and Replace is never called on Nothing.
        If oMQTT.Payload <> "" Then
            sPayload = oMQTT.Payload.Replace(vbLf, "").Replace(vbCr, "")
        Else
            sPayload = ""
        End If

        Dim iIndex As Integer = 0
        Dim stbTemp As New StringBuilder

        ' The loop runs while at least 50 raw characters remain. For 120 characters it emits
        ' chunks 0–49 and 50–99, each followed by <br>, and the 20-character tail is added below.
        ' For exactly 100 characters both chunks get a trailing <br>, and nothing is left for the
        ' tail.
        Do While sPayload.Length > iIndex + 49
            ' Each chunk is sliced before HtmlEncode is applied, so the 50-character count is on
            ' raw text and an entity such as &amp; is never split by a <br>.
            stbTemp.Append(WebUtility.HtmlEncode(sPayload.Substring(iIndex, 50)))
            stbTemp.Append("<br>")
            iIndex += 50
        Loop

        If iIndex < sPayload.Length Then stbTemp.Append(WebUtility.HtmlEncode(sPayload.Substring(iIndex)))
        stb.Append(stbTemp.ToString)
        stb.Append("</a>")

        sHTML = stb.ToString
        stb = Nothing

        Return sHTML

    End Function

    Private Shared Function JsStringEncode(sValue As String) As String
        If sValue Is Nothing Then Return ""
        Dim stb As New StringBuilder
        For Each c As Char In sValue
            If Char.IsLetterOrDigit(c) OrElse "/._-^=%+,:@ ".IndexOf(c) >= 0 Then
                stb.Append(c)
            Else
                ' Convert.ToInt32 on a Char gives its UTF-16 code unit, so a character outside the
                ' basic plane is written as two escapes, one for each surrogate.
                stb.Append("\u" & Convert.ToInt32(c).ToString("x4"))
            End If
        Next
        Return stb.ToString
    End Function

End Class
