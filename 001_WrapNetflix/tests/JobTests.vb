Imports System.Net

''' <summary>
''' Each library job through its public calls, against a fresh stand-in server started in-process
''' for every test; the default proxy points the code's addresses at it.
''' </summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' The server and the connection share this key and secret, so the HMAC-SHA1 signatures the
    ''' connection computes are the ones the server accepts; a different secret gets 401.
    ''' </summary>
    Private Const Key As String = "test-key"
    Private Const Secret As String = "test-secret"
    Private Const Movies As String = "http://api.netflix.com/catalog/titles/movies/"
    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards, so every test gets its
    ''' own server, connection and signed-in user.
    ''' </summary>
    Private ReadOnly server As New NetflixService.Server(Key, Secret)
    Private ReadOnly connection As New NetflixConnection(Key, Secret)
    Private ReadOnly user As User

    Public Sub New()
        ' DefaultWebProxy is process-wide, so every request to the api.netflix.com addresses goes
        ' to the local server's port; it must be set before the sign-in on the next line.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & server.Port)
        user = New User(connection.GetRequestToken().ConvertToAccessToken(), connection)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Dispose()
    End Sub

    ''' <summary>
    ''' Joining titles with | lets one assert check a whole list and its order.
    ''' </summary>
    Private Shared Function Titles(ByVal items As IEnumerable(Of CatalogTitle)) As String
        Return String.Join("|", items.Select(Function(t) t.Title))
    End Function

    <Fact()> _
    Public Sub SignInGivesTheUsersAccessToken()
        Dim requestToken As RequestToken = connection.GetRequestToken()
        Assert.StartsWith("https://api-user.netflix.com/oauth/login?oauth_token=", requestToken.PermissionUrl)
        Assert.EndsWith("&oauth_consumer_key=" & Key, requestToken.PermissionUrl)
        Dim token As AccessToken = requestToken.ConvertToAccessToken()
        Assert.Equal("T1ada", token.UserId)
        Assert.NotEmpty(token.Token)
        Assert.NotEmpty(token.TokenSecret)
        ' A request token converts only once; the second attempt throws InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Function() requestToken.ConvertToAccessToken())

        ' The AccessToken constructor parses a form-encoded reply and decodes %20 to a space.
        Dim parsed As New AccessToken("oauth_token=a%20b&oauth_token_secret=s&user_id=u")
        Assert.Equal("a b|s|u", parsed.Token & "|" & parsed.TokenSecret & "|" & parsed.UserId)
    End Sub

    <Fact()> _
    Public Sub AFailedExchangeCanBeTriedAgain()
        Dim requestToken As RequestToken = connection.GetRequestToken()
        ' Port 1 refuses the connection, so the WebException has no response and Send's filtered
        ' Catch passes it on unchanged; the retry on the right port still succeeds, so a failed
        ' exchange does not use up the request token.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:1")
        Assert.ThrowsAny(Of WebException)(Function() requestToken.ConvertToAccessToken())
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & server.Port)
        Assert.Equal("T1ada", requestToken.ConvertToAccessToken().UserId)
    End Sub

    <Fact()> _
    Public Sub AWrongConsumerSecretIsRefused()
        Dim e As WebException = Assert.Throws(Of WebException)(Function() New NetflixConnection(Key, "wrong").GetRequestToken())
        ' Send rethrows with the response body as Message, so the message itself parses as the XML
        ' error.
        Assert.Equal("401", XElement.Parse(e.Message).Element("status_code").Value)
    End Sub

    <Fact()> _
    Public Sub GetUserReadsNamesAndFormats()
        user.GetUser()
        Assert.Equal("Ada Byron", user.FirstName & " " & user.LastName)
        Assert.Equal(New Object() {"DVD", "Blu-ray"}, user.Preferences.ToArray())
    End Sub

    <Fact()> _
    Public Sub DiscQueueListsAddsAndRemoves()
        Dim queue As DiscQueue = user.DiscQueue
        ' Reading Count loads the queue; LastRefresh shows nothing is fetched before that.
        Assert.Equal(4, queue.Count)
        Assert.Equal("The Long Road", queue(0).Title)
        Assert.Equal(Movies & "60000001", queue(0).TitleRef)
        ' Id is the queue entry's own address, while TitleRef is the catalog title it links to.
        Assert.Equal("http://api.netflix.com/users/T1ada/queues/disc/available/1/60000001", queue(0).Id)
        Assert.Equal("Blu-ray", queue.ItemByPosition(3).DeliveryFormats(0))
        queue.GetAvailable()
        Assert.Equal("The Long Road|Harbour Lights: Season 1: Disc 1|Iron Harbor", Titles(queue))
        queue.GetSaved()
        Assert.Equal("Last Light", Titles(queue))

        queue.Add(Movies & "60000003")
        queue.AddDisc("60000008", 1, 1)
        ' Positions 0 and -1 both leave the title at the end, and a Nothing format gives DVD, as
        ' the asserts below show; the call above with format 1 gave Blu-ray at the head.
        queue.AddDisc("60000004", 0, Nothing)
        queue.AddDisc("60000006", -1, Nothing)
        ' After the adds the queue lists every title again, not only the saved one GetSaved left.
        Assert.Equal("Summer of Kites|The Long Road|Harbour Lights: Season 1: Disc 1|Iron Harbor|Last Light|A Quiet Field|Paper Moons|The Baker's Daughter", Titles(queue))
        Assert.Equal("Blu-ray|DVD|DVD", queue(0).DeliveryFormats(0) & "|" & queue(6).DeliveryFormats(0) & "|" & queue(7).DeliveryFormats(0))

        ' Four removal forms in turn: by item, by position, by title number with its position, and
        ' by item Id. Traced: dropping Summer of Kites leaves The Baker's Daughter at 7, then A
        ' Quiet Field sits at 5, and once it goes Paper Moons moves up to 5.
        queue.Remove(queue(0))
        queue.Remove(7)
        queue.Remove("60000003", 5)
        queue.Remove(queue.ItemByPosition(5).Id)
        Assert.Equal("The Long Road|Harbour Lights: Season 1: Disc 1|Iron Harbor|Last Light", Titles(queue))
    End Sub

    <Fact()> _
    Public Sub InstantQueueListsAddsAndRemoves()
        Dim queue As InstantQueue = user.InstantQueue
        Assert.Equal("Harbour Lights|A Quiet Field|Cold Front", Titles(queue))
        Assert.NotNull(queue(0).EpisodesLink)
        queue.RefreshAvailable()
        Assert.Equal(3, queue.Count)
        ' Position 1 puts the new title ahead of the three already there.
        queue.Add(Movies & "60000005", 1)
        Assert.Equal("Night Train to Oslo|Harbour Lights|A Quiet Field|Cold Front", Titles(queue))
        queue.Remove("60000005", 1)
        ' The indexer is zero-based, so after the first removal queue(2) is Cold Front.
        queue.Remove(queue(2))
        Assert.Equal("Harbour Lights|A Quiet Field", Titles(queue))
    End Sub

    <Fact()> _
    Public Sub AtHomeAndTopTitles()
        Assert.Equal("Paper Moons|Night Train to Oslo", Titles(user.AtHome))
        user.AtHome.getTop25()
        ' getTop25 replaces the listed titles rather than adding to them.
        Assert.Equal("Night Train to Oslo|The Long Road|Iron Harbor|Cold Front", Titles(user.AtHome))
    End Sub

    <Fact()> _
    Public Sub RentalHistoryByKind()
        Assert.Equal(7, user.GetRentalHistory(RentalHistoryType.All, 100).Count)
        Assert.Equal("Night Train to Oslo|Paper Moons|The Baker's Daughter|Iron Harbor", Titles(user.GetRentalHistory(RentalHistoryType.Shipped, 100)))
        Assert.Equal("The Baker's Daughter|Iron Harbor", Titles(user.GetRentalHistory(RentalHistoryType.Returned, 100)))
        Dim watched As RentalHistoryCollection = user.GetRentalHistory(RentalHistoryType.Watched, 100)
        Assert.Equal("The Storm", watched(0).EpisodeShortTitle)
        Assert.Equal(TimeSpan.FromMinutes(44), watched(0).ViewedTime)
        ' The watched date is a whole day, four days back in UTC, and Updated carries the same
        ' value.
        Assert.Equal(DateTime.UtcNow.Date.AddDays(-4), watched(0).WatchedDate)
        Assert.Equal(watched(0).WatchedDate, watched(0).Updated)
        ' A start of 1 skips the first watched entry.
        Assert.Equal("Harbour Lights: Season 1: Pilot|A Quiet Field", Titles(user.GetRentalHistory(RentalHistoryType.Watched, 1, 100)))
    End Sub

    <Fact()> _
    Public Sub PagingAdvancesByWhatAPageReturnedAndStopsAtMaxResults()
        ' The stand-in gives at most five entries a page, so six take a second page, cut after one.
        Dim all As RentalHistoryCollection = user.GetRentalHistory(RentalHistoryType.All, 100)
        ' With five a page, a maximum of 6 takes the first page's five, then asks from index 5 and
        ' keeps one.
        Assert.Equal(Titles(all.Take(6)), Titles(user.GetRentalHistory(RentalHistoryType.All, 6)))
        ' Start 1 shifts both pages by one: entries 1 to 5, then one from 6.
        Assert.Equal(Titles(all.Skip(1).Take(6)), Titles(user.GetRentalHistory(RentalHistoryType.All, 1, 6)))
        ' A maximum below the page size keeps only the first two of the first page.
        Assert.Equal(Titles(all.Take(2)), Titles(user.GetRentalHistory(RentalHistoryType.All, 2)))
        ' Negative one gives the entire set.
        Assert.Equal(Titles(all), Titles(user.GetRentalHistory(RentalHistoryType.All, -1)))
    End Sub

    <Fact()> _
    Public Sub RecommendationsWithPredictedRatings()
        Dim recommendations As RecommendationCollection = user.GetRecommedations(10, TitleExpansions.Formats)
        Assert.Equal("Summer of Kites|The Long Road|Night Train to Oslo|Paper Moons", Titles(recommendations))
        Assert.Equal(4.3D, recommendations(0).PredictedRating)
        Assert.Equal("The Long Road|Night Train to Oslo", Titles(user.GetRecommedations(2, 1, TitleExpansions.None)))
        ' A start past the four recommendations gives Nothing, not an empty collection.
        Assert.Null(user.GetRecommedations(10, 4, TitleExpansions.None))
    End Sub

    <Fact()> _
    Public Sub SimilarTitles()
        Assert.Equal("Iron Harbor|A Quiet Field|Night Train to Oslo", Titles(user.GetSimilars("60000001", 0, 10)))
        Assert.Equal("A Quiet Field|Night Train to Oslo", Titles(user.GetSimilars("60000001", 1, 10)))
        ' The four-argument form with 0 as its third argument matches the three-argument form with
        ' the same start and maximum.
        Assert.Equal("A Quiet Field|Night Train to Oslo", Titles(user.GetSimilars("60000001", 1, 0, 10)))
        Assert.Equal("Iron Harbor", Titles(user.GetSimilars("60000001", 0, 0, 1)))
    End Sub

    <Fact()> _
    Public Sub RatingsAreReadSetAndAdded()
        Dim refs As New List(Of String)(New String() {Movies & "60000006", Movies & "60000001"})
        Dim ratings As RatingCollection = user.GetRatings(refs)
        ' Rating has no member for four stars, so the value converts straight to 4; the unrated
        ' title reads as Rating.None yet still carries a predicted rating.
        Assert.Equal(4, CInt(ratings(0).UserRating))
        Assert.Equal(Rating.None, ratings(1).UserRating)
        Assert.Equal(4.1D, ratings(1).PredictedRating)
        ' A Nothing list of refs gives Nothing back.
        Assert.Null(user.GetRatings(Nothing))

        user.SetRating(Movies & "60000001", "3")
        user.SetRating(Movies & "60000006", "5")
        Dim e As WebException = Assert.Throws(Of WebException)(Sub() user.SetRating(Movies & "99999999", "5"))
        Assert.Equal("404", XElement.Parse(e.Message).Element("status_code").Value)
        ratings = user.GetRatings(refs)
        ' A star rating prints as its number because Rating names only NotInterested and None; the
        ' order follows the refs list.
        Assert.Equal("5|3", ratings(0).UserRating.ToString() & "|" & ratings(1).UserRating.ToString())

        Dim recommendations As RecommendationCollection = user.GetRecommedations(10, TitleExpansions.None)
        user.AddUserRatings(recommendations)
        ' AddUserRatings leaves the unrated first title at None and gives The Long Road the 3 set
        ' above.
        Assert.Equal("None|3", recommendations(0).UserRating.ToString() & "|" & recommendations(1).UserRating.ToString())
        Dim similars As CatalogTitleCollection = user.GetSimilars("60000004", 0, 10)
        user.AddUserRatings(similars)
        ' The same call fills ratings on a CatalogTitleCollection of similars.
        Assert.Equal(5, CInt(similars(0).UserRating))
    End Sub

    <Fact()> _
    Public Sub CatalogGivesTheFullTitle()
        Dim title As CatalogTitle = connection.Catalog.GetFullTitle(Movies & "60000001")
        Assert.Equal("The Long Road", title.Title)
        ' The formats expansion puts the formats link's title_formats labels, instant included,
        ' under the title, where DeliveryFormats finds them.
        Assert.Equal("DVD|Blu-ray|instant", String.Join("|", title.DeliveryFormats))
        ' Fetch sends the link's href signed with the consumer pair only and returns the raw
        ' reply.
        Assert.Contains("<delivery_formats>", title.FormatsLink.Fetch())
        Dim person As CatalogTitle = connection.Catalog.GetFullTitle("http://api.netflix.com/catalog/people/101")
        ' The filmography expansion on a person's address yields three filmography items.
        Assert.Equal(3, person.Source.Descendants("filmography_item").Count())
    End Sub

    <Fact()> _
    Public Sub AQueueRefreshesLazilyAndOnlyOnce()
        Dim queue As DiscQueue = user.DiscQueue
        Assert.Null(queue.LastRefresh)
        Assert.Equal(4, queue.Count)
        Assert.NotNull(queue.LastRefresh)
        Dim other As New User(user.AccessToken, connection)
        ' A second user on the same token changes the queue on the server; this queue keeps its
        ' loaded four, through Count and through enumeration, until Refresh.
        other.DiscQueue.Add(Movies & "60000003")
        Assert.Equal(4, queue.Count)
        Assert.Equal(4, queue.ToList().Count)
        queue.Refresh()
        Assert.Equal(5, queue.Count)
    End Sub

    <Fact()> _
    Public Sub AnAddCarriesTheQueuesETag()
        Dim other As New User(user.AccessToken, connection)
        Assert.Equal(4, user.DiscQueue.Count)
        other.DiscQueue.Add(Movies & "60000003")
        ' The disc queue refreshes before it posts, so its ETag is current.
        user.DiscQueue.Add(Movies & "60000004")
        ' Counted: the 4 first loaded, plus the other user's add, plus this one.
        Assert.Equal(6, user.DiscQueue.Count)

        ' So does the instant queue.
        Assert.Equal(3, user.InstantQueue.Count)
        other.InstantQueue.Add(Movies & "60000005")
        user.InstantQueue.Add(Movies & "60000001")
        ' The same sum for the instant queue: 3, plus one add from each user.
        Assert.Equal(5, user.InstantQueue.Count)
    End Sub

End Class
