Imports System.Net

Public Class ViettelTests
    Const Stub As String = "http://127.0.0.1:9085/admin?do="

    Shared Sub New()
        Dim wc As New WebClient()
        wc.DownloadString(Stub & "reset")
        wc.DownloadString(Stub & "account&user=seller&pass=pw")
        wc.DownloadString(Stub & "range&template=1/001&series=K24TAA&size=50")
        Db.Exec("Delete From MD.Company Where I=2", "Delete From POS Where I=7", "Delete From EINVSign Where POS=7", "Delete From MD.sysparams Where paramClass='201'",
                "Delete From WShift Where I=9", "Delete From MD.P Where I=9", "Delete From EINVSeri Where POS=7", "Delete From T2011 Where DstID=7",
                "Insert Into MD.Company (c, n, address, i) Values ('201', 'Petro Two', '2 Main St', 2)",
                "Insert Into POS (c, n, address, i) Values ('201A', 'Station 2A', '7 River Rd', 7)",
                "Insert Into MD.P (c, n, i) Values ('E5RON92', 'Xang E5 RON 92', 9)",
                "Insert Into MD.sysparams (c, sysvalue, paramclass) Values ('EINVTYPE', 'VIETTEL', '201')",
                "Insert Into EINVSign (c, n, var2, var3, t, pos) Values ('0100109106', 'acct', 'seller', '" & BosBase.BUtils.TBTEncrypt("pw") & "', NULL, 7)",
                "Insert Into WShift (c, ca, wdate, wstatus, pos, i) Values ('CA9', 'A', 1830758400, 0, 7, 9)",
                "Insert Into T2011 (b, n, t, et, fin, d, wshift, dstid, waterid, waterclass, dir, amt, dispamt, i1, i3, i6, i13, i14, i15, i17, i) " &
                "Select b, 'HD' || b, '411', 3, 1, 1830762000, 9, 7, 9, '333001', 1, 100000, 110000, 20000, 0.1, 5, 'Company B', '0101888', '9 Road', 'b@x.vn', b * 10 + 1 From generate_series(500, 510) b")
    End Sub

    Private Shared Function Context(ByVal query As String) As HttpContext
        Dim ctx As HttpContext = WebContext.NewContext(query)
        ctx.Session("U_ID") = 101 : ctx.Session("U_POS") = "7" : ctx.Session("U_Company") = "201" : ctx.Session("DBYEAR") = "2011"
        Call New ViettelPage().ProcessRequest(ctx)
        Return ctx
    End Function

    Private Shared Function Page(ByVal query As String) As String
        Return Context(query).Response.Output.ToString()
    End Function

    Private Shared Function Row(ByVal batch As Integer) As String
        Return BOSG.mdef.GetSQLVal(Db.NewRS(), "Select Coalesce(U4::text, 'null') || '|' || Coalesce(i11, '') || '|' || Coalesce(i12, '') From T2011 Where B=" & batch)
    End Function

    <Fact>
    Public Sub EinvServiceCreatesPrintsListsAndCancels()
        Dim today As String = DateTime.Now.ToString("dd/MM/yyyy")
        Assert.Matches("^\w+\|\|1\|\|\|\|true\|\|0\|\|", Page("service=EINV&do=create&tt=411&B=500&template=1/001&seri=K24TAA"))
        Assert.Equal("0|K24TAA|1", Row(500))
        Dim pdf As String = System.Text.Encoding.ASCII.GetString(WebContext.ResponseBytes(Context("service=EINV&do=pdf&inv=K24TAA1&template=1/001&B=500")))
        Assert.StartsWith("%PDF", pdf)
        Assert.Contains("K24TAA1", pdf)
        Assert.Contains("""fkey"":""0000000500""", Page("service=EINV&do=list&from=" & today & "&to=" & today))
        ' The other services reach the same list with a token.
        Assert.Contains("""fkey"":""0000000500""", Page("service=NXH&do=list&from=" & today & "&to=" & today))
        Assert.StartsWith("0||HD500: Hủy hóa đơn điện tử K24TAA1 thành công.", Page("service=EINV&do=cancel&B=500&note=wrong"))
        Assert.Contains("Hóa đơn xóa bỏ", New WebClient() With {.Encoding = System.Text.Encoding.UTF8}.DownloadString(Stub & "state"))
    End Sub

    <Fact>
    Public Sub StandInErrorCodeIsReported()
        Assert.StartsWith("||||||false||2||", Page("service=EINV&do=create&tt=411&B=503&template=9/009&seri=ZZ"))
        Assert.Equal("3|ZZ|", Row(503))
    End Sub
End Class
