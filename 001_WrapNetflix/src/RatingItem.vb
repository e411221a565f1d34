' Wraps a rated title's XML so that, besides the base title data, its predicted_rating element is
' read as a Decimal on each access.
Imports System.Xml.Linq

Public Class RatingItem
    Inherits CatalogTitle

    Public Sub New(ByVal connection As NetflixConnection, ByVal source As XElement)
        MyBase.New(connection, source)
    End Sub

    Public ReadOnly Property PredictedRating() As Decimal
        Get
            Dim ns As XNamespace = XNamespace.Get("")
            Dim e As XName = ns.GetName("predicted_rating")
            Return CType(Source.Elements(e).Value, Decimal)
        End Get
    End Property

End Class
