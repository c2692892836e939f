' Declares views over a list that carry a ReadWriteLocker and an ISynchronizeInvoke target thread.
' The generic view repeats the operations of ISortingList(Of T) under Internal-prefixed names with
' the same parameter and return types. These cover counts and items, identical-item lookups,
' insert, add, swap, move, update, remove, sorting, filtering and search, plus settings for
' buffering changes and committing the new line.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel

''' <summary>
''' Wraps an object around a ReadWriteLocker object
''' </summary>
<CLSCompliant(True)> _
Public Interface NonThreadSafeView

	''' <summary>
	''' The reader/writer lock the view carries, typed as the concrete ReadWriteLocker rather than
	''' an interface.
	''' </summary>
	Property Lock() As ReadWriteLocker

	''' <summary>
	''' ISynchronizeInvoke is the standard interface for checking whether a call needs marshalling
	''' and running a delegate through Invoke or BeginInvoke.
	''' </summary>
	Property ThreadToRunOn() As ISynchronizeInvoke

End Interface

<CLSCompliant(True)> _
Public Interface NonThreadSafeView(Of T)
	Inherits NonThreadSafeView
	Property InternalBufferChanges() As Boolean
	Property InternalBufferInternalChanges() As Boolean
	Property InternalKeepSorted() As Boolean
	Property InternalKeepFiltered() As Boolean
	Property InternalKeepSortedAndFiltered() As Boolean
	ReadOnly Property InternalSupportsChangeNotification() As Boolean
	ReadOnly Property InternalRaisesItemChangedEvents() As Boolean
	Property InternalAllowAdd() As Boolean
	Property InternalAllowEdit() As Boolean
	Property InternalAllowRemove() As Boolean
	Property InternalNewLineValidToCommit() As Boolean

	ReadOnly Property InternalCount() As Integer
	''' <summary>
	''' As the Default property, InternalItem lets a view be indexed directly, as view(i).
	''' </summary>
	Default Property InternalItem(ByVal index As Integer) As T
	Property InternalAllowNew() As Boolean
	Function InternalIndexOf(ByVal item As T) As Integer
	Function InternalIsItemFiltered(ByVal item As T) As Boolean
	Function InternalContains(ByVal item As T) As Boolean
	Function InternalIndexOfIdentical(ByVal item As T) As Integer
	Function InternalConatainsIdentical(ByVal item As T) As Boolean
	Function InternalGetIdentical(ByVal item As T) As T
	Function InternalGetIdenticals(ByVal item As T) As IList(Of T)
	Function InternalInsert(ByVal index As Integer, ByVal item As T) As Integer
	Function InternalAdd(ByVal item As T) As Integer
	Function InternalAddSorted(ByVal item As T) As Integer
	''' <summary>
	''' Three Swap forms: two indexes returning a Boolean, or an index or item plus a destination
	''' item returning T, matching the Swap overloads of ISortingList and ISortingList(Of T).
	''' </summary>
	Function InternalSwap(ByVal srcIndex As Integer, ByVal destIndex As Integer) As Boolean
	Function InternalSwap(ByVal srcIndex As Integer, ByVal destItem As T) As T
	Function InternalSwap(ByVal srcItem As T, ByVal destItem As T) As T
	Function InternalMove(ByVal srcIndex As Integer, ByVal destIndex As Integer) As Boolean
	Function InternalUpdateItem(ByVal item As T) As Boolean
	Function InternalUpdateItem(ByVal index As Integer) As Boolean
	Function InternalRemoveAt(ByVal index As Integer) As Boolean
	Function InternalRemove(ByVal item As T) As Boolean
	Function InternalRemoveIdentical(ByVal item As T) As Integer
	Function InternalClear() As Boolean
	ReadOnly Property InternalSupportsSorting() As Boolean
	ReadOnly Property InternalSupportsAdvancedSorting() As Boolean
	ReadOnly Property InternalIsSorted() As Boolean
	ReadOnly Property InternalSortProperty() As PropertyDescriptor
	ReadOnly Property InternalSortDirection() As ListSortDirection
	ReadOnly Property InternalSortDescriptions() As ListSortDescriptionCollection
	Sub InternalApplySort()
	Sub InternalApplySort(ByVal [property] As PropertyDescriptor, ByVal direction As ListSortDirection)
	Sub InternalApplySort(ByVal sorts As ListSortDescriptionCollection)
	Sub InternalRemoveSort()
	ReadOnly Property InternalSupportsFiltering() As Boolean
	''' <summary>
	''' A filter can be given three ways, as a FilterDefinition, a predicate or a string, matching
	''' the FilterDefinition, FilterPredicate and Filter properties of the sorting list interfaces.
	''' </summary>
	Property InternalFilterDefinition() As FilterDefinition(Of T)
	Property InternalFilterPredicate() As Predicate(Of T)
	Property InternalFilter() As String
	Sub InternalRemoveFilter()
	ReadOnly Property InternalSupportsSearching() As Boolean
	Function InternalFind(ByVal [property] As PropertyDescriptor, ByVal [key] As Object) As Integer

End Interface
