''' <summary>
''' EvalBaseTab/Default.aspx?do=followup|post&amp;dbtab=&amp;oldEditID=&amp;tabID=[&amp;followupSQL=] and the
''' form's own fields (CopyStaff, Ca, backqrystr, POS, dateFrom): the table editor's save hooks.
''' A follow-up statement that comes back is run, as the editor does after its save.
''' </summary>
Public Class EvalBaseTabPage
    Inherits SitePage

    Protected Overrides Sub Run()
        If Not SignedIn() Then Return
        Dim rs As ADODB.Recordset = NewRS()
        Dim result As String
        Response.ContentType = "text/plain; charset=utf-8"
        Select Case Field("do")
            Case "followup"
                result = New EvalBaseTab.FollowUpEval().validate(rs, Field("followupSQL"), Field("dbtab"), Field("oldEditID"), Field("tabID"))
                If Regex.IsMatch(result, "^(Update|Delete|Insert) ", RegexOptions.IgnoreCase) Then
                    rs.Open(BOSL.localsetting.QryCheckRW(result))
                    result = "OK: " & result
                End If
            Case "post"
                result = New EvalBaseTab.PostEval().validate(rs, Field("dbtab"), Field("oldEditID"))
            Case Else
                Fail(400, "do=followup|post")
                Return
        End Select
        Response.Write(result)
    End Sub
End Class

''' <summary>
''' QUATELIO/Default.aspx?do=menu&amp;mnuid=[&amp;pchk=] (the signed-in user's right on a menu), or
''' do=dateonly|monthonly|year|month|day|hour|minute&amp;d= (the calendar's SQL for the expression d,
''' and its value when d is a number), do=convertym|sqlconvertym&amp;y=&amp;m=, do=datetimeparse&amp;d=&amp;num=.
''' </summary>
Public Class QuatelioPage
    Inherits SitePage

    Protected Overrides Sub Run()
        Dim d As String = Field("d"), sql As String
        Response.ContentType = "text/plain; charset=utf-8"
        Select Case Field("do")
            Case "menu"
                If Not SignedIn() Then Return
                Dim msg As String = IIf(Field("pchk") = "", QUATELIO.Utils.checkmenupermission(NewRS()), QUATELIO.Utils.checkmenupermission(NewRS(), Field("pchk")))
                Response.Write(IIf(msg = "", "OK", msg))
                Return
            Case "dateonly" : sql = QUATELIO.GALRADEX.SQLDateOnly(d)
            Case "monthonly" : sql = QUATELIO.GALRADEX.SQLMonthOnly(d)
            Case "year" : sql = QUATELIO.GALRADEX.SQLYear(d)
            Case "month" : sql = QUATELIO.GALRADEX.SQLMonth(d)
            Case "day" : sql = QUATELIO.GALRADEX.SQLDay(d)
            Case "hour" : sql = QUATELIO.GALRADEX.SQLHour(d)
            Case "minute" : sql = QUATELIO.GALRADEX.SQLMinute(d)
            Case "convertym" : sql = QUATELIO.GALRADEX.ConvertYM(CInt(Val(Field("y"))), CInt(Val(Field("m"))))
            Case "sqlconvertym" : sql = QUATELIO.GALRADEX.SQLConvertYM(Field("y"), Field("m"))
            Case "datetimeparse" : sql = QUATELIO.GALRADEX.SQLDateTimeParse(d, CLng(Val(Field("num"))))
            Case Else
                Fail(400, "do=menu|dateonly|monthonly|year|month|day|hour|minute|convertym|sqlconvertym|datetimeparse")
                Return
        End Select
        If IsNumeric(d) Then sql = sql & " = " & BOSG.mdef.GetSQLVal(NewRS(), "Select " & sql)
        Response.Write(sql)
    End Sub
End Class
