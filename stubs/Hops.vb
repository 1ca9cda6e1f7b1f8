' Part of the stand-in renderers (WebView2 and mono-webkit): follows a navigation over HTTP.
Friend Module Hops
    ''' <summary>
    ''' Calls fnStarting for each hop and stops where it returns True; else GETs the hop without
    ''' auto-redirect and follows a 3xx Location. A page that answers gets its URL and title passed
    ''' to subLoaded. Cookies that pages set are kept in ccCookies and sent back.
    ''' </summary>
    Async Sub Follow(ByVal strUrl As String, ByVal ccCookies As CookieContainer, ByVal fnStarting As Func(Of String, Boolean), ByVal subLoaded As Action(Of String, String))
        Do
            If fnStarting(strUrl) Then Return
            Dim hwrRequest = CType(WebRequest.Create(strUrl), HttpWebRequest)
            hwrRequest.AllowAutoRedirect = False
            hwrRequest.CookieContainer = ccCookies
            Using wrResponse = Await hwrRequest.GetResponseAsync()
                Dim strLocation = wrResponse.Headers("Location")
                If strLocation Is Nothing Then
                    Dim strPage = New IO.StreamReader(wrResponse.GetResponseStream()).ReadToEnd()
                    subLoaded(strUrl, Text.RegularExpressions.Regex.Match(strPage, "<title>(.*?)</title>").Groups(1).Value)
                    Return
                End If
                strUrl = New Uri(New Uri(strUrl), strLocation).AbsoluteUri
            End Using
        Loop
    End Sub
End Module
