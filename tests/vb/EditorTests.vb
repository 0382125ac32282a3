''' <summary>
''' Tests the editor's follow-up checks (FollowUpEval), its post-save checks (PostEval), the menu
''' rights check and the calendar SQL helpers against the test database. The shared constructor
''' loads EditorSeed.sql once for the class. Each helper builds a fresh request context from a query
''' string first, because the code under test reads request and session values from it. Some tests
''' run the SQL they get back and then read rows, so later assertions depend on the seed data and on
''' the earlier steps that changed it.
''' </summary>
Public Class EditorTests
    Shared Sub New()
        Db.Seed("EditorSeed.sql")
    End Sub

    ''' <summary>
    ''' Returns the message or SQL that validate gives for a save of dbtab, with a new context and a
    ''' closed recordset on the shared test connection; "" means nothing follows the save.
    ''' </summary>
    Private Shared Function FollowUp(ByVal query As String, ByVal dbtab As String, ByVal oldEditID As String, ByVal tabID As String, Optional ByVal pending As String = "") As String
        WebContext.NewContext(query)
        Return New EvalBaseTab.FollowUpEval().validate(Db.NewRS(), pending, dbtab, oldEditID, tabID)
    End Function

    <Fact>
    Public Sub FollowUpPerTable()
        ' A new shift with CopyStaff copies the staff of the shift's last earlier row.
        Assert.Equal("$WShiftStaff$FK$4$2", FollowUp("CopyStaff=1&Ca=A", "WShift", "", "4"))
        ' The same new shift with Ca=C yields nothing, so the copy depends on the Ca value as well
        ' as on CopyStaff.
        Assert.Equal("", FollowUp("CopyStaff=1&Ca=C", "WShift", "", "4"))
        Assert.Equal("", FollowUp("CopyStaff=0&Ca=A", "WShift", "", "4", "x"))
        ' backqrystr is URL-encoded and decodes to "tabindex=U1&FKVal0=3"; the resulting statement
        ' keeps user 101's default profile only for POS 5.
        Dim sql As String = FollowUp("backqrystr=tabindex%3DU1%26FKVal0%3D3&POS=5", "MD.Users", "101", "")
        Assert.Equal("Delete From MD.UserProfile Where U='101' And POS<>'5' And IsDefault=1", sql)
        ' With tabindex U2, and the table name written in another case, no statement comes back.
        Assert.Equal("", FollowUp("backqrystr=tabindex%3DU2&POS=5", "MD.USERS", "101", ""))
        ' The returned delete is run for real, so the count below reflects the seed rows minus the
        ' deleted ones.
        Db.Exec(sql)
        Assert.Equal("2", BOSG.mdef.GetSQLVal(Db.NewRS(), "Select Count(*) From MD.UserProfile Where U=101"))
        ' A new staff period closes the open ones of the same POS the day before it starts.
        sql = FollowUp("dateFrom=7/12/2026&backqrystr=FKVal0%3D5", "STAFF2POS", "", "4")
        ' The close date is the day before dateFrom, and row 4 (the tab's own row) is excluded.
        ' Packed, 7/12/2026 is 50*35942400 + 12*2764800 + 7*86400 = 1830902400, and 6/12/2026 is
        ' 1830816000.
        Assert.Equal("Update Staff2POS Set dateTo=" & BOSL.localsetting.DateParse("6/12/2026") & " Where DateTo>=" & BOSL.localsetting.DateParse("7/12/2026") & " And FK='5' And I<>4", sql)
        Db.Exec(sql)
        ' After the update, row 1 holds the new end date, rows 2 and 3 keep their seed values, and
        ' row 4 stays open.
        Assert.Equal("1:" & BOSL.localsetting.DateParse("6/12/2026") & ",2:1830506400,3:1832054400,4:", BOSG.mdef.GetSQLVal(Db.NewRS(), "Select string_agg(I || ':' || Coalesce(dateTo::text, ''), ',' Order By I) From Staff2POS"))
        ' With an old edit ID (an existing row being edited), no update is produced.
        Assert.Equal("", FollowUp("dateFrom=7/12/2026", "STAFF2POS", "4", "4"))
    End Sub

    <Fact>
    Public Sub ExpiredCardsAreRefused()
        Const expired As String = "Thẻ đã hết hạn sử dụng. Không được phép thay đổi thông tin!"
        ' Card 1 is refused by both the follow-up check and the post-save check, while cards 2 and
        ' 3 pass.
        Assert.Equal(expired, FollowUp("", "S212.S3CARD", "1", "1"))
        Assert.Equal("", FollowUp("", "S212.S3CARD", "2", "2"))
        Assert.Equal("", FollowUp("", "S212.S3CARD", "3", "3"))
        Assert.Equal(expired, New EvalBaseTab.PostEval().validate(Db.NewRS(), "S212.S3CARD", "1"))
        Assert.Equal("", New EvalBaseTab.PostEval().validate(Db.NewRS(), "S212.S3CARD", "2"))
    End Sub

    <Fact>
    Public Sub PostSaveChecks()
        WebContext.NewContext()
        ' VB strings have no escapes, so each "\n" here is a literal backslash followed by n in
        ' the expected warning.
        Assert.Equal("Warning: Shortcut [F2] is duplicated at menu items: \n - Sales report \n - Pumps ", New EvalBaseTab.PostEval().validate(Db.NewRS(), "MD.MENUITEM", "1"))
        WebContext.NewContext("backqrystr=FKVal0%3D1")
        ' The check returns "" but updates CFD1 as a side effect, which the two reads below
        ' confirm.
        Assert.Equal("", New EvalBaseTab.PostEval().validate(Db.NewRS(), "CFD2", "1"))
        Assert.Equal("15.0000", BOSG.mdef.GetSQLVal(Db.NewRS(), "Select QTY From CFD1 Where I=1"))
        Assert.Equal("5.0000", BOSG.mdef.GetSQLVal(Db.NewRS(), "Select QTY From CFD1 Where I=2"))
    End Sub

    ''' <summary>
    ''' Signs in user 101, then runs the rights check, either on mnuid alone or also on the request
    ''' value named by pchk.
    ''' </summary>
    Private Shared Function Menu(ByVal query As String, Optional ByVal pchk As String = Nothing) As String
        WebContext.NewContext(query).Session("U_ID") = 101
        Return IIf(pchk Is Nothing, QUATELIO.Utils.checkmenupermission(Db.NewRS()), QUATELIO.Utils.checkmenupermission(Db.NewRS(), pchk))
    End Function

    <Fact>
    Public Sub MenuRightsInBothForms()
        Assert.Equal("", Menu("mnuid=RPT01"))
        Assert.Equal("NO PERMISSION ON THIS MENU!", Menu("mnuid=ADM"))
        ' A quote in mnuid does not widen the match and is refused like any unknown menu.
        Assert.Equal("NO PERMISSION ON THIS MENU!", Menu("mnuid=RPT01' Or '1'='1"))
        Assert.Equal("", Menu("mnuid=RPT01&ID=SALES", "ID"))
        ' The three refusals differ: a plain refusal for an unknown menu, "(2)" for an ID value
        ' the menu does not allow, and "(Wrong Spec)" for CAL with an ID.
        Assert.Equal("NO PERMISSION ON THIS MENU (2)!", Menu("mnuid=RPT01&ID=COST", "ID"))
        Assert.Equal("NO PERMISSION ON THIS MENU (Wrong Spec)!", Menu("mnuid=CAL&ID=SALES", "ID"))
        Assert.Equal("NO PERMISSION ON THIS MENU!", Menu("mnuid=ADM&ID=x", "ID"))
    End Sub

    <Fact>
    Public Sub CalendarSqlGivesThePartsOfAStoredDate()
        ' WShift 4 opened 05/12/2026 14:30.
        Dim parts As String = BOSG.mdef.GetSQLVal(Db.NewRS(), "Select " & QUATELIO.GALRADEX.SQLYear("WDate") & " || '-' || " & QUATELIO.GALRADEX.SQLMonth("WDate") & " || '-' || " & QUATELIO.GALRADEX.SQLDay("WDate") & " || ' ' || " & QUATELIO.GALRADEX.SQLHour("WDate") & " || ':' || " & QUATELIO.GALRADEX.SQLMinute("WDate") & " From WShift Where I=4")
        ' The SQL parts come back unpadded, so day 5 reads "5" and not "05".
        Assert.Equal("2026-12-5 14:30", parts)
        Assert.Equal(CStr(BOSL.localsetting.DateParse("5/12/2026")), BOSG.mdef.GetSQLVal(Db.NewRS(), "Select " & QUATELIO.GALRADEX.SQLDateOnly("WDate") & " From WShift Where I=4"))
        ' SQLMonthOnly keeps the year and month with day 0. The packed date of 1/12/2026 includes
        ' one day of 86400 seconds, so it is that value minus 86400.
        Assert.Equal(CStr(BOSL.localsetting.DateParse("1/12/2026") - 86400), BOSG.mdef.GetSQLVal(Db.NewRS(), "Select " & QUATELIO.GALRADEX.SQLMonthOnly("WDate") & " From WShift Where I=4"))
        ' SQLConvertYM plus 5 days is 5/12/2026 at 00:00, so shift 4 at 14:30 that day counts.
        Assert.Equal("1", BOSG.mdef.GetSQLVal(Db.NewRS(), "Select Count(*) From WShift Where WDate>=" & QUATELIO.GALRADEX.SQLConvertYM("2026", "12") & " + 5*86400"))
        ' (1977-1976)*35942400 + 2*2764800 = 41472000.
        Assert.Equal("41472000", QUATELIO.GALRADEX.ConvertYM(1977, 2))
        ' 60*35942400 + 2764800 = 2159308800, which is above the Int32 maximum, so the packed
        ' value needs a Long.
        Assert.Equal("2159308800", QUATELIO.GALRADEX.ConvertYM(2036, 1))
        WebContext.NewContext("from=5/12/2026 14:30")
        ' 5/12/2026 14:30 packs to 1830729600 + 14*3600 + 30*60 = 1830781800, and the result is
        ' that value minus the 1800 passed in.
        Assert.Equal(1830781800L - 1800, QUATELIO.GALRADEX.SQLDateTimeParse("[^from]", 1800))
    End Sub
End Class
