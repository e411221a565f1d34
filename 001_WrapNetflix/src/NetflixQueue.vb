' Wraps a user's disc, instant and at-home lists on a REST service as enumerable collections of
' QueueItem. The abstract Queue keeps the user, a cached item list and the last ETag. Each
' subclass's Refresh builds a RestCall through NetflixUrls, sends it with
' User.Connection.RequestResource, parses the XML reply, stores the etag and rebuilds the list
' from the matching child elements. Storing the etag also stamps LastRefresh. The readers
' (indexer, Count, ItemByPosition, enumeration) refresh lazily, and only while LastRefresh is
' still Nothing, so data stays as of the last load. Add and Remove change the server and then
' refresh again, so the cache follows the change.
Imports ClrExtensions.Net.Rest
Imports System.Collections
Imports System.Collections.Generic
Imports System.Xml.Linq

''' <summary>
''' Lists titles at the user's home, read from at_home_item elements; its Add override is empty, so
''' every inherited Add overload does nothing here.
''' </summary>
Public Class AtHomeQueue
    Inherits Queue

    Public Sub New(ByVal user As User)
        MyBase.New(user)
    End Sub

    Public Overrides Sub Refresh()

        ' The literal 0 and 500 are passed on every refresh, so whatever paging they control is
        ' fixed and not adjustable by callers.
        Dim cd As RestCall = NetflixUrls.GetUsersAtHome(User, 0, 500, Nothing, _
                                       TitleExpansions.Formats)
        Dim r As String = User.Connection.RequestResource(cd, User)
        Dim X As XElement = XElement.Parse(r)
        ' The empty namespace makes these names match unqualified elements in the response.
        Dim ns As XNamespace = XNamespace.Get("")
        Dim e As XName = ns.GetName("etag")
        Dim ath As XName = ns.GetName("at_home_item")

        ' Value on the element sequence gives the first etag element's text, or Nothing if there
        ' is none; the ETag setter also records LastRefresh, which marks the queue as loaded.
        ETag = X.Elements(e).Value

        ' Cleared only after parsing succeeds, so a malformed reply throws above and leaves the
        ' old items and ETag in place.
        ItemsCore.Clear()
        For Each Q As XElement In X.Elements(ath)
            ItemsCore.Add(New QueueItem(User.Connection, Q))
        Next
    End Sub
    ''' <summary>
    ''' Replaces the cached items and ETag with data from a fixed URL, keeping only at_home_item
    ''' children; a reply whose items use another element name leaves the list empty.
    ''' </summary>
    Public Sub getTop25()
        Dim rc As RestCall = New RestCall(RestVerb.Get, "http://api.netflix.com/Top25?sgid=296&lnkctr=LhcSubCategory296")
        Dim r As String = User.Connection.RequestResource(rc, User)
        Dim X As XElement = XElement.Parse(r)
        Dim ns As XNamespace = XNamespace.Get("")
        Dim e As XName = ns.GetName("etag")
        Dim ath As XName = ns.GetName("at_home_item")

        ETag = X.Elements(e).Value

        ItemsCore.Clear()
        For Each Q As XElement In X.Elements(ath)
            ItemsCore.Add(New QueueItem(User.Connection, Q))
        Next
    End Sub

    ''' <summary>
    ''' Intentionally empty.
    ''' </summary>
    Public Overrides Sub Add(ByVal id As String, ByVal position As Integer?)

    End Sub
End Class

''' <summary>
''' The user's disc list, read from queue_item elements, with calls to add, remove, or load only the
''' available or saved subsets.
''' </summary>
Public Class DiscQueue
    Inherits Queue

    Public Sub New(ByVal user As User)
        MyBase.New(user)
    End Sub

    Public Overrides Sub Refresh()

        Dim cd As RestCall = NetflixUrls.GetUsersQueuesDisc(User, _
                                       Nothing, 0, 500, Nothing, _
                                       TitleExpansions.Formats)
        Dim r As String = User.Connection.RequestResource(cd, User)
        Dim X As XElement = XElement.Parse(r)
        Dim ns As XNamespace = XNamespace.Get("")
        Dim e As XName = ns.GetName("etag")
        Dim q_item As XName = ns.GetName("queue_item")

        ETag = X.Elements(e).Value

        ItemsCore.Clear()
        For Each Q As XElement In X.Elements(q_item)
            ItemsCore.Add(New QueueItem(User.Connection, Q))
        Next
    End Sub
    ''' <summary>
    ''' Replaces the cached list with the available subset, and no format expansion is requested.
    ''' Because LastRefresh is now set, Item, Count and enumeration show this subset until Refresh
    ''' is called.
    ''' </summary>
    Public Sub GetAvailable()
        Dim cd As RestCall = NetflixUrls.GetUsersQueuesDiscAvailable(User, _
                                       Nothing, 0, 500, Nothing)
        Dim r As String = User.Connection.RequestResource(cd, User)
        Dim X As XElement = XElement.Parse(r)
        Dim ns As XNamespace = XNamespace.Get("")
        Dim e As XName = ns.GetName("etag")
        Dim q_item As XName = ns.GetName("queue_item")

        ETag = X.Elements(e).Value

        ItemsCore.Clear()
        For Each Q As XElement In X.Elements(q_item)
            ItemsCore.Add(New QueueItem(User.Connection, Q))
        Next
    End Sub
    ''' <summary>
    ''' Like GetAvailable, this replaces the cached list until the next Refresh, but here the saved
    ''' subset is loaded with format expansion.
    ''' </summary>
    Public Sub GetSaved()
        Dim cd As RestCall = NetflixUrls.GetUsersQueuesDiscSaved(User, _
                                       Nothing, 0, 500, Nothing, TitleExpansions.Formats)
        Dim r As String = User.Connection.RequestResource(cd, User)
        Dim X As XElement = XElement.Parse(r)
        Dim ns As XNamespace = XNamespace.Get("")
        Dim e As XName = ns.GetName("etag")
        Dim q_item As XName = ns.GetName("queue_item")

        ETag = X.Elements(e).Value

        ItemsCore.Clear()
        For Each Q As XElement In X.Elements(q_item)
            ItemsCore.Add(New QueueItem(User.Connection, Q))
        Next
    End Sub

    ''' <summary>
    ''' The first Refresh gets the current ETag for the post, and the second one reloads positions,
    ''' which shift once a title is inserted; a position of Nothing is passed on unchanged.
    ''' </summary>
    Public Overrides Sub Add(ByVal id As String, ByVal position As Integer?)
        Me.Refresh()
        Dim cd As RestCall = NetflixUrls.PostUsersQueuesDisc(User, id, Nothing, position, ETag)
        User.Connection.RequestResource(cd, User)
        Refresh()
    End Sub

    ''' <summary>
    ''' This is the new interface method which allows adding a disc to the bottom of the queue of a specified format.
    ''' </summary>
    ''' <param name="id">movie id</param>
    ''' <param name="discFormat">
    ''' 1 = BluRay 
    ''' 0 = DVD
    ''' -1 = TBD when client can specify which format will suffice
    ''' </param>
    ''' <param name="position">Optionally, the user can specify position, or default to bottom of the queue</param>
    ''' <remarks></remarks>
    Public Sub AddDisc(ByVal id As String, ByVal discFormat As Integer, ByVal position As Integer?)
        ' Refreshing first gets the current ETag, which the formatted post below sends.
        Me.Refresh()
        ' Only 0 and 1 set frmt. For example, 2 leaves it at its zero value, and the first branch
        ' still posts it with the ETag.
        Dim frmt As DiscFormat
        If discFormat = 1 Then
            frmt = Global.WrapNetflix.DiscFormat.BluRay
        ElseIf discFormat = 0 Then
            frmt = Global.WrapNetflix.DiscFormat.Dvd
        End If
        ' For example, -1 takes the else branch, which sends neither a format nor the ETag.
        If discFormat >= 0 Then
            Dim cd As RestCall = NetflixUrls.PostUsersQueuesDisc(User, id, frmt, position, ETag)
            User.Connection.RequestResource(cd, User)
        Else
            Dim cd As RestCall = NetflixUrls.PostUsersQueuesDisc(User, id, Nothing, position, Nothing)
            User.Connection.RequestResource(cd, User)
        End If
        Refresh()
    End Sub

    ''' <summary>
    ''' Uses the disc-specific delete with the given position and refreshes only afterwards, unlike
    ''' the base Remove(id), which may refresh first.
    ''' </summary>
    Public Overloads Sub Remove(ByVal id As String, ByVal position As Integer?)
        Dim cd As RestCall = NetflixUrls.DeleteUsersQueuesDisc(User, id, position)
        User.Connection.RequestResource(cd, User)
        Refresh()
    End Sub

End Class

''' <summary>
''' The user's instant list, read from queue_item elements with format expansion; it mirrors
''' DiscQueue but has no saved subset.
''' </summary>
Public Class InstantQueue
    Inherits Queue

    Public Sub New(ByVal user As User)
        MyBase.New(user)
    End Sub

    Public Overrides Sub Refresh()

        Dim cd As RestCall = NetflixUrls.GetUsersQueuesInstant(User, _
                                       Nothing, 0, 500, Nothing, TitleExpansions.Formats)
        Dim r As String = User.Connection.RequestResource(cd, User)
        Dim X As XElement = XElement.Parse(r)
        Dim ns As XNamespace = XNamespace.Get("")
        Dim e As XName = ns.GetName("etag")
        Dim q_item As XName = ns.GetName("queue_item")

        ETag = X.Elements(e).Value

        ItemsCore.Clear()
        For Each Q As XElement In X.Elements(q_item)
            ItemsCore.Add(New QueueItem(User.Connection, Q))
        Next
    End Sub
    ''' <summary>
    ''' Replaces the cached list with the available subset; reads show it until the next Refresh.
    ''' </summary>
    Public Sub RefreshAvailable()
        Dim cd As RestCall = NetflixUrls.GetUsersQueuesInstantAvailable(User, _
                                       Nothing, 0, 500, Nothing, TitleExpansions.Formats)
        Dim r As String = User.Connection.RequestResource(cd, User)
        Dim X As XElement = XElement.Parse(r)
        Dim ns As XNamespace = XNamespace.Get("")
        Dim e As XName = ns.GetName("etag")
        Dim q_item As XName = ns.GetName("queue_item")

        ETag = X.Elements(e).Value

        ItemsCore.Clear()
        For Each Q As XElement In X.Elements(q_item)
            ItemsCore.Add(New QueueItem(User.Connection, Q))
        Next
    End Sub

    Public Overrides Sub Add(ByVal id As String, ByVal position As Integer?)
        ' Refreshes first so the post carries the current ETag, as the disc queue does.
        Me.Refresh()
        Dim cd As RestCall = NetflixUrls.PostUsersQueuesInstant(User, id, Nothing, position, ETag)
        User.Connection.RequestResource(cd, User)
        Refresh()
    End Sub

    ''' <summary>
    ''' Sends the instant-specific delete without a prior refresh, then reloads so positions match
    ''' the server.
    ''' </summary>
    Public Overloads Sub Remove(ByVal id As String, ByVal position As Integer?)
        Dim cd As RestCall = NetflixUrls.DeleteUsersQueuesInstant(User, id, position)
        User.Connection.RequestResource(cd, User)
        Refresh()
    End Sub

End Class

''' <summary>
''' Caches the server list and ETag for one user, loading it lazily. Subclasses supply the fetch in
''' Refresh and the insert in Add(id, position).
''' </summary>
Public MustInherit Class Queue
    Implements IEnumerable(Of QueueItem)

    Private m_User As User
    Private m_ETag As String
    'this list inherits the requirement that order be unimportant
    Private m_Items As New List(Of QueueItem)
    ''' <summary>
    ''' Nothing until an ETag is first stored; every lazy reader checks it to decide whether to
    ''' load.
    ''' </summary>
    Private m_LastRefresh As Date?

    ''' <summary>
    ''' Both CatalogTitle overloads forward the title's Id to the abstract Add(id, position), so
    ''' each subclass decides what adding means.
    ''' </summary>
    Public Sub Add(ByVal title As CatalogTitle)
        Add(title, Nothing)
    End Sub

    Public Sub Add(ByVal title As CatalogTitle, ByVal position As Integer?)
        Add(title.Id, position)
    End Sub

#Region " ETag "

    ''' <summary>
    ''' The setter also sets LastRefresh to the local time, so any subclass that stores an ETag
    ''' counts as a completed load.
    ''' </summary>
    Property ETag() As String
        Get
            Return m_ETag
        End Get
        Protected Set(ByVal value As String)
            m_ETag = value
            m_LastRefresh = Now
        End Set
    End Property

#End Region

    Public Sub New(ByVal user As User)
        m_User = user
    End Sub

    ReadOnly Property LastRefresh() As Date?
        Get
            Return m_LastRefresh
        End Get
    End Property

    ReadOnly Property User() As User
        Get
            Return m_User
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list rather than a copy, so subclasses clear and fill it in place.
    ''' </summary>
    Protected Friend ReadOnly Property ItemsCore() As List(Of QueueItem)
        Get
            Return m_Items
        End Get
    End Property

    Public Sub Add(ByVal id As String)
        Add(id, Nothing)
    End Sub

    Public MustOverride Sub Add(ByVal id As String, ByVal position As Integer?)
    Public MustOverride Sub Refresh()

    Public Sub Remove(ByVal title As QueueItem)
        Remove(title.Id)
    End Sub

    'Yuck. This is really inefficient to find the title by position.
    'We can't make Queue Items have a position becaues they
    'move with edits in the queue.
    Public Sub Remove(ByVal position As Integer)

        ' Scans the cache without refreshing; if the queue was never loaded, the list is empty and
        ' nothing is removed.
        For Each ti As QueueItem In m_Items
            If ti.Position = position Then
                Remove(ti)
                ' Remove(ti) refreshes and so clears and refills m_Items; leaving the loop at once
                ' avoids going on with an enumerator over a changed list, which would throw.
                Exit For
            End If
        Next



    End Sub

    Public Sub Remove(ByVal id As String)

        ' Loads first only if never loaded; a loaded queue is not refreshed before the delete.
        If Me.LastRefresh Is Nothing Then Refresh()

        ' The id string is used directly as the request target, the way getTop25 passes a full
        ' URL.
        Dim cd As RestCall = New RestCall(RestVerb.Delete, id)
        User.Connection.RequestResource(cd, User)
        Refresh()
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As QueueItem
        Get
            ' Indexes by list order, not by queue position; an index outside 0 to Count-1 throws
            ' from the list.
            If LastRefresh Is Nothing Then Refresh()
            Return Me.ItemsCore(index)
        End Get
    End Property

    ReadOnly Property ItemByPosition(ByVal position As Integer) As QueueItem
        Get
            ' A linear scan matched against each item's position element; for example, 3 returns
            ' the first item whose position reads 3, or Nothing if none does.
            If LastRefresh Is Nothing Then Refresh()
            For Each ti As QueueItem In Me.ItemsCore
                If ti.Position = position Then Return ti
            Next
            Return Nothing
        End Get
    End Property

#Region " IEnumerable(Of T) "


    Public ReadOnly Property Count() As Integer
        Get
            If LastRefresh Is Nothing Then Refresh()
            Return Me.ItemsCore.Count
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of QueueItem) Implements System.Collections.Generic.IEnumerable(Of QueueItem).GetEnumerator
        ' Both enumerators hand out the list's own enumerator, so an Add or Remove during a For
        ' Each refreshes the list and ends that enumeration with an exception.
        If LastRefresh Is Nothing Then Refresh()
        Return Me.ItemsCore.GetEnumerator
    End Function

    Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        If Me.LastRefresh Is Nothing Then Me.Refresh()
        Return Me.ItemsCore.GetEnumerator
    End Function

#End Region

End Class

''' <summary>
''' A title from a queue response whose properties read the source XML each time rather than caching
''' values.
''' </summary>
Public Class QueueItem
    Inherits CatalogTitle

    Public Sub New(ByVal connection As NetflixConnection, ByVal source As XElement)
        MyBase.New(connection, source)
    End Sub

    ''' <summary>
    ''' Read from the XML on each call, so it reflects the last refresh; a missing position element
    ''' converts to 0.
    ''' </summary>
    Public Shadows ReadOnly Property Position() As Integer
        Get
            Dim ns As XNamespace = XNamespace.Get("")
            Dim p As XName = ns.GetName("position")
            Return CType(Source.Elements(p).Value, Integer)
        End Get
    End Property

    Public Overrides ReadOnly Property Id() As String
        Get
            Dim ns As XNamespace = XNamespace.Get("")
            Dim i As XName = ns.GetName("id")
            ' The text of the first id element, or Nothing when the item has none.
            Return Source.Elements(i).Value
        End Get
    End Property

    Public Overrides ReadOnly Property Title() As String
        Get
            Dim ns As XNamespace = XNamespace.Get("")
            Dim t As XName = ns.GetName("title")
            ' The regular attribute of the first title element, or Nothing when it is absent.
            Return Source.Elements(t).@regular
        End Get
    End Property

    Public Function TitleLink() As ResourceLink
        Return FindRelLink("http://schemas.netflix.com/catalog/title")
    End Function

    Public Function Series() As ResourceLink
        Return FindRelLink("http://schemas.netflix.com/catalog/titles.series")
    End Function

    ReadOnly Property QueueAvailablilityLink() As ResourceLink
        Get
            ' Found by its title text rather than a rel value, unlike the two link functions
            ' above.
            Return FindLink("available queue")
        End Get
    End Property

    ReadOnly Property Updated() As Date
        Get
            Dim ns As XNamespace = XNamespace.Get("")
            Dim r As XName = ns.GetName("updated")
            ' The updated element is read as Unix seconds; a missing element converts to 0 before
            ' FromUnixTime.
            Return ClrExtensions.DateTimeExtension.FromUnixTime(CType(Source.Elements(r).Value, Long))
        End Get
    End Property

End Class
