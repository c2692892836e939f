Option Explicit On
Option Infer Off
Option Strict On

Imports System.ComponentModel

Partial Public MustInherit Class ThreadSafeViewBase(Of T)

    ''' <summary>
    ''' Has the ListChanged signature, for the handlers marshalled to ThreadToRunOn.
    ''' </summary>
    Protected Delegate Sub ListChangedDelegate(ByVal sender As Object, ByVal e As ListChangedEventArgs)

    Partial Protected Class ListChangedQueCollection

        ''' <summary>
        ''' Held as NonThreadSafeView(Of T), the same interface whose members the Internal
        ''' declarations below implement. A ThreadSafeViewBase instance therefore fits this field.
        ''' </summary>
        Private _ItemList As NonThreadSafeView(Of T)
        ''' <summary>
        ''' These are the queued change entries. An empty list makes _ContainsReset False, and the
        ''' property reads this list on every access instead of keeping a separate flag.
        ''' </summary>
        Private _List As List(Of ItemListChangedEventArgs)

        ''' <summary>
        ''' True while a queued entry is a Reset.
        ''' </summary>
        Private ReadOnly Property _ContainsReset() As Boolean
            Get
                ' Exists walks the queue until it meets the first Reset entry, so each read costs
                ' up to one full pass over the queued entries.
                Return _List.Exists(Function(__queued As ItemListChangedEventArgs) __queued.ListChangeType = ListChangedType.Reset)
            End Get
        End Property

    End Class

#Region " Private Member Variables "

    ''' <summary>
    ''' Through its InvokeRequired, Invoke and BeginInvoke members, an ISynchronizeInvoke lets a
    ''' ListChangedDelegate run on the thread it stands for. Two such references are kept,
    ''' _ThreadToRunOn and _ThreadToRunOnCached, so they can hold different targets.
    ''' </summary>
    Private _ThreadToRunOn As ISynchronizeInvoke
    Private _ThreadToRunOnCached As ISynchronizeInvoke
    Private _OwningThread As Threading.Thread
    ''' <summary>
    ''' These flags record whether property-changing and property-changed notices are supported.
    ''' Like every Boolean field, both start False.
    ''' </summary>
    Private _SupportsPropertyChanging As Boolean
    Private _SupportsPropertyChanged As Boolean
    ''' <summary>
    ''' Starts False, the Boolean default, so a newly built view counts as not disposed.
    ''' </summary>
    Private _IsDisposed As Boolean

#End Region

#Region " Members the view implements "

    ''' <summary>
    ''' Everything from here down is abstract, so a derived view supplies storage, sorting,
    ''' filtering and the new-line row. For each member with an Implements clause, its override
    ''' becomes the implementation of the named NonThreadSafeView(Of T) member. Being Protected
    ''' keeps it off the class's own public surface.
    ''' </summary>
    Protected MustOverride ReadOnly Property IsInternalMadeByMe() As Boolean
    ''' <summary>
    ''' This is the ISortingList(Of T) shown to the outside. Through that type it also brings in
    ''' ISortingList, IBindingList(Of T), IComparer(Of T) and IDisposable.
    ''' </summary>
    Protected MustOverride ReadOnly Property ExternalCollection() As CatCollections.ISortingList(Of T)
    ''' <summary>
    ''' The internal list is offered in three shapes: a plain IList(Of T), a
    ''' CatCollections.IBindingList(Of T), and a settable IBindingList(Of T) through InternalItems.
    ''' </summary>
    Public MustOverride ReadOnly Property InternalList() As System.Collections.Generic.IList(Of T)
    Public MustOverride ReadOnly Property InternalBindingList() As CatCollections.IBindingList(Of T)
    Public MustOverride Property InternalItems() As IBindingList(Of T)
    ''' <summary>
    ''' The buffering and keep-sorted or keep-filtered switches are read-write, so the derived view
    ''' decides what setting them does. Nothing here ties InternalKeepSortedAndFiltered to the two
    ''' single flags.
    ''' </summary>
    Protected MustOverride Property InternalBufferChanges() As Boolean Implements NonThreadSafeView(Of T).InternalBufferChanges
    Protected MustOverride Property InternalBufferInternalChanges() As Boolean Implements NonThreadSafeView(Of T).InternalBufferInternalChanges
    Protected MustOverride Property InternalKeepSorted() As Boolean Implements NonThreadSafeView(Of T).InternalKeepSorted
    Protected MustOverride Property InternalKeepFiltered() As Boolean Implements NonThreadSafeView(Of T).InternalKeepFiltered
    Protected MustOverride Property InternalKeepSortedAndFiltered() As Boolean Implements NonThreadSafeView(Of T).InternalKeepSortedAndFiltered
    ''' <summary>
    ''' These capability flags are ReadOnly, unlike the Allow flags that follow them.
    ''' </summary>
    Protected MustOverride ReadOnly Property InternalSupportsChangeNotification() As Boolean Implements NonThreadSafeView(Of T).InternalSupportsChangeNotification
    Protected MustOverride ReadOnly Property InternalRaisesItemChangedEvents() As Boolean Implements NonThreadSafeView(Of T).InternalRaisesItemChangedEvents
    Protected MustOverride Property InternalAllowAdd() As Boolean Implements NonThreadSafeView(Of T).InternalAllowAdd
    Protected MustOverride Property InternalAllowEdit() As Boolean Implements NonThreadSafeView(Of T).InternalAllowEdit
    Protected MustOverride Property InternalAllowRemove() As Boolean Implements NonThreadSafeView(Of T).InternalAllowRemove
    Protected MustOverride Property InternalNewLineValidToCommit() As Boolean Implements NonThreadSafeView(Of T).InternalNewLineValidToCommit
    ''' <summary>
    ''' Count and the indexer go through the derived view, so it alone decides whether a new-line
    ''' row or held-back items are counted and indexed.
    ''' </summary>
    Protected MustOverride ReadOnly Property InternalCount() As Integer Implements NonThreadSafeView(Of T).InternalCount
    Protected MustOverride Property InternalItem(ByVal index As Integer) As T Implements NonThreadSafeView(Of T).InternalItem
    Protected MustOverride Function InternalIndexOf(ByVal item As T) As Integer Implements NonThreadSafeView(Of T).InternalIndexOf
    Protected MustOverride Function InternalIsItemFiltered(ByVal item As T) As Boolean Implements NonThreadSafeView(Of T).InternalIsItemFiltered
    Protected MustOverride Function InternalContains(ByVal item As T) As Boolean Implements NonThreadSafeView(Of T).InternalContains
    ''' <summary>
    ''' The Identical members mirror IndexOfIdentical and its siblings on ISortingList(Of T).
    ''' InternalContainsIdentical is bound to the interface member InternalConatainsIdentical, so
    ''' renaming either side breaks its Implements clause.
    ''' </summary>
    Protected MustOverride Function InternalIndexOfIdentical(ByVal item As T) As Integer Implements NonThreadSafeView(Of T).InternalIndexOfIdentical
    Protected MustOverride Function InternalContainsIdentical(ByVal item As T) As Boolean Implements NonThreadSafeView(Of T).InternalConatainsIdentical
    Protected MustOverride Function InternalGetIdentical(ByVal item As T) As T Implements NonThreadSafeView(Of T).InternalGetIdentical
    Protected MustOverride Function InternalGetIdenticals(ByVal item As T) As IList(Of T) Implements NonThreadSafeView(Of T).InternalGetIdenticals
    ''' <summary>
    ''' Insert, Add and AddSorted return an Integer, like the Add and Insert of ISortingList(Of T).
    ''' </summary>
    Protected MustOverride Function InternalInsert(ByVal index As Integer, ByVal item As T) As Integer Implements NonThreadSafeView(Of T).InternalInsert
    Protected MustOverride Function InternalAdd(ByVal item As T) As Integer Implements NonThreadSafeView(Of T).InternalAdd
    Protected MustOverride Function InternalAddSorted(ByVal item As T) As Integer Implements NonThreadSafeView(Of T).InternalAddSorted
    ''' <summary>
    ''' With two indexes, InternalSwap returns a Boolean. With an index or an item paired with an
    ''' item, it returns a T, the same split as ISortingList(Of T).Swap. InternalMove takes two
    ''' indexes and returns a Boolean.
    ''' </summary>
    Protected MustOverride Function InternalSwap(ByVal srcIndex As Integer, ByVal destIndex As Integer) As Boolean Implements NonThreadSafeView(Of T).InternalSwap
    Protected MustOverride Function InternalSwap(ByVal srcIndex As Integer, ByVal destItem As T) As T Implements NonThreadSafeView(Of T).InternalSwap
    Protected MustOverride Function InternalSwap(ByVal srcItem As T, ByVal destItem As T) As T Implements NonThreadSafeView(Of T).InternalSwap
    Protected MustOverride Function InternalMove(ByVal srcIndex As Integer, ByVal destIndex As Integer) As Boolean Implements NonThreadSafeView(Of T).InternalMove
    ''' <summary>
    ''' UpdateItem comes in two overloads, one taking the item and one taking its index, and both
    ''' return a Boolean.
    ''' </summary>
    Protected MustOverride Function InternalUpdateItem(ByVal item As T) As Boolean Implements NonThreadSafeView(Of T).InternalUpdateItem
    Protected MustOverride Function InternalUpdateItem(ByVal index As Integer) As Boolean Implements NonThreadSafeView(Of T).InternalUpdateItem
    ''' <summary>
    ''' RemoveAt, Remove and Clear return a Boolean like their Shadows counterparts on
    ''' ISortingList(Of T). InternalRemoveIdentical returns an Integer, as RemoveIdentical does.
    ''' </summary>
    Protected MustOverride Function InternalRemoveAt(ByVal index As Integer) As Boolean Implements NonThreadSafeView(Of T).InternalRemoveAt
    Protected MustOverride Function InternalRemove(ByVal item As T) As Boolean Implements NonThreadSafeView(Of T).InternalRemove
    Protected MustOverride Function InternalRemoveIdentical(ByVal item As T) As Integer Implements NonThreadSafeView(Of T).InternalRemoveIdentical
    Protected MustOverride Function InternalClear() As Boolean Implements NonThreadSafeView(Of T).InternalClear
    ''' <summary>
    ''' The range members come as generic and non-generic IEnumerable overloads and carry no
    ''' Implements clause, so they stay apart from NonThreadSafeView(Of T). A derived class must
    ''' override all six.
    ''' </summary>
    Protected MustOverride Sub InternalInsertRange(ByVal index As Integer, ByVal items As System.Collections.Generic.IEnumerable(Of T))
    Protected MustOverride Sub InternalInsertRange(ByVal index As Integer, ByVal items As System.Collections.IEnumerable)
    Protected MustOverride Sub InternalAddRange(ByVal items As System.Collections.Generic.IEnumerable(Of T))
    Protected MustOverride Sub InternalAddRange(ByVal items As System.Collections.IEnumerable)
    Protected MustOverride Sub InternalRemoveRange(ByVal items As System.Collections.Generic.IEnumerable(Of T))
    Protected MustOverride Sub InternalRemoveRange(ByVal items As System.Collections.IEnumerable)
    ''' <summary>
    ''' Wiring and unwiring the internal list are Public and abstract. This class only declares
    ''' them, so the derived view decides when they run.
    ''' </summary>
    Public MustOverride Sub WireInternalList()
    Public MustOverride Sub UnwireInternalList()
    ''' <summary>
    ''' These four implement the non-generic ISortingList members directly as Public overrides.
    ''' Because BeginUpdatingItems returns an IDisposable, a caller can scope an update with Using.
    ''' </summary>
    Public MustOverride Sub BeginUpdate() Implements ISortingList.BeginUpdate
    Public MustOverride Sub EndUpdate() Implements ISortingList.EndUpdate
    Public MustOverride Function BeginUpdatingItems() As IDisposable Implements ISortingList.BeginUpdatingItems
    Public MustOverride Sub Reset() Implements ISortingList.Reset
    ''' <summary>
    ''' Sorting is declared as capability flags, the current sort state, and three InternalApplySort
    ''' overloads. The overloads take no arguments, one property with a direction, or a
    ''' ListSortDescriptionCollection.
    ''' </summary>
    Protected MustOverride ReadOnly Property InternalSupportsSorting() As Boolean Implements NonThreadSafeView(Of T).InternalSupportsSorting
    Protected MustOverride ReadOnly Property InternalSupportsAdvancedSorting() As Boolean Implements NonThreadSafeView(Of T).InternalSupportsAdvancedSorting
    Protected MustOverride ReadOnly Property InternalIsSorted() As Boolean Implements NonThreadSafeView(Of T).InternalIsSorted
    Protected MustOverride ReadOnly Property InternalSortProperty() As PropertyDescriptor Implements NonThreadSafeView(Of T).InternalSortProperty
    Protected MustOverride ReadOnly Property InternalSortDirection() As ListSortDirection Implements NonThreadSafeView(Of T).InternalSortDirection
    Protected MustOverride ReadOnly Property InternalSortDescriptions() As ListSortDescriptionCollection Implements NonThreadSafeView(Of T).InternalSortDescriptions
    Protected MustOverride Sub InternalApplySort() Implements NonThreadSafeView(Of T).InternalApplySort
    Protected MustOverride Sub InternalApplySort(ByVal [property] As PropertyDescriptor, ByVal direction As ListSortDirection) Implements NonThreadSafeView(Of T).InternalApplySort
    Protected MustOverride Sub InternalApplySort(ByVal sorts As ListSortDescriptionCollection) Implements NonThreadSafeView(Of T).InternalApplySort
    Protected MustOverride Sub InternalRemoveSort() Implements NonThreadSafeView(Of T).InternalRemoveSort
    ''' <summary>
    ''' A filter can be set in three ways: FilterDefinition, FilterPredicate or the Filter string.
    ''' InternalHasFilter, InternalHasFilteredItems and InternalIsFiltered have no Implements
    ''' clause.
    ''' </summary>
    Protected MustOverride ReadOnly Property InternalSupportsFiltering() As Boolean Implements NonThreadSafeView(Of T).InternalSupportsFiltering
    Protected MustOverride Property InternalFilterDefinition() As FilterDefinition(Of T) Implements NonThreadSafeView(Of T).InternalFilterDefinition
    Protected MustOverride Property InternalFilterPredicate() As Predicate(Of T) Implements NonThreadSafeView(Of T).InternalFilterPredicate
    Protected MustOverride ReadOnly Property InternalHasFilter() As Boolean
    Protected MustOverride ReadOnly Property InternalHasFilteredItems() As Boolean
    Protected MustOverride ReadOnly Property InternalIsFiltered() As Boolean
    Protected MustOverride Property InternalFilter() As String Implements NonThreadSafeView(Of T).InternalFilter
    Protected MustOverride Sub InternalRemoveFilter() Implements NonThreadSafeView(Of T).InternalRemoveFilter
    ''' <summary>
    ''' InternalFind takes a PropertyDescriptor and a key and returns an Integer position.
    ''' </summary>
    Protected MustOverride ReadOnly Property InternalSupportsSearching() As Boolean Implements NonThreadSafeView(Of T).InternalSupportsSearching
    Protected MustOverride Function InternalFind(ByVal [property] As PropertyDescriptor, ByVal key As Object) As Integer Implements NonThreadSafeView(Of T).InternalFind
    ''' <summary>
    ''' Of the new-line members, only InternalAllowNew implements a NonThreadSafeView(Of T) member.
    ''' InternalCancelNew and InternalEndNew each come with and without an item index.
    ''' </summary>
    Protected MustOverride ReadOnly Property InternalNewLineAvailable() As Boolean
    Protected MustOverride Property InternalNewLineItem() As T
    Protected MustOverride ReadOnly Property InternalNewLineIndex() As Integer
    Protected MustOverride Property InternalAllowNew() As Boolean Implements NonThreadSafeView(Of T).InternalAllowNew
    Protected MustOverride Function InternalAddNew() As T
    Protected MustOverride Function InternalAddNew(ByVal item As T) As T
    Protected MustOverride Sub InternalCancelNew(ByVal itemIndex As Integer)
    Protected MustOverride Sub InternalCancelNew()
    Protected MustOverride Sub InternalEndNew(ByVal itemIndex As Integer)
    Protected MustOverride Sub InternalEndNew()

#End Region

End Class
