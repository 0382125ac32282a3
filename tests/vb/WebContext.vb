Imports System.Web.SessionState

''' <summary>
''' Gives a test the HttpContext.Current (with an InProc session) that the parts read.
''' </summary>
Public Module WebContext
    Public Function NewContext(Optional ByVal query As String = "") As HttpContext
        ' The settings are read before the first context: inside one, Mono reads them as a web site's.
        If BOSG.mdef.Settings("ConnectionString") = "" Then Throw New InvalidOperationException("no ConnectionString setting")
        Dim ctx As New HttpContext(New HttpRequest("", "http://localhost/Default.aspx", query), New HttpResponse(New StringWriter()))
        Dim sess As New HttpSessionStateContainer("test", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)
        SessionStateUtility.AddHttpSessionStateToContext(ctx, sess)
        HttpContext.Current = ctx
        Return ctx
    End Function
End Module
