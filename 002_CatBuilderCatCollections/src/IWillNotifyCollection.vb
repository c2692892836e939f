Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic

<CLSCompliant(True)> _
	Public Interface IWillNotifyCollection

	''' <summary>
	''' Default property keyed by collection, so each registered collection can carry its own
	''' predicted position.
	''' </summary>
	Default Property PredictedPosition(ByVal collection As ISortingList) As Integer

	''' <summary>
	''' Adds a collection to the list of collections that can be notified of a transaction change event.
	''' </summary>
	''' <param name="collection">Collection to add.</param>
	Sub AddCollection(ByVal collection As ISortingList)

	''' <summary>
	''' Removes a collection from the list of collections that can be notified of a transaction change event.
	''' </summary>
	''' <param name="collection">Collection to remove.</param>
	Sub RemoveCollection(ByVal collection As ISortingList)

	''' <summary>
	''' Determines if a collection already exists in the list of collections that can be notified of a transaction change event.
	''' </summary>
	''' <param name="collection">Collection to find.</param>
	''' <returns>True of False, if the collection is in the list.</returns>
	Function ContainsCollection(ByVal collection As ISortingList) As Boolean

End Interface
