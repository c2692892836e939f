' Names the two kinds of lock a caller may ask for: read and write.
Option Strict On
Option Explicit On
Option Infer Off

Imports System


<CLSCompliant(True)> _
Public Enum LockType
	[Read]
	[Write]
End Enum
