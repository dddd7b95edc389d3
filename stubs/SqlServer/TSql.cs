// Stand-in for SQL Server for this project, not SQL Server: this part turns the T-SQL that the project
// sends into SQLite statements and runs them (variables, procedures, IF/BEGIN/END, result types).
using System.Globalization;
using System.Text;
using Microsoft.Data.Sqlite;

// K: w word, i [quoted] name, s 'string', n number, v @variable, t #temp table, o operator or punctuation
record struct Tok(char K, string S, int Pos);

class Runner
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static readonly HashSet<string> StartKw = new(StringComparer.OrdinalIgnoreCase) { "SELECT", "INSERT", "UPDATE", "DELETE", "SET", "DECLARE", "IF", "ELSE", "BEGIN", "END", "RETURN", "DROP", "CREATE", "ALTER", "TRUNCATE", "EXEC", "EXECUTE", "PRINT", "COMMIT", "ROLLBACK", "USE", "WHILE" };
    static readonly HashSet<string> Clause = new(StringComparer.OrdinalIgnoreCase) { "FROM", "INTO", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT" };
    static readonly string[] DateFormats = { "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-dd'T'HH:mm:ss.FFFFFFF", "yyyy-MM-dd'T'HH:mm:ss",
        "M/d/yyyy", "M/d/yyyy h:mm:ss tt", "M/d/yyyy h:mm tt", "M/d/yyyy H:mm:ss", "M/d/yyyy H:mm" };

    public readonly SqliteConnection Db;
    public Tds Out;                 // null while the schema is built
    public bool InProc;             // DONEINPROC instead of DONE
    public Dictionary<string, object> Vars = new(StringComparer.OrdinalIgnoreCase);
    public int ReturnStatus;
    string src = "";
    readonly HashSet<string> strVars = new(StringComparer.OrdinalIgnoreCase), used = new();
    Dictionary<string, string> hints = new();
    Dictionary<string, Dictionary<string, string>> tables;   // table -> column -> declared type
    HashSet<string> curTables = new(StringComparer.OrdinalIgnoreCase);

    public Runner(SqliteConnection db)
    {
        Db = db;
        db.CreateFunction("tsql_dt", (object v) => v is DBNull ? null : Iso(ToDate(v)));
        db.CreateFunction("tsql_dateadd", (string p, object n, object d) => n is DBNull || d is DBNull ? null : Iso(DateAdd(p, Convert.ToDouble(n, Inv), ToDate(d))));
        db.CreateFunction("tsql_datediff", (string p, object a, object b) => a is DBNull || b is DBNull ? (object)null : DateDiff(p, ToDate(a), ToDate(b)));
        db.CreateFunction("tsql_left", (object s, long n) => s is DBNull ? null : Str(s)[..(int)Math.Min(n, Str(s).Length)]);
        db.CreateFunction("tsql_right", (object s, long n) => s is DBNull ? null : Str(s)[(int)Math.Max(0, Str(s).Length - n)..]);
        db.CreateFunction("tsql_len", (object s) => s is DBNull ? (object)null : (long)Str(s).TrimEnd(' ').Length);
        Exec(@"CREATE TEMP VIEW IF NOT EXISTS information_schema_columns AS SELECT m.name AS TABLE_NAME, p.name AS COLUMN_NAME, p.cid + 1 AS ORDINAL_POSITION,
            CASE WHEN p.""notnull"" OR p.pk THEN 'NO' ELSE 'YES' END AS IS_NULLABLE,
            replace(lower(trim(CASE WHEN instr(p.type, '(') THEN substr(p.type, 1, instr(p.type, '(') - 1) ELSE p.type END)), 'integer', 'int') AS DATA_TYPE
            FROM main.sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table' AND m.name NOT LIKE 'sqlite%' AND m.name <> 'tsql_procedures'");
    }

    public void Exec(string sql) { using var c = Db.CreateCommand(); c.CommandText = sql; c.ExecuteNonQuery(); }

    // ---------- dates ----------
    public static string Iso(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);
    public static bool TryDate(string s, out DateTime d) => DateTime.TryParseExact(s.Trim(), DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces, out d);
    public static DateTime ToDate(object v) => v switch
    {
        DateTime d => d,
        string s => TryDate(s, out var d) ? d : DateTime.Parse(s, Inv),
        _ => new DateTime(1900, 1, 1).AddDays(Convert.ToDouble(v, Inv)),
    };
    static string Unit(string p) => p.ToLowerInvariant() switch
    {
        "yy" or "yyyy" or "year" => "y", "qq" or "q" or "quarter" => "q", "mm" or "m" or "month" => "M", "wk" or "ww" or "week" => "w",
        "hh" or "hour" => "h", "mi" or "n" or "minute" => "n", "ss" or "s" or "second" => "s", "ms" or "millisecond" => "ms", _ => "d",
    };
    static DateTime DateAdd(string p, double n, DateTime d) => Unit(p) switch
    {
        "y" => d.AddYears((int)n), "q" => d.AddMonths(3 * (int)n), "M" => d.AddMonths((int)n), "w" => d.AddDays(7 * (int)n),
        "h" => d.AddHours((int)n), "n" => d.AddMinutes((int)n), "s" => d.AddSeconds((int)n), "ms" => d.AddMilliseconds((int)n), _ => d.AddDays((int)n),
    };
    static long DateDiff(string p, DateTime a, DateTime b)
    {
        long Ticks(long unit) => b.Ticks / unit - a.Ticks / unit;
        return Unit(p) switch
        {
            "y" => b.Year - a.Year, "q" => (b.Year * 12 + b.Month - 1) / 3 - (a.Year * 12 + a.Month - 1) / 3, "M" => b.Year * 12 + b.Month - a.Year * 12 - a.Month,
            "w" => Ticks(TimeSpan.TicksPerDay * 7), "h" => Ticks(TimeSpan.TicksPerHour), "n" => Ticks(TimeSpan.TicksPerMinute),
            "s" => Ticks(TimeSpan.TicksPerSecond), "ms" => Ticks(TimeSpan.TicksPerMillisecond), _ => Ticks(TimeSpan.TicksPerDay),
        };
    }
    public static string Str(object v) => v is double d ? d.ToString("R", Inv) : Convert.ToString(v, Inv);

    // ---------- tokens ----------
    public static List<Tok> Lex(string s)
    {
        var r = new List<Tok>();
        int i = 0, n = s.Length;
        char At(int k) => k < n ? s[k] : '\0';
        while (i < n)
        {
            char c = s[i]; int st = i;
            if (char.IsWhiteSpace(c)) i++;
            else if (c == '-' && At(i + 1) == '-') { while (i < n && s[i] != '\n') i++; }
            else if (c == '/' && At(i + 1) == '*') { int e = s.IndexOf("*/", i + 2, StringComparison.Ordinal); i = e < 0 ? n : e + 2; }
            else if (c == '\'' || (c is 'N' or 'n' && At(i + 1) == '\'')) { if (c != '\'') i++; r.Add(new('s', Quoted(s, ref i, '\''), st)); }
            else if (c == '[') r.Add(new('i', Quoted(s, ref i, ']'), st));
            else if (c == '"') r.Add(new('i', Quoted(s, ref i, '"'), st));
            else if (c is '@' or '#' or '_' || char.IsLetter(c))
            {
                i++;
                while (i < n && (char.IsLetterOrDigit(s[i]) || "_@#$".Contains(s[i]))) i++;
                r.Add(new(c == '@' ? 'v' : c == '#' ? 't' : 'w', s[st..i], st));
            }
            else if (char.IsDigit(c) || (c == '.' && char.IsDigit(At(i + 1))))
            {
                i++;
                while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '.')) i++;
                r.Add(new('n', s[st..i], st));
            }
            else
            {
                string two = i + 1 < n ? s.Substring(i, 2) : "";
                if (two is "<=" or ">=" or "<>" or "!=" or "!<" or "!>") { r.Add(new('o', two, st)); i += 2; }
                else { r.Add(new('o', c.ToString(), st)); i++; }
            }
        }
        return r;
    }
    static string Quoted(string s, ref int i, char close)
    {
        var b = new StringBuilder();
        for (i++; i < s.Length; i++)
        {
            if (s[i] != close) { b.Append(s[i]); continue; }
            if (i + 1 < s.Length && s[i + 1] == close) { b.Append(close); i++; continue; }
            i++; break;
        }
        return b.ToString();
    }
    static bool Is(Tok t, string w) => t.K == 'w' && t.S.Equals(w, StringComparison.OrdinalIgnoreCase);
    static bool IsO(Tok t, string o) => t.K == 'o' && t.S == o;
    static Tok At(List<Tok> t, int i) => i >= 0 && i < t.Count ? t[i] : default;
    static Tok W(string s) => new('w', s, 0);
    static int Close(List<Tok> t, int open)
    {
        for (int d = 0, i = open; i < t.Count; i++)
            if (IsO(t[i], "(")) d++;
            else if (IsO(t[i], ")") && --d == 0) return i;
        throw new Exception("Incorrect syntax: missing ')'.");
    }
    static int Open(List<Tok> t, int close)
    {
        for (int d = 0, i = close; i >= 0; i--)
            if (IsO(t[i], ")")) d++;
            else if (IsO(t[i], "(") && --d == 0) return i;
        return 0;
    }
    // index of the first token in [a, end) at depth 0 that matches, or end
    static int Find(List<Tok> t, int a, int end, Func<Tok, bool> f)
    {
        for (int d = 0, i = a; i < end; i++)
        {
            if (d == 0 && f(t[i])) return i;
            if (IsO(t[i], "(")) d++; else if (IsO(t[i], ")")) d--;
        }
        return end;
    }
    static List<List<Tok>> Split(List<Tok> t, int a, int end)
    {
        var r = new List<List<Tok>>();
        while (a < end) { int c = Find(t, a, end, x => IsO(x, ",")); r.Add(t.GetRange(a, c - a)); a = c + 1; }
        return r;
    }

    // ---------- statements ----------
    public void Batch(string text)
    {
        var t = Lex(text);
        string old = src; src = text;
        try { for (int p = 0; p < t.Count;) if (!Stmt(t, ref p, true)) break; }
        finally { src = old; }
    }

    // runs (or, with run false, skips) one statement or block at p; false once RETURN ran
    bool Stmt(List<Tok> t, ref int p, bool run)
    {
        while (p < t.Count && IsO(t[p], ";")) p++;
        if (p >= t.Count) return true;
        if (Is(t[p], "BEGIN") && !Is(At(t, p + 1), "TRAN") && !Is(At(t, p + 1), "TRANSACTION"))
        {
            bool ok = true;
            for (p++; ; )
            {
                while (p < t.Count && IsO(t[p], ";")) p++;
                if (p >= t.Count) throw new Exception("Incorrect syntax: BEGIN without END.");
                if (Is(t[p], "END")) { p++; return ok; }
                ok = Stmt(t, ref p, run && ok) && ok;
            }
        }
        if (Is(t[p], "IF"))
        {
            int c = ++p;
            End(t, ref p, true);
            bool yes = run && Convert.ToInt64(Scalar(new List<Tok> { W("CASE"), W("WHEN") }.Concat(t.GetRange(c, p - c)).Concat(new[] { W("THEN 1 ELSE 0 END") }).ToList())) == 1;
            bool ok = Stmt(t, ref p, run && yes);
            int q = p;
            while (q < t.Count && IsO(t[q], ";")) q++;
            if (Is(At(t, q), "ELSE")) { p = q + 1; ok = Stmt(t, ref p, run && !yes) && ok; }
            return ok;
        }
        int s = p;
        End(t, ref p, false);
        return !run || Simple(t.GetRange(s, p - s));
    }

    // moves p past one simple statement (or, for cond, past an IF condition)
    static void End(List<Tok> t, ref int p, bool cond)
    {
        string k = cond ? "IF" : t[p++].S.ToUpperInvariant();
        if (k == "CREATE" && (Is(At(t, p), "PROC") || Is(At(t, p), "PROCEDURE"))) { p = t.Count; return; }
        int d = 0, cs = 0;
        bool values = false, set = false, sel = false;
        for (; p < t.Count; p++)
        {
            var x = t[p];
            if (IsO(x, "(")) d++; else if (IsO(x, ")")) d--;
            if (d == 0 && IsO(x, ";")) return;
            if (d > 0 || x.K != 'w') continue;
            string u = x.S.ToUpperInvariant(), prev = At(t, p - 1).K == 'w' ? t[p - 1].S.ToUpperInvariant() : "";
            if (u == "CASE") { cs++; continue; }
            if (cs > 0) { if (u == "END") cs--; continue; }
            if (u == "VALUES") values = true;
            if (!StartKw.Contains(u)) continue;
            if (cond) return;
            switch (u)
            {
                case "SELECT":
                    if (prev is "UNION" or "ALL" or "EXCEPT" or "INTERSECT" or "AS") continue;
                    if (k == "INSERT" && !values && !sel) { sel = true; continue; }
                    return;
                case "SET": if (k == "UPDATE" && !set) { set = true; continue; } return;
                case "INSERT" or "UPDATE" or "DELETE": if (prev == "ON" || k is "CREATE" or "ALTER") continue; return;
                case "IF": if (k is "DROP" or "CREATE") continue; return;
                case "DROP": if (k == "ALTER") continue; return;
                default: return;
            }
        }
    }

    bool Simple(List<Tok> s)
    {
        string k = s[0].S.ToUpperInvariant();
        Tok a1 = At(s, 1);
        switch (k)
        {
            case "DECLARE":
                foreach (var d in Split(s, 1, s.Count))
                {
                    int eq = Find(d, 0, d.Count, x => IsO(x, "="));
                    Vars[d[0].S] = eq < d.Count ? Scalar(d.GetRange(eq + 1, d.Count - eq - 1)) : DBNull.Value;
                    if (Texty(At(d, 1).S)) strVars.Add(d[0].S);
                }
                return true;
            case "SET":
                if (a1.K == 'v' && IsO(At(s, 2), "=")) Vars[a1.S] = Scalar(s.GetRange(3, s.Count - 3));
                return true;
            case "RETURN":
                if (s.Count > 1) ReturnStatus = Convert.ToInt32(Scalar(s.GetRange(1, s.Count - 1)));
                return false;
            case "PRINT" or "USE": return true;
            case "BEGIN" or "COMMIT" or "ROLLBACK": Exec(k); return true;       // BEGIN TRAN[SACTION], COMMIT, ROLLBACK
            case "EXEC" or "EXECUTE" or "WHILE": throw new Exception(k + " is not supported by the SQL Server stand-in.");
            case "TRUNCATE":
                s = new List<Tok> { W("DELETE"), W("FROM") }.Concat(s.Skip(2)).ToList();
                break;
            case "CREATE":
                if (Is(a1, "PROC") || Is(a1, "PROCEDURE")) { SaveProc(s); return true; }
                s.RemoveAll(x => Is(x, "CLUSTERED") || Is(x, "NONCLUSTERED"));
                if (Is(a1, "TABLE")) s = Table(s);
                tables = null;
                break;
            case "ALTER":
                tables = null;
                if (s.Exists(x => Is(x, "CONSTRAINT") || Is(x, "FOREIGN"))) return true;
                break;
            case "DROP": tables = null; break;
            case "DELETE": if (!Is(a1, "FROM")) s.Insert(1, W("FROM")); break;
            case "INSERT": if (!Is(a1, "INTO")) s.Insert(1, W("INTO")); break;
            case "SELECT":
                if (a1.K == 'v' && IsO(At(s, 2), "=")) { AssignSelect(s); return true; }
                int into = Find(s, 1, s.Count, x => Is(x, "INTO"));
                if (into < s.Count)
                {
                    var name = s[into + 1];
                    s.RemoveRange(into, 2);
                    Run("CREATE " + (name.K == 't' ? "TEMP " : "") + "TABLE " + Q(name.S) + " AS " + Sql(s), "CREATE");
                    tables = null;
                    return true;
                }
                break;
        }
        Run(Sql(s), k);
        return true;
    }

    // SELECT @a = x, @b = y FROM ...: the values of the last row go to the variables
    void AssignSelect(List<Tok> s)
    {
        int from = Find(s, 1, s.Count, x => x.K == 'w' && Clause.Contains(x.S));
        var names = new List<string>();
        var q = new List<Tok> { s[0] };
        foreach (var item in Split(s, 1, from))
        {
            if (item.Count < 3 || item[0].K != 'v' || !IsO(item[1], "=")) throw new Exception("A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.");
            names.Add(item[0].S);
            if (q.Count > 1) q.Add(new('o', ",", 0));
            q.AddRange(item.Skip(2));
        }
        q.AddRange(s.Skip(from));
        foreach (var row in Query(Sql(q)))
            for (int i = 0; i < names.Count; i++) Vars[names[i]] = row[i];
    }

    object Scalar(List<Tok> expr)
    {
        var rows = Query(Sql(new List<Tok> { W("SELECT") }.Concat(expr).ToList()));
        return rows.Count > 0 ? rows[0][0] : DBNull.Value;
    }

    List<object[]> Query(string sql)
    {
        using var c = Cmd(sql);
        using var r = c.ExecuteReader();
        var rows = new List<object[]>();
        while (r.Read()) { var a = new object[r.FieldCount]; r.GetValues(a); rows.Add(a); }
        return rows;
    }

    SqliteCommand Cmd(string sql)
    {
        var c = Db.CreateCommand();
        c.CommandText = sql;
        foreach (var u in used)
        {
            if (!Vars.TryGetValue(u, out var v)) throw new Exception($"Must declare the scalar variable \"{u}\".");
            c.Parameters.AddWithValue(u, v ?? DBNull.Value);
        }
        return c;
    }

    // runs one translated statement and sends what it gives back
    void Run(string sql, string kind)
    {
        var h = hints;
        using var c = Cmd(sql);
        using var r = c.ExecuteReader();
        int done = InProc ? 0xFF : 0xFD, cmd = kind switch { "SELECT" => 0xC1, "INSERT" => 0xC3, "DELETE" => 0xC4, "UPDATE" => 0xC5, _ => 0 };
        if (r.FieldCount == 0)
        {
            if (cmd != 0) Out?.Done(done, 0x11, cmd, Math.Max(0, r.RecordsAffected));
            return;
        }
        int n = r.FieldCount;
        var names = new string[n];
        var decl = new string[n];
        for (int i = 0; i < n; i++) { names[i] = r.GetName(i); decl[i] = r.GetDataTypeName(i); }
        var rows = new List<object[]>();
        while (r.Read()) { var a = new object[n]; r.GetValues(a); rows.Add(a); }
        if (Out == null) return;
        var types = new string[n];
        for (int i = 0; i < n; i++)
        {
            types[i] = ColumnType(decl[i], h.GetValueOrDefault(names[i]), rows, i);
            if (names[i].StartsWith("__e")) names[i] = "";
        }
        Out.Result(names, types, rows, done);
    }

    // ---------- result types ----------
    static bool Texty(string type) => type != null && (type.Contains("char", StringComparison.OrdinalIgnoreCase) || type.Contains("text", StringComparison.OrdinalIgnoreCase));

    // T-SQL declared type -> the type the stand-in sends: int smallint tinyint bigint bit float real money decimal(p,s) datetime nvarchar ntext guid varbinary
    public static string Norm(string decl)
    {
        string t = decl.ToLowerInvariant().Replace(" ", "");
        string b = t.Split('(')[0];
        return b switch
        {
            "int" or "integer" or "smallint" or "tinyint" or "bigint" or "bit" or "float" or "real" or "money" or "datetime" => b,
            "smallmoney" => "money", "smalldatetime" or "date" or "datetime2" => "datetime",
            "decimal" or "numeric" => t.Contains('(') ? "decimal" + t[b.Length..] : "decimal(18,0)",
            "uniqueidentifier" => "guid", "varbinary" or "binary" or "image" => "varbinary",
            "ntext" or "text" or "xml" => "ntext",
            _ => t.Contains("(max)") ? "ntext" : "nvarchar",
        };
    }

    static string ColumnType(string decl, string hint, List<object[]> rows, int c)
    {
        string t = decl is null or "INTEGER" or "REAL" or "TEXT" or "BLOB" ? null : Norm(decl);
        var vals = rows.Select(r => r[c]).Where(v => v is not DBNull).ToList();
        if (t == null && hint != null)
        {
            string h = Norm(hint);
            bool num = h is not ("datetime" or "nvarchar" or "ntext" or "guid" or "varbinary");
            if (h == "datetime" ? vals.All(v => v is string s && TryDate(s, out _)) : num ? vals.All(v => v is long or double) : h is "nvarchar" or "ntext") t = h;
        }
        t ??= vals.Count == 0 ? (decl == "INTEGER" ? "int" : "nvarchar")
            : vals.All(v => v is long) ? (vals.All(v => (long)v is >= int.MinValue and <= int.MaxValue) ? "int" : "bigint")
            : vals.All(v => v is long or double) ? "float" : vals.All(v => v is byte[]) ? "varbinary" : "nvarchar";
        if (t == "integer") t = "int";
        if (t == "nvarchar" && vals.Any(v => Str(v).Length > 4000)) t = "ntext";
        return t;
    }

    string ColType(string col)
    {
        if (tables == null)
        {
            tables = new(StringComparer.OrdinalIgnoreCase);
            using var c = Db.CreateCommand();
            c.CommandText = "SELECT m.name, p.name, p.type FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table'";
            using var r = c.ExecuteReader();
            while (r.Read())
            {
                if (!tables.TryGetValue(r.GetString(0), out var cols)) tables[r.GetString(0)] = cols = new(StringComparer.OrdinalIgnoreCase);
                cols[r.GetString(1)] = r.GetString(2);
            }
        }
        string any = null;
        foreach (var (name, cols) in tables)
            if (cols.TryGetValue(col, out var ty))
            {
                if (curTables.Contains(name)) return ty;
                any ??= ty;
            }
        return any;
    }

    // the type a select item gives, where SQLite can't tell it
    string Hint(List<Tok> t, int a, int e)
    {
        while (a < e - 1 && IsO(t[a], "(")) a++;
        if (Is(t[a], "CASE"))
        {
            a = Find(t, a, e, x => Is(x, "THEN")) + 1;
            if (a >= e) return null;
            if (t[a].K == 's') return "nvarchar";
        }
        var f = t[a];
        if (f.K == 'v') return f.S.ToUpperInvariant() switch { "@@IDENTITY" => "numeric(38,0)", "@@ROWCOUNT" or "@@ERROR" => "int", _ => null };
        if (f.K == 'w' && IsO(At(t, a + 1), "("))
            switch (f.S.ToUpperInvariant())
            {
                case "COUNT" or "LEN" or "DATEDIFF" or "TSQL_DATEDIFF": return "int";
                case "COUNT_BIG": return "bigint";
                case "GETDATE" or "DATEADD" or "TSQL_DT": return "datetime";
                case "SCOPE_IDENTITY": return "numeric(38,0)";
            }
        for (int k = a; k < e; k++)
            if (t[k].K is 'w' or 'i' && !IsO(At(t, k + 1), "(") && ColType(t[k].S) is string ct) return ct;
        return null;
    }

    // ---------- translation ----------
    class Lvl { public bool Sel, ItemStart; public int ItemEnd = -1; public string Alias, Limit; }

    static string Q(string name) => "\"" + name.Replace("\"", "\"\"") + "\"";

    string Sql(List<Tok> t)
    {
        used.Clear();
        hints = new();
        curTables = new(t.Where(x => x.K is 'w' or 'i').Select(x => x.S), StringComparer.OrdinalIgnoreCase);
        return Tr(Prepass(new List<Tok>(t)), 0, -1, true);
    }

    // CONVERT(type, x) -> CAST(x AS type); CAST(x AS datetime) -> tsql_dt(x)
    static List<Tok> Prepass(List<Tok> t)
    {
        for (int i = 0; i < t.Count; i++)
        {
            if (!IsO(At(t, i + 1), "(")) continue;
            if (Is(t[i], "CONVERT"))
            {
                int c = Close(t, i + 1), a = Find(t, i + 2, c, x => IsO(x, ",")), b = Find(t, a + 1, c, x => IsO(x, ","));
                var n = new List<Tok> { W("CAST"), new('o', "(", 0) };
                n.AddRange(t.GetRange(a + 1, b - a - 1)); n.Add(W("AS")); n.AddRange(t.GetRange(i + 2, a - i - 2)); n.Add(new('o', ")", 0));
                t.RemoveRange(i, c - i + 1); t.InsertRange(i, n);
            }
            if (Is(t[i], "CAST"))
            {
                int c = Close(t, i + 1), a = c - 1;
                while (a > i && !Is(t[a], "AS")) a--;
                if (a > i && Norm(t[a + 1].S) == "datetime") { t[i] = W("tsql_dt"); t.RemoveRange(a, c - a); }
            }
        }
        return t;
    }

    int ItemEnd(List<Tok> t, int i)
    {
        for (int d = 0; i < t.Count; i++)
        {
            var x = t[i];
            if (IsO(x, "(")) d++;
            else if (IsO(x, ")")) { if (d-- == 0) return i; }
            else if (d == 0 && (IsO(x, ",") || x.K == 'w' && Clause.Contains(x.S))) return i;
        }
        return t.Count;
    }

    // a select item starts at i: alias = expr becomes expr AS alias; unnamed expressions get a name that is sent as ""
    int Item(List<Tok> t, int i, Lvl l, bool top, ref int gen)
    {
        int e = l.ItemEnd = ItemEnd(t, i);
        string alias = null;
        bool simple = false;
        if (e - i >= 3 && t[i].K is 'w' or 'i' or 's' && IsO(t[i + 1], "=")) { l.Alias = alias = t[i].S; i += 2; }
        else if (Find(t, i, e, x => Is(x, "AS")) < e || BareAlias(t, i, e)) alias = t[e - 1].S;
        else if (e - i == 1 && (t[i].K is 'w' or 'i' || IsO(t[i], "*")) || e - i == 3 && IsO(t[i + 1], ".")) simple = true;
        else if (top) l.Alias = alias = "__e" + gen++;
        if (top && !simple && alias != null && Hint(t, i, e) is string h) hints[alias] = h;
        return i;
    }

    // expr name: the last word names the item
    static bool BareAlias(List<Tok> t, int i, int e) =>
        e - i >= 2 && t[e - 1].K is 'w' or 'i' && !Is(t[e - 1], "END") && !Is(t[e - 1], "NULL") && (t[e - 2].K != 'o' || IsO(t[e - 2], ")"));

    bool IsStr(List<Tok> t, int k)
    {
        var x = At(t, k);
        if (x.K == 's') return true;
        if (x.K == 'v') return strVars.Contains(x.S) || Vars.TryGetValue(x.S, out var v) && v is string;
        if (x.K is 'w' or 'i') return !IsO(At(t, k + 1), "(") && Texty(ColType(x.S));
        if (!IsO(x, ")")) return false;
        int o = Open(t, k);
        string f = At(t, o - 1).K == 'w' ? t[o - 1].S.ToUpperInvariant() : "";
        if (f is "LTRIM" or "RTRIM" or "UPPER" or "LOWER" or "SUBSTRING" or "LEFT" or "RIGHT" or "REPLACE") return true;
        if (f is "ISNULL" or "COALESCE" or "CAST" or "CONVERT")
            for (int j = o + 1; j < k; j++) if (IsStr(t, j) || t[j].K == 'w' && Texty(t[j].S)) return true;
        return false;
    }

    string Tr(List<Tok> t, int from, int to, bool outer)
    {
        if (to < 0) to = t.Count;
        var o = new StringBuilder();
        void E(string s) => o.Append(o.Length > 0 ? " " : "").Append(s);
        var lv = new Stack<Lvl>();
        lv.Push(new Lvl());
        int gen = 0;
        for (int i = from; ; i++)
        {
            var l = lv.Peek();
            if (l.Sel && i == l.ItemEnd)
            {
                if (l.Alias != null) E("AS " + Q(l.Alias));
                l.Alias = null;
                if (i < to && IsO(t[i], ",")) l.ItemStart = true; else l.Sel = false;
            }
            if (i >= to) break;
            if (l.ItemStart && !IsO(t[i], ",")) { l.ItemStart = false; i = Item(t, i, l, outer && lv.Count == 1, ref gen); }
            var x = t[i];
            string u = x.S.ToUpperInvariant();
            bool call = IsO(At(t, i + 1), "(");
            switch (x.K)
            {
                case 'w':
                    if (u == "SELECT")
                    {
                        E("SELECT");
                        l.Sel = l.ItemStart = true;
                        if (Is(At(t, i + 1), "DISTINCT")) { E("DISTINCT"); i++; }
                        if (Is(At(t, i + 1), "TOP"))
                        {
                            i += 2;
                            if (IsO(t[i], "(")) { int c = Close(t, i); l.Limit = Tr(t, i + 1, c, false); i = c; }
                            else l.Limit = Tr(t, i, i + 1, false);
                            if (Is(At(t, i + 1), "PERCENT")) i++;
                        }
                    }
                    else if (u == "WITH" && call) i = Close(t, i + 1);                                    // table hints: WITH (NOLOCK)
                    else if (u == "INFORMATION_SCHEMA" && IsO(At(t, i + 1), ".")) { E(Q("information_schema_" + t[i + 2].S.ToLowerInvariant())); i += 2; }
                    else if (u == "DBO" && IsO(At(t, i + 1), ".")) i++;
                    else if (call && u is "DATEADD" or "DATEDIFF") { E("tsql_" + u.ToLowerInvariant() + "('" + t[i + 2].S + "'"); lv.Push(new Lvl()); i += 2; }
                    else if (call && u == "GETDATE") { E("strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime')"); i = Close(t, i + 1); }
                    else if (call) E(u switch { "ISNULL" => "ifnull", "LEN" => "tsql_len", "LEFT" => "tsql_left", "RIGHT" => "tsql_right", "SUBSTRING" => "substr", "SCOPE_IDENTITY" => "last_insert_rowid", _ => x.S });
                    else E(x.S);
                    break;
                case 'i': case 't': E(Q(x.S)); break;
                case 's': E("'" + (TryDate(x.S, out var d) ? Iso(d) : x.S).Replace("'", "''") + "'"); break;
                case 'v':
                    if (x.S.StartsWith("@@")) E(u switch { "@@IDENTITY" => "last_insert_rowid()", "@@ROWCOUNT" => "changes()", "@@ERROR" or "@@TRANCOUNT" => "0", _ => "NULL" });
                    else { used.Add(x.S.ToLowerInvariant()); E(x.S.ToLowerInvariant()); }
                    break;
                case 'o':
                    if (x.S == "(") { lv.Push(new Lvl()); E("("); }
                    else if (x.S == ")")
                    {
                        if (lv.Count > 1 && lv.Pop().Limit is string lim) E("LIMIT " + lim);
                        E(")");
                    }
                    else E(x.S == "+" && (IsStr(t, i - 1) || IsStr(t, i + 1)) ? "||" : x.S switch { "!<" => ">=", "!>" => "<=", _ => x.S });
                    break;
                default: E(x.S); break;
            }
        }
        if (lv.Peek().Limit is string last) E("LIMIT " + last);
        return o.ToString();
    }

    // CREATE TABLE: IDENTITY -> INTEGER PRIMARY KEY AUTOINCREMENT, text columns compare without case as SQL Server's default collation does
    static List<Tok> Table(List<Tok> s)
    {
        int o = s.FindIndex(x => IsO(x, "(")), c = Close(s, o);
        var defs = Split(s, o + 1, c);
        bool ident = defs.Any(d => d.Exists(x => Is(x, "IDENTITY")));
        var r = s.Take(o + 1).ToList();
        foreach (var d in defs)
        {
            bool tableLevel = Is(d[0], "CONSTRAINT") || Is(d[0], "PRIMARY") || Is(d[0], "UNIQUE") || Is(d[0], "FOREIGN") || Is(d[0], "CHECK");
            if (tableLevel && ident && d.Exists(x => Is(x, "PRIMARY"))) continue;
            d.RemoveAll(x => Is(x, "CLUSTERED") || Is(x, "NONCLUSTERED"));
            if (!tableLevel)
            {
                d[1] = W(d[1].S);
                int k = d.FindIndex(x => Is(x, "IDENTITY"));
                if (k > 0)
                {
                    if (IsO(At(d, k + 1), "(")) d.RemoveRange(k, Close(d, k + 1) - k + 1); else d.RemoveAt(k);
                    if (IsO(At(d, 2), "(")) d.RemoveRange(2, Close(d, 2) - 1);
                    d.RemoveAll(x => Is(x, "PRIMARY") || Is(x, "KEY"));
                    d[1] = W("INTEGER PRIMARY KEY AUTOINCREMENT");
                }
                else if (Texty(d[1].S)) d.Insert(IsO(At(d, 2), "(") ? Close(d, 2) + 1 : 2, W("COLLATE NOCASE"));
            }
            if (r.Count > o + 1) r.Add(new('o', ",", 0));
            r.AddRange(d);
        }
        r.Add(new('o', ")", 0));
        return r;
    }

    // ---------- procedures ----------
    void SaveProc(List<Tok> s)
    {
        int j = IsO(At(s, 3), ".") ? 4 : 2, a = Find(s, j + 1, s.Count, x => Is(x, "AS"));
        if (a >= s.Count - 1) throw new Exception("Incorrect syntax near CREATE PROCEDURE.");
        int ps = j + 1 < a ? s[j + 1].Pos : s[a].Pos;
        using var c = Db.CreateCommand();
        c.CommandText = "CREATE TABLE IF NOT EXISTS tsql_procedures (name TEXT PRIMARY KEY, params TEXT, body TEXT); INSERT OR REPLACE INTO tsql_procedures VALUES ($n, $p, $b)";
        c.Parameters.AddWithValue("$n", s[j].S.ToLowerInvariant());
        c.Parameters.AddWithValue("$p", src[ps..s[a].Pos]);
        c.Parameters.AddWithValue("$b", src[s[a + 1].Pos..]);
        c.ExecuteNonQuery();
    }

    // runs a procedure of the schema with the variables already set from the call
    public void Call(string name)
    {
        name = name.Split('.')[^1].Trim('[', ']').ToLowerInvariant();
        string ps, body;
        using (var c = Db.CreateCommand())
        {
            c.CommandText = "SELECT params, body FROM tsql_procedures WHERE name = $n";
            c.Parameters.AddWithValue("$n", name);
            using var r = c.ExecuteReader();
            if (!r.Read()) throw new Exception($"Could not find stored procedure '{name}'.");
            (ps, body) = (r.GetString(0), r.GetString(1));
        }
        var pt = Lex(ps);
        if (pt.Count > 0 && IsO(pt[0], "(")) pt = pt.GetRange(1, Close(pt, 0) - 1);
        var declared = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (var p in Split(pt, 0, pt.Count))
        {
            declared.Add(p[0].S);
            if (Texty(At(p, 1).S)) strVars.Add(p[0].S);
            if (Vars.ContainsKey(p[0].S)) continue;
            int eq = Find(p, 0, p.Count, x => IsO(x, "="));
            if (eq == p.Count) throw new Exception($"Procedure or function '{name}' expects parameter '{p[0].S}', which was not supplied.");
            Vars[p[0].S] = Scalar(p.GetRange(eq + 1, p.Count - eq - 1).Where(x => !Is(x, "OUTPUT") && !Is(x, "OUT")).ToList());
        }
        foreach (var v in Vars.Keys)
            if (!declared.Contains(v)) throw new Exception($"{v} is not a parameter for procedure {name}.");
        Batch(body);
    }

    // a new request on a pooled connection: temporary tables go
    public void Reset()
    {
        used.Clear();
        foreach (var row in Query("SELECT name FROM temp.sqlite_master WHERE type = 'table'")) Exec("DROP TABLE temp." + Q((string)row[0]));
    }
}
