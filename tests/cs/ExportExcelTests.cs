/*
 * Feeds HTML fragments and whole pages to ExportExcel.TableToExcel.process and reads the returned
 * xlsx bytes back with EPPlus to check where text, merges, numbers and bold land. In these cases
 * the second argument of process acts as the thousands separator. With "." the text 1.234,5
 * becomes 1234.5, and with "," the text 2,000 becomes 2000.
 */
using System.IO;
using System.Text;
using OfficeOpenXml;
using Xunit;

public class ExportExcelTests
{
    static ExcelWorksheet Read(byte[] xlsx) => new ExcelPackage(new MemoryStream(xlsx)).Workbook.Worksheets[1];

    [Fact]
    public void TableWithMergedCellsAndNumbersBecomesASheet()
    {
        // The bold text before the table lands in row 2 and the table starts in row 3. The rowspan
        // of 2 merges A3:A4 and the colspan of 2 merges B3:C3, so "Day 1" and "Day 2" fill row 4
        // from column B.
        var html = "<b>Sales</b><table border=\"1\"><tr class=\"trhdr\"><td rowspan=\"2\">Item</td><td colspan=\"2\">Qty</td></tr>"
                 + "<tr><td>Day 1</td><td>Day 2</td></tr>"
                 + "<tr><td>Diesel</td><td align=\"right\">1.234,5</td><td align=\"right\">(20)</td></tr></table>";
        var sheet = Read(new ExportExcel.TableToExcel().process(html, "."));
        Assert.Equal("Sales", sheet.Cells[2, 1].Value);
        Assert.Equal("Item", sheet.Cells[3, 1].Value);
        Assert.True(sheet.Cells[3, 1, 4, 1].Merge);
        Assert.Equal("Qty", sheet.Cells[3, 2].Value);
        Assert.True(sheet.Cells[3, 2, 3, 3].Merge);
        Assert.Equal("Day 1", sheet.Cells[4, 2].Value);
        Assert.Equal("Day 2", sheet.Cells[4, 3].Value);
        Assert.Equal("Diesel", sheet.Cells[5, 1].Value);
        // Right-aligned cells become numbers, and the parenthesised (20) reads as -20.
        Assert.Equal(1234.5, sheet.Cells[5, 2].Value);
        Assert.Equal(-20.0, sheet.Cells[5, 3].Value);
        Assert.True(sheet.Cells[3, 1].Style.Font.Bold);
        // A server whose culture writes decimals with a comma reads the same numbers.
        var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
        // The old culture is put back in finally, so later code on this thread does not run under
        // vi-VN.
        System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("vi-VN");
        try { Assert.Equal(1234.5, Read(new ExportExcel.TableToExcel().process(html, ".")).Cells[5, 2].Value); }
        finally { System.Threading.Thread.CurrentThread.CurrentCulture = culture; }
    }

    [Fact]
    public void CellLinesAndBoldHeaderCellsKeepTheirRows()
    {
        // With no text before it, the table starts in row 1. The <b> inside the th still gives the
        // plain text "Pump".
        var html = "<table><tr><th><b>Pump</b></th><th>Note</th><th>Qty</th></tr>"
                 + "<tr><td>P1</td><td>line one<br>line two</td><td>5</td></tr><tr><td>P2</td><td>x</td><td>6</td></tr></table>";
        var sheet = Read(new ExportExcel.TableToExcel().process(html, ","));
        Assert.Equal("Pump", sheet.Cells[1, 1].Value);
        // Without align="right", the 5 stays the string "5".
        Assert.Equal("5", sheet.Cells[2, 3].Value);
        // The <br> splits the cell over two rows, "line one" in row 2 and "line two" in row 3. P2
        // therefore moves down to row 4, and nothing reaches row 7.
        Assert.Equal("line two", sheet.Cells[3, 2].Value);
        Assert.Equal("P2", sheet.Cells[4, 1].Value);
        Assert.Null(sheet.Cells[7, 1].Value);
    }

    [Fact]
    public void WholePageExportsTheTablesUnderItsBody()
    {
        // Only what sits under body is exported, and the table is found inside its div. As in the
        // first test, the text goes to row 2 and the table to row 3.
        var html = "<html><body><b>Pumps</b><div><table><tr><td>P1</td><td align=\"right\">2,000</td></tr></table></div></body></html>";
        var sheet = Read(new ExportExcel.TableToExcel().process(html, ","));
        Assert.Equal("Pumps", sheet.Cells[2, 1].Value);
        Assert.Equal("P1", sheet.Cells[3, 1].Value);
        Assert.Equal(2000.0, sheet.Cells[3, 2].Value);
    }
}
