' Reads rental-history fields from a title's XML on every access: the watched and updated times as
' Unix seconds, the viewed duration and the episode short title.
Imports System.Xml.Linq

Public Class RentalHistoryItem
    Inherits CatalogTitle

    Public Sub New(ByVal connection As NetflixConnection, ByVal source As XElement)
        MyBase.New(connection, source)
    End Sub

    ReadOnly Property WatchedDate() As DateTime
        Get
            Dim ns As XNamespace = XNamespace.Get("")
            Dim w As XName = ns.GetName("watched_date")
            ' A missing watched_date converts to 0 before FromUnixTime.
            Return ClrExtensions.DateTimeExtension.FromUnixTime(CType(Source.Elements(w).Value, Long))
        End Get
    End Property

    ReadOnly Property ViewedTime() As TimeSpan
        Get
            Dim ns As XNamespace = XNamespace.Get("")
            Dim v As XName = ns.GetName("viewed_time")
            ' A missing viewed_time makes Value Nothing, and TimeSpan.Parse then throws.
            Return TimeSpan.Parse(Source.Elements(v).Value)
        End Get
    End Property

    ReadOnly Property EpisodeShortTitle() As String
        Get
            Dim ns As XNamespace = XNamespace.Get("")
            Dim t As XName = ns.GetName("title")
            ' The episode_short attribute of the first title element, or Nothing when it is
            ' absent.
            Return Source.Elements(t).@episode_short
        End Get
    End Property

    ReadOnly Property Updated() As Date
        Get
            Dim ns As XNamespace = XNamespace.Get("")
            Dim r As XName = ns.GetName("updated")
            Return ClrExtensions.DateTimeExtension.FromUnixTime(CType(Source.Elements(r).Value, Long))
        End Get
    End Property
End Class
