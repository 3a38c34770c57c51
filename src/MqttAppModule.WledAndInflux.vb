' Polls a WLED controller's JSON state over HTTP and copies its values into matching MqttReport
' entries and HomeSeer features. It also builds the control feature for HTTP URL devices, supplies
' colour, icon and credential helpers, and runs commands against an external database. The WLED
' code looks up reports in MQTTReceiveDictionary by topic. For each hit it sets Payload, IsDirty
' and LastDate, and it pushes a HomeSeer value only when Accept is set. SetupHttpTopics creates or
' reuses a control report keyed by the URL, then rebuilds its VGP items as HomeSeer buttons and
' graphics. InfluxQueueRequest and InfluxThread form a producer and consumer pair sharing
' InfluxQueue and the oInfluxQueueWaiting signal, and ExecuteInflux sends commands to InfluxDB,
' MySQL or SQL Server according to gExternalDatabase.
Imports System.IO
Imports System.Net
Imports System.Text

Imports System.Security
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.Jui.Views
Imports HomeSeer.Jui.Types
Imports HomeSeer.Web

Imports System.Reflection
Imports VALNEVIA.MqttReport

Partial Module MqttAppModule

    ''' <summary>
    ''' Also sent as the User-Agent of every InfluxDB request made by ExecuteInflux.
    ''' </summary>
    Public Const IFACE_NAME As String = "branelorMQTT"
    ''' <summary>
    ''' Log name used for the database thread and ExecuteInflux entries.
    ''' </summary>
    Public Const PLUGIN_DEBUG As String = "branelorMQTT Debug"


    'Dictionaries

    Public Sub UpdateWLEDSegmentStatus(sWLEDControllerTopic As String, sIP As String)
        ' Fetches the controller state once and reads it in two passes: the top-level keys through
        ' GetJSONItem, then each segment by scanning the raw text with InStr. Topics are built as
        ' controller topic, slash, suffix, e.g. "wled/g:Brightness". Only reports already present
        ' in MQTTReceiveDictionary are updated; nothing is created here.
        Dim oConnector As New RestConnector()
        Dim xResponse = oConnector.SubmitGet("http://" & sIP & "/json/state", "")
        Dim index As Integer
        ' sSubform and sKey are parallel arrays: the JSON key at position i of sKey feeds the
        ' topic suffix at position i of sSubform, so both must keep the same length and order.
        Dim sSubform = {"g:OffOn", "g:Brightness", "v:ps", "v:pl"}
        Dim sKey = {"on", "bri", "ps", "pl"}
        Dim sState, sSubTopic As String
        Dim x As MqttReport, dValue As Double, ref As Integer
        For index = 0 To sKey.Length - 1
            sState = hsCommon.GetJSONItem(sKey(index), xResponse)
            ' An empty result is treated as a missing key, and that topic is left untouched.
            If sState <> "" Then
                sSubTopic = sWLEDControllerTopic & "/" & sSubform(index)
                Dim s = New MqttReport
                If MQTTReceiveDictionary.TryGetValue(sSubTopic, s) Then
                    x = s
                    Select Case index
                        ' Index 0 is the on key: the text "true" becomes payload "ON" with value
                        ' 1, and anything else becomes "OFF" with value 0.
                        Case 0 : If sState = "true" Then sState = "ON" : dValue = 1 Else sState = "OFF" : dValue = 0
                        Case Else
                            ' Double.MaxValue marks a value that IsNumeric rejects; the check
                            ' below then skips the update and leaves that report as it was, while
                            ' "bri":128 gives 128.
                            If IsNumeric(sState) Then dValue = CDbl(sState) Else dValue = Double.MaxValue
                    End Select
                    If dValue <> Double.MaxValue Then
                        x.Payload = sState
                        x.IsDirty = True
                        x.LastDate = Now
                        ' Only the HomeSeer feature update depends on Accept, and only if the ref
                        ' still exists; Payload and LastDate were already changed above.
                        If x.Accept Then
                            ref = x.Ref
                            If hs.DoesRefExist(ref) Then
                                hs.UpdateFeatureValueByRef(ref, dValue)
                            End If
                        End If
                    End If
                    x = Nothing
                End If
            End If
        Next
        ' "on":true,"bri":128,"seg":[]}
        ' Start of "seg":[] 
        ' {"id":0,"start":0,"stop":256,"len":256,"col":[[255,170,0],[0,0,255],[255,255,255]],"on":true,"frz":false,"cct":127,"set":0,"n":"","fx":56,"sx":128,"ix":40,"pal":0,"sel":true,"rev":false,"mi":false}],"transition":7,"ps":-1,"pl":-1,"nl":{"on":false,"dur":60,"fade":true,"mode":1},"udpn":{"send":false,"recv":true},"lor":0,"mainseg":0}
        index = InStr(xResponse, """seg"":", CompareMethod.Binary)
        ' Without a "seg" key there is no segment data, and the method ends after the top-level
        ' pass.
        If index = 0 Then Return
        index += 10
        ' Segments are numbered 1 to 10 in the topic, one per "id": entry found in order. A
        ' missing marker at any step returns from the whole method, so a controller with fewer
        ' segments ends the loop early, and nothing after a cut-short segment is read.
        For s As Integer = 1 To 10
            Dim eItem = New MqttReport
            Dim segmentTopic = sWLEDControllerTopic & "/" & s.ToString
            Dim iEnd As Integer = InStr(index, xResponse, """id"":", CompareMethod.Binary)
            If iEnd = 0 Then Return
            index = InStr(iEnd, xResponse, """on"":", CompareMethod.Binary)
            If index = 0 Then Return
            index += 5 ''start of on value
            If MQTTReceiveDictionary.TryGetValue(segmentTopic & "/g:OffOn", eItem) Then
                x = eItem
                ' InStr results are 1-based, so index - 1 is the 0-based offset of the value's
                ' first character. Only that character is tested: "t" means ON, anything else OFF.
                If xResponse.Substring(index - 1, 1) = "t" Then
                    x.Payload = "ON"
                    dValue = 1
                Else
                    x.Payload = "OFF"
                    dValue = 0
                End If
                x.IsDirty = True
                x.LastDate = Now
                If x.Accept Then
                    ref = x.Ref
                    If hs.DoesRefExist(ref) Then
                        hs.UpdateFeatureValueByRef(ref, dValue)
                    End If
                End If
                x = Nothing
            End If

            index = InStr(index, xResponse, """bri"":", CompareMethod.Binary)
            If index = 0 Then Return
            ' Skipping the six characters of "bri": puts index on the first digit. The value then
            ' runs to the next comma, so for "bri":128, the text taken is "128".
            index += 6
            eItem = New MqttReport
            If MQTTReceiveDictionary.TryGetValue(segmentTopic & "/g:Brightness", eItem) Then
                x = eItem
                iEnd = InStr(index, xResponse, ",", CompareMethod.Binary)
                If iEnd = 0 Then Return
                sState = xResponse.Substring(index - 1, iEnd - index)
                x.Payload = sState
                x.IsDirty = True
                x.LastDate = Now
                If x.Accept Then SetDeviceValueString(eItem)

                x = Nothing

            End If
            ' If no brightness report exists, iEnd still holds the "id": position, so the colour
            ' search starts from there instead of after the brightness value.
            index = iEnd
            ''start of colour array
            index = InStr(index, xResponse, """col"":", CompareMethod.Binary)
            If index = 0 Then Return
            ' Adding 8 passes the six characters of "col": and the two opening brackets, so index
            ' lands on the first number of the first colour.
            index += 8
            ' The first closing bracket ends the first colour only, so sState holds e.g.
            ' "255,170,0", and the segment's other colours are not read.
            iEnd = InStr(index, xResponse, "]", CompareMethod.Binary)
            ''full colour array string
            If iEnd = 0 Then Return
            sState = xResponse.Substring(index - 1, iEnd - index)
            Dim colours As String() = sState.Split(","c)
            ' A four-entry colour such as "255,170,0,40" is passed to the c:WW report as raw text;
            ' three-entry colours skip this report.
            If colours.Length = 4 Then
                eItem = New MqttReport
                If MQTTReceiveDictionary.TryGetValue(segmentTopic & "/c:WW", eItem) Then
                    x = eItem
                    x.Payload = sState
                    x.IsDirty = True
                    x.LastDate = Now
                    If x.Accept Then SetDeviceValueString(eItem)

                    x = Nothing

                End If
            End If
            ''rtp need 3 col
            If colours.Length >= 3 Then
                ' Only the first three entries are used, so a four-entry colour also updates
                ' c:RRGGBB.
                eItem = New MqttReport
                If MQTTReceiveDictionary.TryGetValue(segmentTopic & "/c:RRGGBB", eItem) Then
                    ' The colour is built from the first three entries. For "255,170,0" it gives
                    ' "#FFAA00"; Right pads single hex digits, so 0 becomes "00". CInt throws if
                    ' an entry is not numeric.
                    Dim col As String = "#" & Microsoft.VisualBasic.Right("00" & Hex(CInt(colours(0))), 2) &
                Microsoft.VisualBasic.Right("00" & Hex(CInt(colours(1))), 2) &
                Microsoft.VisualBasic.Right("00" & Hex(CInt(colours(2))), 2)
                    x = eItem
                    x.Payload = col
                    x.IsDirty = True
                    x.LastDate = Now
                    If x.Accept Then SetDeviceValueString(eItem)

                    x = Nothing

                End If
            End If
            ' fx, sx and ix are read in this order, each search starting after the previous value,
            ' so they must appear in the response in the same order.
            Dim aOther As String() = {"fx", "sx", "ix"}
            For oo As Integer = 0 To aOther.Length - 1
                index = iEnd
                index = InStr(index, xResponse, """" & aOther(oo) & """:", CompareMethod.Binary)
                If index = 0 Then Return
                ' Each key with its quotes and colon is five characters, so index lands on the
                ' value's first character and the value runs to the next comma.
                index += 5
                iEnd = InStr(index, xResponse, ",", CompareMethod.Binary)
                If iEnd = 0 Then Return
                sState = xResponse.Substring(index - 1, iEnd - index)
                eItem = New MqttReport
                If MQTTReceiveDictionary.TryGetValue(segmentTopic & "/v:" & aOther(oo), eItem) Then
                    x = eItem
                    x.Payload = sState
                    x.IsDirty = True
                    x.LastDate = Now

                    If x.Accept Then
                        ' fx goes to the feature as a number, with unparsable text stored as 0; sx
                        ' and ix go through SetDeviceValueString with the report itself.
                        If oo = 0 Then
                            Dim d As Double 'Int: Not number in numeric Feature
                            If Double.TryParse(sState, d) = False Then d = 0
                            hs.UpdateFeatureValueByRef(x.Ref, d)
                        Else
                            SetDeviceValueString(eItem)
                        End If

                    End If
                    x = Nothing
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' 'Setup Control Device branelorMQTT/URL/<URL>:Control
    ''' 'Using the URL build the ParentDevice <Title>
    ''' 'The Device Feature Reference
    ''' 
    ''' </summary>
    ''' <param name="sIPin"></param>
    ''' <param name="iProtocol"></param>
    ''' <returns></returns>
    Public Function SetupHttpTopics(sIPin As String, iProtocol As Integer) As MqttReport
        ' Creates the control report for a URL only once. On every call it rebuilds the report's
        ' VGP items, HomeSeer status controls and graphics, so a repeat call with another protocol
        ' replaces the buttons rather than adding to them.
        Try
            If sIPin = "" Then Return Nothing
            Dim sIP As String
            Dim iIndex As Integer = -1
            Dim oReceiveReport As MqttReport
            Dim iPointX As Integer = InStr(sIPin, "//") 'Remove Protocol name and split out Server Name / IP
            Dim sParentFeature As String
            If iPointX > 0 Then sIP = sIPin.Substring(iPointX + 1) Else sIP = sIPin
            sParentFeature = "URL/" & sIP.Replace(":", "-")
            ' The parent device is reused when its name is already registered; otherwise a new one
            ' is created.
            If ParentDictionary.TryGetValue(sParentFeature, iIndex) = False Then
                iIndex = hsCommon.NewParent(sParentFeature)
            End If
            Dim sDeviceWebName As String ' The Control on the URL Device
            sDeviceWebName = sParentFeature & ":Control"
            Dim oEventURL = New MqttReport
            'Add Control Device
            'Change from a VGP to Detailed Control Type
            If MQTTReceiveDictionary.TryGetValue(sDeviceWebName, oEventURL) = False Then
                oEventURL = New MqttReport
                With oEventURL
                    .Init()
                    .Source = sDeviceWebName
                    ' Protocols up to and including HTTP_UDP get a Send topic; higher values get
                    ' none.
                    If iProtocol <= HTTP_UDP Then
                        .Topic = sDeviceWebName & "/Send"
                    Else
                        .Topic = ""
                    End If
                    .Accept = True
                    .Ref = hsCommon.UseNextVirtualDevice(sDeviceWebName, .Source,
                                                         HTTPURL_GROUP, iIndex, False)
                    .PluginDevice = CInt(Enums.PluginDevice.Field)
                    .StatusType = StatusTypes.Feature
                    ' 2147483631 is Int32.MaxValue with the 16 bit cleared. The result therefore
                    ' has the 256 bit set and the 16 and sign bits cleared, which keeps it in
                    ' Integer range for CInt.
                    .Misc = CInt((DEFAULTMISC Or 256L) And 2147483631L)
                    AddToMQTTRefDictionary(.Ref, sDeviceWebName)
                    MQTTReceiveDictionaryAdd(sDeviceWebName, oEventURL)
                End With
            End If
            oReceiveReport = oEventURL
            With oReceiveReport
                ' Old VGP items are dropped, so the two added below are the only ones, with
                ' Int32.MinValue for the off end and Int32.MaxValue for the on end.
                .ClearVGP()
                Dim v As Double       'Value
                Dim sGraphic As String
                ' Below HTTP_UDP the buttons stop and start polling; at HTTP_UDP and above they
                ' close and open.
                If iProtocol < HTTP_UDP Then
                    Dim oVGP = New VGPItem
                    oVGP.MQTTKey = "Stop Polling"
                    oVGP.HSValue = Int32.MinValue
                    oEventURL.AddVGP(oVGP)   'Source of the Event is the Control itself and the Publish Topic
                    oVGP.MQTTKey = "Start Polling"
                    oVGP.HSValue = Int32.MaxValue
                    oEventURL.AddVGP(oVGP)
                Else
                    Dim oVGP = New VGPItem
                    oVGP.MQTTKey = "Close"
                    oVGP.HSValue = Int32.MinValue
                    oEventURL.AddVGP(oVGP)   'Source of the Event is the Control itself and the Publish Topic
                    oVGP.MQTTKey = "Open"
                    oVGP.HSValue = Int32.MaxValue
                    oEventURL.AddVGP(oVGP)

                End If
                ' The topic is set again so that a report reused from the dictionary follows the
                ' protocol passed in this call.
                If iProtocol <= HTTP_UDP Then
                    .Topic = sDeviceWebName & "/Send"
                Else
                    .Topic = ""
                End If
                hs.UpdatePropertyByRef(.Ref, HomeSeer.PluginSdk.Devices.EProperty.Misc, CUInt(oEventURL.Misc))
                If iProtocol <= HTTP_UDP Then
                    TextType(.Ref, CBool(.Topic <> ""))
                Else
                    hs.ClearStatusControlsByRef(.Ref)
                End If
                Dim sOptions = {"off.gif", "on.gif"}
                Dim sStatusURL As String = "images/HomeSeer/status/"
                ' Graphics are cleared before the loop, so graphics from earlier calls do not
                ' remain beside the new ones.
                hs.ClearStatusGraphicsByRef(.Ref)

                For Each kvp As KeyValuePair(Of String, VGPItem) In oEventURL.GetVGP
                    Dim c As New StatusControl(EControlType.Button)
                    v = kvp.Value.HSValue
                    ' Only a value equal to SERIALCLOSE gets the Off use and off.gif; every other
                    ' value becomes an On button with on.gif.
                    If v = SERIALCLOSE Then  'ONLY TRUE FOR HTTP Boolean or PULSE
                        c.ControlUse = EControlUse.Off
                        sGraphic = "off.gif"
                    Else
                        c.ControlUse = EControlUse.On
                        sGraphic = "on.gif"
                    End If
                    c.IsRange = False
                    c.TargetValue = v
                    ' HSStatus, when set, overrides the VGP key as the button label.
                    If kvp.Value.HSStatus <> "" Then
                        c.Label = kvp.Value.HSStatus
                    Else
                        c.Label = kvp.Key
                    End If
                    hs.AddStatusControlToFeature(.Ref, c)
                    Dim g As New StatusGraphic(sStatusURL & sGraphic, v, "")
                    hs.AddStatusGraphicToFeature(.Ref, g)
                Next
            End With
            ' The report is persisted before it is returned. Any exception is logged and the
            ' caller gets Nothing, the same as for empty input.
            Database.SaveReceive(oEventURL)
            Return oEventURL

        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SetupHttpTopics", ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads the last six characters as RRGGBB hex, so a leading "#" is ignored: "#FFAA00" gives
    ''' {"r":255,"g":170,"b":0}. Shorter input gives all zeros, and non-hex digits make
    ''' Convert.ToInt32 throw a FormatException.
    ''' </summary>
    Public Function RgbToRgb(sRGB As String) As String

        Dim iLen As Integer = sRGB.Length
        If iLen >= 6 Then
            Dim R As Integer = Convert.ToInt32(sRGB.Substring(iLen - 6, 2), 16)
            Dim G As Integer = Convert.ToInt32(sRGB.Substring(iLen - 4, 2), 16)
            Dim B As Integer = Convert.ToInt32(sRGB.Substring(iLen - 2, 2), 16)
            Return "{""r"":" & R.ToString & ",""g"":" & G.ToString & ",""b"":" & B.ToString & "}"
        End If
        Return "{""r"":" & "0" & ",""g"":" & "0" & ",""b"":" & "0" & "}"
    End Function
    ''' <summary>
    ''' Adds twelve graphics in bands ten wide, each ending at .999999 so neighbouring bands meet
    ''' without overlap. For example, 22.3 selects Thermometer-20, anything below 5 Thermometer-00,
    ''' and 105 or more Thermometer-110.
    ''' </summary>
    Public Sub ThermometerIcons(reference As Integer)
        Dim sURL As String = "/images/HomeSeer/status/"
        hs.AddStatusGraphicToFeature(reference, New StatusGraphic($"{sURL}Thermometer-00.png", Int32.MinValue, 4.999999))
        hs.AddStatusGraphicToFeature(reference, New StatusGraphic($"{sURL}Thermometer-10.png", 5, 14.999999))
        hs.AddStatusGraphicToFeature(reference, New StatusGraphic($"{sURL}Thermometer-20.png", 15, 24.999999))
        hs.AddStatusGraphicToFeature(reference, New StatusGraphic($"{sURL}Thermometer-30.png", 25, 34.999999))
        hs.AddStatusGraphicToFeature(reference, New StatusGraphic($"{sURL}Thermometer-40.png", 35, 44.999999))
        hs.AddStatusGraphicToFeature(reference, New StatusGraphic($"{sURL}Thermometer-50.png", 45, 54.999999))
        hs.AddStatusGraphicToFeature(reference, New StatusGraphic($"{sURL}Thermometer-60.png", 55, 64.999999))
        hs.AddStatusGraphicToFeature(reference, New StatusGraphic($"{sURL}Thermometer-70.png", 65, 74.999999))
        hs.AddStatusGraphicToFeature(reference, New StatusGraphic($"{sURL}Thermometer-80.png", 75, 84.999999))
        hs.AddStatusGraphicToFeature(reference, New StatusGraphic($"{sURL}Thermometer-90.png", 85, 94.999999))
        hs.AddStatusGraphicToFeature(reference, New StatusGraphic($"{sURL}Thermometer-100.png", 95, 104.999999))
        hs.AddStatusGraphicToFeature(reference, New StatusGraphic($"{sURL}Thermometer-110.png", 105, Int32.MaxValue))
    End Sub
    ''' <summary>
    ''' Splits 0 to 100 into five ranges centred on 0, 25, 50, 75 and 100, with edges at the
    ''' midpoints: 40 falls in 37.5 to 62.499999 and shows battery_50. Values below 0 or above 100
    ''' match no graphic.
    ''' </summary>
    Public Sub BatteryIcons(reference As Integer)
        Dim sUrl As String = "/images/HomeSeer/status/"
        Dim vRange = New ValueRange(0, 12.4999999) With {.Prefix = "", .Suffix = " %", .DecimalPlaces = 0}
        Dim sGraphic As New HomeSeer.PluginSdk.Devices.StatusGraphic($"{sUrl}battery_0.png", vRange) _
            With {.IsRange = True, .TargetRange = vRange}
        hs.AddStatusGraphicToFeature(reference, sGraphic)

        vRange = New ValueRange(12.5, 37.499999) With {.Prefix = "", .Suffix = " %", .DecimalPlaces = 0}
        sGraphic = New HomeSeer.PluginSdk.Devices.StatusGraphic($"{sUrl}battery_25.png", vRange) _
            With {.IsRange = True, .TargetRange = vRange}
        hs.AddStatusGraphicToFeature(reference, sGraphic)

        vRange = New ValueRange(37.5, 62.499999) With {.Prefix = "", .Suffix = " %", .DecimalPlaces = 0}
        sGraphic = New HomeSeer.PluginSdk.Devices.StatusGraphic($"{sUrl}battery_50.png", vRange) _
            With {.IsRange = True, .TargetRange = vRange}
        hs.AddStatusGraphicToFeature(reference, sGraphic)

        vRange = New ValueRange(62.5, 87.499999) With {.Prefix = "", .Suffix = " %", .DecimalPlaces = 0}
        sGraphic = New HomeSeer.PluginSdk.Devices.StatusGraphic($"{sUrl}battery_75.png", vRange) _
            With {.IsRange = True, .TargetRange = vRange}
        hs.AddStatusGraphicToFeature(reference, sGraphic)

        vRange = New ValueRange(87.5, 100.0) With {.Prefix = "", .Suffix = " %", .DecimalPlaces = 0}
        sGraphic = New HomeSeer.PluginSdk.Devices.StatusGraphic($"{sUrl}battery_100.png", vRange) _
            With {.IsRange = True, .TargetRange = vRange}
        hs.AddStatusGraphicToFeature(reference, sGraphic)

    End Sub

    ''' <summary>
    ''' Takes the low three bytes as red, green and blue in two-digit uppercase hex without a
    ''' leading "#": 16755200 gives "FFAA00". The masks drop the top byte.
    ''' </summary>
    Public Function DecimalToRGB(iColor As Integer) As String
        Dim sb As StringBuilder = New StringBuilder()
        sb.Append(((iColor >> 16) And &HFF).ToString("X2"))
        sb.Append(((iColor >> 8) And &HFF).ToString("X2"))
        sb.Append((iColor And &HFF).ToString("X2"))

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Left-pads with zeros and keeps the last six characters, so short or prefixed input still
    ''' parses. "AA00" becomes "00AA00" and returns "0:170:0", "#FFAA00" returns "255:170:0", and
    ''' empty input returns "0:0:0".
    ''' </summary>
    Public Function RGBtoR_G_B(sRGBIn As String) As String

        Dim iLen As Integer = 6

        Dim big As String = "000000" & sRGBIn

        Dim small As String = big.Substring(big.Length - 6, 6)
        Dim R As Integer = Convert.ToInt32(small.Substring(iLen - 6, 2), 16)
        Dim G As Integer = Convert.ToInt32(small.Substring(iLen - 4, 2), 16)
        Dim B As Integer = Convert.ToInt32(small.Substring(iLen - 2, 2), 16)
        Return R.ToString & ":" & G.ToString & ":" & B.ToString
    End Function
    ''' <summary>
    ''' Returns the 32-character uppercase hex MD5 of the ASCII bytes of input. Characters outside
    ''' ASCII are encoded as "?" before hashing, and Nothing or empty input returns an empty string.
    ''' </summary>
    Public Function CreateMD5Hash(input As String) As String
        ' Convert the input string to a byte array and compute the hash.
        If input = "" Then Return ""
        Dim md5 As System.Security.Cryptography.MD5 =
            System.Security.Cryptography.MD5.Create()
        Dim inputBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(input)
        Dim hash As Byte() = md5.ComputeHash(inputBytes)

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sb As New System.Text.StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        For i As Integer = 0 To hash.Length - 1
            sb.Append(hash(i).ToString("X2"))
        Next i

        ' Return the hexadecimal string.
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Expects sHeader as "user:password" and registers it for Basic authentication on that URI.
    ''' Anything that does not split into exactly two parts, such as a password containing a colon,
    ''' returns Nothing, and an invalid url makes the Uri constructor throw.
    ''' </summary>
    Public Function BasicCredentials(url As String, sHeader As String) As CredentialCache
        Dim asplit = sHeader.Trim.Split(":"c)
        If asplit.Length = 2 Then
            Dim mycache As New CredentialCache
            Dim ncCredential As New NetworkCredential(asplit(0).Trim, asplit(1).Trim)
            mycache.Add(New Uri(url), "Basic", ncCredential)
            Return mycache
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds an Authorization header value: user "a" and password "b" give "a:b", Base64 "YTpi",
    ''' and the result "Basic YTpi". ASCII encoding turns non-ASCII characters into "?".
    ''' </summary>
    Public Function BasicAuthentication(username As String, password As String) As String
        Dim svcCredentials As String = Convert.ToBase64String(
          System.Text.Encoding.ASCII.GetBytes(
             String.Format("{0}:{1}", username, password)))
        Return String.Format("Basic {0}", svcCredentials)

    End Function

    ''' <summary>
    ''' Producer side of the database writer: queues a row of ref, field and value under the queue's
    ''' SyncRoot, then signals InfluxThread. When InfluxQueue is Nothing, the row is dropped with no
    ''' log entry.
    ''' </summary>
    Public Sub InfluxQueueRequest(iRef As Integer, sField As String, sValue As String)

        Dim oRow As String()
        oRow = {iRef.ToString, sField, sValue}
        If Not (InfluxQueue Is Nothing) Then
            SyncLock InfluxQueue.SyncRoot

                InfluxQueue.Enqueue(oRow)

            End SyncLock
            oInfluxQueueWaiting.Set()   ''Tell Thread to wakeup and write these queued records

        End If
    End Sub
    ''' <summary>
    ''' Consumer loop that takes one row per pass under the lock and passes it to WriteInflux
    ''' outside the lock, so producers are not held during the write. It waits on
    ''' oInfluxQueueWaiting only when the queue is empty, and ends once gShutdown is true and
    ''' control is past the wait. An exception at any step ends the loop, is logged, and finishes
    ''' the thread.
    ''' </summary>
    Private Sub InfluxThread()
        Console.WriteLine("External Database Write Thread Started")
        hsCommon.hsWritelog(MqttAppModule.PLUGIN_DEBUG, "External Database Write Thread Started")
        Try
            Do While Not gShutdown
                ''Drain the queue
                If InfluxQueue.Count > 0 Then
                    Dim oRow As String()

                    SyncLock InfluxQueue.SyncRoot
                        oRow = CType(InfluxQueue.Dequeue, String())
                    End SyncLock
                    WriteInflux(oRow)
                End If
                ''Sleep unless gShutdown
                If InfluxQueue.Count = 0 AndAlso Not gShutdown Then oInfluxQueueWaiting.WaitOne()  ''Wait for an event
            Loop
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "InfluxThread", ex)
        End Try
        hsCommon.hsWritelog(PLUGIN_DEBUG, "External Database Write Thread Shutdown")

    End Sub
    ''' <summary>
    ''' Runs sSQL against the store chosen by gExternalDatabase. For both InfluxDB options, the text
    ''' is POSTed as UTF-8 to gInfluxURI with a five-second timeout, plus the token header when
    ''' gInfluxToken is set. The MySQL and SQL Server branches pass the command to Database and
    ''' return the string form of its result.
    ''' </summary>
    Public Function ExecuteInflux(sSQL As String) As String
        Dim nRecords As String = Nothing
        Dim sResponse As String = ""
        If gExternalDatabase = ExternalDatabaseOption.InfluxDB OrElse gExternalDatabase = ExternalDatabaseOption.InfluxDB2 Then
            Dim data As Byte()
            Dim request As HttpWebRequest
            Dim response As HttpWebResponse = Nothing
            Dim reqStream As Stream = Nothing

            data = System.Text.Encoding.UTF8.GetBytes(sSQL)

            request = CType(WebRequest.Create(gInfluxURI), HttpWebRequest)
            hsCommon.hsWritelog(PLUGIN_DEBUG, $"InfluxDB Execute URI {gInfluxURI.ToString} command {sSQL}")
            request.Method = "POST"
            request.Timeout = 5000
            If gInfluxToken <> "" Then
                Dim wcHeaders = New WebHeaderCollection
                wcHeaders.Add(Database.InfluxHeader(gInfluxToken))
                request.Headers = wcHeaders

            End If
            request.UserAgent = IFACE_NAME
            ' With Expect100Continue off, the body is sent at once without waiting for a 100
            ' Continue reply.
            request.ServicePoint.Expect100Continue = False
            request.Accept = "*/*"
            Dim sError = ""

            ' ContentLength must match the bytes written below, so it is taken from the encoded
            ' array, not from the string length.
            request.ContentLength = data.Length
            Try
                reqStream = request.GetRequestStream()
                If reqStream IsNot Nothing Then reqStream.Write(data, 0, data.Length)
            Catch ex As Exception
                hsCommon.hsWritelogEx(PLUGIN_DEBUG, "InfluxDB Write Request Error ", ex)
                sError = ex.Message
            Finally
                If reqStream IsNot Nothing Then
                    reqStream.Close()
                Else
                    If sError = "" Then
                        sError = "InfluxDB Execute Stream is Null"
                        hsCommon.hsWritelog(PLUGIN_DEBUG, sError)
                    End If
                End If
                ' sResponse now carries the write error text, or is empty when the body was
                ' written.
                sResponse = sError 'The request message was successfully forwarded to a server
            End Try

            ' The response is read only when the body was written without error.
            If sError = "" Then
                Try
                    ' HttpWebRequest raises a WebException for error statuses, so those land in
                    ' the Catch. The status check below covers other successful codes such as 200,
                    ' whose body is logged.
                    response = CType(request.GetResponse, HttpWebResponse)
                    If response Is Nothing Then
                        hsCommon.hsWritelog(PLUGIN_DEBUG, "InfluxDB Execute No Response")
                    Else
                        If response.StatusCode <> HttpStatusCode.NoContent Then
                            Using sr As StreamReader = New StreamReader(
                            response.GetResponseStream())
                                sResponse = sr.ReadToEnd()
                            End Using
                            hsCommon.hsWritelog(PLUGIN_DEBUG, $"InfluxDB Execute Response Unexpected Status {response.StatusCode.ToString} {sResponse}")
                        End If
                    End If
                Catch ex As Exception
                    hsCommon.hsWritelogEx(PLUGIN_DEBUG, "InfluxDB Execute Request Error ", ex)
                    sError = ex.Message
                    ' gInfluxErrorCount limits this second, more detailed log entry to the first
                    ' two failures; it is not reset here.
                    If gInfluxErrorCount < 2 Then
                        hsCommon.hsWritelogEx(PLUGIN_DEBUG, $"InfluxDB Execute Response Error for {gInfluxBucket} {gInfluxOrg}", ex)
                        gInfluxErrorCount += 1
                    End If

                Finally
                    ' The response is closed and disposed whenever one was received, whatever the
                    ' outcome.
                    If response Is Nothing Then
                        hsCommon.hsWritelog(PLUGIN_DEBUG, $"InfluxDB Execute Finally no Response {sError}")
                    Else
                        response.Close()
                        response.Dispose()
                    End If
                    If sError <> "" Then
                        hsCommon.hsWritelog(PLUGIN_DEBUG, $"InfluxDB Execute Finally {sError}, Queue Depth ={InfluxQueue.Count.ToString}")
                        sResponse = sError
                    End If

                    sResponse = sError
                End Try

            End If
        ElseIf gExternalDatabase = ExternalDatabaseOption.MySQL Then
            nRecords = Database.MySQLExecuteCommand(sSQL).ToString


        ElseIf gExternalDatabase = ExternalDatabaseOption.SQLServer Then
            nRecords = Database.SQLServerExecuteCommand(sSQL).ToString

        End If
        ' Only the MySQL and SQL Server branches assign nRecords, so for the InfluxDB options the
        ' result is Nothing and the outcome appears only in the log.
        Return nRecords
    End Function

End Module
