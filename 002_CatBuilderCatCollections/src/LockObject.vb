''' <summary>
''' Takes a lock on the given locker when constructed and releases it on Dispose, so it can scope a
''' lock with a Using block. LockType.Write takes the write lock, and any other lock type takes the
''' read lock. A Nothing locker is neither locked nor unlocked. The _IsDisposed flag makes repeated
''' Dispose calls release the lock only once, and Dispose(False) marks the object disposed without
''' unlocking.
''' </summary>
<System.CLSCompliant(True)> Public Class LockObject
    Implements IDisposable

#Region " Fields "
    Private _List As IComplexReadWriteLocker
    Private _LockType As LockType
    Private _IsDisposed As Boolean = False
#End Region

#Region " Constructor "
    Public Sub New(ByVal __list As IComplexReadWriteLocker, ByVal __lockType As LockType)
        _List = __list
        _LockType = __lockType
        If (_List IsNot Nothing) Then
            If (__lockType = LockType.Write) Then
                __list.LockForWriting()
            Else
                __list.LockForReading()
            End If
        End If
    End Sub
#End Region

#Region " Methods "
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If (Not _IsDisposed) Then
            If (disposing) AndAlso (_List IsNot Nothing) Then
                If (_LockType = LockType.Write) Then
                    _List.UnlockForWriting()
                Else
                    _List.UnlockForReading()
                End If
            End If
        End If
        _IsDisposed = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
