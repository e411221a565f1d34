Imports ClrExtensions.Net.Rest

''' <summary>
''' Anything the API returns as XML: its element and the connection that fetched it.
''' </summary>
Public Class NetflixResource
    Private m_Connection As NetflixConnection
    Private m_Source As XElement

    Public Sub New(ByVal connection As NetflixConnection, ByVal source As XElement)
        m_Connection = connection
        m_Source = source
    End Sub

    ReadOnly Property Connection() As NetflixConnection
        Get
            Return m_Connection
        End Get
    End Property

    ReadOnly Property Source() As XElement
        Get
            Return m_Source
        End Get
    End Property
End Class

''' <summary>
''' A link element: href names the resource, which Fetch reads as a catalog call.
''' </summary>
Public Class ResourceLink
    Inherits NetflixResource

    Public Sub New(ByVal connection As NetflixConnection, ByVal source As XElement)
        MyBase.New(connection, source)
    End Sub

    ReadOnly Property Id() As String
        Get
            Return Source.@href
        End Get
    End Property

    Public Function Fetch() As String
        Return Connection.RequestResource(New RestCall(RestVerb.GET, Id), Nothing)
    End Function
End Class

''' <summary>
''' A title (or person) of the catalog, read from its XML element on each call.
''' </summary>
Public Class CatalogTitle
    Inherits NetflixResource

    Public Sub New(ByVal connection As NetflixConnection, ByVal source As XElement)
        MyBase.New(connection, source)
    End Sub

    Public Shared Function ParseEntry(ByVal connection As NetflixConnection, ByVal element As XElement) As CatalogTitle
        Return New CatalogTitle(connection, element)
    End Function

    Public Overridable ReadOnly Property Id() As String
        Get
            Return Source.Elements("id").Value
        End Get
    End Property

    Public Overridable ReadOnly Property Title() As String
        Get
            Return Source.Elements("title").@regular
        End Get
    End Property

    ''' <summary>
    ''' The catalog address of the title: the title link's href, or the Id of a catalog entry.
    ''' </summary>
    ReadOnly Property TitleRef() As String
        Get
            Dim link As ResourceLink = FindRelLink("http://schemas.netflix.com/catalog/title")
            Return If(link Is Nothing, Id, link.Id)
        End Get
    End Property

    Public Function FindRelLink(ByVal rel As String) As ResourceLink
        Dim e As XElement = Source.Elements("link").FirstOrDefault(Function(l) l.@rel = rel)
        Return If(e Is Nothing, Nothing, New ResourceLink(Connection, e))
    End Function

    Public Function FindLink(ByVal title As String) As ResourceLink
        Dim e As XElement = Source.Elements("link").FirstOrDefault(Function(l) l.@title = title)
        Return If(e Is Nothing, Nothing, New ResourceLink(Connection, e))
    End Function

    ''' <summary>
    ''' The formats link; it holds delivery_formats when the call asked for formats.
    ''' </summary>
    ReadOnly Property FormatsLink() As ResourceLink
        Get
            Return FindLink("formats")
        End Get
    End Property

    ReadOnly Property EpisodesLink() As ResourceLink
        Get
            Return FindLink("episodes")
        End Get
    End Property

    ReadOnly Property BoxArt(ByVal size As BoxArtSize) As Uri
        Get
            Return New Uri(Source.Elements("box_art").Attributes(size.ToString().ToLowerInvariant()).First().Value)
        End Get
    End Property

    ReadOnly Property UserRating() As Rating
        Get
            Dim e As XElement = Source.Element("user_rating")
            If e Is Nothing Then Return Rating.None
            Return If(e.@value, e.Value).RatingEnum()
        End Get
    End Property

    ReadOnly Property AverageRating() As Decimal
        Get
            Return Val(Source.Elements("average_rating").Value)
        End Get
    End Property

    ReadOnly Property ReleaseYear() As Integer?
        Get
            Dim year As String = Source.Elements("release_year").Value
            If year Is Nothing Then Return Nothing
            Return CInt(year)
        End Get
    End Property

    ''' <summary>
    ''' The runtime element holds seconds.
    ''' </summary>
    ReadOnly Property Runtime() As TimeSpan?
        Get
            Dim seconds As String = Source.Elements("runtime").Value
            If seconds Is Nothing Then Return Nothing
            Return TimeSpan.FromSeconds(Val(seconds))
        End Get
    End Property

    ReadOnly Property MpaaRatings() As List(Of String)
        Get
            Return Labels(Source.Elements("category"), "mpaa_ratings")
        End Get
    End Property

    ReadOnly Property TvRatings() As List(Of String)
        Get
            Return Labels(Source.Elements("category"), "tv_ratings")
        End Get
    End Property

    ''' <summary>
    ''' The title_formats labels, such as "DVD" and "Blu-ray": the item's own (a disc queue entry's
    ''' format) first, then those inside its formats link.
    ''' </summary>
    ReadOnly Property DeliveryFormats() As List(Of String)
        Get
            Return Labels(Source.Descendants("category"), "title_formats")
        End Get
    End Property

    Private Shared Function Labels(ByVal categories As IEnumerable(Of XElement), ByVal scheme As String) As List(Of String)
        Return categories.Where(Function(c) c.@scheme.EndsWith("/" & scheme)).Select(Function(c) c.@label).ToList()
    End Function

End Class
