' Groups several IDisposable objects so one Dispose call disposes each of them in array order.
' Later Dispose calls do nothing, and there is no finalizer.
Imports FCL = System.Collections.Generic

Public Class DisposableArray
    Implements IDisposable

    Private _isDisposed As Boolean = False
    Private _items() As IDisposable

    Public Sub New(ByVal ParamArray __items() As IDisposable)
        _items = __items
    End Sub

    Public Sub New(ByVal __items As FCL.List(Of IDisposable))
        _items = __items.ToArray
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If _isDisposed = False Then
            ' When disposing is False, the items are dropped without being disposed.
            If disposing AndAlso _items IsNot Nothing Then
                For Each item In _items
                    item.Dispose()
                Next
            End If
            _items = Nothing
        End If
        _isDisposed = True
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
