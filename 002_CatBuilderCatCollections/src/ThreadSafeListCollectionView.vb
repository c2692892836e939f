' Declares a generic class that has no members of its own.
Option Strict On
Option Explicit On
Option Infer Off


Public Class ThreadSafeListCollectionView(Of T)

End Class
