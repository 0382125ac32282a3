/*
 * Wraps ADODB access to SQL Server through static fields. createConnectionString must run before
 * OpenDB, which opens a new connection into the caller's variable. SQLExec runs a statement on a
 * caller-supplied Recordset, can reserve an identity number to fill a "[~@]" marker, and can
 * record the statement in SQLLog.
 */
using System;

using ADODB;

namespace SInvoice.Utilities
{
    public class DBUtils
    {
        public static string SEQUENCE_NAME = "BOS.SYNCH_SEQ";
        public static string SCHEMA_NAME = "";
        public static string connectionString = "";

        public static void createConnectionString()
        {
            
            // The site's setting (web.config appSettings "ConnectionString").
            connectionString = System.Configuration.ConfigurationManager.AppSettings["ConnectionString"];

        }

        public static void OpenDB(ref Connection conn)
        {
            conn = new ADODB.ConnectionClass();
            Console.WriteLine("Opening database connection");
            conn.Open(connectionString, "", "", (int)ADODB.ConnectOptionEnum.adConnectUnspecified);
        }
        public static void CloseDB(ref Connection conn)
        {
            conn.Close();
            conn = null;
        }
        public static void SQLExec(ref Recordset RS, ref string stmt, bool writeLog, ref string seqName, ref string SchemaName, ref string dbtab, ref long IDRet, string Op)
        {
            /* Kieu IDENTITY(@id, 0) */
            if (stmt.IndexOf("[~@]") > 0)
            {
                // Inserting the date into seqName and reading SCOPE_IDENTITY reserves a number,
                // e.g. 57 turns "values([~@]'x')" into "values(57, 'x')", also returned through
                // IDRet.
                RS.Open("SET NOCOUNT ON; Insert into " + seqName + " values(GetDate()); Select SCOPE_IDENTITY() As SI");
                IDRet = long.Parse(RS.Fields["SI"].Value.ToString());
                RS.Close();

                stmt = stmt.Replace("[~@]", IDRet.ToString() + ", ");
            }

            try
            {
                RS.Open(stmt);

                if (writeLog)
                {
                    // Logging reserves a second number as the SQLLog key and stores IDRet, table
                    // and operation names with quotes doubled, and the substituted statement.
                    RS.Open("SET NOCOUNT ON; Insert into " + seqName + " values(GetDate()); Select SCOPE_IDENTITY() As SI");

                    long sqlID = long.Parse(RS.Fields["SI"].Value.ToString());
                    RS.Close();
                    RS.Open("Insert into SQLLog Values(" + sqlID.ToString() + ", " + IDRet.ToString() + ", '" + (dbtab ?? "").Replace("'", "''") + "', '" + (Op ?? "").Replace("'", "''") + "', " + SQLCharConvert(ref stmt) + ", " + WebUtils.SQLgetDate().ToString() + ", 0)");
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // State 0 means closed in ADODB, so the Recordset ends closed whether the
                // statement succeeded or threw.
                if (RS.State != 0)
                    RS.Close();
            }
        }

        public static string SQLCharConvert(ref string s)
        {
            // "O'Neil" yields N'O'+char(39)+N'Neil', which SQL Server concatenates back to the
            // original text.
            return "N'" + s.Replace("'", "'+char(39)+N'") + "'";
        }
        
    }
}
