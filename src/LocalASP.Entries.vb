' Builds the HTML fragments for the plugin's settings page: tables, text boxes, radio groups,
' dropdowns and buttons, all made by the shared Jui* helpers. Each control id is MyPageId plus a
' short suffix and usually a row or unit index, so the page's postback handling can tell the
' controls apart. The table builders read the shared Espresense device and room lists and the
' global setting arrays, and they alternate the odd/even row classes as they go. The Friend
' Broadlink* subs send freshly rendered fragments to named divs through AjaxUpdate, so they depend
' on the page already containing divs with those ids.
Imports System.IO
Imports System.Web
Imports System.Text
Imports MQTTnet
Imports Newtonsoft.Json
Imports System.Threading
Imports System.Math

Partial Friend Class LocalASP

    ''' <summary>
    ''' Renders one text box per entry of gArrExtraProcess, with ids MyPageId &amp; "k" &amp; index.
    ''' If the array is Nothing it is first set to a single empty entry, so the table always has at
    ''' least one box. That change stays in the global array after the call.
    ''' </summary>
    Private Function ExtraProcesses() As String
        Dim sWhiteBlackBG() As String = {"Class=""tablerowodd"" ", "Class=""tableroweven"" "}
        Dim lRowType As Integer = 0
        Dim fsg As New System.Text.StringBuilder

        fsg.Append("<p><table  align='left' frame='void'><tr>")
        fsg.Append(hsCommon.FormatCell("Addditional Processes to Monitor", "Class=""tableheader"" ", "1", "Left"))
        Dim lTop As Integer 'array dimension
        ' The Nothing case sets up global state as well as lTop, so later readers of
        ' gArrExtraProcess see one empty element instead of Nothing.
        If gArrExtraProcess Is Nothing Then
            lTop = 0
            ReDim gArrExtraProcess(0)
            gArrExtraProcess(0) = ""
        Else
            lTop = gArrExtraProcess.Length - 1
        End If
        For iRowIndex = 0 To lTop
            fsg.Append("</tr><tr>")
            fsg.Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "k" & iRowIndex.ToString, gArrExtraProcess(iRowIndex), "30", "Name of additional (Non-HS/Non-Plugin) processes to monitor.", LOCAL_HTML), sWhiteBlackBG(lRowType), "1", "Left"))
            ' Toggles between 0 and 1 so that consecutive rows take the odd and even row classes
            ' in turn.
            lRowType = (lRowType + 1) Mod 2
        Next
        fsg.Append("</tr></table>")

        Return fsg.ToString
    End Function

    ''' <summary>
    ''' Builds one row per device in EspresenseDeviceList. Each row holds the associate checkbox,
    ''' the HS reference, the encoded name and the gain and storage entry controls. Every control
    ''' suffix is the device's own Index rather than its position in the loop, so a postback maps
    ''' back to the device whatever order the dictionary yields.
    ''' </summary>
    Private Function MakeFingerprintTable()
        Dim fsg As New System.Text.StringBuilder
        Dim sWhiteBlackBG() As String = {"Class=""tablerowodd"" ", "Class=""tableroweven"" "}
        Dim lRowType As Integer = 0
        Dim i As Integer

        fsg.Append("<p><table  align='left' frame='void'><tr>")
        fsg.Append(hsCommon.FormatCell("Associate", "Class=""tableheader"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell("HS Ref", "Class=""tableheader"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell("Espresense Devices", "Class=""tableheader"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell("Tx Gain", "Class=""tableheader"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell("ShortTerm", "Class=""tableheader"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell("LongTerm", "Class=""tableheader"" ", "1", "Left"))

        i = 0
        For Each ESD As Espresense.EspresenseDevice In Espresense.EspresenseDeviceList.Values
            ' The Index from the device object keys all the controls in this row, and the loop
            ' counter set just above is overwritten here before it is used.
            i = ESD.Index
            fsg.Append("<tr>")
            ' A Ref of -1 marks a device with no HS reference, so the association checkbox is
            ' ticked only when Ref is some other value.
            fsg.Append(hsCommon.FormatCell(EspresenseAssociateEntry(i, (ESD.Ref <> -1)), sWhiteBlackBG(lRowType), "1", "Left"))
            ' Wraps the reference in a div whose id holds the device index, so the cell can be
            ' found by id on its own.
            fsg.Append(hsCommon.FormatCell("<div id='EspresenseRefDiv" & i.ToString & "'>" & ESD.Ref.ToString & "</div>", sWhiteBlackBG(lRowType), "1", "Left"))
            ' The name comes from the device list and is HTML-encoded before it goes into the
            ' markup.
            fsg.Append(hsCommon.FormatCell(System.Net.WebUtility.HtmlEncode(ESD.Name), sWhiteBlackBG(lRowType), "1", "Left"))
            fsg.Append(hsCommon.FormatCell(EspresenseTxGainEntry(i, ESD.TxGain), sWhiteBlackBG(lRowType), "1", "Left"))
            fsg.Append(hsCommon.FormatCell(EspresenseSqliteEntry(i, ESD.Sqlite), sWhiteBlackBG(lRowType), "1", "Left"))
            fsg.Append(hsCommon.FormatCell(EspresenseInfluxDBEntry(i, ESD.InfluxDB), sWhiteBlackBG(lRowType), "1", "Left"))
            lRowType = (lRowType + 1) Mod 2
            fsg.Append("</tr>")
        Next
        fsg.Append("</table>")

        Return fsg.ToString
    End Function
    ''' <summary>
    ''' Builds one row per entry in EspresenseRoomList, with a delete checkbox, the encoded room
    ''' name, a radius box and an exit-dwell box, each keyed by the room's Index. The radius header
    ''' shows meters unless gGlobalTempScaleF is set, in which case it shows feet.
    ''' </summary>
    Private Function MakeRoomTable()
        Dim fsg As New System.Text.StringBuilder
        Dim sWhiteBlackBG() As String = {"Class=""tablerowodd"" ", "Class=""tableroweven"" "}
        Dim lRowType As Integer = 0
        Dim sUnits As String
        ' The Fahrenheit setting doubles as the length-unit switch: when it is False the page is
        ' metric.
        Dim bMetric As Boolean = Not gGlobalTempScaleF
        If bMetric Then sUnits = "(meters)" Else sUnits = "(feet)"

        fsg.Append("<p><table  align='left' frame='void'><tr>")
        fsg.Append(hsCommon.FormatCell("Delete", "Class=""tableheader"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell("Espresense Room", "Class=""tableheader"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell("Radius " & sUnits, "Class=""tableheader"" ", "1", "Left"))
        fsg.Append(hsCommon.FormatCell("Exit Dwell (seconds)", "Class=""tableheader"" ", "1", "Left"))

        For Each ESR As Espresense.EspresenseRoom In Espresense.EspresenseRoomList.Values
            fsg.Append("<tr>")
            ' EspresenseDeleteEntry gives rooms with Index 0 or 1 a blank cell instead of a
            ' checkbox.
            fsg.Append(hsCommon.FormatCell(EspresenseDeleteEntry(ESR.Index), sWhiteBlackBG(lRowType), "1", "Left"))
            fsg.Append(hsCommon.FormatCell(System.Net.WebUtility.HtmlEncode(ESR.Name), sWhiteBlackBG(lRowType), "1", "Left"))
            fsg.Append(hsCommon.FormatCell(EspresenseRadiusEntry(ESR.Index, ESR.Radius), sWhiteBlackBG(lRowType), "1", "Left"))
            fsg.Append(hsCommon.FormatCell(EspresenseExitDwellEntry(ESR.Index, ESR.ExitDwellSeconds), sWhiteBlackBG(lRowType), "1", "Left"))

            lRowType = (lRowType + 1) Mod 2
            fsg.Append("</tr>")
        Next
        fsg.Append("</table>")

        Return fsg.ToString
    End Function

    ''' <summary>
    ''' Builds a matrix with one row per device and one column per room. Each cell reads
    ''' EspresenseMatrix(room index, device index), and a distance of zero shows as a blank cell.
    ''' Otherwise the cell shows the distance rounded to one decimal with a unit, and under it the
    ''' age of that reading. Colour and weight mark associated devices and their assigned room.
    ''' </summary>
    Private Function BuildEspresenseInfoTable()
        Dim fsg As New System.Text.StringBuilder
        Dim lRowType As Integer = 0
        Dim sColorText As String
        Dim sUnits As String
        Dim sWhiteBlackBG() As String = {"Class=""tablerowodd"" ", "Class=""tableroweven"" "}

        fsg.Append("<p><table  align='left' frame='void'><tr>")
        ' The title cell spans the room count plus one, covering the device-name column and every
        ' room column.
        fsg.Append(hsCommon.FormatCell("Distances Between Room and Each Bluetooth Device and Seconds Since Update", "Class=""tableheader"" ", (Espresense.EspresenseRoomList.Count + 1).ToString, "Left"))

        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("Bluetooth Device", "Class=""tableheader"" ", "1", "Left"))
        For Each RoomItem As Espresense.EspresenseRoom In Espresense.EspresenseRoomList.Values
            fsg.Append(hsCommon.FormatCell(System.Net.WebUtility.HtmlEncode(RoomItem.Name), "Class=""tableheader"" ", "1", "Left"))
        Next
        fsg.Append("</tr>")

        ' The " m" or " f" suffix follows the same Fahrenheit switch that MakeRoomTable uses for
        ' its header.
        If gGlobalTempScaleF = False Then
            sUnits = " m"
        Else
            sUnits = " f"
        End If
        For Each deviceItem As Espresense.EspresenseDevice In Espresense.EspresenseDeviceList.Values
            fsg.Append("<tr>")
            ' Devices with Ref -1 have their name in gray. Devices with a reference have their
            ' name bold and black.
            If deviceItem.Ref = -1 Then
                sColorText = "<p style=""color:gray"">" & System.Net.WebUtility.HtmlEncode(deviceItem.Name) & "</p>"
            Else
                sColorText = "<b><p style=""color:black"">" & System.Net.WebUtility.HtmlEncode(deviceItem.Name) & "</p></b>"
            End If
            fsg.Append(hsCommon.FormatCell(sColorText, sWhiteBlackBG(lRowType), "1", "Left"))
            For Each RoomItem As Espresense.EspresenseRoom In Espresense.EspresenseRoomList.Values
                Dim nDistance As Double = Espresense.EspresenseMatrix(RoomItem.Index, deviceItem.Index).Distance
                ' A zero distance is treated as "no reading for this room", so the cell gets only
                ' a non-breaking space and no age.
                If nDistance = 0 Then
                    fsg.Append(hsCommon.FormatCell("&nbsp;", sWhiteBlackBG(lRowType), "1", "Left"))
                Else

                    ' DateDiff gives whole seconds between the cell's LastDate and now. The blocks
                    ' below scale that count, all under the one variable sAge.
                    Dim sAge As Integer = DateDiff(DateInterval.Second, Espresense.EspresenseMatrix(RoomItem.Index, deviceItem.Index).LastDate, DateAndTime.Now)
                    Dim sAgeUnit As String

                    ' The first band shows the count under 1000 as seconds. Counts under 60000 are
                    ' divided by 60 and shown as minutes, for example 5000 gives CInt(83.33) = 83
                    ' m. Counts under 3600000 are divided by 3600, for example 200000 gives
                    ' CInt(55.56) = 56 h. Larger counts are divided by 86400 and shown as days.
                    If sAge < 1000 Then
                        sAgeUnit = " s"
                    ElseIf sAge < 60000 Then
                        sAge = CInt(sAge / 60)
                        sAgeUnit = " m"
                    ElseIf sAge < 3600000 Then
                        sAge = CInt(sAge / 3600)
                        sAgeUnit = " h"
                    Else
                        sAge = CInt(sAge / 86400)
                        sAgeUnit = " d"
                    End If

                    Dim sAddText As String = Math.Round(nDistance, 1).ToString & sUnits & "<br>" & sAge.ToString & sAgeUnit
                    ' For a device with no reference, rooms with Index above 1 show the reading in
                    ' blue, and rooms 0 and 1 show only a blank.
                    If deviceItem.Ref = -1 Then
                        If RoomItem.Index > 1 Then
                            sColorText = "<p style=""color:blue"">" & sAddText & "</p>"
                        Else
                            sColorText = "&nbsp;"
                        End If
                    Else
                        ' For a device with a reference, the room that EspresenseAssignedRoom
                        ' holds for it is shown bold and black, and every other room is shown
                        ' blue.
                        If Espresense.EspresenseAssignedRoom(deviceItem.Index) = RoomItem.Index Then
                            sColorText = "<b><p style=""color:black"">" & sAddText & "</p></b>"
                        Else
                            sColorText = "<p style=""color:blue"">" & sAddText & "</p>"
                        End If
                    End If
                    fsg.Append(hsCommon.FormatCell(sColorText, sWhiteBlackBG(lRowType), "1", "Left"))
                End If
            Next RoomItem
            fsg.Append("</tr>")
            ' The row class alternates per device, not per cell, so all the cells in one device
            ' row share a background.
            lRowType = (lRowType + 1) Mod 2
        Next deviceItem
        fsg.Append("</table>")
        Dim sRet As String = fsg.ToString
        fsg = Nothing
        Return sRet
    End Function
    Private Function BroadlinkHSModelJui() As String
        Dim HS_MODEL() As String = {"Feature with VSP for Codes", "Feature for every Code"}
        ' The radio selection is the index held in gBroadlinkHSModel: 0 for the VSP form, 1 for
        ' one feature per code.
        Return JuiRadio(MyPageId & "BroadlinkHSModel", HS_MODEL, gBroadlinkHSModel, "Select how IR/RF codes will be represented in HS Device.  VSP is more consise.  Feature per code for voice control.", LOCAL_HTML)
    End Function

    ''' <summary>
    ''' Radio index 0 assigns codes when they are learned or imported, and index 1 leaves assignment
    ''' to the manual buttons. The current choice comes from gBroadlinkAutoAssignment.
    ''' </summary>
    Private Function BroadlinkAutoAssignmentJui() As String
        Dim ASSIGN() As String = {"Assign code to HS Device when learned or imported", "Only assign code to HS Device manually"}
        Return JuiRadio(MyPageId & "BroadlinkAutoAssignment", ASSIGN, gBroadlinkAutoAssignment, "Assignment of an Appliance to a HS Device can be done at time of learning or can be done manually later.", LOCAL_HTML)
    End Function

    Private Function BroadlinkManualAssignmentJui() As String
        Dim fsg As New System.Text.StringBuilder
        fsg.Append(JuiButton(MyPageId & "BroadlinkManualIRAssignment", "Assign IR Appliance to HS", "Assigning an IR Appliance will create a HS Feature or add a VSP entry depending upon the HS Feature model selected.  All learned codes for that Appliance will be available for HS control.", ""))
        fsg.Append(JuiButton(MyPageId & "BroadlinkManualRFAssignment", "Assign RF Appliance to HS", "Assigning an RF Appliance will create a HS Feature or add a VSP entry depending upon the HS Feature model selected.  All learned codes for that Appliance will be available for HS control.", ""))
        fsg.Append(JuiButton(MyPageId & "BroadlinkManualRemove", "Remove Appliance from HS", "Remove Assigned Appliance Codes from HS Device / Feature.", ""))

        Dim sRet As String = fsg.ToString
        fsg = Nothing
        Return sRet
    End Function

    ''' <summary>
    ''' Returns the frequency-learning button when iFreqOrCode is 0 and the code-learning button for
    ''' any other value. Each button has its own control id, so the postback can tell which learning
    ''' stage was asked for.
    ''' </summary>
    Private Function BroadlinkRFJui(iFreqOrCode As Integer) As String
        If iFreqOrCode = 0 Then
            Return JuiButton(MyPageId & "Broadlink_Learn_RF_FREQ", "Learn RF Frequency", "Enter the name of the code to be learned in textbox above.  Long Press Hold RF Button until LED goes out.", "")
        Else
            Return JuiButton(MyPageId & "Broadlink_Learn_RF_CODE", "Learn RF Code", "Short Press RF Button with long pause between until LED goes out.", "")
        End If

    End Function
    ''' <summary>
    ''' Swaps the content of the page's RF learn div between the two buttons that BroadlinkRFJui can
    ''' render.
    ''' </summary>
    Friend Sub BroadlinkUpdateRFLearnButton(iFreqOrCode As Integer)
        AjaxUpdate("BroadlinkRFLearnDiv", BroadlinkRFJui(iFreqOrCode))
    End Sub
    ''' <summary>
    ''' Re-rendering the import box with an empty value replaces whatever text the user left in the
    ''' browser.
    ''' </summary>
    Friend Sub BroadlinkClearProntoTextBox()
        AjaxUpdate("BroadlinkImportDiv", BroadlinkImportJui())
    End Sub
    ''' <summary>
    ''' Refreshes the code-name box, the import box and the library dropdown, then sends "true" to
    ''' PAGE_select. The library fragment is rebuilt from the ini file each time, so newly learned
    ''' or deleted codes show up.
    ''' </summary>
    Friend Sub BroadlinkUpdateCodeSelect()
        AjaxUpdate("BroadlinkCodeSelectDiv", BroadlinkCodeNameJui())
        AjaxUpdate("BroadlinkImportDiv", BroadlinkImportJui())
        AjaxUpdate("BroadlinkLibraryDiv", BroadlinkLibraryJui())
        AjaxUpdate("PAGE_select", "true")
    End Sub
    ''' <summary>
    ''' Unit 0 targets the div with no numeric suffix and other units append their number, matching
    ''' the control-id rule in BroadlinkIPJui.
    ''' </summary>
    Friend Sub BroadlinkUpdateIP(iUnit As Integer)
        Dim s As String
        If iUnit = 0 Then s = "" Else s = iUnit.ToString
        AjaxUpdate("BroadlinkIPDiv" & s, BroadlinkIPJui(iUnit))
    End Sub
    Friend Sub BroadlinkUpdateStatus()
        AjaxUpdate("BroadlinkStatusDiv", BroadlinkStatusJui())
    End Sub
    Friend Sub BroadlinkUpdateFeedback(sText As String)
        AjaxUpdate("BroadlinkFeedbackDiv", sText)
    End Sub
    Private Function BroadlinkCodeNameJui() As String
        Return JuiTextBox(MyPageId & "Broadlink_Filename", "", "20", "Name that will be assigned to to next learned IR or RF code.  Set this box before using a Learn button.", LOCAL_HTML)
    End Function
    Private Function BroadlinkImportJui() As String
        Return JuiTextBox(MyPageId & "Broadlink_Import", "", "50", "Copy pronto hex code from a database such as http://irdb.tk/find/ and paste into text box after the name of the code has been entered above.  Alternately, enter a full filename and import a set of pronto codes for the current Appliance.  In this case the file format is assumed to be a line with the code name follwed by the Pronto hex code on the subsequent line.  Blank lines are ignored.", LOCAL_HTML)
    End Function

    ''' <summary>
    ''' Lists the devices as numbered lines, counting from 1. The loop stops at the first slot whose
    ''' endpoint is Nothing, so only the leading filled slots are reported. If the first four bytes
    ''' of a device id are all zero the device counts as not yet detected. Otherwise its type is
    ''' shown in hex along with a type name from the matching oBroadlinkUI entry.
    ''' </summary>
    Private Function BroadlinkStatusJui() As String
        Dim fsg As New System.Text.StringBuilder

        For iIndex = 0 To gArrBroadlinkIP.Length - 1
            If gArrBroadlinkEndPoint(iIndex) Is Nothing Then
                Exit For
            End If
            If iIndex > 0 Then fsg.Append("<br>")
            fsg.Append((iIndex + 1).ToString)
            fsg.Append(") ")
            If gArrBroadlinkDeviceId(iIndex)(0) = 0 AndAlso gArrBroadlinkDeviceId(iIndex)(1) = 0 AndAlso gArrBroadlinkDeviceId(iIndex)(2) = 0 AndAlso gArrBroadlinkDeviceId(iIndex)(3) = 0 Then
                fsg.Append("Broadlink Device has not yet been detected")
            Else
                fsg.Append("Broadlink Device Type (" & Hex(gArrBroadlinkDeviceType(iIndex)) & ") " & oBroadlinkUI(iIndex).BroadlinkDeviceTypeName())
            End If
        Next
        Dim sRet As String = fsg.ToString
        fsg.Clear()
        Return sRet
    End Function
    ''' <summary>
    ''' Unit 0 uses the bare BroadlinkIP id. A unit past the end of gArrBroadlinkIP gets an empty
    ''' box rather than an index error.
    ''' </summary>
    Private Function BroadlinkIPJui(iUnit As Integer) As String
        Dim sUnit As String = iUnit.ToString
        If iUnit = 0 Then sUnit = ""
        Dim sIP As String
        If iUnit >= gArrBroadlinkIP.Length Then
            sIP = ""
        Else
            sIP = gArrBroadlinkIP(iUnit)
        End If
        Return JuiTextBox(MyPageId & "BroadlinkIP" & sUnit, sIP, "20", "IP Address of the Broadlink device.  Needed when scan does not detect it.  There must be an IP before other Broadlink operations can be done.", LOCAL_HTML)
    End Function
    ''' <summary>
    ''' Collects the leading run of non-empty IP strings as radio choices, stopping at the first
    ''' empty one. In VB a Nothing string compares equal to "", so a Nothing slot also ends the run.
    ''' If the first IP is empty, the only choice is the single empty string.
    ''' </summary>
    Private Function BroadlinkActiveUnit() As String
        Dim ACTIVEUNIT() As String = {""}
        For iIndex = 0 To gArrBroadlinkIP.Length - 1
            If gArrBroadlinkIP(iIndex) <> "" Then
                ' ReDim Preserve grows the array to iIndex + 1 elements and keeps the earlier
                ' entries, so radio index n lines up with unit n.
                ReDim Preserve ACTIVEUNIT(iIndex)
                ACTIVEUNIT(iIndex) = gArrBroadlinkIP(iIndex)
            Else
                Exit For
            End If
        Next
        Return JuiRadio(MyPageId & "BroadlinkActiveUnit", ACTIVEUNIT, gBroadlinkActiveUnit, "Select the broadlink device that will be used for learning and assignment support.", LOCAL_HTML)
    End Function
    Private Function BroadlinkSecurityJui() As String
        Dim SECURITY() As String = {"none", "WEP", "WPA1", "WPA2", "WPA1/2"}
        ' The preselected index is fixed at 4, the "WPA1/2" entry, and no stored setting is read.
        Return JuiRadio(MyPageId & "BroadlinkSecurity", SECURITY, 4, "Select the security mode used by network AP.", LOCAL_HTML)
    End Function
    ''' <summary>
    ''' Expects an item as listed by BroadlinkLibraryJui: a two-character section ("IR" or "RF"), a
    ''' separator character, then the code name. Anything shorter than four characters cannot hold a
    ''' one-character name, so it is rejected with feedback. A missing key also produces feedback,
    ''' and in that case nothing is written.
    ''' </summary>
    Private Sub DeleteFromLibrary(sItem As String)
        If sItem.Length < 4 Then
            BroadlinkFeedback("No items selected from library for removal")
            Return
        End If
        Dim sType As String = sItem.Substring(0, 2)
        Dim oSection As Dictionary(Of String, String) = hs.GetIniSection(sType, "BROADLINK.ini")
        Dim sCode As String = sItem.Substring(3)
        If oSection.ContainsKey(sCode) Then
            oSection.Remove(sCode)
            ' The whole section is cleared and the remaining keys are written back one by one, so
            ' the removed key is gone from the file. The clear must come before the rewrite, or it
            ' would wipe out the saved entries too.
            hs.ClearIniSection(sType, "BROADLINK.ini")
            For Each kvp As KeyValuePair(Of String, String) In oSection
                hs.SaveINISetting(sType, kvp.Key, kvp.Value, "BROADLINK.ini")
            Next
        Else
            BroadlinkFeedback("Unable to find " & sCode & " in library for removal")
            Return
        End If
    End Sub
    ''' <summary>
    ''' Merges the keys of the IR and RF ini sections into one sorted set, each prefixed with its
    ''' section name and a space, so DeleteFromLibrary can split them apart again. The dropdown
    ''' array has SortUp.Count + 1 slots. Slot 0 is a blank default at index 0, and the sorted
    ''' items, including the empty string added to the set, follow from slot 1. Any exception is
    ''' logged and gives an empty fragment.
    ''' </summary>
    Private Function BroadlinkLibraryJui() As String
        Dim sRetval As String
        Try
            Dim SortUp As New SortedSet(Of String)
            SortUp.Add("")
            For Each keyName As String In hs.GetIniSection("IR", "BROADLINK.ini").Keys
                SortUp.Add("IR " & keyName)
            Next
            For Each keyName As String In hs.GetIniSection("RF", "BROADLINK.ini").Keys
                SortUp.Add("RF " & keyName)
            Next
            ' In VB the bound given in Dim is the upper index, so this array has Count + 1
            ' elements, leaving room for slot 0 ahead of every set item.
            Dim BROADLINKLIBRARY(SortUp.Count) As String
            Dim iCount As Integer = 1
            BROADLINKLIBRARY(0) = ""
            For Each sItem As String In SortUp
                BROADLINKLIBRARY(iCount) = sItem
                iCount += 1
            Next
            sRetval = JuiDropdown(MyPageId & "BroadlinkLibrary", BROADLINKLIBRARY, 0, "Contains listing of IR and RF learned and imported library", LOCAL_HTML)
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "BroadlinkLibraryJui ", ex)
            sRetval = ""
        End Try


        Return sRetval
    End Function
    ''' <summary>
    ''' sSelectedRepeat holds the repeat value shown for the selected code. Per the help text, 0
    ''' sends the code once and 1 sends it twice.
    ''' </summary>
    Private Function BroadlinkEditRepeatJui() As String
        Return JuiTextBox(MyPageId & "BroadlinkRepeat", sSelectedRepeat, 0, "Numeric change in number to times to repeat the learned/imported code. A value of 0 is zero repeats.  1 is for one repeat which means the code is sent twice.", LOCAL_HTML)
    End Function

    ''' <summary>
    ''' sSelectedPulse holds the pulse adjustment, a signed change to the pulse count at each on/off
    ''' transition, for example -1 removes one pulse and 3 adds three.
    ''' </summary>
    Private Function BroadlinkEditPulseJui() As String
        Return JuiTextBox(MyPageId & "BroadlinkPulse", sSelectedPulse, 0, "Numeric change in pulse count to be applied to the learned/imported code.  Pulse is the change in the number of pulses that represents each On/Off burst.  This can be used to tweak the timing of the IR signal for sensitive equipment.  A value of -1 will reduce the number of pulses at each transition by one.  A value of 3 will increase the number of pulses by 3.", LOCAL_HTML)
    End Function

    ''' <summary>
    ''' Appends a playlist section to the caller's builder and adds nothing when WLEDIPDictionary is
    ''' empty. The section is an outer table holding a four-row inner table: select, create, JSON
    ''' text and send. Each value cell wraps its control in a div with a fixed id so that div can be
    ''' replaced later. fsgTitle is a scratch buffer that is cleared before each of the four uses.
    ''' </summary>
    Private Sub AddPlayList(fsg As System.Text.StringBuilder)
        If WLEDIPDictionary.Count = 0 Then Return

        Dim fsgTitle As New System.Text.StringBuilder
        With fsg
            .Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            .Append("<td>")

            .Append("<Table width='700'>")
            .Append(hsCommon.FormatCell("Playist Selections", "Class=""tableheader"" ", "2", "Center"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Select Existing Playlist", "Class=""tablerowodd"" ", "1", "Left"))
            ' Clearing the scratch builder here and before each later div keeps one cell's markup
            ' from carrying over into the next.
            fsgTitle.Clear()
            fsgTitle.Append("<div id='")
            fsgTitle.Append("PlaylistSelectDiv")
            fsgTitle.Append("'>")
            fsgTitle.Append(PlaylistSelect(""))
            fsgTitle.Append("</div>")
            .Append(hsCommon.FormatCell(fsgTitle.ToString, "Class=""tablerowodd"" ", "1", "Left"))

            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Create New Playlist", "Class=""tableroweven"" ", "1", "Left"))
        End With
        fsgTitle.Clear()
        With fsgTitle
            .Append("<div id='")
            .Append("PlaylistNewDiv")
            .Append("'>")
            .Append(PlaylistNewEntry())
            .Append("</div>")
            fsg.Append(hsCommon.FormatCell(.ToString, "Class=""tableroweven"" ", "1", "Left"))
        End With
        fsg.Append("</tr><tr>")
        fsg.Append(hsCommon.FormatCell("Playlist JSON Text", "Class=""tablerowodd"" ", "1", "Left"))
        fsgTitle.Clear()
        With fsgTitle
            .Append("<div id='")
            .Append("PlaylistWindowDiv")
            .Append("'>")
            .Append(PlaylistRow(""))
            .Append("</div>")
            fsg.Append(hsCommon.FormatCell(.ToString, "Class=""tablerowodd"" ", "1", "Left"))
        End With
        With fsg
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Send Playlist", "Class=""tableroweven"" ", "1", "Left"))
            fsgTitle.Clear()
            fsgTitle.Append("<div id='")
            fsgTitle.Append("PlaylistExecuteDiv")
            fsgTitle.Append("'>")
            fsgTitle.Append(PlaylistExecute())
            fsgTitle.Append("</div>")
            fsg.Append(hsCommon.FormatCell(fsgTitle.ToString, "Class=""tableroweven"" ", "1", "Left"))
            ' The two closing sequences end the inner table and then the outer table, in that
            ' order.
            .Append("</tr></table>")
            .Append("</tr></table>")
        End With
    End Sub

    ''' <summary>
    ''' Builds the target dropdown with slot 0 blank and then each key of WLEDIPDictionary in the
    ''' order the dictionary yields them. The array bound equals Count, so it has exactly one slot
    ''' more than the keys. With two keys, for example, the choices are "", key1, key2 at indices 0
    ''' to 2.
    ''' </summary>
    Private Function PlaylistExecute() As String
        Dim SEND(WLEDIPDictionary.Count) As String
        Dim i As Integer = 0
        SEND(i) = ""
        For Each sKey As String In WLEDIPDictionary.Keys
            i += 1
            SEND(i) = sKey
        Next
        Return JuiDropdown(MyPageId & "Q", SEND, 0, "Select WLED Topic that will show the playlist", LOCAL_HTML)
    End Function
    ''' <summary>
    ''' The relay controls use the suffix letters A, B and C plus the row number, one per field, so
    ''' each row's IP, port and poll values post back separately.
    ''' </summary>
    Private Function RelayIPEntry(iRow As Integer, sIP As String) As String
        Return JuiTextBox(MyPageId & "A" & iRow.ToString, sIP, "15", "Used for TCP access.  Needs to be on same subnet as HS.", LOCAL_HTML)
    End Function
    Private Function RelayPortEntry(iRow As Integer, sPort As String) As String
        Return JuiTextBox(MyPageId & "B" & iRow.ToString, sPort, "5", "Used for TCP access.  Default is 1234.", "")
    End Function
    Private Function RelayPollEntry(iRow As Integer, sPoll As String) As String
        Return JuiTextBox(MyPageId & "C" & iRow.ToString, sPoll, "25", "Used to poll the inputs of relay/input module.  Leave blank if inputs are not going to be used.", LOCAL_HTML)
    End Function
    ''' <summary>
    ''' Builds the IP box and a model dropdown for one row. The model index is taken from sInfo, a
    ''' semicolon-separated string that is lower-cased first. A first field starting with "i" picks
    ''' one of the IAQ models, and a third field starting with "c" picks the commercial one. For
    ''' example, "IAQ;x;Commercial" gives 3, and an empty sInfo keeps 0.
    ''' </summary>
    Private Function VenstarIPEntry(iRow As Integer, sIP As String, sInfo As String) As String
        Dim fsg As New System.Text.StringBuilder
        Dim MODEL() As String = {"colortouch-residential", "colortouch-commercial", "IAQ-residential", "IAQ-commercial"}
        Dim iModel As Integer = 0
        If sInfo IsNot Nothing AndAlso sInfo <> "" Then
            Dim sModel As String = sInfo.ToLower
            Dim sArray() As String = sModel.Split(";")
            Dim m = sArray.Length
            ' ReDim Preserve forces exactly three fields: shorter input gains Nothing entries,
            ' which the loop turns into empty strings, and longer input is cut to three. This lets
            ' the StartsWith checks below run without null or bounds errors.
            ReDim Preserve sArray(2)
            For i = 0 To 2
                If sArray(i) Is Nothing Then sArray(i) = ""
            Next
            If sArray(0).StartsWith("i") Then
                If sArray(2).StartsWith("c") Then
                    iModel = 3
                Else
                    iModel = 2
                End If
            Else
                If sArray(2).StartsWith("c") Then
                    iModel = 1
                End If
            End If
        End If
        fsg.Append(JuiTextBox(MyPageId & "l" & iRow.ToString, sIP, "50", "IP address of the Venstar thermostat.", LOCAL_HTML))
        fsg.Append(JuiDropdown(MyPageId & "m" & iRow.ToString, MODEL, iModel, "Select model of thermostat that is being setup.", ""))
        Return fsg.ToString
    End Function
    ''' <summary>
    ''' The three polling boxes use the fixed ids lP, MP and oP with no row index, so each is one
    ''' global value rather than one per row.
    ''' </summary>
    Private Function VenstarPollEntry(sPoll As String) As String
        Dim fsg As New System.Text.StringBuilder
        fsg.Append(JuiTextBox(MyPageId & "lP", sPoll, "50", "Polling rate in milliseconds for status updates.  Use 0 to disable contact with thermostat.", LOCAL_HTML))
        Return fsg.ToString
    End Function
    Private Function AirTouchIPEntry(iRow As Integer, sIP As String) As String
        Return JuiTextBox(MyPageId & "M" & iRow.ToString, sIP, "50", "IP address of the AirTouch thermostathub.", LOCAL_HTML)
    End Function
    Private Function AirTouchPollEntry(sPoll As String) As String
        Dim fsg As New System.Text.StringBuilder
        fsg.Append(JuiTextBox(MyPageId & "MP", sPoll, "50", "Polling rate in milliseconds for status updates.  Use 0 to disable contact with thermostat.", LOCAL_HTML))
        Return fsg.ToString
    End Function

    Private Function MideaPollEntry(sPoll As String) As String
        Dim fsg As New System.Text.StringBuilder
        fsg.Append(JuiTextBox(MyPageId & "oP", sPoll, "50", "Polling rate in milliseconds for status updates.  Use 0 to disable contact with thermostat.", LOCAL_HTML))
        Return fsg.ToString
    End Function

    Private Function MideaAccountEntry() As String
        Dim fsg As New System.Text.StringBuilder
        fsg.Append(JuiTextBox(MyPageId & "oA", gMideaAccount, "50", "Account Email associated with the appliance(s).", LOCAL_HTML))
        Return fsg.ToString
    End Function

    Private Function MideaPasswordEntry() As String
        Dim fsg As New System.Text.StringBuilder
        ' Uses the password variant of the text-box helper, filled with the stored gMideaPassword.
        fsg.Append(JuiPassword(MyPageId & "oW", gMideaPassword, "50", "Account password associated with the appliance(s).", LOCAL_HTML))
        Return fsg.ToString
    End Function

    Private Function MideaFolderEntry() As String
        Dim fsg As New System.Text.StringBuilder
        fsg.Append(JuiTextBox(MyPageId & "oF", gMideaFolder, "50", "Full path of folder in which Python executable midea-beautiful-air-cli.exe is located.  e.g. C:\Users\me\AppData\Local\Programs\Python\Python310\Scripts\", LOCAL_HTML))
        Return fsg.ToString
    End Function

    Private Function MideaIPEntry() As String
        Dim fsg As New System.Text.StringBuilder
        fsg.Append(JuiTextBox(MyPageId & "oI", gMideaIP, "50", "Specific IP of thermostat for the case where it is not visible with UDP discovery on the HS LAN. Not needed otherwise.", LOCAL_HTML))
        Return fsg.ToString
    End Function

    ''' <summary>
    ''' The second box for the 13-digit key appears only when the IP text contains "//", such as a
    ''' value with a scheme prefix. A plain address gets only the IP box.
    ''' </summary>
    Private Function DaikinIPEntry(iRow As Integer, sIP As String, sKey As String) As String
        Dim fsg As New System.Text.StringBuilder
        fsg.Append(JuiTextBox(MyPageId & "D" & iRow.ToString, sIP, "50", "Used for IP access to Daikin or Intesis unit.  Needs to be on same subnet as HS.", LOCAL_HTML))

        If InStr(sIP, "//") > 0 Then
            fsg.Append("<br>")
            fsg.Append("Daikin 13 digit key")
            fsg.Append("<br>")
            fsg.Append(JuiTextBox(MyPageId & "b" & iRow.ToString, sKey, "50", "13 digit key from sticker on the back of the Daikin Wifi unit.", LOCAL_HTML))
        End If
        Return fsg.ToString
    End Function
    ''' <summary>
    ''' Only a protocol value of exactly 1 renders the WMP checkbox as checked, and every other
    ''' value shows it unchecked.
    ''' </summary>
    Private Function DaikinProtocolEntry(iRow As Integer, iProtocol As Integer) As String
        Dim bProtocol As Boolean = False
        If iProtocol = 1 Then bProtocol = True

        Return JuiCheckbox(MyPageId & "N" & iRow.ToString, "WMP", bProtocol, "Protocol for some units is REST and for others such as Intesis it is WMP.", LOCAL_HTML)


    End Function
    ''' <summary>
    ''' Exit-dwell, radius and delete controls use the suffix letters W, V and i with the room
    ''' Index, which is how MakeRoomTable's rows post back to the right room.
    ''' </summary>
    Private Function EspresenseExitDwellEntry(iRow As Integer, iSeconds As Integer) As String
        Return JuiTextBox(MyPageId & "W" & iRow.ToString, iSeconds.ToString, "5", "Time is seconds to consider a Espresense Device to have left a room before changing status to 'Home'.  If Espresense Device enters another room this exit dwell time is ignored.", LOCAL_HTML)
    End Function
    Private Function EspresenseRadiusEntry(iRow As Integer, nRadius As Double) As String
        Return JuiTextBox(MyPageId & "V" & iRow.ToString, nRadius.ToString, "5", "Enter the distance from the ESP32 station for which Espresense Devices will be considered to be in the station's room.", LOCAL_HTML)
    End Function
    ''' <summary>
    ''' Rooms with Index 0 or 1 get a non-breaking space instead of a checkbox, so those two rooms
    ''' cannot be marked for deletion from this page.
    ''' </summary>
    Private Function EspresenseDeleteEntry(iRow As Integer) As String
        If iRow < 2 Then
            Return "&nbsp;"
        Else
            Return JuiCheckbox(MyPageId & "i" & iRow.ToString, "", False, "Check to delete room from table.  If Espresense continues to report the room it cannot be deleted.", LOCAL_HTML)
        End If
    End Function

End Class
