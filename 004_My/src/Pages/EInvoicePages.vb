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

''' <summary>
''' EINV/Viettel.aspx?service=EINV|NXH|TNNQ&amp;do=create|cancel|pdf|list|local|sale|status|token (signed in): the
''' Viettel e-invoices of the signed-in user's POS and company. create: B, tt (transaction type),
''' trtab, template and seri (EINV); cancel: B (a list "b1,b2"), note; pdf: inv, template, B;
''' list: from, to; local: sql (an MD.rptSQL code) with from, to; status: B; token: user, pass;
''' sale: tt, trtab, wshift, items (JSON list of PrZaltalio), mst, cust, address, seller, email,
''' httt, custcode, d (packed sale date).
''' </summary>
Public Class ViettelPage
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
        Dim batch As String = Field("B"), wshift As String = Field("wshift"), log As New System.Text.StringBuilder()
        Dim result As String
        Select Case Field("service") & ":" & Field("do")
            Case "EINV:create" : result = New SInvoice.ServiceEINV(u, pos, company, conn).CreateInvoice(Field("tt"), batch, trtab, Field("template"), Field("seri"))
            Case "EINV:cancel" : result = New SInvoice.ServiceEINV(u, pos, company, conn).CancelInvoice(batch, Field("note"))
            Case "EINV:pdf" : result = New SInvoice.ServiceEINV(u, pos, company, conn).RepresentationFile(Field("inv"), Field("template"), batch)
            Case "EINV:list" : result = New SInvoice.ServiceEINV(u, pos, company, conn).GetListInvoiceDataControlLog(Field("from"), Field("to"))
            Case "EINV:local" : result = Newtonsoft.Json.JsonConvert.SerializeObject(New SInvoice.ServiceEINV(u, pos, company, conn).GetZaltalioData(LocalSQL(), Field("from"), Field("to")))
            Case "NXH:create" : result = New SInvoice.ServiceEinvZaltalioNXH(u, pos, company, conn, wshift).CreateInvoice(Field("tt"), batch, trtab, log)
            Case "NXH:cancel" : result = New SInvoice.ServiceEinvZaltalioNXH(u, pos, company, conn, wshift).CancelInvoiceLogUseID(batch, Field("note"), log)
            Case "NXH:pdf" : result = New SInvoice.ServiceEinvZaltalioNXH(u, pos, company, conn, wshift).RepresentationFileLog(Field("inv"), Field("template"), batch, log)
            Case "NXH:list" : result = New SInvoice.ServiceEinvZaltalioNXH(u, pos, company, conn, wshift).GetListInvoiceDataControlLog(Field("from"), Field("to"))
            Case "NXH:local" : result = Newtonsoft.Json.JsonConvert.SerializeObject(New SInvoice.ServiceEinvZaltalioNXH(u, pos, company, conn, wshift).GetZaltalioDataUseID(LocalSQL(), Field("from"), Field("to")))
            Case "NXH:status" : result = New SInvoice.ServiceEinvZaltalioNXH(u, pos, company, conn, wshift).GetlInvoiceTransactionUuID(batch, log)
            Case "NXH:token" : result = New SInvoice.ServiceEinvZaltalioNXH(u, pos, company, conn, wshift).Gen_access_token(Field("user"), Field("pass"), log)
            Case "NXH:sale" : result = New SInvoice.ServiceEinvZaltalioNXH(u, pos, company, conn, wshift).createTT_Einv(Field("tt"), trtab, Items(), "", Field("mst"), Field("cust"), Field("address"), Field("email"), Field("httt"), pos, wshift, conn, log, 0, CLng(Val(Field("d"))), Field("tt"))
            Case "TNNQ:create" : result = New SInvoice.ServiceEinvZaltalioTNNQ(u, pos, company, conn, wshift).CreateInvoiceTNNQ(Field("tt"), batch, trtab, log)
            Case "TNNQ:cancel" : result = New SInvoice.ServiceEinvZaltalioTNNQ(u, pos, company, conn, wshift).CancelInvoiceLogUseID(batch, Field("note"), log)
            Case "TNNQ:pdf" : result = New SInvoice.ServiceEinvZaltalioTNNQ(u, pos, company, conn, wshift).RepresentationFileLog(Field("inv"), Field("template"), batch, log)
            Case "TNNQ:list" : result = New SInvoice.ServiceEinvZaltalioTNNQ(u, pos, company, conn, wshift).GetListInvoiceDataControlLog(Field("from"), Field("to"))
            Case "TNNQ:local" : result = Newtonsoft.Json.JsonConvert.SerializeObject(New SInvoice.ServiceEinvZaltalioTNNQ(u, pos, company, conn, wshift).GetZaltalioDataUseID(LocalSQL(), Field("from"), Field("to")))
            Case "TNNQ:sale" : result = New SInvoice.ServiceEinvZaltalioTNNQ(u, pos, company, conn, wshift).createTT_EinvTNNQ(Field("tt"), trtab, Items(), "", Field("mst"), Field("cust"), Field("address"), Field("seller"), Field("email"), Field("httt"), Field("custcode"), pos, wshift, conn, log, 0, CLng(Val(Field("d"))), Field("tt"))
            Case Else
                Fail(400, "service=EINV|NXH|TNNQ&do=create|cancel|pdf|list|local|sale|status|token")
                Return
        End Select
        If Field("do") = "pdf" AndAlso result.StartsWith("00||") Then
            Response.ContentType = "application/pdf"
            Response.BinaryWrite(Convert.FromBase64String(result.Substring(4)))
            Return
        End If
        Response.Write(result & IIf(Field("log") = "1", vbLf & log.ToString(), ""))
    End Sub

    Private Function LocalSQL() As String
        Return BOSG.mdef.GetSQLVal(NewRS(), "Select Stmt From MD.rptSQL Where C=" & BOSL.databasesys.SQLCharConvert(Field("sql")))
    End Function

    Private Function Items() As List(Of SInvoice.Model.PrZaltalio)
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of SInvoice.Model.PrZaltalio))(IIf(Field("items") = "", "[]", Field("items")))
    End Function
End Class
