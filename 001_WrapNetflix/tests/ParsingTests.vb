''' <summary>
''' The fields that CatalogTitle, QueueItem and RentalHistoryItem read from their XML.
''' </summary>
Public Class ParsingTests

    ''' <summary>
    ''' A Nothing connection is enough here, since the properties tested only read the XML element
    ''' and send nothing.
    ''' </summary>
    Private Shared Function Title(ByVal xml As String) As CatalogTitle
        Return CatalogTitle.ParseEntry(Nothing, XElement.Parse(xml))
    End Function

    <Fact()> _
    Public Sub CatalogTitleFields()
        Dim t As CatalogTitle = Title("<catalog_title><id>http://api.netflix.com/catalog/titles/series/7</id>" & _
            "<title short='S' regular='Series'/><box_art small='http://b/s/7.jpg' large='http://b/l/7.jpg'/>" & _
            "<link href='http://e' rel='http://schemas.netflix.com/catalog/titles.programs' title='episodes'/>" & _
            "<link href='http://f' rel='http://schemas.netflix.com/catalog/titles/format_availability' title='formats'><delivery_formats>" & _
            "<availability available_from='0'><category scheme='http://api.netflix.com/categories/title_formats' label='DVD' term='DVD'/></availability>" & _
            "<availability available_from='0'><category scheme='http://api.netflix.com/categories/title_formats' label='Blu-ray' term='Blu-ray'/></availability></delivery_formats></link>" & _
            "<category scheme='http://api.netflix.com/categories/tv_ratings' label='TV-PG' term='TV-PG'/><category scheme='http://api.netflix.com/categories/genres' label='Drama' term='Drama'/>" & _
            "<runtime>2700</runtime><average_rating>3.5</average_rating><user_rating>4.0</user_rating></catalog_title>")
        Assert.Equal("http://api.netflix.com/catalog/titles/series/7", t.Id)
        ' No link has the catalog/title rel, so TitleRef falls back to the id element.
        Assert.Equal(t.Id, t.TitleRef)
        Assert.Equal("Series", t.Title)
        Assert.Equal("http://b/l/7.jpg", t.BoxArt(BoxArtSize.Large).AbsoluteUri)
        Assert.Equal("http://e", t.EpisodesLink.Id)
        Assert.Equal("http://f", t.FormatsLink.Source.@href)
        ' DeliveryFormats searches descendants, so the labels nested in the formats link count,
        ' while the genres category is skipped because its scheme does not end in /title_formats.
        Assert.Equal(New String() {"DVD", "Blu-ray"}, t.DeliveryFormats)
        Assert.Equal(New String() {"TV-PG"}, t.TvRatings)
        ' No mpaa_ratings category gives an empty list, not Nothing.
        Assert.Empty(t.MpaaRatings)
        ' runtime holds seconds: 2700 / 60 = 45 minutes.
        Assert.Equal(45.0, t.Runtime.Value.TotalMinutes)
        ' With no release_year element Value is Nothing, so ReleaseYear stays empty instead of
        ' converting.
        Assert.Null(t.ReleaseYear)
        Assert.Equal(3.5D, t.AverageRating)
        ' user_rating has no value attribute, so its text 4.0 is read; Val gives 4, and with no
        ' name for it the Rating prints as 4.
        Assert.Equal("4", t.UserRating.ToString())
        Assert.Equal(Rating.NotInterested, Title("<t><user_rating value='not_interested'/></t>").UserRating)
        ' No user_rating element at all reads as Rating.None.
        Assert.Equal(Rating.None, Title("<t/>").UserRating)
        Assert.Null(Title("<t/>").EpisodesLink)
    End Sub

    <Fact()> _
    Public Sub QueueAndRentalItemFields()
        ' QueueItem is built with no connection, which these reads do not need.
        Dim q As New QueueItem(Nothing, XElement.Parse("<queue_item><id>http://q/available/2/9</id><position>2</position>" & _
            "<category scheme='http://api.netflix.com/categories/title_formats' label='Blu-ray' term='Blu-ray'/><updated>86400</updated>" & _
            "<title short='N' regular='Name'/><link href='http://api.netflix.com/catalog/titles/movies/9' rel='http://schemas.netflix.com/catalog/title' title='Name'/>" & _
            "<link href='http://s' rel='http://schemas.netflix.com/catalog/titles.series' title='Show'/><release_year>2004</release_year></queue_item>"))
        Assert.Equal("http://q/available/2/9", q.Id)
        Assert.Equal(2, q.Position)
        Assert.Equal("Name", q.Title)
        Assert.Equal("http://api.netflix.com/catalog/titles/movies/9", q.TitleRef)
        Assert.Equal("http://api.netflix.com/catalog/titles/movies/9", q.TitleLink().Id)
        Assert.Equal("http://s", q.Series().Id)
        ' Dates in the item elements count seconds from 1970-01-01, so 86400 is one day later.
        Assert.Equal(New DateTime(1970, 1, 2), q.Updated)
        Assert.Equal(2004, q.ReleaseYear)
        Assert.Equal("Blu-ray", q.DeliveryFormats(0))

        Dim r As New RentalHistoryItem(Nothing, XElement.Parse("<rental_history_item><title short='P' regular='Show: Pilot' episode_short='Pilot'/>" & _
            "<watched_date>172800</watched_date><viewed_time>01:30:00</viewed_time><updated>259200</updated></rental_history_item>"))
        Assert.Equal("Pilot", r.EpisodeShortTitle)
        ' 172800 seconds is two days after 1970-01-01 and 259200 three; viewed_time 01:30:00 reads
        ' as 90 minutes.
        Assert.Equal(New DateTime(1970, 1, 3), r.WatchedDate)
        Assert.Equal(TimeSpan.FromMinutes(90), r.ViewedTime)
        Assert.Equal(New DateTime(1970, 1, 4), r.Updated)
        ' An item without watched_date gives 1970-01-01, not Nothing.
        Assert.Equal(New DateTime(1970, 1, 1), New RentalHistoryItem(Nothing, XElement.Parse("<r/>")).WatchedDate)
    End Sub

End Class
