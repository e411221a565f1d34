' Builds RestCall values, each a verb plus a full URL, for the endpoints of a remote REST service.
' There is one public function per endpoint and option set. Most functions start from the shared
' BaseUrl, add a catalog or per-user path, and wrap that path in nested private AddTerm calls that
' skip absent arguments and append each present one as an encoded name=value pair. The DateTime,
' DateTimeOffset and Integer overloads of AddTerm turn their value into text and hand it to the
' String overload, which alone decides between '?' and '&'. The token, login and multi-title
' functions build their strings by hand. The only module-level value is the read-only BaseUrl, so
' the functions can be called in any order.
Imports ClrExtensions.Net.Rest
Imports ClrExtensions.Security.OAuth

Public Module NetflixUrls
    ''' <summary>
    ''' Every path appended below starts without a slash (for example "oauth/..." or "users/"), so
    ''' this prefix must keep its trailing slash or the host and path would run together.
    ''' </summary>
    Private ReadOnly BaseUrl As String = "http://api.netflix.com/"

    ''' <summary>
    ''' The two token endpoints carry no query of their own; any OAuth parameters would have to be
    ''' added by whatever executes the RestCall, since none are added here.
    ''' </summary>
    Public Function GetAccessToken() As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "oauth/access_token")
    End Function

    Public Function GetRequestToken() As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "oauth/request_token")
    End Function

    ''' <summary>
    ''' Uses a different host from BaseUrl and writes the query by hand. requestToken.RawData is
    ''' spliced in unencoded, so it must already be a valid query fragment of name=value pairs, and
    ''' the consumer key follows it after a literal '&amp;'.
    ''' </summary>
    Public Function PermissionLogin(connection As NetflixConnection, requestToken As RequestToken) As RestCall
        Return New RestCall(RestVerb.[GET], "https://api-user.netflix.com/oauth/login?" & requestToken.RawData & "&oauth_consumer_key=" & connection.ConsumerKey)
    End Function

    ''' <summary>
    ''' The nesting runs inside out, which fixes the parameter order as term, start_index,
    ''' max_results. For example, term "abc", startIndex 0 and maxResults Nothing give
    ''' "catalog/titles?term=abc&amp;start_index=0"; the null maxResults leaves the string
    ''' unchanged.
    ''' </summary>
    Public Function GetCatalogTitles(term As String, startIndex As Integer?, maxResults As Integer?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & AddTerm(AddTerm(AddTerm("catalog/titles?", "term", term), "start_index", startIndex), "max_results", maxResults))
    End Function

    ''' <summary>
    ''' The expansion pair goes last. ToQueryParameter is evaluated twice, once for Name and once
    ''' for Value. An empty Value makes AddTerm drop the pair.
    ''' </summary>
    Public Function GetCatalogTitles(term As String, startIndex As Integer?, maxResults As Integer?, expansions As TitleExpansions) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & AddTerm(AddTerm(AddTerm(AddTerm("catalog/titles?", "term", term), "start_index", startIndex), "max_results", maxResults), expansions.ToQueryParameter().Name, expansions.ToQueryParameter().Value))
    End Function

    ''' <summary>
    ''' An empty or Nothing term leaves the URL ending in a bare "autocomplete?", because AddTerm
    ''' adds nothing for it.
    ''' </summary>
    Public Function GetCatalogTitlesAutocomplete(term As String) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & AddTerm("catalog/titles/autocomplete?", "term", term))
    End Function

    ''' <summary>
    ''' The expand=synopsis query is fixed text and does not go through AddTerm, so no caller can
    ''' change it.
    ''' </summary>
    Public Function GetCatalogTitlesIndex() As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "catalog/titles/index/?expand=synopsis")
    End Function

    ''' <summary>
    ''' titleId is pasted into the path as given, with no encoding. Only the paging values after
    ''' "/similars?" pass through AddTerm.
    ''' </summary>
    Public Function GetSimilars(titleId As String, startIndex As Integer?, maxResults As Integer?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "catalog/titles/movies/" & titleId & AddTerm(AddTerm("/similars?", "start_index", startIndex), "max_results", maxResults))
    End Function

    Public Function GetSimilars(titleId As String, startIndex As Integer?, maxResults As Integer?, expansions As TitleExpansions) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "catalog/titles/movies/" & titleId & AddTerm(AddTerm(AddTerm("/similars?", "start_index", startIndex), "max_results", maxResults), expansions.ToQueryParameter().Name, expansions.ToQueryParameter().Value))
    End Function

    ''' <summary>
    ''' Same query shape as GetCatalogTitles, but against the people collection.
    ''' </summary>
    Public Function GetCatalogPeople(term As String, startIndex As Integer?, maxResults As Integer?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & AddTerm(AddTerm(AddTerm("catalog/people?", "term", term), "start_index", startIndex), "max_results", maxResults))
    End Function

    ''' <summary>
    ''' The expansion argument has the same TitleExpansions type used for titles. Its pair is
    ''' appended after the paging terms.
    ''' </summary>
    Public Function GetCatalogPeople(term As String, startIndex As Integer?, maxResults As Integer?, expansions As TitleExpansions) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & AddTerm(AddTerm(AddTerm(AddTerm("catalog/people?", "term", term), "start_index", startIndex), "max_results", maxResults), expansions.ToQueryParameter().Name, expansions.ToQueryParameter().Value))
    End Function

    ''' <summary>
    ''' The trailing "?" is added even though no parameters follow, so the URL always ends in a
    ''' question mark.
    ''' </summary>
    Public Function GetUsers(accessToken As IAccessToken) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & "?")
    End Function

    ''' <summary>
    ''' Same user path with "/feeds?" appended; the query stays empty.
    ''' </summary>
    Public Function GetUsersFeeds(accessToken As IAccessToken) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & "/feeds?")
    End Function

    ''' <summary>
    ''' All refs go into one title_refs parameter as a comma-separated list. Each ref is encoded on
    ''' its own and the commas stay raw, so refs "a b" and "c" give "title_refs=" followed by the
    ''' encoded "a b", then ",c".
    ''' </summary>
    Public Function GetUsersTitleStates(accessToken As IAccessToken, titleRefs As String, ParamArray additionalTitleRefs As String()) As RestCall
        Dim url As String = BaseUrl & "users/" & accessToken.UserId & "/title_states" & "?" & "title_refs=" & OAuthUtility.UrlEncode(titleRefs)
        ' The loop extends the first ref; an empty ParamArray leaves just the single ref.
        For Each titleRef As String In additionalTitleRefs
            url += "," & OAuthUtility.UrlEncode(titleRef)
        Next
        Return New RestCall(RestVerb.[GET], url)
    End Function

    ''' <summary>
    ''' The sort name comes from sort.SortString(), and AddTerm drops it when that text is empty.
    ''' The DateTimeOffset argument picks the DateTimeOffset overload of AddTerm, which converts it
    ''' to UTC before formatting. The order of the pairs is sort, start_index, max_results,
    ''' updated_min.
    ''' </summary>
    Public Function GetUsersQueues(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTimeOffset?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/queues?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    ''' <summary>
    ''' Differs from GetUsersQueues only in the "/queues/disc?" path. Absent arguments collapse to a
    ''' URL ending in "disc?".
    ''' </summary>
    Public Function GetUsersQueuesDisc(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTimeOffset?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/queues/disc?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    ''' <summary>
    ''' Narrows the disc queue path to its "available" sub-list; the query is built the same way as
    ''' the other queue lookups.
    ''' </summary>
    Public Function GetUsersQueuesDiscAvailable(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTimeOffset?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/queues/disc/available?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    Public Function GetUsersQueuesDiscSaved(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTimeOffset?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/queues/disc/saved?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    ''' <summary>
    ''' Instant-queue counterpart of the disc lookups above, with the same four optional pairs.
    ''' </summary>
    Public Function GetUsersQueuesInstant(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTimeOffset?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/queues/instant?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    Public Function GetUsersQueuesInstantAvailable(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTimeOffset?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/queues/instant/available?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    Public Function GetUsersQueuesInstantSaved(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTimeOffset?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/queues/instant/saved?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    ''' <summary>
    ''' The at-home path takes no sort, so the first pair, if any, is start_index.
    ''' </summary>
    Public Function GetUsersAtHome(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTimeOffset?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm("/at_home?", "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    ''' <summary>
    ''' The rental-history family (plain, shipped, returned, watched) differs only in the path
    ''' segment before '?'.
    ''' </summary>
    Public Function GetUsersRentalHistory(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTimeOffset?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm("/rental_history?", "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    Public Function GetUsersRentalHistoryShipped(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTimeOffset?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm("/rental_history/shipped?", "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    Public Function GetUsersRentalHistoryReturned(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTimeOffset?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm("/rental_history/returned?", "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    Public Function GetUsersRentalHistoryWatched(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTimeOffset?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm("/rental_history/watched?", "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    ''' <summary>
    ''' The overloads from here take DateTime? instead of DateTimeOffset? for updatedMin. Both
    ''' overloads of AddTerm write the same UTC text, so the URL differs only in how a DateTime's
    ''' Kind affects the conversion.
    ''' </summary>
    Public Function GetUsersQueues(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/queues?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    Public Function GetUsersQueuesDisc(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/queues/disc?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    ''' <summary>
    ''' Appends the expansion pair after updated_min. If every optional value is absent, the
    ''' expansion pair lands straight after "disc?".
    ''' </summary>
    Public Function GetUsersQueuesDisc(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?, expansions As TitleExpansions) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm(AddTerm("/queues/disc?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin), expansions.ToQueryParameter().Name,
                            expansions.ToQueryParameter().Value))
    End Function

    Public Function GetUsersQueuesDiscAvailable(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/queues/disc/available?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    ''' <summary>
    ''' Saved disc queue with expansions; the overload below is the same call without the expansion
    ''' pair.
    ''' </summary>
    Public Function GetUsersQueuesDiscSaved(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?, expansions As TitleExpansions) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm(AddTerm("/queues/disc/saved?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin), expansions.ToQueryParameter().Name,
                            expansions.ToQueryParameter().Value))
    End Function

    Public Function GetUsersQueuesDiscSaved(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/queues/disc/saved?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    ''' <summary>
    ''' Among the DateTimeOffset overloads, this is the only one that also takes expansions. The
    ''' query order is still sort, start_index, max_results, updated_min, expansion.
    ''' </summary>
    Public Function GetUsersQueuesInstant(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTimeOffset?, expansions As TitleExpansions) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm(AddTerm("/queues/instant?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin), expansions.ToQueryParameter().Name,
                            expansions.ToQueryParameter().Value))
    End Function

    Public Function GetUsersQueuesInstant(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/queues/instant?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    Public Function GetUsersQueuesInstantAvailable(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/queues/instant/available?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    ''' <summary>
    ''' Same query as the overload above, with the expansion pair added at the end.
    ''' </summary>
    Public Function GetUsersQueuesInstantAvailable(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?, expansions As TitleExpansions) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm(AddTerm("/queues/instant/available?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin), expansions.ToQueryParameter().Name,
                            expansions.ToQueryParameter().Value))
    End Function

    Public Function GetUsersQueuesInstantSaved(accessToken As IAccessToken, sort As QueueSortOrder?, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/queues/instant/saved?", "sort", sort.SortString()), "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    ''' <summary>
    ''' DELETE with no query. position and titleRef become raw path segments, position first, both
    ''' unencoded, so titleRef must already be in a form that works as a path segment.
    ''' </summary>
    Public Function DeleteUsersQueuesInstant(accessToken As IAccessToken, titleRef As String, position As Integer?) As RestCall
        Return New RestCall(RestVerb.[DELETE], BaseUrl & "users/" & accessToken.UserId & "/queues/instant/available/" & position & "/" & titleRef)
    End Function

    ''' <summary>
    ''' The disc counterpart; it addresses the "disc/available" path with the same position-then-ref
    ''' layout.
    ''' </summary>
    Public Function DeleteUsersQueuesDisc(accessToken As IAccessToken, titleRef As String, position As Integer?) As RestCall
        Return New RestCall(RestVerb.[DELETE], BaseUrl & "users/" & accessToken.UserId & "/queues/disc/available/" & position & "/" & titleRef)
    End Function

    ''' <summary>
    ''' POST, but every argument travels in the query string; no body is built here. A null position
    ''' or an empty eTag or format string drops that pair, while title_ref is dropped only if it is
    ''' empty.
    ''' </summary>
    Public Function PostUsersQueuesDisc(accessToken As IAccessToken, titleRef As String, format As DiscFormat?, position As Integer?, eTag As String) As RestCall
        Return New RestCall(RestVerb.[POST], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/queues/disc?", "title_ref", titleRef), "format", format.FormatString()), "position", position), "etag", eTag))
    End Function

    ''' <summary>
    ''' Builds the same query as the disc version against the instant queue path, including the
    ''' format pair from DiscFormat.
    ''' </summary>
    Public Function PostUsersQueuesInstant(accessToken As IAccessToken, titleRef As String, format As DiscFormat?, position As Integer?, eTag As String) As RestCall
        Return New RestCall(RestVerb.[POST], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/queues/instant?", "title_ref", titleRef), "format", format.FormatString()), "position", position), "etag", eTag))
    End Function

    Public Function GetUsersAtHome(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm("/at_home?", "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    ''' <summary>
    ''' Same as the at-home lookup above, plus the expansion pair as the last parameter.
    ''' </summary>
    Public Function GetUsersAtHome(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?, expansions As TitleExpansions) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/at_home?", "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin), expansions.ToQueryParameter().Name,
                            expansions.ToQueryParameter().Value))
    End Function

    Public Function GetUsersRentalHistory(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm("/rental_history?", "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    ''' <summary>
    ''' Rental-history overloads that take expansions add that pair after updated_min; the plain
    ''' ones stop at updated_min.
    ''' </summary>
    Public Function GetUsersRentalHistory(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?, expansions As TitleExpansions) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/rental_history?", "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin), expansions.ToQueryParameter().Name,
                            expansions.ToQueryParameter().Value))
    End Function

    Public Function GetUsersRentalHistoryShipped(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm("/rental_history/shipped?", "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    Public Function GetUsersRentalHistoryShipped(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?, expansions As TitleExpansions) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/rental_history/shipped?", "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin), expansions.ToQueryParameter().Name,
                            expansions.ToQueryParameter().Value))
    End Function

    Public Function GetUsersRentalHistoryReturned(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm("/rental_history/returned?", "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    Public Function GetUsersRentalHistoryReturned(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?, expansions As TitleExpansions) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/rental_history/returned?", "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin), expansions.ToQueryParameter().Name,
                            expansions.ToQueryParameter().Value))
    End Function

    Public Function GetUsersRentalHistoryWatched(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm("/rental_history/watched?", "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin))
    End Function

    Public Function GetUsersRentalHistoryWatched(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?, updatedMin As DateTime?, expansions As TitleExpansions) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm(AddTerm("/rental_history/watched?", "start_index", startIndex), "max_results", maxResults), "updated_min",
                            updatedMin), expansions.ToQueryParameter().Name,
                            expansions.ToQueryParameter().Value))
    End Function

    ''' <summary>
    ''' Recommendations take only paging; with both values null the URL ends in "recommendations?".
    ''' </summary>
    Public Function GetUsersRecommendations(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm("/recommendations?", "start_index", startIndex), "max_results", maxResults))
    End Function

    Public Function GetUsersRecommendations(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?, expansions As TitleExpansions) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm(AddTerm("/recommendations?", "start_index", startIndex), "max_results", maxResults), expansions.ToQueryParameter().Name,
                            expansions.ToQueryParameter().Value))
    End Function

    ''' <summary>
    ''' Unlike GetUsersTitleStates, each extra ref is encoded together with its leading comma. The
    ''' comma therefore reaches the URL in its encoded form and is not a raw separator.
    ''' </summary>
    Public Function GetUsersRatingsTitle(accessToken As IAccessToken, titleRef As String, ParamArray additionalTitleRefs As String()) As RestCall
        Dim url As String = BaseUrl & "users/" & accessToken.UserId & "/ratings/title?" & "title_refs=" & OAuthUtility.UrlEncode(titleRef)
        For Each addtl As String In additionalTitleRefs
            url += OAuthUtility.UrlEncode("," & addtl)
        Next
        Return New RestCall(RestVerb.[GET], url)
    End Function

    ''' <summary>
    ''' Builds the query by hand in the same way as GetUsersRatingsTitle: title_refs starts after
    ''' '?' and each extra ref, with its comma, is encoded as one piece.
    ''' </summary>
    Public Function GetUsersRatingsActual(accessToken As IAccessToken, titleRef As String, ParamArray additionalTitleRefs As String()) As RestCall
        Dim url As String = BaseUrl & "users/" & accessToken.UserId & "/ratings/title/actual?" & "title_refs=" & _
            OAuthUtility.UrlEncode(titleRef)
        For Each addtl As String In additionalTitleRefs
            url += OAuthUtility.UrlEncode("," & addtl)
        Next
        Return New RestCall(RestVerb.[GET], url)
    End Function


    ''' <summary>
    ''' The URL already ends in an encoded title_ref pair, so AddTerm sees a '?' that is not at the
    ''' end and joins the rating with '&amp;'. An empty RatingString result leaves only title_ref.
    ''' </summary>
    Public Function PostUsersRatingsActual(accessToken As IAccessToken, titleRef As String, rating As Rating) As RestCall
        Return New RestCall(RestVerb.[POST], AddTerm(BaseUrl & "users/" & accessToken.UserId & "/ratings/title/actual?" & _
        "title_ref=" & _
OAuthUtility.UrlEncode(titleRef), "rating", rating.RatingString()))
    End Function

    ''' <summary>
    ''' No BaseUrl is prepended; the URL is exactly ratingId, then '?', then method=PUT and the
    ''' rating. The verb actually sent is GET, and the intended PUT appears only as the method
    ''' parameter.
    ''' </summary>
    Public Function PutUsersRatingsActual(ratingId As String, rating As Rating) As RestCall
        Return New RestCall(RestVerb.[GET], AddTerm(AddTerm(ratingId & "?", "method", "PUT"), "rating", rating.RatingString()))
    End Function

    ''' <summary>
    ''' Joins refs with raw commas and encodes only each ref, the same scheme as GetUsersTitleStates
    ''' rather than the two rating lookups above.
    ''' </summary>
    Public Function GetUsersRatingsPredicted(accessToken As IAccessToken, titleRef As String, ParamArray additionalTitleRefs As String()) As RestCall
        Dim url As String = BaseUrl & "users/" & accessToken.UserId & "/ratings/title/predicted?" & "title_refs=" & _
            OAuthUtility.UrlEncode(titleRef)
        For Each addtl As String In additionalTitleRefs
            url += "," & OAuthUtility.UrlEncode(addtl)
        Next
        Return New RestCall(RestVerb.[GET], url)
    End Function

    ''' <summary>
    ''' Overload with only paging values, so the query starts with start_index and carries no sort
    ''' or date.
    ''' </summary>
    Public Function GetUsersQueuesInstantAvailable(accessToken As IAccessToken, startIndex As Integer?, maxResults As Integer?) As RestCall
        Return New RestCall(RestVerb.[GET], BaseUrl & "users/" & accessToken.UserId & AddTerm(AddTerm("/queues/instant/available?", "start_index", startIndex), "max_results", maxResults))
    End Function

    ''' <summary>
    ''' A DateTime whose Kind is Unspecified is treated as local time by ToUniversalTime and shifted
    ''' accordingly; one already marked Utc is left as is.
    ''' </summary>
    Private Function AddTerm(base As String, term As String, value As DateTime?) As String
        If value.HasValue Then
            Dim universal As System.DateTime = value.Value.ToUniversalTime()
            ' In this custom format the 'T' is copied literally and there is no zone suffix. A
            ' local 14:05:09 at UTC+02:00 is written with "T12:05:09", and the reader must assume
            ' UTC.
            Return AddTerm(base, term, universal.ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture))
        Else
            Return base
        End If
    End Function

    ''' <summary>
    ''' ToUniversalTime on an offset value uses its own offset, not the machine's zone, so the
    ''' result does not depend on where the code runs.
    ''' </summary>
    Private Function AddTerm(base As String, term As String, value As DateTimeOffset?) As String
        If value.HasValue Then
            Dim universal As System.DateTimeOffset = value.Value.ToUniversalTime()
            ' The same pattern as the DateTime overload gives identical text for the same instant,
            ' which lets both updatedMin overload families produce matching URLs.
            Return AddTerm(base, term, universal.ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture))
        Else
            Return base
        End If
    End Function

    ''' <summary>
    ''' Only HasValue is checked, so zero and negative numbers are still written; only Nothing omits
    ''' the pair.
    ''' </summary>
    Private Function AddTerm(base As String, term As String, value As Integer?) As String
        If value.HasValue = True Then
            Return AddTerm(base, term, value.Value.ToString())
        Else
            Return base
        End If
    End Function

    ''' <summary>
    ''' The only overload that writes to the string; the others convert their value and delegate
    ''' here. It returns a new string and leaves the caller's base unchanged.
    ''' </summary>
    Private Function AddTerm(base As String, term As String, value As String) As String
        ' VB string inequality treats Nothing as equal to "", so both Nothing and an empty string
        ' skip the pair and return base unchanged.
        If value <> "" Then
            ' Contains checks the whole string, so a '?' anywhere, even inside an earlier encoded
            ' value's surroundings, counts as an existing query.
            If base.Contains("?") = False Then
                base = base & "?" & term & "=" & OAuthUtility.UrlEncode(value)
            ElseIf base.EndsWith("?") Then
                base = base & term & "=" & OAuthUtility.UrlEncode(value)
            Else
                ' Base already has at least one pair after its '?', so the new pair is joined with
                ' '&'. Only the value is encoded; the term name goes in as given.
                base = base & "&" & term & "=" & OAuthUtility.UrlEncode(value)
            End If
        End If
        Return base
    End Function

End Module
