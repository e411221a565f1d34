' Wraps a recommended title's XML, reading its predicted_rating element as a Decimal on every
' access in addition to the base title data.
Imports System.Xml.Linq

Public Class RecommendationItem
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
