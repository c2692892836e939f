#Region " Imports "

Imports System.ComponentModel

#End Region

''' <summary> Extended implementation of a BindingList, supporting an update mechanism and optimized sorting behavior. </summary>
''' <typeparam name="T">Type of item to hold in the list.</typeparam>
''' <remarks>If the type T inherits from any of the following 
''' interfaces, the appropriate event handlers will be implemented 
''' and linked to the appropriate List change events.
''' <seealso cref="System.ComponentModel.INotifyPropertyChanged"/>
''' <seealso cref="System.ComponentModel.INotifyPropertyChanging"/>
''' </remarks>
<CLSCompliant(True)> _
Public Class SortingList(Of T)
    Implements ISortingList(Of T), IBindingListView, IComparer(Of T), ICancelAddNew, IDisposable

#Region " Declarations "

    ''' <summary>
    ''' _List holds only the visible stored items. Filtered-out items live in _FilteredItems and the
    ''' pending new row in _NewLineItem. Most members treat a Nothing _List as the disposed state.
    ''' </summary>
    Private WithEvents _List As List(Of T)

    Private _KeepSorted As Boolean
    Private _KeepFiltered As Boolean

    Private _AllowDuplicates As Boolean = True
    Private _AllowNew As Boolean = True
    Private _AllowAdd As Boolean = True
    Private _AllowEdit As Boolean = True
    Private _AllowRemove As Boolean = True

    Private _PropertyChangedWhileUpdating As Boolean = False
    ''' <summary>
    ''' Depth of open BeginUpdate calls; notifications are raised only at depth zero.
    ''' </summary>
    Private _RaiseEvents As Integer
    Private _RaiseItemChangedNotifications As Boolean = True
    Private _RaiseListChangedNotifications As Boolean = True

    Private _CombinedSortDescriptions As ListSortDescriptionCollection
    Private _SortDescriptions As ListSortDescriptionCollection

    Private _IsSorted As Boolean = False
    Private _IsFiltered As Boolean = False
    Private _CouldBeSorted As Boolean = False
    ''' <summary>
    ''' Set by every change and cleared by the outermost BeginUpdate, so EndUpdate can tell whether to raise a
    ''' Reset.
    ''' </summary>
    Private _ChangeOccured As Boolean = False

    Private _FilterDefinition As FilterDefinition(Of T)
    Private _FilterPredicate As Predicate(Of T)
    Private _FilteredItems As New List(Of T)
    Private _Disposed As Boolean = False

    Private _IsWired As Boolean

    Private _PropertyChangingEventHandler As System.ComponentModel.PropertyChangingEventHandler
    Private _PropertyChangedEventHandler As System.ComponentModel.PropertyChangedEventHandler

    ''' <summary>
    ''' Interfaces are looked up on T by simple name, once per instance.
    ''' </summary>
    Private _SupportsPropertyChanging As Boolean = Not IsNothing(GetType(T).GetInterface("INotifyPropertyChanging"))
    Private _SupportsPropertyChanged As Boolean = Not IsNothing(GetType(T).GetInterface("INotifyPropertyChanged"))

    ''' <summary>
    ''' Shared fields of a generic class exist once per closed type, so these caches are common to
    ''' all SortingList instances with the same T. All three are touched only under SyncLock
    ''' UniqueSortSortDescriptions.
    ''' </summary>
    Private Shared UniqueSortSortDescriptions As New List(Of ListSortDescriptionCollection)
    Private Shared UniqueSortMasterSortDescriptions As New List(Of ListSortDescriptionCollection)
    Private Shared UniqueSortCombinedDescriptions As New List(Of ListSortDescriptionCollection)

    Private _NewLineValid As Predicate(Of T)
    Private _MasterSortDescriptions As ListSortDescriptionCollection

#End Region

#Region " Constructors "

    Public Sub New()
        Me.New(False)
    End Sub

    ''' <summary>
    ''' KeepSorted and KeepFiltered start from one flag. No explicit sort descriptions exist yet, so
    ''' only master levels feed the comparer.
    ''' </summary>
    Public Sub New(ByVal __keepSortedAndFiltered As Boolean, Optional ByVal __masterSortDescriptions As ListSortDescriptionCollection = Nothing)
        _List = New List(Of T)
        Me._KeepSorted = __keepSortedAndFiltered
        Me._KeepFiltered = __keepSortedAndFiltered
        Me._IsSorted = __keepSortedAndFiltered
        Me._IsFiltered = __keepSortedAndFiltered
        Me._CouldBeSorted = True

        Me._MasterSortDescriptions = __masterSortDescriptions
        Me._CombinedSortDescriptions = GetUniqueSortDescriptions()

        WireItems()
    End Sub

    Public Sub New(ByVal capacity As Integer, Optional ByVal __keepSortedAndFiltered As Boolean = True, _
                   Optional ByVal __masterSortDescriptions As ListSortDescriptionCollection = Nothing)
        _List = New List(Of T)
        Me._KeepSorted = __keepSortedAndFiltered
        Me._KeepFiltered = __keepSortedAndFiltered
        Me._IsSorted = __keepSortedAndFiltered
        Me._IsFiltered = __keepSortedAndFiltered
        Me._CouldBeSorted = True

        Me._MasterSortDescriptions = __masterSortDescriptions
        Me._CombinedSortDescriptions = GetUniqueSortDescriptions()

        WireItems()
    End Sub

    Public Sub New(ByVal __items As IEnumerable(Of T), Optional ByVal __masterSortDescriptions As ListSortDescriptionCollection = Nothing)
        Dim canShare As Boolean

        Dim inputSorted As Boolean

        ' A plain enumerable turns KeepSorted and KeepFiltered on, so it is sorted and filtered
        ' here. A binding-list source passes on its own IsSorted.
        If TypeOf __items Is IPartialBindingList Then
            inputSorted = CType(__items, IPartialBindingList).IsSorted
        ElseIf TypeOf __items Is IBindingList Then
            inputSorted = CType(__items, IBindingList).IsSorted
        Else
            inputSorted = True
        End If


        If TypeOf __items Is ISortingList Then
            ' Save dynamic member of input collection, temporarily
            ' put in restrictive state so that the List(Of T)
            ' constructor does not try to use an invalid indexer.
            Dim allowNewOnInput As Boolean = CType(__items, ISortingList).AllowNew
            CType(__items, ISortingList).AllowNew = False
            _List = New List(Of T)(__items)

            ' Restore original values of copied property values.
            CType(__items, ISortingList).AllowNew = allowNewOnInput
        Else
            _List = New List(Of T)(__items)
        End If
        Me._KeepSorted = inputSorted
        Me._KeepFiltered = inputSorted
        Me._MasterSortDescriptions = __masterSortDescriptions
        Me._CombinedSortDescriptions = GetUniqueSortDescriptions()

        If TypeOf __items Is ISortingList Then
            Dim sourceList = CType(__items, ISortingList)
            canShare = SortingList(Of T).SortsAreEqual(sourceList.SortDescriptions, SortDescriptions)

            ' A sorting-list source that already reports being sorted is not sorted again.
            If Me._KeepSorted AndAlso Not CType(__items, ISortingList).IsSorted Then
                ApplySortCore()
            End If
            If Me._KeepFiltered = True Then
                ApplyFilterCore()
            End If
        Else
            If Me._KeepSorted Then
                ApplySortCore()
            End If
            If Me._KeepFiltered Then
                ApplyFilterCore()
            End If
        End If

        ' if the list supports updates, wire the items.
        WireItems()
    End Sub

    Public Sub New(ByVal __items As IEnumerable(Of T), ByVal __keepSortedAndFiltered As Boolean, Optional ByVal __masterSortDescriptions As ListSortDescriptionCollection = Nothing)
        If TypeOf __items Is ISortingList Then
            ' The source's AllowNew is switched off for the copy and restored afterwards, as in
            ' the constructor above.
            Dim allowNewOnInput As Boolean = CType(__items, ISortingList).AllowNew
            CType(__items, ISortingList).AllowNew = False
            _List = New List(Of T)(__items)

            CType(__items, ISortingList).AllowNew = allowNewOnInput
        Else
            _List = New List(Of T)(__items)
        End If
        Me._KeepSorted = __keepSortedAndFiltered
        Me._KeepFiltered = __keepSortedAndFiltered
        Me._MasterSortDescriptions = __masterSortDescriptions
        Me._CombinedSortDescriptions = GetUniqueSortDescriptions()
        If __keepSortedAndFiltered Then
            ' A sorted source is only filtered here, not re-sorted, and an already-filtered
            ' sorting-list source is not filtered again. In both cases the list is then taken as
            ' sorted.
            If TypeOf __items Is IPartialBindingList AndAlso CType(__items, IPartialBindingList).IsSorted Then
                If Not TypeOf __items Is ISortingList OrElse Not CType(__items, ISortingList).IsFiltered Then
                    ApplyFilterCore()
                End If
                Me._IsSorted = True
                Me._CouldBeSorted = True
            ElseIf TypeOf __items Is IBindingList AndAlso CType(__items, IBindingList).IsSorted Then
                ApplyFilterCore()
                Me._IsSorted = True
            Else
                ' An unsorted source is sorted here but not filtered.
                ApplySortCore()
            End If
        End If

        WireItems()
    End Sub

    ''' <summary>
    ''' Two descriptors match when they are the same object or share property type and name, so
    ''' descriptors for the same property from different sources compare equal.
    ''' </summary>
    Private Shared Function DescriptorsAreEqual(ByVal lhs As PropertyDescriptor, ByVal rhs As PropertyDescriptor) As Boolean
        If (lhs IsNot rhs) Then

            If lhs.PropertyType IsNot rhs.PropertyType OrElse lhs.Name <> rhs.Name Then Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' Two collections are equal when both are Nothing, or when they hold the same number of levels
    ''' that match pairwise, in order, by descriptor and direction.
    ''' </summary>
    Public Shared Function SortsAreEqual(ByVal lhs As ListSortDescriptionCollection, ByVal rhs As ListSortDescriptionCollection) As Boolean
        Dim lhsCount As Integer
        Dim index As Integer

        'see if we have like references
        If lhs Is Nothing AndAlso rhs Is Nothing Then Return True
        If lhs Is Nothing OrElse rhs Is Nothing Then Return False
        If lhs Is rhs Then Return True

        lhsCount = lhs.Count

        If lhsCount <> rhs.Count Then
            'different number of pds is a dead give away
            Return False
        End If

        For index = 0 To lhsCount - 1
            If lhs(index) IsNot rhs(index) Then

                If Not DescriptorsAreEqual(lhs(index).PropertyDescriptor, rhs(index).PropertyDescriptor) OrElse lhs(index).SortDirection <> rhs(index).SortDirection Then
                    Return False
                End If
            End If
        Next
        Return True

    End Function

#End Region

#Region " Properties "

#Region " Filtered / Sorted "

    Public Property KeepSorted() As Boolean Implements ISortingList.KeepSorted
        Get
            Return _KeepSorted
        End Get
        Set(ByVal value As Boolean)
            ' Turning this on sorts only if IsSorted is False. Turning it off leaves the current
            ' order in place.
            _KeepSorted = value
            If value Then
                ApplySort()
            End If
        End Set
    End Property

    Public Property KeepFiltered() As Boolean Implements ISortingList.KeepFiltered
        Get
            ' An open BeginSync forces filtering on even when KeepFiltered was set to False.
            Return _KeepFiltered OrElse _ModifyRequiresFiltering > 0
        End Get
        Set(ByVal value As Boolean)
            _KeepFiltered = value
            If value Then
                ApplyFilter()
            End If
        End Set
    End Property

    Public Property KeepSortedAndFiltered() As Boolean Implements ISortingList.KeepSortedAndFiltered
        Get
            Return KeepSorted AndAlso KeepFiltered
        End Get
        Set(ByVal value As Boolean)
            KeepSorted = value
            KeepFiltered = value
        End Set
    End Property

    ''' <summary>
    ''' Depth of open BeginSync calls.
    ''' </summary>
    Protected _ModifyRequiresFiltering As Integer

#End Region

#Region " Change Notification "

    Public Property RaiseListChangedEvents() As Boolean Implements ISortingList.RaiseListChangedEvents
        Get
            ' This reads False for as long as a BeginUpdate is open, whatever the two flags hold.
            Return _RaiseEvents = 0 AndAlso (_RaiseListChangedNotifications OrElse _RaiseItemChangedNotifications)
        End Get
        Set(ByVal value As Boolean)
            _RaiseListChangedNotifications = value
            _RaiseItemChangedNotifications = value
        End Set
    End Property

    Public Property RaiseItemChangedEvents() As Boolean
        Get
            Return _RaiseItemChangedNotifications
        End Get
        Set(ByVal value As Boolean)
            _RaiseItemChangedNotifications = value
            ' Item notifications are carried by ListChanged, so turning them on also turns list
            ' notifications on. Turning them off leaves list notifications as they were.
            If value Then
                If Not Me._RaiseListChangedNotifications Then
                    _RaiseListChangedNotifications = True
                End If
            End If
        End Set
    End Property


    Private ReadOnly Property SupportsChangeNotification() As Boolean Implements IBindingList.SupportsChangeNotification, IPartialBindingList.SupportsChangeNotification
        Get
            ' assume if you can't raise item changed notifications
            '  that you don't support notifications of any kind 
            '  (should be a contract)
            Return _RaiseItemChangedNotifications
        End Get
    End Property

#End Region

#Region " Allows "

    <DefaultValueAttribute(True)> _
    Public Property AllowDuplicates() As Boolean
        Get
            Return _AllowDuplicates
        End Get
        Set(ByVal value As Boolean)
            _AllowDuplicates = value
        End Set
    End Property
    Public Property AllowAdd() As Boolean Implements ISortingList.AllowAdd
        Get
            Return _AllowAdd
        End Get
        Set(ByVal value As Boolean)
            _AllowAdd = value
        End Set
    End Property
    Public Property AllowEdit() As Boolean Implements IBindingList.AllowEdit, ISortingList(Of T).AllowEdit
        Get
            Return _AllowEdit
        End Get
        Set(ByVal Value As Boolean)
            _AllowEdit = Value
        End Set
    End Property
    Public Property AllowRemove() As Boolean Implements IBindingList.AllowRemove, ISortingList(Of T).AllowRemove
        Get
            Return _AllowRemove
        End Get
        Set(ByVal Value As Boolean)
            _AllowRemove = Value
        End Set
    End Property

#End Region

#Region " Sort / Filter "

    Public ReadOnly Property MasterSortDescription() As ListSortDescriptionCollection
        Get
            Return _MasterSortDescriptions
        End Get
    End Property

    Public ReadOnly Property CombinedSortDescriptions() As ListSortDescriptionCollection
        Get
            Return _CombinedSortDescriptions
        End Get
    End Property

#End Region

    Default Public Overloads Property Item(ByVal index As Integer) As T _
        Implements ISortingList(Of T).Item
        Get
            ' Index Count addresses the pending new row, which is kept outside _List. Any other
            ' out-of-range index yields Nothing (the default of T) instead of throwing. Example:
            ' with 3 items, Me(3) is NewLineItem and Me(4) is Nothing.
            If Not _List Is Nothing Then
                If index >= 0 AndAlso index < _List.Count Then
                    Return _List(index)
                ElseIf index = _List.Count Then
                    Return NewLineItem
                End If
            End If
            Return Nothing
        End Get
        Set(ByVal Value As T)
            ' Value is typed T, so this resolves to Swap(Integer, T). Assigning an item that is
            ' already stored exchanges the two positions, assigning at the new-row index replaces
            ' the pending row, and any other item replaces the one at index.
            Swap(index, Value)
        End Set
    End Property

#Region " Modify Sync "

    Public Function BeginSync() As Boolean
        Return (Threading.Interlocked.Increment(_ModifyRequiresFiltering) = 1)
    End Function

    Public Function EndSync() As Boolean
        ' True means this call closed the outermost sync.
        Return (Threading.Interlocked.Decrement(_ModifyRequiresFiltering) = 0)
    End Function

#End Region

#End Region

#Region " Methods "

#Region " Item Fetching - Might Not Be Required "

    Public Function IndexOfIdentical(ByVal item As T) As Integer Implements ISortingList(Of T).IndexOfIdentical
        Dim index As Integer = -1
        Dim args As New HandledEventArgs()
        ' A handler that sets Handled supplies the answer through the ByRef index and skips the
        ' scan.
        RaiseEvent HandleIndexOfIdentical(index, item, args)
        If args.Handled Then Return index

        If Not _List Is Nothing Then
            For i As Integer = 0 To _List.Count - 1
                ' "Identical" means equal under every current sort level, or Equals. Distinct
                ' objects with the same sort values therefore match. Only stored items are
                ' scanned.
                If IsIdentical(item, Me(i)) Then
                    Return i
                End If
            Next
        End If

        Return -1

    End Function

    ''' <summary>
    ''' With no sort level and an item that is not IComparable, Compare ties every pair, so only
    ''' Equals tells identical items apart.
    ''' </summary>
    Friend Function IsIdentical(ByVal item As T, ByVal other As T) As Boolean
        If (_CombinedSortDescriptions Is Nothing OrElse _CombinedSortDescriptions.Count = 0) AndAlso Not TypeOf item Is IComparable Then
            Return Object.Equals(item, other)
        End If
        Return Compare(item, other) = 0 OrElse Object.Equals(item, other)
    End Function

    Public Function ContainsIdentical(ByVal item As T) As Boolean Implements ISortingList(Of T).ContainsIdentical
        Dim index As Integer = IndexOfIdentical(item)
        ' A handler may report the pending row's index, and that does not count as contained.
        If index = NewLineIndex Then Return False
        Return Not index = -1
    End Function

    Public Function GetIdentical(ByVal item As T) As T Implements ISortingList(Of T).GetIdentical
        Dim foundItem As T = Nothing
        Dim args As New HandledEventArgs()
        RaiseEvent HandleGetIdentical(foundItem, item, args)
        If args.Handled Then Return foundItem


        If Not _List Is Nothing Then
            For i As Integer = 0 To _List.Count - 1
                If IsIdentical(item, Me(i)) Then
                    Return Me(i)
                End If
            Next
        End If

        Return Nothing
    End Function

    Public Function GetIdenticals(ByVal item As T) As System.Collections.Generic.IList(Of T) Implements ISortingList(Of T).GetIdenticals
        Dim foundItems As System.Collections.Generic.IList(Of T) = New List(Of T)
        Dim args As New HandledEventArgs()
        RaiseEvent HandleGetIdenticals(foundItems, item, args)
        If args.Handled Then Return foundItems

        If Not _List Is Nothing Then
            For i As Integer = 0 To _List.Count - 1
                If IsIdentical(item, Me(i)) Then
                    foundItems.Add(Me(i))
                End If
            Next
        End If

        Return foundItems
    End Function

#End Region

#Region " IList(Of T), IList "

    Public Function IndexOf(ByVal item As T) As Integer Implements IList(Of T).IndexOf
        If _List Is Nothing Then Return -1
        Dim retInt As Integer = _List.IndexOf(item)
        ' The pending new row is found only when no stored item equals it, and it is reported at
        ' index Count.
        If retInt = -1 AndAlso NewLineAvailable AndAlso Object.Equals(item, NewLineItem) Then
            Return NewLineIndex
        End If
        Return retInt
    End Function

    Public Function Contains(ByVal item As T) As Boolean Implements IList(Of T).Contains
        Dim index As Integer = IndexOf(item)
        ' IndexOf can report the pending row, which Contains excludes.
        If index = NewLineIndex Then Return False
        Return Not index = -1
    End Function

    Public Function Contains(ByVal value As Object) As Boolean Implements IList.Contains
        ' Nothing is never TypeOf T, so Contains(Nothing) through IList returns False.
        Return TypeOf value Is T AndAlso Contains(CType(value, T))
    End Function

    Public Function IndexOf(ByVal value As Object) As Integer Implements IList.IndexOf
        If TypeOf value Is T Then Return IndexOf(CType(value, T))
        Return -1
    End Function

    Public Function Insert(ByVal index As Integer, ByVal item As T) As Integer Implements ISortingList(Of T).Insert
        If Not AllowAdd Then Return -1
        Return InsertInternal(index, item)
    End Function

    Private Function InsertInternal(ByVal index As Integer, ByVal item As T) As Integer
        If _List Is Nothing Then Return -1

        ' A rejected item goes to FilteredItems instead of the list, and -1 is returned. While a
        ' BeginSync is open, the item is dropped altogether.
        If KeepFiltered AndAlso IsItemFiltered(item) Then
            If _ModifyRequiresFiltering = 0 Then
                _FilteredItems.Add(item)
            End If
            index = -1
        Else
            ' we fire a reset event if we are sorted because 
            '  putting it into the list might cause us to 
            '  throw off the order.  furthermore, we are assuming
            '  that the order is singular and can only be specified
            '  one way, and if we are sorted, we must throw off 
            '  some information in order to add this new, anti-ordered
            '  item
            If _KeepSorted Then
                ' With KeepSorted, the caller's index is ignored and the item goes to its sort
                ' position. Add passes -1 for that reason.
                index = GetSortIndex(item)
            End If

            If _RaiseListChangedNotifications Then
                ' Inserting at the pending new row's index discards that row first. Insertion
                ' anywhere else keeps it.
                CancelNew(index)
            End If

            OnBeforeListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemAdded, index))
            _List.Insert(index, item)
            OnListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemAdded, index))
            ' The item is wired only once it is in the list, so its change events can be resolved
            ' by IndexOf.
            WireItem(item)

            If Not _KeepSorted Then
                _IsSorted = False
                _CouldBeSorted = False
            End If
            _ChangeOccured = True

        End If

        Return index
    End Function

    Private Sub InsertGeneric(ByVal index As Integer, ByVal item As T) Implements System.Collections.Generic.IList(Of T).Insert
        Insert(index, item)
    End Sub

    Public Sub Insert(ByVal index As Integer, ByVal value As Object) Implements IList.Insert
        Insert(index, CType(value, T))
    End Sub

    Public Function Add(ByVal item As T) As Integer Implements ISortingList(Of T).Add
        If Not AllowAdd OrElse _List Is Nothing Then Return -1

        ' Sorted lists go through InsertInternal so the item lands at its sort position.
        If _KeepSorted Then Return InsertInternal(-1, item)

        Dim index As Integer = _List.Count
        If KeepFiltered AndAlso IsItemFiltered(item) Then
            If _ModifyRequiresFiltering = 0 Then
                _FilteredItems.Add(item)
            End If
            index = -1
        Else
            If _RaiseListChangedNotifications Then
                ' Appending always discards an open pending new row while list notifications are
                ' on.
                CancelNew()
            End If

            OnBeforeListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemAdded, index))


            _List.Add(item)
            OnListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemAdded, index))
            WireItem(item)

            _ChangeOccured = True
        End If

        _IsSorted = False
        _IsFiltered = KeepFiltered
        _CouldBeSorted = False

        ' index is the appended item's position, or -1 when the filter held it back.
        Return index
    End Function

    Private Sub AddGeneric(ByVal item As T) Implements System.Collections.Generic.ICollection(Of T).Add
        Add(item)
    End Sub

    Public Function Add(ByVal value As Object) As Integer Implements IList.Add
        ' Values of another type are rejected with -1 instead of throwing. Insert and Remove
        ' through IList cast instead.
        If TypeOf value Is T Then Return Add(CType(value, T))
        Return -1
    End Function

    Public Function AddSorted(ByVal value As T) As Integer Implements ISortingList(Of T).AddSorted
        Dim index As Integer = GetSortIndex(value)
        If Insert(index, value) <> -1 Then
            Return index
        End If

        Return -1
    End Function

    Public Function AddSorted(ByVal value As Object) As Integer Implements ISortingList.AddSorted
        If TypeOf value Is T Then
            Return AddSorted(CType(value, T))
        End If

        Return -1
    End Function

    Public Function Move(ByVal srcIndex As Integer, ByVal destIndex As Integer) As Boolean Implements ISortingList(Of T).Move
        ' Manual reordering is refused while KeepSorted is set, since it would break the sort
        ' order, and also when edits are not allowed.
        Return Not _KeepSorted AndAlso AllowEdit AndAlso MoveInternal(srcIndex, destIndex)
    End Function

    Private Function MoveInternal(ByVal srcIndex As Integer, ByVal destIndex As Integer) As Boolean
        ' Both indexes must address stored items, so the pending new row cannot be moved.
        If _List Is Nothing OrElse _
           srcIndex < 0 OrElse destIndex < 0 OrElse _
           srcIndex >= _List.Count OrElse destIndex >= _List.Count Then _
           Return False

        If srcIndex <> destIndex Then
            OnBeforeListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemMoved, destIndex, srcIndex))
            Dim item As T = _List(srcIndex)

            ' destIndex is a position in the list after the removal. Example: moving 0 to 2 in [A,
            ' B, C] gives [B, C, A].
            _List.RemoveAt(srcIndex)
            _List.Insert(destIndex, item)
            OnListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemMoved, destIndex, srcIndex))
            _ChangeOccured = True
            Return True
        End If
        Return False
    End Function

    Public Function Swap(ByVal firstIndex As Integer, ByVal secondIndex As Integer) As Boolean Implements ISortingList(Of T).Swap
        Return Not _KeepSorted AndAlso AllowEdit AndAlso SwapInternal(firstIndex, secondIndex)
    End Function

    Private Function SwapInternal(ByVal firstIndex As Integer, ByVal secondIndex As Integer) As Boolean
        If _List Is Nothing Then Return False
        If firstIndex <> secondIndex Then
            ' When either side is the pending new row, that row's item is replaced with the other
            ' item and the stored list is left untouched.
            If firstIndex = NewLineIndex Then
                Swap(firstIndex, Me(secondIndex))
            ElseIf secondIndex = NewLineIndex Then
                Swap(secondIndex, Me(firstIndex))
            Else
                OnBeforeListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemMoved, firstIndex, secondIndex))
                OnBeforeListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemMoved, secondIndex, firstIndex))

                Dim firstItem As T = _List(firstIndex)
                Dim secondItem As T = _List(secondIndex)

                _List(secondIndex) = firstItem
                _List(firstIndex) = secondItem
                OnListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemMoved, firstIndex, secondIndex))
                OnListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemMoved, secondIndex, firstIndex))
                _ChangeOccured = True
            End If
        End If

        Return True

    End Function


    ''' <summary>
    ''' Returns the item previously at srcIndex, or Nothing when the pending new row was replaced or
    ''' the exchange did not happen.
    ''' </summary>
    Public Function Swap(ByVal srcIndex As Integer, ByVal item As T) As T Implements ISortingList(Of T).Swap
        If _List Is Nothing Then Return Nothing
        If srcIndex = NewLineIndex Then
            NewLineItem = item
            Return Nothing
        End If
        Dim old = _List(srcIndex)
        ' An item that is already stored is moved by exchange rather than stored twice.
        Dim newIndex = _List.IndexOf(item)

        If newIndex <> -1 Then
            If Swap(srcIndex, newIndex) Then Return old
        Else
            If _KeepSorted Then
                ' Under KeepSorted, the replacement is removed and re-added so it passes the
                ' filter and lands at its sort position, which may be elsewhere or in
                ' FilteredItems. Both steps are subject to AllowRemove and AllowAdd.
                RemoveAt(srcIndex)
                Add(item)
            Else
                OnBeforeListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemChanged, srcIndex))
                _List.RemoveAt(srcIndex)
                _List.Insert(srcIndex, item)
                OnListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemChanged, srcIndex))
                _ChangeOccured = True
            End If
            Return old
        End If

        Return Nothing
    End Function


    Public Function Swap(ByVal srcItem As T, ByVal destItem As T) As T Implements ISortingList(Of T).Swap
        Dim index = IndexOf(srcItem)
        If index <> -1 Then Return Swap(index, destItem)

        Return Nothing
    End Function

    Public Function RemoveAt(ByVal index As Integer) As Boolean Implements ISortingList(Of T).RemoveAt
        ' AllowRemove limits the callers only; the list's own filtering removes through
        ' RemoveAtInternal.
        Return AllowRemove AndAlso RemoveAtInternal(index)
    End Function

    Private Function RemoveAtInternal(ByVal index As Integer) As Boolean
        If _List Is Nothing Then Return False

        If index >= 0 AndAlso index < _List.Count Then
            ' The item is unwired before removal so it stops reporting into this list once it is
            ' gone.
            UnWireItem(_List(index))
            OnBeforeListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemDeleted, index))

            _List.RemoveAt(index)
            OnListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemDeleted, index))
            _ChangeOccured = True
            Return True
        Else
            Return False
        End If

    End Function

    Private Sub RemoveAtItem(ByVal index As Integer) Implements IList(Of T).RemoveAt, IList.RemoveAt
        RemoveAt(index)
    End Sub

    Public Function Remove(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Remove, ISortingList(Of T).Remove

        If _List Is Nothing Then Return False

        ' A miss passes -1 to RemoveAt, which rejects it, and then the pending new row is checked.
        If Not RemoveAt(_List.IndexOf(item)) Then
            If NewLineItem IsNot Nothing AndAlso Object.Equals(item, NewLineItem) Then
                NewLineItem = Nothing
                Me._ChangeOccured = True
            Else
                Return False
            End If
        End If

        ' Returns True when a stored item or the pending row was removed.
        Return True


    End Function

    Public Sub Remove(ByVal value As Object) Implements IList.Remove
        Remove(CType(value, T))
    End Sub

    Public Function RemoveIdentical(ByVal item As T) As Integer Implements ISortingList(Of T).RemoveIdentical
        ' Matching goes by sort values or Equals through IndexOfIdentical, so this may remove a
        ' different object that has the same sort values.
        Dim Index = IndexOfIdentical(item)
        If Index <> -1 AndAlso RemoveAt(Index) Then
            _ChangeOccured = True
            Return Index
        End If

        Return -1
    End Function

    Public Function UpdateItem(ByVal item As T) As Boolean Implements ISortingList(Of T).UpdateItem
        ' The pending new row is not in the stored list and is never repositioned.
        If NewLineAvailable AndAlso Object.Equals(item, NewLineItem) Then
            Return False
        ElseIf KeepFiltered AndAlso IsItemFiltered(item) Then
            ' A changed item that now fails the filter is parked in FilteredItems and removed from
            ' the list.
            _FilteredItems.Add(item)
            RemoveAtInternal(_List.IndexOf(item))
            _ChangeOccured = True
            Return True
        ElseIf _KeepSorted Then
            Dim newIndex As Integer
            Dim oldIndex As Integer

            ' find the necessary indexes to move; the item is taken out while its sort index is
            '  found, because MoveInternal expects the position after removal
            oldIndex = IndexOf(item)
            If oldIndex >= 0 AndAlso oldIndex < _List.Count Then
                _List.RemoveAt(oldIndex)
                newIndex = GetSortIndex(item)
                _List.Insert(oldIndex, item)
            End If

            ' if the sorted position has changed,
            '  move the item
            If newIndex <> oldIndex Then
                Return MoveInternal(oldIndex, newIndex)
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' Returns True when the item was removed or moved, and OnItemChanged then skips its
    ''' ItemChanged notification.
    ''' </summary>
    Public Function UpdateItem(ByVal index As Integer) As Boolean Implements ISortingList.UpdateItem
        If index = NewLineIndex OrElse _List Is Nothing Then Return False
        Dim item As T = _List(index)
        If KeepFiltered AndAlso IsItemFiltered(item) Then
            _FilteredItems.Add(item)
            RemoveAtInternal(index)

            Return True
        ElseIf _KeepSorted Then
            Dim newIndex As Integer
            Dim oldIndex As Integer

            ' find the necessary indexes to move, with the item taken out as above
            _List.RemoveAt(index)
            newIndex = GetSortIndex(item)
            _List.Insert(index, item)
            oldIndex = index

            ' if the sorted position has changed,
            '  move the item
            If newIndex <> oldIndex Then
                Return MoveInternal(oldIndex, newIndex)
            End If
        End If

        Return False
    End Function

    Public Function Clear() As Boolean Implements ISortingList(Of T).Clear

        If _List IsNot Nothing Then
            ' Handlers are detached while the items are still reachable, because after Clear they
            ' could no longer be found. WireItems then only marks the now-empty list as wired
            ' again.
            UnWireItems()

            OnBeforeListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1))
            _List.Clear()
            OnListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1))
            WireItems()
            _ChangeOccured = True
        End If

        ' An empty list counts as sorted.
        _IsSorted = True
        _CouldBeSorted = True

        Return True

    End Function

    Private Sub ClearItems() Implements System.Collections.Generic.ICollection(Of T).Clear, System.Collections.IList.Clear
        Clear()
    End Sub

#Region " IPartialList(Of T), IList(Of T), IList, ICollection(Of T), ICollection, IEnumerable(Of T), IEnumerable, IBindingList, ISortingList "

    Public Sub InsertRange(ByVal index As Integer, ByVal items As System.Collections.Generic.IEnumerable(Of T)) Implements IBindingList(Of T).InsertRange
        If _List Is Nothing Then Return

        ' With KeepSorted, the index is ignored and the items go through AddRange. Otherwise they
        ' go in consecutively from index, and any that fall past the end are appended. One Reset
        ' is raised at the end if anything was inserted.
        If _KeepSorted Then
            Me.AddRange(items)
        Else
            Dim listIndex As Integer
            Dim inEnum As IEnumerator(Of T)
            Dim item As T
            BeginUpdate()
            listIndex = index
            Try
                inEnum = items.GetEnumerator()

                Do While inEnum.MoveNext()
                    item = inEnum.Current
                    ' Items that fail the filter are held back, as Add does.
                    If KeepFiltered AndAlso IsItemFiltered(item) Then
                        If _ModifyRequiresFiltering = 0 Then _FilteredItems.Add(item)
                        Continue Do
                    End If
                    If listIndex <= _List.Count Then
                        If _IsSorted AndAlso _KeepSorted Then
                            _IsSorted = (listIndex = Me.GetSortIndex(item))
                        End If

                        _List.Insert(listIndex, item)
                    Else
                        If _IsSorted AndAlso _KeepSorted Then
                            _IsSorted = (Me.Count = Me.GetSortIndex(item))
                        End If

                        Me._List.Add(item)
                    End If
                    WireItem(item)
                    _ChangeOccured = True
                    listIndex += 1
                Loop
            Finally
                If (Not inEnum Is Nothing) Then inEnum.Dispose()
            End Try
            If _KeepSorted Then
                If Not _IsSorted Then
                    ApplySortCore()
                End If
            Else
                _IsSorted = False
            End If

            EndUpdate()
        End If

    End Sub

    Public Sub InsertRange(ByVal index As Integer, ByVal items As System.Collections.IEnumerable) Implements IBindingList(Of T).InsertRange
        If _List Is Nothing Then Return

        If _KeepSorted Then
            Me.AddRange(items)
        Else
            Dim listIndex As Integer
            Dim inEnum As IEnumerator
            Dim itemObj As Object

            BeginUpdate()
            listIndex = index
            Try
                inEnum = items.GetEnumerator()

                Do While inEnum.MoveNext()
                    itemObj = inEnum.Current
                    ' Items of another type are skipped.
                    If TypeOf itemObj Is T Then
                        ' Items that fail the filter are held back, as Add does.
                        If KeepFiltered AndAlso IsItemFiltered(CType(itemObj, T)) Then
                            If _ModifyRequiresFiltering = 0 Then _FilteredItems.Add(CType(itemObj, T))
                            Continue Do
                        End If
                        If listIndex <= _List.Count Then
                            If _IsSorted AndAlso _KeepSorted Then
                                _IsSorted = (listIndex = Me.GetSortIndex(CType(itemObj, T)))
                            End If
                            Me._List.Insert(listIndex, CType(itemObj, T))
                        Else
                            If _IsSorted AndAlso _KeepSorted Then
                                _IsSorted = (Me.Count = Me.GetSortIndex(CType(itemObj, T)))
                            End If
                            Me._List.Add(CType(itemObj, T))
                        End If
                        WireItem(CType(itemObj, T))
                        _ChangeOccured = True
                        listIndex += 1
                    End If
                Loop
            Finally
                If (TypeOf inEnum Is IDisposable) Then _
                    CType(inEnum, IDisposable).Dispose()
            End Try
            If _KeepSorted Then
                If Not _IsSorted Then
                    ApplySortCore()
                End If
            Else
                _IsSorted = False
            End If
            EndUpdate()
        End If

    End Sub


    ''' <summary>
    ''' Appends without sorting, notifications or an update bracket. Items rejected by the filter
    ''' are discarded rather than kept in FilteredItems. Any open pending new row is discarded first
    ''' while list notifications are on.
    ''' </summary>
    Friend Function AddSorted(ByVal items As System.Collections.Generic.IEnumerable(Of T)) As Boolean
        If Not AllowAdd OrElse _List Is Nothing Then Return False

        If _RaiseListChangedNotifications Then CancelNew()

        For Each item As T In items

            If Not KeepFiltered OrElse Not IsItemFiltered(item) Then
                _List.Add(item)
                WireItem(item)
                _ChangeOccured = True
            End If
        Next
        Return True
    End Function

    ''' <summary> Adds the elements of the specified collection to the end of the SortingList(Of T). </summary>
    ''' <param name="items">The collection whose elements should be added to the end of the SortingList(Of T). For Example System.Collections.Generic.IEnumerable(Of T).</param>
    ''' <remarks>Should be implemented as an O(n + m) operation rather than O(n * m)</remarks>
    Public Sub AddRange(ByVal items As System.Collections.Generic.IEnumerable(Of T)) Implements IBindingList(Of T).AddRange
        ' if the future item collection actually has data
        Dim hasItems As Boolean
        ' The source is enumerated twice, once to test for emptiness and once to add, so it must
        ' yield the same items on the second pass. An empty source raises no notifications.
        Using firstEnum As IEnumerator(Of T) = items.GetEnumerator
            hasItems = firstEnum.MoveNext
        End Using

        If hasItems Then
            BeginUpdate()

            ' begin manipulating through it
            Using inEnum As IEnumerator(Of T) = items.GetEnumerator
                Dim listIndex As Integer
                Dim item As T
                ' While the list is sorted, each item is placed by binary search, which keeps the
                ' order without a full sort. Otherwise items are appended and one sort runs at the
                ' end.
                Do While inEnum.MoveNext

                    ' so this part is a little confusing 
                    item = inEnum.Current
                    ' Items that fail the filter are held back, as Add does.
                    If KeepFiltered AndAlso IsItemFiltered(item) Then
                        If _ModifyRequiresFiltering = 0 Then _FilteredItems.Add(item)
                        Continue Do
                    End If
                    ' if we're sorted
                    If _IsSorted AndAlso _KeepSorted Then
                        ' find where our next working item should be inserted
                        ' in order to complete the magic trick 
                        listIndex = Me.GetSortIndex(item)

                        ' if the index is a valid index, insert
                        ' otherwise...we shouldn't be getting bad
                        ' indices... but for safety, we'll 
                        ' just add and guess that add will do
                        ' the right thing 
                        If listIndex <> -1 Then
                            _List.Insert(listIndex, item)
                        Else
                            'following mantra, should never happen.
                            _List.Add(item)
                            _IsSorted = False
                        End If
                        ' if we're not sorted, just add.  this should
                        '  probably force an unsorted check, but for now 
                        '  it's costly and it seems unlikely that the entire 
                        '  list wouldn't longer be sorted, so there.
                    Else
                        _List.Add(item)
                        _IsSorted = False
                    End If

                    WireItem(item)
                    _ChangeOccured = True
                Loop

            End Using


            If _KeepSorted Then
                If Not _IsSorted Then
                    ApplySortCore()
                End If
            Else
                _IsSorted = False
            End If
            EndUpdate()
        End If
    End Sub


    Public Sub AddRange(ByVal items As System.Collections.IEnumerable) Implements IBindingList(Of T).AddRange
        Dim hasItems As Boolean
        Using disposableEnum As IDisposable = TryCast(items.GetEnumerator(), IDisposable)
            If disposableEnum Is Nothing Then
                hasItems = items.GetEnumerator().MoveNext()
            Else
                hasItems = CType(disposableEnum, IEnumerator).MoveNext()
            End If
        End Using

        If hasItems AndAlso Not _List Is Nothing Then

            BeginUpdate()

            Dim inEnum As IEnumerator = Nothing
            Try
                inEnum = items.GetEnumerator()

                Dim listIndex As Integer
                Dim item As T
                Dim itemObj As Object
                Do While inEnum.MoveNext

                    ' so this part is a little confusing 
                    itemObj = inEnum.Current

                    ' Items of another type throw InvalidCastException here, unlike
                    ' InsertRange(IEnumerable), which skips them.
                    item = CType(itemObj, T)
                    ' Items that fail the filter are held back, as Add does.
                    If KeepFiltered AndAlso IsItemFiltered(item) Then
                        If _ModifyRequiresFiltering = 0 Then _FilteredItems.Add(item)
                        Continue Do
                    End If

                    ' if we're sorted
                    If _IsSorted AndAlso _KeepSorted Then
                        ' find where our next working item should be inserted
                        ' in order to complete the magic trick 
                        listIndex = Me.GetSortIndex(item)

                        ' if the index is a valid index, insert
                        ' otherwise...we shouldn't be getting bad
                        ' indices... but for safety, we'll 
                        ' just add and guess that add will do
                        ' the right thing 
                        If listIndex <> -1 Then
                            _List.Insert(listIndex, item)
                        Else
                            'following mantra, should never happen.
                            _List.Add(item)
                            _IsSorted = False
                        End If
                        ' if we're not sorted, just add.  this should
                        '  probably force an unsorted check, but for now 
                        '  it's costly and it seems unlikely that the entire 
                        '  list wouldn't longer be sorted, so there.
                    Else
                        _List.Add(item)
                        _IsSorted = False
                    End If

                    WireItem(item)
                    _ChangeOccured = True
                Loop
            Finally
                If TypeOf inEnum Is IDisposable Then CType(inEnum, IDisposable).Dispose()
            End Try

            If _KeepSorted Then
                ' This overload always re-sorts at the end under KeepSorted, even when every item
                ' was binary-inserted.
                ApplySortCore()
            End If
            EndUpdate()
        End If
    End Sub

    ''' <summary> Removes the first occurrence of each item in the specified collection from the SortingList(Of T). </summary>
    ''' <param name="items">The items to remove from the SortingList(Of T).</param>
    ''' <remarks>Should be implemented as an O(n + m) operation rather than O(n * m)</remarks>
    Public Sub RemoveRange(ByVal items As System.Collections.Generic.IEnumerable(Of T)) Implements IBindingList(Of T).RemoveRange
        ' The removals run inside one update, so a single Reset is raised at the end if any of
        ' them changed the list.
        BeginUpdate()
        Using inEnum As IEnumerator(Of T) = items.GetEnumerator
            Dim item As T
            Do While inEnum.MoveNext
                item = inEnum.Current

                Remove(item)
            Loop

        End Using

        EndUpdate()
    End Sub

    Public Sub RemoveRange(ByVal items As System.Collections.IEnumerable) Implements IBindingList(Of T).RemoveRange

        BeginUpdate()

        Dim inEnum As IEnumerator = Nothing
        Try
            inEnum = items.GetEnumerator()

            Dim itemObj As Object
            Do While inEnum.MoveNext
                itemObj = inEnum.Current

                ' Items of another type are skipped.
                If TypeOf itemObj Is T Then _
                    Remove(CType(itemObj, T))
            Loop
        Finally
            If TypeOf inEnum Is IDisposable Then CType(inEnum, IDisposable).Dispose()
        End Try

        EndUpdate()
    End Sub

#End Region

#End Region

#End Region

#Region " Indexed Property Support  "


    Public Sub AddIndex(ByVal [property] As PropertyDescriptor) Implements System.ComponentModel.IBindingList.AddIndex
        ' Do nothing; everything is indexed.
    End Sub

    Public Sub RemoveIndex(ByVal [property] As PropertyDescriptor) Implements System.ComponentModel.IBindingList.RemoveIndex
        ' Do nothing; everything is indexed.
    End Sub


#End Region

#Region " Bulk Modification Support "

    ''' <summary> Begins an Update Transaction </summary>
    Public Sub BeginUpdate() Implements ISortingList.BeginUpdate
        ' BeforeListChanged is raised before the depth counter goes up, because
        ' OnBeforeListChanged stays silent while the counter is above zero. Only the outermost
        ' BeginUpdate therefore announces the Reset; nested calls just add depth.
        Me.OnBeforeListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1))

        ' Only the outermost BeginUpdate clears the change flag, so a change made before a nested
        ' update still gives the closing Reset.
        If Threading.Interlocked.Increment(_RaiseEvents) = 1 Then Me._ChangeOccured = False


    End Sub

    ''' <summary>Completes an Update Transaction</summary>
    Public Sub EndUpdate() Implements ISortingList.EndUpdate
        ' Only the call that brings the depth back to zero finishes the update. Item edits seen
        ' while the depth was above zero are settled by one full sort here, whether or not
        ' KeepSorted is set, because their positions were not tracked during the update.
        If Threading.Interlocked.Decrement(_RaiseEvents) = 0 Then
            If _PropertyChangedWhileUpdating Then
                ApplySortCore()
                Me._ChangeOccured = True
                _PropertyChangedWhileUpdating = False
            End If

            ' A single Reset stands in for all the per-item notifications that were suppressed
            ' during the update.
            If Me._ChangeOccured Then OnListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1))

        End If
    End Sub

    Public Function BeginUpdatingItems() As System.IDisposable Implements ISortingList.BeginUpdatingItems
        Return New BeginUpdating(Me)
    End Function

#End Region

#Region " Disposal Pattern "

#Region " WireItems and UnWireItems "

    Protected Overridable Sub WireItem(ByVal item As T)
        ' Does nothing until WireItems has run, and does nothing for Nothing items.
        If Not _IsWired OrElse IsNothing(item) Then Exit Sub
        ' PropertyChanging is only hooked when T also implements INotifyPropertyChanged. A T that
        ' implements only INotifyPropertyChanging is never wired.
        If _SupportsPropertyChanged Then
            If _SupportsPropertyChanging Then AddHandler CType(item, INotifyPropertyChanging).PropertyChanging, _PropertyChangingEventHandler
            AddHandler CType(item, INotifyPropertyChanged).PropertyChanged, _PropertyChangedEventHandler
        End If
    End Sub

    Protected Overridable Sub UnWireItem(ByVal item As T)
        If Not _IsWired OrElse IsNothing(item) Then Exit Sub
        If _SupportsPropertyChanged Then
            If _SupportsPropertyChanging Then RemoveHandler CType(item, INotifyPropertyChanging).PropertyChanging, _PropertyChangingEventHandler
            RemoveHandler CType(item, INotifyPropertyChanged).PropertyChanged, _PropertyChangedEventHandler
        End If
    End Sub

    Protected Overridable Sub WireItems()
        If Not _IsWired Then
            If _SupportsPropertyChanged Then
                If _PropertyChangedEventHandler Is Nothing Then
                    ' The delegates are created once and reused, so RemoveHandler receives the
                    ' same instances that AddHandler did and can detach them.
                    _PropertyChangedEventHandler = New System.ComponentModel.PropertyChangedEventHandler(AddressOf OnItemChanged)
                    If _SupportsPropertyChanging Then
                        If _PropertyChangingEventHandler Is Nothing Then
                            _PropertyChangingEventHandler = New System.ComponentModel.PropertyChangingEventHandler(AddressOf OnItemChanging)
                        End If
                    End If
                End If
            End If

            If _SupportsPropertyChanged AndAlso Not _List Is Nothing Then
                For Each item As T In _List
                    If item Is Nothing Then Continue For
                    If _SupportsPropertyChanging Then AddHandler CType(item, INotifyPropertyChanging).PropertyChanging, _PropertyChangingEventHandler
                    AddHandler CType(item, INotifyPropertyChanged).PropertyChanged, _PropertyChangedEventHandler
                Next
            End If

            ' This is set even when T raises no property events, and RaisesItemChangedEvents
            ' reports it.
            _IsWired = True
        End If
    End Sub

    Protected Overridable Sub UnWireItems()
        If Not _IsWired Then Exit Sub
        If _SupportsPropertyChanged Then
            If Not _List Is Nothing Then
                For Each item As T In _List
                    If item Is Nothing Then Continue For
                    If _SupportsPropertyChanging Then RemoveHandler CType(item, INotifyPropertyChanging).PropertyChanging, _PropertyChangingEventHandler
                    RemoveHandler CType(item, INotifyPropertyChanged).PropertyChanged, _PropertyChangedEventHandler
                Next
            End If
        End If

        _IsWired = False
    End Sub

#End Region

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not _Disposed Then
            ' Unwiring first detaches the items' handlers so they no longer call into this list.
            ' After disposal, most members find _List is Nothing and return -1, False, 0 or
            ' Nothing.
            UnWireItems()
        End If
        _List = Nothing
        _FilteredItems = Nothing
        _Disposed = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    Public Sub Reset() Implements ISortingList.Reset
        ' Raises the Reset pair without changing anything, so bound views re-read the list. Both
        ' are silent during an update.
        Me.OnBeforeListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1))
        Me.OnListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1))
    End Sub

#Region " Sort Methods and Properties "

    ''' <summary>Returns the state of the Sort Mechanism.  If the list has been sorted since this property was last set to false, or since the construction of the list, it returns true, otherwise, it returns false.</summary>
    ''' <value>False if this list is out of sort order as the result of moving an item in the list, or by adding an item which had to be added out of sort order. </value>
    Public ReadOnly Property IsSorted() As Boolean Implements IBindingList.IsSorted, IPartialBindingList.IsSorted
        Get
            Return _IsSorted
        End Get
    End Property

    Public ReadOnly Property CouldBeFiltered() As Boolean
        Get
            Return _CouldBeSorted
        End Get
    End Property
    Public ReadOnly Property SupportsSorting() As Boolean Implements IBindingList.SupportsSorting, IPartialBindingList.SupportsSorting
        Get
            Return True
        End Get
    End Property

    Private ReadOnly Property SupportsAdvancedSorting() As Boolean Implements IBindingListView.SupportsAdvancedSorting, IPartialBindingListView.SupportsAdvancedSorting
        Get
            Return True
        End Get
    End Property


    Public ReadOnly Property SortDirection() As ListSortDirection Implements IBindingList.SortDirection, IPartialBindingList.SortDirection
        Get
            ' Only the first explicit level is reported, and master levels never appear here.
            If SortDescriptions IsNot Nothing AndAlso SortDescriptions.Count > 0 Then
                Return SortDescriptions(0).SortDirection
            Else
                ' default to ascending
                Return ListSortDirection.Ascending
            End If
        End Get
    End Property
    Public ReadOnly Property SortProperty() As PropertyDescriptor Implements IBindingList.SortProperty, IPartialBindingList.SortProperty
        Get
            If SortDescriptions IsNot Nothing AndAlso SortDescriptions.Count > 0 Then
                Return SortDescriptions(0).PropertyDescriptor
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property SortDescriptions() As ListSortDescriptionCollection Implements IBindingListView.SortDescriptions, IPartialBindingListView.SortDescriptions
        Get
            Return _SortDescriptions
        End Get
    End Property
    Protected Function CheckSorted() As Boolean
        If Not IsSorted AndAlso Not _List Is Nothing Then
            For i As Integer = 0 To _List.Count - 2
                If Compare(_List(i), _List(i + 1)) > 0 Then Return False
            Next
        End If

        Return True
    End Function

    Protected Function GetSortIndex(ByVal item As T) As Integer
        If (_List Is Nothing) Then Return -1

        Dim foundIndex As Integer

        If _KeepSorted Then
            ' if we care about sort order, find the item's index
            foundIndex = _List.BinarySearch(item, Me)
            If foundIndex < 0 Then
                ' find is bitwise inversed nearest-index match
                foundIndex = 0 - foundIndex - 1
            End If
        Else
            ' since we don't care about sort order, find an index 
            '  based on how many other items precede it

            foundIndex = 0
            ' Without KeepSorted the list may be in any order, so every item is compared. The
            ' index is the number of items for which Compare(item, x) returns exactly 1, at a cost
            ' of one comparison per stored item.
            For i As Integer = 0 To _List.Count - 1
                If Compare(item, _List(i)) = 1 Then foundIndex += 1
            Next
        End If

        Return foundIndex

    End Function
    Protected Function ItemAtSortIndex(ByVal item As T) As Boolean
        Dim foundIndex As Integer = GetSortIndex(item)

        Return ((0 <= foundIndex) AndAlso (_List IsNot Nothing) AndAlso (foundIndex < _List.Count) AndAlso (Object.Equals(_List.Item(foundIndex), item)))
    End Function

    Public Sub ApplySort() Implements ISortingList(Of T).ApplySort
        ' Skips the sort while IsSorted is True.
        If Not _IsSorted Then
            BeginUpdate()
            ApplySortCore()
            EndUpdate()
        End If
    End Sub

    Public Sub ApplySort(ByVal [property] As PropertyDescriptor, ByVal direction As ListSortDirection) Implements System.ComponentModel.IBindingList.ApplySort, IPartialBindingList.ApplySort
        Dim newSorts(0) As ListSortDescription
        newSorts(0) = New ListSortDescription([property], direction)

        ApplySort(New ListSortDescriptionCollection(newSorts))
    End Sub

    Public Sub ApplySort(ByVal sorts As ListSortDescriptionCollection) Implements IBindingListView.ApplySort, IPartialBindingListView.ApplySort
        _SortDescriptions = sorts

        ' The combined levels are rebuilt before sorting because Compare reads only
        ' _CombinedSortDescriptions, never SortDescriptions.
        _CombinedSortDescriptions = GetUniqueSortDescriptions()

        BeginUpdate()
        ApplySortCore()
        EndUpdate()
    End Sub

    Public Sub UpdateSort()
        ApplySort()
    End Sub

    Public Sub RemoveSort() Implements IBindingList.RemoveSort, IPartialBindingList.RemoveSort
        If SortDescriptions IsNot Nothing Then
            ' Clearing the explicit sort keeps the master levels. With no master levels, Compare
            ' falls back to the items' own IComparable.
            ApplySort(CType(Nothing, ListSortDescriptionCollection))
        Else
            ApplySort()
        End If

    End Sub

    Protected Sub ApplySortCore()
        If _List IsNot Nothing Then
            ' List(Of T).Sort is not a stable sort, so items that compare equal under every sort
            ' level may change places each time the list is sorted.
            _List.Sort(Me)
        End If

        ' Only with KeepSorted does a sort mark the list as sorted; a one-off sort leaves IsSorted
        ' as it was.
        If KeepSorted Then _IsSorted = True

        ' we always want to support moving again
        _ChangeOccured = True
        _CouldBeSorted = True
    End Sub

    Public Function Compare(ByVal LhsItem As T, ByVal RhsItem As T) As Integer Implements IComparer(Of T).Compare
        Dim val As Integer

        ' The same reference, including two Nothing values, counts as equal before any property is
        ' read.
        If Object.ReferenceEquals(LhsItem, RhsItem) Then
            Return 0
        End If

        If Not _CombinedSortDescriptions Is Nothing Then
            If LhsItem Is Nothing OrElse RhsItem Is Nothing Then
                ' if one is null and not the other, then return -1 or 1
                '  depending on which is null.  otherwise, they must both
                '  be null... return 0
                If LhsItem Is Nothing AndAlso Not RhsItem Is Nothing Then
                    Return -1
                ElseIf Not LhsItem Is Nothing AndAlso RhsItem Is Nothing Then
                    Return 1
                Else
                    Return 0
                End If
            End If

            ' Levels are tried in order, and the first level that differs decides. A descending
            ' level negates its result. Example: with Name ascending then Id descending, two rows
            ' both named "A" are ordered by Id, higher first.
            For Each sort As ListSortDescription In _CombinedSortDescriptions
                Dim x As Object = sort.PropertyDescriptor.GetValue(LhsItem)
                Dim y As Object = sort.PropertyDescriptor.GetValue(RhsItem)

                val = 0
                ' A Nothing property value ranks below any value. Because the direction is applied
                ' afterwards, Nothing values come last in a descending level.
                If x Is Nothing OrElse y Is Nothing Then
                    If x Is Nothing AndAlso Not y Is Nothing Then
                        val = -1
                    ElseIf Not x Is Nothing AndAlso y Is Nothing Then
                        val = 1
                    End If
                ElseIf TypeOf x Is IComparable Then
                    ' in this if/else, if a value cannot be acquired
                    '  from the property defined by the current
                    '  sortDescriptor, using the toString from the
                    '  defined PropertyDescriptor will (hopefully) provide
                    '  a default sorting value
                    val = CType(x, IComparable).CompareTo(y)
                ElseIf TypeOf y Is IComparable Then
                    val = -CType(y, IComparable).CompareTo(x)
                Else
                    'not comparable, compare ToString
                    val = String.Compare(x.ToString(), y.ToString())
                End If

                ' if the result is 0, then move to next level 
                '  in combinedSortDescriptions
                If val <> 0 Then
                    If sort.SortDirection = ListSortDirection.Ascending Then
                        Return val
                    Else
                        Return -val
                    End If
                End If
            Next
        End If

        'Can't just compare with "<" or ">"
        If Not Object.Equals(LhsItem, RhsItem) Then

            If TypeOf LhsItem Is IComparable Then
                Return CType(LhsItem, IComparable).CompareTo(RhsItem)
            ElseIf TypeOf RhsItem Is IComparable Then
                Return -CType(RhsItem, IComparable).CompareTo(LhsItem)
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Builds the comparer's level list. Explicit SortDescriptions come first, followed by
    ''' MasterSortDescription entries whose property name is not already used. Each entry is mapped
    ''' through SortRedirectAttribute to the property that is actually compared.
    ''' </summary>
    Private Function GetUniqueSortDescriptions() As ListSortDescriptionCollection
        Dim unique As New List(Of ListSortDescription)
        Dim index As Integer

        SyncLock (UniqueSortSortDescriptions)
            ' The scan runs from the end, where the newest and bubbled-up entries sit, and matches
            ' by reference against both the explicit and the master collections.
            For index = UniqueSortSortDescriptions.Count - 1 To 0 Step -1
                'see if the latest sort description is in the list

                If UniqueSortSortDescriptions(index) Is SortDescriptions AndAlso _
                   UniqueSortMasterSortDescriptions(index) Is Me.MasterSortDescription Then

                    Dim combined As ListSortDescriptionCollection = UniqueSortCombinedDescriptions(index)
                    'we have this descriptor, before we return it, see if 
                    '  it shouldn't be "bubbled up". Since we are already 
                    '  doing a linear search, we might as well bubble it
                    '  up at this point
                    If UniqueSortCombinedDescriptions.Count > 40 AndAlso index < 20 Then
                        'remove descriptor from it's current spot and
                        '  put it on the top of the list
                        UniqueSortSortDescriptions.Add(UniqueSortSortDescriptions(index))
                        ' The entry is added before RemoveAt because index still points at it;
                        ' removing first would shift another entry into that slot.
                        UniqueSortSortDescriptions.RemoveAt(index)

                        UniqueSortMasterSortDescriptions.Add(UniqueSortMasterSortDescriptions(index))
                        UniqueSortMasterSortDescriptions.RemoveAt(index)

                        UniqueSortCombinedDescriptions.Add(UniqueSortCombinedDescriptions(index))
                        UniqueSortCombinedDescriptions.RemoveAt(index)
                    End If

                    Return combined

                End If
            Next index
            ' Once more than 80 combined entries are held, the oldest are dropped so that 70
            ' remain. Example: at 85 entries, the first 15 are removed.
            If UniqueSortCombinedDescriptions.Count > 80 Then
                UniqueSortSortDescriptions.RemoveRange(0, UniqueSortCombinedDescriptions.Count - 70)
                UniqueSortMasterSortDescriptions.RemoveRange(0, UniqueSortCombinedDescriptions.Count - 70)
                UniqueSortCombinedDescriptions.RemoveRange(0, UniqueSortCombinedDescriptions.Count - 70)
            End If
        End SyncLock

        'Since the sort comes in as a collection, and we need
        '  a collection, we will add the sorts one at a time to
        '  the list.  the list allows us add a sort only if it is
        '  unique.  also, we only need to add as many sort properties
        '  as are unique

        'interesting side note, as we iterate through the 
        '  ListSortDescriptions and add each one, it may or may 
        '  not make a difference in the sort order.  if we add
        '  a sort for an "ID" property, then any fields added 
        '  after that are irrelevant (in terms of sorting) and 
        '  the sort will work regardless of their existance

        'since ListSortDescription is public, its values can be
        '  modified after the assignment to a sort argument.
        '  thus, a sort could easily be modified to reverse the 
        '  sort of a contained field.  so, it is possible for the 
        '  list to become "de-synched" when the sort is changed
        '  without reassignment.  so, when we copy the sort description
        '  we want to write members on a new object

        'Convert Sorts to a CombinedSort
        If SortDescriptions IsNot Nothing Then
            For Each sort As ListSortDescription In SortDescriptions
                If sort.PropertyDescriptor IsNot Nothing Then

                    Dim propName As String = SortRedirectAttribute.GetSortRedirect(GetType(T), sort.PropertyDescriptor.Name)
                    If propName Is Nothing Then propName = sort.PropertyDescriptor.Name
                    ' The redirect target, or the original name, must name a property of T. The
                    ' descriptor is looked up on T by name, so a descriptor taken from another
                    ' type works when the names match.
                    unique.Add(New ListSortDescription(TypeDescriptor.GetProperties(GetType(T)).Item(propName), sort.SortDirection))
                End If
            Next
        End If
        If _MasterSortDescriptions IsNot Nothing Then

            For Each sort As ListSortDescription In _MasterSortDescriptions
                If sort.PropertyDescriptor IsNot Nothing Then
                    Dim Dupe As Boolean = False
                    For Each altSort As ListSortDescription In unique
                        ' Master levels only add tie-breakers. A property that is already sorted
                        ' explicitly keeps its explicit direction.
                        If altSort.PropertyDescriptor.Name = sort.PropertyDescriptor.Name Then
                            Dupe = True
                            Exit For
                        End If
                    Next altSort
                    If Not Dupe Then
                        Dim propName As String = SortRedirectAttribute.GetSortRedirect(GetType(T), sort.PropertyDescriptor.Name)
                        If propName Is Nothing Then propName = sort.PropertyDescriptor.Name
                        unique.Add(New ListSortDescription(TypeDescriptor.GetProperties(GetType(T)).Item(propName), sort.SortDirection))
                    End If

                End If
            Next
        End If

        'Cast the list back to a collection and execute the sort
        If unique.Count > 0 Then
            Dim sorts(unique.Count - 1) As ListSortDescription
            Dim i As Integer
            For i = 0 To unique.Count - 1
                sorts(i) = unique.Item(i)
            Next
            Dim combined As New ListSortDescriptionCollection(sorts)
            SyncLock (UniqueSortSortDescriptions)
                UniqueSortSortDescriptions.Add(SortDescriptions)
                UniqueSortMasterSortDescriptions.Add(MasterSortDescription)
                UniqueSortCombinedDescriptions.Add(combined)
            End SyncLock
            Return combined
        Else
            Dim combined As New ListSortDescriptionCollection()
            SyncLock (UniqueSortSortDescriptions)
                UniqueSortSortDescriptions.Add(SortDescriptions)
                UniqueSortMasterSortDescriptions.Add(MasterSortDescription)
                UniqueSortCombinedDescriptions.Add(combined)
            End SyncLock
            Return combined
        End If

    End Function

#End Region

#Region " Filter Methods and Properties "

    Public ReadOnly Property IsFiltered() As Boolean Implements ISortingList.IsFiltered
        Get
            Return _IsFiltered
        End Get
    End Property

    ''' <summary> Property providing a caching patterning
    '''           when BindingSource is accessing 
    '''           FilteredItems frequently.  </summary>
    ''' <value>Boolean</value>
    ''' <remarks></remarks>
    Public ReadOnly Property HasFilteredItems() As Boolean Implements ISortingList.HasFilteredItems
        Get
            Return _FilteredItems.Count > 0
        End Get
    End Property

    Public Overridable ReadOnly Property HasFilter() As Boolean Implements ISortingList.HasFilter
        Get
            Return Not (_FilterDefinition Is Nothing AndAlso _FilterPredicate Is Nothing)
        End Get
    End Property


    Public ReadOnly Property FilterCount() As Integer
        Get
            Return _FilteredItems.Count

        End Get
    End Property

    Public ReadOnly Property FilteredItems() As List(Of T)
        Get
            Return _FilteredItems
        End Get
    End Property

    Private Property Filter() As String Implements IBindingListView.Filter, IPartialBindingListView.Filter
        Get
            Return String.Empty
        End Get
        Set(ByVal Value As String)
            ' Filter strings are not parsed. Assigning any string clears both filter forms and
            ' refilters, and reading always gives an empty string.
            RemoveFilter()
        End Set
    End Property

#Region " Type Safe and Non-Implemented Property Members "

    Property FilterPredicate() As Predicate(Of T) Implements ISortingList(Of T).FilterPredicate

        Get
            ' While a definition is set, a predicate in the predicate sense is reported here: True
            ' for an item the definition does not match, as IsItemFiltered has it.
            If _FilterDefinition IsNot Nothing Then
                Dim definition As FilterDefinition(Of T) = _FilterDefinition
                Return Function(item As T) Not definition.Matches(item)
            End If
            Return _FilterPredicate
        End Get

        Set(ByVal Value As Predicate(Of T))
            ' Assigning the current predicate again is ignored. Any other value, including
            ' Nothing, clears the definition and refilters.
            If Not Object.Equals(Value, Me._FilterPredicate) OrElse _FilterDefinition IsNot Nothing Then ApplyFilter(Value)
        End Set


    End Property

    Property FilterDefinition() As FilterDefinition(Of T) Implements ISortingList(Of T).FilterDefinition

        Get
            Return _FilterDefinition
        End Get
        Set(ByVal Value As FilterDefinition(Of T))
            ' Assigning the current definition again is ignored. Any other value clears the
            ' predicate and refilters.
            If Not Object.Equals(Value, Me._FilterDefinition) Then ApplyFilter(Value)

        End Set

    End Property

#End Region

    Public ReadOnly Property SupportsFiltering() As Boolean Implements IBindingListView.SupportsFiltering, IPartialBindingListView.SupportsFiltering
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The two filter forms have opposite senses. With a definition, an item is filtered out when
    ''' the definition does NOT match it; with a predicate, it is filtered out when the predicate
    ''' returns True. With neither set, nothing is filtered.
    ''' </summary>
    Public Function IsItemFiltered(ByVal item As T) As Boolean Implements ISortingList(Of T).IsItemFiltered
        If _FilterDefinition IsNot Nothing Then
            Return Not _FilterDefinition.Matches(item)
        Else
            Return (_FilterPredicate IsNot Nothing AndAlso _FilterPredicate.Invoke(item))
        End If
    End Function

    Public Overloads Sub ApplyFilter()
        BeginUpdate()
        ApplyFilterCore()
        EndUpdate()
    End Sub

    ''' <summary> Applies a filter to the list using a predicate. </summary>
    ''' <param name="filter"></param>
    ''' <remarks></remarks>
    Public Overloads Sub ApplyFilter(ByVal filter As Predicate(Of T))
        _FilterDefinition = Nothing
        _FilterPredicate = filter
        ApplyFilter()
    End Sub
    Public Overloads Sub ApplyFilter(ByVal filter As FilterDefinition(Of T))
        _FilterDefinition = filter
        _FilterPredicate = Nothing
        ApplyFilter()
    End Sub

    ''' <summary>
    ''' Filtering runs in two passes. First, stored items that fail the filter move into a fresh
    ''' FilteredItems. Then every previously filtered item is rechecked, and those that now pass go
    ''' back through InsertInternal, so they land at their sort position under KeepSorted. Removals
    ''' go through RemoveAtInternal and raise notifications unless an update is open, which is why
    ''' ApplyFilter wraps this call in one.
    ''' </summary>
    Protected Sub ApplyFilterCore()
        If _List Is Nothing Then Exit Sub

        Dim index As Integer
        Dim filteredCount As Integer
        Dim oldFilteredItems As List(Of T)
        Dim newFilteredItems As List(Of T)

        ' keep a reference to the old list
        oldFilteredItems = _FilteredItems
        ' create a new list that items will be collected in
        _FilteredItems = New List(Of T)
        index = 0
        filteredCount = 0
        ' keep a temporary reference to the _filteredItems
        '  so that aftewrards, code can loop through them
        '  and do additional things if necessary
        newFilteredItems = New List(Of T)

        ' do the filtering on the active list for items that don't match
        '  the filter, remove them and add them to _filteredItems
        While index < _List.Count
            If Me.IsItemFiltered(_List(index)) Then
                _FilteredItems.Add(_List(index))
                Me.RemoveAtInternal(index)
            Else
                ' The index only advances when nothing was removed, because after a removal the
                ' next item has shifted into the current slot.
                index += 1
            End If

            filteredCount += 1
        End While

        filteredCount = _List.Count

        ' manifest an enumerator for...reason
        '  perhaps to enforce a fixed wait state required at some point
        '  perhaps to validate each move
        Using e As IEnumerator(Of T) = oldFilteredItems.GetEnumerator
            Dim item As T

            While e.MoveNext
                item = e.Current
                If Me.IsItemFiltered(item) Then
                    _FilteredItems.Add(item)
                Else
                    ' Returned through InsertInternal, so AllowAdd, which limits the callers only,
                    ' does not drop it.
                    InsertInternal(_List.Count, item)
                End If
                filteredCount += 1
            End While
        End Using

        ' IsFiltered becomes True even when no filter is set; it records that filtering has run.
        _IsFiltered = True

    End Sub

    Public Sub RemoveFilter() Implements System.ComponentModel.IBindingListView.RemoveFilter, IPartialBindingListView.RemoveFilter
        _FilterDefinition = Nothing
        _FilterPredicate = Nothing
        ' Refiltering with no filter returns every filtered item to the list.
        ApplyFilter()
    End Sub
#End Region

#Region " Search Methods "

    Public ReadOnly Property SupportsSearching() As Boolean Implements IBindingList.SupportsSearching, IPartialBindingList.SupportsSearching
        Get
            Return True
        End Get
    End Property

    Public Function Find(ByVal [property] As PropertyDescriptor, ByVal key As Object) As Integer Implements IBindingList.Find, IPartialBindingList.Find
        If _List Is Nothing Then Return -1
        For i As Integer = 0 To _List.Count - 1

            ' The property is looked up on T by name, so a descriptor from another type works when
            ' a property of that name exists. The key is compared with Object.Equals, so boxed
            ' values of different numeric types do not match. The pending row is not searched.
            If Object.Equals(key, TypeDescriptor.GetProperties(GetType(T)).Item([property].Name).GetValue(Me(i))) Then
                Return i
            End If
        Next

        Return -1

    End Function

#End Region

#Region " Objects Collection Accessors "

    Public ReadOnly Property RaisesItemChangedEvents() As Boolean Implements System.ComponentModel.IRaiseItemChangedEvents.RaisesItemChangedEvents
        Get
            Return _IsWired
        End Get
    End Property

    ''' <summary>Returns the total number of elements within the list, including the "new line" element.</summary>
    Public Overloads ReadOnly Property Count() As Integer Implements System.Collections.Generic.ICollection(Of T).Count, IList.Count
        Get
            If _List Is Nothing Then Return 0
            ' Count includes the pending new row so bound controls can show it as the last row.
            ' The enumerator, CopyTo and Find cover only the stored items.
            If AllowNew AndAlso NewLineAvailable Then
                Return _List.Count + 1
            Else
                Return _List.Count
            End If
        End Get
    End Property

    Private ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.Generic.ICollection(Of T).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Nothing
        End Get
    End Property
    Private ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property IListIsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
        Get
            Return IsReadOnly
        End Get
    End Property

    Private Property IListItem(ByVal index As Integer) As Object Implements System.Collections.IList.Item
        Get
            Return Me(index)
        End Get
        Set(ByVal value As Object)
            Me(index) = CType(value, T)
        End Set
    End Property

    Public Sub CopyTo(ByVal array() As T, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of T).CopyTo
        If _List Is Nothing Then Exit Sub
        _List.CopyTo(array, arrayIndex)
    End Sub

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
        Return (New SortingListEnumerator(Me))
    End Function

    Private Function IEnumerableGetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return (New SortingListEnumerator(Me))
    End Function


    Private Sub ICollectionCopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        If _List Is Nothing Then Exit Sub
        ' Throws InvalidCastException unless array is a T() array.
        _List.CopyTo(CType(array, T()), index)
    End Sub
#End Region

#Region " NewLine "

    Public Property AllowNew() As Boolean Implements IBindingList.AllowNew, ISortingList(Of T).AllowNew
        Get
            Return _AllowNew
        End Get
        Set(ByVal Value As Boolean)
            If _AllowNew <> Value Then

                _AllowNew = Value
                If _NewLineItem IsNot Nothing Then
                    Dim temp As T = _NewLineItem
                    _NewLineItem = Nothing

                    NewLineItem = temp
                End If
            End If
        End Set
    End Property

    Private ReadOnly Property AllowNewLine() As Boolean Implements IPartialBindingList.AllowNew

        Get
            Return AllowNew
        End Get

    End Property

    Private _NewLineItem As T
    Public ReadOnly Property NewLineAvailable() As Boolean Implements ISortingList.NewLineAvailable
        Get
            Return AllowNew AndAlso _NewLineItem IsNot Nothing
        End Get
    End Property

    Public Property NewLineItem() As T _
       Implements ISortingList(Of T).NewLineItem
        Get
            If Not AllowNew Then Return Nothing
            Return _NewLineItem
        End Get
        Set(ByVal Value As T)
            If Not Object.Equals(Value, _NewLineItem) Then

                ' Events fire only when an existing, visible pending row is cleared: ItemDeleted
                ' at index Count, the slot the row occupied. Setting a new pending item raises
                ' nothing.
                Dim fireEvents As Boolean = AllowNew AndAlso Not _NewLineItem Is Nothing

                If fireEvents AndAlso Value Is Nothing AndAlso Not _List Is Nothing Then OnBeforeListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemDeleted, Me._List.Count))

                _NewLineItem = Value

                If fireEvents AndAlso Value Is Nothing AndAlso Not _List Is Nothing Then OnListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemDeleted, Me._List.Count))

            End If
        End Set
    End Property
    Public ReadOnly Property NewLineIndex() As Integer Implements ISortingList(Of T).NewLineIndex
        Get
            ' The pending row's index is always one past the last stored item, for example 5 with
            ' five items. It is -1 when there is no pending row or AllowNew is False.
            If Not NewLineItem Is Nothing AndAlso Not _List Is Nothing Then _
                    Return _List.Count
            Return -1
        End Get
    End Property

    Public Shadows Function AddNew() As T Implements ISortingList(Of T).AddNew
        Return AddNew(Nothing)
    End Function
    Public Overridable Shadows Function AddNew( _
           ByVal Item As T _
    ) As T Implements ISortingList(Of T).AddNew
        Dim e As New AddingNewItemEventArgs(Item)
        OnAddingNew(e)
        ' Without a handler-supplied item, a throwaway BindingList(Of T) creates one, which needs
        ' T to have a public parameterless constructor. The item is held only as the pending row
        ' and is not stored until EndNew.
        If e.NewItem Is Nothing Then
            Dim factory As New BindingList(Of T)
            e.NewItem = factory.AddNew
        End If

        ' An existing pending row is replaced without any notification.
        _NewLineItem = e.NewItem
        ' EndNew invokes this predicate when a handler supplied NewItemValidMethod; without one
        ' the row is committed.
        _NewLineValid = e.NewItemValidMethod

        Return NewLineItem

    End Function

    Private Function AddNewItem() As Object Implements IBindingList.AddNew, IPartialBindingList.AddNew
        Return AddNew()
    End Function

    Protected Overridable Sub OnAddingNew(ByVal e As AddingNewItemEventArgs)
        RaiseEvent AddingNewEvent(Me, e)
    End Sub

    Public Sub CancelNew(ByVal itemIndex As Integer) Implements System.ComponentModel.ICancelAddNew.CancelNew
        ' Only the pending row's index cancels; any other index is ignored.
        If itemIndex = NewLineIndex Then CancelNew()
    End Sub
    Public Sub CancelNew() Implements ISortingList(Of T).CancelNew
        If NewLineAvailable Then
            'only need to notify that the item was removed from the 
            '  collection as we already told everyone that the value 
            '  at indexNewLine changed when we set the value of _newLineItem
            OnBeforeListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1))
            Try
                ' List notifications are silenced so the NewLineItem setter's ItemDeleted is
                ' folded into the surrounding Reset pair.
                Me._RaiseListChangedNotifications = False
                Me.NewLineItem = Nothing
                Me._NewLineValid = Nothing
                Me._ChangeOccured = True
            Finally
                Me._RaiseListChangedNotifications = True

            End Try
            OnListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1))
        End If
    End Sub


    Public Sub EndNew(ByVal itemIndex As Integer) Implements ISortingList(Of T).EndNew
        If itemIndex = NewLineIndex Then EndNew()
    End Sub

    Public Sub EndNew() Implements ISortingList(Of T).EndNew
        ' A Static local in an instance method is kept per instance in Visual Basic, so this lock
        ' serialises commits on one list only. Two different lists commit independently of each
        ' other.
        Static sync As Object = New Object()
        SyncLock sync
            ' Commits only when adding is allowed and the pending row passes its validity
            ' predicate; otherwise the row stays pending.
            If AllowAdd AndAlso NewLineAvailable AndAlso Not _
                _NewLineItem Is Nothing AndAlso (_NewLineValid Is Nothing OrElse _NewLineValid.Invoke(_NewLineItem)) Then

                Dim eNewItem As CommittingNewEventArgs(Of T) = New CommittingNewEventArgs(Of T)(Me._NewLineItem, False)

                RaiseEvent CommittingNew(Me, eNewItem)
                ' A CommittingNew handler can cancel the commit or substitute the item that gets
                ' stored.
                If Not eNewItem.Cancel AndAlso eNewItem.Item IsNot Nothing Then
                    Dim newItem As T = eNewItem.Item

                    ' CommittingNew examines the object that
                    ' _NewLineItem points to. It wants to commit "some
                    ' version" of the item.  It pulls a fresh version
                    ' from the constructor or cloning method and 
                    ' then fills out the version with the user data.
                    ' This allows some flexibility when dealing with 
                    ' 'fresh' objects
                    If Not ContainsIdentical(newItem) Then
                        OnBeforeListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1))
                        Try
                            Me._RaiseListChangedNotifications = False

                            ' The pending row is cleared first, so Add's CancelNew finds no
                            ' pending row and Count no longer includes it.
                            Me._NewLineItem = Nothing
                            Me._NewLineValid = Nothing
                            ' Add applies the filter and the sort position, so the committed item
                            ' may end up in FilteredItems instead of the visible list.
                            Me.Add(newItem)
                        Finally
                            Me._RaiseListChangedNotifications = True
                        End Try
                        OnListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1))

                        RaiseEvent CommittedNew(Me, newItem)
                    Else
                        ' An identical item is already stored, so the pending row is discarded
                        ' rather than added.
                        OnBeforeListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1))
                        Me._NewLineItem = Nothing
                        Me._NewLineValid = Nothing
                        OnListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1))
                        _ChangeOccured = True

                    End If
                End If
            End If

        End SyncLock
    End Sub

#End Region

#Region " ChangeNotification "

    ''' <summary>
    ''' Outside an update, BeforeListChanged carries the index and the changed property's
    ''' descriptor. Inside an update, only the flag is set, which makes the outermost EndUpdate
    ''' re-sort and raise a Reset.
    ''' </summary>
    Protected Sub OnItemChanging(ByVal sender As Object, _
                                     ByVal e As System.ComponentModel.PropertyChangingEventArgs)

        ' If it is during a transaction, just flag that the list has changed, or will need to 
        '  (depending what the changing item does).
        If Me._RaiseEvents = 0 Then
            If TypeOf sender Is T Then
                Dim item As T = CType(sender, T)
                Dim index = IndexOf(item)


                If index <> -1 Then
                    Dim descriptor As PropertyDescriptor

                    If String.IsNullOrEmpty(e.PropertyName) Then
                        descriptor = Nothing
                    Else
                        ' Item returns Nothing for a name that is not a property of T.
                        descriptor = TypeDescriptor.GetProperties(GetType(T)).Item(e.PropertyName)
                    End If

                    OnBeforeListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemChanged, index, descriptor))
                End If
            End If
        Else
            _PropertyChangedWhileUpdating = True
        End If
    End Sub

    ''' <summary>
    ''' While an update is open this handler does nothing, and OnItemChanging records such edits
    ''' instead. Outside an update, with KeepFiltered or KeepSorted the item is refiltered or
    ''' repositioned first. If that moved or removed it, the ItemChanged notification is skipped and
    ''' the flag is set, so the next outermost EndUpdate re-sorts and raises a Reset.
    ''' </summary>
    Protected Sub OnItemChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim fireReset As Boolean = False
        Dim index As Integer = -1

        ' if not in transaction all regularly wired events are notifiable
        If Me._RaiseEvents = 0 Then
            ' if we're either dynamic or sorted, the list is constantly
            '  ordered...likewise filtered (maybe in reverse order if
            '  only sorted)
            If Me.KeepFiltered OrElse Me.KeepSorted Then
                ' try to cast the object from the event to T
                If TypeOf sender Is T Then
                    Dim item As T = CType(sender, T)
                    ' check to see if the item is or is not 
                    '  filtered and attempt to act on the item
                    index = IndexOf(item)

                    If index <> -1 Then
                        fireReset = UpdateItem(index)
                    End If
                End If
            End If

            ' if a different event had reset it...no need to 
            '  fire the entire list has changed events...so just
            '  assume that if a change occured it's not necassary to
            '  re-indicate a reset
            If Not fireReset AndAlso TypeOf sender Is T Then
                Dim descriptor As PropertyDescriptor
                Dim item As T = CType(sender, T)
                If Not Me.KeepFiltered AndAlso Not Me.KeepSorted Then
                    ' When neither keep flag is set, the index was not looked up above, so it is
                    ' found here.
                    index = Me.IndexOf(item)
                End If
                If index <> -1 Then


                    ' Create a new property descriptor to feed OnListChanged
                    ' the updated item's index.  Account for when
                    ' event.PropertyName is null, and/or doesn't index
                    ' a real property.
                    If String.IsNullOrEmpty(e.PropertyName) Then
                        descriptor = Nothing
                    Else
                        descriptor = TypeDescriptor.GetProperties(GetType(T)).Item(e.PropertyName)
                    End If

                    OnListChanged(Me, New ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemChanged, index, descriptor))
                End If
            Else
                ' if the list had changed OR had been updated, indicate that 
                ' in case the transaction is committed, but a change has occured,
                ' such that a reset can be fired
                ' if there was a change or an update, then there is a transaction 
                ' to commit and so the current state of the transaction is dirty
                _PropertyChangedWhileUpdating = True
            End If
        End If
    End Sub

#End Region

#Region " RaiseEvents "

    Protected Sub OnBeforeListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        ' Suppressed while list notifications are off or an update is open.
        If _RaiseListChangedNotifications AndAlso Me._RaiseEvents = 0 Then _
            RaiseEvent BeforeListChanged(Me, e)
    End Sub

    Protected Sub OnListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)

        If _RaiseListChangedNotifications AndAlso Me._RaiseEvents = 0 Then
            ' The interface-only AfterListChanged fires before the public ListChanged, so
            ' IListChangedEvents listeners see each change first.
            RaiseEvent AfterListChanged(Me, e)
            RaiseEvent ListChanged(Me, e)
        End If
    End Sub

#End Region


    'ListChanged and BeforeListChanged need to be public when declared with a type parameter for their argument
    Public Event ListChanged(ByVal Sender As Object, ByVal e As ListChangedEventArgs) Implements IBindingList.ListChanged
    Public Event BeforeListChanged(ByVal Sender As Object, ByVal e As ListChangedEventArgs) Implements IAdvancedListChangedEvents.BeforeListChanged
    Private Event AfterListChanged(ByVal Sender As Object, ByVal e As ListChangedEventArgs) Implements IListChangedEvents.ListChanged

    ''' <summary>
    ''' A handler that sets Handled supplies Position through the ByRef argument and replaces the
    ''' built-in scan.
    ''' </summary>
    Public Event HandleIndexOfIdentical(ByRef Position As Integer, ByVal Item As T, ByVal e As System.ComponentModel.HandledEventArgs) Implements ISortingList(Of T).HandleIndexOfIdentical
    Public Event HandleGetIdentical(ByRef SearchItem As T, ByVal Item As T, ByVal e As System.ComponentModel.HandledEventArgs) Implements ISortingList(Of T).HandleGetIdentical


    Public Event HandleGetIdenticals(ByRef SearchItem As System.Collections.Generic.IList(Of T), ByVal Item As T, ByVal e As System.ComponentModel.HandledEventArgs) Implements ISortingList(Of T).HandleGetIdenticals

    Private Event AddingNewEvent(ByVal sender As Object, ByVal e As AddingNewItemEventArgs) Implements ISortingList(Of T).AddingNew
    Public Event CommittingNew(ByVal sender As Object, ByVal e As CommittingNewEventArgs(Of T)) Implements ISortingList(Of T).CommittingNew
    Public Event CommittedNew(ByVal sender As Object, ByVal item As T) Implements ISortingList(Of T).CommittedNew

#Region " Typed Events and Classes "

    Public Class AddingNewItemEventArgs
        Inherits EventArgs
        Public Sub New()

        End Sub

        Public Sub New(ByVal __item As T)
            NewItem = __item
        End Sub

        Public Sub New(ByVal __item As T, ByVal __newItemValidMethod As Predicate(Of T))
            NewItem = __item
            NewItemValidMethod = __newItemValidMethod
        End Sub

        Public NewItem As T
        Public NewItemValidMethod As Predicate(Of T)
    End Class

#End Region

#Region " SortingListEnumerator "

    ''' <summary>Encapsulates our Enumerator for a SortingList</summary>
    Private Class SortingListEnumerator
        Implements IEnumerator(Of T)

#Region " Declarations "

        Private _List As SortingList(Of T)
        ''' <summary>
        ''' -1 places the enumerator before the first item, as IEnumerator requires.
        ''' </summary>
        Private _Index As Integer = -1
        Private _IsDisposed As Boolean = False

#End Region

        Public Sub New(ByVal __list As SortingList(Of T))
            _List = __list
        End Sub

#Region " Properties "

        ''' <summary>Maintains a reference to the current item the Enumerator is pointing to</summary>
        Public ReadOnly Property Current() As T Implements System.Collections.Generic.IEnumerator(Of T).Current
            Get
                ' Items are read live through the list's indexer with no version check. Changing
                ' the list while enumerating shifts what later MoveNext calls return instead of
                ' throwing.
                Return _List(_Index)
            End Get
        End Property
        Private ReadOnly Property IEnumeratorCurrent() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return _List(_Index)
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>Advances the Enumerator to the next index in the list.</summary>
        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            _Index += 1
            If _List.NewLineAvailable Then
                ' Enumeration stops before the pending new row, so For Each yields one item fewer
                ' than Count while a new row is open.
                Return Not ((_Index = _List.NewLineIndex) OrElse (_Index >= _List.Count))
            Else
                Return _Index < _List.Count
            End If

        End Function

        ''' <summary>Resets the Enumerator to its initial state</summary>
        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            _Index = -1
        End Sub

#End Region

#Region " Disposal Pattern "

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not _IsDisposed Then
                If disposing Then
                    ' Release all managed resources
                    _Index = 0
                    ' After disposal _List is Nothing, so Current and MoveNext throw
                    ' NullReferenceException.
                    _List = Nothing
                End If
            End If
            _IsDisposed = True
        End Sub

        ''' <summary>Disposes this instance and releases its resources.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

#End Region

End Class
