Imports System.Net

Public Class ViettelTests
    ''' <summary>
    ''' Admin endpoint of the local Viettel stub.
    ''' </summary>
    Const Stub As String = "http://127.0.0.1:9085/admin?do="

    Shared Sub New()
        Dim wc As New WebClient()
        ' The VNPT stub is not reset here; it gains an account and range DD for POS 9. The Viettel
        ' stub is reset and given a seller and series K24TAA and K24TBB of 50 each.
        wc.DownloadString("http://127.0.0.1:9084/admin?do=account&acct=vacct&acpass=vacpw&user=vuser&pass=vpw")
        wc.DownloadString("http://127.0.0.1:9084/admin?do=range&pattern=1/001&serial=DD/24E&size=20")
        wc.DownloadString(Stub & "reset")
        wc.DownloadString(Stub & "account&user=seller&pass=pw")
        wc.DownloadString(Stub & "range&template=1/001&series=K24TAA&size=50")
        wc.DownloadString(Stub & "range&template=1/001&series=K24TBB&size=50")
        ' Deletes are limited to the ids this class inserts. Company 201 is set to VIETTEL and 202
        ' to VNPT through EINVTYPE params, POS 8 has no signing row, and batches 500–510 get one
        ' line each. The final setval moves the id sequence past the seeded maximum so sale rows
        ' get new ids.
        Db.Exec("Delete From MD.Company Where I In (2, 3)", "Delete From POS Where I In (7, 8, 9)", "Delete From EINVSign Where POS In (7, 9)", "Delete From MD.sysparams Where paramClass In ('201', '202')",
                "Delete From WShift Where I=9", "Delete From MD.P Where I=9", "Delete From EINVSeri Where POS In (7, 9)", "Delete From T2011 Where DstID In (7, 8, 9)", "Delete From BOS.TT Where C='411'", "Delete From InvMaster Where I=70", "Delete From EInvSeriMaster Where SeriGrp=70", "Delete From EInvSeriGrp Where I=70", "Delete From EInvSeri_Remake Where POS=7",
                "Insert Into MD.Company (c, n, address, i) Values ('201', 'Petro Two', '2 Main St', 2)",
                "Insert Into MD.Company (c, n, address, i) Values ('202', 'Petro Three', '3 Main St', 3)",
                "Insert Into POS (c, n, address, i) Values ('201A', 'Station 2A', '7 River Rd', 7), ('201B', 'Station 2B', '8 River Rd', 8), ('202A', 'Station 3A', '9 River Rd', 9)",
                "Insert Into MD.P (c, n, i) Values ('E5RON92', 'Xang E5 RON 92', 9)",
                "Insert Into MD.sysparams (c, sysvalue, paramclass) Values ('EINVTYPE', 'VIETTEL', '201'), ('EINVTYPE', 'VNPT', '202')",
                "Insert Into EINVSign (c, n, var1, var2, var3, t, pos) Values ('0109999999', 'vacct', '" & BosBase.BUtils.TBTEncrypt("vacpw") & "', 'vuser', '" & BosBase.BUtils.TBTEncrypt("vpw") & "', NULL, 9)",
                "Insert Into EINVSeri (c, n, pos, tt, einvtype) Values ('DD/24E', '1/001', 9, 411, '1')",
                "Insert Into EINVSign (c, n, var2, var3, t, pos) Values ('0100109106', 'acct', 'seller', '" & BosBase.BUtils.TBTEncrypt("pw") & "', NULL, 7)",
                "Insert Into BOS.TT (c, n, i) Values ('411', 'Retail sale', 411)",
                "Insert Into EINVSeri (c, n, pos, tt, einvtype) Values ('K24TAA', '1/001', 7, 411, '1')",
                "Insert Into InvMaster (c, n, i) Values ('K24TAA', '1/001', 70)", "Insert Into EInvSeriGrp (status, i) Values (0, 70)",
                "Insert Into EInvSeriMaster (seri, serigrp, effdate) Values (70, 70, 1830758400)", "Insert Into EInvSeri_Remake (serigrp, pos, tt) Values (70, 7, 411)",
                "Insert Into WShift (c, ca, wdate, wstatus, pos, i) Values ('CA9', 'A', 1830758400, 0, 7, 9)",
                "Insert Into T2011 (b, n, t, et, fin, d, wshift, dstid, waterid, waterclass, dir, amt, dispamt, i1, i3, i6, i13, i14, i15, i17, i) " &
                "Select b, 'HD' || b, '411', 3, 1, 1830762000, 9, 7, 9, '333001', 1, 100000, 110000, 20000, 0.1, 5, 'Company B', '0101888', '9 Road', 'b@x.vn', b * 10 + 1 From generate_series(500, 510) b",
                "Select setval(pg_get_serial_sequence('t2011', 'i'), (Select Max(i) From T2011))")
    End Sub

    Private Shared Function Context(ByVal query As String, Optional ByVal pos As String = "7") As HttpContext
        Dim ctx As HttpContext = WebContext.NewContext(query)
        ' The company follows the POS: POS 9 belongs to 202, any other to 201.
        ctx.Session("U_ID") = 101 : ctx.Session("U_POS") = pos : ctx.Session("U_Company") = IIf(pos = "9", "202", "201") : ctx.Session("DBYEAR") = "2011"
        Call New ViettelPage().ProcessRequest(ctx)
        ' The context is returned so callers can read the binary response as well as the text.
        Return ctx
    End Function

    Private Shared Function Page(ByVal query As String, Optional ByVal pos As String = "7") As String
        Return Context(query, pos).Response.Output.ToString()
    End Function

    Private Shared Function Row(ByVal batch As String) As String
        ' ET=3 selects the invoice line of batch B, and a NULL U4 shows as "null".
        Return BOSG.mdef.GetSQLVal(Db.NewRS(), "Select Coalesce(U4::text, 'null') || '|' || Coalesce(i11, '') || '|' || Coalesce(i12, '') From T2011 Where ET=3 And B=" & CLng(batch))
    End Function

    <Fact>
    Public Sub EinvServiceCreatesPrintsListsAndCancels()
        Dim today As String = DateTime.Now.ToString("dd/MM/yyyy")
        ' The "||" fields are a word token, invoice number 1, an empty field, true and code 0. The
        ' row then reads "0|K24TBB|1".
        Assert.Matches("^\w+\|\|1\|\|\|\|true\|\|0\|\|", Page("service=EINV&do=create&tt=411&B=500&template=1/001&seri=K24TBB"))
        Assert.Equal("0|K24TBB|1", Row(500))
        ' A batch field is taken as a number, as the VNPT page takes it.
        Assert.Matches("^\w+\|\|2\|\|\|\|true\|\|0\|\|", Page("service=EINV&do=createsql&tt=411&B=504x&template=1/001&seri=K24TBB&sql=EINV_VIETTEL"))
        ' K24TBB's next number is 2.
        Assert.Equal("0|K24TBB|2", Row(504))
        ' NXH publishes from the same data query when the service does not hold the batch yet.
        Assert.Matches("^\w+\|\|\d+\|\|\|\|true\|\|", Page("service=NXH&do=createidlog&tt=411&B=505&template=1/001&seri=K24TAA&sql=EINV_VIETTEL"))
        Assert.Matches("^0\|K24TAA\|\d+$", Row(505))
        ' The PDF is read as ASCII. Taxable 100000 at 10% gives the tax of 10000 it prints.
        Dim pdf As String = System.Text.Encoding.ASCII.GetString(WebContext.ResponseBytes(Context("service=EINV&do=pdf&inv=K24TBB1&template=1/001&B=500")))
        Assert.StartsWith("%PDF", pdf)
        Assert.Contains("K24TBB1", pdf)
        Assert.Contains("VAT 10%: taxable 100000, tax 10000", pdf)
        ' For the EINV service the list's fkey is batch 500 padded to ten digits.
        Assert.Contains("""fkey"":""0000000500""", Page("service=EINV&do=list&from=" & today & "&to=" & today))
        ' The other services reach the same list with a token.
        Assert.Contains("""fkey"":""0000000500""", Page("service=NXH&do=list&from=" & today & "&to=" & today))
        Assert.StartsWith("0||HD500: Hủy hóa đơn điện tử K24TBB1 thành công.", Page("service=EINV&do=cancel&B=500&note=wrong"))
    End Sub

    <Fact>
    Public Sub StandInErrorCodeIsReported()
        ' Template 9/009 and series ZZ fail with code 2. The row gets U4 3 and i11 ZZ, with no
        ' number.
        Assert.StartsWith("||||||false||2||", Page("service=EINV&do=create&tt=411&B=503&template=9/009&seri=ZZ"))
        Assert.Equal("3|ZZ|", Row(503))
        ' A batch that the data query finds no line of is answered with the failure, not an empty text.
        Db.Exec("Update T2011 Set WaterID=99 Where B=506")
        ' With WaterID 99 the data query finds no line of batch 506, and the answer carries code
        ' 99.
        Assert.StartsWith("||||||false||99||Chứng từ không tồn tại", Page("service=TNNQ&do=createidlog&tt=411&B=506&sql=EINV_VIETTEL"))
    End Sub
    ''' <summary>
    ''' One line of product 9: 5 at 20000 gives 100000, and VAT 10 gives 110000.
    ''' </summary>
    Const Items As String = "[{""productId"":""9"",""donGia"":20000,""soluong"":5,""perVAT"":10,""tienHang"":100000,""dispamt"":110000,""thueBVMT"":0}]"

    Private Shared Function SaleOf(ByVal service As String, Optional ByVal pos As String = "7") As String()
        ' Posts a sale at shift 9 with buyer fields and items, and returns the answer split on
        ' "|".
        Return Page("service=" & service & "&do=sale&tt=411&wshift=9&d=1830762000&mst=0101777&cust=Company+C&address=3+Lane&email=c@x.vn&httt=1&seller=Ann&custcode=C1&items=" & Uri.EscapeDataString(Items), pos).Split("|"c)
    End Function

    Private Shared Function Pdf(ByVal service As String, ByVal invoice As String, ByVal batch As String) As String
        Dim ctx As HttpContext = Context("service=" & service & "&do=pdf&template=1/001&inv=" & invoice & "&B=" & batch)
        ' A PDF arrives as bytes and an error as text; joining both lets either be checked.
        Return System.Text.Encoding.UTF8.GetString(WebContext.ResponseBytes(ctx)) & ctx.Response.Output.ToString()
    End Function

    <Fact>
    Public Sub NxhSaleIsInvoicedFoundAgainPrintedAndCancelled()
        Dim sale As String() = SaleOf("NXH")
        ' The NXH fields are status, batch, an id, template, serial and number.
        Assert.Equal("OK|1/001|K24TAA", sale(0) & "|" & sale(3) & "|" & sale(4))
        Dim b As String = sale(1), invoice As String = "K24TAA" & sale(5)
        ' Insert(6, "|") splits K24TAA and the number to match i11|i12.
        Assert.Equal("0|" & invoice.Insert(6, "|"), Row(b))
        Assert.StartsWith("1|Hoá đơn điện tử |K24TAA|" & sale(5) & "|1/001|", Page("service=NXH&do=status&B=" & b))
        ' Two batches, one a record each; batch 1 has no local document and carries nothing of the first.
        Dim two As String() = Split(Page("service=NXH&do=status&B=" & b & ",1"), "</br>")
        Assert.StartsWith("1|Hoá đơn điện tử |K24TAA|", two(0))
        Assert.StartsWith("99|", two(1))
        Assert.EndsWith("||||", two(1))
        ' Invoicing the batch again finds its invoice on the service instead of making a second one.
        Assert.StartsWith("||||||true||00||", Page("service=NXH&do=create&tt=411&B=" & b))
        ' The stub's state holds the id from field 2, padded to ten digits and quoted, exactly
        ' once: the split count minus one is the number of occurrences.
        Assert.Equal(1, New WebClient().DownloadString(Stub & "state").Split(New String() {"""" & CLng(sale(2)).ToString("D10") & """"}, StringSplitOptions.None).Length - 1)
        Assert.Contains(invoice, Pdf("NXH", invoice, b))
        Assert.StartsWith("0||TT" & b & ": Hủy hóa đơn điện tử " & invoice & " thành công.", Page("service=NXH&do=cancel&note=x&B=" & b))
        ' After the cancel the status is -1.
        Assert.StartsWith("-1|", Page("service=NXH&do=status&B=" & b))
    End Sub

    <Fact>
    Public Sub TnnqSaleIsInvoicedPrintedListedAndCancelled()
        Dim sale As String() = SaleOf("TNNQ")
        ' For TNNQ, field 2 is the shift code CA9 instead of an id.
        Assert.Equal("OK|CA9|1/001|K24TAA", sale(0) & "|" & sale(2) & "|" & sale(3) & "|" & sale(4))
        Dim b As String = sale(1), invoice As String = "K24TAA" & sale(5), today As String = DateTime.Now.ToString("dd/MM/yyyy")
        Assert.Equal("0|" & invoice.Insert(6, "|"), Row(b))
        Assert.Contains(invoice, Pdf("TNNQ", invoice, b))
        ' Invoicing it again from the data query finds it on the service and stores the program's date.
        Assert.StartsWith("||||||true||00||", Page("service=TNNQ&do=createidlog&tt=411&B=" & b & "&sql=EINV_VIETTEL"))
        ' i5 lies between today's DateParse value and 86400 later.
        Assert.InRange(CDbl(BOSG.mdef.GetSQLVal(Db.NewRS(), "Select i5 From T2011 Where ET=3 And B=" & b)), CDbl(BOSL.localsetting.DateParse(today)), CDbl(BOSL.localsetting.DateParse(today) + 86400))
        ' An unknown invoice number answers code 01 with the service's error text.
        Assert.Equal("01||In hóa đơn lỗi: INVOICE_NOT_FOUND", Pdf("TNNQ", "K24TAA999", b))
        ' For TNNQ the fkey is the invoice line's id, padded to ten digits.
        Dim uuid As String = CLng(BOSG.mdef.GetSQLVal(Db.NewRS(), "Select I From T2011 Where ET=3 And B=" & b)).ToString("D10")
        Assert.Contains("""fkey"":""" & uuid & """", Page("service=TNNQ&do=list&from=" & today & "&to=" & today))
        Assert.StartsWith("0||TT" & b & ": Hủy hóa đơn điện tử " & invoice & " thành công.", Page("service=TNNQ&do=cancel&note=x&B=" & b))
    End Sub

    <Fact>
    Public Sub ConfigErrorStopsTheInvoice()
        ' POS 8 has no signing account: the sale is kept, its invoice refused with the reason.
        Dim sale As String() = SaleOf("TNNQ", "8")
        ' POS 8 has no EINVSign row, so the answer is ERRH and names the station.
        Assert.Equal("ERRH", sale(0))
        Assert.Contains("Chưa khai báo chữ ký số cho cửa hàng Station 2B", String.Join("|", sale))
        ' The row records EINVERROR and the description "TT" followed by the batch.
        Assert.Equal("3|EINVERROR|TT" & sale(1), Row(sale(1)))
    End Sub

    <Fact>
    Public Sub SaleGoesToVnptWhenTheCompanySaysSo()
        ' POS 9's company 202 is set to VNPT, so both services send to the VNPT stub with serial
        ' DD/24E in field 6 and the number in field 5.
        For Each service In New String() {"TNNQ", "NXH"}
            Dim sale As String() = SaleOf(service, "9")
            Assert.Equal("OK|1/001|DD/24E", sale(0) & "|" & sale(3) & "|" & sale(6))
            Assert.Matches("^\d+$", sale(5))
            Assert.Equal("0|DD/24E|" & sale(5), Row(sale(1)))
        Next
    End Sub
End Class
