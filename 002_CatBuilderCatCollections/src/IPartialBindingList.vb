Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel


<CLSCompliant(True)> _
Public Interface IPartialBindingList

	''' <summary>
	''' Sorts the list, and then sets the state as being sorted.
	''' </summary>
	''' <param name="descriptor">Property to sort by.</param>
	''' <param name="direction">Sort direction.</param>
	Sub ApplySort(ByVal descriptor As System.ComponentModel.PropertyDescriptor, ByVal direction As System.ComponentModel.ListSortDirection)

	''' <summary>
	''' Returns Object. ISortingList(Of T) also declares a typed AddNew returning T.
	''' </summary>
	Function AddNew() As Object

	''' <summary>
	''' Get if items can be inserted in this list without being accessed.
	''' </summary>
	''' <value>Are items allowed to be inserted afer the list is bound to a UI?</value>
	''' <remarks>
	''' All lists do not necessarily support adding items after binding them to 
	''' data controls.
	''' </remarks>
	ReadOnly Property AllowNew() As Boolean

	''' <summary>
	''' Get if the list current is sorted.
	''' </summary>
	ReadOnly Property IsSorted() As Boolean

	''' <summary>
	''' Sort direction and property describe the sort in force. They matter only when IsSorted
	''' is True.
	''' </summary>
	ReadOnly Property SortDirection() As System.ComponentModel.ListSortDirection

	ReadOnly Property SortProperty() As System.ComponentModel.PropertyDescriptor

	''' <summary>
	''' These three flags let a consumer check for change notification, searching and sorting
	''' before calling the related members.
	''' </summary>
	ReadOnly Property SupportsChangeNotification() As Boolean

	ReadOnly Property SupportsSearching() As Boolean

	ReadOnly Property SupportsSorting() As Boolean

	''' <summary>
	''' The stored filter string.
	''' </summary>
	''' <value>Set's or gets the stored filter string.  Requires SupportsFiltering to be true.</value>
	''' <remarks>
	''' <para>Accessors are not implemented on the parent class, but enforced by throwing an exception if SupportsFiltering is false.</para>
	''' <para>Use RemoveFilters instead of setting this to String.Empty.</para>
	''' <para>See each implementation on the expected format.</para>
	''' </remarks>
	''' <exception cref="NotSupportedException">Will be thrown in either the setter or getter if SupportsFiltering is false.</exception>
	''' <exception cref="ArgumentException">Will be thrown in the setter if the filter cannot be applied.</exception>
	''' <include file='Comments.xml' path='CodeComments/Properties/Property[@name="Filter"]/*' />
	Property Filter() As String

	Sub ApplySort()

	Sub RemoveSort()

	''' <summary>
	''' Returns an Integer index for the first item whose property matches key.
	''' </summary>
	Function Find(ByVal [property] As System.ComponentModel.PropertyDescriptor, ByVal key As Object) As Integer

End Interface
