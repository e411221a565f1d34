' Holds the OAuth request token and secret parsed from a query-string response, plus the
' permission URL built from them at construction. The unparsed text stays in RawData for internal
' use. ConvertToAccessToken passes this token to its connection for exchange and allows only one
' successful exchange per instance.
Imports ClrExtensions.Net.Rest

Public Class RequestToken
    Private m_Token As String
    Private m_TokenSecret As String
    Private m_PermissionUrl As String
    Private m_Converted As Boolean
    Private m_Connection As NetflixConnection
    Private m_RawData As String

    Friend ReadOnly Property RawData() As String
        Get
            Return m_RawData
        End Get
    End Property

    Friend Sub New(ByVal rawRequestToken As String, ByVal connection As NetflixConnection)

        Dim map As New QueryParameterCollection(rawRequestToken)
        m_Connection = connection
        m_RawData = rawRequestToken
        ' Token and secret are assigned before PermissionLogin receives Me below, so they are
        ' already filled in when it runs.
        m_Token = map("oauth_token")
        m_TokenSecret = map("oauth_token_secret")
        'assume login succeeds
        m_PermissionUrl = NetflixUrls.PermissionLogin(connection, Me).ToUrlString

    End Sub

#Region " Properties "

    ReadOnly Property PermissionUrl() As String
        Get
            Return m_PermissionUrl
        End Get
    End Property

    Friend ReadOnly Property TokenSecret() As String

        Get
            Return m_TokenSecret
        End Get
    End Property

    Friend ReadOnly Property Token() As String

        Get
            Return m_Token
        End Get
    End Property
#End Region

    Public Function ConvertToAccessToken() As AccessToken
        ' Repeat calls throw, and the flag is set only after the exchange returns, so a call that
        ' fails inside ConvertRequestToAccessToken can be retried.
        If m_Converted Then
            Throw New InvalidOperationException("This method can only be called once.")
        End If
        Dim token As AccessToken = m_Connection.ConvertRequestToAccessToken(Me)
        m_Converted = True
        Return token
    End Function


End Class
