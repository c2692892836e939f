' Event data for a new item being committed: the item and a Cancel flag, both public, writable
' fields.
Option Strict On
Option Explicit On
Option Infer Off

Imports System

<CLSCompliant(True)> _
Public Class CommittingNewEventArgs(Of T)
	Inherits EventArgs

	Public Item As T
	Public Cancel As Boolean

	Public Sub New(ByVal __item As T, ByVal __cancel As Boolean)
		Item = __item
		Cancel = __cancel
	End Sub

End Class
