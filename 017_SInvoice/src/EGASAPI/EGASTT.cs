/*
 * Writes a sale into the transaction table through parameterised ADODB commands. Save checks the
 * table name and lines, then takes the next batch number as the table's highest B plus one. It
 * inserts the header, reads back the header's id, and then inserts one row per line. Each
 * createZaltalioTransaction wraps Save and turns any exception into "ERR" text plus a line in
 * sbLog. EGASTTTNNQ reuses Save with a seller and customer code and builds its own reply.
 */
using System;
using System.Collections.Generic;
using System.Text;
using ADODB;
using SInvoice.Model;

namespace EGASAPI
{
    /// <summary>
    /// The program's sale transfer ("TT"): stores a sale of the point of sale as one transaction
    /// batch of the given table, an ET=3 invoice header (Fin=1, WaterClass 333) and one ET=1 line
    /// per product, in the columns the e-invoice queries read. Answers "OKC|batch|header id|document number", or
    /// "ERR|message" when the sale is not stored.
    /// </summary>
    public class EGASTT
    {
        /// <summary>
        /// Set once in the constructor. posID and wShiftID are text and go through Num before
        /// binding, and tranDate is written to column D of every row.
        /// </summary>
        protected readonly string posID, wShiftID;
        protected readonly Connection conn;
        protected readonly long tranDate;
        protected readonly decimal txnId;

        public EGASTT(string posID, string wShiftID, Connection conn, long tranDate, decimal txnId)
        {
            this.posID = posID; this.wShiftID = wShiftID; this.conn = conn; this.tranDate = tranDate; this.txnId = txnId;
        }

        /// <summary>
        /// The seller and customer code are passed to Save as empty strings.
        /// </summary>
        public string createZaltalioTransaction(string trType, int dir, string trTab, List<PrZaltalio> listPrZaltalio, string plxid, string mst, string cust, string address, string email, string httt, StringBuilder sbLog, string tranType, string M, long custId)
        {
            try
            {
                long batch = Save(trType, dir, trTab, listPrZaltalio, mst, cust, address, "", email, httt, "", custId, out long headerId, out string docNo);
                return "OKC|" + batch + "|" + headerId + "|" + docNo;
            }
            catch (Exception ex)
            {
                sbLog.Append(" TT error: " + ex.Message + "<br>");
                return "ERR|" + ex.Message;
            }
        }

        protected long Save(string trType, int dir, string trTab, List<PrZaltalio> lines, string mst, string cust, string address, string seller, string email, string httt, string customerCode, long custId, out long headerId, out string docNo)
        {
            // trTab is pasted into the SQL text, so only word characters and dots are allowed:
            // "BOS.T_HIST" passes, while a name with a space throws.
            if (!System.Text.RegularExpressions.Regex.IsMatch(trTab, @"^[\w\.]+$")) throw new ArgumentException("trTab");
            if (lines == null || lines.Count == 0) throw new ArgumentException("No product in the sale");
            // With an empty table, Coalesce gives 0, so the first batch is 1 and its document
            // number is "TT1".
            long batch = Convert.ToInt64(Value("Select Coalesce(Max(B),0)+1 From " + trTab));
            docNo = "TT" + batch;
            // When no TT row has this code, Value returns null and the parameter binds as DBNull.
            object tt = Value("Select I From BOS.TT Where C=?", trType);
            // These first 12 columns are shared by the header and every line.
            const string cols = "B, N, TT, T, ET, E, Fin, Dir, D, WShift, DstID, SrcID, ";
            // ADO binds the ? markers by position, so these 18 arguments must stay in this order.
            // In turn they fill B, N, TT, T, Dir, D, WShift, DstID (posID), SrcID (custId), Amt
            // (sum before tax), Dispamt (sum with tax), then i4 (httt) and i13 to i18 (cust, mst,
            // address, seller, email, customerCode).
            Run("Insert Into " + trTab + " (" + cols + "WaterClass, Amt, Dispamt, i4, i13, i14, i15, i16, i17, i18) Values (?,?,?,?,3,0,1,?,?,?,?,?,'333',?,?,?,?,?,?,?,?,?)",
                batch, docNo, tt, trType, dir, tranDate, Num(wShiftID), Num(posID), custId, Sum(lines, false), Sum(lines, true),
                Num(httt), cust, mst, address, seller, email, customerCode);
            // Finds the header again by ET=3 and the batch number, taking the first row returned.
            headerId = Convert.ToInt64(Value("Select I From " + trTab + " Where ET=3 And B=?", batch));
            // Line rows carry ET=1 and fill WaterID (productId), Amt (tienHang), Dispamt, i1
            // (donGia), i3 (perVAT / 100), i4 (thueBVMT), i6 (soluong) and i11 (LogID).
            foreach (PrZaltalio p in lines)
                Run("Insert Into " + trTab + " (" + cols + "WaterID, Amt, Dispamt, i1, i3, i4, i6, i11) Values (?,?,?,?,1,0,1,?,?,?,?,?,?,?,?,?,?,?,?,?)",
                    batch, docNo, tt, trType, dir, tranDate, Num(wShiftID), Num(posID), custId, Num(p.productId), p.tienHang, p.dispamt,
                    p.donGia, p.perVAT / 100, p.thueBVMT, p.soluong, p.LogID);
            return batch;
        }

        /// <summary>
        /// Integer text becomes a long ("12" gives 12), while empty or non-integer text becomes
        /// DBNull.
        /// </summary>
        protected static object Num(string s) => long.TryParse(s, out long n) ? (object)n : DBNull.Value;

        /// <summary>
        /// Adds dispamt when withTax is true, otherwise tienHang; lines of 100 and 200 give 300.
        /// </summary>
        private static decimal Sum(List<PrZaltalio> lines, bool withTax)
        {
            decimal s = 0;
            foreach (PrZaltalio p in lines) s += withTax ? p.dispamt : p.tienHang;
            return s;
        }

        private Command Cmd(string sql, object[] values)
        {
            Command cmd = new Command { ActiveConnection = conn, CommandText = sql };
            // Every value binds as an unnamed adVarWChar parameter of size 200, in argument order,
            // and null becomes DBNull.
            foreach (object v in values) cmd.Parameters.Append(cmd.CreateParameter("", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 200, v ?? DBNull.Value));
            return cmd;
        }

        protected void Run(string sql, params object[] values) => new Recordset().Open(Cmd(sql, values));

        /// <summary>
        /// Returns the first column of the first row, or null when there are no rows, and closes
        /// the recordset.
        /// </summary>
        protected object Value(string sql, params object[] values)
        {
            Recordset rs = new Recordset();
            rs.Open(Cmd(sql, values));
            object v = rs.EOF ? null : rs.Fields[0].Value;
            rs.Close();
            return v;
        }
    }

    /// <summary>
    /// The sale transfer of the TNNQ stations: the same batch, with the seller and customer code
    /// on the header. Answers "OKC|batch|sale date and time|shift code", or "ERR|message".
    /// </summary>
    public class EGASTTTNNQ : EGASTT
    {
        public EGASTTTNNQ(string posID, string wShiftID, Connection conn, long tranDate, decimal txnId) : base(posID, wShiftID, conn, tranDate, txnId) { }

        public string createZaltalioTransaction(string U, string trType, int dir, string trTab, List<PrZaltalio> listPrZaltalio, string plxid, string mst, string cust, string address, string seller, string email, string httt, string customerCode, StringBuilder sbLog, string tranType, string M, long custId)
        {
            try
            {
                long batch = Save(trType, dir, trTab, listPrZaltalio, mst, cust, address, seller, email, httt, customerCode, custId, out long headerId, out string docNo);
                // The fourth field is the shift's C, looked up by the numeric shift id. When no
                // row matches, Value returns null and the field is empty. The header id and
                // document number are not part of this reply.
                return "OKC|" + batch + "|" + SInvoice.ServiceEinvZaltalioTNNQ.DateTimeStr(tranDate) + "|" + Value("Select C From WShift Where I=?", Num(wShiftID));
            }
            catch (Exception ex)
            {
                sbLog.Append(" TT error: " + ex.Message + "<br>");
                return "ERR|" + ex.Message;
            }
        }
    }
}
