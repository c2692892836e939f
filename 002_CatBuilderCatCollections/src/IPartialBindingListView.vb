Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel


''' <summary>
''' Extends the partial binding list with sorting on several properties at once and with
''' filtering.
''' </summary>
<CLSCompliant(True)> _
Public Interface IPartialBindingListView
	Inherits IPartialBindingList

	''' <summary>
	''' Sorts the list on more than one property, in either ascending or
	''' descending order based on the provided sort List Descriptions.
	''' </summary>
	''' <param name="sorts">A collection of Sort Descriptions to sort this list on.</param>
	Overloads Sub ApplySort(ByVal sorts As System.ComponentModel.ListSortDescriptionCollection)

	''' <summary>
	''' Gets the Sort Descriptions by which this list is sorted.
	''' </summary>
	ReadOnly Property SortDescriptions() As System.ComponentModel.ListSortDescriptionCollection

	''' <summary>
	''' Get if the list supports sorting on more than one property.
	''' </summary>
	ReadOnly Property SupportsAdvancedSorting() As Boolean

	''' <summary>
	''' Gets if the object supports filtering.
	''' </summary>
	ReadOnly Property SupportsFiltering() As Boolean

	''' <summary>
	''' Removes any filtering from the list.
	''' </summary>
	Sub RemoveFilter()

End Interface
