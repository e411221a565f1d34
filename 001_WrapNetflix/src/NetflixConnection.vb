Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports ClrExtensions.Net.Rest
Imports ClrExtensions.Security.OAuth

''' <summary>
''' The application's link to the Netflix API. It holds the consumer key and secret and signs every
''' call with OAuth 1.0 HMAC-SHA1, adding the token pair when there is one.
''' </summary>
Public Class NetflixConnection
    Private m_ConsumerKey As String
    Private m_ConsumerSecret As String
    Private m_Catalog As Catalog

    Public Sub New(ByVal consumerKey As String, ByVal consumerSecret As String)
        m_ConsumerKey = consumerKey
        m_ConsumerSecret = consumerSecret
        m_Catalog = New Catalog(Me)
    End Sub

    ReadOnly Property ConsumerKey() As String
        Get
            Return m_ConsumerKey
        End Get
    End Property

    ReadOnly Property Catalog() As Catalog
        Get
            Return m_Catalog
        End Get
    End Property

    ''' <summary>
    ''' The first step of the sign-in: a request token, whose PermissionUrl the user visits.
    ''' </summary>
    Public Function GetRequestToken() As RequestToken
        Return New RequestToken(RequestResource(NetflixUrls.GetRequestToken(), Nothing), Me)
    End Function

    ''' <summary>
    ''' Exchanges the request token, signed with its own pair, for the user's access token.
    ''' </summary>
    Friend Function ConvertRequestToAccessToken(ByVal requestToken As RequestToken) As AccessToken
        Return New AccessToken(Send(NetflixUrls.GetAccessToken(), requestToken.Token, requestToken.TokenSecret))
    End Function

    ''' <summary>
    ''' Sends the call signed with the consumer pair and, unless accessToken is Nothing, the user's
    ''' token pair. A failed call raises a WebException whose Message is the response body.
    ''' </summary>
    Public Function RequestResource(ByVal restCall As RestCall, ByVal accessToken As IAccessToken) As String
        If accessToken Is Nothing Then Return Send(restCall, Nothing, "")
        Return Send(restCall, accessToken.Token, accessToken.TokenSecret)
    End Function

    Public Function RequestXmlResource(ByVal restCall As RestCall, ByVal accessToken As IAccessToken) As XElement
        Return XElement.Parse(RequestResource(restCall, accessToken))
    End Function

    Private Function Send(ByVal restCall As RestCall, ByVal token As String, ByVal tokenSecret As String) As String
        Dim timestamp As Long = CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds)
        Dim request As WebRequest = WebRequest.Create(SignedUrl(restCall.Verb.ToString(), restCall.ToUrlString(), token, tokenSecret, Guid.NewGuid().ToString("N"), timestamp.ToString()))
        request.Method = restCall.Verb.ToString()
        If restCall.Verb = RestVerb.POST OrElse restCall.Verb = RestVerb.PUT Then request.ContentLength = 0
        Try
            Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                Return reader.ReadToEnd()
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Using reader As New StreamReader(ex.Response.GetResponseStream())
                Throw New WebException(reader.ReadToEnd(), ex, ex.Status, ex.Response)
            End Using
        End Try
    End Function

    ''' <summary>
    ''' The address with its query terms and the oauth_ terms sorted, and the signature last. The
    ''' signature base is the verb, the address without its query and the sorted terms, each
    ''' encoded and joined by "&amp;"; the key is the encoded consumer and token secrets.
    ''' </summary>
    Friend Function SignedUrl(ByVal verb As String, ByVal url As String, ByVal token As String, ByVal tokenSecret As String, ByVal nonce As String, ByVal timestamp As String) As String
        Dim q As Integer = url.IndexOf("?")
        Dim address As String = If(q < 0, url, url.Substring(0, q))
        Dim parameters As New QueryParameterCollection(If(q < 0, "", url.Substring(q + 1)))
        parameters.Add(New QueryParameter("oauth_consumer_key", m_ConsumerKey))
        parameters.Add(New QueryParameter("oauth_nonce", nonce))
        parameters.Add(New QueryParameter("oauth_signature_method", "HMAC-SHA1"))
        parameters.Add(New QueryParameter("oauth_timestamp", timestamp))
        If token <> "" Then parameters.Add(New QueryParameter("oauth_token", token))
        parameters.Add(New QueryParameter("oauth_version", "1.0"))

        Dim terms As String = String.Join("&", parameters.Select(Function(p) New QueryParameter(OAuthUtility.UrlEncode(p.Name), OAuthUtility.UrlEncode(p.Value))) _
            .OrderBy(Function(p) p.Name, StringComparer.Ordinal).ThenBy(Function(p) p.Value, StringComparer.Ordinal) _
            .Select(Function(p) p.Name & "=" & p.Value))
        Dim signatureBase As String = verb & "&" & OAuthUtility.UrlEncode(address) & "&" & OAuthUtility.UrlEncode(terms)
        Using hmac As New HMACSHA1(Encoding.ASCII.GetBytes(OAuthUtility.UrlEncode(m_ConsumerSecret) & "&" & OAuthUtility.UrlEncode(tokenSecret)))
            Dim signature As String = Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(signatureBase)))
            Return address & "?" & terms & "&oauth_signature=" & OAuthUtility.UrlEncode(signature)
        End Using
    End Function

End Class

''' <summary>
''' The catalog calls that need no user: a title's or a person's own resource.
''' </summary>
Public Class Catalog
    Private m_Connection As NetflixConnection

    Friend Sub New(ByVal connection As NetflixConnection)
        m_Connection = connection
    End Sub

    ''' <summary>
    ''' The title or person at id, with its formats and filmography expanded.
    ''' </summary>
    Public Function GetFullTitle(ByVal id As String) As CatalogTitle
        Dim expand As QueryParameter = (TitleExpansions.Formats Or TitleExpansions.Filmography).ToQueryParameter()
        Dim restCall As New RestCall(RestVerb.GET, id & "?" & expand.Name & "=" & OAuthUtility.UrlEncode(expand.Value))
        Return CatalogTitle.ParseEntry(m_Connection, m_Connection.RequestXmlResource(restCall, Nothing))
    End Function
End Class
