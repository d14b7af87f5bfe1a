Namespace Threading
    ''' <summary>
    ''' A named lock that the thread holding it may take again (each Lock needs its own Unlock).
    ''' Lock waits at most the timeout given to the constructor, then throws TimeoutException.
    ''' </summary>
    Friend Class [SyncLock]
        Private ReadOnly _name As String
        Private ReadOnly _timeout As Integer
        Private ReadOnly _gate As New Object

        Friend Sub New(ByVal name As String, ByVal timeoutMilliseconds As Integer)
            _name = name
            _timeout = timeoutMilliseconds
        End Sub

        ''' <summary>Takes the lock; dispose the returned token to release it.</summary>
        Friend Function Lock() As LockToken
            If Not System.Threading.Monitor.TryEnter(_gate, _timeout) Then
                Throw New TimeoutException("Timed out after " & _timeout & " ms waiting for: " & _name)
            End If
            Return New LockToken(Me)
        End Function

        Friend Sub Unlock()
            System.Threading.Monitor.Exit(_gate)
        End Sub
    End Class
End Namespace
