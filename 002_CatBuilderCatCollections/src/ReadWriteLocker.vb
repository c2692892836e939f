''' <summary>
''' Provides a reentrant read/write lock in which a blocked request waits on a per-instance monitor
''' until it fits the current readers and writer. Each lock call first counts itself. With thread
''' safety on, it then records the thread in shared and per-instance entry tables keyed by managed
''' thread id and loops on Monitor.Wait while the matching NeedsLocked check says to wait. Release
''' undoes the same tables in reverse and pulses the waiters. Shared tables across all instances,
''' plus the same tables per instance, record which threads have entered and which are blocked; when
''' every entered thread is blocked, one thread is chosen and let through, preferring a registered
''' priority thread that has entered. A change to IsThreadSafe waits until no lock is counted, so
''' each release takes the same path as its acquire.
''' </summary>
<System.CLSCompliant(True)> _
Public Class ReadWriteLocker
    Implements IReadWriteLocker

#Region " Static Definitions "

    ''' <summary>
    ''' Interval for each Monitor.Wait in the acquire loops. On timeout the loop rechecks its
    ''' condition and keeps waiting, so a request never fails for taking too long. The interval also
    ''' bounds how long a thread blocked on one instance can miss a deadlock choice made on another
    ''' instance, because that choice pulses only the instance where it was made.
    ''' </summary>
    Private Const LockTimeoutMs As Integer = 6000
    ''' <summary>
    ''' Sentinel for "no thread" in the owner and chosen-thread fields, compared against
    ''' ManagedThreadId values throughout.
    ''' </summary>
    Private Const NoThreadId As Integer = -1

    ''' <summary>
    ''' Shared by every instance: maps a thread id to a nesting weight for threads that have entered
    ''' any locker and not fully left. The weight is one less than the number of entries. A thread
    ''' that enters twice holds 1, drops to 0 on its first release and is removed on its second.
    ''' This dictionary is also the lock object for all shared fields, _PriorityThreads included.
    ''' </summary>
    Private Shared _AllEntered As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Shared table of threads blocked in a wait loop, using the same weight scheme. When its count
    ''' of distinct threads equals that of _AllEntered, every entered thread is waiting and the
    ''' deadlock choice runs.
    ''' </summary>
    Private Shared _AllHardLocked As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Thread picked by the shared deadlock check. While _SuperRunCount is above zero and this
    ''' instance's _LocalSuperRunCount is too, only this thread passes the shared stage and every
    ''' other thread waits.
    ''' </summary>
    Private Shared _SuperUnlocked As Integer = NoThreadId
    ''' <summary>
    ''' Outstanding entries of the chosen thread, starting at 1 for the entry in progress when the
    ''' choice is made. Each further entry by that thread raises it and each release lowers it; at
    ''' zero the choice is cleared.
    ''' </summary>
    Private Shared _SuperRunCount As Integer
    ''' <summary>
    ''' Priority threads in registration order; the deadlock check picks the first one found in the
    ''' entered table.
    ''' </summary>
    Private Shared _PriorityThreads As New List(Of Integer)

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Thread safety defaults to on. With it off, lock calls only adjust the counts and raise
    ''' events, without blocking.
    ''' </summary>
    Public Sub New(Optional ByVal __isThreadSafe As Boolean = True)
        Me.IsThreadSafe = __isThreadSafe
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Marks the calling thread, for all instances, as preferred when the deadlock check must pick
    ''' a thread. Setting True twice keeps a single entry, and setting False on a thread not listed
    ''' changes nothing.
    ''' </summary>
    Public Shared Property UseThisThreadAsPriorityThread() As Boolean
        Get
            SyncLock _AllEntered
                Return _PriorityThreads.Contains(Threading.Thread.CurrentThread.ManagedThreadId)
            End SyncLock
        End Get
        Set(ByVal Value As Boolean)
            Dim __currentThreadId As Integer
            SyncLock _AllEntered
                __currentThreadId = Threading.Thread.CurrentThread.ManagedThreadId
                If Value = True Then
                    If _PriorityThreads.Contains(__currentThreadId) = False Then
                        _PriorityThreads.Add(__currentThreadId)
                    End If
                Else
                    _PriorityThreads.Remove(__currentThreadId)
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Returns True when no lock is counted, held or waited for, so every lock is released the
    ''' same way it was taken.
    ''' </summary>
    Private Function NoLocksHeld() As Boolean

        If Me._ReadLockCount > 0 OrElse _
                Me._WriteLockCount > 0 Then
            Return False
        End If
        Return True
    End Function

    Public Property IsThreadSafe() As Boolean Implements IReadWriteLocker.IsThreadSafe
        Get
            SyncLock Me._SyncRoot
                ' Once Dispose has taken effect this reads False, so new lock calls skip the
                ' synchronizing path.
                Return Me._IsThreadSafe
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock Me._SyncRoot
                If value <> Me._IsThreadSafe Then
                    ' When threads hold or wait for a lock, the new value is parked in
                    ' _CacheIsThreadSafe. OnInternalUnlocked applies it once the read and write
                    ' counts are both zero.
                    If Me.NoLocksHeld() Then
                        Me._IsThreadSafe = value
                        Me._CacheIsThreadSafe = Nothing
                    Else
                        Me._CacheIsThreadSafe = value
                    End If
                Else
                    ' Setting the current value again drops a parked one, so the last value wins.
                    Me._CacheIsThreadSafe = Nothing
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' The sum includes requests still waiting, because LockForReading and LockForWriting raise the
    ''' counts before blocking; one granted reader plus one blocked writer gives 2.
    ''' </summary>
    Public ReadOnly Property LockCount() As Integer
        Get

            SyncLock Me._SyncRoot
                Return (Me._ReadLockCount + Me._WriteLockCount)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Includes readers that are still blocked waiting for the lock.
    ''' </summary>
    Public ReadOnly Property ReadLockCount() As Integer Implements ISimpleReadWriteLockerEventTracker.ReadLockCount
        Get

            SyncLock Me._SyncRoot
                Return Me._ReadLockCount
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property WriteLockCount() As Integer Implements ISimpleReadWriteLockerEventTracker.WriteLockCount
        Get

            SyncLock Me._SyncRoot
                Return Me._WriteLockCount
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property WaitingOnReading() As Integer Implements IReadWriteLocker.WaitingOnReading
        Get
            Return Me._WaitingOnReadingCount
        End Get
    End Property

    Public ReadOnly Property WaitingOnWritingCount() As Integer Implements IReadWriteLocker.WaitingOnWritingCount
        Get
            Return Me._WaitingOnWritingCount
        End Get
    End Property

    ''' <summary>
    ''' True as soon as a read is requested, before AddReadLock has granted it.
    ''' </summary>
    Public ReadOnly Property IsReading() As Boolean
        Get

            SyncLock Me._SyncRoot
                Return (Me._ReadLockCount > 0)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' True as soon as a write is requested, before AddWriteLock has granted it.
    ''' </summary>
    Public ReadOnly Property IsWriting() As Boolean
        Get

            SyncLock Me._SyncRoot
                Return (Me._WriteLockCount > 0)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property IsLocking() As Boolean
        Get

            SyncLock Me._SyncRoot
                Return (Me._ReadLockCount > 0 OrElse Me._WriteLockCount > 0)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Counts only threads inside the wait loop of AddReadLock; a read that passes its first check
    ''' never shows here.
    ''' </summary>
    Public ReadOnly Property IsWaitingOnReading() As Boolean
        Get

            SyncLock Me._SyncRoot
                Return (Me._WaitingOnReadingCount > 0)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property IsWaitingOnWriting() As Boolean
        Get

            SyncLock Me._SyncRoot
                Return (Me._WaitingOnWritingCount > 0)
            End SyncLock
        End Get
    End Property

    Private ReadOnly Property IsWaiting() As Boolean
        Get

            SyncLock Me._SyncRoot
                Return (Me._WaitingOnReadingCount > 0 OrElse Me._WriteLockCount > 0)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' True while the calling thread holds a read or a write lock on this instance.
    ''' </summary>
    Public Function IsCurrentThreadLockedForReading() As Boolean Implements IReadWriteLocker.IsCurrentThreadLockedForReading
        ' The id is read before locking; the nesting _SyncRoot then _ReadingThreadIds matches
        ' AddReadLock, RemoveReadLock and NeedsLockedForWriting.
        Dim __currentThreadId As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        SyncLock Me._SyncRoot
            SyncLock Me._ReadingThreadIds
                Return Me._ReadingThreadIds.ContainsKey(__currentThreadId) OrElse Me._LockedThreads.ContainsKey(__currentThreadId)
            End SyncLock
        End SyncLock
    End Function

    ''' <summary>
    ''' True while the calling thread holds a write lock on this instance.
    ''' </summary>
    Public Function IsCurrentThreadLockedForWriting() As Boolean Implements IReadWriteLocker.IsCurrentThreadLockedForWriting
        SyncLock Me._SyncRoot
            Return Me._LockedThreads.ContainsKey(Threading.Thread.CurrentThread.ManagedThreadId)
        End SyncLock
    End Function

#End Region

#Region " Methods "

    ''' <summary>
    ''' The request is counted first, so a blocked reader already shows in ReadLockCount and holds
    ''' back a parked IsThreadSafe change. LockedForReading is raised only after AddReadLock returns
    ''' with the lock granted.
    ''' </summary>
    Public Sub LockForReading() Implements IComplexReadWriteLocker.LockForReading
        Threading.Interlocked.Increment(Me._ReadLockCount)
        If Me.IsThreadSafe = True Then Me.AddReadLock()
        Me.OnLockedForReading()
    End Sub

    ''' <summary>
    ''' The reader record goes before the count drops, so OnInternalUnlocked sees zero only once the
    ''' release is complete and can then apply a parked IsThreadSafe value.
    ''' </summary>
    Public Sub UnlockForReading() Implements IComplexReadWriteLocker.UnlockForReading
        If Me.IsThreadSafe = True Then
            Me.RemoveReadLock()
        End If
        Threading.Interlocked.Decrement(Me._ReadLockCount)
        Me.OnUnlockedForReading()
        Me.OnInternalUnlocked()
    End Sub

    ''' <summary>
    ''' Same order as LockForReading. Raising the count before AddWriteLock is what lets
    ''' NeedsLockedForReading tell a pending write apart from a granted one.
    ''' </summary>
    Public Sub LockForWriting() Implements IComplexReadWriteLocker.LockForWriting
        Threading.Interlocked.Increment(Me._WriteLockCount)
        If Me.IsThreadSafe = True Then Me.AddWriteLock()
        Me.OnLockedForWriting()
    End Sub

    Public Sub UnlockForWriting() Implements IComplexReadWriteLocker.UnlockForWriting
        ' RemoveWriteLock lowers the count itself before it wakes the waiting threads.
        If Me.IsThreadSafe = True Then
            Me.RemoveWriteLock()
        Else
            ' With thread safety off, nothing else was recorded when the lock was taken, so only
            ' the count is lowered.
            Threading.Interlocked.Decrement(Me._WriteLockCount)
        End If
        Me.OnUnlockedForWriting()
        Me.OnInternalUnlocked()
    End Sub

    ''' <summary>
    ''' Returns True while the caller must keep waiting for a read. The stages run in order: a
    ''' shared deadlock check across all instances, the same check limited to this instance, then
    ''' the ordinary reader/writer rule. It is always called with _SyncWaiter held, which the
    ''' PulseAll calls on that object require.
    ''' </summary>
    Private Function NeedsLockedForReading(ByVal currentThreadId As Integer) As Boolean
        SyncLock _AllEntered
            ' No thread is chosen yet. Equal counts mean every thread that entered is blocked; for
            ' example, threads A and B both entered and both in wait loops gives 2 = 2. A priority
            ' thread that has entered is chosen, otherwise the caller, and either way the caller
            ' returns False and proceeds.
            If _SuperRunCount = 0 Then
                If _AllEntered.Count = _AllHardLocked.Count Then
                    Dim __priorityThreadId As Integer = NoThreadId
                    For Each __thread In _PriorityThreads
                        If _AllEntered.ContainsKey(__thread) = True Then
                            __priorityThreadId = __thread
                            Exit For
                        End If
                    Next
                    If __priorityThreadId <> NoThreadId Then
                        _SuperUnlocked = __priorityThreadId
                    Else
                        _SuperUnlocked = currentThreadId
                    End If
                    ' The count of 1 stands for the chosen thread's current entry; its release
                    ' brings the count to 0, and RemoveReadLock or RemoveWriteLock then clears the
                    ' choice.
                    _SuperRunCount = 1
                    Me._LocalSuperRunCount = 1
                    ' A different thread was chosen, so waiters on this instance are woken to
                    ' recheck; threads waiting on other instances notice at their next timeout.
                    If _SuperUnlocked <> currentThreadId Then
                        Threading.Monitor.PulseAll(Me._SyncWaiter)
                    End If
                    Return False
                Else
                    ' Not every entered thread is blocked, so the chosen id is reset and the later
                    ' stages decide.
                    _SuperUnlocked = NoThreadId
                End If
            Else
                ' A choice is active, but it governs this instance only while _LocalSuperRunCount
                ' is positive; otherwise the per-instance stage decides.
                If _SuperUnlocked <> NoThreadId AndAlso Me._LocalSuperRunCount > 0 Then
                    Return _SuperUnlocked <> currentThreadId
                End If
            End If
        End SyncLock
        ' This stage repeats the check for threads that entered this instance. As in the first
        ' stage, a priority thread that has not entered is not picked, since only its own release
        ' would end the choice.
        SyncLock Me._AllEnteredLocally
            If Me._SuperRunCountLocally = 0 Then
                If Me._AllEnteredLocally.Count = Me._AllHardLockedLocally.Count Then
                    Dim __priorityThreadId As Integer = NoThreadId
                    ' _AllEntered is taken inside _AllEnteredLocally here to read
                    ' _PriorityThreads; new code that nests these two must keep this order so the
                    ' two locks never wait on each other.
                    SyncLock _AllEntered
                        For Each __thread In _PriorityThreads
                            If Me._AllEnteredLocally.ContainsKey(__thread) = True Then
                                __priorityThreadId = __thread
                                Exit For
                            End If
                        Next
                    End SyncLock
                    If __priorityThreadId <> NoThreadId Then
                        Me._SuperUnlockedLocally = __priorityThreadId
                    Else
                        Me._SuperUnlockedLocally = currentThreadId
                    End If
                    Me._SuperRunCountLocally = 1
                    If Me._SuperUnlockedLocally <> currentThreadId Then
                        Threading.Monitor.PulseAll(Me._SyncWaiter)
                    End If
                    Return False
                Else
                    Me._SuperUnlockedLocally = NoThreadId
                End If
            Else
                ' While a per-instance choice is active, only the chosen thread passes; every
                ' other thread on this instance waits, whatever kind of lock it wants.
                Return Me._SuperUnlockedLocally <> currentThreadId
            End If
        End SyncLock
        SyncLock Me._SyncRoot
            ' _WriteLockCount is raised before AddWriteLock, so it includes requests that are
            ' still waiting. When the two counts are equal, no write request has been granted. The
            ' write owner must also be nobody; the owner itself may always read.
            If (Me._WaitingOnWritingCount = Me._WriteLockCount AndAlso _
                Me._WriteThreadId = NoThreadId) OrElse Me._WriteThreadId = currentThreadId Then Return False
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs the same two deadlock stages as NeedsLockedForReading, kept alike line for line; only
    ''' the final rule differs.
    ''' </summary>
    Private Function NeedsLockedForWriting(ByVal currentThreadId As Integer) As Boolean
        SyncLock _AllEntered
            If _SuperRunCount = 0 Then
                If _AllEntered.Count = _AllHardLocked.Count Then
                    Dim __priorityThreadId As Integer = NoThreadId
                    For Each __thread In _PriorityThreads
                        If _AllEntered.ContainsKey(__thread) = True Then
                            __priorityThreadId = __thread
                            Exit For
                        End If
                    Next
                    If __priorityThreadId <> NoThreadId Then
                        _SuperUnlocked = __priorityThreadId
                    Else
                        _SuperUnlocked = currentThreadId
                    End If
                    _SuperRunCount = 1
                    Me._LocalSuperRunCount = 1
                    If _SuperUnlocked <> currentThreadId Then
                        Threading.Monitor.PulseAll(Me._SyncWaiter)
                    End If
                    Return False
                Else
                    _SuperUnlocked = NoThreadId
                End If
            Else
                If _SuperUnlocked <> NoThreadId AndAlso Me._LocalSuperRunCount > 0 Then
                    Return _SuperUnlocked <> currentThreadId
                End If
            End If
        End SyncLock

        SyncLock Me._AllEnteredLocally
            If Me._SuperRunCountLocally = 0 Then
                If Me._AllEnteredLocally.Count = Me._AllHardLockedLocally.Count Then
                    Dim __priorityThreadId As Integer = NoThreadId
                    SyncLock _AllEntered
                        For Each __thread In _PriorityThreads
                            If Me._AllEnteredLocally.ContainsKey(__thread) = True Then
                                __priorityThreadId = __thread
                                Exit For
                            End If
                        Next
                    End SyncLock
                    If __priorityThreadId <> NoThreadId Then
                        Me._SuperUnlockedLocally = __priorityThreadId
                    Else
                        Me._SuperUnlockedLocally = currentThreadId
                    End If
                    Me._SuperRunCountLocally = 1
                    If Me._SuperUnlockedLocally <> currentThreadId Then
                        Threading.Monitor.PulseAll(Me._SyncWaiter)
                    End If
                    Return False
                Else
                    Me._SuperUnlockedLocally = NoThreadId
                End If
            Else
                Return Me._SuperUnlockedLocally <> currentThreadId
            End If
        End SyncLock

        ' A write may go ahead when no other thread owns the write and no other thread reads. If
        ' the caller is the only reader, it may proceed, so a reader can also take the write. If
        ' the readers are the caller and B, the count is 2 and it waits. If there are no readers
        ' and the caller already owns the write, a nested write proceeds.
        SyncLock Me._SyncRoot
            SyncLock Me._ReadingThreadIds
                If Me._ReadingThreadIds.Count > 1 Then
                    Return True
                ElseIf Me._WriteThreadId <> NoThreadId AndAlso Me._WriteThreadId <> currentThreadId Then
                    Return True
                ElseIf Me._ReadingThreadIds.Count > 1 Then
                    Return True
                ElseIf Me._ReadingThreadIds.Count = 1 Then
                    Return (Me._ReadingThreadIds.ContainsKey(currentThreadId) = False)
                End If
                Return False
            End SyncLock
        End SyncLock
    End Function

#End Region

#Region " Locking "

    ''' <summary>
    ''' Guards the counts, the write owner and _LockedThreads; the add and remove methods take it
    ''' inside _SyncWaiter.
    ''' </summary>
    Private _SyncRoot As New Object
    ''' <summary>
    ''' Monitor on which blocked requests wait and are pulsed. Each add and remove runs its main
    ''' part holding it, and Monitor.Wait releases it so other threads can release their locks while
    ''' one waits.
    ''' </summary>
    Private _SyncWaiter As New Object
    Private _WriteSyncRoot As New Object
    ''' <summary>
    ''' This instance's share of the shared choice. It is set to 1 when the choice is made here and
    ''' follows _SuperRunCount when the chosen thread enters or leaves this instance, so a choice
    ''' made only on another instance does not stop this instance's threads in the shared stage.
    ''' </summary>
    Private _LocalSuperRunCount As Integer
    Private _IsThreadSafe As Boolean
    ''' <summary>
    ''' IsThreadSafe value waiting to be applied; Nothing when none is parked.
    ''' </summary>
    Private _CacheIsThreadSafe As Boolean?
    ''' <summary>
    ''' Thread that owns the write lock; it stays set while that thread holds nested write locks.
    ''' </summary>
    Private _WriteThreadId As Integer = NoThreadId
    ''' <summary>
    ''' Maps a reader's thread id to its nesting weight, where 0 means one read. Its distinct-key
    ''' count is what NeedsLockedForWriting compares.
    ''' </summary>
    Private _ReadingThreadIds As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Maps a writer's thread id to its nesting weight, using the same scheme as _ReadingThreadIds.
    ''' </summary>
    Private _LockedThreads As New Dictionary(Of Integer, Integer)

    Private _ReadLockCount As Integer
    Private _WriteLockCount As Integer
    Private _WaitingOnReadingCount As Integer
    Private _WaitingOnWritingCount As Integer

    ''' <summary>
    ''' Adjusted around each add and remove and kept from going below zero by the guards there; no
    ''' decision reads it.
    ''' </summary>
    Private _UnlockedThreadCount As Integer
    ''' <summary>
    ''' Granted locks of both kinds on this instance; a release while it is zero throws
    ''' SynchronizationLockException.
    ''' </summary>
    Private _RunningThreadCount As Integer

#End Region

#Region " Lock Object "

    Public Function GetReadLock() As IDisposable Implements ISimpleReadWriteLocker.GetReadLock
        Return New LockObject(Me, LockType.Read)
    End Function

    Public Function GetWriteLock() As IDisposable Implements ISimpleReadWriteLocker.GetWriteLock
        Return New LockObject(Me, LockType.Write)
    End Function

    Private _IsDisposed As Boolean = False

    ''' <summary>
    ''' Grants a read with thread safety on. The thread enters the shared and per-instance entry
    ''' tables before _SyncWaiter is taken, so deadlock checks already count it as entered. If it
    ''' must wait, it is also in the blocked tables for the length of the wait, and the Finally
    ''' block takes it out even if the wait is interrupted. Once allowed, it is recorded as a
    ''' reader.
    ''' </summary>
    Private Sub AddReadLock()
        Dim __currentThreadId As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Dim __weight As Integer
        __weight = NoThreadId
        SyncLock _AllEntered
            If _AllEntered.TryGetValue(__currentThreadId, __weight) = True Then
                _AllEntered.Item(__currentThreadId) = __weight + 1
            Else
                _AllEntered.Add(__currentThreadId, 0)
            End If
            ' A further entry by the chosen thread adds to the choice's count, so the choice holds
            ' until every one of its entries is released.
            If _SuperUnlocked = __currentThreadId Then
                Threading.Interlocked.Increment(_SuperRunCount)
                Threading.Interlocked.Increment(Me._LocalSuperRunCount)
            End If
        End SyncLock

        SyncLock Me._AllEnteredLocally
            If Me._AllEnteredLocally.TryGetValue(__currentThreadId, __weight) = True Then
                Me._AllEnteredLocally.Item(__currentThreadId) = __weight + 1
            Else
                Me._AllEnteredLocally.Add(__currentThreadId, 0)
            End If
            If Me._SuperUnlockedLocally = __currentThreadId Then
                Threading.Interlocked.Increment(Me._SuperRunCountLocally)
            End If
        End SyncLock

        SyncLock Me._SyncWaiter
            If Me._UnlockedThreadCount > 0 Then
                Threading.Interlocked.Decrement(Me._UnlockedThreadCount)
            End If

            ' The first call comes before the thread is in the blocked tables, so the deadlock
            ' stage usually sees unequal counts here. Inside the loop the thread counts as
            ' blocked, and if every entered thread is blocked too, a thread is chosen.
            If Me.NeedsLockedForReading(__currentThreadId) Then
                Try
                    SyncLock Me._SyncRoot
                        Threading.Interlocked.Increment(Me._WaitingOnReadingCount)
                    End SyncLock
                    SyncLock _AllEntered
                        If _AllHardLocked.TryGetValue(__currentThreadId, __weight) = True Then
                            _AllHardLocked.Item(__currentThreadId) = __weight + 1
                        Else
                            _AllHardLocked.Add(__currentThreadId, 0)
                        End If
                    End SyncLock
                    SyncLock Me._AllEnteredLocally
                        If Me._AllHardLockedLocally.TryGetValue(__currentThreadId, __weight) = True Then
                            Me._AllHardLockedLocally.Item(__currentThreadId) = __weight + 1
                        Else
                            Me._AllHardLockedLocally.Add(__currentThreadId, 0)
                        End If
                    End SyncLock
                    ' Each pass rechecks after a pulse from a release or a deadlock choice, or
                    ' after the timeout.
                    Do While Me.NeedsLockedForReading(__currentThreadId)
                        Threading.Monitor.Wait(Me._SyncWaiter, LockTimeoutMs)
                    Loop
                Finally
                    ' Undoes the blocked-table entries one step each, removing a key whose weight
                    ' is 0, then lowers the waiting count.
                    SyncLock Me._AllEnteredLocally
                        If Me._AllHardLockedLocally.TryGetValue(__currentThreadId, __weight) = True Then
                            If __weight = 0 Then
                                Me._AllHardLockedLocally.Remove(__currentThreadId)
                            Else
                                Me._AllHardLockedLocally.Item(__currentThreadId) = __weight - 1
                            End If
                        End If
                    End SyncLock
                    SyncLock _AllEntered
                        If _AllHardLocked.TryGetValue(__currentThreadId, __weight) = True Then
                            If __weight = 0 Then
                                _AllHardLocked.Remove(__currentThreadId)
                            Else
                                _AllHardLocked.Item(__currentThreadId) = __weight - 1
                            End If
                        End If
                    End SyncLock
                    SyncLock Me._SyncRoot
                        Threading.Interlocked.Decrement(Me._WaitingOnReadingCount)
                    End SyncLock
                End Try
            End If

            ' Reader record and running count change together under _SyncRoot, so the final rule
            ' in NeedsLockedForWriting sees both or neither.
            SyncLock Me._SyncRoot
                SyncLock Me._ReadingThreadIds
                    If Me._ReadingThreadIds.TryGetValue(__currentThreadId, __weight) = True Then
                        Me._ReadingThreadIds.Item(__currentThreadId) = __weight + 1
                    Else
                        Me._ReadingThreadIds.Add(__currentThreadId, 0)
                    End If
                End SyncLock
                Threading.Interlocked.Increment(Me._RunningThreadCount)
            End SyncLock

            Threading.Interlocked.Increment(Me._UnlockedThreadCount)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Releases a read. The reader record and running count change under _SyncWaiter before the
    ''' pulse, so woken waiters see them; only after that does the thread leave the entry tables.
    ''' </summary>
    Private Sub RemoveReadLock()
        Dim __currentThreadId As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Dim __weight As Integer
        __weight = NoThreadId

        SyncLock Me._SyncWaiter
            If Me._UnlockedThreadCount > 0 Then Threading.Interlocked.Decrement(Me._UnlockedThreadCount)

            ' No lock is granted on this instance, so this is a release without a matching
            ' acquire. It throws, and the tables below are left as they were.
            If Me._RunningThreadCount > 0 Then
                SyncLock Me._SyncRoot
                    ' The thread leaves the readers as it leaves _AllEntered.
                    SyncLock Me._ReadingThreadIds
                        If Me._ReadingThreadIds.TryGetValue(__currentThreadId, __weight) = True Then
                            If __weight = 0 Then
                                Me._ReadingThreadIds.Remove(__currentThreadId)
                            Else
                                Me._ReadingThreadIds.Item(__currentThreadId) = __weight - 1
                            End If
                        End If
                    End SyncLock
                    Threading.Interlocked.Decrement(Me._RunningThreadCount)
                End SyncLock

                ' Called while _SyncWaiter is held, as PulseAll requires.
                Me.PulseWaitingThreads()
            Else
                Throw New Threading.SynchronizationLockException("Unbalanced acquire/release read lock detected.")
            End If
        End SyncLock


        SyncLock Me._AllEnteredLocally
            If Me._AllEnteredLocally.TryGetValue(__currentThreadId, __weight) = True Then
                If __weight = 0 Then
                    Me._AllEnteredLocally.Remove(__currentThreadId)
                Else
                    Me._AllEnteredLocally.Item(__currentThreadId) = __weight - 1
                End If
            End If
            ' When the chosen thread's last entry on this instance is released, the per-instance
            ' choice ends, and a new one can be made once all threads here are blocked again.
            If Me._SuperUnlockedLocally = __currentThreadId Then
                If Me._SuperRunCountLocally > 0 Then
                    Threading.Interlocked.Decrement(Me._SuperRunCountLocally)
                End If
                If Me._SuperRunCountLocally = 0 Then
                    Me._SuperUnlockedLocally = NoThreadId
                End If
            End If
        End SyncLock
        SyncLock _AllEntered
            If _AllEntered.TryGetValue(__currentThreadId, __weight) = True Then
                If __weight = 0 Then
                    _AllEntered.Remove(__currentThreadId)
                Else
                    _AllEntered.Item(__currentThreadId) = __weight - 1
                End If
            End If
            If _SuperUnlocked = __currentThreadId Then
                If _SuperRunCount > 0 Then
                    Threading.Interlocked.Decrement(_SuperRunCount)
                End If
                If Me._LocalSuperRunCount > 0 Then
                    Threading.Interlocked.Decrement(Me._LocalSuperRunCount)
                End If
                ' The shared choice ends only when its count, summed over every instance, reaches
                ' zero.
                If _SuperRunCount = 0 Then
                    _SuperUnlocked = NoThreadId
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Follows the structure of AddReadLock, with NeedsLockedForWriting as the wait condition and
    ''' the thread recorded as write owner instead of reader.
    ''' </summary>
    Private Sub AddWriteLock()
        Dim __currentThreadId As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Dim __weight As Integer
        __weight = NoThreadId
        SyncLock _AllEntered
            If _AllEntered.TryGetValue(__currentThreadId, __weight) = True Then
                _AllEntered.Item(__currentThreadId) = __weight + 1
            Else
                _AllEntered.Add(__currentThreadId, 0)
            End If
            If _SuperUnlocked = __currentThreadId Then
                Threading.Interlocked.Increment(_SuperRunCount)
                Threading.Interlocked.Increment(Me._LocalSuperRunCount)
            End If
        End SyncLock

        SyncLock Me._AllEnteredLocally
            If Me._AllEnteredLocally.TryGetValue(__currentThreadId, __weight) = True Then
                Me._AllEnteredLocally.Item(__currentThreadId) = __weight + 1
            Else
                Me._AllEnteredLocally.Add(__currentThreadId, 0)
            End If
            If Me._SuperUnlockedLocally = __currentThreadId Then
                Threading.Interlocked.Increment(Me._SuperRunCountLocally)
            End If
        End SyncLock

        SyncLock Me._SyncWaiter
            If Me._UnlockedThreadCount > 0 Then
                Threading.Interlocked.Decrement(Me._UnlockedThreadCount)
            End If

            If Me.NeedsLockedForWriting(__currentThreadId) Then
                Try
                    SyncLock Me._SyncRoot
                        Threading.Interlocked.Increment(Me._WaitingOnWritingCount)
                    End SyncLock
                    SyncLock _AllEntered
                        If _AllHardLocked.TryGetValue(__currentThreadId, __weight) = True Then
                            _AllHardLocked.Item(__currentThreadId) = __weight + 1
                        Else
                            _AllHardLocked.Add(__currentThreadId, 0)
                        End If
                    End SyncLock
                    SyncLock Me._AllEnteredLocally
                        If Me._AllHardLockedLocally.TryGetValue(__currentThreadId, __weight) = True Then
                            Me._AllHardLockedLocally.Item(__currentThreadId) = __weight + 1
                        Else
                            Me._AllHardLockedLocally.Add(__currentThreadId, 0)
                        End If
                    End SyncLock
                    Do While Me.NeedsLockedForWriting(__currentThreadId)
                        Threading.Monitor.Wait(Me._SyncWaiter, LockTimeoutMs)
                    Loop
                Finally
                    SyncLock Me._AllEnteredLocally
                        If Me._AllHardLockedLocally.TryGetValue(__currentThreadId, __weight) = True Then
                            If __weight = 0 Then
                                Me._AllHardLockedLocally.Remove(__currentThreadId)
                            Else
                                Me._AllHardLockedLocally.Item(__currentThreadId) = __weight - 1
                            End If
                        End If
                    End SyncLock

                    SyncLock _AllEntered
                        If _AllHardLocked.TryGetValue(__currentThreadId, __weight) = True Then
                            If __weight = 0 Then
                                _AllHardLocked.Remove(__currentThreadId)
                            Else
                                _AllHardLocked.Item(__currentThreadId) = __weight - 1
                            End If
                        End If
                    End SyncLock

                    SyncLock Me._SyncRoot
                        Threading.Interlocked.Decrement(Me._WaitingOnWritingCount)
                    End SyncLock
                End Try
            End If

            SyncLock Me._SyncRoot
                ' Set on every grant, including a nested write by the thread that already owns it.
                Me._WriteThreadId = __currentThreadId
                ' _LockedThreads counts each thread's write locks as _AllEntered does.
                If Me._LockedThreads.TryGetValue(__currentThreadId, __weight) = True Then
                    Me._LockedThreads.Item(__currentThreadId) = __weight + 1
                Else
                    Me._LockedThreads.Add(__currentThreadId, 0)
                End If
                Threading.Interlocked.Increment(Me._RunningThreadCount)
            End SyncLock
            Threading.Interlocked.Increment(Me._UnlockedThreadCount)
        End SyncLock
    End Sub

    Private Sub RemoveWriteLock()
        Dim __currentThreadId As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Dim __weight As Integer
        __weight = NoThreadId

        SyncLock Me._SyncWaiter
            If Me._UnlockedThreadCount > 0 Then
                Threading.Interlocked.Decrement(Me._UnlockedThreadCount)
            End If
            If Me._RunningThreadCount > 0 Then
                Threading.Interlocked.Decrement(Me._RunningThreadCount)
                ' Clears the owner and lowers the count before pulsing, so woken threads see the write
                ' as released. The owner stays until the thread releases its last (outer) write lock.
                SyncLock Me._SyncRoot
                    ' For example, a thread holding two nested writes has weight 1. Its first
                    ' release sets the weight to 0 and it stays owner; its second removes the key
                    ' and the owner is recomputed.
                    If Me._LockedThreads.TryGetValue(__currentThreadId, __weight) = True AndAlso __weight > 0 Then
                        Me._LockedThreads.Item(__currentThreadId) = __weight - 1
                    Else
                        Me._LockedThreads.Remove(__currentThreadId)
                        ' A thread let in by the deadlock-avoiding choice may still hold a write
                        ' lock; it stays the owner.
                        Me._WriteThreadId = If(Me._LockedThreads.Count > 0, Me._LockedThreads.Keys.First(), NoThreadId)
                    End If
                End SyncLock
                Threading.Interlocked.Decrement(Me._WriteLockCount)
                Me.PulseWaitingThreads()
            Else
                Throw New Threading.SynchronizationLockException("Unbalanced acquire/release write lock detected.")
            End If
        End SyncLock

        SyncLock Me._AllEnteredLocally
            If Me._AllEnteredLocally.TryGetValue(__currentThreadId, __weight) = True Then
                If __weight = 0 Then
                    Me._AllEnteredLocally.Remove(__currentThreadId)
                Else
                    Me._AllEnteredLocally.Item(__currentThreadId) = __weight - 1
                End If
            End If
            If Me._SuperUnlockedLocally = __currentThreadId Then
                If Me._SuperRunCountLocally > 0 Then
                    Threading.Interlocked.Decrement(Me._SuperRunCountLocally)
                End If
            End If
            ' Unlike RemoveReadLock, this check runs even when the releasing thread is not the
            ' chosen one, so a chosen id whose count already reached zero is cleared here too.
            If Me._SuperRunCountLocally = 0 Then
                Me._SuperUnlockedLocally = NoThreadId
            End If
        End SyncLock
        SyncLock _AllEntered
            If _AllEntered.TryGetValue(__currentThreadId, __weight) = True Then
                If __weight = 0 Then
                    _AllEntered.Remove(__currentThreadId)
                Else
                    _AllEntered.Item(__currentThreadId) = __weight - 1
                End If
            End If
            If _SuperUnlocked = __currentThreadId Then
                If _SuperRunCount > 0 Then
                    Threading.Interlocked.Decrement(_SuperRunCount)
                End If
                If Me._LocalSuperRunCount > 0 Then
                    Threading.Interlocked.Decrement(Me._LocalSuperRunCount)
                End If
                If _SuperRunCount = 0 Then
                    _SuperUnlocked = NoThreadId
                End If
            End If
        End SyncLock
    End Sub

#End Region

#Region " Trick Event "

    ''' <summary>
    ''' Per-instance counterparts of _AllEntered, _AllHardLocked, _SuperUnlocked and _SuperRunCount,
    ''' used by the second stage of both NeedsLocked methods. _AllEnteredLocally is also the lock
    ''' object for all four.
    ''' </summary>
    Private _AllEnteredLocally As New Dictionary(Of Integer, Integer)
    Private _AllHardLockedLocally As New Dictionary(Of Integer, Integer)
    Private _SuperUnlockedLocally As Integer = NoThreadId
    Private _SuperRunCountLocally As Integer

#End Region

#Region " Read Write Event Tracker "

    ''' <summary>
    ''' Raised on the calling thread after a lock is granted or released, with no internal lock
    ''' held, so a handler may call back into this locker.
    ''' </summary>
    Public Event LockedForReading() Implements ISimpleReadWriteLockerEventTracker.LockedForReading
    Public Event UnlockedForReading() Implements ISimpleReadWriteLockerEventTracker.UnlockedForReading
    Public Event LockedForWriting() Implements ISimpleReadWriteLockerEventTracker.LockedForWriting
    Public Event UnlockedForWriting() Implements ISimpleReadWriteLockerEventTracker.UnlockedForWriting

    ''' <summary>
    ''' Overridable hooks; an override that does not call RaiseEvent suppresses the matching event.
    ''' </summary>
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

#End Region

#Region " OnUnlocked "

    ''' <summary>
    ''' Applies a parked IsThreadSafe value once both counts are zero; the setter takes _SyncRoot
    ''' again, which Monitor allows on the same thread. For example, IsThreadSafe set False while
    ''' one read is held parks False, and the matching UnlockForReading drops _ReadLockCount to 0,
    ''' so this applies it.
    ''' </summary>
    Private Sub OnInternalUnlocked()


        SyncLock Me._SyncRoot
            If Me._ReadLockCount = 0 AndAlso Me._WriteLockCount = 0 AndAlso Me._CacheIsThreadSafe.HasValue Then
                Me.IsThreadSafe = Me._CacheIsThreadSafe.Value
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Must be called while holding _SyncWaiter, since Monitor.PulseAll throws
    ''' SynchronizationLockException otherwise. It skips the pulse when neither waiting count is
    ''' above zero.
    ''' </summary>
    Protected Sub PulseWaitingThreads()
        If Me._WaitingOnReadingCount > 0 OrElse Me._WaitingOnWritingCount > 0 Then
            Threading.Monitor.PulseAll(Me._SyncWaiter)
        End If
    End Sub

#End Region

#Region " Disposable Pattern "

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the first call does anything; later calls return at once.
        If Not (Me._IsDisposed) Then
            ' mark this object as dispose so 
            '  nobody else will lock it ever!
            Me._IsDisposed = True
            If disposing = True Then
                ' Turning safety off is deferred while threads hold or wait for a lock. When
                ' called with disposing False, only the flag is set.
                Me.IsThreadSafe = False 'try and dispose the lock immediately
            End If
        End If
    End Sub

    ''' <summary>
    ''' Disposes managed state through the overload and then suppresses finalization.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
