' Declares a generic binding list that joins IList(Of T), the partial binding-list members and the
' ListChanged event, and adds range insert, add and remove, each in a typed and an untyped
' enumerable form.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel


<CLSCompliant(True)> _
Public Interface IBindingList(Of T)
	Inherits IPartialBindingList, IList(Of T), IListChangedEvents

	Sub InsertRange(ByVal index As Integer, ByVal items As IEnumerable(Of T))
	Sub InsertRange(ByVal index As Integer, ByVal items As System.Collections.IEnumerable)
	Sub AddRange(ByVal items As IEnumerable(Of T))
	Sub AddRange(ByVal items As System.Collections.IEnumerable)
	Sub RemoveRange(ByVal items As IEnumerable(Of T))
	Sub RemoveRange(ByVal items As System.Collections.IEnumerable)

End Interface
