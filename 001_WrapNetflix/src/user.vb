Imports ClrExtensions.Net.Rest

    ''' <summary>
    ''' Target object for all calls made to the /user uri
    ''' </summary>
Public Class User
    Implements IAccessToken
    Private m_AccessToken As AccessToken
    Private m_FirstName As String
    Private m_LastName As String
    Private m_Preferences As ArrayList
    Private m_Connection As NetflixConnection

    ''' <summary>
    ''' This builds the AccessToken from its parts, while the other constructor takes one already
    ''' built. Token and TokenSecret read through it, so a Nothing token makes them throw.
    ''' </summary>
    Public Sub New(ByVal userId As String, ByVal token As String, ByVal tokenSecret As String, ByVal connection As NetflixConnection)
        m_AccessToken = New AccessToken(userId, token, tokenSecret)
        m_Connection = connection
    End Sub

    Public Sub New(ByVal accessToken As AccessToken, ByVal connection As NetflixConnection)
        m_AccessToken = accessToken
        m_Connection = connection
    End Sub

    ''' <summary>
    ''' Gets the User Id for the current user
    ''' </summary>
    Public ReadOnly Property UserId() As String Implements IAccessToken.UserId
        Get
            Return Me.AccessToken.UserId
        End Get
    End Property

    ''' <summary>
    ''' Gets the security token used for authorizing a user
    ''' </summary>
    ''' <returns>An <see cref="AccessToken" />AccessToken instance representing the current Url Resource</returns>
    Public ReadOnly Property AccessToken() As AccessToken
        Get
            Return m_AccessToken
        End Get
    End Property

    ''' <summary>
    ''' Gets Connection for the current user
    ''' </summary>
    Public ReadOnly Property Connection() As NetflixConnection
        Get
            Return m_Connection
        End Get
    End Property

    ''' <summary>
    ''' Gets the disc queue for the current user.
    ''' </summary>
    Public ReadOnly Property DiscQueue() As DiscQueue
        Get
            ' A Static local in an instance property is kept per User instance, so each user
            ' builds its queue once, on first read, and gets the same object afterwards.
            Static dq As DiscQueue = New DiscQueue(Me)
            Return dq
        End Get
    End Property

    ''' <summary>
    ''' Gets the instant queue for the current user.
    ''' </summary>
    Public ReadOnly Property InstantQueue() As InstantQueue
        Get
            ' Same per-instance caching as DiscQueue, but created by an explicit Nothing check
            ' instead of a Static initializer.
            Static iq As InstantQueue
            If iq Is Nothing Then
                iq = New InstantQueue(Me)
            End If
            Return iq
        End Get
    End Property

    ''' <summary>
    ''' Gets the Items At Home, set visibility level, and the rating for the current user.
    ''' </summary>
    Public ReadOnly Property AtHome() As AtHomeQueue
        Get
            Static a As AtHomeQueue = New AtHomeQueue(Me)
            Return a
        End Get
    End Property

    ''' <summary>
    ''' Private access token for further calls
    ''' </summary>
    Public ReadOnly Property Token() As String Implements IAccessToken.Token
        Get
            Return m_AccessToken.Token
        End Get
    End Property

    ''' <summary>
    ''' Private token secret for further calls
    ''' </summary>
    Public ReadOnly Property TokenSecret() As String Implements IAccessToken.TokenSecret
        Get
            Return m_AccessToken.TokenSecret
        End Get
    End Property

    ''' <summary>
    ''' Gets the user's first name, when GetUser() has been called
    ''' </summary>
    Public ReadOnly Property FirstName() As String
        Get
            Return m_FirstName
        End Get
    End Property

    ''' <summary>
    ''' Gets the user's last name, when GetUser() has been called
    ''' </summary>
    Public ReadOnly Property LastName() As String
        Get
            Return m_LastName
        End Get
    End Property

    ''' <summary>
    ''' Gets the user's preferred formats list, when GetUser() has been called
    ''' </summary>
    Public ReadOnly Property Preferences() As ArrayList
        Get
            Return m_Preferences
        End Get
    End Property

    ''' <summary>
    ''' Refreshes the instance variables with the latest user info
    ''' </summary>
    Public Sub GetUser()
        Dim ns As XNamespace = XNamespace.Get("")

        Dim first_name As XName = ns.GetName("first_name")
        Dim last_name As XName = ns.GetName("last_name")
        Dim preferred_formats As XName = ns.GetName("preferred_formats")
        Dim category As XName = ns.GetName("category")

        Dim c As RestCall = NetflixUrls.GetUsers(Me)
        Dim x As XElement = Connection.RequestXmlResource(c, Me)
        ' A new list replaces the old one on each call, so repeated refreshes don't pile up
        ' formats.
        m_Preferences = New ArrayList()
        ' The Visual Basic Value extension reads the first matching element and gives Nothing when
        ' the element is missing.
        Me.m_FirstName = x.Elements(first_name).Value
        Me.m_LastName = x.Elements(last_name).Value

        Dim y As XElement
        For Each y In x.Elements(preferred_formats).Elements(category)
            ' Each category's last attribute is taken as the format. A category with no attributes
            ' throws here.
            Me.m_Preferences.Add(y.LastAttribute.Value)
        Next y
    End Sub

    ''' <summary>
    ''' Gets the user's Rental History collection, the rental history includes the ability to calss Netflix's 
    ''' "Rate this movie" and "Add to queue" capabilities from the items.  This call will combine multiple
    ''' actual requests together to satisfy the request.
    ''' </summary>
    ''' <param name="historyType"><see cref="RentalHistoryType" /> parameter</param>
    ''' <param name="maxResults">Total number of items to return, negative one (-1) returns the entire set</param>
    ''' <returns>A collection of the <see cref="RentalHistoryItem " /> elements maching the request</returns>
    Public Function GetRentalHistory(ByVal historyType As RentalHistoryType, ByVal maxResults As Integer) As RentalHistoryCollection
        Dim ns As XNamespace = XNamespace.Get("")
        Dim rental_history_item As XName = ns.GetName("rental_history_item")

        Dim rtn As New List(Of RentalHistoryItem)
        Dim displayedItems As Integer = 0

        Dim i As XElement
        Dim rc As RestCall
        Do
            Select Case historyType
                Case RentalHistoryType.All
                    rc = NetflixUrls.GetUsersRentalHistory(Me, displayedItems, maxResults, Nothing, TitleExpansions.Formats)
                Case RentalHistoryType.Shipped
                    rc = NetflixUrls.GetUsersRentalHistoryShipped(Me, displayedItems, maxResults, Nothing, TitleExpansions.Formats)
                Case RentalHistoryType.Returned
                    rc = NetflixUrls.GetUsersRentalHistoryReturned(Me, displayedItems, maxResults, Nothing, TitleExpansions.Formats)
                Case RentalHistoryType.Watched
                    rc = NetflixUrls.GetUsersRentalHistoryWatched(Me, displayedItems, maxResults, Nothing, TitleExpansions.Formats)
                Case Else
                    Throw New ArgumentException("Unknown rental history type", "historyType")
            End Select
            i = Connection.RequestXmlResource(rc, Me)
            ' An empty page is the only end signal from the service. Without this check the loop
            ' would keep requesting past the last record.
            If (i.Elements(rental_history_item).Count = 0) Then
                'No more records found, we can exit early
                Exit Do
            End If
            For Each x As XElement In i.Elements(rental_history_item)
                rtn.Add(New RentalHistoryItem(Connection, x))
                ' This stops mid-page once the total reaches maxResults, so the result never
                ' exceeds it even when a page holds more items.
                If (maxResults >= 0 AndAlso rtn.Count >= maxResults) Then
                    Exit For
                End If
            Next x
            If (maxResults >= 0 AndAlso rtn.Count >= maxResults) Then
                Exit Do
            End If
            ' The offset advances by the number of items this page actually returned, not by the
            ' amount requested. Example: with maxResults 25 and pages of 10, the requests use
            ' offsets 0, 10 and 20, and the third page stops after 5 items.
            displayedItems = displayedItems + i.Elements(rental_history_item).Count
        Loop

        Return New RentalHistoryCollection(rtn)
    End Function

    ''' <summary>
    ''' Gets the user's Rental History collection, the rental history includes the ability to calss Netflix's 
    ''' "Rate this movie" and "Add to queue" capabilities from the items.  This call will combine multiple
    ''' actual requests together to satisfy the request.
    ''' </summary>
    ''' <param name="historyType"><see cref="RentalHistoryType" /> parameter</param>
    ''' <param name="startIndex">0 based pointer to the start of the </param>
    ''' <param name="maxResults">Total number of items to return, negative one (-1) returns the entire set</param>
    ''' <returns>A collection of the <see cref="RentalHistoryItem " /> elements maching the request</returns>
    Public Function GetRentalHistory(ByVal historyType As RentalHistoryType, ByVal startIndex As Integer, ByVal maxResults As Integer) As RentalHistoryCollection
        Dim ns As XNamespace = XNamespace.Get("")
        Dim rental_history_item As XName = ns.GetName("rental_history_item")

        Dim rtn As New List(Of RentalHistoryItem)
        ' Paging starts at the caller's 0-based startIndex instead of the first record; the rest
        ' matches the overload above.
        Dim displayedItems As Integer = startIndex

        Dim i As XElement
        Dim rc As RestCall
        Do
            Select Case historyType
                Case RentalHistoryType.All
                    rc = NetflixUrls.GetUsersRentalHistory(Me, displayedItems, maxResults, Nothing, TitleExpansions.Formats)
                Case RentalHistoryType.Shipped
                    rc = NetflixUrls.GetUsersRentalHistoryShipped(Me, displayedItems, maxResults, Nothing, TitleExpansions.Formats)
                Case RentalHistoryType.Returned
                    rc = NetflixUrls.GetUsersRentalHistoryReturned(Me, displayedItems, maxResults, Nothing, TitleExpansions.Formats)
                Case RentalHistoryType.Watched
                    rc = NetflixUrls.GetUsersRentalHistoryWatched(Me, displayedItems, maxResults, Nothing, TitleExpansions.Formats)
                Case Else
                    Throw New ArgumentException("Unknown rental history type", "historyType")
            End Select
            i = Connection.RequestXmlResource(rc, Me)
            If (i.Elements(rental_history_item).Count = 0) Then
                'No more records found, we can exit early
                Exit Do
            End If
            For Each x As XElement In i.Elements(rental_history_item)
                rtn.Add(New RentalHistoryItem(Connection, x))
                If (maxResults >= 0 AndAlso rtn.Count >= maxResults) Then
                    Exit For
                End If
            Next x
            If (maxResults >= 0 AndAlso rtn.Count >= maxResults) Then
                Exit Do
            End If
            ' The offset grows from startIndex by the count each page returned. Example:
            ' startIndex 40 and pages of 10 give offsets 40, 50 and 60.
            displayedItems = displayedItems + i.Elements(rental_history_item).Count
        Loop

        Return New RentalHistoryCollection(rtn)
    End Function


    ''' <summary>
    ''' Get the user's recommendations collection, this uses Netflix's algorithims to determine which titles match
    ''' the criteria for recommended based on the current user's ratings
    ''' </summary>
    ''' <param name="maxResults">Total number of items to return, negative one (-1) returns the entire set</param>
    ''' <param name="expansions"><see cref="TitleExpansion" /> specifying how much information to return per request</param>
    ''' <returns>The collection of <see cref="RecommendationItem " /> items that match the criteria</returns>
    Public Function GetRecommedations(ByVal maxResults As Integer, ByVal expansions As TitleExpansions) As RecommendationCollection
        Dim ns As XNamespace = XNamespace.Get("")
        Dim recommendation As XName = ns.GetName("recommendation")

        Dim results As New List(Of RecommendationItem)
        Dim displayedItems As Integer = 0

        ' This overload makes exactly one request, capped at 100 items. Example: maxResults 250
        ' asks for 100 and returns at most 100.
        Dim c As RestCall = NetflixUrls.GetUsersRecommendations(Me, displayedItems, Math.Min(100, maxResults - results.Count), expansions)
        Dim x As XElement = Connection.RequestXmlResource(c, Me)
        ' Callers get Nothing, not an empty collection, when the user has no recommendations, and
        ' must check for it.
        If (x.Elements(recommendation).Count = 0) Then
            'No more records found, we can exit early
            Return Nothing
        End If
        For Each y As XElement In x.Elements(recommendation)
            results.Add(New RecommendationItem(Connection, y))
            If (maxResults >= 0 AndAlso results.Count >= maxResults) Then
                Exit For
            End If
        Next y

        Return New RecommendationCollection(results)
    End Function

    ''' <summary>
    ''' Get the user's recommendations collection, this uses Netflix's algorithims to determine which titles match
    ''' the criteria for recommended based on the current user's ratings
    ''' </summary>
    ''' <param name="maxResults">Total number of items to return, negative one (-1) returns the entire set</param>
    ''' <param name="expansions"><see cref="TitleExpansion" /> specifying how much information to return per request</param>
    ''' <returns>The collection of <see cref="RecommendationItem " /> items that match the criteria</returns>
    Public Function GetRecommedations(ByVal maxResults As Integer, ByVal startIndex As Integer, ByVal expansions As TitleExpansions) As RecommendationCollection
        Dim ns As XNamespace = XNamespace.Get("")
        Dim recommendation As XName = ns.GetName("recommendation")

        Dim results As New List(Of RecommendationItem)
        Dim displayedItems As Integer = startIndex

        ' This is the same single request as the overload above, but it starts from startIndex,
        ' and at most 100 items come back.
        Dim c As RestCall = NetflixUrls.GetUsersRecommendations(Me, displayedItems, Math.Min(100, maxResults - results.Count), expansions)
        Dim x As XElement = Connection.RequestXmlResource(c, Me)
        If (x.Elements(recommendation).Count = 0) Then
            'No more records found, we can exit early
            Return Nothing
        End If
        For Each y As XElement In x.Elements(recommendation)
            results.Add(New RecommendationItem(Connection, y))
            If (maxResults >= 0 AndAlso results.Count >= maxResults) Then
                Exit For
            End If
        Next y

        Return New RecommendationCollection(results)
    End Function

    ''' <summary>
    ''' Request (from Netflix) alternatives for the given title
    ''' </summary>
    ''' <param name="titleId">The ID or reference used to identify the desired title</param>
    ''' <param name="maxResults">Total number of items to return, negative one (-1) returns the entire set</param>
    Public Function GetSimilars(ByVal titleId As String, ByVal min As Integer, ByVal maxResults As Integer) As CatalogTitleCollection
        Dim ns As XNamespace = XNamespace.Get("")
        Dim similars_item As XName = ns.GetName("similars_item")

        Dim results As New List(Of CatalogTitle)
        Dim displayedItems As Integer = 0

        Dim i As XElement
        Dim rc As RestCall
        Do
            ' The loop ends on an empty response or once maxResults titles are collected.
            rc = NetflixUrls.GetSimilars(titleId, min + displayedItems, maxResults)
            i = Connection.RequestXmlResource(rc, Me)
            If (i.Elements(similars_item).Count = 0) Then
                'No more records found, we can exit early
                Exit Do
            End If
            For Each x As XElement In i.Elements(similars_item)
                results.Add(CatalogTitle.ParseEntry(Connection, x))
                If (maxResults >= 0 AndAlso results.Count >= maxResults) Then
                    Exit For
                End If
            Next x
            If (maxResults >= 0 AndAlso results.Count >= maxResults) Then
                Exit Do
            End If
            displayedItems = displayedItems + i.Elements(similars_item).Count
        Loop

        Return New CatalogTitleCollection(results)
    End Function

    ''' <summary>
    ''' Request (from Netflix) alternatives for the given title
    ''' </summary>
    ''' <param name="titleId">The ID or reference used to identify the desired title</param>
    ''' <param name="startIndex">0-based index position to return movies from</param>
    ''' <param name="maxResults">Total number of items to return, negative one (-1) returns the entire set</param>
    Public Function GetSimilars(ByVal titleId As String, ByVal startIndex As Integer, ByVal min As Integer, ByVal maxResults As Integer) As CatalogTitleCollection
        Dim ns As XNamespace = XNamespace.Get("")
        Dim similars_item As XName = ns.GetName("similars_item")

        Dim results As New List(Of CatalogTitle)
        Dim displayedItems As Integer = startIndex

        Dim i As XElement
        Dim rc As RestCall
        Do
            rc = NetflixUrls.GetSimilars(titleId, displayedItems, maxResults, TitleExpansions.Formats)
            i = Connection.RequestXmlResource(rc, Me)
            If (i.Elements(similars_item).Count = 0) Then
                'No more records found, we can exit early
                Exit Do
            End If
            For Each x As XElement In i.Elements(similars_item)
                results.Add(CatalogTitle.ParseEntry(Connection, x))
                If (maxResults >= 0 AndAlso results.Count >= maxResults) Then
                    Exit For
                End If
            Next x
            If (maxResults >= 0 AndAlso results.Count >= maxResults) Then
                Exit Do
            End If
            ' The offset advances by the count this page returned, starting from startIndex.
            displayedItems = displayedItems + i.Elements(similars_item).Count
        Loop

        Return New CatalogTitleCollection(results)
    End Function


    ''' <summary>
    ''' Requests the collection of ratings, limited to 100.  This requires one rest call
    ''' </summary>
    ''' <param name="titleRefs">List of Strings containing one more multiples of title references</param>
    ''' <returns>A collection of RatingItems</returns>
    Public Function GetRatings(ByVal titleRefs As List(Of String)) As RatingCollection
        Dim ns As XNamespace = XNamespace.Get("")
        Dim i As XName = ns.GetName("ratings_item")

        Dim rtn As New List(Of RatingItem)

        ' Nothing in gives Nothing back, not an empty collection.
        If (titleRefs Is Nothing) Then
            Return Nothing
        End If

        ' The first reference is passed on its own and the rest as an array. Example: {"a", "b",
        ' "c"} gives ref "a" and refs {"b", "c"}, and a single reference gives an empty array. An
        ' empty list throws here, since it has no first element.
        Dim ref As String = titleRefs(0)
        Dim refs() As String = New String() {}
        If (titleRefs.Count > 1) Then
            refs = titleRefs.GetRange(1, titleRefs.Count - 1).ToArray
        End If
        Dim c As RestCall = NetflixUrls.GetUsersRatingsActual(Me, ref, refs)

        Dim y As XElement = Connection.RequestXmlResource(c, Me)
        For Each x As XElement In y.Elements(i)
            rtn.Add(New RatingItem(Connection, x))
        Next x
        Return New RatingCollection(rtn)
    End Function

    Public Sub SetRating(ByVal titleRef As String, ByVal newRating As String)
        Dim ns As XNamespace = XNamespace.Get("")
        Dim status_code As XName = ns.GetName("status_code")

        ' A new rating is posted first. Changing an existing one takes a ratings lookup and a PUT,
        ' so when no rating exists this order costs a single request.
        Dim c As RestCall = NetflixUrls.PostUsersRatingsActual(Me, titleRef, newRating.RatingEnum)
        Try
            Connection.RequestXmlResource(c, Me)
        Catch ex As Exception
            ' The connection is expected to raise failures whose Message is the XML error body. A
            ' message that is not XML makes Parse throw from inside this handler, and that
            ' exception replaces the original one.
            Dim code As XElement = XElement.Parse(ex.Message)
            ' Only status 422 leads to a second attempt. Any other failure is raised again.
            If (code.Elements(status_code).Value = "422") Then
                'user already has a rating for this title, change it instead
                Dim ratingRows As RatingCollection = GetRatings(New List(Of String)(New String() {titleRef}))
                Dim rate As RatingItem = ratingRows(0)
                ' The Id returned by GetRatings uses the /title/ path, while the update call needs
                ' the /title/actual/ form of the same reference.
                c = NetflixUrls.PutUsersRatingsActual(rate.Id.Replace("/title/", "/title/actual/"), newRating.RatingEnum)
                Connection.RequestXmlResource(c, Me)
            Else
                Throw
            End If
        End Try
    End Sub

    Public Sub AddUserRatings(ByRef recommendations As RecommendationCollection)
        Dim ns As XNamespace = XNamespace.Get("")
        Dim user_rating As XName = ns.GetName("user_rating")

        ' Ids are sent for the lookup, but results are matched back by TitleRef. An empty
        ' collection reaches GetRatings with an empty list and throws there.
        Dim refs As New List(Of String)
        For Each r As RecommendationItem In recommendations
            refs.Add(r.Id)
        Next

        Dim rc As RatingCollection = GetRatings(refs)
        For Each rt As RatingItem In rc
            For Each r As RecommendationItem In recommendations
                ' Only the first item with a matching TitleRef receives the rating, and a
                ' duplicate title further on is left without one.
                If (rt.TitleRef = r.TitleRef) Then
                    ' The rating elements are appended to the item's own Source XML, so the
                    ' caller's items change in place and a second call adds the elements again.
                    r.Source.Add(rt.Source.Elements(user_rating))
                    Exit For
                End If
            Next
        Next
    End Sub

    Public Sub AddUserRatings(ByRef catalogTitles As CatalogTitleCollection)
        Dim ns As XNamespace = XNamespace.Get("")
        Dim user_rating As XName = ns.GetName("user_rating")

        ' As in the overload above, Ids go out and matching uses TitleRef. An empty collection
        ' throws inside GetRatings.
        Dim refs As New List(Of String)
        For Each r As CatalogTitle In catalogTitles
            refs.Add(r.Id)
        Next

        Dim rc As RatingCollection = GetRatings(refs)
        For Each rt As RatingItem In rc
            For Each r As CatalogTitle In catalogTitles
                ' Only the first matching title receives the rating.
                If (rt.TitleRef = r.TitleRef) Then
                    ' This appends to the title's Source XML in place, and repeated calls add
                    ' duplicate user_rating elements.
                    r.Source.Add(rt.Source.Elements(user_rating))
                    Exit For
                End If
            Next
        Next
    End Sub
End Class
