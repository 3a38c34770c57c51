Option Strict Off
Option Explicit On

''' <summary>
''' The PowerView shade hub at gPowerViewIP. The hub work belongs to the PowerView job and throws
''' NotImplementedException until then.
''' </summary>
Public Class PowerView

    Public Sub New()
    End Sub

    Public Sub SendCommand(ByVal sSource As String, ByVal nValue As Double)
        Throw New NotImplementedException("PowerView.SendCommand")
    End Sub

    Public Sub Shutdown()
        Throw New NotImplementedException("PowerView.Shutdown")
    End Sub

End Class
