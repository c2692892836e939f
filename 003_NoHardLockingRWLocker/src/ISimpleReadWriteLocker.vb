''' <summary>
''' Locks come back as IDisposable handles. A Using block releases them, and it also accepts the
''' Nothing a Try call may return.
''' </summary>
<System.CLSCompliant(True)>
Public Interface ISimpleReadWriteLocker
  '' Note that if a thread is locked for writing, it is also able to read as well
  Function GetReadLock() As IDisposable
  '' Note that if a thread is locked for writing, it is also able to write
  Function GetWriteLock() As IDisposable
  '' Note that the lock returned might be nothing, due to timeout or something
  Function TryGetReadLock() As IDisposable
  '' Note that the lock returned might be nothing, due to timeout or something
  Function TryGetWriteLock() As IDisposable

End Interface
