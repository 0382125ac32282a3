Imports System.Net

Public Class VNPTTests
    ''' <summary>
    ''' Admin endpoint of the local VNPT stub; the text after do= is the command.
    ''' </summary>
    Const Stub As String = "http://127.0.0.1:9084/admin?do="

    Shared Sub New()
        Dim wc As New WebClient()
        ' The stub is reset, then given the account and three serial ranges of sizes 20, 1 and 5.
        ' BB's single number is what the used-up-range test exhausts.
        wc.DownloadString(Stub & "reset")
        wc.DownloadString(Stub & "account&acct=acct&acpass=acpw&user=user&pass=pw")
        For Each r In New String() {"1/001&serial=AA/24E&size=20", "1/001&serial=BB/24E&size=1", "1/001&serial=CC/24E&size=5"}
            wc.DownloadString(Stub & "range&pattern=" & r)
        Next
        ' Seeds company 101 and POS 5 and 6. POS 6's stored password differs from the stub
        ' account, and a backup row maps BB to CC for POS 5. Shifts 2 and 3 are added, and batches
        ' 100–115 get three lines each, where line l has amt 100000*l, dispamt 110000*l and id
        ' b*10+l.
        Db.Exec("Delete From MD.Users", "Delete From POS", "Delete From MD.Company", "Delete From MD.P", "Delete From MD.Customer", "Delete From EINVSign", "Delete From EINVSeri", "Delete From EINVLog", "Delete From WShift", "Delete From T2011",
                "Insert Into MD.Company (c, n, address, i) Values ('101', 'Petro One', '1 Main St', 1)",
                "Insert Into POS (c, n, address, i) Values ('12', 'Station 12', '12 Harbor Rd', 5), ('14', 'Station 14', '14 Hill Rd', 6)",
                "Insert Into MD.P (c, n, i) Values ('DO', 'Diesel', 1)",
                "Insert Into MD.Customer (c, n, i) Values ('KH01', 'Company A', 1)",
                "Insert Into EINVSign (c, n, var1, var2, var3, t, pos) Values ('0101234567', 'acct', '" & BosBase.BUtils.TBTEncrypt("acpw") & "', 'user', '" & BosBase.BUtils.TBTEncrypt("pw") & "', NULL, 5)",
                "Insert Into EINVSign (c, n, var1, var2, var3, t, pos) Values ('0101234567', 'acct', '" & BosBase.BUtils.TBTEncrypt("acpw") & "', 'user', '" & BosBase.BUtils.TBTEncrypt("bad") & "', NULL, 6)",
                "Insert Into EINVSign (c, n, var2, t, pos) Values ('BB/24E', '1/001', 'CC/24E', 1, 5)",
                "Insert Into EINVSeri (c, n, pos, einvtype) Values ('AA/24E', '1/001', 5, 'VNPT'), ('AA/24E', '1/001', 6, 'VNPT')",
                "Insert Into WShift (c, ca, wdate, pos, i) Values ('CA1', 'A', 1830758400, 5, 2), ('CA2', 'A', 1830758400, 6, 3)",
                "Insert Into T2011 (b, n, t, et, fin, d, wshift, dstid, srcid, waterid, waterclass, dir, amt, dispamt, i1, i3, i6, i13, i14, i15, i17, i) " &
                "Select b, 'HD' || b, '411', 3, 1, 1830762000, 2, 5, 1, 1, '333001', -1, 100000 * l, 110000 * l, 20000, 0.1, 5 * l, 'Company A', '0101999', '5 Road', 'a@x.vn', b * 10 + l From generate_series(100, 115) b, generate_series(1, 3) l")
    End Sub

    ''' <summary>
    ''' Session of user 101 at the given POS (5 by default) within company 101.
    ''' </summary>
    Private Shared Function Page(ByVal query As String, Optional ByVal pos As String = "5") As String
        Dim ctx As HttpContext = WebContext.NewContext(query)
        ctx.Session("U_ID") = 101 : ctx.Session("U_POS") = pos : ctx.Session("U_Company") = "101" : ctx.Session("DBYEAR") = "2011"
        Call New VNPTPage().ProcessRequest(ctx)
        Return ctx.Response.Output.ToString()
    End Function

    Private Shared Function Row(ByVal batch As Integer) As String
        ' Reads the batch's first line (batch 100 gives id 1001) as "U4|i11|i12|i6>1000000".
        ' Seeded i6 is at most 15, so the last field is false until a cancel raises it.
        Return BOSG.mdef.GetSQLVal(Db.NewRS(), "Select U4 || '|' || Coalesce(i11, '') || '|' || Coalesce(i12, '') || '|' || (i6 > 1000000) From T2011 Where I=" & batch * 10 + 1)
    End Function

    <Fact>
    Public Sub EachVariantCreatesChecksAndCancels()
        Dim b As Integer = 100
        ' Each variant works on its own batch, from 100 upward.
        For Each v In New String() {"ES", "TNNQ", "ERP", "SEL"}
            Dim created As String = Page("variant=" & v & "&do=create&B=" & b & "&wshift=2")
            If v = "ERP" Then Assert.StartsWith("<td><font color='green'><b>Success</b></font></td><td>1/001</td><td>AA/24E</td>", created) Else Assert.StartsWith("OKH|1/001|AA/24E|", created)
            ' After creation U4 is 0, i11 is the serial and i12 a number, possibly zero-padded.
            Assert.Matches("^0\|AA/24E\|0*\d+\|false$", Row(b))
            ' The invoice of the three lines, kept under the batch's first line.
            Dim view As String = WebUtility.HtmlDecode(WebUtility.HtmlDecode(Page("variant=ES&do=export&B=" & b)))
            ' The three lines total 100000+200000+300000=600000. Tax at 0.1 is 60000, and the sum
            ' is 660000.
            Assert.Contains("<Total>600000</Total>", view)
            Assert.Contains("<VATAmount>60000</VATAmount>", view)
            Assert.Contains("<Amount>660000</Amount>", view)
            If v = "ES" OrElse v = "TNNQ" Then
                ' For ES and TNNQ a repeated create answers CHECKOK, and the row stays created.
                Assert.StartsWith("CHECKOK|", Page("variant=" & v & "&do=create&B=" & b & "&wshift=2"))
                Assert.StartsWith("0|AA/24E|", Row(b))
            End If
            ' A live invoice checks as status 1 and a cancelled one as status 5.
            Assert.Matches("^1\|AA/24E\|\d+\|\d+\|\|Hóa đơn đang hiện hành", Page("variant=" & v & "&do=check&B=" & b))
            Assert.Contains("Hủy hóa đơn điện tử thành công.", Page("variant=" & v & "&do=cancel&B=" & b & "&note=wrong"))
            Assert.StartsWith("5|AA/24E|", Page("variant=" & v & "&do=check&B=" & b))
            Assert.EndsWith("|true", Row(b))
            b += 1
        Next
        Assert.Equal("2", BOSG.mdef.GetSQLVal(Db.NewRS(), "Select Count(*) From EINVLog Where B=100"))
        ' A shift that the shift table does not hold is not an old shift: the invoice is made.
        ' A line amount with a fraction is sent with a "." also where the server's culture writes ",".
        Db.Exec("Update T2011 Set Amt=Amt+0.5 Where B Between 113 And 115")
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' vi-VN writes "," for decimals. The Finally block restores the thread's culture so later
        ' tests are unaffected.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("vi-VN")
        Try
            b = 113
            For Each v In New String() {"ES", "SEL", "TNNQ"}
                ' Shift 99 is not in WShift.
                Assert.StartsWith("OKH|1/001|AA/24E|", Page("variant=" & v & "&do=create&B=" & b & "&wshift=99"))
                Assert.Contains("<Total>100000.5</Total>", WebUtility.HtmlDecode(WebUtility.HtmlDecode(Page("variant=ES&do=export&B=" & b))))
                b += 1
            Next
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub CashRegisterInvoiceCreateExportAndCancel()
        Assert.StartsWith("OKH|1/001|AA/24E|", Page("variant=ES&do=createmtt&B=104&wshift=2"))
        Dim view As String = WebUtility.HtmlDecode(WebUtility.HtmlDecode(Page("variant=ES&do=export&B=104")))
        Assert.Contains("<key>", view)
        Assert.Matches("<THHDVu>(<!\[CDATA\[)?Diesel", view)
        ' cancelmtt answers "OK|1|" instead of the cancel message of the ordinary cancel.
        Assert.StartsWith("OK|1|", Page("variant=TNNQ&do=cancelmtt&B=104"))
        ' The other variant's cash-register invoice leaves none of its template's placeholders.
        Assert.StartsWith("OKH|1/001|AA/24E|", Page("variant=TNNQ&do=createmtt&B=108&wshift=2"))
        view = WebUtility.HtmlDecode(WebUtility.HtmlDecode(Page("variant=TNNQ&do=export&B=108")))
        Assert.DoesNotContain("[NMua:", view)
        Assert.Contains("<DCTDTu><![CDATA[a@x.vn]]></DCTDTu>", view)
        ' The tax group of batch 108's three lines: rate 10, taxable 600000, tax 60000.
        Assert.Matches("<LTSuat>\s*<TSuat>10</TSuat>\s*<ThTien>600000</ThTien>\s*<TThue>60000</TThue>", view)
        Assert.StartsWith("5|", Page("variant=ES&do=checkmtt&B=104"))
    End Sub

    <Fact>
    Public Sub DecreeFormIsForTheListedCompaniesOnly()
        ' Company 101 is not company 1011 of the list: its lines keep the classic totals without tax.
        Db.Exec("Insert Into MD.sysparams (c, sysvalue, paramclass) Values ('einv_nd123_list_Company', '1011,205', '79')")
        ' The list row is deleted right after the create, so it does not reach other tests.
        Assert.StartsWith("OKH|", Page("variant=ES&do=create&B=112&wshift=2"))
        Db.Exec("Delete From MD.sysparams Where C='einv_nd123_list_Company'")
        Assert.Contains("<Total>100000</Total>", WebUtility.HtmlDecode(WebUtility.HtmlDecode(Page("variant=ES&do=export&B=112"))))
    End Sub

    <Fact>
    Public Sub UsedUpRangeMovesToTheBackupSerial()
        ' POS 5 is pointed at BB, whose range holds one number. The first create uses it, the
        ' second answers error 21 and moves EINVSeri to CC through the backup row, and a retry
        ' succeeds on CC. AA is restored at the end.
        Db.Exec("Update EINVSeri Set C='BB/24E' Where POS=5")
        Assert.StartsWith("OKH|1/001|BB/24E|", Page("variant=ES&do=create&B=105&wshift=2"))
        Assert.StartsWith("ERRH|21|", Page("variant=ES&do=create&B=106&wshift=2"))
        Assert.Equal("CC/24E", BOSG.mdef.GetSQLVal(Db.NewRS(), "Select C From EINVSeri Where POS=5"))
        Assert.StartsWith("OKH|1/001|CC/24E|", Page("variant=ES&do=create&B=106&wshift=2"))
        Db.Exec("Update EINVSeri Set C='AA/24E' Where POS=5")
    End Sub

    <Fact>
    Public Sub StaticWrappersRunTheirOwnVariant()
        ' A document dated ahead: the SEL variant refuses it (error 22), also through its wrapper.
        Db.Exec("Update T2011 Set D=D+35942400 Where B=109")
        ' SEL refuses with error 22 through createstatic, while TNNQ's createstatic creates
        ' normally.
        Assert.StartsWith("ERR|22|", Page("variant=SEL&do=createstatic&B=109&wshift=2"))
        Assert.StartsWith("OKH|1/001|AA/24E|", Page("variant=TNNQ&do=createstatic&B=110&wshift=2"))
    End Sub

    <Fact>
    Public Sub ServiceErrorAndBuyerLookup()
        ' Batch 107 is moved to POS 6, whose signing password the stub rejects. The check answers
        ' 4, SEL's create answers ERRH|1, and the row gets U4 3, EINVERROR and its description.
        Db.Exec("Update T2011 Set DstID=6, WShift=3 Where B=107")
        Assert.StartsWith("4|", Page("variant=ES&do=check&B=107", "6"))
        Assert.StartsWith("ERRH|1|", Page("variant=SEL&do=create&B=107&wshift=3", "6"))
        Assert.Equal("3|EINVERROR|HD107|false", Row(107))
        ' The services that check first answer the check's error instead of an empty text.
        Assert.StartsWith("ERR|4|", Page("variant=ES&do=create&B=107&wshift=3", "6"))
        Assert.StartsWith("ERR|4|", Page("variant=TNNQ&do=create&B=107&wshift=3", "6"))
        ' A refused invoice's description with an apostrophe is written back with its error.
        Db.Exec("Update T2011 Set DstID=6, WShift=3, N='Bill''s 111' Where B=111")
        ' The answer is not checked; the assert reads the row written back.
        Page("variant=ERP&do=create&B=111&wshift=3", "6")
        Assert.StartsWith("3|EINVERROR|Bill's 111|", Row(111))
        ' The lookup answers name, address and email matching the buyer fields seeded on the
        ' lines, and an unknown tax code gives empty text.
        Assert.Equal("Company A|5 Road|a@x.vn", Page("variant=ES&do=mst&mst=0101999"))
        Assert.Equal("", Page("variant=SEL&do=mst&mst=none"))
    End Sub
End Class
