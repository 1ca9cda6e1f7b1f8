' Stand-in for an OAuth2 authorization server (a sign-in service), for runs and tests on this machine.
' Usage: AuthServer.exe PORT [--deny]. GET http://127.0.0.1:PORT/authorize with client_id and
' redirect_uri answers 302 to redirect_uri with a new code and the state it was sent; --deny answers
' as a user who declined. A request without client_id or redirect_uri gets an error page.
Public Module AuthServer
    Public Sub Main(ByVal args As String())
        Dim hlListener As New HttpListener()
        hlListener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/authorize/")
        hlListener.Start()
        Do
            Dim ctx = hlListener.GetContext()
            Dim nvcQuery = ctx.Request.QueryString
            If String.IsNullOrEmpty(nvcQuery("client_id")) OrElse String.IsNullOrEmpty(nvcQuery("redirect_uri")) Then
                Dim abPage = Text.Encoding.UTF8.GetBytes("<html><head><title>Sign-in error</title></head><body>client_id and redirect_uri are required.</body></html>")
                ctx.Response.ContentType = "text/html"
                ctx.Response.OutputStream.Write(abPage, 0, abPage.Length)
            Else
                ctx.Response.Redirect(nvcQuery("redirect_uri") & If(args.Contains("--deny"), "?error=access_denied", "?code=" & Guid.NewGuid().ToString("N")) &
                                      "&state=" & Uri.EscapeDataString(nvcQuery("state") & ""))
            End If
            ctx.Response.Close()
        Loop
    End Sub
End Module
