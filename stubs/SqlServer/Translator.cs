// Stand-in for SQL Server's T-SQL dialect: rewrites one statement of the project's T-SQL into SQLite SQL
// ([names], dbo., TOP, IIF, ISNULL, CAST/CONVERT, string +, OPENJSON ... WITH, CROSS APPLY, string_agg WITHIN GROUP,
// @@IDENTITY, table variables, UPDATE ... FROM, MERGE ... WHEN NOT MATCHED, CREATE TABLE column types and IDENTITY).
using System.Text;

namespace Stubs.SqlServer;

public sealed class Translator
{
    readonly Session _s;
    readonly Database _db;
    public bool TrackSelectList;
    public Dictionary<int, string> Hints { get; } = new();
    public Dictionary<string, string> NamedHints { get; } = new(StringComparer.OrdinalIgnoreCase);
    public List<(int Index, string Name)> Assignments { get; } = new();
    Dictionary<string, Dictionary<string, (string Path, string Type, bool AsJson)>> _json = new(StringComparer.OrdinalIgnoreCase);

    public Translator(Session s) { _s = s; _db = s.Db; }

    // ---------- helpers over token lists ----------

    public static int MatchParen(List<Tok> t, int open)
    {
        int depth = 0;
        for (int i = open; i < t.Count; i++)
        {
            if (t[i].Kind == TK.LP) depth++;
            else if (t[i].Kind == TK.RP && --depth == 0) return i;
        }
        throw new TSqlException(102, "Incorrect syntax: a parenthesis is not closed.");
    }

    public static List<(int, int)> SplitTop(List<Tok> t, int a, int b)
    {
        var list = new List<(int, int)>();
        int depth = 0, start = a;
        for (int i = a; i < b; i++)
        {
            if (t[i].Kind == TK.LP) depth++;
            else if (t[i].Kind == TK.RP) depth--;
            else if (t[i].Kind == TK.Comma && depth == 0) { list.Add((start, i)); start = i + 1; }
        }
        if (b > start) list.Add((start, b));
        return list;
    }

    public static string TypeText(List<Tok> t, int a, int b)
    {
        var sb = new StringBuilder();
        for (int i = a; i < b; i++)
            sb.Append(t[i].Text.ToLowerInvariant());
        return sb.ToString();
    }

    static string Quote(string name) => "\"" + name.Replace("\"", "\"\"") + "\"";
    static string Lit(string s) => "'" + s.Replace("'", "''") + "'";

    public static string Key(string schema, string table) =>
        string.IsNullOrEmpty(schema) || schema.Equals("dbo", StringComparison.OrdinalIgnoreCase) ? table : schema + "." + table;

    /// <summary>[db.][schema.]table starting at i.</summary>
    public static (string Schema, string Table) SplitName(List<Tok> t, int i)
    {
        var parts = new List<string> { t[i].Text };
        while (i + 2 < t.Count && t[i + 1].Kind == TK.Dot && t[i + 2].IsName) { parts.Add(t[i + 2].Text); i += 2; }
        string table = parts[^1];
        string schema = parts.Count >= 2 ? parts[^2] : null;
        return (schema, table);
    }

    /// <summary>The SQLite name of the table named at i (a table variable, #temp or [schema].[table]).</summary>
    public string TableName(List<Tok> t, int i, out int next)
    {
        if (t[i].Kind == TK.Var)
        {
            next = i + 1;
            var v = _s.FindVar(t[i].Text);
            if (v?.Table == null) throw new TSqlException(1087, $"Must declare the table variable \"{t[i].Text}\".");
            return "temp." + Quote(v.Table);
        }
        var (schema, table) = SplitName(t, i);
        next = i + 1;
        while (next + 1 < t.Count && t[next].Kind == TK.Dot && t[next + 1].IsName) next += 2;
        if (table.StartsWith('#')) return "temp." + Quote(table);
        return string.IsNullOrEmpty(schema) || schema.Equals("dbo", StringComparison.OrdinalIgnoreCase) ? Quote(table) : Quote(schema) + "." + Quote(table);
    }

    TableInfo FindTable(List<Tok> t, int i)
    {
        if (t[i].Kind == TK.Var) { var v = _s.FindVar(t[i].Text); return v?.Table != null && _db.Tables.TryGetValue(v.Table, out var ti) ? ti : null; }
        var (schema, table) = SplitName(t, i);
        if (_db.Tables.TryGetValue(Key(schema, table), out var info)) return info;
        if (schema == null) foreach (var x in _db.Tables.Values) if (x.Name.Equals(table, StringComparison.OrdinalIgnoreCase)) return x;
        return null;
    }

    // ---------- statements ----------

    public string Statement(List<Tok> t)
    {
        CollectOpenJson(t);
        return Range(t, 0, t.Count, TrackSelectList);
    }

    public string Expression(List<Tok> t, int a, int b)
    {
        CollectOpenJson(t);
        return Range(t, a, b, false);
    }

    public string Insert(List<Tok> t)
    {
        CollectOpenJson(t);
        int i = 1;
        if (t[i].Is("INTO")) i++;
        var info = FindTable(t, i);
        string target = TableName(t, i, out i);
        var sb = new StringBuilder("INSERT INTO ").Append(target);
        List<string> cols;
        if (i < t.Count && t[i].Kind == TK.LP)
        {
            int close = MatchParen(t, i);
            cols = SplitTop(t, i + 1, close).Select(r => t[r.Item2 - 1].Text).ToList();
            sb.Append(" (").Append(string.Join(", ", cols.Select(Quote))).Append(')');
            i = close + 1;
        }
        else
        {
            cols = info?.Columns.Where(c => !c.Identity).Select(c => c.Name).ToList();
            if (cols != null && info.Columns.Any(c => c.Identity))
                sb.Append(" (").Append(string.Join(", ", cols.Select(Quote))).Append(')');
        }
        if (i < t.Count && t[i].Is("VALUES") && cols != null && info != null)
        {
            // 'True' / 'False' into bit columns, as SQL Server converts them.
            var t2 = new List<Tok>(t);
            int k = i + 1;
            while (k < t2.Count && t2[k].Kind == TK.LP)
            {
                int close = MatchParen(t2, k);
                var parts = SplitTop(t2, k + 1, close);
                for (int p = 0; p < parts.Count && p < cols.Count; p++)
                {
                    var (a, b) = parts[p];
                    if (b - a == 1 && t2[a].Kind == TK.Str && info.Columns.FirstOrDefault(c => c.Name.Equals(cols[p], StringComparison.OrdinalIgnoreCase)).Type is string ct)
                    {
                        string bt = Database.BaseType(ct);
                        if (bt == "bit" || bt is "int" or "bigint" or "decimal" or "numeric" or "money")
                            t2[a] = new Tok(TK.Num, Convert.ToString(Database.Cast(t2[a].Text, ct), System.Globalization.CultureInfo.InvariantCulture));
                    }
                }
                k = close + 1;
                if (k < t2.Count && t2[k].Kind == TK.Comma) k++;
            }
            t = t2;
        }
        sb.Append(' ').Append(Range(t, i, t.Count, false));
        return sb.ToString();
    }

    public string Delete(List<Tok> t)
    {
        CollectOpenJson(t);
        int i = 1;
        if (t[i].Is("FROM")) i++;
        string target = TableName(t, i, out i);
        return "DELETE FROM " + target + " " + Range(t, i, t.Count, false);
    }

    static int FindTop(List<Tok> t, int a, int b, params string[] words)
    {
        int depth = 0;
        for (int i = a; i < b; i++)
        {
            if (t[i].Kind == TK.LP) depth++;
            else if (t[i].Kind == TK.RP) depth--;
            else if (depth == 0 && t[i].Kind == TK.Word && words.Any(w => t[i].Is(w))) return i;
        }
        return -1;
    }

    public string Update(List<Tok> t)
    {
        CollectOpenJson(t);
        var (tSchema, tTable) = SplitName(t, 1);
        string target = TableName(t, 1, out int i);
        if (!t[i].Is("SET")) throw new TSqlException(102, $"Incorrect syntax near '{t[i].Text}'.");
        int from = FindTop(t, i, t.Count, "FROM");
        int where = FindTop(t, i, t.Count, "WHERE");
        int setEnd = from >= 0 ? from : where >= 0 ? where : t.Count;
        var sb = new StringBuilder("UPDATE ").Append(target).Append(" SET ");
        var assigns = SplitTop(t, i + 1, setEnd).Select(r =>
        {
            int eq = r.Item1;
            while (eq < r.Item2 && !(t[eq].Kind == TK.Op && t[eq].Text == "=")) eq++;
            return Quote(t[eq - 1].Text) + " = " + Range(t, eq + 1, r.Item2, false);
        });
        sb.Append(string.Join(", ", assigns));
        var conditions = new List<string>();
        if (from >= 0)
        {
            int fromEnd = where >= 0 ? where : t.Count;
            // Joins that name the target again become conditions on the target itself.
            var pieces = new List<(int a, int b)>();
            int start = from + 1, depth = 0;
            for (int k = from + 1; k < fromEnd; k++)
            {
                if (t[k].Kind == TK.LP) depth++;
                else if (t[k].Kind == TK.RP) depth--;
                else if (depth == 0 && (t[k].Is("INNER") || t[k].Is("LEFT") || t[k].Is("JOIN") || t[k].Is("CROSS")) && k > start && !(t[k - 1].Is("INNER") || t[k - 1].Is("LEFT") || t[k - 1].Is("CROSS") || t[k - 1].Is("OUTER")))
                {
                    pieces.Add((start, k));
                    start = k;
                }
            }
            pieces.Add((start, fromEnd));
            var kept = new List<string>();
            foreach (var (a, b) in pieces)
            {
                int n = a;
                while (n < b && (t[n].Is("INNER") || t[n].Is("LEFT") || t[n].Is("OUTER") || t[n].Is("JOIN") || t[n].Is("CROSS"))) n++;
                bool isTarget = n < b && t[n].IsName && SplitName(t, n) is var (s2, tb2) && tb2.Equals(tTable, StringComparison.OrdinalIgnoreCase)
                                && (s2 ?? "dbo").Equals(tSchema ?? "dbo", StringComparison.OrdinalIgnoreCase);
                if (isTarget)
                {
                    int on = FindTop(t, n, b, "ON");
                    if (on >= 0) conditions.Add("(" + Range(t, on + 1, b, false) + ")");
                }
                else kept.Add(Range(t, a, b, false));
            }
            if (kept.Count > 0)
            {
                string fromSql = string.Join(" ", kept).Trim();
                foreach (var j in new[] { "INNER JOIN ", "JOIN ", "LEFT JOIN " })
                    if (fromSql.StartsWith(j, StringComparison.OrdinalIgnoreCase)) { fromSql = fromSql[j.Length..]; break; }
                sb.Append(" FROM ").Append(fromSql);
            }
        }
        if (where >= 0) conditions.Add("(" + Range(t, where + 1, t.Count, false) + ")");
        if (conditions.Count > 0) sb.Append(" WHERE ").Append(string.Join(" AND ", conditions));
        return sb.ToString();
    }

    /// <summary>MERGE target USING source ON cond WHEN NOT MATCHED [BY TARGET] THEN INSERT (cols) VALUES (...).</summary>
    public string Merge(List<Tok> t)
    {
        CollectOpenJson(t);
        int i = 1;
        if (t[i].Is("INTO")) i++;
        string target = TableName(t, i, out i);
        string tAlias = null;
        if (t[i].Is("AS")) i++;
        if (!t[i].Is("USING")) tAlias = t[i++].Text;
        i++; // USING
        string source;
        if (t[i].Kind == TK.LP) { int c = MatchParen(t, i); source = "(" + Range(t, i + 1, c, false) + ")"; i = c + 1; }
        else source = TableName(t, i, out i);
        if (t[i].Is("AS")) i++;
        string sAlias = t[i++].Text;
        int on = i;
        int when = FindTop(t, on, t.Count, "WHEN");
        string cond = Range(t, on + 1, when, false);
        var inserts = new List<string>();
        int k = when;
        while (k >= 0 && k < t.Count)
        {
            int next = FindTop(t, k + 1, t.Count, "WHEN");
            int end = next < 0 ? t.Count : next;
            bool notMatched = t[k + 1].Is("NOT");
            int then = FindTop(t, k, end, "THEN");
            if (!notMatched || !t[then + 1].Is("INSERT"))
                throw new TSqlException(50000, "The stand-in runs MERGE only with WHEN NOT MATCHED THEN INSERT.");
            int lp = then + 2;
            int close = MatchParen(t, lp);
            string cols = string.Join(", ", SplitTop(t, lp + 1, close).Select(r => Quote(t[r.Item2 - 1].Text)));
            int vlp = close + 2;
            int vclose = MatchParen(t, vlp);
            string vals = Range(t, vlp + 1, vclose, false);
            inserts.Add($"INSERT INTO {target} ({cols}) SELECT {vals} FROM {source} AS {Quote(sAlias)} WHERE NOT EXISTS (SELECT 1 FROM {target} AS {Quote(tAlias ?? "T")} WHERE {cond})");
            k = next;
        }
        return string.Join("; ", inserts);
    }

    // ---------- CREATE TABLE / DECLARE TABLE ----------

    public string ColumnDefs(List<Tok> t, int open, int end, TableInfo info, out List<string> triggers)
    {
        triggers = new List<string>();
        int close = MatchParen(t, open);
        var defs = new List<string>();
        var pkCols = new List<string>();
        string identityCol = null;
        var colSql = new List<(string Name, string Sql, bool Pk, bool Identity)>();
        foreach (var (a, b) in SplitTop(t, open + 1, close))
        {
            var first = t[a];
            if (first.Is("CONSTRAINT") || first.Is("PRIMARY") || first.Is("UNIQUE") || first.Is("FOREIGN") || first.Is("CHECK") || first.Is("INDEX"))
            {
                int k = a;
                if (t[k].Is("CONSTRAINT")) k += 2;
                if (t[k].Is("PRIMARY") || t[k].Is("UNIQUE"))
                {
                    int lp = k;
                    while (t[lp].Kind != TK.LP) lp++;
                    var names = SplitTop(t, lp + 1, MatchParen(t, lp)).Select(r => t[r.Item1].Text).ToList();
                    if (t[k].Is("PRIMARY")) pkCols.AddRange(names);
                    else defs.Add("UNIQUE (" + string.Join(", ", names.Select(Quote)) + ")");
                }
                // Table-level FOREIGN KEY, CHECK and INDEX entries end up here and produce no
                // SQLite clause, so rows that SQL Server would reject for breaking those
                // constraints are accepted by this stub.
                continue;
            }
            string name = first.Text;
            int i = a + 1;
            int typeEnd = i + 1;
            if (typeEnd < b && t[typeEnd].Kind == TK.LP) typeEnd = MatchParen(t, typeEnd) + 1;
            string type = TypeText(t, i, typeEnd);
            bool identity = false, pk = false, notNull = false, unique = false;
            string dflt = null;
            // Column options are read only as far as this loop needs them. An inline CHECK (...)
            // and a COLLATE name are skipped, so SQL Server would enforce the check and the named
            // collation, but here every character column gets NOCASE whatever collation was
            // written.
            for (int k = typeEnd; k < b; k++)
            {
                var x = t[k];
                if (x.Is("IDENTITY")) { identity = true; if (k + 1 < b && t[k + 1].Kind == TK.LP) k = MatchParen(t, k + 1); }
                else if (x.Is("PRIMARY")) { pk = true; k++; }
                else if (x.Is("NOT")) { notNull = true; k++; }
                else if (x.Is("UNIQUE")) unique = true;
                else if (x.Is("CONSTRAINT") || x.Is("COLLATE")) k++;
                else if (x.Is("DEFAULT"))
                {
                    int e = k + 1;
                    if (t[e].Kind == TK.LP) e = MatchParen(t, e) + 1;
                    else if (e + 1 < b && t[e + 1].Kind == TK.LP) e = MatchParen(t, e + 1) + 1;
                    else e++;
                    dflt = Range(t, k + 1, e, false);
                    k = e - 1;
                }
                else if (x.Is("CHECK") && k + 1 < b && t[k + 1].Kind == TK.LP) k = MatchParen(t, k + 1);
                else if (x.Is("REFERENCES"))
                {
                    // A column's REFERENCES clause, including its ON DELETE / ON UPDATE actions,
                    // is read past and dropped. SQL Server enforces that foreign key and its
                    // cascade rules; this stub does neither.
                    k++;
                    while (k + 1 < b && t[k + 1].Kind == TK.Dot) k += 2;
                    if (k + 1 < b && t[k + 1].Kind == TK.LP) k = MatchParen(t, k + 1);
                    // ON DELETE|UPDATE CASCADE | NO ACTION | SET NULL | SET DEFAULT
                    while (k + 3 < b && t[k + 1].Is("ON")) { k += 3; if (t[k].Is("NO") || t[k].Is("SET")) k++; }
                }
            }
            info.Columns.Add((name, type, identity));
            string decl = type.Replace("(max)", "(-1)");
            string btype = Database.BaseType(type);
            if (btype is "decimal" or "numeric" or "money" or "smallmoney") decl = btype + "_real" + decl[btype.Length..];
            var sb = new StringBuilder(Quote(name)).Append(' ');
            if (identity) { identityCol = name; sb.Append("INTEGER"); }
            else
            {
                sb.Append(decl);
                if (Database.IsCharType(type)) sb.Append(" COLLATE NOCASE"); // SQL Server's default collation ignores case
                if (notNull) sb.Append(" NOT NULL");
                if (unique) sb.Append(" UNIQUE");
                if (dflt != null) sb.Append(" DEFAULT (").Append(dflt).Append(')');
            }
            colSql.Add((name, sb.ToString(), pk, identity));
        }
        bool identityIsKey = identityCol != null && (colSql.Any(c => c.Identity && c.Pk) || (pkCols.Count == 1 && pkCols[0].Equals(identityCol, StringComparison.OrdinalIgnoreCase)));
        var all = new List<string>();
        foreach (var c in colSql)
        {
            if (c.Identity && identityIsKey) all.Add(c.Sql + " PRIMARY KEY AUTOINCREMENT");
            else if (c.Pk && !c.Identity) all.Add(c.Sql + " PRIMARY KEY");
            else all.Add(c.Sql);
        }
        if (pkCols.Count > 0 && !identityIsKey) all.Add("PRIMARY KEY (" + string.Join(", ", pkCols.Select(Quote)) + ")");
        all.AddRange(defs);
        if (identityCol != null && !identityIsKey)
        {
            string schemaPrefix = info.Schema is null or "dbo" or "temp" ? "" : Quote(info.Schema) + ".";
            triggers.Add($"CREATE TRIGGER {schemaPrefix}{Quote("identity_" + info.Name)} AFTER INSERT ON {Quote(info.Name)} WHEN NEW.{Quote(identityCol)} IS NULL BEGIN UPDATE {Quote(info.Name)} SET {Quote(identityCol)} = NEW.rowid WHERE rowid = NEW.rowid; END");
        }
        return "(" + string.Join(", ", all) + ")";
    }

    // ---------- OPENJSON ... WITH ----------

    void CollectOpenJson(List<Tok> t)
    {
        for (int i = 0; i + 1 < t.Count; i++)
        {
            if (!t[i].Is("OPENJSON") || t[i + 1].Kind != TK.LP) continue;
            int close = MatchParen(t, i + 1);
            if (close + 2 >= t.Count || !t[close + 1].Is("WITH") || t[close + 2].Kind != TK.LP) continue;
            int wclose = MatchParen(t, close + 2);
            int al = wclose + 1;
            if (al < t.Count && t[al].Is("AS")) al++;
            if (al >= t.Count) continue;
            string alias = t[al].Text;
            if (!_json.TryGetValue(alias, out var cols)) _json[alias] = cols = new(StringComparer.OrdinalIgnoreCase);
            foreach (var (a, b) in SplitTop(t, close + 3, wclose))
            {
                string name = t[a].Text;
                int k = a + 1;
                int typeEnd = k + 1;
                if (typeEnd < b && t[typeEnd].Kind == TK.LP) typeEnd = MatchParen(t, typeEnd) + 1;
                string type = TypeText(t, k, typeEnd);
                string path = typeEnd < b && t[typeEnd].Kind == TK.Str ? t[typeEnd].Text : "$." + name;
                bool asJson = Enumerable.Range(typeEnd, b - typeEnd).Any(x => t[x].Is("JSON"));
                cols[name] = (path, type, asJson);
            }
        }
    }

    string JsonType(string alias, string column) => _json[alias][column] is var c && c.AsJson ? "nvarchar(max)" : c.Type;

    string JsonColumn(string alias, string column)
    {
        if (!_json.TryGetValue(alias, out var cols) || !cols.TryGetValue(column, out var c)) return null;
        string e = $"json_extract({Quote(alias)}.value, {Lit(c.Path)})";
        if (c.AsJson) return e;
        string bt = Database.BaseType(c.Type);
        if (bt is "nvarchar" or "varchar" or "char" or "nchar") return e;
        return $"tsql_cast({e}, {Lit(c.Type)})";
    }

    // ---------- expressions ----------

    bool IsStringy(List<Tok> t, int i, bool left)
    {
        if (i < 0 || i >= t.Count) return false;
        var x = t[i];
        if (x.Kind == TK.Str) return true;
        if (x.Kind == TK.Var) { var v = _s.FindVar(x.Text); return v != null && Database.IsCharType(v.Type); }
        if (x.IsName)
        {
            int last = i;
            if (!left) while (last + 2 < t.Count && t[last + 1].Kind == TK.Dot && t[last + 2].IsName) last += 2;
            if (!left && last + 1 < t.Count && t[last + 1].Kind == TK.LP)
            {
                if (x.Is("CAST") || x.Is("CONVERT")) return Database.IsCharType(CastType(t, last + 1));
                return x.Upper is "LTRIM" or "RTRIM" or "UPPER" or "LOWER" or "REPLACE" or "SUBSTRING" or "LEFT" or "RIGHT" or "CONCAT" or "FORMAT" or "TRIM";
            }
            var ct = _db.ColumnType(t[last].Text);
            if (ct != null) return Database.IsCharType(ct);
            if (last >= 2 && t[last - 1].Kind == TK.Dot && _json.ContainsKey(t[last - 2].Text))
                return _json[t[last - 2].Text].TryGetValue(t[last].Text, out var jc) && Database.IsCharType(jc.Type);
            return false;
        }
        if (x.Kind == TK.RP && left)
        {
            int depth = 0, k = i;
            for (; k >= 0; k--)
            {
                if (t[k].Kind == TK.RP) depth++;
                else if (t[k].Kind == TK.LP && --depth == 0) break;
            }
            if (k > 0 && (t[k - 1].Is("CAST") || t[k - 1].Is("CONVERT"))) return Database.IsCharType(CastType(t, k));
            if (k > 0 && t[k - 1].Upper is "LTRIM" or "RTRIM" or "UPPER" or "LOWER" or "REPLACE" or "SUBSTRING" or "LEFT" or "RIGHT" or "CONCAT" or "FORMAT" or "TRIM") return true;
        }
        return false;
    }

    static string CastType(List<Tok> t, int open)
    {
        int close = MatchParen(t, open);
        if (t[open - 1].Is("CONVERT"))
        {
            var args = SplitTop(t, open + 1, close);
            return TypeText(t, args[0].Item1, args[0].Item2);
        }
        int depth = 0;
        for (int i = open + 1; i < close; i++)
        {
            if (t[i].Kind == TK.LP) depth++;
            else if (t[i].Kind == TK.RP) depth--;
            else if (depth == 0 && t[i].Is("AS")) return TypeText(t, i + 1, close);
        }
        return "";
    }

    /// <summary>Translates tokens [a, b). With select tracking, records the first SELECT list's CAST types and @v = assignments.</summary>
    string Range(List<Tok> t, int a, int b, bool track)
    {
        var sb = new StringBuilder();
        var limits = new Dictionary<int, string>();
        int depth = 0;
        bool inList = false, itemStart = false, listDone = false;
        int item = 0;

        void Emit(string s)
        {
            if (sb.Length > 0 && s != "." && sb[^1] != '.' && sb[^1] != '(' && s != ")" && s != ",") sb.Append(' ');
            sb.Append(s);
        }

        for (int i = a; i < b; i++)
        {
            var x = t[i];
            bool startOfItem = itemStart;
            itemStart = false;
            switch (x.Kind)
            {
                case TK.LP: depth++; Emit("("); continue;
                case TK.RP:
                    if (limits.Remove(depth, out var lim)) Emit("LIMIT " + lim);
                    depth--;
                    Emit(")");
                    continue;
                case TK.Comma:
                    Emit(",");
                    if (inList && depth == 0) { item++; itemStart = true; }
                    continue;
                case TK.Semi: continue;
                case TK.Dot: Emit("."); continue;
                case TK.Str:
                    Emit(Lit(Database.NormalizeLiteral(x.Text)));
                    continue;
                case TK.Num:
                    if (track && inList && startOfItem && depth == 0 && (i + 1 >= b || t[i + 1].Kind == TK.Comma || t[i + 1].IsName))
                        Hints[item] = x.Text.Contains('.') ? $"decimal(38,{x.Text.Length - x.Text.IndexOf('.') - 1})" : "int";
                    Emit(x.Text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) ? "X'" + (x.Text.Length % 2 == 1 ? "0" : "") + x.Text[2..] + "'" : x.Text);
                    continue;
                case TK.Op:
                    if (x.Text == "+" && (IsStringy(t, i - 1, true) || IsStringy(t, i + 1, false))) Emit("||");
                    else if (x.Text == "!<") Emit(">=");
                    else if (x.Text == "!>") Emit("<=");
                    else Emit(x.Text);
                    continue;
                case TK.Var:
                {
                    string up = x.Text.ToUpperInvariant();
                    if (up is "@@IDENTITY")
                    {
                        if (track && inList && startOfItem && depth == 0) Hints[item] = "numeric(38,0)";
                        Emit("@__identity");
                        continue;
                    }
                    if (up is "@@ROWCOUNT") { Emit("@__rowcount"); continue; }
                    if (up is "@@TRANCOUNT") { Emit("@__trancount"); continue; }
                    // @@ERROR always becomes 0 in this stub, while SQL Server gives the error
                    // number raised by the previous statement (0 only when that statement
                    // succeeded).
                    if (up is "@@ERROR") { Emit("0"); continue; }
                    if (up is "@@VERSION") { Emit("'Microsoft SQL Server stand-in'"); continue; }
                    if (track && inList && startOfItem && depth == 0 && i + 1 < b && t[i + 1].Kind == TK.Op && t[i + 1].Text == "=")
                    {
                        Assignments.Add((item, x.Text));
                        i++;
                        itemStart = false;
                        continue;
                    }
                    var v = _s.FindVar(x.Text) ?? throw new TSqlException(137, $"Must declare the scalar variable \"{x.Text}\".");
                    if (track && inList && startOfItem && depth == 0 && v.Table == null && (i + 1 >= b || t[i + 1].Kind == TK.Comma || t[i + 1].IsName))
                        Hints[item] = v.Type;
                    Emit(v.Table != null ? "temp." + Quote(v.Table) : x.Text.ToLowerInvariant());
                    continue;
                }
            }

            // Names and keywords
            if (x.IsName && i + 2 < b && t[i + 1].Kind == TK.Dot && t[i + 2].IsName && !(i + 3 < b && t[i + 3].Kind == TK.Dot))
            {
                var jc = JsonColumn(x.Text, t[i + 2].Text);
                if (jc != null)
                {
                    // A bare select item keeps the column's name, as SQL Server names it.
                    bool bare = i > a && (t[i - 1].Kind == TK.Comma || t[i - 1].Is("SELECT") || t[i - 1].Is("DISTINCT"))
                                && (i + 3 >= b || t[i + 3].Kind == TK.Comma || t[i + 3].Is("FROM"));
                    if (track && inList && startOfItem && depth == 0) Hints[item] = JsonType(x.Text, t[i + 2].Text);
                    else if (bare || (i + 4 < b && t[i + 3].Is("AS"))) NamedHints.TryAdd(bare ? t[i + 2].Text : t[i + 4].Text, JsonType(x.Text, t[i + 2].Text));
                    Emit(bare ? jc + " AS " + Quote(t[i + 2].Text) : jc);
                    i += 2;
                    continue;
                }
            }
            if (x.Kind == TK.Ident && x.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) && i + 1 < b && t[i + 1].Kind == TK.Dot) { i++; continue; }
            if (x.Kind == TK.Ident)
            {
                Emit(x.Text.StartsWith('#') ? "temp." + Quote(x.Text) : Quote(x.Text));
                continue;
            }
            string w = x.Upper;
            if ((w == "DBO") && i + 1 < b && t[i + 1].Kind == TK.Dot) { i++; continue; }
            if (w == "SELECT" && depth == 0 && track && !inList && !listDone) { inList = true; itemStart = true; item = 0; Emit("SELECT"); continue; }
            if (inList && depth == 0 && w is "FROM" or "WHERE" or "INTO" or "UNION" or "GROUP" or "ORDER" or "HAVING") { inList = false; listDone = true; }
            if (w == "DISTINCT" && inList && startOfItem) { Emit("DISTINCT"); itemStart = true; continue; }
            if (w == "TOP" && i > a && (t[i - 1].Is("SELECT") || t[i - 1].Is("DISTINCT")))
            {
                string n;
                if (t[i + 1].Kind == TK.LP) { int c = MatchParen(t, i + 1); n = Range(t, i + 2, c, false); i = c; }
                else { n = t[i + 1].Kind == TK.Var ? t[i + 1].Text.ToLowerInvariant() : t[i + 1].Text; i++; }
                // PERCENT is dropped, so TOP (10) PERCENT limits the result to 10 rows, unlike SQL
                // Server, which returns 10 percent of the rows.
                if (i + 1 < b && t[i + 1].Is("PERCENT")) i++;
                limits[depth] = n;
                if (inList) itemStart = true;
                continue;
            }
            if (w is "CROSS" or "OUTER" && i + 1 < b && t[i + 1].Is("APPLY")) { Emit(w == "CROSS" ? "JOIN" : "LEFT JOIN"); i++; continue; }
            if (w == "WITH" && i + 1 < b && t[i + 1].Kind == TK.LP && i > a && (t[i - 1].IsName || t[i - 1].Kind == TK.RP))
            {
                // table hints such as WITH (NOLOCK)
                i = MatchParen(t, i + 1);
                continue;
            }
            if (i + 1 < b && t[i + 1].Kind == TK.LP && x.Kind == TK.Word)
            {
                int close = MatchParen(t, i + 1);
                string f = Function(t, i, close, ref b, out int consumed, track && inList && startOfItem && depth == 0 ? item : -1);
                if (f != null) { Emit(f); i = consumed; continue; }
            }
            Emit(x.Text);
        }
        if (limits.Remove(0, out var last)) Emit("LIMIT " + last);
        return sb.ToString();
    }

    /// <summary>Remembers the type of a column named right after an expression (derived tables, CTEs).</summary>
    void NameAfter(List<Tok> t, int close, int b, string type)
    {
        int k = close + 1;
        if (k < b && t[k].Is("AS")) k++;
        if (k < b && t[k].IsName && !t[k].Is("FROM") && !t[k].Is("END") && !t[k].Is("AND") && !t[k].Is("OR")) NamedHints.TryAdd(t[k].Text, type);
    }

    string Args(List<Tok> t, List<(int, int)> args, int from = 0) =>
        string.Join(", ", args.Skip(from).Select(r => Range(t, r.Item1, r.Item2, false)));

    /// <summary>A T-SQL function call at i with its ')' at close; null to emit it as written.</summary>
    string Function(List<Tok> t, int i, int close, ref int b, out int consumed, int hintItem)
    {
        consumed = close;
        var args = SplitTop(t, i + 2, close);
        string A(int k) => Range(t, args[k].Item1, args[k].Item2, false);
        switch (t[i].Upper)
        {
            case "IIF": return $"(CASE WHEN {A(0)} THEN {A(1)} ELSE {A(2)} END)";
            case "ISNULL": return $"ifnull({A(0)}, {A(1)})";
            case "GETDATE": case "GETUTCDATE": case "SYSDATETIME": case "SYSUTCDATETIME": case "NEWID":
                return t[i].Text.ToLowerInvariant() + "()";
            case "LEN": return $"tsql_len({A(0)})";
            case "DATALENGTH": return $"length(CAST({A(0)} AS BLOB))";
            // Only the first two arguments are used, so a third CHARINDEX argument (the start
            // position, honoured by SQL Server) is ignored here and the search always starts at
            // the first character.
            case "CHARINDEX": return $"instr({A(1)}, {A(0)})";
            case "SUBSTRING": return $"substr({Args(t, args)})";
            case "LEFT": return $"substr({A(0)}, 1, {A(1)})";
            case "RIGHT": return $"substr({A(0)}, -({A(1)}))";
            case "CONCAT": return "(" + string.Join(" || ", args.Select(r => $"ifnull({Range(t, r.Item1, r.Item2, false)}, '')")) + ")";
            case "COUNT_BIG": return $"count({Args(t, args)})";
            case "DATEADD": case "DATEDIFF": case "DATEPART":
                return $"{t[i].Text.ToLowerInvariant()}({Lit(t[args[0].Item1].Text)}, {Args(t, args, 1)})";
            case "CAST": case "TRY_CAST":
            {
                string type = CastType(t, i + 1);
                if (hintItem >= 0) Hints[hintItem] = type;
                NameAfter(t, close, b, type);
                int depth = 0, asAt = -1;
                for (int k = i + 2; k < close; k++)
                {
                    if (t[k].Kind == TK.LP) depth++;
                    else if (t[k].Kind == TK.RP) depth--;
                    else if (depth == 0 && t[k].Is("AS")) { asAt = k; break; }
                }
                return $"tsql_cast({Range(t, i + 2, asAt, false)}, {Lit(type)})";
            }
            case "CONVERT": case "TRY_CONVERT":
            {
                string type = TypeText(t, args[0].Item1, args[0].Item2);
                if (hintItem >= 0) Hints[hintItem] = type;
                NameAfter(t, close, b, type);
                return $"tsql_cast({A(1)}, {Lit(type)})";
            }
            case "HASHBYTES":
            {
                var x = t[args[1].Item1];
                bool unicode = args[1].Item2 - args[1].Item1 == 1 && x.Kind == TK.Str ? x.Unicode
                    : !(args[1].Item2 - args[1].Item1 == 1 && x.Kind == TK.Var && _s.FindVar(x.Text) is Variable v && Database.BaseType(v.Type) is "varchar" or "char");
                if (hintItem >= 0) Hints[hintItem] = "varbinary(max)";
                return $"hashbytes({A(0)}, {A(1)}, {(unicode ? 1 : 0)})";
            }
            case "DB_NAME": return Lit(_s.Name);
            // Both functions map to the same session value as @@IDENTITY, and the table name given
            // to IDENT_CURRENT is ignored. In SQL Server, IDENT_CURRENT returns the last identity
            // generated for that table in any session, and SCOPE_IDENTITY leaves out values
            // generated by triggers in other scopes. Neither distinction holds in this stub.
            case "SCOPE_IDENTITY": case "IDENT_CURRENT":
                if (hintItem >= 0) Hints[hintItem] = "numeric(38,0)";
                return "@__identity";
            case "STRING_AGG":
            {
                string order = "";
                if (close + 3 < b && t[close + 1].Is("WITHIN") && t[close + 2].Is("GROUP") && t[close + 3].Kind == TK.LP)
                {
                    int oc = MatchParen(t, close + 3);
                    order = " " + Range(t, close + 4, oc, false);
                    consumed = oc;
                }
                return $"string_agg({A(0)}, {A(1)}{order})";
            }
            case "OPENJSON":
            {
                string e = A(0), p = args.Count > 1 ? A(1) : "'$'";
                if (close + 2 < b && t[close + 1].Is("WITH") && t[close + 2].Kind == TK.LP) consumed = MatchParen(t, close + 2);
                return $"json_each(CASE WHEN json_type({e}, {p}) = 'array' THEN json_extract({e}, {p}) ELSE json_array(json(json_extract({e}, {p}))) END)";
            }
            default: return null;
        }
    }
}
