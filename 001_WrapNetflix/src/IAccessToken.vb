''' <summary>
''' The user's side of a signed call: whose resources it reaches, and the token pair that signs it.
''' </summary>
Public Interface IAccessToken
    ReadOnly Property UserId() As String
    ReadOnly Property Token() As String
    ReadOnly Property TokenSecret() As String
End Interface
