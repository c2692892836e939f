' Keeps a bindable view list (the external list) in step with a source list (the internal list),
' copying adds and deletes in each direction through ListChanged and BeforeListChanged handlers.
' Two counters act as guards, so a change copied one way is not echoed back. Two buffering flags
' can switch either direction off; after that, a full synchronization rebuilds one list from the
' other. While the view is being read, writes are not applied but queued in insert and remove
' caches, and OnUnlocked replays them once no reader is left. The read, sort, filter, search and
' new-line members delegate to the external list.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Threading
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Windows

<CLSCompliant(True)> _
Public Class ThreadSafeView(Of T)
  Inherits ThreadSafeViewBase(Of T)


#Region " Public Constructors "

  ''' <summary>
  ''' Create a new collection for data binding
  ''' </summary>
  ''' <param name="__masterSortDescriptions">The complete list of sort descriptions.</param>
  Public Sub New(ByVal __keepSortedAndFiltered As Boolean, _
                 ByVal __masterSortDescriptions As ListSortDescriptionCollection, _
                 Optional ByVal __isThreadSafe As Boolean = False)
    ' Both lists are created here with the same sort descriptions, and buffering starts on. Edits
    ' made through the view therefore stay in it until InternalBufferChanges is set to False,
    ' which pushes them to the internal list.
    MyBase.New(__isThreadSafe)

    _ExternalList = New SortingList(Of T)(__keepSortedAndFiltered, __masterSortDescriptions)
    _InternalList = New SortingList(Of T)(__keepSortedAndFiltered, __masterSortDescriptions)

    _BufferChanges = True
    _IsInternalMadeByMe = True

    ' The internal list's events are hooked last, after both list fields are set, because the
    ' handlers read both lists.
    Me.WireInternalList()
  End Sub

  ''' <summary>
  ''' A view over another view shares that view's lock.
  ''' </summary>
  Private Shared Function GetReadWriteLocker(ByVal __isThreadSafe As Boolean, ByVal __internalList As Object) As ReadWriteLocker
    If TypeOf __internalList Is NonThreadSafeView Then Return DirectCast(__internalList, NonThreadSafeView).Lock
    ' Any other source, including Nothing, gets a fresh ReadWriteLocker with the requested
    ' thread-safety flag.
    Return New ReadWriteLocker(__isThreadSafe)
  End Function

  ''' <summary>
  ''' Create a new collection for data binding
  ''' </summary>
  ''' <param name="__masterSortDescriptions">The complete list of sort descriptions.</param>
  Public Sub New(ByVal __internalItems As IBindingList(Of T), _
             ByVal __masterSortDescriptions As ListSortDescriptionCollection, _
             Optional ByVal __isThreadSafe As Boolean = False)
    ' The lock is chosen first because MyBase.New needs it. Buffering is off here, so view edits
    ' are copied straight to the supplied source.
    MyBase.New(GetReadWriteLocker(__isThreadSafe, __internalItems))

    ' The view is built over the supplied items, while the supplied list itself becomes the
    ' internal list that edits are copied back to.
    _ExternalList = New SortingList(Of T)(__internalItems, __masterSortDescriptions)
    _InternalList = __internalItems

    _BufferChanges = False

    Me.WireInternalList()
  End Sub

  ''' <summary>
  ''' Create a new collection for data binding
  ''' </summary>
  ''' <param name="__masterSortDescriptions">The complete list of sort descriptions.</param>
  Public Sub New(ByVal __internalItems As IBindingList(Of T), _
             ByVal __keepSortedAndFiltered As Boolean, _
             ByVal __masterSortDescriptions As ListSortDescriptionCollection, _
             Optional ByVal __isThreadSafe As Boolean = False)
    ' As in the previous constructor, but with KeepSortedAndFiltered passed on to the external
    ' list.
    MyBase.New(GetReadWriteLocker(__isThreadSafe, __internalItems))

    _ExternalList = New SortingList(Of T)(__internalItems, __keepSortedAndFiltered, __masterSortDescriptions)
    _InternalList = __internalItems

    _BufferChanges = False

    Me.WireInternalList()
  End Sub

  Public Sub New(ByVal __internalItems As IBindingList(Of T), _
           ByVal __keepSortedAndFiltered As Boolean, _
           ByVal __threadSafeLock As ReadWriteLocker, _
           ByVal __isThreadSafe As Boolean)
    ' An explicit lock wins; only when __threadSafeLock is Nothing does the If operator fall back
    ' to GetReadWriteLocker.
    MyBase.New(If(__threadSafeLock, GetReadWriteLocker(__isThreadSafe, __internalItems)))

    _ExternalList = New SortingList(Of T)(__internalItems, __keepSortedAndFiltered, Nothing)
    _InternalList = __internalItems

    _BufferChanges = False

    Me.WireInternalList()
  End Sub

  ''' <summary>
  ''' Create a new collection to use as a base class
  ''' </summary>
  Protected Sub New(ByVal __internalItems As IBindingList(Of T), ByVal __externalItems As ISortingList(Of T), Optional ByVal __isThreadSafe As Boolean = False)
    ' The derived class supplies both lists, so neither is created here or marked as made by this
    ' view.
    MyBase.New(GetReadWriteLocker(__isThreadSafe, __internalItems))

    _ExternalList = __externalItems
    _InternalList = __internalItems

    _BufferChanges = False

    Me.WireInternalList()
  End Sub

  ''' <summary>
  ''' Create a new collection to use as a base class
  ''' </summary>
  ''' <param name="__masterSortDescriptions">The complete list of sort descriptions.</param>
  Protected Sub New(ByVal __masterSortDescriptions As ListSortDescriptionCollection, ByVal __externalItems As ISortingList(Of T), Optional ByVal __isThreadSafe As Boolean = False)
    MyBase.New(__isThreadSafe)

    _ExternalList = __externalItems
    ' The internal list is created fresh and takes its KeepSortedAndFiltered setting from the
    ' supplied view, so both lists start in the same mode.
    _InternalList = New SortingList(Of T)(__externalItems.KeepSortedAndFiltered, __masterSortDescriptions)

    _BufferChanges = False

    Me.WireInternalList()
  End Sub

#End Region

#Region " Private Member Variables "

  ''' <summary>
  ''' WithEvents lets the Handles clauses below bind this view's handlers to the external list's
  ''' events without AddHandler calls.
  ''' </summary>
  Private WithEvents _ExternalList As ISortingList(Of T)
  ''' <summary>
  ''' The source list; its events are hooked by hand in WireInternalList. After construction, only
  ''' the InternalItems setter replaces it.
  ''' </summary>
  Private _InternalList As IBindingList(Of T)
  Private _IsInternalMadeByMe As Boolean
  ''' <summary>
  ''' When True, BeginInternalChange refuses, so changes in the view are not copied to the internal
  ''' list.
  ''' </summary>
  Private _BufferChanges As Boolean
  ''' <summary>
  ''' When True, BeginExternalChange refuses, so changes in the internal list are not copied to the
  ''' view.
  ''' </summary>
  Private _BufferInternalChanges As Boolean
  ''' <summary>
  ''' Records whether WireInternalList attached a BeforeListChanged handler to the internal list.
  ''' </summary>
  Private _SupportsListChangingEvent As Boolean
  ''' <summary>
  ''' Set when a before-delete handler has already mirrored a deletion, so the ItemDeleted that
  ''' follows does not trigger a full resynchronization. Each ListChanged handler clears its flag
  ''' afterwards.
  ''' </summary>
  Private _InternalBeforeDeleteCalled As Boolean
  Private _ExternalBeforeDeleteCalled As Boolean
  ''' <summary>
  ''' Records a Clear made while readers held the view; OnUnlocked applies it before the queued
  ''' removes and inserts.
  ''' </summary>
  Private _ClearedWhileReading As Boolean
  ''' <summary>
  ''' Nesting depths of copies in progress, from the internal list to the view and from the view to
  ''' the internal list; read by the change guards.
  ''' </summary>
  Private _PreventExternalListChangeStackOverflow As Integer
  Private _PreventInternalListChangeStackOverflow As Integer

  Private _NotificationBuffer As New ListChangedQueCollection(Me)
  ''' <summary>
  ''' Writes made while the view is being read, where an insert index of -1 means append. OnUnlocked
  ''' drains both caches.
  ''' </summary>
  Private _ItemsInsertedCache As New List(Of InsertItemParameters)
  Private _ItemsRemovedCache As New List(Of T)
  ''' <summary>
  ''' Monitor object guarding reads and replacement of the _InternalList reference.
  ''' </summary>
  Private _SyncInternalList As Object = New Object()

#End Region

#Region " Protected Properties (Override) "

  Protected Overrides ReadOnly Property IsInternalMadeByMe() As Boolean
    Get
      Return _IsInternalMadeByMe
    End Get
  End Property

  Protected Overrides ReadOnly Property ExternalCollection() As CatCollections.ISortingList(Of T)
    Get
      Return _ExternalList
    End Get
  End Property

#End Region

#Region " Public Properties (Override) "

  Public Overrides ReadOnly Property InternalList() As System.Collections.Generic.IList(Of T)
    Get
      ' All three accessors return the same source object under the monitor, so a reader waits
      ' while the InternalItems setter is swapping and rewiring it.
      SyncLock _SyncInternalList
        Return _InternalList
      End SyncLock
    End Get
  End Property

  Public Overrides ReadOnly Property InternalBindingList() As CatCollections.IBindingList(Of T)
    Get
      SyncLock _SyncInternalList
        Return _InternalList
      End SyncLock
    End Get
  End Property

  Public Overrides Property InternalItems() As IBindingList(Of T)
    Get
      SyncLock _SyncInternalList
        Return _InternalList
      End SyncLock
    End Get
    Set(ByVal value As IBindingList(Of T))
      ' Assigning the current list again returns at once, with no rewiring or rebuild.
      If value Is _InternalList Then Exit Property

      Dim _Lock As ReadWriteLocker
      Dim _OldInternalList As IEnumerable(Of T)
      SyncLock _SyncInternalList
        ' The lock is captured before the swap and released through this same reference in the
        ' outer Finally, so the unlock matches the lock taken here.
        _Lock = Me.Lock
        If _Lock IsNot Nothing Then
          _Lock.LockForWriting()
        End If
        Try
          _OldInternalList = _InternalList
          ' The old list's handlers are removed before the reference changes, because
          ' UnwireInternalList reads _InternalList to find them.
          Me.UnwireInternalList()
          If value IsNot Nothing Then
            _InternalList = value
            _IsInternalMadeByMe = False
          Else
            ' Nothing is replaced by an empty SortingList owned by this view, so _InternalList
            ' does not become Nothing through this setter.
            _InternalList = New SortingList(Of T)
            _IsInternalMadeByMe = True
          End If
          If Me.Lock IsNot Nothing Then
            Me.Lock.LockForWriting()
          End If
          Try
            Me.WireInternalList()
            Try
              Me.BeginUpdate()
              ' With buffering on, the old list's items are removed from the view by range;
              ' otherwise the view is cleared. SynchronizeExternalListWithInternalList then
              ' refills the view from the new list, all inside one BeginUpdate/EndUpdate pair.
              If Me.BufferChanges = True Then
                _ExternalList.RemoveRange(_OldInternalList)
              Else
                _ExternalList.Clear()
              End If
              Me.SynchronizeExternalListWithInternalList()
            Finally
              Me.EndUpdate()
            End Try
          Finally
            If Me.Lock IsNot Nothing Then
              Me.Lock.UnlockForWriting()
            End If
          End Try
        Finally
          If _Lock IsNot Nothing Then
            _Lock.UnlockForWriting()
          End If
        End Try
      End SyncLock
    End Set
  End Property

  Protected Overrides Property InternalBufferChanges() As Boolean
    Get
      Return _BufferChanges
    End Get
    Set(ByVal value As Boolean)
      _BufferChanges = value
      ' Turning buffering off pushes the changes buffered in the view to the source.
      If Not value Then Me.SynchronizeInternalListWithExternalList()
    End Set
  End Property

  Protected Overrides Property InternalBufferInternalChanges() As Boolean
    Get
      Return _BufferInternalChanges
    End Get
    Set(ByVal value As Boolean)
      _BufferInternalChanges = value
    End Set
  End Property

  ''' <summary>
  ''' Sorting, filtering and permission settings live on the external list; the internal list keeps
  ''' its own.
  ''' </summary>
  Protected Overrides Property InternalKeepSorted() As Boolean
    Get
      Return _ExternalList.KeepSorted
    End Get
    Set(ByVal value As Boolean)
      _ExternalList.KeepSorted = value
    End Set
  End Property

  Protected Overrides Property InternalKeepFiltered() As Boolean
    Get
      Return _ExternalList.KeepFiltered
    End Get
    Set(ByVal value As Boolean)
      _ExternalList.KeepFiltered = value
    End Set
  End Property

  Protected Overrides Property InternalKeepSortedAndFiltered() As Boolean
    Get
      Return _ExternalList.KeepSortedAndFiltered
    End Get
    Set(ByVal value As Boolean)
      _ExternalList.KeepSortedAndFiltered = value
    End Set
  End Property

  Protected Overrides ReadOnly Property InternalSupportsChangeNotification() As Boolean
    Get
      Return _ExternalList.SupportsChangeNotification
    End Get
  End Property

  Protected Overrides ReadOnly Property InternalRaisesItemChangedEvents() As Boolean
    Get
      ' Reported as True whatever either list supports.
      Return True
    End Get
  End Property

  Protected Overrides Property InternalAllowAdd() As Boolean
    Get
      Return _ExternalList.AllowAdd
    End Get
    Set(ByVal value As Boolean)
      _ExternalList.AllowAdd = value
    End Set
  End Property

  Protected Overrides Property InternalAllowEdit() As Boolean
    Get
      Return _ExternalList.AllowEdit
    End Get
    Set(ByVal value As Boolean)
      _ExternalList.AllowEdit = value
    End Set
  End Property

  Protected Overrides Property InternalAllowRemove() As Boolean
    Get
      Return _ExternalList.AllowRemove
    End Get
    Set(ByVal value As Boolean)
      _ExternalList.AllowRemove = value
    End Set
  End Property

  Protected Overrides Property InternalNewLineValidToCommit() As Boolean
    Get
      ' Always reports that the new line may be committed; assignments are ignored.
      Return True
    End Get
    Set(ByVal value As Boolean)
    End Set
  End Property

  Protected Overrides ReadOnly Property InternalCount() As Integer
    Get
      ' Count and the indexer work on the view, so indexes here are positions in the external
      ' list, not in the internal list.
      Return _ExternalList.Count
    End Get
  End Property

  Protected Overrides Property InternalItem(ByVal index As Integer) As T
    Get
      Return _ExternalList(index)
    End Get
    Set(ByVal value As T)
      _ExternalList(index) = value
    End Set
  End Property

#End Region

#Region " Protected Read Methods (Override) "

  Protected Overrides Function InternalIndexOf(ByVal item As T) As Integer
    ' Read methods answer from the external list, so any index returned is a position in the view.
    Return _ExternalList.IndexOf(item)
  End Function


  ''' <summary>
  ''' Test if a specific item is excluded by the filter.
  ''' </summary>
  ''' <param name="item"></param>
  ''' <returns></returns>
  ''' <remarks>Assumes item was compared off an unfiltered list</remarks>
  Protected Overrides Function InternalIsItemFiltered(ByVal item As T) As Boolean
    Return _ExternalList.IsItemFiltered(item)
  End Function

  Protected Overrides Function InternalContains(ByVal item As T) As Boolean
    Return _ExternalList.Contains(item)
  End Function

  Protected Overrides Function InternalIndexOfIdentical(ByVal item As T) As Integer
    Return _ExternalList.IndexOfIdentical(item)
  End Function

  Protected Overrides Function InternalContainsIdentical(ByVal item As T) As Boolean
    Return _ExternalList.ContainsIdentical(item)
  End Function

  Protected Overrides Function InternalGetIdentical(ByVal item As T) As T
    Return _ExternalList.GetIdentical(item)
  End Function

  Protected Overrides Function InternalGetIdenticals(ByVal item As T) As IList(Of T)
    Return _ExternalList.GetIdenticals(item)
  End Function

#End Region

#Region " Protected Write Methods (Override) "

  Protected Overrides Function InternalInsert(ByVal index As Integer, ByVal item As T) As Integer
    Dim retval As Integer = -1

    ' While readers hold the view, the insert is only queued and -1 is returned, since its
    ' position is not known until OnUnlocked replays it. An index past the end becomes an append;
    ' inserting at 7 into a view of 5 items calls Add.
    If Me.IsReading Then
      _ItemsInsertedCache.Add(New InsertItemParameters(item, index))
    Else
      If index <= _ExternalList.Count Then
        retval = _ExternalList.Insert(index, item)
      Else
        retval = _ExternalList.Add(item)
      End If
    End If

    Return retval
  End Function


  Protected Overrides Function InternalAdd(ByVal item As T) As Integer
    Dim retval As Integer = -1

    ' Returns the view's index of the added item, or -1 when the add is queued for OnUnlocked.
    If Me.IsReading Then
      _ItemsInsertedCache.Add(New InsertItemParameters(item, -1))
    Else
      retval = _ExternalList.Add(item)
    End If

    Return retval
  End Function

  Protected Overrides Function InternalAddSorted(ByVal item As T) As Integer
    Dim retval As Integer = -1

    ' Only a concrete SortingList can add in sort order; for any other external list nothing is
    ' added and -1 is returned. A queued add is replayed through InternalAdd, not AddSorted.
    If TypeOf _ExternalList Is SortingList(Of T) Then
      If Me.IsReading Then
        _ItemsInsertedCache.Add(New InsertItemParameters(item, -1))
      Else
        retval = DirectCast(_ExternalList, SortingList(Of T)).AddSorted(item)
      End If
    End If

    Return retval

  End Function


  Protected Overrides Function InternalSwap(ByVal srcIndex As Integer, ByVal destIndex As Integer) As Boolean
    ' Unlike the other writes, this overload is not queued while reading.
    Return _ExternalList.Swap(srcIndex, destIndex)
  End Function

  Protected Overrides Function InternalSwap(ByVal srcIndex As Integer, ByVal destItem As T) As T
    ' The item at srcIndex is read first; while reading, the swap is queued as its removal plus an
    ' insert of destItem at srcIndex.
    Dim retval As T = _ExternalList(srcIndex)
    Dim dstIndex As Integer

    If Me.IsReading Then
      _ItemsRemovedCache.Add(retval)
      _ItemsInsertedCache.Add(New InsertItemParameters(destItem, srcIndex))
    Else
      ' Otherwise the position is looked up again by IndexOf, so with equal items the first match
      ' is replaced, and nothing changes if none is found. The old item is returned either way.
      dstIndex = _ExternalList.IndexOf(retval)
      If dstIndex <> -1 Then
        _ExternalList(dstIndex) = destItem
      End If
    End If
    Return retval
  End Function

  Protected Overrides Function InternalSwap(ByVal srcItem As T, ByVal destItem As T) As T
    Dim srcIndex As Integer

    ' When srcItem is not in the view, the function ends without a Return and so yields T's
    ' default value.
    srcIndex = Me.InternalIndexOf(srcItem)

    If srcIndex <> -1 Then
      Return Me.InternalSwap(srcIndex, destItem)
    End If
  End Function

  Protected Overrides Function InternalMove(ByVal srcIndex As Integer, ByVal destIndex As Integer) As Boolean
    If Me.IsReading = False Then
      Return _ExternalList.Move(srcIndex, destIndex)
    Else
      ' While reading, a move is queued as the item removed and reinserted at destIndex, the
      ' position after removal. It answers as the direct call would: False when the list
      ' refuses the move or an index is out of range, else True before the move has happened.
      If _ExternalList.KeepSorted OrElse Not _ExternalList.AllowEdit OrElse srcIndex = destIndex _
         OrElse srcIndex < 0 OrElse destIndex < 0 OrElse srcIndex >= Me.InternalCount OrElse destIndex >= Me.InternalCount Then
        Return False
      End If
      ' Moving index 1 to 3 in [a, b, c, d] queues removal of b and an insert of b at 3. After b
      ' is removed, Insert(3, b) on [a, c, d] gives [a, c, d, b].
      _ItemsRemovedCache.Add(Me(srcIndex))
      _ItemsInsertedCache.Add(New InsertItemParameters(Me(srcIndex), destIndex))

      Return True
    End If
  End Function

  ''' <summary>
  ''' While reading, the update is queued as the item removed and reinserted at its index, where
  ''' the list's sort and filter place it again, and True is returned.
  ''' </summary>
  Protected Overrides Function InternalUpdateItem(ByVal item As T) As Boolean
    If Me.IsReading = False Then
      Return _ExternalList.UpdateItem(item)
    End If
    _ItemsRemovedCache.Add(item)
    ' If the item is not in the view, IndexOf gives -1 and the replay appends it.
    _ItemsInsertedCache.Add(New InsertItemParameters(item, Me.InternalIndexOf(item)))
    Return True
  End Function

  Protected Overrides Function InternalUpdateItem(ByVal index As Integer) As Boolean
    If Me.IsReading = False Then
      Return _ExternalList.UpdateItem(index)
    End If
    ' While reading, the index is turned into the item and queued through the item overload.
    Return Me.InternalUpdateItem(Me(index))
  End Function

  Protected Overrides Function InternalRemoveAt(ByVal index As Integer) As Boolean
    ' The item is read by index before anything else. The direct path removes it by value, not by
    ' position, and the method always returns True.
    Dim item As T = Me(index)
    If Me.IsReading Then
      _ItemsRemovedCache.Add(item)
    Else
      _ExternalList.Remove(item)
    End If

    Return True
  End Function

  Protected Overrides Function InternalRemove(ByVal item As T) As Boolean
    ' While reading, the removal is only queued, as in InternalRemoveAt.
    If Me.IsReading Then
      _ItemsRemovedCache.Add(item)
      ' Returns whether the view holds the item now, as the later Remove is expected to find it.
      Return _ExternalList.Contains(item)
    End If
    Return _ExternalList.Remove(item)
  End Function

  Protected Overrides Function InternalRemoveIdentical(ByVal item As T) As Integer
    ' Finds the position by the identical rule rather than equality, removes that position and
    ' returns it, or -1 when no identical item exists.
    Dim index As Integer = Me.InternalIndexOfIdentical(item)
    If index <> -1 AndAlso Me.InternalRemoveAt(index) Then
      Return index
    Else
      Return -1
    End If
  End Function

    Protected Overrides Function InternalClear() As Boolean
        ' While reading, pending inserts and removes are dropped because the clear would wipe
        ' them. OnUnlocked applies the clear first, so inserts queued after this call still
        ' survive. Always returns True.
        If Me.IsReading Then
            _ClearedWhileReading = True
            _ItemsInsertedCache.Clear()
            _ItemsRemovedCache.Clear()
        Else
            _ExternalList.Clear()
        End If
        Return True
    End Function


    Protected Overrides Sub InternalInsertRange(ByVal index As Integer, ByVal items As System.Collections.Generic.IEnumerable(Of T))
        If Me.IsReading Then
            ' Queued items get consecutive indexes: inserting three items at 2 queues them at 2, 3
            ' and 4, and the replay inserts them in that order.
            For Each _Item As T In items
                _ItemsInsertedCache.Add(New InsertItemParameters(_Item, index))
                index += 1
            Next
        Else
            _ExternalList.InsertRange(index, items)
        End If
    End Sub

    Protected Overrides Sub InternalInsertRange(ByVal index As Integer, ByVal items As System.Collections.IEnumerable)
        If Me.IsReading Then
            ' Elements not of type T are skipped and do not take an index.
            For Each _Item As Object In items
                If TypeOf _Item Is T Then
                    _ItemsInsertedCache.Add(New InsertItemParameters(DirectCast(_Item, T), index))
                    index += 1
                End If
            Next
        Else
            _ExternalList.InsertRange(index, items)
        End If
    End Sub

    Protected Overrides Sub InternalAddRange(ByVal items As System.Collections.Generic.IEnumerable(Of T))
        If Me.IsReading Then
            ' Each item is queued with -1, so the replay appends it.
            For Each _Item As T In items
                _ItemsInsertedCache.Add(New InsertItemParameters(_Item, -1))
            Next
        Else
            _ExternalList.AddRange(items)
        End If
    End Sub

    Protected Overrides Sub InternalAddRange(ByVal items As System.Collections.IEnumerable)
        If Me.IsReading Then
            For Each _Item As Object In items
                ' Elements not of type T are skipped.
                If TypeOf _Item Is T Then
                    _ItemsInsertedCache.Add(New InsertItemParameters(DirectCast(_Item, T), -1))
                End If
            Next
        Else
            _ExternalList.AddRange(items)
        End If
    End Sub

    Protected Overrides Sub InternalRemoveRange(ByVal items As System.Collections.Generic.IEnumerable(Of T))
        If Me.IsReading Then
            ' Each item is queued separately; the replay removes them one by one through
            ' InternalRemove.
            For Each _Item As T In items
                _ItemsRemovedCache.Add(_Item)
            Next
        Else

            _ExternalList.RemoveRange(items)

        End If

    End Sub

    Protected Overrides Sub InternalRemoveRange(ByVal items As System.Collections.IEnumerable)
        If Me.IsReading Then
            For Each _Item As Object In items
                ' Elements not of type T are skipped.
                If TypeOf _Item Is T Then
                    _ItemsRemovedCache.Add(DirectCast(_Item, T))
                End If
            Next
        Else
            _ExternalList.RemoveRange(items)
        End If
    End Sub

#End Region

#Region " OnListChanged and OnBeforeListChanged "

  Public Overrides Sub WireInternalList()
    ' Lists implementing IAdvancedListChangedEvents are hooked through that interface. Any other
    ' list is hooked through the non-generic IBindingList.ListChanged, and the cast throws if the
    ' list lacks that interface; a public BeforeListChanged event is then looked up by reflection.
    ' Without that event, deletions reach the view only as ItemDeleted, which triggers a full
    ' resynchronization.
    If TypeOf _InternalList Is IAdvancedListChangedEvents Then
      Dim _OnBeforeInternalChanged As New ListChangedEventHandler(AddressOf OnBeforeInternalListChanged)
      Dim _OnInternalChanged As New ListChangedEventHandler(AddressOf OnInternalListChanged)
      AddHandler DirectCast(_InternalList, IAdvancedListChangedEvents).BeforeListChanged, _OnBeforeInternalChanged
      AddHandler DirectCast(_InternalList, IAdvancedListChangedEvents).ListChanged, _OnInternalChanged
      _SupportsListChangingEvent = True
    Else
      Dim _Event As EventInfo = _InternalList.GetType.GetEvent("BeforeListChanged")
      Dim _OnInternalChanged As New ListChangedEventHandler(AddressOf OnInternalListChanged)
      AddHandler DirectCast(_InternalList, IBindingList).ListChanged, _OnInternalChanged
      If _Event IsNot Nothing Then
        _Event.AddEventHandler(_InternalList, New ListChangedEventHandler(AddressOf OnBeforeInternalListChanged))
        _SupportsListChangingEvent = True
      Else
        _SupportsListChangingEvent = False
      End If
    End If
  End Sub

  Public Overrides Sub UnwireInternalList()
    ' New delegate instances can remove the earlier handlers because delegates bound to the same
    ' method and target compare equal. This must run while _InternalList still refers to the old
    ' list.
    If TypeOf _InternalList Is IAdvancedListChangedEvents Then
      Dim _OnBeforeInternalChanged As New ListChangedEventHandler(AddressOf OnBeforeInternalListChanged)
      Dim _OnInternalChanged As New ListChangedEventHandler(AddressOf OnInternalListChanged)
      RemoveHandler DirectCast(_InternalList, IAdvancedListChangedEvents).BeforeListChanged, _OnBeforeInternalChanged
      RemoveHandler DirectCast(_InternalList, IAdvancedListChangedEvents).ListChanged, _OnInternalChanged
      _SupportsListChangingEvent = True
    Else
      Dim _Event As EventInfo = _InternalList.GetType.GetEvent("BeforeListChanged")
      Dim _OnInternalChanged As New ListChangedEventHandler(AddressOf OnInternalListChanged)
      RemoveHandler DirectCast(_InternalList, IBindingList).ListChanged, _OnInternalChanged
      If _Event IsNot Nothing Then
        _Event.RemoveEventHandler(_InternalList, New ListChangedEventHandler(AddressOf OnBeforeInternalListChanged))
        _SupportsListChangingEvent = False
      Else
        _SupportsListChangingEvent = False
      End If
    End If
  End Sub

#End Region

#Region " Change Guards "

  Protected Function BeginExternalChange() As Boolean
    ' Returns True only for the outermost copy from the internal list to the view, and only when
    ' no copy the other way is running and internal buffering is off. The counter rises even when
    ' False is returned, so each call needs a matching EndExternalChange. For example, when
    ' OnInternalListChanged adds an item to the view, the view's ListChanged calls
    ' BeginInternalChange, which sees this counter at 1 and refuses, so the item is not added
    ' back.
    If Interlocked.Increment(_PreventExternalListChangeStackOverflow) <> 1 _
       OrElse _PreventInternalListChangeStackOverflow <> 0 _
       OrElse Me.BufferInternalChanges Then
      Return False
    End If
    Return True
  End Function

  Protected Sub EndExternalChange()
    Interlocked.Decrement(_PreventExternalListChangeStackOverflow)
  End Sub

  Protected Function BeginInternalChange() As Boolean
    ' Mirror of BeginExternalChange for copies from the view to the internal list. It refuses
    ' while buffering is on or while any external change, including a BeginUpdate, is open.
    If Interlocked.Increment(_PreventInternalListChangeStackOverflow) <> 1 _
       OrElse _PreventExternalListChangeStackOverflow <> 0 _
       OrElse Me.BufferChanges Then
      Return False
    End If
    Return True
  End Function

  Protected Sub EndInternalChange()
    Interlocked.Decrement(_PreventInternalListChangeStackOverflow)
  End Sub

#End Region

#Region " Synchronization "

  ''' <summary>
  ''' Rebuilds the internal list from the external view. The merge path is used only when both
  ''' lists report being sorted and the external list has sort levels; without them it ties every
  ''' pair.
  ''' </summary>
  Public Overridable Sub SynchronizeInternalListWithExternalList()
    Dim _Sorted As Boolean = _ExternalList.IsSorted _
                             AndAlso TypeOf Me.InternalList Is SortingList(Of T) _
                             AndAlso DirectCast(Me.InternalList, SortingList(Of T)).IsSorted _
                             AndAlso Not (TypeOf _ExternalList Is SortingList(Of T) AndAlso DirectCast(_ExternalList, SortingList(Of T)).CombinedSortDescriptions.Count = 0)
    ' Sized for the view; filtered items added below can make it grow.
    Dim _Items As New List(Of T)(_ExternalList.Count)

    Dim _Source As IEnumerable(Of T) = _ExternalList
    ' Items the view's filter holds back still belong to the source.
    If TypeOf _ExternalList Is SortingList(Of T) Then _Source = _Source.Concat(DirectCast(_ExternalList, SortingList(Of T)).FilteredItems)

    For Each _Item As T In _Source
      ' Only items the internal list's own filter would keep are carried over; a source that
      ' does not filter keeps them all.
      If Not TypeOf _InternalList Is ISortingList(Of T) OrElse Not DirectCast(_InternalList, ISortingList(Of T)).IsItemFiltered(_Item) Then
        _Items.Add(_Item)
      End If
    Next

    If _Sorted Then
      ' On the merge path the collected items are put into the view's order, with the view as
      ' comparer, so SynchronizeLeft can walk both lists in one pass.
      _Items.Sort(_ExternalList)
    End If

    ' The raised internal counter makes OnInternalListChanged refuse while the internal list is
    ' edited, so these edits are not copied back into the view. The return value is ignored
    ' because only the counter matters.
    Me.BeginInternalChange()
    Try
      ' The internal list is made to match the collected items; the final False keeps
      ' SynchronizeLeft from opening its own update on the merge path.
      Me.SynchronizeLeft(Me.InternalList, _Items, _ExternalList, _Sorted, False)
    Finally
      Me.EndInternalChange()
    End Try
  End Sub

  Public Overridable Sub SynchronizeExternalListWithInternalList()
    Dim _AddSorted As Boolean = False
    ' The raised internal counter keeps the view's ItemAdded events from adding the same items
    ' back into the internal list.
    Me.BeginInternalChange()
    Me.BeginUpdate()
    Try
      _ExternalList.Clear()
      If TypeOf _ExternalList Is SortingList(Of T) Then
        If TypeOf _InternalList Is ISortingList Then
          Dim _SortingList As ISortingList = DirectCast(_InternalList, ISortingList)
          ' Bulk AddSorted is chosen only when both lists share the same SortDescriptions
          ' instance, and then only if the internal list is sorted or the view is not sorted or
          ' not kept sorted.
          _AddSorted = _SortingList.SortDescriptions Is _ExternalList.SortDescriptions _
                       AndAlso (_SortingList.IsSorted OrElse Not _ExternalList.IsSorted OrElse Not _ExternalList.KeepSorted)
        ElseIf TypeOf _InternalList Is IBindingListView Then
          Dim _ListView As IBindingListView = DirectCast(_InternalList, IBindingListView)
          _AddSorted = _ListView.SortDescriptions Is _ExternalList.SortDescriptions _
                       AndAlso (_ListView.IsSorted OrElse Not _ExternalList.IsSorted OrElse Not _ExternalList.KeepSorted)
        End If
      End If

      If _AddSorted Then
        Dim _Sorting As SortingList(Of T) = DirectCast(_ExternalList, SortingList(Of T))
        _Sorting.AddSorted(CType(_InternalList, IEnumerable(Of T)))
      Else
        ' Otherwise items are added one at a time in the internal list's order.
        For Each _Item As T In _InternalList
          _ExternalList.Add(_Item)
        Next
      End If
    Finally
      Me.EndUpdate()
      Me.EndInternalChange()
    End Try
  End Sub

  Public Overridable Function CompareEqual(ByVal comp As IComparer(Of T), ByVal lhs As T, ByVal rhs As T) As Boolean
    ' A SortingList without sort levels ties every pair, so it judges by its identical rule.
    If TypeOf comp Is SortingList(Of T) Then Return DirectCast(comp, SortingList(Of T)).IsIdentical(lhs, rhs)
    Return comp.Compare(lhs, rhs) = 0
  End Function

  Public Sub SynchronizeLeft(ByVal listA As IList(Of T), ByVal listB As IList(Of T), ByVal comp As IComparer(Of T), ByVal sorted As Boolean, Optional ByVal BeginEndExternalUpdate As Boolean = False)
    ' Makes listA hold the same items as listB by removes and adds, never by reordering. On the
    ' merge path both lists must already be in comp's order. For A = [1, 3, 4] and B = [1, 2, 4,
    ' 5]: 1 matches; 3 > 2 queues adding 2; 3 < 4 queues removing 3; 4 matches; the leftover 5 is
    ' added.
    If sorted Then
      Dim _EnumA As IEnumerator(Of T) = listA.GetEnumerator()
      Dim _EnumB As IEnumerator(Of T) = listB.GetEnumerator()
      Try
        Dim _HasA As Boolean = _EnumA.MoveNext()
        Dim _HasB As Boolean = _EnumB.MoveNext()
        Dim _ToRemove As New List(Of T)
        Dim _ToAdd As New List(Of T)

        While _HasA AndAlso _HasB
          Dim _Result As Integer = comp.Compare(_EnumA.Current, _EnumB.Current)
          If _Result = 0 Then
            _HasA = _EnumA.MoveNext()
            _HasB = _EnumB.MoveNext()
          ElseIf _Result > 0 Then
            _ToAdd.Add(_EnumB.Current)
            _HasB = _EnumB.MoveNext()
          Else
            _ToRemove.Add(_EnumA.Current)
            _HasA = _EnumA.MoveNext()
          End If
        End While

        While _HasA
          _ToRemove.Add(_EnumA.Current)
          _HasA = _EnumA.MoveNext()
        End While

        While _HasB
          _ToAdd.Add(_EnumB.Current)
          _HasB = _EnumB.MoveNext()
        End While

        ' An update is opened only on request and only when more than two changes are due.
        If BeginEndExternalUpdate AndAlso _ToRemove.Count + _ToAdd.Count > 2 Then
          Me.BeginUpdate()
        End If

        ' Changes run after both enumerators are finished, so listA is never changed while it is
        ' enumerated. Added items are appended, and any sorting of listA's own places them.
        For Each _Item As T In _ToRemove
          listA.Remove(_Item)
        Next

        For Each _Item As T In _ToAdd
          listA.Add(_Item)
        Next

        If BeginEndExternalUpdate AndAlso _ToRemove.Count + _ToAdd.Count > 2 Then
          Me.EndUpdate()
        End If
      Finally
        _EnumA.Dispose()
        _EnumB.Dispose()
      End Try
    Else
      ' Every row of listA starts marked for removal, and each listB item unmarks the first
      ' still-marked row that CompareEqual matches. Unmatched listB items are added, at a cost of
      ' up to listA.Count times listB.Count comparisons. For A = [x, y, y] and B = [y, z]: A's
      ' first y is kept, x and the second y are removed, and z is appended.
      Dim _Found As Boolean
      Dim _Added As New List(Of T)
      Dim _Remove(listA.Count - 1) As Boolean
      Dim i, j, k, m As Integer

      For i = 0 To listA.Count - 1
        _Remove(i) = True
      Next

      For j = 0 To listB.Count - 1
        _Found = False
        For k = 0 To listA.Count - 1
          ' A row of listA that is already matched is not matched again.
          If _Remove(k) AndAlso CompareEqual(comp, listA(k), listB(j)) Then
            _Found = True
            _Remove(k) = False
            Exit For
          End If
        Next
        If Not _Found Then
          _Added.Add(listB(j))
        End If
      Next

      Me.BeginUpdate()
      ' Removal runs from the last index down so earlier indexes stay valid. This path always
      ' opens an update.
      For m = listA.Count - 1 To 0 Step -1
        If _Remove(m) Then
          listA.RemoveAt(m)
        End If
      Next
      For Each _Item As T In _Added
        listA.Add(_Item)
      Next
      Me.EndUpdate()
    End If
  End Sub

#End Region

#Region " Updating "

  Public Overrides Sub BeginUpdate()
    ' The read lock covers raising the external counter and starting the external update. While
    ' that counter is raised, nothing is copied in either direction: BeginInternalChange sees it
    ' nonzero, and nested BeginExternalChange calls pass 1. Each BeginUpdate needs a matching
    ' EndUpdate.
    Me.LockForReading()
    Try
      Me.BeginExternalChange()
      _ExternalList.BeginUpdate()
    Finally
      Me.UnlockForReading()
    End Try
  End Sub

  Public Overrides Sub EndUpdate()
    Me.LockForWriting()
    Try
      ' The guard is lowered first, so the Reset that ends the external update reaches the
      ' source.
      Me.EndExternalChange()
      _ExternalList.EndUpdate()
    Finally
      Me.UnlockForWriting()
    End Try
  End Sub

  Public Overrides Function BeginUpdatingItems() As IDisposable
    Return New BeginUpdating(Me)
  End Function

  Public Overrides Sub Reset()
    ' Only the external list is reset; the internal list follows when that Reset reaches
    ' OnListChanged and the guard passes.
    Me.ExternalCollection.Reset()
  End Sub

#End Region

#Region " Sorting "

  Protected Overrides ReadOnly Property InternalSupportsSorting() As Boolean
    Get
      Return _ExternalList.SupportsSorting
    End Get
  End Property

  Protected Overrides ReadOnly Property InternalSupportsAdvancedSorting() As Boolean
    Get
      ' These casts throw InvalidCastException if the external list lacks the interface.
      Return DirectCast(_ExternalList, IBindingListView).SupportsAdvancedSorting
    End Get
  End Property

  Protected Overrides ReadOnly Property InternalIsSorted() As Boolean
    Get
      Return DirectCast(_ExternalList, IBindingList).IsSorted
    End Get
  End Property

  Protected Overrides ReadOnly Property InternalSortProperty() As PropertyDescriptor
    Get
      Return _ExternalList.SortProperty
    End Get
  End Property

  Protected Overrides ReadOnly Property InternalSortDirection() As ListSortDirection
    Get
      Return _ExternalList.SortDirection
    End Get
  End Property

  Protected Overrides ReadOnly Property InternalSortDescriptions() As ListSortDescriptionCollection
    Get
      Return _ExternalList.SortDescriptions
    End Get
  End Property

  Protected Overrides Sub InternalApplySort()
    DirectCast(_ExternalList, IPartialBindingList).ApplySort()
  End Sub

  Protected Overrides Sub InternalApplySort(ByVal [property] As PropertyDescriptor, ByVal direction As ListSortDirection)
    DirectCast(_ExternalList, IPartialBindingList).ApplySort([property], direction)
  End Sub

  Protected Overrides Sub InternalApplySort(ByVal sorts As ListSortDescriptionCollection)
    DirectCast(_ExternalList, IPartialBindingListView).ApplySort(sorts)
  End Sub

  Protected Overrides Sub InternalRemoveSort()
    _ExternalList.RemoveSort()
  End Sub

#End Region

#Region " Filtering "

  Protected Overrides ReadOnly Property InternalSupportsFiltering() As Boolean
    Get
      Return _ExternalList.SupportsFiltering
    End Get
  End Property

  Protected Overrides Property InternalFilterDefinition() As FilterDefinition(Of T)
    Get
      Return _ExternalList.FilterDefinition
    End Get
    Set(ByVal value As FilterDefinition(Of T))
      _ExternalList.FilterDefinition = value
    End Set
  End Property

  Protected Overrides Property InternalFilterPredicate() As Predicate(Of T)
    Get
      Return _ExternalList.FilterPredicate
    End Get
    Set(ByVal value As Predicate(Of T))
      _ExternalList.FilterPredicate = value
    End Set
  End Property

  Protected Overrides ReadOnly Property InternalHasFilter() As Boolean
    Get
      Return _ExternalList.HasFilter
    End Get
  End Property

  Protected Overrides ReadOnly Property InternalHasFilteredItems() As Boolean
    Get
      Return _ExternalList.HasFilteredItems
    End Get
  End Property

  Protected Overrides ReadOnly Property InternalIsFiltered() As Boolean
    Get
      Return _ExternalList.IsFiltered
    End Get
  End Property

  Protected Overrides Property InternalFilter() As String
    Get
      ' Reports the filter definition's text. Assigning a string has no effect, so filters are set
      ' through InternalFilterDefinition or InternalFilterPredicate.
      If _ExternalList.FilterDefinition IsNot Nothing Then
        Return _ExternalList.FilterDefinition.ToString()
      End If
      Return Nothing
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  Protected Overrides Sub InternalRemoveFilter()
    _ExternalList.RemoveFilter()
  End Sub

#End Region

#Region " Searching "

  Protected Overrides ReadOnly Property InternalSupportsSearching() As Boolean
    Get
      Return _ExternalList.SupportsSearching
    End Get
  End Property

  Protected Overrides Function InternalFind(ByVal [property] As PropertyDescriptor, ByVal key As Object) As Integer
    Return _ExternalList.Find([property], key)
  End Function

#End Region

#Region " New Line "

  Protected Overrides ReadOnly Property InternalNewLineAvailable() As Boolean
    Get
      Return _ExternalList.NewLineAvailable
    End Get
  End Property

  Protected Overrides Property InternalNewLineItem() As T
    Get
      Return _ExternalList.NewLineItem
    End Get
    Set(ByVal value As T)
      _ExternalList.NewLineItem = value
    End Set
  End Property

  Protected Overrides ReadOnly Property InternalNewLineIndex() As Integer
    Get
      Return _ExternalList.NewLineIndex
    End Get
  End Property

  Protected Overrides Property InternalAllowNew() As Boolean
    Get
      Return _ExternalList.AllowNew
    End Get
    Set(ByVal value As Boolean)
      _ExternalList.AllowNew = value
    End Set
  End Property

  Protected Overrides Function InternalAddNew() As T
    Return _ExternalList.AddNew()
  End Function

  Protected Overrides Function InternalAddNew(ByVal item As T) As T
    Return _ExternalList.AddNew(item)
  End Function

  Protected Overrides Sub InternalCancelNew(ByVal itemIndex As Integer)
    _ExternalList.CancelNew(itemIndex)
  End Sub

  Protected Overrides Sub InternalCancelNew()
    ' The parameterless new-line overloads need the external list to implement ISortingList, or
    ' the cast throws.
    DirectCast(_ExternalList, ISortingList).CancelNew()
  End Sub

  Protected Overrides Sub InternalEndNew(ByVal itemIndex As Integer)
    _ExternalList.EndNew(itemIndex)
  End Sub

  Protected Overrides Sub InternalEndNew()
    DirectCast(_ExternalList, ISortingList).EndNew()
  End Sub

#End Region

#Region " Locking "

  Protected Overrides Sub OnUnlocked()
    ' Static keeps _UnlockDepth for this instance across calls. Only the outermost call, at depth
    ' 1, does any work, so the LockForWriting and UnlockForWriting made during the replay do not
    ' start a second replay.
    Static _UnlockDepth As Integer = 0

    Try
      If Interlocked.Increment(_UnlockDepth) = 1 Then
        ' Queued writes are applied only when no reader remains, and then only if no writer holds
        ' the lock or the current thread is that writer.
        If Not Me.IsReading Then
          If Not Me.IsWriting OrElse Me.Lock.IsCurrentThreadLockedForWriting() Then
            ' With nothing queued, the base handler runs and the method returns; the Finally still
            ' lowers the depth.
            If _ItemsRemovedCache.Count = 0 AndAlso _ItemsInsertedCache.Count = 0 AndAlso Not _ClearedWhileReading Then
              MyBase.OnUnlocked()
              Return
            End If

            ' Both caches are swapped for new lists before the replay, so the lists being
            ' enumerated are not changed and writes queued meanwhile wait for a later unlock.
            Dim _Removed As List(Of T) = _ItemsRemovedCache
            _ItemsRemovedCache = New List(Of T)
            Dim _Inserted As List(Of InsertItemParameters) = _ItemsInsertedCache
            _ItemsInsertedCache = New List(Of InsertItemParameters)

            ' A queued Clear goes first, then the removals, then the inserts, each in the order it
            ' was queued.
            If _ClearedWhileReading Then
              _ClearedWhileReading = False
              Me.InternalClear()
            End If

            If _Removed.Count > 0 OrElse _Inserted.Count > 0 Then
              Try
                Me.LockForWriting()
                Me.BeginUpdate()
                For Each _Item As T In _Removed
                  Me.InternalRemove(_Item)
                Next
                For Each _Parameters As InsertItemParameters In _Inserted
                  ' An index outside 0 to Count, including the -1 used for appends, is replayed as
                  ' an Add. For example, a queued insert at 5 into a view now holding 3 items
                  ' becomes an Add.
                  If _Parameters.Index >= 0 AndAlso _Parameters.Index <= _ExternalList.Count Then
                    Me.InternalInsert(_Parameters.Index, _Parameters.Item)
                  Else
                    Me.InternalAdd(_Parameters.Item)
                  End If
                Next
              Finally
                Me.EndUpdate()
                Me.UnlockForWriting()
              End Try
            End If
          End If
        End If
        ' Runs for the outermost call whether or not anything was replayed, including while
        ' readers remain.
        MyBase.OnUnlocked()
      End If
    Finally
      Interlocked.Decrement(_UnlockDepth)
    End Try
  End Sub

#End Region

#Region " Internal List Event Handlers "

  Private Sub OnBeforeInternalListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
    ' Runs before the internal list deletes, while the item can still be read at e.NewIndex, and
    ' removes that same item from the view. EndExternalChange runs in the Finally whether or not
    ' the guard passed, balancing its increment.
    Try
      If Me.BeginExternalChange Then
        Try
          If TypeOf _ExternalList Is SortingList(Of T) Then
            DirectCast(_ExternalList, SortingList(Of T)).BeginSync()
          End If
          If e.ListChangedType = ListChangedType.ItemDeleted Then
            _ExternalList.Remove(_InternalList(e.NewIndex))
            ' Tells the following ItemDeleted event that the view is already up to date, so no
            ' full rebuild is done.
            _InternalBeforeDeleteCalled = True
          End If
        Finally
          If TypeOf _ExternalList Is SortingList(Of T) Then
            DirectCast(_ExternalList, SortingList(Of T)).EndSync()
          End If
        End Try
      End If
    Finally
      Me.EndExternalChange()
    End Try
  End Sub

  ''' <summary>
  ''' Synchronizes the external list with the internal list when the internal list has changed.
  ''' </summary>
  ''' <param name="sender">The object issuing the event.</param>
  ''' <param name="e">The arguments defining the event.</param>
  Private Sub OnInternalListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
    Try
      If Me.BeginExternalChange() Then
        Try
          If TypeOf _ExternalList Is SortingList(Of T) Then
            DirectCast(_ExternalList, SortingList(Of T)).BeginSync()
          End If
          ' An added item is always copied; BeginExternalChange already stops a change made
          ' through the view from echoing back.
          If e.ListChangedType = ListChangedType.ItemAdded Then
            ' e.NewIndex refers to the internal list, where the item was added. Other change
            ' types, such as ItemChanged or ItemMoved, are not copied.
            _ExternalList.Add(_InternalList(e.NewIndex))
          ElseIf (_InternalBeforeDeleteCalled = False AndAlso e.ListChangedType = ListChangedType.ItemDeleted) _
                 OrElse e.ListChangedType = ListChangedType.Reset Then
            'Resynchronize
            Me.SynchronizeExternalListWithInternalList()
          End If
        Finally
          If TypeOf _ExternalList Is SortingList(Of T) Then
            DirectCast(_ExternalList, SortingList(Of T)).EndSync()
          End If
        End Try
      End If
    Finally
      Me.EndExternalChange()
    End Try
    ' Cleared after every event, so a before-delete mark applies only to the ItemDeleted right
    ' after it.
    _InternalBeforeDeleteCalled = False
  End Sub

  Protected Overrides Sub OnBeforeListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs) Handles _ExternalList.BeforeListChanged
    Try
      If Me.BeginInternalChange Then
        Try
          If TypeOf _InternalList Is SortingList(Of T) Then
            DirectCast(_InternalList, SortingList(Of T)).BeginSync()
          End If
          ' The bounds check skips deletes whose index is not inside the view. The item is read
          ' while it is still in the view and removed from the internal list by value.
          If e.ListChangedType = ListChangedType.ItemDeleted AndAlso e.NewIndex >= 0 AndAlso e.NewIndex < _ExternalList.Count Then
            ' An item the view's own filter has just held back stays in the source.
            If Not (TypeOf _ExternalList Is SortingList(Of T) AndAlso DirectCast(_ExternalList, SortingList(Of T)).FilteredItems.Contains(_ExternalList(e.NewIndex))) Then
              _InternalList.Remove(_ExternalList(e.NewIndex))
            End If
            _ExternalBeforeDeleteCalled = True
          End If
        Finally
          If TypeOf _InternalList Is SortingList(Of T) Then
            DirectCast(_InternalList, SortingList(Of T)).EndSync()
          End If
        End Try
      End If
    Finally
      Me.EndInternalChange()
    End Try
    ' Listeners get BeforeListChanged after the internal list was updated, even when the guard
    ' skipped the copy.
    MyBase.OnBeforeListChanged(sender, e)
  End Sub

  Protected Overrides Sub OnAfterListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
    MyBase.OnAfterListChanged(sender, e)
  End Sub

  Protected Overrides Sub OnListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs) Handles _ExternalList.ListChanged
    Try
      If Me.BeginInternalChange Then
        Try
          If TypeOf _InternalList Is SortingList(Of T) Then
            DirectCast(_InternalList, SortingList(Of T)).BeginSync()
          End If
          If e.ListChangedType = ListChangedType.ItemAdded Then
            ' BeginInternalChange already stops a change of the source from echoing back.
            If e.NewIndex >= 0 AndAlso e.NewIndex < _ExternalList.Count Then
              ' Only indexes inside the view are copied, and the item is appended to the internal
              ' list by value.
              _InternalList.Add(_ExternalList(e.NewIndex))
            End If
          ElseIf (_ExternalBeforeDeleteCalled = False AndAlso e.ListChangedType = ListChangedType.ItemDeleted) _
                 OrElse e.ListChangedType = ListChangedType.Reset Then
            'Resynchronize
            Me.SynchronizeInternalListWithExternalList()
          End If
        Finally
          If TypeOf _InternalList Is SortingList(Of T) Then
            DirectCast(_InternalList, SortingList(Of T)).EndSync()
          End If
        End Try
      End If
    Finally
      Me.EndInternalChange()
    End Try
    ' Cleared after every event. The after-change hook then runs before the base raises
    ' ListChanged, by which time the internal list is already in step.
    _ExternalBeforeDeleteCalled = False
    Me.OnAfterListChanged(sender, e)
    MyBase.OnListChanged(sender, e)
  End Sub

#End Region

#Region " External List Events "

  ''' <summary>
  ''' Adds a new item to the end of the list.
  ''' </summary>
  ''' <param name="sender">The object throwing the event.</param>
  ''' <param name="e">Must contain a reference to the new item being added.</param>
  Protected Overrides Sub OnAddingNew(ByVal sender As Object, ByVal e As SortingList(Of T).AddingNewItemEventArgs) Handles _ExternalList.AddingNew
    ' The external list's new-line events, bound by Handles, are passed to the base class
    ' unchanged.
    MyBase.OnAddingNew(sender, e)
  End Sub

  ''' <summary>
  ''' This is after <see>AddNew</see> has created a new object, 
  ''' but before the object is actually added to the list. 
  ''' You can cancel the commit, in which case the new line 
  ''' is left in an intermediate state and an instance of either 
  ''' T or some type T is derived from will be left selected in the viewer.
  ''' </summary>
  Protected Overrides Sub OnCommittingNew(ByVal sender As Object, ByVal e As CommittingNewEventArgs(Of T)) Handles _ExternalList.CommittingNew
    MyBase.OnCommittingNew(sender, e)
  End Sub


  ''' <summary>
  ''' Thrown when the AddNew method is called, and after the new item has been added to the collection.
  ''' The newly added item is provided in the event args EditingItem parameter.
  ''' </summary>
  ''' <param name="sender">The object issuing the event.</param>
  ''' <param name="e">The arguments defining the event.</param>
  Protected Overrides Sub OnCommittedNew(ByVal sender As Object, ByVal e As T) Handles _ExternalList.CommittedNew
    MyBase.OnCommittedNew(sender, e)
  End Sub

#End Region

#Region " External List Event Handlers "

  ''' <summary>
  ''' Provides an interrupt allowing the consumer to supply the ReturnValue instead of the appropriate element comparer.
  ''' </summary>
  ''' <param name="returnIndex">The index to return as the output of the IndexOf functions; -1 to refer request to appropriate sorting element comparer.</param>
  ''' <param name="item">The item of interest to be compared by predicate for IndexOf functions.</param>
  ''' <param name="e">The HandledEventArgs which determine whether to allow processing to continue.</param>
  Public Overrides Sub HandlesIdenticalIndexOf(ByRef returnIndex As Integer, ByVal item As T, ByVal e As System.ComponentModel.HandledEventArgs) Handles _ExternalList.HandleIndexOfIdentical
    ' The ByRef result is passed through so the base class's handling can set what the identical
    ' lookup returns.
    MyBase.HandlesIdenticalIndexOf(returnIndex, item, e)
  End Sub

  ''' <summary>
  ''' Provides an interrupt allowing the consumer to supply the ReturnValue instead of the appropriate element comparer.
  ''' </summary>
  ''' <param name="returnItem">The returnItem to return as the output of the GetIdentical functions; Nothing to refer request to appropriate sorting element comparer.</param>
  ''' <param name="item">The item of interest to be compared by predicate for GetIdentical functions.</param>
  ''' <param name="e">The HandledEventArgs which determine whether to allow processing to continue.</param>
  Public Overrides Sub HandlesGetIdentical(ByRef returnItem As T, ByVal item As T, ByVal e As System.ComponentModel.HandledEventArgs) Handles _ExternalList.HandleGetIdentical
    MyBase.HandlesGetIdentical(returnItem, item, e)
  End Sub


  ''' <summary>
  ''' Provides an interrupt allowing the consumer to supply the ReturnValue instead of the appropriate element comparer.
  ''' </summary>
  ''' <param name="returnItems">The returnItems to return as the output of the GetIdenticals functions; Nothing to refer request to appropriate sorting element comparer.</param>
  ''' <param name="item">The item of interest to be compared by predicate for GetIdenticals functions.</param>
  ''' <param name="e">The HandledEventArgs which determine whether to allow processing to continue.</param>
  Public Overrides Sub HandlesGetIdenticals(ByRef returnItems As System.Collections.Generic.IList(Of T), ByVal item As T, ByVal e As System.ComponentModel.HandledEventArgs) Handles _ExternalList.HandleGetIdenticals
    MyBase.HandlesGetIdenticals(returnItems, item, e)
  End Sub

#End Region

End Class
