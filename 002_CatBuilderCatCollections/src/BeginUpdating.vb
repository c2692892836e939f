' Wraps an ISortingList update batch as IDisposable: the constructor calls BeginUpdate, the first
' Dispose calls EndUpdate, and later Dispose calls do nothing.
Option Strict On
Option Explicit On
Option Infer Off

Imports System


Friend Class BeginUpdating
	Implements IDisposable

	Public Sub New(ByVal __items As ISortingList)
		__items.BeginUpdate()
		_Items = __items
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		If _Items IsNot Nothing Then
			_Items.EndUpdate()
			_Items = Nothing
		End If
		GC.SuppressFinalize(Me)
	End Sub

	Private _Items As ISortingList
End Class
