' Delivers ListChanged notifications while holding subscribers only weakly.
' WeakListChangedEventHandler keeps a list of WeakListChangedTarget wrappers, one per AddHandler,
' and RaiseEvent calls each wrapper's Handler with the sender and ListChangedEventArgs. A wrapper
' around an instance method stores a weak handle and an open delegate, then supplies the live
' subscriber as the delegate's first argument. Once the subscriber has been collected, the next
' raise makes the wrapper call RemoveHandler with its own delegate, which removes it. Disposing
' the handler disposes every wrapper and turns later calls into no-ops.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.ComponentModel
Imports System.Windows
Imports System.Reflection
Imports System.Security.Permissions

Public Class WeakListChangedTarget(Of T As Class)
	Implements IWeakListChangedEventInterface

	Public Sub New(ByVal handler As ListChangedEventHandler, ByVal unregister As UnregisterListChangedCallback)
		_Target = New WeakHandle(handler.Target)
		' A Shared method has no subscriber to hold weakly, so the handler itself is kept and
		' called.
		If handler.Method.IsStatic Then
			_EventHandler = handler
			Exit Sub
		End If
		' The method is bound with no instance; T, the method's declaring type, becomes the
		' explicit first parameter, which Invoke fills in.
		_OpenHandler = CType([Delegate].CreateDelegate(GetType(OpenEventHandler), Nothing, handler.Method), OpenEventHandler)
		_EventHandler = AddressOf Me.Invoke
		_Unregister = unregister
	End Sub

	Public ReadOnly Property Handler() As ListChangedEventHandler Implements IWeakListChangedEventInterface.Handler
		Get
			Return _EventHandler
		End Get
	End Property

	Public ReadOnly Property Target() As Object Implements IWeakListChangedEventInterface.Target
		Get
			If _Target Is Nothing Then Return Nothing
			' Reading Target into a local first holds a strong reference while IsAlive is checked.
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

	Public Sub Invoke(ByVal sender As Object, ByVal args As ListChangedEventArgs)
		If _Target Is Nothing Then Exit Sub

		Dim targetObject As Object = _Target.Target

		If targetObject IsNot Nothing Then
			_OpenHandler(DirectCast(targetObject, T), sender, args)
		ElseIf _Unregister IsNot Nothing Then
			' Handing back _EventHandler, whose target is this wrapper, lets RemoveHandler
			' recognise the entry through IsTarget; _Unregister is cleared so it fires once.
			_Unregister(_EventHandler)
			_Unregister = Nothing
		End If
	End Sub

	''' <summary>
	''' A dead wrapper unregisters with its own delegate, whose target is the wrapper itself.
	''' </summary>
	Public Function IsTarget(ByVal target As Object) As Boolean Implements IWeakListChangedEventInterface.IsTarget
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
	Private _OpenHandler As OpenEventHandler ' could be a generic type based upon a derived Sender class
	Private _EventHandler As ListChangedEventHandler
	Private _Unregister As UnregisterListChangedCallback

	Public Delegate Sub OpenEventHandler(ByVal this As T, ByVal sender As Object, ByVal args As ListChangedEventArgs)

End Class

Public Class WeakListChangedEventHandler
	Implements IDisposable

	Public Sub New()
		_Targets = New List(Of IWeakListChangedEventInterface)
	End Sub

	Public Sub [AddHandler](ByVal handler As ListChangedEventHandler)
		SyncLock Me

			If _Targets Is Nothing Then Exit Sub
			Dim unregister As New UnregisterListChangedCallback(AddressOf Me.[RemoveHandler])

			' Reflection closes WeakListChangedTarget over the handler method's declaring type and
			' picks the (handler, unregister) constructor.
			Dim ctor As ConstructorInfo = GetType(WeakListChangedTarget(Of )).MakeGenericType(handler.Method.DeclaringType).GetConstructor(New Type() {GetType(ListChangedEventHandler), GetType(UnregisterListChangedCallback)})
			Dim open As IWeakListChangedEventInterface = DirectCast(ctor.Invoke(New Object() {handler, unregister}), IWeakListChangedEventInterface)
			_Targets.Add(open)
		End SyncLock
	End Sub

	Public Sub [RemoveHandler](ByVal handler As ListChangedEventHandler)
		SyncLock Me
			If _Targets Is Nothing Then Exit Sub

			Dim i As Integer
			' Counting down keeps the indexes of unvisited entries valid after each RemoveAt.
			For i = _Targets.Count - 1 To 0 Step -1
				Dim entry As IWeakListChangedEventInterface = _Targets.Item(i)
				If entry.IsTarget(handler.Target) Then
					_Targets.RemoveAt(i)
				End If
			Next
		End SyncLock
	End Sub

	Public Sub [RaiseEvent](ByVal sender As Object, ByVal args As ListChangedEventArgs)
		SyncLock Me
			If _Targets Is Nothing Then Exit Sub

			' ToArray snapshots the list, so a wrapper that removes itself during the loop,
			' through the lock reentered on the same thread, does not disturb iteration.
			For Each entry As IWeakListChangedEventInterface In _Targets.ToArray()
				entry.Handler.Invoke(sender, args)
			Next
		End SyncLock
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		SyncLock Me
			If _Targets IsNot Nothing Then
				For Each entry As IWeakListChangedEventInterface In _Targets.ToArray()
					entry.Dispose()
				Next

				_Targets = Nothing
			End If
		End SyncLock
		GC.SuppressFinalize(Me)
	End Sub


	Private _Targets As List(Of IWeakListChangedEventInterface)

End Class
