''' <summary>
''' Lists blocking and trying requests for read or write locks.
''' </summary>
<System.CLSCompliant(True)>
Public Enum LockType
    Read
    Write
    TryRead
    TryWrite
End Enum
