' Builds the HTML body of a settings screen with eleven tab panes, settings-page1 to
' settings-page11, and appends it to the builder the caller passes in. Each pane, or part of a
' pane, is first assembled in the scratch builder stk, then copied into fsg, and stk is cleared
' before the next part starts. Rows are filled from shared dictionaries, arrays and global
' settings through the many Entry and Jui helper functions. Most device lists end with extra blank
' rows whose indexes continue past the existing ones, so new devices can be typed in. Row shading
' alternates through one counter kept across sections, and any exception is logged and ends the
' build at the point where it happened.
Imports System.Text

Partial Friend Class LocalASP

    ''' <summary>
    ''' fsg is only appended to and never cleared here, so the caller owns its earlier contents and
    ''' gets the panes appended after them, in order from page 1 to page 11.
    ''' </summary>
    Private Sub FormatScreen(ByVal fsg As StringBuilder)
        ' There is one handler for the whole build, so a failure in any helper or index stops
        ' everything after it; fsg keeps the markup appended before the failure, which can include
        ' an open div or table.
        Try
            With fsg
                Dim stk As New StringBuilder
                ' The page identifier is sent first as a hidden input inside its own small form,
                ' ahead of all the tab panes.
                .Append("<form id='pageId'><input type='hidden' value='" & MyPageId & "'></form>")
                ' Only this first pane carries the Bootstrap "active show" classes, so it is the
                ' pane shown when the screen loads; every later pane is declared with only
                ' "tab-pane fade".
                .Append("<div class='tab-pane fade active show' role='tabpanel' aria-labelledby='settings-page1.tab' id='settings-page1'>")
                'page1 - Relay TCP communication points
                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                ' Every pane uses the same layout: an outer 1200-wide table whose cells hold inner
                ' tables of labelled rows built with FormatCell.
                stk.Append("<td>")
                stk.Append("<p><table  align='left' frame='void'><tr>")
                stk.Append(FormatCell("Relay IP Address", "Class=""tableheader"" ", "1", "Left"))
                stk.Append(FormatCell("Port", "Class=""tableheader"" ", "1", "Left"))
                stk.Append(FormatCell("Polling Interval (milliseconds)", "Class=""tableheader"" ", "1", "Left"))

                ' The two row classes are picked by rowspecs, which is toggled after each data
                ' row. It is not reset between pages 1 to 3, so the shading carries on from one
                ' section to the next; it is reset only at the serial page.
                Dim backgrnd As String() = {"Class=""tablerowodd"" ", "Class=""tableroweven"" "}
                Dim rowspecs As Integer = 0
                ' Starting at -1 means an empty TCPRelayDictionary makes the blank rows below
                ' start at index 0.
                Dim maxrow As Integer = -1
                Dim rowplus As Integer

                ' The row index used for each relay's input controls comes from the relay's stored
                ' Row value, not from its position in the dictionary, so a saved relay keeps the
                ' same index each time the screen is drawn.
                For Each kvpair As KeyValuePair(Of String, TCPRelay) In TCPRelayDictionary
                    stk.Append("<tr>")
                    rowplus = kvpair.Value.Row
                    ' maxrow keeps the highest stored Row seen so far, whatever order the
                    ' dictionary yields the entries in.
                    If rowplus > maxrow Then
                        maxrow = rowplus
                    End If

                    ' Each of the three Entry helpers receives the row index together with that
                    ' relay's stored value, so the IP, port and poll cells of one row share one
                    ' index.
                    stk.Append(FormatCell(RelayIPEntry(rowplus, kvpair.Value.RelayIP), backgrnd(rowspecs), "1", "Left"))
                    stk.Append(FormatCell(RelayPortEntry(rowplus, kvpair.Value.RelayPort), backgrnd(rowspecs), "1", "Left"))
                    stk.Append(FormatCell(RelayPollEntry(rowplus, kvpair.Value.RelayPoll), backgrnd(rowspecs), "1", "Left"))
                    ' (rowspecs + 1) Mod 2 flips between 0 and 1, so rows alternate between the
                    ' odd and even classes: 0, 1, 0, 1 and so on.
                    rowspecs = (rowspecs + 1) Mod 2
                    stk.Append("</tr>")
                Next
                '5 new rows 
                For rowplus = maxrow + 1 To maxrow + 5
                    stk.Append("<tr>")
                    stk.Append(FormatCell(RelayIPEntry(rowplus, ""), backgrnd(rowspecs), "1", "Left"))
                    stk.Append(FormatCell(RelayPortEntry(rowplus, ""), backgrnd(rowspecs), "1", "Left"))
                    stk.Append(FormatCell(RelayPollEntry(rowplus, ""), backgrnd(rowspecs), "1", "Left"))
                    rowspecs = (rowspecs + 1) Mod 2
                    stk.Append("</tr>")
                Next
                stk.Append("</table>")

                stk.Append("</td>")
                stk.Append("</table>")


                .Append(stk.ToString)
                .Append("</div>")
                stk.Clear()

                'page1 done
                '---------------
                'page2 Thermostat Intesis and Venstar
                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page2.tab' id='settings-page2'>")

                'Step 1 - Intesis and Daikin
                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                stk.Append("<td>")
                stk.Append("<p><table  align='left' frame='void'><tr>")
                stk.Append(FormatCell("Intesis/Daikin IP Address", "Class=""tableheader"" ", "1", "Left"))
                stk.Append(FormatCell("Protocol", "Class=""tableheader"" ", "1", "Left"))

                ' Unlike the relay rows, these rows are numbered by their position in
                ' DaikinDictionary, with loc0 counting from 0.
                Dim loc0 As Integer = 0
                For Each kspair As String In DaikinDictionary.Keys
                    stk.Append("<tr>")
                    Dim sSBDaikin As New StringBuilder
                    ' The address entry is wrapped in a div whose id ends with the same index loc0
                    ' that is passed to DaikinIPEntry, for example DaikinIPDiv2 for the third
                    ' entry.
                    sSBDaikin.Append("<div id='")
                    sSBDaikin.Append("DaikinIPDiv")
                    sSBDaikin.Append(loc0.ToString)
                    sSBDaikin.Append("'>")
                    ' DaikinIPEntry receives the dictionary key together with the entry's Key
                    ' property; the blank rows below pass empty strings for both.
                    sSBDaikin.Append(DaikinIPEntry(loc0, kspair, DaikinDictionary(kspair).Key))
                    sSBDaikin.Append("</div>")
                    stk.Append(FormatCell(sSBDaikin.ToString, backgrnd(rowspecs), "1", "Left"))
                    sSBDaikin = Nothing
                    stk.Append(FormatCell(DaikinProtocolEntry(loc0, DaikinDictionary(kspair).Protocol), backgrnd(rowspecs), "1", "Left"))
                    rowspecs = (rowspecs + 1) Mod 2
                    stk.Append("</tr>")

                    loc0 += 1
                Next
                ' After the loop loc0 equals the number of entries, so it is already the first
                ' unused index.
                maxrow = loc0
                'Open up 5 rows for new entries
                For loc0 = maxrow To maxrow + 4
                    stk.Append("<tr>")
                    Dim sSBDaikin As New StringBuilder
                    sSBDaikin.Append("<div id='")
                    sSBDaikin.Append("DaikinIPDiv")
                    sSBDaikin.Append(loc0.ToString)
                    sSBDaikin.Append("'>")
                    sSBDaikin.Append(DaikinIPEntry(loc0, "", ""))
                    sSBDaikin.Append("</div>")
                    stk.Append(FormatCell(sSBDaikin.ToString, backgrnd(rowspecs), "1", "Left"))
                    sSBDaikin = Nothing
                    stk.Append(FormatCell(DaikinProtocolEntry(loc0, 0), backgrnd(rowspecs), "1", "Left"))
                    rowspecs = (rowspecs + 1) Mod 2
                    stk.Append("</tr>")
                Next
                stk.Append("</table>")
                stk.Append("</td>")
                stk.Append("</tr><tr>")


                'step 2 - Venstar
                stk.Append("<td>")
                stk.Append("<p><table  align='left' frame='void'><tr>")

                stk.Append("&nbsp;")

                stk.Append("</tr><tr>")


                ' sPTemp stays an empty string when oVenstar is Nothing, so the polling text box
                ' is then drawn blank instead of showing a rate.
                Dim sPTemp As String = ""
                Dim bOnce As Boolean = True
                If Not oVenstar Is Nothing Then
                    sPTemp = oVenstar.PollRateMS.ToString
                End If

                stk.Append(FormatCell("Venstar", "Class=""tableheader"" ", "2", "Left"))


                stk.Append("</tr><tr>")

                stk.Append(FormatCell("Discover Venstar Thermostats", backgrnd(rowspecs), "1", "Left"))
                ' The discovery button's id is MyPageId with the suffix "lD"; the Midea button
                ' further down uses "oD".
                stk.Append(FormatCell(JuiButton(MyPageId & "lD", "Discover", "Use SSDP to try to find Venstar Thermostat on the network.", LOCAL_HTML), backgrnd(rowspecs), "1", "Left"))

                stk.Append("</tr><tr>")

                stk.Append(FormatCell("Polling Rate (milliseconds)", backgrnd(rowspecs), "1", "Left"))
                stk.Append(FormatCell(VenstarPollEntry(sPTemp), backgrnd(rowspecs), "1", "Left"))


                stk.Append("</tr><tr>")

                ' loc0 is reset so the oVenstar address rows are numbered from 0, independently of
                ' the rows above.
                loc0 = 0
                If Not oVenstar Is Nothing Then

                    If Not oVenstar.IP Is Nothing Then
                        'used to add to the IP label
                        Dim arrINFO() As String = oVenstar.Info
                        ' arrINFO is resized to have exactly as many elements as oVenstar.IP, so
                        ' arrINFO(loc0) stays in range for every address. Extra info entries are
                        ' dropped, and padded entries are Nothing.
                        ReDim Preserve arrINFO(oVenstar.IP.Length - 1)
                        For Each sPhost As String In oVenstar.IP
                            Dim sModelType As String
                            ' In Visual Basic a Nothing string compares equal to "", so a padded
                            ' entry takes the Else branch and gets no model text.
                            If arrINFO(loc0) <> "" Then
                                ' A trailing letter is expanded into a word before the semicolons
                                ' become line breaks. For example "X;c" becomes "X;commercial" and
                                ' then "<br>X<br>commercial", which is appended to the row label.
                                If arrINFO(loc0).EndsWith("c") Then
                                    arrINFO(loc0) &= "ommercial"
                                ElseIf arrINFO(loc0).EndsWith("r") Then
                                    arrINFO(loc0) &= "esidential"
                                End If
                                sModelType = "<br>" & arrINFO(loc0).Replace(";", "<br>")
                            Else
                                sModelType = ""
                            End If

                            stk.Append("<tr>")
                            ' The label shows a 1-based number, so loc0 0 is shown as "Venstar
                            ' #1".
                            stk.Append(FormatCell("Venstar #" & (loc0 + 1).ToString & " IP Address" & sModelType, backgrnd(rowspecs), "1", "Left"))

                            Dim sSBVenstar As New StringBuilder
                            sSBVenstar.Append("<div id='")
                            sSBVenstar.Append("VenstarIPDiv")
                            sSBVenstar.Append(loc0.ToString)
                            sSBVenstar.Append("'>")
                            ' VenstarIPEntry receives the expanded info string, not the raw value
                            ' from oVenstar.Info.
                            sSBVenstar.Append(VenstarIPEntry(loc0, sPhost, arrINFO(loc0)))
                            sSBVenstar.Append("</div>")
                            stk.Append(FormatCell(sSBVenstar.ToString, backgrnd(rowspecs), "1", "Left"))
                            sSBVenstar = Nothing

                            rowspecs = (rowspecs + 1) Mod 2
                            stk.Append("</tr>")
                            loc0 += 1
                        Next
                    End If
                End If
                maxrow = loc0
                'Open up 3 rows for new entries
                For loc0 = maxrow To maxrow + 2
                    stk.Append("<tr>")
                    stk.Append(FormatCell("Venstar #" & (loc0 + 1).ToString & " IP Address", backgrnd(rowspecs), "1", "Left"))
                    Dim sSBVenstar As New StringBuilder
                    sSBVenstar.Append("<div id='")
                    sSBVenstar.Append("VenstarIPDiv")
                    sSBVenstar.Append(loc0.ToString)
                    sSBVenstar.Append("'>")
                    ' Blank rows pass ";;" as their info, which keeps the semicolon-separated form
                    ' with empty fields instead of an empty string.
                    sSBVenstar.Append(VenstarIPEntry(loc0, "", ";;"))
                    sSBVenstar.Append("</div>")
                    stk.Append(FormatCell(sSBVenstar.ToString, backgrnd(rowspecs), "1", "Left"))
                    sSBVenstar = Nothing

                    rowspecs = (rowspecs + 1) Mod 2
                    stk.Append("</tr>")
                Next
                stk.Append("</table>")

                stk.Append("</tr><tr>")

                'step 3 - Midea
                stk.Append("<td>")
                stk.Append("<p><table  align='left' frame='void'><tr>")

                stk.Append("&nbsp;")

                stk.Append("</tr><tr>")


                ' sPTemp is reused here and filled from gMideaPollRate, which is always set,
                ' unlike the oVenstar value above.
                sPTemp = gMideaPollRate.ToString

                stk.Append(FormatCell("Midea", "Class=""tableheader"" ", "2", "Left"))


                stk.Append("</tr><tr>")

                stk.Append(FormatCell("Discover Midea Thermostats", backgrnd(rowspecs), "1", "Left"))
                ' This button works like the one in the section above, with id suffix "oD" instead
                ' of "lD".
                stk.Append(FormatCell(JuiButton(MyPageId & "oD", "Discover", "Use UDP to try to find Midea Thermostat on the network.", LOCAL_HTML), backgrnd(rowspecs), "1", "Left"))

                stk.Append("</tr><tr>")

                stk.Append(FormatCell("Polling Rate (milliseconds)", backgrnd(rowspecs), "1", "Left"))
                stk.Append(FormatCell(MideaPollEntry(sPTemp), backgrnd(rowspecs), "1", "Left"))

                stk.Append("</tr><tr>")

                stk.Append(FormatCell("Account Email", backgrnd(rowspecs), "1", "Left"))
                ' The account, password, folder and IP helpers take no arguments, so each one
                ' builds its control from values it looks up itself.
                stk.Append(FormatCell(MideaAccountEntry(), backgrnd(rowspecs), "1", "Left"))

                stk.Append("</tr><tr>")

                stk.Append(FormatCell("Account Password", backgrnd(rowspecs), "1", "Left"))
                stk.Append(FormatCell(MideaPasswordEntry(), backgrnd(rowspecs), "1", "Left"))

                stk.Append("</tr><tr>")

                stk.Append(FormatCell("Folder Path of<br>midea-beautiful-air-cli.exe", backgrnd(rowspecs), "1", "Left"))
                stk.Append(FormatCell(MideaFolderEntry(), backgrnd(rowspecs), "1", "Left"))

                stk.Append("</tr><tr>")

                stk.Append(FormatCell("Thermostat IP", backgrnd(rowspecs), "1", "Left"))
                stk.Append(FormatCell(MideaIPEntry(), backgrnd(rowspecs), "1", "Left"))

                stk.Append("</td>")
                stk.Append("</table>")

                stk.Append("</tr><tr>")

                'step 4 - AirTouch
                stk.Append("<td>")
                stk.Append("<p><table  align='left' frame='void'><tr>")

                stk.Append("&nbsp;")

                stk.Append("</tr><tr>")


                ' sPTemp is reused again, now for the AirTouch poll rate.
                sPTemp = gAirTouchPollRate.ToString

                stk.Append(FormatCell("AirTouch", "Class=""tableheader"" ", "2", "Left"))


                stk.Append("</tr><tr>")

                stk.Append(FormatCell("Polling Rate (milliseconds)", backgrnd(rowspecs), "1", "Left"))
                stk.Append(FormatCell(AirTouchPollEntry(sPTemp), backgrnd(rowspecs), "1", "Left"))


                stk.Append("</tr><tr>")

                ' loc0 is reset so the oAirTouch rows are numbered from 0.
                loc0 = 0
                If Not oAirTouch Is Nothing Then
                    ' One row is drawn for each object in oAirTouch, with its IP given to
                    ' AirTouchIPEntry and wrapped in a div with the matching index.
                    For Each oTouch As AirTouch In oAirTouch
                        Dim sHost As String = oTouch.IP

                        stk.Append("<tr>")
                        stk.Append(FormatCell("AirTouch #" & (loc0 + 1).ToString & " IP Address", backgrnd(rowspecs), "1", "Left"))

                        Dim sSBAirTouch As New StringBuilder
                        sSBAirTouch.Append("<div id='")
                        sSBAirTouch.Append("AirTouchIPDiv")
                        sSBAirTouch.Append(loc0.ToString)
                        sSBAirTouch.Append("'>")
                        sSBAirTouch.Append(AirTouchIPEntry(loc0, sHost))
                        sSBAirTouch.Append("</div>")
                        stk.Append(FormatCell(sSBAirTouch.ToString, backgrnd(rowspecs), "1", "Left"))
                        sSBAirTouch = Nothing

                        rowspecs = (rowspecs + 1) Mod 2
                        stk.Append("</tr>")
                        loc0 += 1
                    Next
                End If
                maxrow = loc0
                'Open up 3 rows for new entries
                For loc0 = maxrow To maxrow + 2
                    stk.Append("<tr>")
                    stk.Append(FormatCell("AirTouch #" & (loc0 + 1).ToString & " IP Address", backgrnd(rowspecs), "1", "Left"))
                    Dim sSBAirTouch As New StringBuilder
                    sSBAirTouch.Append("<div id='")
                    sSBAirTouch.Append("AirTouchIPDiv")
                    sSBAirTouch.Append(loc0.ToString)
                    sSBAirTouch.Append("'>")
                    sSBAirTouch.Append(AirTouchIPEntry(loc0, ""))
                    sSBAirTouch.Append("</div>")
                    stk.Append(FormatCell(sSBAirTouch.ToString, backgrnd(rowspecs), "1", "Left"))
                    sSBAirTouch = Nothing

                    rowspecs = (rowspecs + 1) Mod 2
                    stk.Append("</tr>")
                Next
                stk.Append("</table>")
                stk.Append("</td>")
                stk.Append("</table>")

                'page2 done
                .Append(stk.ToString)
                .Append("</div>")
                stk.Clear()

                'page3 
                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page3.tab' id='settings-page3'>")
                'page3 WLED & Playlists
                loc0 = 0
                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                stk.Append("<td>")
                stk.Append("<p><table  align='left' frame='void'><tr>")
                stk.Append(FormatCell("WLED Topic", "Class=""tableheader"" ", "1", "Left"))
                stk.Append(FormatCell("Max Segment Index", "Class=""tableheader"" ", "1", "Left"))
                stk.Append(FormatCell("WLED IP", "Class=""tableheader"" ", "1", "Left"))

                For Each skey As String In ParentDictionary.Keys
                    ' Only ParentDictionary keys starting with "wled/" get a row; other keys are
                    ' skipped and do not advance loc0.
                    If skey.StartsWith("wled/") Then
                        stk.Append("<tr>")
                        stk.Append(FormatCell(skey, backgrnd(rowspecs), "1", "Left"))
                        ' The stored value is read from the "WLED" section of MQTT_INI_FILE under
                        ' the key itself, and is expected to be "maxindex;ip".
                        Dim sWled As String = hs.GetINISetting("WLED", skey, "", MQTT_INI_FILE)
                        Dim sArr() As String
                        If sWled <> "" Then
                            sArr = sWled.Split(";"c)
                            ' ReDim Preserve forces exactly two elements. "3" becomes {"3",
                            ' Nothing}, and any parts after the second are dropped, so sArr(0) and
                            ' sArr(1) can always be read.
                            ReDim Preserve sArr(1)
                        Else
                            ' With no stored value, the row defaults to max index "0" and an empty
                            ' IP.
                            ReDim sArr(1)
                            sArr(0) = "0"
                            sArr(1) = ""
                        End If
                        ' The two text boxes use ids MyPageId & "J" & n and MyPageId & "I" & n,
                        ' where n is the filtered row counter.
                        stk.Append(FormatCell(JuiTextBox(MyPageId & "J" & loc0.ToString, sArr(0), 5, "If WLED controller is setup with multiple segments then enter then maximum index for this controller", LOCAL_HTML), backgrnd(rowspecs), "1", "Left"))
                        stk.Append(FormatCell(JuiTextBox(MyPageId & "I" & loc0.ToString, sArr(1), 50, "Segements use HTTP JSON so the IP address is needed.", LOCAL_HTML), backgrnd(rowspecs), "1", "Left"))
                        rowspecs = (rowspecs + 1) Mod 2
                        stk.Append("</tr>")
                        loc0 += 1
                    End If
                Next
                stk.Append("</table>")
                stk.Append("</td>")
                stk.Append("</tr><tr>")

                stk.Append("<td colspan=2>&nbsp;</td>")
                ' AddPlayList writes into stk itself, so its markup lands between the row added
                ' above and the outer table's closing tag.
                AddPlayList(stk)

                stk.Append("</table>")


                .Append(stk.ToString)
                .Append("</div>")
                stk.Clear()

                'page4
                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page4.tab' id='settings-page4'>")

                'Page 4 - RS232
                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                stk.Append("<td>")
                stk.Append("<p><table  align='left' frame='void'><tr>")
                stk.Append(FormatCell("Port Number or IP", "Class=""tableheader"" ", "1", "Left"))
                stk.Append(FormatCell("Baud", "Class=""tableheader"" ", "1", "Left"))
                stk.Append(FormatCell("End Of Line<br>Byte", "Class=""tableheader"" ", "1", "Left"))
                stk.Append(FormatCell("Min Send<br>Interval", "Class=""tableheader"" ", "1", "Left"))
                stk.Append(FormatCell("Protocol<br>Layer", "Class=""tableheader"" ", "1", "Left"))
                stk.Append(FormatCell("Login<br>Credentials", "Class=""tableheader"" ", "1", "Left"))
                stk.Append(FormatCell("Decoder", "Class=""tableheader"" ", "1", "Left"))

                ' The shading and row tracking are reset for the serial page; from here on
                ' rowspecs carries on without being reset again.
                rowspecs = 0
                maxrow = -1

                ' As on the relay page, each serial device uses its stored Row value as its
                ' control index, and maxrow keeps the highest one.
                For Each kvpair As KeyValuePair(Of String, SerialDevice) In SerialDictionary
                    stk.Append("<tr>")
                    rowplus = kvpair.Value.Row
                    If rowplus > maxrow Then
                        maxrow = rowplus
                    End If

                    stk.Append(FormatCell(SerialPortEntry(rowplus, kvpair.Value.Port), backgrnd(rowspecs), "1", "Left"))
                    stk.Append(FormatCell(SerialBaudEntry(rowplus, kvpair.Value.Baud), backgrnd(rowspecs), "1", "Left"))
                    stk.Append(FormatCell(SerialEOLEntry(rowplus, kvpair.Value.EOL), backgrnd(rowspecs), "1", "Left"))
                    stk.Append(FormatCell(SerialRateEntry(rowplus, kvpair.Value.Rate), backgrnd(rowspecs), "1", "Left"))
                    ' The stored protocol is turned into an Int32 with Convert.ToInt32 before it
                    ' is passed; the blank rows below pass the string "0".
                    stk.Append(FormatCell(SerialProtocolEntry(rowplus, Convert.ToInt32(kvpair.Value.Protocol)), backgrnd(rowspecs), "1", "Left"))
                    stk.Append(FormatCell(SerialCredentialsEntry(rowplus, kvpair.Value.Credentials), backgrnd(rowspecs), "1", "Left"))
                    stk.Append(FormatCell(SerialDecoderEntry(rowplus, kvpair.Value.Decoder), backgrnd(rowspecs), "1", "Left"))
                    rowspecs = (rowspecs + 1) Mod 2
                    stk.Append("</tr>")
                Next
                '5 new rows 
                For rowplus = maxrow + 1 To maxrow + 5
                    stk.Append("<tr>")
                    stk.Append(FormatCell(SerialPortEntry(rowplus, ""), backgrnd(rowspecs), "1", "Left"))
                    stk.Append(FormatCell(SerialBaudEntry(rowplus, ""), backgrnd(rowspecs), "1", "Left"))
                    ' Blank rows are prefilled with end-of-line byte "10", send interval "0" and
                    ' protocol "0"; port, baud, credentials and decoder start empty.
                    stk.Append(FormatCell(SerialEOLEntry(rowplus, "10"), backgrnd(rowspecs), "1", "Left"))
                    stk.Append(FormatCell(SerialRateEntry(rowplus, "0"), backgrnd(rowspecs), "1", "Left"))
                    stk.Append(FormatCell(SerialProtocolEntry(rowplus, "0"), backgrnd(rowspecs), "1", "Left"))
                    stk.Append(FormatCell(SerialCredentialsEntry(rowplus, ""), backgrnd(rowspecs), "1", "Left"))
                    stk.Append(FormatCell(SerialDecoderEntry(rowplus, ""), backgrnd(rowspecs), "1", "Left"))
                    rowspecs = (rowspecs + 1) Mod 2
                    stk.Append("</tr>")
                Next
                stk.Append("</table>")
                stk.Append("</td>")
                stk.Append("</table>")

                'page4 done
                .Append(stk.ToString)
                .Append("</div>")
                stk.Clear()

                'Start page5
                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page5.tab' id='settings-page5'>")

                'page5 - BLE 
                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                stk.Append("<td>")
                stk.Append("<p><table  align='left' frame='void'><tr>")
                stk.Append(FormatCell("BLE Sensors and Controls via ESP32 OpenMQTTGateway", "Class=""tableheader"" ", "1", "Left"))
                stk.Append("</tr><tr>")
                ' The text box shows every base topic in gArrOMGTopic joined with semicolons, so
                ' the entry is edited as a single string.
                stk.Append(FormatCell("OMG MQTT Base Topic(s);" & JuiTextBox(MyPageId & "L0", Join(gArrOMGTopic, ";"), "50", "Enter base MQTT Topic of each ESP32 OpenMQTTGateway unit.  Use semicolon to seperate.  e.g. home/OMG_ESP32_BLE;BLE/OMG_heltec_ble  or more generic as BLE.", LOCAL_HTML), "Class=""tablerowodd"" ", "1", "Left"))

                stk.Append("</tr><tr>")
                Dim sArray As String() = {"Discover New Devices", _
                                          "Update Associated Devices", _
                                          "Disable Gateway"}
                ' JuiRadio gets the three captions and gOMGEnable as the selected option, under id
                ' suffix "L1".
                stk.Append(FormatCell(JuiRadio(MyPageId & "L1", sArray, gOMGEnable, "Discovery will enable reception of all BLE devices.  Update will set whitelist of devices that have been associated with HS on MQTT Page, Association Tab.  Disable will ignore all data from the Gateway(s).  Note the MQTT Page, Association Tab, Reject column can be used to selectively restrict Gateway from sending updates for that device.", LOCAL_HTML), "Class=""tablerowodd"" ", "1", "Left"))

                stk.Append("</tr></table>")
                stk.Append("</td>")
                stk.Append("</table>")


                ' The page 5 div opened above is not closed here; the BLE, beacon and room
                ' sections are all appended into the same pane until the closing tag after the
                ' info table.
                .Append(stk.ToString)
                stk.Clear()

                ' This one-cell table holds only an hr, as a divider between the gateway and
                ' beacon sections.
                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                stk.Append("<td>")
                stk.Append("<hr>")
                stk.Append("</td>")
                stk.Append("</tr></table>")


                .Append(stk.ToString)
                stk.Clear()


                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                stk.Append("<td>")
                stk.Append("<p><table  align='left' frame='void'><tr>")
                stk.Append(FormatCell("BLE Beacon for Tracking", "Class=""tableheader"" ", "1", "Left"))

                stk.Append("</tr><tr>")
                sArray = {"Disable All BLE Beacon Processing", _
                                          "Only Update Local and Remote BLE Beacons", _
                                          "Discover New Local and Remote BLE Beacons", _
                                          "Only Update Remote Beacons", _
                                          "Discover New Remote BLE Beacons"}
                ' The beacon mode radio offers five choices, selected by gBeaconEnable, under id
                ' suffix "K0".
                stk.Append(FormatCell(JuiRadio(MyPageId & "K0", sArray, gBeaconEnable, "BLE Beacon operations to enable, to only update status of previously discovered beacons, Or to collect New beacon advertisements. Can be selected for Windows Local and Remote or Remote only.", LOCAL_HTML), "Class=""tablerowodd"" ", "1", "Left"))


                stk.Append("</tr><tr>")
                sArray = {"Default of Update HS Device Value with RSSI", _
                                          "Default of Set HS Device Value to 0 when Beacon in range"}
                ' The default reporting radio has two choices, selected by gBeaconRSSI, under id
                ' suffix "K1".
                stk.Append(FormatCell(JuiRadio(MyPageId & "K1", sArray, gBeaconRSSI, "The actual setting for any associated beacon Is made on the Edit tab of the MQTT page for each specific beacon.  The selection here Is for the default when the association Is made.  HS Device Value Is set to -1 when Beacon Is out of range.  When Beacon Is in range then the HS Device Value will hold either 0 Or the negative of filtered RSSI.", LOCAL_HTML), "Class=""tablerowodd"" ", "1", "Left"))

                stk.Append("</tr><tr>")
                ' The timeout text box is labelled inline in the same cell and shows
                ' gBeaconTimeout as text.
                stk.Append(FormatCell("Out of Range Timeout Seconds&nbsp;" & JuiTextBox(MyPageId & "K2", gBeaconTimeout.ToString, "50", "Enter number of seconds of no advertisement before declaring beacon no longer in range", LOCAL_HTML), "Class=""tablerowodd"" ", "1", "Left"))

                stk.Append("</tr></table>")
                stk.Append("</td>")
                stk.Append("</table>")


                .Append(stk.ToString)
                stk.Clear()

                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                stk.Append("<td>")
                stk.Append("<hr>")
                stk.Append("</td>")
                stk.Append("</tr></table>")


                .Append(stk.ToString)
                stk.Clear()

                'page5 - ESpresense
                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                stk.Append("<td>")
                stk.Append("<div id='")
                stk.Append("EspresenseRoomDiv")
                stk.Append("'>")
                ' MakeRoomTable supplies the whole inner table, wrapped in a fixed div id
                ' EspresenseRoomDiv.
                stk.Append(MakeRoomTable())
                stk.Append("</div>")
                stk.Append("</td>")
                stk.Append("</table>")


                .Append(stk.ToString)
                stk.Clear()


                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                stk.Append("<td>")
                stk.Append("<div id='")
                stk.Append("EspresenseFingerprintDiv")
                stk.Append("'>")
                ' The fingerprint table comes from MakeFingerprintTable and is wrapped in its own
                ' fixed div id.
                stk.Append(MakeFingerprintTable())
                stk.Append("</div>")
                stk.Append("</td>")
                stk.Append("</table>")

                .Append(stk.ToString)
                stk.Clear()

                'page5x
                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                stk.Append("<td>")
                stk.Append("<p><table  align='left' frame='void'><tr>")
                stk.Append(FormatCell(JuiCheckbox(MyPageId & "EspresenseRawData", "Show distance data in Association table", Espresense.gEspresenseRawData, "Check to put raw distance data on MQTT Page, Association Tab", LOCAL_HTML), "Class=""tablerowodd"" ", "1", "Left"))
                stk.Append(FormatCell(JuiCheckbox(MyPageId & "EspresenseInhibit", "Remove unassociated devices", Espresense.gEspresenseInhibit, "Check to remove espresense devices that have not been associated with HS and inhibit adding devices to table.", LOCAL_HTML), "Class=""tablerowodd"" ", "1", "Left"))
                stk.Append("</tr><tr>")
                ' This button passes "" as its last argument, where the other controls on this
                ' screen pass LOCAL_HTML, and it spans two columns.
                stk.Append(FormatCell(JuiButton(MyPageId & "RefreshEspresenseInfo", "Refresh Distance and Time Information", "Use button to refresh espresence bluetooth distance and time data", ""), "Class=""tablerowodd"" ", "2", "Left"))
                stk.Append("</tr></table>")
                stk.Append("</td>")
                stk.Append("</tr><tr>")

                stk.Append("<td>")
                stk.Append("<div id='")
                stk.Append("EspresenceInfoDiv")
                stk.Append("'>")
                ' BuildEspresenseInfoTable supplies the info table, wrapped in the div
                ' EspresenceInfoDiv; note that this id is spelled differently from the other
                ' Espresense div ids.
                stk.Append(BuildEspresenseInfoTable())
                stk.Append("</div>")
                stk.Append("</td>")
                stk.Append("</tr></table>")

                stk.Append("</table>")


                .Append(stk.ToString)
                ' This closing tag ends the page 5 pane opened before the gateway section.
                .Append("</div>")
                stk.Clear()

                'page5 done

                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page6.tab' id='settings-page6'>")
                'page6 Broadlink
                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                stk.Append("<td>")

                stk.Append("<p><table  align='left' frame='void'><tr>")

                stk.Append(FormatCell("Broadlink IR - RF", "Class=""tableheader"" ", "2", "Left"))

                stk.Append("</tr><tr>")


                stk.Append(FormatCell("Network SSID ", "Class=""tablerowodd"" ", "1", "Left"))
                ' The SSID and password boxes always start empty; they are not filled from any
                ' stored value.
                stk.Append(FormatCell(JuiTextBox(MyPageId & "BroadlinkSSID", "", "50", "Enter SSID of AP to which Broadlink will join.", LOCAL_HTML), "Class=""tablerowodd"" ", "1", "Left"))

                stk.Append("</tr><tr>")

                stk.Append(FormatCell("Network SSID Password", "Class=""tableroweven"" ", "1", "Left"))
                stk.Append(FormatCell(JuiPassword(MyPageId & "BroadlinkPassword", "", "50", "Enter passwork credentials of local network AP.", LOCAL_HTML), "Class=""tableroweven"" ", "1", "Left"))

                stk.Append("</tr><tr>")

                stk.Append(FormatCell("Network Security Mode", "Class=""tablerowodd"" ", "1", "Left"))
                stk.Append(FormatCell(BroadlinkSecurityJui(), "Class=""tablerowodd"" ", "1", "Left"))

                stk.Append("</tr><tr>")

                stk.Append(FormatCell("&nbsp;", "Class=""tableroweven"" ", "1", "Left"))
                stk.Append(FormatCell(JuiButton(MyPageId & "BroadlinkJoinNetwork", "Join Network", "Long press the reset button until the blue LED is blinking quickly. Long press again until blue LED is blinking slowly. Manually connect to the WiFi SSID named BroadlinkProv.  Assure correct SSID, password and security mode parameters have been entered.", LOCAL_HTML), "Class=""tableroweven"" ", "2", "Left"))
                stk.Append("</tr><tr>")
                ' sBStatus is a second scratch builder that is reused for each div wrapper on this
                ' page. It is cleared before each reuse, because otherwise the previous wrapper's
                ' markup would be repeated in the next cell.
                Dim sBStatus As New StringBuilder
                sBStatus.Append("<div id='")
                sBStatus.Append("BroadlinkStatusDiv")
                sBStatus.Append("'>")
                sBStatus.Append(BroadlinkStatusJui())
                sBStatus.Append("</div>")

                stk.Append(FormatCell(sBStatus.ToString, "Class=""tableroweven"" ", "2", "Left"))

                stk.Append("</tr><tr>")
                ' The shared gBroadlinkIpMaxRow is set to the number of stored addresses before
                ' the rows are drawn.
                gBroadlinkIpMaxRow = gArrBroadlinkIP.Length
                ' The loop runs gArrBroadlinkIP.Length + 1 times. With 2 stored addresses, it
                ' draws indexes 0, 1 and 2, labelled device 1 to 3.
                For loc0 = 0 To gArrBroadlinkIP.Length
                    stk.Append("</tr><tr>")
                    stk.Append(FormatCell("IP of Broadlink device " & (loc0 + 1).ToString, "Class=""tablerowodd"" ", "1", "Left"))
                    Dim sPassing As String
                    ' Index 0 gets a div id with no numeric suffix. With 2 stored addresses the
                    ' ids are BroadlinkIPDiv, BroadlinkIPDiv1 and BroadlinkIPDiv2.
                    If loc0 = 0 Then
                        sPassing = ""
                    Else
                        sPassing = loc0.ToString
                    End If
                    sBStatus.Clear()
                    sBStatus.Append("<div id='")
                    sBStatus.Append("BroadlinkIPDiv" & sPassing)
                    sBStatus.Append("'>")
                    sBStatus.Append(BroadlinkIPJui(loc0))
                    sBStatus.Append("</div>")

                    stk.Append(FormatCell(sBStatus.ToString, "Class=""tableroweven"" ", "1", "Left"))
                Next

                stk.Append("</tr><tr>")
                stk.Append(FormatCell("&nbsp;", "Class=""tableroweven"" ", "1", "Left"))
                stk.Append(FormatCell(JuiButton(MyPageId & "Broadlink_Scan", "Scan Network for Broadlink Device(s)", "Click to discover Broadlink device on network.  This will allow authorization data to be collected so further communications are possible.", LOCAL_HTML), "Class=""tableroweven"" ", "1", "Left"))

                stk.Append("</tr><tr>")
                sBStatus.Clear()
                ' This cell is written directly instead of through FormatCell, so it can carry
                ' inline red bold styling; its div BroadlinkFeedbackDiv starts empty.
                sBStatus.Append("<td style='color:#FF0000; font-size:14pt; height:30px;'><strong> ")
                sBStatus.Append("<div id='")
                sBStatus.Append("BroadlinkFeedbackDiv")
                sBStatus.Append("'>")
                sBStatus.Append("</div>")
                sBStatus.Append("</strong></td>")

                stk.Append(sBStatus.ToString)

                stk.Append("</tr><tr>")
                stk.Append(FormatCell("HS Device/Feature Model", "Class=""tablerowodd"" ", "1", "Left"))
                stk.Append(FormatCell(BroadlinkHSModelJui(), "Class=""tablerowodd"" ", "1", "Left"))

                stk.Append("</tr><tr>")
                stk.Append(FormatCell("Unit to be used for learning and assignment", "Class=""tablerowodd"" ", "1", "Left"))
                stk.Append(FormatCell(BroadlinkActiveUnit(), "Class=""tablerowodd"" ", "1", "Left"))

                stk.Append("</tr><tr>")
                stk.Append(FormatCell("Appliance name to be learned or assigned to HS ", "Class=""tablerowodd"" ", "1", "Left"))
                stk.Append(FormatCell(JuiTextBox(MyPageId & "Broadlink_Appliance", gBroadlinkApplianceName, "50", "Enter the name of appliance such as TV, Fireplace, etc.", LOCAL_HTML), "Class=""tablerowodd"" ", "1", "Left"))

                stk.Append("</tr><tr>")
                stk.Append(FormatCell("Code name to be learned ", "Class=""tablerowodd"" ", "1", "Left"))
                sBStatus.Clear()
                sBStatus.Append("<div id='")
                sBStatus.Append("BroadlinkCodeSelectDiv")
                sBStatus.Append("'>")
                sBStatus.Append(BroadlinkCodeNameJui())
                sBStatus.Append("</div>")
                stk.Append(FormatCell(sBStatus.ToString, "Class=""tableroweven"" ", "1", "Left"))


                stk.Append("</tr><tr>")
                stk.Append(FormatCell("Learning Operations", "Class=""tableroweven"" ", "1", "Left"))
                ' The learning cell collects the IR learn button, the RF learn div filled by
                ' BroadlinkRFJui(0), and the cancel and play buttons into one string, which spans
                ' two columns.
                Dim sSBroadLearn As New StringBuilder
                sSBroadLearn.Append(JuiButton(MyPageId & "Broadlink_Learn_IR", "Learn IR Code", "Enter the name of the code to be learned in textbox above. Press this learn button, Broadlink device LED will turn red to indicate learning.  Point remote at red led and press button on remote to learn the code.  Red led will turn off.", LOCAL_HTML))
                sBStatus.Clear()
                sBStatus.Append("<div id='")
                sBStatus.Append("BroadlinkRFLearnDiv")
                sBStatus.Append("'>")
                sBStatus.Append(BroadlinkRFJui(0))
                sBStatus.Append("</div>")
                sSBroadLearn.Append(sBStatus.ToString)

                sSBroadLearn.Append(JuiButton(MyPageId & "Broadlink_Cancel_Learn", "Cancel Learning", "Learning is cancelled automatically when code has been detected and red led goes out.  To abort this process, use the Cancel button.", LOCAL_HTML))

                sSBroadLearn.Append(JuiButton(MyPageId & "Broadlink_Play_Code", "Play Last Learned Code", "To confirm proper control of learned code it can be played at this time.  It can also be played later via HS Device.", LOCAL_HTML))

                stk.Append(FormatCell(sSBroadLearn.ToString, "Class=""tableroweven"" ", "2", "Left"))

                stk.Append("</tr><tr>")
                stk.Append(FormatCell("Import Codes from Pronto Hex format", "Class=""tablerowodd"" ", "1", "Left"))
                sBStatus.Clear()
                sBStatus.Append("<div id='")
                sBStatus.Append("BroadlinkImportDiv")
                sBStatus.Append("'>")
                sBStatus.Append(BroadlinkImportJui())
                sBStatus.Append("</div>")
                ' Each editing area below is wrapped in a fixed div id: import, library, repeat
                ' and pulse each get their own id.
                stk.Append(FormatCell(sBStatus.ToString, "Class=""tableroweven"" ", "1", "Left"))


                stk.Append("</tr><tr>")
                stk.Append(FormatCell("Auto Assignment", "Class=""tablerowodd"" ", "1", "Left"))
                stk.Append(FormatCell(BroadlinkAutoAssignmentJui(), "Class=""tablerowodd"" ", "1", "Left"))

                stk.Append("</tr><tr>")
                stk.Append(FormatCell("Manual Assignment", "Class=""tablerowodd"" ", "1", "Left"))
                stk.Append(FormatCell(BroadlinkManualAssignmentJui(), "Class=""tablerowodd"" ", "1", "Left"))

                stk.Append("</tr><tr>")
                stk.Append(FormatCell("View Learned & Imported Library", "Class=""tablerowodd"" ", "1", "Left"))
                sBStatus.Clear()
                sBStatus.Append("<div id='")
                sBStatus.Append("BroadlinkLibraryDiv")
                sBStatus.Append("'>")
                sBStatus.Append(BroadlinkLibraryJui())
                sBStatus.Append("</div>")
                stk.Append(FormatCell(sBStatus.ToString, "Class=""tablerowodd"" ", "1", "Left"))

                stk.Append("</tr><tr>")
                stk.Append(FormatCell("Edit the Code's Repeat Count", "Class=""tablerowodd"" ", "1", "Left"))
                sBStatus.Clear()
                sBStatus.Append("<div id='")
                sBStatus.Append("BroadlinkRepeatDiv")
                sBStatus.Append("'>")
                sBStatus.Append(BroadlinkEditRepeatJui())
                sBStatus.Append("</div>")
                stk.Append(FormatCell(sBStatus.ToString, "Class=""tablerowodd"" ", "1", "Left"))

                stk.Append("</tr><tr>")
                stk.Append(FormatCell("Edit the Code's Pulse Timing", "Class=""tablerowodd"" ", "1", "Left"))
                sBStatus.Clear()
                sBStatus.Append("<div id='")
                sBStatus.Append("BroadlinkPulseDiv")
                sBStatus.Append("'>")
                sBStatus.Append(BroadlinkEditPulseJui())
                sBStatus.Append("</div>")
                stk.Append(FormatCell(sBStatus.ToString, "Class=""tablerowodd"" ", "1", "Left"))

                stk.Append("</tr><tr>")
                stk.Append(FormatCell("Delete From Library", "Class=""tablerowodd"" ", "1", "Left"))
                stk.Append(FormatCell(JuiButton(MyPageId & "BroadlinkDeleteCode", "Delete Code from Library", "The selected item from the library can be permanently deleted.  This will remove the item from Broadlink.ini library.", LOCAL_HTML), "Class=""tableroweven"" ", "2", "Left"))

                stk.Append("</tr></table>")
                stk.Append("</td>")
                stk.Append("</tr></table>")

                .Append(stk.ToString)

                'page6 done
                .Append("</div>")
                stk.Clear()


                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page7.tab' id='settings-page7'>")

                'page7 - GW1000
                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                stk.Append("<td>")
                stk.Append("<p><table  align='left' frame='void'><tr>")

                'need to have enough objects in the array to handle the additional columns in this line of output
                Dim tarray(gGW1000_IP.Length) As Object
                ' With 2 configured units, ndx runs 0 to 2, and "Unit 3" is drawn with blank
                ' fields.
                For ndx As Integer = 0 To tarray.Length - 1
                    Dim IP As String = ""
                    Dim port As String = ""
                    ' The extra blank unit gets empty IP, port and timeout, and a disconnect value
                    ' of 1.
                    Dim disconnect As Integer = 1
                    Dim timeout As String = ""
                    If ndx < gGW1000_IP.Length Then
                        IP = gGW1000_IP(ndx)
                        port = gGW1000_Port(ndx)
                        ' gGW1000_Port, gGW1000_Disconnect and gGW1000_Timeout are indexed by the
                        ' same ndx as gGW1000_IP, so they must be at least as long. A shorter
                        ' array throws, and the build stops at this point.
                        disconnect = gGW1000_Disconnect(ndx)
                        timeout = gGW1000_Timeout(ndx)
                    End If

                    Dim ndxConvert As String = ndx.ToString
                    ' The row break goes before every unit header except the first, because the
                    ' first header continues the row opened by the inner table tag.
                    If ndx > 0 Then
                        stk.Append("</tr><tr>")
                    End If
                    stk.Append(FormatCell("GW1000 Connect Parameters for Unit " & (ndx + 1).ToString, "Class=""tableheader"" ", "1", "Left"))

                    stk.Append("</tr><tr>")

                    stk.Append(FormatCell("Network Interface IP ", "Class=""tablerowodd"" ", "1", "Left"))
                    ' The four controls of each unit share the index suffix: S for the IP, T for
                    ' the port, U for the connection radio and c for the timeout.
                    stk.Append(FormatCell(JuiTextBox(MyPageId & "S" & ndxConvert, IP, "50", "Enter network interface IP.  This can be 127.0.0.1 unless multiple NIC are used and a specific one has a route to GW1000.  On the App WS View a specific IP (not 127.0.0.1) is needed on the Customized page of the WS View App after clicking on the device in the App from Device List menu and selecting 'more' option until Customized is viewed.", LOCAL_HTML), "Class=""tablerowodd"" ", "1", "Left"))

                    stk.Append("</tr><tr>")

                    stk.Append(FormatCell("Network Interface Port ", "Class=""tablerowodd"" ", "1", "Left"))
                    stk.Append(FormatCell(JuiTextBox(MyPageId & "T" & ndxConvert, port, "10", "Enter network Interface Port.  Default port Is 8080, but can be anytyhing that matches the port setup on the App WS View.", LOCAL_HTML), "Class=""tablerowodd"" ", "1", "Left"))

                    stk.Append("</tr><tr>")

                    stk.Append(FormatCell("GW1000 Connection ", "Class=""tablerowodd"" ", "1", "Left"))
                    sArray = {"Connect to GW1000", _
                                          "Disconnect from GW1000"}

                    stk.Append(FormatCell(JuiRadio(MyPageId & "U" & ndxConvert, sArray, disconnect, "When setup, branelorMQTT will be listening for any upates from GW1000 unless disabled.", LOCAL_HTML), "Class=""tablerowodd"" ", "1", "Left"))

                    stk.Append("</tr><tr>")

                    stk.Append(FormatCell("GW1000 Connection Timeout", "Class=""tablerowodd"" ", "1", "Left"))
                    stk.Append(FormatCell(JuiTextBox(MyPageId & "c" & ndxConvert, timeout, "", "Enter number of minutes without data received from GW1000 before resetting listener port.  Leave blank to not monitor timeout.", LOCAL_HTML), "Class=""tablerowodd"" ", "1", "Left"))

                Next

                stk.Append("</tr></table>")
                stk.Append("</td>")
                stk.Append("</tr></table>")


                .Append(stk.ToString)
                .Append("</div>")
                stk.Clear()

                'page7 End of GW1000 information
                'Start page8 Epson information


                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page8.tab' id='settings-page8'>")

                'Page 8 - Epson
                loc0 = 0

                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                stk.Append("<td>")
                stk.Append("<p><table  align='left' frame='void'><tr>")
                stk.Append(FormatCell("Epson ESC/VP.net Projector IP", "Class=""tableheader"" ", "1", "Left"))
                stk.Append(FormatCell("Status Poll Rate (Seconds)", "Class=""tableheader"" ", "1", "Left"))
                stk.Append(FormatCell("Disconnect from Projector", "Class=""tableheader"" ", "1", "Left"))

                ' Each EpsonDictionary key is the projector address and is shown as the IP value.
                ' Its Poll value fills the poll box, and any nonzero Disconnect value checks the
                ' box.
                For Each ekey As String In EpsonDictionary.Keys
                    stk.Append("<tr>")
                    Dim sIp As String = ekey
                    Dim sPoll As String
                    Dim bDiscon As Boolean
                    With EpsonDictionary(ekey)
                        sPoll = .Poll
                        bDiscon = (.Disconnect <> 0)
                    End With
                    stk.Append(FormatCell(JuiTextBox(MyPageId & "d" & loc0.ToString, sIp, "30", "Used for TCP access to Epson ESC/VP21.net projector.  Default port is 3629.  Use :xxxx suffix if other port being used.", LOCAL_HTML), backgrnd(rowspecs), "1", "Left"))
                    stk.Append(FormatCell(JuiTextBox(MyPageId & "e" & loc0.ToString, sPoll, "20", "Interval to request status updates from Epson ESC/VP21.net projector.", LOCAL_HTML), backgrnd(rowspecs), "1", "Left"))
                    stk.Append(FormatCell(JuiCheckbox(MyPageId & "f" & loc0.ToString, "Disconnect", bDiscon, "Disconnect from Epson projector.", LOCAL_HTML), backgrnd(rowspecs), "1", "Left"))
                    rowspecs = (rowspecs + 1) Mod 2
                    stk.Append("</tr>")

                    loc0 += 1
                Next
                'Open up 1 rows for new entries
                stk.Append("<tr>")
                stk.Append(FormatCell(JuiTextBox(MyPageId & "d" & loc0.ToString, "", "30", "Used for TCP access to Epson ESC/VP21.net projector.  Default port is 3629.  Use :xxxx suffix if other port being used.", LOCAL_HTML), backgrnd(rowspecs), "1", "Left"))
                stk.Append(FormatCell(JuiTextBox(MyPageId & "e" & loc0.ToString, "", "20", "Interval to request status updates from Epson ESC/VP21.net projector.", LOCAL_HTML), backgrnd(rowspecs), "1", "Left"))
                stk.Append(FormatCell(JuiCheckbox(MyPageId & "f" & loc0.ToString, "Disconnect", False, "Disconnect from Epson projector.", LOCAL_HTML), backgrnd(rowspecs), "1", "Left"))
                stk.Append("</tr>")

                stk.Append("</table>")
                stk.Append("</td>")
                stk.Append("</table>")

                'page8 done
                .Append(stk.ToString)
                .Append("</div>")
                stk.Clear()


                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page9.tab' id='settings-page9'>")

                'page9 - Executables and resources to montor
                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                stk.Append("<td>")
                stk.Append("<p><table  align='left' frame='void'><tr>")
                stk.Append(FormatCell("Computer Resources to Monitor", "Class=""tableheader"" ", "1", "Left"))

                ' garrResource and gResourceEnabled are read at the same index, so the enabled
                ' array must be at least as long as the resource list. Every checkbox uses the odd
                ' row class and the id suffix j plus the index.
                For idx As Integer = 0 To garrResource.Length - 1
                    stk.Append("</tr><tr>")
                    stk.Append(FormatCell(JuiCheckbox(MyPageId & "j" & idx.ToString, garrResource(idx), gResourceEnabled(idx), "Check to include collection of data for this resource.", LOCAL_HTML), "Class=""tablerowodd"" ", "1", "Left"))
                Next

                stk.Append("</tr></table>")
                stk.Append("</td>")
                stk.Append("</tr><tr>")


                stk.Append("<td>")
                stk.Append("<div id='")
                stk.Append("ExtraProcessDiv")
                stk.Append("'>")
                ' ExtraProcesses supplies its own markup, wrapped in the div ExtraProcessDiv.
                stk.Append(ExtraProcesses())
                stk.Append("</div>")
                stk.Append("</td>")
                stk.Append("</tr></table>")


                .Append(stk.ToString)
                .Append("</div>")

                'page9 done

                'page10 Hunter Douglas PowerView
                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page10.tab' id='settings-page10'>")

                ' stk was not cleared after page 9 was copied, so it is cleared here, after the
                ' page 10 div has been opened, before any page 10 markup is built.
                stk.Clear()

                'page10 Hunter Douglas PowerView
                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                stk.Append("<td>")
                stk.Append("<p><table  align='left' frame='void'><tr>")
                stk.Append(FormatCell("Hunter Douglas PowerView Gen2 & Gen3", "Class=""tableheader"" ", "2", "Left"))
                stk.Append("</tr><tr>")

                stk.Append(FormatCell("Hub IP Address", backgrnd(rowspecs), "1", "Left"))
                stk.Append(FormatCell(JuiTextBox(MyPageId & "p0", gPowerViewIP, "60", "IP address of PowerView hub. e.g. 192.168.100.200", LOCAL_HTML), backgrnd(rowspecs), "1", "Left"))
                stk.Append("</tr><tr>")

                stk.Append(FormatCell("Status Update Interval (ms)", backgrnd(rowspecs), "1", "Left"))
                stk.Append(FormatCell(JuiTextBox(MyPageId & "p1", gPowerViewInterval.ToString, "60", "Status update query interval (milliseconds).", LOCAL_HTML), backgrnd(rowspecs), "1", "Left"))

                stk.Append("</tr><tr>")

                stk.Append(FormatCell("Equipment Generation", backgrnd(rowspecs), "1", "Left"))
                ' The radio lists Gen3 first and Gen2 second, and gPowerViewURL picks the selected
                ' choice.
                stk.Append(FormatCell(JuiRadio(MyPageId & "p2", {"Gen3", "Gen2"}, gPowerViewURL, "Select between Gen2 and Gen3 for equipment being used.", LOCAL_HTML), backgrnd(rowspecs), "1", "Left"))

                ' rowspecs is toggled only once, after all three rows, so those rows share one
                ' shading class.
                rowspecs = (rowspecs + 1) Mod 2

                stk.Append("</td>")
                stk.Append("</tr></table>")
                stk.Append("</td>")
                stk.Append("</tr></table>")


                .Append(stk.ToString)
                .Append("</div>")

                'page10 done
                'page11 aps access 
                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page11.tab' id='settings-page11'>")

                stk.Clear()

                'page11 APS
                stk.Append("<p><table  width='1200'  align='left' frame='void'><tr>")
                stk.Append("<td>")
                stk.Append("<p><table  align='left' frame='void'><tr>")
                stk.Append(FormatCell("Command Line Application APS access", "Class=""tableheader"" ", "2", "Left"))
                stk.Append("</tr><tr>")

                stk.Append(FormatCell("apsaccess Path", backgrnd(rowspecs), "1", "Left"))
                ' The path and interval boxes use ids n0 and n1 and are prefilled from
                ' gAPSCommandPath and gAPSCommandInterval.
                stk.Append(FormatCell(JuiTextBox(MyPageId & "n0", gAPSCommandPath, "60", "Full path to apsaccess executable. e.g. C:\Program Files\APS\apsaccess.exe", LOCAL_HTML), backgrnd(rowspecs), "1", "Left"))
                stk.Append("</tr><tr>")

                stk.Append(FormatCell("Execution Interval (ms)", backgrnd(rowspecs), "1", "Left"))
                stk.Append(FormatCell(JuiTextBox(MyPageId & "n1", gAPSCommandInterval.ToString, "60", "Execution interval (milliseconds).", LOCAL_HTML), backgrnd(rowspecs), "1", "Left"))

                rowspecs = (rowspecs + 1) Mod 2

                stk.Append("</td>")
                stk.Append("</tr></table>")
                stk.Append("</td>")
                stk.Append("</tr></table>")


                .Append(stk.ToString)
                .Append("</div>")
                'page11 done

            End With


        Catch ex As Exception
            ' The exception is logged and not rethrown, so the caller gets no error and sees only
            ' the partial markup already in fsg.
            hsWritelogEx(PLUGIN_NAME, "Local FormatScreen ", ex)
        End Try

    End Sub


End Class
