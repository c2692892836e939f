Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.ComponentModel

''' <summary>
''' Informs other object of locking and unlocking events
''' </summary>
<CLSCompliant(True)> _
Public Interface ISimpleReadWriteLockerEventTracker

	''' <summary>
	''' Counts of held locks. The events below carry no arguments.
	''' </summary>
	ReadOnly Property ReadLockCount() As Integer
	ReadOnly Property WriteLockCount() As Integer

	Event LockedForReading()
	Event UnlockedForReading()

	Event LockedForWriting()
	Event UnlockedForWriting()

End Interface
