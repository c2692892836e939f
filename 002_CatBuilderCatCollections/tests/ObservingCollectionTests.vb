Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports Cat.Builder.CatCollections

<TestClass>
Public Class ObservingCollectionTests

    ''' <summary>
    ''' Observe fills this list. Each change normally adds two strings: the CollectionChanged action
    ''' name, then the ListChanged type with its NewIndex.
    ''' </summary>
    Private _Notices As List(Of String)

    ''' <summary>
    ''' Wraps the named people and records each CollectionChanged and ListChanged notice.
    ''' </summary>
    Private Function Observe(ByVal ParamArray __names() As String) As ObservingCollection(Of Person)
        Dim list As New ObservingCollection(Of Person)(__names.Select(Function(n) New Person(n)), True)
        _Notices = New List(Of String)
        AddHandler list.CollectionChanged, Sub(s, e) _Notices.Add(e.Action.ToString())
        AddHandler list.ListChanged, Sub(s, e) _Notices.Add(e.ListChangedType.ToString() & " " & e.NewIndex)
        Return list
    End Function

    <TestMethod>
    Public Sub WrapsCollectionsAndForwardsEachChange()
        Dim source As New ObservableCollection(Of Person)({New Person("a")})
        Dim list As New ObservingCollection(Of Person)(source, True)
        Dim notices As New List(Of String)
        AddHandler list.ListChanged, Sub(s, e) notices.Add(e.ListChangedType.ToString() & " " & e.NewIndex & " " & e.OldIndex)
        source.Add(New Person("b"))
        list.Move(1, 0)
        list(0) = New Person("c")
        list.RemoveAt(1)
        ' Trace: the list starts as [a]. Adding b gives ItemAdded at 1. Move(1,0) gives [b,a] with
        ' NewIndex 0 and OldIndex 1. Setting index 0 gives [c,a]. RemoveAt(1) leaves [c]. Any
        ' index a notice does not use reads -1.
        CollectionAssert.AreEqual({"ItemAdded 1 -1", "ItemMoved 0 1", "ItemChanged 0 -1", "ItemDeleted 1 -1"}, notices)
        ' Converting to ObservableCollection(Of Person) hands back the wrapped source itself.
        ' Converting the other way wraps it again, so other sees the changes made through list.
        Assert.AreSame(source, CType(list, ObservableCollection(Of Person)))
        Dim other As ObservingCollection(Of Person) = source
        Assert.AreEqual("c", Person.Names(other))
        Assert.AreEqual("x,y", Person.Names(New ObservingCollection(Of Person)(New List(Of Person)({New Person("x"), New Person("y")}))))
    End Sub

    <TestMethod>
    Public Sub ChangesInsideForEachApplyAfterTheLoopInOrder()
        Dim list As ObservingCollection(Of Person) = Observe("a", "b")
        Dim visited As Integer = 0
        For Each item As Person In list
            visited += 1
            If visited = 1 Then
                list.Add(New Person("c"))
                list.AddRange({New Person("d"), New Person("e")})
                list.Move(0, 4)
                list(1) = New Person("x")
                list.InsertRange(0, {New Person("y")})
                list.Remove(list(0))
                ' Inside the loop every call above is held back, so reads and the indexer still
                ' see only a and b.
                Assert.AreEqual("a,b", Person.Names(list.ObservableCollection))
            End If
        Next
        ' Two visits show that the held changes did not disturb the running enumeration.
        Assert.AreEqual(2, visited)
        ' Replay in order: a,b becomes a,b,c,d,e. Move(0,4) gives b,c,d,e,a. The replace targets
        ' the b read through list(1), giving x,c,d,e,a. The insert puts y first, and the removal
        ' takes the a read through list(0), leaving y,x,c,d,e.
        Assert.AreEqual("y,x,c,d,e", Person.Names(list))
        Assert.AreEqual("Add", _Notices(0))

        ' A Clear cached among other changes clears what came before it.
        For Each item As Person In list
            list.Add(New Person("f"))
            list.Clear()
            list.Add(New Person("g"))
            Exit For
        Next
        Assert.AreEqual("g", Person.Names(list))
    End Sub

    <TestMethod>
    Public Sub BatchedChangesApplyAndSendOneReset()
        Dim list As ObservingCollection(Of Person) = Observe("a")
        list.BeginUpdate()
        list.Add(New Person("b"))
        list.RemoveAt(0)
        list.EndUpdate()
        Assert.AreEqual("b", Person.Names(list))
        ' EndUpdate sends one Reset pair in place of the Add and Remove notices. The ListChanged
        ' NewIndex of a Reset is -1.
        CollectionAssert.AreEqual({"Reset", "Reset -1"}, _Notices)

        _Notices.Clear()
        list.AddRange({New Person("c"), New Person("d")})
        ' Here list(0) is b, so the removal leaves c,d. AddRange and RemoveRange each send their
        ' own Reset pair even outside BeginUpdate.
        list.RemoveRange({list(0)})
        Assert.AreEqual("c,d", Person.Names(list))
        CollectionAssert.AreEqual({"Reset", "Reset -1", "Reset", "Reset -1"}, _Notices)

        ' Nested updates, empty or not, end in one Reset from the outermost update.
        For Each inner As Person() In New Person()() {New Person() {}, New Person() {New Person("e"), New Person("f")}}
            _Notices.Clear()
            list.BeginUpdate()
            list.Add(New Person("x"))
            list.AddRange(inner)
            list.EndUpdate()
            CollectionAssert.AreEqual({"Reset", "Reset -1"}, _Notices)
        Next
    End Sub

    <TestMethod>
    Public Sub ItemEditsArePassedOnAtTheirIndex()
        Dim list As ObservingCollection(Of Person) = Observe("a", "b")
        Dim changed As New List(Of String)
        AddHandler list.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)
        ' An item edit arrives as PropertyChanged carrying the property name, and as ItemChanged
        ' at the item's current index.
        list(1).Name = "z"
        CollectionAssert.AreEqual({"Name"}, changed)
        CollectionAssert.AreEqual({"ItemChanged 1"}, _Notices)

        Dim added As New Person("n")
        list.Add(added)
        added.Id = 4
        Dim removed As Person = list(0)
        list.Remove(removed)
        ' After Remove and Clear those items are no longer wired. Only Name from the first edit
        ' and Id from added reach the handler.
        removed.Name = "gone"
        list.Clear()
        added.Name = "gone too"
        CollectionAssert.AreEqual({"Name", "Id"}, changed)
    End Sub

    <TestMethod>
    Public Sub CountedSuppressionHoldsNoticesUntilZero()
        Dim list As ObservingCollection(Of Person) = Observe("a")
        ' PreventEvents is counted: two sets to True need two sets to False before the held
        ' notices go out.
        list.PreventEvents = True
        list.PreventEvents = True
        list.Add(New Person("b"))
        list.PreventEvents = False
        Assert.AreEqual(0, _Notices.Count)
        Assert.AreEqual("a,b", Person.Names(list), "a held notice does not hold the change")
        list.PreventEvents = False
        CollectionAssert.AreEqual({"Add", "ItemAdded 1"}, _Notices)

        ' A Reset notice in the cache stands in for every other held notice.
        _Notices.Clear()
        list.PreventEvents = True
        list.Add(New Person("c"))
        list.Reset()
        list.PreventEvents = False
        CollectionAssert.AreEqual({"Reset", "Reset -1"}, _Notices)

        _Notices.Clear()
        list.RaiseListChangedEvents = False
        list.RaiseListChangedEvents = False
        list.RaiseListChangedEvents = True
        list.Add(New Person("d"))
        ' RaiseListChangedEvents is counted the same way. The notices for d are dropped rather
        ' than held, so only Add and ItemAdded at index 4 for e arrive.
        Assert.IsFalse(list.RaiseListChangedEvents)
        list.RaiseListChangedEvents = True
        list.Add(New Person("e"))
        CollectionAssert.AreEqual({"Add", "ItemAdded 4"}, _Notices)
    End Sub

    <TestMethod>
    Public Sub FindAndCopyToUseTheirIndexes()
        Dim list As ObservingCollection(Of Person) = Observe("a", "b", "c")
        Assert.AreEqual(1, DirectCast(list, IBindingList).Find(Person.Descriptor("Name"), "b"))
        Assert.AreEqual(-1, DirectCast(list, IBindingList).Find(Person.Descriptor("Name"), "q"))
        Dim target(3) As Object
        ' CopyTo starts writing at index 1, so target(0) stays Nothing, and the four slots take
        ' three items.
        DirectCast(list, ICollection).CopyTo(target, 1)
        Assert.IsNull(target(0))
        Assert.AreEqual("a,b,c", Person.Names(target.Skip(1).Cast(Of Person)()))
    End Sub

End Class
