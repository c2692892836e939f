Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.ComponentModel


''' <summary>
''' Handler is the wrapper's own delegate, not the subscriber's. Target gives Nothing once the
''' subscriber is no longer alive.
''' </summary>
Public Interface IWeakEventInterface(Of E As EventArgs)
	Inherits IDisposable

	ReadOnly Property Handler() As EventHandler(Of E)
	ReadOnly Property Target() As Object
	''' <summary>
	''' True when the handler's target is the given object, or the given object is the wrapper itself.
	''' </summary>
	Function IsTarget(ByVal target As Object) As Boolean
End Interface

''' <summary>
''' List-changed counterpart of the generic weak event interface.
''' </summary>
Public Interface IWeakListChangedEventInterface
	Inherits IDisposable

	ReadOnly Property Handler() As ListChangedEventHandler
	ReadOnly Property Target() As Object
	Function IsTarget(ByVal target As Object) As Boolean
End Interface

''' <summary>
''' Property-changed counterpart of the generic weak event interface.
''' </summary>
Public Interface IWeakPropertyChangedEventInterface
	Inherits IDisposable

	ReadOnly Property Handler() As PropertyChangedEventHandler
	ReadOnly Property Target() As Object
	Function IsTarget(ByVal target As Object) As Boolean
End Interface
