/*
 * Builds an Excel workbook in memory from HTML and returns the saved file as bytes. It copies
 * top-level tables, plus bold and font text outside table cells, onto one worksheet. The string
 * and URL entry points parse the HTML with HtmlAgilityPack and pass the document to
 * process(HtmlDocument, ...), which walks the selected nodes and calls processTable for each
 * table; processTable uses getSpan and the span helpers to merge cells. The fields maxRow, maxCol
 * and cellsOccupied are shared state that nothing resets, so a second call on the same instance
 * writes below the earlier rows of the same sheet.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using HtmlAgilityPack;
using OfficeOpenXml;
using OfficeOpenXml.Style;
using System.Drawing;



namespace ExportExcel
{
    public class TableToExcel
    {
        #region Variable

        /// <summary>
        /// Next free sheet row, 1-based like EPPlus cells; each table, heading and error message is
        /// written here and then pushes it down.
        /// </summary>
        private int maxRow = 1;
        /// <summary>
        /// One past the rightmost column any cell has been written to, which is why ranges use
        /// maxCol - 1.
        /// </summary>
        private int maxCol = 1;
        private ExcelWorksheet sheet;
        private ExcelPackage excel = new ExcelPackage();
        /// <summary>
        /// Keys are "row_col" strings for sheet positions covered by a merged cell that spans
        /// several rows; processTable skips them when placing cells of later HTML rows. Only the
        /// presence of a key matters; the value is always true.
        /// </summary>
        private Dictionary<string, object> cellsOccupied = new Dictionary<string, object>();
        #endregion

        #region Method
        /// <summary>
        /// Convert table html to excel
        /// </summary>
        public TableToExcel()
        {
            // Every element is written to this single sheet.
            sheet = excel.Workbook.Worksheets.Add("Sheet1");
            sheet.PrinterSettings.FitToPage = true;
            // Scales printing to one page wide; a FitToHeight of 0 puts no limit on how many pages
            // tall.
            sheet.PrinterSettings.FitToWidth = 1;
            sheet.PrinterSettings.FitToHeight = 0;

        }

        /// <summary>
        /// Destructor
        /// </summary>
        ~TableToExcel()
        {
            // Only drops the references to the sheet and package.
            sheet = null;
            excel = null;
        }

        /// <summary>
        /// Dispose
        /// </summary>
        public void Dispose()
        {
            // Only suppresses finalization, so the destructor above doesn't run; the package,
            // sheet and counters stay as they are.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Convert html string to binary data of excel
        /// </summary>
        /// <param name="html">Html string</param>
        /// <returns></returns>
        public byte[] process(string html, string Num_HangNghin)
        {
            // Declared outside the try so the finally block can close the stream that the inner
            // process call creates.
            MemoryStream output = null;
            try
            {
                // Line breaks and tabs are removed before parsing, so cell text has none of them,
                // and the <br> check in processTable is what splits a cell over rows.
                html = html.Replace("\n", "");
                html = html.Replace("\r", "");
                html = html.Replace("\t", "");
                // These replacements are case-sensitive: only upper-case THEAD tags and the exact
                // text <table></table> are removed.
                html = html.Replace("<THEAD>", "");
                html = html.Replace("</THEAD>", "");
                html = html.Replace("<table></table>", "");
                HtmlDocument htmlDoc = new HtmlDocument();
                htmlDoc.OptionFixNestedTags = true;
                // With this option SelectNodes returns an empty collection instead of null when
                // nothing matches, which the Count check in processTable relies on.
                htmlDoc.OptionEmptyCollection = true;

                htmlDoc.LoadHtml(html);
                process(htmlDoc, out output,Num_HangNghin);
                // ToArray is evaluated before the finally block closes the stream, so the returned
                // bytes hold the whole saved workbook.
                return output.ToArray();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (output != null)
                {
                    try
                    {
                        output.Close();
                    }
                    catch (IOException ex)
                    {
                        throw ex;
                    }
                    this.Dispose();
                }
            }
        }

        /// <summary>
        /// Convert url html to binary data of excel
        /// </summary>
        /// <param name="url">Html address</param>
        /// <returns></returns>
        public byte[] processUrl(string url, string Num_HangNghin)
        {
            MemoryStream output = null;
            try
            {               
                HtmlDocument htmlDoc = new HtmlDocument();
                HtmlWeb wc = new HtmlWeb();
                // The document from HtmlWeb replaces the one created above, so the cleanup and
                // parser options of the string overload don't apply to pages loaded this way.
                htmlDoc = wc.Load(url);
                process(htmlDoc, out output,Num_HangNghin);
                return output.ToArray();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (output != null)
                {
                    try
                    {
                        output.Close();
                    }
                    catch (IOException ex)
                    {
                        throw ex;
                    }
                    this.Dispose();
                }
            }
        }

        /// <summary>
        /// Writes the selected nodes one below another from maxRow, then saves the package into a
        /// new MemoryStream handed back through output. Errors while walking become a text row in
        /// the sheet instead of being thrown, so a workbook is still produced; errors while saving
        /// are rethrown.
        /// </summary>
        public void process(HtmlDocument htmlDoc, out MemoryStream output, string Num_HangNghin)
        {
            try
            {
                int rowIndex = 1;

                // Tables at any depth that are not inside another table (a whole page keeps them
                // under body), and //b and //font at any depth.
                if (htmlDoc.DocumentNode.SelectNodes("//table[not(ancestor::table)]|//b|//font") != null)
                {
                    foreach (HtmlNode node in htmlDoc.DocumentNode.SelectNodes("//table[not(ancestor::table)]|//b|//font"))
                    {

                        // Nodes with no text, such as an empty table or <b>, add nothing, not even
                        // a spacer row.
                        if (node.InnerText != "")
                        {
                            switch (node.Name)
                            {
                                case "table":
                                    if (node.InnerHtml != null && node.InnerHtml != "")
                                    {
                                        if ( node.Attributes["border"] != null)
                                        {
                                            // The border value is passed as text; processTable
                                            // draws borders only when it is exactly "1".
                                            processTable(node, ref rowIndex, node.Attributes["border"].Value,Num_HangNghin);
                                        }
                                        else 
                                        {
                                            processTable(node, ref rowIndex, "",Num_HangNghin);
                                        }
                                        // One blank row after each table separates it from
                                        // whatever comes next.
                                        sheet.Cells[maxRow, 1].Value = "";
                                        maxRow++;
                                    }
                                    break;
                                case "b":
                                    // Bold text anywhere inside a cell is skipped because the
                                    // table copy already includes it.
                                    if (node.SelectSingleNode("ancestor::td|ancestor::th") == null)
                                    {
                                        sheet.Cells[maxRow, 1].Value = "";
                                        maxRow++;
                                        // InnerHtml, not InnerText, is written, so markup nested
                                        // inside the <b> appears in the cell as literal tags.
                                        sheet.Cells[maxRow, 1].Value = node.InnerHtml;
                                        sheet.Cells[maxRow, 1].Style.Font.Bold = true;
                                        sheet.Cells[maxRow, 1].Style.HorizontalAlignment = ExcelHorizontalAlignment.Center;
                                        maxRow++;
                                    }
                                    break;
                                case "font":
                                    if (node.SelectSingleNode("ancestor::td|ancestor::th") == null)
                                    {
                                        sheet.Cells[maxRow, 1].Value = "";
                                        maxRow++;
                                        sheet.Cells[maxRow, 1].Value = node.InnerText;
                                        // Font headings go into column A only and are centred
                                        // within that one cell; nothing is merged for them.
                                        sheet.Cells[maxRow, 1].Style.Font.Size = 15;
                                        sheet.Cells[maxRow, 1].Style.Font.Bold = true;
                                        sheet.Cells[maxRow, 1].Style.Font.Color.SetColor(ColorTranslator.FromHtml("#99B"));
                                        sheet.Cells[maxRow, 1].Style.Font.Name = "Arial";
                                        sheet.Cells[maxRow, 1].Style.HorizontalAlignment = ExcelHorizontalAlignment.Center;
                                        maxRow++;
                                    }
                                    break;
                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                // The failure message takes its own row, and the save below still runs with
                // whatever was written before it.
                sheet.Cells[maxRow, 1].Value = ex.Message;
                maxRow++;
            }
            try
            {
                output = new MemoryStream();
                // Auto-fits columns B through maxCol over all used rows with a minimum width of 4;
                // column A keeps its default width.
                sheet.Cells[1, 2, maxRow, maxCol].AutoFitColumns(4);
                excel.SaveAs(output);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #endregion
        #region Private method
        /// <summary>
        /// Copies one table's rows onto the sheet from maxRow down, tracking merges through
        /// cellsOccupied and maxRow and raising maxCol. Any exception ends the rest of this table
        /// and is written into the sheet instead.
        /// </summary>
        private void processTable(HtmlNode table, ref int rowIndex,string boder,string Num_HangNghin)
        {
            int colIndex = 1;
            if (maxRow > 0)
            {
                // maxRow starts at 1 and only grows, so this always runs and overwrites the
                // caller's rowIndex: each table starts at the next free row.
                rowIndex = maxRow;
            }
            int startRow = 0;
            int startCol = 0;
            double indNum = 0;
            try
            {
                startRow = rowIndex;
                startCol = 1;
                // .//tr also matches rows of tables nested in this one, so they become sheet rows
                // too, while the outer cell holding them already carries their text through
                // InnerText.
                if (table.SelectNodes(".//tr").Count > 0)
                {
                    foreach (HtmlNode row in table.SelectNodes(".//tr"))
                    {
                        colIndex = 1;
                        // Sheet rows this HTML row takes; it only rises above 1 for cells split on
                        // <br>.
                        int brRows = 1;
                        if (row != null && row.InnerHtml.Trim() != "")
                        {
                            foreach (HtmlNode cell in row.SelectNodes("th|td"))
                            {
                                // Skips positions covered by a row span from an earlier row.
                                // Example: rowspan=2 at row 5, column 1 records 5_1 and 6_1, so
                                // the first cell of the next HTML row lands in column 2.
                                while (cellsOccupied.ContainsKey(rowIndex + "_" + colIndex))
                                {
                                    //If a cell is already occupied. move to next cell
                                    colIndex++;
                                }
                                // Both spans come from the cell's own markup; a missing value
                                // gives 1.
                                int rowSpan = getSpan(cell.OuterHtml, 0);
                                int colSpan = getSpan(cell.OuterHtml, 1);
                                // The font is set even when the cell stays empty.
                                sheet.Cells[rowIndex, colIndex].Style.Font.Name = "Times New Roman";
                                if (cell.Attributes["align"] !=null)
                                {
                                    // The comparison is exact and case-sensitive, so "Right" or
                                    // "center" take the text branch below; any align attribute
                                    // also bypasses the <br> split.
                                    if (cell.Attributes["align"].Value.Equals("right"))
                                    {
                                        // Turns accounting text into a number. With separator ".",
                                        // "(1.234,5)" becomes "(1234,5)", then "-1234,5", then
                                        // "-1234.5". The parse reads "." as the decimal point. If it
                                        // fails, the text is kept as text.
                                        if (double.TryParse((cell.InnerText.Replace(Num_HangNghin,"").Replace("(", "-").Replace(")", "").Replace(",", ".")), System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture, out indNum))
                                        {
                                            sheet.Cells[rowIndex, colIndex].Value = indNum;
                                        }
                                        else
                                        {
                                            // Text that doesn't parse is stored with the "@" text
                                            // format so Excel keeps it as written; empty text
                                            // leaves the cell unset, as in the other branches.
                                            if (cell.InnerText.ToString() != null && cell.InnerText.ToString() != "")
                                            {
                                                sheet.Cells[rowIndex, colIndex].Value = cell.InnerText.ToString();
                                                sheet.Cells[rowIndex, colIndex].Style.Numberformat.Format = "@";
                                            }
                                        }
                                    }
                                    else
                                    {
                                        if (cell.InnerText.ToString() != null && cell.InnerText.ToString() != "")
                                        {
                                            sheet.Cells[rowIndex, colIndex].Value = cell.InnerText.ToString();
                                            sheet.Cells[rowIndex, colIndex].Style.Numberformat.Format = "@";
                                        }
                                    }
                                }
                                else if (cell.InnerHtml.Contains("<br>"))
                                {
                                    // Each non-empty piece goes on its own row below the previous
                                    // one, in this cell's column. The rest of this HTML row stays
                                    // on its first row; the next one starts below the lowest piece.
                                    string[] journ = cell.InnerHtml.Split(new string[] { "<br>" }, StringSplitOptions.None);
                                    int brRow = rowIndex;
                                    for (int k = 0; k < journ.Length; k++)
                                    {
                                        // Pieces are raw HTML fragments, so other tags or entities
                                        // in them are written literally; empty pieces, such as
                                        // after a trailing <br>, take no row.
                                        if (journ[k] != "" && journ[k] != null)
                                        {
                                            sheet.Cells[brRow, colIndex].Value = journ[k];
                                            sheet.Cells[brRow, colIndex].Style.Numberformat.Format = "@";
                                            brRow = brRow + 1;
                                        }
                                        
                                    }
                                    // Example: "a<br>b<br>c" at row 5 fills rows 5 to 7, leaves
                                    // brRow at 8 and makes brRows 3. If every piece is empty,
                                    // brRows stays 1.
                                    brRows = Math.Max(brRows, brRow - rowIndex);
                                }
                                else
                                {
                                    if (cell.InnerText.ToString() != null && cell.InnerText.ToString() != "")
                                    {
                                        sheet.Cells[rowIndex, colIndex].Value = cell.InnerText.ToString();
                                        sheet.Cells[rowIndex, colIndex].Style.Numberformat.Format = "@";
                                    }
                                }
                                    
                                ////Support merge cell
                                if (colSpan > 1 && rowSpan > 1)
                                {
                                    spanRowAndCol(rowIndex, colIndex, rowSpan, colSpan);
                                    colIndex += colSpan;
                                }
                                else if (colSpan > 1)
                                {
                                    spanCol(rowIndex, colIndex, colSpan);
                                    colIndex += colSpan;
                                }
                                else if (rowSpan > 1)
                                {
                                    spanRow(rowIndex, colIndex, rowSpan);
                                    colIndex += 1;
                                }
                                else
                                {
                                    colIndex += 1;
                                }
                                ////Component number col of excel
                                if (colIndex > maxCol)
                                {
                                    maxCol = colIndex;
                                }
                            }
                        }
                        ////Set style for row
                        if (row.Attributes["class"] != null)
                        {
                            // The style covers only the first sheet row of this HTML row, from
                            // column A to the widest column so far on the sheet, which may come
                            // from an earlier, wider table.
                            ExcelRange range = sheet.Cells[rowIndex, 1, rowIndex, maxCol - 1];
                            switch (row.Attributes["class"].Value)
                            {
                                // trhdr and rpthdr get the same grey header look, trsum1 a lighter
                                // fill and bold, trsum2 and trtotal bold only; other class values
                                // leave the row unstyled.
                                case "trhdr":
                                    range.Style.Fill.PatternType = ExcelFillStyle.Solid;
                                    range.Style.Fill.BackgroundColor.SetColor(ColorTranslator.FromHtml("#BBB"));
                                    range.Style.Font.Bold = true;
                                    range.Style.HorizontalAlignment = ExcelHorizontalAlignment.Left;
                                    range.Style.VerticalAlignment = ExcelVerticalAlignment.Center;
                                    break;
                                case "rpthdr":
                                    range.Style.Fill.PatternType = ExcelFillStyle.Solid;
                                    range.Style.Fill.BackgroundColor.SetColor(ColorTranslator.FromHtml("#BBB"));
                                    range.Style.Font.Bold = true;
                                    range.Style.HorizontalAlignment = ExcelHorizontalAlignment.Left;
                                    range.Style.VerticalAlignment = ExcelVerticalAlignment.Center;
                                    break;
                                case "trsum1":
                                    range.Style.Fill.PatternType = ExcelFillStyle.Solid;
                                    range.Style.Fill.BackgroundColor.SetColor(ColorTranslator.FromHtml("#d6d6d0"));
                                    range.Style.Font.Bold = true;
                                    range.Style.VerticalAlignment = ExcelVerticalAlignment.Center;
                                    break;
                                case "trsum2":
                                    range.Style.Font.Bold = true;
                                    range.Style.VerticalAlignment = ExcelVerticalAlignment.Center;
                                    break;
                                case "trtotal":
                                    range.Style.Font.Bold = true;
                                    range.Style.VerticalAlignment = ExcelVerticalAlignment.Center;
                                    break;
                            }
                        }
                        // Moves past every sheet row this HTML row used, including rows added by
                        // <br> pieces.
                        rowIndex += brRows;
                        if (rowIndex > maxRow)
                        {
                            maxRow = rowIndex;
                        }
                    }
                    // maxCol is still 1 only when no cell has been placed on the sheet, and this
                    // keeps the range below from ending at column 0.
                    if (maxCol == 1)
                    {
                        maxCol++;
                    }

                    // Covers the table from its first row to maxRow - 1 and columns A to maxCol -
                    // 1. Example: a table starting at row 3 with four HTML rows of two cells ends
                    // with maxRow 7 and maxCol 3, giving A3:B6.
                    var range2 = sheet.Cells[startRow, startCol, maxRow - 1, maxCol - 1];
                    if (boder == "1")
                    {
                        range2.Style.Border.Top.Style = ExcelBorderStyle.Thin;
                        range2.Style.Border.Bottom.Style = ExcelBorderStyle.Thin;
                        range2.Style.Border.Right.Style = ExcelBorderStyle.Thin;
                        range2.Style.Border.Left.Style = ExcelBorderStyle.Thin;
                    }
                }
            }
            catch (Exception ex)
            {
                // Writes the row and column where processing stopped, the message and the stack
                // trace into column A of the next free row.
                sheet.Cells[maxRow, 1].Value = rowIndex + " " + colIndex + "|" + ex.Message + ex.StackTrace;
                maxRow++;
            }

        }

        /// <summary>
        /// Merges rowSpan rows of one column and records each covered position. maxRow becomes the
        /// last spanned row itself; when later HTML rows cover the span, processTable moves it to
        /// the row after. Example: rowSpan 3 at row 5 merges rows 5 to 7 and sets maxRow to 7 if it
        /// was lower.
        /// </summary>
        private void spanRow(int rowIndex, int colIndex, int rowSpan)
        {
            sheet.Cells[rowIndex, colIndex, rowIndex + rowSpan - 1, colIndex].Merge = true;
            for (int i = 0; i < rowSpan; i++)
            {
                // Dictionary.Add throws if a position is already recorded, as with overlapping
                // spans; processTable's catch then ends that table.
                cellsOccupied.Add((rowIndex + i) + "_" + colIndex, true);
            }
            if (rowIndex + rowSpan - 1 > maxRow)
            {
                maxRow = rowIndex + rowSpan - 1;
            }

        }

        /// <summary>
        /// Records nothing in cellsOccupied, since the merge stays in one row and processTable
        /// moves colIndex past it.
        /// </summary>
        private void spanCol(int rowIndex, int colIndex, int colSpan)
        {
            sheet.Cells[rowIndex, colIndex, rowIndex, colIndex + colSpan - 1].Merge = true;
        }

        /// <summary>
        /// Like spanRow but over a block, so later rows skip its full width. Example: rowSpan 2,
        /// colSpan 3 at 4_2 records 4_2 to 4_4 and 5_2 to 5_4.
        /// </summary>
        private void spanRowAndCol(int rowIndex, int colIndex, int rowSpan, int colSpan)
        {
            sheet.Cells[rowIndex, colIndex, rowIndex + rowSpan - 1, colIndex + colSpan - 1].Merge = true;
            for (int i = 0; i < rowSpan; i++)
            {
                for (int j = 0; j < colSpan; j++)
                {
                    cellsOccupied.Add((rowIndex + i) + "_" + (colIndex + j), true);
                }
            }
            if (rowIndex + rowSpan - 1 > maxRow)
            {
                maxRow = rowIndex + rowSpan - 1;
            }
        }
        /// <summary>
        /// Finds the first "rowspan=" or "colspan=" in the lower-cased markup, lazily takes
        /// everything up to the first digit run, then parses that run. Example: &lt;td
        /// colspan="3"&gt; matches colspan="3 and returns 3. Without the attribute the match is
        /// empty, parsing fails and 1 is returned.
        /// </summary>
        private int getSpan(string html, int spanType = 0) // 0 - row, 1 - col
        {
            string spanTypeStr = "";
            if (spanType == 0) //row
            {
                spanTypeStr = "row";
            }
            else //col
            {
                spanTypeStr = "col";
            }
            // The search covers the whole OuterHtml, including any markup nested in the cell.
            var rgx = Regex.Match(html.ToLower(), @spanTypeStr + "span=.*?\\d{1,}").ToString();
            int span;
            if (!int.TryParse(Regex.Match(rgx, @"\d{1,}").ToString(), out span))
                span = 1;
            return span;
        }
        #endregion
    }
}
