// Stand-in for the ADODB (ActiveX Data Objects) COM library, which needs Windows and OLE DB.
// Only the types and members the parts call. It runs the code's SQL Server statements on
// PostgreSQL through Npgsql; stubs/sqlserver/compat.sql supplies the T-SQL functions and
// operators, and SqlDialect rewrites the few forms PostgreSQL cannot take (TOP n, SET NOCOUNT
// ON, Rownum<n, the untyped NULL columns of a UNION).
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Text.RegularExpressions;
using Npgsql;

namespace ADODB
{
    public enum CursorTypeEnum { adOpenUnspecified = -1 }
    public enum LockTypeEnum { adLockUnspecified = -1 }
    public enum ObjectStateEnum { adStateClosed = 0 }
    public enum ConnectOptionEnum { adConnectUnspecified = -1 }
    public enum ParameterDirectionEnum { adParamInput = 1 }
    public enum DataTypeEnum { adVarWChar = 202 }

    public class Connection
    {
        internal NpgsqlConnection Db;

        public void Open(string ConnectionString, string UserID = "", string Password = "", int Options = -1)
        {
            Db = new NpgsqlConnection(ToNpgsql(ConnectionString, UserID, Password));
            Db.Open();
        }

        public Recordset Execute(string CommandText)
        {
            var rs = new Recordset { ActiveConnection = this };
            rs.Run(CommandText, null);
            return rs;
        }

        /// <summary>
        /// Closing a connection that is already closed, or was never opened, does nothing here,
        /// while ADO raises an error for closing a closed connection.
        /// </summary>
        public void Close()
        {
            if (Db != null) Db.Close();
            Db = null;
        }

        // "Provider=SQLOLEDB;Server=host[,port];Database=db;User ID=u;Password=p" to Npgsql's form.
        static string ToNpgsql(string ado, string user, string password)
        {
            var b = new NpgsqlConnectionStringBuilder { Pooling = true };
            foreach (var part in ado.Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq < 0) continue;
                string key = part.Substring(0, eq).Trim().ToLowerInvariant(), val = part.Substring(eq + 1).Trim();
                switch (key)
                {
                    case "server": case "data source": case "host":
                        var hp = val.Split(',', ':');
                        b.Host = hp[0];
                        if (hp.Length > 1) b.Port = int.Parse(hp[1]);
                        break;
                    case "port": b.Port = int.Parse(val); break;
                    case "database": case "initial catalog": b.Database = val; break;
                    case "user id": case "uid": case "user": b.Username = val; break;
                    case "password": case "pwd": b.Password = val; break;
                }
            }
            if (!string.IsNullOrEmpty(user)) b.Username = user;
            if (!string.IsNullOrEmpty(password)) b.Password = password;
            return b.ConnectionString;
        }
    }

    public class ConnectionClass : Connection { }

    public class Recordset
    {
        object activeConnection;
        List<object[]> rows = new List<object[]>();
        int pos;
        bool open;
        public Fields Fields { get; private set; } = new Fields(null, new string[0]);

        public object ActiveConnection
        {
            get { return activeConnection; }
            set { activeConnection = value; }
        }

        public int State => open ? 1 : 0;
        /// <summary>
        /// A closed recordset reads as EOF here, while ADO raises an error when EOF is read on a
        /// closed recordset.
        /// </summary>
        public bool EOF => !open || pos >= rows.Count;

        public Field this[object Index] => Fields[Index];

        /// <summary>
        /// The cursor type, lock type and options are ignored: all rows are read into memory when
        /// the recordset opens, and only forward movement exists. In ADO these arguments choose the
        /// cursor and the locking.
        /// </summary>
        public void Open(object Source = null, object ActiveConnection = null, CursorTypeEnum CursorType = CursorTypeEnum.adOpenUnspecified, LockTypeEnum LockType = LockTypeEnum.adLockUnspecified, int Options = -1)
        {
            if (open) throw new InvalidOperationException("Operation is not allowed when the object is open.");
            if (ActiveConnection != null && !(ActiveConnection is Missing)) this.ActiveConnection = ActiveConnection;
            var cmd = Source as Command;
            if (cmd != null)
            {
                if (this.ActiveConnection == null) this.ActiveConnection = cmd.ActiveConnection;
                Run(cmd.CommandText, cmd.Parameters);
            }
            else
                Run(Convert.ToString(Source), null);
        }

        // Runs the statement(s); keeps the first result set that has columns.
        internal void Run(string sql, Parameters parameters)
        {
            var conn = Connection();
            using (var cmd = new NpgsqlCommand(SqlDialect.Rewrite(sql, parameters), conn.Db))
            {
                if (parameters != null)
                    for (int i = 0; i < parameters.Count; i++)
                        cmd.Parameters.AddWithValue("p" + (i + 1), parameters.List[i].Value ?? DBNull.Value);
                using (var reader = cmd.ExecuteReader())
                {
                    do
                    {
                        if (reader.FieldCount > 0)
                        {
                            var names = new string[reader.FieldCount];
                            for (int i = 0; i < names.Length; i++) names[i] = reader.GetName(i);
                            rows = new List<object[]>();
                            while (reader.Read())
                            {
                                var row = new object[names.Length];
                                reader.GetValues(row);
                                rows.Add(row);
                            }
                            Fields = new Fields(this, names);
                            pos = 0;
                            open = true;
                            return;
                        }
                    } while (reader.NextResult());
                }
            }
        }

        Connection Connection()
        {
            var c = activeConnection as Connection;
            if (c == null && activeConnection is string s && s != "")
            {
                c = new Connection();
                c.Open(s);
                activeConnection = c;
            }
            if (c == null || c.Db == null) throw new InvalidOperationException("The connection cannot be used to perform this operation. It is either closed or invalid in this context.");
            return c;
        }

        internal object Value(int column)
        {
            if (EOF) throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
            return rows[pos][column];
        }

        /// <summary>
        /// A MoveNext at EOF leaves the position where it is, while ADO raises an error for a move
        /// when EOF is already true.
        /// </summary>
        public void MoveNext() { if (pos < rows.Count) pos++; }

        // The rows from the current one on, as Object(field, row); the position moves past them.
        public object GetRows()
        {
            if (EOF) throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
            int n = rows.Count - pos;
            var a = new object[Fields.Count, n];
            for (int r = 0; r < n; r++)
                for (int f = 0; f < Fields.Count; f++) a[f, r] = rows[pos + r][f];
            pos += n;
            return a;
        }

        /// <summary>
        /// Closing a recordset that is not open does nothing here, while ADO raises an error for
        /// it. Fields keeps the columns of the last result read.
        /// </summary>
        public void Close()
        {
            open = false;
            rows = new List<object[]>();
            pos = 0;
        }
    }

    public class RecordsetClass : Recordset { }

    public class Fields
    {
        readonly Recordset rs;
        readonly string[] names;
        internal Fields(Recordset rs, string[] names) { this.rs = rs; this.names = names; }
        public int Count => names.Length;

        public Field this[object Index]
        {
            get
            {
                if (Index is string name)
                {
                    for (int i = 0; i < names.Length; i++)
                        if (string.Equals(names[i], name, StringComparison.OrdinalIgnoreCase)) return new Field(rs, names[i], i);
                    throw new IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal: " + name);
                }
                int k = Convert.ToInt32(Index);
                if (k < 0 || k >= names.Length) throw new IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal: " + k);
                return new Field(rs, names[k], k);
            }
        }

    }

    // A column of the current row.
    public class Field
    {
        readonly Recordset rs;
        readonly int index;
        internal Field(Recordset rs, string name, int index) { this.rs = rs; Name = name; this.index = index; }
        public string Name { get; }
        public object Value => rs.Value(index);
    }

    public class Command
    {
        public string CommandText { get; set; } = "";
        public object ActiveConnection { get; set; }
        public Parameters Parameters { get; } = new Parameters();

        public Parameter CreateParameter(string Name, DataTypeEnum Type, ParameterDirectionEnum Direction, int Size, object Value)
            => new Parameter { Name = Name, Type = Type, Direction = Direction, Size = Size, Value = Value };
    }

    public class Parameters
    {
        internal readonly List<Parameter> List = new List<Parameter>();
        public int Count => List.Count;
        public void Append(object Object) => List.Add((Parameter)Object);
    }

    public class Parameter
    {
        public string Name { get; set; }
        public DataTypeEnum Type { get; set; }
        public ParameterDirectionEnum Direction { get; set; }
        public int Size { get; set; }
        public object Value { get; set; }
    }

    // The T-SQL (and Oracle Rownum) forms that PostgreSQL cannot take through functions.
    static class SqlDialect
    {
        static readonly Regex NoCount = new Regex(@"\bSET\s+NOCOUNT\s+(ON|OFF)\s*;?", RegexOptions.IgnoreCase);
        static readonly Regex Top = new Regex(@"\bSELECT(\s+DISTINCT)?\s+TOP\s*\(?\s*(\d+)\s*\)?(?=\s)", RegexOptions.IgnoreCase);
        static readonly Regex Union = new Regex(@"\bUNION\b", RegexOptions.IgnoreCase);
        static readonly Regex IntAlias = new Regex(@"[\s,(]\d+\s+as\s+(\w+)\b", RegexOptions.IgnoreCase);
        static readonly Regex Rownum = new Regex(@"\s+(WHERE|AND)\s+ROWNUM\s*<\s*(\d+)(\s+AND\b)?", RegexOptions.IgnoreCase);
        static readonly Regex NumberWord = new Regex(@"(?<![\w.@$])(\d+(\.\d+)?)(?=[A-Za-z_])(?![eE][-+]?\d)");

        public static string Rewrite(string sql, Parameters parameters)
        {
            sql = NoCount.Replace(sql, "");
            // SQL Server reads a number run into a word ("POS=1And") as two tokens; PostgreSQL refuses it.
            sql = OutsideQuotes(sql, part => NumberWord.Replace(part, "$1 "));
            for (Match m = Top.Match(sql); m.Success; m = Top.Match(sql))
            {
                sql = sql.Substring(0, m.Index) + "SELECT" + m.Groups[1].Value + sql.Substring(m.Index + m.Length);
                int end = ScopeEnd(sql, m.Index);
                sql = sql.Substring(0, end).TrimEnd() + " LIMIT " + m.Groups[2].Value + sql.Substring(end);
            }
            for (Match m = Rownum.Match(sql); m.Success; m = Rownum.Match(sql))
            {
                int limit = int.Parse(m.Groups[2].Value) - 1;
                bool where = m.Groups[1].Value.ToUpperInvariant() == "WHERE";
                string keep = m.Groups[3].Success ? (where ? " WHERE" : " AND") : "";
                // An unaliased derived table ("From (...) Where Rownum<n") needs a name here.
                if (where && keep == "" && sql.Substring(0, m.Index).TrimEnd().EndsWith(")")) keep = " AS rownum_q";
                sql = sql.Substring(0, m.Index) + keep + sql.Substring(m.Index + m.Length);
                int end = ScopeEnd(sql, m.Index);
                sql = sql.Substring(0, end).TrimEnd() + " LIMIT " + limit + sql.Substring(end);
            }
            // SQL Server types a NULL column of a UNION from its other branches; PostgreSQL takes
            // NULLs met first as text. A column that is NULL in some branches and a whole number
            // in another is typed int.
            if (Union.IsMatch(sql))
                foreach (Match m in IntAlias.Matches(sql))
                    sql = Regex.Replace(sql, @"\bNULL(\s+as\s+" + m.Groups[1].Value + @"\b)", "CAST(NULL AS int)$1", RegexOptions.IgnoreCase);
            if (parameters != null && parameters.Count > 0) sql = Placeholders(sql);
            return sql;
        }

        // Where the query that holds position i ends: its closing parenthesis, a ';' or the end.
        static int ScopeEnd(string sql, int i)
        {
            int depth = 0;
            for (; i < sql.Length; i++)
            {
                char c = sql[i];
                if (c == '\'') { i = sql.IndexOf('\'', i + 1); if (i < 0) return sql.Length; }
                else if (c == '(') depth++;
                else if (c == ')') { if (depth == 0) return i; depth--; }
                else if (c == ';' && depth == 0) return i;
            }
            return sql.Length;
        }

        // ADO's positional '?' to @p1, @p2 ... outside string literals.
        static string Placeholders(string sql)
        {
            int n = 0;
            return OutsideQuotes(sql, part => Regex.Replace(part, @"\?", m => "@p" + ++n));
        }

        // The text with f applied to each part that stands outside '...' literals.
        static string OutsideQuotes(string sql, Func<string, string> f)
        {
            string[] parts = sql.Split('\'');
            for (int i = 0; i < parts.Length; i += 2) parts[i] = f(parts[i]);
            return string.Join("'", parts);
        }
    }
}
