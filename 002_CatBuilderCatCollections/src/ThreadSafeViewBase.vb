' Wraps a sortable, filterable binding list so that most public members take a read or write lock
' on a ReadWriteLocker, call the Internal member of the same name, and release the lock in a
' Finally block. Change notices leave through OnBeforeListChanged, OnListChanged and
' OnAfterListChanged, which either raise them on the calling thread or post them with BeginInvoke
' to the ISynchronizeInvoke in ThreadToRunOn. A ThreadToRunOn assigned while any lock is counted
' is cached, and OnUnlocked applies it once the locker's unlocked events find no readers or
' writers. ListChangedQueCollection stores notices as wrappers that remember the affected items,
' so each index can be recomputed later against the view. Once a Reset is queued, it refuses every
' other kind of notice. An enumerator holds a read lock from creation until it is disposed.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Threading
Imports System.ComponentModel
Imports Cat.Builder.CatCollections.ListBase.FilterHelper

<CLSCompliant(True)>
Partial Public MustInherit Class ThreadSafeViewBase(Of T)
    Implements NonThreadSafeView(Of T)
    Implements ISortingList(Of T)
    Implements IBindingListView
    Implements IDisposable

#Region " Protected Structures and Class "

    ''' <summary>
    ''' Pairs an item with the position it is meant to be inserted at, so both travel as one value.
    ''' </summary>
    Protected Structure InsertItemParameters

        Public Sub New(ByVal __item As T, ByVal __index As Integer)
            Item = __item
            Index = __index
        End Sub


        Public Item As T
        Public Index As Integer

    End Structure

    Partial Protected Class ListChangedQueCollection
        Implements IList(Of ListChangedEventArgs)

        ''' <summary>
        ''' Every constructor needs the owning view, because each queued wrapper reads that view's
        ''' count and items to tie its notice to the elements involved.
        ''' </summary>
        Public Sub New(ByVal __itemList As NonThreadSafeView(Of T))
            _ItemList = __itemList
            _List = New List(Of ItemListChangedEventArgs)
        End Sub

        ''' <summary>
        ''' Fills the queue through AddRange, so the supplied notices are checked for duplicates and
        ''' Reset-collapsed as they go in rather than copied as given.
        ''' </summary>
        Public Sub New(ByVal __list As IEnumerable(Of ListChangedEventArgs), ByVal __itemList As NonThreadSafeView(Of T))
            _ItemList = __itemList
            _List = New List(Of ItemListChangedEventArgs)
            AddRange(__list)
        End Sub

        ''' <summary>
        ''' The capacity only pre-sizes the backing list; it does not limit how many notices can be
        ''' queued.
        ''' </summary>
        Public Sub New(ByVal __capacity As Integer, ByVal __itemList As NonThreadSafeView(Of T))
            _ItemList = __itemList
            _List = New List(Of ItemListChangedEventArgs)(__capacity)
        End Sub

        ''' <summary>
        ''' Every read rebuilds a plain ListChangedEventArgs from the stored wrapper, so the indices
        ''' it reports follow the view's current contents rather than those at queue time.
        ''' </summary>
        Default Public Property Item(ByVal index As Integer) As ListChangedEventArgs Implements System.Collections.Generic.IList(Of System.ComponentModel.ListChangedEventArgs).Item
            Get
                If (index >= 0) AndAlso (index < _List.Count) Then
                    Return _List(index).GetListChangedEventArgs
                End If

                ' An out-of-range index yields a fresh Reset notice with index -1 instead of an
                ' exception, so a caller reading past the end is told to rebuild everything.
                Return New ListChangedEventArgs(ListChangedType.Reset, -1)
            End Get
            Set(ByVal Value As ListChangedEventArgs)
                ' The setter rewrites the existing wrapper in place, recapturing the items at the
                ' new indices; an index outside the queue, or a notice Contains already reports,
                ' is ignored without any error.
                If (index >= 0) AndAlso (index < _List.Count) AndAlso (Not Contains(Value)) Then _List(index).SetListChangedEventArgs(Value)
            End Set
        End Property

        ''' <summary>
        ''' A notice Contains already reports is dropped here. That includes every non-Reset notice
        ''' once a Reset is queued, because Contains treats a queued Reset as covering it.
        ''' </summary>
        Public Sub Insert(ByVal index As Integer, ByVal item As ListChangedEventArgs) Implements IList(Of ListChangedEventArgs).Insert
            If Not Contains(item) Then
                If item.ListChangedType = ListChangedType.Reset Then
                    ' Only a Reset arriving while none is queued purges the queue; other
                    ' Resets are kept or dropped by Contains alone. An index past the kept
                    ' entries appends.
                    If Not _ContainsReset Then
                        ClearForReset()
                    End If
                    index = Math.Min(index, _List.Count)
                ElseIf _ContainsReset Then
                    Exit Sub
                End If
                ' Wrapping happens at this moment, so the wrapper captures whichever elements sit
                ' at the notice's indices right now.
                _List.Insert(index, New ItemListChangedEventArgs(_ItemList, item))
            End If
        End Sub

        ''' <summary>
        ''' Follows the same rules as Insert but always appends. A first Reset discards the queued
        ''' non-Reset notices, and while a Reset is queued only a Reset that Contains does not match
        ''' gets through.
        ''' </summary>
        Public Sub Add(ByVal item As ListChangedEventArgs) Implements IList(Of ListChangedEventArgs).Add
            If Not Contains(item) Then
                If item.ListChangedType = ListChangedType.Reset Then
                    If Not _ContainsReset Then
                        ClearForReset()
                    End If
                ElseIf _ContainsReset Then
                    Exit Sub
                End If
                _List.Add(New ItemListChangedEventArgs(_ItemList, item))
            End If
        End Sub

        ''' <summary>
        ''' For each unmatched Reset it clears the queue before handing the Reset to Insert, so
        ''' Insert's own Reset handling then runs on a queue that has already been trimmed.
        ''' </summary>
        Public Sub InsertRange(ByVal index As Integer, ByVal items As IEnumerable(Of ListChangedEventArgs))
            Dim InsertIndex As Integer = index

            For Each change As ListChangedEventArgs In items
                If Not Contains(change) Then
                    If change.ListChangedType = ListChangedType.Reset Then
                        ClearForReset()
                    End If

                    Insert(InsertIndex, change)
                    ' The position advances only for changes that passed Contains. For example, a
                    ' range of [ItemAdded, ItemChanged] inserted at 2 into a queue that holds
                    ' neither targets positions 2 and 3.
                    InsertIndex += 1
                End If
            Next
        End Sub

        ''' <summary>
        ''' Screens each change with the same tests Add applies, and Add then repeats them. A change
        ''' that Contains matches, or a non-Reset change while a Reset is queued, is skipped without
        ''' reaching Add.
        ''' </summary>
        Public Sub AddRange(ByVal items As IEnumerable(Of ListChangedEventArgs))
            For Each change As ListChangedEventArgs In items
                If Not Contains(change) Then
                    If change.ListChangedType = ListChangedType.Reset Then
                        If Not _ContainsReset Then
                            ClearForReset()
                        End If
                    ElseIf _ContainsReset Then
                        Continue For
                    End If
                    Add(change)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds the list through this queue's enumerator, so each entry is converted with its
        ''' current indices. The returned list is a new object that later queue changes do not
        ''' alter.
        ''' </summary>
        Public Function GetListChangedEventArgs() As List(Of ListChangedEventArgs)
            Dim newItemList As List(Of ListChangedEventArgs) = New List(Of ListChangedEventArgs)(_List.Count)

            For Each item As ListChangedEventArgs In Me
                newItemList.Add(item)
            Next

            Return newItemList
        End Function

        ''' <summary>
        ''' Replaces the backing list with one that holds only the queued Reset notices, each
        ''' re-wrapped from its rebuilt plain form. With [ItemAdded, Reset, ItemChanged] queued,
        ''' only the Reset remains. An empty queue is left as it is.
        ''' </summary>
        Private Sub ClearForReset()
            If Count > 0 Then
                Dim newItemList As List(Of ItemListChangedEventArgs) = New List(Of ItemListChangedEventArgs)

                For Each item As ListChangedEventArgs In Me
                    If item.ListChangedType = ListChangedType.Reset Then
                        newItemList.Add(New ItemListChangedEventArgs(_ItemList, item))
                    End If
                Next

                _List = newItemList
            End If
        End Sub

        Public Property Capacity() As Integer
            Get
                Return _List.Capacity
            End Get
            Set(ByVal Value As Integer)
                _List.Capacity = Value
            End Set
        End Property
        ''' <summary>
        ''' Returns True only when obj is this queue object or its backing list object. Neither
        ''' List(Of T) nor Object compares contents, so two queues holding equal notices are not
        ''' equal.
        ''' </summary>
        Public Overloads Function Equals(ByVal obj As Object) As Boolean
            If (Not _List.Equals(obj)) AndAlso (Not MyBase.Equals(obj)) Then
                Return False
            End If
            Return True
        End Function

        Public Overloads Shared Function Equals(ByVal objA As Object, ByVal objB As Object) As Boolean
            Return Object.Equals(objA, objB)
        End Function


        Public Sub TrimExcess()
            _List.TrimExcess()
        End Sub

        Public Function Contains(ByVal item As ListChangedEventArgs) As Boolean Implements IList(Of ListChangedEventArgs).Contains
            For Each queued As ListChangedEventArgs In Me
                If queued.ListChangedType = ListChangedType.Reset AndAlso item.ListChangedType <> ListChangedType.Reset Then
                    Return True
                ElseIf item.ListChangedType = queued.ListChangedType Then
                    ' The new wrapper is compared with the plain notice the enumerator produced,
                    ' which uses the plain-notice branch of Equals: type, recomputed new index,
                    ' rebuilt old index and descriptor.
                    Return New ItemListChangedEventArgs(_ItemList, item).Equals(queued)
                End If
            Next

            ' This line is reached only when no queued entry is a Reset covering the notice and
            ' none shares the notice's type.
            Return _List.Contains(New ItemListChangedEventArgs(_ItemList, item))
        End Function

        Public Sub CopyTo(ByVal array() As ListChangedEventArgs, ByVal arrayIndex As Integer) Implements IList(Of ListChangedEventArgs).CopyTo

        End Sub

        Public ReadOnly Property Count() As Integer Implements IList(Of ListChangedEventArgs).Count
            Get
                Return _List.Count
            End Get
        End Property

        Private ReadOnly Property IsReadOnly() As Boolean Implements IList(Of ListChangedEventArgs).IsReadOnly
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The enumerator is given the backing list as it is now, so a later ClearForReset, which
        ''' swaps in a new list, does not affect an enumeration already under way.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator(Of ListChangedEventArgs) Implements System.Collections.Generic.IEnumerable(Of System.ComponentModel.ListChangedEventArgs).GetEnumerator
            Return New ItemListChangedEnumerator(_List)
        End Function

        ''' <summary>
        ''' Object.Equals calls the stored wrapper's Equals with the plain notice, so a match
        ''' depends on the wrapper's recomputed indices, type and descriptor, not on reference
        ''' identity.
        ''' </summary>
        Public Function IndexOf(ByVal item As ListChangedEventArgs) As Integer Implements IList(Of ListChangedEventArgs).IndexOf

            For i As Integer = 0 To _List.Count - 1
                If Object.Equals(_List(i), item) Then Return i
            Next

            Return -1
        End Function

        Private Function System_Collections_IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public Sub Clear() Implements IList(Of ListChangedEventArgs).Clear
            _List.Clear()
        End Sub

        ''' <summary>
        ''' Removes only the first wrapper that matches under the comparison IndexOf uses, and
        ''' reports whether one was found.
        ''' </summary>
        Public Function Remove(ByVal item As ListChangedEventArgs) As Boolean Implements IList(Of ListChangedEventArgs).Remove
            For i As Integer = 0 To _List.Count - 1
                If Object.Equals(_List(i), item) Then
                    _List.RemoveAt(i)
                    Return True
                End If
            Next

            Return False
        End Function

        Public Sub RemoveAt(ByVal index As Integer) Implements IList(Of ListChangedEventArgs).RemoveAt
            _List.RemoveAt(index)
        End Sub

        ''' <summary>
        ''' Holds one change notice for the view together with the elements that sat at its new and
        ''' old index when it was last set, so later reads can follow those elements if the view
        ''' shifts.
        ''' </summary>
        Private Class ItemListChangedEventArgs

            Public Sub New(ByVal __list As NonThreadSafeView(Of T), ByVal __listChanged As ListChangedEventArgs)
                Thread = System.Threading.Thread.CurrentThread
                ' The view is required because SetListChangedEventArgs, called next, reads the
                ' view's count and items.
                If __list Is Nothing Then Throw New NullReferenceException("List given to ItemListchangedEventArgs in constructor is Nothing!")
                List = __list
                SetListChangedEventArgs(__listChanged)
            End Sub

            ''' <summary>
            ''' Prefers the remembered item. If that item still sits at the raw index, the raw index
            ''' is returned; otherwise the view is searched for it. An ItemAdded at 2 whose item was
            ''' pushed to 3 by a later insert at 0 therefore reports 3. The raw-index rules below
            ''' apply only when no item is remembered or the search comes back negative.
            ''' </summary>
            Public ReadOnly Property NewIndex() As Integer
                Get
                    If Not NewItem Is Nothing Then
                        If ((_NewIndex >= 0) AndAlso (_NewIndex < List.InternalCount)) AndAlso _
                           Object.Equals(List(_NewIndex), NewItem) Then

                            Return _NewIndex

                        Else

                            ' A negative result from this search falls through to the raw-index
                            ' rules below instead of being returned.
                            Dim InternalIndex As Integer = List.InternalIndexOf(NewItem)

                            If InternalIndex >= 0 Then Return InternalIndex
                        End If
                    End If

                    Select Case ListChangeType
                        Case ListChangedType.ItemAdded, ListChangedType.ItemDeleted, ListChangedType.ItemChanged
                            ' Clamping rules: a raw -1 becomes 0, and a raw index above the view's
                            ' count becomes count - 1. With 5 items, a raw 7 gives 4, while a raw
                            ' 5, equal to the count, is returned as 5.
                            If _NewIndex < 0 Then
                                Return 0
                            ElseIf _NewIndex > List.InternalCount Then
                                Return List.InternalCount - 1
                            Else
                                Return _NewIndex
                            End If
                    End Select

                    ' Reset, ItemMoved and the property-descriptor notice types end here and
                    ' report -1 when their remembered item cannot be found.
                    Return -1
                End Get
            End Property
            ''' <summary>
            ''' Mirrors NewIndex, using the remembered old item and the raw old index instead.
            ''' </summary>
            Public ReadOnly Property OldIndex() As Integer
                Get
                    If Not OldItem Is Nothing Then
                        If (_OldIndex >= 0) AndAlso (_OldIndex < List.InternalCount) AndAlso _
                           Object.Equals(List(_OldIndex), OldItem) Then

                            Return _OldIndex

                        Else

                            Dim InternalIndex As Integer = List.InternalIndexOf(OldItem)

                            If InternalIndex >= 0 Then Return InternalIndex
                        End If
                    End If

                    Select Case ListChangeType
                        Case ListChangedType.ItemAdded, ListChangedType.ItemDeleted, ListChangedType.ItemChanged
                            If _OldIndex < 0 Then
                                Return 0
                            ElseIf _OldIndex > List.InternalCount Then
                                Return List.InternalCount - 1
                            Else
                                Return _OldIndex
                            End If
                    End Select

                    Return -1
                End Get
            End Property

            ''' <summary>
            ''' Stores the raw indices first and then captures the elements now at them. An index
            ''' outside 0 to count - 1 leaves the previously remembered item unchanged, which for a
            ''' new wrapper is the default of T.
            ''' </summary>
            Public Sub SetListChangedEventArgs(ByVal listChanged As ListChangedEventArgs)
                _NewIndex = listChanged.NewIndex
                _OldIndex = listChanged.OldIndex
                If (listChanged.NewIndex >= 0) AndAlso (listChanged.NewIndex < List.InternalCount) Then NewItem = List(listChanged.NewIndex)
                If (listChanged.OldIndex >= 0) AndAlso (listChanged.OldIndex < List.InternalCount) Then OldItem = List(listChanged.OldIndex)
                ListChangeType = listChanged.ListChangedType
                PropDescriptor = listChanged.PropertyDescriptor
            End Sub

            ''' <summary>
            ''' Chooses the constructor by type. Added and Deleted carry only the new index, with
            ''' old index -1. Moved, and any other type except Changed whose raw old index is
            ''' non-negative, carry both indices. The rest, including Changed and a Reset at -1,
            ''' carry the descriptor. An ItemMoved from 1 to 3 whose items have not shifted yields
            ''' (ItemMoved, 3, 1).
            ''' </summary>
            Public Function GetListChangedEventArgs() As ListChangedEventArgs
                If (ListChangeType = ListChangedType.ItemAdded) OrElse (ListChangeType = ListChangedType.ItemDeleted) Then
                    Return New ListChangedEventArgs(ListChangeType, NewIndex, -1)
                ElseIf ((_OldIndex >= 0) AndAlso (ListChangeType <> ListChangedType.ItemChanged)) OrElse (ListChangeType = ListChangedType.ItemMoved) Then
                    Return New ListChangedEventArgs(ListChangeType, NewIndex, OldIndex)
                Else
                    Return New ListChangedEventArgs(ListChangeType, NewIndex, PropDescriptor)
                End If
            End Function

            ''' <summary>
            ''' Against plain event arguments, the type, the recomputed new index, the old index
            ''' that GetListChangedEventArgs carries and the descriptor must all match. Against
            ''' another wrapper, an index side matches if either the remembered items or the
            ''' stored raw indices agree. The descriptor only counts when one side has a negative
            ''' old index.
            ''' </summary>
            Public Overrides Function Equals(ByVal obj As Object) As Boolean

                If obj Is Nothing Then Return False

                If Object.ReferenceEquals(Me, obj) Then Return True

                If TypeOf obj Is ListChangedEventArgs Then
                    Dim other As ListChangedEventArgs = DirectCast(obj, ListChangedEventArgs)

                    If other.ListChangedType <> ListChangeType Then
                        Return False
                    ElseIf other.NewIndex <> NewIndex Then
                        Return False
                    ElseIf other.OldIndex <> GetListChangedEventArgs().OldIndex Then
                        Return False
                    ElseIf Not Object.Equals(other.PropertyDescriptor, PropDescriptor) Then
                        Return False
                    End If
                ElseIf TypeOf obj Is ItemListChangedEventArgs Then
                    Dim other As ItemListChangedEventArgs = DirectCast(obj, ItemListChangedEventArgs)

                    If other.ListChangeType <> ListChangeType Then
                        Return False
                    ElseIf (Not Object.Equals(other.NewItem, NewItem)) AndAlso (other._NewIndex <> _NewIndex) Then
                        Return False
                    ElseIf (Not Object.Equals(other.OldItem, OldItem)) AndAlso (other._OldIndex <> _OldIndex) Then
                        Return False

                        'This one is a little tricky.  This condition will occur
                        'when an index is not subscribed when ListChanged is checked.
                    ElseIf ((other._OldIndex < 0) OrElse (_OldIndex < 0)) AndAlso (Not Object.Equals(other.PropDescriptor, PropDescriptor)) Then
                        Return False
                    End If
                Else
                    Return False
                End If

                Return True
            End Function

            Public Thread As System.Threading.Thread
            Public List As NonThreadSafeView(Of T)
            Public ListChangeType As ListChangedType
            Public PropDescriptor As PropertyDescriptor
            ''' <summary>
            ''' These are the raw indices exactly as received, unlike the recomputed NewIndex and
            ''' OldIndex properties; Equals and GetListChangedEventArgs read them directly,
            ''' including on other instances.
            ''' </summary>
            Public _NewIndex As Integer
            Public _OldIndex As Integer
            ''' <summary>
            ''' These are the elements found at the raw indices when the notice was last set, left
            ''' at the default of T when an index was out of range on the first set.
            ''' </summary>
            Public NewItem As T
            Public OldItem As T

        End Class

        ''' <summary>
        ''' Walks the wrapper list by position and produces a freshly rebuilt plain notice for each
        ''' entry.
        ''' </summary>
        Private Class ItemListChangedEnumerator
            Implements IEnumerator(Of ListChangedEventArgs)

            Public Sub New(ByVal __list As IList(Of ItemListChangedEventArgs))
                _List = __list
                ' A Nothing list is replaced by an empty one, so MoveNext returns False on its
                ' first call.
                If __list Is Nothing Then _List = New List(Of ItemListChangedEventArgs)
            End Sub

            Public ReadOnly Property Current() As ListChangedEventArgs Implements System.Collections.Generic.IEnumerator(Of System.ComponentModel.ListChangedEventArgs).Current
                Get
                    ' A Nothing slot in the backing list is reported as a Reset with index -1
                    ' instead of failing.
                    If _List(_Index) Is Nothing Then Return New ListChangedEventArgs(ListChangedType.Reset, -1)

                    Return _List(_Index).GetListChangedEventArgs()
                End Get
            End Property
            Private ReadOnly Property System_Collections_IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return _List(_Index).GetListChangedEventArgs
                End Get
            End Property

            ''' <summary>
            ''' Starts before the first entry at -1, and Count is read on every call, so the bound
            ''' follows the backing list this enumerator was given.
            ''' </summary>
            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                _Index += 1
                If _Index < _List.Count Then Return True
                Return False
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                _Index = -1
            End Sub

            ''' <summary>
            ''' Only marks the enumerator as disposed; it holds no lock or other resource to
            ''' release.
            ''' </summary>
            Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
                _ValueDisposed = True
            End Sub

            Public Overloads Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

            Private _ValueDisposed As Boolean = False

            Private _List As IList(Of ItemListChangedEventArgs)
            Private _Index As Integer = -1

        End Class

    End Class

#End Region

#Region " Events and Private Member Variables "

    ''' <summary>
    ''' Raised by OnBeforeListChanged, either on the calling thread or posted to ThreadToRunOn.
    ''' </summary>
    Public Event BeforeListChanged As System.ComponentModel.ListChangedEventHandler Implements IAdvancedListChangedEvents.BeforeListChanged
    ''' <summary>
    ''' This private event implements IBindingList.ListChanged, so binders that subscribe through
    ''' IBindingList receive what OnAfterListChanged raises rather than the public ListChanged
    ''' below.
    ''' </summary>
    Private Event AfterListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Implements System.ComponentModel.IBindingList.ListChanged
    ''' <summary>
    ''' The public ListChanged of ISortingList, fed by OnListChanged and kept apart from the
    ''' IBindingList event above.
    ''' </summary>
    Public Event ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Implements ISortingList(Of T).ListChanged

    ''' <summary>
    ''' Each Handle event returns its answer through the ByRef first parameter and carries a
    ''' HandledEventArgs; they are raised by HandlesIdenticalIndexOf, HandlesGetIdentical and
    ''' HandlesGetIdenticals.
    ''' </summary>
    Public Event HandleIndexOfIdentical(ByRef returnIndex As Integer, ByVal item As T, ByVal e As HandledEventArgs) Implements ISortingList(Of T).HandleIndexOfIdentical
    Public Event HandleGetIdentical(ByRef returnItem As T, ByVal item As T, ByVal e As HandledEventArgs) Implements ISortingList(Of T).HandleGetIdentical
    Public Event HandleGetIdenticals(ByRef returnItems As IList(Of T), ByVal item As T, ByVal e As HandledEventArgs) Implements ISortingList(Of T).HandleGetIdenticals

    ''' <summary>
    ''' Raised after the locker reports a release, once OnUnlocked has had the chance to apply a
    ''' cached ThreadToRunOn.
    ''' </summary>
    Public Event ReadingUnlocked()
    Public Event WritingUnlocked()

    Public Event AddingNew(ByVal sender As Object, ByVal e As SortingList(Of T).AddingNewItemEventArgs) Implements ISortingList(Of T).AddingNew
    Public Event CommittingNew(ByVal sender As Object, ByVal e As CommittingNewEventArgs(Of T)) Implements ISortingList(Of T).CommittingNew
    Public Event CommittedNew(ByVal sender As Object, ByVal e As T) Implements ISortingList(Of T).CommittedNew

    ''' <summary>
    ''' Declared WithEvents so the locker's UnlockedForReading and UnlockedForWriting events reach
    ''' the handlers below. Assigning another locker through Lock moves those handlers to the new
    ''' locker.
    ''' </summary>
    Private WithEvents _Lock As ReadWriteLocker

    ''' <summary>
    ''' The setter is Protected Friend and swaps the locker without taking any lock, so a swap while
    ''' the old locker is held leaves those holders releasing the old one.
    ''' </summary>
    Public Property Lock() As ReadWriteLocker Implements NonThreadSafeView.Lock
        Get
            Return _Lock
        End Get
        Protected Friend Set(ByVal Value As ReadWriteLocker)
            _Lock = Value
        End Set
    End Property

    Private _BeforeListChangedWeakEventHandler As WeakListChangedEventHandler = New WeakListChangedEventHandler
    Private _ListChangedWeakEventHandler As WeakListChangedEventHandler = New WeakListChangedEventHandler
    Private _ReaderWriterThreadToRunOn As ReaderWriterLock = New ReaderWriterLock

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Creates a private ReadWriteLocker from __isThreadSafe and records the constructing thread as
    ''' _OwningThread.
    ''' </summary>
    Public Sub New(ByVal __isThreadSafe As Boolean)
        ' GetInterface with a simple name matches an interface by that name on T, so support is
        ' decided by name rather than by a type reference.
        _SupportsPropertyChanging = (GetType(T).GetInterface("INotifyPropertyChanging") IsNot Nothing)

        _SupportsPropertyChanged = (GetType(T).GetInterface("INotifyPropertyChanged") IsNot Nothing)

        _OwningThread = Thread.CurrentThread
        _Lock = New ReadWriteLocker(__isThreadSafe)
    End Sub

    ''' <summary>
    ''' Shares an existing locker, so this view and anything else using it contend for the same read
    ''' and write locks. _OwningThread is not set on this path.
    ''' </summary>
    Public Sub New(ByVal __lock As ReadWriteLocker)
        _SupportsPropertyChanging = (GetType(T).GetInterface("INotifyPropertyChanging") IsNot Nothing)

        _SupportsPropertyChanged = (GetType(T).GetInterface("INotifyPropertyChanged") IsNot Nothing)

        _Lock = __lock
    End Sub

#End Region

    ''' <summary>
    ''' OnUnlocked runs before the event, so a pending ThreadToRunOn is already in place when
    ''' ReadingUnlocked handlers run.
    ''' </summary>
    Protected Overridable Sub OnReadingUnlocked() Handles _Lock.UnlockedForReading
        OnUnlocked()
        RaiseEvent ReadingUnlocked()
    End Sub

    Protected Overridable Sub OnWritingUnlocked() Handles _Lock.UnlockedForWriting
        OnUnlocked()

        RaiseEvent WritingUnlocked()
    End Sub

    ''' <summary>
    ''' Applies a ThreadToRunOn that was cached while locks were held, and only when both counts are
    ''' zero. The setter then finds no lock counted, takes the write lock and clears the cache. If a
    ''' nested release still leaves one read lock counted, the cache waits for a later unlock.
    ''' </summary>
    Protected Overridable Sub OnUnlocked()
        If (ReadLockCount <= 0) AndAlso (WriteLockCount <= 0) AndAlso (_ThreadToRunOnCached IsNot Nothing) Then
            ThreadToRunOn = _ThreadToRunOnCached
        End If
    End Sub

    ''' <summary>
    ''' Runs the teardown once, and SyncLock Me serialises concurrent calls. With disposing True it
    ''' waits for the write lock, then disposes the external collection. It disposes the internal
    ''' list only when IsInternalMadeByMe is True and the list is IDisposable, then unwires it. It
    ''' releases the write lock in Finally before disposing the locker itself, since the unlock
    ''' needs a live locker.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        SyncLock Me
            If Not _IsDisposed Then
                If disposing Then
                    Try
                        LockForWriting()
                        ExternalCollection.Dispose()

                        If IsInternalMadeByMe AndAlso TypeOf InternalList Is IDisposable Then
                            DirectCast(InternalList, IDisposable).Dispose()
                        End If

                        UnwireInternalList()
                    Finally
                        UnlockForWriting()
                    End Try
                    _Lock.Dispose()
                End If
            End If
            ' Set on every call, including a call with disposing False, so any later call skips
            ' the teardown.
            _IsDisposed = True
        End SyncLock
    End Sub

    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Shadows any inherited Compare and passes ordering to the external collection without taking
    ''' a lock.
    ''' </summary>
    Public Overridable Shadows Function Compare(ByVal lhs As T, ByVal rhs As T) As Integer Implements IComparer(Of T).Compare
        Return ExternalCollection.Compare(lhs, rhs)
    End Function

#Region " SortingList Properties "

    ''' <summary>
    ''' Like every setting in this region, the getter holds a read lock and the setter a write lock
    ''' around the Internal member. The release sits in Finally, so an exception from the Internal
    ''' member still unlocks.
    ''' </summary>
    Public Property BufferChanges() As Boolean
        Get
            Try
                LockForReading()
                Return InternalBufferChanges
            Finally
                UnlockForReading()
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                LockForWriting()
                InternalBufferChanges = Value
            Finally
                UnlockForWriting()
            End Try
        End Set
    End Property
    Public Property BufferInternalChanges() As Boolean
        Get
            Try
                LockForReading()
                Return InternalBufferInternalChanges
            Finally
                UnlockForReading()
            End Try
        End Get
        Set(ByVal value As Boolean)
            Try
                LockForWriting()
                InternalBufferInternalChanges = value
            Finally
                UnlockForWriting()
            End Try
        End Set
    End Property
    Public Property KeepSorted() As Boolean Implements ISortingList(Of T).KeepSorted
        Get
            Try
                LockForReading()
                Return InternalKeepSorted
            Finally
                UnlockForReading()
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                LockForWriting()
                InternalKeepSorted = Value
            Finally
                UnlockForWriting()
            End Try
        End Set
    End Property
    Public Property KeepFiltered() As Boolean Implements ISortingList(Of T).KeepFiltered
        Get
            Try
                LockForReading()
                Return InternalKeepFiltered
            Finally
                UnlockForReading()
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                LockForWriting()
                InternalKeepFiltered = Value
            Finally
                UnlockForWriting()
            End Try
        End Set
    End Property
    Public Property KeepSortedAndFiltered() As Boolean Implements ISortingList(Of T).KeepSortedAndFiltered
        Get
            Try
                LockForReading()
                Return InternalKeepSortedAndFiltered
            Finally
                UnlockForReading()
            End Try
        End Get
        Set(ByVal value As Boolean)
            Try
                LockForWriting()
                InternalKeepSortedAndFiltered = value
            Finally
                UnlockForWriting()
            End Try
        End Set
    End Property

    Public ReadOnly Property SupportsChangeNotification() As Boolean Implements System.ComponentModel.IBindingList.SupportsChangeNotification, IPartialBindingList.SupportsChangeNotification
        Get
            Try
                LockForReading()
                Return InternalSupportsChangeNotification
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Read without taking the lock, unlike the neighbouring properties.
    ''' </summary>
    Public ReadOnly Property RaisesItemChangedEvents() As Boolean Implements System.ComponentModel.IRaiseItemChangedEvents.RaisesItemChangedEvents
        Get
            Return InternalRaisesItemChangedEvents
        End Get
    End Property
    Public Property AllowAdd() As Boolean Implements ISortingList(Of T).AllowAdd
        Get
            Try
                LockForReading()
                Return InternalAllowAdd
            Finally
                UnlockForReading()
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                LockForWriting()
                InternalAllowAdd = Value
            Finally
                UnlockForWriting()
            End Try
        End Set
    End Property
    Public Property AllowEdit() As Boolean Implements ISortingList(Of T).AllowEdit, System.ComponentModel.IBindingList.AllowEdit
        Get
            Try
                LockForReading()
                Return InternalAllowEdit
            Finally
                UnlockForReading()
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                LockForWriting()
                InternalAllowEdit = Value
            Finally
                UnlockForWriting()
            End Try
        End Set
    End Property

    Public Property AllowRemove() As Boolean Implements ISortingList(Of T).AllowRemove, System.ComponentModel.IBindingList.AllowRemove
        Get
            Try
                LockForReading()
                Return InternalAllowRemove
            Finally
                UnlockForReading()
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                LockForWriting()
                InternalAllowRemove = Value
            Finally
                UnlockForWriting()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' The list counts as fixed size only when neither adding nor removing is allowed; AllowAdd
    ''' False with AllowRemove True is not fixed size.
    ''' </summary>
    Public ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Try
                LockForReading()
                Return Not (InternalAllowAdd OrElse InternalAllowRemove)
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Read-only only when AllowNew, AllowAdd, AllowEdit and AllowRemove are all False; any single
    ''' True makes the list writable.
    ''' </summary>
    Public ReadOnly Property IsReadOnly() As Boolean Implements ISortingList(Of T).IsReadOnly, System.Collections.IList.IsReadOnly
        Get
            Try
                LockForReading()
                Return Not (InternalAllowNew OrElse InternalAllowAdd OrElse InternalAllowEdit OrElse InternalAllowRemove)
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property
    Public Property NewLineValidToCommit() As Boolean

        Get
            Try
                LockForReading()
                Return InternalNewLineValidToCommit
            Finally
                UnlockForReading()
            End Try
        End Get
        Set(ByVal value As Boolean)
            Try
                LockForWriting()
                InternalNewLineValidToCommit = value
            Finally
                UnlockForWriting()
            End Try
        End Set
    End Property

#End Region

#Region " ICollection Properties "

    ''' <summary>
    ''' Count and the indexer each lock and release on their own, so two consecutive calls are not
    ''' one atomic read. The enumerator keeps a read lock across its calls.
    ''' </summary>
    Public ReadOnly Property Count() As Integer Implements ISortingList(Of T).Count
        Get
            Try
                LockForReading()
                Return InternalCount
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property
    Private ReadOnly Property System_Collections_ICollection_Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Try
                LockForReading()
                Return InternalCount
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property

    Default Public Property Item(ByVal index As Integer) As T Implements ISortingList(Of T).Item

        Get
            Try
                LockForReading()
                Return InternalItem(index)
            Finally
                UnlockForReading()
            End Try
        End Get
        Set(ByVal Value As T)
            Try
                LockForWriting()
                InternalItem(index) = Value
            Finally
                UnlockForWriting()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' In the non-generic indexer, Nothing stores the default of T, and a value of another type
    ''' raises InvalidCastException before any lock is taken.
    ''' </summary>
    Private Property System_Collections_IList_Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
        Get
            Return Me.Item(index)
        End Get
        Set(ByVal Value As Object)
            If TypeOf Value Is T Then
                Me.Item(index) = DirectCast(Value, T)
            ElseIf Value Is Nothing Then
                Me.Item(index) = Nothing
            Else
                Throw New InvalidCastException(String.Concat("Unable to cast this item from ", Value.GetType.Name, " to ", GetType(T).Name, " for setting an Item in ThreadSafeView."))
            End If
        End Set
    End Property

#End Region

#Region " IEnumerable Methods "

    ''' <summary>
    ''' Each enumerator takes a read lock when created and keeps it until it is disposed, so a For
    ''' Each holds the read lock for the whole loop. An enumerator obtained by hand must be disposed
    ''' to release it.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
        Return New ThreadSafeViewEnumerator(Me)
    End Function

    Private Function System_Collections_IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New ThreadSafeViewEnumerator(Me)
    End Function

#End Region

#Region " IList Methods "

    Public Overloads Function IndexOf(ByVal item As T) As Integer Implements System.Collections.Generic.IList(Of T).IndexOf
        Try
            LockForReading()
            Return InternalIndexOf(item)
        Finally
            UnlockForReading()
        End Try
    End Function
    ''' <summary>
    ''' Nothing is searched for as the default of T, while a value of another type is reported
    ''' absent as -1 rather than throwing.
    ''' </summary>
    Public Overloads Function IndexOf(ByVal item As Object) As Integer Implements System.Collections.IList.IndexOf
        If TypeOf item Is T Then
            Return IndexOf(DirectCast(item, T))

        ElseIf item Is Nothing Then
            Return IndexOf(DirectCast(Nothing, T))
        End If

        Return -1
    End Function
    Public Function IsItemFiltered(ByVal item As T) As Boolean Implements ISortingList(Of T).IsItemFiltered
        Try
            LockForReading()
            Return InternalIsItemFiltered(item)
        Finally
            UnlockForReading()
        End Try
    End Function
    Public Overloads Function Contains(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Contains
        Try
            LockForReading()
            Return InternalContains(item)
        Finally
            UnlockForReading()
        End Try
    End Function
    ''' <summary>
    ''' Same mapping as IndexOf(Object): Nothing becomes the default of T, and another type gives
    ''' False.
    ''' </summary>
    Public Overloads Function Contains(ByVal item As Object) As Boolean Implements System.Collections.IList.Contains
        If TypeOf item Is T Then
            Return Contains(DirectCast(item, T))
        ElseIf item Is Nothing Then
            Return Contains(DirectCast(Nothing, T))
        End If

        Return False
    End Function

    Public Overloads Function IndexOfIdentical(ByVal item As T) As Integer Implements ISortingList(Of T).IndexOfIdentical
        Try
            LockForReading()
            Return InternalIndexOfIdentical(item)
        Finally
            UnlockForReading()
        End Try
    End Function
    ''' <summary>
    ''' Unlike IndexOf(Object), Nothing is not searched for here. TypeOf Nothing Is T is False, so
    ''' the result is -1 without locking.
    ''' </summary>
    Public Overloads Function IndexOfIdentical(ByVal item As Object) As Integer
        If TypeOf item Is T Then
            Return IndexOfIdentical(DirectCast(item, T))
        Else
            Return -1
        End If
    End Function
    Public Overloads Function ContainsIdentical(ByVal item As T) As Boolean Implements ISortingList(Of T).ContainsIdentical
        Try
            LockForReading()
            Return InternalContainsIdentical(item)
        Finally
            UnlockForReading()
        End Try
    End Function
    ''' <summary>
    ''' Nothing and values of other types give False without taking the lock.
    ''' </summary>
    Public Overloads Function ContainsIdentical(ByVal item As Object) As Boolean
        Return (TypeOf item Is T) AndAlso ContainsIdentical(DirectCast(item, T))
    End Function

    Public Overloads Function GetIdentical(ByVal item As T) As T Implements ISortingList(Of T).GetIdentical
        Try
            LockForReading()
            Return InternalGetIdentical(item)
        Finally
            UnlockForReading()
        End Try
    End Function
    ''' <summary>
    ''' Nothing returns the default of T without any lookup, and a value of another type throws
    ''' InvalidCastException.
    ''' </summary>
    Public Overloads Function GetIdentical(ByVal item As Object) As T
        If TypeOf item Is T Then
            Return GetIdentical(DirectCast(item, T))
        ElseIf item IsNot Nothing Then
            Throw New InvalidCastException(String.Concat("Unable to cast this item from ", item.GetType.Name, " to ", GetType(T).Name, " for the Swap Method of ThreadSafeView."))
        End If

        Return Nothing
    End Function

    Public Overloads Function GetIdenticals(ByVal item As T) As IList(Of T) Implements ISortingList(Of T).GetIdenticals
        Try
            LockForReading()
            Return InternalGetIdenticals(item)
        Finally
            UnlockForReading()
        End Try
    End Function
    ''' <summary>
    ''' Nothing yields a new empty list, and a value of another type throws InvalidCastException.
    ''' </summary>
    Public Overloads Function GetIdenticals(ByVal item As Object) As IList(Of T)
        If TypeOf item Is T Then
            Return GetIdenticals(DirectCast(item, T))
        ElseIf item IsNot Nothing Then
            Throw New InvalidCastException(String.Concat("Unable to cast this item from ", item.GetType.Name, " to ", GetType(T).Name, " for the Swap Method of ThreadSafeView."))
        End If

        Return New List(Of T)
    End Function

    ''' <summary>
    ''' Returns whatever InternalInsert returns; the IList(Of T) form below discards that value
    ''' because the interface method has no result.
    ''' </summary>
    Public Overloads Function Insert(ByVal index As Integer, ByVal item As T) As Integer Implements ISortingList(Of T).Insert
        Try
            LockForWriting()
            Return InternalInsert(index, item)
        Finally
            UnlockForWriting()
        End Try
    End Function
    Private Sub System_Collections_Generic_IList_Insert(ByVal index As Integer, ByVal item As T) Implements System.Collections.Generic.IList(Of T).Insert
        Insert(index, item)
    End Sub
    ''' <summary>
    ''' Nothing inserts the default of T; any other value that is not a T throws before locking.
    ''' </summary>
    Public Overloads Sub Insert(ByVal index As Integer, ByVal item As Object) Implements System.Collections.IList.Insert
        If TypeOf item Is T Then
            Insert(index, DirectCast(item, T))
        ElseIf item IsNot Nothing Then
            Throw New InvalidCastException(String.Concat("Unable to cast this item from ", item.GetType.Name, " to ", GetType(T).Name, " for the Insert Method in ThreadSafeView."))
        Else
            Insert(index, DirectCast(Nothing, T))
        End If
    End Sub

    Public Overloads Function Add(ByVal item As T) As Integer Implements ISortingList(Of T).Add
        Try
            LockForWriting()
            Return InternalAdd(item)
        Finally
            UnlockForWriting()
        End Try
    End Function
    Private Sub System_Collections_Generic_IList_Add(ByVal item As T) Implements System.Collections.Generic.ICollection(Of T).Add
        Add(item)
    End Sub
    ''' <summary>
    ''' Nothing adds the default of T, and the index comes from the typed Add.
    ''' </summary>
    Public Overloads Function Add(ByVal item As Object) As Integer Implements System.Collections.IList.Add
        If TypeOf item Is T Then
            Return Add(DirectCast(item, T))
        ElseIf item IsNot Nothing Then
            Throw New InvalidCastException(String.Concat("Unable to cast this item from ", item.GetType.Name, " to ", GetType(T).Name, " for the Add Method of ThreadSafeView."))
        Else
            Return Add(DirectCast(Nothing, T))
        End If
    End Function

    Public Overloads Function AddSorted(ByVal item As T) As Integer Implements ISortingList(Of T).AddSorted
        Try
            LockForWriting()
            Return InternalAddSorted(item)
        Finally
            UnlockForWriting()
        End Try
    End Function
    ''' <summary>
    ''' Applies the same argument mapping as Add(Object) before the typed AddSorted takes the write
    ''' lock.
    ''' </summary>
    Public Overloads Function AddSorted(ByVal item As Object) As Integer Implements ISortingList(Of T).AddSorted
        If TypeOf item Is T Then
            Return AddSorted(DirectCast(item, T))
        ElseIf item IsNot Nothing Then
            Throw New InvalidCastException(String.Concat("Unable to cast this item from ", item.GetType.Name, " to ", GetType(T).Name, " for the AddSorted Method of ThreadSafeView."))
        Else
            Return AddSorted(DirectCast(Nothing, T))
        End If
    End Function

    Public Overloads Function Swap(ByVal srcIndex As Integer, ByVal destIndex As Integer) As Boolean Implements ISortingList(Of T).Swap
        Try
            LockForWriting()
            Return InternalSwap(srcIndex, destIndex)
        Finally
            UnlockForWriting()
        End Try
    End Function
    Public Overloads Function Swap(ByVal srcIndex As Integer, ByVal destItem As T) As T Implements ISortingList(Of T).Swap
        Try
            LockForWriting()
            Return InternalSwap(srcIndex, destItem)
        Finally
            UnlockForWriting()
        End Try
    End Function
    ''' <summary>
    ''' Nothing swaps in the default of T, and another type throws before the write lock is taken.
    ''' </summary>
    Public Overloads Function Swap(ByVal srcIndex As Integer, ByVal destItem As Object) As T
        If TypeOf destItem Is T Then
            Return Swap(srcIndex, DirectCast(destItem, T))
        ElseIf destItem IsNot Nothing Then
            Throw New InvalidCastException(String.Concat("Unable to cast this item from ", destItem.GetType.Name, " to ", GetType(T).Name, " for the Swap Method of ThreadSafeView."))
        Else
            Return Swap(srcIndex, DirectCast(Nothing, T))
        End If
    End Function
    Public Overloads Function Swap(ByVal srcItem As T, ByVal destItem As T) As T Implements ISortingList(Of T).Swap
        Try
            LockForWriting()
            Return InternalSwap(srcItem, destItem)
        Finally
            UnlockForWriting()
        End Try
    End Function
    ''' <summary>
    ''' Both arguments must be Nothing or T. Any mismatch ends in InvalidCastException before
    ''' locking: through the explicit throw, or through DirectCast in the last branch when only
    ''' srcItem is mismatched and destItem is Nothing.
    ''' </summary>
    Public Overloads Function Swap(ByVal srcItem As Object, ByVal destItem As Object) As T
        If (srcItem Is Nothing OrElse TypeOf srcItem Is T) AndAlso (destItem Is Nothing OrElse TypeOf destItem Is T) Then
            Return Swap(DirectCast(srcItem, T), DirectCast(destItem, T))
        ElseIf destItem IsNot Nothing Then
            Throw New InvalidCastException(String.Concat("Unable to cast this item from ", destItem.GetType.Name, " to ", GetType(T).Name, " for the Swap Method of ThreadSafeView."))
        Else
            Return Swap(DirectCast(srcItem, T), DirectCast(Nothing, T))
        End If
    End Function

    Public Function Move(ByVal srcIndex As Integer, ByVal destIndex As Integer) As Boolean Implements ISortingList(Of T).Move
        Try
            LockForWriting()
            Return InternalMove(srcIndex, destIndex)
        Finally
            UnlockForWriting()
        End Try
    End Function

    Public Function UpdateItem(ByVal item As T) As Boolean Implements ISortingList(Of T).UpdateItem
        Try
            LockForWriting()
            Return InternalUpdateItem(item)
        Finally
            UnlockForWriting()
        End Try
    End Function
    Public Function UpdateItem(ByVal index As Integer) As Boolean Implements ISortingList(Of T).UpdateItem
        Try
            LockForWriting()
            Return InternalUpdateItem(index)
        Finally
            UnlockForWriting()
        End Try
    End Function

    ''' <summary>
    ''' Returns InternalRemoveAt's result; RemoveAtIndex below serves both IList interfaces and
    ''' discards it.
    ''' </summary>
    Public Function RemoveAt(ByVal index As Integer) As Boolean Implements ISortingList(Of T).RemoveAt
        Try
            LockForWriting()
            Return InternalRemoveAt(index)
        Finally
            UnlockForWriting()
        End Try
    End Function
    Private Sub RemoveAtIndex(ByVal index As Integer) Implements System.Collections.Generic.IList(Of T).RemoveAt, System.Collections.IList.RemoveAt
        RemoveAt(index)
    End Sub

#End Region

#Region " ICollection Methods "

    Public Overloads Function Remove(ByVal item As T) As Boolean Implements ISortingList(Of T).Remove, System.Collections.Generic.ICollection(Of T).Remove
        Try
            LockForWriting()
            Return InternalRemove(item)
        Finally
            UnlockForWriting()
        End Try
    End Function
    ''' <summary>
    ''' IList.Remove has no result, so the Boolean from the typed Remove is discarded; Nothing
    ''' removes the default of T.
    ''' </summary>
    Public Overloads Sub Remove(ByVal item As Object) Implements System.Collections.IList.Remove
        If TypeOf item Is T Then
            Remove(DirectCast(item, T))
        ElseIf item IsNot Nothing Then
            Throw New InvalidCastException(String.Concat("Unable to cast this item from ", item.GetType.Name, " to ", GetType(T).Name, " for the Remove Method in ThreadSafeView."))
        Else
            Remove(DirectCast(Nothing, T))
        End If
    End Sub

    Public Overloads Function RemoveIdentical(ByVal item As T) As Integer Implements ISortingList(Of T).RemoveIdentical
        Try
            LockForWriting()
            Return InternalRemoveIdentical(item)
        Finally
            UnlockForWriting()
        End Try
    End Function
    ''' <summary>
    ''' Nothing removes identicals of the default of T, and the count comes from the typed overload.
    ''' </summary>
    Public Overloads Function RemoveIdentical(ByVal item As Object) As Integer
        If TypeOf item Is T Then
            Return RemoveIdentical(DirectCast(item, T))
        ElseIf item IsNot Nothing Then
            Throw New InvalidCastException(String.Concat("Unable to cast this item from ", item.GetType.Name, " to ", GetType(T).Name, " for the Add Method of ThreadSafeView."))
        Else
            Return RemoveIdentical(DirectCast(Nothing, T))
        End If
    End Function
    Public Function Clear() As Boolean Implements ISortingList(Of T).Clear
        Try
            LockForWriting()
            Return InternalClear()
        Finally
            UnlockForWriting()
        End Try
    End Function
    ''' <summary>
    ''' Serves ICollection(Of T).Clear and IList.Clear, discarding the Boolean that Clear returns.
    ''' </summary>
    Private Sub ClearItems() Implements System.Collections.Generic.ICollection(Of T).Clear, System.Collections.IList.Clear
        Clear()
    End Sub

#End Region

#Region " AddRange and RemoveRange Methods "

    ''' <summary>
    ''' One write lock spans the whole range rather than one per item, so other locked members wait
    ''' for the complete range.
    ''' </summary>
    Public Overloads Sub InsertRange(ByVal index As Integer, ByVal items As System.Collections.Generic.IEnumerable(Of T)) Implements IBindingList(Of T).InsertRange
        Try
            LockForWriting()
            InternalInsertRange(index, items)
        Finally
            UnlockForWriting()
        End Try
    End Sub
    Public Overloads Sub InsertRange(ByVal index As Integer, ByVal items As System.Collections.IEnumerable) Implements IBindingList(Of T).InsertRange
        Try
            LockForWriting()
            InternalInsertRange(index, items)
        Finally
            UnlockForWriting()
        End Try
    End Sub

    Public Overloads Sub AddRange(ByVal items As System.Collections.Generic.IEnumerable(Of T)) Implements IBindingList(Of T).AddRange
        Try
            LockForWriting()
            InternalAddRange(items)
        Finally
            UnlockForWriting()
        End Try
    End Sub
    Public Overloads Sub AddRange(ByVal items As System.Collections.IEnumerable) Implements IBindingList(Of T).AddRange
        Try
            LockForWriting()
            InternalAddRange(items)
        Finally
            UnlockForWriting()
        End Try
    End Sub

    Public Overloads Sub RemoveRange(ByVal items As System.Collections.Generic.IEnumerable(Of T)) Implements IBindingList(Of T).RemoveRange
        Try
            LockForWriting()
            InternalRemoveRange(items)
        Finally
            UnlockForWriting()
        End Try
    End Sub
    Public Overloads Sub RemoveRange(ByVal items As System.Collections.IEnumerable) Implements IBindingList(Of T).RemoveRange
        Try
            LockForWriting()
            InternalRemoveRange(items)
        Finally
            UnlockForWriting()
        End Try
    End Sub

#End Region

#Region " Must add AddIndex and RemoveIndex for IBindingList "

    Public Sub AddIndex(ByVal [property] As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.AddIndex

    End Sub
    Public Sub RemoveIndex(ByVal [property] As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.RemoveIndex

    End Sub

#End Region

#Region " CopyTo Array Methods "

    ''' <summary>
    ''' Copies through the external collection, while the Array overload below copies InternalItem
    ''' values one at a time.
    ''' </summary>
    Public Sub CopyTo(ByVal array As T(), ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of T).CopyTo
        Try
            LockForReading()
            ExternalCollection.CopyTo(array, arrayIndex)
        Finally
            UnlockForReading()
        End Try
    End Sub
    ''' <summary>
    ''' Element i goes to array(index + i), so 3 items with index 2 fill slots 2, 3 and 4. SetValue
    ''' throws when a slot is out of range or the element type does not fit, and slots written
    ''' before the throw keep their values.
    ''' </summary>
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        Try
            LockForReading()
            For i As Integer = 0 To InternalCount - 1
                array.SetValue(InternalItem(i), index + i)
            Next
        Finally
            UnlockForReading()
        End Try
    End Sub

#End Region

#Region " Sorting Methods "

    Public ReadOnly Property SupportsSorting() As Boolean Implements System.ComponentModel.IBindingList.SupportsSorting, IPartialBindingList.SupportsSorting
        Get
            Try
                LockForReading()
                Return InternalSupportsSorting
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property
    Public ReadOnly Property SupportsAdvancedSorting() As Boolean Implements System.ComponentModel.IBindingListView.SupportsAdvancedSorting, IPartialBindingListView.SupportsAdvancedSorting
        Get
            Try
                LockForReading()
                Return InternalSupportsAdvancedSorting
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property
    Public ReadOnly Property IsSorted() As Boolean Implements System.ComponentModel.IBindingList.IsSorted, IPartialBindingList.IsSorted
        Get
            Try
                LockForReading()
                Return InternalIsSorted
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property
    Public ReadOnly Property SortProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.IBindingList.SortProperty, IPartialBindingList.SortProperty
        Get
            Try
                LockForReading()
                Return InternalSortProperty
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property
    Public ReadOnly Property SortDirection() As System.ComponentModel.ListSortDirection Implements System.ComponentModel.IBindingList.SortDirection, IPartialBindingList.SortDirection
        Get
            Try
                LockForReading()
                Return InternalSortDirection
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property
    Public ReadOnly Property SortDescriptions() As System.ComponentModel.ListSortDescriptionCollection Implements System.ComponentModel.IBindingListView.SortDescriptions, IPartialBindingListView.SortDescriptions
        Get
            Try
                LockForReading()
                Return InternalSortDescriptions
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Makes the same InternalApplySort call, under the same write lock, as the parameterless
    ''' ApplySort below.
    ''' </summary>
    Public Sub RefreshSort()
        Try
            LockForWriting()
            InternalApplySort()
        Finally
            UnlockForWriting()
        End Try
    End Sub

    Public Sub ApplySort() Implements ISortingList(Of T).ApplySort
        Try
            LockForWriting()
            InternalApplySort()
        Finally
            UnlockForWriting()
        End Try
    End Sub
    Public Sub ApplySort(ByVal [property] As System.ComponentModel.PropertyDescriptor, ByVal direction As System.ComponentModel.ListSortDirection) Implements ISortingList(Of T).ApplySort, System.ComponentModel.IBindingList.ApplySort
        Try
            LockForWriting()
            InternalApplySort([property], direction)
        Finally
            UnlockForWriting()
        End Try
    End Sub
    Public Sub ApplySort(ByVal sorts As System.ComponentModel.ListSortDescriptionCollection) Implements ISortingList(Of T).ApplySort, System.ComponentModel.IBindingListView.ApplySort
        Try
            LockForWriting()
            InternalApplySort(sorts)
        Finally
            UnlockForWriting()
        End Try
    End Sub

    Public Sub RemoveSort() Implements ISortingList(Of T).RemoveSort, System.ComponentModel.IBindingList.RemoveSort
        Try
            LockForWriting()
            InternalRemoveSort()
        Finally
            UnlockForWriting()
        End Try
    End Sub

#End Region

#Region " Filtering "

    Public ReadOnly Property IsFiltered() As Boolean Implements ISortingList(Of T).IsFiltered
        Get
            Try
                LockForReading()
                Return InternalIsFiltered
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property
    Public ReadOnly Property HasFilteredItems() As Boolean Implements ISortingList(Of T).HasFilteredItems
        Get
            Try
                LockForReading()
                Return InternalHasFilteredItems
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Overridable, unlike the other filter flags, so a derived view can report its own filter
    ''' state; the base reads it under a read lock.
    ''' </summary>
    Public Overridable ReadOnly Property HasFilter() As Boolean Implements ISortingList(Of T).HasFilter
        Get
            Try
                LockForReading()
                Return InternalHasFilter
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property
    Public ReadOnly Property SupportsFiltering() As Boolean Implements System.ComponentModel.IBindingListView.SupportsFiltering, IPartialBindingListView.SupportsFiltering
        Get
            Try
                LockForReading()
                Return InternalSupportsFiltering
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property
    Public Property FilterDefinition() As FilterDefinition(Of T) Implements ISortingList(Of T).FilterDefinition
        Get
            Try
                LockForReading()
                Return InternalFilterDefinition
            Finally
                UnlockForReading()
            End Try
        End Get
        Set(ByVal Value As FilterDefinition(Of T))
            Try
                LockForWriting()
                InternalFilterDefinition = Value
            Finally
                UnlockForWriting()
            End Try
        End Set
    End Property
    Public Property FilterPredicate() As System.Predicate(Of T) Implements ISortingList(Of T).FilterPredicate
        Get
            Try
                LockForReading()
                Return InternalFilterPredicate
            Finally
                UnlockForReading()
            End Try
        End Get
        Set(ByVal Value As System.Predicate(Of T))
            Try
                LockForWriting()
                InternalFilterPredicate = Value
            Finally
                UnlockForWriting()
            End Try
        End Set
    End Property
    Public Property Filter() As String Implements System.ComponentModel.IBindingListView.Filter, IPartialBindingList.Filter
        Get
            Try
                LockForReading()
                Return InternalFilter
            Finally
                UnlockForReading()
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                LockForWriting()
                InternalFilter = Value
            Finally
                UnlockForWriting()
            End Try
        End Set
    End Property
    Public Sub RemoveFilter() Implements ISortingList(Of T).RemoveFilter, System.ComponentModel.IBindingListView.RemoveFilter
        Try
            LockForWriting()
            InternalRemoveFilter()
        Finally
            UnlockForWriting()
        End Try
    End Sub

#End Region

#Region " Find Methods "

    Public ReadOnly Property SupportsSearching() As Boolean Implements System.ComponentModel.IBindingList.SupportsSearching, IPartialBindingList.SupportsSearching
        Get
            Try
                LockForReading()
                Return InternalSupportsSearching
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property

    Public Function Find(ByVal [property] As System.ComponentModel.PropertyDescriptor, ByVal key As Object) As Integer Implements ISortingList(Of T).Find, System.ComponentModel.IBindingList.Find
        Try
            LockForReading()
            Return InternalFind([property], key)
        Finally
            UnlockForReading()
        End Try
    End Function

#End Region

#Region " AddNew/EditNew Methods "

    Public Property AllowNew() As Boolean Implements ISortingList(Of T).AllowNew
        Get
            Try
                LockForReading()
                Return InternalAllowNew
            Finally
                UnlockForReading()
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                LockForWriting()
                InternalAllowNew = Value
            Finally
                UnlockForWriting()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' IBindingList.AllowNew is read-only, so this maps to the settable AllowNew and goes through
    ''' its read lock.
    ''' </summary>
    Private ReadOnly Property AllowNewLine() As Boolean Implements System.ComponentModel.IBindingList.AllowNew, IPartialBindingList.AllowNew
        Get
            Return AllowNew
        End Get
    End Property
    Public ReadOnly Property NewLineAvailable() As Boolean Implements ISortingList(Of T).NewLineAvailable
        Get
            Try
                LockForReading()
                Return InternalNewLineAvailable
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property

    Public Property NewLineItem() As T Implements ISortingList(Of T).NewLineItem
        Get
            Try
                LockForReading()
                Return InternalNewLineItem
            Finally
                UnlockForReading()
            End Try
        End Get
        Set(ByVal Value As T)
            Try
                LockForWriting()
                InternalNewLineItem = Value
            Finally
                UnlockForWriting()
            End Try
        End Set

    End Property
    Public ReadOnly Property NewLineIndex() As Integer Implements ISortingList(Of T).NewLineIndex
        Get
            Try
                LockForReading()
                Return InternalNewLineIndex
            Finally
                UnlockForReading()
            End Try
        End Get
    End Property
    Public Function AddNew() As T Implements ISortingList(Of T).AddNew
        Try
            LockForWriting()
            Return InternalAddNew()
        Finally
            UnlockForWriting()
        End Try
    End Function
    Public Function AddNew(ByVal Item As T) As T Implements ISortingList(Of T).AddNew
        Try
            LockForWriting()
            Return InternalAddNew(Item)
        Finally
            UnlockForWriting()
        End Try
    End Function
    ''' <summary>
    ''' Serves IBindingList.AddNew and IPartialBindingList.AddNew by returning the typed AddNew
    ''' result as Object.
    ''' </summary>
    Private Function AddNewItem() As Object Implements System.ComponentModel.IBindingList.AddNew, IPartialBindingList.AddNew
        Return AddNew()
    End Function

    ''' <summary>
    ''' Ignores its sender argument and raises AddingNew with this view as sender, whereas
    ''' OnCommittingNew and OnCommittedNew pass their sender through.
    ''' </summary>
    Protected Overridable Sub OnAddingNew(ByVal sender As Object, ByVal e As SortingList(Of T).AddingNewItemEventArgs)
        RaiseEvent AddingNew(Me, e)
    End Sub

    Public Sub CancelNew(ByVal itemIndex As Integer) Implements ISortingList(Of T).CancelNew
        Try
            LockForWriting()
            InternalCancelNew(itemIndex)
        Finally
            UnlockForWriting()
        End Try
    End Sub
    Public Sub CancelNew() Implements ISortingList(Of T).CancelNew
        Try
            LockForWriting()
            InternalCancelNew()
        Finally
            UnlockForWriting()
        End Try
    End Sub

    Public Sub EndNew(ByVal itemIndex As Integer) Implements ISortingList(Of T).EndNew
        Try
            LockForWriting()
            InternalEndNew(itemIndex)
        Finally
            UnlockForWriting()
        End Try
    End Sub
    Public Sub EndNew() Implements ISortingList(Of T).EndNew
        Try
            LockForWriting()
            InternalEndNew()
        Finally
            UnlockForWriting()
        End Try
    End Sub
    Protected Overridable Sub OnCommittingNew(ByVal sender As Object, ByVal e As CommittingNewEventArgs(Of T))
        RaiseEvent CommittingNew(sender, e)
    End Sub
    Protected Overridable Sub OnCommittedNew(ByVal sender As Object, ByVal e As T)
        RaiseEvent CommittedNew(sender, e)
    End Sub

#End Region

#Region " ThreadSafe Methods "

    ''' <summary>
    ''' With no ThreadToRunOn, or one whose InvokeRequired is False, handlers run on the calling
    ''' thread. Otherwise the event is posted with BeginInvoke and this method returns without
    ''' waiting, so handlers may run after later changes to the list. The read lock is held only
    ''' while posting.
    ''' </summary>
    Protected Overridable Sub OnBeforeListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        If (_ThreadToRunOn Is Nothing) OrElse (Not _ThreadToRunOn.InvokeRequired) Then
            RaiseEvent BeforeListChanged(sender, e)
        Else
            Dim delListChanged As ListChangedDelegate = New ListChangedDelegate(AddressOf InternalOnBeforeListChanged)

            Try
                Lock.LockForReading()
                _ThreadToRunOn.BeginInvoke(delListChanged, New Object() {sender, e})
            Finally
                Lock.UnlockForReading()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Target of the posted delegate, run by ThreadToRunOn on its own thread.
    ''' </summary>
    Private Sub InternalOnBeforeListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        RaiseEvent BeforeListChanged(sender, e)

    End Sub

    ''' <summary>
    ''' Uses the same routing as OnBeforeListChanged but feeds the private event that implements
    ''' IBindingList.ListChanged.
    ''' </summary>
    Protected Overridable Sub OnAfterListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        If (_ThreadToRunOn Is Nothing) OrElse (Not _ThreadToRunOn.InvokeRequired) Then
            RaiseEvent AfterListChanged(sender, e)
        Else
            Dim delListChanged As ListChangedDelegate = New ListChangedDelegate(AddressOf InternalOnAfterListChanged)

            Try
                Lock.LockForReading()
                _ThreadToRunOn.BeginInvoke(delListChanged, New Object() {sender, e})
            Finally
                Lock.UnlockForReading()
            End Try
        End If
    End Sub
    Private Sub InternalOnAfterListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        RaiseEvent AfterListChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Tries the direct raise first. If a handler throws and a ThreadToRunOn exists, the same
    ''' notice is posted there and delivered by InternalOnListChanged, which raises the whole event
    ''' again. Without a target the exception is discarded.
    ''' </summary>
    Protected Overridable Sub OnListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        If (_ThreadToRunOn Is Nothing) OrElse (Not _ThreadToRunOn.InvokeRequired) Then
            Try
                RaiseEvent ListChanged(sender, e)
            Catch ex As Exception
                If _ThreadToRunOn IsNot Nothing Then
                    Dim delListChanged As ListChangedDelegate = New ListChangedDelegate(AddressOf InternalOnListChanged)

                    Try
                        Lock.LockForReading()
                        _ThreadToRunOn.BeginInvoke(delListChanged, New Object() {sender, e})
                    Finally
                        Lock.UnlockForReading()
                    End Try
                End If
            End Try
        Else
            ' The marshalled path also goes through InternalOnListChanged, so only posted notices
            ' get the ItemDeleted-to-Reset widening; the direct raise above passes e unchanged.
            Dim delListChanged As ListChangedDelegate = New ListChangedDelegate(AddressOf InternalOnListChanged)

            Try
                Lock.LockForReading()
                _ThreadToRunOn.BeginInvoke(delListChanged, New Object() {sender, e})
            Finally
                Lock.UnlockForReading()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Handler exceptions are caught and discarded here, so a failing handler ends delivery to
    ''' later handlers without surfacing on ThreadToRunOn's thread.
    ''' </summary>
    Private Sub InternalOnListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        Try
            ' An ItemDeleted with a new index of -1 is widened to a Reset, so binding clients
            ' rebuild instead of acting on an unknown position.
            If (e.ListChangedType = ListChangedType.ItemDeleted) AndAlso (e.NewIndex = -1) Then
                RaiseEvent ListChanged(sender, New ListChangedEventArgs(ListChangedType.Reset, -1))
            Else
                RaiseEvent ListChanged(sender, e)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each of these passes the caller's ByRef variable into the event, so a handler's assignment
    ''' to returnIndex, returnItem or returnItems reaches the caller. With several handlers, the
    ''' last assignment stands.
    ''' </summary>
    Public Overridable Sub HandlesIdenticalIndexOf(ByRef returnIndex As Integer, ByVal item As T, ByVal e As System.ComponentModel.HandledEventArgs)
        RaiseEvent HandleIndexOfIdentical(returnIndex, item, e)
    End Sub
    Public Overridable Sub HandlesGetIdentical(ByRef returnItem As T, ByVal item As T, ByVal e As System.ComponentModel.HandledEventArgs)
        RaiseEvent HandleGetIdentical(returnItem, item, e)
    End Sub
    Public Overridable Sub HandlesGetIdenticals(ByRef returnItems As IList(Of T), ByVal item As T, ByVal e As System.ComponentModel.HandledEventArgs)
        RaiseEvent HandleGetIdenticals(returnItems, item, e)
    End Sub

#End Region

#Region " ThreadSafe Other Methods "

    ''' <summary>
    ''' Reads and writes the external collection's flag rather than an Internal member, under the
    ''' same read and write locks as the other settings.
    ''' </summary>
    Public Property RaiseListChangedEvents() As Boolean Implements ISortingList.RaiseListChangedEvents
        Get
            LockForReading()

            Try
                Return ExternalCollection.RaiseListChangedEvents
            Finally
                UnlockForReading()
            End Try
        End Get
        Set(ByVal value As Boolean)
            LockForWriting()

            Try
                ExternalCollection.RaiseListChangedEvents = value
            Finally
                UnlockForWriting()
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The getter reads without locking. The setter applies a value at once only when no read or
    ''' write lock is counted; otherwise it caches the value, and OnUnlocked applies it at the
    ''' unlock that brings both counts to zero, such as when a For Each enumerator holding its read
    ''' lock is disposed.
    ''' </summary>
    Public Property ThreadToRunOn() As System.ComponentModel.ISynchronizeInvoke Implements NonThreadSafeView.ThreadToRunOn
        Get
            Return _ThreadToRunOn
        End Get
        Set(ByVal Value As System.ComponentModel.ISynchronizeInvoke)

            If CanLockThreadToRunOnImmediately Then
                Try
                    Lock.LockForWriting()

                    _ThreadToRunOn = Value
                    ' Clearing the cache stops OnUnlocked from later replacing this value with an
                    ' older cached one.
                    _ThreadToRunOnCached = Nothing
                Finally
                    Lock.UnlockForWriting()
                End Try
            Else
                _ThreadToRunOnCached = Value
            End If
        End Set
    End Property
    Public ReadOnly Property CanLockThreadToRunOnImmediately() As Boolean
        Get
            If (ReadLockCount > 0) OrElse (WriteLockCount > 0) Then Return False

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Passes straight to the locker, which is shared when the ReadWriteLocker constructor was
    ''' used, so a change affects every view on that locker.
    ''' </summary>
    Public Property IsThreadSafe() As Boolean
        Get
            Return _Lock.IsThreadSafe
        End Get
        Set(ByVal Value As Boolean)
            _Lock.IsThreadSafe = Value
        End Set
    End Property

    Private ReadOnly Property System_Collections_ICollection_IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return IsThreadSafe
        End Get
    End Property

    Private ReadOnly Property System_Collections_ICollection_SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return _Lock
        End Get
    End Property

    Public ReadOnly Property ReadLockCount() As Integer
        Get
            Return _Lock.ReadLockCount
        End Get
    End Property
    Public ReadOnly Property WriteLockCount() As Integer
        Get
            Return _Lock.WriteLockCount
        End Get
    End Property
    Public ReadOnly Property IsReading() As Boolean
        Get
            Return _Lock.IsReading
        End Get
    End Property
    Public ReadOnly Property IsWriting() As Boolean
        Get
            Return _Lock.IsWriting
        End Get
    End Property

    ''' <summary>
    ''' Each Lock call must be paired with its Unlock call; the members above pair them through Try
    ''' and Finally.
    ''' </summary>
    Public Sub LockForReading()
        _Lock.LockForReading()
    End Sub
    Public Sub UnlockForReading()
        _Lock.UnlockForReading()
    End Sub
    Public Sub LockForWriting()
        _Lock.LockForWriting()
    End Sub
    Public Sub UnlockForWriting()
        _Lock.UnlockForWriting()
    End Sub

    ''' <summary>
    ''' Returns a token the enumerator keeps for its whole life and releases by disposing it; a
    ''' Using block gives several calls one held read lock the same way.
    ''' </summary>
    Public Function GetReadLock() As IDisposable
        Return _Lock.GetReadLock()
    End Function

    Public Function GetWriteLock() As IDisposable
        Return _Lock.GetWriteLock()
    End Function

#End Region

#Region " Private Class Friend Class "

    ''' <summary>
    ''' Enumerates by position through the view's locked indexer and Count, keeping a read lock
    ''' token from construction until Dispose.
    ''' </summary>
    Private Class ThreadSafeViewEnumerator
        Implements IEnumerator(Of T)

        Public Sub New(ByVal __list As ThreadSafeViewBase(Of T))

            _List = __list
            _Lock = __list.GetReadLock
        End Sub

        Public ReadOnly Property Current() As T Implements System.Collections.Generic.IEnumerator(Of T).Current
            Get
                ' Each Current read goes through the view's locked indexer, taking a read lock on
                ' top of the token already held.
                Return _List(_Index)
            End Get
        End Property

        Private ReadOnly Property System_Collections_IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return _List(_Index)
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            _Index += 1
            Return _Index < _List.Count
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            _Index = -1
        End Sub

        ''' <summary>
        ''' The token is disposed only once, guarded by _IsDisposed, so a second Dispose cannot
        ''' release the read lock twice. It is released even when disposing is False.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

            If Not _IsDisposed Then
                If disposing Then
                    _Index = 0
                    _List = Nothing
                End If
                _Lock.Dispose()
            End If
            _IsDisposed = True
        End Sub

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Private _Lock As IDisposable

        Private _Index As Integer = -1
        Private _List As ThreadSafeViewBase(Of T)

        Private _IsDisposed As Boolean = False

    End Class

#End Region

End Class
