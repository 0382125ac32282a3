Imports Microsoft.VisualBasic.Strings
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports BosBase
Imports dbsys
Imports BOSL
Imports BOSL.databasesys
Imports BOSL.localsetting
Imports dbtabs
Imports BOSG.mdef
Imports BOSG

''' <summary>
''' Builds the HTML fragments of an issue-pool web page: a tab bar of the pools linked to the
''' current user, a filter form with a paged, sortable grid of the issues matched by the chosen
''' pool's rules, and a day-grouped listing of calendar entries. The constructor wraps the passed
''' recordset in a paging reader (mRS, page size 100) and also keeps it raw (miRS) for small lookups
''' and dropdowns. ListPool settles which pool is selected when none was requested, writing mPool
''' and firstPool, so it should run before InSidePool or deskCalendar on the same instance. Both
''' listings join issues to pool rules through the shared c_issues_fetch fragment, and every filter
''' is read straight from the current HTTP request.
''' </summary>
Public Class TaskPool
    ''' <summary>
    ''' Begins with a derived table named Pulled and ends with its On clause, so it must follow
    ''' "Inner Join", and callers replace [=WHERE] with a pool filter or with nothing. A null
    ''' Category, Company or VuViec in a rule matches any issue, while the support-level test is
    ''' skipped when the issue's SLevel is null. An issue passes the priority test when its priority
    ''' lies within PriorityFrom..PriorityTo or is null.
    ''' </summary>
    Private Const c_issues_fetch As String = "(Select Pool.I, SupportLevel, PriorityFrom, PriorityTo, P2Category.Category, P2Company.Company, P2VuViec.VuViec From Pool Inner Join P2Category On Pool.I=P2Category.FK Inner Join P2Company On Pool.I=P2Company.FK Inner Join P2vuViec On Pool.I=P2VuViec.FK [=WHERE]) Pulled On (Issue.Category=Pulled.Category Or Pulled.Category Is Null) And (Users.Company=Pulled.Company Or Pulled.Company Is Null) And (Issue.VuViec=Pulled.VuViec Or Pulled.VuViec Is Null) And (Issue.SLevel=Pulled.SupportLevel Or Issue.SLevel Is Null) And (Issue.Priority>=Pulled.PriorityFrom And Issue.Priority<=Pulled.PriorityTo Or Issue.Priority Is Null) "
    Private Const c_Pagesize = 100
    ''' <summary>
    ''' Grid header captions, taken by result column position in the header loop of InSidePool.
    ''' </summary>
    Private colnames() As String = New String() {"Số", "Ngày giờ", "Tiêu đề", "Hạng mục", "Part/Ref", "Ưu tiên", "User tạo", "Owner", "Trạng thái"}
    Protected mRS As DBReaderBase
    Protected miRS As ADODB.Recordset
    Private mPool, mSystemId, mUserID As String
    Private mHashKey As String
    Private myPoolsCnt As Int32
    Public firstPool As String
    ''' <summary>
    ''' Request(item) searches query string, form, cookies and server variables; a missing key gives
    ''' Nothing, which VB compares as equal to "".
    ''' </summary>
    Private Function frmitem(ByRef item As String) As String
        frmitem = HttpContext.Current.Request(item)
    End Function
    ''' <summary>
    ''' Val reads only the leading numeric part and CLng rounds it, so the result is a plain integer
    ''' string: "12abc" gives "12", "abc" gives "0", "2.5" gives "2". Values beyond the Long range
    ''' throw.
    ''' </summary>
    Private Shared Function sqlNum(ByVal value As String) As String
        sqlNum = CStr(CLng(Val(value)))
    End Function
    ''' <summary>
    ''' The same recordset is held twice: wrapped by DBGet with page size 100 for listings, and raw
    ''' for single lookups and dropdown queries.
    ''' </summary>
    Public Sub New(ByRef iRS As Object, ByRef pool As String, ByRef SystemID As String, ByVal UserID As String, ByRef HashKey As String)
        miRS = iRS
        mRS = New DBGet(iRS, c_Pagesize)
        mPool = pool
        mSystemId = SystemID
        mUserID = UserID
        mHashKey = HashKey
    End Sub
    Public Function ListPool() As String
        Dim curPool As String
        Dim strRes As String
        ' Pools linked to the user, ordered by code; with no rows the function returns "-1"
        ' instead of HTML.
        mRS.Open("Select Pool.C, Pool.N, P2User.defaultPool From Pool Inner Join P2User On Pool.I=P2User.FK Where P2User.U=" & mUserID & " Order By Pool.C")
        If mRS.EOF Then
            ListPool = "-1"
            Exit Function
        End If
        strRes = "<div class='editchildhdr'>"
        myPoolsCnt = 0
        Do While Not mRS.EOF
            myPoolsCnt = myPoolsCnt + 1
            curPool = mRS.rsvalue("C")
            ' The highlighted tab is the requested pool, or, when none was requested, the first
            ' row whose defaultPool is not null. mPool is set on that row, so later rows can no
            ' longer meet the empty case. Example: no request, rows A (null), B (1), C (1) gives B
            ' highlighted, firstPool = B, and C as an ordinary link.
            If mPool = curPool OrElse (mPool = "" AndAlso Not IsDBNull(mRS.rsvalue("defaultPool"))) Then
                'pool được chọn
                strRes = strRes & "<a class='elmtaba'"
                If mPool = "" Then firstPool = curPool
                mpool = curPool
            Else
                strRes = strRes & "<a class='editchildlink'"
            End If
            ' Each tab link carries the current status and search text, URL-encoded, so switching
            ' pools keeps those filters.
            strRes = strRes & " href='?pool=" & curPool & "&status=" & HttpUtility.UrlEncode(frmitem("status")) & "&searchstr=" & HttpUtility.UrlEncode(frmitem("searchstr")) & "'>" & mRS.rsvalue("N") & "</a>"
            mRS.MoveNext()
        Loop
        ' Appends a calendar tab using pool -1; it is highlighted when -1 was requested or no pool
        ' could be chosen, and then firstPool becomes "-1".
        If myPoolsCnt > 0 Then
            If mPool = "" OrElse mPool = "-1" Then
                strRes = strRes & "<a class='elmtaba'"
                firstPool = "-1"
            Else
                strRes = strRes & "<a class='editchildlink'"
            End If
            strRes = strRes & " href='?pool=-1'>Xem lịch</a>"
        End If
        strRes = strRes & "</div>"
        ListPool = strRes
    End Function
    Public Function InSidePool(ByRef fromDate As String, ByRef toDate As String, ByVal _status As String) As String
        Dim sBld As New StringBuilder 'System.Text.StringBuilder
        Dim i As Int32
        Dim sql As String
        Dim istart, j, k As Int32
        Dim orderCol As String
        Dim pageno, pagesize, totrow, lrow, startrec As Int32
        Dim Status() As String
        Dim wherestr, Priories As String
        Dim iend As Int32
        Priories = ""
        ' Priority dropdown values are built as "||k" pieces over the pool's range, the leading
        ' empty piece giving an "all" choice: PriorityFrom 2 and PriorityTo 4 give "||2||3||4".
        ' Without a pool the range 1..5 is used.
        If mPool <> "" Then
            miRS.Open("Select PriorityFrom, PriorityTo From Pool where C='" & Replace(mPool, "'", "''") & "'")
            istart = CInt(miRS.Fields("PriorityFrom").Value)
            iend = CInt(miRS.Fields("PriorityTo").Value)
            For k = istart To iend
                Priories = Priories & "||" & k
            Next
            miRS.Close()
        Else
            Priories = "||1||2||3||4||5"
        End If
        ' Filter form; current values are echoed HTML-encoded, the status choice prefers the
        ' _status argument over the request, and categories are limited to the pool's rules, where
        ' a rule with null category links every category.
        sBld.Append("<form name='bosfrm'><table><tr><td>Search: <td colspan=2><input name='searchstr' size=40 value=""" & HttpUtility.HtmlEncode(frmitem("searchstr")) & """ onkeypress=""fsubmit(event)""> <font color='#999999'>(tiêu đề, nội dung, keywords, URL)</font><td align=right>&nbsp; /User tạo (ID/Name): <input name='userid' size=12 value='" & HttpUtility.HtmlEncode(frmitem("userid")) & "' onkeypress=""fsubmit(event)""> &nbsp; /Cửa hàng/kho: " & UISelect("userpos", miRS, "Select I, C + ' - ' + N From POS Order By C", frmitem("userpos"), "", 0, " onkeyPress=""nfocus(event, 'fromDate');""", "'document.bosfrm.submit()'") & "<tr><td>Từ ngày: <td>" & UIDate("fromDate", fromDate, " onkeyPress=""nfocus(event, 'toDate');""", "cfocus(\'toDate\');") & "đến ngày: " & UIDate("toDate", toDate, " onkeyPress=""nfocus(event, 'category');""", "cfocus(\'category\');") & "<td>Hạng mục: <td>" & UISelect("category", miRS, "Select Distinct Category.I, Category.C + ' - ' + Category.N, Category.C From Category Inner Join P2Category On (Category.I=P2Category.Category Or P2Category.Category Is Null) Inner Join Pool On FK=Pool.I Where Pool.C='" & Replace(mPool, "'", "''") & "' Order By Category.C", frmitem("category"), "$$", 0, " onkeyPress=""nfocus(event, 'priority');""", "") & "<tr><td>Mức ưu tiên: <td>" & UISelectStr("priority", Priories, Priories, frmitem("priority"), " onkeyPress=""nfocus(event, 'vuviec');""", "") & "<td>Vụ việc: <td>" & UISelect("vuviec", miRS, "Select I, C + ' - ' + N From VuViec Where VStatus=1 Order By C", frmitem("vuviec"), "$$", 0, " onkeyPress=""nfocus(event, 'recvuser');""", "") & "<tr><td>Owner:<td>" & UISelect("recvuser", miRS, "Select Distinct I, C + ' - ' + N, C From MD.Users Inner Join v_IssueRECV On Users.I=RecvUserID Order By Users.C", frmitem("recvuser"), "$$", 0, " onkeyPress=""nfocus(event, 'status');""", "") & "<td>Trạng thái: <td>" & UISelectStr("status", "||1||2||3||7||9||-9", "||1 - Chưa có owner||2 - Đang xử lý||3 - Hoàn thành||7 - Re-opened||9 - Treo||-9 - Hủy", IIf(_status <> "", _status, frmitem("status")), "onkeypress=""fsubmit(event)""", "") & "&nbsp; <img src='../img/Go.gif' id='goimg' class='imggo' onClick='document.bosfrm.submit()' Title = 'Ctrl-Enter'>" & inputHiddenVal("pool", mPool) & "</table></form>")

        ' With no search text and no pool only the form is returned, without running the issue
        ' query.
        If frmitem("searchstr") = "" And mPool = "" Then
            InSidePool = sBld.ToString
            sBld = Nothing
            Exit Function
        End If
        ' Issues with their owner (left join, so issues without an owner stay), category name and
        ' creator, kept only when they match a rule of the current pool.
        sql = "Select Issue.I, Issue.C, Issue.D, Issue.N, Category.N As CatName, PartNumber, Priority, U_Login, RecvU, iStatus From Issue Left Join v_IssueRECV Log1 On Issue.I=Log1.FK Inner Join Category On Issue.Category=Category.I Inner Join MD.Users On U_Login=Users.C Inner Join " & Replace(c_issues_fetch, "[=WHERE]", "Where Pool.C='" & Replace(mPool, "'", "''") & "'", 1)
        wherestr = ""
        If fromDate <> "" Then
            wherestr = wherestr & " And Issue.D>=" & LocalSetting.DateParse(fromDate)
        End If
        If toDate <> "" Then
            ' Dates are held as seconds, so adding 86399 makes toDate include its whole last day.
            wherestr = wherestr & " And Issue.D<=" & LocalSetting.DateParse(toDate) + CLng(86399)
        End If

        If frmitem("category") <> "" Then
            wherestr = wherestr & " And Issue.Category=" & sqlNum(frmitem("category"))
        End If
        If frmitem("vuviec") <> "" Then
            wherestr = wherestr & " And Issue.vuviec=" & sqlNum(frmitem("vuviec"))
        End If
        If frmitem("priority") <> "" Then
            wherestr = wherestr & " And Issue.priority=" & sqlNum(frmitem("priority"))
        End If

        If frmitem("userid") <> "" Then
            wherestr = wherestr & " And (" & SQLInStr("Issue.U_Login", frmitem("userid")) & " Or Issue.U_Login In (Select C From MD.Users Where " & SQLInStr("N", frmitem("userid")) & "))"
        End If
        If frmitem("userpos") <> "" Then
            wherestr = wherestr & "And Issue.U_Login In (Select Users.C From MD.Users Where POS=" & sqlNum(frmitem("userpos")) & ")"
        End If
        If frmitem("recvuser") <> "" Then
            wherestr = wherestr & " And Issue.I In (Select FK From v_IssueRECV Where recvUserID=" & sqlNum(frmitem("recvuser")) & ")"
        End If
        ' Status 1 ("no owner") is tested as having no row in v_IssueRECV rather than by iStatus;
        ' a _status argument alone applies the same filter.
        If frmitem("status") <> "" Then
            If frmitem("status") = "1" Then
                wherestr = wherestr & " And Issue.I Not In (Select FK From v_IssueRECV)"
            Else
                wherestr = wherestr & " And Issue.iStatus=" & sqlNum(frmitem("status"))
            End If
        ElseIf _status <> "" Then
            wherestr = wherestr & " And Issue.I Not In (Select FK From v_IssueRECV)"
        End If


        ' Every condition was added with a leading " And"; only the first is turned into "Where",
        ' e.g. " And Issue.D>=5 And Issue.Category=3" becomes "Where Issue.D>=5 And
        ' Issue.Category=3".
        If wherestr <> "" Then wherestr = Replace(wherestr, " And", "Where", 1, 1, CompareMethod.Text)
        If frmitem("searchstr") <> "" Then BuildSearchQry(wherestr, "C^N^Keywords^URL", "", "Issue", frmitem("searchstr"))

        orderCol = IIf(frmitem("order") <> "", frmitem("order"), "D desc")
        ' The sort value goes into SQL as text, so it must be a single word or dotted name
        ' optionally followed by " desc"; anything else falls back to newest first.
        If Not Regex.IsMatch(orderCol, "^[\w\.]+( desc)?$", RegexOptions.IgnoreCase) Then orderCol = "D desc"

        sql = sql & wherestr & " Order By " & orderCol
        ' Page size comes from the request and is capped at 1000; a non-numeric value makes CInt
        ' throw.
        If frmitem("pagesize") = "" Then
            pagesize = c_Pagesize
        Else
            pagesize = CInt(frmitem("pagesize"))
            If pagesize > 1000 Then pagesize = 1000
        End If
        If frmitem("page") = "" Then
            pageno = 1
        Else
            pageno = CInt(frmitem("page"))
        End If
        ' Beyond page 1 the reader is opened with a row limit just large enough to reach the page:
        ' page 3 of size 100 gives lrow 300 and startrec 200, so rows 201 to 300 are shown. Page 1
        ' opens without an explicit limit.
        If pageno > 1 Then
            lrow = pagesize * pageno
        Else
            lrow = -1
        End If
        startrec = (pageno - 1) * pagesize

        If lrow = -1 Then
            mRS.Open(sql)
        Else
            mRS.Open(sql, lrow)
        End If
        sBld.Append("<TABLE cellSpacing=1 cellPadding=2><THEAD><tr class='gridhdr'><td></td>")
        For i = 1 To mRS.colCount
            sBld.Append("<td noWrap>" & colnames(i - 1))
            sBld.Append("<a href=""?" & mdef.getQueryStringLess("order") & "&order=" & System.Web.HttpContext.Current.Server.UrlEncode(mRS.Name(i)))
            ' The header link toggles direction: a column sorted ascending links to its " desc"
            ' form with the Up image, a column sorted descending links to ascending with the
            ' selected-down image.
            If LCase(orderCol) = LCase(mRS.Name(i)) Then
                sBld.Append(" desc""><img src='../img/Up.gif'")
            ElseIf LCase(orderCol) = LCase(mRS.Name(i)) & " desc" Then
                sBld.Append("""><img src='../img/downSel.gif'")
            Else
                sBld.Append("""><img src='../img/down.gif'")
            End If
            sBld.Append(" border=0 class='imggo'></a>")
            sBld.Append("</td>")
        Next
        ' The total count is measured only on page 1 and stored in the session; later pages reuse
        ' that stored value for the navigation bar.
        If pageno = 1 Then
            totrow = CInt(mRS.rowCount) + 1
            HttpContext.Current.Session("ixlefenPool_iRecordCount") = totrow
        Else
            totrow = CInt(HttpContext.Current.Session("ixlefenPool_iRecordCount"))
        End If
        If Not mRS.EOF Then mRS.Move(startrec)

        i = startrec
        ' Status codes and labels share positions after the split: iStatus 3 stops the search at k
        ' = 3 and shows "Hoàn thành". An unknown code ends the loop at k = 6, which selects the
        ' empty last label.
        Status = Split("||7||2||3||9||-9", "||")
        Do While Not mRS.EOF() And i < startrec + pagesize
            i = i + 1
            ' Row numbers continue across pages because i starts at startrec; even rows are
            ' shaded.
            sBld.Append("<tr" & IIf(i Mod 2 = 0, " bgcolor='#E6e6e0'", "") & "><td>" & i)
            ' The issue link passes "id;pool" encoded with the hash key to the navi script instead
            ' of the raw id.
            sBld.Append("<td><a href=""javascript:navi('" & Common.aytosencode(CStr(mRS.rsvalue(0) & ";" & mPool), mHashKey) & "');"">" & HttpUtility.HtmlEncode(mdef.StrNull(mRS.rsvalue(1))) & "</a>")
            sBld.Append("<td>" & DateTimeShortVN(mRS.rsvalue(2)))
            For j = 3 To mRS.colCount - 1
                sBld.Append("<td>" & HttpUtility.HtmlEncode(mdef.StrNull(mRS.rsvalue(j))))
            Next
            sBld.Append("<td>")
            If Not IsDBNull(mRS.rsvalue("iStatus")) Then
                For k = 1 To UBound(Status)
                    If mRS.rsvalue("iStatus") = Status(k) Then Exit For
                Next
                sBld.Append(Split("||Re-opened||Đang xử lý||Hoàn thành||Treo||Hủy||", "||")(k))
            End If
            mRS.MoveNext()
        Loop
        sBld.Append("</table>")
        sBld.Append(mdef.pageNavigate(totrow, pagesize, pageno))
        InSidePool = sBld.ToString
        sBld = Nothing
    End Function
    Public Function deskCalendar(ByRef fromCal As String, ByRef toCal As String) As String
        Dim i As Int32
        Dim sBld As New StringBuilder ' System.Text.StringBuilder
        Dim sToTime, curperson As String
        Dim stext As String
        Dim startMark, curPoint As Int64
        sBld.Append("<br><form name='bosfrm'><table><tr><td>Từ ngày: <td>" & UIDate("fromCal", fromCal, " onkeyPress=""nfocus(event, 'toCal');""", "cfocus(\'toCal\');") & "đến ngày: " & UIDate("toCal", toCal, " onkeyPress=""if(isEnterOnly(event)){this.value=dateprompt(this);document.bosfrm.submit()}""", "document.bosfrm.submit()") & "&nbsp; <img src='../img/Go.gif' id='goimg' class='imggo' onClick='document.bosfrm.submit()' Title = 'Ctrl-Enter'>" & inputHiddenVal("pool", mPool) & "</table></form>")
        sBld.Append("<br><table cellpadding=5 cellspacing=0><tr style='font-weight:bold;color:#999999'><td><td>Issue<td>User<td>Ghi chú ...<td>Status")

        ' Entries in the date range for issues matching the rules of any pool linked to the user,
        ' with no single-pool filter; Distinct removes repeats when one issue matches several
        ' rules.
        mRS.Open("Select Distinct CAL.I, CalDate, Date2, CalText, Issue.C As IssueID, Users.C As UserID, CalStatus From CAL Left Join MD.Users On UserID=Users.I Inner Join Issue On FK=Issue.I Inner Join " & Replace(c_issues_fetch, "[=WHERE]", "") & "Inner Join P2User On Pulled.I=P2User.FK Where CalDate>=" & LocalSetting.DateParse(fromCal) & " And CalDate<=" & LocalSetting.DateParse(toCal) + CLng(86399) & " And P2User.U=" & mUserID & " Order By CalDate")
        Do While Not mRS.EOF()
            i = i + 1
            curPoint = mRS.rsvalue("CalDate")
            ' Rows come ordered by CalDate, so a date header is written whenever the day start
            ' changes, e.g. CalDate 90000 has day start 86400 and time 3600. startMark begins at
            ' 0, so the spacer row appears only between days.
            If startMark <> curPoint - (curPoint Mod 86400) Then
                If startMark <> 0 Then sBld.Append("<tr><td colspan=5>&nbsp;")
                startMark = curPoint - (curPoint Mod 86400)
                sBld.Append("<tr><td colspan=5 style='border-bottom:1px solid #222'><b>" & LocalSetting.DateStrVN(startMark) & "</b>")
            End If
            If i Mod 2 = 0 Then
                sBld.Append("<tr class='basetabol' style='vertical-align:top'>")
            Else
                sBld.Append("<tr style='vertical-align:top'>")
            End If
            If Not IsDBNull(mRS.rsvalue("Date2")) Then
                sToTime = LocalSetting.TimeStr(mRS.rsvalue("Date2") Mod 86400)
            Else
                sToTime = ""
            End If
            sBld.Append("<td nowrap><a href=""javascript:editdeskcalendar('" & mRS.rsvalue("I") & "')"">" & LocalSetting.TimeStr(curPoint Mod 86400) & " - " & sToTime & "</a>")
            sBld.Append("<td>" & HttpUtility.HtmlEncode(mdef.StrNull(mRS.rsvalue("IssueID"))))
            sBld.Append("<td>" & HttpUtility.HtmlEncode(mdef.StrNull(mRS.rsvalue("UserID"))))
            ' Note text is decompressed, and only its first 400 characters are shown, HTML-encoded
            ' with line breaks kept; longer text gets an ellipsis.
            stext = AyDeCompress(StrNull(mRS.rsvalue("CalText")))
            sBld.Append("<td>" & Replace(HttpUtility.HtmlEncode(Left(stext, 400)), vbCrLf, "<br>"))
            If Len(stext) > 400 Then sBld.Append(" ....")
            sBld.Append("<td>") : If Not IsDBNull(mRS.rsvalue("CalStatus")) Then
                curperson = mRS.rsvalue("CalStatus").ToString
                ' Calendar status codes 1, 2 and 3 get labels; any other value leaves the cell
                ' empty.
                Select Case curperson
                    Case "1"
                        sBld.Append("Confirmed")
                    Case "2"
                        sBld.Append("Pending")
                    Case "3"
                        sBld.Append("Canceled")
                End Select
            End If
            mRS.MoveNext()
        Loop
        sBld.Append("</table>")
        deskCalendar = sBld.ToString
        sBld = Nothing
    End Function
End Class
