' Stand-in for the WebView2 runtime (a renderer): Microsoft.Web.WebView2.WinForms, with only the
' members that the library uses. Setting Source navigates over HTTP (Hops.vb) on the UI thread.
Public Class CoreWebView2CreationProperties
    Public Property UserDataFolder As String
End Class

Public Class WebView2
    Inherits Windows.Forms.Control
    Implements ComponentModel.ISupportInitialize

    Private m_uSource As Uri

    Public Property CreationProperties As CoreWebView2CreationProperties
    Public ReadOnly Property CoreWebView2 As CoreWebView2
    Public Event CoreWebView2InitializationCompleted As EventHandler(Of CoreWebView2InitializationCompletedEventArgs)
    Public Event NavigationStarting As EventHandler(Of CoreWebView2NavigationStartingEventArgs)

    Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
    End Sub

    ''' <summary>
    ''' Both arguments are ignored here and initialization always reports success, whereas the real
    ''' control builds its runtime from the environment and can fail.
    ''' </summary>
    Public Async Function EnsureCoreWebView2Async(ByVal environment As CoreWebView2Environment, ByVal controllerOptions As CoreWebView2ControllerOptions) As Task
        Await Task.Yield()
        _CoreWebView2 = New CoreWebView2
        RaiseEvent CoreWebView2InitializationCompleted(Me, New CoreWebView2InitializationCompletedEventArgs)
    End Function

    Public Property Source As Uri
        Get
            Return m_uSource
        End Get
        Set(ByVal value As Uri)
            m_uSource = value
            Follow(value.AbsoluteUri, CoreWebView2.CookieManager.Cookies,
                Function(strUrl)
                    Dim e As New CoreWebView2NavigationStartingEventArgs With {.Uri = strUrl}
                    RaiseEvent NavigationStarting(Me, e)
                    Return e.Cancel
                End Function,
                Sub(strUrl, strTitle) CoreWebView2.SetDocumentTitle(strTitle))
        End Set
    End Property
End Class
