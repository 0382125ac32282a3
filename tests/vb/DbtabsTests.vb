Imports dbtabs.utils

''' <summary>
''' Checks helpers of dbtabs.utils against expected SQL or HTML text. The tree and the clauses built
''' from quoted values are also run on the test database.
''' </summary>
Public Class DbtabsTests
    ''' <summary>
    ''' A three-level branch A &gt; A1 &gt; A11 and a second root B. Roots have a NULL Parent.
    ''' </summary>
    Const Tree As String = "Select I, C As CCol, N, Parent From (Values (1, 'A', 'Fuel', NULL), (2, 'A1', 'Diesel', 1), (3, 'A11', 'DO 0.05S', 2), (4, 'B', 'Lubes', NULL)) T(I, C, N, Parent)"

    <Fact>
    Public Sub TreeOfThreeLevelsAsHtmlAndSpreadsheet()
        WebContext.NewContext()
        ' Each level indents 15px more (0, 15, 30). Levels 0 and 1 get a treeviewL class, and
        ' level 2 gets none.
        Dim html As String = DbtabTree(Db.NewRS(), Tree, "0", 0, False, False, 3)
        Assert.Equal("<tr><td nowrap class='treeviewL0'><span style='padding-left:0px;'>&nbsp;</span><a href=""javascript:navedit(1);"">A</a>. Fuel" &
                     "<tr><td nowrap class='treeviewL1'><span style='padding-left:15px;'>&nbsp;</span><a href=""javascript:navedit(2);"">A1</a>. Diesel" &
                     "<tr><td nowrap ><span style='padding-left:30px;'>&nbsp;</span><a href=""javascript:navedit(3);"">A11</a>. DO 0.05S" &
                     "<tr><td nowrap class='treeviewL0'><span style='padding-left:0px;'>&nbsp;</span><a href=""javascript:navedit(4);"">B</a>. Lubes", html)
        ' With the sixth argument True, codes are written as 50px spans instead of edit links, and
        ' B's code is bold.
        Dim xls As String = DbtabTree(Db.NewRS(), Tree, "0", 0, False, True, 3)
        Assert.Contains("<span style='padding-left:30px;'>&nbsp;</span><span style='width:50px;'>A11</span> DO 0.05S", xls)
        Assert.Contains("<span style='width:50px;'><b>B</span> Lubes", xls)
        ' A statement the database rejects still returns text containing "GRID VIEW" rather than
        ' raising.
        Assert.Contains("GRID VIEW", DbtabTree(Db.NewRS(), "Select Nothing From Nowhere", "0", 0, False, False, 3))
    End Sub

    <Fact>
    Public Sub FilterClauseForEachFKColForm()
        ' Today at 00:00 in the program's calendar, which is the value the $DATEIN clauses are
        ' expected to hold.
        Dim today As Long = BOSL.localsetting.DateParse(BOSL.localsetting.AyDate())
        ' Sets the filter form of each column index, FKCol0 to FKCol8, that BuildFKExpr reads.
        WebContext.NewContext("FKCol0=$DATEIN,>D1,>D2&FKCol1=$TODATE,>D&FKCol2=$FROMDATE,>D&FKCol3=$NUMBERFR,>Q&FKCol4=$NUMBERTO,>Q&FKCol5=$.N&FKCol6=$Q*@>0&FKCol7=POS&FKCol8=$T.C=@")
        ' Each case is an index, a value and the expected clause. For $DATEIN, 1 means current, -1
        ' ended and 0 not yet started. $NUMBERFR and $NUMBERTO drop thousands commas ("1,500"
        ' gives 1500). "@" is replaced by the quoted value. For a plain column, "NULL" becomes a
        ' null-or-empty test, and quotes are doubled.
        Dim cases As String()() = {
            New String() {"0", "1", " Where (T.D1 Is Null Or T.D1<=" & today & ") And (" & today & "<=T.D2 Or T.D2 Is Null)"},
            New String() {"0", "-1", " Where (" & today & ">T.D2)"},
            New String() {"0", "0", " Where (T.D1>" & today & ")"},
            New String() {"1", "2/1/2026 10:30", " Where T.D<=" & BOSL.localsetting.DateTimeParse("2/1/2026 10:30")},
            New String() {"2", "2/1/2026", " Where T.D>=" & BOSL.localsetting.DateParse("2/1/2026")},
            New String() {"3", "1,500", " Where T.Q>=1500"},
            New String() {"4", "2,000", " Where T.Q<=2000"},
            New String() {"5", "oil", " Where CharIndex(Upper(N'oil'), Upper(N))>0"},
            New String() {"6", "3", " Where Q*N'3'>0"},
            New String() {"7", "NULL", " Where (T.POS IS NULL Or T.POS='')"},
            New String() {"7", "O'Hara", " Where T.POS=N'O''Hara'"}}
        For Each c In cases
            Dim tail As String = ""
            BuildFKExpr("T.", tail, c(1), CInt(c(0)))
            Assert.Equal(c(2), tail)
        Next
        Dim more As String = " Where X=1"
        BuildFKExpr("T.", more, "5", 7)
        ' An existing Where gets the new condition joined with And.
        Assert.Equal(" Where X=1 And T.POS=N'5'", more)
        more = ""
        BuildFKExpr("T.", more, "Hai's", 8)
        ' Only checks that the database accepts the clause built from a value holding a quote.
        Db.Exec("Select I From Issue T" & more)
        ' Column 0 now names a plain column, with no $ form.
        WebContext.NewContext("FKCol0=Category")
        more = ""
        BuildFKExpr("T.", more, "2", 0)
        Db.Exec("Select I From Issue T" & more)
    End Sub

    <Fact>
    Public Sub SearchClauseForEachPrefix()
        Dim tail As String = ""
        BuildSearchQry(tail, "C^N", "", "Issue", "~~PU")
        ' "~~" matches the start of the text in every "^"-separated column: two characters, so
        ' Left(col, 2). The table name is the prefix when no alias is given.
        Assert.Equal(" Where (Left(Issue.C, 2)='PU' Or Left(Issue.N, 2)='PU')", tail)
        tail = " Where X=1"
        ' "~!" matches only the first column, and the alias "I" replaces the table name.
        BuildSearchQry(tail, "C^N", "I", "Issue", "~!PU")
        Assert.Equal(" Where X=1 And (Left(I.C, 2)='PU')", tail)
        tail = ""
        BuildSearchQry(tail, "C^$CharIndex('[=]', Keywords)>0", "", "Issue", "oil")
        ' A "$" entry is raw SQL with [=] replaced by the text. Other columns use the any-case
        ' containment test.
        Assert.Equal(" Where (CharIndex(Upper(N'oil'), Upper(Issue.C))>0 Or CharIndex('oil', Keywords)>0)", tail)
        Db.Exec("Select I From Issue" & tail)
        tail = ""
        BuildSearchQry(tail, "$CharIndex('[=]', Keywords)>0", "", "Issue", "Hai's")
        ' Only checks that the database accepts the statement when the search text holds a quote.
        Db.Exec("Select I From Issue" & tail)
    End Sub

    <Fact>
    Public Sub PermissionCodes()
        ' code, at the POS (1) or not (0): level, denied insert, update, delete, F.
        Dim cases As String() = {"1 0:,I", "1 1:,I", "4 0:,I", "4 1:,", "7 0:,", "7 1:,I", "2 0:,U", "5 0:,U", "5 1:,", "8 1:,U",
                                 "3 0:,D", "6 0:,D", "6 1:,", "9 1:,D", "X 0:,F", "Y 0:,F", "Y 1:,", "Z 1:,F", "C 0:,UD",
                                 "K 0:,UD", "K 1:,", "L 1:,UD", "L 0:,", "D 0:D,", "U 0:U,", "I 0:I,", "R 0:R,"}
        ' Each case is "code pos:level,flags". For example, "4 0:,I" denies insert away from the
        ' POS, while "4 1:," denies nothing at it.
        For Each c In cases
            Dim level As String = "", i As Boolean = False, u As Boolean = False, d As Boolean = False, f As Boolean = False
            calcPermission(Left(c, 1), level, i, u, d, f, Mid(c, 3, 1) = "1")
            Assert.Equal(c, Left(c, 4) & level & "," & IIf(i, "I", "") & IIf(u, "U", "") & IIf(d, "D", "") & IIf(f, "F", ""))
        Next
        Dim lvl As String = "D"
        calcPermission("U", lvl, False, False, False, False, False)
        calcPermission("I", lvl, False, False, False, False, False)
        calcPermission("R", lvl, False, False, False, False, False)
        Assert.Equal("D", lvl)
        lvl = "U"
        calcPermission("I", lvl, False, False, False, False, False)
        Assert.Equal("U", lvl)
    End Sub
End Class
