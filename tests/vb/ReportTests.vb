Public Class ReportTests
    Const Run As String = "ID=SALES&formison=1&FROMDATE=1/12/2026&TODATE=10/12/2026&POS=&NOTE=hello"

    Shared Sub New()
        Db.Seed("ReportSeed.sql")
        Reports.Store("SALES", File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SALES.yrpt")))
        Reports.Store("PARTS", "[FORM][%]T[]DOCTYPE[][]0[/][/FORM]<table>[T][SQL]Select N, (%NX_TRTYPES) From T2011 Where B=1 Order By I[/SQL][F]C^N^N^N^N[/F][F1]0^0^0^0^0[/F1][F2]1^1^1^1^1[/F2][/T]</table>")
        Reports.Store("BAD", "[FORM][/FORM]<table>[T][SQL]Select N From T2011; Delete From T2011[/SQL][F]C[/F][F1]0[/F1][F2]1[/F2][/T]</table>")
        Reports.Store("NOFILE", "")
        Reports.Store("PIVOTBAD", "[FORM][/FORM]<table>[T][SQL]Select N, T, Amt From T2011 Where B=1[/SQL][F]C^C^N[/F][F1]0^0^0[/F1][F2]1^1^1[/F2][PIVOTSQL]Select Nope From MD.P[/PIVOTSQL][PIVOTPARAMS]0^1^2[/PIVOTPARAMS][SUMCOLSPAN]1[/SUMCOLSPAN][/T]</table>")
        Reports.Store("RATE", "[FORM][%]P[]RATE[][]0[/][/FORM]<table>[T][SQL]Select N From T2011 Where N<>'[==^WHO]' And Amt*[=RATE]>20000 Order By I[/SQL][F]C[/F][F1]0[/F1][F2]1[/F2][/T]</table>")
        Dim section As String = "<table>[T][SQL]Select N, T, Amt From T2011 Where B=1 And N<>'[=CODE]'[/SQL][F]C^-^N[/F][F1]0^0^0[/F1][F2]1^1^1[/F2][SUMCOLSPAN]2[/SUMCOLSPAN]{0}[/T]</table>"
        Reports.Store("SECT3", "[FORM][%].[]CODE[][]10[]20[]50[/][/FORM]<!--JS-->function f(){return 1;}<!--/JS-->" & String.Format(section, "[FINALSUM]FALSE[/FINALSUM]") & String.Format(section, "") & String.Format(section, ""))
    End Sub

    <Fact>
    Public Sub ReportWithFormVariablesSectionsTotalsPivotAndCustomColumns()
        Dim s As String = Reports.Html(Run & "&MINAMT=0")
        Assert.Contains("<h3>Petro One - Sales</h3>", s)
        Assert.Contains("value=""1/12/2026""", s)
        Assert.Contains("<option value=""5"">12 - Station 12</option>", s)
        Assert.Contains("Lines: 4, amount 810,000. Note: hello", s)
        Assert.Contains("<tr class='trsum1'><td >1<td colspan=1>DO - Diesel<td align=right>18.00<td align=right>360,000" &
                        "<tr><td >1<td>01/12/2026<td align=right>10.00<td align=right>200,000" &
                        "<tr><td >2<td>02/12/2026<td align=right>5.00<td align=right>100,000" &
                        "<tr><td >3<td>03/12/2026<td align=right>3.00<td align=right>60,000" &
                        "<tr class='trsum1'><td >2<td colspan=1>RON95 - Gasoline<td align=right>20.00<td align=right>450,000", s)
        Assert.Contains("Tổng cộng<td align=right>38.00<td align=right>810,000", s)
        Assert.Contains("Amount in thousands: 810", s)
        Assert.Contains("<td>POS<td>DO<td>RON95<td>KO<td>Tổng", s)
        Assert.Contains("<td>12<td align=right>260,000<td align=right>450,000<td align=right><td align=right>710,000", s)
        Assert.Contains("<td>Product<td>12<td>14<td>Tổng", s)
        Assert.Contains("<td>DO<td align=right>260,000<td align=right>100,000<td align=right>360,000", s)
        s = Reports.Html(Run & "&MINAMT=100,000")
        Assert.DoesNotContain("<td>03/12/2026", s)
        Assert.Contains("Tổng cộng<td align=right>35.00<td align=right>750,000", s)
    End Sub

    <Fact>
    Public Sub FormFirstThenTheReport()
        Dim s As String = Reports.Html("ID=SALES")
        Assert.Contains("PLEASE SELECT PARAMETERS", s)
        Assert.Contains("value=""" & Today.AddDays(-60).ToString("dd/MM/yyyy") & """", s)
        Assert.DoesNotContain("[SQL]", s)
        s = Reports.Html("ID=SALES&formison=1&FROMDATE=31/2/2026&TODATE=1/1/2027&MINAMT=0")
        Assert.Contains(BOSL.localsetting.lanFetch("RPT_INPUT_DATE_FORMAT") & ":", s)
        Assert.DoesNotContain("[SQL]", s)
        Assert.DoesNotContain("PIVOTCOLS", s)
        Assert.Contains(BOSL.localsetting.lanFetch("RPT_INPUT_MANDANTORY") & ":  <font color='blue'>CODE</font>!", Reports.Html("ID=SECT3&formison=1&CODE="))
        Assert.Contains(BOSL.localsetting.lanFetch("RPT_INPUT_NUMBER_FORMAT") & ":", Reports.Html(Run & "&MINAMT=abc"))
        Assert.Contains(BOSL.localsetting.lanFetch("RPT_INPUT_NUMBER_FORMAT") & ":", Reports.Html("ID=RATE&formison=1&RATE=abc"))
        Assert.Contains("<td>S1", Reports.Html("ID=RATE&formison=1&RATE=10&WHO=Hai's"))
        Assert.Contains("value='O&#39;Hara'", Reports.Html("ID=SECT3&CODE=O'Hara"))
    End Sub

    <Fact>
    Public Sub EachSectionReadsItsOwnFormatsAndTheScriptBlockIsWhole()
        Dim s As String = Reports.Html("ID=SECT3&formison=1&CODE=x")
        Assert.Equal(2, Regex.Matches(s, "<tr class='trtotal'><td ><td colspan=1>").Count)
        Assert.True(s.IndexOf("trtotal") > s.IndexOf("</table><table>"))
        Assert.Contains("<script language='javascript'>function f(){return 1;}</script>", s)
    End Sub

    <Fact>
    Public Sub ReportAsSpreadsheet()
        Dim ctx As HttpContext = WebContext.Answer(New ReportPage(), Run & "&MINAMT=0&outputformat=3", 101)
        Assert.Equal("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", ctx.Response.ContentType)
        Dim sheet = New OfficeOpenXml.ExcelPackage(New MemoryStream(WebContext.ResponseBytes(ctx))).Workbook.Worksheets(1)
        Dim found As New List(Of String)
        For r As Integer = 1 To sheet.Dimension.End.Row
            found.Add(sheet.Cells(r, 2).Text & "|" & sheet.Cells(r, 3).Text & "|" & sheet.Cells(r, 4).Text)
        Next
        Assert.Contains("DO - Diesel|18|360000", found)
        Assert.Contains("01/12/2026|10|200000", found)
        Assert.Contains("Tổng cộng|38|810000", found)
        Assert.Contains("12|260000|450000", found)
        Assert.Equal(810000.0, sheet.Cells(found.IndexOf("Tổng cộng|38|810000") + 1, 4).Value)
    End Sub

    <Fact>
    Public Sub SqlPartWithAndWithoutDocumentType()
        Assert.Contains("<td>S1<td align=right>200,000<td align=right>15,000<td align=right>10,000<td align=right>225,000", Reports.Html("ID=PARTS&formison=1&DOCTYPE=411 - Sale"))
        Assert.Contains("<td>S1<td align=right><td align=right><td align=right><td align=right>", Reports.Html("ID=PARTS&formison=1&DOCTYPE="))
        Assert.Contains("<td>S1<td align=right><td align=right><td align=right><td align=right>", Reports.Html("ID=PARTS&formison=1&DOCTYPE=411,KS5"))
    End Sub

    <Fact>
    Public Sub ErrorPaths()
        Dim ctx As HttpContext = WebContext.Answer(New ReportPage(), "", 101)
        Assert.Equal(400, ctx.Response.StatusCode)
        Assert.Equal("<p>No Permissions!", Reports.Html(Run, 102))
        Assert.Equal("<p>No Permissions!", Reports.Html("ID=NOSUCH"))
        Assert.Contains("<p>Report File template NOFILE was not found on disk/database!", Reports.Html("ID=NOFILE"))
        Assert.Contains("The report's statement was refused.", Reports.Html("ID=BAD&formison=1"))
        Assert.Contains("<pre>Select Nope From MD.P</pre>", Reports.Html("ID=PIVOTBAD&formison=1"))
        Assert.Contains("location.href='../login.aspx'", WebContext.Answer(New ReportPage(), Run).Response.Output.ToString())
    End Sub
End Class
