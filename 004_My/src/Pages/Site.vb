''' <summary>
''' The site's pages: each is a handler class that web/web.config maps to its path. A page opens
''' the database connection when it needs one, passes the request's fields to the part's classes
''' and writes their result.
''' </summary>
Public MustInherit Class SitePage
    Implements IHttpHandler, IRequiresSessionState

    Protected Request As HttpRequest
    Protected Response As HttpResponse
    Protected Session As HttpSessionState
    Private conn As ADODB.Connection

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal ctx As HttpContext) Implements IHttpHandler.ProcessRequest
        Request = ctx.Request
        Response = ctx.Response
        Session = ctx.Session
        Response.ContentType = "text/html; charset=utf-8"
        Try
            Run()
        Finally
            If conn IsNot Nothing Then conn.Close()
        End Try
    End Sub

    Protected MustOverride Sub Run()

    ''' <summary>A closed recordset on the site's connection, opened on first use.</summary>
    Protected Function NewRS() As ADODB.Recordset
        If conn Is Nothing Then BOSG.mdef.OpenDB(conn)
        Dim rs As New ADODB.Recordset()
        rs.ActiveConnection = conn
        Return rs
    End Function

    ''' <summary>The query string or form field, "" when absent.</summary>
    Protected Function Field(ByVal name As String) As String
        Return If(Request.QueryString(name), Request.Form(name)) & ""
    End Function

    ''' <summary>False, with a 403 answer, when nobody is signed in on this session.</summary>
    Protected Function SignedIn() As Boolean
        If Session("U_ID") & "" <> "" Then Return True
        Fail(403, "Not signed in: login.aspx?u=<user code>")
        Return False
    End Function

    ''' <summary>The request's transaction table (trtab, the year's T&lt;DBYEAR&gt; when absent), or "" with a 400 answer when it names no table.</summary>
    Protected Function RequestTrTab() As String
        Dim t As String = IIf(Field("trtab") = "", "T" & Session("DBYEAR"), Field("trtab"))
        If Regex.IsMatch(t, "^[\w\.]+$") Then Return t
        Fail(400, "trtab names a table")
        Return ""
    End Function

    ''' <summary>The statement of MD.rptSQL row C=code with the callers' placeholders ([=DBYEAR], [=TRTAB], [=BATCH], [=B], [=POS]) filled.</summary>
    Protected Function RptSQL(ByVal code As String, ByVal trtab As String, ByVal batch As String) As String
        Dim sql As String = BOSG.mdef.GetSQLVal(NewRS(), "Select Stmt From MD.rptSQL Where C=" & BOSL.databasesys.SQLCharConvert(code))
        Return Replace(Replace(Replace(Replace(Replace(sql, "[=DBYEAR]", Session("DBYEAR") & ""), "[=TRTAB]", trtab), "[=BATCH]", batch), "[=B]", batch), "[=POS]", Session("U_POS") & "")
    End Function

    Protected Sub Fail(ByVal status As Integer, ByVal message As String)
        Response.StatusCode = status
        Response.Write("<html><body><p>" & HttpUtility.HtmlEncode(message) & "</p></body></html>")
    End Sub

    Protected Sub WritePng(ByVal bmp As System.Drawing.Bitmap)
        Dim ms As New MemoryStream()
        bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
        Response.ContentType = "image/png"
        Response.BinaryWrite(ms.ToArray())
    End Sub
End Class

''' <summary>
''' Sign-in stand-in (the real sign-in is not part of this program): login.aspx?u=&lt;MD.Users.C&gt;
''' fills the session fields the parts read from that user's row.
''' </summary>
Public Class LoginPage
    Inherits SitePage

    Protected Overrides Sub Run()
        Session.Clear()
        Dim cmd As New ADODB.Command
        Dim rs As ADODB.Recordset = NewRS()
        cmd.ActiveConnection = rs.ActiveConnection
        cmd.CommandText = "Select U.I, U.N, P.I As POS, P.C As POSCode, CO.C As Company From MD.Users U Left Join POS P On P.I=U.POS Left Join MD.Company CO On CO.I=U.Company Where U.C=?"
        cmd.Parameters.Append(cmd.CreateParameter("u", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Field("u").Length), Field("u")))
        rs.Open(cmd)
        If rs.EOF Then
            Fail(403, "Unknown user: " & Field("u"))
            Return
        End If
        Session("U_ID") = rs.Fields("I").Value
        Session("U_POS") = rs.Fields("POS").Value & ""
        Session("U_POSNAME") = rs.Fields("POSCode").Value & ""
        Session("U_Company") = rs.Fields("Company").Value & ""
        Session("DBYEAR") = BosBase.BUtils.Settings("DBYEAR")
        Response.Write("<html><body><p>Signed in: " & HttpUtility.HtmlEncode(Field("u") & " - " & rs.Fields("N").Value) & "</p></body></html>")
        rs.Close()
    End Sub
End Class
