Imports System.IO.Compression

''' <summary>Report templates of the tests and the report page's answers.</summary>
Public Module Reports
    ' Stores a template as the program keeps it (GZip, Base64) for user group 7.
    Public Sub Store(ByVal code As String, ByVal template As String)
        Dim ms As New MemoryStream()
        Using z As New GZipStream(ms, CompressionMode.Compress), w As New StreamWriter(z, Text.Encoding.UTF8)
            w.Write(template)
        End Using
        Dim stored As String = IIf(template = "", "", Convert.ToBase64String(ms.ToArray()))
        Db.Exec("Insert Into MD.rpttemps (c, n, filterwait, tempfile) Values ('" & code & "', '" & code & "', 1, '" & stored & "')",
                "Insert Into MD.rpt2usergroup Select 7, I From MD.rpttemps Where C='" & code & "'")
    End Sub

    Public Function Html(ByVal query As String, Optional ByVal uid As Integer = 101) As String
        Dim ctx As HttpContext = WebContext.NewContext(query)
        ctx.Session("U_ID") = uid : ctx.Session("DBYEAR") = "2011"
        Call New ReportPage().ProcessRequest(ctx)
        Return ctx.Response.Output.ToString()
    End Function

End Module
