Imports Xunit

Public Class SyncLockTests

    <Fact>
    Public Sub HolderReentersAndOtherThreadTimesOut()
        Dim gate As New Ralrolor.Threading.[SyncLock]("test lock", 200)
        Dim refused As Exception = Nothing
        Dim other As New System.Threading.Thread(
            Sub()
                Try
                    ' The lock is still held by the test thread here, so Lock is expected to
                    ' throw; the exception is kept in refused for the main thread to check.
                    Using t As Ralrolor.Threading.LockToken = gate.Lock
                    End Using
                Catch ex As Exception
                    refused = ex
                End Try
            End Sub)

        Using outer As Ralrolor.Threading.LockToken = gate.Lock
            Using inner As Ralrolor.Threading.LockToken = gate.Lock
            End Using
            ' Still held once after the inner release, so the other thread must give up.
            other.Start()
            ' Join returns True only if the other thread finished within 5000 ms, so a Lock that
            ' never gives up fails the test instead of hanging it.
            Assert.True(other.Join(5000))
        End Using

        ' refused is read only after Join, so the other thread's write is complete.
        Assert.IsType(Of TimeoutException)(refused)
        ' Released: another thread now gets it.
        Dim taken As Boolean = False
        Dim later As New System.Threading.Thread(
            Sub()
                Using t As Ralrolor.Threading.LockToken = gate.Lock
                    taken = True
                End Using
            End Sub)
        later.Start()
        ' Checks that both Using blocks released the lock completely, not just the inner one.
        Assert.True(later.Join(5000))
        Assert.True(taken)
    End Sub

End Class
