Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Cat.Builder.CatCollections
Imports Cat.Builder.CatCollections.Nito.Async

''' <summary>
''' Unit tests for the collection library's support types: filter criteria and nested filter
''' definitions, sort redirects, weak handles and weak event handlers, GenericSynchronizingObject,
''' the older ReadWriteLocker, DisposableArray and HelperMath.Log2. The weak-reference tests create
''' their doomed listeners inside NoInlining helpers. They then run a collect, a finalizer wait and
''' a second collect before raising events, so only the kept listener can still be reached. The
''' locker tests coordinate several threads with reset events, a barrier and joins, and most waits
''' carry timeouts so a deadlock shows up as a failed assertion rather than a stalled run.
''' Recorder.Order is shared, so its test clears it first.
''' </summary>
<TestClass>
Public Class SupportTests

    ''' <summary>
    ''' Builds a criterion on the named Person property, defaulting to Name, so each assertion below
    ''' only varies the filter type and the value.
    ''' </summary>
    Private Shared Function Criterion(ByVal __type As FilterType, ByVal __value As Object, Optional ByVal __property As String = "Name") As FilterCriterion
        Return New FilterCriterion(GetType(Person).GetProperty(__property), __type, __value)
    End Function

    ''' <summary>
    ''' Counts the events it receives; made in a method of its own so nothing else keeps it alive.
    ''' </summary>
    Private Class Listener
        ''' <summary>
        ''' Per-instance tally, so the kept listener's count is separate from the collected one's.
        ''' </summary>
        Public Count As Integer
        ''' <summary>
        ''' Shared across every Listener and fed only by the static handler, whose delegate has no
        ''' target object to lose.
        ''' </summary>
        Public Shared SharedCount As Integer
        Public Sub OnEvent(ByVal sender As Object, ByVal e As EventArgs)
            Count += 1
        End Sub
        Public Shared Sub OnSharedEvent(ByVal sender As Object, ByVal e As EventArgs)
            SharedCount += 1
        End Sub
        Public Sub OnListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
            Count += 1
        End Sub
        Public Sub OnPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            Count += 1
        End Sub
    End Class

    ''' <summary>
    ''' NoInlining keeps the listener's only strong reference in this frame; once the call returns,
    ''' nothing on the caller's stack can root it, and GC.Collect can reclaim it.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Shared Sub SubscribeGoneListener(ByVal __events As WeakEventHandler(Of EventArgs), ByVal __listChanged As WeakListChangedEventHandler, ByVal __propertyChanged As WeakPropertyChangedEventHandler, ByVal __handles As WeakHandleArray(Of Object))
        Dim gone As New Listener()
        __events.AddHandler(AddressOf gone.OnEvent)
        __listChanged.AddHandler(AddressOf gone.OnListChanged)
        __propertyChanged.AddHandler(AddressOf gone.OnPropertyChanged)
        ' The handle array is given the same doomed object, so CleanUp later has exactly one dead
        ' entry to drop.
        __handles.Add(gone)
    End Sub

    ''' <summary>
    ''' Both listeners are reachable only through their weak handles once this returns, so both are
    ''' dead after the collections in the weak test.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Shared Function GoneHandles() As WeakHandle()
        Return {New WeakHandle(New Listener()), New WeakHandle(New Listener())}
    End Function

    <TestMethod>
    Public Sub FilterCriteriaAndDefinitionsMatchItems()
        ' The name has surrounding spaces and mixed case, so each match below also shows trimming
        ' and case-insensitivity; the Id is 7.
        Dim item As New Person(" Ab.c ", 7)
        Assert.IsTrue(Criterion(FilterType.Contains, "b.C").Matches(item))
        Assert.IsFalse(Criterion(FilterType.Contains, "bxc").Matches(item), "the value is literal text")
        Assert.IsTrue(Criterion(FilterType.Begins, "ab").Matches(item))
        ' After trimming, the text begins with "A", so "b" fails while "ab" passed.
        Assert.IsFalse(Criterion(FilterType.Begins, "b").Matches(item))
        Assert.IsTrue(Criterion(FilterType.Matches, "AB.C").Matches(item), "trimmed and case-insensitive")
        Assert.IsFalse(Criterion(FilterType.Matches, "AB").Matches(item))
        Assert.IsTrue(Criterion(FilterType.Equals, 7, "Id").Matches(item))
        Assert.IsTrue(Criterion(FilterType.NotEquals, 8, "Id").Matches(item))
        ' Member is not handled by Matches, and the test expects ArgumentOutOfRangeException
        ' rather than a silent false.
        Assert.ThrowsExactly(Of ArgumentOutOfRangeException)(Function() Criterion(FilterType.Member, "x").Matches(item))

        ' An Or junction whose first criterion fails, nested in an And definition.
        Dim either As New FilterDefinition(Of Person)(GetType(Person).GetProperty("Id"), FilterType.Equals, 1)
        ' With Or, item (Id 7) fails the Id = 1 criterion but passes Begins "ab", so either
        ' matches it.
        either.Junction = FilterJunction.JunctionOr
        either.Criteria.Add(Criterion(FilterType.Begins, "ab"))
        ' both needs Id <> 0 and its nested either definition: Person("zz", 7) passes the first
        ' but fails either, and Person("ab", 0) fails the first.
        Dim both As New FilterDefinition(Of Person)(GetType(Person).GetProperty("Id"), FilterType.NotEquals, 0)
        both.Definitions.Add(either)
        Assert.IsTrue(both.Predicate(item))
        Assert.IsFalse(both.Predicate(New Person("zz", 7)))
        Assert.IsFalse(both.Matches(New Person("ab", 0)))
        ' The non-generic base type's Matches must agree with the typed Predicate.
        Assert.IsTrue(DirectCast(both, FilterDefinition).Matches(item))
    End Sub

    <TestMethod>
    Public Sub SortRedirectMapsAPropertyToTheComparedOne()
        ' Label carries a redirect to Id, while Name carries none.
        Assert.AreEqual("Id", SortRedirectAttribute.GetSortRedirect(GetType(Person), "Label"))
        Assert.IsNull(SortRedirectAttribute.GetSortRedirect(GetType(Person), "Name"))
        Dim moved As FilterCriterion = Criterion(FilterType.Equals, 3, "Label")
        ' The criterion names Label, but the value 3 is compared against Id, which is 3 here.
        Assert.IsTrue(moved.Matches(New Person("x", 3)), "a criterion reads the redirected property")
        moved.FilterInfo = GetType(Person).GetProperty("Name")
        moved.FilterValue = "x"
        ' After FilterInfo moves to Name, "x" is compared against Name; if the Label-to-Id
        ' redirect were kept, Id 3 would be compared with "x" and fail.
        Assert.IsTrue(moved.Matches(New Person("x", 3)), "a moved criterion drops the old redirect")
    End Sub

    <TestMethod>
    Public Sub WeakHandlesAndWeakEventsDoNotKeepTargetsAlive()
        Dim events As New WeakEventHandler(Of EventArgs)()
        Dim listChanged As New WeakListChangedEventHandler()
        Dim propertyChanged As New WeakPropertyChangedEventHandler()
        Dim weakItems As New WeakHandleArray(Of Object)()
        Dim kept As New Listener()
        events.AddHandler(AddressOf kept.OnEvent)
        listChanged.AddHandler(AddressOf kept.OnListChanged)
        propertyChanged.AddHandler(AddressOf kept.OnPropertyChanged)
        weakItems.Add(kept)
        ' A handler on a Shared method has no target instance, so it cannot be collected and must
        ' fire on every raise.
        events.AddHandler(AddressOf Listener.OnSharedEvent)
        SubscribeGoneListener(events, listChanged, propertyChanged, weakItems)
        Dim gone As WeakHandle() = GoneHandles()
        ' Collect, wait for finalizers, then collect again, so objects freed during finalization
        ' are reclaimed too before the checks.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()

        ' The collected subscriber is dropped during the raise; the live one still hears each.
        events.RaiseEvent(Me, EventArgs.Empty)
        listChanged.RaiseEvent(Me, New ListChangedEventArgs(ListChangedType.Reset, -1))
        propertyChanged.RaiseEvent(Me, New PropertyChangedEventArgs("Name"))
        ' One call from each of the three handler kinds reached the kept listener; the gone
        ' listener's three handlers are skipped.
        Assert.AreEqual(3, kept.Count)
        Assert.AreEqual(1, Listener.SharedCount)
        ' CleanUp returns how many dead entries it removed, here the gone listener only.
        Assert.AreEqual(1, weakItems.CleanUp())
        Assert.AreEqual(1, weakItems.Count)
        Assert.IsTrue(weakItems.Contains(kept))

        events.RemoveHandler(AddressOf kept.OnEvent)
        events.RaiseEvent(Me, EventArgs.Empty)
        ' The count stays 3 because the removed handler is no longer called.
        Assert.AreEqual(3, kept.Count)
        events.Dispose()
        listChanged.Dispose()
        propertyChanged.Dispose()

        Dim handle As New WeakHandle(kept)
        ' A handle compares equal to its live target object, not only to another handle.
        Assert.IsTrue(handle.Equals(kept))
        Assert.IsTrue(WeakHandle.Equals(handle, New WeakHandle(kept)))
        Assert.IsFalse(handle.Equals(New Listener()))
        ' Two collected targets with different hash codes do not match.
        Assert.IsFalse(gone(0).IsAlive OrElse gone(1).IsAlive)
        Assert.IsFalse(WeakHandle.Equals(gone(0), gone(1)))
        ' An object the handle matches by hash code gets the handle's hash code from it.
        Dim comparer As IEqualityComparer = New WeakHandle("abc")
        ' Building the string from a char array gives a distinct instance with the same text, so
        ' the match below cannot come from reference identity.
        Dim twin As New String("abc".ToCharArray())
        Assert.IsTrue(comparer.Equals(comparer, twin))
        Assert.AreEqual(comparer.GetHashCode(comparer), comparer.GetHashCode(twin))
    End Sub

    <TestMethod>
    Public Sub SynchronizingObjectRunsDelegatesAndHandsBackResults()
        Dim sync As New GenericSynchronizingObject()
        Assert.IsFalse(sync.InvokeRequired)
        ' Invoke runs the delegate with the argument array and returns its result: 3 + 2 = 5.
        Assert.AreEqual(5, sync.Invoke(New Func(Of Integer, Integer)(Function(x) x + 2), New Object() {3}))
        Dim result As IAsyncResult = sync.BeginInvoke(New Func(Of Integer, Integer)(Function(x) x * 2), New Object() {4})
        ' EndInvoke hands back the delegate's result: 4 * 2 = 8.
        Assert.AreEqual(8, sync.EndInvoke(result))
        Dim failing As New Func(Of Integer)(Function() CInt("x"))
        ' CInt("x") throws inside the delegate; both Invoke and EndInvoke are expected to surface
        ' it wrapped in TargetInvocationException.
        Assert.ThrowsExactly(Of TargetInvocationException)(Function() sync.Invoke(failing, Nothing))
        Assert.ThrowsExactly(Of TargetInvocationException)(Function() sync.EndInvoke(sync.BeginInvoke(failing, Nothing)))
        ' The base SynchronizationContext type is registered as NonReentrantPost.
        Assert.AreEqual(SynchronizationContextProperties.NonReentrantPost, SynchronizationContextRegister.Lookup(GetType(SynchronizationContext)))
    End Sub

    <TestMethod>
    Public Sub OlderLockerGuardsReadersAndWriters()
        ' The event log below records lock transitions in order, so it also proves that nested
        ' acquisitions on one thread are reported.
        Dim locker As New ReadWriteLocker(True)
        Dim seen As New List(Of String)
        AddHandler locker.LockedForReading, Sub() seen.Add("LR")
        AddHandler locker.UnlockedForReading, Sub() seen.Add("UR")
        AddHandler locker.LockedForWriting, Sub() seen.Add("LW")
        AddHandler locker.UnlockedForWriting, Sub() seen.Add("UW")
        Using locker.GetReadLock()
            Assert.IsTrue(locker.IsCurrentThreadLockedForReading())
            Assert.IsFalse(locker.IsCurrentThreadLockedForWriting())
            ' Another reader is let in while this thread reads.
            Dim otherRead As New Thread(Sub() locker.GetReadLock().Dispose())
            otherRead.Start()
            Assert.IsTrue(otherRead.Join(10000))
            Using locker.GetWriteLock()
                Assert.IsTrue(locker.IsCurrentThreadLockedForWriting())
                ' The outer read lock plus the nested write lock on the same thread give a count
                ' of 2.
                Assert.AreEqual(2, locker.LockCount)
            End Using
        End Using
        ' Expected order: main read, other read, other unread, main write, main unwrite, main
        ' unread.
        CollectionAssert.AreEqual({"LR", "LR", "UR", "LW", "UW", "UR"}, seen)
        Assert.IsFalse(locker.IsCurrentThreadLockedForReading())

        ' A writer arriving while a reader holds the lock waits for it; a released nested write
        ' keeps it out too.
        Dim entered As New ManualResetEvent(False)
        Dim writer As New Thread(Sub()
                                     Using locker.GetWriteLock()
                                         entered.Set()
                                     End Using
                                 End Sub)
        Using locker.GetReadLock()
            writer.Start()
            ' Within 300 ms the writer has not entered, because the main thread still holds a read
            ' lock.
            Assert.IsFalse(entered.WaitOne(300))
        End Using
        Assert.IsTrue(entered.WaitOne(10000))
        writer.Join()
        ' Reset so the second writer's Set can be observed separately.
        entered.Reset()
        Using locker.GetWriteLock()
            ' A nested write lock taken and released inside the outer write must not let the
            ' waiting writer in; only the outer release does.
            locker.GetWriteLock().Dispose()
            writer = New Thread(Sub()
                                    Using locker.GetWriteLock()
                                        entered.Set()
                                    End Using
                                End Sub)
            writer.Start()
            Assert.IsFalse(entered.WaitOne(300))
        End Using
        Assert.IsTrue(entered.WaitOne(10000))
        writer.Join()

        ' Safety switched off while a thread waits takes effect when the counts reach zero.
        Dim reader As Thread
        Using locker.GetWriteLock()
            reader = New Thread(Sub() locker.GetReadLock().Dispose())
            reader.Start()
            ' Waits until the reader is actually queued behind the write lock, so the switch below
            ' happens while someone waits.
            SpinWait.SpinUntil(Function() locker.WaitingOnReading > 0, 10000)
            locker.IsThreadSafe = False
            ' The getter still reports True while the lock is held; the change is deferred.
            Assert.IsTrue(locker.IsThreadSafe)
        End Using
        reader.Join()
        ' Once the reader has come and gone and the counts are zero, the deferred False has taken
        ' effect.
        Assert.IsFalse(locker.IsThreadSafe)
        ' A lock held with no one waiting keeps the change back too, and so does Dispose, so the
        ' release still leaves the lock.
        locker.IsThreadSafe = True
        Using locker.GetReadLock()
            locker.IsThreadSafe = False
            Assert.IsTrue(locker.IsThreadSafe)
            locker.IsThreadSafe = True
            ' Dispose queues the same switch-off that IsThreadSafe = False would, overriding the
            ' True just set, and it too waits for this read lock's release.
            locker.Dispose()
            Assert.IsTrue(locker.IsThreadSafe)
        End Using
        Assert.IsFalse(locker.IsCurrentThreadLockedForReading())
        ' After the release, the read lock is gone and the Dispose switch-off has applied.
        Assert.IsFalse(locker.IsThreadSafe)
    End Sub

    <TestMethod>
    Public Sub OlderLockerDoesNotChooseAPriorityThreadOutsideIt()
        Dim locker As New ReadWriteLocker(True)
        ' A separate locker that the priority thread reads from, so that thread is outside the
        ' locker being tested.
        Dim elsewhere As New ReadWriteLocker(True)
        Dim holding As New ManualResetEvent(False)
        Dim release As New ManualResetEvent(False)
        Dim priority As New Thread(Sub()
                                       ' The thread marks itself as priority before taking the
                                       ' read lock on elsewhere.
                                       ReadWriteLocker.UseThisThreadAsPriorityThread = True
                                       Using elsewhere.GetReadLock()
                                           holding.Set()
                                           release.WaitOne()
                                       End Using
                                       ReadWriteLocker.UseThisThreadAsPriorityThread = False
                                   End Sub)
        priority.Start()
        ' Waits until the priority thread holds its lock, so both upgraders run while it exists.
        holding.WaitOne()
        ' The barrier makes both threads hold read locks before either asks to upgrade, so the two
        ' upgrades contend.
        Dim bothRead As New Barrier(2)
        Dim upgrade As ThreadStart = Sub()
                                         Using locker.GetReadLock()
                                             bothRead.SignalAndWait()
                                             locker.GetWriteLock().Dispose()
                                         End Using
                                     End Sub
        Dim one As New Thread(upgrade)
        Dim two As New Thread(upgrade)
        one.Start()
        two.Start()
        ' Timed joins record whether both upgrades finished within 10 s; the assertion comes after
        ' the cleanup.
        Dim bothDone As Boolean = one.Join(10000) AndAlso two.Join(10000)
        ' Releases the priority thread whatever the outcome, so it does not outlive the test.
        release.Set()
        priority.Join()
        Assert.IsTrue(bothDone)
    End Sub

    <TestMethod>
    Public Sub OlderLockerWakesReadersAfterTheWriteAndKeepsTheLastIsThreadSafe()
        Dim locker As New ReadWriteLocker(True)
        ' Repeated eight times because the timing being checked depends on thread scheduling.
        For attempt As Integer = 1 To 8
            Dim reader As New Thread(Sub() locker.GetReadLock().Dispose())
            Dim watch As Diagnostics.Stopwatch
            Using locker.GetWriteLock()
                reader.Start()
                ' Ensures the reader is waiting before the thread-safety flag is toggled.
                SpinWait.SpinUntil(Function() locker.WaitingOnReading > 0, 10000)
                locker.IsThreadSafe = False
                ' Toggling off and back on while a reader waits; the last value, True, must be the
                ' one that sticks.
                locker.IsThreadSafe = True
                Thread.Sleep(300)
                ' Timing starts just before the write lock is released, so it measures how long
                ' the waiting reader takes to wake.
                watch = Diagnostics.Stopwatch.StartNew()
            End Using
            reader.Join()
            ' Under 3 s means the release woke the reader rather than leaving it to some later
            ' timeout.
            Assert.IsTrue(watch.ElapsedMilliseconds < 3000, "try " & attempt & ": " & watch.ElapsedMilliseconds & " ms")
            Assert.IsTrue(locker.IsThreadSafe)
        Next
    End Sub

    ''' <summary>
    ''' Writes its name into the shared Order list on each Dispose, so the test can check call order
    ''' and count.
    ''' </summary>
    Private Class Recorder
        Implements IDisposable
        Public Shared Order As New List(Of String)
        Private _Name As String
        Public Sub New(ByVal __name As String)
            _Name = __name
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Order.Add(_Name)
        End Sub
    End Class

    <TestMethod>
    Public Sub DisposableArrayDisposesItemsOnceInOrder()
        ' Order is shared, so it is cleared to start from an empty log.
        Recorder.Order.Clear()
        Dim items As New DisposableArray(New List(Of IDisposable)({New Recorder("a"), New Recorder("b")}))
        items.Dispose()
        ' A second Dispose must not dispose the items again.
        items.Dispose()
        ' Each item was disposed once, in list order.
        CollectionAssert.AreEqual({"a", "b"}, Recorder.Order)
    End Sub

    <TestMethod>
    Public Sub Log2CountsSignificantBits()
        ' Log2 gives the number of significant bits: 0 has none, 1 has one.
        Assert.AreEqual(0, HelperMath.Log2(0))
        Assert.AreEqual(1, HelperMath.Log2(1))
        Assert.AreEqual(4, HelperMath.Log2(8))
        ' 8 is 1000 and 15 is 1111 in binary, both four bits.
        Assert.AreEqual(4, HelperMath.Log2(15))
    End Sub

End Class
