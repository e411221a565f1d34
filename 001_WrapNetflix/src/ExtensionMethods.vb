Imports System.Runtime.CompilerServices
Imports ClrExtensions.Net.Rest

Public Enum RentalHistoryType
    All
    Shipped
    Returned
    Watched
End Enum

''' <summary>
''' What a call asks the service to expand inside each title.
''' </summary>
<Flags()> _
Public Enum TitleExpansions
    None = 0
    Formats = 1
    Filmography = 2
End Enum

Public Enum QueueSortOrder
    QueueSequence
    DateAdded
    Alphabetical
End Enum

Public Enum DiscFormat
    BluRay
    Dvd
End Enum

''' <summary>
''' The ratings that have a name; a star rating is its number of stars, 1 to 5, and so prints as
''' that number.
''' </summary>
Public Enum Rating
    NotInterested = -1
    None = 0
End Enum

Public Enum BoxArtSize
    Small
    Medium
    Large
End Enum

Public Module ExtensionMethods

    ''' <summary>
    ''' The "expand" term, its value the set flags in lower case joined by commas; empty for None.
    ''' </summary>
    <Extension()> _
    Public Function ToQueryParameter(ByVal expansions As TitleExpansions) As QueryParameter
        Dim names As New List(Of String)
        For Each flag As TitleExpansions In [Enum].GetValues(GetType(TitleExpansions))
            If flag <> TitleExpansions.None AndAlso (expansions And flag) = flag Then names.Add(flag.ToString().ToLowerInvariant())
        Next
        Return New QueryParameter("expand", String.Join(",", names))
    End Function

    <Extension()> _
    Public Function SortString(ByVal sort As QueueSortOrder?) As String
        If Not sort.HasValue Then Return Nothing
        Select Case sort.Value
            Case QueueSortOrder.DateAdded
                Return "date_added"
            Case QueueSortOrder.Alphabetical
                Return "alphabetical"
            Case Else
                Return "queue_sequence"
        End Select
    End Function

    <Extension()> _
    Public Function FormatString(ByVal format As DiscFormat?) As String
        If Not format.HasValue Then Return Nothing
        Return If(format.Value = DiscFormat.BluRay, "Blu-ray", "DVD")
    End Function

    ''' <summary>
    ''' The API's rating value: 1 to 5 stars, "not_interested" or "no_opinion".
    ''' </summary>
    <Extension()> _
    Public Function RatingString(ByVal rating As Rating) As String
        Select Case rating
            Case Rating.NotInterested
                Return "not_interested"
            Case Rating.None
                Return "no_opinion"
            Case Else
                Return CInt(rating).ToString()
        End Select
    End Function

    <Extension()> _
    Public Function RatingEnum(ByVal value As String) As Rating
        Select Case value
            Case "not_interested"
                Return Rating.NotInterested
            Case "no_opinion", ""
                Return Rating.None
            Case Else
                Return CType(CInt(Val(value)), Rating)
        End Select
    End Function

End Module
