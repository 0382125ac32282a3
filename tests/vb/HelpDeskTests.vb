' Tests the help desk: the desk grid's filters, order and paging, the day-grouped calendar, the
' issue panel and the issue history. The shared constructor loads HelpDeskSeed.sql once for the
' class. Every screen is built for user 101 with the key "key". Action and history links carry
' tokens that Common.aytosdecode reads back with that same key.
Imports IXLEFEN

Public Class HelpDeskTests
    Shared Sub New()
        Db.Seed("HelpDeskSeed.sql")
    End Sub

    ' The desk screen as the page runs it for user 101 (an).
    Private Shared Function Grid(ByVal query As String, Optional ByRef ctx As HttpContext = Nothing) As String
        ' ctx is ByRef, so the caller gets the context that was built. Passing it back in builds
        ' the next request on that context, as the two paging calls below do.
        ctx = WebContext.NewContext(query, ctx)
        ' ListPool runs before InSidePool, the order in which the page calls them.
        Dim desk As New TaskPool(Db.NewRS(), ctx.Request("pool"), "", "101", "key")
        desk.ListPool()
        Return desk.InSidePool("", "", "")
    End Function

    <Fact>
    Public Sub DeskGridFiltersOrdersAndPages()
        Dim html As String = Grid("pool=HD1&status=2")
        Assert.Contains("IS-002", html)
        Assert.DoesNotContain("IS-001", html)
        html = Grid("pool=HD1&category=1")
        Assert.Contains("IS-001", html)
        Assert.DoesNotContain("IS-002", html)
        ' With userpos=5, category 1 takes in IS-004 but still leaves out IS-002.
        html = Grid("pool=HD1&category=1&userpos=5")
        Assert.Contains("IS-004", html)
        Assert.DoesNotContain("IS-002", html)
        html = Grid("pool=HD1&userid=n")
        Assert.Contains("IS-001", html)
        Assert.Contains("IS-002", html)
        ' Quotes in filter values are written as &#39; in the input fields and as %27 in the list
        ' links.
        html = Grid("pool=HD1&searchstr=Pump's&userid=O'Hara")
        Assert.Contains("value=""Pump&#39;s""", html)
        Assert.Contains("value='O&#39;Hara'", html)
        Assert.Contains("&searchstr=Pump%27s'", New TaskPool(Db.NewRS(), "HD1", "", "101", "key").ListPool())
        ' LEAKS finds "Pump 3 leaks", so the search ignores case.
        html = Grid("pool=HD1&searchstr=LEAKS")
        Assert.Contains("IS-001", html)
        Assert.DoesNotContain("IS-004", html)
        Dim ctx As HttpContext = Nothing
        html = Grid("pool=HD1&order=c&pagesize=2", ctx)
        ' Four matching rows with two per page make two pages, and order=c puts IS-001 before
        ' IS-002.
        Assert.Contains("4 rows", html)
        Assert.True(html.IndexOf("IS-001") < html.IndexOf("IS-002"))
        html = Grid("pool=HD1&order=c&pagesize=2&page=2", ctx)
        ' Row numbers continue across pages, so page 2 starts at 3, and the current page number is
        ' shown in bold.
        Assert.Contains("<td>3<td>", html)
        Assert.Contains("IS-003", html)
        Assert.Contains("IS-004", html)
        Assert.DoesNotContain("IS-002", html)
        Assert.Contains("<b>2</b>", html)
    End Sub

    <Fact>
    Public Sub DeskGridShowsAStatusOutsideTheListAsBlank()
        Dim html As String = Grid("pool=HD1")
        ' The status cell of this row is empty because its status has no entry in the list.
        Assert.Contains("Pump 5 display<td>Pump fault<td><td>1<td>binh<td><td>", html)
        Assert.Contains("Hoàn thành", html)
        ' Dates show as dd/MM/yy HH:mm, and & in titles is written as &amp;.
        Assert.Contains(">IS-003</a><td>03/12/26 11:00<td>Printer &amp; scanner jam", html)
    End Sub

    <Fact>
    Public Sub CalendarGroupsTheRangeByDay()
        WebContext.NewContext()
        ' Pool "-1" with the range 5/12/2026 to 7/12/2026 groups the entries under a heading for
        ' each day. Entries outside the range are left out.
        Dim html As String = New TaskPool(Db.NewRS(), "-1", "", "101", "key").deskCalendar("5/12/2026", "7/12/2026")
        Assert.True(html.IndexOf("<b>05/12/2026</b>") < html.IndexOf("Visit the station"))
        Assert.Contains("10:00 - 11:00</a><td>IS-001<td>an<td>Visit the station<td>Confirmed", html)
        ' An entry with no end time shows "14:30 - ".
        Assert.Contains("14:30 - </a><td>IS-001<td>binh<td>Replace nozzle<td>Pending", html)
        Assert.True(html.IndexOf("<b>07/12/2026</b>") < html.IndexOf("Check again &amp; sign"))
        Assert.DoesNotContain("Out of range", html)
    End Sub

    <Fact>
    Public Sub IssuePanelShowsStatusAttachmentsAndTheDesksActions()
        WebContext.NewContext()
        Dim html As String = New IssueConsole(Db.NewRS(), "1", "HD1", "", "101", "key", "tok").Render()
        Assert.Contains("Status:<br><b>1 - Chưa có owner</b>", html)
        Assert.Contains("IS-001 /Pump 3 leaks", html)
        Assert.Contains("Company: <b>C01/Station 12</b>", html)
        Assert.Contains("subfolder=2026&filename=@", html)
        Assert.Contains("Photo of pump 3", html)
        ' For an issue in status 1, the desk offers taking the issue and routing it, but not a
        ' solution.
        Assert.Contains("'RECV')"">Nhận xử lý (Me)</a>", html)
        Assert.Contains("'ROUTING')"">Chuyển tiếp/Phân loại</a>", html)
        Assert.DoesNotContain("'SOLUTION'", html)
        Assert.Contains("viewhist('tok')", html)
        Assert.Contains("Reported by the shift", html)
        Dim token As String = Regex.Match(html, "iProcess\('([^']+)', 'RECV'").Groups(1).Value
        ' The action token decodes to "issue;pool;action".
        Assert.Equal("1;HD1;RECV", Common.aytosdecode(token, "key"))
        Assert.Contains("2 - Đang xử lý", New IssueConsole(Db.NewRS(), "2", "HD1", "", "101", "key", "tok").Render())
    End Sub

    <Fact>
    Public Sub IssuePanelOfAnIssueWithoutCategory()
        WebContext.NewContext()
        Dim html As String = New IssueConsole(Db.NewRS(), "5", "HD1", "", "101", "key", "tok").Render()
        Assert.Contains("Unsorted note", html)
        ' Issue 5 has no category, and its panel still renders without any exception text.
        Assert.DoesNotContain("Exception", html)
    End Sub

    <Fact>
    Public Sub HistoryListsTheLogsWithLinks()
        WebContext.NewContext()
        Dim html As String = New IssueHistoryView(Db.NewRS(), "1", "HD1", "", "101", "key").render(False)
        ' Logs are listed oldest first, so the creation entry comes before the take-over.
        Assert.True(html.IndexOf("Tạo mới") < html.IndexOf("Nhận xử lý"))
        Assert.Contains("<td>an<td>IT desk<td>01/12/26 09:00<td>Reported by the shift", html)
        ' A log with no group shows N/A.
        Assert.Contains("<td>binh<td>N/A<td>02/12/26 10:00<td>Taken", html)
        Dim token As String = Regex.Match(html, "viewhistdetails\('([^']+)'").Groups(1).Value
        ' The history token decodes to "log;issue;pool".
        Assert.Equal("11;1;HD1", Common.aytosdecode(token, "key"))
        ' render(True) leaves out the detail links.
        Assert.DoesNotContain("viewhistdetails", New IssueHistoryView(Db.NewRS(), "1", "HD1", "", "101", "key").render(True))
        Assert.Contains("Frozen at noon", New IssueHistoryView(Db.NewRS(), "2", "HD1", "", "101", "key").render(False))
        ' An issue with no logs renders only the "No history." line.
        Assert.Equal("<p>No history.", New IssueHistoryView(Db.NewRS(), "3", "HD1", "", "101", "key").render(False))
    End Sub
End Class
