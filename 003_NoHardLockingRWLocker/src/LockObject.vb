''' <summary>
''' Takes one kind of lock on a locker each time GetLock is called. Every call returns its own
''' handle, so one instance serves every thread and nested call.
''' </summary>
<System.CLSCompliant(True)> Public Class LockObject

#Region " Fields "
    Private _Locker As IComplexReadWriteLocker
    Private _LockType As LockType
#End Region

#Region " Constructor "
    Public Sub New(ByVal __locker As IComplexReadWriteLocker, ByVal __lockType As LockType)
        _Locker = __locker
        _LockType = __lockType
    End Sub
#End Region

#Region " Methods "
    ''' <summary>
    ''' Takes the lock of this object's type and returns a handle whose Dispose releases it once.
    ''' </summary>
    Public Function GetLock() As IDisposable
        Select Case _LockType
            Case LockType.Read
                _Locker.LockForReading()
            Case LockType.Write
                _Locker.LockForWriting()
            Case LockType.TryRead
                _Locker.TryLockForReading()
            Case LockType.TryWrite
                _Locker.TryLockForWriting()
        End Select
        Return New LockHandle(Me)
    End Function

    Private Sub Unlock()
        Select Case _LockType
            Case LockType.Read
                _Locker.UnlockForReading()
            Case LockType.Write
                _Locker.UnlockForWriting()
            Case LockType.TryRead
                _Locker.TryUnlockForReading()
            Case LockType.TryWrite
                _Locker.TryUnlockForWriting()
        End Select
    End Sub
#End Region

    ''' <summary>
    ''' Releases the lock of one GetLock call; a second Dispose does nothing.
    ''' </summary>
    Private Class LockHandle
        Implements IDisposable

        Private _Owner As LockObject
        Private _IsDisposed As Boolean = False

        Public Sub New(ByVal __owner As LockObject)
            _Owner = __owner
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If (Not _IsDisposed) Then
                _IsDisposed = True
                _Owner.Unlock()
            End If
        End Sub
    End Class

End Class
