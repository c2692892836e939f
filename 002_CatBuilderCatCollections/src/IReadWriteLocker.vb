' Declares the full reader/writer lock contract: the complex locker plus disposal, counts of
' waiting writers and readers, a thread-safety switch and per-thread lock checks.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.ComponentModel

<CLSCompliant(True)> _
Public Interface IReadWriteLocker
	Inherits IComplexReadWriteLocker, IDisposable
	ReadOnly Property WaitingOnWritingCount() As Integer
	ReadOnly Property WaitingOnReading() As Integer
	Property IsThreadSafe() As Boolean
	Function IsCurrentThreadLockedForReading() As Boolean
	Function IsCurrentThreadLockedForWriting() As Boolean
End Interface
