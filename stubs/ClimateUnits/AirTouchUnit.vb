' Stand-in for an AirTouch AC controller: binary frames over TCP port 9200 (0x55 0x55 preamble, Modbus CRC16).
Imports System.Text

''' <summary>
''' Answers the names request (type 0x1F) with one 26-byte record per unit and the status request (type 0xC0,
''' sub-type 0x23) with one 10-byte group per unit; a control frame (sub-type 0x22) changes the unit named in
''' its low nibble and is answered with the status. A frame with a wrong CRC is dropped.
''' </summary>
Public Class AirTouchUnit
    Inherits UnitTcp

    Public Const PORT As Integer = 9200

    ''' <summary>One air conditioner: power state, mode, fan, setpoint (wire value, degrees*10-100), room temperature.</summary>
    Public Class AC
        Public Name As String
        Public Power As Integer = 0
        Public Mode As Integer = 4
        Public Fan As Integer = 0
        Public Setpoint As Integer = 140
        Public Temperature As Double = 23.0
    End Class

    Public ReadOnly Units As New List(Of AC)

    Public Sub New(sAddress As String, asNames() As String, Optional iPort As Integer = PORT)
        MyBase.New(sAddress, iPort)
        For Each sName As String In asNames
            Units.Add(New AC With {.Name = sName})
        Next
    End Sub

    Public Shared Function Crc(aBytes() As Byte) As Byte()
        Dim iCrc As Integer = &HFFFF
        For Each b As Byte In aBytes
            iCrc = iCrc Xor b
            For j As Integer = 1 To 8
                iCrc = If((iCrc And 1) <> 0, (iCrc >> 1) Xor &HA001, iCrc >> 1)
            Next
        Next
        Return {CByte(iCrc >> 8), CByte(iCrc And &HFF)}
    End Function

    Protected Overrides Function Answer(aBuffer As List(Of Byte)) As Byte()
        Dim aReply As New List(Of Byte)
        Do
            ' Anything before the preamble is noise.
            While aBuffer.Count >= 2 AndAlso Not (aBuffer(0) = &H55 AndAlso aBuffer(1) = &H55)
                aBuffer.RemoveAt(0)
            End While
            If aBuffer.Count < 8 Then Exit Do
            Dim iLength As Integer = aBuffer(6) * 256 + aBuffer(7)
            If aBuffer.Count < 10 + iLength Then Exit Do
            Dim aBody() As Byte = aBuffer.Skip(2).Take(6 + iLength).ToArray
            Dim aCrc() As Byte = aBuffer.Skip(8 + iLength).Take(2).ToArray
            aBuffer.RemoveRange(0, 10 + iLength)
            If Not Crc(aBody).SequenceEqual(aCrc) Then Continue Do
            Dim aData() As Byte = aBody.Skip(6).ToArray
            If aBody(3) = &H1F AndAlso aData.Length >= 2 AndAlso aData(0) = &HFF AndAlso aData(1) = &H11 Then
                aReply.AddRange(Names(aBody))
            ElseIf aBody(3) = &HC0 AndAlso aData.Length >= 8 AndAlso aData(0) = &H23 Then
                aReply.AddRange(Status(aBody))
            ElseIf aBody(3) = &HC0 AndAlso aData.Length >= 12 AndAlso aData(0) = &H22 Then
                Control(aData.Skip(8).Take(4).ToArray)
                aReply.AddRange(Status(aBody))
            End If
        Loop
        Return aReply.ToArray
    End Function

    ''' <summary>Power (high nibble) 1 toggles, 2 off, 3 on, 4 away, 5 sleep, 15 unchanged; mode and fan 15 unchanged; setpoint only with 0x40.</summary>
    Private Sub Control(aGroup() As Byte)
        Dim iUnit As Integer = aGroup(0) And &HF
        If iUnit >= Units.Count Then Exit Sub
        Dim o As AC = Units(iUnit)
        Select Case aGroup(0) >> 4
            Case 1 : o.Power = If(o.Power = 1, 0, 1)
            Case 2 : o.Power = 0
            Case 3 : o.Power = 1
            Case 4 : o.Power = 3
            Case 5 : o.Power = 5
        End Select
        If (aGroup(1) >> 4) <= 4 Then o.Mode = aGroup(1) >> 4
        If (aGroup(1) And &HF) <= 6 Then o.Fan = aGroup(1) And &HF
        If aGroup(2) = &H40 Then o.Setpoint = aGroup(3)
    End Sub

    Private Function Frame(aRequest() As Byte, aData As List(Of Byte)) As Byte()
        Dim aBody As New List(Of Byte) From {aRequest(1), aRequest(0), aRequest(2), aRequest(3), CByte(aData.Count >> 8), CByte(aData.Count And &HFF)}
        aBody.AddRange(aData)
        Dim aFrame As New List(Of Byte) From {&H55, &H55}
        aFrame.AddRange(aBody)
        aFrame.AddRange(Crc(aBody.ToArray))
        Return aFrame.ToArray
    End Function

    Private Function Names(aRequest() As Byte) As Byte()
        Dim aData As New List(Of Byte) From {&HFF, &H11}
        For i As Integer = 0 To Units.Count - 1
            aData.Add(CByte(i))
            aData.Add(24)
            Dim aName(23) As Byte
            Encoding.ASCII.GetBytes(Units(i).Name, 0, Math.Min(16, Units(i).Name.Length), aName, 0)
            aData.AddRange(aName)
        Next
        Return Frame(aRequest, aData)
    End Function

    Private Function Status(aRequest() As Byte) As Byte()
        Dim aData As New List(Of Byte) From {&H23, 0, 0, 0, 10, CByte(Units.Count >> 8), CByte(Units.Count And &HFF), 0}
        For i As Integer = 0 To Units.Count - 1
            Dim o As AC = Units(i)
            Dim iTemp As Integer = CInt(o.Temperature * 10) + 500
            aData.AddRange({CByte(o.Power << 4 Or i), CByte(o.Mode << 4 Or o.Fan), CByte(o.Setpoint), 0, CByte(iTemp >> 8), CByte(iTemp And &HFF), 0, 0, 0, 0})
        Next
        Return Frame(aRequest, aData)
    End Function

End Class
