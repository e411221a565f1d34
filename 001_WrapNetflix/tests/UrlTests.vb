Imports ClrExtensions.Net.Rest

''' <summary>
''' NetflixUrls' addresses and the OAuth signature; no server is needed.
''' </summary>
Public Class UrlTests

    ''' <summary>
    ''' Base address that every builder's expected text starts with, except the https login address.
    ''' </summary>
    Private Const B As String = "http://api.netflix.com/"
    ''' <summary>
    ''' The user segment comes from the first argument of the AccessToken below.
    ''' </summary>
    Private Const U As String = B & "users/u1"
    ''' <summary>
    ''' "t" and "s" appear nowhere in the expected user addresses; only "u1" is placed in the path.
    ''' </summary>
    Private Shared ReadOnly Token As New AccessToken("u1", "t", "s")
    ''' <summary>
    ''' Utc and Offset denote the same instant, so the date overloads can be compared against a
    ''' single expected text.
    ''' </summary>
    Private Shared ReadOnly Utc As DateTime? = New DateTime(2026, 1, 2, 3, 4, 5, DateTimeKind.Utc)
    Private Shared ReadOnly Offset As DateTimeOffset? = New DateTimeOffset(2026, 1, 2, 5, 4, 5, TimeSpan.FromHours(2))
    ''' <summary>
    ''' updated_min is written in UTC with no zone suffix. Its colons are encoded as %3A, because
    ''' UrlEncode keeps only letters, digits and "-._~".
    ''' </summary>
    Private Const Paging As String = "start_index=0&max_results=5&updated_min=2026-01-02T03%3A04%3A05"
    ''' <summary>
    ''' Sort comes first, so queue addresses are this text appended to the path.
    ''' </summary>
    Private Const Sorted As String = "?sort=date_added&" & Paging

    ''' <summary>
    ''' Only the address is compared; the RestCall's verb is not checked here.
    ''' </summary>
    Private Shared Sub Check(ByVal expected As String, ByVal restCall As RestCall)
        Assert.Equal(expected, restCall.ToUrlString())
    End Sub

    ''' <summary>
    ''' Each builder is checked against a literal address, so changing the order, spelling or
    ''' encoding of any query term breaks this test.
    ''' </summary>
    <Fact()> _
    Public Sub EveryBuilderGivesItsDocumentedAddress()
        ' DateAdded is written as sort=date_added, ahead of the paging terms.
        Dim s As QueueSortOrder? = QueueSortOrder.DateAdded
        ' Formats is written as expand=formats. Combined flags are joined by a comma that is
        ' itself encoded, as in formats%2Cfilmography below.
        Dim f As TitleExpansions = TitleExpansions.Formats
        Check(B & "oauth/access_token", GetAccessToken())
        Check(B & "oauth/request_token", GetRequestToken())
        Dim connection As New NetflixConnection("key", "secret")
        ' The login address uses its own https host rather than B. Token and secret come from the
        ' request token's query text, and the consumer key comes from the connection.
        Check("https://api-user.netflix.com/oauth/login?oauth_token=t&oauth_token_secret=s&oauth_consumer_key=key", PermissionLogin(connection, New RequestToken("oauth_token=t&oauth_token_secret=s", connection)))
        Check(B & "catalog/titles?term=up&start_index=10&max_results=5", GetCatalogTitles("up", 10, 5))
        ' With every argument Nothing, no terms are written, but the trailing "?" remains.
        Check(B & "catalog/titles?", GetCatalogTitles(Nothing, Nothing, Nothing))
        Check(B & "catalog/titles?term=a%20b&start_index=0&max_results=5&expand=formats", GetCatalogTitles("a b", 0, 5, f))
        Check(B & "catalog/titles/autocomplete?term=up", GetCatalogTitlesAutocomplete("up"))
        Check(B & "catalog/titles/index/?expand=synopsis", GetCatalogTitlesIndex())
        Check(B & "catalog/titles/movies/7/similars?start_index=1&max_results=2", GetSimilars("7", 1, 2))
        Check(B & "catalog/titles/movies/7/similars?start_index=1&max_results=2&expand=formats", GetSimilars("7", 1, 2, f))
        Check(B & "catalog/people?term=x&start_index=1&max_results=2", GetCatalogPeople("x", 1, 2))
        Check(B & "catalog/people?term=x&expand=formats%2Cfilmography", GetCatalogPeople("x", Nothing, Nothing, f Or TitleExpansions.Filmography))
        ' Builders with no terms still end in "?", while the delete builders further down end
        ' without one.
        Check(U & "?", GetUsers(Token))
        Check(U & "/feeds?", GetUsersFeeds(Token))

        ' Queue builders write their terms in the order sort, start_index, max_results,
        ' updated_min.
        Check(U & "/queues" & Sorted, GetUsersQueues(Token, s, 0, 5, Offset))
        Check(U & "/queues/disc" & Sorted, GetUsersQueuesDisc(Token, s, 0, 5, Offset))
        Check(U & "/queues/disc/available" & Sorted, GetUsersQueuesDiscAvailable(Token, s, 0, 5, Offset))
        Check(U & "/queues/disc/saved" & Sorted, GetUsersQueuesDiscSaved(Token, s, 0, 5, Offset))
        Check(U & "/queues/instant" & Sorted, GetUsersQueuesInstant(Token, s, 0, 5, Offset))
        Check(U & "/queues/instant/available" & Sorted, GetUsersQueuesInstantAvailable(Token, s, 0, 5, Offset))
        Check(U & "/queues/instant/saved" & Sorted, GetUsersQueuesInstantSaved(Token, s, 0, 5, Offset))
        Check(U & "/at_home?" & Paging, GetUsersAtHome(Token, 0, 5, Offset))
        Check(U & "/rental_history?" & Paging, GetUsersRentalHistory(Token, 0, 5, Offset))
        Check(U & "/rental_history/shipped?" & Paging, GetUsersRentalHistoryShipped(Token, 0, 5, Offset))
        Check(U & "/rental_history/returned?" & Paging, GetUsersRentalHistoryReturned(Token, 0, 5, Offset))
        Check(U & "/rental_history/watched?" & Paging, GetUsersRentalHistoryWatched(Token, 0, 5, Offset))

        ' The DateTime overloads produce exactly the same text as the DateTimeOffset calls above,
        ' because both are written as the same UTC instant.
        Check(U & "/queues" & Sorted, GetUsersQueues(Token, s, 0, 5, Utc))
        Check(U & "/queues/disc" & Sorted, GetUsersQueuesDisc(Token, s, 0, 5, Utc))
        Check(U & "/queues/disc" & Sorted & "&expand=formats", GetUsersQueuesDisc(Token, s, 0, 5, Utc, f))
        Check(U & "/queues/disc/available" & Sorted, GetUsersQueuesDiscAvailable(Token, s, 0, 5, Utc))
        Check(U & "/queues/disc/saved" & Sorted & "&expand=formats", GetUsersQueuesDiscSaved(Token, s, 0, 5, Utc, f))
        Check(U & "/queues/disc/saved" & Sorted, GetUsersQueuesDiscSaved(Token, s, 0, 5, Utc))
        Check(U & "/queues/instant" & Sorted & "&expand=formats", GetUsersQueuesInstant(Token, s, 0, 5, Offset, f))
        Check(U & "/queues/instant" & Sorted, GetUsersQueuesInstant(Token, s, 0, 5, Utc))
        Check(U & "/queues/instant/available" & Sorted, GetUsersQueuesInstantAvailable(Token, s, 0, 5, Utc))
        Check(U & "/queues/instant/available" & Sorted & "&expand=formats", GetUsersQueuesInstantAvailable(Token, s, 0, 5, Utc, f))
        Check(U & "/queues/instant/saved" & Sorted, GetUsersQueuesInstantSaved(Token, s, 0, 5, Utc))
        ' This overload takes no sort or date, so only the two paging terms appear.
        Check(U & "/queues/instant/available?start_index=1&max_results=2", GetUsersQueuesInstantAvailable(Token, 1, 2))
        ' The position (3) comes before the title id (7) in the path, and no query is added.
        Check(U & "/queues/instant/available/3/7", DeleteUsersQueuesInstant(Token, "7", 3))
        Check(U & "/queues/disc/available/3/7", DeleteUsersQueuesDisc(Token, "7", 3))
        ' BluRay is written as "Blu-ray". Terms follow the order title_ref, format, position,
        ' etag.
        Check(U & "/queues/disc?title_ref=r&format=Blu-ray&position=2&etag=e", PostUsersQueuesDisc(Token, "r", DiscFormat.BluRay, 2, "e"))
        ' Dvd is written as "DVD". A Nothing position and an empty etag are both left out.
        Check(U & "/queues/instant?title_ref=r&format=DVD", PostUsersQueuesInstant(Token, "r", DiscFormat.Dvd, Nothing, ""))
        Check(U & "/at_home?" & Paging, GetUsersAtHome(Token, 0, 5, Utc))
        Check(U & "/at_home?" & Paging & "&expand=formats", GetUsersAtHome(Token, 0, 5, Utc, f))
        Check(U & "/rental_history?" & Paging, GetUsersRentalHistory(Token, 0, 5, Utc))
        Check(U & "/rental_history?" & Paging & "&expand=formats", GetUsersRentalHistory(Token, 0, 5, Utc, f))
        Check(U & "/rental_history/shipped?" & Paging, GetUsersRentalHistoryShipped(Token, 0, 5, Utc))
        Check(U & "/rental_history/shipped?" & Paging & "&expand=formats", GetUsersRentalHistoryShipped(Token, 0, 5, Utc, f))
        Check(U & "/rental_history/returned?" & Paging, GetUsersRentalHistoryReturned(Token, 0, 5, Utc))
        Check(U & "/rental_history/returned?" & Paging & "&expand=formats", GetUsersRentalHistoryReturned(Token, 0, 5, Utc, f))
        Check(U & "/rental_history/watched?" & Paging, GetUsersRentalHistoryWatched(Token, 0, 5, Utc))
        Check(U & "/rental_history/watched?" & Paging & "&expand=formats", GetUsersRentalHistoryWatched(Token, 0, 5, Utc, f))
        Check(U & "/recommendations?start_index=0&max_results=5", GetUsersRecommendations(Token, 0, 5))
        Check(U & "/recommendations?start_index=0&max_results=5&expand=formats", GetUsersRecommendations(Token, 0, 5, f))

        ' The three comma styles of the title_refs lists.
        Check(U & "/title_states?title_refs=a%2F1,b%2F2", GetUsersTitleStates(Token, "a/1", "b/2"))
        ' Items are encoded one by one (a/1 becomes a%2F1). Here the joining comma is encoded as
        ' %2C, whereas title_states above keeps a literal comma.
        Check(U & "/ratings/title?title_refs=a%2F1%2Cb%2F2", GetUsersRatingsTitle(Token, "a/1", "b/2"))
        ' Like ratings/title, actual ratings join their items with %2C.
        Check(U & "/ratings/title/actual?title_refs=a%2F1%2Cb", GetUsersRatingsActual(Token, "a/1", "b"))
        ' Predicted ratings join their items with a literal comma, as title_states does.
        Check(U & "/ratings/title/predicted?title_refs=a%2F1,b", GetUsersRatingsPredicted(Token, "a/1", "b"))
        ' A numeric Rating is written as its number, while NotInterested on the next line is
        ' written as not_interested.
        Check(U & "/ratings/title/actual?title_ref=a&rating=4", PostUsersRatingsActual(Token, "a", CType(4, Rating)))
        Check(U & "/ratings/title/actual?title_ref=a&rating=not_interested", PostUsersRatingsActual(Token, "a", Rating.NotInterested))
        ' The PUT builder takes a full address instead of a title ref and appends method=PUT and
        ' the rating. "2".RatingEnum() parses the text, which is written back as 2.
        Check("http://x/ratings/title/actual/7?method=PUT&rating=2", PutUsersRatingsActual("http://x/ratings/title/actual/7", "2".RatingEnum()))
    End Sub

    <Fact()> _
    Public Sub TermsAreSeparatedSkippedEncodedAndInUtc()
        ' No sort and no dates add nothing; zero is still written; empty text is skipped.
        Check(U & "/queues?start_index=0", GetUsersQueues(Token, Nothing, 0, Nothing, CType(Nothing, DateTime?)))
        ' A format, position and etag of Nothing all add no term, leaving only title_ref.
        Check(U & "/queues/disc?title_ref=r", PostUsersQueuesDisc(Token, "r", Nothing, Nothing, Nothing))
        ' An empty term, a start of Nothing and TitleExpansions.None are all skipped, so only
        ' max_results=1 remains.
        Check(B & "catalog/titles?max_results=1", GetCatalogTitles("", Nothing, 1, TitleExpansions.None))
        ' Values are percent-encoded as OAuth wants, UTF-8 bytes included.
        Check(B & "catalog/titles?term=%C3%A9t%C3%A9%20%26%20co%2A%27~", GetCatalogTitles("été & co*'~", Nothing, Nothing))
        ' A local time and an offset are written as the same UTC instant.
        Dim local As DateTime? = Utc.Value.ToLocalTime()
        ' The local value carries DateTimeKind.Local and must be turned back into the same UTC
        ' text. If it were written as its own clock time, this check would fail in any zone away
        ' from UTC.
        Assert.Equal(GetUsersAtHome(Token, Nothing, Nothing, Utc).ToUrlString(), GetUsersAtHome(Token, Nothing, Nothing, local).ToUrlString())
        ' Offset is 05:04:05 at +02:00. Subtracting the 2 hours gives 03:04:05 UTC, the same
        ' instant as Utc, so both addresses must match.
        Assert.Equal(GetUsersAtHome(Token, Nothing, Nothing, Utc).ToUrlString(), GetUsersAtHome(Token, Nothing, Nothing, Offset).ToUrlString())
    End Sub

    <Fact()> _
    Public Sub SignatureMatchesThePublishedOAuthExample()
        ' The HMAC-SHA1 example of the OAuth 1.0 specification, appendix A.
        Dim connection As New NetflixConnection("dpf43f3p2l4k3l03", "kd24iq12o263ja94")
        ' The arguments after the address are token, token secret, nonce and timestamp. Because
        ' nonce and timestamp are fixed, the signature is deterministic and can be compared
        ' literally.
        Dim url As String = connection.SignedUrl("GET", "http://photos.example.net/photos?size=original&file=vacation.jpg", "nnpp935s01sl7vtp", "pfkkdhi9sl3r4s00", "kllo9940pd9333jh", "1191242096")
        ' The result merges the address's own query terms (file, size) with the oauth_ terms and
        ' sorts all of them by name. The signature is appended last, with its base64 characters +,
        ' / and = percent-encoded as %2B, %2F and %3D.
        Assert.Equal("http://photos.example.net/photos?file=vacation.jpg&oauth_consumer_key=dpf43f3p2l4k3l03&oauth_nonce=kllo9940pd9333jh&oauth_signature_method=HMAC-SHA1&oauth_timestamp=1191242096&oauth_token=nnpp935s01sl7vtp&oauth_version=1.0&size=original&oauth_signature=tR3%2BTy81lMeYAr%2FFid0kMTYa%2FWM%3D", url)
    End Sub

End Class
