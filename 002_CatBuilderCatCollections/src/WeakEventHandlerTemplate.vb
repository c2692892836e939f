' Raises an event to subscribers without keeping them alive. WeakEventHandler(Of E) stores one
' WeakTarget per AddHandler call, and RaiseEvent invokes each wrapper's Handler. For an instance
' method, the wrapper keeps only a weak handle to the subscriber plus an open delegate of the
' method, and it passes the subscriber in as the first argument at call time. When a raise finds
' the subscriber collected, the wrapper hands its own delegate to the unregister callback, the
' owner's RemoveHandler, and drops out of the list. All list access happens under SyncLock Me.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Windows
Imports System.Reflection


Public Class WeakTarget(Of T As Class, E As EventArgs)
	Implements IWeakEventInterface(Of E)

	Public Sub New(ByVal handler As EventHandler(Of E), ByVal unregister As UnregisterCallback(Of E))
		_Target = New WeakHandle(handler.Target)
		' A Shared method has no subscriber to hold weakly, so the handler itself is kept and
		' called.
		If handler.Method.IsStatic Then
			_EventHandler = handler
			Exit Sub
		End If
		' With Nothing as the instance, CreateDelegate builds an open delegate whose first
		' parameter receives the instance, so no strong reference to the subscriber is stored; T
		' must be the method's declaring type.
		_OpenHandler = CType([Delegate].CreateDelegate(GetType(OpenEventHandler), Nothing, handler.Method), OpenEventHandler)
		_EventHandler = AddressOf Me.Invoke
		_Unregister = unregister
	End Sub

	Public ReadOnly Property Handler() As EventHandler(Of E) Implements IWeakEventInterface(Of E).Handler
		Get
			Return _EventHandler
		End Get
	End Property

	Public ReadOnly Property Target() As Object Implements IWeakEventInterface(Of E).Target
		Get
			If _Target Is Nothing Then Return Nothing

			Dim targetObject As Object = _Target.Target

			If _Target.IsAlive Then
				Return targetObject
			End If
			Return Nothing
		End Get
	End Property

	Public Overrides Function Equals(ByVal item As Object) As Boolean
		If _Target Is Nothing Then Return False
		Return _Target.Equals(item)
	End Function

	Public Sub Invoke(ByVal sender As Object, ByVal args As E)
		If _Target Is Nothing Then Exit Sub

		Dim targetObject As Object = _Target.Target

		If targetObject IsNot Nothing Then
			_OpenHandler(DirectCast(targetObject, T), sender, args)
		ElseIf _Unregister IsNot Nothing Then
			' _EventHandler's target is this wrapper, so RemoveHandler matches it through
			' IsTarget's Me test; clearing _Unregister keeps this to one call.
			_Unregister(_EventHandler)
			_Unregister = Nothing
		End If
	End Sub

	''' <summary>
	''' A dead wrapper unregisters with its own delegate, whose target is the wrapper itself.
	''' </summary>
	Public Function IsTarget(ByVal target As Object) As Boolean Implements IWeakEventInterface(Of E).IsTarget
		Return Object.ReferenceEquals(target, Me) OrElse Object.ReferenceEquals(target, Me.Target)
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		_Target.Dispose()
		_Target = Nothing
		_OpenHandler = Nothing
		_EventHandler = Nothing
		_Unregister = Nothing
		GC.SuppressFinalize(Me)
	End Sub


	Private _Target As WeakHandle
	Private _OpenHandler As OpenEventHandler
	Private _EventHandler As EventHandler(Of E)
	Private _Unregister As UnregisterCallback(Of E)

	Public Delegate Sub OpenEventHandler(ByVal this As T, ByVal sender As Object, ByVal args As E)

End Class

Public Class WeakEventHandler(Of E As EventArgs)
	Implements IDisposable

	Public Sub New()
		_Targets = New List(Of IWeakEventInterface(Of E))
	End Sub

	Public Sub [AddHandler](ByVal handler As EventHandler(Of E))
		SyncLock Me
			If _Targets Is Nothing Then Exit Sub
			Dim unregister As New UnregisterCallback(Of E)(AddressOf Me.[RemoveHandler])

			' The wrapper is closed over the method's declaring type at run time, since the open
			' delegate's first parameter must have that type.
			Dim ctor As ConstructorInfo = GetType(WeakTarget(Of ,)).MakeGenericType(handler.Method.DeclaringType, GetType(E)).GetConstructor(New Type() {GetType(EventHandler(Of E)), GetType(UnregisterCallback(Of E))})
			Dim open As IWeakEventInterface(Of E) = DirectCast(ctor.Invoke(New Object() {handler, unregister}), IWeakEventInterface(Of E))
			_Targets.Add(open)
		End SyncLock
	End Sub

	Public Sub [RemoveHandler](ByVal handler As EventHandler(Of E))
		SyncLock Me
			If _Targets Is Nothing Then Exit Sub

			Dim i As Integer
			For i = _Targets.Count - 1 To 0 Step -1
				Dim entry As IWeakEventInterface(Of E) = _Targets.Item(i)

				' A subscriber's handler matches by its target object, so every entry of that
				' subscriber is removed, whatever method it registered.
				If entry.IsTarget(handler.Target) Then
					_Targets.RemoveAt(i)
				End If
			Next
		End SyncLock
	End Sub

	Public Sub [RaiseEvent](ByVal sender As Object, ByVal args As E)
		SyncLock Me
			If _Targets Is Nothing Then Exit Sub

			' Iterating a snapshot lets a dead wrapper call RemoveHandler mid-loop; SyncLock is
			' reentrant on the same thread, so that call does not block.
			For Each entry As IWeakEventInterface(Of E) In _Targets.ToArray()
				entry.Handler.Invoke(sender, args)
			Next
		End SyncLock
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		SyncLock Me
			If _Targets IsNot Nothing Then
				For Each entry As IWeakEventInterface(Of E) In _Targets.ToArray()
					entry.Dispose()
				Next
				_Targets = Nothing
			End If
		End SyncLock
		GC.SuppressFinalize(Me)
	End Sub


	Private _Targets As List(Of IWeakEventInterface(Of E))
End Class
