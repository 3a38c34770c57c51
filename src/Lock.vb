''' <summary>
''' Guards a shared flag. dl polls up to 1000 times, waiting 10 ms between tries, and sets the flag
''' under tokenSync once it is clear. Unlock clears the flag.
''' </summary>
Friend Class Lock
    Private tokenLocked As Boolean
    Private ReadOnly tokenSync As New Object

    Public Sub dl()

        Dim iCount As Integer
        For iCount = 1 To 1000
            SyncLock tokenSync
                If tokenLocked = False Then
                    tokenLocked = True
                    Exit Sub
                End If
            End SyncLock
            System.Threading.Thread.Sleep(10)
        Next
    End Sub
    Public Sub Unlock()
        tokenLocked = False
    End Sub
End Class
