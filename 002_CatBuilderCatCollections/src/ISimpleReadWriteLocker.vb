Option Strict On
Option Explicit On
Option Infer Off

Imports System

''' <summary>
''' (Generic) Interface for a Single Reader/Writer Lock mechanism
''' </summary>
<CLSCompliant(True)> _
Public Interface ISimpleReadWriteLocker

	''' <summary>
	''' Both return IDisposable, which fits holding the lock inside a Using block. Read and
	''' write locks are requested separately.
	''' </summary>
	Function GetReadLock() As IDisposable
	Function GetWriteLock() As IDisposable

End Interface

''' <summary>
''' (Generic) Interface for a Multiple Reader/Writer Lock mechanism
''' </summary>
<CLSCompliant(True)> _
Public Interface IComplexReadWriteLocker
	Inherits ISimpleReadWriteLockerEventTracker, ISimpleReadWriteLocker
	''' <summary>
	''' Explicit lock and unlock calls, an alternative to the IDisposable-returning Get methods.
	''' </summary>
	Sub LockForReading()
	Sub UnlockForReading()
	Sub LockForWriting()
	Sub UnlockForWriting()
End Interface
