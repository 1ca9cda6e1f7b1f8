' Stand-in for a WebBrowser engine for Mono (a renderer): the assembly mono-webkit, which Mono's
' WinForms WebBrowser loads when MONO_BROWSER_ENGINE=webkit. Go(url) follows the hops over HTTP
' (Hops.vb), raising LoadStarted for each and LoadCommited and LoadFinished for the page where it
' stops. Mono does not hand Navigating's Cancel back, so it stops when the form has closed.
' VB can't declare IWebBrowser's CreateNewWindow event (its delegate returns a value), so the class
' answers IWebBrowser and INavigation through a proxy; members that nothing calls do nothing.
<Engine>
Public Class WebBrowser
    Inherits ContextBoundObject
End Class

Public Class EngineAttribute
    Inherits ProxyAttribute

    Public Overrides Function CreateInstance(ByVal serverType As Type) As MarshalByRefObject
        Return New Engine().GetTransparentProxy()
    End Function
End Class

Public Class Engine
    Inherits RealProxy
    Implements IRemotingTypeInfo

    Private m_hWnd As IntPtr
    Private m_blnClosed As Boolean
    Private m_ccCookies As New CookieContainer
    Private m_dicEvents As New Dictionary(Of String, [Delegate])

    Public Sub New()
        MyBase.New(GetType(IWebBrowser))
    End Sub

    Public Property TypeName As String Implements IRemotingTypeInfo.TypeName

    Public Function CanCastTo(ByVal fromType As Type, ByVal o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
        Return True
    End Function

    Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
        If TypeOf msg Is IConstructionCallMessage Then Return Services.EnterpriseServicesHelper.CreateConstructionReturnMessage(msg, GetTransparentProxy())
        Dim mcm = CType(msg, IMethodCallMessage)
        Dim oResult As Object = Nothing
        Dim strName = mcm.MethodName
        Dim tReturn = CType(mcm.MethodBase, MethodInfo).ReturnType
        If strName = "Load" Then
            m_hWnd = mcm.Args(0)
            oResult = True
        ElseIf strName = "get_Navigation" Then
            oResult = GetTransparentProxy()
        ElseIf strName = "Go" AndAlso mcm.ArgCount = 1 AndAlso TypeOf mcm.Args(0) Is String Then
            Go(mcm.Args(0))
        ElseIf strName.StartsWith("add_") Then
            m_dicEvents(strName.Substring(4)) = mcm.Args(0)
        ElseIf tReturn.IsPrimitive Then
            oResult = Activator.CreateInstance(tReturn)
        End If
        Return New ReturnMessage(oResult, Nothing, 0, mcm.LogicalCallContext, mcm)
    End Function

    Private Sub Go(ByVal strUrl As String)
        AddHandler Windows.Forms.Control.FromHandle(m_hWnd).FindForm().FormClosed, Sub() m_blnClosed = True
        Follow(strUrl, m_ccCookies,
            Function(strHop)
                m_dicEvents("LoadStarted").DynamicInvoke(GetTransparentProxy(), New LoadStartedEventArgs(strHop, ""))
                Return m_blnClosed
            End Function,
            Sub(strPage, strTitle)
                m_dicEvents("LoadCommited").DynamicInvoke(GetTransparentProxy(), New LoadCommitedEventArgs(strPage))
                m_dicEvents("LoadFinished").DynamicInvoke(GetTransparentProxy(), New LoadFinishedEventArgs(strPage))
            End Sub)
    End Sub
End Class
