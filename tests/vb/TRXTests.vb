Imports TRX

Public Class TRXTests
    ''' <summary>
    ''' Replaces the products with three, one of them with an HTML-entity name, and the type
    ''' definitions with type 411, whose "^"-separated fields the parsing test reads.
    ''' </summary>
    Shared Sub New()
        Db.Exec("Delete From MD.P", "Delete From BOS.TT",
                "Insert Into MD.P (c, n, i) Values ('DO', 'Diesel', 1), ('RON95', 'Gasoline', 2), ('KO', 'D&#7847;u h&#7887;a', 3)",
                "Insert Into BOS.TT (c, n, paramnames, waterlabeld, dstlabeld, waterlabelsd, waterinput, paramdefs, amtsyntax, displayamtsyntax, dstinput, waterparamdefs) Values " &
                "('411', 'Sale', 'Price^Qty', 'Item', 'Customer', 'Goods^Store', 'S,>1,>MD.P', 'N,>1^N,>1', NULL, 'N,>2,>,>,>,>', 'S,>1,>v_Customer', 'X^Y')")
    End Sub

    <Fact>
    Public Sub FormulaTokensBecomeScriptOnTheGridCells()
        Dim formula As String = "$amt=@1*@2+$0;$dispamt=@amt/#amt;k=@0!;for(@rows){}"
        Dim js As String = TR1.Buildcalcjs(formula, "x", 5, New String() {"N", "I", "P", "N", "TAX"})
        Assert.Equal("fe['ix_3__' + row].value=ijsInt(fe['ix_1__' + row].value)*(ijsFloat(fe['ix_2__' + row].value)/100)+fe['ix_0__' + row].value;" &
                     "fe['ix_4__' + row].value=ijsFloat(fe['ix_3__' + row].value)/3;k=fe['ix_0__' + row].checked;" &
                     "for(var row=1;row<=getwatermaxlines('x');row++){}", js)
        ' formula was rewritten into the same script, so after the call it equals the returned
        ' text.
        Assert.Equal(js, formula)
        ' With 2 columns, dispamt is column 1, of type P, so it reads as a float divided by 100.
        Assert.Equal("(ijsFloat(fe['iy_1__' + row].value)/100)", TR1.Buildcalcjs("@dispamt", "y", 2, New String() {"N", "P"}))
    End Sub

    <Fact>
    Public Sub PickerArraysFromATableAndFromLists()
        Assert.Equal("<script language='javascript'>var fMDP_text = new Array("""", ""DO - Diesel"", ""KO - D\u1EA7u h\u1ECFa"", ""RON95 - Gasoline"");</script>",
                     TR1.BuildActbVar(Db.NewRS(), "f", "MD.P", "", ""))
        Assert.Equal("<script language='javascript'>var fMDP_text = new Array("""", ""DO - Diesel"");</script>", TR1.BuildActbVar(Db.NewRS(), "f", "MD.P", "", "N Like 'Di%'"))
        ' When SQL is given, the table argument only names the variable and the filter is not
        ' used; the first two columns give code and name.
        Assert.Equal("<script language='javascript'>var gx_text = new Array("""", ""2 - Gasoline"");</script>", TR1.BuildActbVar(Db.NewRS(), "g", "x", "Select I, N From MD.P Where I=2", "ignored"))
        Assert.Equal("<script language='javascript'>var gx_text = new Array("""", ""KO - L\u1EA7\u1ED9"");</script>", TR1.BuildActbVar(Db.NewRS(), "g", "x", "Select 'KO', 'L&#7847;&#7897;'", ""))
        ' "||" separates the codes and the names, which are paired by position, and the apostrophe
        ' is escaped for the script string.
        Assert.Equal("<script language='javascript'>var fMDP_text = new Array("""", ""A - x"", ""B - it\'s"");</script>", TR1.BuildActbVarStr("f", "MD.P", "A||B", "x||it's"))
    End Sub

    <Fact>
    Public Sub SearchBoxWithAndWithoutItsPage()
        ' A current web context is set up before BuildSearchbox is called.
        WebContext.NewContext()
        ' From the ",>" pieces, the seventh gives the empty-input alert label, the eighth the
        ' search page, the ninth the 2, and the twelfth the extra argument. The definition
        ' argument is URL-encoded, and dots in the table name become underscores in the function
        ' names.
        Assert.Equal("<script language='javascript'>function sb_x_MD_P(inputname, retfunc) { actb2('ajProducts.aspx', 'MD.P', 'S%2c%3e1', inputname, retfunc, 2, 0, document.bosfrm.elements[inputname].value, 'extra');} " &
                     "function sbc_x_MD_P(e, inputname, retfunc) {if (isEnterOnly(e)) { if (document.bosfrm.elements[inputname].value=='') {alert('Enter Sản phẩm');return;} sb_x_MD_P(inputname, retfunc);}}</script>",
                     TR1.BuildSearchbox("x", Split("S,>1,>MD.P,>,>,>,>Sản phẩm,>ajProducts.aspx,>2,>,>,>extra", ",>"), "MD.P", "S,>1"))
        ' With only "S,>1", the page is ajSearchM.aspx, both numbers are 0, the label is generic
        ' and no extra argument is passed.
        Assert.Equal("<script language='javascript'>function sb_x_P(inputname, retfunc) { actb2('ajSearchM.aspx', 'P', '', inputname, retfunc, 0, 0, document.bosfrm.elements[inputname].value);} " &
                     "function sbc_x_P(e, inputname, retfunc) {if (isEnterOnly(e)) { if (document.bosfrm.elements[inputname].value=='') {alert('Enter mã/tên');return;} sb_x_P(inputname, retfunc);}}</script>",
                     TR1.BuildSearchbox("x", Split("S,>1", ",>"), "P", ""))
    End Sub

    <Fact>
    Public Sub TransactionTypeDefinitionAndCodeChecks()
        Dim tt As New BOSG.DBGet(Db.NewRS(), 1)
        tt.Open("Select * From BOS.TT Where C='411'")
        Dim names() As String = Nothing, waterlabels() As String = Nothing, defs() As String = Nothing, trdefs() As String = Nothing
        ' The names list holds the water label, the "^" names, the two given names and the dst
        ' label, in that order, and defs follows that order. The NULL amtsyntax gives
        ' "N,>1,>,>,>,>", and waterlabels and trdefs begin with an empty entry.
        TR1.parseparams(tt, names, waterlabels, defs, trdefs, "Amount", "Shown")
        Assert.Equal(New String() {"Item", "Price", "Qty", "Amount", "Shown", "Customer"}, names)
        Assert.Equal(New String() {"", "Goods", "Store"}, waterlabels)
        Assert.Equal(New String() {"S,>1,>MD.P", "N,>1", "N,>1", "N,>1,>,>,>,>", "N,>2,>,>,>,>", "S,>1,>v_Customer"}, defs)
        Assert.Equal(New String() {"", "X", "Y"}, trdefs)
        Dim err As String = ""
        ' The code is returned when the query lists it. Otherwise the result is "-1" and
        ' "31^label;" is appended to err, so the two failures leave two entries.
        Assert.Equal("DO", TR1.ExtractcodePartCheck(Db.NewRS(), "DO", "Select C From MD.P", err, "Item"))
        Assert.Equal("KO", TR1.ExtractcodePartCheck(Db.NewRS(), "KO", "Select C From MD.P Where I>2", err, "Item"))
        Assert.Equal("", err)
        Assert.Equal("-1", TR1.ExtractcodePartCheck(Db.NewRS(), "DO", "Select C From MD.P where I>2", err, "Item"))
        Assert.Equal("-1", TR1.ExtractcodePartCheck(Db.NewRS(), "X'1", "Select C From MD.P", err, "Store"))
        Assert.Equal("31^Item;31^Store;", err)
    End Sub

    <Fact>
    Public Sub TypeMappings()
        ' Each case is "type:src water", for example "3:11" means both flags end true. The flags
        ' start true, so "9:00" and ":00" show the method clearing both.
        For Each c In New String() {"1:10", "2:01", "3:11", "9:00", ":00"}
            Dim src As Boolean = True, water As Boolean = True
            TR1.DecideGLSrcWater(c.Split(":"c)(0), src, water)
            Assert.Equal(c, c.Split(":"c)(0) & ":" & IIf(src, "1", "0") & IIf(water, "1", "0"))
        Next
        ' Each case is "type:d1,d2": types 0–2 set d1 to the type and leave d2 at -1, types 3–6
        ' set d2 to 10, and type 7 ends with both -1.
        For Each c In New String() {"0:0,-1", "1:1,-1", "2:2,-1", "3:3,10", "4:1,10", "5:2,10", "6:1,10", "7:-1,-1"}
            Dim d1 As Short = -1, d2 As Short = -1
            TR1.decideDateType(c.Split(":"c)(0), d1, d2)
            Assert.Equal(c, c.Split(":"c)(0) & ":" & d1 & "," & d2)
        Next
    End Sub

    <Fact>
    Public Sub EditDataPerMatchingRow()
        Dim rs = Db.NewRS()
        rs.Open("Select W, Q, Note From (Values ('DO', 1, 'a'), ('DO', 2, NULL), ('KO', 3, 'c')) T(W, Q, Note)")
        ' getEditData(code, column, n) takes the n-th row whose W matches code regardless of case.
        Dim lines As New TREditVal(rs)
        Assert.Equal("1", lines.getEditData("do", "q", 1))
        Assert.Equal("2", lines.getEditData("DO", "Q", 2))
        ' A NULL column, a missing n-th match and an unknown code all give empty text.
        Assert.Equal("", lines.getEditData("DO", "Note", 2))
        Assert.Equal("", lines.getEditData("DO", "Q", 3))
        Assert.Equal("3", lines.getEditData("KO", "Q", 1))
        Assert.Equal("", lines.getEditData("XX", "Q", 1))
        ' An empty code with n 0 yields the first row.
        Assert.Equal("1", lines.getEditData("", "Q", 0))
        ' An unknown column name is reported inside the returned text, and an empty name leaves a
        ' double space.
        Assert.Equal("1.Error: Price not found.", lines.getEditData("DO", "Price", 1))
        Assert.Equal("1.Error:  not found.", lines.getEditData("DO", "", 1))
    End Sub
End Class
