Namespace Threading
    ''' <summary>
    ''' A named lock that the thread holding it may take again (each Lock needs its own Unlock).
    ''' Waiting threads get it in the order they asked, so a thread that releases and takes it again
    ''' at once goes behind them. Lock waits at most the timeout given to the constructor, then
    ''' throws TimeoutException.
    ''' </summary>
    Friend Class [SyncLock]
        Private ReadOnly _name As String
        Private ReadOnly _timeout As Integer
        Private ReadOnly _gate As New Object
        Private ReadOnly _waiting As New LinkedList(Of System.Threading.Thread)
        Private _owner As System.Threading.Thread
        Private _depth As Integer

        Friend Sub New(ByVal name As String, ByVal timeoutMilliseconds As Integer)
            _name = name
            _timeout = timeoutMilliseconds
        End Sub

        ''' <summary>Takes the lock; dispose the returned token to release it.</summary>
        Friend Function Lock() As LockToken
            Dim current As System.Threading.Thread = System.Threading.Thread.CurrentThread
            SyncLock _gate
                If _owner Is current Then
                    _depth += 1
                    Return New LockToken(Me)
                End If
                Dim turn As LinkedListNode(Of System.Threading.Thread) = _waiting.AddLast(current)
                Dim waited As Stopwatch = Stopwatch.StartNew()
                Do Until _owner Is Nothing AndAlso _waiting.First Is turn
                    Dim remaining As Long = _timeout - waited.ElapsedMilliseconds
                    If remaining <= 0 Then
                        _waiting.Remove(turn)
                        System.Threading.Monitor.PulseAll(_gate)
                        Throw New TimeoutException("Timed out after " & _timeout & " ms waiting for: " & _name)
                    End If
                    System.Threading.Monitor.Wait(_gate, CInt(remaining))
                Loop
                _waiting.RemoveFirst()
                _owner = current
                _depth = 1
                Return New LockToken(Me)
            End SyncLock
        End Function

        Friend Sub Unlock()
            SyncLock _gate
                _depth -= 1
                If _depth = 0 Then
                    _owner = Nothing
                    System.Threading.Monitor.PulseAll(_gate)
                End If
            End SyncLock
        End Sub
    End Class
End Namespace
