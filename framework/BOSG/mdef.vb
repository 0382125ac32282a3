''' <summary>
''' Shared helpers of the pages and parts.
''' </summary>
Public Module mdef
    ''' <summary>
    ''' The site's settings (web.config appSettings), read once.
    ''' </summary>
    Public ReadOnly Settings As System.Collections.Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings

    ''' <summary>
    ''' The code of a picker value "CODE - Name", or the whole trimmed value when it has no " - ".
    ''' </summary>
    Public Function ExtractCodePart(ByRef s As String) As String
        Dim i As Integer = InStr(s, " - ")
        If i > 0 Then Return Trim(Left(s, i - 1))
        Return Trim(s)
    End Function

    ''' <summary>
    ''' a(i), or "" when i is past the end of a.
    ''' </summary>
    Public Function iifarr(ByRef a() As String, ByRef i As Integer) As String
        If a Is Nothing OrElse i > UBound(a) Then Return ""
        Return a(i)
    End Function

    ''' <summary>
    ''' Opens the site's database connection (setting "ConnectionString") into conn.
    ''' </summary>
    Public Sub OpenDB(ByRef conn As ADODB.Connection)
        conn = New ADODB.Connection()
        conn.Open(Settings("ConnectionString"))
    End Sub
End Module
