// Stands in for SQL Server's T-SQL parser: splits a batch into statements (IF/BEGIN/END blocks
// included) and rewrites each statement for PostgreSQL. Only the T-SQL that the project's code and
// Mono's LINQ to SQL send is handled: [brackets], dbo., N'', TOP (n), DELETE TOP, UPDATE/DELETE
// with FROM/JOIN, CONVERT/CAST types, DATEADD/DATEDIFF/DATEPART, ISNULL, COUNT (int), SUM/AVG,
// LIKE (case-insensitive, its left side as text), table hints, NEXT VALUE FOR, @@IDENTITY/@@ROWCOUNT and @variables.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace SqlServerStandIn
{
    enum K { Word, Quoted, Str, Num, Var, Op }

    sealed class Tok
    {
        public K Kind; public string Text;
        public Tok(K k, string t) { Kind = k; Text = t; }
        public bool Is(string w) => (Kind == K.Word) && string.Equals(Text, w, StringComparison.OrdinalIgnoreCase);
        public bool IsOp(string o) => Kind == K.Op && Text == o;
        public bool IsName => Kind == K.Word || Kind == K.Quoted;
        public override string ToString() => Text;
    }

    sealed class Stmt
    {
        public List<Tok> T;                 // a simple statement, or the IF condition
        public List<Stmt> Then, Else;       // IF / BEGIN...END block (Then only)
        public bool IsIf, IsBlock;
    }

    static class Translator
    {
        // ---------------------------------------------------------------- tokenizer
        public static List<Tok> Tokenize(string s)
        {
            var r = new List<Tok>(); int i = 0, n = s.Length;
            while (i < n)
            {
                char c = s[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; continue; }
                if (c == '/' && i + 1 < n && s[i + 1] == '*')
                {
                    int depth = 0;
                    do
                    {
                        if (s[i] == '/' && i + 1 < n && s[i + 1] == '*') { depth++; i += 2; }
                        else if (s[i] == '*' && i + 1 < n && s[i + 1] == '/') { depth--; i += 2; }
                        else i++;
                    } while (i < n && depth > 0);
                    continue;
                }
                if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\''))
                {
                    if (c != '\'') i++;
                    var sb = new StringBuilder(); i++;
                    while (i < n) { if (s[i] == '\'') { if (i + 1 < n && s[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; } sb.Append(s[i++]); }
                    r.Add(new Tok(K.Str, sb.ToString())); continue;
                }
                if (c == '[' || c == '"')
                {
                    // A double quote always opens a quoted name here; SQL Server does this only
                    // with QUOTED_IDENTIFIER ON, and with it OFF "..." is a string literal.
                    char close = c == '[' ? ']' : '"'; var sb = new StringBuilder(); i++;
                    while (i < n) { if (s[i] == close) { if (i + 1 < n && s[i + 1] == close) { sb.Append(close); i += 2; continue; } i++; break; } sb.Append(s[i++]); }
                    r.Add(new Tok(K.Quoted, sb.ToString())); continue;
                }
                if (c == '@')
                {
                    int st = i; i++; if (i < n && s[i] == '@') i++;
                    while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '#' || s[i] == '$' || s[i] == '@')) i++;
                    r.Add(new Tok(K.Var, s.Substring(st + 1, i - st - 1))); continue;
                }
                if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
                {
                    int st = i;
                    if (c == '0' && i + 1 < n && (s[i + 1] == 'x' || s[i + 1] == 'X')) { i += 2; while (i < n && Uri.IsHexDigit(s[i])) i++; }
                    else
                    {
                        while (i < n && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                        if (i < n && (s[i] == 'e' || s[i] == 'E') && i + 1 < n && (char.IsDigit(s[i + 1]) || s[i + 1] == '-' || s[i + 1] == '+')) { i += 2; while (i < n && char.IsDigit(s[i])) i++; }
                    }
                    r.Add(new Tok(K.Num, s.Substring(st, i - st))); continue;
                }
                if (char.IsLetter(c) || c == '_' || c == '#')
                {
                    int st = i;
                    while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '#' || s[i] == '$' || s[i] == '@')) i++;
                    r.Add(new Tok(K.Word, s.Substring(st, i - st))); continue;
                }
                if (i + 1 < n)
                {
                    string two = s.Substring(i, 2);
                    if (two == "<=" || two == ">=" || two == "<>" || two == "!=" || two == "!<" || two == "!>" || two == "+=" || two == "-=" || two == "::")
                    { r.Add(new Tok(K.Op, two == "!<" ? ">=" : two == "!>" ? "<=" : two)); i += 2; continue; }
                }
                r.Add(new Tok(K.Op, c.ToString())); i++;
            }
            return r;
        }

        // ---------------------------------------------------------------- statements
        static readonly HashSet<string> StartWords = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        { "SELECT", "INSERT", "UPDATE", "DELETE", "IF", "ELSE", "BEGIN", "END", "DECLARE", "SET", "EXEC", "EXECUTE",
          "RETURN", "WHILE", "COMMIT", "ROLLBACK", "TRUNCATE", "CREATE", "DROP", "ALTER", "PRINT", "RAISERROR", "MERGE", "SAVE" };

        public static List<Stmt> Parse(List<Tok> t)
        {
            int i = 0; return ParseList(t, ref i, false);
        }

        static List<Stmt> ParseList(List<Tok> t, ref int i, bool untilEnd)
        {
            var list = new List<Stmt>();
            while (i < t.Count)
            {
                if (t[i].IsOp(";")) { i++; continue; }
                if (untilEnd && t[i].Is("END")) { i++; return list; }
                list.Add(ParseOne(t, ref i));
            }
            return list;
        }

        static bool IsTran(List<Tok> t, int i) => i + 1 < t.Count && (t[i + 1].Is("TRAN") || t[i + 1].Is("TRANSACTION"));

        static Stmt ParseOne(List<Tok> t, ref int i)
        {
            if (t[i].Is("IF"))
            {
                int st = ++i, depth = 0;
                while (i < t.Count)
                {
                    if (t[i].IsOp("(")) depth++;
                    else if (t[i].IsOp(")")) depth--;
                    else if (depth == 0 && t[i].Kind == K.Word && StartWords.Contains(t[i].Text) && i > st) break;
                    i++;
                }
                var s = new Stmt { IsIf = true, T = t.GetRange(st, i - st) };
                s.Then = new List<Stmt> { ParseOne(t, ref i) };
                while (i < t.Count && t[i].IsOp(";")) i++;
                if (i < t.Count && t[i].Is("ELSE")) { i++; s.Else = new List<Stmt> { ParseOne(t, ref i) }; }
                return s;
            }
            if (t[i].Is("BEGIN") && !IsTran(t, i))
            {
                i++;
                return new Stmt { IsBlock = true, Then = ParseList(t, ref i, true) };
            }
            int start = i, d = 0, caseDepth = 0;
            string first = t[i].Text.ToUpperInvariant();
            bool ddl = first == "CREATE" || first == "ALTER";
            bool needSet = first == "UPDATE", insertOpen = first == "INSERT";
            i++;
            if (first == "BEGIN" || first == "COMMIT" || first == "ROLLBACK" || first == "SAVE")
            {
                while (i < t.Count && (t[i].Is("TRAN") || t[i].Is("TRANSACTION") || (t[i].Kind == K.Word && !StartWords.Contains(t[i].Text)))) i++;
                return new Stmt { T = t.GetRange(start, i - start) };
            }
            for (; i < t.Count; i++)
            {
                var k = t[i];
                if (k.IsOp("(")) { d++; continue; }
                if (k.IsOp(")")) { d--; continue; }
                if (d > 0) continue;
                if (k.IsOp(";")) break;
                if (k.Kind != K.Word) continue;
                if (k.Is("CASE")) { caseDepth++; continue; }
                if (k.Is("END") && caseDepth > 0) { caseDepth--; continue; }
                if (caseDepth > 0 || ddl || !StartWords.Contains(k.Text)) { if (k.Is("VALUES")) insertOpen = false; continue; }
                var prev = t[i - 1];
                if (k.Is("SELECT") && (prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT") || insertOpen)) { insertOpen = false; continue; }
                if (k.Is("SET") && needSet) { needSet = false; continue; }
                if (k.Is("EXEC") && insertOpen) continue;
                break;
            }
            return new Stmt { T = t.GetRange(start, i - start) };
        }

        // ---------------------------------------------------------------- translation
        static int Close(List<Tok> t, int open)
        {
            int d = 0;
            for (int i = open; i < t.Count; i++)
            {
                if (t[i].IsOp("(")) d++;
                else if (t[i].IsOp(")") && --d == 0) return i;
            }
            throw new FormatException("unbalanced parentheses");
        }

        static int FindTop(List<Tok> t, int from, int to, Func<Tok, bool> pred)
        {
            int d = 0;
            for (int i = from; i < to; i++)
            {
                if (t[i].IsOp("(")) d++;
                else if (t[i].IsOp(")")) d--;
                else if (d == 0 && pred(t[i])) return i;
            }
            return -1;
        }

        static Tok W(string s) => new Tok(K.Word, s);
        static Tok O(string s) => new Tok(K.Op, s);

        static readonly HashSet<string> Hints = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        { "NOLOCK", "XLOCK", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "READPAST", "PAGLOCK", "TABLOCK", "TABLOCKX", "READUNCOMMITTED", "READCOMMITTED", "NOWAIT", "SERIALIZABLE", "REPEATABLEREAD" };

        /// <summary>Maps a T-SQL type (tokens) to a PostgreSQL type name.</summary>
        public static string MapType(List<Tok> t)
        {
            if (t.Count == 0) return "text";
            string name = t[0].Text.ToLowerInvariant();
            string args = t.Count > 1 && t[1].IsOp("(") ? string.Concat(t.Skip(1).Select(x => x.Text)) : "";
            bool max = args.Equals("(max)", StringComparison.OrdinalIgnoreCase);
            switch (name)
            {
                case "bit": return "boolean";
                case "tinyint": return "smallint";
                // smalldatetime and datetime both become timestamp with its full fractional
                // seconds, whereas SQL Server stores smalldatetime to the minute and datetime to
                // steps of about 3 milliseconds.
                case "datetime": case "smalldatetime": case "datetime2": return "timestamp";
                case "datetimeoffset": return "timestamptz";
                case "money": case "smallmoney": return "numeric(19,4)";
                case "nvarchar": case "varchar": case "sysname": return max || args == "" ? "varchar" : "varchar" + args;
                case "nchar": case "char": return max ? "text" : "char" + args;
                case "ntext": case "text": case "sql_variant": return "text";
                case "uniqueidentifier": return "uuid";
                case "varbinary": case "binary": case "image": return "bytea";
                // Any float(n) argument is dropped and the result is always double precision; SQL
                // Server makes float(1) to float(24) a 4-byte real.
                case "float": return "double precision";
                default: return name + args;
            }
        }

        /// <summary>Rewrites one simple statement for PostgreSQL. varRef turns a @variable into a
        /// placeholder; spellings collects the code's spelling of every identifier.</summary>
        public static string Translate(List<Tok> src, Func<string, string> varRef, Dictionary<string, string> spellings)
        {
            var t = new List<Tok>();
            for (int i = 0; i < src.Count; i++)
            {
                var k = src[i];
                // dbo. and database.dbo. prefixes
                if (k.IsName && i + 1 < src.Count && src[i + 1].IsOp(".") && k.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase)) { i++; continue; }
                if (k.IsName && i + 2 < src.Count && src[i + 1].IsOp(".") && src[i + 2].IsOp(".")) { i += 2; continue; }
                if (k.IsName && spellings != null) spellings.TryAdd(k.Text.ToLowerInvariant(), k.Text);
                t.Add(k.Kind == K.Word && PgReserved.Contains(k.Text) && !Paging(src, i) ? new Tok(K.Quoted, k.Text) : k);
            }
            StatementRewrites(t);
            UnionOrderBy(t);
            ExpressionRewrites(t);
            return Emit(t, varRef);
        }

        // Words PostgreSQL 15 reserves (pg_get_keywords() catcode R and T) that T-SQL does not reserve nor use itself
        // (CAST, USING, ISNULL, BINARY): where the T-SQL names something with one (a derived table "Both") it goes quoted
        static readonly HashSet<string> PgReserved = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        { "ANALYSE", "ANALYZE", "ARRAY", "ASYMMETRIC", "BOTH", "CURRENT_CATALOG", "CURRENT_ROLE", "DEFERRABLE", "DO", "FALSE", "INITIALLY",
          "LATERAL", "LEADING", "LIMIT", "LOCALTIME", "LOCALTIMESTAMP", "OFFSET", "ONLY", "PLACING", "RETURNING", "SYMMETRIC", "TRAILING",
          "TRUE", "VARIADIC", "WINDOW", "COLLATION", "CONCURRENTLY", "CURRENT_SCHEMA", "FREEZE", "ILIKE", "NATURAL", "NOTNULL", "OVERLAPS",
          "SIMILAR", "VERBOSE" };

        // ORDER BY ... OFFSET n ROWS FETCH NEXT n ROWS ONLY: T-SQL's own OFFSET and ONLY, which PostgreSQL takes as they are
        static bool Paging(List<Tok> t, int i) => t[i].Is("ONLY") ? i > 0 && (t[i - 1].Is("ROWS") || t[i - 1].Is("ROW"))
            : t[i].Is("OFFSET") && i + 2 < t.Count && (t[i + 1].IsOp("(") ? Close(t, i + 1) + 1 : i + 2) is var r && r < t.Count && (t[r].Is("ROWS") || t[r].Is("ROW"));

        static void StatementRewrites(List<Tok> t)
        {
            if (t.Count == 0) return;
            // DELETE TOP (n) FROM x WHERE c  ->  DELETE FROM x WHERE ctid IN (SELECT ctid FROM x WHERE c LIMIT n)
            if (t[0].Is("DELETE") && t.Count > 2 && t[1].Is("TOP"))
            {
                int e = t[2].IsOp("(") ? Close(t, 2) : 2;
                var lim = t.GetRange(2, e - 1);
                t.RemoveRange(1, e);
                int f = t[1].Is("FROM") ? 2 : 1;
                var tbl = t[f];
                int w = FindTop(t, f, t.Count, x => x.Is("WHERE"));
                var wc = w < 0 ? new List<Tok>() : t.GetRange(w, t.Count - w);
                t.RemoveRange(f + 1, t.Count - f - 1);
                t.Insert(1, W("FROM")); if (f == 2) t.RemoveAt(2);
                t.AddRange(new[] { W("WHERE"), W("ctid"), W("IN"), O("("), W("SELECT"), W("ctid"), W("FROM"), tbl });
                t.AddRange(wc); t.Add(W("LIMIT")); t.AddRange(lim); t.Add(O(")"));
                return;
            }
            // UPDATE x SET ... FROM <from> [WHERE c]  and  DELETE [FROM] x FROM <from> [WHERE c]
            bool upd = t[0].Is("UPDATE"), del = t[0].Is("DELETE");
            if (!upd && !del) return;
            int tgt = del && t[1].Is("FROM") ? 2 : 1;
            if (tgt + 1 >= t.Count) return;
            int from = FindTop(t, tgt + 1, t.Count, x => x.Is("FROM"));
            if (from < 0) return;
            int where = FindTop(t, from, t.Count, x => x.Is("WHERE"));
            int fromEnd = where < 0 ? t.Count : where;
            var fromClause = t.GetRange(from + 1, fromEnd - from - 1);
            string target = t[tgt].Text;
            // find the target among the FROM tables: "<table> [AS] <alias>" where alias or table matches
            Tok table = null, alias = null;
            for (int i = 0; i < fromClause.Count; i++)
            {
                if (!fromClause[i].IsName) continue;
                if (i > 0 && fromClause[i - 1].IsOp(".")) continue;
                int a = i + 1; if (a < fromClause.Count && fromClause[a].Is("AS")) a++;
                Tok al = a < fromClause.Count && fromClause[a].IsName && !IsClauseWord(fromClause[a]) ? fromClause[a] : null;
                bool prevOk = i == 0 || fromClause[i - 1].Is("JOIN") || fromClause[i - 1].IsOp(",") || fromClause[i - 1].Is("FROM");
                if (!prevOk) continue;
                if (string.Equals(fromClause[i].Text, target, StringComparison.OrdinalIgnoreCase) || string.Equals(al?.Text, target, StringComparison.OrdinalIgnoreCase))
                { table = fromClause[i]; alias = al ?? fromClause[i]; break; }
            }
            if (table == null) return;
            // The FROM clause runs in a subquery, so unqualified names resolve among its tables alone
            // as SQL Server resolves them (beside a second copy of the target they are ambiguous):
            // UPDATE t AS tsql_target SET c = tsql_src.tsql_v1 FROM (SELECT alias.ctid AS tsql_ctid,
            // <expr> AS tsql_v1 FROM <from> WHERE c) AS tsql_src WHERE tsql_target.ctid = tsql_src.tsql_ctid.
            // Values that name no column stay in the SET, where they take the column's type.
            var sub = new List<Tok> { W("SELECT"), alias, O("."), W("ctid"), W("AS"), W("tsql_ctid") };
            var r = new List<Tok>();
            if (upd)
            {
                var set = t.GetRange(tgt + 1, from - tgt - 1);     // SET a = b, I.c = d
                r.Add(W("UPDATE")); r.Add(table); r.Add(W("AS")); r.Add(W("tsql_target")); r.Add(W("SET"));
                for (int s = 1, n = 0; s < set.Count; n++)
                {
                    int e = FindTop(set, s, set.Count, x => x.IsOp(",")); if (e < 0) e = set.Count;
                    int eq = FindTop(set, s, e, x => x.IsOp("="));
                    if (n > 0) r.Add(O(","));
                    r.Add(set[eq - 1]); r.Add(O("="));                 // SET targets are unqualified in PostgreSQL
                    var val = set.GetRange(eq + 1, e - eq - 1);
                    if (NamesColumn(val))
                    {
                        sub.Add(O(",")); sub.AddRange(val); sub.Add(W("AS")); sub.Add(W("tsql_v" + n));
                        r.Add(W("tsql_src")); r.Add(O(".")); r.Add(W("tsql_v" + n));
                    }
                    else r.AddRange(val);
                    s = e + 1;
                }
                sub.Add(W("FROM")); sub.AddRange(t.GetRange(from + 1, t.Count - from - 1));
                r.Add(W("FROM")); r.Add(O("(")); r.AddRange(sub); r.Add(O(")")); r.Add(W("AS")); r.Add(W("tsql_src"));
                r.AddRange(new[] { W("WHERE"), W("tsql_target"), O("."), W("ctid"), O("="), W("tsql_src"), O("."), W("tsql_ctid") });
            }
            else
            {
                sub.Add(W("FROM")); sub.AddRange(t.GetRange(from + 1, t.Count - from - 1));
                r.AddRange(new[] { W("DELETE"), W("FROM"), table, W("AS"), W("tsql_target"), W("WHERE"), W("tsql_target"), O("."), W("ctid"), W("IN"), O("(") });
                r.AddRange(sub); r.Add(O(")"));
            }
            t.Clear(); t.AddRange(r);
        }

        static bool SetOp(Tok x) => x.Is("UNION") || x.Is("EXCEPT") || x.Is("INTERSECT");

        // SELECT a.x AS y ... UNION SELECT ... ORDER BY a.x: SQL Server finds a.x among the first select's
        // columns; PostgreSQL sorts a union by its output names, so a.x becomes y (or x). So does an
        // ORDER BY item that is one of the first select's expressions (f(a.x) AS y).
        static void UnionOrderBy(List<Tok> t)
        {
            int u = FindTop(t, 0, t.Count, SetOp), sel = FindTop(t, 0, t.Count, x => x.Is("SELECT"));
            int ord = u < 0 ? -1 : FindTop(t, u, t.Count, x => x.Is("ORDER"));
            if (ord < 0 || sel < 0 || sel > u) return;
            int from = FindTop(t, sel + 1, u, x => x.Is("FROM")); if (from < 0) from = u;
            var names = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            for (int s = sel + 1; s < from;)
            {
                int e = FindTop(t, s, from, x => x.IsOp(",")); if (e < 0) e = from;
                int n = e - s;
                if (n == 5 && t[e - 2].Is("AS") && t[s + 1].IsOp(".")) names.TryAdd(t[s].Text + "." + t[s + 2].Text, t[e - 1].Text);
                else if (n == 3 && t[s + 1].IsOp(".")) names.TryAdd(t[s].Text + "." + t[s + 2].Text, t[s + 2].Text);
                else if (n > 3 && t[e - 2].Is("AS")) names.TryAdd(Text(t, s, n - 2), t[e - 1].Text);
                s = e + 1;
            }
            for (int i = ord + 2; i + 2 < t.Count; i++)
            {
                int e = FindTop(t, i, t.Count, x => x.IsOp(",") || x.Is("ASC") || x.Is("DESC")); if (e < 0) e = t.Count;
                if ((t[i - 1].IsOp(",") || t[i - 1].Is("BY")) && e - i > 3 && names.TryGetValue(Text(t, i, e - i), out var y))
                {
                    t.RemoveRange(i, e - i); t.Insert(i, new Tok(K.Quoted, y));
                }
                else if (t[i].IsName && t[i + 1].IsOp(".") && t[i + 2].IsName && (t[i - 1].IsOp(",") || t[i - 1].Is("BY")))
                {
                    var col = names.TryGetValue(t[i].Text + "." + t[i + 2].Text, out var a) ? a : t[i + 2].Text;
                    t.RemoveRange(i, 3); t.Insert(i, new Tok(K.Quoted, col));
                }
            }
        }

        static string Text(List<Tok> t, int from, int n) => string.Join(" ", t.GetRange(from, n).Select(k => k.Text));

        static readonly HashSet<string> Keywords = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        { "NULL", "CASE", "WHEN", "THEN", "ELSE", "END", "AND", "OR", "NOT", "IS", "IN", "AS", "LIKE", "BETWEEN" };

        // whether an expression reads a column: a [name], a.b, or a word that is no keyword, function or type
        static bool NamesColumn(List<Tok> e) => e.Where((k, i) => k.Kind == K.Quoted || (k.Kind == K.Word && !Keywords.Contains(k.Text)
            && !(i + 1 < e.Count && e[i + 1].IsOp("(")) && !(i > 0 && e[i - 1].Is("AS")))).Any();

        static bool IsClauseWord(Tok k) => k.Kind == K.Word && (k.Is("INNER") || k.Is("LEFT") || k.Is("RIGHT") || k.Is("FULL") || k.Is("JOIN") || k.Is("ON") || k.Is("WHERE") || k.Is("CROSS") || k.Is("OUTER") || k.Is("WITH") || k.Is("GROUP") || k.Is("ORDER"));

        static void ExpressionRewrites(List<Tok> t)
        {
            for (int i = 0; i < t.Count; i++)
            {
                var k = t[i];
                bool call = i + 1 < t.Count && t[i + 1].IsOp("(") && k.Kind == K.Word;
                if (call && k.Is("CONVERT"))
                {
                    int c = Close(t, i + 1);
                    int comma = FindTop(t, i + 2, c, x => x.IsOp(","));
                    // The optional third CONVERT argument, the style, is skipped and never reaches
                    // the CAST; SQL Server uses it to pick the date or number format when
                    // converting to or from strings.
                    int comma2 = FindTop(t, comma + 1, c, x => x.IsOp(","));
                    var type = MapType(t.GetRange(i + 2, comma - i - 2));
                    var expr = t.GetRange(comma + 1, (comma2 < 0 ? c : comma2) - comma - 1);
                    t.RemoveRange(i, c - i + 1);
                    var r = new List<Tok> { W("CAST"), O("(") }; r.AddRange(expr); r.Add(W("AS")); r.Add(W(type)); r.Add(O(")"));
                    t.InsertRange(i, r);
                    continue;
                }
                if (call && k.Is("CAST"))
                {
                    int c = Close(t, i + 1);
                    int a = -1, d = 0;
                    for (int j = i + 1; j < c; j++) { if (t[j].IsOp("(")) d++; else if (t[j].IsOp(")")) d--; else if (d == 1 && t[j].Is("AS")) a = j; }
                    if (a > 0)
                    {
                        var type = MapType(t.GetRange(a + 1, c - a - 1));
                        t.RemoveRange(a + 1, c - a - 1); t.Insert(a + 1, W(type));
                    }
                    continue;
                }
                if (call && (k.Is("DATEADD") || k.Is("DATEDIFF") || k.Is("DATEPART") || k.Is("DATENAME")) && i + 2 < t.Count && t[i + 2].IsName)
                { t[i] = W(k.Text.ToLowerInvariant() == "datename" ? "datepart" : k.Text.ToLowerInvariant()); t[i + 2] = new Tok(K.Str, t[i + 2].Text); continue; }
                if (call && k.Is("COUNT"))
                {
                    int c = Close(t, i + 1);
                    if (c + 2 < t.Count && t[c + 1].Is("OVER") && t[c + 2].IsOp("(")) c = Close(t, c + 2);
                    t.Insert(c + 1, O(")")); t.Insert(c + 1, W("int")); t.Insert(c + 1, W("AS"));
                    t.Insert(i, O("(")); t.Insert(i, W("CAST"));
                    i += 2; t[i] = W("count"); continue;
                }
                if (call && k.Is("COUNT_BIG")) { t[i] = W("count"); continue; }
                if (call && (k.Is("ISNULL") || k.Is("COALESCE")))
                {
                    // (x, 0|1) where x may be a bit (boolean) column, which PostgreSQL won't mix with an
                    // integer: ISNULL takes x's type ('0' becomes it), COALESCE int's (tsql_bitnum, compat.sql)
                    int c = Close(t, i + 1), comma = FindTop(t, i + 2, c, x => x.IsOp(","));
                    if (comma > 0 && comma + 2 == c && t[c - 1].Kind == K.Num && (t[c - 1].Text == "0" || t[c - 1].Text == "1"))
                    {
                        if (k.Is("ISNULL")) t[c - 1] = new Tok(K.Str, t[c - 1].Text);
                        else { t.Insert(comma, O(")")); t.Insert(i + 2, O("(")); t.Insert(i + 2, W("tsql_bitnum")); }
                    }
                    t[i] = W("coalesce"); continue;
                }
                if (k.Is("CASE")) BitCaseResults(t, i);
                if (call && k.Is("SUM")) { t[i] = W("tsum"); continue; }
                if (call && k.Is("AVG")) { t[i] = W("tavg"); continue; }
                if (call && k.Is("NEWID")) { t[i] = W("gen_random_uuid"); continue; }
                if (k.Is("LIKE"))
                {
                    // SQL Server converts a number on the left of LIKE to a string; PostgreSQL's LIKE takes text only
                    int left = i > 0 && t[i - 1].Is("NOT") ? i - 1 : i;
                    // LIKE is always made case-insensitive here; in SQL Server whether LIKE
                    // ignores case depends on the collation of the compared text.
                    t[i] = W("ILIKE");
                    if (left > 0) { t.Insert(left, W("text")); t.Insert(left, O("::")); i += 2; }
                    continue;
                }
                if (k.Kind == K.Var && k.Text.Equals("@IDENTITY", StringComparison.OrdinalIgnoreCase))
                { t[i] = W("scope_identity"); t.Insert(i + 1, O("(")); t.Insert(i + 2, O(")")); continue; }
                if (k.Is("NEXT") && i + 3 < t.Count && t[i + 1].Is("VALUE") && t[i + 2].Is("FOR"))
                {
                    var seq = t[i + 3].Text.ToLowerInvariant();
                    t.RemoveRange(i, 4); t.InsertRange(i, new[] { W("nextval"), O("("), new Tok(K.Str, seq), O(")") });
                    continue;
                }
                // table hints: WITH (NOLOCK, ...) or (NOLOCK)
                if (k.IsOp("(") && i > 0 && (t[i - 1].IsName || t[i - 1].Is("WITH")))
                {
                    int c = Close(t, i);
                    bool allHints = c > i + 1 && t.Skip(i + 1).Take(c - i - 1).All(x => x.IsOp(",") || (x.Kind == K.Word && Hints.Contains(x.Text)));
                    if (allHints)
                    {
                        int s = t[i - 1].Is("WITH") ? i - 1 : i;
                        t.RemoveRange(s, c - s + 1); i = s - 1; continue;
                    }
                }
            }
            // SELECT [DISTINCT] TOP (n) ... -> SELECT [DISTINCT] ... LIMIT n (at the end of that query's scope);
            // a member of a UNION/EXCEPT/INTERSECT -> (SELECT ... LIMIT n), its TOP limiting that select alone
            for (int i = 0; i < t.Count; i++)
            {
                if (!t[i].Is("SELECT")) continue;
                int p = i + 1;
                if (p < t.Count && (t[p].Is("DISTINCT") || t[p].Is("ALL"))) p++;
                if (p >= t.Count || !t[p].Is("TOP")) continue;
                int e = t[p + 1].IsOp("(") ? Close(t, p + 1) : p + 1;
                var lim = t.GetRange(p + 1, e - p);
                int cut = e - p + 1;
                // With TOP (n) PERCENT the PERCENT word is removed and n becomes a plain LIMIT row
                // count; SQL Server returns n percent of the result rows instead.
                if (e + 1 < t.Count && t[e + 1].Is("PERCENT")) cut++;
                t.RemoveRange(p, cut);
                // end of scope: the ")" closing the parenthesis this SELECT sits in, or the end
                int d = 0, end = t.Count, start = 0;
                for (int j = i; j < t.Count; j++)
                {
                    if (t[j].IsOp("(")) d++;
                    else if (t[j].IsOp(")") && --d < 0) { end = j; break; }
                }
                for (int j = i - 1, bd = 0; j >= 0; j--)
                {
                    if (t[j].IsOp(")")) bd++;
                    else if (t[j].IsOp("(") && bd-- == 0) { start = j + 1; break; }
                }
                if (FindTop(t, start, end, SetOp) >= 0)
                {   // the member ends at the next set operator, or (the last member) at the ORDER BY of the whole
                    int next = FindTop(t, i + 1, end, x => SetOp(x) || x.Is("ORDER"));
                    end = next < 0 ? end : next;
                    t.Insert(end, O(")")); t.InsertRange(end, new[] { W("LIMIT") }.Concat(lim)); t.Insert(i, O("("));
                    continue;
                }
                t.InsertRange(end, new[] { W("LIMIT") }.Concat(lim));
            }
        }

        // CASE ... THEN 1 ... ELSE S.IsReturnFile END: a bare column beside an integer literal or a
        // CASE result may be a bit (boolean); tsql_bitnum turns it into int as SQL Server does.
        static void BitCaseResults(List<Tok> t, int i)
        {
            var res = new List<(int S, int E)>();
            int d = 0, cd = 0, st = -1;
            for (int j = i + 1; j < t.Count && d >= 0; j++)
            {
                if (t[j].IsOp("(")) d++;
                else if (t[j].IsOp(")")) d--;
                else if (d > 0) continue;
                else if (t[j].Is("CASE")) cd++;
                else if (t[j].Is("END") && cd > 0) cd--;
                else if (cd > 0) continue;
                else if (t[j].Is("WHEN") || t[j].Is("ELSE") || t[j].Is("END"))
                {
                    if (st >= 0) res.Add((st, j)); st = t[j].Is("ELSE") ? j + 1 : -1;
                    if (t[j].Is("END")) break;
                }
                else if (t[j].Is("THEN")) st = j + 1;
            }
            bool Bare(int s, int e) => (e - s == 1 && t[s].IsName && !t[s].Is("NULL")) || (e - s == 3 && t[s].IsName && t[s + 1].IsOp(".") && t[s + 2].IsName);
            bool IntLike(int s, int e) => (e - s == 1 && t[s].Kind == K.Num) || t[s].Is("CASE") || (t[s].IsOp("(") && t[s + 1].Is("CASE"));
            if (!res.Any(x => IntLike(x.S, x.E))) return;
            foreach (var (s, e) in res.Where(x => Bare(x.S, x.E)).Reverse())
            { t.Insert(e, O(")")); t.Insert(s, O("(")); t.Insert(s, W("tsql_bitnum")); }
        }

        static string Emit(List<Tok> t, Func<string, string> varRef)
        {
            var sb = new StringBuilder();
            Tok prev = null;
            foreach (var k in t)
            {
                if (prev != null && !k.IsOp(".") && !prev.IsOp(".")) sb.Append(' ');
                switch (k.Kind)
                {
                    case K.Quoted: sb.Append('"').Append(k.Text.ToLowerInvariant().Replace("\"", "\"\"")).Append('"'); break;
                    case K.Str: sb.Append('\'').Append(k.Text.Replace("'", "''")).Append('\''); break;
                    case K.Var: sb.Append(varRef(k.Text)); break;
                    case K.Num:
                        if (k.Text.StartsWith("0x", StringComparison.OrdinalIgnoreCase)) sb.Append("'\\x").Append(k.Text.Substring(2)).Append("'::bytea");
                        else sb.Append(k.Text);
                        break;
                    default: sb.Append(k.Text); break;
                }
                prev = k;
            }
            return sb.ToString();
        }
    }
}
