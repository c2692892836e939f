Imports System.Diagnostics.CodeAnalysis

''' <summary>
''' The full locker contract. It adds waiting-thread counts, per-thread lock checks and disposal to
''' the complex locker.
''' </summary>
<System.CLSCompliant(True)>
Public Interface IReadWriteLocker
    Inherits IComplexReadWriteLocker, IDisposable
    ReadOnly Property WaitingOnWritingCount As Integer
    ReadOnly Property WaitingOnReading As Integer
    ''' <summary>
    ''' Answers for the calling thread only. ReadLockCount covers all threads.
    ''' </summary>
    Function IsCurrentThreadLockedForReading() As Boolean
    Function IsCurrentThreadLockedForWriting() As Boolean
    Property IsThreadSafe As Boolean

    '' <summary>
    '' This is for locking a simple object only, not for complex locks, 
    '' because you don't need complex locks into local functions. Note 
    '' that since most objects can only be locked by one caller at a time, 
    '' this prevents a deadlock
    '' </summary>
    Function GetSyncLock() As IDisposable

    '' <summary>
    '' creates more compicated locks does not deadlock, making this your preferred locking object
    '' </summary>
    Function GetLock() As IDisposable
End Interface
