' Builds JavaScript fragments for a web form from database rows and configuration strings. It
' escapes text for JavaScript string literals, rewrites formula placeholders into expressions over
' row-indexed form elements, emits autocomplete arrays and search-box handler functions, and
' splits caret-separated parameter columns into arrays. The functions that query (BuildActbVar,
' ExtractcodePartCheck) open and close the caller's ADODB recordset themselves, so it must be
' closed when passed in. The small decide routines map one-character codes onto flags and date
' specifiers.
Imports System.Text
Imports ADODB
Imports System.Web

Public Module TR1
    Private Function JsStr(ByVal s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Dim sb As New StringBuilder(s.Length)
        For Each ch As Char In s
            Select Case ch
                Case "\"c
                    sb.Append("\\")
                Case """"c
                    sb.Append("\""")
                Case "'"c
                    sb.Append("\'")
                Case "<"c
                    sb.Append("\u003c")
                Case ">"c
                    sb.Append("\u003e")
                Case Else
                    If AscW(ch) < 32 OrElse AscW(ch) = &H2028 OrElse AscW(ch) = &H2029 Then
                        sb.Append("\u" & AscW(ch).ToString("x4"))
                    Else
                        sb.Append(ch)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Maps DBNull to "" and converts any other value to String implicitly.
    ''' </summary>
    Private Function StrNull(ByVal s) As String
        If Not IsDBNull(s) Then
            StrNull = s
        Else
            StrNull = ""
        End If
    End Function
    ''' <summary>
    ''' Falls back to the default both for a null column and for an empty string.
    ''' </summary>
    Public Function GetRSValWithDefault(ByRef RS As BOSG.DBReaderBase, ByRef Col As String, ByRef Defaultval As String) As String
        If StrNull(RS.rsvalue(Col)) <> "" Then
            GetRSValWithDefault = CStr(RS.rsvalue(Col))
        Else
            GetRSValWithDefault = Defaultval
        End If
    End Function
    ' Dinh dang tra ve xu ly form'
    Private Sub getTypejsconvert(ByRef inputtype As String, ByRef typec As String, ByRef pretypef As String, ByRef typef As String)
        ' Clears the prefix and suffix on every call so a previous percent type cannot leak into
        ' the next placeholder; typec is assigned in every branch.
        pretypef = ""
        typef = ""
        Select Case inputtype
            Case "N"
                typec = "ijsFloat"
            Case "I"
                typec = "ijsInt"
            ' Percent types are divided by 100, so "@2" of type P becomes "(ijsFloat(fe['iW_2__' +
            ' row].value)/100)" and an entry of 15 yields 0.15.
            Case "P", "TAX" '02/08/2015
                typec = "ijsFloat"
                pretypef = "("
                typef = "/100)"
            Case Else
                typec = "ijsFloat"
        End Select
    End Sub
    Public Function Buildcalcjs(ByRef calcFormula As String, ByRef elm As String, ByRef paramCnt As Short, ByRef inputTypes() As String) As String
        Dim i As Short
        Dim typec As String = ""
        Dim typef As String
        Dim pretypef As String
        typef = ""
        pretypef = ""
        calcFormula = Replace(calcFormula, "$amt", "fe['i" & elm & "_" & CStr(paramCnt - 2) & "__' + row].value")
        calcFormula = Replace(calcFormula, "$dispamt", "fe['i" & elm & "_" & CStr(paramCnt - 1) & "__' + row].value")
        calcFormula = Replace(calcFormula, "#amt", CStr(paramCnt - 2))
        calcFormula = Replace(calcFormula, "#dispamt", CStr(paramCnt - 1))
        ' Counts down so that multi-digit indices are replaced first; replacing $1 before $12
        ' would turn $12 into a broken reference followed by "2".
        For i = paramCnt - 3 To 0 Step -1
            If InStr(calcFormula, "$" & CStr(i)) > 0 Then
                calcFormula = Replace(calcFormula, "$" & CStr(i), "fe['i" & elm & "_" & CStr(i) & "__' + row].value")
            End If
            ' The "!" form is tested first so the plain @n replacement does not consume it and
            ' leave a stray "!".
            If InStr(calcFormula, "@" & CStr(i) & "!") > 0 Then
                calcFormula = Replace(calcFormula, "@" & CStr(i) & "!", "fe['i" & elm & "_" & CStr(i) & "__' + row].checked")
            ElseIf InStr(calcFormula, "@" & CStr(i)) > 0 Then
                getTypejsconvert(inputTypes(i), typec, pretypef, typef)
                If typec <> "" Then
                    calcFormula = Replace(calcFormula, "@" & CStr(i), pretypef & typec & "(fe['i" & elm & "_" & CStr(i) & "__' + row].value)" & typef)
                End If
            End If
        Next i
        If InStr(calcFormula, "@amt") > 0 Then
            getTypejsconvert(inputTypes(paramCnt - 2), typec, pretypef, typef)
            If typec <> "" Then
                calcFormula = Replace(calcFormula, "@amt", pretypef & typec & "(fe['i" & elm & "_" & CStr(paramCnt - 2) & "__' + row].value)" & typef)
            End If
        End If
        If InStr(calcFormula, "@dispamt") > 0 Then
            getTypejsconvert(inputTypes(paramCnt - 1), typec, pretypef, typef)
            If typec <> "" Then
                calcFormula = Replace(calcFormula, "@dispamt", pretypef & typec & "(fe['i" & elm & "_" & CStr(paramCnt - 1) & "__' + row].value)" & typef)
            End If
        End If
        ' Expands to a for-loop header over rows 1..getwatermaxlines(elm), so "for(@rows)" becomes
        ' "for(var row=1;row<=getwatermaxlines('W');row++)".
        calcFormula = Replace(calcFormula, "@rows", "var row=1;row<=getwatermaxlines('" & elm & "');row++")
        Buildcalcjs = calcFormula
    End Function
    ''' <summary>
    ''' Fills four arrays by joining columns with "^" and splitting. waterlabels and TrparamDefs get
    ''' a leading "^" when non-empty, so element 0 is empty and real entries start at index 1. When
    ''' the column is empty, Split of "" yields one empty element.
    ''' </summary>
    Public Sub parseparams(ByRef RS As BOSG.DBReaderBase, ByRef paramNames() As String, ByRef waterlabels() As String, ByRef paramDefs() As String, ByRef TrparamDefs() As String, _
    ByRef waterAmtLabel As String, ByRef waterDisplayAmtLabel As String)
        Dim params As String
        If StrNull(RS.rsvalue("paramNames")) <> "" Then
            params = "^" & CStr(RS.rsvalue("paramNames"))
        Else
            params = ""
        End If
        ' Order is first label, optional extra names, amount label, display-amount label, then
        ' destination label; paramDefs below follows the same layout.
        paramNames = Split(CStr(RS.rsvalue("waterlabelD")) & params & "^" & waterAmtLabel & "^" & waterDisplayAmtLabel & "^" & RS.rsvalue("dstLabelD"), "^")
        If StrNull(RS.rsvalue("waterLabelsD")) <> "" Then
            params = "^" & CStr(RS.rsvalue("waterLabelsD"))
        Else
            params = ""
        End If
        waterlabels = Split(params, "^")
        params = CStr(RS.rsvalue("waterInput"))
        If StrNull(RS.rsvalue("paramDefs")) <> "" Then
            params = params & "^" & RS.rsvalue("paramDefs")
        End If
        ' A null syntax column gets a fixed default definition, while an empty string is kept as
        ' is.
        If IsDBNull(RS.rsvalue("AmtSyntax")) Then
            params = params & "^" & "N,>1,>,>,>,>"
        Else
            params = params & "^" & RS.rsvalue("AmtSyntax")
        End If
        If IsDBNull(RS.rsvalue("DisplayAmtSyntax")) Then
            params = params & "^" & "N,>1,>,>,>,>"
        Else
            params = params & "^" & RS.rsvalue("DisplayAmtSyntax")
        End If
        params = params & "^" & RS.rsvalue("DstInput")
        paramDefs = Split(params, "^")
        If StrNull(RS.rsvalue("waterparamDefs")) <> "" Then
            params = "^" & CStr(RS.rsvalue("waterparamDefs"))
        Else
            params = ""
        End If
        TrparamDefs = Split(params, "^")
    End Sub
    Private Function ToUni(ByVal s)
        If IsDBNull(s) Then
            ToUni = ""
        Else
            Dim ix As Integer
            Dim i As Short
            i = InStr(s, "&#")
            If i > 0 Then
                Do Until i <= 0
                    Dim j As Short
                    j = InStr(i + 1, s, ";")
                    If j > 0 Then
                        ix = Mid(s, i + 2, j - i - 2)
                        s = Replace(s, "&#" & ix & ";", "\u" & Right("00" & Hex(ix), 4), 1, 1, CompareMethod.Text)
                        i = InStr(i + 1, s, "&#")
                    Else
                        i = InStr(i + 2, s, "&#")
                    End If
                Loop
            End If
            ToUni = s
        End If
    End Function
    ''' <summary>
    ''' Runs either the given query or "Select C, N from RefTab" with an optional raw filter,
    ''' ordered by C. It emits a script array named Target plus RefTab without dots, so "x" and
    ''' "dbo.Cust" give xdboCust_text. The array starts with an empty entry followed by "code -
    ''' name" strings.
    ''' </summary>
    Public Function BuildActbVar(ByRef RS1 As Recordset, ByRef Target As String, ByRef RefTab As String, ByRef Qry As String, ByRef FilterSQL As String) As String
        Dim SQL As String
        Dim s As New StringBuilder()
        If Qry = "" Then
            SQL = "Select C,  N from " & RefTab
            If FilterSQL <> "" Then
                SQL = SQL & " Where (" & FilterSQL & ")"
            End If
            SQL = SQL & " Order By C"
        Else
            SQL = Qry
        End If
        RS1.Open(BOSL.localsetting.QryCheckRW(SQL))
        s.Append("<script language='javascript'>var " & Target & Replace(RefTab, ".", "") & "_text = new Array(""""")
        Do Until RS1.EOF()
            ' ToUni runs after JsStr because escaping leaves "&#" and ";" intact, and the
            ' backslashes ToUni adds are then not doubled.
            s.Append(", """ & JsStr(StrNull(RS1.Fields(0).Value)) & " - " & ToUni(JsStr(StrNull(RS1.Fields(1).Value))) & """")
            RS1.MoveNext()
        Loop
        RS1.Close()
        s.Append(");</script>")
        BuildActbVar = s.ToString
        s = Nothing
    End Function
    ''' <summary>
    ''' Pairs entries by index after splitting both strings on "||"; Texts needs at least as many
    ''' entries as Vals.
    ''' </summary>
    Public Function BuildActbVarStr(ByRef Target As String, ByRef RefTab As String, ByRef Vals As String, ByRef Texts As String) As String
        Dim s As New StringBuilder()
        Dim ValAr() As String = Split(Vals, "||")
        Dim i As Integer
        Dim TxtAr() As String = Split(Texts, "||")
        s.Append("<script language='javascript'>var " & Target & Replace(RefTab, ".", "") & "_text = new Array(""""")
        For i = 0 To UBound(ValAr)
            s.Append(", """ & JsStr(ValAr(i)) & " - " & JsStr(TxtAr(i)) & """")
        Next i
        s.Append(");</script>")
        BuildActbVarStr = s.ToString
        s = Nothing
    End Function
    ''' <summary>
    ''' Emits sb_ and sbc_ functions named from elm and reftab0 with dots turned into underscores,
    ''' so "W" and "dbo.Cust" give sb_W_dbo_Cust. syntaxStr slots are read only if present. Slot 6
    ''' is the prompt title, 7 the search page (default ajSearchM.aspx), 8 and 9 numeric arguments
    ''' (default 0) and 11 an optional extra argument.
    ''' </summary>
    Public Function BuildSearchbox(ByRef elm As String, ByRef syntaxStr() As String, ByRef reftab0 As String, ByRef inputDef As String) As String
        Dim title As String
        Dim req As String
        Dim frmNm As String
        frmNm = Replace(reftab0, ".", "_")
        Dim SbStr As String
        SbStr = "<script language='javascript'>function sb_" & elm & "_" & frmNm & "(inputname, retfunc) { "
        If UBound(syntaxStr) > 6 Then
            SbStr = SbStr & "actb2('" & JsStr(syntaxStr(7)) & "', "
        Else
            SbStr = SbStr & "actb2('ajSearchM.aspx', "
        End If
        ' Any apostrophe left after URL encoding is backslash-escaped so it cannot close the
        ' single-quoted literal.
        SbStr = SbStr & "'" & JsStr(reftab0) & "', '" & Replace(HttpContext.Current.Server.UrlEncode(inputDef), "'", "\'") & "', inputname, retfunc, "
        If UBound(syntaxStr) > 7 Then
            SbStr = SbStr & IIf(syntaxStr(8) = "", "0", syntaxStr(8)) & ", "
        Else
            SbStr = SbStr & "0, "
        End If
        If UBound(syntaxStr) > 8 Then
            SbStr = SbStr & IIf(syntaxStr(9) = "", "0", syntaxStr(9)) & ", "
        Else
            SbStr = SbStr & "0, "
        End If
        title = "mã/tên"
        If UBound(syntaxStr) > 5 Then
            If syntaxStr(6) <> "" Then
                title = syntaxStr(6)
            End If
        End If
        req = ""
        If UBound(syntaxStr) > 10 Then
            If syntaxStr(11) <> "" Then
                req = ", '" & JsStr(syntaxStr(11)) & "'"
            End If
        End If
        SbStr = SbStr & "document.bosfrm.elements[inputname].value" & req & ");"
        ' sbc_ acts only on Enter and alerts instead of searching when the input is empty.
        SbStr = SbStr & "} " & "function sbc_" & elm & "_" & frmNm & "(e, inputname, retfunc) {" & "if (isEnterOnly(e)) { if (document.bosfrm.elements[inputname].value=='') {alert('Enter " & JsStr(title) & "');return;} sb_" & elm & "_" & frmNm & "(inputname, retfunc);}}</script>"
        BuildSearchbox = SbStr
    End Function
    ''' <summary>
    ''' Appends a C='str' condition with And when the query already contains "where "
    ''' (case-insensitive), otherwise with Where. If no row matches, it returns "-1" and appends
    ''' "31^" &amp; inputDesc &amp; ";" to errCode; otherwise str comes back unchanged.
    ''' </summary>
    Public Function ExtractcodePartCheck(ByRef RS As Recordset, ByVal str As String, ByVal SQL As String, ByRef errCode As String, ByRef inputDesc As String) As String
        If InStr(1, SQL, "where ", CompareMethod.Text) Then
            SQL = SQL & " And"
        Else
            SQL = SQL & " Where"
        End If
        SQL = SQL & " C='" & Replace(str, "'", "''") & "'"
        RS.Open(BOSL.localsetting.QryCheckRW(SQL))
        If RS.EOF() Then
            str = "-1"
            errCode = errCode & "31^" & inputDesc & ";"
        End If
        RS.Close()
        ExtractcodePartCheck = str
    End Function
    'chu y neu sua
    Public Sub DecideGLSrcWater(ByRef GLType As String, ByRef isGLSrc As Boolean, ByRef isGLWater As Boolean) 'su dung
        ' "1" sets source only, "2" water only, "3" both, and any other code neither.
        Select Case GLType
            Case "1"
                isGLSrc = True
                isGLWater = False
            Case "2"
                isGLWater = True
                isGLSrc = False
            Case "3"
                isGLSrc = True
                isGLWater = True
            Case Else
                isGLSrc = False
                isGLWater = False
        End Select
    End Sub
    ''' <summary>
    ''' date2Spec becomes 10 only for codes 3 to 6, so "4" gives 1 and 10. Codes 0 to 2 leave
    ''' date2Spec as passed, and unknown codes leave both values untouched.
    ''' </summary>
    Public Sub decideDateType(ByRef d As String, ByRef date1Spec As Short, ByRef date2Spec As Short) 'su dung
        Select Case d
            Case "0"
                date1Spec = 0
            Case "1"
                date1Spec = 1
            Case "2"
                date1Spec = 2
            Case "3"
                date1Spec = 3
                date2Spec = 10
            Case "4", "6"
                date1Spec = 1
                date2Spec = 10
            Case "5"
                date1Spec = 2
                date2Spec = 10
        End Select
    End Sub
End Module
