Namespace ThreadSafeClasses

    ''' <summary>
    ''' A list guarded by a ReadWriteLocker. For Each walks a copy taken under a read lock, so the
    ''' loop body may set items through the indexer.
    ''' </summary>
    Public Class ThreadSafeList(Of T)
        Implements IEnumerable(Of T)

#Region " Fields "
        Private _List As List(Of T)
        Private _Lock As ReadWriteLocker
#End Region

#Region " Constructor "
        ''' <param name="__isThreadSafe">Handed to the locker as its isThreadSafe</param>
        Public Sub New(ByVal __items As IEnumerable(Of T), ByVal __isThreadSafe As Boolean)
            _List = New List(Of T)(__items)
            _Lock = New ReadWriteLocker(__isThreadSafe)
        End Sub
#End Region

#Region " Methods "
        Default Public Property Item(ByVal __index As Integer) As T
            Get
                Using _Lock.GetReadLock()
                    Return _List(__index)
                End Using
            End Get
            Set(ByVal value As T)
                Using _Lock.GetWriteLock()
                    _List(__index) = value
                End Using
            End Set
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Using _Lock.GetReadLock()
                Return New List(Of T)(_List).GetEnumerator()
            End Using
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
#End Region

    End Class

End Namespace
