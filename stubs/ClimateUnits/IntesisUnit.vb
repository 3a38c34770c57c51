' Stand-in for an Intesis WMP air-conditioner interface: CRLF text lines over TCP port 3310 (ID, INFO, GET, SET, PING).
Imports System.Text

''' <summary>
''' Keeps the unit's channel-1 functions (ONOFF, MODE, SETPTEMP, FANSP, VANEUD, VANELR, AMBTEMP). GET,1:NAME
''' answers CHN,1:NAME,VALUE; SET,1:NAME,VALUE answers ACK and the changed CHN line, or ERR for an unknown
''' function or value.
''' </summary>
Public Class IntesisUnit
    Inherits UnitTcp

    Public Const PORT As Integer = 3310
    Private ReadOnly sAddress As String
    ''' <summary>
    ''' AMBTEMP never changes here, since SET refuses it and nothing else writes it, while a real
    ''' unit's ambient reading follows the room.
    ''' </summary>
    Private ReadOnly oFunctions As New Dictionary(Of String, String) From {
        {"ONOFF", "OFF"}, {"MODE", "AUTO"}, {"SETPTEMP", "220"}, {"FANSP", "AUTO"}, {"VANEUD", "AUTO"}, {"VANELR", "AUTO"}, {"AMBTEMP", "235"}}
    Private ReadOnly oValues As New Dictionary(Of String, String()) From {
        {"ONOFF", {"ON", "OFF"}}, {"MODE", {"AUTO", "HEAT", "DRY", "FAN", "COOL"}}, {"FANSP", {"AUTO", "1", "2", "3", "4", "5"}},
        {"VANEUD", {"AUTO", "UP", "DOWN", "SWING"}}, {"VANELR", {"AUTO", "LEFT", "RIGHT", "SWING"}}}

    Public Sub New(sAddressIn As String, Optional iPort As Integer = PORT)
        MyBase.New(sAddressIn, iPort)
        sAddress = sAddressIn
    End Sub

    Public Function [Function](sName As String) As String
        SyncLock Me
            Return oFunctions(sName)
        End SyncLock
    End Function

    Protected Overrides Function Answer(aBuffer As List(Of Byte)) As Byte()
        Dim sb As New StringBuilder
        Do
            Dim sText As String = Encoding.ASCII.GetString(aBuffer.ToArray)
            Dim i As Integer = sText.IndexOf(vbCrLf)
            If i < 0 Then Exit Do
            aBuffer.RemoveRange(0, i + 2)
            Dim sLine As String = sText.Substring(0, i).Trim
            If sLine <> "" Then sb.Append(Reply(sLine) & vbCrLf)
        Loop
        Return Encoding.ASCII.GetBytes(sb.ToString)
    End Function

    Private Function Reply(sLine As String) As String
        Dim sUpper As String = sLine.ToUpper
        ' The MAC and the signal strength in ID and PONG are fixed here, where a real unit reports
        ' its own.
        If sUpper = "ID" Then Return "ID:DK-RC-WMP-1,CC3F1D03A1B2," & sAddress & ",ASCII,v1.3.3,-52"
        If sUpper = "INFO" Then Return "INFO:RUNVERSION,1.3.3" & vbCrLf & "INFO:CLOUDSTATUS,AUTH"
        If sUpper = "PING" Then Return "PONG,-52"
        Dim i As Integer = sUpper.IndexOf(":"c)
        If i < 0 Then Return "ERR"
        Dim sCommand As String = sUpper.Substring(0, i)
        Dim asArgs() As String = sUpper.Substring(i + 1).Split(","c)
        If sCommand = "GET,1" Then
            If asArgs(0) = "*" Then Return String.Join(vbCrLf, oFunctions.Select(Function(k) "CHN,1:" & k.Key & "," & k.Value))
            If oFunctions.ContainsKey(asArgs(0)) Then Return "CHN,1:" & asArgs(0) & "," & oFunctions(asArgs(0))
        ElseIf sCommand = "SET,1" AndAlso asArgs.Length = 2 AndAlso oFunctions.ContainsKey(asArgs(0)) AndAlso asArgs(0) <> "AMBTEMP" Then
            Dim iTemp As Integer
            If If(oValues.ContainsKey(asArgs(0)), oValues(asArgs(0)).Contains(asArgs(1)), Integer.TryParse(asArgs(1), iTemp) AndAlso iTemp >= 100 AndAlso iTemp <= 350) Then
                oFunctions(asArgs(0)) = asArgs(1)
                Return "ACK" & vbCrLf & "CHN,1:" & asArgs(0) & "," & asArgs(1)
            End If
        End If
        Return "ERR"
    End Function

End Class
