''' <summary>
''' Shared helpers of the pages and parts.
''' </summary>
Public Module mdef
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
        conn.Open(BosBase.BUtils.Settings("ConnectionString"))
    End Sub

    ''' <summary>"" for NULL, else the value as text.</summary>
    Public Function StrNull(ByVal o As Object) As String
        If o Is Nothing OrElse IsDBNull(o) Then Return ""
        Return CStr(o)
    End Function

    ''' <summary>The first column of the first row as text, "" when there is no row; RS is closed after.</summary>
    Public Function GetSQLVal(ByRef RS As ADODB.Recordset, ByVal sql As String) As String
        RS.Open(sql)
        GetSQLVal = ""
        If Not RS.EOF Then GetSQLVal = StrNull(RS.Fields(0).Value)
        RS.Close()
    End Function

    ''' <summary>The current request's query string without the field name.</summary>
    Public Function getQueryStringLess(ByVal name As String) As String
        Dim q As Specialized.NameValueCollection = HttpContext.Current.Request.QueryString
        Dim s As New StringBuilder()
        For Each k As String In q.AllKeys
            If k IsNot Nothing AndAlso Not String.Equals(k, name, StringComparison.OrdinalIgnoreCase) Then
                s.Append(IIf(s.Length > 0, "&", "") & HttpUtility.UrlEncode(k) & "=" & HttpUtility.UrlEncode(q(k)))
            End If
        Next
        Return s.ToString()
    End Function

    ''' <summary>Links to each page of a grid of totrow rows ("page=" in the current query string).</summary>
    Public Function pageNavigate(ByVal totrow As Int32, ByVal pagesize As Int32, ByVal pageno As Int32) As String
        Dim pages As Integer = Math.Max(1, (totrow + pagesize - 1) \ pagesize)
        Dim s As New StringBuilder("<div class='pagenav'>" & totrow & " rows, page:")
        Dim q As String = getQueryStringLess("page")
        For p As Integer = 1 To pages
            s.Append(IIf(p = pageno, " <b>" & p & "</b>", " <a href='?" & q & "&page=" & p & "'>" & p & "</a>"))
        Next
        Return s.Append("</div>").ToString()
    End Function

    ''' <summary>A number as typed, without its thousands separators.</summary>
    Public Function RemNumSepr(ByVal s As String) As String
        Return Replace(s, ",", "")
    End Function

    ''' <summary>s without its last n characters.</summary>
    Public Function RemoveLastChar(ByRef s As String, Optional ByVal n As Integer = 1) As String
        If Len(s) <= n Then Return ""
        Return Left(s, Len(s) - n)
    End Function

    ''' <summary>
    ''' A select box of the query's rows: column 0 the value, column 1 the text. A firstOpt other
    ''' than "" adds an empty first option ("$$": with no text).
    ''' </summary>
    Public Function UISelect(ByVal name As String, ByRef RS As ADODB.Recordset, ByVal sql As String, ByVal selected As String, ByVal firstOpt As String, ByVal n As Integer, ByVal attrs As String, ByVal onchange As String) As String
        Dim s As New StringBuilder(SelectStart(name, attrs, onchange))
        If firstOpt <> "" Then s.Append("<option value=''>" & IIf(firstOpt = "$$", "", firstOpt) & "</option>")
        RS.Open(sql)
        While Not RS.EOF
            s.Append(SelectOption(StrNull(RS.Fields(0).Value), StrNull(RS.Fields(1).Value), selected))
            RS.MoveNext()
        End While
        RS.Close()
        Return s.Append("</select>").ToString()
    End Function

    ''' <summary>A select box of "||"-separated values and texts.</summary>
    Public Function UISelectStr(ByVal name As String, ByVal vals As String, ByVal texts As String, ByVal selected As String, ByVal attrs As String, ByVal onchange As String) As String
        Dim v() As String = Split(vals, "||"), t() As String = Split(texts, "||")
        Dim s As New StringBuilder(SelectStart(name, attrs, onchange))
        For i As Integer = 0 To UBound(v)
            s.Append(SelectOption(v(i), iifarr(t, i), selected))
        Next
        Return s.Append("</select>").ToString()
    End Function

    Private Function SelectStart(ByVal name As String, ByVal attrs As String, ByVal onchange As String) As String
        Return "<select name='" & name & "' id='" & name & "' " & attrs & IIf(onchange <> "", " onchange=""" & onchange & """", "") & ">"
    End Function

    Private Function SelectOption(ByVal value As String, ByVal text As String, ByVal selected As String) As String
        Return "<option value=""" & HttpUtility.HtmlAttributeEncode(value) & """" & IIf(value = selected, " selected", "") & ">" & HttpUtility.HtmlEncode(text) & "</option>"
    End Function

    ''' <summary>A date input (d/M/yyyy) with its calendar button, which runs onPickJs.</summary>
    Public Function UIDate(ByVal name As String, ByVal value As String, ByVal attrs As String, ByVal onPickJs As String) As String
        Return "<input name='" & name & "' id='" & name & "' size=10 maxlength=10 value=""" & HttpUtility.HtmlAttributeEncode(value) & """ " & attrs & "><img src='../img/cal.gif' class='imggo' onclick=""" & onPickJs & """>"
    End Function

    Public Function inputHiddenVal(ByVal name As String, ByVal value As String) As String
        Return "<input type=hidden name='" & name & "' value=""" & HttpUtility.HtmlAttributeEncode(value) & """>"
    End Function

    ''' <summary>The current request's field, Nothing when absent.</summary>
    Public Function frmitem(ByVal name As String) As String
        Return HttpContext.Current.Request(name)
    End Function

    ''' <summary>The value of name in a query string "a=1&amp;b=2", "" when it is not there.</summary>
    Public Function ExtractQueryParam(ByVal qs As String, ByVal name As String) As String
        Return If(HttpUtility.ParseQueryString(If(qs, "").TrimStart("?"c))(name), "")
    End Function
End Module
