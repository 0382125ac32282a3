''' <summary>
''' Tests the formula evaluator: first operator precedence, associativity and result types, then its
''' functions by group. The last group seeds ReportSeed.sql and sets request and session values,
''' because those functions read the database and the current context.
''' </summary>
Public Class FormulaTests
    Private Shared Function Eval(ByVal expr As String) As Object
        Return New ExprEval.Evaluator().Eval(expr)
    End Function

    <Fact>
    Public Sub ArithmeticComparisonsAndText()
        Assert.Equal(7.0, Eval("1 + 2 * 3"))
        Assert.Equal(-1.5, Eval("(1 - 4) / 2"))
        Assert.Equal(8.0, Eval("2 ^ 3"))
        ' Mod yields an Integer, while / and ^ yield Doubles.
        Assert.Equal(1, Eval("7 Mod 3"))
        ' ^ is left-associative: (2^3)^2 = 64, not 2^9 = 512.
        Assert.Equal(64.0, Eval("2^3^2"))
        ' * binds tighter than \: 7 \ (2*3) = 1, as a Long.
        Assert.Equal(1L, Eval("7 \ 2 * 3"))
        ' * also binds tighter than Mod: 10 Mod 8 = 2, whereas (10 Mod 4)*2 would give 4.
        Assert.Equal(2.0, Eval("10 Mod 4 * 2"))
        ' Comparisons evaluate left to right, so (5 > 3) = True.
        Assert.Equal(True, Eval("5 > 3 = True"))
        Assert.Equal(True, Eval("3 >= 2 And Not 1 = 2"))
        ' A doubled quote inside single quotes stands for one quote, and & turns the number into
        ' text.
        Assert.Equal("it's 5", Eval("'it''s ' & (2 + 3)"))
        ' An unfinished expression throws FormatException, and an unknown function throws
        ' MissingMethodException.
        Assert.Throws(Of FormatException)(Function() Eval("1 +"))
        Assert.Throws(Of MissingMethodException)(Function() Eval("nosuch(1)"))
    End Sub

    <Fact>
    Public Sub FormulaFunctionsByGroup()
        ' Text and numbers.
        Assert.Equal("ok", Eval("ifs(len(trim('  ab ')) = 2, ""ok"", ""no"")"))
        Assert.Equal("bc", Eval("mid(left('abcd', 3), 2, 5)"))
        Assert.Equal(3.0, Eval("abs(-3)"))
        Assert.Equal(2.35, Eval("Round1(2.345, 2)"))
        ' Int floors, so -3.5 becomes -4 rather than -3.
        Assert.Equal(-4.0, Eval("Int(-3.5)"))
        Assert.Equal(5.0, Eval("ifn(1 > 2, 4, 5)"))
        ' 1500000 divided by 1000 and shown with 2 decimals gives 1,500.00, while a zero value
        ' gives "".
        Assert.Equal("1,500.00", Eval("FMF(1500000, 2, 1000)"))
        Assert.Equal("", Eval("FMF(0, 2, 1)"))
        Assert.Equal("(1,234.5)", Eval("FormatDouble(-1234.5, 1)"))
        ' Dates of the program's calendar.
        Dim d As Long = BOSL.localsetting.DateTimeParse("5/12/2026 14:30")
        Assert.Equal("05/12/2026", Eval("DATESTRVN(" & d & ")"))
        Assert.Equal("05/12/2026 14:30:00", Eval("DATETIMESTRVN(" & d & ")"))
        Assert.Equal(CStr(d), Eval("DATETIMEPARSE('5/12/2026 14:30')"))
        ' The days between 1 January and 1 February 2026 are 31, counted on real calendar dates
        ' rather than on 32-day months.
        Assert.Equal(31, Eval("DTDF('d', " & BOSL.localsetting.DateParse("1/1/2026") & ", " & BOSL.localsetting.DateParse("1/2/2026") & ", 0)"))
        Assert.Equal(2, Eval("DTDF('m', " & BOSL.localsetting.DateParse("15/1/2026") & ", " & BOSL.localsetting.DateParse("20/3/2026") & ", 0)"))
        Assert.Equal("12/05/2026", Eval("swapDate('05/12/2026')"))
        ' date6 writes the date as yyMMdd.
        Assert.Equal("261205", Eval("date6('5/12/2026')"))
        Assert.Equal("5/12/2026", Eval("extractdatepart('5/12/2026 10:00')"))
        ' The request, the session and the user's groups.
        Db.Seed("ReportSeed.sql")
        Dim ctx As HttpContext = WebContext.NewContext("FROM=15/03/2024%2010:00")
        ctx.Session("U_ID") = 101
        ctx.Session("U_POSNAME") = "3"
        Assert.Equal("15/03/2024 10:00", Eval("urlrequest('FROM')"))
        Assert.Equal(29.0, Eval("MDays('FROM', 1)"))
        Assert.Equal("t.I>30000000 And t.I<40000000", Eval("SqlIdRange('t')"))
        Assert.Equal("3", Eval("session('U_POSNAME')"))
        Assert.Equal(True, Eval("isUserRole('SALESMAN')"))
        Assert.Equal(False, Eval("isUserRole('ADMIN')"))
        Assert.Equal("2011", Eval("getGlobalVar('DBYEAR')"))
        ' Words and fuel volume.
        Assert.Equal("Hai m&#432&#417i m&#7889t", Eval("INWORDS(21)"))
        Db.Exec("Delete From MD.VCFTable", "Insert Into MD.VCFTable (dens_15, t2025) Values (0.844, 0.99512)")
        ' The table's only row is at density 0.844, and the result has four decimal places.
        Assert.Equal(0.9951, Eval("CalVCF(20.3, 0.844)"))
    End Sub
End Class
