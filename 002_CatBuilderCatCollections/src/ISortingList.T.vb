' Declares the typed contract of a sortable, filterable binding list. It merges IBindingList(Of
' T), the untyped ISortingList and IDisposable with IComparer(Of T), so the list itself can
' compare two items. On top of that it adds typed events for committing and adding new items,
' lookups of identical items, a new-line item, and typed filtering by predicate or by filter
' definition.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.ComponentModel

Imports System.Collections.Generic


<CLSCompliant(True)> _
Public Interface ISortingList(Of T)
	Inherits IBindingList(Of T), IComparer(Of T), ISortingList, IDisposable

	Event CommittingNew(ByVal sender As Object, ByVal e As CommittingNewEventArgs(Of T))
	Event CommittedNew(ByVal sender As Object, ByVal e As T)
	Event AddingNew(ByVal sender As Object, ByVal e As SortingList(Of T).AddingNewItemEventArgs)
	''' <summary>
	''' ByRef parameters let a handler write an index, item or list back to whoever raises the
	''' event, and HandledEventArgs carries a Handled flag alongside.
	''' </summary>
	Event HandleIndexOfIdentical(ByRef index As Integer, ByVal item As T, ByVal e As HandledEventArgs)
	Event HandleGetIdentical(ByRef returnItem As T, ByVal item As T, ByVal e As HandledEventArgs)
	Event HandleGetIdenticals(ByRef items As IList(Of T), ByVal item As T, ByVal e As HandledEventArgs)

	Function IndexOfIdentical(ByVal item As T) As Integer
	Function ContainsIdentical(ByVal item As T) As Boolean
	Function GetIdentical(ByVal item As T) As T
	Function GetIdenticals(ByVal item As T) As IList(Of T)
	Function RemoveIdentical(ByVal item As T) As Integer
	Function Insert(ByVal index As Integer, ByVal item As T) As Integer
	Function Add(ByVal item As T) As Integer
	Overloads Function Swap(ByVal srcIndex As Integer, ByVal destItem As T) As T
	Overloads Function Swap(ByVal srcItem As T, ByVal destItem As T) As T
	Overloads Function UpdateItem(ByVal item As T) As Boolean
	Overloads Function AddSorted(ByVal value As T) As Integer
	''' <summary>
	''' RemoveAt, Remove and Clear report with a Boolean whether they changed the list.
	''' </summary>
	Shadows Function RemoveAt(ByVal index As Integer) As Boolean
	Shadows Function Remove(ByVal item As T) As Boolean
	Shadows Function Clear() As Boolean

	Property FilterPredicate() As Predicate(Of T)
	Property FilterDefinition() As FilterDefinition(Of T)
	Property NewLineItem() As T

	Function IsItemFiltered(ByVal item As T) As Boolean
	Function AddNew() As T
	Function AddNew(ByVal Item As T) As T

End Interface
