' Implements ISynchronizeInvoke on top of the SynchronizationContext that is current when the
' object is constructed, so callers can marshal delegates onto that context. BeginInvoke posts the
' call asynchronously and returns an AsyncResult that the posted callback fills and signals.
' EndInvoke waits on it, releases its wait handle, and returns the result or rethrows the captured
' error. Invoke uses Send instead, blocking until the call finishes and reading the outcome from a
' ReturnValue holder. Both paths run the delegate through DynamicInvoke, so exceptions thrown by
' the method arrive wrapped in TargetInvocationException.
Imports System.ComponentModel
Imports FCL = System.Collections.Generic
Imports System.Threading

Namespace Nito.Async
    Public NotInheritable Class GenericSynchronizingObject
        Implements ISynchronizeInvoke
        Private Delegate Sub AsyncDelegate(ByVal delCallBackDelegate As [Delegate], ByVal objCallBackSyncContext As SynchronizationContext)
        Private _synchronizationContext As SynchronizationContext
        ''' <summary>
        ''' Stays 0 unless the context type is registered as tied to a specific thread; since
        ''' managed thread ids are positive, 0 makes InvokeRequired always False.
        ''' </summary>
        Private _synchronizationContextThreadId As Integer

        Sub New()
            _synchronizationContext = SynchronizationContext.Current
            ' SynchronizationContext.CurrentはThreadStaticした方が速そう
            If _synchronizationContext Is Nothing Then
                ' The base SynchronizationContext runs Send inline on the calling thread and
                ' queues Post work to the thread pool, so without a current context, calls are not
                ' marshalled to any particular thread.
                _synchronizationContext = New SynchronizationContext
                ' SynchronizationContext::Currentの実体は(SynchronizationContext_Static).m_synchronizationContextに格納されたSynchronizationContext型オブジェクト
                ' SetSynchronizationContext()を呼ぶとm_synchronizationContextに格納
                ' SetSynchronizationContext()が呼ばれてない＝スレッド内で初めて本メソッドを呼んだ場合はSynchronizationContext::Currentは常にNothing
                ' Forms(及びWPFも？)はきちんとSetSynchronizationContext()を呼んでいるが
                ' Webformsは呼んでいないのでSynchronizationContext_Staticを作る＝SynchronizationContextは常にNothing
            End If

            If (SynchronizationContextRegister.Lookup(_synchronizationContext.GetType()) And SynchronizationContextProperties.SpecificAssociatedThread) = SynchronizationContextProperties.SpecificAssociatedThread Then
                ' Records the constructing thread as the context's thread, so the object must be
                ' created on the thread that owns that context.
                _synchronizationContextThreadId = Thread.CurrentThread.ManagedThreadId
            End If
        End Sub

        Public ReadOnly Property InvokeRequired() As Boolean Implements ISynchronizeInvoke.InvokeRequired
            Get
                Return _synchronizationContextThreadId > 0 AndAlso _synchronizationContextThreadId <> Thread.CurrentThread.ManagedThreadId
            End Get
        End Property

        ''' <summary>
        ''' Holds completion state shared between the posted callback, which calls Done, and
        ''' EndInvoke, which waits; the lock guards the flag and the lazily created wait handle.
        ''' </summary>
        Private NotInheritable Class AsyncResult
            Implements IAsyncResult
            Private _asyncWaitHandle As Threading.ManualResetEvent
            Private _isCompleted As Boolean
            Private _syncObject As Object = New Object


            Property ReturnValue() As Object

            Property [Error]() As Exception

            Public ReadOnly Property AsyncState() As Object Implements IAsyncResult.AsyncState
                Get
                    Return Nothing
                End Get
            End Property

            Public ReadOnly Property AsyncWaitHandle() As System.Threading.WaitHandle Implements IAsyncResult.AsyncWaitHandle
                Get
                    SyncLock _syncObject
                        If _asyncWaitHandle Is Nothing Then
                            ' The handle starts signalled if Done already ran, so a waiter that
                            ' asks for it after completion does not block.
                            _asyncWaitHandle = New Threading.ManualResetEvent(_isCompleted)
                        End If
                        Return _asyncWaitHandle
                    End SyncLock
                End Get
            End Property

            ReadOnly Property CompletedSynchronously() As Boolean Implements IAsyncResult.CompletedSynchronously
                Get
                    Return False
                End Get
            End Property

            ReadOnly Property IsCompleted() As Boolean Implements IAsyncResult.IsCompleted
                Get
                    SyncLock _syncObject
                        Return _isCompleted
                    End SyncLock
                End Get
            End Property

            Sub Done()
                SyncLock _syncObject
                    _isCompleted = True
                    If _asyncWaitHandle IsNot Nothing Then
                        _asyncWaitHandle.Set()
                    End If
                End SyncLock
            End Sub

            ''' <summary>
            ''' If the call is not yet complete, reading AsyncWaitHandle creates the handle under
            ''' the lock. Done then either signals it or has already set the flag so that it was
            ''' created signalled, and afterwards the handle is closed.
            ''' </summary>
            Sub WaitForAndDispose()
                If _isCompleted Then
                    SyncLock _syncObject
                        If _asyncWaitHandle IsNot Nothing Then
                            _asyncWaitHandle.Close()
                            _asyncWaitHandle = Nothing
                        End If
                    End SyncLock
                Else
                    AsyncWaitHandle.WaitOne()
                    ' IsCompleted = True の状態でAsyncWaitHandleにアクセスされた場合
                    ' _iscopmleted = Trueとした後でAsyncWaitHandleがアクセスされ新しいManualResetEventがインスタンス化された後
                    ' Dispose()が呼ばれるだけ
                    SyncLock _syncObject
                        _asyncWaitHandle.Close()
                        _asyncWaitHandle = Nothing
                    End SyncLock
                End If
            End Sub
        End Class

        Private NotInheritable Class ReturnValue
            Public Property ReturnedValue() As Object
            Public Property [Error]() As Exception
        End Class


        ''' <summary>
        ''' Runs wherever the context dispatches posted work. The exception is stored instead of
        ''' escaping so EndInvoke can rethrow it on the caller's thread, and Done is called in both
        ''' cases.
        ''' </summary>
        Private Function SynchronizationPost(ByVal state As Object, ByVal method As [Delegate], ByVal args() As Object) As AsyncResult
            Dim asyncresultparam As AsyncResult = TryCast(state, AsyncResult)
            Try
                asyncresultparam.ReturnValue = method.DynamicInvoke(args)
            Catch ex As Exception
                asyncresultparam.Error = ex
            End Try

            asyncresultparam.Done()
            Return asyncresultparam
        End Function

        ''' <summary>
        ''' 同期後メソッドを呼ぶ
        ''' </summary>
        Public Function BeginInvoke(ByVal method As [Delegate], ByVal args() As Object) As IAsyncResult Implements ISynchronizeInvoke.BeginInvoke
            Dim _AsyncResultOut As IAsyncResult = New AsyncResult
            ' The AsyncResult is passed as Post's state and cast back inside SynchronizationPost.
            _synchronizationContext.Post(Sub(state) SynchronizationPost(state, method, args), _AsyncResultOut)
            Return _AsyncResultOut
        End Function

        Public Function EndInvoke(ByVal result As IAsyncResult) As Object Implements ISynchronizeInvoke.EndInvoke
            Dim Result_in As AsyncResult = TryCast(result, AsyncResult)
            ' Blocks until the posted call has finished, then closes the wait handle.
            Result_in.WaitForAndDispose()
            If Result_in.Error IsNot Nothing Then
                Throw Result_in.Error
            End If
            Return Result_in.ReturnValue
        End Function


        Private Function SynchronizationSend(ByVal ret As ReturnValue, ByVal method As [Delegate], ByVal args() As Object) As ReturnValue
            Try
                ret.ReturnedValue = method.DynamicInvoke(args)
            Catch ex As Exception
                ret.Error = ex
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' 同期後methodを呼び出し<br/>
        ''' 同期後methodから戻らず、かつcallerが同期後スレッドを待っている場合はデッドロック
        ''' </summary>
        ''' <remarks>callerがUIスレッドの場合、methodは絶対にUIスレッドでコールバックしない(必要な場合BeginInvokeを使う)</remarks>
        Public Function Invoke(ByVal method As [Delegate], ByVal args() As Object) As Object Implements ISynchronizeInvoke.Invoke
            Dim recievedvalue As ReturnValue = New ReturnValue
            ' Send blocks until the delegate has run, so recievedvalue is filled before the Error
            ' check reads it. The state argument is unused because the lambda captures the holder.
            _synchronizationContext.Send(Sub(state) SynchronizationSend(recievedvalue, method, args), Nothing)
            If recievedvalue.Error IsNot Nothing Then
                Throw recievedvalue.Error
            End If
            Return recievedvalue.ReturnedValue
        End Function

    End Class
End Namespace
