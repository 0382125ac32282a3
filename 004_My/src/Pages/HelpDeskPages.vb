''' <summary>
''' The help desk screens (001 IXLEFEN) for the signed-in user. Their links carry a token
''' (IXLEFEN.Common.aytosencode) keyed by the session.
''' </summary>
Public MustInherit Class HelpDeskPage
    Inherits SitePage

    ''' <summary>
    ''' The key depends only on the session ID, so every page of one session encodes and decodes its
    ''' link tokens with the same key.
    ''' </summary>
    Protected Function DeskKey() As String
        Return BosBase.BUtils.HashKey(Session.SessionID)
    End Function

    ''' <summary>issue and pool from the link's token t, else from the fields issue and pool.</summary>
    Protected Sub IssueAndPool(ByRef issue As String, ByRef pool As String)
        ' A t field takes precedence over issue and pool; its decoded text is split at ";", the
        ' first part is the issue, and pool comes from index 1 through iifarr.
        If Field("t") <> "" Then
            Dim p() As String = Split(IXLEFEN.Common.aytosdecode(Field("t"), DeskKey()), ";")
            issue = p(0)
            pool = BOSG.mdef.iifarr(p, 1)
        Else
            ' Without a token the issue is cut to a whole number as text, so "" gives "0" and
            ' "42x" gives "42"; pool is taken as it was sent.
            issue = CStr(CLng(Val(Field("issue"))))
            pool = Field("pool")
        End If
    End Sub

    Protected Sub WritePage(ByVal body As String)
        ' Every help desk body is wrapped in the same UTF-8 shell, which loads the desk's script.
        Response.Write("<html><head><meta charset='utf-8'><script src='../Include/Ixlefen.js'></script></head><body>" & body & "</body></html>")
    End Sub
End Class

''' <summary>IXLEFEN/TaskPool.aspx?pool=&amp;... : the desk tabs with the desk's grid, or with the calendar (pool=-1).</summary>
Public Class TaskPoolPage
    Inherits HelpDeskPage

    Protected Overrides Sub Run()
        If Not SignedIn() Then Return
        ' The desk gets the requested pool, the user and the session key, so the tokens in the
        ' links it writes can be decoded by IssueAndPool.
        Dim desk As New IXLEFEN.TaskPool(NewRS(), Field("pool"), "", CStr(Session("U_ID")), DeskKey())
        Dim tabs As String = desk.ListPool()
        ' "-1" from ListPool means this user has no desk at all, and the page answers 403.
        If tabs = "-1" Then
            Fail(403, "No desk for this user")
        ElseIf desk.firstPool = "-1" Then
            ' A first pool of "-1" selects the calendar; an empty fromCal defaults to today and an
            ' empty toCal to 30 days ahead.
            WritePage(tabs & desk.deskCalendar(IIf(Field("fromCal") = "", BOSL.localsetting.AyDate(), Field("fromCal")), IIf(Field("toCal") = "", BOSL.localsetting.AyDate(Now.AddDays(30)), Field("toCal"))))
        Else
            ' Otherwise the tabs are followed by the pool's grid, with empty fromDate and toDate
            ' passed on unchanged.
            WritePage(tabs & desk.InSidePool(Field("fromDate"), Field("toDate"), ""))
        End If
    End Sub
End Class

''' <summary>IXLEFEN/Issue.aspx?issue=&amp;pool= (or t=): an issue's panel.</summary>
Public Class IssuePage
    Inherits HelpDeskPage

    Protected Overrides Sub Run()
        If Not SignedIn() Then Return
        Dim issue As String = "", pool As String = ""
        IssueAndPool(issue, pool)
        ' The console gets a token rebuilt from issue and pool alone, so any action part of the
        ' incoming token is dropped from the links it writes.
        WritePage(New IXLEFEN.IssueConsole(NewRS(), issue, pool, "", CStr(Session("U_ID")), DeskKey(), IXLEFEN.Common.aytosencode(issue & ";" & pool, DeskKey())).Render())
    End Sub
End Class

''' <summary>IXLEFEN/History.aspx?issue=&amp;pool= (or t=): an issue's history.</summary>
Public Class HistoryPage
    Inherits HelpDeskPage

    Protected Overrides Sub Run()
        If Not SignedIn() Then Return
        Dim issue As String = "", pool As String = ""
        IssueAndPool(issue, pool)
        WritePage(New IXLEFEN.IssueHistoryView(NewRS(), issue, pool, "", CStr(Session("U_ID")), DeskKey()).render(False))
    End Sub
End Class

''' <summary>
''' dbtabs/Default.aspx?do=tree&amp;tab=&amp;[parentcol=&amp;depth=&amp;xls=1] | filter&amp;tab=&amp;alias=&amp;searchcols=&amp;searchstr=&amp;FKColi=&amp;FKVali=
''' | permission&amp;codes=&amp;[atpos=1]: the table browser's helpers.
''' </summary>
Public Class DbtabsPage
    Inherits SitePage

    Protected Overrides Sub Run()
        Select Case Field("do")
            Case "tree"
                Dim parentCol As String = IIf(Field("parentcol") = "", "Parent", Field("parentcol"))
                ' tab and parentcol are checked together because both are pasted into the
                ' statement: tab allows word characters and dots, as in "MD.Items", and parentcol
                ' only word characters; "Items-1 Parent" is refused.
                If Not Regex.IsMatch(Field("tab") & " " & parentCol, "^[\w\.]+ \w+$") Then
                    Fail(400, "tab= and parentcol= name a table and its column")
                    Return
                End If
                Dim isXLS As Boolean = Field("xls") = "1"
                ' With xls=1 the same table HTML is sent with a spreadsheet type as the attachment
                ' tree.xls.
                If isXLS Then
                    Response.ContentType = "application/vnd.ms-excel"
                    Response.AddHeader("Content-Disposition", "attachment; filename=tree.xls")
                End If
                ' The tree starts at "0" with a depth of 3 by default; a non-numeric depth becomes
                ' 0 through Val.
                Response.Write("<table>" & dbtabs.utils.DbtabTree(NewRS(), "Select I, C As CCol, N, " & parentCol & " From " & Field("tab"), "0", 0, False, isXLS, CShort(Val(IIf(Field("depth") = "", "3", Field("depth"))))) & "</table>")
            Case "filter"
                Dim tail As String = ""
                ' Up to ten foreign-key pairs, FKCol0 to FKCol9, are read; a pair counts only when
                ' its FKCol is set, and each one appends to the same tail.
                For i As Integer = 0 To 9
                    If Field("FKCol" & i) <> "" Then dbtabs.utils.BuildFKExpr(IIf(Field("alias") = "", "", Field("alias") & "."), tail, Field("FKVal" & i), i)
                Next
                ' The search condition is appended to the tail after the foreign-key parts.
                If Field("searchstr") <> "" Then dbtabs.utils.BuildSearchQry(tail, Field("searchcols"), Field("alias"), Field("tab"), Field("searchstr"))
                Response.ContentType = "text/plain; charset=utf-8"
                Response.Write(tail)
            Case "permission"
                Dim level As String = "", denyI As Boolean, denyU As Boolean, denyD As Boolean, denyF As Boolean
                ' The same level and flag variables are passed for each code in turn, and the
                ' values they hold after the last call are written; an empty codes still makes one
                ' call with "".
                For Each code As String In Split(Field("codes"), ",")
                    dbtabs.utils.calcPermission(code, level, denyI, denyU, denyD, denyF, Field("atpos") = "1")
                Next
                Response.ContentType = "text/plain; charset=utf-8"
                ' The flags are written as True or False, for example
                ' "level=...;denyInsert=False;...".
                Response.Write("level=" & level & ";denyInsert=" & denyI & ";denyUpdate=" & denyU & ";denyDelete=" & denyD & ";denyF=" & denyF)
            Case Else
                Fail(400, "do=tree|filter|permission")
        End Select
    End Sub
End Class
