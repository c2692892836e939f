' Holds PropertyChanged subscribers weakly, so subscribing does not keep them alive. Each
' AddHandler wraps the handler in a WeakPropertyChangedTarget built by reflection for the method's
' declaring type, and RaiseEvent walks a snapshot of the wrappers and calls their Handler. While
' its subscriber lives, an instance-method wrapper forwards to it through an open delegate; once
' the subscriber is collected, the wrapper asks the owner's RemoveHandler to drop it. Count and
' IsEmpty report how many wrappers remain, dead ones included until a raise removes them.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.ComponentModel
Imports System.Windows
Imports System.Reflection
Imports System.Security.Permissions

Public Class WeakPropertyChangedTarget(Of T As Class)
	Implements IWeakPropertyChangedEventInterface

	Public Sub New(ByVal handler As PropertyChangedEventHandler, ByVal unregister As UnregisterPropertyChangedCallback)
		_Target = New WeakHandle(handler.Target)
		' A Shared method has no subscriber to hold weakly, so the handler itself is kept and
		' called.
		If handler.Method.IsStatic Then
			_EventHandler = handler
			Exit Sub
		End If
		' Passing Nothing as the instance makes the delegate open: its first parameter, typed T,
		' takes the subscriber on each call instead of capturing it.
		_OpenHandler = CType([Delegate].CreateDelegate(GetType(OpenEventHandler), Nothing, handler.Method), OpenEventHandler)
		_EventHandler = AddressOf Me.Invoke
		_Unregister = unregister
	End Sub

	Public ReadOnly Property Handler() As PropertyChangedEventHandler Implements IWeakPropertyChangedEventInterface.Handler
		Get
			Return _EventHandler
		End Get
	End Property

	Public ReadOnly Property Target() As Object Implements IWeakPropertyChangedEventInterface.Target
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

	Public Sub Invoke(ByVal sender As Object, ByVal args As PropertyChangedEventArgs)
		If _Target Is Nothing Then Exit Sub

		Dim targetObject As Object = _Target.Target

		If targetObject IsNot Nothing Then
			' The subscriber is still alive, so the original method runs on it with the unchanged
			' sender and args.
			_OpenHandler(DirectCast(targetObject, T), sender, args)
		ElseIf _Unregister IsNot Nothing Then
			' Since _EventHandler points at this wrapper's Invoke, RemoveHandler finds the entry
			' by IsTarget's Me comparison; nulling _Unregister prevents a second request.
			_Unregister(_EventHandler)
			_Unregister = Nothing
		End If
	End Sub

	''' <summary>
	''' A dead wrapper unregisters with its own delegate, whose target is the wrapper itself.
	''' </summary>
	Public Function IsTarget(ByVal target As Object) As Boolean Implements IWeakPropertyChangedEventInterface.IsTarget
		Return Object.ReferenceEquals(target, Me) OrElse Object.ReferenceEquals(target, Me.Target)
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		' After Dispose the wrapper's fields are Nothing, so Invoke and Target return at their
		' _Target check and Equals returns False.
		_Target.Dispose()
		_Target = Nothing
		_OpenHandler = Nothing
		_EventHandler = Nothing
		_Unregister = Nothing
		GC.SuppressFinalize(Me)
	End Sub


	Private _Target As WeakHandle
	Private _OpenHandler As OpenEventHandler ' could be a generic type based upon a derived Sender class
	Private _EventHandler As PropertyChangedEventHandler
	Private _Unregister As UnregisterPropertyChangedCallback

	Public Delegate Sub OpenEventHandler(ByVal this As T, ByVal sender As Object, ByVal args As PropertyChangedEventArgs)

End Class

Public Class WeakPropertyChangedEventHandler
	Implements IDisposable

	Public Sub New()
		_Targets = New List(Of IWeakPropertyChangedEventInterface)
	End Sub

	Public ReadOnly Property IsEmpty() As Boolean
		Get
			' IsEmpty goes through Count, so it reads under the same lock.
			Return Me.Count = 0
		End Get
	End Property

	Public ReadOnly Property Count() As Integer
		Get
			SyncLock Me
				Return _Targets.Count
			End SyncLock
		End Get
	End Property

	Public Sub [AddHandler](ByVal handler As PropertyChangedEventHandler)
		SyncLock Me

			If _Targets Is Nothing Then Exit Sub
			Dim unregister As New UnregisterPropertyChangedCallback(AddressOf Me.[RemoveHandler])

			' The generic wrapper is closed over the handler method's declaring type, matching the
			' open delegate's first parameter, and reflection invokes its two-argument
			' constructor.
			Dim ctor As ConstructorInfo = GetType(WeakPropertyChangedTarget(Of )).MakeGenericType(handler.Method.DeclaringType).GetConstructor(New Type() {GetType(PropertyChangedEventHandler), GetType(UnregisterPropertyChangedCallback)})
			Dim open As IWeakPropertyChangedEventInterface = DirectCast(ctor.Invoke(New Object() {handler, unregister}), IWeakPropertyChangedEventInterface)
			_Targets.Add(open)
		End SyncLock
	End Sub

	Public Sub [RemoveHandler](ByVal handler As PropertyChangedEventHandler)
		SyncLock Me
			If _Targets Is Nothing Then Exit Sub

			Dim i As Integer
			For i = _Targets.Count - 1 To 0 Step -1
				Dim entry As IWeakPropertyChangedEventInterface = _Targets.Item(i)
				' The match is by subscriber object, so all entries from that subscriber are
				' removed, whichever of its methods they wrap.
				If entry.IsTarget(handler.Target) Then
					_Targets.RemoveAt(i)
				End If
			Next
		End SyncLock
	End Sub

	Public Sub [RaiseEvent](ByVal sender As Object, ByVal args As PropertyChangedEventArgs)
		SyncLock Me
			If _Targets Is Nothing Then Exit Sub

			For Each entry As IWeakPropertyChangedEventInterface In _Targets.ToArray()
				entry.Handler.Invoke(sender, args)
			Next
		End SyncLock
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		SyncLock Me
			If _Targets IsNot Nothing Then
				For Each entry As IWeakPropertyChangedEventInterface In _Targets.ToArray()
					entry.Dispose()
				Next

				_Targets = Nothing
			End If
		End SyncLock
		GC.SuppressFinalize(Me)
	End Sub


	Private _Targets As List(Of IWeakPropertyChangedEventInterface)

End Class
