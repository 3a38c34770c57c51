' Expands a payload template by replacing each "$$TAG:" marker with text taken from a HomeSeer
' device, the MQTT report passed in, module-wide state (hs, MQTTReceiveDictionary,
' HttpURLDictionary, gCapiValue, gWANIP and others) or the clock, then evaluates any <<...>>
' expressions in the result. The first pass splits on "$$" and rewrites each piece in place. The
' second pass joins the pieces and resolves the expressions innermost first, feeding each one back
' through ExpandedPayload before ApplyExpression. Device-bound tags need a ref that hs knows;
' without one they give empty text or fall back to sCAPI, and any exception returns the input
' unchanged.
Option Strict Off
Option Explicit On

Imports HomeSeer.PluginSdk.Devices

Partial Module MqttAppModule


    ''' <summary>
    ''' sCAPI, when not empty, takes the place of the device value for VALUE, VALUE_EUROPE, STATUS,
    ''' COMMAND and LABEL. A nonzero iEncodeHTML runs the final text through EncodePayload with
    ''' sExceptions. Option Strict Off lets the Object results of hs.GetPropertyByRef be assigned
    ''' straight to String and Double, and lets the integer iEncodeHTML act as a condition.
    ''' </summary>
    Public Function ExpandedPayload(sPayloadIn As String, Optional oMQTT As MqttReport = Nothing, Optional sExceptions As String = "", Optional iEncodeHTML As Integer = 0, Optional sCAPI As String = "") As String

        Try

            Dim sA() As String
            Dim sTag As String
            Dim iPosTag As Integer
            Dim sItem As String
            Dim sValue As String
            Dim sTData As String
            Dim bUnderscore As Boolean
            Dim bURIEncode As Boolean
            Dim iD As Integer
            Dim sFullItem As String

            Dim VGPItems As Dictionary(Of String, VGPItem)

            ' "Temp $$NAME: is $$VALUE:F" splits into "Temp ", "NAME: is " and "VALUE:F". Each
            ' piece after the first begins with a tag, and its text after the colon is kept as
            ' trailing content. The pieces are later joined with no separator, so every "$$"
            ' marker disappears from the output, even one that starts a piece with no tag.
            sA = Split(sPayloadIn, "$$")

            Dim iRef As Integer
            Dim bValid As Boolean
            Dim sContent As String
            Dim sAppend As String

            If oMQTT IsNot Nothing Then
                iRef = oMQTT.Ref
                ' bValid needs at least one "$$" and a ref that hs still knows. Every device
                ' property lookup below is guarded by it.
                bValid = sA.Length > 1 AndAlso hs.DoesRefExist(iRef)
            Else
                bValid = False
                iRef = -1
            End If

            ' The text before the first "$$" is skipped only when bValid is true. Otherwise
            ' element 0 is also parsed, and a colon in it is read as a tag like any other piece.
            Dim iStart As Integer = If(bValid, 1, 0)

            For i As Integer = iStart To sA.Length - 1
                sValue = ""
                sItem = sA(i)
                ' InStr is 1-based, so iPosTag is both the colon's 1-based position and the
                ' 0-based index of the first character after it. That is why Substring(0, iPosTag
                ' - 1) gives the tag and Substring(iPosTag) gives the content.
                iPosTag = InStr(sItem, ":")

                If iPosTag > 0 Then
                    sTag = sItem.Substring(0, iPosTag - 1)
                    sFullItem = sTag
                    sTag = sTag.ToUpper
                    sContent = sItem.Substring(iPosTag)

                    bURIEncode = False
                    bUnderscore = False
                    ' The suffixes are stripped outer first: "_URI_ENCODE" must come last and
                    ' "_UNDERSCORE" before it. "NAME_UNDERSCORE_URI_ENCODE" leaves the tag "NAME"
                    ' with both flags set. A tag of 11 characters or fewer is never checked for
                    ' either suffix.
                    If sTag.Length > 11 Then
                        If sTag.Substring(sTag.Length - 11, 11) = "_URI_ENCODE" Then
                            bURIEncode = True
                            sTag = sTag.Substring(0, sTag.Length - 11)
                        Else
                            bURIEncode = False
                        End If

                        If sTag.Length > 11 AndAlso sTag.Substring(sTag.Length - 11, 11) = "_UNDERSCORE" Then
                            bUnderscore = True
                            sTag = sTag.Substring(0, sTag.Length - 11)
                        Else
                            bUnderscore = False
                        End If
                    End If

                    ' A source is written as "TAG:(source):rest". For "PAYLOAD:(abc):rest",
                    ' iPosTag is 8 and "):" is found at 13. Substring(8, 4) gives "(abc", which
                    ' the Replace calls turn into "abc". iPosX then becomes 14, so Substring(14)
                    ' is "rest". When "):" is missing, iPosX stays 0.
                    Dim iPosX As Integer = InStr(iPosTag + 1, sItem, "):")

                    Dim sSource As String
                    If iPosX > 0 Then  ' (PAYLOAD) is seen - contains OID
                        sSource = sItem.Substring(iPosTag, iPosX - iPosTag - 1)
                        sSource = sSource.Replace("(", "").Replace(")", "").Trim
                        iPosX = iPosX + 1
                    Else
                        sSource = ""
                    End If

                    ' The tag was upper-cased above, so matching ignores case. ROOM_GROUP and
                    ' FLOOR_GROUP are module constants that map to Location and Location2.
                    Select Case sTag
                        Case "NAME"
                            If bValid Then
                                sValue = hs.GetPropertyByRef(iRef, EProperty.Name)
                            Else
                                sValue = ""
                            End If

                        Case "PARENTNAME"
                            If bValid Then
                                sValue = ""
                                ' The name comes from the first associated ref that still exists.
                                ' Refs that no longer exist are skipped, and with no such ref the
                                ' value stays empty.
                                Dim lst As Object = hs.GetPropertyByRef(iRef, EProperty.AssociatedDevices)
                                For Each iRef_parent As Integer In lst
                                    If hs.DoesRefExist(iRef_parent) Then
                                        sValue = hs.GetPropertyByRef(iRef_parent, EProperty.Name)
                                        Exit For
                                    End If
                                Next
                            Else
                                sValue = ""
                            End If

                        Case ROOM_GROUP
                            If bValid Then
                                sValue = hs.GetPropertyByRef(iRef, EProperty.Location)
                            Else
                                sValue = ""
                            End If

                        Case FLOOR_GROUP
                            If bValid Then
                                sValue = hs.GetPropertyByRef(iRef, EProperty.Location2)
                            Else
                                sValue = ""
                            End If

                        Case "TYPE"
                            If bValid Then
                                Dim type As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = hs.GetPropertyByRef(iRef, EProperty.DeviceType)
                                sValue = type.SubTypeDescription
                            Else
                                sValue = ""
                            End If

                        Case "ADDRESS"
                            If bValid Then
                                sValue = hs.GetPropertyByRef(iRef, EProperty.Address)
                            Else
                                sValue = ""
                            End If

                        Case "PARENTREF"
                            If bValid Then
                                sValue = ""
                                Dim lst As Object = hs.GetPropertyByRef(iRef, EProperty.AssociatedDevices)
                                ' Unlike PARENTNAME, this takes the first associated ref without
                                ' checking that it exists.
                                For Each iRef_parent As Integer In lst
                                    sValue = iRef_parent.ToString
                                    Exit For
                                Next
                            Else
                                sValue = ""
                            End If

                        Case "REF"
                            If bValid Then
                                sValue = iRef.ToString
                            Else
                                sValue = ""
                            End If
                        Case "COMPUTER"
                            sValue = gThisComputer
                        Case "CAPIVALUE"
                            ' An empty gCapiValue is reported as "0", so a numeric field in the
                            ' output never ends up blank.
                            If gCapiValue = "" Then
                                sValue = "0"
                            Else
                                sValue = gCapiValue
                            End If
                        Case "CAPISTRING"
                            sValue = gCapiString
                        Case "HSEVENT"
                            sValue = gHSEventParameter
                        Case "INTERFACE"
                            If bValid Then
                                sValue = hs.GetPropertyByRef(iRef, EProperty.Interface)
                            Else
                                sValue = ""
                            End If
                        Case "DEG"
                            sValue = Chr(176)
                        Case "WANIP" ' the Wide Area Net IP address for this computer
                            ' The WAN address is fetched only while gWANIP is empty. SetupWANTimer
                            ' is called once at that point, and later calls reuse the cached
                            ' value.
                            If gWANIP = "" Then
                                gWANIP = WANIP()
                                Call SetupWANTimer()
                            End If
                            sValue = gWANIP
                        Case "UTCYEAR"
                            sValue = Date.UtcNow.Year.ToString
                        Case "UTCMONTH"
                            sValue = Date.UtcNow.Month.ToString
                            ' Single-digit values are padded to two digits, so month 7 becomes
                            ' "07". Year is not padded.
                            If sValue.Length = 1 Then sValue = "0" & sValue
                        Case "UTCDAY"
                            sValue = Date.UtcNow.Day.ToString
                            If sValue.Length = 1 Then sValue = "0" & sValue
                        Case "UTCHOUR"
                            sValue = Date.UtcNow.Hour.ToString
                            If sValue.Length = 1 Then sValue = "0" & sValue
                        Case "UTCMINUTE"
                            sValue = Date.UtcNow.Minute.ToString
                            If sValue.Length = 1 Then sValue = "0" & sValue
                        Case "UTCSECOND"
                            sValue = Date.UtcNow.Second.ToString
                            If sValue.Length = 1 Then sValue = "0" & sValue
                        Case "YEAR"
                            sValue = Now.Year.ToString
                        Case "MONTH"
                            sValue = Now.Month.ToString
                            If sValue.Length = 1 Then sValue = "0" & sValue
                        Case "DAY"
                            sValue = Now.Day.ToString
                            If sValue.Length = 1 Then sValue = "0" & sValue
                        Case "HOUR"
                            sValue = Now.Hour.ToString
                            If sValue.Length = 1 Then sValue = "0" & sValue
                        Case "MINUTE"
                            sValue = Now.Minute.ToString
                            If sValue.Length = 1 Then sValue = "0" & sValue
                        Case "SECOND"
                            sValue = Now.Second.ToString
                            If sValue.Length = 1 Then sValue = "0" & sValue
                        Case "DATE"
                            ' These four tags use the short and long formats of the current
                            ' culture, so their output changes with regional settings.
                            sValue = Now.ToShortDateString
                        Case "TIME"
                            sValue = Now.ToShortTimeString
                        Case "DATEL"
                            sValue = Now.ToLongDateString
                        Case "TIMEL"
                            sValue = Now.ToLongTimeString
                        Case "UNIX"
                            ' Gives the whole seconds since 1970-01-01 UTC, rounded to the nearest
                            ' second. Math.Round with no mode rounds ties to even.
                            sValue = Math.Round((DateTime.UtcNow() - New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds, 0).ToString
                        Case "LASTCHANGE"
                            If bValid Then
                                sValue = hs.GetPropertyByRef(iRef, EProperty.LastChange).ToString
                            Else
                                sValue = ""
                            End If
                        Case "DEVICETYPE"
                            If bValid Then
                                sValue = hs.GetPropertyByRef(iRef, EProperty.DeviceType).ToString
                            Else
                                sValue = ""
                            End If
                        Case "DEVICESUBTYPE"
                            If bValid Then
                                Dim type As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = hs.GetPropertyByRef(iRef, EProperty.DeviceType)
                                sValue = type.SubTypeDescription
                            Else
                                sValue = ""
                            End If
                        Case "JWT" 'JSON Web Token - should be aquired in the login process
                            If sSource = "" Then
                                If oMQTT IsNot Nothing Then
                                    Dim sSourceParts() As String = oMQTT.Source.Split("/"c)
                                    Dim sFind As String = sSourceParts(1).Replace(":", "-")
                                    iD = InStr(sFind, "//")
                                    If iD > 0 Then
                                        sFind = sFind.Substring(iD + 1)
                                    End If

                                    For Each oh As HttpURL In HttpURLDictionary.Values
                                        Dim ohF As String = oh.HttpIP.Replace(":", "-")
                                        iD = InStr(ohF, "//")
                                        If iD > 0 Then
                                            ohF = ohF.Substring(iD + 1)
                                        End If
                                        If ohF = sFind Then
                                            ' found match
                                            sValue = oh.JWT
                                            Exit For
                                        End If
                                    Next

                                End If
                            Else
                                ' The source is first tried as a full MQTTReceiveDictionary key.
                                ' Otherwise the key is rebuilt from oMQTT.Source up to and
                                ' including its first colon, followed by the source: Source
                                ' "a/b:X" with source "c/d" gives "a/b:c/d".
                                If MQTTReceiveDictionary.ContainsKey(sSource) Then
                                    sValue = MQTTReceiveDictionary(sSource).Payload
                                Else
                                    If oMQTT IsNot Nothing AndAlso oMQTT.Source <> "" Then
                                        Dim iP As Integer = InStr(oMQTT.Source, ":")
                                        If iP > 0 Then
                                            Dim sP1 As String = oMQTT.Source.Substring(0, iP)
                                            Dim sP2 As String = sP1 + sSource
                                            If MQTTReceiveDictionary.ContainsKey(sP2) Then
                                                sValue = MQTTReceiveDictionary(sP2).Payload

                                            End If
                                        End If
                                    End If

                                End If
                                ' Source tags need the "(source):" form, because only the text
                                ' after "):" is kept as trailing content.
                                sContent = sItem.Substring(iPosX)
                            End If

                        Case "PAYLOAD"
                            ' Without a source, the incoming report's own payload is used as it
                            ' is.
                            If sSource = "" Then
                                If oMQTT IsNot Nothing Then
                                    sValue = oMQTT.Payload
                                End If
                            Else

                                If MQTTReceiveDictionary.ContainsKey(sSource) Then
                                    sValue = MQTTReceiveDictionary(sSource).Payload
                                Else
                                    If oMQTT IsNot Nothing AndAlso oMQTT.Source <> "" Then
                                        Dim iP As Integer = InStr(oMQTT.Source, ":")
                                        If iP > 0 Then
                                            Dim sP1 As String = oMQTT.Source.Substring(0, iP)
                                            Dim sP2 As String = sP1 + sSource
                                            If MQTTReceiveDictionary.ContainsKey(sP2) Then
                                                sValue = MQTTReceiveDictionary(sP2).Payload

                                            End If
                                        End If
                                    End If

                                End If
                                sContent = sItem.Substring(iPosX)
                            End If

                        Case "PAYLOAD_EUROPE"
                            If sSource = "" Then
                                If oMQTT IsNot Nothing Then
                                    sValue = oMQTT.Payload
                                End If
                            Else

                                If MQTTReceiveDictionary.ContainsKey(sSource) Then
                                    sValue = MQTTReceiveDictionary(sSource).Payload
                                Else
                                    If oMQTT IsNot Nothing AndAlso oMQTT.Source <> "" Then
                                        Dim iP As Integer = InStr(oMQTT.Source, ":")
                                        If iP > 0 Then
                                            Dim sP1 As String = oMQTT.Source.Substring(0, iP)
                                            Dim sP2 As String = sP1 + sSource
                                            If MQTTReceiveDictionary.ContainsKey(sP2) Then
                                                sValue = MQTTReceiveDictionary(sP2).Payload

                                            End If
                                        End If
                                    End If

                                End If
                                sContent = sItem.Substring(iPosX)
                            End If

                            ' The same lookup as PAYLOAD, then decimal commas are turned into
                            ' dots, so "21,5" becomes "21.5".
                            sValue = sValue.Replace(",", ".")

                        Case "SECRETKEY" ' the secret key to open a broker:port tcp connection
                            Dim sSourceH As String
                            Dim iPortH As Integer
                            If oMQTT IsNot Nothing Then
                                If oMQTT.Source.StartsWith("URL/") Then
                                    sSourceH = oMQTT.Source.Substring(4)
                                    iD = InStr(sSourceH, ":")
                                    If iD > 0 Then
                                        sSourceH = sSourceH.Substring(0, iD - 1)
                                    End If
                                    iD = InStr(sSourceH, "-")
                                    If iD > 0 Then
                                        iPortH = InStr(iD + 1, sSourceH, ".")
                                        If iPortH > 0 Then
                                            sSourceH = sSourceH.Substring(0, iPortH - 1)
                                        End If
                                        sSourceH = sSourceH.Substring(0, iD - 1) + ":" + sSourceH.Substring(iD)
                                    Else
                                        iD = InStrRev(sSourceH, ".")
                                        If iD > 0 Then
                                            sSourceH = sSourceH.Substring(0, iD - 1)
                                        End If
                                    End If

                                    For Each it As KeyValuePair(Of String, HttpURL) In HttpURLDictionary
                                        Dim ohFull As String = it.Value.HttpIP
                                        iD = InStr(ohFull, "//")
                                        Dim ohF As String
                                        If iD > 0 Then
                                            ohF = ohFull.Substring(iD + 1)
                                        Else
                                            ohF = ohFull
                                        End If
                                        If ohF = sSourceH Then
                                            sValue = it.Value.HttpUserPass
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If

                        Case "TOPIC"

                            Dim iE As Integer
                            If oMQTT IsNot Nothing Then
                                sValue = oMQTT.Source
                                If sValue <> "" Then
                                    ' The topic is the part of Source before its first colon, so
                                    ' "home/temp:x" gives "home/temp".
                                    iE = InStr(sValue, ":")
                                    If iE > 0 Then
                                        sValue = sValue.Substring(0, iE - 1)
                                    End If
                                End If
                            End If

                        Case "TAG"

                            If oMQTT IsNot Nothing Then
                                sValue = oMQTT.Tag
                            End If
                        Case "TASMOTACMND"
                            Dim iE As Integer
                            If oMQTT IsNot Nothing Then
                                sValue = oMQTT.Source
                                If sValue <> "" Then
                                    iE = InStr(sValue, ":")
                                    If iE > 0 Then
                                        sValue = sValue.Substring(0, iE - 1)
                                    End If

                                    Dim ssParts As String() = Split(sValue, "/")
                                    Dim sFirst As String = ssParts(0).ToLower

                                    ' The topic before the colon is turned into a command topic. A
                                    ' first segment of "stat" or "tele", in any case, is replaced
                                    ' by "cmnd": "stat/sonoff/POWER" becomes "cmnd/sonoff/POWER".
                                    If sFirst = "stat" Or sFirst = "tele" Then
                                        ssParts(0) = "cmnd"
                                    Else
                                        ' Otherwise the array grows by one, the last segment moves
                                        ' into the new slot and "cmnd" takes its old place, so
                                        ' "a/b" becomes "a/cmnd/b".
                                        ReDim Preserve ssParts(ssParts.Length)
                                        ssParts(ssParts.Length - 1) = ssParts(ssParts.Length - 2)
                                        ssParts(ssParts.Length - 2) = "cmnd"
                                    End If
                                    sValue = Join(ssParts, "/")
                                End If
                            End If

                        Case "VSP" ' Value String Pair
                            If bValid AndAlso oMQTT IsNot Nothing Then
                                ' CInt rounds the device value to the nearest integer, with ties
                                ' going to even. The key of the first VGP entry whose HSValue
                                ' equals it is returned, and with no match the value stays empty.
                                Dim iV As Integer = CInt(hs.GetPropertyByRef(iRef, EProperty.Value))
                                VGPItems = oMQTT.GetVGP
                                For Each kvp As KeyValuePair(Of String, VGPItem) In VGPItems
                                    If kvp.Value.HSValue = iV Then
                                        sValue = kvp.Key
                                        Exit For
                                    End If
                                Next
                            End If

                        Case "VALUE"
                            ' A non-empty sCAPI always wins. Otherwise the live device value is
                            ' used when bValid, and the result is empty when it is not.
                            If sCAPI = "" Then
                                If bValid Then
                                    sValue = hs.GetPropertyByRef(iRef, EProperty.Value).ToString
                                Else
                                    sValue = sCAPI
                                End If
                            Else
                                sValue = sCAPI
                            End If
                        Case "VALUE_EUROPE"
                            If sCAPI = "" Then
                                If bValid Then
                                    sValue = hs.GetPropertyByRef(iRef, EProperty.Value).ToString
                                Else
                                    sValue = sCAPI
                                End If
                            Else
                                sValue = sCAPI
                            End If
                            sValue = sValue.Replace(",", ".")
                        Case "STRING"
                            If bValid Then
                                sValue = hsCommon.hsDeviceString(iRef)

                            Else
                                sValue = ""
                            End If
                        Case "STATUS"

                            If bValid Then
                                ' With a numeric sCAPI, the label comes from the VGP entry for
                                ' that value rather than the device's current value, and it needs
                                ' oMQTT. A non-numeric or empty sCAPI uses the status control for
                                ' the live value. When bValid is false, sCAPI is returned as it
                                ' is.
                                If IsNumeric(sCAPI) Then
                                    If oMQTT IsNot Nothing Then
                                        Dim iV As Integer = CInt(sCAPI)
                                        VGPItems = oMQTT.GetVGP
                                        For Each kvp As KeyValuePair(Of String, VGPItem) In VGPItems
                                            If kvp.Value.HSValue = iV Then
                                                sValue = kvp.Value.HSStatus
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Else
                                    Dim scS As HomeSeer.PluginSdk.Devices.Controls.StatusControl = hs.GetStatusControlForValue(iRef, hs.GetPropertyByRef(iRef, EProperty.Value))
                                    If scS IsNot Nothing Then sValue = scS.Label
                                End If
                            Else
                                sValue = sCAPI
                            End If

                        Case "COMMAND"

                            If bValid Then
                                ' Same lookup as STATUS, but for a numeric sCAPI the VGP HSControl
                                ' text is returned instead of HSStatus.
                                If IsNumeric(sCAPI) Then
                                    If oMQTT IsNot Nothing Then
                                        Dim iV As Integer = CInt(sCAPI)
                                        VGPItems = oMQTT.GetVGP
                                        For Each kvp As KeyValuePair(Of String, VGPItem) In VGPItems
                                            If kvp.Value.HSValue = iV Then
                                                sValue = kvp.Value.HSControl
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Else
                                    Dim scC As HomeSeer.PluginSdk.Devices.Controls.StatusControl = hs.GetStatusControlForValue(iRef, hs.GetPropertyByRef(iRef, EProperty.Value))
                                    If scC IsNot Nothing Then sValue = scC.Label
                                End If
                            Else
                                sValue = sCAPI
                            End If

                        Case "LABEL"

                            If bValid Then
                                If IsNumeric(sCAPI) Then
                                    ' A numeric sCAPI is looked up as a Double against the
                                    ' device's status controls. Otherwise the live value is used,
                                    ' and no matching control gives empty text.
                                    Dim iV As Double = CDbl(sCAPI)
                                    Dim sc As HomeSeer.PluginSdk.Devices.Controls.StatusControl = hs.GetStatusControlForValue(iRef, iV)
                                    If sc IsNot Nothing Then
                                        sValue = sc.Label
                                    Else
                                        sValue = ""
                                    End If
                                Else
                                    Dim dValue As Double = hs.GetPropertyByRef(iRef, EProperty.Value)
                                    Dim sc As HomeSeer.PluginSdk.Devices.Controls.StatusControl = hs.GetStatusControlForValue(iRef, dValue)
                                    If sc IsNot Nothing Then
                                        sValue = sc.Label
                                    Else
                                        sValue = ""
                                    End If
                                End If

                            Else
                                sValue = sCAPI
                            End If

                        Case "DVA"

                            ' The feature is found by the address given as the source. A ref of -1
                            ' gives "0".
                            Dim iDVA As Integer = hs.GetFeatureByAddress(sSource).Ref
                            If iDVA <> -1 Then
                                sValue = hs.GetPropertyByRef(iDVA, EProperty.Value).ToString
                            Else
                                sValue = "0"
                            End If
                            sContent = sItem.Substring(iPosX)

                        Case "TIMER"

                            ' These tags only log a message and expand to empty text, while
                            ' keeping the text after "(source):".
                            hsCommon.hsWritelog(PLUGIN_NAME, "Timer manipulation is not supported in HS4")
                            sValue = ""

                            sContent = sItem.Substring(iPosX)

                        Case "COUNTER"

                            hsCommon.hsWritelog(PLUGIN_NAME, "Counter manipulation is not supported in HS4")
                            sValue = ""

                            sContent = sItem.Substring(iPosX)

                        Case "DVR"

                            ' The source must be a numeric device ref. A non-numeric source or an
                            ' unknown ref gives "0".
                            If IsNumeric(sSource) Then
                                Dim srefdev As Integer = CInt(sSource)
                                If hs.DoesRefExist(srefdev) Then
                                    sValue = hs.GetPropertyByRef(srefdev, EProperty.Value).ToString
                                Else
                                    sValue = "0"
                                End If
                            Else
                                sValue = "0" ' shouldn't happen
                            End If

                            sContent = sItem.Substring(iPosX)

                        Case "DTA"

                            ' Gives the feature's status string, found by address. A ref of -1
                            ' gives empty text.
                            Dim iDTA As Integer = hs.GetFeatureByAddress(sSource).Ref
                            If iDTA <> -1 Then
                                sValue = hs.GetPropertyByRef(iDTA, EProperty.StatusString)
                            Else
                                sValue = ""
                            End If
                            sContent = sItem.Substring(iPosX)

                        Case "DTR"

                            ' Gives the status string for a numeric device ref. A non-numeric
                            ' source or an unknown ref gives empty text.
                            If IsNumeric(sSource) Then
                                Dim srefdev As Integer = CInt(sSource)
                                If hs.DoesRefExist(srefdev) Then
                                    sValue = hs.GetPropertyByRef(srefdev, EProperty.StatusString)
                                Else
                                    sValue = ""
                                End If
                            Else
                                sValue = ""
                            End If
                            sContent = sItem.Substring(iPosX)

                        Case "DSA"

                            ' Gives the status control label for the addressed feature's current
                            ' value. With no matching control, the value stays empty.
                            Dim iDSA As Integer = hs.GetFeatureByAddress(sSource).Ref
                            If iDSA <> -1 Then
                                Dim scA As HomeSeer.PluginSdk.Devices.Controls.StatusControl = hs.GetStatusControlForValue(iDSA, hs.GetPropertyByRef(iDSA, EProperty.Value))
                                If scA IsNot Nothing Then sValue = scA.Label
                            Else
                                sValue = ""
                            End If
                            sContent = sItem.Substring(iPosX)

                        Case "DSR"

                            ' Same as DSA, but with a numeric device ref as the source.
                            If IsNumeric(sSource) Then
                                Dim srefdev As Integer = CInt(sSource)
                                If hs.DoesRefExist(srefdev) Then
                                    Dim scR As HomeSeer.PluginSdk.Devices.Controls.StatusControl = hs.GetStatusControlForValue(srefdev, hs.GetPropertyByRef(srefdev, EProperty.Value))
                                    If scR IsNot Nothing Then sValue = scR.Label
                                Else
                                    sValue = ""
                                End If
                            Else
                                sValue = ""
                            End If
                            sContent = sItem.Substring(iPosX)

                        Case Else
                            ' An unknown tag is put back as its original-case text plus the colon,
                            ' so "12:30" passes through unchanged, minus only the "$$".
                            sValue = sFullItem + ":"
                    End Select

                    If bUnderscore Then
                        ' Applied after the lookup, so spaces in any tag's value become
                        ' underscores: "Living Room" becomes "Living_Room".
                        sValue = Replace(sValue, " ", "_")
                    End If

                    ' The piece is rewritten in place, so the Join below keeps the pieces in their
                    ' original order.
                    sA(i) = sValue + sContent
                End If

            Next

            sTData = ""
            sAppend = Join(sA, "")

            iPosTag = 1
            Dim oPos As New Stack(Of Integer)
            Dim sCAPINumeric As String
            ' A numeric sCAPI has decimal commas turned into dots before it is passed into each
            ' expression's expansion, so "3,5" becomes "3.5".
            If IsNumeric(sCAPI) Then
                sCAPINumeric = sCAPI.Replace(",", ".")
            Else
                sCAPINumeric = sCAPI
            End If

            Dim bDone As Boolean = False
            Do Until bDone
                ' Each pass of the outer loop starts again from the first "<<" left in the text.
                ' It ends when none is left, or when a "<<" has no closing ">>" after it.
                iPosTag = InStr(sAppend, "<<")
                If iPosTag = 0 Then Exit Do
                Do
                    ' Searching from iPosTag + 2 starts just past the "<<". If no ">>" follows,
                    ' bDone ends all expression handling, and the rest of the text is left as it
                    ' is.
                    Dim iEndLit As Integer = InStr(iPosTag + 2, sAppend, ">>")
                    If iEndLit = 0 Then
                        bDone = True
                        Exit Do
                    End If
                    Dim iStartLit As Integer = InStr(iPosTag + 2, sAppend, "<<")
                    ' A "<<" found before the closer means nesting. The outer start is pushed on
                    ' the stack and the inner one is handled first.
                    If iStartLit <> 0 AndAlso iStartLit < iEndLit Then
                        oPos.Push(iPosTag)
                        iPosTag = iStartLit
                    Else
                        ' iPosTag is 1-based, so 0-based index iPosTag + 1 is the first character
                        ' after "<<". The length runs up to the ">>": for "<<2*3>>" at position 1,
                        ' this takes "2*3".
                        Dim sStep As String = sAppend.Substring(iPosTag + 1, iEndLit - iPosTag - 2)
                        ' The expression text is expanded again with no HTML encoding before
                        ' ApplyExpression. A Nothing result is treated as empty text.
                        Dim oTest As Object = ApplyExpression(ExpandedPayload(sStep, oMQTT, "", 0, sCAPINumeric))
                        If oTest Is Nothing Then oTest = ""
                        ' The whole "<<...>>" is replaced by the result. For "a<<1+<<2*3>>>>b", if
                        ' the inner result is R, the text becomes "a<<1+R>>b".
                        sAppend = sAppend.Substring(0, iPosTag - 1) + oTest.ToString + sAppend.Substring(iEndLit + 1)
                        ' The parent's start is still valid because the replacement lay after it.
                        ' Popping resumes the outer expression so that it sees the inner result.
                        ' With an empty stack, the scan starts again from the beginning.
                        If oPos.Count = 0 Then Exit Do
                        iPosTag = oPos.Pop
                    End If

                Loop

            Loop

            ExpandedPayload = sTData + sAppend

            ' Encoding runs last, so expression results and tag values are encoded along with the
            ' rest of the text.
            If iEncodeHTML Then
                ExpandedPayload = EncodePayload(ExpandedPayload, sExceptions, iEncodeHTML)
            End If

        Catch ex As Exception
            ' On any exception, the error is logged and the untouched input is returned, so a
            ' caller never gets partial expansion.
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "ExpandPayload" & sPayloadIn, ex)
            ExpandedPayload = sPayloadIn
        End Try

    End Function

End Module
