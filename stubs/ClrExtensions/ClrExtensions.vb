' Stand-in for the ClrExtensions library (no registry serves it): only the members that WrapNetflix
' calls, written from its callers.
Imports System.Text

Namespace Net.Rest

    Public Enum RestVerb
        [GET]
        POST
        PUT
        DELETE
    End Enum

    ''' <summary>
    ''' One HTTP call: its verb and its full address with the query.
    ''' </summary>
    Public Class RestCall
        Private m_Verb As RestVerb
        Private m_Url As String

        Public Sub New(ByVal verb As RestVerb, ByVal url As String)
            m_Verb = verb
            m_Url = url
        End Sub

        Public ReadOnly Property Verb() As RestVerb
            Get
                Return m_Verb
            End Get
        End Property

        Public Function ToUrlString() As String
            Return m_Url
        End Function
    End Class

    Public Class QueryParameter
        Private m_Name As String
        Private m_Value As String

        Public Sub New(ByVal name As String, ByVal value As String)
            m_Name = name
            m_Value = value
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

        Public ReadOnly Property Value() As String
            Get
                Return m_Value
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The decoded name=value pairs of a query text such as "a=1&amp;b=2".
    ''' </summary>
    Public Class QueryParameterCollection
        Inherits List(Of QueryParameter)

        Public Sub New(ByVal queryText As String)
            For Each pair As String In queryText.TrimStart("?"c).Split("&"c)
                If pair = "" Then Continue For
                Dim parts() As String = pair.Split(New Char() {"="c}, 2)
                Add(New QueryParameter(Uri.UnescapeDataString(parts(0)), If(parts.Length > 1, Uri.UnescapeDataString(parts(1).Replace("+", " ")), "")))
            Next
        End Sub

        ''' <summary>
        ''' The value of the first parameter with this name, or Nothing.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal name As String) As String
            Get
                For Each p As QueryParameter In Me
                    If p.Name = name Then Return p.Value
                Next
                Return Nothing
            End Get
        End Property
    End Class

End Namespace

Namespace Security.OAuth

    Public Module OAuthUtility
        ''' <summary>
        ''' OAuth 1.0 percent-encoding: every byte of the UTF-8 text but A-Z, a-z, 0-9, "-", ".", "_"
        ''' and "~" becomes %XX in upper case.
        ''' </summary>
        Public Function UrlEncode(ByVal value As String) As String
            Dim result As New StringBuilder()
            For Each b As Byte In Encoding.UTF8.GetBytes(If(value, ""))
                Dim c As Char = ChrW(b)
                If (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse "-._~".IndexOf(c) >= 0 Then
                    result.Append(c)
                Else
                    result.Append("%"c).Append(b.ToString("X2"))
                End If
            Next
            Return result.ToString()
        End Function
    End Module

End Namespace

Public Module DateTimeExtension
    ''' <summary>
    ''' The UTC time that lies the given number of seconds after 1970-01-01.
    ''' </summary>
    Public Function FromUnixTime(ByVal seconds As Long) As DateTime
        Return New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(seconds)
    End Function
End Module
