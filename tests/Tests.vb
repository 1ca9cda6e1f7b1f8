' Runs each test under Mono and Xvfb with the stand-in server on 127.0.0.1; ends with "N passed, N failed".
Module Tests
    Const WEBVIEW2_KEY = "SOFTWARE\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}"
    Const SERVER = "http://127.0.0.1:8731/authorize"
    Const DENYING_SERVER = "http://127.0.0.1:8732/authorize"
    Const REDIRECT = "http://127.0.0.1:8733/callback"

    Private m_intPassed, m_intFailed As Integer

    ''' <summary>
    ''' Each server loops forever on a pool thread and is never awaited; Environment.Exit at the end
    ''' stops them.
    ''' </summary>
    Sub Main()
        Task.Run(Sub() AuthServer.Main({"8731"}))
        Task.Run(Sub() AuthServer.Main({"8732", "--deny"}))
        ' This is set before any browser is created so that Mono's WinForms WebBrowser loads the
        ' mono-webkit engine.
        Environment.SetEnvironmentVariable("MONO_BROWSER_ENGINE", "webkit")

        ' EscapeDataString turns "id 1" into id%201 and "a&b" into a%26b, and also escapes the
        ' colon and slashes of the redirect URI.
        Check("WebAuthorizeGetUrl builds the authorize URL with each value escaped", Function() New OAuth2Xero With {.AuthorizeUrl = SERVER, .ClientId = "id 1", .RedirectUri = REDIRECT, .Scope = "openid email"}.WebAuthorizeGetUrl("a&b").AbsoluteUri =
            SERVER & "?response_type=code&client_id=id%201&redirect_uri=http%3A%2F%2F127.0.0.1%3A8733%2Fcallback&scope=openid%20email&state=a%26b")
        Check("WebAuthorizeComplete reads code and state, and gives Nothing for Nothing", Function()
            ' ParseQueryString decodes %2B to "+" and %20 to a space, giving "c+1" and "s 1".
            Dim aoBundle = OAuth2ApiBase.WebAuthorizeComplete(New Uri(REDIRECT & "?code=c%2B1&state=s%201"))
            Return aoBundle.Code = "c+1" AndAlso aoBundle.State = "s 1" AndAlso OAuth2ApiBase.WebAuthorizeComplete(Nothing) Is Nothing
        End Function)
        ' The last step leaves a version installed, so the next tests take the WebView2 path until
        ' the fallback test deletes the key.
        Check("IsWebView2Installed: True for a pv, False for none and for 0.0.0.0", Function()
            SetWebView2Version(Nothing)
            Dim blnNone = OAuth2DesktopAuth.IsWebView2Installed()
            SetWebView2Version("0.0.0.0")
            Dim blnZero = OAuth2DesktopAuth.IsWebView2Installed()
            SetWebView2Version("1.0.2903.40")
            Return Not blnNone AndAlso Not blnZero AndAlso OAuth2DesktopAuth.IsWebView2Installed()
        End Function)
        ' The server's code is a GUID in "N" format, which is 32 hex digits. The test expects the
        ' state that comes back to parse as a GUID.
        Check("Authorize in WebView2 returns a code and the state sent", Function()
            Dim aoBundle = Authorize(New OAuth2Xero With {.AuthorizeUrl = SERVER})
            Return aoBundle.Code.Length = 32 AndAlso Guid.TryParse(aoBundle.State, Nothing)
        End Function)
        ' The denying server redirects with error=access_denied and no code.
        Check("Authorize throws when the user declines", Function() Throws(Sub() Authorize(New OAuth2Xero With {.AuthorizeUrl = DENYING_SERVER}), "Invalid response from server"))
        ' The server echoes both states that it is sent, as a forged redirect would carry another.
        Check("Authorize throws on a state that doesn't match", Function() Throws(Sub() Authorize(New OAuth2Xero With {.AuthorizeUrl = SERVER & "?state=forged&"}), "OAuth2 flow returned an incorrect state value."))
        ' The handler returns False until the form has a title, which it gets once the page has
        ' loaded. An empty ClientId makes the server answer with its error page titled "Sign-in
        ' error".
        Check("Authorize returns Nothing when the user closes the 838x684 window, titled as the page", Function()
            Dim strSeen As String = Nothing
            WhenOpen(Function(frm)
                         If frm.Text = "" Then Return False
                         strSeen = frm.Text & " " & frm.Size.ToString()
                         frm.Close()
                         Return True
                     End Function)
            ' WhenOpen has to be set up first, because Authorize blocks in the dialog's message
            ' loop until the window closes.
            Return Authorize(New OAuth2Xero With {.AuthorizeUrl = SERVER, .ClientId = ""}) Is Nothing AndAlso strSeen = "Sign-in error {Width=838, Height=684}"
        End Function)
        Check("Authorize with no WebView2: WebBrowser returns a code and the state sent for OAuth2Microsoft, others throw", Function()
            ' This deletes the key for the rest of the run, so Microsoft falls back to WebBrowser
            ' and Xero throws.
            SetWebView2Version(Nothing)
            Dim aoBundle = Authorize(New OAuth2Microsoft With {.AuthorizeUrl = SERVER})
            Return aoBundle.Code.Length = 32 AndAlso Guid.TryParse(aoBundle.State, Nothing) AndAlso Throws(Sub() Authorize(New OAuth2Xero With {.AuthorizeUrl = SERVER}), "The WebView2 runtime is not installed.")
        End Function)
        Check("ShowWebView2Download: True for Download, False for Cancel", Function()
            ' The timer is armed before ShowWebView2Download opens its dialog. Click returns True,
            ' so each timer clicks only once and is then disposed.
            WhenOpen(Function(frm) Click(frm.CancelButton))
            Dim blnCancel = OAuth2DesktopAuth.ShowWebView2Download()
            WhenOpen(Function(frm) Click(frm.AcceptButton))
            Return Not blnCancel AndAlso OAuth2DesktopAuth.ShowWebView2Download()
        End Function)

        Console.WriteLine($"{m_intPassed} passed, {m_intFailed} failed")
        ' The exit code is the number of failures, so 0 means every test passed.
        Environment.Exit(m_intFailed)
    End Sub

    Private Sub Check(ByVal strName As String, ByVal fnTest As Func(Of Boolean))
        Dim blnPassed As Boolean
        Try
            ' An exception counts as a failure and is printed in full.
            blnPassed = fnTest()
        Catch ex As Exception
            Console.WriteLine(ex)
        End Try
        Console.WriteLine(If(blnPassed, "PASS ", "FAIL ") & strName)
        If blnPassed Then m_intPassed += 1 Else m_intFailed += 1
    End Sub

    Private Function Authorize(ByVal oabProvider As OAuth2ApiBase) As OAuth2AuthorizeResponse
        ' Only Nothing is replaced, so an empty ClientId is sent through as it is.
        If oabProvider.ClientId Is Nothing Then oabProvider.ClientId = "client"
        oabProvider.RedirectUri = REDIRECT
        Return New OAuth2DesktopAuth().Authorize(oabProvider)
    End Function

    ''' <summary>
    ''' Only an OAuth2Exception is caught here. Any other exception reaches Check and fails the
    ''' test, and no exception returns False.
    ''' </summary>
    Private Function Throws(ByVal subAction As Action, ByVal strMessage As String) As Boolean
        Try
            subAction()
        Catch ex As OAuth2Exception
            Return ex.Message = strMessage
        End Try
        Return False
    End Function

    ' Polls the open form from the dialog's own message loop until fnAction returns True.
    Private Sub WhenOpen(ByVal fnAction As Func(Of Form, Boolean))
        Dim tmrPoll As New Timer With {.Interval = 100, .Enabled = True}
        ' With one dialog open, OpenForms(0) is that dialog. Disposing the timer stops further
        ' ticks.
        AddHandler tmrPoll.Tick, Sub() If fnAction(Application.OpenForms(0)) Then tmrPoll.Dispose()
    End Sub

    Private Function Click(ByVal btn As IButtonControl) As Boolean
        btn.PerformClick()
        Return True
    End Function

    Private Sub SetWebView2Version(ByVal strVersion As String)
        ' Passing False means no exception is thrown when the key is already absent, so each call
        ' starts from a clean key.
        Registry.CurrentUser.DeleteSubKeyTree(WEBVIEW2_KEY, False)
        If strVersion IsNot Nothing Then Registry.CurrentUser.CreateSubKey(WEBVIEW2_KEY).SetValue("pv", strVersion)
    End Sub
End Module
