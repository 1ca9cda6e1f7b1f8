' Stand-in for the WebView2 runtime (a renderer): Microsoft.Web.WebView2.Core, with only the members
' that the library uses. Mono loads it in place of the package's DLL; the WinForms stand-in navigates.
Public Class CoreWebView2
    Public ReadOnly Property CookieManager As New CoreWebView2CookieManager
    Public Property DocumentTitle As String
    Public Event DocumentTitleChanged As EventHandler(Of Object)

    ' Stand-in only: the WinForms control hands in the title of the page that it loaded.
    Public Sub SetDocumentTitle(ByVal strTitle As String)
        DocumentTitle = strTitle
        RaiseEvent DocumentTitleChanged(Me, Nothing)
    End Sub
End Class

Public Class CoreWebView2CookieManager
    Public Property Cookies As New Net.CookieContainer

    Public Sub DeleteAllCookies()
        Cookies = New Net.CookieContainer
    End Sub
End Class

Public Class CoreWebView2NavigationStartingEventArgs
    Public Property Uri As String
    Public Property Cancel As Boolean
End Class

Public Class CoreWebView2InitializationCompletedEventArgs
    Public ReadOnly Property IsSuccess As Boolean = True
End Class

Public Class CoreWebView2Environment
End Class

Public Class CoreWebView2ControllerOptions
End Class
