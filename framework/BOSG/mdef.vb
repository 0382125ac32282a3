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
        Return Replace(s & "", ",", "") & ""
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

    ''' <summary>0 for NULL or empty, else the value as a number.</summary>
    Public Function CDblNull(ByVal o As Object) As Double
        If o Is Nothing OrElse IsDBNull(o) OrElse StrNull(o) = "" Then Return 0
        Return CDbl(o)
    End Function

    ''' <summary>A whole number for display, "" for NULL.</summary>
    Public Function CIntF(ByVal o As Object) As String
        If o Is Nothing OrElse IsDBNull(o) Then Return ""
        Return FMN(CDblNull(o), 0)
    End Function

    ''' <summary>
    ''' v / mulp with prec decimals, thousands grouped and negatives in brackets; "" for 0.
    ''' </summary>
    Public Function FMF(ByVal v As Double, ByVal prec As Integer, Optional ByVal mulp As Double = 1) As String
        If v = 0 Then Return ""
        Return FMN(v / mulp, prec)
    End Function

    ''' <summary>As FMF, but 0 is written too.</summary>
    Public Function FMN(ByVal v As Double, ByVal prec As Integer) As String
        Return ReplaceNumX(FormatNumber(v, prec, TriState.UseDefault, TriState.True))
    End Function

    ''' <summary>FMF of a value that may be NULL ("").</summary>
    Public Function FMNullF(ByVal v As Object, ByVal prec As Integer, Optional ByVal mulp As Double = 1) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        Return FMF(CDblNull(v), prec, mulp)
    End Function

    ''' <summary>FMN of a value that may be NULL ("").</summary>
    Public Function FMNull(ByVal v As Object, Optional ByVal prec As Integer = 0) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        Return FMN(CDblNull(v), prec)
    End Function

    ''' <summary>A number as an input box shows it; other text as it is, "" for NULL.</summary>
    Public Function InputFN(ByVal v As Object, ByVal prec As Integer) As String
        If v Is Nothing OrElse IsDBNull(v) OrElse Not IsNumeric(v) Then Return StrNull(v)
        Return ReplaceNumX(FormatNumber(CDblNull(v), prec))
    End Function

    ''' <summary>
    ''' Formatted number text in the program's format, "," between thousands and "." before the
    ''' decimals, whatever the server's culture writes.
    ''' </summary>
    Public Function ReplaceNumX(ByVal s As String) As String
        Dim nf As Globalization.NumberFormatInfo = Globalization.CultureInfo.CurrentCulture.NumberFormat
        If nf.NumberGroupSeparator = "," AndAlso nf.NumberDecimalSeparator = "." Then Return s
        Return Replace(Replace(Replace(s, nf.NumberGroupSeparator, Chr(1)), nf.NumberDecimalSeparator, "."), Chr(1), ",")
    End Function

    ''' <summary>"dd/MM/yyyy" to "MM/dd/yyyy" and back; a Date comes back as "dd/MM/yyyy".</summary>
    Public Function swapDate(ByVal d As Object) As String
        Dim s As String = IIf(TypeOf d Is Date, CDate(d).ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture), StrNull(d))
        Dim p() As String = Split(s, "/", 3)
        If UBound(p) < 2 Then Return s
        Return p(1) & "/" & p(0) & "/" & p(2)
    End Function

    ''' <summary>The date part of "dd/MM/yyyy HH:mm".</summary>
    Public Function ExtractDatePart(ByVal d As String) As String
        Return Split(Trim(d & ""), " ")(0)
    End Function

    ''' <summary>The request's field, "" when absent.</summary>
    Public Function getPageStr(ByVal name As String) As String
        Return HttpContext.Current.Request(name) & ""
    End Function

    Public Function ReqPagestr(ByVal name As String) As String
        Return getPageStr(name)
    End Function

    ''' <summary>Whether the signed-in user is in the user group whose code is RoleN.</summary>
    Public Function isUserRole(ByRef RoleN As String) As Boolean
        Dim conn As ADODB.Connection = Nothing
        OpenDB(conn)
        Dim cmd As New ADODB.Command, rs As New ADODB.Recordset
        cmd.ActiveConnection = conn
        cmd.CommandText = "Select U2G.G From MD.v_U2G U2G Inner Join MD.UserGroup UG On U2G.G=UG.I Where U2G.U=? And UG.C=?"
        cmd.Parameters.Append(cmd.CreateParameter("u", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 20, CLng(Val(StrNull(HttpContext.Current.Session("U_ID"))))))
        cmd.Parameters.Append(cmd.CreateParameter("r", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(RoleN)), RoleN & ""))
        rs.Open(cmd)
        isUserRole = Not rs.EOF
        rs.Close()
        conn.Close()
    End Function

    ''' <summary>A site-wide value: the setting of that name.</summary>
    Public Function getGlobalVar(ByRef name As String) As String
        Return BosBase.BUtils.Settings(name) & ""
    End Function

    ''' <summary>The 0-based position of v among opts, -1 when it is none of them.</summary>
    Public Function SetORIndex(ByVal v As Object, ByVal ParamArray opts() As String) As Integer
        Return Array.IndexOf(opts, StrNull(v))
    End Function

    ''' <summary>iifarr as a whole number, 0 when empty.</summary>
    Public Function iifarri(ByRef a() As String, ByVal i As Integer) As Integer
        Return CInt(Val(iifarr(a, i)))
    End Function

    ''' <summary>A date and time input (d/M/yyyy H:mm) with its calendar button.</summary>
    Public Function UIDateTime(ByVal name As String, ByVal value As String, ByVal attrs As String, ByVal onPickJs As String) As String
        Return Replace(UIDate(name, value, attrs, onPickJs), "size=10 maxlength=10", "size=16 maxlength=16", , 1)
    End Function

    Public Function UITime(ByVal name As String, ByVal value As String, ByVal attrs As String, ByVal js As String) As String
        Return "<input name='" & name & "' id='" & name & "' size=5 maxlength=5 value=""" & HttpUtility.HtmlAttributeEncode(value) & """ " & attrs & IIf(js <> "", " onchange=""" & js & """", "") & ">"
    End Function

    Public Function UINumeric(ByVal name As String, ByVal value As String, ByVal attrs As String, ByVal js As String) As String
        Return "<input class='inputnumber' name='" & name & "' id='" & name & "' value=""" & HttpUtility.HtmlAttributeEncode(value) & """ " & attrs & " onChange='this.value=insertSepr(this.value);" & js & "'>"
    End Function

    Public Function UICheckBox(ByVal label As String, ByVal name As String, ByVal value As String, ByVal current As String, ByVal attrs As String) As String
        Return "<input type='checkbox' name='" & name & "' id='" & name & "' value=""" & HttpUtility.HtmlAttributeEncode(value) & """" & IIf(current = value, " checked", "") & " " & attrs & ">" & label
    End Function

    ''' <summary>A radio button per "||"-separated value, labelled by texts.</summary>
    Public Function UIRadio(ByVal texts As String, ByVal name As String, ByVal vals As String, ByVal current As String, ByVal attrs As String) As String
        Dim v() As String = Split(vals, "||"), t() As String = Split(texts, "||"), s As New StringBuilder()
        For i As Integer = 0 To UBound(v)
            s.Append("<input type='radio' name='" & name & "' value=""" & HttpUtility.HtmlAttributeEncode(v(i)) & """" & IIf(current = v(i), " checked", "") & " " & attrs & ">" & HttpUtility.HtmlEncode(iifarr(t, i)) & " ")
        Next
        Return s.ToString()
    End Function

    ''' <summary>A select box of a parent/child table (I, CCol, N, Parent), children indented under their parent.</summary>
    Public Function UITree(ByVal name As String, ByRef RS As ADODB.Recordset, ByVal sql As String, ByVal selected As String, ByVal firstOpt As String, ByVal attrs As String, ByVal onchange As String) As String
        Dim rows As New List(Of String())
        RS.Open(sql)
        While Not RS.EOF
            rows.Add(New String() {StrNull(RS.Fields(0).Value), StrNull(RS.Fields(1).Value) & " - " & StrNull(RS.Fields(2).Value), StrNull(RS.Fields(3).Value)})
            RS.MoveNext()
        End While
        RS.Close()
        Dim s As New StringBuilder(CStr(SelectStart(name, attrs, onchange) & "<option value=''>" & IIf(firstOpt = "$$", "", firstOpt) & "</option>"))
        TreeOptions(rows, "", 0, selected, s)
        Return s.Append("</select>").ToString()
    End Function

    Private Sub TreeOptions(ByVal rows As List(Of String()), ByVal parent As String, ByVal level As Integer, ByVal selected As String, ByVal s As StringBuilder)
        If level > 20 Then Return
        For Each r In rows
            If (r(2) = "0" AndAlso parent = "") OrElse r(2) = parent Then
                s.Append(Replace(SelectOption(r(0), StrDup(level * 2, " "c) & r(1), selected), "> ", ">" & StrDup(level * 2, "."c), , 1))
                TreeOptions(rows, r(0), level + 1, selected, s)
            End If
        Next
    End Sub

    ''' <summary>A multiple select box; selected is a comma list of values.</summary>
    Public Function UIMultipleSelect(ByVal name As String, ByRef RS As ADODB.Recordset, ByVal sql As String, ByVal selected As String, ByVal attrs As String, ByVal onchange As String) As String
        Dim chosen() As String = Split(selected, ",")
        Dim s As New StringBuilder(Replace(SelectStart(name, attrs, onchange), "<select ", "<select multiple size=6 "))
        RS.Open(sql)
        While Not RS.EOF
            Dim v As String = StrNull(RS.Fields(0).Value)
            s.Append(SelectOption(v, StrNull(RS.Fields(1).Value), IIf(Array.IndexOf(chosen, v) >= 0, v, Chr(0))))
            RS.MoveNext()
        End While
        RS.Close()
        Return s.Append("</select>").ToString()
    End Function

    ''' <summary>
    ''' A drop-down box of checkboxes, w by h pixels; selected is a comma list of values.
    ''' </summary>
    Public Function uidd(ByVal name As String, ByRef RS As ADODB.Recordset, ByVal sql As String, ByVal selected As String, ByVal attrs As String, ByVal w As Object, ByVal h As Object, ByVal flag As Boolean) As String
        Dim chosen() As String = Split(selected, ",")
        Dim s As New StringBuilder(CStr("<div id='dd_" & name & "' style='width:" & w & "px;max-height:" & h & "px;overflow:auto;border:1px solid #999'>"))
        RS.Open(sql)
        While Not RS.EOF
            Dim v As String = StrNull(RS.Fields(0).Value)
            s.Append("<label><input type='checkbox' name='" & name & "' value=""" & HttpUtility.HtmlAttributeEncode(v) & """" & IIf(Array.IndexOf(chosen, v) >= 0, " checked", "") & " " & attrs & ">" & HttpUtility.HtmlEncode(StrNull(RS.Fields(1).Value)) & "</label><br>")
            RS.MoveNext()
        End While
        RS.Close()
        Return s.Append("</div>").ToString()
    End Function

    ''' <summary>A hidden input that carries the request's field on.</summary>
    Public Function inputHiddenStr(ByVal name As String) As String
        Return inputHiddenVal(name, getPageStr(name))
    End Function
End Module
