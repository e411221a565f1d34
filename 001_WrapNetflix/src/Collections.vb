Imports System.Collections.ObjectModel

''' <summary>
''' Each collection only wraps the list it is handed, as ReadOnlyCollection does: callers cannot add
''' or remove through it, but later changes to that list show through, and a Nothing list throws
''' ArgumentNullException.
''' </summary>
Public Class RentalHistoryCollection
    Inherits ReadOnlyCollection(Of RentalHistoryItem)

    Public Sub New(ByVal items As List(Of RentalHistoryItem))
        MyBase.New(items)
    End Sub
End Class

Public Class RecommendationCollection
    Inherits ReadOnlyCollection(Of RecommendationItem)

    Public Sub New(ByVal items As List(Of RecommendationItem))
        MyBase.New(items)
    End Sub
End Class

Public Class CatalogTitleCollection
    Inherits ReadOnlyCollection(Of CatalogTitle)

    Public Sub New(ByVal items As List(Of CatalogTitle))
        MyBase.New(items)
    End Sub
End Class

Public Class RatingCollection
    Inherits ReadOnlyCollection(Of RatingItem)

    Public Sub New(ByVal items As List(Of RatingItem))
        MyBase.New(items)
    End Sub
End Class
