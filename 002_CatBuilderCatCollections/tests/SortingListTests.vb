Imports Cat.Builder.CatCollections

<TestClass>
Public Class SortingListTests

    Private Shared Function ByName(ByVal __direction As ListSortDirection) As ListSortDescription
        Return New ListSortDescription(Person.Descriptor("Name"), __direction)
    End Function

    Private Shared Function Sorted(ByVal ParamArray __names() As String) As SortingList(Of Person)
        ' The sort is applied before any item is added, so each Add places its item in name order.
        Dim list As New SortingList(Of Person)(True)
        list.ApplySort(Person.Descriptor("Name"), ListSortDirection.Ascending)
        For Each name As String In __names
            list.Add(New Person(name))
        Next
        Return list
    End Function

    <TestMethod>
    Public Sub KeepsItemsSortedByPropertyDescriptors()
        Dim list As SortingList(Of Person) = Sorted("c", "a", "d")
        ' Although Insert puts e at position 0, it still ends last, and AddSorted places b between
        ' a and c.
        list.Insert(0, New Person("e"))
        list.AddSorted(New Person("b"))
        Assert.AreEqual("a,b,c,d,e", Person.Names(list))

        list.ApplySort(Person.Sorts(ByName(ListSortDirection.Descending)))
        Assert.AreEqual("e,d,c,b,a", Person.Names(list))

        ' Ties on the first level are ordered by the second.
        Dim ties As New SortingList(Of Person)(True)
        ties.AddRange({New Person("b", 1), New Person("a", 2), New Person("b", 3)})
        ties.ApplySort(Person.Sorts(ByName(ListSortDirection.Ascending), New ListSortDescription(Person.Descriptor("Id"), ListSortDirection.Descending)))
        ' Name ascending comes first, then Id descending: a(2) leads, then the two b rows in the
        ' order 3 before 1.
        CollectionAssert.AreEqual({2, 3, 1}, ties.Select(Function(p) p.Id).ToArray())

        ' A SortRedirect sorts Label by Id.
        ties.ApplySort(Person.Descriptor("Label"), ListSortDirection.Ascending)
        CollectionAssert.AreEqual({1, 2, 3}, ties.Select(Function(p) p.Id).ToArray())
    End Sub

    <TestMethod>
    Public Sub MasterSortLevelsSurviveSharedCacheAndRemoveSort()
        Dim master As ListSortDescriptionCollection = Person.Sorts(New ListSortDescription(Person.Descriptor("Id"), ListSortDirection.Ascending))
        For round As Integer = 1 To 2
            ' Both rounds pass the same master collection. Each ApplySort layers on the master Id
            ' order, and RemoveSort returns to it.
            Dim list As New SortingList(Of Person)(True, master)
            list.AddRange({New Person("x", 3), New Person("y", 1), New Person("z", 2)})
            Assert.AreEqual("y,z,x", Person.Names(list), "list " & round)
            Dim nameSort As ListSortDescriptionCollection = Person.Sorts(ByName(ListSortDirection.Descending))
            list.ApplySort(nameSort)
            ' Applying the same collection a second time must give the same order as applying it
            ' once.
            list.ApplySort(nameSort)
            Assert.AreEqual("z,y,x", Person.Names(list))
            list.RemoveSort()
            ' After RemoveSort only the master Id sort remains: y(1), z(2), x(3).
            Assert.AreEqual("y,z,x", Person.Names(list))
        Next
    End Sub

    <TestMethod>
    Public Sub EditedItemMovesToItsSortedPlace()
        Dim list As SortingList(Of Person) = Sorted("a", "b", "c", "d")
        ' Renaming a to c2 moves it after c, giving b,c,c2,d. Next, c becomes z and moves last.
        list(0).Name = "c2"
        Assert.AreEqual("b,c,c2,d", Person.Names(list))
        list(1).Name = "z"
        Assert.AreEqual("b,c2,d,z", Person.Names(list))
        Dim first As Person = list(0)
        first.Rename("y")
        ' Rename raises nothing, so b, now named y, stays put until UpdateItem moves it and
        ' returns True.
        Assert.IsTrue(list.UpdateItem(first))
        Assert.AreEqual("c2,d,y,z", Person.Names(list))
        list(0).Rename("zz")
        ' UpdateItem by index does the same for c2, which was renamed zz.
        Assert.IsTrue(list.UpdateItem(0))
        Assert.AreEqual("d,y,z,zz", Person.Names(list))
    End Sub

    <TestMethod>
    Public Sub FilterHoldsBackItemsAndBringsThemBack()
        Dim list As SortingList(Of Person) = Sorted("a", "b", "c")
        list.KeepFiltered = True
        ' An item the predicate accepts is held back, so b disappears.
        list.FilterPredicate = Function(p As Person) p.Name = "b"
        Assert.AreEqual("a,c", Person.Names(list))
        Assert.IsTrue(list.HasFilteredItems)
        list.RemoveFilter()
        Assert.AreEqual("a,b,c", Person.Names(list))

        Dim definition As New FilterDefinition(Of Person)(GetType(Person).GetProperty("Name"), FilterType.NotEquals, "a")
        ' Under this definition a is the item held back, leaving b,c.
        list.FilterDefinition = definition
        Assert.AreEqual("b,c", Person.Names(list))
        ' Reading the predicate and setting it back keeps the same filter.
        list.FilterPredicate = list.FilterPredicate
        Assert.AreEqual("b,c", Person.Names(list))

        ' A filter that holds back every item empties the list, and a new filter brings them back.
        list.FilterPredicate = Function(p As Person) True
        ' Holding back every item gives Count 0. The next predicate replaces the old filter and
        ' brings back all items but c.
        Assert.AreEqual(0, list.Count)
        list.FilterPredicate = Function(p As Person) p.Name = "c"
        Assert.AreEqual("a,b", Person.Names(list))
    End Sub

    <TestMethod>
    Public Sub FilterWorksWithRemovalOrAddingRefusedAndClearsByPredicate()
        Dim list As SortingList(Of Person) = Sorted("a", "b", "c")
        list.KeepFiltered = True
        list.AllowRemove = False
        list.FilterPredicate = Function(p As Person) p.Name.StartsWith("b")
        Assert.AreEqual("a,c", Person.Names(list))
        ' Renaming a to b2 makes the predicate hold it back, even though removal is refused.
        list(0).Name = "b2"
        Assert.AreEqual("c", Person.Names(list))
        ' RemoveAt reports False while removal is refused.
        Assert.IsFalse(list.RemoveAt(0))

        list.FilterDefinition = New FilterDefinition(Of Person)(GetType(Person).GetProperty("Name"), FilterType.Equals, "c")
        Assert.AreEqual("c", Person.Names(list))
        list.FilterPredicate = Nothing
        ' Setting the predicate to Nothing also clears FilterDefinition, and b and b2 come back in
        ' their sorted places.
        Assert.IsNull(list.FilterDefinition)
        Assert.AreEqual("b,b2,c", Person.Names(list))

        ' Items the filter lets through again come back even with adding refused.
        list.AllowAdd = False
        list.FilterPredicate = Function(p As Person) p.Name = "c"
        Assert.AreEqual("b,b2", Person.Names(list))
        list.RemoveFilter()
        ' RemoveFilter brings c back even while AllowAdd is False.
        Assert.AreEqual("b,b2,c", Person.Names(list))
    End Sub

    <TestMethod>
    Public Sub AddNewIsCommittedOrCancelledWithItsEvents()
        Dim list As New SortingList(Of Person)()
        list.Add(New Person("old"))
        Dim seen As New List(Of String)
        AddHandler DirectCast(list, ISortingList(Of Person)).AddingNew, Sub(s, e) seen.Add("adding")
        AddHandler list.CommittingNew, Sub(s, e) seen.Add("committing " & e.Item.Name)
        AddHandler list.CommittedNew, Sub(s, item) seen.Add("committed " & item.Name)

        Dim row As Person = list.AddNew()
        row.Name = "new"
        Assert.AreEqual(1, list.NewLineIndex)
        ' AddNew raises AddingNew and keeps the row after old, at NewLineIndex 1. EndNew then
        ' raises CommittingNew followed by CommittedNew.
        list.EndNew()
        Assert.AreEqual("old,new", Person.Names(list))
        CollectionAssert.AreEqual({"adding", "committing new", "committed new"}, seen)

        Dim given As New Person("given")
        Assert.AreSame(given, list.AddNew(given))
        ' CancelNew drops the given row, so Count stays 2 and no new line remains.
        list.CancelNew()
        Assert.IsFalse(list.NewLineAvailable)
        Assert.AreEqual(2, list.Count)

        ' A row equal to a stored item under the sort is discarded, not added twice.
        Dim sortedList As SortingList(Of Person) = Sorted("a")
        sortedList.AddNew(New Person("a"))
        ' Under the name sort the new a equals the stored a, so EndNew discards it.
        sortedList.EndNew()
        Assert.AreEqual(1, sortedList.Count)
        Assert.IsFalse(sortedList.NewLineAvailable)
    End Sub

    <TestMethod>
    Public Sub BatchedUpdatesEndInOneReset()
        Dim list As New SortingList(Of Person)()
        Dim changes As New List(Of ListChangedType)
        Dim before As New List(Of ListChangedType)
        AddHandler list.ListChanged, Sub(s, e) changes.Add(e.ListChangedType)
        ' Each single change raises BeforeListChanged as well as ListChanged.
        AddHandler list.BeforeListChanged, Sub(s, e) before.Add(e.ListChangedType)
        list.Add(New Person("a"))
        CollectionAssert.AreEqual({ListChangedType.ItemAdded}, changes)
        CollectionAssert.AreEqual({ListChangedType.ItemAdded}, before)

        changes.Clear()
        list.BeginUpdate()
        list.Add(New Person("b"))
        ' A RemoveRange naming an item that is not in the list still takes part in the batch, and
        ' the batch ends in one Reset.
        list.RemoveRange(New Person() {New Person("missing")})
        list.EndUpdate()
        CollectionAssert.AreEqual({ListChangedType.Reset}, changes)

        changes.Clear()
        ' Disposing the scope returned by BeginUpdatingItems ends the batch with one Reset.
        Using list.BeginUpdatingItems()
            list.Add(New Person("c"))
            list.Add(New Person("d"))
        End Using
        CollectionAssert.AreEqual({ListChangedType.Reset}, changes)
    End Sub

    <TestMethod>
    Public Sub RangeOperationsWireAndFilterTheirItems()
        Dim list As SortingList(Of Person) = Sorted()
        list.KeepFiltered = True
        list.FilterPredicate = Function(p As Person) p.Name.StartsWith("x")
        Dim items As Person() = {New Person("b"), New Person("xa"), New Person("a")}
        list.AddRange(items)
        ' The predicate holds back xa, and b and a sort to a,b.
        Assert.AreEqual("a,b", Person.Names(list))
        ' The non-generic InsertRange filters xb as well, and c lands in its sorted place rather
        ' than at index 0.
        list.InsertRange(0, DirectCast(New Person() {New Person("xb"), New Person("c")}, Collections.IEnumerable))
        Assert.AreEqual("a,b,c", Person.Names(list))
        ' items(2) is a, so renaming it to d moves it last. That shows items added through a range
        ' are wired.
        items(2).Name = "d"
        Assert.AreEqual("b,c,d", Person.Names(list))
        ' The non-generic RemoveRange takes b out.
        list.RemoveRange(DirectCast(New Person() {items(0)}, Collections.IEnumerable))
        Assert.AreEqual("c,d", Person.Names(list))
    End Sub

    <TestMethod>
    Public Sub MoveAndSwapReorderItems()
        Dim list As New SortingList(Of Person)()
        list.AddRange({New Person("a"), New Person("b")})
        Assert.IsTrue(list.Swap(0, 1))
        Assert.AreEqual("b,a", Person.Names(list))
        list.Add(New Person("c"))
        ' Swap exchanges two positions: b,a,c swapped at 0 and 2 gives c,a,b. Then Move(0,2) takes
        ' c out and puts it at the end.
        Assert.IsTrue(list.Swap(0, 2))
        Assert.AreEqual("c,a,b", Person.Names(list))
        Assert.IsTrue(list.Move(0, 2))
        Assert.AreEqual("a,b,c", Person.Names(list))
        Assert.IsFalse(Sorted("a", "b").Move(0, 1), "a list kept sorted refuses moves")
    End Sub

    <TestMethod>
    Public Sub IdenticalLookupsFindEqualSortValuesOrHandlerAnswer()
        Dim list As SortingList(Of Person) = Sorted("a", "b", "b")
        Dim probe As New Person("b")
        ' Both b rows match the probe by name. IndexOfIdentical gives the first of them, 1, and
        ' GetIdenticals returns both.
        Assert.AreEqual(1, list.IndexOfIdentical(probe))
        Assert.IsTrue(list.ContainsIdentical(probe))
        Assert.AreSame(list(1), list.GetIdentical(probe))
        Assert.AreEqual(2, list.GetIdenticals(probe).Count)
        ' RemoveIdentical takes out one of the b rows, leaving a,b.
        Assert.AreEqual(1, list.RemoveIdentical(probe))
        Assert.AreEqual("a,b", Person.Names(list))

        ' Without sort levels only Equals makes an item identical.
        Dim plain As New SortingList(Of Person)()
        plain.Add(New Person("a"))
        ' Person does not override Equals, so with no sort levels a fresh a is not identical to
        ' the stored one.
        Assert.IsFalse(plain.ContainsIdentical(New Person("a")))

        ' A handler that sets Handled supplies the answer through its ByRef index, here 0.
        AddHandler list.HandleIndexOfIdentical, Sub(ByRef index As Integer, item As Person, e As HandledEventArgs)
                                                    index = 0
                                                    e.Handled = True
                                                End Sub
        Assert.AreEqual(0, list.IndexOfIdentical(probe))
    End Sub

    <TestMethod>
    Public Sub FindCountIndexerAndRemoveWithTheNewLineRow()
        Dim list As New SortingList(Of Person)()
        list.AddRange({New Person("a", 1), New Person("b", 2)})
        Assert.AreEqual(1, list.Find(Person.Descriptor("Id"), 2))
        Assert.AreEqual(-1, list.Find(Person.Descriptor("Id"), 7))
        Dim row As Person = list.AddNew(New Person("row"))
        ' Count includes the pending new-line row, and IndexOf finds it at 2, but Contains and
        ' enumeration leave it out.
        Assert.AreEqual(3, list.Count, "the new-line row counts")
        Assert.AreEqual(2, list.IndexOf(row))
        Assert.IsFalse(list.Contains(row))
        Assert.AreEqual("a,b", Person.Names(list))
        Assert.IsFalse(list.Remove(New Person("missing")))
        ' Removing the row itself ends the new line.
        Assert.IsTrue(list.Remove(row))
        Assert.IsFalse(list.NewLineAvailable)

        list.KeepFiltered = True
        list.FilterPredicate = Function(p As Person) p.Id > 5
        ' Adding an item the filter holds back returns -1. Then c with Id 3 lands at index 2 in
        ' this unsorted list.
        Assert.AreEqual(-1, list.Add(New Person("held", 9)))
        Assert.AreEqual(2, list.Add(New Person("c", 3)))
    End Sub

End Class
