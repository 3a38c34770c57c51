' Decides which MQTT report records stay in the displayed lists; each predicate returns True to
' keep a record. The predicates read shared module-level settings: the gShowRejected,
' gShowOnlyAccepted, gShowHomeseerSourced and gShowMQTTSourced flags, the twelve-slot gFilter
' array, the gSearchFilter text and the four-slot gDeviceFilter array. FillSortRecord applies the
' visibility flags and then hands topic matching to FillSortTopic. FillSearchRecord applies the
' same flags and then a regex or plain text search. FillDeviceRecord checks the accept and reject
' state and passes the device reference to FillDeviceSelector, which reads device properties from
' HomeSeer through hs.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Web
Imports HomeSeer.PluginSdk.Devices
Imports Newtonsoft.Json.Linq
Imports MQTTnet

Friend Partial Class MQTTASP
#Region "MQTT HTML pages"
#Region "Sort Filter"

    Private Function FillSortRecord(ByVal oMqttReport As MqttReport) As Boolean
        ' Join concatenates every slot, so the filter counts as active when any one slot is
        ' non-empty; for example, {"", "home", ""} joins to "home".
        Dim bIsFilter As Boolean = Not (Join(gFilter, "") = "")
        With oMqttReport
            If .Reject AndAlso Not gShowRejected Then Return False
            If gShowOnlyAccepted AndAlso Not .Accept Then Return False
            ' When only accepted records are shown, an accepted record skips the source checks.
            ' Otherwise a record with PluginDevice 0 survives only if gShowHomeseerSourced is set,
            ' and one with a nonzero PluginDevice only if gShowMQTTSourced is set.
            If gShowOnlyAccepted AndAlso .Accept Then
            Else
                If Not gShowHomeseerSourced OrElse .PluginDevice <> 0 Then
                    If gShowMQTTSourced AndAlso .PluginDevice Then
                    Else
                        Return False
                    End If
                End If
            End If
            If bIsFilter Then
                ' With a segment filter active, FillSortTopic decides the result, and it applies
                ' the same shellies exclusion itself.
                Return FillSortTopic(oMqttReport)
            End If
            Return .Source <> "shellies/shellies-Online"
        End With
    End Function

#End Region

#Region "Search Filter"

    Private Function FillSearchRecord(ByVal oMqttReport As MqttReport) As Boolean
        ' An empty search keeps the record before any visibility flag is read, so rejected records
        ' are not hidden here when nothing is searched.
        If gSearchFilter = "" Then Return True
        With oMqttReport
            If .Reject AndAlso Not gShowRejected Then Return False
            If gShowOnlyAccepted AndAlso Not .Accept Then Return False
            If gShowOnlyAccepted AndAlso .Accept Then
            Else
                If Not gShowHomeseerSourced OrElse .PluginDevice <> 0 Then
                    If gShowMQTTSourced AndAlso .PluginDevice Then
                    Else
                        Return False
                    End If
                End If
            End If
            Dim oVGP As Dictionary(Of String, VGPItem)

            ' In marker mode the text between "<<" and ">>" is trimmed and used as a pattern;
            ' "<<kitchen>>" gives "kitchen". "<<REGEX(a.b)>>" gives "REGEX(a.b)", and dropping the
            ' six-character prefix and the last character then gives "a.b".
            If gSearchFilter.StartsWith("<<") AndAlso gSearchFilter.EndsWith(">>") Then
                Dim gsearch As String = gSearchFilter.Substring(2, gSearchFilter.Length - 4).Trim
                If gsearch.ToUpper.StartsWith("REGEX(") Then
                    gsearch = gsearch.Substring(6, gsearch.Length - 7)
                End If
                Dim rsearch As Regex = New Regex(gsearch)

                ' The first field that matches returns True, so the order of these checks affects
                ' only how much work is done, not the result.
                If rsearch.Matches(.Source).Count > 0 Then Return True
                If rsearch.Matches(.Topic).Count > 0 Then Return True
                If rsearch.Matches(.Ref.ToString).Count > 0 Then Return True
                If rsearch.Matches(.Payload).Count > 0 Then Return True
                If rsearch.Matches(.Template).Count > 0 Then Return True
                If rsearch.Matches(.Tag).Count > 0 Then Return True
                oVGP = .GetVGP
                If oVGP.Count > 0 Then
                    For Each sVGP As VGPItem In oVGP.Values
                        If rsearch.Matches(sVGP.MQTTKey).Count > 0 Then Return True
                        ' HSStatus and HSControl can be Nothing and are guarded; MQTTKey and
                        ' Transform.Expression are matched without a guard.
                        If sVGP.HSStatus IsNot Nothing AndAlso rsearch.Matches(sVGP.HSStatus).Count > 0 Then Return True
                        If sVGP.HSControl IsNot Nothing AndAlso rsearch.Matches(sVGP.HSControl).Count > 0 Then Return True
                    Next
                End If
                If rsearch.Matches(.Transform.Expression).Count > 0 Then Return True
                Return False
            End If

            ' This is the bare form without markers; the prefix test ignores case, so
            ' "regex(^temp)" yields the pattern "^temp".
            If gSearchFilter.ToUpper.StartsWith("REGEX(") Then
                Dim gsearch As String = gSearchFilter.Substring(6, gSearchFilter.Length - 7)
                Dim rsearch As Regex = New Regex(gsearch)

                If rsearch.Matches(.Source).Count > 0 Then Return True
                If rsearch.Matches(.Topic).Count > 0 Then Return True
                If rsearch.Matches(.Ref.ToString).Count > 0 Then Return True
                If rsearch.Matches(.Payload).Count > 0 Then Return True
                If rsearch.Matches(.Template).Count > 0 Then Return True
                If rsearch.Matches(.Tag).Count > 0 Then Return True
                oVGP = .GetVGP
                If oVGP.Count > 0 Then
                    For Each sVGP As VGPItem In oVGP.Values
                        If rsearch.Matches(sVGP.MQTTKey).Count > 0 Then Return True
                        If sVGP.HSStatus IsNot Nothing AndAlso rsearch.Matches(sVGP.HSStatus).Count > 0 Then Return True
                        If sVGP.HSControl IsNot Nothing AndAlso rsearch.Matches(sVGP.HSControl).Count > 0 Then Return True
                    Next
                End If
                If rsearch.Matches(.Transform.Expression).Count > 0 Then Return True
                Return False
            End If

            ' In plain mode String.Contains is an ordinal, case-sensitive substring test across
            ' the same fields.
            If .Source.Contains(gSearchFilter) Then Return True
            If .Topic.Contains(gSearchFilter) Then Return True
            If .Ref.ToString.Contains(gSearchFilter) Then Return True
            If .Tag.Contains(gSearchFilter) Then Return True
            If .Template.Contains(gSearchFilter) Then Return True
            If .Payload.Contains(gSearchFilter) Then Return True
            oVGP = .GetVGP
            If oVGP.Count > 0 Then
                For Each sVGP As VGPItem In oVGP.Values
                    If sVGP.MQTTKey.Contains(gSearchFilter) Then Return True
                    ' The null-conditional yields Nothing when HSStatus is Nothing, and If treats
                    ' that as False.
                    If sVGP.HSStatus?.Contains(gSearchFilter) Then Return True
                    If sVGP.HSControl?.Contains(gSearchFilter) Then Return True
                Next
            End If
            If .Transform.Expression.Contains(gSearchFilter) Then Return True
        End With
        Return False
    End Function

#End Region

#Region "Sort Topic"

    Private Function FillSortTopic(ByVal oMQTTReport As MqttReport) As Boolean
        With oMQTTReport
            ' Source is tried first (i = 0), then Topic (i = 1); the record is kept as soon as
            ' either one passes every set filter slot.
            For i As Integer = 0 To 1
                Dim bPass As Boolean = True
                Dim sSrc As String
                If i = 0 Then
                    sSrc = .Source
                Else
                    sSrc = .Topic
                End If
                Dim sFullPath As String = sSrc
                If sSrc = "" Then Continue For
                ' InStr is 1-based, so for "a/b:c" it returns 4, and Substring(0, 3) keeps "a/b"
                ' as the path part.
                Dim ndx As Integer = InStr(sSrc, ":")
                If ndx > 0 Then
                    sSrc = sSrc.Substring(0, ndx - 1)
                End If
                Dim aQualifier() As String
                Dim sMAddr As String
                ' Slots 0–5 are compared with the "/" segments of the path part. For
                ' "home/kitchen/light:on:1" with gFilter(0) = "home" and gFilter(6) = "on", the
                ' segments are home, kitchen, light and the address parts are on, 1, so the value
                ' passes.
                For mndx As Integer = 0 To 5
                    If gFilter(mndx) = "" Then Continue For
                    If sSrc = "" Then
                        bPass = False
                        Exit For
                    End If
                    aQualifier = Split(sSrc, "/")
                    ' Resizing to six elements pads shorter paths with Nothing, which VB compares
                    ' equal to "". A set slot beyond the last segment therefore fails, and
                    ' segments past the sixth are dropped.
                    ReDim Preserve aQualifier(5)
                    If gFilter(mndx) <> aQualifier(mndx) Then
                        bPass = False
                        Exit For
                    End If
                Next
                If bPass Then
                    If ndx > 0 Then
                        ' Mid is 1-based, so ndx + 1 starts just after the first colon; for
                        ' "a/b:on:1" the address text is "on:1".
                        sMAddr = Mid(sFullPath, ndx + 1)
                    Else
                        sMAddr = ""
                    End If
                    ' Slots 6–11 are compared with the ":"-separated address parts, with slot 6
                    ' matched against part 0.
                    For mndx As Integer = 6 To 11
                        If gFilter(mndx) = "" Then Continue For
                        If sMAddr = "" Then
                            bPass = False
                            Exit For
                        End If
                        aQualifier = Split(sMAddr, ":")
                        ReDim Preserve aQualifier(5)
                        If gFilter(mndx) <> aQualifier(mndx - 6) Then
                            bPass = False
                            Exit For
                        End If
                    Next
                End If
                If bPass Then
                    ' A passing value still excludes the "shellies/shellies-Online" source, the
                    ' same rule FillSortRecord uses when no filter is set.
                    Return .Source <> "shellies/shellies-Online"
                End If
            Next
        End With
        ' Reached when Source and Topic are both empty or neither matches all set slots.
        Return False
    End Function

#End Region

#Region "Device Filter"

    ''' <summary>
    ''' Filters data from MQTT Report based on Homeseer device information
    ''' @since   1.0.0.10
    ''' </summary>
    ''' <param name="oMqttReport"></param>
    ''' <returns></returns>
    Private Function FillDeviceRecord(ByVal oMqttReport As MqttReport) As Boolean
        ' Only the reject and accept flags apply here; the source flags used by the other filters
        ' are not consulted.
        Dim bIsFilter As Boolean = Not (Join(gDeviceFilter, "") = "")
        With oMqttReport
            If .Reject AndAlso Not gShowRejected Then Return False
            If gShowOnlyAccepted AndAlso Not .Accept Then Return False
            Dim nRef As Integer = .Ref
            ' A Ref of -1 is kept only when no device filter slot is set.
            If nRef = -1 Then
                Return Not bIsFilter
            End If
            Return FillDeviceSelector(nRef)
        End With
    End Function

    ''' <summary>
    ''' Filters device based on Homeseer device data
    ''' </summary>
    ''' <param name="iRef">Homeseer device reference</param>
    ''' <returns>boolean indicating of data can be processed</returns>
    Private Function FillDeviceSelector(ByVal iRef As Integer) As Boolean
        ' With an empty device filter every reference passes, without checking that it exists in
        ' HomeSeer.
        If Join(gDeviceFilter, "") = "" Then Return True
        If Not hs.DoesRefExist(iRef) Then Return False
        ' Each non-empty slot must match exactly: slot 0 the interface instance, slot 1 the
        ' relationship, slot 2 the device type's subtype description and slot 3 the location; the
        ' first mismatch returns False.
        If gDeviceFilter(0) <> "" Then
            If gDeviceFilter(0) <> hs.GetPropertyByRef(iRef, EProperty.InterfaceInstance) Then Return False
        End If
        If gDeviceFilter(1) <> "" Then
            If gDeviceFilter(1) <> hs.GetPropertyByRef(iRef, EProperty.Relationship) Then Return False
        End If
        If gDeviceFilter(2) <> "" Then
            ' The DeviceType property is cast to the SDK's TypeInfo so its SubTypeDescription text
            ' can be compared.
            Dim DeviceTypeInfo = CType(hs.GetPropertyByRef(iRef, EProperty.DeviceType), HomeSeer.PluginSdk.Devices.Identification.TypeInfo)
            If gDeviceFilter(2) <> DeviceTypeInfo.SubTypeDescription Then Return False
        End If
        If gDeviceFilter(3) <> "" Then
            If gDeviceFilter(3) <> hs.GetPropertyByRef(iRef, EProperty.Location) Then Return False
        End If
        Return True
    End Function

#End Region
#End Region

End Class
