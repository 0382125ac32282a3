using System;
using System.Collections;
using System.Web;
using ADODB;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace SQLResult
{
    [StandardModule]
    public sealed class SQLCache
    {
        /// <summary>
        /// Shared by every caller in the process; it maps each cache key to the ID found, and
        /// writes to it are made under its SyncRoot lock.
        /// </summary>
        static Hashtable getSQLResults = new Hashtable();

        public static Hashtable cachedSQLResults
        {
            get { return getSQLResults; }
            set { getSQLResults = value; }
        }

        private const string ANSI_SQL_COMMENT = "--";

        public static long getIDSQLCached(ref ADODB.Recordset RS1, ref string Tab1, ref string @var, ref string Syntaxstr)
        {
            string filterV = "";
            bool exists;
            string mycacheKey;
            string query;
            long retres;
            string valv = BOSG.mdef.ExtractCodePart(ref @var);
            // A dotted table name is used as is; otherwise the session's U_Company is put in
            // front, e.g. company A, table T and code part 5 give A.T_5.
            if (Strings.InStr(Tab1, ".") > 0)
            {
                mycacheKey = Tab1 + "_" + valv;
            }
            else
            {
                mycacheKey =
                    Conversions.ToString(
                        Operators.ConcatenateObject(
                            Operators.ConcatenateObject(
                                Operators.ConcatenateObject(Operators.ConcatenateObject(HttpContext.Current.Session["U_Company"], "."), Tab1), "_"), valv));
            }
            if (Operators.CompareString(Syntaxstr, "", false) != 0)
            {
                // Strings.Split treats ",>" as a single delimiter; the field iifarr returns for
                // index 6 becomes the filter.
                var syntaxFields = Strings.Split(Syntaxstr, ",>");
                int filterIndex = 6;
                filterV = BOSG.mdef.iifarr(ref syntaxFields, ref filterIndex);
            }
            exists = getSQLResults.ContainsKey(mycacheKey);
            // The cache is read only when there is no filter, because a filtered lookup can find a
            // different row for the same key.
            if (Operators.CompareString(filterV, "", false) == 0 && exists != false)
            {
                retres = Conversions.ToLong(getSQLResults[mycacheKey]);
            }
            else
            {
                // Doubling single quotes keeps the code inside one string literal.
                query = "Select I From " + Tab1 + " Where C='" + (valv ?? "").Replace("'", "''") + "'";
                // The filter is added to the query only when Syntaxstr starts with J; any other
                // non-empty filter just skips the cache.
                if (Operators.CompareString(filterV, "", false) != 0 && Operators.CompareString(Strings.Left(Syntaxstr, 1), "J", false) == 0)
                {
                    query += " And (" + BOSG.inputParser.parseQry(ref filterV) + ")";
                }
                RS1.Open(QryCheckRW(ref query));
                if (!RS1.EOF)
                {
                    retres = Conversions.ToLong(RS1.Fields[0].Value);
                    // Only a key not yet present is stored, so an existing entry is never
                    // overwritten.
                    if (exists == false) { lock (getSQLResults.SyncRoot) { getSQLResults[mycacheKey] = retres; } }
                }
                else
                {
                    // -1 means no match and is not cached, so the next call queries again.
                    retres = -1L;
                }
                RS1.Close();

            }
            return retres;
        }
        public static long getIDSQLCached(ref ADODB.Recordset RS1, ref string Tab1, ref string @var)
        {
            string syntaxstr = "";
            return getIDSQLCached(ref RS1, ref Tab1, ref @var, ref syntaxstr);
        }
        private static string SQLRemAttrs(string q)
        {
            // Each pass removes one quoted literal and every identical copy of it, e.g. x='a' or
            // y='a' becomes x= or y=; a doubled quote right after the closing quote is skipped
            // once as an escape.
            for (int i = Strings.InStr(q, "'"); i > 0; i = Strings.InStr(i + 1, q, "'"))
            {
                int j = Strings.InStr(i + 1, q, "'");
                if (Operators.CompareString(Strings.Mid(q, j + 1, 1), "'", false) == 0)
                {
                    j = Strings.InStr(j + 2, q, "'");
                }
                // An unterminated literal ends the scan and leaves the rest of the text as it is.
                if (j == 0) { break; }
                var getdt = checked(Strings.Mid(q, i + 1, j - i - 1));
                q = Strings.Replace(q, "'" + getdt + "'", "");
            }
			return q;
		}
		public static string QryReadCheck(ref string qry2Check)
		{
			string qry2Checkzz = SQLRemAttrs(qry2Check);

			// Each entry is matched case-insensitively anywhere outside literals, so a semicolon
			// or any of these keywords rejects the query.
			string[] ks = {";", "delete ", "update ", "insert ", "drop ", "alter ", "exec ", "into ", "create ", "rename "};
			Int16 ind = 0;
			for (ind = 0; ind <= Information.UBound(ks, 1); ind++)
			{
				if (Strings.InStr(1, qry2Checkzz, ks[ind], CompareMethod.Text) > 0)
				{
					throw new Exception("Data update are disabled");
				}
			}
			return qry2Check;
		}
		static bool QryWriteCheck(ref string qry2Check)
		{
			string qry2Checkzz = SQLRemAttrs(qry2Check);
			if ((Strings.InStr(qry2Checkzz, SQLCache.ANSI_SQL_COMMENT) == 0))
			{
				return true;
			}
			else
			{
				return false;
			}
		}
		public static string SQLCMDCheck(ref string cmdstr)
		{
			if (QryWriteCheck(ref cmdstr))
			{
				return cmdstr;
			}
			else
			{
				throw new Exception("SQL comments are disabled");
			}
		}
		public static string QryCheckRW(ref string stmt) {
			string stmtToCheck = stmt;
			// Collapsing whitespace lets the prefix test find SELECT INTO even when tabs or line
			// breaks separate the two words.
			stmtToCheck = System.Text.RegularExpressions.Regex.Replace(stmtToCheck.Trim(), "[\\s]+", " ");
			if ((stmtToCheck.ToUpper().StartsWith("SELECT") && !stmtToCheck.ToUpper().StartsWith("SELECT INTO"))) {
				// A read gets back its normalized text, while other statements keep their original
				// spacing.
				return QryReadCheck(ref stmtToCheck);
			}
			if ((QryWriteCheck(ref stmtToCheck))) {
				return stmt;
			}
			throw new System.Exception("SQL comments are disabled");
		}
	}

}
