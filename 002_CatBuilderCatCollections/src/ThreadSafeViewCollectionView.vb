' A WPF ListCollectionView subclass: by default it wraps a new, empty ObservableCollection(Of T);
' otherwise it wraps the given IList.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel
Imports System.Windows.Data
Public Class ThreadSafeViewCollectionView(Of T)
	Inherits ListCollectionView

	Public Sub New()

		MyBase.New(New ObservableCollection(Of T))
	End Sub

	Public Sub New(ByVal __list As IList)

		MyBase.New(__list)
	End Sub

End Class
