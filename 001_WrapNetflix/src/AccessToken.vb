''' <summary>
''' Holds an OAuth access token, its secret and a user id, either passed in directly or parsed from
''' a query-string style response using the keys oauth_token, oauth_token_secret and user_id. The
''' values are set only by the constructors and are exposed read-only through IAccessToken.
''' </summary>
<Serializable()> _
Public Class AccessToken
    Implements IAccessToken

    Private m_Token As String
    Private m_TokenSecret As String
    Private m_UserId As String

    Public Sub New(ByVal userId As String, ByVal token As String, ByVal tokenSecret As String)
        m_UserId = userId
        m_Token = token
        m_TokenSecret = tokenSecret
    End Sub

    ReadOnly Property UserId() As String Implements IAccessToken.UserId
        Get
            Return m_UserId
        End Get
    End Property

    ''' <summary>
    ''' The raw text is parsed as a query-parameter collection, so what a missing key yields is up
    ''' to that collection's indexer.
    ''' </summary>
    Public Sub New(ByVal rawRequestToken As String)
        Dim map As New ClrExtensions.Net.Rest.QueryParameterCollection(rawRequestToken)
        m_Token = map("oauth_token")
        m_TokenSecret = map("oauth_token_secret")
        m_UserId = map("user_id")
    End Sub

    ReadOnly Property TokenSecret() As String Implements IAccessToken.TokenSecret
        Get
            Return m_TokenSecret
        End Get
    End Property

    ReadOnly Property Token() As String Implements IAccessToken.Token
        Get
            Return m_Token
        End Get
    End Property
End Class
