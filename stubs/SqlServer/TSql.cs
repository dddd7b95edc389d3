// Stand-in for SQL Server for this project, not SQL Server: this part turns the T-SQL that the project
// sends into SQLite statements and runs them (parameters, the schema's procedure, result types).
using System.Globalization;
using System.Text;
using Microsoft.Data.Sqlite;

// K: w word, i [quoted] name, s 'string', n number, v @variable, t #temp table, o operator or punctuation
record struct Tok(char K, string S, int Pos);

class Runner
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static readonly HashSet<string> StartKw = new(StringComparer.OrdinalIgnoreCase) { "SELECT", "INSERT", "UPDATE", "DELETE", "DROP", "CREATE" };
    static readonly HashSet<string> Clause = new(StringComparer.OrdinalIgnoreCase) { "FROM", "INTO", "WHERE" };
    static readonly string[] DateFormats = { "yyyy-MM-dd HH:mm:ss.FFFFFFF", "M/d/yyyy", "M/d/yyyy H:mm:ss", "M/d/yyyy h:mm:ss tt" };

    public readonly SqliteConnection Db;
    public Tds Out;                 // null while the schema is built
    public bool InProc;             // DONEINPROC instead of DONE
    public Dictionary<string, object> Vars = new(StringComparer.OrdinalIgnoreCase);
    string src = "";
    readonly HashSet<string> used = new();
    Dictionary<string, string> hints = new();
    Dictionary<string, Dictionary<string, string>> tables;   // table -> column -> declared type
    HashSet<string> curTables = new(StringComparer.OrdinalIgnoreCase);

    public Runner(SqliteConnection db)
    {
        Db = db;
        // Adds n days whatever the datepart, because the translation drops DATEADD's first
        // argument; SQL Server's DATEADD adds in the unit that argument names, such as month, year
        // or hour.
        db.CreateFunction("tsql_dateadd", (object n, object d) => n is DBNull || d is DBNull ? null : Iso(ToDate((string)d).AddDays(Convert.ToDouble(n, Inv))));
        Exec(@"CREATE TEMP VIEW IF NOT EXISTS information_schema_columns AS SELECT m.name AS TABLE_NAME, p.name AS COLUMN_NAME,
            CASE WHEN p.""notnull"" OR p.pk THEN 'NO' ELSE 'YES' END AS IS_NULLABLE,
            replace(lower(trim(CASE WHEN instr(p.type, '(') THEN substr(p.type, 1, instr(p.type, '(') - 1) ELSE p.type END)), 'integer', 'int') AS DATA_TYPE
            FROM main.sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table' AND m.name NOT LIKE 'sqlite%' AND m.name <> 'tsql_procedures'");
    }

    public void Exec(string sql) { using var c = Db.CreateCommand(); c.CommandText = sql; c.ExecuteNonQuery(); }

    // ---------- dates ----------
    public static string Iso(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);
    public static bool TryDate(string s, out DateTime d) => DateTime.TryParseExact(s.Trim(), DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces, out d);
    public static DateTime ToDate(string s) => DateTime.ParseExact(s.Trim(), DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces);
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
            else if (c == '\'') r.Add(new('s', Quoted(s, ref i, '\''), st));
            else if (c == '[') r.Add(new('i', Quoted(s, ref i, ']'), st));
            else if (c is '@' or '#' || char.IsLetter(c))
            {
                i++;
                while (i < n && (char.IsLetterOrDigit(s[i]) || "_@".Contains(s[i]))) i++;
                r.Add(new(c == '@' ? 'v' : c == '#' ? 't' : 'w', s[st..i], st));
            }
            else if (char.IsDigit(c))
            {
                i++;
                while (i < n && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                r.Add(new('n', s[st..i], st));
            }
            else
            {
                string two = i + 1 < n ? s.Substring(i, 2) : "";
                if (two is "<=" or ">=" or "<>") { r.Add(new('o', two, st)); i += 2; }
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
            // Text with no closing quote simply ends at the end of the input here, where SQL
            // Server fails with an unclosed-quotation error.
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
        try { for (int p = 0; p < t.Count;) Stmt(t, ref p); }
        finally { src = old; }
    }

    // runs one statement, or the BEGIN ... END block of the procedure, at p
    void Stmt(List<Tok> t, ref int p)
    {
        while (p < t.Count && IsO(t[p], ";")) p++;
        if (p >= t.Count) return;
        if (Is(t[p], "BEGIN"))
        {
            for (p++; ; )
            {
                while (p < t.Count && IsO(t[p], ";")) p++;
                if (p >= t.Count) throw new Exception("Incorrect syntax: BEGIN without END.");
                if (Is(t[p], "END")) { p++; return; }
                Stmt(t, ref p);
            }
        }
        int s = p;
        End(t, ref p);
        Simple(t.GetRange(s, p - s));
    }

    // moves p past one statement: to a ';' or to the word that starts the next one
    static void End(List<Tok> t, ref int p)
    {
        string k = t[p++].S.ToUpperInvariant();
        if (k == "CREATE" && Is(At(t, p), "PROCEDURE")) { p = t.Count; return; }
        bool values = false, sel = false;
        for (int d = 0; p < t.Count; p++)
        {
            var x = t[p];
            if (IsO(x, "(")) d++; else if (IsO(x, ")")) d--;
            if (d == 0 && IsO(x, ";")) return;
            if (d > 0 || x.K != 'w') continue;
            if (Is(x, "VALUES")) values = true;
            else if (!StartKw.Contains(x.S)) continue;
            else if (k == "INSERT" && Is(x, "SELECT") && !values && !sel) sel = true;   // INSERT ... SELECT
            else return;
        }
    }

    void Simple(List<Tok> s)
    {
        string k = s[0].S.ToUpperInvariant();
        switch (k)
        {
            case "CREATE":
                if (Is(s[1], "PROCEDURE")) { SaveProc(s); return; }
                var dates = new List<string>();
                Run(Sql(Table(s, dates)), k);
                EmptyDates(s[2].S, dates);
                return;
            case "SELECT":
                if (At(s, 1).K == 'v' && IsO(At(s, 2), "=")) { AssignSelect(s); return; }
                int into = Find(s, 1, s.Count, x => Is(x, "INTO"));
                if (into < s.Count)
                {
                    var name = s[into + 1];
                    s.RemoveRange(into, 2);
                    Run("CREATE TEMP TABLE " + Q(name.S) + " AS " + Sql(s), "CREATE");
                    return;
                }
                break;
        }
        Run(Sql(s), k);
    }

    // SELECT @ID = SCOPE_IDENTITY(): the value goes to the (output) variable
    void AssignSelect(List<Tok> s)
    {
        foreach (var row in Query(Sql(new List<Tok> { s[0] }.Concat(s.Skip(3)).ToList()))) Vars[s[1].S] = row[0];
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
        foreach (var u in used) c.Parameters.AddWithValue(u, Vars[u]);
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
    // T-SQL declared type -> the type the stand-in sends: int smallint bigint bit money decimal(p,s) datetime nvarchar (nvarchar(max) for long text)
    public static string Norm(string decl)
    {
        // Types not in the list, such as varchar, float, real or date, all come out as nvarchar,
        // unlike SQL Server, which reports each column's own type; such columns also get no
        // datetime treatment in Table.
        string t = decl.ToLowerInvariant().Replace(" ", "");
        string b = t.Split('(')[0];
        return b switch
        {
            "int" or "integer" => "int",
            "smallint" or "bigint" or "bit" or "money" or "datetime" => b,
            "decimal" or "numeric" => "decimal" + t[b.Length..],
            _ => "nvarchar",
        };
    }

    static string ColumnType(string decl, string hint, List<object[]> rows, int c)
    {
        string t = decl is null or "INTEGER" or "REAL" or "TEXT" or "BLOB" ? null : Norm(decl);
        var vals = rows.Select(r => r[c]).Where(v => v is not DBNull).ToList();
        if (t == null && hint != null)
        {
            string h = Norm(hint);
            if (h == "datetime" ? vals.All(v => v is string s && TryDate(s, out _)) : h == "nvarchar" || vals.All(v => v is long or double)) t = h;
        }
        t ??= vals.Count == 0 ? (decl == "INTEGER" ? "int" : "nvarchar")
            : vals.All(v => v is long) ? (vals.All(v => (long)v is >= int.MinValue and <= int.MaxValue) ? "int" : "bigint") : "nvarchar";
        if (t == "nvarchar" && vals.Any(v => Str(v).Length > 4000)) t = "nvarchar(max)";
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
        if (f.K == 'v') return f.S.StartsWith("@@") ? "numeric(38,0)" : null;   // @@IDENTITY
        if (f.K == 'w' && IsO(At(t, a + 1), "("))
            switch (f.S.ToUpperInvariant())
            {
                case "COUNT": return "int";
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
        return Tr(t, 0, -1, true);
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
        if (e - i >= 3 && t[i].K == 'w' && IsO(t[i + 1], "=")) { l.Alias = alias = t[i].S; i += 2; }
        else if (Find(t, i, e, x => Is(x, "AS")) < e) alias = t[e - 1].S;
        else if (e - i == 1 && (t[i].K is 'w' or 'i' || IsO(t[i], "*")) || e - i == 3 && IsO(t[i + 1], ".")) simple = true;
        else if (top) l.Alias = alias = "__e" + gen++;
        if (top && !simple && alias != null && Hint(t, i, e) is string h) hints[alias] = h;
        return i;
    }

    // + joins strings where a side is a string literal or a string parameter
    bool IsStr(List<Tok> t, int k)
    {
        // Column + column, or a function result + string, stays SQLite numeric addition, while SQL
        // Server concatenates whenever both sides are character data.
        var x = At(t, k);
        return x.K == 's' || x.K == 'v' && Vars.TryGetValue(x.S, out var v) && v is string;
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
                        if (Is(At(t, i + 1), "TOP"))
                        {
                            i += 2;
                            if (IsO(t[i], "(")) { int c = Close(t, i); l.Limit = Tr(t, i + 1, c, false); i = c; }
                            else l.Limit = Tr(t, i, i + 1, false);
                        }
                    }
                    else if (u == "WITH" && call) i = Close(t, i + 1);                                    // table hints: WITH (NOLOCK)
                    else if (u == "INFORMATION_SCHEMA" && IsO(At(t, i + 1), ".")) { E(Q("information_schema_" + t[i + 2].S.ToLowerInvariant())); i += 2; }
                    else if (call && u == "DATEADD") { E("tsql_dateadd("); lv.Push(new Lvl()); i += 3; }   // dateadd(d, n, date): days
                    else if (call && u == "GETDATE") { E("strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime')"); i = Close(t, i + 1); }
                    else if (call) E(u switch { "ISNULL" => "ifnull", "SCOPE_IDENTITY" => "last_insert_rowid", _ => x.S });
                    else E(x.S);
                    break;
                case 'i': case 't': E(Q(x.S)); break;
                // Any string literal that parses in one of DateFormats is rewritten as ISO text,
                // even where it is compared with or stored in a text column, whereas SQL Server
                // keeps the literal as written and converts it only against a datetime.
                case 's': E("'" + (TryDate(x.S, out var d) ? Iso(d) : x.S).Replace("'", "''") + "'"); break;
                case 'v':
                    // Every @@ name, not only @@IDENTITY, becomes last_insert_rowid(), which gives
                    // the connection's last inserted rowid or 0 when there is none; SQL Server
                    // gives NULL for @@IDENTITY when there has been no insert.
                    if (x.S.StartsWith("@@")) E("last_insert_rowid()");   // @@IDENTITY
                    else { used.Add(x.S.ToLowerInvariant()); E(x.S.ToLowerInvariant()); }
                    break;
                case 'o':
                    if (x.S == "(") { lv.Push(new Lvl()); E("("); }
                    else if (x.S == ")")
                    {
                        if (lv.Count > 1 && lv.Pop().Limit is string lim) E("LIMIT " + lim);
                        E(")");
                    }
                    else E(x.S == "+" && (IsStr(t, i - 1) || IsStr(t, i + 1)) ? "||" : x.S);
                    break;
                default: E(x.S); break;
            }
        }
        if (lv.Peek().Limit is string last) E("LIMIT " + last);
        return o.ToString();
    }

    // CREATE TABLE: IDENTITY -> INTEGER PRIMARY KEY AUTOINCREMENT, text columns compare without case as SQL Server's default collation does;
    // the datetime columns go to dates
    static List<Tok> Table(List<Tok> s, List<string> dates)
    {
        int o = s.FindIndex(x => IsO(x, "(")), c = Close(s, o);
        var r = s.Take(o + 1).ToList();
        foreach (var d in Split(s, o + 1, c))
        {
            // An IDENTITY column loses everything after its name, including its type, seed and
            // NULL rules, and becomes the table's primary key, which SQL Server's IDENTITY does
            // not imply; SQLite's NOCASE folds only ASCII letters, unlike SQL Server's
            // case-insensitive default collation.
            string type = Norm(d[1].S);
            if (d.Exists(x => Is(x, "IDENTITY"))) { d.RemoveRange(1, d.Count - 1); d.Add(W("INTEGER PRIMARY KEY AUTOINCREMENT")); }
            else if (type == "nvarchar") d.Insert(IsO(At(d, 2), "(") ? Close(d, 2) + 1 : 2, W("COLLATE NOCASE"));
            else if (type == "datetime") dates.Add(d[0].S);
            if (r.Count > o + 1) r.Add(new('o', ",", 0));
            r.AddRange(d);
        }
        r.Add(new('o', ")", 0));
        return r;
    }

    // SQL Server takes an empty string given for a datetime as 1900-01-01 00:00:00: triggers turn '' into that date after each insert and update
    void EmptyDates(string table, List<string> dates)
    {
        if (dates.Count == 0) return;
        string set = string.Join(", ", dates.Select(c => $"{Q(c)} = CASE {Q(c)} WHEN '' THEN '{Iso(new DateTime(1900, 1, 1))}' ELSE {Q(c)} END"));
        foreach (var e in new[] { "INSERT", "UPDATE" })
            Exec($"CREATE TRIGGER {Q(table + "_empty_dates_" + e)} AFTER {e} ON {Q(table)} BEGIN UPDATE {Q(table)} SET {set} WHERE rowid = NEW.rowid; END");
    }

    // ---------- procedures ----------
    // CREATE PROCEDURE name @param type, ... AS body: the body is kept and runs with the parameters of the call
    void SaveProc(List<Tok> s)
    {
        // The parameter list between the name and AS is not stored, so declared types and default
        // values never apply; the body sees only the variables the caller put in Vars.
        int a = Find(s, 3, s.Count, x => Is(x, "AS"));
        using var c = Db.CreateCommand();
        c.CommandText = "CREATE TABLE IF NOT EXISTS tsql_procedures (name TEXT PRIMARY KEY, body TEXT); INSERT OR REPLACE INTO tsql_procedures VALUES ($n, $b)";
        c.Parameters.AddWithValue("$n", s[2].S.ToLowerInvariant());
        c.Parameters.AddWithValue("$b", src[s[a + 1].Pos..]);
        c.ExecuteNonQuery();
    }

    // runs a procedure of the schema with the variables already set from the call
    public void Call(string name)
    {
        string body;
        using (var c = Db.CreateCommand())
        {
            c.CommandText = "SELECT body FROM tsql_procedures WHERE name = $n";
            c.Parameters.AddWithValue("$n", name.ToLowerInvariant());
            body = c.ExecuteScalar() as string ?? throw new Exception($"Could not find stored procedure '{name}'.");
        }
        Batch(body);
    }

    // a new request on a pooled connection: temporary tables go
    public void Reset()
    {
        used.Clear();
        foreach (var row in Query("SELECT name FROM temp.sqlite_master WHERE type = 'table'")) Exec("DROP TABLE temp." + Q((string)row[0]));
    }
}
