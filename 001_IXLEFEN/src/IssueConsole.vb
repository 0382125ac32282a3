Imports System.Text
Imports BOSG

'====================================
'   Private views for each issue SOP
'====================================

Public Class IssueConsole
    ''' <summary>
    ''' RS1 keeps the recordset object exactly as passed in. Render reuses it, opening and closing
    ''' it for the status lookup, the company position lookup and the attachment list, and then
    ''' hands it to IssueHistoryView.
    ''' </summary>
    Dim RS1 As ADODB.Recordset
    ''' <summary>
    ''' mRS is a DBGet reader built from the same iRS object. Every rsvalue read in Render comes
    ''' from whichever query was opened on it most recently.
    ''' </summary>
    Protected mRS As BOSG.DBReaderBase
    Dim mIssue As String
    Dim mPool As String
    Dim mSystemId As String
    Dim mUserID As String
    Dim mHashKey As String
    Dim mDecodedStr As String

    ''' <summary>
    ''' The constructor only stores its arguments and builds the reader; no query runs until Render.
    ''' DecodedStr is written unchanged into the history, child, calendar and HTML-attachment links.
    ''' </summary>
    Public Sub New(ByRef iRS As Object, ByRef Issue As String, ByRef Pool As String, ByRef SystemID As String, ByVal UserID As String, ByRef HashKey As String, ByRef DecodedStr As String)
        RS1 = iRS
        mRS = New BOSG.DBGet(iRS, 100)
        mHashKey = HashKey
        mIssue = Issue
        mPool = Pool
        mSystemId = SystemID
        mUserID = UserID
        mDecodedStr = DecodedStr
    End Sub


    ''' <summary>
    ''' This overload leaves every field unset. Render depends on the fields that only the other
    ''' constructor assigns.
    ''' </summary>
    Public Sub New(ByVal ConnStr As String)

    End Sub

    ''' <summary>
    ''' Render builds the page in a fixed order: the permission query, then the issue query, then
    ''' the left column of status and actions, then the header, content, attachments and history.
    ''' Any exception replaces the whole result with the exception text.
    ''' </summary>
    Public Function Render() As String
        ' N counts the action entries. The arrays are filled from index 1, so index 0 stays
        ' unused. At most five entries are ever added, which fits in the nine slots.
        Dim i As Integer, N As Integer = 0, aSend As Boolean, aRecv As Boolean
        Dim aRoute As Boolean, aVuviec As Boolean, aCat As Boolean, aPriority As Boolean, aChild As Boolean, aSolution As Boolean, aCalendar As Boolean
        Dim aListV(8) As String, aListE(8) As String
        Dim StrStatus As String = "", ReopenedStatus As String
        Dim bMessage As StringBuilder = New StringBuilder

        Try

            ' This loads the user's permission row for the chosen pool. Each flag is True when its
            ' column is not null, whatever value it holds. With no matching row, every flag stays
            ' False and no actions are listed.
            mRS.Open("Select P2User.* From P2User Inner Join Pool On FK=Pool.I Where U='" & Replace(mUserID, "'", "''") & "' And Pool.C='" & Replace(mPool, "'", "''") & "'")
            If Not mRS.EOF Then
                aRecv = Not IsDBNull(mRS.rsvalue("aReceive"))
                aRoute = Not IsDBNull(mRS.rsvalue("aRouting"))
                aCat = Not IsDBNull(mRS.rsvalue("aCategory"))
                aVuviec = Not IsDBNull(mRS.rsvalue("aVuviec"))
                aChild = Not IsDBNull(mRS.rsvalue("aChild"))
                aPriority = Not IsDBNull(mRS.rsvalue("aPriority"))
                aSolution = Not IsDBNull(mRS.rsvalue("aSolution"))
                aCalendar = Not IsDBNull(mRS.rsvalue("aCalendar"))
            End If


            ' Issue by Org/Function should permit both Send and Route actions
            mRS.Open("Select Issue.*, C1.*, Users.N As UserName, Users.POS As UPOS, cat1.N as CatN1, cat2.N as CatN2, NULL as CatN3, VuViec.N As VuViecN, RecvUserID, RecvU From Issue " & _
                "Left Join v_IssueRECV Log1 On Issue.I=Log1.FK " & _
                "Left Join MD.Users On U_Login = Users.C Left Join (Select I As I1, C As CompanyCode, DbName From MD.Company) C1 On Users.Company=C1.I1 " & _
                "Left Join Category Cat1 On Category = Cat1.I " & _
                "Left Join Category Cat2 On Category2 = Cat2.I " & _
                "Left Join VuViec On VuViec = VuViec.I " & _
                "Where Issue.I=" & mIssue)


            ' By this point mRS holds the issue row, because the second Open replaced the
            ' permission result. Every later rsvalue call reads the issue.
            If aRecv Then
                ' Receiving is offered when a force flag is set or nobody has received the issue
                ' yet. If the current user is the receiver, the entry becomes RELEASE with "
                ' (Me)". If someone else is the receiver, it is RECV with that receiver's name. If
                ' there is no receiver, it is RECV with " (Me)".
                If Not IsDBNull(mRS.rsvalue("U_Recv_Force")) OrElse IsDBNull(mRS.rsvalue("U_RECV")) Then
                    'Cho phep receive khi issue chua duoc receive hoac receiveForce
                    N = N + 1
                    If mdef.StrNull(mRS.rsvalue("RecvUserID")) = mUserID Then
                        aListE(N) = " (Me)"
                        aListV(N) = "RELEASE"
                    ElseIf Not IsDBNull(mRS.rsvalue("RecvUserID")) Then
                        aListE(N) = " từ """ & mRS.rsvalue("RecvU") & """"
                        aListV(N) = "RECV"
                    Else
                        aListE(N) = " (Me)"
                        aListV(N) = "RECV"
                    End If
                End If
            End If
            ' Any one of these four permissions produces a single ROUTING entry, not one entry per
            ' permission.
            If aRoute Or aCat Or aPriority Or aVuviec Then
                N = N + 1
                aListV(N) = "ROUTING"
            End If
            If aChild Then
                N = N + 1
                aListV(N) = "CHILD"
            End If

            If aSolution Then
                N = N + 1
                aListV(N) = "SOLUTION"
            End If

            If aCalendar Then
                N = N + 1
                aListV(N) = "CALENDAR"
            End If


            Dim StatusList() As String
            Dim StatusListDesc() As String
            ' The leading "||" makes element 0 an empty string, so both arrays line up by index.
            ' For example, iStatus 7 matches index 4 and selects "7 - Re-opened".
            StatusList = Split("||1||2||3||7||9||-9", "||")
            StatusListDesc = Split("||1 - Chưa có owner||2 - Đang xử lý||3 - Hoàn thành||7 - Re-opened||9 - Treo||-9 - Hủy", "||")

            '1. Tra trang thai
            If IsDBNull(mRS.rsvalue("iStatus")) Then
                ' With no stored status, a row in v_IssueRECV means the issue was received, and
                ' the status is left blank. No row gives the description at index 1.
                Me.RS1.Open("Select recvUserID From v_IssueRECV Where FK=" & mRS.rsvalue("I"))
                If Me.RS1.EOF Then
                    StrStatus = StatusListDesc(1)

                Else
                    StrStatus = ""
                End If
                Me.RS1.Close()
            Else
                ' A status value missing from the list leaves StrStatus as the empty string it
                ' started with.
                For i = 0 To UBound(StatusList)
                    If mdef.StrNull(mRS.rsvalue("iStatus")) = StatusList(i) Then
                        StrStatus = StatusListDesc(i)
                        Exit For

                    End If
                Next
            End If

            '2. Render
            '=========================
            bMessage.Append("<table cellspacing=0 width='100%'><tr><td valign=top width=210>")
            ' Each optional row is added only when its column is not null. CatN3 is always
            ' selected as NULL, so its line never appears.
            bMessage.Append("<table border=1 cellspacing=0 cellpadding=4 width=200 style='border-collapse:collapse'>" & _
                "<tr><td>Status:<br><b>" & StrStatus & "</b>" & _
                "<tr><td>Ngày-giờ:<br><b>" & BOSL.localsetting.DateTimeStrVN(mRS.rsvalue("D")) & "</b>" & _
                "<tr><td valign=top>Hạng mục:<br><b>" & mRS.rsvalue("CatN1") & _
                IIf(Not IsDBNull(mRS.rsvalue("CatN2")), "<br>&nbsp; 2. " & mRS.rsvalue("CatN2"), "") & _
                IIf(Not IsDBNull(mRS.rsvalue("CatN3")), "<br>&nbsp; 3. " & mRS.rsvalue("CatN3"), "") & _
                "</b>" & _
                IIf(Not IsDBNull(mRS.rsvalue("partNumber")), "<tr><td>PartNumber/Ref:<br><b>" & System.Web.HttpUtility.HtmlEncode(mdef.StrNull(mRS.rsvalue("partNumber"))) & "</b>", "") & _
                IIf(Not IsDBNull(mRS.rsvalue("VuViecN")), "<tr><td>Vụ việc:<br><b>" & mRS.rsvalue("VuViecN") & "</b>", "") & _
                IIf(Not IsDBNull(mRS.rsvalue("URL")), "<tr><td>URL liên quan:<br><b>" & System.Web.HttpUtility.HtmlEncode(mdef.StrNull(mRS.rsvalue("URL"))) & "</b>", "") & _
                IIf(Not IsDBNull(mRS.rsvalue("Keywords")), "<tr><td>Từ khóa:<br><b>" & System.Web.HttpUtility.HtmlEncode(mdef.StrNull(mRS.rsvalue("Keywords"))) & "</b>", "") & _
                IIf(Not IsDBNull(mRS.rsvalue("Priority")), "<tr><td>Mức ưu tiên: <b>" & mRS.rsvalue("Priority") & "</b>", ""))

            ' Repeatable codes 1, 2, 3 and 9 map to labels. Any other value still prints the row
            ' and RepeatText, but with an empty label.
            If Not IsDBNull(mRS.rsvalue("Repeatable")) Then
                bMessage.Append("<tr><td>Tần suất xảy ra: <b>")
                Select Case mRS.rsvalue("Repeatable").ToString
                    Case "1" : bMessage.Append("Luôn xảy ra")
                    Case "2" : bMessage.Append("Thỉnh thoảng")
                    Case "3" : bMessage.Append("1 lần duy nhất")
                    Case "9" : bMessage.Append("Khác")
                End Select
                bMessage.Append("</b><br>" & _
                    IIf(Not IsDBNull(mRS.rsvalue("RepeatText")), "(" & System.Web.HttpUtility.HtmlEncode(mdef.StrNull(mRS.rsvalue("RepeatText"))) & ")", ""))
            End If
            bMessage.Append("</table>")
            bMessage.Append("<br><br>")

            ' For each action, the iProcess link carries a token from Common.aytosencode of
            ' "issue;pool;action" keyed with mHashKey, plus the plain action name. The link text
            ' is LogTypeTitle followed by the suffix from aListE.
            bMessage.Append("<table cellspacing=0 cellpadding=4 width=200 style='border-right:1px solid #999'>")
            For i = 1 To N
                bMessage.Append("<tr><td>• <a href=""javascript:iProcess('" & Common.aytosencode(mIssue & ";" & mPool & ";" & aListV(i), mHashKey) & "', '" & aListV(i) & "')"">" _
                 & Common.LogTypeTitle(aListV(i)) & aListE(i) & "</a>")

            Next
            ' The separator rows are added only when at least one action link was written above
            ' them.
            If N > 0 Then
                bMessage.Append("<tr><td><img src='../img/trans.gif'><tr><td style='border-top:1px solid #999'><img src='../img/trans.gif'>")
            End If
            ' These three links pass mDecodedStr exactly as it was given to the constructor.
            bMessage.Append("<tr><td>• <a href=""javascript:viewhist('" & mDecodedStr & "')"">Edit/View History</a>")
            bMessage.Append("<tr><td>• <a href=""javascript:viewchild('" & mDecodedStr & "')"">Xem issue cha/con</a>")
            bMessage.Append("<tr><td>• <a href=""javascript:viewcalendar('" & mDecodedStr & "')"">Xem lịch</a>")
            bMessage.Append("<tr><td><img src='../img/trans.gif'><tr><td style='border-top:1px solid #999'><img src='../img/trans.gif'>")
            bMessage.Append("<tr><td>• <a href=""javascript:issuecloseW()"">Đóng cửa sổ này</a>")
            bMessage.Append("</table>")

            ' This opens the right-hand cell of the outer table that was started before the status
            ' block.
            bMessage.Append("<td valign=top>")

            ' The company part runs one extra query through RS1 against the database named in the
            ' issue's DBName column. It fetches the position name for the submitter's UPOS.
            bMessage.Append("<table width='100%'>" & _
                "<tr><td valign=top><font class='pagetitle'>" & System.Web.HttpUtility.HtmlEncode(mdef.StrNull(mRS.rsvalue("C"))) & " /" & System.Web.HttpUtility.HtmlEncode(mdef.StrNull(mRS.rsvalue("N"))) & "</font><br>" & _
                     "<font color='#999999'>Submit: <b>" & mRS.rsvalue("U_Login") & "/" & mRS.rsvalue("UserName") & "</b> &nbsp; " & _
                     "Company: <b>" & mRS.rsvalue("CompanyCode") & "/" & mdef.GetSQLVal(RS1, "Select N From " & mRS.rsvalue("DBName") & ".POS Where I=" & mRS.rsvalue("UPOS")) & "</b>" & _
                     "</font>" & _
                "<td valign=top align=right><img src='../img/closeW.gif' class='imggo' onclick='issuecloseW()'></table>")


            ' The note is decompressed, then HTML-encoded, then line breaks are replaced with
            ' <br>. Reversing the last two steps would escape the <br> tags themselves.
            bMessage.Append("<p><div id='ISSUEACTIONS'><b>NỘI DUNG:</b></div> " & Replace(System.Web.HttpUtility.HtmlEncode(BosBase.BUtils.AyDeCompress(mdef.StrNull(mRS.rsvalue("scnote")))), vbCrLf, "<br>"))

            'Show Attachments
            '===================================================================================
            RS1.Open("Select PR, ATT, FileName, Attachment.I As AttID, Title, fileExtention, subfolder From PR2ATT Inner Join Attachment On PR2ATT.ATT=Attachment.I Where PR=" & mIssue & " And Upper(Tab)='ISSUE'")
            ' The attachment heading and list appear only when the issue has rows in PR2ATT tagged
            ' ISSUE.
            If Not RS1.EOF Then
                bMessage.Append("<p><b>FILE ATTACHMENT(S): </b>")
                Dim filename As String, p As Integer, extension As String
                While Not RS1.EOF
                    filename = RS1.Fields("fileName").Value
                    ' The extension is the text after the last dot. For "report.pdf", p is 7 and
                    ' the extension is "pdf"; with AttID 42, the encrypted name is
                    ' "report.42.pdf". A name with no dot gives p = 0, so the whole name becomes
                    ' the extension and the prefix is empty.
                    p = InStrRev(filename, ".")
                    extension = Right(filename, Len(filename) - p)
                    bMessage.Append("<br><a href='../DocRoot/RenderFile.aspx?folder=Basetabs&dbtab=ISSUE&subfolder=" & RS1.Fields("subfolder").Value & "&filename=@" & BosBase.BUtils.TBTEncrypt(Left(filename, p) & RS1.Fields("AttID").Value & "." & extension) & "&ct=" & RS1.Fields("fileExtention").Value & "' target='_viewAttachW'>")
                    ' The icon file name uses only the first three characters of the extension.
                    bMessage.Append("<img src='../Img/icon_" & Left(extension, 3) & ".gif' border=0> " & System.Web.HttpUtility.HtmlEncode(mdef.StrNull(RS1.Fields("Title").Value)))
                    bMessage.Append("</a>")
                    RS1.MoveNext()
                End While
            End If
            ' RS1 is closed whether or not rows were found, so it can be passed to the history
            ' view afterwards.
            RS1.Close()
            '===================================================================================

            If mPool = "" Then bMessage.Append("<hr><img src='../img/info.gif'> <font color='red'>[Chưa chọn Desk để xác định công việc(Quay ra màn hình trước để chọn Desk của mình!)]</font>")

            ' The HTML attachment box appears only when the html column holds non-empty text.
            If mdef.StrNull(mRS.rsvalue("html")) <> "" Then
                bMessage.Append("<p><div style='border:1px solid #999'><b>HTML ATTACHMENT:</b> <a href=""javascript:viewHTMLAttachment('" & mDecodedStr & "')"">VIEW >></a></div>")
            End If

            '====================Hiển thị FormPosted nếu là Category cách 2 ====================================
            If (mdef.StrNull(mRS.rsvalue("Category")) = "100" Or mdef.StrNull(mRS.rsvalue("Category")) = "101") Then
                ' For categories 100 and 101, the posted form text and the decompressed debug info
                ' are both shown HTML-encoded.
                bMessage.Append("<p><b>Form posted</b><br>: " & System.Web.HttpUtility.HtmlEncode(mdef.StrNull(mRS.rsvalue("FormString"))) & "<p><b>Debug Info</b><br>: " & System.Web.HttpUtility.HtmlEncode(BosBase.BUtils.AyDeCompress(mdef.StrNull(mRS.rsvalue("Debuginfo")))))
            End If
            'Display issue history
            Dim mObjView As Object = New IssueHistoryView(Me.RS1, mIssue, mPool, "", mUserID, mHashKey)
            ' The embedded history view gets RS1 and an empty system id. Render(True) shows plain
            ' action titles and writes nothing when there is no history.
            bMessage.Append("<p>" & mObjView.Render(True))
            ' This closes the outer two-column table opened at the start of the page.
            bMessage.Append("</table>")
            bMessage.Append("" & vbCrLf & "<script language=""javascript"" src=""../Include/Ixlefen.js""></script>")
            Render = bMessage.ToString
            bMessage = Nothing

        Catch ex As Exception
            ' On failure the caller receives the exception text in place of the HTML, and no
            ' partial page is returned.
            Render = ex.ToString
        End Try
    End Function
End Class

'====================================
'   IssueHistoryView
'====================================

Public Class IssueHistoryView
    ''' <summary>
    ''' Unlike IssueConsole, this class keeps only the DBGet reader and not the raw recordset.
    ''' </summary>
    Protected mRS As BOSG.DBReaderBase
    Dim mIssue As String
    Dim mPool As String
    Dim mSystemId As String
    Dim mUserID As String
    Dim mHashKey As String

    ''' <summary>
    ''' The arguments are stored as given; the log query runs only in render.
    ''' </summary>
    Public Sub New(ByRef iRS As Object, ByRef Issue As String, ByRef Pool As String, ByRef SystemID As String, ByVal UserID As String, ByRef HashKey As String)
        mRS = New BOSG.DBGet(iRS, 100)
        mHashKey = HashKey
        mIssue = Issue
        mPool = Pool
        mSystemId = SystemID
        mUserID = UserID
    End Sub


    Public Sub New(ByVal ConnStr As String)

    End Sub

    ''' <summary>
    ''' isembed chooses between plain action titles (True) and clickable detail links (False). It
    ''' also controls whether an empty history prints a message.
    ''' </summary>
    Public Function render(ByRef isembed As Boolean) As String
        Dim message As New Text.StringBuilder
        Dim I As Integer

        '1. Display issue history
        mRS.Open("Select IssueLogs.I, LogType, LogDate, LogText, LogStatus, Users.C As UserID, Coalesce(Pool.N, 'N/A') As PoolN, PR From IssueLogs Left Join MD.Users On IssueLogs.SysU=Users.I " & _
                "Left Join Pool On fromPool=Pool.I " & _
                "Left Join (Select Distinct PR From PR2ATT Inner Join Attachment On PR2ATT.ATT=Attachment.I Where Upper(Tab)='ISSUELOGS') HasAtt On IssueLogs.I=HasAtt.PR " & _
                "Where FK=" & mIssue & " Order By IssueLogs.sysD")

        ' The DISTINCT subquery yields at most one row per log id, so the left join does not
        ' repeat log rows. PR is non-null only when that log has an attachment tagged ISSUELOGS.
        ' Rows appear in sysD order.
        If Not mRS.EOF Then
            message.Append("<table width='100%' cellpadding=2><tr style='font-weight:bold'><td>Action<td>User<td>Desk<td>Time<td>Ghi chú ...")
            While Not mRS.EOF
                I = I + 1

                message.Append("<tr" & IIf(I Mod 2 = 0, "", " bgColor='#e6e6e0'") & "><td>")
                If isembed Then
                    message.Append(IXLEFEN.Common.LogTypeTitle(mRS.rsvalue("logType")))
                Else
                    ' The detail token encodes "logId;issue;pool" with mHashKey, in the same way
                    ' IssueConsole encodes its action tokens.
                    message.Append("<a href=""javascript:viewhistdetails('" & Common.aytosencode(mRS.rsvalue("I") & _
                            ";" & mIssue & ";" & mPool, mHashKey) & "');"">" & IXLEFEN.Common.LogTypeTitle(mRS.rsvalue("logType")) & "</a>")
                End If
                If Not IsDBNull(mRS.rsvalue("PR")) Then message.Append(" <img src='../img/attachment.gif'>")

                message.Append("<td>" & mRS.rsvalue("userID"))
                message.Append("<td>" & mRS.rsvalue("PoolN"))

                message.Append("<td>" & BOSL.localsetting.DateTimeShortVN(mRS.rsvalue("LogDate")))
                ' The decompressed log text is cut to 200 characters before encoding, so the
                ' encoded output can be longer than 200. Line breaks then become <br>.
                message.Append("<td>" & Replace(System.Web.HttpUtility.HtmlEncode(Left(BosBase.BUtils.AyDeCompress(mdef.StrNull(mRS.rsvalue("LogText"))), 200)), vbCrLf, "<br>"))

                mRS.MoveNext()
            End While
            message.Append("</table>")
        Else
            ' In embed mode an empty history returns an empty string, so the console page shows
            ' nothing for it.
            If Not isembed Then
                ' compatible to embed mode
                message.Append("<p>No history.")
            End If
        End If

        render = message.ToString
        message = Nothing
    End Function
End Class
