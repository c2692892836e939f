Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.ComponentModel

Imports System.Collections.Generic


''' <summary>
''' Joins list-changed events, item-changed events, sortable and filterable views, and
''' cancellable new-item support into one contract.
''' </summary>
<CLSCompliant(True)> _
Public Interface ISortingList
	Inherits IAdvancedListChangedEvents, IRaiseItemChangedEvents, _
	IPartialBindingListView, ICancelAddNew

	''' <summary>
	''' Summary of AllowAdd.
	''' </summary>
	''' <value>Are items allowed to be inserted into this list?</value>
	''' <remarks>There are a few cases where a fixed-size list should be given out instead
	''' of a resizable one, but they should be very few and far-between.</remarks>
	Property AllowAdd() As Boolean

	''' <summary>
	''' Summary of AllowEdit.
	''' </summary>
	''' <value>Are items editable in this list?</value>
	Property AllowEdit() As Boolean

	''' <summary>
	''' Summary of AllowRemove.
	''' </summary>
	''' <value>Are items allowed to be removed from the list?</value>
	Property AllowRemove() As Boolean

	''' <summary>
	''' Get/Set whether the list should be kept in sorted order.
	''' </summary>
	Property KeepSorted() As Boolean

	''' <summary>
	''' Get/Set whether the list should be kept filtered.
	''' </summary>
	Property KeepFiltered() As Boolean

	''' <summary>
	''' Get/Set whether the list should be kept both sorted and filtered.
	''' </summary>
	Property KeepSortedAndFiltered() As Boolean

	''' <summary>
	''' Summary of RaiseListChangedEvents.
	''' </summary>
	''' <remarks>True if the car should raise the List Changed events, false if it shouldn't.</remarks>
	Property RaiseListChangedEvents() As Boolean

	''' <summary>
	''' Update an irem at the provided index. Like the IndexOf method, this will be a zero-based index.
	''' </summary>
	Function UpdateItem(ByVal index As Integer) As Boolean

	''' <summary>
	''' Move the item within the list (without affecting sort positions).
	''' </summary>
	Function Move(ByVal srcIndex As Integer, ByVal destIndex As Integer) As Boolean

	''' <summary>
	''' Swap the items within the list (without affecting sort positions).
	''' </summary>
	Function Swap(ByVal srcIndex As Integer, ByVal destIndex As Integer) As Boolean

	Function AddSorted(ByVal value As Object) As Integer


	''' <summary>
	''' Returns if the filtering is in effect. If false, then either nothing is
	''' behing the filter, meaning no values match it, or the Filter Definition has
	''' actually been set.
	''' </summary>
	''' <remarks>Implementors should add a keyword to Friend the Filtered property accepting a bool value to deactivate it.</remarks>
	ReadOnly Property IsFiltered() As Boolean

	''' <summary>
	''' If the filter definition has been set, returns true. If false, indicates
	''' a Filter can be set (ex. the PredicateDefinition will not work with
	''' a string Filter, so set Clear the PredicateDefinition and set the Filter
	''' string).
	''' </summary>
	ReadOnly Property HasFilter() As Boolean

	''' <summary>
	''' Whether any items are currently held back by the filter.
	''' </summary>
	ReadOnly Property HasFilteredItems() As Boolean

	''' <summary>
	''' Get a value indicating whether there is a New Line available for adding.
	''' </summary>
	ReadOnly Property NewLineAvailable() As Boolean

	''' <summary>
	''' Get the index of the New Line item in the list.
	''' </summary>
	ReadOnly Property NewLineIndex() As Integer

	''' <summary>
	''' Summary of AllowNew.
	''' </summary>
	''' <value>Are items allowed to be inserted into this list?</value>
	''' <remarks>
	''' All lists do not necessarily support adding items after binding them to 
	''' data controls.
	''' </remarks>

	Shadows Property AllowNew() As Boolean

	''' <summary>
	''' Returns an IDisposable to scope an update. BeginUpdating pairs BeginUpdate with a single
	''' EndUpdate on dispose.
	''' </summary>
	Function BeginUpdatingItems() As IDisposable

	''' <summary>
	''' Cancel a new item being added to a list.
	''' </summary>
	''' <remarks>
	''' <para>Calling AddNew adds an item to the DefaultItem (which is null default) to the list.
	''' This resets a buffer for referencing the item and calls the overridable DoDefaultItem method.
	''' This method is intended for data binding and better exactly describes the transaction that
	''' it works within.</para>
	''' </remarks>
	Overloads Sub CancelNew()

	''' <summary>
	''' End a new item being added to a list.
	''' </summary>
	''' <remarks>
	''' <para>Basically a holder for DoCommitNew. Like CancelNew, it defines a specific transaction
	''' on the list and is designed with data binding in mind.</para>
	''' </remarks>
	Overloads Sub EndNew()

	''' <summary>
	''' BeginUpdating calls this when constructed and calls EndUpdate when disposed.
	''' </summary>
	Sub BeginUpdate()

	Sub EndUpdate()

	''' <summary>
	''' Renew's the list, rebuilding the cache and preserving states.
	''' </summary>
	Sub Reset()

End Interface
