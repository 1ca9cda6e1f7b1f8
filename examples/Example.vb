' The library's caller: Example.exe xero|microsoft CLIENT_ID REDIRECT_URI AUTHORIZE_URL [--clear-cookies]
Module Example
    ''' <summary>
    ''' The main thread runs in a single-threaded apartment, which WinForms forms and the WebBrowser
    ''' control require.
    ''' </summary>
    <STAThread>
    Sub Main(ByVal args As String())
        ' Any first argument other than "xero" selects the Microsoft provider.
        Dim oabProvider As OAuth2ApiBase = If(args(0) = "xero", New OAuth2Xero(), New OAuth2Microsoft())
        oabProvider.ClientId = args(1)
        oabProvider.RedirectUri = args(2)
        ' This replaces the default endpoint set in the provider's constructor, so a local
        ' authorization server can be used.
        oabProvider.AuthorizeUrl = args(3)

        ' Only the Microsoft provider can fall back to the WebBrowser control.
        If Not OAuth2DesktopAuth.IsWebView2Installed() AndAlso TypeOf oabProvider IsNot OAuth2Microsoft Then
            Console.WriteLine(If(OAuth2DesktopAuth.ShowWebView2Download(), "The user chose to download WebView2.", "The user cancelled the download."))
            Return
        End If

        Try
            ' The flag is found anywhere in args, not only in fifth place.
            Dim aoBundle = New OAuth2DesktopAuth().Authorize(oabProvider, Nothing, args.Contains("--clear-cookies"))
            Console.WriteLine(If(aoBundle Is Nothing, "The window was closed.", $"code={aoBundle.Code} state={aoBundle.State}"))
        Catch ex As OAuth2Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub
End Module
