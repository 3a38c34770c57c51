' Builds the HTML for the publication-list and chart sections of the plugin's web page, as strings
' appended to StringBuilders and wrapped in table cells by hsCommon.FormatCell. AddPubList lays
' out the list selectors, the four substitution boxes, the execute button and the sign settings,
' then calls BuildPubListRows, which reads the selected .pub file and emits one text box per
' message through PublistRow. AddChart and ChartSelectTable lay out the chart controls, with
' TopicSelect and DeviceSelect filling dropdowns from ChartList and ChartRefList under the current
' filter settings. Several methods also store what they render in class arrays (arrPubList,
' arrPublistSubstitution, arrChartTopicOptions, arrChartDeviceOptions), so those arrays match the
' last page section built. Each control is wrapped in a div with a fixed id, which is what the
' AjaxUpdate calls name when they replace a control's content.
Option Explicit On
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports System.Text
Partial Friend Class MQTTASP

    ''' <summary>
    ''' Returns a label cell and an entry cell for a report's grouping; the output starts with
    ''' "&lt;/tr&gt;&lt;tr&gt;", so it closes the caller's open row and must be appended while a row
    ''' is open.
    ''' </summary>
    Private Function GroupingRow(oMQTT As MqttReport) As String
        Dim fsg As New System.Text.StringBuilder
        Dim bGrouping As Boolean = False
        ' A ref that exists and is not a Device is a feature, so its row asks for the grouping
        ' device ref; a device, or a ref that no longer exists, gets the grouped-feature list
        ' instead.
        If hs.DoesRefExist(oMQTT.Ref) Then
            bGrouping = (hs.GetPropertyByRef(oMQTT.Ref, EProperty.Relationship) <> ERelationship.Device)
        End If
        Dim stmp As String
        If bGrouping Then
            stmp = "Grouping<br>Device Ref"
        Else
            stmp = "Grouped<br>Feature Ref(s)<br>(comma-separated)"
        End If
        Dim sBGColor As String
        ' The style class has three cases: a plugin device, a non-plugin report with an empty
        ' Source, and a non-plugin report with a Source.
        If oMQTT.PluginDevice = 0 Then
            If oMQTT.Source = "" Then
                sBGColor = "Class=""tablerowUscriptodd"" " 'For UnknownScript device
            Else
                sBGColor = "Class=""tablerowUhstodd"" "
            End If
        Else
            sBGColor = "Class=""tablerowUpluginodd"" "
        End If
        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell(stmp, sBGColor, "1", "Left"))
        Dim fsb As New System.Text.StringBuilder
        fsb.Append("<div id='")
        fsb.Append("SubParentEntry")
        fsb.Append("'>")
        ' "-1" marks that no ref has been written yet; every branch below replaces it, either with
        ' refs or with "" when the ref is missing or has no associations.
        Dim sValue As String = "-1"
        If hs.DoesRefExist(oMQTT.Ref) Then
            Dim shs As System.Collections.Generic.HashSet(Of Integer) = hs.GetPropertyByRef(oMQTT.Ref, EProperty.AssociatedDevices)
            If shs.Count > 0 Then
                ' For a feature, only the first associated ref from the set is shown.
                If bGrouping Then
                    For Each iValue As Integer In shs
                        sValue = iValue.ToString
                        Exit For
                    Next
                Else
                    ' Builds the comma list; with associated refs {12, 15} the first pass sees
                    ' "-1", resets to "" and adds "12", the second adds ",15", giving "12,15" in
                    ' HashSet enumeration order.
                    For Each iValue As Integer In shs
                        If sValue <> "-1" Then
                            sValue += ","
                        Else
                            sValue = ""
                        End If
                        sValue += iValue.ToString
                    Next
                End If
            Else
                sValue = ""
            End If
        Else
            sValue = ""
        End If

        ' The second argument tells SubParentEntry whether the report belongs to a plugin device.
        fsb.Append(SubParentEntry(sValue, oMQTT.PluginDevice <> 0))
        fsb.Append("</div>")
        fsg.Append(hsCommon.FormatCell(fsb.ToString, sBGColor, "1", "Left"))
        GroupingRow = fsg.ToString
    End Function 'GroupingRow

    ''' <summary>
    ''' Returns "" (no button) for a missing report or one with an empty Source; both button
    ''' variants use the same control id, MyPageId + "ManDelete", and differ only in label and
    ''' tooltip.
    ''' </summary>
    Private Function DeleteButtonEntry(oMQTT As MQTTReport) As String
        DeleteButtonEntry = ""
        If oMQTT Is Nothing Then Exit Function
        If oMQTT.Source = "" Then Exit Function
        Dim sButton As String
        Dim sTip As String
        If oMQTT.PluginDevice <> 0 Then
            sButton = "Delete Sub And Ref"
            sTip = "Press To remove the subscription topic from database And referenced device from HS"
        Else
            sButton = "Delete Sub Topic"
            sTip = "Press To remove the subscription topic from database"
        End If
        Return MqttAppModule.JuiButton(MyPageId + "ManDelete", sButton, sTip)
    End Function 'DeleteButtonEntry


    ''' <summary>
    ''' Appends the whole publication-list and sign-setup section to the caller's builder; fsb is a
    ''' scratch builder reused for each cell's div wrapper, so it is cleared before every use.
    ''' </summary>
    Private Sub AddPubList(fsg As StringBuilder)
        Dim fsb As New StringBuilder
        With fsg
            .Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            .Append("<td>")
            .Append("<p><table width='700' align='center' frame='void'><tr>")
            .Append(hsCommon.FormatCell("Publication List Selections", "Class=""tableheader"" ", "2", "Center"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Select Existing Publication List", "Class=""tablerowodd"" ", "1", "Left"))
            fsb.Clear()
            fsb.Append("<div id='")
            fsb.Append("PublistSelectDiv")
            fsb.Append("'>")
            ' The dropdown preselects gPublistSelect, the same name BuildPubListRows uses to
            ' choose which file to read.
            fsb.Append(PubListSelect(MqttAppModule.gPublistSelect))
            fsb.Append("</div>")
            .Append(hsCommon.FormatCell(fsb.ToString, "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Create New Publication List", "Class=""tablerowodd"" ", "1", "Left"))
            fsb.Clear()
            fsb.Append("<div id='")
            fsb.Append("PublistNewDiv")
            fsb.Append("'>")
            fsb.Append(PublistNewEntry())
            fsb.Append("</div>")
            .Append(hsCommon.FormatCell(fsb.ToString, "Class=""tablerowodd"" ", "1", "Left"))
            Dim i As Integer
            ' Slots 1 to 4 map to gPublistSubstitution(0) to (3); their div ids PublistSub1 to
            ' PublistSub4 are the targets BuildPubListRows passes to AjaxUpdate.
            For i = 1 To 4
                .Append("</tr><tr>")
                .Append(hsCommon.FormatCell("Substitution For $$" & i.ToString & ":", "Class=""tablerowodd"" ", "1", "Left"))
                fsb.Clear()
                fsb.Append("<div id='")
                fsb.Append("PublistSub" & i.ToString)
                fsb.Append("'>")
                fsb.Append(PublistSubstitutionEntry(i, MqttAppModule.gPublistSubstitution(i - 1)))
                fsb.Append("</div>")
                .Append(hsCommon.FormatCell(fsb.ToString, "Class=""tablerowodd"" ", "1", "Left"))
            Next i
            .Append("</tr></table>")          'end of Publist Entry Table

            .Append("</td></tr><tr><td>")
            'Execute Publication followed by Window for List
            .Append("<p><table  align='center' frame='void'><tr>")
            .Append(hsCommon.FormatCell(MqttAppModule.JuiButton(MyPageId + "ExecutePublist", "Execute Publication List", "Press to publish list of messages"), "Class=""tableheader"" ", "1", "Center"))
            .Append("</tr></table>")
            .Append("</td></tr><tr><td>")
            .Append("<div id='")
            .Append("PublistWindowDiv")
            .Append("'>")
            ' This runs after the substitution boxes above were rendered, so those boxes were
            ' built from gPublistSubstitution as it stood before this file read; the file's values
            ' reach them through the AjaxUpdate calls inside BuildPubListRows.
            .Append(BuildPubListRows()) 'build pub list array and screen
            .Append("</div>")
            .Append("</td></tr><tr><td>")
            'Messaging Sign Setup
            .Append("<p><table  align='center' frame='void'><tr>")
            ' Sign rows alternate the tableroweven and tablerowodd classes.
            fsb.Clear()
            .Append(hsCommon.FormatCell("Messaging Sign Setup", "Class=""tableheader"" ", "2", "Center"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Image File Change", "Class=""tableroweven"" ", "1", "Left"))
            fsb.Clear()
            fsb.Append("<div id='")
            fsb.Append("SignFileEntry")
            fsb.Append("'>")
            fsb.Append(SignFileEntry())
            fsb.Append("</div>")
            .Append(hsCommon.FormatCell(fsb.ToString, "Class=""tableroweven"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Image File Path", "Class=""tablerowodd"" ", "1", "Left"))
            fsb.Clear()
            fsb.Append("<div id='")
            fsb.Append("SignFilePathEntry")
            fsb.Append("'>")
            fsb.Append(SignImageFilePathEntry())
            fsb.Append("</div>")
            .Append(hsCommon.FormatCell(fsb.ToString, "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Image Pan Rate (ms)", "Class=""tableroweven"" ", "1", "Left"))
            fsb.Clear()
            fsb.Append("<div id='")
            fsb.Append("SignPanEntry")
            fsb.Append("'>")
            fsb.Append(SignPanEntry())
            fsb.Append("</div>")
            .Append(hsCommon.FormatCell(fsb.ToString, "Class=""tableroweven"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Log Event", "Class=""tablerowodd"" ", "1", "Left"))
            fsb.Clear()
            fsb.Append("<div id='")
            fsb.Append("SignLogEntry")
            fsb.Append("'>")
            fsb.Append(SignLogEntry())
            fsb.Append("</div>")
            .Append(hsCommon.FormatCell(fsb.ToString, "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Log RegEx Filter", "Class=""tableroweven"" ", "1", "Left"))
            fsb.Clear()
            fsb.Append("<div id='")
            fsb.Append("SignLogFilterEntry")
            fsb.Append("'>")
            fsb.Append(SignLogFilterEntry())
            fsb.Append("</div>")
            .Append(hsCommon.FormatCell(fsb.ToString, "Class=""tableroweven"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Text Scroll Rate (ms)", "Class=""tablerowodd"" ", "1", "Left"))
            fsb.Clear()
            fsb.Append("<div id='")
            fsb.Append("SignScrollEntry")
            fsb.Append("'>")
            fsb.Append(SignScrollEntry())
            fsb.Append("</div>")
            .Append(hsCommon.FormatCell(fsb.ToString, "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Text Dwell Rate (sec)", "Class=""tableroweven"" ", "1", "Left"))
            fsb.Clear()
            fsb.Append("<div id='")
            fsb.Append("SignDwellEntry")
            fsb.Append("'>")
            fsb.Append(SignDwellEntry())
            fsb.Append("</div>")
            .Append(hsCommon.FormatCell(fsb.ToString, "Class=""tableroweven"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Sign OWM API Key", "Class=""tablerowodd"" ", "1", "Left"))
            fsb.Clear()
            fsb.Append("<div id='")
            fsb.Append("SignOWMAPIEntry")
            fsb.Append("'>")
            fsb.Append(SignOWMAPIEntry())
            fsb.Append("</div>")
            .Append(hsCommon.FormatCell(fsb.ToString, "Class=""tablerowodd"" ", "1", "Left"))

            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Clear Sign", "Class=""tableroweven"" ", "1", "Left"))
            fsb.Clear()
            fsb.Append("<div id='")
            fsb.Append("SignClearEntry")
            fsb.Append("'>")
            fsb.Append(SignClearEntry())
            fsb.Append("</div>")
            .Append(hsCommon.FormatCell(fsb.ToString, "Class=""tableroweven"" ", "1", "Left"))

            .Append("</tr></table>") 'end of Sign Setup
            .Append("</td>")
            .Append("</tr></table>")
        End With
        fsb = Nothing
    End Sub 'AddPubList


    ''' <summary>
    ''' Returns a dropdown of the .pub files in the data folder, names shown without extension,
    ''' sorted, with a blank first entry.
    ''' </summary>
    Private Function PubListSelect(sSelected As String) As String
        Try
            ' gDataPath carries a trailing separator, since file paths are built by plain
            ' concatenation onto it; one character is dropped to get the folder path.
            Dim di As New IO.DirectoryInfo(MqttAppModule.gDataPath.Substring(0, MqttAppModule.gDataPath.Length - 1))
            Dim aryFi As IO.FileInfo() = di.GetFiles("*.pub")


            Dim ssList As New SortedSet(Of String)
            Dim i As Integer
            Dim fi As System.IO.FileInfo
            ' The SortedSet orders "" before any file name, so index 0 is the blank choice and
            ' also the fallback when sSelected matches no file.
            ssList.Add("") 'have empty selection spot
            For Each fi In aryFi
                ' The case-insensitive Replace removes every ".pub" in the name, not only the one
                ' at the end.
                ssList.Add(Replace(fi.Name, ".pub", "", , , CompareMethod.Text)) 'w/o extension
            Next
            di = Nothing
            aryFi = Nothing
            Dim sList(ssList.Count) As String
            i = 0
            Dim sRef As String
            Dim iSelected As Integer = 0
            For Each sRef In ssList
                sList(i) = sRef
                ' The selected index is the position of the exact name match in sorted order.
                If sRef = sSelected Then iSelected = i
                i += 1
            Next
            Return JuiDropdown(MyPageId + "PublistSelected", sList, iSelected, "Select file that contains the list of messages to be published")

        Catch ex As Exception
            hsCommon.hsWritelogEx(MqttAppModule.PLUGIN_NAME, "PubListSelect, Selected=" + sSelected, ex)
            Return ""
        End Try

    End Function 'PubListSelect

    ''' <summary>
    ''' Reads the selected .pub file, returns its messages as a table of text boxes plus one blank
    ''' box, and loads the four substitution values into arrPublistSubstitution,
    ''' gPublistSubstitution and their page boxes.
    ''' </summary>
    Private Function BuildPubListRows() As String
        Dim sFilePath As String = MqttAppModule.gDataPath & MqttAppModule.gPublistSelect & ".pub"
        Try
            Dim sB As String
            Dim iLine As Integer = 0
            Dim fs As String
            Dim i As Integer
            Dim dSub As New Dictionary(Of String, String)
            Dim fsg As New StringBuilder
            fsg.Append("<p><table width='700' align='center' frame='void'><tr>")
            ' A missing list file is created empty, and the returned table then has no rows at
            ' all, not even the blank entry row; the substitution arrays are left unchanged in
            ' this case.
            If Not File.Exists(sFilePath) Then
                File.CreateText(sFilePath).Close()
                sB = ""
            Else
                ' Substitutions are cleared before reading, so values from a previously loaded
                ' list do not carry over.
                For i = 0 To 3
                    arrPublistSubstitution(i) = ""
                Next
                Using sr As StreamReader = New StreamReader(sFilePath, System.Text.Encoding.UTF8)
                    sB = sr.ReadLine
                    ' Reading stops at the end of file or at the first empty line; lines after an
                    ' empty line are neither shown nor stored, which also makes the inner
                    ' non-empty check always true.
                    Do Until String.IsNullOrEmpty(sB)
                        If sB <> "" Then
                            ' InStr is 1-based, so a result of 4 means ":=" starts at index 3; for
                            ' "$$2:=abc" the digit at index 2 is "2" and Substring(5) gives "abc".
                            ' Only that position and digit are checked, not the first two
                            ' characters; any other line, including one with a digit outside 1 to
                            ' 4, becomes a message row.
                            i = InStr(sB, ":=")
                            If i = 4 Then
                                fs = sB.Substring(2, 1)
                                If fs >= "1" AndAlso fs <= "4" Then
                                    ' Dictionary.Add throws when two lines use the same digit; the
                                    ' Catch below then returns the error text as the section's
                                    ' content.
                                    dSub.Add(fs, sB.Substring(i + 1))
                                Else
                                    fsg.Append(PublistRow(iLine, sB))
                                    iLine += 1
                                End If
                            Else
                                fsg.Append(PublistRow(iLine, sB))
                                iLine += 1
                            End If
                        End If
                        sB = sr.ReadLine
                    Loop
                End Using
                ' A blank last row takes a new message.
                fsg.Append(PublistRow(iLine, ""))

                ' The string key converts implicitly to an integer, so key "3" fills slot index 2
                ' and box PublistSub3.
                For Each kv As KeyValuePair(Of String, String) In dSub
                    i = kv.Key
                    arrPublistSubstitution(i - 1) = kv.Value
                    AjaxUpdate("PublistSub" & kv.Key, PublistSubstitutionEntry(i, kv.Value))
                Next
                ' This second pass covers all four slots, so a slot with no line in the file is
                ' set to "" in both arrays and on the page; for slots found in the file it repeats
                ' the update made by the loop above.
                iLine = 1
                Do Until iLine > 4
                    fs = iLine.ToString
                    Dim s2 As String = ""
                    If Not dSub.TryGetValue(fs, s2) Then s2 = ""
                    arrPublistSubstitution(iLine - 1) = s2
                    gPublistSubstitution(iLine - 1) = s2
                    AjaxUpdate("PublistSub" & fs, PublistSubstitutionEntry(iLine, s2))
                    iLine += 1
                Loop


            End If
            fsg.Append("</tr></table>")
            Dim s As String = fsg.ToString
            fsg = Nothing
            Return s
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "BuildPublishRows " + sFilePath, ex)
            Return ex.Message + " while using " + sFilePath
        End Try
    End Function 'BuildPubListRows

    ''' <summary>
    ''' Returns one table row holding a text box with id MyPageId + "Q" + row index, and records the
    ''' row text in arrPubList.
    ''' </summary>
    Private Function PublistRow(iRow As Integer, sIn As String) As String
        Dim fsg As New StringBuilder
        fsg.Append("<tr>")
        fsg.Append(hsCommon.FormatCell(MqttAppModule.JuiTextBox(MyPageId + "Q" + iRow.ToString, sIn, "92", "Each row contains one message in format Topic=Payload and can contain $$1:, $$2:, $$3: or $$4: substitution variables"), "Class=""tableroweven"" ", "1", "Left"))
        fsg.Append("</tr>")
        PublistRow = fsg.ToString
        fsg = Nothing

        ' ReDim Preserve sets the upper bound to iRow on each call; since rows are built in order
        ' from 0, the final call (the blank row) leaves one entry per row and drops leftovers from
        ' a longer earlier list. With three messages the bound ends at 3 and arrPubList(3) is "".
        ReDim Preserve arrPubList(iRow)
        arrPubList(iRow) = sIn
    End Function 'PublistRow


    ''' <summary>
    ''' Appends the chart section: category, device and topic filters, the chart selection table,
    ''' the show button and an empty chart div.
    ''' </summary>
    Private Sub AddChart(fsg As StringBuilder)
        With fsg
            .Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            .Append("<td>")
            .Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            .Append("<td>")
            CategoryFilters(fsg, 2)
            DeviceAndTopicFilters(fsg, 2)

            .Append("</tr><tr>")
            .Append("<td>")
            .Append("<div id='")
            .Append("ChartSelectDiv")
            .Append("'>")
            .Append(ChartSelectTable)
            .Append("</div>")
            .Append("</td></tr><tr><td>")
            'Show Chart 
            .Append("<p><table  align='center' frame='void'><tr>")
            .Append("</tr><tr>")
            .Append("<td colspan='2'>&nbsp;</td>")
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell(MqttAppModule.JuiButton(MyPageId + "ShowChart", "Show Selected Chart", "Press to show Chart of topics or devices selected"), "Class=""tableheader"" ", "2", "Center"))
            .Append("</tr></table>")          'end of Show Chart table
            .Append("</td></tr><tr><td>")
            .Append("<td colspan='2'>&nbsp;</td>")
            .Append("</tr><tr>")
            .Append("<p><table  align='center' frame='void'><tr>")
            ' ChartWindowDiv is emitted empty; its contents are not built here.
            .Append("<div id='")
            .Append("ChartWindowDiv")
            .Append("'>")
            .Append("</div>")
            .Append("</td>")
            .Append("</tr></table>")
        End With
    End Sub 'AddChart

    ''' <summary>
    ''' Builds the chart settings table that AddChart places in ChartSelectDiv; each axis picker
    ''' comes from TopicSelect, fed with gChartTopic1 or gChartTopic2.
    ''' </summary>
    Private Function ChartSelectTable() As String
        Dim fsg As New StringBuilder
        With fsg
            .Append("<p><table width='700' align='center' frame='void'><tr>")
            .Append("</tr><tr>")
            .Append("<td colspan='2'>&nbsp;</td>")
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Chart Selections", "Class=""tableheader"" ", "2", "Center"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Load Defined Chart", "Class=""tablerowodd"" ", "1", "Left"))

            .Append(hsCommon.FormatCell(ChartSelect("ChartSelected", MqttAppModule.gChartSelect), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Chart Definition Save/Delete", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(ChartSaveEntry, "Class=""tablerowodd"" ", "2", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Chart File Type", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(ChartTypeEntry, "Class=""tablerowodd"" ", "2", "Left"))

            .Append("</tr><tr>")
            .Append("<td colspan='2'>&nbsp;</td>")
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Left Axis Topic/Item<br>(Select Topic or Device)<br>Topic is upper selector<br>Device is lower selector", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(TopicSelect("ChartTopic1", MqttAppModule.gChartTopic1), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Right Axis Topic/Item<br>(Select Topic or Device)<br>Topic is upper selector<br>Device is lower selector", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(TopicSelect("ChartTopic2", MqttAppModule.gChartTopic2), "Class=""tablerowodd"" ", "1", "Left"))

            .Append("</tr><tr>")
            .Append("<td colspan='2'>&nbsp;</td>")
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Left Axis Min & Max", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(ChartLeftMinMaxEntry(), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Right Axis Min & Max", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(ChartRightMinMaxEntry(), "Class=""tablerowodd"" ", "1", "Left"))

            .Append("</tr></table>") 'Setup done
            ChartSelectTable = .ToString
        End With
    End Function 'ChartSelectTable - Select Chart to display

    ''' <summary>
    ''' Renders one topic dropdown and one device dropdown per entry in arrSelected, plus one extra
    ''' blank slot; the loop runs Length + 1 times, so {"a/b", "57"} gives slot 0 for topic "a/b",
    ''' slot 1 for device 57 and slot 2 empty.
    ''' </summary>
    Private Function TopicSelect(sName As String, arrSelected() As String) As String
        Dim fsg As New System.Text.StringBuilder
        Dim i As Integer
        For i = 0 To arrSelected.Length()
            Dim sTopic As String
            If i = arrSelected.Length Then
                sTopic = ""
            Else
                sTopic = arrSelected(i)
            End If
            Dim shs As String
            Dim sDevice As String
            ' A numeric entry is taken as a device ref and leaves the topic dropdown blank; any
            ' other text is a topic and leaves the device dropdown blank.
            If IsNumeric(sTopic) Then
                shs = ""
                sDevice = sTopic
            Else
                shs = sTopic
                sDevice = ""
            End If

            Dim iSelected As Integer = 0, iLines As Integer = 0
            ' Index 0 is the blank choice; iSelected stays 0 when the slot's topic is empty or was
            ' filtered out of the list.
            Dim arrSel(0) As String
            arrSel(0) = ""
            If Not MqttAppModule.ChartList Is Nothing Then
                For Each s As String In MqttAppModule.ChartList
                    Dim sName2 As String
                    Dim sParms(), sTemp() As String
                    ' Splits an entry at its first ":" into a "/"-separated name and ":"-separated
                    ' extra fields; "home/kitchen/temp:x:y" gives sParms {home, kitchen, temp} and
                    ' sTemp {x, y}, each padded with Nothing to six items.
                    Dim iPos As Integer = InStr(s, ":")
                    If iPos > 0 Then
                        sName2 = s.Substring(0, iPos - 1)
                        Dim sRest As String = s.Substring(iPos)
                        sTemp = sRest.Split(":")
                        ' Padding keeps index j valid up to 5; fields beyond six are cut off and
                        ' never filtered, and a non-empty filter compared with a missing field
                        ' excludes the entry.
                        ReDim Preserve sTemp(5)
                    Else
                        sName2 = s
                        ReDim sTemp(5)
                    End If
                    sParms = sName2.Split("/")
                    ReDim Preserve sParms(5)
                    Dim bExclude As Boolean = False
                    'Check accept/block parm
                    If MqttAppModule.MQTTReceiveDictionary.ContainsKey(s) Then
                        ' With gShowOnlyAccepted, known topics that are not accepted are hidden;
                        ' otherwise every known topic is hidden unless gShowMQTTSourced is set.
                        If MqttAppModule.gShowOnlyAccepted Then
                            If Not MqttAppModule.MQTTReceiveDictionary(s).Accept Then bExclude = True
                        Else
                            If Not MqttAppModule.gShowMQTTSourced Then bExclude = True 'filtering out MQTT sourced topics
                        End If
                        'If the topic does not [now] exist in MQTTReceiveDictionary then perhaps the gShowOnlyAccepted selection was changed 
                        'after the topic was last seen. Therefore the last use is less interesting [don't filter it out]
                    End If
                    If bExclude Then Continue For

                    ' gFilter(0 to 5) must match the name segments and gFilter(6 to 11) the extra
                    ' fields; an empty filter passes, and one failing field excludes the entry.
                    For j As Integer = 0 To 5
                        If (MqttAppModule.gFilter(j) = "" OrElse MqttAppModule.gFilter(j) = sParms(j)) AndAlso (MqttAppModule.gFilter(j + 6) = "" OrElse MqttAppModule.gFilter(j + 6) = sTemp(j)) Then
                            'item has no or passed filter
                        Else
                            bExclude = True
                            Exit For
                        End If
                    Next j
                    If bExclude Then Continue For 'bypass this entry
                    iLines += 1
                    ReDim Preserve arrSel(iLines)
                    arrSel(iLines) = s
                    ' Only a topic slot can match here, since shs is "" for device and blank
                    ' slots.
                    If shs = s Then iSelected = iLines

                Next
            End If
            ' Every slot rebuilds the same list because the filters do not change during the call,
            ' so the field ends up holding the list of the last, blank slot.
            arrChartTopicOptions = arrSel
            ' Ids combine name and slot index, such as "ChartTopic1" + "0", with the device picker
            ' named like "ChartTopic1B0" so the two never collide.
            fsg.Append(JuiDropdown(MyPageId + sName + i.ToString, arrSel, iSelected, "Select available Topic"))
            fsg.Append(DeviceSelect(sName & "B" & i.ToString, sTopic))
            ' A rule separates slots; none follows the final blank slot.
            If i <> arrSelected.Length Then
                fsg.Append("<hr>")
            End If
        Next

        TopicSelect = fsg.ToString
        fsg = Nothing

    End Function

    ''' <summary>
    ''' Returns a dropdown of ChartRefList devices that still exist and pass gDeviceFilter, labelled
    ''' "Name (ref)" and sorted by that label, with a blank first entry.
    ''' </summary>
    Private Function DeviceSelect(sName As String, sSelected As String) As String
        Dim colSorted = New SortedDictionary(Of String, Integer)
        Dim sItem As String
        Dim iHref As Integer
        Dim iSelected As Integer = -1
        ' A non-numeric value such as a topic or "" leaves -1, so the dropdown falls back to the
        ' blank entry unless a listed ref equals -1.
        If IsNumeric(sSelected) Then iSelected = CInt(sSelected)
        Dim iCnt As Integer = 0
        If Not ChartRefList Is Nothing Then
            For Each iHref In ChartRefList
                If hs.DoesRefExist(iHref) Then
                    sItem = iHref.ToString

                    ' The four properties line up with gDeviceFilter(0) to (3): location,
                    ' location2, device subtype description and interface.
                    Dim sParms(3) As String
                    sParms(0) = hs.GetPropertyByRef(iHref, EProperty.Location) 'Location
                    sParms(1) = hs.GetPropertyByRef(iHref, EProperty.Location2) 'Location2
                    sParms(2) = hs.GetPropertyByRef(iHref, EProperty.DeviceType).SubTypeDescription  'device type description
                    sParms(3) = hs.GetPropertyByRef(iHref, EProperty.Interface)  'device interface

                    Dim bExclude As Boolean = False
                    iCnt = 0
                    ' Checks filters 0 to 3 in turn; an empty filter passes, and the first
                    ' mismatch excludes the device.
                    Do
                        If MqttAppModule.gDeviceFilter(iCnt) <> "" AndAlso MqttAppModule.gDeviceFilter(iCnt) <> sParms(iCnt) Then
                            bExclude = True
                            Exit Do
                        End If
                        iCnt += 1
                        If iCnt > 3 Then Exit Do
                    Loop

                    If Not bExclude Then
                        ' Putting the ref in the label keeps devices with the same name distinct,
                        ' for example "Lamp (57)" and "Lamp (58)"; a ref listed twice in
                        ' ChartRefList gives a duplicate key, and Add throws, with nothing here to
                        ' catch it.
                        sItem = hs.GetPropertyByRef(iHref, EProperty.Name) & " (" & sItem & ")"
                        colSorted.Add(sItem, iHref)
                    End If
                End If
            Next
        End If
        ' Sized Count + 1 so index 0 holds the blank entry and device labels occupy 1 to Count.
        Dim arrList(colSorted.Count) As String
        Dim iSelectedName As Integer = 0
        iCnt = 0
        arrList(0) = "" 'Make first entry empty
        For Each kvp As KeyValuePair(Of String, Integer) In colSorted
            iCnt += 1
            arrList(iCnt) = kvp.Key
            If iSelected = CInt(kvp.Value) Then iSelectedName = iCnt
        Next
        ' The stored options are in the same order as the dropdown's entries, blank first.
        arrChartDeviceOptions = arrList
        DeviceSelect = JuiDropdown(MyPageId + sName, arrList, iSelectedName, "Select Device to be viewed")
    End Function

End Class 'end of Partial class MQTTasp
