Imports System.Web.SessionState

''' <summary>
''' Gives a test the HttpContext.Current (with an InProc session) that the parts read.
''' </summary>
Public Module WebContext
    ''' <summary>A request with the query string; it keeps the session of previous when one is given.</summary>
    Public Function NewContext(Optional ByVal query As String = "", Optional ByVal previous As HttpContext = Nothing) As HttpContext
        ' The settings are read before the first context: inside one, Mono reads them as a web site's.
        If BosBase.BUtils.Settings("ConnectionString") = "" Then Throw New InvalidOperationException("no ConnectionString setting")
        ' With the test folder as the site's folder, libraries that read settings inside a request find none.
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Dim ctx As New HttpContext(New HttpRequest("", "http://localhost/Default.aspx", query), New HttpResponse(New StringWriter()))
        ctx.Request.ContentEncoding = Text.Encoding.UTF8
        Dim sess As IHttpSessionState = New HttpSessionStateContainer("test", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)
        If previous IsNot Nothing Then sess = SessionStateUtility.GetHttpSessionStateFromContext(previous)
        SessionStateUtility.AddHttpSessionStateToContext(ctx, sess)
        HttpContext.Current = ctx
        Return ctx
    End Function

    ''' <summary>What the page wrote with BinaryWrite (Mono keeps it in the response stream's buffer).</summary>
    Public Function ResponseBytes(ByVal ctx As HttpContext) As Byte()
        Dim os As Stream = ctx.Response.OutputStream
        Return CType(os.GetType().GetMethod("GetData", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(os, Nothing), MemoryStream).ToArray()
    End Function

    ''' <summary>The page's answer to a request, by the signed-in user uid when one is given.</summary>
    Public Function Answer(ByVal page As IHttpHandler, ByVal query As String, Optional ByVal uid As Object = Nothing) As HttpContext
        Dim ctx As HttpContext = NewContext(query)
        If uid IsNot Nothing Then ctx.Session("U_ID") = uid
        page.ProcessRequest(ctx)
        Return ctx
    End Function
End Module
