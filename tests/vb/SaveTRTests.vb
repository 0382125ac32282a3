''' <summary>
''' Drives the transaction-save page through a built web context and checks its text answer for each
''' rule the page applies: the shift time window and shift close, overlapping serial ranges,
''' temporary-close quantities, order balances, contracts, invoice links, edit locks and credit
''' limits. The shared constructor seeds the database from a SQL script before any test here runs.
''' Each test passes only a transaction type, its fields and an optional grid text to Check, which
''' adds the session and grid encoding. Where the answer reports SQL the page ran, a following read
''' of the table shows the write took effect.
''' </summary>
Public Class SaveTRTests
    Shared Sub New()
        Db.Seed("SaveTRSeed.sql")
    End Sub

    ' The page's answer for a transaction of the signed-in user 101 at POS 5; lines are the grid
    ' "G" as "col=value" cells, ";" between cells and "|" between rows.
    Private Shared Function Check(ByVal query As String, Optional ByVal lines As String = Nothing) As String
        ' Without grid text the query is sent as given; with it, each "|" piece becomes one grid
        ' row of element G.
        If lines IsNot Nothing Then
            Dim rows() As String = Split(lines, "|")
            ' The line count is the number of "|" pieces, counting a trailing empty one:
            ' "0=AA;2=100;3=199|0=AA;2=150;3=250|" gives waterMaxLinesG=3, and the empty third row
            ' adds no cells.
            query &= "&elmCode1=G&waterMaxLines" & "G=" & rows.Length
            For r As Integer = 0 To UBound(rows)
                For Each cell As String In Split(rows(r), ";")
                    ' A cell "6=30" in the first row becomes &iG_6__1=30, with rows numbered from
                    ' 1. Empty pieces left by a trailing ";" are skipped, and each non-empty cell
                    ' must contain "=".
                    If cell <> "" Then query &= "&iG_" & Split(cell, "=")(0) & "__" & (r + 1) & "=" & Split(cell, "=")(1)
                Next
            Next
        End If
        Dim ctx As HttpContext = WebContext.NewContext(query)
        ' Session of user 101 at POS 5. The page reads these values, and the tests' expected
        ' messages depend on them.
        ctx.Session("U_ID") = 101 : ctx.Session("U_POS") = "5" : ctx.Session("DBYEAR") = "2011"
        ' The page writes its whole answer to the response output, which is the text the asserts
        ' compare.
        Call New SaveTRPage().ProcessRequest(ctx)
        Return ctx.Response.Output.ToString()
    End Function

    <Fact>
    Public Sub ShiftDateWindowAndShiftClose()
        ' A time before the shift opens or after it closes is refused. The message quotes the
        ' shift bound, and StartsWith allows for any text after it.
        Assert.StartsWith("@;Ngày chứng từ không được nhỏ hơn ngày mở ca (01/12/2026 08:00:00)", Check("T=411&WShift=1&trdate=1/12/2026 07:00", "0=DO"))
        Assert.StartsWith("@;Ngày chứng từ không được lớn hơn ngày đóng ca (01/12/2026 20:00:00)", Check("T=411&WShift=1&trdate=1/12/2026 21:00", "0=DO"))
        Assert.Equal("OK", Check("T=411&WShift=1&trdate=1/12/2026 10:00", "0=DO"))
        ' Type 491 closes shift 2. The answer echoes the Update it ran, with the close date in
        ' DateTimeParse's encoding, and the next read shows WStatus is now 1.
        Assert.Equal("OK" & vbLf & "Update WShift Set CloseDate=" & BOSL.localsetting.DateTimeParse("5/12/2026 22:00") & ", WStatus=1 Where I='2'", Check("T=491&WShift=2&trdate=5/12/2026 22:00"))
        Assert.Equal("1", BOSG.mdef.GetSQLVal(Db.NewRS(), "Select WStatus From WShift Where I=2"))
    End Sub

    <Fact>
    Public Sub SerialRangesMustNotOverlap()
        ' Two rows with prefix AA whose ranges 100–199 and 150–250 share numbers are refused, and
        ' the message names rows 1 and 2.
        Assert.Equal("@;Không cho phép nhập dãy số trùng nhau (dòng 1 và 2);", Check("T=SE1", "0=AA;2=100;3=199|0=AA;2=150;3=250|"))
        ' Ranges that touch but do not share numbers (199 then 200) pass. "1,250" is read as 1250,
        ' and prefix BB may reuse 100–199.
        Assert.Equal("OK", Check("T=SE1", "0=AA;2=100;3=199|0=AA;2=200;3=1,250|0=BB;2=100;3=199|"))
        ' Grid 10031 is written directly: row 2 holds "AA - Serial AA" with numbers "1,500" and
        ' "1,600". The saved Seri is the code before " - ", and num is the first number, 1500.
        Dim wsQuery As String = "T=WS1&src10031=x&waterMaxLines10031=3&i10031_0__1=&i10031_0__2=AA - Serial AA&i10031_2__2=1,500&i10031_3__2=1,600"
        Assert.Equal("OK" & vbLf & "Update SeriNumber Set Seri='AA', num=1500 Where POS=5 And 'AA' In (Select C From InvMaster Where SEType=1)", Check(wsQuery))
        Assert.Equal("1500", BOSG.mdef.GetSQLVal(Db.NewRS(), "Select num From SeriNumber Where POS=5"))
    End Sub

    <Fact>
    Public Sub TemporaryCloseQuantitiesMatchTheSource()
        ' Lines of one code are added up before they are compared with TMP1: DO at 9 is refused,
        ' while DO lines of 6 and 4 pass. "DO - Diesel" and "DO" count as the same code.
        Assert.Equal("@;Mã hàng hóa DO không khớp với chứng từ chốt tạm!", Check("T=412C&srcG=TMP1", "0=DO - Diesel;6=9|0=RON95;6=20|"))
        Dim ok As String = Check("T=412C&srcG=TMP1&B=71", "0=DO - Diesel;6=6|0=RON95;6=20|0=DO;6=4|")
        ' On success the batch is rewritten as type 412 under shift 2. TMP1's rows at POS 5 are
        ' then deleted, and the count read confirms that none remain.
        Assert.StartsWith("OK" & vbLf & "Update T2011 Set B=-I,SrcID=i8,src=i8,T='412',TT=", ok)
        Assert.EndsWith(",E=412,Wshift=2 Where B=71" & vbLf & "Delete From T2011 Where N='TMP1' And DstID=5", ok)
        Assert.Equal("0", BOSG.mdef.GetSQLVal(Db.NewRS(), "Select Count(*) From T2011 Where N='TMP1'"))
    End Sub

    <Fact>
    Public Sub SaleNeedsALineAndOrderedSalesKeepToTheOrder()
        ' A grid whose only item is empty is refused.
        Assert.Equal("@;Cần nhập hàng hóa vào tab(Tiền hàng)!", Check("T=411", "0="))
        Assert.Equal("OK creditarea=CN30", Check("T=411&srcG=KH01&creditarea=CN30&amount=0", "0=DO"))
        ' RefIG 21 ties row 1 to order ORD1, which has 40 left, so 50 is refused and 30 passes.
        Assert.StartsWith("@;Không được phép xuất hàng do lượng còn đơn hàng ORD1 là 40", Check("T=412&srcG=KH01 - Company A&RefIG__1=21", "0=DO;6=50"))
        Assert.Equal("OK", Check("T=412&srcG=KH01 - Company A&RefIG__1=21", "0=DO;6=30"))
        ' Editing a 412 linked to the order is refused. The same edit for a walk-in buyer that
        ' keeps existing row 1 passes.
        Assert.Equal("@;Chứng từ 412 bán hàng toàn quốc không được phép sửa!", Check("T=412&edit=1&srcG=KH01&RefIG__1=21", "0=DO;6=30"))
        Assert.Equal("OK", Check("T=412&edit=1&srcG=Walk-in&mainwaters=1", "0=DO;6=30"))
    End Sub

    <Fact>
    Public Sub ContractAgainstCreditClassAndCustomer()
        ' Contract 11 must match the row's customer and its credit class: KH01 with CN30 passes,
        ' CN60 or KH02 fails with its own message, and contract 99 is not found. Texts such as
        ' "CN30 - 30 days" are reduced to their code.
        Assert.Equal("OK", Check("T=Z011&waterClassG_1=CN30 - 30 days", "0=KH01 - Company A;11=11|"))
        Assert.Equal("@;Số hợp đồng không khớp với Loại hình công nợ. Dòng 1.", Check("T=Z011&waterClassG_1=CN60", "0=KH01;11=11|"))
        Assert.Equal("@;Số hợp đồng không khớp với mã khách. Dòng 1.", Check("T=Z011&waterClassG_1=CN30", "0=KH02;11=11|"))
        Assert.Equal("@;Không tìm thấy hợp đồng. Dòng 1.", Check("T=Z011&waterClassG_1=CN30", "0=KH01;11=99|"))
        Assert.Equal("OK", Check("T=Y011&waterClassG_1=CN30", "0=KH02;11=12|"))
    End Sub

    <Fact>
    Public Sub InvoiceLinksAndEditedInvoices()
        ' Each "IV8:401" pair of linkrefs becomes one IVXLinks row of batch 80, in the given
        ' order, and the count confirms both rows.
        Assert.Equal("OK" & vbLf & "Insert Into IVXLinks Values('IV8',80,'401')" & vbLf & "Insert Into IVXLinks Values('IV8',80,'402')", Check("T=IVX&B=80&linkrefs=IV8:401;IV8:402"))
        Assert.Equal("2", BOSG.mdef.GetSQLVal(Db.NewRS(), "Select Count(*) From IVXLinks Where B=80"))
        Assert.Equal("@;Không cho phép sửa hóa đơn IVX.", Check("T=IVX&B=80&edit=1"))
    End Sub

    <Fact>
    Public Sub ChildPumpsAndItemsStayOnEdit()
        ' One refusal text serves both the pump grid and the item grid.
        Const refused As String = "@;Không được đổi mặt hàng khi đã phát sinh chứng từ phụ thuộc (child trans)"
        ' Editing batch 52 with pump P1 kept in row 2 passes. Sending only row 1 drops P1, and the
        ' edit is refused.
        Assert.Equal("OK", Check("T=WS3&edit=1&B=52&elmCode2=P&waterMaxLinesP=2&iP_0__1=P2&iP_0__2=P1 - Pump 1"))
        Assert.Equal(refused, Check("T=WS3&edit=1&B=52&elmCode2=P&waterMaxLinesP=1&iP_0__1=P2"))
        ' The same rule applies to V422 batch 50: keeping rows 2 and 1 passes, and keeping only
        ' row 2 is refused.
        Assert.Equal("OK", Check("T=V422&edit=1&B=50&mainwaters=2,1", "0=RON95|0=DO"))
        Assert.Equal(refused, Check("T=V422&edit=1&B=50&mainwaters=2", "0=RON95"))
    End Sub

    <Fact>
    Public Sub CreditCheck()
        ' KH01 at 150,000 stays under its limit. At 300,000 the message adds it to the 800,000
        ' already owed and refuses. Editing batch 40 with the same amount passes.
        Assert.Equal("OK creditarea=CN30", Check("T=411&srcG=KH01 - Company A&creditarea=CN30 - 30 days&amount=150,000", "0=DO;6=10"))
        Assert.StartsWith("@;Khách hàng KH01 vượt hạn mức công nợ (Dư nợ 800,000 + 300,000", Check("T=411&srcG=KH01&creditarea=CN30&amount=300000", "0=DO;6=10"))
        Assert.Equal("OK creditarea=CN30", Check("T=411&edit=1&B=40&srcG=KH01&creditarea=CN30&amount=300000&mainwaters=1", "0=DO;6=10"))
        Assert.Equal("@;Không tìm thấy khách hàng KH99", Check("T=411&srcG=KH99&creditarea=CN30&amount=1", "0=DO;6=1"))
        ' Batch 60 already has invoice IV9, so an edit is refused before any credit check.
        Assert.Equal("@;Chứng từ đã xuất hóa đơn (IVX #IV9). Không cho phép sửa.", Check("T=412&edit=1&B=60&srcG=Walk-in&creditarea=CN30&amount=0&mainwaters=1", "0=DO;6=1"))
    End Sub
End Class
