' Runs an interactive OAuth2 authorization-code sign-in inside a modal desktop window and returns
' the server's reply. Authorize builds a start URL carrying a fresh random state. PerformWebAuth
' then gets a browser form from GetAuthForm and shows it modally. The form watches each navigation
' until one matches the redirect URI by authority and path, stores that URI and closes with OK.
' WebAuthorizeComplete parses the stored URI, and its state and code are checked before the result
' is handed back; the embedded WebView2 control is preferred when a registry probe finds its
' runtime.
Imports System.IO
Imports System.Threading.Tasks
Imports Valtatia.OAuth2.Core

Public Class OAuth2DesktopAuth

    ''' <summary>
    ''' Hosts the WebView2 control, whose core is created asynchronously on Load; cookies are
    ''' cleared, the title is hooked up and the start page is loaded only after that creation
    ''' completes.
    ''' </summary>
    Private Class AuthFormWebView2
        Inherits AuthForm

        Private WithEvents m_wvView As Microsoft.Web.WebView2.WinForms.WebView2
        ''' <summary>
        ''' Used only once the core is ready, because the cookie manager belongs to the core and
        ''' does not exist before then.
        ''' </summary>
        Private m_blnClearCookies As Boolean

        Public Sub New(ByVal strUserDataFolder As String, ByVal sSize As Size, ByVal blnHasOwner As Boolean, ByVal blnClearCookies As Boolean)
            m_blnClearCookies = blnClearCookies

            m_wvView = New Microsoft.Web.WebView2.WinForms.WebView2()
            ' The user data folder has to be set before the core is created; it points at
            ' WebView2ProfileFolder, so cookies stored there can outlive this window unless
            ' blnClearCookies is passed.
            m_wvView.CreationProperties = New Microsoft.Web.WebView2.WinForms.CoreWebView2CreationProperties With {
                .UserDataFolder = strUserDataFolder
            }
            DirectCast(m_wvView, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.Controls.Add(m_wvView)
            m_wvView.Dock = DockStyle.Fill
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            ' With an owner the dialog centres on it; without one it centres on the screen.
            If blnHasOwner Then
                Me.StartPosition = FormStartPosition.CenterParent
            Else
                Me.StartPosition = FormStartPosition.CenterScreen
            End If
            Me.ShowIcon = False
            Me.ShowInTaskbar = False
            DirectCast(m_wvView, System.ComponentModel.ISupportInitialize).EndInit()
            m_wvView.Visible = True

            Me.Size = sSize
        End Sub

        Private Sub m_wvView_CoreWebView2InitializationCompleted(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2InitializationCompletedEventArgs) Handles m_wvView.CoreWebView2InitializationCompleted
            ' Without a core there is nothing to show, so the form closes as if the user had.
            If Not e.IsSuccess Then
                Me.Close()
                Return
            End If

            If (m_blnClearCookies) Then
                m_wvView.CoreWebView2.CookieManager.DeleteAllCookies()
            End If

            AddHandler m_wvView.CoreWebView2.DocumentTitleChanged, AddressOf TitleChanged

            ' Setting Source is what starts the sign-in, and it happens after any cookie clearing,
            ' so the start page never sees the old cookies.
            m_wvView.Source = InitialUri
        End Sub

        Private Sub TitleChanged(sender As Object, e As Object)
            Me.Text = m_wvView.CoreWebView2.DocumentTitle
        End Sub

        Private Sub m_wvView_NavigationStarting(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2NavigationStartingEventArgs) Handles m_wvView.NavigationStarting
            ' Authority covers host and port and is compared case-insensitively, while the path
            ' comparison is ordinal and case-sensitive and the query is ignored; so a redirect
            ' carrying ?code=...&state=... on the registered host and path matches.
            Dim uri As New Uri(e.Uri)
            If (uri.Authority.Equals(Me.RedirectUri.Authority, StringComparison.OrdinalIgnoreCase)) Then
                If (uri.AbsolutePath.Equals(Me.RedirectUri.AbsolutePath)) Then
                    ' Cancelling stops the redirect page from loading; the full URI, query
                    ' included, becomes ResultUri, and setting DialogResult closes the modal
                    ' dialog.
                    e.Cancel = True

                    m_uResultUri = uri

                    Me.DialogResult = DialogResult.OK
                End If
            End If
        End Sub

        ''' <summary>
        ''' The title handler is unhooked before the control is disposed, so the core no longer
        ''' calls back into a closing form.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso m_wvView IsNot Nothing Then
                If m_wvView.CoreWebView2 IsNot Nothing Then
                    RemoveHandler m_wvView.CoreWebView2.DocumentTitleChanged, AddressOf TitleChanged
                End If

                Me.Controls.Remove(m_wvView)
                m_wvView.Dispose()
                m_wvView = Nothing
            End If

            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' This is an Async Sub because Load is an event; the await only starts core creation, and
        ''' the rest of setup runs in the InitializationCompleted handler.
        ''' </summary>
        Private Async Sub AuthFormWebView2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
            Await m_wvView.EnsureCoreWebView2Async(Nothing, Nothing)
        End Sub
    End Class

    ''' <summary>
    ''' A fallback form built on the WinForms WebBrowser control, with no cookie clearing; it checks
    ''' for the redirect in both Navigating and Navigated.
    ''' </summary>
    Private Class AuthFormWebBrowserControl
        Inherits AuthForm

        Private WithEvents m_wbBrowser As WebBrowser
        ''' <summary>
        ''' Set when Backspace is pressed, so that the next navigation is cancelled.
        ''' </summary>
        Private m_blnBackKeyDetected As Boolean

        Public Sub New(ByVal sSize As Size, ByVal blnHasOwner As Boolean)
            m_wbBrowser = New WebBrowser()
            Me.Controls.Add(m_wbBrowser)
            m_wbBrowser.Dock = DockStyle.Fill
            m_wbBrowser.IsWebBrowserContextMenuEnabled = False
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            If blnHasOwner Then
                Me.StartPosition = FormStartPosition.CenterParent
            Else
                Me.StartPosition = FormStartPosition.CenterScreen
            End If
            Me.ShowIcon = False
            Me.ShowInTaskbar = False
            m_wbBrowser.Visible = True

            Me.Size = sSize
        End Sub

        Private Sub AuthFormWebBrowserControl_Load(sender As Object, e As EventArgs) Handles MyBase.Load
            m_wbBrowser.Navigate(Me.InitialUri)
        End Sub

        Private Sub m_wbBrowser_DocumentTitleChanged(sender As Object, e As EventArgs) Handles m_wbBrowser.DocumentTitleChanged
            Me.Text = m_wbBrowser.DocumentTitle
        End Sub

        ''' <summary>
        ''' The checks run in order: once a result is captured every further navigation is
        ''' cancelled, then disposal is checked, then a pending Backspace, then the redirect match.
        ''' </summary>
        Private Sub m_wbBrowser_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles m_wbBrowser.Navigating
            If (Me.DialogResult = DialogResult.OK) Then
                ' We don't want to go back to the login page
                e.Cancel = True
                Return
            End If
            If (m_wbBrowser.IsDisposed) Then
                ' Prevent an error connected to disposing the form, when browsing away
                e.Cancel = True
                Return
            End If

            ' The flag is cleared here, so only the one navigation after a Backspace is cancelled;
            ' the redirect check below still runs and can record a result.
            If (m_blnBackKeyDetected) Then
                ' We don't want to go back to the login page
                m_blnBackKeyDetected = False
                e.Cancel = True
            End If

            If (e.Url.Authority.Equals(Me.RedirectUri.Authority, StringComparison.OrdinalIgnoreCase)) Then
                If (e.Url.AbsolutePath.Equals(Me.RedirectUri.AbsolutePath)) Then
                    e.Cancel = True

                    m_uResultUri = e.Url

                    Me.DialogResult = DialogResult.OK
                End If
            End If
        End Sub

        ''' <summary>
        ''' Matches the redirect again after a page has loaded, using the same authority and path
        ''' rules as Navigating, and stores the URI again if it matches.
        ''' </summary>
        Private Sub m_wbBrowser_Navigated(sender As Object, e As WebBrowserNavigatedEventArgs) Handles m_wbBrowser.Navigated
            If (e.Url.Authority.Equals(Me.RedirectUri.Authority, StringComparison.OrdinalIgnoreCase)) Then
                If (e.Url.AbsolutePath.Equals(Me.RedirectUri.AbsolutePath)) Then
                    m_uResultUri = e.Url

                    Me.DialogResult = DialogResult.OK
                End If
            End If
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Me.Controls.Remove(m_wbBrowser)

                m_wbBrowser.Dispose()
                m_wbBrowser = Nothing
            End If

            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' PreviewKeyDown sees the key before the browser handles it, so the flag is already set
        ''' when a back navigation raises Navigating.
        ''' </summary>
        Private Sub m_wbBrowser_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles m_wbBrowser.PreviewKeyDown
            If e.KeyCode = Keys.Back Then
                m_blnBackKeyDetected = True
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Base for both browser forms. The caller sets InitialUri and RedirectUri before ShowDialog, a
    ''' subclass writes m_uResultUri when it sees the redirect, and the caller reads ResultUri after
    ''' the dialog returns OK.
    ''' </summary>
    Private MustInherit Class AuthForm
        Inherits Form

        Protected m_uResultUri As Uri

        Public Property InitialUri As Uri
        Public Property RedirectUri As Uri

        Public ReadOnly Property ResultUri As Uri
            Get
                Return m_uResultUri
            End Get
        End Property

        ''' <summary>
        ''' The default does nothing and returns a task that is already finished.
        ''' </summary>
        Public Overridable Function ClearCookiesAsync() As Task
            Return Task.CompletedTask
        End Function
    End Class

    ''' <summary>
    ''' A per-user folder under local application data that serves as the WebView2 profile; it can
    ''' be changed before Authorize to give a different cookie store.
    ''' </summary>
    Public Property WebView2ProfileFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Valtatia", "WebView2 OAuth2 Profile")

    ''' <summary>
    ''' Probes the machine hive before the user hive, and on a 64-bit OS the WOW6432Node path as
    ''' well, returning True at the first key with a usable version; at most four keys are read on a
    ''' 64-bit OS and two on a 32-bit OS.
    ''' </summary>
    Public Shared Function IsWebView2Installed() As Boolean
        Dim strPath As String
        If Environment.Is64BitOperatingSystem Then
            strPath = "SOFTWARE\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}"
            If TestWebView2Reg(Global.Microsoft.Win32.Registry.LocalMachine, strPath) Then Return True

            strPath = "SOFTWARE\WOW6432Node\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}"
            If TestWebView2Reg(Global.Microsoft.Win32.Registry.LocalMachine, strPath) Then Return True

            strPath = "SOFTWARE\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}"
            If TestWebView2Reg(Global.Microsoft.Win32.Registry.CurrentUser, strPath) Then Return True

            strPath = "SOFTWARE\WOW6432Node\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}"
            If TestWebView2Reg(Global.Microsoft.Win32.Registry.CurrentUser, strPath) Then Return True
        Else
            strPath = "SOFTWARE\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}"
            If TestWebView2Reg(Global.Microsoft.Win32.Registry.LocalMachine, strPath) Then Return True

            strPath = "SOFTWARE\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}"
            If TestWebView2Reg(Global.Microsoft.Win32.Registry.CurrentUser, strPath) Then Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Shows the download prompt modally and reports whether the user accepted it with OK; the form
    ''' is disposed either way.
    ''' </summary>
    Public Shared Function ShowWebView2Download(Optional ByVal owner As IWin32Window = Nothing) As Boolean
        Using fdlg As New frmWebView2DownloadRequired()
            Return fdlg.ShowDialog(owner) = DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' True only when the key exists and its pv value is non-empty and not 0.0.0.0. A missing key
    ''' makes rkClientState Nothing, the ?. operator then yields Nothing, CStr keeps it Nothing, and
    ''' the result is False.
    ''' </summary>
    Private Shared Function TestWebView2Reg(ByVal rkHive As Microsoft.Win32.RegistryKey, ByVal strPath As String)
        Dim strVer As String
        Using rkClientState As Microsoft.Win32.RegistryKey = rkHive.OpenSubKey(strPath)
            strVer = CStr(rkClientState?.GetValue("pv"))
        End Using

        Return Not String.IsNullOrEmpty(strVer) AndAlso strVer <> "0.0.0.0"
    End Function

    ''' <summary>
    ''' This returns Nothing when WebAuthorizeComplete gives no bundle. It throws on a state
    ''' mismatch, an empty code, or when the provider needs WebView2 and it is not installed.
    ''' </summary>
    Public Function Authorize(ByVal oabProvider As OAuth2ApiBase, ByVal Optional wOwner As IWin32Window = Nothing, ByVal Optional blnClearCookies As Boolean = False) As OAuth2AuthorizeResponse
        Dim uStartUrl As Uri

        ' We will pass this state to the server and check it when the data comes back
        Dim strState As String = Guid.NewGuid().ToString()
        uStartUrl = oabProvider.WebAuthorizeGetUrl(strState)

        ' The window size and the fallback permission depend on the provider type; the owner, if
        ' any, becomes the dialog's parent.
        Dim uResultUri As Uri = PerformWebAuth(uStartUrl, New Uri(oabProvider.RedirectUri), GetWindowSize(oabProvider), wOwner, GetAllowIE(oabProvider), blnClearCookies)
        Dim aoBundle As OAuth2AuthorizeResponse = OAuth2ApiBase.WebAuthorizeComplete(uResultUri)
        If aoBundle IsNot Nothing Then
            ' Object.Equals also treats a missing State as a mismatch, since the local state
            ' string is never Nothing.
            If Not Object.Equals(strState, aoBundle.State) Then
                Throw New OAuth2Exception("OAuth2 flow returned an incorrect state value.")
            End If

            If Not String.IsNullOrEmpty(aoBundle.Code) Then
                Return aoBundle
            Else
                Throw New OAuth2Exception("Invalid response from server")
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Every provider other than the one special-cased type gets a 640 by 800 window.
    ''' </summary>
    Private Function GetWindowSize(ByVal oabProvider As OAuth2ApiBase) As Size
        If TypeOf oabProvider Is OAuth2Xero Then
            'Xero have some real buggy code - we can't authorise on small screens so need to make sure popup is not too small
            Return New Size(838, 684) 'This just needs to be slightly bigger than Xero's minimum size
        Else
            Return New Size(640, 800)
        End If
    End Function

    ''' <summary>
    ''' Only the Microsoft provider type may fall back to the older WebBrowser control; for all
    ''' others a missing WebView2 runtime ends in an exception.
    ''' </summary>
    Private Function GetAllowIE(ByVal oabProvider As OAuth2ApiBase) As Boolean
        If TypeOf oabProvider Is OAuth2Microsoft Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function PerformWebAuth(ByVal uInitialUri As Uri, ByVal uRedirectUri As Uri, ByVal sSize As Size, ByVal wOwner As IWin32Window, ByVal blnAllowIE As Boolean, ByVal blnClearCookies As Boolean) As Uri
        Using frmAuth As AuthForm = GetAuthForm(WebView2ProfileFolder, sSize, wOwner IsNot Nothing, blnAllowIE, blnClearCookies)
            ' GetAuthForm returns Nothing when no usable browser is available, and that case is
            ' reported as a missing runtime.
            If frmAuth Is Nothing Then Throw New OAuth2Exception("The WebView2 runtime is not installed.")
            frmAuth.InitialUri = uInitialUri
            frmAuth.RedirectUri = uRedirectUri

            ' Any result other than OK, such as the user closing the window or the core failing to
            ' start, falls through to return Nothing.
            If frmAuth.ShowDialog(wOwner) = DialogResult.OK Then
                Return frmAuth.ResultUri
            End If
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' WebView2 is used whenever its runtime is found, even for providers that allow the fallback.
    ''' </summary>
    Private Function GetAuthForm(ByVal strUserDataFolder As String, ByVal sSize As Size, ByVal blnHasOwner As Boolean, ByVal blnAllowIE As Boolean, ByVal blnClearCookies As Boolean) As AuthForm
        If IsWebView2Installed() Then
            Return New AuthFormWebView2(strUserDataFolder, sSize, blnHasOwner, blnClearCookies)
        ElseIf blnAllowIE Then
            Return New AuthFormWebBrowserControl(sSize, blnHasOwner)
        End If

        Return Nothing
    End Function
End Class
