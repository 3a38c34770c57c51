' Produces the HTML for the association table page of this partial class and rebuilds the data
' behind it. The checkbox helpers render option controls bound to global flags.
' AssociationTableHeader emits the header rows, whose column set and sort-button lettering follow
' gRandOcheckboxes, gHandDcheckboxes and sSort. AssociationRows pages through the prebuilt row
' strings in arrAssociationTable, wrapping them with whatever sAssociationTableHeader already
' holds. BuildAssociationTable gathers referenced devices from MQTTSendDictionary and then hands
' off to the forward or reverse builder chosen by sDirection.
Option Strict Off
Option Explicit On

Imports System.IO.Ports
Imports System.Collections.Concurrent
Imports System.Text
Imports System.Net.Mail
Imports MQTT
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Friend Class MQTTASP

#Region "Declarations"

#End Region

#Region "Page"

    ''' <summary>
    ''' Both checkboxes are labelled "Exclude", so each is shown checked when its global flag is
    ''' False. In AssociationTableHeader a True flag adds those columns. The pair is returned inside
    ''' one left-aligned cell styled tablerowodd.
    ''' </summary>
    Private Function RandOCheckboxEntry() As String
        Dim stb As New StringBuilder
        stb.Append(JuiCheckbox(MyPageId & "RandOcheckboxes", "Exclude O & R Columns", Not gRandOcheckboxes, "Exclude 'O'bsolete and 'R'eject columns in Association table display for selection of obsolete non-Displayed rows.  When obsolete row is checked it will be removed.", ""))
        stb.Append(JuiCheckbox(MyPageId & "HandDcheckboxes", "Exclude H, D and I Columns", Not gHandDcheckboxes, "Exclude 'H'istory, 'D'evice and 'I'nfluxDB columns in Association table display for selection of History filters for subscribed and published topics", ""))
        RandOCheckboxEntry = hsCommon.FormatCell(stb.ToString, "Class=""tablerowodd"" ", "1", "Left")
    End Function

    ''' <summary>
    ''' The tab index is appended to the control id so each tab gets its own id, but every tab reads
    ''' and shows the same gShowMQTTSourced flag.
    ''' </summary>
    Private Function ShowPluginSourcedEntry(iTab As Integer) As String
        Return JuiCheckbox(MyPageId & "ShowMQTTSourced" & iTab.ToString, "Include Received MQTT Topics", gShowMQTTSourced, "Check to include received MQTT Topics in Association Table to select for HS device creation", "")
    End Function

    Private Function ShowNonPluginSourcedEntry(iTab As Integer) As String
        Return JuiCheckbox(MyPageId & "ShowHomeseerSourced" & iTab.ToString, "Include Non-Plugin HS Devices", gShowHomeseerSourced, "Check to include HS Devices in Association Table to select for publication", "")
    End Function

    Private Function ShowAcceptedEntry(iTab As Integer) As String
        Return JuiCheckbox(MyPageId & "ShowOnlyAccepted" & iTab.ToString, "Show All Associated Only", gShowOnlyAccepted, "Checked hides all devices that have not yet been 'A'ssociated from page", "")
    End Function

    ''' <summary>
    ''' Clamps the shared iDisplayRow in place so one page of at most iRowPerPage rows stays inside
    ''' the table, then appends rows iDisplayRow through iLastDisplayRow inclusive after the header.
    ''' The clamped start persists for later calls. Any exception is logged and an empty string is
    ''' returned.
    ''' </summary>
    Private Function AssociationRows() As String
        Try
            Dim iLastDisplayRow As Integer
            Dim sOutput As String = ""
            If Not arrAssociationTable Is Nothing Then
                ' When the start row is past the end of the table, the page is pulled back to end
                ' at the last row. With a length of 50 and iRowPerPage of 20, iDisplayRow becomes
                ' 49 - 20 + 1 = 30.
                If iDisplayRow > arrAssociationTable.Length - 1 Then
                    iLastDisplayRow = arrAssociationTable.Length - 1
                    iDisplayRow = iLastDisplayRow - iRowPerPage + 1
                    If iDisplayRow < 0 Then
                        iDisplayRow = 0
                    End If
                Else
                    If iDisplayRow < 0 Then
                        iDisplayRow = 0
                    End If
                    ' Here the start row is inside the table, but the page may run past the end.
                    ' With a length of 50, iRowPerPage of 20 and iDisplayRow of 40, the last row
                    ' is clamped to 49 and the start moves back to 30. Starts below zero are
                    ' raised to 0.
                    iLastDisplayRow = iDisplayRow + iRowPerPage - 1
                    If iLastDisplayRow > arrAssociationTable.Length - 1 Then
                        iLastDisplayRow = arrAssociationTable.Length - 1
                        iDisplayRow = iLastDisplayRow - iRowPerPage + 1
                        If iDisplayRow < 0 Then
                            iDisplayRow = 0
                        End If
                    End If
                End If
                Dim stb As New StringBuilder
                stb.Append("<p><table  align='center' frame='void'><tr>")
                stb.Append(sAssociationTableHeader)
                ' With an empty but non-Nothing array, iLastDisplayRow is -1 and iDisplayRow ends
                ' at 0, so the loop runs from 0 to -1 and appends no rows.
                For J As Integer = iDisplayRow To iLastDisplayRow
                    stb.Append(arrAssociationTable(J))
                Next
                stb.Append("</table>")
                sOutput = stb.ToString
                stb = Nothing
            Else
                ' With no table yet, paging is reset and only the header is emitted inside an
                ' otherwise empty table.
                iDisplayRow = 0
                Dim stb As New StringBuilder
                stb.Append("<p><table  align='center' frame='void'><tr>")
                stb.Append(sAssociationTableHeader)
                stb.Append("</table>")
                sOutput = stb.ToString
                stb = Nothing
            End If
            Return sOutput
        Catch ex As Exception
            Call hsCommon.hsWritelogEx("branelorMQTT Debug", "AssociationRows", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds a title row spanning NumCols columns, then one cell per column. That is the direction
    ''' cell, five sort buttons and last date for 7, plus 2 for O and R, plus 3 for H, S and L. This
    ''' gives 7, 9, 10 or 12 cells, matching NumCols. Errors are logged and yield an empty string.
    ''' </summary>
    Private Function AssociationTableHeader() As String
        Dim stb As New StringBuilder
        Try
            Dim sSymbol As String
            Dim NumCols As Integer = 7  'Direction, Express, Accept, Ref, Topic, Payload, LastDate
            ' This is an assignment rather than an addition, which is correct only because it runs
            ' before the O and R adjustment. With both flags set, 10 + 2 gives 12.
            If gHandDcheckboxes Then NumCols = 10   'Hist, Chart, InfluxDB
            If gRandOcheckboxes Then NumCols = NumCols + 2  'Obs, Reject
            With stb
                .Append("<tr>")
                .Append(hsCommon.FormatCell("Association Table for Auto Association of MQTT Topic and HS Device", "Class=""tableheader"" ", NumCols.ToString, "Center"))
                .Append("</tr><tr>")
                ' An empty sDirection is the forward case, drawn as "/\". Any other value is drawn
                ' as "\/". This follows the same test BuildAssociationTable uses to pick the
                ' forward or reverse builder.
                If sDirection = "" Then
                    sSymbol = "&#47&#92"
                Else
                    sSymbol = "&#92&#47"
                End If
                'Direction Change button
                .Append(hsCommon.FormatCell(sSymbol, "Class=""tableheader"" ", "1", "Center"))
                If gRandOcheckboxes Then
                    'Obsolete header
                    .Append(hsCommon.FormatCell(ObsoleteHeader(), "Class=""tableheader"" ", "1", "Center"))
                    'Reject button
                    If sSort = "Reject" Then sSymbol = "R" Else sSymbol = "r"
                    ' Each sort button shows an upper-case label when sSort names its column and a
                    ' lower-case one otherwise, so the active sort is visible. sSort is compared
                    ' by exact string, so a differently spelled value highlights no button.
                    .Append(hsCommon.FormatCell(JuiButton(MyPageId & "SortReject", sSymbol, "Sort on Reject", ""), "Class=""tableheader"" ", "1", "Center"))
                End If
                'Express button
                If sSort = "Express" Then sSymbol = "E" Else sSymbol = "e"
                .Append(hsCommon.FormatCell(JuiButton(MyPageId & "SortExpress", sSymbol, "Sort on Express", ""), "Class=""tableheader"" ", "1", "Center"))
                'Accept button
                If sSort = "Accept" Then sSymbol = "A" Else sSymbol = "a"
                .Append(hsCommon.FormatCell(JuiButton(MyPageId & "SortAccept", sSymbol, "Sort on Associate", ""), "Class=""tableheader"" ", "1", "Center"))
                'Ref button
                If sSort = "Ref" Then sSymbol = "Ref".ToUpper Else sSymbol = "Ref".ToLower
                .Append(hsCommon.FormatCell(JuiButton(MyPageId & "SortRef", sSymbol, "Sort on Device Reference", ""), "Class=""tableheader"" ", "1", "Center"))
                'Topic
                If sSort = "Topic" Then sSymbol = "Topic".ToUpper Else sSymbol = "Topic".ToLower
                .Append(hsCommon.FormatCell(JuiButton(MyPageId & "SortTopic", sSymbol, "Sort on Topic", ""), "Class=""tableheader"" ", "1", "Center"))
                'Payload
                If sSort = "Payload" Then sSymbol = "Payload".ToUpper Else sSymbol = "Payload".ToLower
                .Append(hsCommon.FormatCell(JuiButton(MyPageId & "SortPayload", sSymbol, "Sort on Payload", ""), "Class=""tableheader"" ", "1", "Center"))
                If gHandDcheckboxes Then
                    'History
                    If sSort = "History" Then sSymbol = "H" Else sSymbol = "h"
                    .Append(hsCommon.FormatCell(JuiButton(MyPageId & "SortHistory", sSymbol, "Sort on History", ""), "Class=""tableheader"" ", "1", "Center"))
                    'Chart
                    If sSort = "Chart" Then sSymbol = "S" Else sSymbol = "s"
                    .Append(hsCommon.FormatCell(JuiButton(MyPageId & "SortChart", sSymbol, "Sort on Short Term", ""), "Class=""tableheader"" ", "1", "Center"))
                    'InfluxDB
                    If sSort = "InfluxDB" Then sSymbol = "L" Else sSymbol = "l"
                    .Append(hsCommon.FormatCell(JuiButton(MyPageId & "SortInfluxDB", sSymbol, "Sort on Long Term", ""), "Class=""tableheader"" ", "1", "Center"))
                End If
                'Time
                If sSort = "LastDate" Then sSymbol = "LastDate".ToUpper Else sSymbol = "LastDate".ToLower
                .Append(hsCommon.FormatCell(JuiButton(MyPageId & "SortLastDate", sSymbol, "Sort on Last Date", ""), "Class=""tableheader"" ", "1", "Center"))

                .Append("</tr>")

                ' sSymbol is reused to carry the finished markup out of the With block to the
                ' Return.
                sSymbol = stb.ToString
            End With
            stb = Nothing
            Return sSymbol
        Catch ex As Exception
            Call hsCommon.hsWritelogEx("branelorMQTT Debug", "AssociationTableHeader", ex)
            Return ""
        End Try
    End Function

#End Region

#Region "Association Table"

    ''' <summary>
    ''' Resets paging and iAssocTableSize before rebuilding. It refills NonPluginSubscriptionList
    ''' with the distinct Ref of every report in MQTTSendDictionary whose Source is non-empty. It
    ''' then builds the table in the direction selected by sDirection. Outer errors are logged and
    ''' leave the table as the called builder left it.
    ''' </summary>
    Private Sub BuildAssociationTable()
        Try
            iDisplayRow = 0
            iAssocTableSize = 0
            ' The push onto gSendProtected and the Reset of MQTTSendDictionaryLock bracket the
            ' enumeration. They are undone after the inner Try, so they are released even when the
            ' loop throws.
            gSendProtected.Push(-7)
            MQTTSendDictionaryLock.Reset()
            NonPluginSubscriptionList.Clear()
            Try
                For Each SentReport As MqttReport In MQTTSendDictionary.Values
                    If SentReport.Source <> "" Then
                        ' The Contains check keeps each Ref once even when several sent reports
                        ' share it. It is a linear search per report.
                        If Not NonPluginSubscriptionList.Contains(SentReport.Ref) Then NonPluginSubscriptionList.Add(SentReport.Ref)
                    End If
                Next
            Catch ex As Exception
                Call hsCommon.hsWritelogEx("branelorMQTT Debug", "BuildAssociationTable Send1", ex)
            End Try
            ' The pop is guarded by Count so an already emptied stack does not throw here.
            If gSendProtected.Count > 0 Then gSendProtected.Pop()
            MQTTSendDictionaryLock.Set()

            ' The choice depends only on whether sDirection is empty, the same test used for the
            ' direction symbol in the header.
            If sDirection = "" Then
                BuildAssociationTableForward()
            Else
                BuildAssociationTableReverse()
            End If
        Catch ex As Exception
            Call hsCommon.hsWritelogEx("branelorMQTT Debug", "BuildAssociationTable", ex)
        End Try
    End Sub

#End Region

End Class
