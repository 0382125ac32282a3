Imports ADODB
Imports System.Web
Imports BOSG
Imports BOSG.mdef
Imports BOSL
Imports RPTFuncs
Public Module RPT1
    Public Const SyntaxSepr As String = "[]"
    Public Const sy_SQLFuncStart As String = "[SQLF="
    Public Const sy_SQLFuncEnd As String = "]"
    Public Const sy_SQLFundArgSepr As String = ">"
    Public Const sy_EXStart = "~["
    Public Const sy_EXEnd = "]"

    ''' <summary>
    ''' Returns an HTML attribute fragment that calls the client function cnextfocus with col on
    ''' each key press. col is placed inside a single-quoted script string exactly as given.
    ''' </summary>
    Public Function FocusAfter(ByRef col As String) As String
        Return " onkeyPress=""cnextfocus(event, '" & col & "');"""
    End Function
    ''' <summary>
    ''' Returns the text between the first "[tokenID]" and the next "[/tokenID]". cutS skips the
    ''' bracketed tag. For srow "a[X]hi[/X]" and tokenID "X": tS=2, cutS=3, tE=7, so Mid(srow, 5, 2)
    ''' gives "hi". Both tags must be present, with the closing tag after the opening one.
    ''' </summary>
    Public Function ExtractToken(ByRef srow As String, ByRef tokenID As String) As String
        Dim tS As Integer, tE As Integer, cutS As Integer = Len(tokenID) + 2
        tS = InStr(srow, "[" & tokenID & "]") : tE = InStr(tS + 3, srow, "[/" & tokenID & "]")
        ExtractToken = Mid(srow, tS + cutS, tE - tS - cutS)
    End Function

    ''' <summary>
    ''' Expands an expression template in two passes. First, each "#r;c#" becomes ValSums(r, c),
    ''' with the number before ";" as the row and the number after it as the column. Second, each
    ''' "{name}" becomes VARIABLES(name). For example "#2;3#*{RATE}" becomes
    ''' "&lt;ValSums(2,3)&gt;*&lt;RATE value&gt;", ready for the evaluator.
    ''' </summary>
    Public Function mValReplace(ByVal VAR As String, ByRef VARIABLES As Hashtable, ByRef ValSums As Double(,)) As String
        Dim F As Integer = InStr(VAR, "#")
        Dim L As Integer, mCol As Integer
        Dim fld As String
        While F > 0
            ' The closing "#" is searched from F+2, so a field has at least one character.
            L = InStr(F + 2, VAR, "#")
            fld = Mid(VAR, F + 1, L - F - 1)
            mCol = InStr(fld, ";")
            ' Replace swaps every copy of the same token at once. The row and column substrings
            ' are converted implicitly to integer indexes, so anything other than digits around
            ' ";" fails here.
            VAR = Replace(VAR, "#" & fld & "#", ValSums(Left(fld, mCol - 1), Right(fld, Len(fld) - mCol)))
            F = InStr(F + 2, VAR, "#")
        End While
        F = InStr(VAR, "{")
        While F > 0
            L = InStr(F + 1, VAR, "}")
            fld = Mid(VAR, F + 1, L - F - 1)
            VAR = Replace(VAR, "{" & fld & "}", VARIABLES(fld))
            F = InStr(F + 1, VAR, "{")
        End While
        Return VAR
    End Function
    ''' <summary>
    ''' Per-record counterpart of mValReplace. "#n#" takes element n of rowVals, and "{field}" takes
    ''' the current value of that column in RS. An empty or null column becomes "0", so the result
    ''' stays a valid arithmetic expression. For example "#1#+{QTY}" with rowVals(1)=5 and a null
    ''' QTY gives "5+0".
    ''' </summary>
    Public Function ValReplace2(ByVal VAR As String, ByVal RS As BOSG.DBReaderBase, ByVal rowVals As Double()) As String
        Dim F As Integer = InStr(VAR, "#")
        Dim L As Integer
        Dim fld As String
        While F > 0
            L = InStr(F + 1, VAR, "#")
            fld = Mid(VAR, F + 1, L - F - 1)
            VAR = Replace(VAR, "#" & fld & "#", rowVals(fld))
            F = InStr(F + 1, VAR, "#")
        End While
        F = InStr(VAR, "{")
        While F > 0
            L = InStr(F + 1, VAR, "}")
            fld = Mid(VAR, F + 1, L - F - 1)
            VAR = Replace(VAR, "{" & fld & "}", IIf(StrNull(RS.rsvalue(fld)) = "", "0", RS.rsvalue(fld)))
            F = InStr(F + 1, VAR, "{")
        End While
        Return VAR
    End Function
    ''' <summary>
    ''' Builds the summary cells for every column after Colstart. Codes NS, NT and NX are formatted
    ''' by FMNullF with that column's sumSpecs1 and sumSpecs2 entries, IS is formatted by FMNull,
    ''' and any other code gets an empty cell. The result replaces the "[=SUMS1]" or "[=SUMS2]"
    ''' placeholder left in irow when the group header was written.
    ''' </summary>
    Private Sub SubTotalHelper1(ByRef sumSpecs() As String, ByRef sumSpecs1() As String, ByRef sumSpecs2() As String, ByRef subTotals() As Double, ByRef irow As Text.StringBuilder, ByRef lineCss As Integer, ByRef Colstart As Integer)
        Dim sd As Integer, sTxt As String = ""
        For sd = Colstart + 1 To UBound(sumSpecs)
            Select Case sumSpecs(sd)
                Case "NS", "NT", "NX"
                    sTxt += "<td align=right>" & FMNullF(subTotals(sd), sumSpecs1(sd), sumSpecs2(sd))
                Case "IS"
                    sTxt += "<td align=right>" & FMNull(subTotals(sd))
                Case Else
                    sTxt += "<td>"
            End Select
            ' Each accumulator is cleared once printed, so the next group starts summing from
            ' zero.
            subTotals(sd) = 0
        Next
        irow.Replace("[=SUMS" & lineCss & "]", sTxt)
    End Sub

    ''' <summary>
    ''' Runs once per record. It compares the record's group keys with prev and prev2 to detect
    ''' group changes. On a change it fills the previous group's pending summary placeholder, then
    ''' appends a new group header row that carries a fresh placeholder. SumLevel 1 means a second
    ''' grouping level keyed by SumReq(1). Headers are numbered "3" for level 1 and "3.2" for level
    ''' 2. Cnt and the subgroup counters restart with each new group.
    ''' </summary>
    Public Sub SubTotals(ByRef RS As BOSG.DBReaderBase, ByRef SumLevel As Short, ByRef SumReq() As Integer, ByRef sumSpecs() As String, ByRef sumSpecs1() As String, ByRef sumSpecs2() As String, ByRef GrpCnt1 As Integer, ByRef GrpCnt2 As Integer, ByRef Cnt As Integer, ByRef subTotals1 As Double(), ByRef SubTotals2 As Double(), ByRef irow As Text.StringBuilder, ByRef prev As String, ByRef prev2 As String, ByRef ColspanCnt As Integer, ByRef IgnoredColNo As Integer, ByRef tableRowCnt As Integer, Optional ByVal isLineIndexed As Boolean = True)
        Dim sd As Integer, hr As String
        If prev <> RS.rsvalue(SumReq(0)) Then
            prev = RS.rsvalue(SumReq(0)) : GrpCnt1 += 1
            ' prev is "" only before the first group, so there is no earlier placeholder to fill
            ' then. The helper must run before the new "[=SUMS1]" is appended, because
            ' StringBuilder.Replace would otherwise fill the new header too.
            If prev <> "" Then SubTotalHelper1(sumSpecs, sumSpecs1, sumSpecs2, subTotals1, irow, 1, ColspanCnt + SumLevel)

            ' With "HREF" the label becomes a link to the script function named in sumSpecs1(0).
            ' It passes the current value of column sumSpecs2(0).
            If sumSpecs(0) = "HREF" Then
                hr = "<a href=""" & sumSpecs1(0) & "('" & RS.rsvalue(sumSpecs2(0)) & "')"">" & prev & "</a>"
            Else
                hr = prev
            End If
            irow.Append("<tr class='trsum1'><td " & IIf(Not isLineIndexed, " style='display:none' ", "") & ">" & GrpCnt1 & "<td colspan=" & ColspanCnt + IgnoredColNo & ">" & hr & "[=SUMS1]")
            tableRowCnt += 1
            ' A new top-level group always restarts subgroup numbering. Clearing prev2 forces the
            ' subgroup test below to open the first subgroup.
            prev2 = "" : GrpCnt2 = 0 : Cnt = 0
            If SumLevel = 1 Then
                If prev2 <> RS.rsvalue(SumReq(1)) Then
                    prev2 = RS.rsvalue(SumReq(1)) : GrpCnt2 += 1
                    ' Fills the "[=SUMS2]" left by the old group's last subgroup, before the new
                    ' subgroup header adds its own.
                    SubTotalHelper1(sumSpecs, sumSpecs1, sumSpecs2, SubTotals2, irow, 2, ColspanCnt + SumLevel)
                    If sumSpecs(1) = "HREF" Then
                        hr = "<a href=""" & sumSpecs1(1) & "('" & RS.rsvalue(sumSpecs2(1)) & "')"">" & prev2 & "</a>"
                    Else
                        hr = prev2
                    End If
                    irow.Append("<tr class='trsum2'><td " & IIf(Not isLineIndexed, " style='display:none' ", "") & ">" & GrpCnt1 & "." & GrpCnt2 & "<td colspan=" & ColspanCnt + IgnoredColNo & ">" & hr & "[=SUMS2]")
                    tableRowCnt += 1
                    Cnt = 0
                End If
            End If
            ' Clears every level-2 accumulator, including the columns up to Colstart that the
            ' helper does not reset.
            For sd = 0 To UBound(sumSpecs) : SubTotals2(sd) = 0 : Next
        Else
            If SumLevel = 1 Then
                If prev2 <> RS.rsvalue(SumReq(1)) Then
                    prev2 = RS.rsvalue(SumReq(1)) : GrpCnt2 += 1
                    ' prev2 is empty only when no subgroup has been written since the last group
                    ' change, so nothing is pending then.
                    If prev2 <> "" Then SubTotalHelper1(sumSpecs, sumSpecs1, sumSpecs2, SubTotals2, irow, 2, ColspanCnt + SumLevel)
                    If sumSpecs(1) = "HREF" Then
                        hr = "<a href=""" & sumSpecs1(1) & "('" & RS.rsvalue(sumSpecs2(1)) & "')"">" & prev2 & "</a>"
                    Else
                        hr = prev2
                    End If
                    irow.Append("<tr class='trsum2'><td " & IIf(Not isLineIndexed, " style='display:none' ", "") & ">" & GrpCnt1 & "." & GrpCnt2 & "<td colspan=" & ColspanCnt + IgnoredColNo & ">" & hr & "[=SUMS2]")
                    tableRowCnt += 1
                    Cnt = 0
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called after the last record to fill the placeholders still open. The inner level is filled
    ''' first, then the outer one, mirroring the order used on a group change.
    ''' </summary>
    Public Sub SubTotalsLast(ByRef SumLevel As Short, ByRef sumSpecs() As String, ByRef sumSpecs1() As String, ByRef sumSpecs2() As String, ByRef subTotals1 As Double(), ByRef SubTotals2 As Double(), ByRef irow As Text.StringBuilder, ByRef ColspanCnt As Integer)
        If SumLevel = 1 Then SubTotalHelper1(sumSpecs, sumSpecs1, sumSpecs2, SubTotals2, irow, 2, ColspanCnt + SumLevel)
        SubTotalHelper1(sumSpecs, sumSpecs1, sumSpecs2, subTotals1, irow, 1, ColspanCnt + SumLevel)
    End Sub

    ''' <summary>
    ''' Expands every "[=...]" placeholder in tabSQL in place, choosing the source by prefix. "="
    ''' delegates to mEvalVar, "@" reads VARIABLES, "~" evaluates an expression, "$" reads the
    ''' session, and anything else is a request input checked against its type from inputStore.
    ''' Validation messages accumulate in ErrMsg as HTML. A second pass then evaluates "~[...]"
    ''' expressions, and the last step drops the "{=" and "=}" markers around optional blocks.
    ''' </summary>
    Public Sub mFillSQLVAR(ByRef RS1 As Recordset, ByRef tabSQL As String, ByRef ErrMsg As String, ByRef mEval As ExprEval.Evaluator, ByRef inputStore As arrStore, ByRef VARIABLES As Hashtable, ByRef ValSums As Double(,))
        Dim mustHave As Boolean
        Dim F As Integer, L As Integer, accL As Integer, cutS As Integer, VAR As String
        Dim VARDesc As String, VARNam As String = "", VarType As String = ""
        Dim actbTName As String = "", actbqry As String = ""
        F = InStr(tabSQL, "[=")
        Dim VALUE As String
        While F > 0
            L = InStr(F + 2, tabSQL, "]")
            VAR = Mid(tabSQL, F + 2, L - F - 2)
            Select Case Left(VAR, 1)
                Case "="
                    VALUE = mEvalVar(RS1, Right(VAR, Len(VAR) - 1), mEval, VARIABLES, ValSums)
                    ' Values from "_" and "^" sources come straight from the request, so their
                    ' single quotes are doubled for use inside SQL literals.
                    If Mid(VAR, 2, 1) = "_" OrElse Mid(VAR, 2, 1) = "^" Then VALUE = Replace(VALUE, "'", "''")
                Case "@"
                    VALUE = VARIABLES(Right(VAR, Len(VAR) - 1))
                Case "~"
                    VALUE = mValReplace(Right(VAR, Len(VAR) - 1), VARIABLES, ValSums)
                    VALUE = mEval.Eval(VALUE)
                Case "$"
                    VALUE = HttpContext.Current.Session(Right(VAR, Len(VAR) - 1))
                Case Else : VALUE = HttpContext.Current.Server.UrlDecode(HttpContext.Current.Request(VAR))
                    VARNam = VAR : VARDesc = ""
                    inputStore.arr_fetchType(VARNam, VarType, actbTName, actbqry, mustHave, VARDesc)

                    If VARDesc = "" Then VARDesc = " <font color='blue'>" & VAR & "</font>" Else VARDesc = " <b>" & VARDesc & "</b>"
                    If VALUE = "" Then
                        If mustHave Then
                            ErrMsg &= "<br><font color='red'>" & lanFetch("RPT_INPUT_MANDANTORY") & ": " & VARDesc & "!</font><br>"
                        Else
                            ' An empty optional input removes its whole optional block, from the
                            ' nearest "{=" before the placeholder through the next "=}" after it.
                            ' For example "Where 1=1 {= And D>='[=FROMD]' =}" with FROMD empty
                            ' becomes "Where 1=1 ". Scanning then restarts from position 1 because
                            ' the text has shifted.
                            accL = InStrRev(tabSQL, "{=", F - 1)
                            If accL > 0 Then
                                cutS = InStr(L + 1, tabSQL, "=}") : If cutS > 0 Then tabSQL = Replace(tabSQL, Mid(tabSQL, accL, cutS - accL + 2), "")
                                F = 1
                            End If
                        End If
                    Else
                        Select Case VarType
                            ' A parsed result equal to 0 is reported as a bad date.
                            Case "D" : VALUE = localsetting.DateParse(VALUE) : If VALUE = 0 Then ErrMsg &= "<br><font color='red'>" & lanFetch("RPT_INPUT_DATE_FORMAT") & ": " & VARDesc & "!</font><br>"
                            Case "T" : VALUE = localsetting.TimeParse(VALUE)
                            Case "O"
                                ' A date-only value gets " 23:59:00" appended, so an upper bound
                                ' covers the whole day. Names starting with "FROM" are lower
                                ' bounds and are parsed as entered.
                                If InStr(VALUE, " ") = 0 AndAlso Left(VAR, 4) <> "FROM" Then
                                    VALUE = localsetting.DateTimeParse(VALUE & " 23:59:00")
                                Else
                                    VALUE = localsetting.DateTimeParse(VALUE)
                                End If
                                If VALUE = 0 Then ErrMsg &= "<br><font color='red'>" & lanFetch("RPT_INPUT_DATETIME_FORMAT") & ": " & VARDesc & "!</font><br>"

                            ' Percent inputs are typed as whole numbers: 15 becomes 0.15.
                            Case "P" : If IsNumeric(VALUE) Then VALUE = CDbl(VALUE) / 100 Else ErrMsg &= "<br><font color='red'>" & lanFetch("RPT_INPUT_NUMBER_FORMAT") & ": " & VARDesc & "!</font><br>"
                            Case "N", "I" : VALUE = RemNumSepr(VALUE) : If Not IsNumeric(VALUE) Then ErrMsg &= "<br><font color='red'>" & lanFetch("RPT_INPUT_NUMBER_FORMAT") & ": " & VARDesc & "!</font><br>"
                            ' actbFetch turns the typed text into a stored id. With "&CODE" the
                            ' code is then checked against column C of the lookup table. Otherwise
                            ' an empty result means the text matched nothing.
                            Case "J", ">"
                                Dim z As Boolean
                                If mustHave OrElse VALUE <> "" Then z = True Else z = False
                                VALUE = actbFetch(RS1, actbTName, actbqry, VALUE)
                                If z Then
                                    Dim errPoint As Boolean = False
                                    If actbqry = "&CODE" Then
                                        RS1.Open("Select I From " & actbTName & " Where C='" & Replace(VALUE, "'", "''") & "'") : If RS1.EOF Then errPoint = True
                                        RS1.Close()
                                    ElseIf VALUE = "" Then
                                        errPoint = True
                                    End If
                                    If errPoint Then ErrMsg &= "<br><font color='red'>" & lanFetch("RPT_ACTB_INPUT") & ": " & VARDesc & "!</font><br>"
                                End If

                            ' Type "-1" aborts the expansion and leaves "-1" in tabSQL as the
                            ' signal to the caller.
                            Case "-1" : tabSQL = "-1" : Return
                            ' Untyped text is quoted for SQL by doubling its apostrophes.
                            Case Else : VALUE = Replace(VALUE, "'", "''")
                        End Select
                    End If
            End Select
            tabSQL = Replace(tabSQL, "[=" & VAR & "]", VALUE)
            F = InStr(F, tabSQL, "[=")
        End While

        F = InStr(tabSQL, sy_EXStart) : cutS = Len(sy_EXStart)
        While F > 0
            L = InStr(F + cutS, tabSQL, "]")
            Dim F2 As Integer, L2 As Integer
            ' A "~[" expression may contain bracketed parts. While a "[" lies between the start
            ' and the current "]", the end moves to the next "]". For "~[a[b]c]": L=6 and F2=4, so
            ' L moves to 8. F2 stays 4, which is not past L2=6, so the loop ends and VAR is
            ' "a[b]c".
            F2 = InStrRev(tabSQL, "[", L - 2) : L2 = F + cutS
            While F2 > L2 And L > 0
                L2 = L : L = InStr(L + 2, tabSQL, "]") : F2 = InStrRev(tabSQL, "[", L - 2)
            End While

            VAR = Mid(tabSQL, F + cutS, L - F - cutS)
            VALUE = mValReplace(VAR, VARIABLES, ValSums)
            tabSQL = Replace(tabSQL, sy_EXStart & VAR & "]", mEval.Eval(VALUE))
            F = InStr(F, tabSQL, sy_EXStart)
        End While
        ' Optional blocks that survived are kept, and only their markers are removed.
        tabSQL = Replace(Replace(tabSQL, "{=", ""), "=}", "")
    End Sub

    Private Function actbFetch(ByRef RS1 As Recordset, ByRef tableName As String, ByRef actbqry As String, ByRef VAL As String) As String
        Dim result As String = Nothing
        If actbqry = "&CODE" Then
            result = ExtractCodePart(VAL)
        ElseIf Left(actbqry, 1) = "@" Then
            RS1.Open("Select I From " & tableName & " Where " & Right(actbqry, Len(actbqry) - 1) & "='" & Replace(ExtractCodePart(VAL), "'", "''") & "'")
            If Not RS1.EOF Then result = StrNull(RS1.Fields(0).Value)
            RS1.Close()
        Else
            Dim spacer() As String
            If actbqry <> "" Then
                ' tableName is ByRef, so this also overwrites the caller's table name variable.
                tableName = ""
                spacer = Split(actbqry, sy_SQLFundArgSepr)
                RS1.Open("Select " & spacer(3) & " From " & spacer(2) & " Where Upper(" & spacer(1) & ")='" & Replace(UCase(ExtractCodePart(HttpContext.Current.Request(spacer(0)))), "'", "''") & "'")
                If Not RS1.EOF Then tableName = StrNull(RS1.Fields(0).Value)
                RS1.Close()
                If tableName = "" Then Return ""
            End If

            RS1.Open("Select I From " & tableName & " Where C='" & Replace(ExtractCodePart(VAL), "'", "''") & "'")
            If Not RS1.EOF Then result = StrNull(RS1.Fields(0).Value)
            RS1.Close()
        End If
        Return result
    End Function

    ''' <summary>
    ''' Emits one right-aligned cell for each pivot column 1 to pivotCnt, formatted by FMNullF with
    ''' pivotparams(3) and pivotparams(4). A final cell shows their sum divided by pivotparams(4)
    ''' and formatted by FMN with pivotparams(3).
    ''' </summary>
    Public Function PivotSum(ByRef Pivotrows As Double(), ByRef pivotCnt As Integer, ByRef pivotparams As Integer()) As String
        Dim j As Integer, Sval As String = "", SumMain As Double
        For j = 1 To pivotCnt
            Sval &= "<td align=right>" & FMNullF(Pivotrows(j), pivotparams(3), pivotparams(4))
            SumMain += Pivotrows(j)
        Next
        Return Sval & "<td align=right>" & FMN(SumMain / pivotparams(4), pivotparams(3))
    End Function
    ''' <summary>
    ''' Tests whether elm is already in the ";"-terminated list and records it if not. With actb2s
    ''' "a;b;", elm "b" returns True. Elm "c" returns False and leaves "a;b;c;", so only the first
    ''' call for a name returns False.
    ''' </summary>
    Public Function isInactb2(ByRef elm As String, ByRef actb2s As String) As Boolean
        If InStr(";" & actb2s, ";" & elm & ";") > 0 Then Return True
        actb2s &= elm & ";" : Return False
    End Function
    ''' <summary>
    ''' Linear search of the parallel arrays that returns the matching Txt entry. With no match the
    ''' function falls through and returns Nothing.
    ''' </summary>
    Public Function getInConstantArr(ByRef item As String, ByRef Vals As String(), ByRef Txt As String()) As String
        Dim i As Integer
        For i = 0 To UBound(Vals)
            If Vals(i) = item Then Return Txt(i)
        Next
    End Function
    Public Sub BuildFilterFunction(ByRef inputname As String, ByRef SyntaxStr() As String, ByRef syntaxUIndex As Integer, ByRef tableIndex As Integer, ByRef fromIndex As Integer, ByRef jscode As String, ByRef startJs As String)
        If (syntaxUIndex < fromIndex) Then jscode = "" : Exit Sub
        Dim OneToken As String = SyntaxStr(fromIndex)
        If Left(OneToken, 1) = "@" Then
            Dim vTokens() As String = Split(Right(OneToken, Len(OneToken) - 1), sy_SQLFundArgSepr)
            OneToken = vTokens(0) & "(document.bosfrm." & inputname & ".value, '" & iifarr(SyntaxStr, tableIndex) & "', '" & vTokens(1) & "', '" & vTokens(2) & "' ,[JSSTART]);"
        End If
        If ((syntaxUIndex >= fromIndex + 1) AndAlso SyntaxStr(fromIndex + 1) = "1") Then startJs &= Replace(OneToken, "[JSSTART]", "true") & ";"

        jscode = """" & Replace(OneToken, "[JSSTART]", "false") & """"
    End Sub

    ''' <summary>
    ''' Replaces each "[SQLF=NAME&gt;arg]" token, found case-insensitively, with the SQL built by
    ''' the matching SQLDay, SQLMonth, SQLYear, SQLHour or SQLMinute call. Unknown names leave the
    ''' token untouched. The search resumes after the token start, so such a token is not revisited.
    ''' The whole query then goes through inputParser.parseQry with the same delimiters.
    ''' </summary>
    Public Function PreParseQry(ByRef qry As String) As String
        Dim F As Integer = InStr(1, qry, sy_SQLFuncStart, vbTextCompare)
        Dim L As Integer
        Dim cutS As Integer = Len(sy_SQLFuncStart), ResultStr As String
        Dim extractTok As String, VarSpacer() As String, functionName As String, Value As String
        While F > 0
            L = InStr(F + cutS, qry, sy_SQLFuncEnd, vbTextCompare)
            extractTok = Mid(qry, F + cutS, L - F - cutS)
            VarSpacer = Split(extractTok, sy_SQLFundArgSepr)
            functionName = UCase(Trim(VarSpacer(0)))
            Select Case functionName
                Case "SQLDAY" : Value = Trim(VarSpacer(1)) : ResultStr = SQLDay(Value)
                Case "SQLMONTH" : Value = Trim(VarSpacer(1)) : ResultStr = SQLMonth(Value)
                Case "SQLYEAR" : Value = Trim(VarSpacer(1)) : ResultStr = SQLYear(Value)
                Case "SQLHOUR" : Value = Trim(VarSpacer(1)) : ResultStr = SQLHour(Value)
                Case "SQLMINUTE" : Value = Trim(VarSpacer(1)) : ResultStr = SQLMinute(Value)

                Case Else
                    ResultStr = ""
            End Select
            If ResultStr <> "" Then qry = Replace(qry, sy_SQLFuncStart & extractTok & sy_SQLFuncEnd, ResultStr)
            F = InStr(F + cutS, qry, sy_SQLFuncStart, vbTextCompare)
        End While
        Return inputParser.parseQry(qry, sy_SQLFuncStart, sy_SQLFuncEnd, sy_SQLFundArgSepr)
    End Function

    ''' <summary>
    ''' Resolves a value by its first character. "!" reads the session, "_" reads a request value's
    ''' code part, "^" reads the raw request value, "=" runs a parsed query, and "$" reads system
    ''' configuration. "#" and "&amp;" run lookup queries keyed by a session value or a request code
    ''' respectively. "~" evaluates an expression. Any other text is returned as a literal.
    ''' </summary>
    Function mEvalVar(ByRef RS1 As Recordset, ByRef VAR As String, ByRef mEval As ExprEval.Evaluator, ByRef VARIABLES As Hashtable, ByRef ValSums As Double(,)) As String
        Dim Tmp As String
        Dim spacer() As String
        Select Case Left(VAR, 1)
            Case "!" : Tmp = HttpContext.Current.Session.Item(Right(VAR, Len(VAR) - 1))
            Case "_" : Tmp = HttpContext.Current.Request(Right(VAR, Len(VAR) - 1)) : Tmp = ExtractCodePart(Tmp)
            Case "^" : Tmp = HttpContext.Current.Request(Right(VAR, Len(VAR) - 1))
            Case "#"
                ' With four or more ">" parts, the lookup is "Select p3 From p2 Where
                ' Upper(p1)=<upper-cased key>". With fewer parts, p1 is a full query whose "$" is
                ' replaced by the key.
                spacer = Split(Right(VAR, Len(VAR) - 1), sy_SQLFundArgSepr)
                If UBound(spacer) >= 3 Then
                    Tmp = GetSQLVal(RS1, "Select " & spacer(3) & " From " & spacer(2) & " Where Upper(" & spacer(1) & ")='" & Replace(UCase(HttpContext.Current.Session(spacer(0))), "'", "''") & "'")
                Else
                    Tmp = GetSQLVal(RS1, Replace(spacer(1), "$", HttpContext.Current.Session(spacer(0))))
                End If
                LanIDReplace(Tmp, True)

            Case "=" : Tmp = GetSQLVal(RS1, inputParser.parseQry(Right(VAR, Len(VAR) - 1)))
            Case "&" : spacer = Split(Right(VAR, Len(VAR) - 1), sy_SQLFundArgSepr)
                If UBound(spacer) >= 3 Then
                    Tmp = GetSQLVal(RS1, "Select " & spacer(3) & " From " & spacer(2) & " Where Upper(" & spacer(1) & ")='" & Replace(UCase(ExtractCodePart(HttpContext.Current.Request(spacer(0)))), "'", "''") & "'")
                Else
                    Tmp = GetSQLVal(RS1, Replace(spacer(1), "$", Replace(ExtractCodePart(HttpContext.Current.Request(spacer(0))), "'", "''")))
                End If
                LanIDReplace(Tmp, True)
            Case "$" : Tmp = readsysconfig(RS1, Right(VAR, Len(VAR) - 1))
            ' Strips a leading "~[" and the trailing "]": "~[#1;2#+1]" gives "#1;2#+1", which is
            ' expanded and evaluated.
            Case "~" : Tmp = mEval.Eval(mValReplace(Mid(VAR, 3, Len(VAR) - 3), VARIABLES, ValSums))

            Case Else : Tmp = VAR
        End Select
        Return Tmp
    End Function

    ''' <summary>
    ''' Generates dynamic columns for a report section. For each custom column n, the CCOLn query
    ''' lists one row per generated column: field 0 holds the key and field 1 the header label.
    ''' CCOLSPECn, split on "^", gives the key expression (0), the value expression (1), three
    ''' format entries (2 to 4), "S" for summing (5) and "*" for a total column (6). The built
    ''' header cells, SQL fragments and counts replace the "(*CCOL...n)" markers, and then "~[...]"
    ''' expressions are evaluated.
    ''' </summary>
    Public Function mParseCCOL(ByRef RS1 As Recordset, ByRef SectionPrn As String, ByRef isExcel As Boolean, ByRef mEval As ExprEval.Evaluator, ByRef inputStore As arrStore, ByRef VARIABLES As Hashtable, ByRef ValSums As Double(,)) As String
        ' "<!--CUSTOMERCOLS" is 16 characters long, so the single character right after it is the
        ' column count, limiting it to 9.
        Dim ccolCount As String = Mid(SectionPrn, InStr(SectionPrn, "<!--CUSTOMERCOLS") + 16, 1), colvar As String
        Dim elm() As String, errMsg As String = "", noChildren As Integer, tmp As String, isLinked As Boolean

        Dim lstflds As String = "", selflds As String = "", sumflds As String = ""
        Dim cFld As String, selFld As String, elmCol As String, ValSumconstr As String, ValSumFmt As String, elmTotal As String = "", elm2Total As String = "", elm3Total As String = ""
        Dim CcMax As Integer, cc As Integer, cutS As Integer, lnk() As String
        For CcMax = 1 To ccolCount
            colvar = ExtractToken(SectionPrn, "CCOL" & CcMax)
            errMsg = ""
            mFillSQLVAR(RS1, colvar, errMsg, mEval, inputStore, VARIABLES, ValSums)
            ' Processing stops at the first column whose variables fail validation. The returned
            ' message covers that column only.
            If errMsg <> "" Then Exit For
            RS1.Open(PreParseQry(colvar))
            elm = Split(ExtractToken(SectionPrn, "CCOLSPEC" & CcMax), "^") : noChildren = 0
            cFld = "" : selflds = "" : elmCol = "" : elmTotal = "" : elm2Total = "" : sumflds = "" : elm3Total = "" : ValSumconstr = "" : ValSumFmt = ""

            ' lnk(0) names the field used as the link value, lnk(1) the title field, and lnk(2)
            ' the target. A "(=)" in the target becomes a script call with the quoted value.
            ' Otherwise the value and the query string without "id" are appended as a URL.
            If InStr(SectionPrn, "[CCOLLINK") > 0 Then isLinked = True : lnk = Split(ExtractToken(SectionPrn, "CCOLLINK" & CcMax), "^")


            While Not RS1.EOF
                noChildren += 1
                If isLinked AndAlso Not isExcel Then
                    If InStr(lnk(2), "(=)") > 0 Then
                        cFld &= "<td><a href=""" & Replace(lnk(2), "(=)", "('" & RS1.Fields(lnk(0)).Value & "')") & """>" & RS1.Fields(1).Value & "</a>"
                    Else
                        cFld &= "<td><a href='" & lnk(2) & RS1.Fields(lnk(0)).Value & "&" & getQueryStringLess("id") & "' Title=""" & RS1.Fields(lnk(1)).Value & """>" & RS1.Fields(1).Value & "</a>"
                    End If
                Else
                    cFld &= "<td>" & RS1.Fields(1).Value
                End If

                selFld = "F" & CcMax & "_" & noChildren
                ' lstflds is never cleared between columns, so each "(*CCOLNAMEUPn)" also lists
                ' the names from earlier custom columns.
                lstflds = lstflds & "," & selFld
                selflds = selflds & ", 0 As " & selFld
                Dim VARTMP As String
                ' A null key needs "Is NULL", since "= NULL" matches nothing. For example, key
                ' expression T.K with key 3, value expression T.AMT and "S" yields ", Sum(Case
                ' When T.K=3 Then T.AMT Else 0 End) As F1_1".
                If IsDBNull(RS1.Fields(0).Value) Then
                    VARTMP = elm(0) & " Is NULL"
                Else
                    VARTMP = elm(0) & "=" & RS1.Fields(0).Value
                End If
                If elm(5) = "S" Then
                    elmCol &= ", Sum(Case When " & VARTMP & " Then " & elm(1) & " Else 0 End) As " & selFld
                    elmTotal &= ", Sum(F" & CcMax & "_" & noChildren & ")"
                Else
                    elmCol &= ", Case When " & VARTMP & " Then " & elm(1) & " End As " & selFld
                    elmTotal &= ", F" & CcMax & "_" & noChildren
                End If

                elm2Total &= ", F" & CcMax & "_" & noChildren
                elm3Total &= "^" & elm(2) : ValSumconstr &= "^" & elm(3) : ValSumFmt &= "^" & elm(4)
                RS1.MoveNext()
            End While
            RS1.Close()
            ' The total column applies the value expression without a key condition, so it covers
            ' every row.
            If elm(6) = "*" Then
                noChildren += 1 : cFld &= "<td>" & lanFetch("RPT_CCOL_TOTAL") : selFld = "F" & CcMax & "_" & noChildren : lstflds = lstflds & ", " & selFld : selflds = selflds & ", 0 As " & selFld
                If elm(5) = "S" Then
                    elmCol &= ", Sum(" & elm(1) & ") As " & selFld
                    elmTotal &= ", Sum(F" & CcMax & "_" & noChildren & ")"
                Else
                    elmCol &= ", " & elm(1) & " As " & selFld
                    elmTotal &= ", F" & CcMax & "_" & noChildren
                End If

                elm2Total &= ", F" & CcMax & "_" & noChildren
                sumflds &= "F" & CcMax & "_" & noChildren
                elm3Total &= "^" & elm(2) : ValSumconstr &= "^" & elm(3) : ValSumFmt &= "^" & elm(4)
            End If
            ' "(*CCOLSPAN_Un)" gets one more than the generated column count.
            SectionPrn = Replace(SectionPrn, "(*CCOLSPAN_U" & CcMax & ")", noChildren + 1)
            SectionPrn = Replace(SectionPrn, "(*CCOLSPAN" & CcMax & ")", noChildren)
            SectionPrn = Replace(SectionPrn, "(*CCOLHDR" & CcMax & ")", cFld)

            SectionPrn = Replace(SectionPrn, "(*CCOLNAMEUP" & CcMax & ")", lstflds)
            SectionPrn = Replace(SectionPrn, "(*CCOLNAME" & CcMax & ")", selflds)
            SectionPrn = Replace(SectionPrn, "(*CCOLFIELD" & CcMax & ")", elmCol)

            SectionPrn = Replace(SectionPrn, "(*CCOLDISP" & CcMax & ")", elmTotal)
            SectionPrn = Replace(SectionPrn, "(*CCOLDISP_NOSUM" & CcMax & ")", elm2Total)
            ' sumflds is filled only by the total column, so without one this marker becomes "()".
            SectionPrn = Replace(SectionPrn, "(*CCOLSUM" & CcMax & ")", "(" & sumflds & ")")
            SectionPrn = Replace(SectionPrn, "(*CCOLF" & CcMax & ")", elm3Total)
            SectionPrn = Replace(SectionPrn, "(*CCOLF1" & CcMax & ")", ValSumconstr)
            SectionPrn = Replace(SectionPrn, "(*CCOLF2" & CcMax & ")", ValSumFmt)
            SectionPrn = Replace(SectionPrn, "(*CCOLCNT" & CcMax & ")", noChildren)
        Next
        cutS = Len(sy_EXStart) : cc = InStr(SectionPrn, sy_EXStart)
        ' Expression evaluation here takes the text up to the first "]" only. Any failure is
        ' swallowed, which leaves the remaining expressions unevaluated.
        Try

            While cc > 0
                CcMax = InStr(cc + cutS, SectionPrn, "]")
                colvar = Mid(SectionPrn, cc + cutS, CcMax - cc - cutS)
                tmp = mEval.Eval(colvar)
                SectionPrn = Replace(SectionPrn, sy_EXStart & colvar & "]", tmp)
                cc = InStr(cc, SectionPrn, sy_EXStart)
            End While
        Catch ex As Exception

        End Try

        Return errMsg
    End Function

End Module
