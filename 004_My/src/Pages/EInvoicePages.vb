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
        ' The type is set after the sign-in check, so a refused session keeps the text/html answer
        ' that ProcessRequest prepared.
        Response.ContentType = "text/plain; charset=utf-8"
        Dim trtab As String = RequestTrTab()
        ' RequestTrTab has already written a 400 answer when trtab is not a plain table name, so
        ' the page only has to stop here.
        If trtab = "" Then Return
        ' NewRS opens the page's single connection on first use; every service below gets this
        ' same connection, and ProcessRequest closes it after Run returns.
        Dim conn As ADODB.Connection = NewRS().ActiveConnection
        ' Appending "" turns a missing session value into "", so the services receive empty
        ' strings rather than Nothing.
        Dim u As String = Session("U_ID") & "", pos As String = Session("U_POS") & "", company As String = Session("U_Company") & ""
        ' CLng(Val(B)) keeps only the leading number, so "12abc" becomes "12" and an absent B
        ' becomes "0"; only that number reaches the [=BATCH] placeholders. The StringBuilder
        ' collects the log of the instance services.
        Dim batch As String = CStr(CLng(Val(Field("B")))), wshift As String = Field("wshift"), log As New System.Text.StringBuilder()
        ' Without a sql field the default rptSQL code is used; the statement is fetched before the
        ' dispatch, so the lookup runs on every request, also for operations that never use sql.
        Dim sql As String = RptSQL(IIf(Field("sql") = "", "EINV_VNPT", Field("sql")), trtab, batch)
        ' trID and invKey are handed to the check operations, but the page never writes them; slog
        ' is the log argument of the static operations.
        Dim trID As Long = 0, invKey As String = "", result As String, slog As String = ""
        ' The key joins variant and do, so variant=ERP&do=wait gives "ERP:wait"; a pair not listed
        ' here, such as "SEL:createmtt", goes to Case Else.
        Select Case Field("variant") & ":" & Field("do")
            ' Each instance operation builds a new service object from the user, POS, company,
            ' shift, connection and log, and uses it for this one call only.
            Case "ES:create" : result = New EInvoiceService(u, pos, company, wshift, conn, log).CreateInvoice("", batch, sql, trtab, log)
            Case "ES:createmtt" : result = New EInvoiceService(u, pos, company, wshift, conn, log).CreateInvoiceMTT(batch, sql, trtab, log)
            Case "ES:check" : result = New EInvoiceService(u, pos, company, wshift, conn, log).checkEinv(batch, trtab, trID, invKey, log)
            Case "ES:checkmtt" : result = New EInvoiceService(u, pos, company, wshift, conn, log).checkEinvMTT(batch, trtab, trID, invKey, log)
            Case "ES:cancel" : result = New EInvoiceService(u, pos, company, wshift, conn, log).cancelEinv(batch, trtab, Field("note"), log)
            Case "ES:cancelmtt" : result = New EInvoiceService(u, pos, company, wshift, conn, log).cancelEinvMTT(batch, trtab, log)
            Case "ES:export" : result = New EInvoiceService(u, pos, company, wshift, conn, log).exportEinvMTT(batch, trtab, log)
            ' The createstatic and cancelstatic forms get the same context as plain arguments,
            ' with the tt field passed through, and they report into slog instead of the
            ' StringBuilder.
            Case "ES:createstatic" : result = EInvoiceService.createInvVNPT(sql, Field("tt"), trtab, batch, u, pos, company, wshift, conn, slog)
            Case "TNNQ:createstatic" : result = EInvoiceServiceTNNQ.createInvVNPT(sql, Field("tt"), trtab, batch, u, pos, company, wshift, conn, slog)
            Case "ERP:createstatic" : result = EInvoiceServiceForERP.createInvVNPT(sql, Field("tt"), trtab, batch, u, pos, company, wshift, conn, slog)
            Case "ERP:cancelstatic" : result = EInvoiceServiceForERP.cancelInvVNPT(Field("note"), trtab, batch, u, pos, company, wshift, conn, slog)
            Case "SEL:createstatic" : result = EInvoiceServiceForSELRITRO.createInvVNPT(sql, Field("tt"), trtab, batch, u, pos, company, wshift, conn, slog)
            ' The mst operations only need the tax code, the table and the connection, so they are
            ' called without a service object.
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
            ' The ERP check is the only check that takes a further argument, False.
            Case "ERP:check" : result = New EInvoiceServiceForERP(u, pos, company, wshift, conn, log).checkEinv(batch, trtab, trID, invKey, log, False)
            Case "ERP:cancel" : result = New EInvoiceServiceForERP(u, pos, company, wshift, conn, log).cancelEinv(batch, trtab, Field("note"), log)
            Case "ERP:mst" : result = EInvoiceServiceForERP.getMST(Field("mst"), trtab, conn)
            ' wait is static and takes the connection, the table, the batch and the tt field.
            Case "ERP:wait" : result = EInvoiceServiceForERP.waitForCreationEINV(conn, trtab, batch, Field("tt"))
            Case "ERP:trid" : result = New EInvoiceServiceForERP(u, pos, company, wshift, conn, log).getTrID(trtab, batch, conn)
            Case "SEL:create" : result = New EInvoiceServiceForSELRITRO(u, pos, company, wshift, conn, log).CreateInvoice("", batch, sql, trtab, log)
            Case "SEL:check" : result = New EInvoiceServiceForSELRITRO(u, pos, company, wshift, conn, log).checkEinv(batch, trtab, trID, invKey, log)
            Case "SEL:cancel" : result = New EInvoiceServiceForSELRITRO(u, pos, company, wshift, conn, log).cancelEinv(batch, trtab, Field("note"), log)
            Case "SEL:mst" : result = EInvoiceServiceForSELRITRO.getMST(Field("mst"), trtab, conn)
            Case Else
                ' Fail sets status 400 and writes an HTML message that lists every variant and do
                ' name, although not every pair of them is handled above.
                Fail(400, "variant=ES|TNNQ|ERP|SEL&do=create|createstatic|createmtt|check|checkmtt|cancel|cancelstatic|cancelmtt|export|mst|wait|trid")
                Return
        End Select
        ' With log=1 the result is followed by a newline, the instance log and slog; otherwise
        ' only the result is written.
        Response.Write(result & IIf(Field("log") = "1", vbLf & log.ToString() & slog, ""))
    End Sub
End Class

''' <summary>
''' EINV/Viettel.aspx?service=EINV|NXH|TNNQ&amp;do=... (signed in): the Viettel e-invoices of the signed-in
''' user's POS and company (017 SInvoice), each operation as its callers call it:
''' create (B, tt; EINV also template, seri), createsql|createid|createidlog (sql: an MD.rptSQL code,
''' B, tt, template, seri), cancel|cancellog|cancelid (B: a list "b1,b2", note), pdf|pdflog (inv,
''' template, B), list|listid|listlog (from, to), local|localid (sql, from, to), sale (tt, wshift,
''' items: JSON list of PrZaltalio, mst, cust, address, seller, email, httt, custcode, d: packed
''' sale date), status (B), token (user, pass). trtab defaults to the year's table.
''' </summary>
Public Class ViettelPage
    Inherits SitePage

    Protected Overrides Sub Run()
        ' This is the same opening as the first page: sign-in, plain text, a checked trtab and one
        ' shared connection for every service call.
        If Not SignedIn() Then Return
        Response.ContentType = "text/plain; charset=utf-8"
        Dim trtab As String = RequestTrTab()
        If trtab = "" Then Return
        Dim conn As ADODB.Connection = NewRS().ActiveConnection
        Dim u As String = Session("U_ID") & "", pos As String = Session("U_POS") & "", company As String = Session("U_Company") & ""
        ' A batch number, or a list of them, as the VNPT page takes it.
        Dim batch As String = Join(Array.ConvertAll(Split(Field("B"), ","), Function(b) CStr(CLng(Val(b)))), ","), wshift As String = Field("wshift"), log As New System.Text.StringBuilder()
        ' Every parameter is read once here, and absent ones are ""; each operation below takes
        ' only the fields it needs.
        Dim tt As String = Field("tt"), tmpl As String = Field("template"), seri As String = Field("seri"), inv As String = Field("inv"), note As String = Field("note"), dFrom As String = Field("from"), dTo As String = Field("to")
        ' Because batch can be a list here, [=BATCH] can become "12,15": B=" 12, 15x" gives 12 and
        ' 15 through Val. Without a sql field, RptSQL looks up the code "".
        Dim sql As String = RptSQL(Field("sql"), trtab, batch)
        ' result stays Nothing when no service or do matches, and the check after the dispatch
        ' turns that into a 400 answer.
        Dim result As Object
        Select Case Field("service")
            Case "EINV"
                ' The EINV service is built without the shift, unlike the NXH and TNNQ services.
                Dim svc As New SInvoice.ServiceEINV(u, pos, company, conn)
                Select Case Field("do")
                    Case "create" : result = svc.CreateInvoice(tt, batch, trtab, tmpl, seri)
                    Case "createsql" : result = svc.CreateInvoiceSQL(sql, tt, batch, trtab, tmpl, seri, log)
                    Case "createid" : result = svc.CreateInvoiceSQLUseID(sql, tt, batch, trtab, tmpl, seri, log)
                    Case "cancel" : result = svc.CancelInvoice(batch, note)
                    Case "cancellog" : result = svc.CancelInvoiceLog(batch, note, log)
                    Case "cancelid" : result = svc.CancelInvoiceLogUseID(batch, note, log)
                    Case "pdf" : result = svc.RepresentationFile(inv, tmpl, batch)
                    Case "pdflog" : result = svc.RepresentationFileLog(inv, tmpl, batch, log)
                    Case "list" : result = svc.GetListInvoiceDataControl(dFrom, dTo)
                    Case "listid" : result = svc.GetListInvoiceDataControlUseID(dFrom, dTo)
                    Case "listlog" : result = svc.GetListInvoiceDataControlLog(dFrom, dTo)
                    Case "local" : result = svc.GetZaltalioData(sql, dFrom, dTo)
                    Case "localid" : result = svc.GetZaltalioDataUseID(sql, dFrom, dTo)
                End Select
            Case "NXH", "TNNQ"
                ' The two classes share the names of their common operations (called late-bound).
                Dim nxh As Boolean = Field("service") = "NXH"
                ' CObj on the first branch gives If() the common type Object, so either class fits
                ' in svc; every call on svc below is then resolved at run time by member name.
                Dim svc As Object = If(nxh, CObj(New SInvoice.ServiceEinvZaltalioNXH(u, pos, company, conn, wshift)), New SInvoice.ServiceEinvZaltalioTNNQ(u, pos, company, conn, wshift))
                Select Case Field("do")
                    ' The create operation has a different name in each class: CreateInvoice for
                    ' NXH and CreateInvoiceTNNQ for TNNQ.
                    Case "create" : result = If(nxh, svc.CreateInvoice(tt, batch, trtab, log), svc.CreateInvoiceTNNQ(tt, batch, trtab, log))
                    Case "createid" : result = svc.CreateInvoiceSQLUseID(sql, tt, batch, trtab, tmpl, seri, log)
                    Case "createidlog" : result = svc.CreateInvoiceSQLUseIDLog(sql, tt, batch, trtab, tmpl, seri, log)
                    Case "cancel" : result = svc.CancelInvoiceLogUseID(batch, note, log)
                    Case "pdf" : result = svc.RepresentationFileLog(inv, tmpl, batch, log)
                    Case "list" : result = svc.GetListInvoiceDataControl(dFrom, dTo)
                    Case "listid" : result = svc.GetListInvoiceDataControlUseID(dFrom, dTo)
                    Case "listlog" : result = svc.GetListInvoiceDataControlLog(dFrom, dTo)
                    Case "local" : result = svc.GetZaltalioData(sql, dFrom, dTo)
                    Case "localid" : result = svc.GetZaltalioDataUseID(sql, dFrom, dTo)
                    ' status and token are only called for NXH; for TNNQ result stays Nothing, and
                    ' the request ends in the 400 answer.
                    Case "status" : If nxh Then result = svc.GetlInvoiceTransactionUuID(batch, log)
                    Case "token" : If nxh Then result = svc.Gen_access_token(Field("user"), Field("pass"), log)
                    Case "sale"
                        If nxh Then
                            ' The NXH sale passes the items read from JSON, an empty string, 0, d
                            ' read as a whole number, and tt twice; the TNNQ call also passes
                            ' seller and custcode.
                            result = svc.createTT_Einv(tt, trtab, Items(), "", Field("mst"), Field("cust"), Field("address"), Field("email"), Field("httt"), pos, wshift, conn, log, 0, CLng(Val(Field("d"))), tt)
                        Else
                            result = svc.createTT_EinvTNNQ(tt, trtab, Items(), "", Field("mst"), Field("cust"), Field("address"), Field("seller"), Field("email"), Field("httt"), Field("custcode"), pos, wshift, conn, log, 0, CLng(Val(Field("d"))), tt)
                        End If
                End Select
        End Select
        ' Nothing here means that no service and do pair matched, that status or token was asked
        ' of TNNQ, or that the operation itself returned Nothing.
        If result Is Nothing Then
            Fail(400, "service=EINV|NXH|TNNQ&do=create|createsql|createid|createidlog|cancel|cancellog|cancelid|pdf|pdflog|list|listid|listlog|local|localid|sale|status|token")
            Return
        End If
        ' A pdf or pdflog string that starts with "00||" is sent as a file: the four-character
        ' prefix is dropped and the rest is decoded from Base64. AndAlso keeps StartsWith from
        ' being called on a result that is not a string.
        If TypeOf result Is String AndAlso Field("do").StartsWith("pdf") AndAlso result.StartsWith("00||") Then
            Response.ContentType = "application/pdf"
            Response.BinaryWrite(Convert.FromBase64String(result.Substring(4)))
            Return
        End If
        ' A string result is written as it is, and any other result, such as a list or a model
        ' object, is written as JSON; log=1 adds the log after a newline.
        Response.Write(IIf(TypeOf result Is String, result, Newtonsoft.Json.JsonConvert.SerializeObject(result)) & IIf(Field("log") = "1", vbLf & log.ToString(), ""))
    End Sub

    Private Function Items() As List(Of SInvoice.Model.PrZaltalio)
        ' An absent or empty items field is read as "[]", so the sale calls get an empty list and
        ' never Nothing.
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of SInvoice.Model.PrZaltalio))(IIf(Field("items") = "", "[]", Field("items")))
    End Function
End Class
