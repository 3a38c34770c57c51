' Stand-in for an Epson projector on ESC/VP.net (TCP port 3629): the 16-byte session handshake, then ESC/VP21
' commands ending in CR ("PWR ON", "SOURCE 30") and queries ("PWR?" answered "PWR=01").
Imports System.Text

''' <summary>
''' Keeps the projector's settings. Every answer ends with the ":" prompt, the handshake's included; a set
''' command or query it does not know is answered "ERR", a set command it takes only with the prompt. NUL bytes between commands are skipped.
''' </summary>
Public Class EpsonProjector
    Inherits UnitTcp

    Public Const PORT As Integer = 3629
    Private Const HANDSHAKE As String = "ESC/VP.net"
    Private ReadOnly oSettings As New Dictionary(Of String, String) From {
        {"PWR", "04"}, {"SOURCE", "30"}, {"ASPECT", "00"}, {"CMODE", "06"}, {"MUTE", "OFF"}, {"VOL", "10"}, {"LAMP", "1200"}, {"ERR", "00"}}
    Private ReadOnly oSources As New Dictionary(Of String, String) From {{"30", "HDMI1"}, {"A0", "HDMI2"}, {"41", "Video"}}

    Public Sub New(sAddress As String, Optional iPort As Integer = PORT)
        MyBase.New(sAddress, iPort)
    End Sub

    Public Function Setting(sName As String) As String
        SyncLock Me
            Return oSettings(sName)
        End SyncLock
    End Function

    Protected Overrides Function Answer(aBuffer As List(Of Byte)) As Byte()
        Dim sb As New StringBuilder
        Do
            While aBuffer.Count > 0 AndAlso aBuffer(0) = 0
                aBuffer.RemoveAt(0)
            End While
            Dim sText As String = Encoding.ASCII.GetString(aBuffer.ToArray)
            If sText.StartsWith(HANDSHAKE) Then
                ' Protocol 0x10, type 0x03 (connect), status 0x20 (OK), no headers.
                If aBuffer.Count < 16 Then Exit Do
                aBuffer.RemoveRange(0, 16)
                sb.Append(HANDSHAKE & Chr(&H10) & Chr(3) & Chr(0) & Chr(0) & Chr(&H20) & Chr(0) & ":")
                Continue Do
            End If
            Dim i As Integer = sText.IndexOf(vbCr)
            If i < 0 Then Exit Do
            aBuffer.RemoveRange(0, i + 1)
            Dim sReply As String = Reply(sText.Substring(0, i).Trim.ToUpper)
            sb.Append(If(sReply = "", ":", sReply & vbCr & ":"))
        Loop
        Return Encoding.ASCII.GetBytes(sb.ToString)
    End Function

    Private Function Reply(sCommand As String) As String
        If sCommand = "SOURCELIST?" Then Return "SOURCELIST=" & String.Join(" ", oSources.Select(Function(k) k.Key & " " & k.Value))
        If sCommand.EndsWith("?") AndAlso oSettings.ContainsKey(sCommand.TrimEnd("?"c)) Then Return sCommand.TrimEnd("?"c) & "=" & oSettings(sCommand.TrimEnd("?"c))
        Dim asParts() As String = sCommand.Split(" "c)
        If asParts.Length <> 2 Then Return "ERR"
        Dim sValue As String = asParts(1)
        Select Case asParts(0)
            Case "PWR"
                If sValue <> "ON" AndAlso sValue <> "OFF" Then Return "ERR"
                oSettings("PWR") = If(sValue = "ON", "01", "04")
            Case "MUTE"
                If sValue <> "ON" AndAlso sValue <> "OFF" Then Return "ERR"
                oSettings("MUTE") = sValue
            Case "SOURCE"
                If Not oSources.ContainsKey(sValue) Then Return "ERR"
                oSettings("SOURCE") = sValue
            Case "ASPECT", "CMODE", "VOL"
                Dim iValue As Integer
                If Not Integer.TryParse(sValue, Globalization.NumberStyles.HexNumber, Nothing, iValue) Then Return "ERR"
                oSettings(asParts(0)) = sValue
            Case Else
                Return "ERR"
        End Select
        Return ""
    End Function

End Class
