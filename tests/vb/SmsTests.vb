Imports WebUtils.WebTool

Public Class SmsTests
    ''' <summary>
    ''' Both hosts come from the program settings, so the tests call whatever gateway those settings
    ''' name.
    ''' </summary>
    Private send As String = BosBase.BUtils.Settings("SMSHost"), status As String = BosBase.BUtils.Settings("SMSStatusHost")

    <Fact>
    Public Sub SentMessageIsListedAsARecord()
        Dim er As String = ""
        ' A GUID in the text lets the listed record's message be matched exactly.
        Dim text As String = "Ma don " & Guid.NewGuid().ToString("N")
        Assert.Equal(0, CallJSONService(send, "", "C01.12", "PETRO", "0901234567", text, 5000, er))
        Assert.Equal("", er)
        Dim records() As String = SplitJSON(CallJSONServiceGet(status, 1, Today.ToString("dd/MM/yyyy"), Today.ToString("dd/MM/yyyy"), 1, 5000, er))
        Assert.Single(records)
        Assert.StartsWith("""id"":", records(0))
        Assert.Contains("""external_id"":""C01.12"",""brand_name"":""PETRO"",""phone"":""0901234567"",""message"":""" & text & """,""status"":1", records(0))
        ' SplitJSON returns each record without its closing brace.
        Assert.DoesNotContain("}", records(0))
        Assert.Empty(SplitJSON(CallJSONServiceGet(status, 1, "01/01/2001", "02/01/2001", 1, 5000, er)))
    End Sub

    Private Shared Function Unreachable(ByVal path As String) As String
        ' No gateway answers at this address, so each call fails.
        Return "http://127.0.0.1:9" & path
    End Function

    <Fact>
    Public Sub RefusedSendAndUnreachableGateway()
        Dim er As String = ""
        ' A failed send returns -1 and puts the exception name in er. The GET returns the text
        ' "-1" instead, and ExtractResult of empty text is also -1.
        Assert.Equal(-1, CallJSONService(Unreachable("/sms/send"), "", "C01.12", "PETRO", "0901234567", "x", 2000, er))
        Assert.Contains("WebException", er)
        er = ""
        Assert.Equal("-1", CallJSONServiceGet(Unreachable("/sms/list?x="), 1, "", "", 10, 2000, er))
        Assert.Contains("WebException", er)
        Assert.Equal(-1, ExtractResult(""))
    End Sub
End Class
