Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel


''' <summary>
''' List Changed interface
''' 1. Defines the custom list changed events
''' 2. Offers implementions for raising the events
''' </summary>

<CLSCompliant(True)> _
Public Interface IListChangedEvents

#Region " List Changed "
	''' <summary>
	''' Uses the standard ListChangedEventHandler signature, so ListChangedEventArgs describes
	''' each change.
	''' </summary>
	Event ListChanged As ListChangedEventHandler
#End Region

End Interface

''' <summary>
''' Advanced List Changed interface
''' For backwards compatibility: should not be required.
''' </summary>

<CLSCompliant(True)> _
Public Interface IAdvancedListChangedEvents
	Inherits IListChangedEvents

#Region " List Changed "
	' Note: To inform a connection that it is to be removed (sever an object from
	' its connection), raise the ListChanged event handler.
	Event BeforeListChanged As ListChangedEventHandler
#End Region

End Interface
