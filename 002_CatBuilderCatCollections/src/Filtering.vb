' Declares how filter conditions are joined, by and or or, and which comparison kinds a condition
' may use.
Option Strict On
Option Explicit On
Option Infer Off

Imports System


''' <summary>
''' Joining behavior: and/or
''' </summary>
<CLSCompliant(True)> _
Public Enum FilterJunction
	JunctionAnd
	JunctionOr
End Enum

<CLSCompliant(True)> _
Public Enum FilterType
	Contains
	Matches
	Begins
	Member
	[Equals]
	NotEquals
End Enum
