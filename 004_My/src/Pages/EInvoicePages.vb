Imports BRITENIX.Tools.VNPT

''' <summary>
''' EINV/VNPT.aspx?variant=ES|TNNQ|ERP|SEL&amp;do=create|createstatic|createmtt|check|checkmtt|cancel|cancelstatic|cancelmtt|export|mst|wait|trid
''' &amp;B=&lt;batch&gt;[&amp;trtab=&amp;sql=&lt;MD.rptSQL code&gt;&amp;wshift=&amp;note=&amp;mst=&amp;tt=] (signed in): the VNPT e-invoices of a
''' transaction batch, for the signed-in user's POS and company. The data query is taken from
''' MD.rptSQL (default EINV_VNPT) with [=DBYEAR], [=BATCH] and [=POS] filled in, as the callers do.
''' </summary>
Public Class VNPTPage
    Inherits SitePage

    Protected Overrides Sub Run()
        If Not SignedIn() Then Return
        Response.ContentType = "text/plain; charset=utf-8"
        Dim trtab As String = IIf(Field("trtab") = "", "T" & Session("DBYEAR"), Field("trtab"))
        If Not Regex.IsMatch(trtab, "^[\w\.]+$") Then
            Fail(400, "trtab names a table")
            Return
        End If
        Dim conn As ADODB.Connection = NewRS().ActiveConnection
        Dim u As String = Session("U_ID") & "", pos As String = Session("U_POS") & "", company As String = Session("U_Company") & ""
        Dim batch As String = CStr(CLng(Val(Field("B")))), wshift As String = Field("wshift"), log As New System.Text.StringBuilder()
        Dim sql As String = BOSG.mdef.GetSQLVal(NewRS(), "Select Stmt From MD.rptSQL Where C=" & BOSL.databasesys.SQLCharConvert(IIf(Field("sql") = "", "EINV_VNPT", Field("sql"))))
        sql = Replace(Replace(Replace(Replace(sql, "[=DBYEAR]", Session("DBYEAR") & ""), "[=BATCH]", batch), "[=B]", batch), "[=POS]", pos)
        Dim trID As Long = 0, invKey As String = "", result As String, slog As String = ""
        Select Case Field("variant") & ":" & Field("do")
            Case "ES:create" : result = New EInvoiceService(u, pos, company, wshift, conn, log).CreateInvoice("", batch, sql, trtab, log)
            Case "ES:createmtt" : result = New EInvoiceService(u, pos, company, wshift, conn, log).CreateInvoiceMTT(batch, sql, trtab, log)
            Case "ES:check" : result = New EInvoiceService(u, pos, company, wshift, conn, log).checkEinv(batch, trtab, trID, invKey, log)
            Case "ES:checkmtt" : result = New EInvoiceService(u, pos, company, wshift, conn, log).checkEinvMTT(batch, trtab, trID, invKey, log)
            Case "ES:cancel" : result = New EInvoiceService(u, pos, company, wshift, conn, log).cancelEinv(batch, trtab, Field("note"), log)
            Case "ES:cancelmtt" : result = New EInvoiceService(u, pos, company, wshift, conn, log).cancelEinvMTT(batch, trtab, log)
            Case "ES:export" : result = New EInvoiceService(u, pos, company, wshift, conn, log).exportEinvMTT(batch, trtab, log)
            Case "ES:createstatic" : result = EInvoiceService.createInvVNPT(sql, Field("tt"), trtab, batch, u, pos, company, wshift, conn, slog)
            Case "TNNQ:createstatic" : result = EInvoiceServiceTNNQ.createInvVNPT(sql, Field("tt"), trtab, batch, u, pos, company, wshift, conn, slog)
            Case "ERP:createstatic" : result = EInvoiceServiceForERP.createInvVNPT(sql, Field("tt"), trtab, batch, u, pos, company, wshift, conn, slog)
            Case "ERP:cancelstatic" : result = EInvoiceServiceForERP.cancelInvVNPT(Field("note"), trtab, batch, u, pos, company, wshift, conn, slog)
            Case "SEL:createstatic" : result = EInvoiceServiceForSELRITRO.createInvVNPT(sql, Field("tt"), trtab, batch, u, pos, company, wshift, conn, slog)
            Case "ES:mst" : result = EInvoiceService.getMST(Field("mst"), trtab, conn)
            Case "TNNQ:create" : result = New EInvoiceServiceTNNQ(u, pos, company, wshift, conn, log).CreateInvoice("", batch, sql, trtab, log)
            Case "TNNQ:createmtt" : result = New EInvoiceServiceTNNQ(u, pos, company, wshift, conn, log).CreateInvoiceMTT(batch, sql, trtab, log)
            Case "TNNQ:check" : result = New EInvoiceServiceTNNQ(u, pos, company, wshift, conn, log).checkEinv(batch, trtab, trID, invKey, log)
            Case "TNNQ:checkmtt" : result = New EInvoiceServiceTNNQ(u, pos, company, wshift, conn, log).checkEinvMTT(batch, trtab, trID, invKey, log)
            Case "TNNQ:cancel" : result = New EInvoiceServiceTNNQ(u, pos, company, wshift, conn, log).cancelEinv(batch, trtab, Field("note"), log)
            Case "TNNQ:cancelmtt" : result = New EInvoiceServiceTNNQ(u, pos, company, wshift, conn, log).cancelEinvMTT(batch, trtab, log)
            Case "TNNQ:export" : result = New EInvoiceServiceTNNQ(u, pos, company, wshift, conn, log).exportEinvMTT(batch, trtab, log)
            Case "TNNQ:mst" : result = EInvoiceServiceTNNQ.getMST(Field("mst"), trtab, conn)
            Case "ERP:create" : result = New EInvoiceServiceForERP(u, pos, company, wshift, conn, log).CreateInvoice("", batch, sql, trtab, log)
            Case "ERP:check" : result = New EInvoiceServiceForERP(u, pos, company, wshift, conn, log).checkEinv(batch, trtab, trID, invKey, log, False)
            Case "ERP:cancel" : result = New EInvoiceServiceForERP(u, pos, company, wshift, conn, log).cancelEinv(batch, trtab, Field("note"), log)
            Case "ERP:mst" : result = EInvoiceServiceForERP.getMST(Field("mst"), trtab, conn)
            Case "ERP:wait" : result = EInvoiceServiceForERP.waitForCreationEINV(conn, trtab, batch, Field("tt"))
            Case "ERP:trid" : result = New EInvoiceServiceForERP(u, pos, company, wshift, conn, log).getTrID(trtab, batch, conn)
            Case "SEL:create" : result = New EInvoiceServiceForSELRITRO(u, pos, company, wshift, conn, log).CreateInvoice("", batch, sql, trtab, log)
            Case "SEL:check" : result = New EInvoiceServiceForSELRITRO(u, pos, company, wshift, conn, log).checkEinv(batch, trtab, trID, invKey, log)
            Case "SEL:cancel" : result = New EInvoiceServiceForSELRITRO(u, pos, company, wshift, conn, log).cancelEinv(batch, trtab, Field("note"), log)
            Case "SEL:mst" : result = EInvoiceServiceForSELRITRO.getMST(Field("mst"), trtab, conn)
            Case Else
                Fail(400, "variant=ES|TNNQ|ERP|SEL&do=create|createstatic|createmtt|check|checkmtt|cancel|cancelstatic|cancelmtt|export|mst|wait|trid")
                Return
        End Select
        Response.Write(result & IIf(Field("log") = "1", vbLf & log.ToString() & slog, ""))
    End Sub
End Class
