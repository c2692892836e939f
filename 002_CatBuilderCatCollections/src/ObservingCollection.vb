' Wraps an ObservableCollection(Of T) and republishes its changes as CollectionChanged, per-index
' ListChanged and item PropertyChanged events, while letting callers hold back either the changes
' or the notices. Edits made through this class are pushed onto _Cache as Modify entries instead
' of applied while PreventChanges is held. While PreventEvents is held, OnCollectionChanged pushes
' notices onto the same cache as Event entries. Changes to the wrapped collection come back
' through HandleCollectionChangedEvents, which feeds OnCollectionChanged. When either counter
' drops to zero, ProcessCache replays the cache oldest first, and BeginUpdate/EndUpdate fold a
' batch of changes into one Reset.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

Partial Public Class ObservingCollection(Of T)
	Implements IBindingList
	Implements IList(Of T)
	Implements INotifyCollectionChanged
	Implements INotifyPropertyChanged
	
#Region "Inner Classes"
	
	''' <summary>
	''' Cache entry: a Modify entry describes a held-back edit to replay, and an Event entry a
	''' held-back notice to raise later.
	''' </summary>
	Private Class CachedModification
		Public Sub New(__type As ModificationType, __event As NotifyCollectionChangedEventArgs)
			_Type = __type
			_Event = __event
		End Sub
		
		Public ReadOnly Property Type As ModificationType
			Get
				Return _Type
			End Get
		End Property
		Private _Type As ModificationType
		
		Public ReadOnly Property [Event] As NotifyCollectionChangedEventArgs
			Get
				Return _Event
			End Get
		End Property
		Private _Event As NotifyCollectionChangedEventArgs
	End Class
	
	''' <summary>
	''' Holds PreventChanges from construction until Dispose, so edits made during a For Each are
	''' cached rather than applied to the collection being enumerated, and they replay when the loop
	''' disposes the enumerator.
	''' </summary>
	Private Class Enumerator
		Implements IEnumerator(Of T)
		
		Public Sub New(__collection As ObservingCollection(Of T), __enumerator As IEnumerator(Of T))
			__collection.PreventChanges = True
			_Collection = __collection
			_Enumerator = __enumerator
		End Sub
		
		Public ReadOnly Property Current As T Implements IEnumerator(Of T).Current
			Get
				Return _Enumerator.Current
			End Get
		End Property
		
		Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
			Get
				Return Current
			End Get
		End Property
		
		Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
			Return _Enumerator.MoveNext()
		End Function
		
		Public Sub Reset() Implements IEnumerator.Reset
			_Enumerator.Reset()
		End Sub
		
		Public Sub Dispose() Implements IDisposable.Dispose
			_Enumerator.Dispose()
			
			' _Collection is cleared after the first release, so a second Dispose cannot drop
			' another holder's PreventChanges count.
			If _Collection IsNot Nothing Then
				_Collection.PreventChanges = False
				_Collection = Nothing
			End If
			
			GC.SuppressFinalize(Me)
		End Sub
		
		Private _Collection As ObservingCollection(Of T)
		Private _Enumerator As IEnumerator(Of T)
	End Class
	
#End Region
	
	''' <summary>
	''' For Add, one item with NewStartingIndex -1 means Add and any other index means Insert, while
	''' several items give AddRange or InsertRange; Remove splits on the OldItems count the same
	''' way. An Add or Remove with zero items, a Reset, or any other action falls through to Ignore.
	''' </summary>
	Private Shared Function GetAction(e As NotifyCollectionChangedEventArgs) As ModificationAction
		Select Case e.Action
			Case NotifyCollectionChangedAction.Add
				If e.NewItems.Count = 1 Then
					If e.NewStartingIndex = -1 Then
						Return ModificationAction.Add
					Else
						Return ModificationAction.Insert
					End If
				ElseIf e.NewItems.Count > 1 Then
					If e.NewStartingIndex = -1 Then
						Return ModificationAction.AddRange
					Else
						Return ModificationAction.InsertRange
					End If
				End If
			Case NotifyCollectionChangedAction.Replace
				Return ModificationAction.Replace
			Case NotifyCollectionChangedAction.Move
				Return ModificationAction.Move
			Case NotifyCollectionChangedAction.Remove
				If e.OldItems.Count = 1 Then
					Return ModificationAction.Remove
				ElseIf e.OldItems.Count > 1 Then
					Return ModificationAction.RemoveRange
				End If
		End Select
		
		Return ModificationAction.Ignore
	End Function
	
	''' <summary>
	''' The GetCached helpers encode each held-back edit as notice args carrying the action, the
	''' items and, where known, the index; an index of -1 marks an append or an item found by value.
	''' </summary>
	Private Shared Function GetCachedInsert(index As Integer, item As T) As CachedModification
		Return New CachedModification(ModificationType.Modify, _
			New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, item, index))
	End Function
	
	Private Shared Function GetCachedAdd(item As T) As CachedModification
		Return New CachedModification(ModificationType.Modify, _
			New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, item))
	End Function
	
	''' <summary>
	''' Stores the item rather than its source index, with the old index left at -1, so the entry
	''' names what moves and where it goes.
	''' </summary>
	Private Shared Function GetCachedMove(item As T, newIndex As Integer) As CachedModification
		Return New CachedModification(ModificationType.Modify, _
			New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Move, item, newIndex, -1))
	End Function
	
	''' <summary>
	''' The args take the new item first, then the old one, so srcItem is the value to write and
	''' destItem the value it replaces.
	''' </summary>
	Private Shared Function GetCachedReplace(srcItem As T, destItem As T) As CachedModification
		Return New CachedModification(ModificationType.Modify, _
			New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Replace, srcItem, destItem, -1))
	End Function
	
	Private Shared Function GetCachedRemove(item As T) As CachedModification
		Return New CachedModification(ModificationType.Modify, _
			New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, item))
	End Function
	
	''' <summary>
	''' A cached Clear uses the Reset action but is a Modify entry, so it does not count as a held
	''' Reset notice.
	''' </summary>
	Private Shared Function GetCachedClear() As CachedModification
		Return New CachedModification(ModificationType.Modify, _
			New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
	End Function
	
	''' <summary>
	''' The range helpers cast to the non-generic IList that the args constructor needs; the callers
	''' pass a fresh List(Of T), which implements it.
	''' </summary>
	Private Shared Function GetCachedInsertRange(index As Integer, items As IList(Of T)) As CachedModification
		Return New CachedModification(ModificationType.Modify, _
			New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, DirectCast(items, IList), index))
	End Function
	
	Private Shared Function GetCachedAddRange(items As IList(Of T)) As CachedModification
		Return New CachedModification(ModificationType.Modify, _
			New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, DirectCast(items, IList)))
	End Function
	
	Private Shared Function GetCachedRemoveRange(items As IList(Of T)) As CachedModification
		Return New CachedModification(ModificationType.Modify, _
			New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, DirectCast(items, IList)))
	End Function
	
	Public Event ListChanged As System.ComponentModel.ListChangedEventHandler Implements System.ComponentModel.IBindingList.ListChanged
	Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	
	''' <summary>
	''' The sequence overloads copy the items into a new ObservableCollection, while the
	''' ObservableCollection overload wraps the given instance itself, so edits made to it directly
	''' still arrive here. Each overload ends with Wire.
	''' </summary>
	Public Sub New(Optional __supportListChangedEvents As Boolean = False)
		_Collection = New ObservableCollection(Of T)
		_SupportListChangedEvents = __supportListChangedEvents
		Wire()
	End Sub
	
	Public Sub New(__items As IEnumerable(Of T), Optional __supportListChangedEvents As Boolean = False)
		_Collection = New ObservableCollection(Of T)(__items)
		_SupportListChangedEvents = __supportListChangedEvents
		Wire()
	End Sub
	
	Public Sub New(__items As List(Of T), Optional __supportListChangedEvents As Boolean = False)
		_Collection = New ObservableCollection(Of T)(__items)
		_SupportListChangedEvents = __supportListChangedEvents
		Wire()
	End Sub
	
	Public Sub New(__items As ObservableCollection(Of T), Optional __supportListChangedEvents As Boolean = False)
		_Collection = __items
		_SupportListChangedEvents = __supportListChangedEvents
		Wire()
	End Sub
		
	Private ReadOnly Property AllowEdit As Boolean Implements IBindingList.AllowEdit
		Get
			Return True
		End Get
	End Property
	
	Public ReadOnly Property AllowRemove As Boolean Implements IBindingList.AllowRemove
		Get
			Return True
		End Get
	End Property
	
	Private ReadOnly Property IsReadOnly As Boolean Implements IList.IsReadOnly, ICollection(Of T).IsReadOnly
		Get
			Return False
		End Get
	End Property
	
	Private ReadOnly Property IsFixedSize1 As Boolean Implements IList.IsFixedSize
		Get
			Return False
		End Get
	End Property
	
	''' <summary>
	''' Edits made through this instance bypass the PreventChanges cache, but their notices still
	''' come back through HandleCollectionChangedEvents.
	''' </summary>
	Public ReadOnly Property ObservableCollection As ObservableCollection(Of T)
		Get
			Return _Collection
		End Get
	End Property
	
	Public ReadOnly Property Count As Integer Implements ICollection.Count, ICollection(Of T).Count
		Get
			Return _Collection.Count
		End Get
	End Property
	
	Default Public Property Item(index As Integer) As T Implements IList(Of T).Item
		Get
			Return _Collection.Item(index)
		End Get
		Set(Value As T)
			' While changes are held, the replacement is cached with the current value as the item
			' it replaces; otherwise the write goes to the wrapped collection, whose notice comes
			' back through HandleCollectionChangedEvents.
			If PreventChanges Then
				_Cache.Push(GetCachedReplace(Value, Item(index)))
			Else
				_Collection.Item(index) = Value
			End If
		End Set
	End Property
	
	Private Property Item1(index As Integer) As Object Implements IList.Item
		Get
			Return Item(index)
		End Get
		Set(value As Object)
			' TypeOf returns False for Nothing, so assigning Nothing through IList throws here
			' even when T is a reference type.
			If TypeOf (value) Is T Then
				Item(index) = DirectCast(value, T)
			Else
				Throw New InvalidCastException("IBindingList was unable to cast an item assigned to it to " & GetType(T).Name & ".")
			End If
		End Set
	End Property
	
	Private ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
		Get
			Return False
		End Get
	End Property
	
	Private ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
		Get
			Return Nothing
		End Get
	End Property
		
	Public Property SupportListChangedEvents As Boolean
		Get
			Return _SupportListChangedEvents
		End Get
		Set(value As Boolean)
			_SupportListChangedEvents = value
		End Set
	End Property
	Private _SupportListChangedEvents As Boolean
	
	Private ReadOnly Property SupportsChangeNotification As Boolean Implements IBindingList.SupportsChangeNotification
		Get
			Return True
		End Get
	End Property
	
	''' <summary>
	''' Works as a counted disable: each False adds one, each True removes one and never goes below
	''' zero, and events resume only at zero. For example, False, False, True leaves the count at 1,
	''' so the getter still returns False. The flag gates forwarding in
	''' HandleCollectionChangedEvents.
	''' </summary>
	Public Property RaiseListChangedEvents As Boolean
		Get
			Return (_RaiseListChangedNotifications = 0)
		End Get
		Set(value As Boolean)
			If Not value Then
				_RaiseListChangedNotifications += 1
			ElseIf _RaiseListChangedNotifications > 0 Then
				_RaiseListChangedNotifications -= 1
			End If
		End Set
	End Property
	Private _RaiseListChangedNotifications As Integer
	
	''' <summary>
	''' Counted the same way as RaiseListChangedEvents; it gates only item PropertyChanged
	''' forwarding in HandlePropertyChangedEvents.
	''' </summary>
	Public Property RaiseItemChangedEvents As Boolean
		Get
			Return (_RaiseItemChangedNotifications = 0)
		End Get
		Set(value As Boolean)
			If Not value Then
				_RaiseItemChangedNotifications += 1
			ElseIf _RaiseItemChangedNotifications > 0 Then
				_RaiseItemChangedNotifications -= 1
			End If
		End Set
	End Property
	Private _RaiseItemChangedNotifications As Integer
		
	''' <summary>
	''' Counted like PreventEvents; a bulk update holds back notices only, so its changes apply at
	''' once. Dropping the last count replays the cache.
	''' </summary>
	Public Property PreventChanges As Boolean
		Get
			Return (_PreventChanges <> 0)
		End Get
		Set(value As Boolean)
			If value Then
				_PreventChanges += 1
			ElseIf _PreventChanges > 0 Then
				_PreventChanges -= 1
				
				If _PreventChanges = 0 Then
					ProcessCache()
				End If
			End If
		End Set
	End Property
	Private _PreventChanges As Integer
	
	''' <summary>
	''' While the count is above zero, OnCollectionChanged caches notices as Event entries; reaching
	''' zero calls ProcessCache.
	''' </summary>
	Public Property PreventEvents As Boolean
		Get
			Return (_PreventEvents <> 0)
		End Get
		Set(value As Boolean)
			If value Then
				_PreventEvents += 1
			ElseIf _PreventEvents > 0 Then
				_PreventEvents -= 1
			
				If _PreventEvents = 0 Then
					ProcessCache()
				End If
			End If
		End Set
	End Property
	Private _PreventEvents As Integer
	
	Public Function Contains(item As T) As Boolean Implements ICollection(Of T).Contains
		Return _Collection.Contains(item)
	End Function
	
	''' <summary>
	''' Arguments that are not a T, Nothing included, report not found instead of throwing.
	''' </summary>
	Private Function Contains1(item As Object) As Boolean Implements IList.Contains
		Return (TypeOf (item) Is T AndAlso _Collection.Contains(DirectCast(item, T)))
	End Function
	
	Public Function IndexOf(item As T) As Integer Implements IList(Of T).IndexOf
		Return _Collection.IndexOf(item)
	End Function
	
	Private Function IndexOf1(item As Object) As Integer Implements IList.IndexOf
		If TypeOf (item) Is T Then
			Return _Collection.IndexOf(DirectCast(item, T))
		End If
		
		Return -1
	End Function
	
	Private Sub CopyTo(array() As T, arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of T).CopyTo
		_Collection.CopyTo(array, arrayIndex)
	End Sub
	
	Private Sub CopyTo1(array As Array, index As Integer) Implements ICollection.CopyTo
		' A T() array takes the typed copy, and any other array is filled one SetValue at a time.
		' A negative index copies nothing. For example, index 3 with two items writes slots 3 and
		' 4.
		If TypeOf (array) Is T() Then
			_Collection.CopyTo(DirectCast(array, T()), index)
		ElseIf index >= 0 Then
			' index is where the copy starts in the array.
			For i As Integer = 0 To _Collection.Count - 1
				array.SetValue(_Collection(i), index + i)
			Next
		End If
	End Sub
	
	''' <summary>
	''' Each enumerator holds PreventChanges until it is disposed, so one that is never disposed
	''' keeps every later edit cached.
	''' </summary>
	Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
		Return New Enumerator(Me, _Collection.GetEnumerator)
	End Function
	
	Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
		Return GetEnumerator()
	End Function
	
	Private Sub Insert(index As Integer, item As T) Implements IList(Of T).Insert
		' While changes are held, the insert is cached with its index; otherwise the wrapped
		' collection inserts and raises its own notice.
		If PreventChanges Then
			_Cache.Push(GetCachedInsert(index, item))
		Else
			_Collection.Insert(index, item)
		End If
	End Sub
	
	Private Sub Insert1(index As Integer, item As Object) Implements IList.Insert
		' Items that are not a T, Nothing included, are ignored without error.
		If TypeOf (item) Is T Then
			Insert(index, DirectCast(item, T))
		End If
	End Sub
	
	Public Sub Add(item As T) Implements ICollection(Of T).Add
		If PreventChanges Then
			_Cache.Push(GetCachedAdd(item))
		Else
			_Collection.Add(item)
		End If
	End Sub
	
	Private Function Add1(item As Object) As Integer Implements IList.Add
		If TypeOf (item) Is T Then
			Add(DirectCast(item, T))
					
			' Returns -1 when the add was only cached, since no index exists yet; otherwise the
			' new item is last, at Count - 1.
			If PreventChanges Then
				Return -1
			Else
				Return (_Collection.Count - 1)
			End If
		End If
				
		Return -1
	End Function
		
	Public Sub Move(srcIndex As Integer, destIndex As Integer)
		If PreventChanges Then
			' The cached move records the item now at srcIndex, not srcIndex itself.
			_Cache.Push(GetCachedMove(Item(srcIndex), destIndex))
		Else
			_Collection.Move(srcIndex, destIndex)
		End If
	End Sub
	
	''' <summary>
	''' Finds the value with IndexOfValue and moves it in the wrapped collection directly; -1 means
	''' not found, and nothing moves.
	''' </summary>
	Private Sub MoveValue(srcItem As Object, destIndex As Integer)
		Dim index As Integer = IndexOfValue(srcItem)
		
		If index <> -1 Then
			_Collection.Move(index, destIndex)
		End If
	End Sub
	
	Public Sub RemoveAt(index As Integer)
		If PreventChanges Then
			' The cached removal records the item now at index, so the entry identifies it by
			' value, not by position.
			_Cache.Push(GetCachedRemove(Item(index)))
		Else
			_Collection.RemoveAt(index)
		End If
	End Sub
	
	Private Sub RemoveAt2(index As Integer) Implements IList(Of T).RemoveAt
		Me.RemoveAt(index)
	End Sub
	
	Private Sub RemoveAt1(index As Integer) Implements IList.RemoveAt
		Me.RemoveAt(index)
	End Sub
	
	Public Function Remove(item As T) As Boolean Implements ICollection(Of T).Remove
		If PreventChanges Then
			' When deferred, the result only says that the item is present now; the removal itself
			' waits for the replay.
			If Contains(item) Then
				_Cache.Push(GetCachedRemove(item))
			
				Return True
			End If
			
			Return False
		Else
			Return _Collection.Remove(item)
		End If
	End Function
	
	Private Sub Remove1(item As Object) Implements IList.Remove
		If TypeOf (item) Is T Then
			Remove(DirectCast(item, T))
		End If
	End Sub
	
	Public Sub Clear()
		If PreventChanges Then
			_Cache.Push(GetCachedClear)
		Else
			_Collection.Clear()
		End If
	End Sub
	
	Private Sub Clear1() Implements ICollection(Of T).Clear
		Me.Clear()
	End Sub
	
	Private Sub Clear2() Implements IList.Clear
		Me.Clear()
	End Sub
	
	Public Sub InsertRange(index As Integer, items As IEnumerable(Of T))
		If PreventChanges Then
			' While changes are held, the whole range becomes one cache entry holding a snapshot
			' list, so later changes to the source do not alter it.
			_Cache.Push(GetCachedInsertRange(index, New List(Of T)(items)))
		Else
			' Enumerating Me would go through Enumerator, which holds PreventChanges for the loop
			' and would send every Insert to the cache; the snapshot lets the inserts apply now.
			If items Is Me Then
				items = New List(Of T)(items)
			End If
		
			Try
				BeginUpdate()
				' Each item goes one slot past the previous one: index 2 with items x, y puts x at
				' 2 and y at 3, keeping the source order. BeginUpdate holds back the per-item
				' notices, so listeners get one Reset at the end.
				For Each item As T In items
					Insert(index, item)
					index += 1
				Next
			Finally
				EndUpdate()
			End Try
		End If
	End Sub
	
	''' <summary>
	''' Non-generic counterpart that does not check PreventChanges itself; each item goes through
	''' InsertValue inside one BeginUpdate/EndUpdate pair, so any changes end in a single Reset.
	''' </summary>
	Private Sub InsertRangeValue(index As Integer, items As IList)
		Try
			BeginUpdate()
			For Each item As Object In items
				InsertValue(index, item)
				index += 1
			Next
		Finally
			EndUpdate()
		End Try
	End Sub
	
	Public Sub AddRange(items As IEnumerable(Of T))
		If PreventChanges Then
			' Same scheme as InsertRange: one snapshot entry while held, otherwise a snapshot when
			' the source is Me and per-item adds inside one update.
			_Cache.Push(GetCachedAddRange(New List(Of T)(items)))
		Else
			If items Is Me Then
				items = New List(Of T)(items)
			End If
		
			Try
				BeginUpdate()
				For Each item As T In items
					Add(item)
				Next
			Finally
				EndUpdate()
			End Try
		End If
	End Sub
	
	''' <summary>
	''' Each value goes through AddValue inside one update, so listeners see a single Reset if
	''' anything changed.
	''' </summary>
	Private Sub AddRangeValue(items As IList)
		Try
			BeginUpdate()
			For Each item As Object In items
				AddValue(item)
			Next
		Finally
			EndUpdate()
		End Try
	End Sub
	
	Public Sub RemoveRange(items As IEnumerable(Of T))
		If PreventChanges Then
			_Cache.Push(GetCachedRemoveRange(New List(Of T)(items)))
		Else
			' Passing the collection itself means removing every item, done with one Clear rather
			' than enumerating Me while removing from it.
			If items Is Me Then
				Clear()
			Else
				Try
					BeginUpdate()
					For Each item As T In items
						Remove(item)
					Next
				Finally
					EndUpdate()
				End Try
			End If
		End If
	End Sub
	
	''' <summary>
	''' Each value goes through RemoveValue inside one update, so listeners see a single Reset if
	''' anything changed.
	''' </summary>
	Public Sub RemoveRangeValue(items As IList)
		Try
			BeginUpdate()
			For Each item As Object In items
				RemoveValue(item)
			Next
		Finally
			EndUpdate()
		End Try
	End Sub
	
	''' <summary>
	''' Index hints from IBindingList are accepted and ignored.
	''' </summary>
	Public Sub AddIndex([property] As PropertyDescriptor) Implements IBindingList.AddIndex
	End Sub
	
	Public Sub RemoveIndex([property] As PropertyDescriptor) Implements IBindingList.RemoveIndex
	End Sub
	
	''' <summary>
	''' Pairs with EndUpdate. _Updating stops HandleCollectionChangedEvents from forwarding
	''' individual changes. _ChangeOccurred records whether any change happened, so that one Reset
	''' can be sent at the end of the outermost update.
	''' </summary>
	Public Sub BeginUpdate()
		PreventEvents = True
		If _Updating = 0 Then _ChangeOccurred = False
		_Updating += 1
	End Sub
	Private _Updating As Integer
	
	Public Sub EndUpdate()
		' PreventEvents is released before Reset so that the Reset is raised. Only the outermost
		' EndUpdate sends it.
		PreventEvents = False
		_Updating -= 1
		
		' A batch that changed nothing sends no Reset.
		If _Updating = 0 AndAlso _ChangeOccurred Then
			Reset()
		End If
	End Sub
	Private _ChangeOccurred As Boolean
	
	''' <summary>
	''' Called when one counter reaches zero. With both counters clear, the whole cache replays;
	''' otherwise only the released kind of entry runs and the other kind stays cached.
	''' </summary>
	Private Sub ProcessCache()
		If Not PreventEvents AndAlso Not PreventChanges Then
			ProcessChangesAndEvents()
		ElseIf Not PreventEvents Then
			ProcessEvents()
		ElseIf Not PreventChanges Then
			ProcessModifications()
		End If
	End Sub
		
	''' <summary>
	''' Replays the cache, oldest entry first.
	''' </summary>
	Private Sub ProcessChangesAndEvents()
		' swap the cache; a Stack built from a Stack pops the oldest entry first
		Dim cache As New Stack(Of CachedModification)(_Cache)
		' A fresh stack takes anything pushed during the replay, so new entries do not mix into
		' the pass in progress.
		_Cache = New Stack(Of CachedModification)
		
		' A held Reset notice makes individual notices pointless: the Modify entries are applied
		' with list events off, the cached Event entries are dropped, and one Reset is raised
		' afterwards.
		If CacheContainsReset(cache) Then
			Try
				' prevent "unnecessary" notifications
				RaiseListChangedEvents = False
				
				While cache.Count > 0
					Dim item As CachedModification = cache.Pop
					
					If item.Type = ModificationType.Modify Then
						ProcessModify(item.Event)
					End If
				End While
			Finally
				' Finally restores the count even if a replayed change throws, so list events are
				' not left off.
				RaiseListChangedEvents = True
			End Try
		
			Reset()
		Else
			' Without a held Reset, notices and changes replay interleaved in their original
			' order.
			Do While cache.Count > 0
				Dim item As CachedModification = cache.Pop
				
				Select Case item.Type
					Case ModificationType.Event
						ProcessEvent(item.Event)
					Case ModificationType.Modify
						ProcessModify(item.Event)
				End Select
			Loop
		End If
	End Sub
	
	''' <summary>
	''' Looks only for a held Reset notice, never for a cached Clear.
	''' </summary>
	Private Function CacheContainsReset(cache As IEnumerable(Of CachedModification)) As Boolean
		For Each item As CachedModification In cache
			If item.Type = ModificationType.Event AndAlso _
					item.Event.Action = NotifyCollectionChangedAction.Reset Then
				Return True
			End If
		Next
		
		Return False
	End Function
	
	''' <summary>
	''' Raises the held-back notices while changes are still held; the changes stay cached.
	''' </summary>
	Private Sub ProcessEvents()
		ProcessCachedOnly(ModificationType.Event)
	End Sub
	
	''' <summary>
	''' Applies the held-back changes while notices are still held; the notices stay cached, and
	''' those of the applied changes join them in order.
	''' </summary>
	Private Sub ProcessModifications()
		ProcessCachedOnly(ModificationType.Modify)
	End Sub
	
	''' <summary>
	''' Entries of the other type are pushed back onto the new _Cache in the order they are popped,
	''' oldest first, so they keep their relative order with the oldest at the bottom.
	''' </summary>
	Private Sub ProcessCachedOnly(type As ModificationType)
		Dim cache As New Stack(Of CachedModification)(_Cache)
		_Cache = New Stack(Of CachedModification)
		
		Do While cache.Count > 0
			Dim item As CachedModification = cache.Pop
			
			If item.Type <> type Then
				_Cache.Push(item)
			ElseIf type = ModificationType.Event Then
				ProcessEvent(item.Event)
			Else
				ProcessModify(item.Event)
			End If
		Loop
	End Sub
	
	''' <summary>
	''' Goes through OnCollectionChanged, so the notice is cached again if events are held by the
	''' time it runs.
	''' </summary>
	Private Sub ProcessEvent(e As NotifyCollectionChangedEventArgs)
		OnCollectionChanged(e)
	End Sub
	
	Private _Collection As ObservableCollection(Of T)
	''' <summary>
	''' The newest entry sits on top; the replay methods reverse the stack so entries run oldest
	''' first.
	''' </summary>
	Private _Cache As Stack(Of CachedModification) = New Stack(Of CachedModification)
	
	''' <summary>
	''' WireItems first receives Reset args, so the items already present go through it before
	''' change notices start arriving.
	''' </summary>
	Private Sub Wire()
		WireItems(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
		AddHandler DirectCast(_Collection, INotifyCollectionChanged).CollectionChanged, AddressOf HandleCollectionChangedEvents
	End Sub
	
	''' <summary>
	''' Changes no items and only raises a Reset notice, which is cached while events are held.
	''' </summary>
	Public Sub Reset()
		OnCollectionChanged( _
			New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
	End Sub
	
#Region "Binding List View"
	
	Private ReadOnly Property IsSorted As Boolean Implements IBindingList.IsSorted
		Get
			Return False
		End Get
	End Property
	
	Private ReadOnly Property SupportsSorting As Boolean Implements IBindingList.SupportsSorting
		Get
			Return False
		End Get
	End Property
	
	Private ReadOnly Property SortDirection As ListSortDirection Implements IBindingList.SortDirection
		Get
			Return ListSortDirection.Ascending
		End Get
	End Property
	
	Private ReadOnly Property SortProperty As PropertyDescriptor Implements IBindingList.SortProperty
		Get
			Return Nothing
		End Get
	End Property
	
	Private Sub ApplySort([property] As PropertyDescriptor, direction As ListSortDirection) Implements IBindingList.ApplySort
		Throw New NotImplementedException("ApplySort is not available for SortingList cast as an IBindingListView")
	End Sub
	
	Private Sub RemoveSort() Implements IBindingList.RemoveSort
		Throw New NotImplementedException("RemoveSort is not available for SortingList cast as an IBindingListView")
	End Sub
	
#End Region
	
#Region "Searching Support"
	
	Private ReadOnly Property SupportsSearching As Boolean Implements IBindingList.SupportsSearching
		Get
			Return True
		End Get
	End Property
	
	''' <summary>
	''' Looks the property up on T by name for each item and returns the first index whose value
	''' equals key under Object.Equals, or -1. For example, key 5 matching items 2 and 4 returns 2.
	''' </summary>
	Private Function Find([property] As PropertyDescriptor, key As Object) As Integer Implements System.ComponentModel.IBindingList.Find
		For i As Integer = 0 To _Collection.Count - 1
			If Object.Equals(key, TypeDescriptor.GetProperties(GetType(T))([property].Name).GetValue(Me(i))) Then
				Return i
			End If
		Next
		
		Return -1
	End Function
	
#End Region
		
#Region "Add New"
	
	''' <summary>
	''' AddNew is not supported: AllowNew is False and AddNew returns Nothing.
	''' </summary>
	Private ReadOnly Property AllowNew As Boolean Implements IBindingList.AllowNew
		Get
			Return False
		End Get
	End Property
	
	Private Function AddNew() As Object Implements IBindingList.AddNew
		Return Nothing
	End Function
	
#End Region
	
	''' <summary>
	''' Property notices are dropped, not cached, while PreventEvents is held or item events are
	''' off; senders that are not a T are ignored.
	''' </summary>
	Private Sub HandlePropertyChangedEvents(sender As Object, e As PropertyChangedEventArgs)
		If RaiseItemChangedEvents AndAlso Not PreventEvents AndAlso TypeOf (sender) Is T Then
			OnPropertyChanged(DirectCast(sender, T), e)
		End If
	End Sub
	
	''' <summary>
	''' PropertyChanged is raised with this collection as sender and the item's args. When list
	''' events are supported, the first index holding the item gets an ItemChanged. An empty
	''' property name gives a Nothing descriptor, and an item no longer in the list gets no
	''' ListChanged.
	''' </summary>
	Protected Overridable Sub OnPropertyChanged(item As T, e As PropertyChangedEventArgs)
		RaiseEvent PropertyChanged(Me, e)
	
		If _SupportListChangedEvents Then
			Dim idx As Integer = IndexOf(item)
			
			If idx <> -1 Then
				Dim [property] As PropertyDescriptor
			
				If String.IsNullOrEmpty(e.PropertyName) Then
					[property] = Nothing
				Else
					[property] = TypeDescriptor.GetProperties(GetType(T))(e.PropertyName)
				End If
				
				OnListChanged(New ListChangedEventArgs(ListChangedType.ItemChanged, idx, [property]))
			End If
		End If
	End Sub
	
	''' <summary>
	''' Every change rewires items and sets _ChangeOccurred, even during an update. Forwarding waits
	''' until list events are enabled and no update is open; until then, the batch's Reset stands
	''' in.
	''' </summary>
	Private Sub HandleCollectionChangedEvents(sender As Object, e As NotifyCollectionChangedEventArgs)
		WireItems(e)
		_ChangeOccurred = True
		
		If RaiseListChangedEvents AndAlso _Updating = 0 Then
			OnCollectionChanged(e)
		End If
	End Sub
	
	''' <summary>
	''' Held notices go to the cache. Otherwise CollectionChanged is raised and translated into one
	''' ListChanged per affected index, whatever SupportListChangedEvents says.
	''' </summary>
	Protected Overridable Sub OnCollectionChanged(e As NotifyCollectionChangedEventArgs)
		If PreventEvents Then
			_Cache.Push(New CachedModification(ModificationType.Event, e))
		Else
			RaiseEvent CollectionChanged(Me, e)
			
			Select Case e.Action
				Case NotifyCollectionChangedAction.Add
					' For example, two items at NewStartingIndex 4 give ItemAdded for 4 and 5.
					For i As Integer = e.NewStartingIndex To e.NewStartingIndex + e.NewItems.Count - 1
						OnListChanged(New ListChangedEventArgs(ListChangedType.ItemAdded, i))
					Next
				Case NotifyCollectionChangedAction.Replace
					For i As Integer = e.OldStartingIndex To e.OldStartingIndex + e.OldItems.Count - 1
						OnListChanged(New ListChangedEventArgs(ListChangedType.ItemChanged, i))
					Next
				Case NotifyCollectionChangedAction.Move
					' Old and new indices advance together: items moved from 1 and 2 to 5 report
					' (5, 1), then (6, 2).
					Dim new_index As Integer = e.NewStartingIndex
					
					For old_index As Integer = e.OldStartingIndex To e.OldStartingIndex + e.OldItems.Count - 1
						OnListChanged(New ListChangedEventArgs(ListChangedType.ItemMoved, new_index, old_index))
						new_index += 1
					Next
				Case NotifyCollectionChangedAction.Remove
					For i As Integer = e.OldStartingIndex To e.OldStartingIndex + e.OldItems.Count - 1
						OnListChanged(New ListChangedEventArgs(ListChangedType.ItemDeleted, i))
					Next
				Case NotifyCollectionChangedAction.Reset
					OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
			End Select
		End If
	End Sub
	
	Protected Overridable Sub OnListChanged(e As ListChangedEventArgs)
		RaiseEvent ListChanged(Me, e)
	End Sub
	
	''' <summary>
	''' Both conversions share the wrapped collection: this one returns it, and the reverse builds a
	''' new wrapper around the same instance with SupportListChangedEvents False.
	''' </summary>
	Public Shared Widening Operator CType(__collection As ObservingCollection(Of T)) As ObservableCollection(Of T)
		Return __collection.ObservableCollection
	End Operator
	
	Public Shared Widening Operator CType(__collection As ObservableCollection(Of T)) As ObservingCollection(Of T)
		' Each conversion creates a new wrapper, and its Wire adds another subscriber to the
		' collection's notices.
		Return New ObservingCollection(Of T)(__collection, False)
	End Operator
	
End Class
