Imports System.Collections.Specialized
Imports System.ComponentModel

Partial Public Class ObservingCollection(Of T)
	
	''' <summary>
	''' Modify: a deferred change to apply to the list. Event: a held-back notice to raise.
	''' </summary>
	Private Enum ModificationType
		Modify
		[Event]
	End Enum
	
	Private Enum ModificationAction
		Ignore
		Add
		Insert
		AddRange
		InsertRange
		Replace
		Move
		Remove
		RemoveRange
	End Enum
	
	''' <summary>
	''' Applies one deferred change to the wrapped collection. A cached Clear maps to Ignore in
	''' GetAction and is applied here as a Clear.
	''' </summary>
	Private Sub ProcessModify(e As NotifyCollectionChangedEventArgs)
		Select Case GetAction(e)
			Case ModificationAction.Add
				AddValue(e.NewItems(0))
			Case ModificationAction.Insert
				InsertValue(e.NewStartingIndex, e.NewItems(0))
			Case ModificationAction.AddRange
				AddRangeValue(e.NewItems)
			Case ModificationAction.InsertRange
				InsertRangeValue(e.NewStartingIndex, e.NewItems)
			Case ModificationAction.Replace
				Dim index As Integer = IndexOfValue(e.OldItems(0))
				If index <> -1 Then
					_Collection(index) = DirectCast(e.NewItems(0), T)
				End If
			Case ModificationAction.Move
				MoveValue(e.NewItems(0), e.NewStartingIndex)
			Case ModificationAction.Remove
				RemoveValue(e.OldItems(0))
			Case ModificationAction.RemoveRange
				RemoveRangeValue(e.OldItems)
			Case ModificationAction.Ignore
				If e.Action = NotifyCollectionChangedAction.Reset Then
					_Collection.Clear()
				End If
		End Select
	End Sub
	
	Private Function IndexOfValue(item As Object) As Integer
		Return IndexOf1(item)
	End Function
	
	''' <summary>
	''' InsertValue, AddValue and RemoveValue act on the wrapped collection directly, so a
	''' replayed change is not cached again.
	''' </summary>
	Private Sub InsertValue(index As Integer, item As Object)
		If TypeOf (item) Is T Then
			_Collection.Insert(index, DirectCast(item, T))
		End If
	End Sub
	
	Private Sub AddValue(item As Object)
		If TypeOf (item) Is T Then
			_Collection.Add(DirectCast(item, T))
		End If
	End Sub
	
	Private Sub RemoveValue(item As Object)
		If TypeOf (item) Is T Then
			_Collection.Remove(DirectCast(item, T))
		End If
	End Sub
	
	''' <summary>
	''' Subscribes HandlePropertyChangedEvents to the items as they come and go. A Reset carries no
	''' old items, so every wired item is let go and the current items are wired again.
	''' </summary>
	Private Sub WireItems(e As NotifyCollectionChangedEventArgs)
		Dim isReset As Boolean = (e.Action = NotifyCollectionChangedAction.Reset)
		Dim oldItems As IList = If(isReset, _WiredItems.ToArray(), e.OldItems)
		Dim newItems As IList = If(isReset, _Collection.ToArray(), e.NewItems)
		
		If oldItems IsNot Nothing Then
			For Each item As Object In oldItems
				If TypeOf (item) Is INotifyPropertyChanged AndAlso _WiredItems.Remove(DirectCast(item, T)) Then
					RemoveHandler DirectCast(item, INotifyPropertyChanged).PropertyChanged, AddressOf HandlePropertyChangedEvents
				End If
			Next
		End If
		If newItems IsNot Nothing Then
			For Each item As Object In newItems
				If TypeOf (item) Is INotifyPropertyChanged Then
					_WiredItems.Add(DirectCast(item, T))
					AddHandler DirectCast(item, INotifyPropertyChanged).PropertyChanged, AddressOf HandlePropertyChangedEvents
				End If
			Next
		End If
	End Sub
	Private _WiredItems As New List(Of T)
	
End Class
