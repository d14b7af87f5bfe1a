' Releases a held lock on Dispose, so a Using block around the token unlocks when it exits.
Namespace Threading
    Friend Structure LockToken
        Implements IDisposable
        Private parent As [SyncLock]
        Friend Sub New(ByVal parent As [SyncLock])
            Me.parent = parent
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If parent Is Nothing Then Return
            parent.Unlock()
            ' Cleared so a repeated Dispose returns early without unlocking again.
            parent = Nothing
        End Sub
    End Structure
End Namespace
