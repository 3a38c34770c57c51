Friend Class Lock
    Private tokenLocked As Boolean

    ''' <summary>
    ''' Checks every 10 ms for up to 1000 tries, about ten seconds, then returns.
    ''' </summary>
    Public Sub dl()

        Dim iCount As Integer
        For iCount = 1 To 1000
            If tokenLocked = False Then
                tokenLocked = True
                Exit Sub
            Else
                System.Threading.Thread.Sleep(10)
            End If
        Next
    End Sub
    Public Sub Unlock()
        tokenLocked = False
    End Sub
End Class
