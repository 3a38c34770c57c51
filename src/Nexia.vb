Option Strict Off
Option Explicit On

''' <summary>
''' The Nexia thermostat account. The account work belongs to the Nexia job and throws
''' NotImplementedException until then.
''' </summary>
Public Class Nexia

    Public Sub New()
    End Sub

    Public Sub ActivateNexia()
        Throw New NotImplementedException("Nexia.ActivateNexia")
    End Sub

    Public Sub SendNexiaCommand(ByVal sSource As String, ByVal nValue As Double)
        Throw New NotImplementedException("Nexia.SendNexiaCommand")
    End Sub

End Class
