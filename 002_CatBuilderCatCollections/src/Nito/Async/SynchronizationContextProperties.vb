' Flags describing a synchronization context's guarantees; Sequential (6) and Standard (23) are
' sums of the lower flags.
Namespace Nito.Async
	<Flags>
	Public Enum SynchronizationContextProperties As Integer
		None = 0
		NonReentrantPost = 1
		NonReentrantSend = 2
		Synchronized = 4
		Sequential = 6
		SpecificAssociatedThread = 16
		Standard = 23
	End Enum
End Namespace
