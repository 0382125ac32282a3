Imports WebUtils.WebTool

''' <summary>
''' Tests for the WebTool helpers, which are imported so that each helper is called by its bare
''' name.
''' </summary>
Public Class WebToolTests
    Const NewKeys As Long = 1600000000

    <Fact>
    Public Sub InvoiceKeyRoundTripsOnBothSidesOfTheCutover()
        ' With the new-key cutover value, 100 encodes to "ED" and decodes back, 0 becomes "A", and
        ' a negative number gives an empty string.
        Assert.Equal("ED", EINVEncode(100, NewKeys))
        Assert.Equal("100", EINVDecode("ED", NewKeys))
        Assert.Equal("A", EINVEncode(0, NewKeys))
        Assert.Equal("", EINVEncode(-1, NewKeys))
        Dim big As Long = 987654321
        Assert.Equal(CStr(big), EINVDecode(EINVEncode(big, NewKeys), NewKeys))
        ' On the older side of the cutover, the expected key is the company code from this session
        ' plus the number.
        WebContext.NewContext().Session("U_COMPANY") = "C01"
        Assert.Equal("C01.100", EINVEncode(100, 1520726399))
        Assert.Equal("C01.100", EINVDecode("C01.100", 1520726399))
    End Sub

    <Fact>
    Public Sub InvoiceNumberErrorTextAndDates()
        ' The input is trimmed and padded with zeros to 7 digits; a longer number is kept whole,
        ' and blank input gives "".
        Assert.Equal("0000123", EInvNumber(" 123 ", 7))
        Assert.Equal("12345678", EInvNumber("12345678", 7))
        Assert.Equal("", EInvNumber("  ", 7))
        Assert.Equal("Dải hóa đơn (theo pattern và serial) đã hết hoặc không tồn tại!", GetErrMsg(20))
        Assert.Equal("Lỗi không rõ nguyên nhân!", GetErrMsg(42))
        Assert.Equal("31/01/2024", VNPTDate2AyDate("20240131"))
        ' A date string that is not 8 characters long yields "-1".
        Assert.Equal("-1", VNPTDate2AyDate("2024131"))
        ' The seconds for 2 days, 5 hours and 7 minutes are added to a base count, which matches
        ' the 05:07 time in the expected text.
        Assert.Equal("02/01/1977 05:07:00", DateTimeStrVN1(35942400L + 2764800L + 2 * 86400L + 5 * 3600L + 7 * 60L))
        Assert.Equal("", DateTimeStrVN1(DBNull.Value))
        Assert.Equal("07-05-2024", DateSpirit("7-5-2024"))
        Assert.Equal("07:05:09", TimeSpirit("7:5:9"))
    End Sub

    <Fact>
    Public Sub ExtractTokenTakesTheFirstElement()
        ' Only the first matching element's text is returned, and a missing tag gives "".
        Assert.Equal("OK:1/001;AA/24E-k1_7", ExtractToken("<a><ImportResult>OK:1/001;AA/24E-k1_7</ImportResult><ImportResult>2</ImportResult></a>", "ImportResult"))
        Assert.Equal("", ExtractToken("<x>1</x>", "ImportResult"))
    End Sub

    <Fact>
    Public Sub AmountInWordsPlainText()
        ' The words always end with a trailing space, and an amount below one gives "".
        Assert.Equal("Một triệu hai trăm ba mươi tư nghìn năm trăm sáu mươi bẩy đồng ", ebang_chu(1234567))
        Assert.Equal("Một triệu đồng ", ebang_chu(1000000))
        Assert.Equal("Hai nghìn không trăm linh năm đồng ", ebang_chu(2005))
        Assert.Equal("", ebang_chu(0.3))
    End Sub

    <Fact>
    Public Sub AmountInWordsTeensBigAmountsAndNegatives()
        Assert.Equal("Mười lăm đồng ", ebang_chu(15))
        Assert.Equal("Hai mươi lăm đồng ", ebang_chu(25))
        Assert.Equal("Một nghìn hai trăm ba mươi tư tỷ năm trăm sáu mươi bẩy triệu tám trăm chín mươi nghìn một trăm hai mươi ba đồng ", ebang_chu(1234567890123))
        Assert.Equal("Một nghìn tỷ đồng ", ebang_chu(1000000000000))
        ' Negative amounts are written with an "Âm" prefix before the words.
        Assert.Equal("Âm một trăm hai mươi ba đồng ", ebang_chu(-123))
        Assert.Equal("Âm một nghìn hai trăm ba mươi tư đồng ", ebang_chu(-1234))
    End Sub
End Class
