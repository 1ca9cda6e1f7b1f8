''' <summary>
''' A provider's OAuth2 settings. AuthorizeUrl defaults to the provider's public endpoint and can
''' be pointed elsewhere, such as a server on this machine.
''' </summary>
Public MustInherit Class OAuth2ApiBase
    Public Property ClientId As String
    Public Property Scope As String = ""
    Public Property RedirectUri As String
    Public Property AuthorizeUrl As String

    Public Function WebAuthorizeGetUrl(ByVal strState As String) As Uri
        Return New Uri(AuthorizeUrl & "?response_type=code&client_id=" & Uri.EscapeDataString(ClientId) &
                       "&redirect_uri=" & Uri.EscapeDataString(RedirectUri) & "&scope=" & Uri.EscapeDataString(Scope) &
                       "&state=" & Uri.EscapeDataString(strState))
    End Function

    ''' <summary>
    ''' Reads the code and state from the redirect's query, or returns Nothing when there is no redirect.
    ''' </summary>
    Public Shared Function WebAuthorizeComplete(ByVal uRedirect As Uri) As OAuth2AuthorizeResponse
        If uRedirect Is Nothing Then Return Nothing
        Dim nvcQuery = Web.HttpUtility.ParseQueryString(uRedirect.Query)
        Return New OAuth2AuthorizeResponse With {.Code = nvcQuery("code"), .State = nvcQuery("state")}
    End Function
End Class

Public Class OAuth2AuthorizeResponse
    Public Property Code As String
    Public Property State As String
End Class

Public Class OAuth2Exception
    Inherits Exception

    Public Sub New(ByVal strMessage As String)
        MyBase.New(strMessage)
    End Sub
End Class

Public Class OAuth2Xero
    Inherits OAuth2ApiBase

    Public Sub New()
        AuthorizeUrl = "https://login.xero.com/identity/connect/authorize"
    End Sub
End Class

Public Class OAuth2Microsoft
    Inherits OAuth2ApiBase

    Public Sub New()
        AuthorizeUrl = "https://login.microsoftonline.com/common/oauth2/v2.0/authorize"
    End Sub
End Class
