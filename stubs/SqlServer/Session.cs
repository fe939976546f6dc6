// Stand-in for SQL Server's batch execution: runs the statements of one batch (DECLARE/SET variables, table
// variables, SELECT with assignment, IF/ELSE, BEGIN/END, transactions, INSERT/UPDATE/DELETE/MERGE, CREATE SCHEMA/TABLE)
// on the shared SQLite database and hands back result sets, row counts and errors as SQL Server would.
using System.Globalization;
using System.Text;
using Microsoft.Data.Sqlite;

namespace Stubs.SqlServer;

public enum ColType { Int, BigInt, SmallInt, TinyInt, Bit, Float, Money, Decimal, Guid, DateTime, DateTime2, Date, NVarChar, NVarCharMax, VarBinaryMax }

public sealed class Column
{
    public string Name;
    public ColType Type;
    public byte Precision = 38, Scale;
}

public sealed class ResultSet
{
    public List<Column> Columns = new();
    public List<object[]> Rows = new();
}

public sealed record RowCount(ushort Command, long Count);
public sealed record TransactionChange(bool Began, bool Committed, long Descriptor);
public sealed record SqlError(int Number, string Message, byte Class);

public sealed class BatchOutcome
{
    public List<object> Items = new();
    public SqlError Error;
}

public sealed class Variable
{
    public string Type;
    public object Value = DBNull.Value;
    public string Table;    // table variable: its temp table
}

public sealed class Session
{
    readonly Database _db;
    bool _holdsLock, _inTx, _noCount;
    int _txDepth;
    long _txId;
    static long _nextTx;
    public long LastIdentity;
    public string DatabaseName = "master";

    // Per batch
    Dictionary<string, Variable> _vars;
    List<string> _tempTables;
    BatchOutcome _out;
    long _rowCount;

    public Session(Database db) { _db = db; }
    public Database Db => _db;
    public string Name => DatabaseName;

    public Variable FindVar(string name) => _vars != null && _vars.TryGetValue(name, out var v) ? v : null;

    public void Reset()
    {
        if (_inTx) ExecuteBatch("ROLLBACK TRANSACTION", new Dictionary<string, object>());
        _noCount = false;
    }

    public void Close()
    {
        if (_inTx)
        {
            try { Exec("ROLLBACK"); } catch (SqliteException) { }
            _inTx = false;
        }
        if (_holdsLock) { _holdsLock = false; _db.Lock.Release(); }
    }

    public BatchOutcome ExecuteBatch(string sql, Dictionary<string, object> parameters)
    {
        _out = new BatchOutcome();
        _vars = new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase);
        _tempTables = new List<string>();
        foreach (var (k, v) in parameters)
            _vars[k.StartsWith('@') ? k : "@" + k] = new Variable { Type = TypeOfClr(v), Value = Database.ToSqlite(v) };
        if (!_holdsLock)
        {
            if (!_db.Lock.Wait(TimeSpan.FromSeconds(30)))
            {
                _out.Error = new SqlError(1222, "Lock request time out period exceeded.", 16);
                return _out;
            }
            _holdsLock = true;
        }
        try
        {
            var toks = TSqlText.Tokenize(sql);
            if (IsModuleDefinition(toks)) return _out; // procedures, views, functions: not kept
            Run(TSqlText.Parse(toks));
        }
        catch (ReturnSignal) { }
        catch (TSqlException e) { _out.Error = new SqlError(e.Number, e.Message, 16); }
        catch (SqliteException e) { _out.Error = MapError(e); }
        catch (Exception e) when (e is FormatException or InvalidCastException or OverflowException or NotSupportedException or ArgumentException)
        {
            _out.Error = new SqlError(245, "Conversion failed: " + e.Message, 16);
        }
        finally
        {
            foreach (var t in _tempTables)
            {
                try { Exec($"DROP TABLE IF EXISTS temp.\"{t}\""); } catch (SqliteException) { }
                _db.Tables.Remove(t);
            }
            if (!_inTx && _holdsLock) { _holdsLock = false; _db.Lock.Release(); }
        }
        return _out;
    }

    static bool IsModuleDefinition(List<Tok> t) =>
        t.Count > 1 && (t[0].Is("CREATE") || t[0].Is("ALTER")) &&
        (t[1].Is("PROC") || t[1].Is("PROCEDURE") || t[1].Is("FUNCTION") || t[1].Is("VIEW") || t[1].Is("TRIGGER") || t[1].Is("TYPE"));

    static string TypeOfClr(object v) => v switch
    {
        int => "int", long => "bigint", short => "smallint", byte => "tinyint", bool => "bit", decimal => "decimal(38,10)",
        double or float => "float", Guid => "uniqueidentifier", DateTime => "datetime", DateOnly => "date",
        byte[] => "varbinary(max)", _ => "nvarchar(max)",
    };

    static SqlError MapError(SqliteException e)
    {
        string m = e.Message;
        int q = m.IndexOf("Error 1: '", StringComparison.Ordinal);
        if (q >= 0) m = m[(q + 10)..].TrimEnd('.').TrimEnd('\'');
        if (m.StartsWith("SQLite Error", StringComparison.Ordinal) && m.IndexOf(": '", StringComparison.Ordinal) is int p && p > 0)
            m = m[(p + 3)..].TrimEnd('.').TrimEnd('\'');
        if (m.StartsWith("no such table: ")) return new SqlError(208, $"Invalid object name '{m[15..].Replace("main.", "")}'.", 16);
        if (m.StartsWith("no such column: ")) return new SqlError(207, $"Invalid column name '{m[16..]}'.", 16);
        if (m.StartsWith("UNIQUE constraint failed: "))
        {
            var what = m[26..].Split('.')[0];
            return new SqlError(2627, $"Violation of PRIMARY KEY constraint 'PK_{what}'. Cannot insert duplicate key in object '{what}'.", 16);
        }
        if (m.StartsWith("NOT NULL constraint failed: "))
        {
            var parts = m[28..].Split('.');
            return new SqlError(515, $"Cannot insert the value NULL into column '{parts[^1]}', table '{parts[0]}'; column does not allow nulls.", 16);
        }
        if (m.Contains("syntax error")) return new SqlError(102, "Incorrect syntax: " + m, 16);
        return new SqlError(50000, m, 16);
    }

    sealed class ReturnSignal : Exception { }

    void Run(List<Stmt> list)
    {
        for (int i = 0; i < list.Count; i++)
        {
            var s = list[i];
            if (s.Kind == "BEGIN TRY")
            {
                var handler = i + 1 < list.Count && list[i + 1].Kind == "BEGIN CATCH" ? list[++i] : null;
                try { Run(s.Body); }
                catch (Exception e) when (handler != null && e is TSqlException or SqliteException) { Run(handler.Body); }
                continue;
            }
            RunStmt(s);
        }
    }

    void RunStmt(Stmt s)
    {
        switch (s.Kind)
        {
            case "BLOCK": case "BEGIN CATCH": Run(s.Body); return;
            case "IF":
                if (Truth(s.Toks)) RunStmt(s.Then);
                else if (s.Else != null) RunStmt(s.Else);
                return;
            case "WHILE":
                for (int guard = 0; Truth(s.Toks); guard++)
                {
                    if (guard > 100000) throw new TSqlException(50000, "WHILE loop ran too long.");
                    RunStmt(s.Then);
                }
                return;
            case "BEGIN TRAN": BeginTran(); return;
            case "COMMIT": EndTran(commit: true); return;
            case "ROLLBACK": EndTran(commit: false); return;
            case "DECLARE": Declare(s.Toks); return;
            case "SET": Set(s.Toks); return;
            case "SELECT": Select(s.Toks); return;
            case "INSERT": case "UPDATE": case "DELETE": case "MERGE": Dml(s.Kind, s.Toks); return;
            case "CREATE": Create(s.Toks); return;
            case "DROP": NonQuery(new Translator(this).Statement(s.Toks)); return;
            case "TRUNCATE":
            {
                var t = new Translator(this);
                NonQuery("DELETE FROM " + t.TableName(s.Toks, 2, out _));
                return;
            }
            case "PRINT": case "USE": case "GO": case "ALTER": return;
            case "RETURN": throw new ReturnSignal();
            default:
                throw new TSqlException(2812, $"The stand-in does not run '{string.Join(' ', s.Toks.Take(3))}'.");
        }
    }

    // ---- transactions ----

    void BeginTran()
    {
        if (_inTx) { _txDepth++; return; }
        Exec("BEGIN");
        _inTx = true;
        _txDepth = 1;
        _txId = Interlocked.Increment(ref _nextTx);
        _out.Items.Add(new TransactionChange(true, false, _txId));
    }

    void EndTran(bool commit)
    {
        if (!_inTx) throw new TSqlException(3902, $"The {(commit ? "COMMIT" : "ROLLBACK")} TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        if (commit && --_txDepth > 0) return;
        try { Exec(commit ? "COMMIT" : "ROLLBACK"); }
        catch (SqliteException) when (!commit && _db.Connection.IsAutocommit()) { } // SQLite already rolled back
        _inTx = false;
        _txDepth = 0;
        _out.Items.Add(new TransactionChange(false, commit, _txId));
    }

    // ---- running SQLite ----

    SqliteCommand Command(string sql)
    {
        var cmd = _db.Connection.CreateCommand();
        cmd.CommandText = sql;
        foreach (var (name, v) in _vars)
            if (v.Table == null) cmd.Parameters.AddWithValue(name.ToLowerInvariant(), v.Value ?? DBNull.Value);
        cmd.Parameters.AddWithValue("@__identity", LastIdentity == 0 ? DBNull.Value : LastIdentity);
        cmd.Parameters.AddWithValue("@__rowcount", _rowCount);
        cmd.Parameters.AddWithValue("@__trancount", _inTx ? _txDepth : 0);
        return cmd;
    }

    void Exec(string sql)
    {
        using var cmd = _db.Connection.CreateCommand();
        cmd.CommandText = sql;
        cmd.ExecuteNonQuery();
    }

    int NonQuery(string sql)
    {
        using var cmd = Command(sql);
        return cmd.ExecuteNonQuery();
    }

    object Scalar(string sql)
    {
        using var cmd = Command(sql);
        return cmd.ExecuteScalar() ?? DBNull.Value;
    }

    object Eval(List<Tok> expr)
    {
        var t = new Translator(this);
        return Scalar("SELECT " + t.Expression(expr, 0, expr.Count));
    }

    bool Truth(List<Tok> cond)
    {
        var t = new Translator(this);
        var v = Scalar("SELECT CASE WHEN " + t.Expression(cond, 0, cond.Count) + " THEN 1 ELSE 0 END");
        return Convert.ToInt64(v) == 1;
    }

    // ---- statements ----

    void Declare(List<Tok> toks)
    {
        foreach (var (a, b) in Translator.SplitTop(toks, 1, toks.Count))
        {
            if (toks[a].Kind != TK.Var) throw new TSqlException(102, $"Incorrect syntax near '{toks[a].Text}'.");
            string name = toks[a].Text;
            int i = a + 1;
            if (i < b && toks[i].Is("AS")) i++;
            if (i < b && toks[i].Is("TABLE"))
            {
                string temp = $"tv{_db.NextTempId()}_{name.TrimStart('@')}";
                var info = new TableInfo { Schema = "temp", Name = temp };
                var t = new Translator(this);
                string defs = t.ColumnDefs(toks, i + 1, b, info, out var triggers);
                Exec($"CREATE TEMP TABLE \"{temp}\" {defs}");
                foreach (var tr in triggers) Exec(tr);
                _db.Tables[temp] = info;
                _tempTables.Add(temp);
                _vars[name] = new Variable { Type = "table", Table = temp };
                continue;
            }
            int eq = i;
            int depth = 0;
            while (eq < b && !(depth == 0 && toks[eq].Kind == TK.Op && toks[eq].Text == "="))
            {
                if (toks[eq].Kind == TK.LP) depth++;
                else if (toks[eq].Kind == TK.RP) depth--;
                eq++;
            }
            string type = Translator.TypeText(toks, i, eq);
            var v = new Variable { Type = type };
            _vars[name] = v;
            if (eq < b) v.Value = Database.Cast(Eval(toks.GetRange(eq + 1, b - eq - 1)), type);
        }
    }

    void Set(List<Tok> toks)
    {
        if (toks.Count > 1 && toks[1].Kind == TK.Var)
        {
            var v = FindVar(toks[1].Text) ?? throw new TSqlException(137, $"Must declare the scalar variable \"{toks[1].Text}\".");
            var op = toks[2].Text;
            var expr = toks.GetRange(3, toks.Count - 3);
            if (op.Length == 2)
            {
                expr.Insert(0, new Tok(TK.LP, "("));
                expr.Add(new Tok(TK.RP, ")"));
                expr.InsertRange(0, new[] { toks[1], new Tok(TK.Op, op[..1]) });
            }
            v.Value = Database.Cast(Eval(expr), v.Type);
            return;
        }
        if (toks.Count > 2 && toks[1].Is("NOCOUNT")) _noCount = toks[2].Is("ON");
        // Other SET options (ANSI_NULLS, XACT_ABORT, IDENTITY_INSERT, TRANSACTION ISOLATION LEVEL ...) change nothing here.
    }

    void Select(List<Tok> toks)
    {
        var t = new Translator(this) { TrackSelectList = true };
        string sql = t.Statement(toks);
        if (t.Assignments.Count > 0)
        {
            using var cmd = Command(sql);
            using var r = cmd.ExecuteReader();
            while (r.Read())
                foreach (var (idx, name) in t.Assignments)
                {
                    var v = FindVar(name) ?? throw new TSqlException(137, $"Must declare the scalar variable \"{name}\".");
                    v.Value = Database.Cast(r.GetValue(idx), v.Type);
                }
            return;
        }
        Query(sql, t);
    }

    void Query(string sql, Translator t)
    {
        using var cmd = Command(sql);
        using var r = cmd.ExecuteReader();
        if (r.FieldCount == 0)
        {
            _rowCount = r.RecordsAffected;
            return;
        }
        var rs = ResultBuilder.Build(r, t, _db);
        _rowCount = rs.Rows.Count;
        _out.Items.Add(rs);
    }

    void Dml(string kind, List<Tok> toks)
    {
        var t = new Translator(this);
        string sql = kind switch
        {
            "INSERT" => t.Insert(toks),
            "UPDATE" => t.Update(toks),
            "DELETE" => t.Delete(toks),
            _ => t.Merge(toks),
        };
        using var cmd = Command(sql);
        int n;
        using (var r = cmd.ExecuteReader())
        {
            if (r.FieldCount > 0)
            {
                var rs = ResultBuilder.Build(r, t, _db);
                _out.Items.Add(rs);
            }
            while (r.NextResult()) { }
            n = r.RecordsAffected;
        }
        _rowCount = n;
        if (kind is "INSERT" or "MERGE" && n > 0)
        {
            using var id = _db.Connection.CreateCommand();
            id.CommandText = "SELECT last_insert_rowid()";
            LastIdentity = (long)id.ExecuteScalar();
        }
        if (!_noCount)
            _out.Items.Add(new RowCount(kind switch { "INSERT" => (ushort)0xC3, "DELETE" => (ushort)0xC4, "UPDATE" => (ushort)0xC5, _ => (ushort)0x117 }, n));
    }

    void Create(List<Tok> toks)
    {
        if (toks.Count < 3) throw new TSqlException(102, "Incorrect syntax near 'CREATE'.");
        if (toks[1].Is("SCHEMA"))
        {
            string name = toks[2].Text;
            if (_db.Schemas.Add(name)) Exec($"ATTACH DATABASE ':memory:' AS \"{name}\"");
            return;
        }
        if (toks[1].Is("TABLE"))
        {
            var t = new Translator(this);
            string target = t.TableName(toks, 2, out int i);
            var (schema, table) = Translator.SplitName(toks, 2);
            var info = new TableInfo { Schema = schema, Name = table };
            bool temp = table.StartsWith('#');
            int close = Translator.MatchParen(toks, i);
            string defs = t.ColumnDefs(toks, i, close + 1, info, out var triggers);
            Exec($"CREATE {(temp ? "TEMP " : "")}TABLE {target} {defs}");
            foreach (var tr in triggers) Exec(temp ? tr.Replace("CREATE TRIGGER", "CREATE TEMP TRIGGER") : tr);
            _db.Tables[Translator.Key(schema, table)] = info;
            return;
        }
        // Indexes, statistics and the like: nothing the queries need.
    }
}

static class SqliteConnectionExtensions
{
    /// <summary>True when no transaction is open on the connection.</summary>
    public static bool IsAutocommit(this SqliteConnection c) => SQLitePCL.raw.sqlite3_get_autocommit(c.Handle) != 0;
}

/// <summary>Turns a SQLite reader into a result set typed as SQL Server would type it.</summary>
static class ResultBuilder
{
    public static ResultSet Build(SqliteDataReader r, Translator t, Database db)
    {
        var rs = new ResultSet();
        int n = r.FieldCount;
        var decl = new string[n];
        for (int i = 0; i < n; i++)
        {
            string d = null;
            try { d = r.GetDataTypeName(i); } catch (InvalidOperationException) { }
            if (d is "INTEGER" or "REAL" or "TEXT" or "BLOB" or "") d = null;
            decl[i] = d;
        }
        while (r.Read())
        {
            var row = new object[n];
            for (int i = 0; i < n; i++) row[i] = r.IsDBNull(i) ? DBNull.Value : r.GetValue(i);
            rs.Rows.Add(row);
        }
        for (int i = 0; i < n; i++)
        {
            string name = r.GetName(i);
            // An expression without an alias has no name in SQL Server.
            if (name.Contains('(') || name.Contains('"') || name.StartsWith('@') || name.Contains('\'') || double.TryParse(name, out _)) name = "";
            string type = t.Hints.TryGetValue(i, out var h) ? h : decl[i] ?? (t.NamedHints.TryGetValue(name, out var nh) ? nh : null);
            if (type != null && type.EndsWith("_real", StringComparison.OrdinalIgnoreCase)) type = type[..^5];
            if (type != null && Database.BaseType(type) is "decimal" or "numeric" && !type.Contains(','))
                type = db.ColumnType(name) is string full && full.Contains(',') ? full : null;
            var col = type != null ? FromType(type, rs.Rows, i) : Infer(rs.Rows, i);
            col.Name = name;
            rs.Columns.Add(col);
            for (int k = 0; k < rs.Rows.Count; k++) rs.Rows[k][i] = ToClr(rs.Rows[k][i], col);
        }
        return rs;
    }

    static Column FromType(string type, List<object[]> rows, int i)
    {
        string bt = Database.BaseType(type);
        var c = new Column();
        switch (bt)
        {
            case "int": c.Type = ColType.Int; break;
            case "bigint": c.Type = ColType.BigInt; break;
            case "smallint": c.Type = ColType.SmallInt; break;
            case "tinyint": c.Type = ColType.TinyInt; break;
            case "bit": c.Type = ColType.Bit; break;
            case "float": case "real": c.Type = ColType.Float; break;
            case "money": case "smallmoney": c.Type = ColType.Money; break;
            case "decimal": case "numeric":
            {
                c.Type = ColType.Decimal;
                var m = System.Text.RegularExpressions.Regex.Match(type, @"\(\s*(\d+)\s*(?:,\s*(\d+)\s*)?\)");
                if (m.Success)
                {
                    c.Precision = byte.Parse(m.Groups[1].Value);
                    c.Scale = m.Groups[2].Success ? byte.Parse(m.Groups[2].Value) : (byte)0;
                }
                else c.Precision = 18;
                break;
            }
            case "uniqueidentifier": c.Type = ColType.Guid; break;
            case "datetime": case "smalldatetime": c.Type = ColType.DateTime; break;
            case "datetime2": case "datetimeoffset": c.Type = ColType.DateTime2; break;
            case "date": c.Type = ColType.Date; break;
            case "varbinary": case "binary": case "image": case "rowversion": case "timestamp": c.Type = ColType.VarBinaryMax; break;
            default:
                return Infer(rows, i);
        }
        return c;
    }

    static Column Infer(List<object[]> rows, int i)
    {
        bool anyText = false, anyReal = false, anyBlob = false, anyInt = false, big = false, longText = false;
        int scale = 0;
        foreach (var row in rows)
        {
            switch (row[i])
            {
                case string s: anyText = true; if (s.Length > 4000) longText = true; break;
                case double d:
                {
                    anyReal = true;
                    var txt = ((decimal)d).ToString(CultureInfo.InvariantCulture);
                    int dot = txt.IndexOf('.');
                    if (dot >= 0) scale = Math.Max(scale, Math.Min(10, txt.Length - dot - 1));
                    break;
                }
                case long l: anyInt = true; if (l > int.MaxValue || l < int.MinValue) big = true; break;
                case byte[]: anyBlob = true; break;
            }
        }
        if (anyText) return new Column { Type = longText ? ColType.NVarCharMax : ColType.NVarChar };
        if (anyBlob) return new Column { Type = ColType.VarBinaryMax };
        if (anyReal) return new Column { Type = ColType.Decimal, Precision = 38, Scale = (byte)scale };
        if (anyInt) return new Column { Type = big ? ColType.BigInt : ColType.Int };
        return new Column { Type = ColType.NVarChar };
    }

    static object ToClr(object v, Column c)
    {
        if (v == null || v is DBNull) return DBNull.Value;
        var inv = CultureInfo.InvariantCulture;
        switch (c.Type)
        {
            case ColType.Int: case ColType.BigInt: case ColType.SmallInt: case ColType.TinyInt:
                return Convert.ToInt64(Database.Cast(v, "bigint"), inv);
            case ColType.Bit: return Convert.ToInt64(Database.Cast(v, "bit"), inv) != 0;
            case ColType.Float: return Convert.ToDouble(v is string s1 ? double.Parse(s1, inv) : v, inv);
            case ColType.Money: case ColType.Decimal: return v is string s2 ? decimal.Parse(s2, NumberStyles.Float, inv) : Convert.ToDecimal(v, inv);
            case ColType.Guid: return v is byte[] g ? new Guid(g) : Guid.Parse(Convert.ToString(v, inv));
            case ColType.DateTime: case ColType.DateTime2: case ColType.Date: return Database.ParseDate(v);
            case ColType.VarBinaryMax: return v is byte[] b ? b : Encoding.Latin1.GetBytes(Convert.ToString(v, inv));
            default:
            {
                string s = v switch { byte[] b2 => Convert.ToHexString(b2), double d => d.ToString(inv), _ => Convert.ToString(v, inv) };
                if (c.Type == ColType.NVarChar && s.Length > 4000) c.Type = ColType.NVarCharMax;
                return s;
            }
        }
    }
}
