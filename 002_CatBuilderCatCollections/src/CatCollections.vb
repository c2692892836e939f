' Provides three things: a property attribute that stores the name of another property, read back
' through reflection; a weak reference subclass that records its target's hash code; and two
' lists, one untyped and one generic, that hold their items only through weak GC handles. The
' lists keep a handle list and a hash code list of equal length, so index i in both describes the
' same item. Every public member works under SyncLock Me. A recorded hash of -1 marks an item
' added as Nothing. Collected items stay in place and read as Nothing until CleanUp removes them.
' Dispose or finalization frees all handles and sets both lists to Nothing, after which members
' return empty results or do nothing.
Option Strict On
Option Explicit On

Imports System.ComponentModel

Imports System.Runtime.Serialization

Imports System.Runtime.InteropServices

''' <summary>
''' Can be placed once on a property and carries the name of another property; GetSortRedirect reads
''' that name back for a given type and property.
''' </summary>
<System.CLSCompliant(True), System.AttributeUsage(System.AttributeTargets.Property, AllowMultiple:=False)> _
Public NotInheritable Class SortRedirectAttribute

    Inherits Attribute

    ''' <summary>
    ''' Holds the name exactly as passed to the constructor, with no check, so Nothing or an empty
    ''' name is returned unchanged.
    ''' </summary>
    Private _PropertyName As String = Nothing

    Public Sub New(propertyName As String)
        _PropertyName = propertyName
    End Sub

    Public ReadOnly Property PropertyName As String
        Get
            Return _PropertyName
        End Get
    End Property

    ''' <summary>
    ''' Returns the redirect name on the public instance property named propertyName, taken from the
    ''' nearest type in the base chain that declares it. Returns Nothing when no such property
    ''' exists or it has no attribute. Example: Derived inherits Base, and Base declares Price
    ''' marked SortRedirect("PriceValue"); the search misses on Derived, finds Price on Base, and
    ''' returns "PriceValue".
    ''' </summary>
    Public Shared Function GetSortRedirect(type As Type, propertyName As String) As String
        Dim prop As System.Reflection.PropertyInfo

        prop = Nothing

        Dim currentType As Type = type

        ' DeclaredOnly makes each level search only its own members, so the first match wins and a
        ' property redeclared in a derived type hides the base one. The walk stops before Object,
        ' and a Nothing type returns Nothing at once.
        While prop Is Nothing AndAlso (Not currentType Is Nothing AndAlso Not currentType Is GetType(Object))
            prop = currentType.GetProperty(propertyName, System.Reflection.BindingFlags.Instance Or _
                                                         System.Reflection.BindingFlags.Public Or _
                                                         System.Reflection.BindingFlags.DeclaredOnly)

            currentType = currentType.BaseType
        End While

        If Not prop Is Nothing Then
            ' With inherit set to True, an attribute on the base declaration of an overridden
            ' property also counts. AllowMultiple is False, so at most one attribute can be found.
            Dim sortProp = CType(Attribute.GetCustomAttribute(prop, GetType(SortRedirectAttribute), True), SortRedirectAttribute)

            If Not sortProp Is Nothing Then
                Return sortProp.PropertyName
            End If
        End If

        Return Nothing
    End Function

End Class

''' <summary>
''' A weak reference that also remembers the hash code of its target, so it can still be compared
''' and hashed after the target is collected. Implementing IEqualityComparer lets a handle act as
''' the comparer for hashed collections.
''' </summary>
Public Class WeakHandle

    Inherits WeakReference

    Implements IEqualityComparer

    Implements IDisposable

    ''' <summary>
    ''' -1 stands for "no target". An object whose own GetHashCode returns -1 records the same
    ''' value.
    ''' </summary>
    Private _TargetHashCode As Integer = -1

    Public Sub New(__target As Object)
        MyBase.New(__target)

        ' The hash is taken once, here or in the Target setter. A later change in the target's own
        ' hash code is not seen.
        _TargetHashCode = If(__target Is Nothing, -1, __target.GetHashCode())
    End Sub

    Public Sub New(__target As Object, __trackRessurection As Boolean)
        MyBase.New(__target, __trackRessurection)

        _TargetHashCode = If(__target Is Nothing, -1, __target.GetHashCode())
    End Sub

    ''' <summary>
    ''' The deserialization path leaves _TargetHashCode at its initializer of -1 until Target is
    ''' assigned.
    ''' </summary>
    Public Sub New(__info As SerializationInfo, __context As StreamingContext)
        MyBase.New(__info, __context)
    End Sub

    ''' <summary>
    ''' The setter refreshes the recorded hash, so HashCode always follows the most recently
    ''' assigned target.
    ''' </summary>
    Public Overrides Property Target As Object
        Set(value As Object)
            MyBase.Target = value

            _TargetHashCode = If(value Is Nothing, -1, value.GetHashCode())
        End Set
        Get
            Return MyBase.Target
        End Get
    End Property

    Public ReadOnly Property HashCode As Integer
        Get
            Return _TargetHashCode
        End Get
    End Property

    ''' <summary>
    ''' Shadows the shared Object.Equals with four cases: the same reference, two handles, one
    ''' handle against a plain object, and two plain objects.
    ''' </summary>
    Public Overloads Shared Function Equals(lhs As Object, rhs As Object) As Boolean
        If (System.Object.ReferenceEquals(lhs, rhs)) Then
            Return True
        ElseIf (TypeOf (lhs) Is WeakHandle AndAlso TypeOf (rhs) Is WeakHandle) Then
            ' Two handles match when they share a live target or their recorded hash codes agree,
            ' so a handle whose target was collected still matches a live handle to an object with
            ' the same hash code. Distinct objects with equal hash codes also count as equal; two
            ' collected targets match only by hash code.
            If (DirectCast(lhs, WeakHandle).Target IsNot DirectCast(rhs, WeakHandle).Target OrElse DirectCast(lhs, WeakHandle).Target Is Nothing) AndAlso DirectCast(lhs, WeakHandle).HashCode <> DirectCast(rhs, WeakHandle).HashCode Then Return False

            Return True
        ElseIf (TypeOf (lhs) Is WeakHandle) Then
            Dim ReferencesEqual As Boolean = DirectCast(lhs, WeakHandle).Target Is rhs

            ' Covers a handle created for Nothing: against an rhs of Nothing, its recorded -1
            ' makes them equal even though the two Targets are not compared here.
            Dim LhsHandleTargetIsNull As Boolean = (rhs Is Nothing AndAlso DirectCast(lhs, WeakHandle).HashCode = -1)

            Dim HashCodesEqual As Boolean = (Not rhs Is Nothing AndAlso DirectCast(lhs, WeakHandle).HashCode = rhs.GetHashCode())

            ' Returns False only when the target is not rhs, the handle is not a Nothing handle,
            ' and the hashes differ. Example: a collected handle recorded 42, and rhs is a live
            ' object hashing to 42, so the result is True.
            If Not ReferencesEqual Then
                If LhsHandleTargetIsNull Then
                Else
                    If Not HashCodesEqual Then
                        Return False
                    End If
                End If
            End If

            Return True
        ElseIf (TypeOf (rhs) Is WeakHandle) Then
            ' Mirrors the previous branch with the roles of lhs and rhs swapped.
            Dim ReferencesEqual As Boolean = DirectCast(rhs, WeakHandle).Target Is lhs

            Dim RhsHandleTargetIsNull As Boolean = (lhs Is Nothing AndAlso DirectCast(rhs, WeakHandle).HashCode = -1)

            Dim HashCodesEqual As Boolean = (Not lhs Is Nothing AndAlso DirectCast(rhs, WeakHandle).HashCode = lhs.GetHashCode())

            If Not ReferencesEqual Then
                If RhsHandleTargetIsNull Then
                Else
                    If Not HashCodesEqual Then
                        Return False
                    End If
                End If
            End If

            Return True
        End If

        ' Reached only when neither argument is a handle and they are not the same reference, so
        ' two distinct but equal plain objects compare False.
        Return False
    End Function

    ''' <summary>
    ''' Delegates to the shared Equals, so the result does not depend on which handle acts as the
    ''' comparer.
    ''' </summary>
    Private Function IEqualityComparer_Equals(lhs As Object, rhs As Object) As Boolean Implements System.Collections.IEqualityComparer.Equals
        Return Equals(lhs, rhs)
    End Function

    Private Function IEqualityComparer_GetHashCode(obj As Object) As Integer Implements System.Collections.IEqualityComparer.GetHashCode
        ' Objects that are neither this handle, its target nor another handle hash as they do
        ' themselves, as Equals matches them by hash code; Nothing hashes to -1.
        If obj Is Me OrElse obj Is Target Then
            ' This handle and its live target hash alike, so a handle and the object it refers to
            ' can land in the same bucket.
            Return HashCode
        ElseIf (TypeOf (obj) Is WeakHandle) Then
            Return DirectCast(obj, WeakHandle).HashCode
        End If

        Return If(obj Is Nothing, -1, obj.GetHashCode())
    End Function

    ''' <summary>
    ''' Instance equality: reference identity with the handle first, then the target's own Equals
    ''' while it is alive, then the recorded hash once it is collected.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        'Explicit call to MyBase.Equals() to avoid recursion
        If (MyBase.Equals(obj)) Then
            Return True
        ElseIf IsAlive Then
            ' Object.Equals lets the target's own Equals decide, and it returns False for an obj
            ' of Nothing.
            Return System.Object.Equals(Target, obj)
        Else
            If obj IsNot Nothing Then
                ' With the target gone, any object whose hash equals the recorded one counts as
                ' equal.
                Return Me._TargetHashCode = obj.GetHashCode()
            End If
        End If

        ' Reached only for a dead or empty handle compared with Nothing; it is True only if the
        ' handle was created or last set with Nothing.
        Return -1 = _TargetHashCode
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Runs the base finalizer directly, then removes this object from the finalization queue
        ' so the finalizer does not run a second time.
        MyBase.Finalize()

        GC.SuppressFinalize(Me)
    End Sub

End Class

''' <summary>
''' An untyped list that keeps its items only through weak GC handles, so storing an item does not
''' keep it alive. Positions stay fixed when items are collected, until CleanUp compacts the list.
''' </summary>
Public NotInheritable Class WeakHandleArray

    Implements IList(Of Object)

    Implements IDisposable

    ''' <summary>
    ''' Both lists always have the same length, and both are Nothing after Dispose.
    ''' </summary>
    Private _Handles As List(Of GCHandle)
    Private _HashCodes As List(Of Integer)

#Region "Constructors..."

    Public Sub New()
        _Handles = New List(Of GCHandle)()

        _HashCodes = New List(Of Integer)()
    End Sub

    ''' <summary>
    ''' Preallocates both lists. A negative capacity throws ArgumentOutOfRangeException from List.
    ''' </summary>
    Public Sub New(__capacity As Integer)
        _Handles = New List(Of GCHandle)(__capacity)

        _HashCodes = New List(Of Integer)(__capacity)
    End Sub

    Public Sub New(__items As IEnumerable(Of Object))
        _Handles = New List(Of GCHandle)()

        _HashCodes = New List(Of Integer)()

        ' Runs without the lock, which is fine because the object is still under construction.
        InternalAddRange(__items)
    End Sub

#End Region

#Region "IList(Of T) Interface..."

    Public ReadOnly Property Count As Integer Implements System.Collections.Generic.ICollection(Of Object).Count
        Get
            SyncLock Me
                ' A disposed array reports zero items.
                If _Handles Is Nothing Then
                    Return 0
                End If

                Return _Handles.Count
            End SyncLock
        End Get
    End Property
    Private ReadOnly Property IsReadOnly As Boolean Implements System.Collections.Generic.ICollection(Of Object).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Default Public Property Item(index As Integer) As Object Implements System.Collections.Generic.IList(Of Object).Item
        Get
            SyncLock Me
                ' A disposed array or an out-of-range index yields Nothing instead of throwing.
                If _Handles Is Nothing OrElse index < 0 OrElse index >= _Handles.Count Then
                    Return Nothing
                End If

                ' A collected item reads as Nothing here, the same as an item that was added as
                ' Nothing.
                Dim targetValue As Object = _Handles.Item(index).Target

                If _Handles.Item(index).IsAllocated Then
                    Return targetValue
                End If

                Return Nothing
            End SyncLock
        End Get
        Set(Value As Object)
            ' The lock is held across RemoveAt and Insert, so no other thread acts between them.
            ' An out-of-range index is ignored by both. With index equal to Count, RemoveAt does
            ' nothing and Insert appends.
            SyncLock Me
                ' Replacing through RemoveAt and Insert frees the old handle and allocates a new
                ' one, and the recorded hash is replaced too.
                RemoveAt(index)

                Insert(index, Value)
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' The caller must hold the lock and pass an index below Count.
    ''' </summary>
    Private Function InternalEquals(item As Object, index As Integer) As Boolean
        Dim itemt As Object = _Handles.Item(index).Target

        ' A Nothing item matches any slot whose target reads as Nothing, which includes every
        ' collected slot.
        If Object.ReferenceEquals(item, itemt) Then
            Return True
        End If

        If item Is Nothing Then
            ' Reached only when the slot is still live, so a Nothing item matches a live slot only
            ' when that slot's recorded hash is -1.
            Return _HashCodes.Item(index) = -1
        End If

        ' A collected entry can still be matched through its recorded hash code, by any object
        ' whose hash code equals it. A live entry matches only its own target.
        Return itemt Is Nothing AndAlso _HashCodes.Item(index) = item.GetHashCode
    End Function

    ''' <summary>
    ''' Scans from the end, so the last match is returned. Example: after adding A, B, A, IndexOf(A)
    ''' returns 2 rather than 0.
    ''' </summary>
    Public Function IndexOf(item As Object) As Integer Implements System.Collections.Generic.IList(Of Object).IndexOf
        SyncLock Me
            If _Handles Is Nothing Then
                Return -1
            End If

            For i As Integer = _Handles.Count - 1 To 0 Step -1
                If InternalEquals(item, i) Then
                    Return i
                End If
            Next
        End SyncLock

        Return -1
    End Function

    Public Function Contains(item As Object) As Boolean Implements System.Collections.Generic.ICollection(Of Object).Contains
        Return Not IndexOf(item) = -1
    End Function

    ''' <summary>
    ''' Builds a snapshot of the current targets under the lock, with collected items as Nothing,
    ''' then writes it starting at arrayIndex.
    ''' </summary>
    Public Sub CopyTo(array() As Object, arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of Object).CopyTo
        SyncLock Me
            If _Handles Is Nothing Then Exit Sub

            Dim tempItems As List(Of Object) = New List(Of Object)(_Handles.Count)

            For i As Integer = 0 To _Handles.Count - 1
                tempItems.Add(_Handles.Item(i).Target)
            Next

            For i As Integer = 0 To tempItems.Count - 1
                array(i + arrayIndex) = tempItems(i)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' The enumerator walks a snapshot list taken under the lock. That snapshot holds strong
    ''' references, so snapshotted items stay alive while it is in use, and later changes to the
    ''' array do not affect it.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of Object) Implements System.Collections.Generic.IEnumerable(Of Object).GetEnumerator
        SyncLock Me
            If _Handles Is Nothing Then
                Return New List(Of Object)().GetEnumerator
            End If

            Dim tempItems As List(Of Object) = New List(Of Object)(_Handles.Count)

            For i As Integer = 0 To _Handles.Count - 1
                tempItems.Add(_Handles.Item(i).Target)
            Next

            Return tempItems.GetEnumerator
        End SyncLock
    End Function

    ''' <summary>
    ''' Same snapshot as the generic enumerator, returned for non-generic callers.
    ''' </summary>
    Private Function Implements_IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        SyncLock Me
            If _Handles Is Nothing Then
                Return New List(Of Object)().GetEnumerator
            End If

            Dim tempItems As List(Of Object) = New List(Of Object)(_Handles.Count)

            For i As Integer = 0 To _Handles.Count - 1
                tempItems.Add(_Handles.Item(i).Target)
            Next

            Return tempItems.GetEnumerator
        End SyncLock
    End Function

    ''' <summary>
    ''' index may equal Count, which appends. Any other out-of-range index, or a disposed array, is
    ''' ignored.
    ''' </summary>
    Public Sub Insert(index As Integer, item As Object) Implements System.Collections.Generic.IList(Of Object).Insert
        SyncLock Me
            If _Handles Is Nothing OrElse _
               index < 0 OrElse index > _Handles.Count Then Exit Sub

            ' The handle and its hash are inserted at the same index, keeping the two lists
            ' aligned.
            _Handles.Insert(index, GCHandle.Alloc(item, GCHandleType.Weak))

            If item Is Nothing Then
                _HashCodes.Insert(index, -1)
            Else
                _HashCodes.Insert(index, item.GetHashCode)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Does nothing after Dispose. Nothing is accepted and recorded with hash -1.
    ''' </summary>
    Public Sub Add(item As Object) Implements System.Collections.Generic.ICollection(Of Object).Add
        SyncLock Me
            If _Handles Is Nothing Then Exit Sub

            _Handles.Add(GCHandle.Alloc(item, GCHandleType.Weak))

            If item Is Nothing Then
                _HashCodes.Add(-1)
            Else
                _HashCodes.Add(item.GetHashCode)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Does not lock; callers are the constructor or AddRange, which already holds the lock.
    ''' </summary>
    Private Sub InternalAddRange(items As IEnumerable(Of Object))
        Dim t As Object

        For Each i As Object In items
            t = i

            _Handles.Add(GCHandle.Alloc(t, GCHandleType.Weak))

            If t Is Nothing Then
                _HashCodes.Add(-1)
            Else
                _HashCodes.Add(t.GetHashCode)
            End If
        Next
    End Sub

    Public Sub AddRange(items As IEnumerable(Of Object))
        SyncLock Me
            If _Handles Is Nothing Then Exit Sub

            InternalAddRange(items)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Frees the handle before dropping it from the list, so its GC slot is released rather than
    ''' lost.
    ''' </summary>
    Public Sub RemoveAt(index As Integer) Implements System.Collections.Generic.IList(Of Object).RemoveAt
        SyncLock Me
            If _Handles Is Nothing OrElse _
               index < 0 OrElse index >= _Handles.Count Then Exit Sub

            _Handles(index).Free()

            _Handles.RemoveAt(index)

            _HashCodes.RemoveAt(index)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Like IndexOf, removes the last matching entry. Example: for A, B, A, Remove(A) leaves A, B.
    ''' </summary>
    Public Function Remove(item As Object) As Boolean Implements System.Collections.Generic.ICollection(Of Object).Remove
        SyncLock Me
            If _Handles Is Nothing Then Return False

            For i As Integer = _Handles.Count - 1 To 0 Step -1
                If InternalEquals(item, i) Then
                    _Handles(i).Free()

                    _Handles.RemoveAt(i)

                    _HashCodes.RemoveAt(i)

                    Return True
                End If
            Next
        End SyncLock

        Return False
    End Function

    ''' <summary>
    ''' Requires startIndex and count to describe a range within Count. It frees each handle in the
    ''' range, then removes that range from both lists.
    ''' </summary>
    Private Sub RemoveRange(startIndex As Integer, count As Integer)
        SyncLock Me
            If _Handles Is Nothing Then Exit Sub

            For i As Integer = startIndex To startIndex + count - 1
                _Handles(i).Free()
            Next

            _Handles.RemoveRange(startIndex, count)

            _HashCodes.RemoveRange(startIndex, count)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Frees every handle before clearing, and the array stays usable afterwards, unlike after
    ''' Dispose.
    ''' </summary>
    Public Sub Clear() Implements System.Collections.Generic.ICollection(Of Object).Clear
        SyncLock Me
            If _Handles Is Nothing Then Exit Sub

            For i As Integer = 0 To _Handles.Count - 1
                _Handles(i).Free()
            Next

            _Handles.Clear()

            _HashCodes.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes every entry whose target reads as Nothing, including entries added as Nothing, and
    ''' returns how many were removed. It scans backward so that RemoveAt never shifts an index not
    ''' yet visited. Example: for A, dead, B, dead, the scan removes index 3, keeps 2, removes 1 and
    ''' keeps 0, leaving A, B and returning 2.
    ''' </summary>
    Public Function CleanUp() As Integer
        SyncLock Me
            If _Handles Is Nothing Then Return 0

            Dim count As Integer = 0

            For i As Integer = _Handles.Count - 1 To 0 Step -1
                If _Handles(i).Target IsNot Nothing Then

                Else
                    _Handles(i).Free()

                    _Handles.RemoveAt(i)

                    _HashCodes.RemoveAt(i)

                    count += 1
                End If
            Next

            Return count
        End SyncLock
    End Function

#End Region

#Region "IDisposable Interface..."

    ''' <summary>
    ''' Frees all handles and sets both lists to Nothing, which every member checks, so a second
    ''' call exits early. Only an explicit Dispose also requests a generation 0 collection in
    ''' optimized mode.
    ''' </summary>
    Private Sub Dispose(disposing As Boolean)
        SyncLock Me
            If _Handles Is Nothing Then Exit Sub

            For i As Integer = _Handles.Count - 1 To 0 Step -1
                _Handles(i).Free()
            Next

            _Handles = Nothing

            _HashCodes = Nothing

            If disposing Then
                GC.Collect(0, GCCollectionMode.Optimized)
            End If
        End SyncLock
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)

        ' The handles are already freed, so the finalizer would have nothing left to do.
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overrides Sub Finalize()
        ' An array dropped without Dispose still frees its handles.
        Dispose(False)

        MyBase.Finalize()
    End Sub

#End Region

End Class

''' <summary>
''' The typed counterpart of WeakHandleArray, with the same storage, locking and matching rules.
''' Targets are converted to T with CType on the way out.
''' </summary>
Public NotInheritable Class WeakHandleArray(Of T)

    Implements IList(Of T)

    Implements IDisposable

    Private _Handles As List(Of GCHandle)
    Private _HashCodes As List(Of Integer)

#Region "Constructors..."

    Public Sub New()
        _Handles = New List(Of GCHandle)()

        _HashCodes = New List(Of Integer)()
    End Sub

    Public Sub New(__capacity As Integer)
        _Handles = New List(Of GCHandle)(__capacity)

        _HashCodes = New List(Of Integer)(__capacity)
    End Sub

    Public Sub New(__items As IEnumerable(Of T))
        _Handles = New List(Of GCHandle)()

        _HashCodes = New List(Of Integer)()

        InternalAddRange(__items)
    End Sub

#End Region

#Region "IList(Of T) Interface..."

    Public ReadOnly Property Count As Integer Implements System.Collections.Generic.ICollection(Of T).Count
        Get
            SyncLock Me
                If _Handles Is Nothing Then
                    Return 0
                End If

                Return _Handles.Count
            End SyncLock
        End Get
    End Property
    Private ReadOnly Property IsReadOnly As Boolean Implements System.Collections.Generic.ICollection(Of T).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Default Public Property Item(index As Integer) As T Implements System.Collections.Generic.IList(Of T).Item
        Get
            SyncLock Me
                If _Handles Is Nothing OrElse index < 0 OrElse index >= _Handles.Count Then
                    Return Nothing
                End If

                ' CType of a collected target yields Nothing for T, which is the default value
                ' when T is a value type.
                Dim targetValue As T = CType(_Handles.Item(index).Target, T)

                If _Handles.Item(index).IsAllocated Then
                    Return targetValue
                End If

                Return Nothing
            End SyncLock
        End Get
        Set(Value As T)
            SyncLock Me
                ' Same replace-by-remove-and-insert as the untyped Item setter, done under one
                ' lock.
                RemoveAt(index)

                Insert(index, Value)
            End SyncLock
        End Set
    End Property

    Private Function InternalEquals(item As T, index As Integer) As Boolean
        Dim itemt As Object = _Handles.Item(index).Target

        ' A collected entry reads as Nothing, which matches a Nothing item. Otherwise a collected
        ' entry is matched by the recorded hash code.
        If Object.ReferenceEquals(item, itemt) Then
            Return True
        End If

        If item Is Nothing Then
            Return _HashCodes.Item(index) = -1
        End If

        ' A live entry matches only its own target by reference; a collected one matches by
        ' recorded hash.
        Return itemt Is Nothing AndAlso _HashCodes.Item(index) = item.GetHashCode
    End Function

    Public Function IndexOf(item As T) As Integer Implements System.Collections.Generic.IList(Of T).IndexOf
        SyncLock Me
            If _Handles Is Nothing Then
                Return -1
            End If

            ' The backward scan returns the highest matching index, as in the untyped array.
            For i As Integer = _Handles.Count - 1 To 0 Step -1
                If InternalEquals(item, i) Then
                    Return i
                End If
            Next
        End SyncLock

        Return -1
    End Function

    Public Function Contains(item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Contains
        Return Not IndexOf(item) = -1
    End Function

    Public Sub CopyTo(array() As T, arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of T).CopyTo
        SyncLock Me
            If _Handles Is Nothing Then Exit Sub

            Dim tempItems As List(Of T) = New List(Of T)(_Handles.Count)

            For i As Integer = 0 To _Handles.Count - 1
                ' Collected entries become Nothing, or the default of T, in the copy.
                tempItems.Add(CType(_Handles.Item(i).Target, T))
            Next

            For i As Integer = 0 To tempItems.Count - 1
                array(i + arrayIndex) = tempItems(i)
            Next
        End SyncLock
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
        SyncLock Me
            If _Handles Is Nothing Then
                Return New List(Of T)().GetEnumerator
            End If

            Dim tempItems As List(Of T) = New List(Of T)(_Handles.Count)

            For i As Integer = 0 To _Handles.Count - 1
                tempItems.Add(CType(_Handles.Item(i).Target, T))
            Next

            Return tempItems.GetEnumerator
        End SyncLock
    End Function

    ''' <summary>
    ''' The non-generic enumerator walks an Object snapshot of the targets.
    ''' </summary>
    Private Function Implements_IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        SyncLock Me
            If _Handles Is Nothing Then
                Return New List(Of T)().GetEnumerator
            End If

            Dim tempItems As List(Of Object) = New List(Of Object)(_Handles.Count)

            For i As Integer = 0 To _Handles.Count - 1
                tempItems.Add(_Handles.Item(i).Target)
            Next

            Return tempItems.GetEnumerator
        End SyncLock
    End Function

    Public Sub Insert(index As Integer, item As T) Implements System.Collections.Generic.IList(Of T).Insert
        SyncLock Me
            If _Handles Is Nothing OrElse _
               index < 0 OrElse index > _Handles.Count Then Exit Sub

            ' The handle and its hash are inserted together at the same index.
            _Handles.Insert(index, GCHandle.Alloc(item, GCHandleType.Weak))

            If item Is Nothing Then
                _HashCodes.Insert(index, -1)
            Else
                _HashCodes.Insert(index, item.GetHashCode)
            End If
        End SyncLock
    End Sub

    Public Sub Add(item As T) Implements System.Collections.Generic.ICollection(Of T).Add
        SyncLock Me
            If _Handles Is Nothing Then Exit Sub

            _Handles.Add(GCHandle.Alloc(item, GCHandleType.Weak))

            If item Is Nothing Then
                _HashCodes.Add(-1)
            Else
                _HashCodes.Add(item.GetHashCode)
            End If
        End SyncLock
    End Sub

    Private Sub InternalAddRange(items As IEnumerable(Of T))
        ' Declared as Object so the Is Nothing test and the call to GetHashCode work for any T.
        Dim t As Object

        For Each i As T In items
            t = i

            _Handles.Add(GCHandle.Alloc(t, GCHandleType.Weak))

            If t Is Nothing Then
                _HashCodes.Add(-1)
            Else
                _HashCodes.Add(t.GetHashCode)
            End If
        Next
    End Sub

    Public Sub AddRange(items As IEnumerable(Of T))
        SyncLock Me
            If _Handles Is Nothing Then Exit Sub

            InternalAddRange(items)
        End SyncLock
    End Sub

    Public Sub RemoveAt(index As Integer) Implements System.Collections.Generic.IList(Of T).RemoveAt
        SyncLock Me
            If _Handles Is Nothing OrElse _
               index < 0 OrElse index >= _Handles.Count Then Exit Sub

            ' Frees the handle before it leaves the list.
            _Handles(index).Free()

            _Handles.RemoveAt(index)

            _HashCodes.RemoveAt(index)
        End SyncLock
    End Sub

    Public Function Remove(item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Remove
        SyncLock Me
            If _Handles Is Nothing Then Return False

            ' Removes the last match first, as IndexOf would report it.
            For i As Integer = _Handles.Count - 1 To 0 Step -1
                If InternalEquals(item, i) Then
                    _Handles(i).Free()

                    _Handles.RemoveAt(i)

                    _HashCodes.RemoveAt(i)

                    Return True
                End If
            Next
        End SyncLock

        Return False
    End Function

    Private Sub RemoveRange(startIndex As Integer, count As Integer)
        SyncLock Me
            If _Handles Is Nothing Then Exit Sub

            For i As Integer = startIndex To startIndex + count - 1
                _Handles(i).Free()
            Next

            _Handles.RemoveRange(startIndex, count)

            _HashCodes.RemoveRange(startIndex, count)
        End SyncLock
    End Sub

    Public Sub Clear() Implements System.Collections.Generic.ICollection(Of T).Clear
        SyncLock Me
            If _Handles Is Nothing Then Exit Sub

            For i As Integer = 0 To _Handles.Count - 1
                _Handles(i).Free()
            Next

            _Handles.Clear()

            _HashCodes.Clear()
        End SyncLock
    End Sub

    Public Function CleanUp() As Integer
        SyncLock Me
            If _Handles Is Nothing Then Return 0

            Dim count As Integer = 0

            ' Scans backward so removals do not shift the entries still to be visited.
            For i As Integer = _Handles.Count - 1 To 0 Step -1
                If _Handles(i).Target IsNot Nothing Then

                Else
                    _Handles(i).Free()

                    _Handles.RemoveAt(i)

                    _HashCodes.RemoveAt(i)

                    count += 1
                End If
            Next

            Return count
        End SyncLock
    End Function

#End Region

#Region "IDisposable Interface..."

    ''' <summary>
    ''' Frees all handles and sets both lists to Nothing; a later call finds Nothing and returns at
    ''' once.
    ''' </summary>
    Private Sub Dispose(disposing As Boolean)
        SyncLock Me
            If _Handles Is Nothing Then Exit Sub

            For i As Integer = _Handles.Count - 1 To 0 Step -1
                _Handles(i).Free()
            Next

            _Handles = Nothing

            _HashCodes = Nothing

            If disposing Then
                GC.Collect(0, GCCollectionMode.Optimized)
            End If
        End SyncLock
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)

        ' The finalizer is suppressed because the handles are already released.
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overrides Sub Finalize()
        ' An array dropped without Dispose still frees its handles.
        Dispose(False)

        MyBase.Finalize()
    End Sub

#End Region

End Class
