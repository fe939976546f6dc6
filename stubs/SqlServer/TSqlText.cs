// Stand-in for SQL Server's T-SQL parser: splits the batches the project sends into statements (with IF/ELSE,
// BEGIN/END blocks) over a token list, for Engine to run on SQLite.
using System.Text;

namespace Stubs.SqlServer;

public enum TK { Word, Ident, Var, Str, Num, Op, LP, RP, Comma, Semi, Dot }

public sealed class Tok
{
    public TK Kind;
    public string Text;      // Word: as written; Ident: name without brackets; Var: with @; Str: value
    public bool Unicode;     // N'...'
    public Tok(TK kind, string text, bool unicode = false) { Kind = kind; Text = text; Unicode = unicode; }
    public bool Is(string word) => Kind == TK.Word && Text.Equals(word, StringComparison.OrdinalIgnoreCase);
    public bool IsName => Kind == TK.Word || Kind == TK.Ident;
    public string Upper => Text.ToUpperInvariant();
    public override string ToString() => Kind == TK.Str ? "'" + Text + "'" : Text;
}

public sealed class Stmt
{
    public string Kind;                 // IF, WHILE, BLOCK, or the first keyword of a simple statement
    public List<Tok> Toks = new();      // simple statement tokens, or the condition
    public List<Stmt> Body = new();     // BLOCK
    public Stmt Then, Else;
}

public static class TSqlText
{
    public static List<Tok> Tokenize(string sql)
    {
        var list = new List<Tok>();
        int i = 0, n = sql.Length;
        while (i < n)
        {
            char c = sql[i];
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '-' && i + 1 < n && sql[i + 1] == '-') { while (i < n && sql[i] != '\n') i++; continue; }
            if (c == '/' && i + 1 < n && sql[i + 1] == '*')
            {
                int end = sql.IndexOf("*/", i + 2, StringComparison.Ordinal);
                i = end < 0 ? n : end + 2;
                continue;
            }
            bool unicode = false;
            if ((c == 'N' || c == 'n') && i + 1 < n && sql[i + 1] == '\'') { unicode = true; i++; c = '\''; }
            if (c == '\'')
            {
                var sb = new StringBuilder();
                i++;
                while (i < n)
                {
                    if (sql[i] == '\'')
                    {
                        if (i + 1 < n && sql[i + 1] == '\'') { sb.Append('\''); i += 2; continue; }
                        i++;
                        break;
                    }
                    sb.Append(sql[i++]);
                }
                list.Add(new Tok(TK.Str, sb.ToString(), unicode));
                continue;
            }
            if (c == '[' || c == '"')
            {
                char close = c == '[' ? ']' : '"';
                var sb = new StringBuilder();
                i++;
                while (i < n)
                {
                    if (sql[i] == close)
                    {
                        if (i + 1 < n && sql[i + 1] == close) { sb.Append(close); i += 2; continue; }
                        i++;
                        break;
                    }
                    sb.Append(sql[i++]);
                }
                list.Add(new Tok(TK.Ident, sb.ToString()));
                continue;
            }
            if (c == '@' || c == '#' || char.IsLetter(c) || c == '_')
            {
                int start = i;
                i++;
                while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '@' || sql[i] == '#' || sql[i] == '$')) i++;
                string word = sql[start..i];
                list.Add(new Tok(c == '@' ? TK.Var : c == '#' ? TK.Ident : TK.Word, word));
                continue;
            }
            if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(sql[i + 1])))
            {
                int start = i;
                if (c == '0' && i + 1 < n && (sql[i + 1] == 'x' || sql[i + 1] == 'X'))
                {
                    i += 2;
                    while (i < n && Uri.IsHexDigit(sql[i])) i++;
                }
                else
                {
                    while (i < n && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
                    if (i < n && (sql[i] == 'e' || sql[i] == 'E') && i + 1 < n && (char.IsDigit(sql[i + 1]) || sql[i + 1] == '-' || sql[i + 1] == '+'))
                    {
                        i += 2;
                        while (i < n && char.IsDigit(sql[i])) i++;
                    }
                }
                list.Add(new Tok(TK.Num, sql[start..i]));
                continue;
            }
            switch (c)
            {
                case '(': list.Add(new Tok(TK.LP, "(")); i++; continue;
                case ')': list.Add(new Tok(TK.RP, ")")); i++; continue;
                case ',': list.Add(new Tok(TK.Comma, ",")); i++; continue;
                case ';': list.Add(new Tok(TK.Semi, ";")); i++; continue;
                case '.': list.Add(new Tok(TK.Dot, ".")); i++; continue;
            }
            string two = i + 1 < n ? sql.Substring(i, 2) : "";
            if (two is "<=" or ">=" or "<>" or "!=" or "!<" or "!>" or "+=" or "-=" or "*=" or "/=" or "||")
            {
                list.Add(new Tok(TK.Op, two));
                i += 2;
                continue;
            }
            list.Add(new Tok(TK.Op, c.ToString()));
            i++;
        }
        return list;
    }

    static readonly HashSet<string> Starters = new(StringComparer.OrdinalIgnoreCase)
    {
        "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "ELSE", "BEGIN", "END", "WHILE", "CREATE",
        "DROP", "ALTER", "MERGE", "EXEC", "EXECUTE", "PRINT", "RETURN", "COMMIT", "ROLLBACK", "TRUNCATE", "USE", "GO",
    };

    public static List<Stmt> Parse(List<Tok> toks)
    {
        int i = 0;
        var list = new List<Stmt>();
        while (i < toks.Count)
        {
            var s = ParseOne(toks, ref i);
            if (s == null)
            {
                if (i < toks.Count) throw new TSqlException(102, $"Incorrect syntax near '{toks[i].Text}'.");
                break;
            }
            list.Add(s);
        }
        return list;
    }

    static Stmt ParseOne(List<Tok> toks, ref int i)
    {
        while (i < toks.Count && toks[i].Kind == TK.Semi) i++;
        if (i >= toks.Count) return null;
        var t = toks[i];
        if (t.Is("END") || t.Is("ELSE")) return null;
        if (t.Is("IF") || t.Is("WHILE"))
        {
            var s = new Stmt { Kind = t.Upper };
            i++;
            s.Toks = ReadUntilStarter(toks, ref i, "IF");
            s.Then = ParseOne(toks, ref i) ?? throw new TSqlException(102, "Incorrect syntax near the end of the IF.");
            int save = i;
            while (i < toks.Count && toks[i].Kind == TK.Semi) i++;
            if (s.Kind == "IF" && i < toks.Count && toks[i].Is("ELSE"))
            {
                i++;
                s.Else = ParseOne(toks, ref i);
            }
            else i = save;
            return s;
        }
        if (t.Is("BEGIN"))
        {
            var next = i + 1 < toks.Count ? toks[i + 1] : null;
            if (next != null && (next.Is("TRAN") || next.Is("TRANSACTION")))
            {
                var s = new Stmt { Kind = "BEGIN TRAN" };
                i += 2;
                if (i < toks.Count && (toks[i].Kind == TK.Ident || (toks[i].Kind == TK.Word && !Starters.Contains(toks[i].Text)))) i++;
                return s;
            }
            bool tryBlock = next != null && (next.Is("TRY") || next.Is("CATCH"));
            var block = new Stmt { Kind = tryBlock ? "BEGIN " + next.Upper : "BLOCK" };
            i += tryBlock ? 2 : 1;
            while (true)
            {
                var inner = ParseOne(toks, ref i);
                if (inner == null) break;
                block.Body.Add(inner);
            }
            if (i < toks.Count && toks[i].Is("END"))
            {
                i++;
                if (tryBlock && i < toks.Count && (toks[i].Is("TRY") || toks[i].Is("CATCH"))) i++;
            }
            return block;
        }
        var simple = new Stmt { Kind = t.Kind == TK.Word ? t.Upper : "?" };
        if (simple.Kind == "WITH") simple.Kind = "SELECT"; // a CTE; its main statement decides below
        int start = i;
        i++;
        simple.Toks = ReadSimple(toks, start, ref i, t.Upper);
        if (t.Is("WITH"))
        {
            // The statement after the CTE list names the kind.
            int depth = 0;
            for (int k = 1; k < simple.Toks.Count; k++)
            {
                var x = simple.Toks[k];
                if (x.Kind == TK.LP) depth++;
                else if (x.Kind == TK.RP) depth--;
                else if (depth == 0 && x.Kind == TK.Word && x.Upper is "SELECT" or "INSERT" or "UPDATE" or "DELETE") { simple.Kind = x.Upper; break; }
            }
        }
        return simple;
    }

    static List<Tok> ReadUntilStarter(List<Tok> toks, ref int i, string kind)
    {
        var list = new List<Tok>();
        int depth = 0;
        while (i < toks.Count)
        {
            var t = toks[i];
            if (t.Kind == TK.LP) depth++;
            else if (t.Kind == TK.RP) depth--;
            else if (depth == 0 && t.Kind == TK.Word && Starters.Contains(t.Text) && list.Count > 0) break;
            list.Add(t);
            i++;
        }
        return list;
    }

    static bool IsCteStart(List<Tok> toks, int j) =>
        toks[j].Is("WITH") && j + 2 < toks.Count && toks[j + 1].IsName && (toks[j + 2].Is("AS") || toks[j + 2].Kind == TK.LP);

    static List<Tok> ReadSimple(List<Tok> toks, int start, ref int i, string kind)
    {
        int depth = 0, caseDepth = 0;
        bool sawSet = false, sawBody = false, sawMain = false;
        while (i < toks.Count)
        {
            var t = toks[i];
            if (t.Kind == TK.LP) { depth++; i++; continue; }
            if (t.Kind == TK.RP) { depth--; i++; continue; }
            if (depth > 0) { i++; continue; }
            if (t.Kind == TK.Semi) break;
            if (t.Kind == TK.Word)
            {
                string w = t.Upper;
                if (w == "CASE") { caseDepth++; i++; continue; }
                if (w == "END" && caseDepth > 0) { caseDepth--; i++; continue; }
                if (w == "ELSE" && caseDepth > 0) { i++; continue; }
                bool starter = Starters.Contains(w) || IsCteStart(toks, i);
                if (starter && kind != "MERGE")
                {
                    var prev = i > start ? toks[i - 1] : null;
                    bool absorbed = false;
                    if (w == "SELECT" && prev != null && (prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT"))) absorbed = true;
                    else if (w == "SELECT" && kind == "INSERT" && !sawBody) absorbed = sawBody = true;
                    else if (kind == "WITH" && !sawMain && w is "SELECT" or "INSERT" or "UPDATE" or "DELETE")
                    {
                        absorbed = sawMain = true;
                        if (w == "INSERT") kind = "INSERT";
                        else if (w == "UPDATE") kind = "UPDATE";
                    }
                    else if (w == "SET" && kind == "UPDATE" && !sawSet) absorbed = sawSet = true;
                    if (!absorbed) break;
                }
                if (kind == "INSERT" && w == "VALUES") sawBody = true;
            }
            i++;
        }
        var list = toks.GetRange(start, i - start);
        if (i < toks.Count && toks[i].Kind == TK.Semi) i++;
        return list;
    }

    /// <summary>Splits a script on lines holding only GO.</summary>
    public static IEnumerable<string> SplitGo(string script)
    {
        var sb = new StringBuilder();
        foreach (var line in script.Split('\n'))
        {
            if (line.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase))
            {
                yield return sb.ToString();
                sb.Clear();
            }
            else sb.Append(line).Append('\n');
        }
        if (sb.Length > 0) yield return sb.ToString();
    }
}

public sealed class TSqlException : Exception
{
    public int Number { get; }
    public TSqlException(int number, string message) : base(message) { Number = number; }
}
