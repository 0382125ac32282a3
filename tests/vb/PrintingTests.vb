Public Class PrintingTests
    <Fact>
    Public Sub AmountInWordsPerCurrency()
        Assert.Equal("M&#7897t tri&#7879u hai tr&#259m ba m&#432&#417i t&#432 ngàn n&#259m tr&#259m sáu m&#432&#417i l&#259m &#273&#7891ng.", PRINTING.Printutils.bang_chu(1234565, "VND"))
        Assert.Equal(" twelve dollars and  thirty cents.", PRINTING.Printutils.bang_chu(12.3, "USD"))
        Assert.Equal("one hundred five baht .", PRINTING.Printutils.bang_chu(105, "THB"))
        Assert.Equal("ສອງພັນສິບເອັດ ກີບ.", PRINTING.Printutils.bang_chu(2011, "LAK"))
        Assert.Equal(PRINTING.Printutils.bang_chu(2011, "LAK"), PRINTING.Printutils.bang_chu(2011, ""))
        Assert.Equal("[Unknown language]", PRINTING.Printutils.bang_chu(5, "EUR"))
    End Sub

    <Fact>
    Public Sub VietnameseWordsForTeensZeroAndSign()
        Assert.Equal("M&#432&#7901i l&#259m", PRINTING.Printutils.bang_chu(15))
        Assert.Equal("Hai m&#432&#417i m&#7889t", PRINTING.Printutils.bang_chu(21))
        Assert.Equal("Không", PRINTING.Printutils.bang_chu(0.4))
        Assert.Equal("Âm hai", PRINTING.Printutils.bang_chu(-2))
    End Sub

    <Fact>
    Public Sub NegativeDollarsKeepPositiveCents()
        Assert.Equal("(negative)  twelve dollars and  thirty cents.", PRINTING.Printutils.bang_chu(-12.3, "USD"))
    End Sub
End Class
