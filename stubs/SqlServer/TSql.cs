// The T-SQL side of the SQL Server stand-in: runs a batch's statements on SQLite, with
// SQL Server's column types. It knows only the forms that the service's SQL holds.
using System.Globalization;
using System.Text;
using Microsoft.Data.Sqlite;

/// <summary>
/// Runs T-SQL batches on a SQLite database. Execute tokenizes the text under a lock, Run splits it
/// into statements and handles BEGIN/END blocks and IF EXISTS, and Translate rewrites each
/// statement into SQLite syntax before it runs. Query returns rows typed as SQL Server columns,
/// using the declared type where SQLite reports one and otherwise inferring it from the values.
/// Tables get triggers that number IDENTITY columns and store bits as 0 or 1.
/// </summary>
enum SqlType { TinyInt, Int, BigInt, Bit, Float, NVarChar, DateTime }

class Column
{
    public string Name;
    public SqlType Type;
}

class QueryResult
{
    public List<Column> Columns;
    public List<object[]> Rows = new List<object[]>();
    public long RowCount;
}

enum Kind { Word, Quoted, Str, Num, Param, Punct }

record Token(Kind Kind, string Text)
{
    public bool Is(string word) => (Kind == Kind.Word || Kind == Kind.Punct) && string.Equals(Text, word, StringComparison.OrdinalIgnoreCase);
}

class TSqlEngine
{
    readonly SqliteConnection db;
    readonly object gate = new object();

    public TSqlEngine(string path)
    {
        db = new SqliteConnection("Data Source=" + path);
        db.Open();
        db.CreateFunction("LEN", (object v) => v == null ? null : (object)(long)Convert.ToString(v, CultureInfo.InvariantCulture).TrimEnd(' ').Length);
        // Here sysobjects gives the table name as id and SQLite's 'table' or 'view' as xtype,
        // unlike SQL Server, whose id is an integer object number and whose xtype is 'U' or 'V'.
        NonQuery("CREATE TEMP VIEW sysobjects AS SELECT name, name AS id, type AS xtype FROM main.sqlite_master WHERE type IN ('table', 'view')", null);
        NonQuery("CREATE TEMP VIEW syscolumns AS SELECT p.name AS name, m.name AS id FROM main.sqlite_master AS m JOIN pragma_table_info(m.name) AS p WHERE m.type = 'table'", null);
    }

    public List<QueryResult> Execute(string sql, Dictionary<string, object> parameters)
    {
        lock (gate)
        {
            var tokens = Tokenize(sql);
            var results = new List<QueryResult>();
            int i = 0;
            while (i < tokens.Count) Run(tokens, ref i, parameters, results, false);
            return results;
        }
    }

    // ---- statements ----

    void Run(List<Token> t, ref int i, Dictionary<string, object> ps, List<QueryResult> results, bool skip)
    {
        if (t[i].Is(";")) { i++; return; }
        if (t[i].Is("BEGIN"))
        {
            i++;
            while (!t[i].Is("END")) Run(t, ref i, ps, results, skip);
            i++;
            return;
        }
        if (t[i].Is("IF"))
        {
            i++;
            bool negate = t[i].Is("NOT");
            if (negate) i++;
            // Only IF [NOT] EXISTS (query) is accepted, whereas SQL Server's IF takes any boolean
            // condition.
            if (!t[i].Is("EXISTS")) throw new NotSupportedException("IF needs EXISTS");
            int close = Match(t, i + 1);
            var query = t.GetRange(i + 2, close - i - 2);
            i = close + 1;
            bool run = !skip && (Query(Translate(query), ps).Rows.Count > 0) != negate;
            Run(t, ref i, ps, results, !run);
            return;
        }
        int start = i;
        string first = t[i].Text.ToUpperInvariant();
        int depth = 0, cases = 0;
        for (i++; i < t.Count; i++)
        {
            var k = t[i];
            if (k.Is("(")) depth++;
            else if (k.Is(")")) depth--;
            if (depth > 0) continue;
            if (k.Is("CASE")) cases++;
            else if (k.Is("END")) { if (cases == 0) break; cases--; }
            else if (k.Is(";") || k.Is("INSERT") || k.Is("UPDATE") || k.Is("DELETE") || k.Is("CREATE") || k.Is("ALTER") || k.Is("IF") || k.Is("BEGIN")) break;
            else if (k.Is("SELECT") && first != "INSERT" && first != "CREATE") break;
        }
        if (skip) return;
        var statement = t.GetRange(start, i - start);
        if (first == "SELECT")
        {
            results.Add(Query(Translate(statement), ps));
        }
        else if (first == "CREATE" && statement[1].Is("TABLE"))
        {
            string table = statement[2].Text;
            var columns = Split(statement.GetRange(4, statement.Count - 5));
            NonQuery("CREATE TABLE " + Quote(table) + " (" + string.Join(", ", columns.Select(ColumnDefinition)) + ")", null);
            Triggers(table);
            results.Add(new QueryResult());
        }
        else if (first == "ALTER")
        {
            string table = statement[2].Text;
            foreach (var column in Split(statement.GetRange(4, statement.Count - 4)))
                NonQuery("ALTER TABLE " + Quote(table) + " ADD COLUMN " + ColumnDefinition(column), null);
            Triggers(table);
            results.Add(new QueryResult());
        }
        else if (first == "CREATE" && statement[1].Is("VIEW"))
        {
            int at = statement.FindIndex(k => k.Is("AS"));
            var body = statement.GetRange(at + 1, statement.Count - at - 1);
            if (body[0].Is("(") && Match(body, 0) == body.Count - 1) body = body.GetRange(1, body.Count - 2);
            string name = statement[at - 1].Text, query = Translate(body);
            // SQLite checks a view's names only when it is read; SQL Server refuses it at once.
            NonQuery("SELECT * FROM (" + query + ") LIMIT 0", null);
            NonQuery("CREATE VIEW " + Quote(name) + " AS " + query, null);
            results.Add(new QueryResult());
        }
        else
        {
            results.Add(new QueryResult { RowCount = NonQuery(Translate(statement), ps) });
        }
    }

    /// <summary>An IDENTITY column is kept as "type IDENTITY" and numbered by a trigger.</summary>
    string ColumnDefinition(List<Token> column)
    {
        string name = Quote(column[0].Text);
        // Any IDENTITY seed and increment written in the column are dropped, and the trigger
        // numbers from 1 in steps of 1.
        if (column.Any(k => k.Is("IDENTITY"))) return name + " " + column[1].Text + " IDENTITY";
        var rest = column.Skip(1).Where(k => !k.Is("CLUSTERED")).ToList();
        string definition = name + " " + Translate(rest);
        return column[1].Text.Contains("char", StringComparison.OrdinalIgnoreCase) ? definition + " COLLATE NOCASE" : definition;
    }

    /// <summary>
    /// SQL Server numbers IDENTITY columns and stores any non-zero bit as 1; triggers do both here.
    /// </summary>
    void Triggers(string table)
    {
        var identity = new List<string>();
        var bits = new List<string>();
        using (var cmd = db.CreateCommand())
        {
            cmd.CommandText = "SELECT name, type FROM pragma_table_info(@t)";
            cmd.Parameters.AddWithValue("@t", table);
            using var r = cmd.ExecuteReader();
            while (r.Read())
            {
                string type = r.GetString(1);
                if (type.Contains("IDENTITY", StringComparison.OrdinalIgnoreCase)) identity.Add(Quote(r.GetString(0)));
                if (type.Equals("bit", StringComparison.OrdinalIgnoreCase)) bits.Add(Quote(r.GetString(0)));
            }
        }
        string q = Quote(table);
        var bitSets = bits.Select(b => b + " = (" + b + " <> 0)").ToList();
        // A new row gets MAX+1 of the existing values, so once the highest row is deleted its
        // number is handed out again, which SQL Server does not do; an explicit value is kept,
        // where SQL Server refuses one unless IDENTITY_INSERT is on.
        var insertSets = identity.Select(c => c + " = IFNULL(" + c + ", (SELECT IFNULL(MAX(" + c + "), 0) + 1 FROM " + q + "))").Concat(bitSets).ToList();
        NonQuery("DROP TRIGGER IF EXISTS " + Quote("ins_" + table), null);
        NonQuery("DROP TRIGGER IF EXISTS " + Quote("upd_" + table), null);
        if (insertSets.Count > 0)
            NonQuery("CREATE TRIGGER " + Quote("ins_" + table) + " AFTER INSERT ON " + q + " BEGIN UPDATE " + q + " SET " + string.Join(", ", insertSets) + " WHERE rowid = NEW.rowid; END", null);
        if (bitSets.Count > 0)
            NonQuery("CREATE TRIGGER " + Quote("upd_" + table) + " AFTER UPDATE ON " + q + " BEGIN UPDATE " + q + " SET " + string.Join(", ", bitSets) + " WHERE rowid = NEW.rowid; END", null);
    }

    long NonQuery(string sql, Dictionary<string, object> ps)
    {
        using var cmd = db.CreateCommand();
        cmd.CommandText = sql;
        Bind(cmd, ps);
        return cmd.ExecuteNonQuery();
    }

    QueryResult Query(string sql, Dictionary<string, object> ps)
    {
        using var cmd = db.CreateCommand();
        cmd.CommandText = sql;
        Bind(cmd, ps);
        using var r = cmd.ExecuteReader();
        var result = new QueryResult { Columns = new List<Column>() };
        var declared = new SqlType?[r.FieldCount];
        for (int c = 0; c < r.FieldCount; c++)
        {
            result.Columns.Add(new Column { Name = r.GetName(c) });
            declared[c] = Declared(TypeName(r, c));
        }
        while (r.Read())
        {
            var row = new object[r.FieldCount];
            for (int c = 0; c < row.Length; c++) row[c] = r.IsDBNull(c) ? null : r.GetValue(c);
            result.Rows.Add(row);
        }
        for (int c = 0; c < result.Columns.Count; c++)
        {
            var values = result.Rows.Select(row => row[c]).Where(v => v != null).ToList();
            // An expression column's type comes from its values: all longs within int range give
            // Int, and no non-null values give NVarChar. SQL Server types an expression from its
            // operands, whatever the rows hold.
            var type = declared[c] ?? (values.Any(v => v is double) ? SqlType.Float
                : values.Count > 0 && values.All(v => v is long) ? (values.All(v => (long)v >= int.MinValue && (long)v <= int.MaxValue) ? SqlType.Int : SqlType.BigInt)
                : SqlType.NVarChar);
            result.Columns[c].Type = type;
            foreach (var row in result.Rows) row[c] = Coerce(type, row[c]);
        }
        result.RowCount = result.Rows.Count;
        return result;
    }

    static string TypeName(SqliteDataReader r, int c)
    {
        try { return r.GetDataTypeName(c); } catch (Exception) { return null; }
    }

    /// <summary>The SQL Server type of a declared column; null for an expression.</summary>
    static SqlType? Declared(string name)
    {
        // Without a declared type SQLite names the storage class, in capitals.
        if (name == null || name == "INTEGER" || name == "REAL" || name == "TEXT" || name == "BLOB") return null;
        switch (name.Split(' ')[0].ToLowerInvariant())
        {
            case "tinyint": return SqlType.TinyInt;
            case "smallint": case "int": return SqlType.Int;
            case "bigint": return SqlType.BigInt;
            case "bit": return SqlType.Bit;
            case "float": case "real": return SqlType.Float;
            case "datetime": return SqlType.DateTime;
            default: return SqlType.NVarChar;
        }
    }

    static object Coerce(SqlType type, object v)
    {
        if (v == null) return null;
        switch (type)
        {
            case SqlType.TinyInt: case SqlType.Int: case SqlType.BigInt: case SqlType.Bit:
                if (v is long) return v;
                if (v is double d) return (long)d;
                return long.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), out long l) ? l : 0L;
            case SqlType.Float:
                return v is string s ? (double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out double f) ? f : 0.0) : Convert.ToDouble(v);
            case SqlType.DateTime:
                return DateTime.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.None, out var t) ? t : null;
            default:
                return v is byte[] b ? Convert.ToBase64String(b) : Convert.ToString(v, CultureInfo.InvariantCulture);
        }
    }

    static void Bind(SqliteCommand cmd, Dictionary<string, object> ps)
    {
        if (ps == null) return;
        foreach (var (name, value) in ps)
            cmd.Parameters.AddWithValue(name, value is DateTime t ? t.ToString("yyyy-MM-dd HH:mm:ss.fff") : value ?? DBNull.Value);
    }

    bool IsNumericColumn(List<Token> reference)
    {
        var names = reference.Where(k => k.Kind == Kind.Word || k.Kind == Kind.Quoted).Select(k => k.Text).ToList();
        if (names.Count == 0 || reference.Count != names.Count * 2 - 1) return false;
        using var cmd = db.CreateCommand();
        cmd.CommandText = "SELECT p.type FROM main.sqlite_master AS m JOIN pragma_table_info(m.name) AS p WHERE m.type = 'table' AND p.name = @c AND (@t IS NULL OR m.name = @t COLLATE NOCASE)";
        cmd.Parameters.AddWithValue("@c", names[^1]);
        cmd.Parameters.AddWithValue("@t", names.Count > 1 ? names[^2] : DBNull.Value);
        var type = Declared(cmd.ExecuteScalar() as string);
        return type != null && type != SqlType.NVarChar && type != SqlType.DateTime;
    }

    // ---- expressions ----

    const string Now = "strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime')";

    string Translate(List<Token> t)
    {
        var o = new StringBuilder();
        for (int i = 0; i < t.Count; i++)
        {
            var k = t[i];
            string next = i + 1 < t.Count ? t[i + 1].Text : "";
            if (k.Is("dbo") && next == ".") { i++; continue; }
            // TOP n PERCENT is removed entirely, so every row comes back, where SQL Server returns
            // only that share of the rows.
            if (k.Is("TOP") && i + 2 < t.Count && t[i + 2].Is("PERCENT")) { i += 2; continue; }
            if (k.Is("GETDATE") && next == "(") { o.Append(Now).Append(' '); i += 2; continue; }
            if ((k.Is("CONVERT") || k.Is("ISNULL")) && next == "(")
            {
                int close = Match(t, i + 1);
                // Any third CONVERT argument, the style, is ignored, where SQL Server uses it to
                // choose a date or number format.
                var args = Split(t.GetRange(i + 2, close - i - 2));
                if (k.Is("ISNULL"))
                {
                    // ISNULL takes the type of its first argument, so '' for a number is 0.
                    bool zero = args[1].Count == 1 && args[1][0].Kind == Kind.Str && args[1][0].Text == "" && IsNumericColumn(args[0]);
                    o.Append("IFNULL(").Append(Translate(args[0])).Append(", ").Append(zero ? "0" : Translate(args[1])).Append(") ");
                }
                else if (args[0][0].Is("float") && args[1].Count == 3 && args[1][0].Is("GETDATE"))
                    o.Append("(julianday('now', 'localtime') - 2415020.5) ");
                else
                    o.Append("CAST(").Append(Translate(args[1])).Append(" AS ").Append(Translate(args[0])).Append(") ");
                i = close;
                continue;
            }
            switch (k.Kind)
            {
                case Kind.Str: o.Append('\'').Append(k.Text.Replace("'", "''")).Append('\''); break;
                case Kind.Quoted: o.Append(Quote(k.Text)); break;
                default:
                    // Only a numeric literal beside '+' makes it addition, not the operand types
                    // as in SQL Server, so two integer columns added together are joined as text
                    // here.
                    if (k.Is("SUBSTRING")) o.Append("substr");
                    // '+' joins strings unless a number stands beside it.
                    else if (k.Is("+") && !(i > 0 && t[i - 1].Kind == Kind.Num) && !(i + 1 < t.Count && t[i + 1].Kind == Kind.Num)) o.Append("||");
                    else o.Append(k.Text);
                    break;
            }
            o.Append(' ');
        }
        return o.ToString();
    }

    // SQLite reads a double-quoted name that matches no column as a string; a bracketed one never.
    static string Quote(string name) => "[" + name + "]";

    static int Match(List<Token> t, int open)
    {
        int depth = 0;
        for (int i = open; i < t.Count; i++)
        {
            if (t[i].Is("(")) depth++;
            else if (t[i].Is(")") && --depth == 0) return i;
        }
        throw new FormatException("unbalanced parentheses");
    }

    /// <summary>Splits at the commas outside parentheses.</summary>
    static List<List<Token>> Split(List<Token> t)
    {
        var parts = new List<List<Token>> { new List<Token>() };
        int depth = 0;
        foreach (var k in t)
        {
            if (k.Is("(")) depth++;
            if (k.Is(")")) depth--;
            if (k.Is(",") && depth == 0) parts.Add(new List<Token>());
            else parts[^1].Add(k);
        }
        return parts;
    }

    static List<Token> Tokenize(string sql)
    {
        var tokens = new List<Token>();
        int i = 0;
        while (i < sql.Length)
        {
            char c = sql[i];
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if ((c == 'N' || c == 'n') && i + 1 < sql.Length && sql[i + 1] == '\'') { i++; continue; }
            if (c == '\'')
            {
                var s = new StringBuilder();
                for (i++; i < sql.Length; i++)
                {
                    if (sql[i] == '\'')
                    {
                        if (i + 1 < sql.Length && sql[i + 1] == '\'') { s.Append('\''); i++; continue; }
                        break;
                    }
                    s.Append(sql[i]);
                }
                i++;
                tokens.Add(new Token(Kind.Str, s.ToString()));
                continue;
            }
            if (c == '[' || c == '"')
            {
                int end = sql.IndexOf(c == '[' ? ']' : '"', i + 1);
                tokens.Add(new Token(Kind.Quoted, sql.Substring(i + 1, end - i - 1)));
                i = end + 1;
                continue;
            }
            if (char.IsDigit(c))
            {
                int s = i;
                while (i < sql.Length && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
                tokens.Add(new Token(Kind.Num, sql.Substring(s, i - s)));
                continue;
            }
            if (char.IsLetter(c) || c == '_' || c == '@' || c == '#')
            {
                int s = i;
                while (i < sql.Length && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '@' || sql[i] == '#')) i++;
                string word = sql.Substring(s, i - s);
                tokens.Add(new Token(c == '@' ? Kind.Param : Kind.Word, word));
                continue;
            }
            string two = i + 1 < sql.Length ? sql.Substring(i, 2) : "";
            if (two == "<>" || two == "<=" || two == ">=" || two == "!=") { tokens.Add(new Token(Kind.Punct, two)); i += 2; continue; }
            tokens.Add(new Token(Kind.Punct, c.ToString()));
            i++;
        }
        return tokens;
    }
}
