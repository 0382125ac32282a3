Public Class AppTests
    <Fact>
    Public Sub CallCenterCallIsReadOnceThenEmpty()
        CallCenterAddCall("cc-an", "0901")
        CallCenterAddCall("cc-an", "0902")
        Dim tel As String = "x", callTime As Long = -5
        CallCenterReadCall("cc-an", tel, callTime)
        Assert.Equal("0902", tel)
        Assert.InRange(BOSL.localsetting.SQLgetDate() - callTime, 0L, 5L)
        Dim firstTime As Long = callTime
        CallCenterReadCall("cc-an", tel, callTime)
        Assert.Equal("", tel)
        Assert.Equal(firstTime, callTime)
        CallCenterReadCall("cc-nobody", tel, callTime)
        Assert.Equal("", tel)
        Assert.Contains("<tr><td>cc-an<td>0902<td>" & BOSL.localsetting.DateTimeStrVN(firstTime) & "<td>1", CallCenterSessionInfo())
    End Sub

    <Fact>
    Public Sub PumpSessionOwnership()
        S3PumpSessionOverWrite(7, "sessA", "10.0.0.1")
        Assert.Equal(0, S3PumpSessionStatus(7, "sessA"))
        Assert.Equal(1, S3PumpSessionStatus(7, "sessB"))
        Assert.Equal(-2, S3PumpSessionStatus(8, "sessA"))
        Assert.Contains("<tr><td>7<td>sessA<td>10.0.0.1<td>1", S3PumpSessionInfo())
        S3PumpSessionOverWrite(7, "sessB", "10.0.0.2")
        Assert.Equal(1, S3PumpSessionStatus(7, "sessA"))
        S3PumpSessionEnd(7)
        Assert.Equal(-1, S3PumpSessionStatus(7, "sessA"))
        S3PumpSessionOverWrite(8, "sessA", "10.0.0.1")
        S3PumpSessionEndAll()
        Assert.Equal(-2, S3PumpSessionStatus(7, "sessB"))
        Assert.Equal(-2, S3PumpSessionStatus(8, "sessA"))
        Assert.Equal("", S3PumpSessionInfo())
    End Sub

    <Fact>
    Public Sub LoginPageFillsTheSessionFromTheUsersRow()
        Db.Exec("Delete From MD.Users", "Delete From POS", "Delete From MD.Company",
                "Insert Into MD.Company (c, n, i) Values ('C01', 'Petro One', 1)",
                "Insert Into POS (c, n, i) Values ('12', 'Station 12', 5)",
                "Insert Into MD.Users (c, n, pos, company, i) Values ('an', 'Nguyen An', 5, 1, 101)")
        Dim ctx = WebContext.Answer(New LoginPage(), "u=an")
        Assert.Equal(200, ctx.Response.StatusCode)
        Assert.Contains("Signed in: an - Nguyen An", ctx.Response.Output.ToString())
        Assert.Equal(101L, ctx.Session("U_ID"))
        Assert.Equal("5", ctx.Session("U_POS"))
        Assert.Equal("12", ctx.Session("U_POSNAME"))
        Assert.Equal("C01", ctx.Session("U_COMPANY"))
        Assert.Equal("2011", ctx.Session("DBYEAR"))
        ctx = WebContext.Answer(New LoginPage(), "u=an' Or '1'='1")
        Assert.Equal(403, ctx.Response.StatusCode)
        Assert.Null(ctx.Session("U_ID"))
    End Sub
End Class
