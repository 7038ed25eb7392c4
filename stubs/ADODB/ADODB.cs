// Stand-in for ADO's COM objects ADODB.Connection, ADODB.Recordset and ADODB.Command, which the
// add-in creates by name (CreateObject finds these classes by their ProgId). There is no SQL
// Server here: the work is handed on to SQLite through Mono.Data.Sqlite. A DSN in the connection
// string is looked up in the odbc.ini file that the ODBCINI environment variable names ([DSN]
// section, Database= file), as unixODBC does; FILEDSN= names such a file itself. A database that
// does not exist is created from the scripts that the section's Setup= names. The T-SQL the
// add-in sends is rewritten where SQLite lacks it (see TSql), T-SQL functions are registered, and
// text columns compare without case, like SQL Server's default collation.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace ADODB
{
    [ProgId("ADODB.Connection")]
    public class Connection
    {
        internal SqliteConnection Sqlite;

        static Connection()
        {
            foreach (Type function in typeof(Connection).Assembly.GetTypes())
            {
                if (function.IsSubclassOf(typeof(SqliteFunction))) SqliteFunction.RegisterFunction(function);
            }
        }

        /// <summary>1 while open (adStateOpen), else 0.</summary>
        public int State
        {
            get { return Sqlite != null && Sqlite.State == ConnectionState.Open ? 1 : 0; }
        }

        public void Open(string ConnectionString)
        {
            string ini = "";
            string section = null;
            foreach (string part in ConnectionString.Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq < 0) continue;
                string key = part.Substring(0, eq).Trim().ToUpperInvariant();
                string value = part.Substring(eq + 1).Trim();
                if (key == "DSN") { ini = Environment.GetEnvironmentVariable("ODBCINI") ?? ""; section = value; }
                if (key == "FILEDSN") ini = value;
            }
            string file = IniValue(ini, section, "Database");
            if (file == "")
                throw new COMException("[unixODBC][Driver Manager]Data source name not found: " + ConnectionString);
            file = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(ini)), file);
            // A database that doesn't exist yet is created from the data source's Setup scripts,
            // as the server's installation would; without them it can't be opened.
            string setup = IniValue(ini, section, "Setup");
            bool create = !File.Exists(file) && setup != "";
            Sqlite = new SqliteConnection("Data Source=" + file + ";Version=3;FailIfMissing=" + (!create).ToString());
            Sqlite.Open();
            try
            {
                foreach (string script in create ? setup.Split(';') : new string[0])
                {
                    Command cmd = new Command { ActiveConnection = this };
                    cmd.CommandText = File.ReadAllText(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(ini)), script.Trim()));
                    cmd.Execute();
                }
            }
            catch
            {
                Close();
                File.Delete(file);
                throw;
            }
            using (SqliteCommand cmd = new SqliteCommand(
                "CREATE TEMP VIEW INFORMATION_SCHEMA_TABLES AS SELECT name COLLATE NOCASE AS TABLE_NAME, 'BASE TABLE' AS TABLE_TYPE " +
                "FROM main.sqlite_master WHERE type = 'table';" +
                "CREATE TEMP VIEW INFORMATION_SCHEMA_COLUMNS AS SELECT m.name COLLATE NOCASE AS TABLE_NAME, p.name COLLATE NOCASE AS COLUMN_NAME, " +
                "p.type AS DATA_TYPE, CASE WHEN instr(p.type, '(') > 0 THEN CAST(substr(p.type, instr(p.type, '(') + 1) AS INTEGER) END AS CHARACTER_MAXIMUM_LENGTH " +
                "FROM main.sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table'", Sqlite))
            {
                cmd.ExecuteNonQuery();
            }
        }

        public void Close()
        {
            if (Sqlite != null) Sqlite.Close();
            Sqlite = null;
        }

        /// <summary>A key of an ini file, from the given section or, with none, from any section.</summary>
        private static string IniValue(string iniFile, string section, string key)
        {
            if (!File.Exists(iniFile)) return "";
            string current = null;
            foreach (string raw in File.ReadAllLines(iniFile))
            {
                string line = raw.Trim();
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    current = line.Substring(1, line.Length - 2).Trim();
                    continue;
                }
                int eq = line.IndexOf('=');
                if (eq > 0 && (section == null || string.Equals(current, section, StringComparison.OrdinalIgnoreCase))
                    && string.Equals(line.Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase))
                    return line.Substring(eq + 1).Trim();
            }
            return "";
        }
    }

    [ProgId("ADODB.Recordset")]
    public class Recordset
    {
        private string[] names;
        private List<object[]> rows = new List<object[]>();
        private int position;

        /// <summary>1 while open on a result (adStateOpen), else 0.</summary>
        public int State { get; private set; }

        /// <summary>Runs the query (or batch); the first statement that returns columns gives the records.</summary>
        public void Open(object Source, object ActiveConnection)
        {
            Run(Convert.ToString(Source), ((Connection)ActiveConnection).Sqlite, new Parameters());
        }

        internal void Run(string batch, SqliteConnection cn, Parameters parameters)
        {
            int next = 0;
            foreach (string statement in TSql.Statements(batch))
            {
                using (SqliteCommand cmd = new SqliteCommand(statement, cn))
                {
                    foreach (char c in TSql.Mask(statement))
                    {
                        if (c == '?') cmd.Parameters.Add(new SqliteParameter { Value = parameters[next++].Value });
                    }
                    using (SqliteDataReader reader = cmd.ExecuteReader())
                    {
                        if (names != null || reader.FieldCount == 0) continue;
                        names = new string[reader.FieldCount];
                        for (int i = 0; i < names.Length; i++) names[i] = reader.GetName(i);
                        while (reader.Read())
                        {
                            object[] values = new object[names.Length];
                            reader.GetValues(values);
                            rows.Add(values);
                        }
                    }
                }
            }
            position = 0;
            State = names != null ? 1 : 0;
        }

        public bool BOF { get { return rows.Count == 0; } }
        public bool EOF { get { return position >= rows.Count; } }
        public void MoveNext() { position++; }
        public Fields Fields { get { return new Fields(names, EOF ? null : rows[position]); } }
        public void Close() { State = 0; }
    }

    public class Fields : IEnumerable
    {
        private readonly List<Field> fields = new List<Field>();

        internal Fields(string[] names, object[] values)
        {
            for (int i = 0; i < names.Length; i++) fields.Add(new Field(names[i], values, i));
        }

        /// <summary>A field by position or by name.</summary>
        public Field this[object index]
        {
            get
            {
                if (index is string)
                {
                    Field byName = fields.Find(f => string.Equals(f.Name, (string)index, StringComparison.OrdinalIgnoreCase));
                    if (byName == null) throw new IndexOutOfRangeException("Item cannot be found in the collection: " + index);
                    return byName;
                }
                return fields[Convert.ToInt32(index)];
            }
        }

        public IEnumerator GetEnumerator() { return fields.GetEnumerator(); }
    }

    public class Field
    {
        private readonly object[] record;
        private readonly int index;

        internal Field(string name, object[] record, int index)
        {
            Name = name;
            this.record = record;
            this.index = index;
        }

        public string Name { get; private set; }

        /// <summary>The value of the current record; NULL is DBNull. At EOF there is no current record.</summary>
        public object Value
        {
            get
            {
                if (record == null) throw new COMException("Either BOF or EOF is True, or the current record has been deleted.");
                return record[index];
            }
        }
    }

    [ProgId("ADODB.Command")]
    public class Command
    {
        public object ActiveConnection { get; set; }
        public string CommandText { get; set; }
        public Parameters Parameters { get; } = new Parameters();

        public Parameter CreateParameter(string Name, int Type, int Direction, int Size, object Value)
        {
            return new Parameter { Value = Value };
        }

        /// <summary>
        /// Runs every statement; the parameters fill the statements' ? marks in order. Returns the
        /// records of the first statement that gives columns, as an open recordset.
        /// </summary>
        public Recordset Execute()
        {
            Recordset rs = new Recordset();
            rs.Run(CommandText, ((Connection)ActiveConnection).Sqlite, Parameters);
            return rs;
        }
    }

    public class Parameters : List<Parameter>
    {
        public void Append(Parameter parameter) { Add(parameter); }
    }

    public class Parameter
    {
        public object Value { get; set; }
    }

    /// <summary>
    /// Turns the T-SQL the add-in sends into SQLite statements: a batch is split into its
    /// statements (at ';', GO lines and a new INSERT, UPDATE, DELETE, CREATE, DROP or ALTER), and
    /// TOP n, the dbo prefix, [brackets], INFORMATION_SCHEMA, CONVERT, COLLATE, LEFT, RIGHT,
    /// IDENTITY and text column types are rewritten. Quoted literals are left as they are.
    /// </summary>
    internal static class TSql
    {
        private const RegexOptions Options = RegexOptions.IgnoreCase;

        internal static List<string> Statements(string batch)
        {
            List<string> res = new List<string>();
            string mask = Mask(batch);
            int start = 0;
            int depth = 0;
            for (int i = 0; i <= batch.Length; i++)
            {
                bool split = i == batch.Length || mask[i] == ';';
                if (!split && depth == 0 && i > start && !char.IsLetterOrDigit(mask[i - 1]) && mask[i - 1] != '_' && mask[i - 1] != '.')
                {
                    Match m = Regex.Match(mask.Substring(i), @"^(INSERT|UPDATE|DELETE|CREATE|DROP|ALTER)\b|^GO\b", Options);
                    split = m.Success && mask.Substring(start, i - start).Trim().Length > 0
                        && !Regex.IsMatch(mask.Substring(start, i - start), @"\bON\s*$", Options);
                }
                if (mask.Length > i && mask[i] == '(') depth++;
                if (mask.Length > i && mask[i] == ')') depth--;
                if (!split) continue;
                string statement = batch.Substring(start, i - start).Trim();
                if (Regex.IsMatch(statement, @"^GO\b", Options)) statement = statement.Substring(2).Trim();
                if (statement.Length > 0) res.Add(Rewrite(statement));
                start = (i < batch.Length && mask[i] == ';') ? i + 1 : i;
            }
            return res;
        }

        /// <summary>The text with the inside of every quoted literal and every -- comment blanked out.</summary>
        internal static string Mask(string sql)
        {
            StringBuilder sb = new StringBuilder(sql);
            bool inLiteral = false;
            bool inComment = false;
            for (int i = 0; i < sql.Length; i++)
            {
                if (inComment) inComment = sql[i] != '\n';
                else if (!inLiteral && sql[i] == '-' && i + 1 < sql.Length && sql[i + 1] == '-') inComment = true;
                else if (sql[i] == '\'') inLiteral = !inLiteral;
                if ((inLiteral && sql[i] != '\'') || inComment) sb[i] = ' ';
            }
            return sb.ToString();
        }

        /// <summary>Replaces each match of the pattern outside literals, left to right.</summary>
        private static string Replace(string sql, string pattern, MatchEvaluator evaluator)
        {
            string mask = Mask(sql);
            StringBuilder sb = new StringBuilder();
            int last = 0;
            foreach (Match m in Regex.Matches(mask, pattern, Options))
            {
                sb.Append(sql, last, m.Index - last);
                sb.Append(evaluator(Regex.Match(sql.Substring(m.Index, m.Length), pattern, Options)));
                last = m.Index + m.Length;
            }
            return sb.Append(sql.Substring(last)).ToString();
        }

        /// <summary>Index of the ')' that closes the scope open at start, or the end of the text.</summary>
        private static int ScopeEnd(string mask, int start)
        {
            int depth = 0;
            for (int i = start; i < mask.Length; i++)
            {
                if (mask[i] == '(') depth++;
                if (mask[i] == ')' && --depth < 0) return i;
            }
            return mask.Length;
        }

        /// <summary>The arguments of the call whose '(' is at open, split at top-level commas.</summary>
        private static List<string> Arguments(string sql, string mask, int open, out int close)
        {
            List<string> args = new List<string>();
            close = ScopeEnd(mask, open + 1);
            int depth = 0;
            int argStart = open + 1;
            for (int i = open + 1; i < close; i++)
            {
                if (mask[i] == '(') depth++;
                if (mask[i] == ')') depth--;
                if (mask[i] == ',' && depth == 0)
                {
                    args.Add(sql.Substring(argStart, i - argStart).Trim());
                    argStart = i + 1;
                }
            }
            args.Add(sql.Substring(argStart, close - argStart).Trim());
            return args;
        }

        private static string Rewrite(string sql)
        {
            sql = Replace(sql, @"(\[dbo\]|\bdbo)\.", m => "");
            sql = Replace(sql, @"\[([^\]]*)\]", m => "\"" + m.Groups[1].Value + "\"");
            sql = Replace(sql, @"\bINFORMATION_SCHEMA\.(COLUMNS|TABLES)\b", m => "INFORMATION_SCHEMA_" + m.Groups[1].Value);
            sql = Replace(sql, @"\b(LEFT|RIGHT)\s*\(", m => "TSQL_" + m.Groups[1].Value + "(");
            sql = Replace(sql, @"\bCOLLATE\s+\w+", m => "COLLATE NOCASE");
            if (Regex.IsMatch(Mask(sql), @"^\s*(CREATE|ALTER)\s+TABLE\b", Options))
            {
                sql = Replace(sql, @"\bINT(EGER)?\s+IDENTITY\s*(\(\s*\d+\s*,\s*\d+\s*\))?(\s+NOT\s+NULL)?\s+PRIMARY\s+KEY\b", m => "INTEGER PRIMARY KEY AUTOINCREMENT");
                sql = Replace(sql, @"\b(N?VARCHAR|N?CHAR|N?TEXT)\s*(\(\s*\d+\s*\))?", m => m.Value.TrimEnd() + " COLLATE NOCASE ");
            }
            for (Match m = Regex.Match(Mask(sql), @"\bCONVERT\s*\(", Options); m.Success; m = Regex.Match(Mask(sql), @"\bCONVERT\s*\(", Options))
            {
                int close;
                List<string> args = Arguments(sql, Mask(sql), m.Index + m.Length - 1, out close);
                sql = sql.Substring(0, m.Index) + "CAST(" + args[1] + " AS " + args[0] + ")" + sql.Substring(close + 1);
            }
            for (Match m = Regex.Match(Mask(sql), @"\bTOP\s*\(?\s*(\d+)\s*\)?", Options); m.Success; m = Regex.Match(Mask(sql), @"\bTOP\s*\(?\s*(\d+)\s*\)?", Options))
            {
                int end = ScopeEnd(Mask(sql), m.Index + m.Length);
                sql = sql.Substring(0, m.Index) + sql.Substring(m.Index + m.Length, end - m.Index - m.Length).TrimEnd()
                    + " LIMIT " + m.Groups[1].Value + sql.Substring(end);
            }
            return sql;
        }
    }

    [SqliteFunction(Name = "CHARINDEX", Arguments = -1, FuncType = FunctionType.Scalar)]
    public class CharIndexFunction : SqliteFunction
    {
        /// <summary>1-based place of the first argument in the second, from the optional start; 0 when absent.</summary>
        public override object Invoke(object[] args)
        {
            if (args[0] is DBNull || args[1] is DBNull) return DBNull.Value;
            int start = args.Length > 2 && !(args[2] is DBNull) ? Math.Max(Convert.ToInt32(args[2]), 1) : 1;
            string text = Convert.ToString(args[1]);
            if (start > text.Length) return 0L;
            return (long)(text.IndexOf(Convert.ToString(args[0]), start - 1, StringComparison.OrdinalIgnoreCase) + 1);
        }
    }

    [SqliteFunction(Name = "LEN", Arguments = 1, FuncType = FunctionType.Scalar)]
    public class LenFunction : SqliteFunction
    {
        /// <summary>Length without trailing spaces, as T-SQL's LEN.</summary>
        public override object Invoke(object[] args)
        {
            return args[0] is DBNull ? (object)DBNull.Value : (long)Convert.ToString(args[0]).TrimEnd(' ').Length;
        }
    }

    [SqliteFunction(Name = "REVERSE", Arguments = 1, FuncType = FunctionType.Scalar)]
    public class ReverseFunction : SqliteFunction
    {
        public override object Invoke(object[] args)
        {
            if (args[0] is DBNull) return DBNull.Value;
            char[] chars = Convert.ToString(args[0]).ToCharArray();
            Array.Reverse(chars);
            return new string(chars);
        }
    }

    [SqliteFunction(Name = "TSQL_LEFT", Arguments = 2, FuncType = FunctionType.Scalar)]
    public class LeftFunction : SqliteFunction
    {
        public override object Invoke(object[] args)
        {
            if (args[0] is DBNull || args[1] is DBNull) return DBNull.Value;
            string text = Convert.ToString(args[0]);
            return text.Substring(0, Math.Min(Math.Max(Convert.ToInt32(args[1]), 0), text.Length));
        }
    }

    [SqliteFunction(Name = "TSQL_RIGHT", Arguments = 2, FuncType = FunctionType.Scalar)]
    public class RightFunction : SqliteFunction
    {
        public override object Invoke(object[] args)
        {
            if (args[0] is DBNull || args[1] is DBNull) return DBNull.Value;
            string text = Convert.ToString(args[0]);
            int length = Math.Min(Math.Max(Convert.ToInt32(args[1]), 0), text.Length);
            return text.Substring(text.Length - length);
        }
    }

    [SqliteFunction(Name = "SERVERPROPERTY", Arguments = 1, FuncType = FunctionType.Scalar)]
    public class ServerPropertyFunction : SqliteFunction
    {
        public override object Invoke(object[] args)
        {
            switch (Convert.ToString(args[0]).ToUpperInvariant())
            {
                case "COLLATION": return "SQL_Latin1_General_CP1_CI_AS";
                case "MACHINENAME": return Environment.MachineName;
                default: return DBNull.Value;
            }
        }
    }

    /// <summary>
    /// T-SQL's LIKE, without case: % any text, _ one character, [a-z] and [^a-z] character classes.
    /// SQLite calls like(pattern, text) for "text LIKE pattern".
    /// </summary>
    [SqliteFunction(Name = "LIKE", Arguments = 2, FuncType = FunctionType.Scalar)]
    public class LikeFunction : SqliteFunction
    {
        public override object Invoke(object[] args)
        {
            if (args[0] is DBNull || args[1] is DBNull) return DBNull.Value;
            string pattern = Convert.ToString(args[0]);
            StringBuilder regex = new StringBuilder("^");
            for (int i = 0; i < pattern.Length; i++)
            {
                char c = pattern[i];
                int close = c == '[' ? pattern.IndexOf(']', i + 1) : -1;
                if (c == '%') regex.Append(".*");
                else if (c == '_') regex.Append('.');
                else if (close > i + 1)
                {
                    string set = pattern.Substring(i + 1, close - i - 1);
                    bool negate = set.StartsWith("^");
                    regex.Append(negate ? "[^" : "[").Append(set.Substring(negate ? 1 : 0).Replace("\\", "\\\\").Replace("[", "\\[")).Append(']');
                    i = close;
                }
                else regex.Append(Regex.Escape(c.ToString()));
            }
            return Regex.IsMatch(Convert.ToString(args[1]), regex.Append('$').ToString(), RegexOptions.IgnoreCase | RegexOptions.Singleline) ? 1L : 0L;
        }
    }
}
