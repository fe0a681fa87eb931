''' <summary>
''' This is a class for the Authtoken JSON of Bing Admin API
''' </summary>
Public Class BingAdmAccessToken

    ''' <summary>
    ''' Property names match the token's JSON keys so deserialization maps them.
    ''' </summary>
    Public Property access_token As String = ""
    Public Property token_type As String = ""
    Public Property expires_in As String = ""
    Public Property scope As String = ""

End Class
