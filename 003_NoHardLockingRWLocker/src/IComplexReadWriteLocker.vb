''' <summary>
''' Combines disposable read and write locks and their event and count tracking with explicit lock,
''' unlock and try calls per mode.
''' </summary>
<System.CLSCompliant(True)>
Public Interface IComplexReadWriteLocker
    Inherits ISimpleReadWriteLockerEventTracker, ISimpleReadWriteLocker

    Sub LockForReading()
    Sub UnlockForReading()
    Sub LockForWriting()
    Sub UnlockForWriting()
    Sub TryLockForWriting()
    Sub TryUnlockForWriting()
    Sub TryLockForReading()
    Sub TryUnlockForReading()

End Interface
