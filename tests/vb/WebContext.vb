Imports System.Web.SessionState

''' <summary>
''' Gives a test the HttpContext.Current (with an InProc session) that the parts read.
''' </summary>
Public Module WebContext
    ''' <summary>A request with the query string; it keeps the session of previous when one is given.</summary>
    Public Function NewContext(Optional ByVal query As String = "", Optional ByVal previous As HttpContext = Nothing) As HttpContext
        ' The settings are read before the first context: inside one, Mono reads them as a web site's.
        If BosBase.BUtils.Settings("ConnectionString") = "" Then Throw New InvalidOperationException("no ConnectionString setting")
        Dim ctx As New HttpContext(New HttpRequest("", "http://localhost/Default.aspx", query), New HttpResponse(New StringWriter()))
        Dim sess As IHttpSessionState = New HttpSessionStateContainer("test", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)
        If previous IsNot Nothing Then sess = SessionStateUtility.GetHttpSessionStateFromContext(previous)
        SessionStateUtility.AddHttpSessionStateToContext(ctx, sess)
        HttpContext.Current = ctx
        Return ctx
    End Function
End Module
