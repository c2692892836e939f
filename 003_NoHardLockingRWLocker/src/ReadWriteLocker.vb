Imports System.Threading

''' <summary>
''' Reader/writer lock with nesting per thread. When every entered thread is waiting, one of
''' them is chosen to run, preferring priority threads. Locks come as IDisposable handles or as
''' Lock/Unlock pairs the caller must balance.
''' </summary>
<CLSCompliant(True)>
Public Class ReadWriteLocker
    Implements IReadWriteLocker

    ''' <summary>
    ''' Wait slice in milliseconds: a waiting thread re-checks at least this often even without
    ''' a pulse. It is not a limit on the total wait.
    ''' </summary>
    Private Const LockTimeoutMs As Integer = 6000
    Private Const NoThreadId As Integer = -1
    ''' <summary>
    ''' Shared by all instances, like _AllEntered, _AllHardLocked, _SuperUnlocked and
    ''' _PriorityThreads, and guarded by the _AllEntered lock. The fields ending in Locally hold
    ''' the same state for one instance.
    ''' </summary>
    Private Shared _SuperRunCount As Integer
    ''' <summary>
    ''' Where these locks nest, the order is _SyncWaiter first, then _SyncRoot or
    ''' _AllEnteredLocally, then _AllEntered or _ReadingThreadIds. Taking them in another order
    ''' can deadlock against the lock paths.
    ''' </summary>
    Private _SyncRoot As New Object
    Private _SyncWaiter As New Object
    Private _WriteSyncRoot As New Object
    Private _LocalSuperRunCount As Integer

    Private _ReadLockObject As New LockObject(Me, LockType.Read)
    Private _WriteLockObject As New LockObject(Me, LockType.Write)
    Private _TryReadLockObject As New LockObject(Me, LockType.TryRead)
    Private _TryWriteLockObject As New LockObject(Me, LockType.TryWrite)

    'Only the IsThreadSafe Property can change this variable (of course this is just a writing variable)
    Private _IsThreadSafe As Boolean
    'Only the IsThreadSafe Property can change this variable (of course this is just a writing variable)
    Private _CacheIsThreadSafe As Boolean?
    Private _WriteThreadId As Integer = ReadWriteLocker.NoThreadId
    Private _ReadingThreadIds As New Dictionary(Of Integer, Integer)
    Private _LockedThreads As New Dictionary(Of Integer, Integer)
    Private _ReadLockCount As Integer 'Used with Interlocked Class
    Private _WriteLockCount As Integer 'Used with Interlocked Class
    Private _WaitingOnReadingCount As Integer 'Used with Interlocked Class
    Private _WaitingOnWritingCount As Integer 'Used with Interlocked Class
    Private _UnlockedThreadCount As Integer 'Used with Interlocked Class
    Private _RunningThreadCount As Integer
    'Checks if Dispose has been already called or not (Disposing flag)
    Private _IsDisposed As Boolean
    'Includes all threads which enteres a LockForReading or a LockForWriting method
    Private Shared _AllEntered As New Dictionary(Of Integer, Integer)
    'Includes all threads which enters a LockForWriting method or LockForReading method and waiting cause of the do while loop
    Private Shared _AllHardLocked As New Dictionary(Of Integer, Integer)
    'This variable holds the threadid of a thread which has lock all resources successfully
    Private Shared _SuperUnlocked As Integer = NoThreadId
    'Includes the thread ids of priority threads.
    Private Shared _PriorityThreads As New List(Of Integer)
    'Same like _AllEntered but including only the threads which enter these methods on this instance.
    Private _AllEnteredLocally As New Dictionary(Of Integer, Integer)
    'Same like _AllHardLocked but including only the threads which wait on this instance.
    Private _AllHardLockedLocally As New Dictionary(Of Integer, Integer)
    Private _SuperUnlockedLocally As Integer = ReadWriteLocker.NoThreadId
    Private _SuperRunCountLocally As Integer
    ''' <summary>
    ''' Setting this property for the current thread to true tells the locker, that it is your priority thread, and it needs locking as soon as possible. 
    ''' 
    ''' If you use this property in your current thread, then it should be the last running thread cause a running thread behaves like a priority thread 
    ''' cause all newly attached threads will be add to priority signal thread lists with a default setting to false (not running).
    ''' So outside there needs also other threads which are also running normal or as priority (the problem could be that if you would use this 
    ''' property without a false setting on priority threads then if only one newly in the future unknown thread on your locked object would 
    ''' be enter, then you would can at your normal programming loop not be sure, if all priority threads would have fall run at least once 
    ''' cause they were all running as the last 'running' thread.)
    ''' </summary>
    Public Shared Property UseThisThreadAsPriorityThread As Boolean
        Get
            ' The list is guarded by the _AllEntered lock because the lock checks enumerate it
            ' under that lock, and changing a List during For Each throws. Among entered
            ' priority threads the earliest registered wins.
            SyncLock _AllEntered
                Return _PriorityThreads.Contains(Thread.CurrentThread.ManagedThreadId)
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock _AllEntered
                Dim currentThreadId = Thread.CurrentThread.ManagedThreadId
                If value Then
                    If Not (_PriorityThreads.Contains(currentThreadId)) Then
                        _PriorityThreads.Add(currentThreadId)
                    End If
                Else
                    ' The id stays listed until the same thread sets this to False; removing
                    ' an absent id does nothing.
                    _PriorityThreads.Remove(currentThreadId)
                End If
            End SyncLock
        End Set
    End Property

#Region "Events"

    Public Event LockedForReading As ISimpleReadWriteLockerEventTracker.LockedForReadingEventHandler Implements ISimpleReadWriteLockerEventTracker.LockedForReading
    Public Event UnlockedForReading As ISimpleReadWriteLockerEventTracker.UnlockedForReadingEventHandler Implements ISimpleReadWriteLockerEventTracker.UnlockedForReading
    Public Event LockedForWriting As ISimpleReadWriteLockerEventTracker.LockedForWritingEventHandler Implements ISimpleReadWriteLockerEventTracker.LockedForWriting
    Public Event UnlockedForWriting As ISimpleReadWriteLockerEventTracker.UnlockedForWritingEventHandler Implements ISimpleReadWriteLockerEventTracker.UnlockedForWriting

#End Region

    ''' <summary>
    ''' Initializes a new instance of the ReadWriteLocker class
    ''' </summary>
    ''' <param name="__isThreadSafe">Determines if the instance is threadsafe or not</param>
    Public Sub New(Optional ByVal __isThreadSafe As Boolean = True)
        Me.IsThreadSafe = __isThreadSafe
    End Sub

    Private Function NoLocksHeld() As Boolean
        ' True when no lock is counted, held or waited for, so every lock is released the same
        ' way it was taken.
        Return (_ReadLockCount = 0) AndAlso (_WriteLockCount = 0)
    End Function

#Region "IReadWriteLocker Implementation"

    ''' <summary>
    ''' Gets or sets a boolean value indicating if the instance is thread-safe or not.
    ''' Note: If the current thread or any other thread is inside a *hard* or *try*-lock, then the lock will be ignored until the most recent lock has already been unlocked.
    ''' </summary>
    Public Property IsThreadSafe() As Boolean Implements IReadWriteLocker.IsThreadSafe
        Get
            SyncLock _SyncRoot
                ' Reads False once Dispose has taken effect, so the lock methods then only count
                ' and raise events.
                Return _IsThreadSafe
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock _SyncRoot
                ' The new value takes effect at once only while no thread holds or waits for a
                ' read or write lock. Otherwise it is kept in
                ' _CacheIsThreadSafe and OnInternalUnlocked applies it when both lock counts
                ' reach 0. Setting the current value again drops a parked one, so the last
                ' value set wins.
                If (Not (value = _IsThreadSafe)) Then
                    If (NoLocksHeld()) Then
                        _IsThreadSafe = value
                        _CacheIsThreadSafe = Nothing
                    Else
                        _CacheIsThreadSafe = value
                    End If
                Else
                    _CacheIsThreadSafe = Nothing
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Absolute count of readlock + writelock
    ''' </summary>
    Public ReadOnly Property LockCount() As Integer
        Get
            SyncLock _SyncRoot
                Return _ReadLockCount + _WriteLockCount
            End SyncLock
        End Get
    End Property


    ''' <summary>
    ''' Returns how many readlocks has currently the ReadWriteLocker
    ''' </summary>
    Public ReadOnly Property ReadLockCount() As Integer Implements ISimpleReadWriteLockerEventTracker.ReadLockCount
        Get
            SyncLock _SyncRoot
                Return _ReadLockCount
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns how many writelocks has currently the ReadWriteLocker (2 means the thread has called LockForWiting twice and has not unlock so far)
    ''' </summary>
    Public ReadOnly Property WriteLockCount() As Integer Implements ISimpleReadWriteLockerEventTracker.WriteLockCount
        Get
            SyncLock _SyncRoot
                Return _WriteLockCount
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns how many threads are waiting for a readlock (in this number are also included multiple calls of one thread)
    ''' </summary>
    Public ReadOnly Property WaitingOnReading() As Integer Implements IReadWriteLocker.WaitingOnReading
        Get
            Return _WaitingOnReadingCount
        End Get
    End Property

    Public ReadOnly Property WaitingOnWritingCount As Integer Implements IReadWriteLocker.WaitingOnWritingCount
        Get
            Return _WaitingOnWritingCount
        End Get
    End Property

    ''' <summary>
    ''' Returns if any thread in the ReadWriteLocker is reading
    ''' </summary>
    Public ReadOnly Property IsReading() As Boolean
        Get
            SyncLock _SyncRoot
                Return (_ReadLockCount > 0)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns if any thread in the ReadWriteLocker is writing
    ''' </summary>
    Public ReadOnly Property IsWriting() As Boolean
        Get
            SyncLock _SyncRoot
                Return (_WriteLockCount > 0)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns if any thread in the ReadWriteLocker is reading or writing
    ''' </summary>
    Public ReadOnly Property IsLocking() As Boolean
        Get
            SyncLock _SyncRoot
                Return ((_ReadLockCount > 0) OrElse (_WriteLockCount > 0))
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns True if Countings is higher than 0
    ''' </summary>
    Public ReadOnly Property IsWaitingOnReading As Boolean
        Get
            SyncLock _SyncRoot
                Return _WaitingOnReadingCount > 0
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns True if Countings is higher than 0
    ''' </summary>
    Public ReadOnly Property IsWaitingOnWriting As Boolean
        Get
            SyncLock _SyncRoot
                Return _WaitingOnWritingCount > 0
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns True if Countings is higher than 0
    ''' </summary>
    Private ReadOnly Property IsWaiting As Boolean
        Get
            SyncLock _SyncRoot
                Return (_WaitingOnReadingCount > 0) OrElse (_WriteLockCount > 0)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' True while the calling thread holds a read or a write lock on this instance.
    ''' </summary>
    Public Function IsCurrentThreadLockedForReading() As Boolean Implements IReadWriteLocker.IsCurrentThreadLockedForReading
        Dim currentThreadId = Thread.CurrentThread.ManagedThreadId
        SyncLock _SyncRoot
            SyncLock _ReadingThreadIds
                Return _ReadingThreadIds.ContainsKey(currentThreadId) OrElse _LockedThreads.ContainsKey(currentThreadId)
            End SyncLock
        End SyncLock
    End Function

    ''' <summary>
    ''' True while the calling thread holds a write lock on this instance.
    ''' </summary>
    Public Function IsCurrentThreadLockedForWriting() As Boolean Implements IReadWriteLocker.IsCurrentThreadLockedForWriting
        SyncLock _SyncRoot
            Return _LockedThreads.ContainsKey(Thread.CurrentThread.ManagedThreadId)
        End SyncLock
    End Function

    ''' <summary>
    ''' True while a thread chosen because every entered thread waited holds the lock it was
    ''' chosen for, by this instance's own choice or by the shared one made here.
    ''' </summary>
    Public ReadOnly Property IsSuperThreadRunning As Boolean
        Get
            SyncLock _AllEnteredLocally
                If (_SuperUnlockedLocally <> NoThreadId) AndAlso (_SuperRunCountLocally > 0) Then Return True
            End SyncLock
            SyncLock _AllEntered
                Return (_SuperUnlocked <> NoThreadId) AndAlso (_SuperRunCount > 0) AndAlso (_LocalSuperRunCount > 0)
            End SyncLock
        End Get
    End Property


    ''' <summary>
    ''' !!Read carefully to it!! - This method does not check if we pulse the read/write semaphore. So if you use the method the pulse or forget to do it is on your or the user of your method.
    ''' </summary>
    Public Sub LockForReading() Implements IComplexReadWriteLocker.LockForReading
        ' The count rises before any wait, so ReadLockCount and LockCount include threads
        ' still waiting. Nothing is False for a Boolean, so AddReadLock blocks.
        Interlocked.Increment(_ReadLockCount)
        If (IsThreadSafe) Then
            AddReadLock(Nothing)
        End If

        ' Raised on the locking thread after AddReadLock has returned, while no internal lock
        ' is held.
        OnLockedForReading()
    End Sub

    ''' <summary>
    '''  This method does not check if we pulse the read/write semaphore.
    ''' </summary>
    Public Sub UnlockForReading() Implements IComplexReadWriteLocker.UnlockForReading
        ' IsThreadSafe is read again here, so AddReadLock and RemoveReadLock pair up only if
        ' it does not change between the lock and the unlock.
        If (IsThreadSafe) Then
            ' RemoveReadLock runs before the decrement; if it throws, _ReadLockCount and the
            ' events are left unchanged.
            RemoveReadLock()
        End If

        Interlocked.Decrement(_ReadLockCount)

        OnUnlockedForReading()
        ' Runs after the count drops, so a deferred IsThreadSafe change can apply when this
        ' was the last lock.
        OnInternalUnlocked()
    End Sub

    ''' <summary>
    ''' !!Read carefully to it!! - This method does not check if we pulse the read/write semaphore. So if you use the method the pulse or forget to do it is on your or the user of your method.
    ''' </summary>
    Public Sub TryLockForReading() Implements IComplexReadWriteLocker.TryLockForReading
        Interlocked.Increment(_ReadLockCount)
        If (IsThreadSafe) Then
            ' A try-lock waits like any other lock, so it never reads while another thread
            ' writes.
            AddReadLock(False)
        End If
        OnLockedForReading()
    End Sub

    ''' <summary>
    '''  UnlockForReading() = TryUnlockForReading() - This method is used to make the decision of unlocking readlocks of a TryGetReadLock more flexible!
    ''' </summary>
    Public Sub TryUnlockForReading() Implements IComplexReadWriteLocker.TryUnlockForReading
        Me.UnlockForReading()
    End Sub

    ''' <summary>
    ''' !!Read carefully to it!! - This method does not check if we pulse the read/write semaphore. So if you use the method the pulse or forget to do it is on your or the user of your method.
    ''' </summary>
    Public Sub LockForWriting() Implements IComplexReadWriteLocker.LockForWriting
        Interlocked.Increment(_WriteLockCount)
        If (IsThreadSafe) Then
            AddWriteLock(Nothing)
        End If

        OnLockedForWriting()
    End Sub

    ''' <summary>
    '''  This method does not check if we pulse the read/write semaphore.
    ''' </summary>
    Public Sub UnlockForWriting() Implements IComplexReadWriteLocker.UnlockForWriting
        ' RemoveWriteLock lowers the count itself before it wakes the waiting threads.
        If (IsThreadSafe) Then
            RemoveWriteLock()
        Else
            Interlocked.Decrement(_WriteLockCount)
        End If

        OnUnlockedForWriting()
        OnInternalUnlocked()
    End Sub

    ''' <summary>
    ''' !!Read carefully to it!! - This method does not check if we pulse the read/write semaphore. So if you use the method the pulse or forget to do it is on your or the user of your method.
    ''' </summary>
    Public Sub TryLockForWriting() Implements IComplexReadWriteLocker.TryLockForWriting
        Interlocked.Increment(_WriteLockCount)
        If (IsThreadSafe) Then
            ' A try-lock waits like any other lock, so it never writes while other threads
            ' read or write.
            AddWriteLock(False)
        End If
        OnLockedForWriting()
    End Sub


    ''' <summary>
    '''  UnlockForWriting() = TryUnlockForWriting() - This method is used to make the decision of unlocking a writelocks of a TryGetWriteLock more flexible!
    ''' </summary>
    Public Sub TryUnlockForWriting() Implements IComplexReadWriteLocker.TryUnlockForWriting
        Me.UnlockForWriting()
    End Sub

#End Region

    ''' <summary>
    ''' Returns True when the caller must wait. Called only while _SyncWaiter is held, which the
    ''' PulseAll calls inside require.
    ''' </summary>
    Private Function NeedsLockedForReading(ByVal currentThreadId As Integer) As Boolean


        SyncLock (_AllEntered)
            If (_SuperRunCount = 0) Then

                ' Every id in _AllHardLocked was added to _AllEntered first and leaves it
                ' later, so equal counts mean every entered thread sits in a wait loop. On a
                ' first check the caller is in _AllEntered but not yet in _AllHardLocked, so
                ' equality can only occur once the caller itself is waiting. One thread is
                ' then chosen: the first priority thread in _PriorityThreads order that has
                ' entered, otherwise the caller.
                If _AllEntered.Count = _AllHardLocked.Count Then
                    'Before running to this do loop you have to take care to pulse to the last running thread (a running thread is the last thread (the current thread)
                    'which has exit the do loop without having a pulse - or the first running thread who has entered it

                    Dim priorityThreadId As Integer = NoThreadId
                    For Each priorityId As Integer In _PriorityThreads
                        If _AllEntered.ContainsKey(priorityId) Then
                            priorityThreadId = priorityId
                            Exit For
                        End If
                    Next

                    If (priorityThreadId <> NoThreadId) Then
                        _SuperUnlocked = priorityThreadId
                    Else
                        _SuperUnlocked = currentThreadId 'THROWING THE OTHER THREADS OUT
                    End If

                    'Making the nobody wait to current thread (maybe a suprunner lock is the first running thread of the two threads (last exiting do-while-method!))
                    _SuperRunCount = 1

                    ' _SuperRunCount = 1 stands for the lock the chosen thread is about to
                    ' take, and its matching release brings it back to 0 and clears
                    ' _SuperUnlocked. _LocalSuperRunCount marks this instance as the one that
                    ' made the choice.
                    _LocalSuperRunCount = 1

                    ' The caller goes on even when another thread was chosen. The pulse wakes
                    ' the waiters so the chosen one re-checks and passes at the branch below.
                    If Not (_SuperUnlocked = currentThreadId) Then
                        Monitor.PulseAll(_SyncWaiter)
                    End If

                    Return False

                Else
                    _SuperUnlocked = NoThreadId
                End If
            ElseIf (Not _SuperUnlocked = NoThreadId) AndAlso (_LocalSuperRunCount > 0) Then
                ' Only the instance that made the choice has _LocalSuperRunCount above 0, and
                ' there every thread except the chosen one waits. Other instances fall through
                ' to their own selection below.
                Return Not (_SuperUnlocked = currentThreadId)
            End If
        End SyncLock

        SyncLock (_AllEnteredLocally)
            If (_SuperRunCountLocally = 0) Then
                ' Same selection per instance, using _AllEnteredLocally and
                ' _AllHardLockedLocally. _PriorityThreads is shared, so it is enumerated under
                ' the _AllEntered lock, taken after _AllEnteredLocally.
                If _AllEnteredLocally.Count = _AllHardLockedLocally.Count Then
                    Dim priorityThreadId As Integer = NoThreadId

                    SyncLock _AllEntered
                        For Each priorityId As Integer In _PriorityThreads
                            If _AllEnteredLocally.ContainsKey(priorityId) Then
                                priorityThreadId = priorityId
                                Exit For
                            End If
                        Next
                    End SyncLock

                    ' As in the shared selection, a priority thread that has not entered this
                    ' instance is not chosen, since only its own release would end the choice.
                    If (priorityThreadId <> NoThreadId) Then
                        _SuperUnlockedLocally = priorityThreadId
                    Else
                        _SuperUnlockedLocally = currentThreadId 'THROWING THE OTHER THREADS OUT
                    End If

                    'Making the nobody wait to current thread (maybe a suprunner lock is the first running thread of the two threads (last exiting do-while-method!))
                    _SuperRunCountLocally = 1

                    If Not (_SuperUnlockedLocally = currentThreadId) Then
                        Monitor.PulseAll(_SyncWaiter)
                    End If

                    Return False
                Else
                    _SuperUnlockedLocally = NoThreadId
                End If
            Else
                ' While a local choice is active, every other thread on this instance waits,
                ' and the chosen one returns without the reader/writer check below.
                Return Not (_SuperUnlockedLocally = currentThreadId)
            End If
        End SyncLock

        SyncLock (_SyncRoot)
            ' The write owner may always read. Any other reader may go on only when every
            ' counted write lock is a waiting one and no thread owns _WriteThreadId.
            ' _WriteLockCount is raised before AddWriteLock runs, so a writer that holds the
            ' lock or is still acquiring it blocks readers. Example: write count 1 and waiting
            ' 0 makes the reader wait; write count 1, waiting 1 and no write owner lets it in.
            Return Not (((_WaitingOnWritingCount = _WriteLockCount) AndAlso (_WriteThreadId = NoThreadId)) OrElse
                (_WriteThreadId = currentThreadId))
        End SyncLock

    End Function

    ''' <summary>
    ''' The two selection blocks match NeedsLockedForReading and update the same fields, so a
    ''' change to one needs the same change in the other. Only the final reader/writer rule
    ''' differs.
    ''' </summary>
    Private Function NeedsLockedForWriting(ByVal currentThreadId As Integer) As Boolean

        SyncLock _AllEntered

            'This function is now thread-safe.
            If (_SuperRunCount = 0) Then
                If _AllEntered.Count = _AllHardLocked.Count Then
                    'Before running to this do loop you have to take care to pulse to the last running thread (a running thread is the last thread (the current thread)
                    'which has exit the do loop without having a pulse - or the first running thread who has entered it
                    Dim priorityThreadId As Integer = NoThreadId

                    For Each priorityId As Integer In _PriorityThreads
                        If _AllEntered.ContainsKey(priorityId) Then
                            priorityThreadId = priorityId
                            Exit For
                        End If
                    Next

                    If (priorityThreadId <> NoThreadId) Then
                        _SuperUnlocked = priorityThreadId
                    Else
                        _SuperUnlocked = currentThreadId 'THROWING THE OTHER THREADS OUT
                    End If

                    'Making the nobody wait to current thread (maybe a suprunner lock is the first running thread of the two threads (last exiting do-while-method!))
                    _SuperRunCount = 1

                    _LocalSuperRunCount = 1

                    If Not (_SuperUnlocked = currentThreadId) Then
                        Monitor.PulseAll(_SyncWaiter)
                    End If

                    Return False

                Else
                    _SuperUnlocked = NoThreadId
                End If
            ElseIf (Not _SuperUnlocked = NoThreadId) AndAlso (_LocalSuperRunCount > 0) Then
                Return Not (_SuperUnlocked = currentThreadId)
            End If
        End SyncLock

        SyncLock (_AllEnteredLocally)
            If (_SuperRunCountLocally = 0) Then
                If (_AllEnteredLocally.Count = _AllHardLockedLocally.Count) Then
                    Dim priorityThreadId As Integer = NoThreadId
                    SyncLock _AllEntered
                        For Each priorityId As Integer In _PriorityThreads
                            If (_AllEnteredLocally.ContainsKey(priorityId)) Then
                                priorityThreadId = priorityId
                                Exit For
                            End If
                        Next
                    End SyncLock

                    If (priorityThreadId <> NoThreadId) Then
                        _SuperUnlockedLocally = priorityThreadId
                    Else
                        _SuperUnlockedLocally = currentThreadId 'THROWING THE OTHER THREADS OUT
                    End If

                    'Making the nobody wait to current thread (maybe a suprunner lock is the first running thread of the two threads (last exiting do-while-method!))
                    _SuperRunCountLocally = 1

                    If Not (_SuperUnlockedLocally = currentThreadId) Then
                        Monitor.PulseAll(_SyncWaiter)
                    End If

                    Return False
                Else
                    _SuperUnlockedLocally = NoThreadId
                End If
            Else
                Return Not (_SuperUnlockedLocally = currentThreadId)
            End If
        End SyncLock

        SyncLock _SyncRoot
            SyncLock _ReadingThreadIds
                ' A writer waits while more than one thread id is in _ReadingThreadIds, while
                ' another thread owns the write id, or while the only reading id belongs to
                ' another thread. A thread whose id is the only entry can therefore take the
                ' write lock on top of its own read lock, and a thread already owning the
                ' write id is not blocked here.
                If (_ReadingThreadIds.Count > 1) OrElse ((_WriteThreadId <> NoThreadId) AndAlso
                Not (_WriteThreadId = currentThreadId)) OrElse
                ((_ReadingThreadIds.Count = 1) AndAlso Not _ReadingThreadIds.ContainsKey(currentThreadId)) Then
                    Return True
                Else
                    Return False
                End If
            End SyncLock
        End SyncLock

    End Function

    Public Function GetReadLock() As IDisposable Implements ISimpleReadWriteLocker.GetReadLock
        Return _ReadLockObject.GetLock()
    End Function

    ''' <summary>
    ''' The write lock also serves IReadWriteLocker.GetSyncLock and GetLock, and the public
    ''' GetSyncLock and GetLock below return it too.
    ''' </summary>
    Public Function GetWriteLock() As IDisposable Implements ISimpleReadWriteLocker.GetWriteLock, IReadWriteLocker.GetSyncLock, IReadWriteLocker.GetLock
        Return _WriteLockObject.GetLock()
    End Function

    Public Function TryGetReadLock() As IDisposable Implements ISimpleReadWriteLocker.TryGetReadLock
        Return _TryReadLockObject.GetLock()
    End Function

    Public Function TryGetWriteLock() As IDisposable Implements ISimpleReadWriteLocker.TryGetWriteLock
        Return _TryWriteLockObject.GetLock()
    End Function

    Public Function GetSyncLock() As System.IDisposable
        Return GetWriteLock()
    End Function

    Public Function GetLock() As System.IDisposable
        Return GetWriteLock()
    End Function

    Private Sub AddReadLock(ByVal tryAddReadLock As Boolean)
        Dim currentThreadId = Thread.CurrentThread.ManagedThreadId

        Dim registeredCount As Integer = -1

        SyncLock _AllEntered
            ' Values count extra entries: the first entry stores 0 and each re-entry adds 1,
            ' and release removes the key at 0. Example: three nested locks store 2, and three
            ' releases go 2, 1, 0, then remove the key.
            If _AllEntered.TryGetValue(currentThreadId, registeredCount) Then
                'The thread has already entered the lock
                _AllEntered(currentThreadId) = registeredCount + 1
            Else
                _AllEntered.Add(currentThreadId, 0)
            End If

            ' If this thread is the chosen one, each further lock it takes raises the run
            ' counts, so the choice lasts until all its locks are released.
            If Not (_SuperUnlocked = NoThreadId) Then
                If (_SuperUnlocked = currentThreadId) Then
                    Interlocked.Increment(_SuperRunCount)
                    Interlocked.Increment(_LocalSuperRunCount)
                End If
            End If
        End SyncLock

        SyncLock _AllEnteredLocally
            If _AllEnteredLocally.TryGetValue(currentThreadId, registeredCount) Then
                'The thread has already entered the lock
                _AllEnteredLocally(currentThreadId) = registeredCount + 1
            Else
                _AllEnteredLocally.Add(currentThreadId, 0)
            End If

            If Not (_SuperUnlockedLocally = NoThreadId) Then
                If (_SuperUnlockedLocally = currentThreadId) Then
                    Interlocked.Increment(_SuperRunCountLocally)
                End If
            End If
        End SyncLock

        ' From the check to the holder registration everything runs under _SyncWaiter, except
        ' while Wait has released it, so a decision cannot interleave with a release, which
        ' also takes _SyncWaiter.
        SyncLock _SyncWaiter
            If _UnlockedThreadCount > 0 Then Interlocked.Decrement(_UnlockedThreadCount)

            If NeedsLockedForReading(currentThreadId) Then
                Try
                    SyncLock _SyncRoot
                        Interlocked.Increment(_WaitingOnReadingCount)
                    End SyncLock

                    SyncLock _AllEntered
                        If _AllHardLocked.TryGetValue(currentThreadId, registeredCount) Then
                            'The thread has already entered the lock
                            _AllHardLocked(currentThreadId) = registeredCount + 1
                        Else
                            _AllHardLocked.Add(currentThreadId, 0)
                        End If
                    End SyncLock

                    SyncLock _AllEnteredLocally
                        If _AllHardLockedLocally.TryGetValue(currentThreadId, registeredCount) Then
                            'The thread has already entered the lock
                            _AllHardLockedLocally(currentThreadId) = registeredCount + 1
                        Else
                            _AllHardLockedLocally.Add(currentThreadId, 0)
                        End If
                    End SyncLock

                    'If the method is called outside with thegetlock object then reading as a reader and writing as a writer is possible
                    If Not tryAddReadLock Then
                        ' Every lock, try-locks included, comes here; True would skip the
                        ' loop and register the thread as a holder even when the check said
                        ' to wait.
                        While NeedsLockedForReading(currentThreadId)
                            ' Monitor.Wait releases _SyncWaiter so other threads can lock and
                            ' unlock, then returns on a pulse or after LockTimeoutMs. A
                            ' timeout only leads to another check. The loop has no give-up
                            ' path, so the thread waits until the check returns False.
                            Monitor.Wait(_SyncWaiter, LockTimeoutMs)
                        End While
                    End If
                Finally
                    ' The Finally removes the thread from the waiting sets and counts even
                    ' when Wait ends with an exception, so the equal-count test does not see a
                    ' thread that has stopped waiting.
                    SyncLock _AllEnteredLocally
                        If _AllHardLockedLocally.TryGetValue(currentThreadId, registeredCount) Then

                            If (registeredCount = 0) Then
                                _AllHardLockedLocally.Remove(currentThreadId)
                            Else
                                _AllHardLockedLocally(currentThreadId) = registeredCount - 1
                            End If
                        End If
                    End SyncLock

                    SyncLock _AllEntered
                        If _AllHardLocked.TryGetValue(currentThreadId, registeredCount) Then

                            If (registeredCount = 0) Then
                                _AllHardLocked.Remove(currentThreadId)
                            Else
                                _AllHardLocked(currentThreadId) = registeredCount - 1
                            End If
                        End If
                    End SyncLock

                    SyncLock _SyncRoot
                        Interlocked.Decrement(_WaitingOnReadingCount)
                    End SyncLock
                End Try
            End If

            ' _SyncRoot is taken before _ReadingThreadIds, the same order as in
            ' NeedsLockedForWriting. _RunningThreadCount is shared with writers and is
            ' balanced by the Remove methods.
            SyncLock _SyncRoot
                SyncLock _ReadingThreadIds
                    'Add thread to the reading collection 
                    If _ReadingThreadIds.TryGetValue(currentThreadId, registeredCount) Then
                        _ReadingThreadIds(currentThreadId) = registeredCount + 1
                    Else
                        _ReadingThreadIds.Add(currentThreadId, 0)
                    End If
                End SyncLock

                Interlocked.Increment(_RunningThreadCount)
            End SyncLock

            Interlocked.Increment(_UnlockedThreadCount)
        End SyncLock


    End Sub


    Private Sub RemoveReadLock()
        Dim currentThreadId = Thread.CurrentThread.ManagedThreadId

        Dim registeredCount As Integer = -1
        SyncLock _SyncWaiter

            'Increasing the _UnlockedThreadCount here would cause that the waiting-readers can 'leave' the while loop every time a unlock come over (so it sometimes would make no sense to wait!)
            If _UnlockedThreadCount > 0 Then Interlocked.Decrement(_UnlockedThreadCount)

            ' _RunningThreadCount counts granted locks of both kinds, so this catches more
            ' releases than grants overall, not per kind. The throw comes before
            ' UnlockForReading decrements _ReadLockCount or raises events.
            If (_RunningThreadCount > 0) Then
                SyncLock _SyncRoot
                    SyncLock _ReadingThreadIds
                        If _ReadingThreadIds.TryGetValue(currentThreadId, registeredCount) Then
                            If (registeredCount = 0) Then
                                _ReadingThreadIds.Remove(currentThreadId)
                            Else
                                _ReadingThreadIds(currentThreadId) = registeredCount - 1
                            End If
                        End If
                    End SyncLock
                    Interlocked.Decrement(_RunningThreadCount)
                End SyncLock
                ' Called while _SyncWaiter is held, as Monitor.PulseAll requires.
                PulseWaitingThreads()
            Else
                Throw New SynchronizationLockException("Unbalanced acquire/release read lock detected.")
            End If
        End SyncLock

        'Removing the current thread id from the entered dictionary is very important cause when the last running thread has exit the SyncLock below we need to be safe that the reading is the running thread again!
        SyncLock (_AllEnteredLocally)
            If _AllEnteredLocally.TryGetValue(currentThreadId, registeredCount) Then
                If (registeredCount = 0) Then
                    _AllEnteredLocally.Remove(currentThreadId)
                Else
                    _AllEnteredLocally(currentThreadId) = registeredCount - 1
                End If
            End If

            If (_SuperUnlockedLocally = currentThreadId) Then
                If (_SuperRunCountLocally > 0) Then
                    Interlocked.Decrement(_SuperRunCountLocally)
                End If
                If (_SuperRunCountLocally = 0) Then
                    _SuperUnlockedLocally = NoThreadId
                End If
            End If
        End SyncLock

        'Removing the current thread id from the entered dictionary is very important cause when the last running thread has exit the SyncLock below we need to be safe that the reading is the running thread again!
        SyncLock _AllEntered
            If _AllEntered.TryGetValue(currentThreadId, registeredCount) Then
                If (registeredCount = 0) Then
                    _AllEntered.Remove(currentThreadId)
                Else
                    _AllEntered(currentThreadId) = registeredCount - 1
                End If
            End If

            If (_SuperUnlocked = currentThreadId) Then
                If (_SuperRunCount > 0) Then
                    Interlocked.Decrement(_SuperRunCount)
                End If
                If (_LocalSuperRunCount > 0) Then
                    Interlocked.Decrement(_LocalSuperRunCount)
                End If
                If (_SuperRunCount = 0) Then
                    _SuperUnlocked = NoThreadId
                End If
            End If
        End SyncLock

    End Sub

    Private Sub AddWriteLock(ByVal tryAddWriteLock As Boolean)

        Dim currentThreadId = Thread.CurrentThread.ManagedThreadId

        Dim registeredCount As Integer = -1

        SyncLock _AllEntered
            If _AllEntered.TryGetValue(currentThreadId, registeredCount) Then
                'The thread has already entered the lock
                _AllEntered(currentThreadId) = registeredCount + 1
            Else
                _AllEntered.Add(currentThreadId, 0)
            End If

            If Not (_SuperUnlocked = NoThreadId) Then
                If (_SuperUnlocked = currentThreadId) Then
                    Interlocked.Increment(_SuperRunCount)
                    Interlocked.Increment(_LocalSuperRunCount)
                End If
            End If
        End SyncLock


        SyncLock _AllEnteredLocally
            If _AllEnteredLocally.TryGetValue(currentThreadId, registeredCount) Then
                'The thread has already entered the lock
                _AllEnteredLocally(currentThreadId) = registeredCount + 1
            Else
                _AllEnteredLocally.Add(currentThreadId, 0)
            End If

            If Not (_SuperUnlockedLocally = NoThreadId) Then
                If (_SuperUnlockedLocally = currentThreadId) Then
                    Interlocked.Increment(_SuperRunCountLocally)
                End If
            End If
        End SyncLock

        SyncLock _SyncWaiter
            If _UnlockedThreadCount > 0 Then Interlocked.Decrement(_UnlockedThreadCount)

            If NeedsLockedForWriting(currentThreadId) Then
                Try
                    SyncLock _SyncRoot
                        Interlocked.Increment(_WaitingOnWritingCount)
                    End SyncLock

                    SyncLock _AllEntered
                        If _AllHardLocked.TryGetValue(currentThreadId, registeredCount) Then
                            'The thread has already entered the lock
                            _AllHardLocked(currentThreadId) = registeredCount + 1
                        Else
                            _AllHardLocked.Add(currentThreadId, 0)
                        End If
                    End SyncLock

                    SyncLock _AllEnteredLocally
                        If _AllHardLockedLocally.TryGetValue(currentThreadId, registeredCount) Then
                            'The thread has already entered the lock
                            _AllHardLockedLocally(currentThreadId) = registeredCount + 1
                        Else
                            _AllHardLockedLocally.Add(currentThreadId, 0)
                        End If
                    End SyncLock

                    'If the method is called outside with thegetlock object then reading as a reader and writing as a writer is possible
                    If Not tryAddWriteLock Then
                        While NeedsLockedForWriting(currentThreadId)
                            Monitor.Wait(_SyncWaiter, LockTimeoutMs)
                        End While
                    End If
                Finally

                    SyncLock _AllEnteredLocally
                        If _AllHardLockedLocally.TryGetValue(currentThreadId, registeredCount) Then

                            If (registeredCount = 0) Then
                                _AllHardLockedLocally.Remove(currentThreadId)
                            Else
                                _AllHardLockedLocally(currentThreadId) = registeredCount - 1
                            End If
                        End If
                    End SyncLock

                    SyncLock _AllEntered
                        If _AllHardLocked.TryGetValue(currentThreadId, registeredCount) Then

                            If (registeredCount = 0) Then
                                _AllHardLocked.Remove(currentThreadId)
                            Else
                                _AllHardLocked(currentThreadId) = registeredCount - 1
                            End If
                        End If
                    End SyncLock

                    SyncLock _SyncRoot
                        Interlocked.Decrement(_WaitingOnWritingCount)
                    End SyncLock
                End Try
            End If

            SyncLock _SyncRoot
                ' _WriteThreadId keeps only the latest writer; the write check compares
                ' against it to let the same thread re-enter. _LockedThreads counts each
                ' thread's write locks as _AllEntered does.
                _WriteThreadId = currentThreadId
                If _LockedThreads.TryGetValue(currentThreadId, registeredCount) Then
                    _LockedThreads(currentThreadId) = registeredCount + 1
                Else
                    _LockedThreads.Add(currentThreadId, 0)
                End If
                Interlocked.Increment(_RunningThreadCount)
            End SyncLock

            Interlocked.Increment(_UnlockedThreadCount)
        End SyncLock

    End Sub

    Private Sub RemoveWriteLock()
        Dim currentThreadId = Thread.CurrentThread.ManagedThreadId
        Dim registeredCount As Integer = -1

        SyncLock _SyncWaiter
            If _UnlockedThreadCount > 0 Then Interlocked.Decrement(_UnlockedThreadCount)

            If (_RunningThreadCount > 0) Then
                Interlocked.Decrement(_RunningThreadCount)
                '_WriteThreadId is needed for the writer - if it sets to the current running - not waiting writer it would be possible that a reader could lock again (if the reader runs faster in the dowhileloop on its next iteration than the outer SyncLock of the writer correctly set _ReadThreadId = NoThreadId again!) - which would make absolutely no sense! The reader should first lock after the current writing thread has finished.
                ' The owner stays until the thread releases its last (outer) write lock.
                SyncLock _SyncRoot
                    If _LockedThreads.TryGetValue(currentThreadId, registeredCount) AndAlso (registeredCount > 0) Then
                        _LockedThreads(currentThreadId) = registeredCount - 1
                    Else
                        _LockedThreads.Remove(currentThreadId)
                        ' A thread let in by the deadlock-avoiding choice may still hold a write
                        ' lock; it stays the owner.
                        _WriteThreadId = If(_LockedThreads.Count > 0, _LockedThreads.Keys.First(), NoThreadId)
                    End If
                End SyncLock
                ' The count drops before the pulse, so a woken reader sees the released write.
                Interlocked.Decrement(_WriteLockCount)
                PulseWaitingThreads()
            Else
                Throw New SynchronizationLockException("Unbalanced acquire/release write lock detected.")
            End If
        End SyncLock

        'Removing the current thread id from the entered dictionary is very important cause when the last running thread has exit the SyncLock below we need to be safe that the reading is the running thread again!
        SyncLock (_AllEnteredLocally)
            If _AllEnteredLocally.TryGetValue(currentThreadId, registeredCount) Then
                If (registeredCount = 0) Then
                    _AllEnteredLocally.Remove(currentThreadId)
                Else
                    _AllEnteredLocally(currentThreadId) = registeredCount - 1
                End If
            End If

            If (_SuperUnlockedLocally = currentThreadId) Then
                If (_SuperRunCountLocally > 0) Then
                    Interlocked.Decrement(_SuperRunCountLocally)
                End If
            End If
            ' Unlike RemoveReadLock, the local choice is cleared whenever the count is 0,
            ' whichever thread releases.
            If (_SuperRunCountLocally = 0) Then
                _SuperUnlockedLocally = NoThreadId
            End If
        End SyncLock

        'Removing the current thread id from the entered dictionary is very important cause when the last running thread has exit the SyncLock below we need to be safe that the reading is the running thread again!
        SyncLock _AllEntered
            If _AllEntered.TryGetValue(currentThreadId, registeredCount) Then
                If (registeredCount = 0) Then
                    _AllEntered.Remove(currentThreadId)
                Else
                    _AllEntered(currentThreadId) = registeredCount - 1
                End If
            End If

            If (_SuperUnlocked = currentThreadId) Then
                If (_SuperRunCount > 0) Then
                    Interlocked.Decrement(_SuperRunCount)
                End If
                If (_LocalSuperRunCount > 0) Then
                    Interlocked.Decrement(_LocalSuperRunCount)
                End If
                If (_SuperRunCount = 0) Then
                    _SuperUnlocked = NoThreadId
                End If
            End If
        End SyncLock

    End Sub

    Protected Overridable Sub OnLockedForReading()
        RaiseEvent LockedForReading()
    End Sub

    Protected Overridable Sub OnLockedForWriting()
        RaiseEvent LockedForWriting()
    End Sub


    Protected Overridable Sub OnUnlockedForReading()
        RaiseEvent UnlockedForReading()
    End Sub

    Protected Overridable Sub OnUnlockedForWriting()
        RaiseEvent UnlockedForWriting()
    End Sub

    Private Sub OnInternalUnlocked()
        SyncLock _SyncRoot
            ' Applies a change deferred by the IsThreadSafe setter once no lock is counted.
            ' Monitor locks are re-entrant, so the setter's SyncLock on _SyncRoot succeeds
            ' here on the same thread.
            If (_ReadLockCount = 0) AndAlso (_WriteLockCount = 0) AndAlso (_CacheIsThreadSafe.HasValue) Then
                Me.IsThreadSafe = _CacheIsThreadSafe.Value
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Callers must hold _SyncWaiter; Monitor.PulseAll throws SynchronizationLockException
    ''' otherwise. Pulses only when some thread is counted as waiting.
    ''' </summary>
    Protected Sub PulseWaitingThreads()
        If (_WaitingOnReadingCount > 0) OrElse (_WaitingOnWritingCount > 0) Then
            Monitor.PulseAll(_SyncWaiter)
        End If
    End Sub

#Region "Disposing"

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not (Me._IsDisposed) Then
            _IsDisposed = True
            If (disposing) Then
                ' Nothing converts to False here. While a lock is still counted, the change
                ' waits for its release, so the holder releases it as it was taken.
                Me.IsThreadSafe = Nothing
            End If
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
