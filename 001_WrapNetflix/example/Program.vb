''' <summary>
''' Signs in with the consumer key and secret given as arguments and runs each library job once,
''' printing what came back.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        ' Both arguments are required; with fewer than two, indexing args throws before any call
        ' is sent.
        Dim connection As New NetflixConnection(args(0), args(1))
        ' The request token is fetched with no user token, so Send signs it with the consumer pair
        ' alone and an empty token secret.
        Dim requestToken As RequestToken = connection.GetRequestToken()
        Console.WriteLine("Permission page: " & requestToken.PermissionUrl)
        ' The request token is converted straight away, and this one User serves every later call;
        ' the tests show a second conversion of the same request token throws
        ' InvalidOperationException.
        Dim user As New User(requestToken.ConvertToAccessToken(), connection)

        ' GetUser fills the names and Preferences read on the next line, so it has to come first.
        user.GetUser()
        Console.WriteLine("User {0}: {1} {2}, prefers {3}", user.UserId, user.FirstName, user.LastName, String.Join(", ", user.Preferences.ToArray()))

        Dim discs As DiscQueue = user.DiscQueue
        Show("Disc queue", discs)
        ' GetAvailable and GetSaved replace the listed items; in the tests the saved call leaves
        ' only the saved title.
        discs.GetAvailable()
        Show("Disc queue, available", discs)
        discs.GetSaved()
        Show("Disc queue, saved", discs)
        discs.Add("http://api.netflix.com/catalog/titles/movies/60000003")
        ' AddDisc takes a bare title number and a position; position 1 puts the title at the head,
        ' which is why ItemByPosition(1) below removes it again.
        discs.AddDisc("60000008", 1, 1)
        Show("Disc queue after adding two titles", discs)
        ' ItemByPosition counts positions from 1, unlike the zero-based indexer; the title-number
        ' form of Remove also takes the title's position, here the queue's Count.
        discs.Remove(discs.ItemByPosition(1))
        discs.Remove("60000003", discs.Count)
        Show("Disc queue after removing them", discs)

        Dim instant As InstantQueue = user.InstantQueue
        Show("Instant queue", instant)
        instant.RefreshAvailable()
        Show("Instant queue, available", instant)
        instant.Add("http://api.netflix.com/catalog/titles/movies/60000005")
        Show("Instant queue after adding a title", instant)
        ' Passing Count picks the item in the last position.
        instant.Remove(instant.ItemByPosition(instant.Count))
        Show("Instant queue after removing it", instant)

        Show("At home", user.AtHome)
        ' getTop25 replaces the titles AtHome lists, so the same Show call prints a different set.
        user.AtHome.getTop25()
        Show("Top 25 action titles", user.AtHome)

        For Each kind As RentalHistoryType In New RentalHistoryType() {RentalHistoryType.All, RentalHistoryType.Shipped, RentalHistoryType.Returned, RentalHistoryType.Watched}
            Console.WriteLine("Rental history, {0}:", kind)
            For Each item As RentalHistoryItem In user.GetRentalHistory(kind, 10)
                ' Only Watched entries print ViewedTime; an entry without a watched date reads as
                ' 1970-01-01, which {3:d} prints for the other kinds.
                Console.WriteLine("  {0} (episode {1}) updated {2:d}, watched {3:d} for {4}", item.Title, item.EpisodeShortTitle, item.Updated, item.WatchedDate, If(kind = RentalHistoryType.Watched, item.ViewedTime.ToString(), "-"))
            Next
        Next
        ' The three-argument form takes a start index before the maximum; start 1 skips one entry,
        ' so start 2 begins at the third.
        Console.WriteLine("Rental history from the third entry: {0} entries", user.GetRentalHistory(RentalHistoryType.All, 2, 10).Count)

        Dim recommendations As RecommendationCollection = user.GetRecommedations(10, TitleExpansions.Formats)
        ' AddUserRatings fills each item's UserRating, which reads None for a title the user has
        ' not rated.
        user.AddUserRatings(recommendations)
        Console.WriteLine("Recommendations:")
        For Each item As RecommendationItem In recommendations
            Console.WriteLine("  {0}: predicted {1}, your rating {2}", item.Title, item.PredictedRating, item.UserRating)
        Next
        ' This form returns Nothing when the start index is past the last recommendation, and
        ' Count would then throw.
        Console.WriteLine("Recommendations from the second: {0}", user.GetRecommedations(10, 1, TitleExpansions.Formats).Count)

        Dim similars As CatalogTitleCollection = user.GetSimilars("60000001", 0, 10)
        Console.WriteLine("Similar to The Long Road: " & String.Join(", ", similars.Select(Function(t) t.Title).ToArray()))
        Console.WriteLine("From the second: " & String.Join(", ", user.GetSimilars("60000001", 1, 0, 10).Select(Function(t) t.Title).ToArray()))

        ' A title the service does not know raises a WebException whose Message is the XML error
        ' body.
        user.SetRating("http://api.netflix.com/catalog/titles/movies/60000001", "3")
        user.SetRating("http://api.netflix.com/catalog/titles/movies/60000006", "5")
        Console.WriteLine("Ratings:")
        For Each item As RatingItem In user.GetRatings(New List(Of String)(New String() {"http://api.netflix.com/catalog/titles/movies/60000001", "http://api.netflix.com/catalog/titles/movies/60000006", "http://api.netflix.com/catalog/titles/movies/60000008"}))
            Console.WriteLine("  {0}: {1}, predicted {2}", item.Title, item.UserRating, item.PredictedRating)
        Next

        Dim full As CatalogTitle = connection.Catalog.GetFullTitle("http://api.netflix.com/catalog/titles/movies/60000001")
        ' Runtime.Value, MpaaRatings(0) and BoxArt need a runtime element, an mpaa_ratings
        ' category and a large box_art attribute; without them these throw.
        Console.WriteLine("Catalog: {0} ({1}), {2} min, rated {3}, average {4}, formats {5}, box art {6}", full.Title, full.ReleaseYear, full.Runtime.Value.TotalMinutes, full.MpaaRatings(0), full.AverageRating, String.Join(", ", full.DeliveryFormats.ToArray()), full.BoxArt(BoxArtSize.Large))
    End Sub

    Private Sub Show(ByVal name As String, ByVal queue As Queue)
        Console.WriteLine(name & ":")
        For Each item As QueueItem In queue
            ' DeliveryFormats takes title_formats labels from anywhere under the item, so a disc
            ' item shows its own format ahead of any inside its links.
            Console.WriteLine("  {0}. {1} [{2}] {3}", item.Position, item.Title, String.Join(", ", item.DeliveryFormats.ToArray()), item.Id)
        Next
    End Sub

End Module
