' Stand-in for a Daikin Wi-Fi air conditioner: /aircon/get_control_info, get_sensor_info, set_control_info and
' set_special_mode over HTTP, and /common/register_terminal for units that only answer registered terminals.
Imports System.Globalization

''' <summary>
''' Keeps the unit's settings (pow, mode, stemp, shum, f_rate, f_dir, adv) and room temperatures, changed
''' only by set requests. A unit made with a key answers /aircon requests only from terminals whose
''' X-Daikin-uuid was registered with that key; others get 403.
''' </summary>
Public Class DaikinUnit
    Implements IDisposable

    Private ReadOnly oHttp As UnitHttp
    Private ReadOnly sKey As String
    Private ReadOnly oTerminals As New HashSet(Of String)
    Private ReadOnly oSettings As New Dictionary(Of String, String) From {
        {"pow", "0"}, {"mode", "3"}, {"adv", ""}, {"stemp", "22.0"}, {"shum", "50"}, {"f_rate", "A"}, {"f_dir", "0"}}

    Public Property InsideTemperature As Double = 24.5
    Public Property OutsideTemperature As Double = 18.0

    Public Sub New(sAddress As String, Optional iPort As Integer = 80, Optional sKeyIn As String = "")
        sKey = sKeyIn
        oHttp = New UnitHttp(sAddress, iPort, AddressOf Answer)
    End Sub

    Public Function Setting(sName As String) As String
        SyncLock oSettings
            Return oSettings(sName)
        End SyncLock
    End Function

    Public ReadOnly Property Terminals As Integer
        Get
            Return oTerminals.Count
        End Get
    End Property

    Private Function Answer(oRequest As UnitRequest) As KeyValuePair(Of String, String)
        Dim sUuid As String = ""
        oRequest.Headers.TryGetValue("x-daikin-uuid", sUuid)
        SyncLock oSettings
            If oRequest.Path = "/common/register_terminal" Then
                If sKey = "" OrElse Not oRequest.Query.ContainsKey("key") OrElse oRequest.Query("key") <> sKey OrElse sUuid = "" Then Return Ok("ret=PARAM NG")
                oTerminals.Add(sUuid)
                Return Ok("ret=OK")
            End If
            If sKey <> "" AndAlso Not oTerminals.Contains(sUuid) Then Return New KeyValuePair(Of String, String)("403 Forbidden", "")
            Select Case oRequest.Path
                Case "/aircon/get_control_info"
                    Return Ok("ret=OK," & String.Join(",", oSettings.Select(Function(k) k.Key & "=" & k.Value)))
                Case "/aircon/get_sensor_info"
                    Return Ok("ret=OK,htemp=" & InsideTemperature.ToString("0.0", CultureInfo.InvariantCulture) & ",hhum=-,otemp=" & OutsideTemperature.ToString("0.0", CultureInfo.InvariantCulture) & ",err=0,cmpfreq=0")
                Case "/aircon/set_control_info"
                    ' A set carries the whole state; a missing setting or an unknown code is refused.
                    Dim q = oRequest.Query
                    For Each sName As String In {"pow", "mode", "stemp", "shum"}
                        If Not q.ContainsKey(sName) Then Return Ok("ret=PARAM NG")
                    Next
                    Dim dTemp As Double
                    If Not {"0", "1"}.Contains(q("pow")) OrElse Not {"0", "1", "2", "3", "4", "6", "7"}.Contains(q("mode")) OrElse
                       Not Double.TryParse(q("stemp"), NumberStyles.Float, CultureInfo.InvariantCulture, dTemp) Then Return Ok("ret=PARAM NG")
                    oSettings("pow") = q("pow")
                    oSettings("mode") = q("mode")
                    oSettings("stemp") = dTemp.ToString("0.0", CultureInfo.InvariantCulture)
                    oSettings("shum") = q("shum")
                    If q.ContainsKey("f_rate") Then oSettings("f_rate") = q("f_rate")
                    If q.ContainsKey("f_dir") Then oSettings("f_dir") = q("f_dir")
                    Return Ok("ret=OK,adv=" & oSettings("adv"))
                Case "/aircon/set_special_mode"
                    ' Powerful is adv 2, economy 12, the streamer 13; switching one off clears adv.
                    Dim q = oRequest.Query
                    If q.ContainsKey("set_spmode") Then
                        oSettings("adv") = If(q("set_spmode") = "0", "", If(q("spmode_kind") = "2", "12", "2"))
                    ElseIf q.ContainsKey("en_streamer") Then
                        oSettings("adv") = If(q("en_streamer") = "1", "13", "")
                    Else
                        Return Ok("ret=PARAM NG")
                    End If
                    Return Ok("ret=OK,adv=" & oSettings("adv"))
            End Select
        End SyncLock
        Return New KeyValuePair(Of String, String)("404 Not Found", "")
    End Function

    Private Shared Function Ok(sBody As String) As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)("200 OK", sBody)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        oHttp.Dispose()
    End Sub

End Class
