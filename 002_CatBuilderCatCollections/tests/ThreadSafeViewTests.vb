Imports Cat.Builder.CatCollections

''' <summary>
''' Unit tests for ThreadSafeView(Of Person), checking that changes made through the view reach its
''' source list and source changes appear in the view. Changes made while the view is being
''' enumerated are queued and replayed in order once the read ends. Further tests cover buffering,
''' filtering, sorting, AddNew and event marshalling. Most tests build their view through ViewOver,
''' which also stores the source in _Source so the test can edit and inspect it directly.
''' OtherThread claims that every call needs marshalling but runs it at once, so posted events
''' arrive before the call that caused them returns.
''' </summary>
<TestClass>
Public Class ThreadSafeViewTests

    ''' <summary>
    ''' One ascending sort on Name, used both for sorted sources and for sorted views.
    ''' </summary>
    Private Shared ReadOnly ByName As ListSortDescriptionCollection = Person.Sorts(New ListSortDescription(Person.Descriptor("Name"), ListSortDirection.Ascending))

    ''' <summary>
    ''' Source list behind the current test's view, set by ViewOver or directly by a test, so
    ''' assertions can inspect what reached it.
    ''' </summary>
    Private _Source As SortingList(Of Person)

    ''' <summary>
    ''' A view over a caller's source list, both sorted by Name.
    ''' </summary>
    Private Function ViewOver(ByVal ParamArray __names() As String) As ThreadSafeView(Of Person)
        ' The source is itself sorted by Name, so its order after any edit is alphabetical,
        ' independent of the index a view inserts at.
        _Source = New SortingList(Of Person)(True, ByName)
        _Source.AddRange(__names.Select(Function(n) New Person(n)))
        Return New ThreadSafeView(Of Person)(_Source, ByName, True)
    End Function

    ''' <summary>
    ''' An ISynchronizeInvoke whose thread is always another one; it runs what it is given at once
    ''' and records the ListChanged notices passed through it.
    ''' </summary>
    Private Class OtherThread
        Implements ISynchronizeInvoke
        ''' <summary>
        ''' ListChangedType names of every call routed through BeginInvoke.
        ''' </summary>
        Public Posted As New List(Of String)
        Public ReadOnly Property InvokeRequired As Boolean Implements ISynchronizeInvoke.InvokeRequired
            Get
                Return True
            End Get
        End Property
        Public Function BeginInvoke(ByVal method As [Delegate], ByVal args() As Object) As IAsyncResult Implements ISynchronizeInvoke.BeginInvoke
            ' Reads the second argument as ListChangedEventArgs; calls carrying anything else
            ' there would throw.
            Posted.Add(DirectCast(args(1), ListChangedEventArgs).ListChangedType.ToString())
            ' Runs the call synchronously on the caller's thread, so the handler has run by the
            ' time BeginInvoke returns.
            method.DynamicInvoke(args)
            Return Nothing
        End Function
        Public Function EndInvoke(ByVal result As IAsyncResult) As Object Implements ISynchronizeInvoke.EndInvoke
            Return Nothing
        End Function
        Public Function Invoke(ByVal method As [Delegate], ByVal args() As Object) As Object Implements ISynchronizeInvoke.Invoke
            Return method.DynamicInvoke(args)
        End Function
    End Class

    <TestMethod>
    Public Sub SourceChangesAppearInTheView()
        Dim view As ThreadSafeView(Of Person) = ViewOver("c", "a")
        Assert.AreEqual("a,c", Person.Names(view))
        _Source.Add(New Person("b"))
        _Source.Add(New Person("d"))
        Assert.AreEqual("a,b,c,d", Person.Names(view))
        ' The source is sorted by Name, so index 0 is "a".
        _Source.Remove(_Source(0))
        Assert.AreEqual("b,c,d", Person.Names(view))
        _Source.Clear()
        Assert.AreEqual(0, view.Count)
    End Sub

    <TestMethod>
    Public Sub ViewChangesReachTheSource()
        Dim view As ThreadSafeView(Of Person) = ViewOver("b")
        Dim notices As New List(Of String)
        AddHandler view.BeforeListChanged, Sub(s, e) notices.Add("before " & e.ListChangedType.ToString())
        AddHandler view.ListChanged, Sub(s, e) notices.Add(e.ListChangedType.ToString())
        view.Add(New Person("a"))
        ' The index 0 does not hold: the sorted source places "e" by name.
        view.Insert(0, New Person("e"))
        view.AddRange({New Person("c"), New Person("c")})
        view.InsertRange(0, {New Person("d")})
        Assert.AreEqual("a,b,c,c,d,e", Person.Names(_Source))
        ' The view is sorted too, so view(2) is the first "c".
        view.Remove(view(2))
        ' Index 0 is "a", leaving b,c,d,e.
        view.RemoveAt(0)
        Assert.AreEqual("b,c,d,e", Person.Names(_Source))
        ' Replacing "b" with "f" gives c,d,e,f after sorting.
        view(0) = New Person("f")
        Assert.AreEqual("c,d,e,f", Person.Names(_Source))
        CollectionAssert.Contains(notices, "before ItemAdded")
        CollectionAssert.Contains(notices, "ItemDeleted")
        view.Clear()
        Assert.AreEqual(0, _Source.Count)

        ' Move and Swap act on an unsorted view.
        Dim plainSource As New SortingList(Of Person)()
        Dim plain As New ThreadSafeView(Of Person)(plainSource, Nothing, True)
        plain.AddRange({New Person("x"), New Person("y"), New Person("z")})
        ' Moving "x" from 0 to 2 shifts the others left: y,z,x.
        Assert.IsTrue(plain.Move(0, 2))
        Assert.AreEqual("y,z,x", Person.Names(plain))
        Assert.IsTrue(plain.Swap(0, 1))
        Assert.AreEqual("z,y,x", Person.Names(plain))
        ' The source keeps its insertion order, since Move and Swap only reorder the view.
        Assert.AreEqual("x,y,z", Person.Names(plainSource), "moves stay in the view")
    End Sub

    <TestMethod>
    Public Sub ItemsWithEqualSortValuesAreKeptBothWays()
        Dim view As ThreadSafeView(Of Person) = ViewOver("c", "a")
        ' A second "c" in the source does not displace the first in the view.
        _Source.Add(New Person("c"))
        Assert.AreEqual("a,c,c", Person.Names(view))
        view.Add(New Person("h"))
        view.Add(New Person("h"))
        Dim twice As New Person("k")
        view.Add(twice)
        ' The same instance added twice gives two entries; Remove drops only one of them.
        view.Add(twice)
        Assert.AreEqual("a,c,c,h,h,k,k", Person.Names(_Source))
        view.Remove(twice)
        Assert.AreEqual("a,c,c,h,h,k", Person.Names(_Source))
        Assert.AreEqual("a,c,c,h,h,k", Person.Names(view))
    End Sub

    <TestMethod>
    Public Sub ItemsTheFilterHoldsBackStayInTheSource()
        ' Label shows name and Id, which tells apart the two "a" items.
        Dim labels = Function(__items As IEnumerable(Of Person)) String.Join(",", __items.Select(Function(p) p.Label))
        ' Items for which the filter predicate is true are the ones held back from the view.
        Dim holdBackA1 As Predicate(Of Person) = Function(p As Person) p.Name = "a" AndAlso p.Id = 1

        ' Buffered in a view with its own list, then pushed to it.
        Dim own As New ThreadSafeView(Of Person)(True, ByName, True)
        own.AddRange({New Person("b"), New Person("a", 1), New Person("a", 2)})
        own.Add(New Person("c"))
        ' Pushes the buffered items to the view's own list before the filter is set.
        own.BufferChanges = False
        own.FilterPredicate = holdBackA1
        ' a#1 is held back from the view but still in the internal list, which is sorted by Name.
        Assert.AreEqual("a#1,a#2,b#0,c#0", labels(DirectCast(own.InternalItems, SortingList(Of Person))))

        ' A caller's unsorted source under a sorted view.
        Dim source As New SortingList(Of Person)()
        source.AddRange({New Person("a", 1), New Person("a", 2), New Person("b")})
        Dim view As New ThreadSafeView(Of Person)(source, ByName, True)
        view.FilterPredicate = holdBackA1
        ' The unsorted source keeps all three items in their original order.
        Assert.AreEqual("a#1,a#2,b#0", labels(source))

        ' An edit that the filter now holds back.
        view.KeepFiltered = True
        view.FilterPredicate = Function(p As Person) p.Name = "z"
        ' Renaming the third source item "b" to "z" makes the filter hold it back, since
        ' KeepFiltered applies the filter to edits.
        source(2).Name = "z"
        Assert.AreEqual("a,a", Person.Names(view))
        ' The source still has three items; the filter only hides one.
        Assert.AreEqual(3, source.Count)
    End Sub

    <TestMethod>
    Public Sub ViewsWithoutSortLevelsKeepTheirSources()
        Dim sharedLock As New ReadWriteLocker(True)
        Dim firstSource As New SortingList(Of Person)(True, ByName)
        firstSource.Add(New Person("a"))
        Dim first As New ThreadSafeView(Of Person)(firstSource, True, sharedLock, True)
        Dim source As New SortingList(Of Person)(True, ByName)
        source.Add(New Person("b"))
        Dim second As New ThreadSafeView(Of Person)(source, True, sharedLock, True)
        ' Adding to second while enumerating first, which shares its lock, must still deliver the
        ' item to second's source.
        For Each item As Person In first
            second.Add(New Person("c"))
        Next
        Assert.AreEqual("b,c", Person.Names(source))
        second.AddRange({New Person("d")})
        Assert.AreEqual("b,c,d", Person.Names(source))

        ' A Nothing sort collection gives a view with no sort levels.
        Dim noSorts As New ThreadSafeView(Of Person)(firstSource, True, CType(Nothing, ListSortDescriptionCollection))
        noSorts.AddRange({New Person("e")})
        ' The item reaches the sorted source and sorts there after "a".
        Assert.AreEqual("a,e", Person.Names(firstSource))
    End Sub

    <TestMethod>
    Public Sub ChangesWhileReadingAreReplayedInOrder()
        Dim view As New ThreadSafeView(Of Person)(New SortingList(Of Person)(), Nothing, True)
        _Source = DirectCast(view.InternalItems, SortingList(Of Person))
        view.AddRange({New Person("a"), New Person("b")})
        For Each item As Person In view
            If item.Name = "a" Then
                ' These edits are made while the view is being enumerated, so they are queued
                ' rather than applied.
                view.Add(New Person("c"))
                view.Add(New Person("d"))
                view.InsertRange(0, {New Person("x"), New Person("y")})
                ' view(1) still reads the unchanged list a,b, so this removes "b".
                Assert.IsTrue(view.Remove(view(1)))
                ' The source still has its two original items while the read lasts.
                Assert.AreEqual(2, _Source.Count)
            End If
        Next
        ' Replayed in order: c and d appended, x and y inserted at 0, and b removed.
        Assert.AreEqual("x,y,a,c,d", Person.Names(view))
        ' The source's order can differ, so its names are sorted to compare contents only.
        Assert.AreEqual("a,c,d,x,y", Person.Names(_Source.OrderBy(Function(p) p.Name)))
        For Each item As Person In view
            If item.Name = "x" Then
                ' Queued while reading; after replay "x" moves from 0 to the end.
                view.Move(0, 4)
                ' Index 9 is out of range, and the queued call answers False just as it would
                ' outside a read.
                Assert.IsFalse(view.Move(9, 0), "answers as outside a read")
            End If
        Next
        Assert.AreEqual("y,a,c,d,x", Person.Names(view))

        ' An edit queued while reading moves the item to its sorted place.
        Dim sorted As ThreadSafeView(Of Person) = ViewOver("a", "b", "c")
        For Each item As Person In sorted
            If item.Name = "a" Then
                item.Rename("z")
                ' The queued update returns True; on replay the renamed item moves to its sorted
                ' place at the end.
                Assert.IsTrue(sorted.UpdateItem(item))
            End If
        Next
        Assert.AreEqual("b,c,z", Person.Names(sorted))
    End Sub

    <TestMethod>
    Public Sub ReplayWaitsForAWriterOnAnotherThread()
        Dim view As ThreadSafeView(Of Person) = ViewOver("a")
        Dim holding As New ManualResetEvent(False)
        Dim release As New ManualResetEvent(False)
        Dim writer As Thread = Nothing
        For Each item As Person In view
            ' Queued because the view is being enumerated.
            view.Add(New Person("b"))
            writer = New Thread(Sub()
                                    Using view.GetWriteLock()
                                        holding.Set()
                                        release.WaitOne()
                                    End Using
                                End Sub)
            writer.Start()
            ' The loop is left only once the other thread holds or waits for the write lock.
            SpinWait.SpinUntil(Function() view.WriteLockCount > 0, 10000)
        Next
        Assert.IsTrue(holding.WaitOne(10000))
        ' The queued add is held back while the other thread has the write lock.
        Assert.AreEqual("a", Person.Names(_Source), "deferred while the other thread writes")
        release.Set()
        writer.Join()
        ' Once that lock is released, the queued add has reached the source.
        Assert.AreEqual("a,b", Person.Names(_Source))
    End Sub

    <TestMethod>
    Public Sub BufferedChangesReachTheSourceWhenBufferingStops()
        Dim view As New ThreadSafeView(Of Person)(True, ByName, True)
        Dim source As SortingList(Of Person) = DirectCast(view.InternalItems, SortingList(Of Person))
        view.AddRange({New Person("b"), New Person("a")})
        ' With buffering on, added items stay out of the internal list.
        Assert.AreEqual(0, source.Count)
        view.BufferChanges = False
        ' Turning buffering off pushes them to the list, sorted by Name.
        Assert.AreEqual("a,b", Person.Names(source))

        ' A filter that holds items back in the view leaves them in the source.
        view.FilterPredicate = Function(p As Person) p.Name = "a"
        Assert.AreEqual("b", Person.Names(view))
        Assert.AreEqual("a,b", Person.Names(source))
    End Sub

    <TestMethod>
    Public Sub EventsAreRaisedOnThreadToRunOn()
        Dim view As ThreadSafeView(Of Person) = ViewOver("a", "b")
        Dim marshal As New OtherThread()
        view.ThreadToRunOn = marshal
        Dim seen As New List(Of String)
        AddHandler view.ListChanged, Sub(s, e) seen.Add(e.ListChangedType.ToString())
        ' The removal happens on this thread, but the notice must go through ThreadToRunOn.
        _Source.Remove(_Source(0))
        CollectionAssert.Contains(marshal.Posted, "ItemDeleted")
        ' The handler sees the removal once, through the marshalled call.
        CollectionAssert.AreEqual({"ItemDeleted"}, seen)
    End Sub

    <TestMethod>
    Public Sub AddNewThroughTheView()
        Dim view As ThreadSafeView(Of Person) = ViewOver("b")
        Dim seen As New List(Of String)
        AddHandler view.AddingNew, Sub(s, e) seen.Add("adding " & (s Is view).ToString())
        AddHandler view.CommittingNew, Sub(s, e) seen.Add("committing")
        AddHandler view.CommittedNew, Sub(s, item) seen.Add("committed " & item.Name)
        view.AddNew(New Person("a"))
        ' 99 is not the new line's index, so nothing is cancelled.
        view.CancelNew(99)
        Assert.IsTrue(view.NewLineAvailable, "another index cancels nothing")
        view.EndNew()
        Assert.AreEqual("a,b", Person.Names(_Source))
        ' Events fire in this order, and AddingNew's sender is the view itself.
        CollectionAssert.AreEqual({"adding True", "committing", "committed a"}, seen)
        view.AddNew(New Person("c"))
        ' Cancelling at the real new line index drops the pending item.
        view.CancelNew(view.NewLineIndex)
        Assert.IsFalse(view.NewLineAvailable)
    End Sub

    <TestMethod>
    Public Sub ViewsShareTheGivenLock()
        Dim view As ThreadSafeView(Of Person) = ViewOver("a")
        Dim sharedLock As New ReadWriteLocker(True)
        ' A view given a lock uses that instance rather than making its own.
        Assert.AreSame(sharedLock, New ThreadSafeView(Of Person)(_Source, True, sharedLock, True).Lock)
        ' A view over another view shares that view's lock.
        Assert.AreSame(view.Lock, New ThreadSafeView(Of Person)(view, ByName, True).Lock)
    End Sub

    <TestMethod>
    Public Sub IdenticalLookupsAndObjectOverloadsAnswerLikeTheirTypedTwins()
        Dim view As ThreadSafeView(Of Person) = ViewOver("a", "c")
        ' A new instance with the same name is found, so the match is not by reference.
        Assert.IsTrue(view.ContainsIdentical(New Person("a")))
        Assert.AreEqual(1, view.IndexOfIdentical(CObj(New Person("c"))))
        ' The Object overload returns the sorted index: "b" lands between "a" and "c".
        Assert.AreEqual(1, view.Add(CObj(New Person("b"))))
        Assert.AreEqual(3, view.AddSorted(CObj(New Person("d"))))
        Dim old As Person = view(0)
        ' Swap returns the item it replaced at index 0.
        Assert.AreSame(old, view.Swap(0, CObj(New Person("a2"))))
        ' Returns the index the removed item had.
        Assert.AreEqual(3, view.RemoveIdentical(CObj(New Person("d"))))
        ' Swapping out Nothing finds no item, returns Nothing and changes nothing.
        Assert.IsNull(view.Swap(CObj(Nothing), CObj(New Person("z"))))
        Assert.AreEqual("a2,b,c", Person.Names(view))
    End Sub

    <TestMethod>
    Public Sub SortingFilteringAndSearchingPassThrough()
        Dim view As ThreadSafeView(Of Person) = ViewOver("b", "a", "c")
        Dim writes As Integer = 0
        ' Counts write-lock acquisitions, to show how many the filter change takes.
        AddHandler view.Lock.LockedForWriting, Sub() writes += 1
        view.ApplySort(Person.Descriptor("Name"), ListSortDirection.Descending)
        Assert.AreEqual("c,b,a", Person.Names(view))
        view.KeepFiltered = True
        writes = 0
        ' The predicate holds back "b", leaving c,a in descending order.
        view.FilterPredicate = Function(p As Person) p.Name = "b"
        Assert.AreEqual(1, writes, "the filter is set under a write lock")
        Assert.AreEqual("c,a", Person.Names(view))
        Assert.IsTrue(view.HasFilteredItems)
        ' In c,a, "a" is at index 1.
        Assert.AreEqual(1, view.Find(Person.Descriptor("Name"), "a"))
        Assert.IsTrue(view.RaisesItemChangedEvents)
        ' Three slots, indexes 0 to 2; copying from index 1 fills the last two.
        Dim target(2) As Object
        DirectCast(view, ICollection).CopyTo(target, 1)
        Assert.AreEqual("c,a", Person.Names(target.Skip(1).Cast(Of Person)()))
        ' Removing the filter brings "b" back in its sorted place.
        view.RemoveFilter()
        Assert.AreEqual("c,b,a", Person.Names(view))
    End Sub

End Class
