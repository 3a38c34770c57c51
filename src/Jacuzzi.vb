' Declares the handler signatures for connection and message-received events, and names two serial
' device types with the hex strings that mark the start and end of their packets.
Imports System.IO.Ports
Imports System.Web
Imports Newtonsoft.Json

Public Delegate Sub ConnectionEventHandler(sender As Object, e As ConnectionEventArgs)
Public Delegate Sub MessageReceivedEventHandler(sender As Object, e As MessageReceivedEventArgs)

Public Module SerialModule
    Public Const LD2410C As String = "LD2410C"
    Public Const JACUZZI As String = "Jacuzzi"

    Public Const LD2410CPACKETSTART As String = "F4F3F2F1"
    Public Const LD2410CPACKETEND As String = "F8F7F6F5"

    Public Const JACUZZIPACKETSTART As String = "7E"
    Public Const JACUZZIPACKETEND As String = "7E"
End Module
