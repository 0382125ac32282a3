''' <summary>
''' Tests two session registries through their public calls only. A call-center user's queued number
''' is read once as the latest number, then as empty with the earlier time kept, and it shows in the
''' session listing. The pump-session status compares a session to a pump's owner: 0 for the owner,
''' 1 for another session, -1 after that pump's session ends, and -2 for a pump that never had one
''' or after all sessions end.
''' </summary>
Public Class AppTests
    <Fact>
    Public Sub CallCenterCallIsReadOnceThenEmpty()
        CallCenterAddCall("cc-an", "0901")
        CallCenterAddCall("cc-an", "0902")
        ' tel and callTime start at values no read would give. The second read must overwrite tel
        ' with "" but leave callTime at the first read's time.
        Dim tel As String = "x", callTime As Long = -5
        CallCenterReadCall("cc-an", tel, callTime)
        Assert.Equal("0902", tel)
        ' The read stamps callTime with SQLgetDate, so it is at most five seconds before the
        ' check's own SQLgetDate.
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
        ' The listing row ends in 1 while the pump has a session; after EndAll the listing is "".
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
End Class
