Imports WebUtils.WebTool

''' <summary>Graph/Default.aspx?do=barcode&amp;text=[&amp;htxt=&amp;h=&amp;w=] | pie&amp;text=: PNG images.</summary>
Public Class GraphPage
    Inherits SitePage

    Protected Overrides Sub Run()
        ' Only do=pie selects the pie chart; any other do, or none, draws a barcode.
        If Field("do") = "pie" Then
            WritePng(New Graph.Pie(Field("text")).CreatePie())
        ElseIf Field("w") <> "" Then
            ' A w field selects the sized barcode; a missing htxt or h becomes 0 through Val.
            WritePng(New Graph.Barcode(Field("text"), CInt(Val(Field("htxt"))), CInt(Val(Field("h"))), CInt(Val(Field("w")))).createBarcode())
        Else
            WritePng(New Graph.Barcode(Field("text")).createBarcode())
        End If
    End Sub
End Class

''' <summary>PRINTING/Default.aspx?do=words&amp;n=[&amp;curr=]: an amount in words (HTML).</summary>
Public Class PrintingPage
    Inherits SitePage

    Protected Overrides Sub Run()
        ' Request("curr") also searches cookies and server variables, and it is Nothing only when
        ' curr is absent from all of them, so an empty curr= still takes the two-argument form.
        If Request("curr") Is Nothing Then
            Response.Write(PRINTING.Printutils.bang_chu(Val(Field("n"))))
        Else
            Response.Write(PRINTING.Printutils.bang_chu(Val(Field("n")), Field("curr")))
        End If
    End Sub
End Class

''' <summary>WebUtils/Default.aspx?do=...: the e-invoice helpers, answered as text.</summary>
Public Class WebUtilsPage
    Inherits SitePage

    Protected Overrides Sub Run()
        ' Every helper answers as plain text, and s is the input shared by several of them.
        Response.ContentType = "text/plain; charset=utf-8"
        Dim s As String = Field("s")
        Select Case Field("do")
            ' n and d are cut to whole numbers, and an absent field becomes 0.
            Case "encode" : Response.Write(EINVEncode(CLng(Val(Field("n"))), CLng(Val(Field("d")))))
            Case "decode" : Response.Write(EINVDecode(s, CLng(Val(Field("d")))))
            Case "number" : Response.Write(EInvNumber(Field("n"), CInt(Val(Field("len")))))
            Case "errmsg" : Response.Write(GetErrMsg(CInt(Val(Field("code")))))
            Case "words" : Response.Write(ebang_chu(Val(Field("n"))))
            Case "token" : Response.Write(ExtractToken(s, Field("id")))
            Case "datetime" : Response.Write(DateTimeStrVN1(Val(Field("d"))))
            Case "datespirit" : Response.Write(DateSpirit(s))
            Case "timespirit" : Response.Write(TimeSpirit(s))
            Case "vnptdate" : Response.Write(VNPTDate2AyDate(s))
            Case "smssend"
                ' Without a pos field the sender is "<company>.<POS code>" from the session, such
                ' as "C1.P2"; without a signed-in session this is just ".".
                Dim er As String = "", host As String = BosBase.BUtils.Settings("SMSHost"), pos As String = IIf(Field("pos") = "", Session("U_Company") & "." & Session("U_POSNAME"), Field("pos"))
                ' er is filled by the call, and its text follows the answer on a new line only
                ' when it is not empty.
                Response.Write(CallJSONService(host, Field("schedule"), pos, Field("brand"), Field("phone"), Field("msg"), 10000, er) & IIf(er = "", "", vbLf & er))
            Case "smsstatus"
                Dim er As String = "", host As String = BosBase.BUtils.Settings("SMSStatusHost")
                ' An empty status is sent as -1 and an empty limit as 100.
                Dim found As String = CallJSONServiceGet(host, CInt(Val(IIf(Field("status") = "", "-1", Field("status")))), Field("from"), Field("to"), CInt(Val(IIf(Field("limit") = "", "100", Field("limit")))), 10000, er)
                ' "-1" from the call marks a failure, answered as "-1" with the error on the next
                ' line; otherwise the parts from SplitJSON are written one per line, and an empty
                ' answer results when it returns Nothing.
                Response.Write(If(found = "-1", "-1" & vbLf & er, Join(If(SplitJSON(found), New String() {}), vbLf)))
            Case Else : Fail(400, "do=encode|decode|number|errmsg|words|token|datetime|datespirit|timespirit|vnptdate|smssend|smsstatus")
        End Select
    End Sub
End Class

''' <summary>
''' ExportExcel/Default.aspx?url= (a page of this site) or a posted html field: the page's tables
''' as an .xlsx download. sep is the thousands separator of the numbers (default ",").
''' </summary>
Public Class ExportExcelPage
    Inherits SitePage

    Protected Overrides Sub Run()
        ' sep defaults to "," and is passed to both conversions.
        Dim sep As String = IIf(Field("sep") = "", ",", Field("sep"))
        Dim xlsx As Byte()
        If Field("url") <> "" Then
            ' url takes precedence over html and is resolved against this request's address, so
            ' "../RPT/RPT.aspx?ID=5" works, and an absolute URL is used as it stands.
            xlsx = New ExportExcel.TableToExcel().processUrl(New Uri(Request.Url, Field("url")).AbsoluteUri, sep)
        ElseIf Field("html") <> "" Then
            xlsx = New ExportExcel.TableToExcel().process(Field("html"), sep)
        Else
            ' Neither url nor html was given, so nothing is converted.
            Fail(400, "url= or a posted html field")
            Return
        End If
        Response.ContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
        Response.AddHeader("Content-Disposition", "attachment; filename=export.xlsx")
        Response.BinaryWrite(xlsx)
    End Sub
End Class

''' <summary>VCFWCF/Default.aspx?do=vcf&amp;t=&amp;d= | wcf&amp;d= | d15&amp;t=&amp;dtt= | d15sql&amp;t=&amp;dtt=</summary>
Public Class VCFWCFPage
    Inherits SitePage

    Protected Overrides Sub Run()
        Dim rs As ADODB.Recordset
        Select Case Field("do")
            Case "vcf"
                rs = NewRS()
                ' t and d are passed as the Doubles that Val gives; only wcf runs without a
                ' recordset, so it never opens the connection.
                Response.Write(VCFWCF.VCFWCFCalc.CalVCF(rs, Val(Field("t")), Val(Field("d"))))
            Case "wcf" : Response.Write(VCFWCF.VCFWCFCalc.CalWCF(Val(Field("d"))))
            Case "d15"
                rs = NewRS()
                Response.Write(VCFWCF.VCFWCFCalc.DTT2D15(rs, Val(Field("t")), Val(Field("dtt"))))
            Case "d15sql"
                rs = NewRS()
                Response.Write(VCFWCF.VCFWCFCalc.DTT2D15SQL(rs, Val(Field("t")), Val(Field("dtt"))))
            Case Else : Fail(400, "do=vcf|wcf|d15|d15sql")
        End Select
    End Sub
End Class

''' <summary>SQLResult/Default.aspx?do=id&amp;tab=&amp;code=[&amp;syntax=]: the cached code-to-id lookup.</summary>
Public Class SQLResultPage
    Inherits SitePage

    Protected Overrides Sub Run()
        Dim rs As ADODB.Recordset = NewRS()
        ' tab, code and syntax are passed on unchanged, and any missing one arrives as "".
        Response.Write(SQLResult.SQLCache.getIDSQLCached(rs, Field("tab"), Field("code"), Field("syntax")))
    End Sub
End Class
